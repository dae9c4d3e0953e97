/*
 * Models one e-filed return within a transmission package: its identifying metadata, a list of
 * version entries, and a list of child package items such as attachments, an instant RAL app and a
 * bank app. Client code builds it through the first constructor, the property setters and the
 * public Add methods. Received data is loaded through the manifest constructor and the internal
 * Add overloads that take manifest parts and the archive. On output, SetFilename names the
 * children before the item itself, ToReturnBundleItemManifest converts the whole tree into a
 * manifest entry, and AddFileToArchive writes the item's bytes followed by each child's.
 */
using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Runtime.InteropServices;
using Sollavo.Efc.ArchiveUtils;
using Sollavo.Efc.ArchiveUtils.Zip;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
	[Guid("32b5827e-95b7-49da-9be1-b8d4bda45ea4")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class EfileItem : PackageItem
	{
		#region members

		/// <summary>
		/// Version entries are kept apart from packageItems because they are written only into the
		/// manifest and never added to the archive.
		/// </summary>
		private VersionItemList versionItems = new VersionItemList();
		/// <summary>
		/// Holds children of mixed types; lookups filter by runtime type and return matches in
		/// insertion order.
		/// </summary>
		private PackageItemList packageItems = new PackageItemList();
		private string clientEfileId;
		private Jurisdiction jurisdiction;
		private string jurisdictionReturnId;
		private ServiceCenter serviceCenter;
		private EfcReturnType returnType;
		private string efin;
		private Period period;
		private uint infoReturnCount;
		private string mainForm;
		private bool unprotected;
		private float refundAmount;
		private PiggybackState piggybackState;

		#endregion

		#region constructors

		/// <summary>
		/// Leaves the client id, EFIN, main form and the other optional fields unset; callers fill
		/// them through the properties.
		/// </summary>
		internal EfileItem(Jurisdiction jurisdiction, ServiceCenter serviceCenter, EfcReturnType returnType, Period period, IInAdaptor itemData) : base(itemData)
		{
			this.jurisdiction = jurisdiction;
			this.serviceCenter = serviceCenter;
			this.returnType = returnType;
			this.period = period;
		}

		/// <summary>
		/// Reads the item's own fields, piggyback state and version data. Attachments, the instant
		/// RAL app and the bank app are not read here; they come through the internal Add overloads
		/// that take manifest parts.
		/// </summary>
		internal EfileItem(TransmissionManifestReturnBundleEFile manifest, IArchiveExtractorWrapper archive)
		{
            clientEfileId = manifest.ClientEfileId;
            jurisdiction = Jurisdiction.ParseEfcName(manifest.Jurisdiction);
			jurisdictionReturnId = manifest.JurisdictionReturnId;
			// A missing service center maps to ServiceCenter.Null instead of being parsed.
			if (manifest.ServiceCenter != null)
				serviceCenter = ServiceCenter.ParseName(manifest.ServiceCenter);
			else
				serviceCenter = ServiceCenter.Null;
            archiveFilename = manifest.ArchiveFilename;
            itemData = archive.GetFileBytes(archiveFilename);
            efin = manifest.EFIN;
            infoReturnCount = manifest.InfoReturnCount;
            mainForm = manifest.MainForm;
            period = Period.ParseEfcId(manifest.Period);
            // The manifest holds the return type and subtype as separate names; each is parsed to
            // its id, and the two ids are combined into one EfcReturnType.
            returnType = EfcReturnType.ParseEfcTypes((int)ReturnType.ParseEfcName(manifest.ReturnType), (int)ReturnSubType.ParseEfcName(manifest.ReturnSubType));
            unprotected = manifest.Unprotected;
			// Without RefundAmountSpecified the refund stays 0; otherwise the decimal is narrowed
			// to float, which can drop precision.
			if (manifest.RefundAmountSpecified)
				this.RefundAmount = (float)manifest.RefundAmount;

			if (manifest.PiggybackState != null)
				AddPiggybackState(manifest.PiggybackState);

			// A null or empty VersionData array adds no version items.
			if (manifest.VersionData != null && manifest.VersionData.Length > 0)
				AddVersionItems(manifest.VersionData);

        }

        internal void AddPiggybackState(TransmissionManifestReturnBundleEFilePiggybackState manifest)
        {
            AddPiggybackState(manifest.ClientEfileId, Jurisdiction.ParseEfcName(manifest.Jurisdiction));
        }

        internal void AddVersionItems(TransmissionManifestReturnBundleEFileVersion[] manifestVersionItems)
        {
            bool unprotected;
            foreach (TransmissionManifestReturnBundleEFileVersion item in manifestVersionItems)
            {
                // A missing Unprotected value counts as false.
                unprotected = (item.UnprotectedSpecified) ? item.Unprotected : false;
                this.AddVersionItem(item.Name, item.FileName, VersionType.ParseEfcType(item.Type), item.Version, unprotected);
            }
        }
		#endregion

		#region public properties

		public string ClientEfileId
		{
			get { return clientEfileId; }
            set { clientEfileId = value; }
		}

        public Jurisdiction Jurisdiction
        {
            get { return jurisdiction; }
        }

		public string JurisdictionReturnId
		{
			get { return jurisdictionReturnId;}
			set { jurisdictionReturnId = value; }
		}

        public ServiceCenter ServiceCenter
        {
            get { return serviceCenter; }
        }
		
		public EfcReturnType EfcReturnType
		{
			get { return returnType; }
		}

		public string Efin
		{
			get { return efin; }
			set { efin = value; }
		}
        public string MainForm
        {
            get { return mainForm; }
            set { mainForm = value; }
        }

        public Period Period
        {
            get { return period; }
        }

        public uint InfoReturnCount
        {
            get { return infoReturnCount; }
            set { infoReturnCount = value; }
        }

		public bool Unprotected
		{
			get { return unprotected; }
			set { unprotected = value; }
		}

		public float RefundAmount
		{
			get { return refundAmount; }
			set { refundAmount = value; }
		}

        public PiggybackState PiggybackState
        {
            get { return piggybackState; }
        }

        public BankAppItem BankAppItem
        {
            get { return GetFirstPackageItem<BankAppItem>(); }
        }
		
		/// <summary>
		/// Returns the first child of type T in insertion order, or null when there is none,
		/// because List.Find yields null when nothing matches.
		/// </summary>
		public T GetFirstPackageItem<T>() where T : PackageItem
		{
			return (T)packageItems.Find(
				delegate(PackageItem item)
				{
					return item is T;
				}
			);
		}

        /// <summary>
        /// Wraps the live list, so version items added later show through this view.
        /// </summary>
        public ReadOnlyCollection<VersionItem> VersionItems
        {
            get { return new ReadOnlyCollection<VersionItem>(versionItems); }
        }

        public ReadOnlyCollection<PackageItem> Attachments
        {
            // FindAll copies the matches, so this is a snapshot; attachments added afterwards do
            // not appear in it.
            get { return new ReadOnlyCollection<PackageItem>(packageItems.FindAll(delegate(PackageItem item) { return item is AttachmentItem; })); }
        }
        
        #endregion

        #region PiggybackState
        
		public PiggybackState AddPiggybackState(IPiggybackStateParams stateParams)
        {
            return AddPiggybackState(stateParams.ClientEfileId, Jurisdiction.ParseEfcName(stateParams.JurisdictionId));
        }
        
        /// <summary>
        /// Only one piggyback state is kept; each call replaces the previous one and returns the
        /// new object.
        /// </summary>
        public PiggybackState AddPiggybackState(string clientEfileId, Jurisdiction jurisdiction)
        {
            this.piggybackState = null;
            this.piggybackState = new PiggybackState(clientEfileId, jurisdiction);
            return this.piggybackState;
        }

		#endregion

        #region VersionItem

		public VersionItem AddVersionItem(IVersionItemParams itemParams)
        {
            // An unknown VersionTypeId becomes VersionType.Null through ParseId.
            return AddVersionItem(itemParams.Name, itemParams.Filename, VersionType.ParseId(itemParams.VersionTypeId), itemParams.Version, itemParams.Uprotected);
        }

        public VersionItem AddVersionItem(string name, string filename, VersionType versionType, string version, bool unprotected)
        {
            VersionItem item = new VersionItem(name, filename, versionType, version, unprotected);
            versionItems.Add(item);
            return item;
        }
		#endregion

        #region AttachmentItem
        
		public AttachmentItem AddAttachmentItem(IAttachmentItemParams itemParams)
        {
            return AddAttachmentItem(itemParams.Name, itemParams.ItemData);
        }

        public AttachmentItem AddAttachmentItem(string fileName, IInAdaptor itemData)
        {
            AttachmentItem item = new AttachmentItem(fileName, itemData);
            packageItems.Add(item);
            return item;
        }

        internal void AddAttachmentItem(TransmissionManifestReturnBundleEFileAttachment manifest, IArchiveExtractorWrapper archive)
        {
            AttachmentItem item = new AttachmentItem(manifest, archive);
            packageItems.Add(item);
        }
		#endregion

		#region InstantRalAppItem

		public InstantRalAppItem AddInstantRalAppItem(IPackageItemParams iralParams)
		{
			return AddInstantRalAppItem(iralParams.ItemData);
		}
				
		public InstantRalAppItem AddInstantRalAppItem(IInAdaptor data)
        {
            InstantRalAppItem item = new InstantRalAppItem(data);
			packageItems.Add(item);
            return item;
        }

        internal void AddInstantRalAppItem(TransmissionManifestReturnBundleEFileIRALApp manifest, IArchiveExtractorWrapper archive)
        {
            // Unlike attachments and bank apps, the instant RAL app is built from the archive
            // bytes alone, fetched by the manifest's ArchiveFilename.
            InstantRalAppItem item = new InstantRalAppItem(archive.GetByteArrayIn(manifest.ArchiveFilename));
            packageItems.Add(item);
        }

        public InstantRalAppItem InstantRalAppItem
        {
            get { return GetFirstPackageItem<InstantRalAppItem>(); }
        }
		#endregion

		#region BankAppItem
		
		public BankAppItem AddBankAppItem(IBankAppItemParams bankParams)
		{
			// The bank character is resolved with Bank.ParseEfcName before the item is created.
			return AddBankAppItem(bankParams.ClientBankAppId, Bank.ParseEfcName(bankParams.BankCharacter), bankParams.ItemData);
		}
		
		public BankAppItem AddBankAppItem(string clientBankAppId, Bank bankName, IInAdaptor data)
        {
            BankAppItem item = new BankAppItem(clientBankAppId, bankName, data);
			packageItems.Add(item);
            return item;
        }

        internal void AddBankAppItem(TransmissionManifestReturnBundleEFileBankApp manifest, IArchiveExtractorWrapper archive)
        {
            BankAppItem item = new BankAppItem(manifest, archive);
            packageItems.Add(item);
        }
		#endregion

        #region private methods

        protected override string FilenamePrefix
        {
            get { return "Efile"; }
        }

        internal override object ToReturnBundleItemManifest()
        {
            TransmissionManifestReturnBundleEFile manifest = new TransmissionManifestReturnBundleEFile();
            manifest.ClientEfileId = this.ClientEfileId;
            manifest.Jurisdiction = this.Jurisdiction.EfcType;
            manifest.JurisdictionReturnId = this.JurisdictionReturnId;
            manifest.ArchiveFilename = this.ArchiveFilename;

            // A service center read back as ServiceCenter.Null is written as that object's Name
            // rather than left out.
            manifest.ServiceCenter = this.ServiceCenter.Name;
            manifest.EFIN = this.Efin;
            manifest.InfoReturnCount = this.InfoReturnCount;
            // A count of 0 is marked unspecified and so omitted; a count of 3 is written with the
            // flag set.
            manifest.InfoReturnCountSpecified = (this.InfoReturnCount == 0) ? false : true;
            manifest.MainForm = this.MainForm;
            manifest.Period = this.Period.EfcId;
            manifest.ReturnType = ReturnType.ParseId(this.EfcReturnType.ReturnType).EfcName;
            manifest.ReturnSubType = ReturnSubType.ParseId(this.EfcReturnType.ReturnSubType).EfcName;
			manifest.Unprotected = Unprotected;
			// Unprotected and RefundAmount are always marked specified, so a refund of 0 is sent
			// as 0 rather than omitted.
			manifest.UnprotectedSpecified = true;
			manifest.RefundAmount = (decimal)RefundAmount;
			manifest.RefundAmountSpecified = true;
			if (this.PiggybackState != null)
				manifest.PiggybackState = this.PiggybackState.ToPiggybackManifest();
			else
				manifest.PiggybackState = null;
             
            //attachments
            manifest.Attachment = GetAttachmentManifests();
			
            //version items
            manifest.VersionData = GetVersionManifests();

			// Only the first instant RAL app and the first bank app reach the manifest, and any
			// later ones of the same type are left out. When none exists, the field gets the
			// manifest type's default value.
			manifest.IRALApp = packageItems.GetFirstBundleItemManifest<TransmissionManifestReturnBundleEFileIRALApp, InstantRalAppItem>();
        	manifest.BankApp = packageItems.GetFirstBundleItemManifest<TransmissionManifestReturnBundleEFileBankApp, BankAppItem>();

            return manifest;
        }

        /// <summary>
        /// Every child is named from the shared counter before the item itself calls the base
        /// method with the same counter.
        /// </summary>
        internal override string SetFilename(ref int count)
        {
            foreach (PackageItem item in packageItems)
	            item.SetFilename(ref count);
            return base.SetFilename(ref count);
        }

        private TransmissionManifestReturnBundleEFileAttachment[] GetAttachmentManifests()
        {
            // Picks only AttachmentItem children; with none, the typed ToArray returns an empty
            // array rather than null.
            ArrayList list = new ArrayList();
            foreach (PackageItem item in packageItems)
            {
                if (item is AttachmentItem)
                    list.Add(item.ToReturnBundleItemManifest());
            }
            return (TransmissionManifestReturnBundleEFileAttachment[])list.ToArray(typeof(TransmissionManifestReturnBundleEFileAttachment));                        
        }

        /// <summary>
        /// Converts every version item, in insertion order, into its manifest form; an empty list
        /// gives an empty array.
        /// </summary>
        public TransmissionManifestReturnBundleEFileVersion[] GetVersionManifests()
        {
            ArrayList list = new ArrayList();
            foreach (VersionItem item in this.versionItems)
            {
                list.Add(item.ToVersionDataManifest());
            }
            return (TransmissionManifestReturnBundleEFileVersion[])list.ToArray(typeof(TransmissionManifestReturnBundleEFileVersion));
        }		

        internal override void AddFileToArchive(IArchiveBuilderWrapper archive)
		{
			// The item's own data goes in through the base method, then each child's ItemData
			// under that child's ArchiveFilename.
			base.AddFileToArchive (archive);
			foreach(PackageItem item in packageItems)
				archive.Add(item.ArchiveFilename, item.ItemData);
		}
		#endregion

    }
}
