/*
 * Represents a bank application as a package item with a client bank app id and a Bank. It is
 * built from caller content or from a TransmissionManifestReturnBundleEFileBankApp entry and its
 * archive. It converts back to that entry type for the return bundle manifest.
 */
using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.WebServiceComms;


namespace Sollavo.Efc.Comm.Transmission
{
	

	[ClassInterface( ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("3d3e9d40-5614-485d-8ca6-583a75b329de")]
	public class BankAppItem : PackageItem
	{
		string clientBankAppId;
		Bank bank;
        /// <summary>
        /// The manifest entry type this item reads from and writes to.
        /// </summary>
        public static Type ManifestType = typeof(TransmissionManifestReturnBundleEFileBankApp);

		protected override string FilenamePrefix
		{
			get
			{
				return "BankApp";
			}
		}
		public string ClientBankAppId
		{
			get
			{
				return clientBankAppId;
			}

		}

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

		/// <summary>
		/// The content stays with the base class adaptor; unlike AttachmentItem, this constructor
		/// reads no bytes itself.
		/// </summary>
		internal BankAppItem(string clientBankAppId, Bank bank, IInAdaptor itemData)
			:base( itemData )
		{
			this.clientBankAppId = clientBankAppId;
			this.bank = bank;
			
		}

        /// <summary>
        /// This is the constructor used when readinf from a manifest
        /// </summary>
        /// <param name="manifest"></param>
        /// <param name="archive"></param>
        internal BankAppItem(TransmissionManifestReturnBundleEFileBankApp manifest, IArchiveExtractorWrapper archive)
        {
            this.clientBankAppId = manifest.ClientBankAppId;
            this.bank = Sollavo.Efc.Comm.Transmission.Bank.ParseEfcName(manifest.BankName);
            this.archiveFilename = manifest.ArchiveFilename;
            this.itemData = archive.GetFileBytes(archiveFilename);
        }


		/// <summary>
		/// GetReturnBundleManifest in Package adds each of these to EfileBankApps, so one bundle
		/// may hold several bank apps.
		/// </summary>
		internal override object ToReturnBundleItemManifest()
		{
			return new TransmissionManifestReturnBundleEFileBankApp()
			{
				ClientBankAppId=ClientBankAppId,
				BankName = this.Bank.EfcType,
				ArchiveFilename = ArchiveFilename
			};
		}
	}
}
