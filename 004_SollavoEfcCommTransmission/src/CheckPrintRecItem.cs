/*
 * Represents a check print record as a package item tied to a Bank. It is built from caller
 * content or from a TransmissionManifestCheckPrintRecord entry plus its archive. It converts back
 * to that entry type.
 */
using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
	[ComVisible (true )]
	[ClassInterface( ClassInterfaceType.AutoDual)]
	[Guid( "E8BF488E-1FDF-40d8-8895-27D80DD8FBAA")]
	public class CheckPrintRecItem : PackageItem
	{
		Bank bank;
		
		protected override string FilenamePrefix
		{
			get
			{
				return "CheckPrintRec";
			}
		}


		[Obsolete("Use Bank instead of BankName, in both cases a Bank object in returned")]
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
		/// The bankName parameter takes a Bank object, not a name string.
		/// </summary>
		internal CheckPrintRecItem(IInAdaptor itemData, Bank bankName)
			:base(itemData)

		{
			this.bank = bankName;
		}


		/// <summary>
		/// Builds a new instance of Check Print Record from a Transmission Manifest
		/// </summary>
		/// <param name="manifest"></param>
		/// <param name="archive"></param>
		internal CheckPrintRecItem( TransmissionManifestCheckPrintRecord manifest, IArchiveExtractorWrapper archive )
		{
			this.bank = Sollavo.Efc.Comm.Transmission.Bank.ParseEfcName(manifest.BankName);
			this.archiveFilename = manifest.ArchiveFilename;
			// archiveFilename is assigned first because it names the entry read here.
			this.itemData = archive.GetFileBytes(this.archiveFilename);
		}

		internal override object ToReturnBundleItemManifest()
		{
			// BankName gets the EFC name, which is the form ParseEfcName accepts in the manifest
			// constructor.
			return new TransmissionManifestCheckPrintRecord()
			{
				BankName = this.bank.EfcType,
				ArchiveFilename = this.archiveFilename
			};
			
		}
	}



	

}
