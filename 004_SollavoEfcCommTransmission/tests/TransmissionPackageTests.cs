/*
 * Tests TransmissionPackage end to end. A package is built with the factory, filled with return
 * bundles and package-level items, written through an output adaptor and read back with
 * LoadPackage, and the loaded copy is then checked value by value. Other tests cover the input and
 * output adaptors, the XML form of Disclosures, the lookup tables of the enumeration-like classes,
 * the zip extractor's name matching and the inputs the rules refuse. Enumeration-like values are
 * compared with Assert.Same, so loading must return the shared static instances rather than equal
 * copies.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Xml.Serialization;
using Sollavo.Efc.Comm.Transmission;
using Xunit;

namespace SollavoEfcCommTransmission.Tests
{
    public class TransmissionPackageTests
    {
        /// <summary>
        /// Writes the package to bytes and loads a new package from them; most tests here check
        /// this round trip.
        /// </summary>
        static TransmissionPackage BuildAndLoad(TransmissionPackage package)
        {
            ByteArrayOut output = new ByteArrayOut();
            package.BuildPackage(output);
            return TransmissionPackage.LoadPackage(new MemoryStream(output.ByteArray));
        }

        [Fact]
        public void CreatePackage_ByParamsAndByValues()
        {
            PackageFactory factory = new PackageFactory();

            // Built from parameters, the product comes from ProductId: the sample's 2 gives
            // Product.ATX.
            TransmissionPackage byParams = factory.CreatePackage(BundleParams.Sample());
            Assert.Equal("C-7", byParams.XmitClientId);
            Assert.Same(Product.ATX, byParams.Product);
            Assert.Equal("9.1", byParams.ProductVersion);

            // Built from values, the package keeps the given client id, product instance and
            // version as passed.
            TransmissionPackage byValues = factory.CreatePackage("C-8", Product.TWO, "2.0");
            Assert.Equal("C-8", byValues.XmitClientId);
            Assert.Same(Product.TWO, byValues.Product);
            Assert.Equal("2.0", byValues.ProductVersion);
        }

        [Fact]
        public void ReturnBundle_KeepsSettingsAndItemsThroughBuildAndLoad()
        {
            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.TWD, "1");
            ReturnBundle bundle = package.AddReturnBundle(BundleParams.Sample());
            bundle.FilingStatus = FilingStatus.HeadOfHousehold;
            bundle.ProcessingDirective = ProcessingDirective.BankTest;
            bundle.AuditShield = true;
            bundle.Disclosures.SetDisclosures(DisclosureFlags.AuditShield | DisclosureFlags.RegionalOffice);

            // The e-file is described by raw ids here; after loading, these ids must come back as
            // Federal, IRSAndover, IndividualReturn and Annual.
            EfileItem efile = bundle.AddEfileItem(new EfileParams { Jurisdiction = "US", IrsServiceCenterId = "C", EfcReturnTypeId = "1-1", PeriodId = 1, ItemData = Data.Of("efile") });
            efile.ClientEfileId = "E1";
            efile.RefundAmount = 125.5f;
            efile.AddAttachmentItem("w2.pdf", Data.Of("w2"));
            // Bank character "K" is expected to load as Bank.RiverCity.
            efile.AddBankAppItem(new BankAppParams { ClientBankAppId = "BA1", BankCharacter = "K", ItemData = Data.Of("bank") });
            efile.AddInstantRalAppItem(Data.Of("iral"));
            // The last argument marks the version item unprotected, and all five values must load
            // back unchanged.
            efile.AddVersionItem("Form1040", "f1040.frm", VersionType.Form, "3.2", true);
            // The piggyback state refers to another e-file by its client id and jurisdiction.
            efile.AddPiggybackState("E2", Jurisdiction.California);
            bundle.AddTaxReturnItem(Data.Of("return"));
            bundle.AddDBUpdateItem(Data.Of("db"));
            bundle.AddJFileItem(Data.Of("jfile"));

            // Everything below is read from the loaded copy, so any setting the build step drops
            // makes an assertion fail.
            ReturnBundle loaded = BuildAndLoad(package).ReturnBundles[0];

            Assert.Equal("123456789", loaded.TaxpayerTin);
            Assert.Equal("Pat Sample", loaded.TaxpayerName);
            Assert.Equal("42", loaded.ClientReturnId);
            Assert.Equal("2008", loaded.TaxYear);
            Assert.Same(FilingStatus.HeadOfHousehold, loaded.FilingStatus);
            Assert.Same(ProcessingDirective.BankTest, loaded.ProcessingDirective);
            Assert.True(loaded.AuditShield);
            // Disclosures must come back as the same combination of bit flags that was set.
            Assert.Equal(DisclosureFlags.AuditShield | DisclosureFlags.RegionalOffice, loaded.Disclosures.ToBitFlags());

            EfileItem e = loaded.ReturnBundleItems.GetFirstItemOfType<EfileItem>();
            Assert.Equal("efile", Data.Text(e));
            Assert.Equal("E1", e.ClientEfileId);
            Assert.Same(Jurisdiction.Federal, e.Jurisdiction);
            Assert.Same(ServiceCenter.IRSAndover, e.ServiceCenter);
            Assert.Same(EfcReturnType.IndividualReturn, e.EfcReturnType);
            Assert.Same(Period.Annual, e.Period);
            Assert.Equal(125.5f, e.RefundAmount);
            // Exactly one attachment was added, and it must load as an AttachmentItem.
            AttachmentItem attachment = Assert.IsType<AttachmentItem>(Assert.Single(e.Attachments));
            Assert.Equal("w2.pdf", attachment.Name);
            Assert.Equal("w2", Data.Text(attachment));
            Assert.Equal("BA1", e.BankAppItem.ClientBankAppId);
            Assert.Same(Bank.RiverCity, e.BankAppItem.Bank);
            Assert.Equal("bank", Data.Text(e.BankAppItem));
            Assert.Equal("iral", Data.Text(e.InstantRalAppItem));
            VersionItem version = Assert.Single(e.VersionItems);
            Assert.Equal(new object[] { "Form1040", "f1040.frm", VersionType.Form, "3.2", true },
                new object[] { version.Name, version.Filename, version.VersionType, version.Version, version.Unprotected });
            Assert.Equal("E2", e.PiggybackState.ClientEfileId);
            Assert.Same(Jurisdiction.California, e.PiggybackState.Jurisdiction);

            Assert.Equal("return", Data.Text(loaded.ReturnBundleItems.GetFirstItemOfType<TaxReturnItem>()));
            Assert.Equal("db", Data.Text(loaded.ReturnBundleItems.GetFirstItemOfType<DBUpdateItem>()));
            Assert.Equal("jfile", Data.Text(loaded.ReturnBundleItems.GetFirstItemOfType<JFileItem>()));
        }

        [Fact]
        public void PackageItems_KeepTheirDataThroughBuildAndLoad()
        {
            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.TWD, "1");
            package.AddSystemSnapshotItem(Data.Of("snap"));
            package.AddFeePaymentRecItem(Data.Of("fee"));
            package.AddCheckPrintRecItem(Data.Of("check"), Bank.Republic);
            package.AddBankAppFixItem(new BankAppParams { ClientBankAppId = "F1", BankCharacter = "N", ItemData = Data.Of("fix") });
            package.AddBankAppUpdateItem("U1", Bank.RiverCity, Data.Of("update"));
            package.AddMailItem(new[] { "111111" }, Data.Of("mail")).AddDestEFIN("222222");

            // Package-level items load into PackageItems, kept apart from the return bundles.
            ReadOnlyCollectionEx<PackageItem> items = BuildAndLoad(package).PackageItems;

            Assert.Equal("snap", Data.Text(items.GetFirstItemOfType<SystemSnapshotItem>()));
            Assert.Equal("fee", Data.Text(items.GetFirstItemOfType<FeePaymentRecItem>()));
            CheckPrintRecItem check = items.GetFirstItemOfType<CheckPrintRecItem>();
            Assert.Equal("check", Data.Text(check));
            Assert.Same(Bank.Republic, check.Bank);
            BankAppFixItem fix = items.GetFirstItemOfType<BankAppFixItem>();
            // The BankAppFix item was added with bank character "N", which is expected to load as
            // Bank.SantaBarbara.
            Assert.Equal(new object[] { "F1", Bank.SantaBarbara, "fix" }, new object[] { fix.ClientBankAppId, fix.Bank, Data.Text(fix) });
            BankAppUpdateItem update = items.GetFirstItemOfType<BankAppUpdateItem>();
            Assert.Equal(new object[] { "U1", Bank.RiverCity, "update" }, new object[] { update.ClientBankAppId, update.Bank, Data.Text(update) });
            MailItem mail = items.GetFirstItemOfType<MailItem>();
            Assert.Equal("mail", Data.Text(mail));
            // AddMailItem returned the item, so AddDestEFIN appended a second EFIN, and it must
            // load after the first.
            Assert.Equal(new[] { "111111", "222222" }, mail.DestEFINs);
        }

        [Fact]
        public void BuildPackage_WritesToBytesFileAndStream()
        {
            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.TWD, "1");
            package.AddReturnBundle("123456789", "Pat", "1", "2008").AddTaxReturnItem(Data.Of("return"));

            // The same package is built three times, into bytes, a temporary file and a stream,
            // and each output must load to the same tax return.
            ByteArrayOut bytes = new ByteArrayOut();
            package.BuildPackage(bytes);
            string file = Path.GetTempFileName();
            package.BuildPackage(new FileOut(file));
            StreamOut stream = new StreamOut();
            package.BuildPackage(stream);

            try
            {
                using (FileStream fileStream = File.OpenRead(file))
                {
                    foreach (Stream built in new Stream[] { new MemoryStream(bytes.ByteArray), fileStream, stream.Stream })
                    {
                        // LoadPackage reads from any of these streams: a memory stream, a file
                        // stream and the StreamOut's stream.
                        TransmissionPackage loaded = TransmissionPackage.LoadPackage(built);
                        Assert.Equal("return", Data.Text(loaded.ReturnBundles[0].ReturnBundleItems[0]));
                    }
                }
            }
            finally
            {
                // Runs in finally, so the temporary file is deleted even when an assertion fails.
                File.Delete(file);
            }
        }

        [Fact]
        public void Adaptors_ReadAndWriteTheWholeStream()
        {
            byte[] text = Encoding.UTF8.GetBytes("return data");

            // a stream just written is read from its start
            MemoryStream written = new MemoryStream();
            // After Write the stream's position is at its end, yet StreamIn must still read from
            // the start.
            written.Write(text, 0, text.Length);
            Assert.Equal(text, new StreamIn(written).ReadFromAdaptor());

            // a decompression stream, and a stream part read, are written out whole from where they stand
            MemoryStream zipped = new MemoryStream();
            // leaveOpen keeps zipped usable after the compressor is disposed, and that disposal is
            // what flushes the compressed bytes into it.
            using (GZipStream gzip = new GZipStream(zipped, CompressionMode.Compress, true))
                gzip.Write(text, 0, text.Length);
            zipped.Position = 0;
            ByteArrayOut output = new ByteArrayOut();
            // A decompressing GZipStream can neither seek nor report its length, so the adaptor
            // must read it through to its end.
            output.WriteToAdaptor(new GZipStream(zipped, CompressionMode.Decompress));
            Assert.Equal(text, output.ByteArray);
            MemoryStream partRead = new MemoryStream(text);
            partRead.Position = 7;
            // Writing from position 7, after the seven characters of "return ", leaves only
            // "data"; the second write replaces the adaptor's bytes rather than appending to them.
            output.WriteToAdaptor(partRead);
            Assert.Equal("data", Encoding.UTF8.GetString(output.ByteArray));
        }

        [Fact]
        public void Disclosures_KeepTheirFlagsThroughXml()
        {
            XmlSerializer serializer = new XmlSerializer(typeof(Disclosures));
            StringWriter xml = new StringWriter();
            // Bank and FeeCollect combined must survive serialization and deserialization as one
            // value.
            serializer.Serialize(xml, new Disclosures { Flags = DisclosureFlags.Bank | DisclosureFlags.FeeCollect });

            Disclosures read = (Disclosures)serializer.Deserialize(new StringReader(xml.ToString()));
            Assert.Equal(DisclosureFlags.Bank | DisclosureFlags.FeeCollect, read.Flags);
        }

        [Fact]
        public void Banks_SharingADisplayNameStayApartThroughBuildAndLoad()
        {
            // Uses both Assert.NotEqual and the == operator, so Equals and == must agree that
            // these banks differ.
            Assert.NotEqual(Bank.Unknown, Bank.Republicdirect);
            Assert.False(Bank.CountyBankdirect == Bank.Unknown);
            // Parsing the id "K" must give an instance equal to Bank.RiverCity under ==.
            Assert.True(Bank.RiverCity == Bank.ParseId("K"));

            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.TWD, "1");
            package.AddReturnBundle(BundleParams.Sample()).AddEfileItem(Jurisdiction.Federal, ServiceCenter.IRSAndover, EfcReturnType.IndividualReturn, Period.Annual, Data.Of("efile"))
                .AddBankAppItem("BA1", Bank.Republicdirect, Data.Of("bank"));
            package.AddBankAppFixItem("F1", Bank.CountyBankdirect, Data.Of("fix"));
            package.AddBankAppUpdateItem("U1", Bank.Republicdirect, Data.Of("update"));
            package.AddCheckPrintRecItem(Data.Of("check"), Bank.CountyBankdirect);

            TransmissionPackage loaded = BuildAndLoad(package);

            // Each bank must come back as its own instance, even where two banks share a display
            // name.
            Assert.Same(Bank.Republicdirect, loaded.ReturnBundles[0].ReturnBundleItems.GetFirstItemOfType<EfileItem>().BankAppItem.Bank);
            Assert.Same(Bank.CountyBankdirect, loaded.PackageItems.GetFirstItemOfType<BankAppFixItem>().Bank);
            Assert.Same(Bank.Republicdirect, loaded.PackageItems.GetFirstItemOfType<BankAppUpdateItem>().Bank);
            Assert.Same(Bank.CountyBankdirect, loaded.PackageItems.GetFirstItemOfType<CheckPrintRecItem>().Bank);
        }

        [Fact]
        public void LoadPackage_ReadsBundlesItemsAndData()
        {
            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.IPO, "4.5");
            package.AddReturnBundle("111111111", "Ann", "1", "2008").AddTaxReturnItem(Data.Of("first"));
            package.AddReturnBundle("222222222", "Bob", "2", "2008").AddTaxReturnItem(Data.Of("second"));

            TransmissionPackage loaded = BuildAndLoad(package);

            Assert.Equal("C-1", loaded.XmitClientId);
            Assert.Same(Product.IPO, loaded.Product);
            Assert.Equal("4.5", loaded.ProductVersion);
            // Bundles load in the order they were added.
            Assert.Equal(2, loaded.ReturnBundles.Count);
            Assert.Equal("111111111", loaded.ReturnBundles[0].TaxpayerTin);
            Assert.Equal("Bob", loaded.ReturnBundles[1].TaxpayerName);
            // Each bundle holds only its own items, so the second bundle has a single item.
            PackageItem second = Assert.Single(loaded.ReturnBundles[1].ReturnBundleItems);
            // The second bundle's tax return is stored as TaxReturn1.bin.
            Assert.Equal("TaxReturn1.bin", second.ArchiveFilename);
            Assert.Equal("second", Data.Text(second));
        }

        [Fact]
        public void Lookups_KeepTheFirstDeclaredFieldAndTheirComparer()
        {
            // IRSOgden, IRS, MA and MN share processing site "B"; Unknown and NoPeriod share EFC id 255
            Assert.Same(ServiceCenter.IRSOgden, ServiceCenter.ParseIrsProcessingSite("B"));
            // Where fields share a key, the lookup keeps the first one declared, which the test
            // expects to be Period.Unknown for 255 and ServiceCenter.IRSOgden for "B".
            Assert.Same(Period.Unknown, Period.ParseEfcId(255));
            Assert.Same(Bank.Unknown, Bank.ParseName("Unknown"));
            Assert.Same(Product.TWD, Product.ParseEfcName("18"));
            // A lowercase name is expected to find no bank, and the miss yields Bank.Null rather
            // than an exception.
            Assert.Same(Bank.Null, Bank.ParseName("rivercity"));
            Assert.Same(Jurisdiction.PuertoRico, Jurisdiction.ParseId(46));
        }

        [Fact]
        public void ZipArchiveExtractor_FindsFilesIgnoringCaseAndFailsOnMissingOnes()
        {
            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.TWD, "1");
            package.AddReturnBundle("123456789", "Pat", "1", "2008").AddTaxReturnItem(Data.Of("return"));
            ByteArrayOut output = new ByteArrayOut();
            package.BuildPackage(output);

            // The extractor is built three ways, from bytes, from a ByteArrayIn and from a stream,
            // and each must behave the same.
            using (ZipArchiveExtractorWrapper fromBytes = new ZipArchiveExtractorWrapper(output.ByteArray))
            using (ZipArchiveExtractorWrapper fromAdaptor = new ZipArchiveExtractorWrapper(new ByteArrayIn(output.ByteArray)))
            {
                ZipArchiveExtractorWrapper fromStream = new ZipArchiveExtractorWrapper(new MemoryStream(output.ByteArray));
                foreach (ZipArchiveExtractorWrapper archive in new[] { fromStream, fromBytes, fromAdaptor })
                {
                    // Entry names match regardless of case: TAXRETURN0.BIN, Manifest.Xml and
                    // taxreturn0.bin all open entries of the built zip.
                    Assert.Equal("return", System.Text.Encoding.UTF8.GetString(archive.GetFileBytes("TAXRETURN0.BIN")));
                    // The manifest entry is also found by name, and it must not be empty.
                    Assert.True(archive.GetFileStream("Manifest.Xml").Length > 0);
                    Assert.Equal("return", System.Text.Encoding.UTF8.GetString(archive.GetByteArrayIn("taxreturn0.bin").ByteArray));
                    // A name with no matching entry must raise FileNotFoundException.
                    Assert.Throws<FileNotFoundException>(() => archive.GetFileStream("missing.bin"));
                }
            }
        }

        [Fact]
        public void Rules_RefuseBadInput()
        {
            Assert.Throws<ArgumentException>(() => TransmissionPackage.LoadPackage(null));
            // Both a null stream and an empty one are refused as arguments.
            Assert.Throws<ArgumentException>(() => TransmissionPackage.LoadPackage(new MemoryStream()));

            TransmissionPackage package = new PackageFactory().CreatePackage("C-1", Product.TWD, "1");
            // The TIN has nine characters but the last is not a digit, so it is refused.
            Assert.Throws<ArgumentException>(() => package.AddReturnBundle("12345678X", "Pat", "1", "2008"));
#pragma warning disable 618
            Assert.Throws<ArgumentException>(() => package.AddReturnBundle("123456789", "Pat", "1", "2008").SetProcessingDirective("Nightly"));
#pragma warning restore 618

            // A mail item with no EFINs is accepted when added; the check runs only in
            // BuildPackage.
            MailItem mail = package.AddMailItem(new string[0], Data.Of("mail"));
            Exception none = Assert.Throws<Exception>(() => package.BuildPackage(new ByteArrayOut()));
            Assert.Contains("at least one EFIN", none.Message);
            // Adding an EFIN moves the failure to the next rule, which requires the EFIN to be all
            // digits.
            mail.AddDestEFIN("12AB");
            Exception nonNumeric = Assert.Throws<Exception>(() => package.BuildPackage(new ByteArrayOut()));
            Assert.Contains("Non numeric EFIN", nonNumeric.Message);
        }
    }
}
