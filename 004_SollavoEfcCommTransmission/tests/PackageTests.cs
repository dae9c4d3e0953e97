/*
 * Tests Package, which zips one return bundle's items together with an xmitbundlemanifest.xml
 * entry and can reopen such a zip into items. The items are created through the
 * TransmissionPackage API, from a bundle and an e-file, and are then handed to Package with a
 * BundleParams, so the order of the list decides the archive names. The tests check entry names
 * and contents, the manifest's values and XML forms, the round trip through a reopened zip, and
 * the item sets the manifest refuses.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;
using Sollavo.Efc.Comm.Transmission;
using Xunit;

namespace SollavoEfcCommTransmission.Tests
{
    /// <summary>
    /// Carries only package-level values and none of IReturnBundleParams, to show that zipping
    /// refuses parameters without taxpayer details.
    /// </summary>
    public class PackageOnlyParams : IPackageParams
    {
        public string XmitClientId { get; set; }
        public int ProductId { get; set; }
        public string ProductVersion { get; set; }
    }

    public class PackageTests
    {
        static ReturnBundle NewBundle()
        {
            return new PackageFactory().CreatePackage("C-7", Product.ATX, "9.1").AddReturnBundle(BundleParams.Sample());
        }

        /// <summary>
        /// The e-file item is left out of the list because it only parents the bank app and the
        /// attachment. Names follow list position from one, padded to three digits: the tax return
        /// becomes TaxReturn001 and the attachment, fourth in the list, becomes Attachment004.
        /// </summary>
        static List<PackageItem> BundleItems()
        {
            ReturnBundle bundle = NewBundle();
            EfileItem efile = bundle.AddEfileItem(Jurisdiction.Federal, ServiceCenter.IRSAndover, EfcReturnType.IndividualReturn, Period.Annual, Data.Of("efile"));
            return new List<PackageItem>
            {
                bundle.AddTaxReturnItem(Data.Of("return")),
                efile.AddBankAppItem("BA1", Bank.RiverCity, Data.Of("bank")),
                bundle.AddJFileItem(Data.Of("jfile")),
                efile.AddAttachmentItem("w2.pdf", Data.Of("w2"))
            };
        }

        static string Entry(byte[] zip, string name)
        {
            using (ZipArchiveExtractorWrapper archive = new ZipArchiveExtractorWrapper(zip))
                return Encoding.UTF8.GetString(archive.GetFileBytes(name));
        }

        [Fact]
        public void ZipReturnBundleItems_AndZipBundleItems_ZipTheManifestAndItems()
        {
            Package package = new Package(BundleParams.Sample(), BundleItems());

            byte[] zip = package.ZipReturnBundleItems().ToArray();
            // The ClientReturnId "42" from BundleParams is held as an int in the manifest and
            // written back as 42.
            Assert.Contains("<ClientReturnId>42</ClientReturnId>", Entry(zip, "xmitbundlemanifest.xml"));
            Assert.Equal("return", Entry(zip, "TaxReturn001"));
            Assert.Equal("bank", Entry(zip, "BankApp002"));
            Assert.Equal("jfile", Entry(zip, "JFile003"));
            Assert.Equal("w2", Entry(zip, "Attachment004"));

            // A manifest passed in is stored exactly as given, byte for byte, while the items are
            // still written under their numbered names.
            byte[] given = package.ToManifestStream().ToArray();
            byte[] withGiven = package.ZipBundleItems(new MemoryStream(given)).ToArray();
            Assert.Equal(Encoding.UTF8.GetString(given), Entry(withGiven, "xmitbundlemanifest.xml"));
            Assert.Equal("w2", Entry(withGiven, "Attachment004"));
        }

        [Fact]
        public void Package_FromZip_ListsItemsWithTheirData()
        {
            byte[] zip = new Package(BundleParams.Sample(), BundleItems()).ZipReturnBundleItems().ToArray();

            Package reopened = new Package(new ByteArrayIn(zip));

            // One item is expected per manifest entry: the return export, the bank app, the JFile
            // and the attachment.
            Assert.Equal(4, reopened.ItemsInPackage.Count);
            Assert.Equal("return", Data.Text(reopened.ItemsInPackage.GetFirstItemOfType<TaxReturnItem>()));
            BankAppItem bankApp = reopened.ItemsInPackage.GetFirstItemOfType<BankAppItem>();
            Assert.Equal(new object[] { "BA1", Bank.RiverCity, "bank" }, new object[] { bankApp.ClientBankAppId, bankApp.Bank, Data.Text(bankApp) });
            Assert.Equal("jfile", Data.Text(reopened.ItemsInPackage.GetFirstItemOfType<JFileItem>()));
            AttachmentItem attachment = reopened.ItemsInPackage.GetFirstItemOfType<AttachmentItem>();
            // The attachment keeps both its own file name and the archive name it was stored
            // under.
            Assert.Equal(new[] { "w2.pdf", "w2", "Attachment004" }, new[] { attachment.Name, Data.Text(attachment), attachment.ArchiveFilename });

            // what was reopened zips again as it was
            Assert.Contains("<TIN>123456789</TIN>", Entry(reopened.ZipReturnBundleItems().ToArray(), "xmitbundlemanifest.xml"));
        }

        [Fact]
        public void Manifest_ShowsAsXml()
        {
            Package package = new Package(BundleParams.Sample(), BundleItems());

            // Fully qualified because ReturnBundle alone names the Comm.Transmission bundle here,
            // not the manifest class.
            Sollavo.Efc.WebServiceComms.ReturnBundle manifest = package.GetReturnBundleManifest();
            Assert.Equal(42, manifest.ClientReturnId);
            Assert.Equal(new object[] { "C-7", 2, "9.1", "123456789", "Pat Sample", "2008" },
                new object[] { manifest.XmitClientId, manifest.ProductId, manifest.ProductVersion, manifest.TIN, manifest.Name, manifest.TaxYear });
            Assert.Equal("TaxReturn001", manifest.ReturnExport.ArchiveFilename);
            Assert.Equal("BankApp002", Assert.Single(manifest.EfileBankApps).ArchiveFilename);
            Assert.Equal("JFile003", manifest.JFile.ArchiveFilename);
            Assert.Equal("w2.pdf", manifest.EFileAttachment.Filename);

            XmlDocument document = package.ToXmlDocument();
            // The root element is named after the runtime type of the parameters, because they are
            // serialized as their own type.
            Assert.Equal("BundleParams", document.DocumentElement.Name);
            Assert.Equal("C-7", document.DocumentElement["XmitClientId"].InnerText);
            Assert.Equal("123456789", document.DocumentElement["TaxpayerTin"].InnerText);

            XmlDocument fromStream = new XmlDocument();
            fromStream.Load(package.ToManifestStream());
            // The manifest stream must hold the same XML as ToXmlDocument.
            Assert.Equal(document.OuterXml, fromStream.OuterXml);
        }

        [Fact]
        public void Manifest_RefusesItemsItCannotHold()
        {
            ReturnBundle bundle = NewBundle();
            List<PackageItem> twoReturns = new List<PackageItem> { bundle.AddTaxReturnItem(Data.Of("a")), bundle.AddTaxReturnItem(Data.Of("b")) };
            // Two tax returns cannot share the single ReturnExport slot.
            Exception multiple = Assert.Throws<Exception>(() => new Package(BundleParams.Sample(), twoReturns).GetReturnBundleManifest());
            Assert.Equal("Multiple return exports defined", multiple.Message);

            List<PackageItem> dbUpdate = new List<PackageItem> { bundle.AddDBUpdateItem(Data.Of("db")) };
            // A DB update item has no slot in the bundle manifest.
            Exception unexpected = Assert.Throws<Exception>(() => new Package(BundleParams.Sample(), dbUpdate).GetReturnBundleManifest());
            Assert.Equal("Unexpected item type", unexpected.Message);

            PackageOnlyParams packageOnly = new PackageOnlyParams { XmitClientId = "C", ProductId = 1, ProductVersion = "1" };
            Assert.Throws<NotSupportedException>(() => new Package(packageOnly, BundleItems()).ZipReturnBundleItems());
        }
    }
}
