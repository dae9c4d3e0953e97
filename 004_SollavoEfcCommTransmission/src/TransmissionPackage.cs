using System;
using System.Text;
using System.IO;
using System.Xml.Serialization;
using System.Xml;
using Sollavo.Efc.TransmissionUtils;
using Sollavo.Efc.WebServiceComms;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    /// <summary>
    /// Represents an entire transmission package that contains all of the various bundles and
    /// package items.
    /// </summary>
    [System.Runtime.InteropServices.Guid("54DB730B-4DC9-40f4-A300-F31C1278044E")]
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class TransmissionPackage
    {
        /// <summary>
        /// The name of the manifest item in the zip package
        /// </summary>
        private const String MANIFEST_FILENAME = "manifest.xml";

        /// <summary>
        /// The client ID for the transmission and all of its components
        /// </summary>
        private String xmitClientId;

        /// <summary>
        /// The product for which the transmission is made
        /// </summary>
        private Product product;

        /// <summary>
        /// The version of the product software (for record-keeping purposes only)
        /// </summary>
        private String productVersion;

        /// <summary>
        /// The list of bundles in the package
        /// </summary>
        internal ReturnBundleList returnBundles = new ReturnBundleList();

        /// <summary>
        /// The list of packageItems included in the package
        /// </summary>
        private PackageItemList packageItems = new PackageItemList();

        /// <summary>
        /// The underlying datastructure that will be serialized in the manifest.xml file
        /// </summary>
        private TransmissionManifest transmissionManifest;

        /// <summary>
        /// Iterates through the items in the package and assigns the filenames
        /// </summary>
        internal void AssignFilenames()
        {
            int filenameCount = 0;
            packageItems.AssignFilenames(ref filenameCount);
            returnBundles.AssignFilenames(ref filenameCount);
        }

        /// <summary>
        /// Creates the manifest for the package
        /// </summary>
        private void CreateManifest()
        {
            // create the manifest
            CreateTransmissionManifest();
        }

        /// <summary>
        /// Creates a zip archive and adds the items found in the filelist
        /// </summary>
        /// <param name="adaptor">The outward-facing adaptor to which the zip should be written</param>
        private void CreateZip(IOutAdaptor adaptor)
        {
            // the intermediate zip archive
            ZipArchiveBuilderWrapper archive = new ZipArchiveBuilderWrapper();
            
            // first, add the manifest to the archive
            AddManifestToArchive(archive);

            // add the items for each efile bundle to the zip
            returnBundles.AddFilesToArchive(archive);
            packageItems.BuildArchive(archive);

            // write the zip to the stream
            adaptor.WriteToAdaptor(archive.ToStream());
        }

        /// <summary>
        /// Adds the manifest to the archive as the first file
        /// </summary>
        /// <param name="archive">The archive to which the manifest should be written</param>
        private void AddManifestToArchive(IArchiveBuilderWrapper archive)
        {
            // create a new in-memory stream
            MemoryStream manifestStream = new MemoryStream();
 
            // serialize the item out as xml to the stream
            XmlSerializer serializer = new XmlSerializer(transmissionManifest.GetType());
            XmlTextWriter writer = new XmlTextWriter(manifestStream, System.Text.Encoding.UTF8);
            serializer.Serialize(writer, transmissionManifest);
            manifestStream.Position = 0;

            // add the file to the beginning of the in-memory zip
            archive.Add(TransmissionPackage.MANIFEST_FILENAME, manifestStream);
        }

        /// <summary>
        /// Creates a manifest for our transmission data based on the list of effile bundles and uploaded filelist
        /// </summary>
        private void CreateTransmissionManifest()
        {
            transmissionManifest = null;
            transmissionManifest = new TransmissionManifest();

            // package-level info
            transmissionManifest.Product = Product.Name;
            transmissionManifest.XmitClientId = XmitClientId;
            transmissionManifest.ProductVersion = ProductVersion;

            // package-level manifest entries
            transmissionManifest.BankAppFix = packageItems.GetAllBundleItemManifests<TransmissionManifestBankAppFix, BankAppFixItem>();
            transmissionManifest.BankAppUpdate = packageItems.GetAllBundleItemManifests<TransmissionManifestBankAppUpdate, BankAppUpdateItem>();
            transmissionManifest.CheckPrintRecord = packageItems.GetFirstBundleItemManifest<TransmissionManifestCheckPrintRecord, CheckPrintRecItem>();
            transmissionManifest.FeePaymentRecord = packageItems.GetFirstBundleItemManifest<TransmissionManifestFeePaymentRecord, FeePaymentRecItem>();
            transmissionManifest.SystemSnapshot = packageItems.GetFirstBundleItemManifest<TransmissionManifestSystemSnapshot, SystemSnapshotItem>();
            transmissionManifest.ReturnBundle = returnBundles.ToReturnBundleArray();
            transmissionManifest.Mail = packageItems.GetAllBundleItemManifests<TransmissionManifestMail, MailItem>();
        }
        
        /// <summary>
        /// Returns the XmitClientID to the implementing program
        /// </summary>
        public string XmitClientId
        {
            get
            {
                return xmitClientId;
            }
        }

        /// <summary>
        /// Returns the product to the implementing program
        /// </summary>
        public Product Product
        {
            get { return product; }
        }

        /// <summary>
        /// Returns the ProductVersion for the program that created the package.  This is recorded in
        /// the manifest.
        /// </summary>
        public string ProductVersion
        {
            get { return productVersion; }
        }

        /// <summary>
        /// Returns a list of "read only" efileBundles since bundles that were created on an
        /// implemented TransmissionPackage can't be modified directly.  They need to be
        /// loaded in a read only manner from a previously saved transmissionPackage.
        /// </summary>
        [Obsolete("Use ReturnBundles instead")]
        public ReadOnlyCollectionEx<ReturnBundle> EfileBundles
        {
            get { return new ReadOnlyCollectionEx<ReturnBundle>(returnBundles); }
        }

        /// <summary>
        /// Returns a list of "read only" efileBundles since bundles that were created on an
        /// implemented TransmissionPackage can't be modified directly.  They need to be
        /// loaded in a read only manner from a previously saved transmissionPackage.
        /// </summary>
        public ReadOnlyCollectionEx<ReturnBundle> ReturnBundles
        {
            get { return new ReadOnlyCollectionEx<ReturnBundle>(returnBundles); }
        }

        /// <summary>
        /// Returns a list of "read only" packageItems since bundles that were created on an
        /// implemented TransmissionPackage can't be modified directly.  They need to be
        /// loaded in a read only manner from a previously saved transmissionPackage.
        /// </summary>
        public ReadOnlyCollectionEx<PackageItem> PackageItems
        {
            get { return new ReadOnlyCollectionEx<PackageItem>(packageItems); }
        }

        /// <summary>
        /// Constructor that pulls the init material out of the specified IPackageParams
        /// </summary>
        /// <param name="packageParam">The package parameter used to setup the package</param>
        internal TransmissionPackage(IPackageParams packageParam)
            : this(packageParam.XmitClientId, Sollavo.Efc.Comm.Transmission.Product.ParseId(packageParam.ProductId), packageParam.ProductVersion) {}
        
        /// <summary>
        /// Constructor that creates a new, empty TransmissionPackage
        /// </summary>
        /// <param name="xmitClientId">The client ID to use for the package (assigned by EFC)</param>
        /// <param name="product">The client application that is creating this package</param>
        /// <param name="productVersion">The version of the client application</param>
        internal TransmissionPackage(String xmitClientId, Product product, String productVersion)
        {
            this.xmitClientId = xmitClientId;
            this.product = product;
            this.productVersion = productVersion;
        }

        /// <summary>
        /// Constructor that creates a TransmissionPackage by opening an archive and unpacking the contents
        /// of the file manifest
        /// </summary>
        /// <param name="archive">The archive to use for extracting the information</param>
        internal TransmissionPackage(IArchiveExtractorWrapper archive)
        {
            LoadDataFromManifest(archive);
        }
        
        /// <summary>
        /// Decodes the data from the transmission manifest file
        /// </summary>
        /// <param name="archive">The archive from which to load the manifest info</param>
        private void LoadDataFromManifest(IArchiveExtractorWrapper archive)
        {
            // loads the transmissionManifest file form the file
            MemoryStream manifestStream = (MemoryStream)archive.GetFileStream(MANIFEST_FILENAME);
            XmlSerializer serializer = new XmlSerializer(typeof(TransmissionManifest));
            StreamReader reader = new StreamReader(manifestStream);            
            transmissionManifest = (TransmissionManifest)serializer.Deserialize(reader);

            // populates the private fields and then other objects based on what is in the manifest
            LoadPrivateFieldsFromManifest(transmissionManifest);
            returnBundles.CreateBundlesFromManifest(transmissionManifest.ReturnBundle, archive);
            LoadPackageItemsFromManifest(transmissionManifest, archive);
        }

        /// <summary>
        /// Populates the private instance variables from information in the manifest
        /// </summary>
        /// <param name="transmissionManifest">The manifest to be used as reference</param>
        private void LoadPrivateFieldsFromManifest(TransmissionManifest transmissionManifest)
        {
            // load pacakge-level metadata
            this.product = Product.ParseName(transmissionManifest.Product);
            this.productVersion = transmissionManifest.ProductVersion;
            this.xmitClientId = transmissionManifest.XmitClientId;
        }

        /// <summary>
        /// Adds an efile bundle to the package.  This efile bundle will be the destination for all
        /// of the additional information that will need to be outputted via the efile.
        /// </summary>
        /// <param name="taxpayerTin">The taxpayer's social security number</param>
        /// <param name="taxpayerName">The taxpayer's name</param>
        /// <param name="clientReturnId">The client's ID for this return.</param>
        /// <param name="taxYear">The tax year of the return.</param>
        /// <returns>The efile bundle that is instantiated via this operation.</returns>
        public ReturnBundle AddReturnBundle(String taxpayerTin, string taxpayerName, string clientReturnId, string taxYear)
        {
            ReturnBundle returnBundle = new ReturnBundle(taxpayerTin, taxpayerName, clientReturnId, taxYear);
            this.returnBundles.Add(returnBundle);
            return returnBundle;
        }

        /// <summary>
        /// Adds an efile bundle to the package.  This efile bundle will be the destination for all
        /// of the additional information that will need to be outputted via the efile.
        /// </summary>
        /// <param name="returnBundleParams">The parameters that define the return bundle</param>
        /// <returns>The efile bundle that is instantiated via this operation.</returns>
        public ReturnBundle AddReturnBundle(IReturnBundleParams returnBundleParams)
        {
            return AddReturnBundle(returnBundleParams.TaxpayerTin, returnBundleParams.TaxpayerName, returnBundleParams.ClientReturnId, returnBundleParams.TaxYear);
        }

        /// <summary>
        /// Adds an efile bundle to the package.  This efile bundle will be the destination for all
        /// of the additional information that will need to be outputted via the efile.
        /// </summary>
        /// <param name="taxpayerTin">The taxpayer's social security number</param>
        /// <param name="taxpayerName">The taxpayer's name</param>
        /// <param name="clientReturnId">The client's ID for this return.</param>
        /// <param name="taxYear">The tax year of the return.</param>
        /// <returns>The efile bundle that is instantiated via this operation.</returns>
        [Obsolete("Use AddReturnBundle instead")]
        public ReturnBundle AddEfileBundle(String taxpayerTin, string taxpayerName, string clientReturnId, string taxYear)
        {
            return AddReturnBundle(taxpayerTin, taxpayerName, clientReturnId, taxYear);
        }

        /// <summary>
        /// Adds an efile bundle to the package.  This efile bundle will be the destination for all
        /// of the additional information that will need to be outputted via the efile.
        /// </summary>
        /// <param name="returnBundleParams">The parameters that define the return bundle</param>
        /// <returns>The efile bundle that is instantiated via this operation.</returns>
        [Obsolete("Use AddReturnBundle instead")]
        public ReturnBundle AddEfileBundle(IReturnBundleParams returnBundleParams)
        {
            return AddReturnBundle(returnBundleParams.TaxpayerTin, returnBundleParams.TaxpayerName, returnBundleParams.ClientReturnId, returnBundleParams.TaxYear);
        }

        /// <summary>
        /// Loads parameter info into the package-level
        /// </summary>
        /// <param name="transmissionManifest">The transmissionManifest</param>
        /// <param name="archive">The archive from which the package was loaded</param>
        private void LoadPackageItemsFromManifest(TransmissionManifest transmissionManifest, IArchiveExtractorWrapper archive)
        {
            // the system snapshot
            if (transmissionManifest.SystemSnapshot != null)
            {
                AddSystemSnapshotItem(archive.GetByteArrayIn(transmissionManifest.SystemSnapshot.ArchiveFilename)).ArchiveFilename = transmissionManifest.SystemSnapshot.ArchiveFilename;
            }

            // the simple item
            if (transmissionManifest.FeePaymentRecord != null)
            {
                AddFeePaymentRecItem(archive.GetByteArrayIn(transmissionManifest.FeePaymentRecord.ArchiveFilename)).ArchiveFilename = transmissionManifest.FeePaymentRecord.ArchiveFilename;
            }

            // the check print item
            if (transmissionManifest.CheckPrintRecord != null)
            {
                packageItems.CreatePackageItemsFromManifest<TransmissionManifestCheckPrintRecord, CheckPrintRecItem>(new TransmissionManifestCheckPrintRecord[] { transmissionManifest.CheckPrintRecord }, archive);
            }

            // the bank app update items
            packageItems.CreatePackageItemsFromManifest<TransmissionManifestBankAppUpdate, BankAppUpdateItem>(transmissionManifest.BankAppUpdate, archive);

            // the bank app fix items
            packageItems.CreatePackageItemsFromManifest<TransmissionManifestBankAppFix, BankAppFixItem>(transmissionManifest.BankAppFix, archive);

            // the mail items
            packageItems.CreatePackageItemsFromManifest<TransmissionManifestMail, MailItem>(transmissionManifest.Mail, archive);
        }

        /// <summary>
        /// Adds a new SystemSnapshotItem to the package at the package level
        /// </summary>
        /// <param name="itemParams">The parameters that define the package item</param>
        /// <returns>Returns the new package item</returns>
        public SystemSnapshotItem AddSystemSnapshotItem(IPackageItemParams itemParams)
        {
            return AddSystemSnapshotItem(itemParams.ItemData);
        }

        /// <summary>
        /// Creates a new SystemSnapshotItem and then adds it to the package at the package level
        /// </summary>
        /// <param name="data">The data representing the item to be added</param>
        public SystemSnapshotItem AddSystemSnapshotItem(IInAdaptor data)
        {
            SystemSnapshotItem systemSnapshotItem = new SystemSnapshotItem(data);
            packageItems.Add(systemSnapshotItem);
            return systemSnapshotItem;
        }

        /// <summary>
        /// Adds a new bankAppFIx to the package at the package level
        /// </summary>
        /// <param name="itemParams">The parameters that define the package item</param>
        /// <returns>Returns the new package item</returns>
        public BankAppFixItem AddBankAppFixItem(IBankAppItemParams itemParams)
        {
            return AddBankAppFixItem(itemParams.ClientBankAppId, Bank.ParseId(itemParams.BankCharacter), itemParams.ItemData);
        }

        /// <summary>
        /// Creates a new bankAppFIx and then adds it to the package at the package level
        /// </summary>
        /// <param name="clientBankAppId">The ClientBankAppId to set for the BankAppFixItem package item</param>
        /// <param name="bank">The bank enumeration value to set for the BankAppFixItem package item</param>
        /// <param name="data">The data inside the BankAppFixItem package item</param>
        public BankAppFixItem AddBankAppFixItem(string clientBankAppId, Bank bank, IInAdaptor data)
        {
            BankAppFixItem bankAppFixItem = new BankAppFixItem(clientBankAppId, bank, data);
            packageItems.Add(bankAppFixItem);
            return bankAppFixItem;
        }

        /// <summary>
        /// Adds a new BankAppUpdateItem to the package at the package level
        /// </summary>
        /// <param name="itemParams">The parameters that define the package item</param>
        /// <returns>Returns the new package item</returns>
        public BankAppUpdateItem AddBankAppUpdateItem(IBankAppItemParams itemParams)
        {
            return AddBankAppUpdateItem(itemParams.ClientBankAppId, Bank.ParseId(itemParams.BankCharacter), itemParams.ItemData);
        }

        /// <summary>
        /// Creates a new BankAppUpdateItem and then adds it to the package at the package level
        /// </summary>
        /// <param name="clientBankAppId">The ClientBankAppId to set for the BankAppUpdateItem package item</param>
        /// <param name="bank">The bank enumeration value to set for the BankAppUpdateItem package item</param>
        /// <param name="data">The data inside the BankAppUpdateItem package item</param>
        public BankAppUpdateItem AddBankAppUpdateItem(String clientBankAppId, Bank bank, IInAdaptor data)
        {
            BankAppUpdateItem bankAppUpdateItem = new BankAppUpdateItem(clientBankAppId, bank, data);
            packageItems.Add(bankAppUpdateItem);
            return bankAppUpdateItem;
        }

        /// <summary>
        /// Assigns and returns a new FeePaymentRecItem to the package from a FeePaymentRecItem params
        /// </summary>
        /// <param name="itemParams">The initialization values for the new package item</param>
        /// <returns>Returns the new FeePaymentRecItem object that was created</returns>
        public FeePaymentRecItem AddFeePaymentRecItem(IPackageItemParams itemParams)
        {
            return AddFeePaymentRecItem(itemParams.ItemData);
        }


        /// <summary>
        /// Assigns and returns a new FeePaymentRecItem to the package
        /// </summary>
        /// <param name="data">The object describing the data</param>
        public FeePaymentRecItem AddFeePaymentRecItem(IInAdaptor data)
        {
            FeePaymentRecItem feePaymentRecItem = new FeePaymentRecItem(data);
            packageItems.Add(feePaymentRecItem);
            return feePaymentRecItem;
        }

        /// <summary>
        /// Assigns and returns a new CheckPrintRecPItem to the package from a CheckPrintRecourd ItemParams object 
        /// </summary>
        /// <param name="itemParams">The object that specifies all of the necessary settings for the package item</param>
        public CheckPrintRecItem AddCheckPrintRecItem(ICheckPrintItemParams itemParams)
        {
            return AddCheckPrintRecItem(itemParams.ItemData, Bank.ParseEfcName(itemParams.BankCharacter));
        }

        /// <summary>
        /// Assigns and returns a new CheckPrintRecPItem to the package
        /// </summary>
        /// <param name="data">The object describing the data</param>
        /// <param name="bankName">The name of the bank associated with this checkprint record</param>
        public CheckPrintRecItem AddCheckPrintRecItem(IInAdaptor data, Bank bankName)
        {
            CheckPrintRecItem checkPrintRecItem = new CheckPrintRecItem(data, bankName);
            packageItems.Add(checkPrintRecItem);
            return checkPrintRecItem;
        }

        /// <summary>
        /// Assigns and returns a new MailItem to the package from a MailItem ItemParams object 
        /// </summary>
        /// <param name="itemParams">The object that specifies all of the necessary settings for the package item</param>
        public MailItem AddMailItem(IMailItemParams itemParams)
        {
            return AddMailItem(new string[0], itemParams.ItemData);
        }

        /// <summary>
        /// Assigns and returns a new MailItem to the package
        /// </summary>
        /// <param name="toEFINS">The EFINs to which the mail item is addressed</param>
        /// <param name="data">The object describing the data</param>
        public MailItem AddMailItem(String[] toEFINS, IInAdaptor data)
        {
            MailItem mailItem = new MailItem(toEFINS, data);
            packageItems.Add(mailItem);
            return mailItem;
        }


        /// <summary>
        /// Load the package from a given source, source being any object that will be able to read the
        /// file found in a previously generated package.
        /// </summary>
        /// <param name="packageData">The archive stream to read</param>
        /// <returns>The transmission package loaded from the archive</returns>
        public static TransmissionPackage LoadPackage(Stream packageData)
        {
            // make sure we can work with this data since its actually there
            if (packageData == null || packageData.Length == 0)
            {
                throw new ArgumentException("Cannot pass in null or empty stream", "packageData");
            }

            // load the transmission package and return it to the consumer
            ZipArchiveExtractorWrapper archive = new ZipArchiveExtractorWrapper(packageData);
            return new TransmissionPackage(archive);
        }

        /// <summary>
        /// Build a package to be received by EFC via a file-based or web service transmission mechanism.
        /// </summary>
        /// <param name="adaptor">The output adaptor to which the package should be written</param>
        public void BuildPackage(IOutAdaptor adaptor)
        {
            // asign filenames
            AssignFilenames();

            // 1.  Create the manifest
            CreateManifest();

            // 2.  Create the file archive
            CreateZip(adaptor);
        }
    }
}
