/*
 * Builds a transmission package from the files named on the command line, writes it to
 * PACKAGE.zip, loads it back and prints each bundle, item and attachment with its size. It then
 * zips the loaded bundle's return and first attachment through Package, reopens those bytes and
 * prints the items and the XML manifest. One BundleParams object serves as both the package and
 * the return-bundle parameters, so the package, its bundle and the later Package share the same
 * client, product and taxpayer values.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Sollavo.Efc.Comm.Transmission;

namespace SollavoEfcCommTransmission.Example
{
    /// <summary>
    /// The caller's parameters for a package and its return bundle
    /// </summary>
    public class BundleParams : IPackageParams, IReturnBundleParams
    {
        /// <summary>
        /// Plain auto-properties; CreatePackage, AddReturnBundle and Package read the same values
        /// from them.
        /// </summary>
        public string XmitClientId { get; set; }
        public int ProductId { get; set; }
        public string ProductVersion { get; set; }
        public string TaxpayerTin { get; set; }
        public string TaxpayerName { get; set; }
        public string ClientReturnId { get; set; }
        public string TaxYear { get; set; }
    }

    public static class Program
    {
        public static int Main(string[] args)
        {
            // The package path, return file and EFile are required; with fewer than three
            // arguments the program exits with code 2.
            if (args.Length < 3)
            {
                Console.Error.WriteLine("usage: SollavoEfcCommTransmission.Example.exe PACKAGE.zip RETURN-FILE EFILE [ATTACHMENT ...]");
                return 2;
            }
            string packageFile = args[0];

            BundleParams bundleParams = new BundleParams
            {
                XmitClientId = "CLIENT-1", ProductId = Product.TWD.Id, ProductVersion = "1.0",
                TaxpayerTin = "123456789", TaxpayerName = "Pat Sample", ClientReturnId = "1001", TaxYear = "2008"
            };

            // build a package with a bundle and its items from the files named
            TransmissionPackage package = new PackageFactory().CreatePackage(bundleParams);
            // Takes its taxpayer, return id and tax year from the same object that created the
            // package.
            ReturnBundle bundle = package.AddReturnBundle(bundleParams);
            bundle.FilingStatus = FilingStatus.Single;
            bundle.ProcessingDirective = ProcessingDirective.ATSTest;
            // The flags are OR-ed into one value; the printout later shows them again through
            // ToBitFlags.
            bundle.Disclosures.SetDisclosures(DisclosureFlags.Bank | DisclosureFlags.FeeCollect);
            bundle.AddTaxReturnItem(new FileIn(args[1]));
            // The returned item is kept so that attachments can be added to it and its client id
            // set.
            EfileItem efile = bundle.AddEfileItem(Jurisdiction.Federal, ServiceCenter.IRSAndover, EfcReturnType.IndividualReturn, Period.Annual, new FileIn(args[2]));
            efile.ClientEfileId = "EF-1";
            // Each argument from index 3 on is an attachment, named by its file name without the
            // directory.
            for (int i = 3; i < args.Length; i++)
                efile.AddAttachmentItem(Path.GetFileName(args[i]), new FileIn(args[i]));
            package.AddMailItem(new string[] { "123456" }, new FileIn(args[1]));

            package.BuildPackage(new FileOut(packageFile));
            Console.WriteLine("wrote {0} ({1} bytes)", packageFile, new FileInfo(packageFile).Length);

            // load it back and print what it holds
            TransmissionPackage loaded;
            // The stream is closed as soon as LoadPackage returns.
            using (FileStream stream = File.OpenRead(packageFile))
                loaded = TransmissionPackage.LoadPackage(stream);
            Console.WriteLine("package: client {0}, product {1}, version {2}", loaded.XmitClientId, loaded.Product, loaded.ProductVersion);
            foreach (ReturnBundle b in loaded.ReturnBundles)
            {
                Console.WriteLine("bundle: TIN {0}, {1}, return {2}, year {3}, {4}, {5}, disclosures {6}",
                    b.TaxpayerTin, b.TaxpayerName, b.ClientReturnId, b.TaxYear, b.FilingStatus, b.ProcessingDirective, b.Disclosures.ToBitFlags());
                foreach (PackageItem item in b.ReturnBundleItems)
                {
                    Console.WriteLine("  {0} {1}: {2} bytes", item.GetType().Name, item.ArchiveFilename, item.ItemData.Length);
                    // Only EFile items carry attachments, so other items print just their own
                    // line.
                    EfileItem e = item as EfileItem;
                    if (e != null)
                        foreach (AttachmentItem a in e.Attachments)
                            Console.WriteLine("    attachment {0} ({1}): {2} bytes", a.Name, a.ArchiveFilename, a.ItemData.Length);
                }
            }
            // Items added to the package itself, such as the mail item, are listed apart from the
            // bundles.
            foreach (PackageItem item in loaded.PackageItems)
                Console.WriteLine("package item: {0} {1}: {2} bytes", item.GetType().Name, item.ArchiveFilename, item.ItemData.Length);

            // zip the loaded bundle's return and first attachment with Package, reopen it, show its manifest
            ReturnBundle first = loaded.ReturnBundles[0];
            List<PackageItem> items = new List<PackageItem>();
            items.Add(first.ReturnBundleItems.GetFirstItemOfType<TaxReturnItem>());
            EfileItem loadedEfile = first.ReturnBundleItems.GetFirstItemOfType<EfileItem>();
            // When no attachment was given, only the return is zipped.
            if (loadedEfile.Attachments.Count > 0)
                items.Add(loadedEfile.Attachments[0]);
            byte[] bundleZip = new Package(bundleParams, items).ZipReturnBundleItems().ToArray();
            // ByteArrayIn lets Package read the zip straight from the bytes just built.
            Package reopened = new Package(new ByteArrayIn(bundleZip));
            Console.WriteLine("return-bundle zip: {0} bytes", bundleZip.Length);
            foreach (PackageItem item in reopened.ItemsInPackage)
                Console.WriteLine("  {0} {1}: {2} bytes", item.GetType().Name, item.ArchiveFilename, item.ItemData.Length);
            reopened.ToXmlDocument().Save(Console.Out);
            // Ends the line after the manifest XML written to the console.
            Console.WriteLine();
            return 0;
        }
    }
}
