using System;
using System.Text.RegularExpressions;
using Sollavo.Efc.WebServiceComms;
using Sollavo.Efc.TransmissionUtils;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>This serves as a container for a returns for one taxpayer in a transmission.
	/// For accounting purposes, this is defined as one taxpayer (as defined by tax id number)
	/// per transmission file.</summary>
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("d250f670-8f1e-4444-8bbc-e817fdda385b")]
	public class ReturnBundle
	{
		#region Data fields

		private PackageItemList returnBundleItems = new PackageItemList();

		private String taxpayerTin;
		private String taxpayerName;
		private String clientReturnId;
		private String clientReturnName;
		private ProcessingDirective processingDirective = ProcessingDirective.Live;
		private bool auditShield;
		private String taxYear;
		private FilingStatus filingStatus = FilingStatus.Unknown;
		private PackageDisclosures _disclosures = new PackageDisclosures();

		#endregion


		#region Constructors/Factories

		internal ReturnBundle() //Don't let just anyone create a bundle, use the package.
		{
		}

		internal ReturnBundle(String taxpayerTin, String taxpayerName, String clientReturnId, String taxYear)
		{
			ValidateParams(taxpayerTin, taxpayerName, clientReturnId, taxYear);

			this.taxpayerTin = taxpayerTin;
			this.taxpayerName = taxpayerName;
			this.clientReturnId = clientReturnId;
			this.taxYear = taxYear;
		}

		private void ValidateParams(String taxpayerTin, String taxpayerName, String clientReturnId, String taxYear)
		{
			if (!Regex.IsMatch(taxpayerTin, @"^\d{9}$"))
				throw new ArgumentException("Taxpayer TIN must be 9 numeric characters");
		}

		#endregion

		
		#region  Data and Meta Data Import/Export

		/// <summary>
		/// Sets the data from a manifest, must provide the archive as well.
		/// This is for internal use only.
		/// </summary>
		/// <param name="manifestBundle">The manifest bundle.</param>
		/// <param name="archive">The archive.</param>
		/// <returns></returns>
		internal ReturnBundle SetDataManifest(
			TransmissionManifestReturnBundle manifestBundle, IArchiveExtractorWrapper archive)
		{
			SetPrivateFields(manifestBundle);
			CreateBundleItems(manifestBundle, archive);
			this.Disclosures.SetDisclosures(manifestBundle.DisclosureFlags);
			return this;
		}

		internal void AssignFileNames(ref int count)
		{
			foreach (PackageItem item in returnBundleItems)
			{
				item.SetFilename(ref count);
			}
		}

		private void CreateBundleItems(TransmissionManifestReturnBundle manifestBundle, IArchiveExtractorWrapper archive)
		{
			if (manifestBundle.DBUpdate != null)
				AddDBUpdateItem(archive.GetByteArrayIn(manifestBundle.DBUpdate.ArchiveFilename))
					.ArchiveFilename = manifestBundle.DBUpdate.ArchiveFilename;
			if (manifestBundle.EFile != null)
				AddEFileItems(manifestBundle.EFile, archive);
			if (manifestBundle.JFile != null)
				AddJFileItem(archive.GetByteArrayIn(manifestBundle.JFile.ArchiveFilename))
					.ArchiveFilename = manifestBundle.JFile.ArchiveFilename;
			if (manifestBundle.ReturnExport != null)
				AddTaxReturnItem(archive.GetByteArrayIn(manifestBundle.ReturnExport.ArchiveFilename))
					.ArchiveFilename = manifestBundle.ReturnExport.ArchiveFilename;
		}

		private void SetPrivateFields(TransmissionManifestReturnBundle manifestBundle)
		{
			this.clientReturnId = manifestBundle.ClientReturnId;
			this.clientReturnName = manifestBundle.ClientReturnName;
			if(manifestBundle.FilingStatus!=null)
				this.filingStatus = FilingStatus.ParseEfcName(manifestBundle.FilingStatus);
			if (manifestBundle.ProcessingDirectiveSpecified)
				this.processingDirective = ProcessingDirective.ParseEfcType(manifestBundle.ProcessingDirective);
			if (manifestBundle.AuditShieldSpecified)
				this.auditShield = manifestBundle.AuditShield;
			this.taxpayerName = manifestBundle.Name;
			this.taxpayerTin = manifestBundle.TIN;
			this.taxYear = manifestBundle.TaxYear;
		}	

		internal TransmissionManifestReturnBundle ToBundleManifest()
		{
			TransmissionManifestReturnBundle bundleManifest = new TransmissionManifestReturnBundle();

			PopulateBundleManifest(bundleManifest);
			bundleManifest.DBUpdate = returnBundleItems.GetFirstBundleItemManifest<TransmissionManifestReturnBundleDBUpdate, DBUpdateItem>();
			bundleManifest.EFile = returnBundleItems.GetAllBundleItemManifests<TransmissionManifestReturnBundleEFile, EfileItem>();
			bundleManifest.ReturnExport = returnBundleItems.GetFirstBundleItemManifest<TransmissionManifestReturnBundleReturnExport, TaxReturnItem>();
			bundleManifest.JFile = returnBundleItems.GetFirstBundleItemManifest<TransmissionManifestReturnBundleJFile, JFileItem>();
			bundleManifest.DisclosureFlags = this.Disclosures.ToReturnBundleItemManifest();

			return bundleManifest;
		}

		private void PopulateBundleManifest(TransmissionManifestReturnBundle bundleManifest)
		{
			bundleManifest.ClientReturnId = this.ClientReturnId;
			bundleManifest.ClientReturnName = this.ClientReturnName;
			bundleManifest.Name = this.TaxpayerName;
			bundleManifest.FilingStatus = this.FilingStatus.EfcName;
			bundleManifest.ProcessingDirective = this.ProcessingDirective.EfcType;
			bundleManifest.ProcessingDirectiveSpecified = true;
			bundleManifest.TaxYear = this.TaxYear;
			bundleManifest.TIN = this.TaxpayerTin;
			bundleManifest.AuditShield = this.AuditShield;
			bundleManifest.AuditShieldSpecified = true;
		}

		internal void BuildArchive(IArchiveBuilderWrapper archive)
		{
			returnBundleItems.BuildArchive(archive);
		}

		#endregion


		#region Package Item definitions

		internal void AddDBUpdate(String filename, IInAdaptor data)
		{
			DBUpdateItem item = new DBUpdateItem(data);
			returnBundleItems.Add(item);
		}

		public DBUpdateItem AddDBUpdateItem(IPackageItemParams dBUpdateParams)
		{
			return AddDBUpdateItem(dBUpdateParams.ItemData);
		}

		public DBUpdateItem AddDBUpdateItem(IInAdaptor data)
		{
			DBUpdateItem item = new DBUpdateItem(data);
			returnBundleItems.Add(item);
			return item;
		}

		internal void AddEFileItems(TransmissionManifestReturnBundleEFile[] manifest, IArchiveExtractorWrapper archive)
		{
			foreach (TransmissionManifestReturnBundleEFile itemManifest in manifest)
			{
				EfileItem efile = new EfileItem(itemManifest, archive);
				if (efile != null)
				{
					if (itemManifest.Attachment != null)
					{
						foreach (TransmissionManifestReturnBundleEFileAttachment attachmentManifest in itemManifest.Attachment)
						{
							efile.AddAttachmentItem(attachmentManifest, archive);
						}
					}
					if (itemManifest.BankApp != null)
					{
						efile.AddBankAppItem(itemManifest.BankApp, archive);
					}
					if (itemManifest.IRALApp != null)
					{
						efile.AddInstantRalAppItem(itemManifest.IRALApp, archive);
					}
					returnBundleItems.Add(efile);
				}
			}
		}

		public EfileItem AddEfileItem(IEfileParams efileParams)
		{
			return AddEfileItem(Jurisdiction.ParseEfcName(efileParams.Jurisdiction),
				ServiceCenter.ParseIrsProcessingSite(efileParams.IrsServiceCenterId),
				EfcReturnType.ParseId(efileParams.EfcReturnTypeId),
				(Period)efileParams.PeriodId,
				efileParams.ItemData);
		}

		public EfileItem AddEfileItem(Jurisdiction jurisdiction, ServiceCenter serviceCenter, EfcReturnType returnType,
			Period period, IInAdaptor itemData)
		{
			EfileItem item = new EfileItem(jurisdiction, serviceCenter, returnType, period, itemData);
			returnBundleItems.Add(item);
			return item;
		}

		/// <summary>This is not currently used and will make the transmission fail; do not use</summary>
		public JFileItem AddJFileItem(IPackageItemParams jFileParams)
		{
			return AddJFileItem(jFileParams.ItemData);
		}

		/// <summary>This is not currently used and will make  the transmission fail; do not use</summary>
		public JFileItem AddJFileItem(IInAdaptor data)
		{
			JFileItem item = new JFileItem(data);
			returnBundleItems.Add(item);
			return item;
		}

		public TaxReturnItem AddTaxReturnItem(IPackageItemParams returnParams)
		{
			return AddTaxReturnItem(returnParams.ItemData);
		}

		public TaxReturnItem AddTaxReturnItem(IInAdaptor data)
		{
			TaxReturnItem item = new TaxReturnItem(data);
			returnBundleItems.Add(item);
			return item;
		}
		
		/// <summary>Use the ReadOnlyCollectionEx.GetAllItemsOfType instead
		/// </summary>
		[Obsolete("Use the ReadOnlyCollectionEx.GetAllItemsOfType instead")]
		public ReadOnlyCollectionEx<PackageItem> ReturnBundleItemsByType<J>()
		{
			return new ReadOnlyCollectionEx<PackageItem>(
				returnBundleItems.FindAll(delegate(PackageItem item)
				{
					return item is J;
				}));
		}

		/// <summary>
		/// Returns read-only items in the return bundle.
		/// </summary>
		/// <remarks>
		/// To modify return bundle the use methods Add and Remove.
		/// </remarks>
		/// <value>The return bundle items.</value>
		public ReadOnlyCollectionEx<PackageItem> ReturnBundleItems
		{
			get { return new ReadOnlyCollectionEx<PackageItem>(returnBundleItems); }
		}

		#endregion


		#region Item Properties

		/// <summary>Taxpayer TIN for the taxpayer being transmitted</summary>
		public String TaxpayerTin
		{
			get { return taxpayerTin; }
		}

		/// <summary>Taxpayer Name for the taxpayer being transmitted</summary>
		public String TaxpayerName
		{
			get { return taxpayerName; }
		}

		/// <summary>An id provided when this taxpayer was created, 
		/// this is so one can correlate the return with a return in the provider's accounting system.  
		/// This could also be used to enforce uniqueness of returns in their system.</summary>
		public String ClientReturnId
		{
			get { return clientReturnId; }
		}

		/// <summary>Specifies whether or not to add AuditShield to the Return.</summary>
		public bool AuditShield
		{
			get { return auditShield; }
			set { auditShield = value; }
		}


		/// <summary>A print name for identifying the client's return, used for customer's personal 
		/// record keeping.  This has no meaning to the IRS or the EFC service, will default to the 
		/// taxpayer name if no value is given or is empty string.</summary>
		public String ClientReturnName
		{
			get { return string.IsNullOrEmpty(clientReturnName) ? TaxpayerName : clientReturnName; }
			set { clientReturnName = value; }
		}

		public ProcessingDirective ProcessingDirective
		{
			get { return processingDirective; }
			set { processingDirective = value; }
		}
		
		[Obsolete("Use for COM compatibility, otherwise use ProcessingDirective property")]
		public void SetProcessingDirective(String procDir)
		{
			ProcessingDirective directive = ProcessingDirective.ParseName(procDir);
			if (directive == ProcessingDirective.Null) throw new ArgumentException(string.Format("Invalid processing directive string ({0}).",procDir));
			ProcessingDirective = directive;
		}

		/// <summary> The entire bundle must have the same tax year</summary>
		public String TaxYear
		{
			get { return taxYear; }
		}

		public FilingStatus FilingStatus
		{
			get { return filingStatus; }
			set { filingStatus = value; }
		}

		public PackageDisclosures Disclosures
		{
			get { return _disclosures; }
			set { _disclosures = value; }
		}
		#endregion
	}
}
