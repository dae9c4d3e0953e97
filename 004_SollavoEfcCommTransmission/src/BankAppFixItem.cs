/*
 * Represents a bank application fix as a package item, carrying the client bank app id and a Bank.
 * It is built either from caller content or from a TransmissionManifestBankAppFix entry plus the
 * archive holding its bytes. It writes back to that same manifest type.
 */
using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("25C49DFC-D590-4cea-B5E3-E51267BB02AF")]
	public class BankAppFixItem : PackageItem
	{
		string clientBankAppId;
		Bank bank;

		protected override string FilenamePrefix
		{
			get
			{
				return "BankAppFix";
			}
		}


		public string ClientBankAppId
		{
			get
			{
				return clientBankAppId;
			}
		}

		/// <summary>
		/// Returns the same value as Bank, under a second name for callers still using it.
		/// </summary>
		[Obsolete("Use Bank instead of BankName, in both cases a Bank object is returned")]
		public Bank BankName
		{
			get
			{
				return bank;
			}
		}
		public Bank Bank
		{
			get
			{
				return bank;
			}
		}

		internal BankAppFixItem(string clientBankAppId, Bank bank, IInAdaptor itemData)
			:base( itemData )
		{
			this.clientBankAppId = clientBankAppId;
			this.bank = bank;
			
		}

		/// <summary>
		/// build it from a manifest
		/// </summary>
		/// <param name="manifest"></param>
		/// <param name="archive"></param>
		internal BankAppFixItem( TransmissionManifestBankAppFix manifest, IArchiveExtractorWrapper archive )
		{
			this.clientBankAppId = manifest.ClientBankAppId;
			// The manifest holds the bank as its EFC name, and ToReturnBundleItemManifest writes
			// Bank.EfcType back, so the two directions pair up.
			this.bank = Sollavo.Efc.Comm.Transmission.Bank.ParseEfcName(manifest.BankName);
			this.archiveFilename = manifest.ArchiveFilename;
			this.itemData = archive.GetFileBytes(archiveFilename);
		}

		internal override object ToReturnBundleItemManifest()
		{
			return new TransmissionManifestBankAppFix()
			{
				ClientBankAppId=ClientBankAppId,
				BankName = this.Bank.EfcType,
				ArchiveFilename = ArchiveFilename
			};
		}
	}
}
