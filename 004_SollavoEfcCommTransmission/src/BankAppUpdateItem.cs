/*
 * Represents a bank application update carried as one package item, tying a client bank app id and
 * a Bank to the item's data. It is created either from client values, which pass the data to the
 * base class, or from a received manifest plus the archive holding its bytes.
 * ToReturnBundleItemManifest turns it back into a manifest entry.
 */
using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.ArchiveUtils;
using Sollavo.Efc.ArchiveUtils.Zip;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
	[Guid("71C0AA5C-6F4C-4490-A0C3-9A713307CCA1")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class BankAppUpdateItem : PackageItem
	{
		#region members

		private string clientBankAppId;
		private Bank bank;
		
		#endregion

		#region constructors

		internal BankAppUpdateItem(string clientBankAppId, Bank bank, IInAdaptor itemData) : base(itemData)
		{
			this.clientBankAppId = clientBankAppId;
			this.bank = bank;
		}

		/// <summary>
		/// Fills the inherited archiveFilename before calling GetFileBytes, because the bytes are
		/// looked up by that name.
		/// </summary>
		internal BankAppUpdateItem(TransmissionManifestBankAppUpdate manifest, IArchiveExtractorWrapper archive)
		{
			this.clientBankAppId = manifest.ClientBankAppId;
			this.bank = Bank.ParseEfcName(manifest.BankName);
			this.archiveFilename = manifest.ArchiveFilename;
			this.itemData = archive.GetFileBytes(archiveFilename);
		}
		#endregion
		#region public properties
		public string ClientBankAppId
		{
			get { return clientBankAppId; }
		}

		[Obsolete("Use Bank instead of BankName, in both cases a Bank object is returned")]
		public Bank BankName
		{
			get { return bank; }
		}

		public Bank Bank
		{
			get {return bank;}
		}


	    
		#endregion

		#region notimplemented (abstract) members

		protected override string FilenamePrefix
		{
			get { return "BankAppUpdate"; }
		}

		/// <summary>
		/// BankName is written from Bank.EfcType into the same field that the manifest constructor
		/// parses back with Bank.ParseEfcName.
		/// </summary>
		internal override object ToReturnBundleItemManifest()
		{
			return new TransmissionManifestBankAppUpdate()
						{
							ClientBankAppId = this.ClientBankAppId,
							BankName = this.Bank.EfcType,
							ArchiveFilename = this.ArchiveFilename
						};
		}
		
		#endregion
	}
}
