using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.Serialization;

namespace Sollavo.Efc.Comm.Transmission
{
    /// <summary>
    /// Names and serializers of the return-bundle zip written and read by Package
    /// </summary>
    internal static class Defs
    {
        /// <summary>
        /// The name of the bundle manifest in the zip
        /// </summary>
        internal const string ManifestFileName = "xmitbundlemanifest.xml";

        /// <summary>
        /// The version written into the bundle manifests made here
        /// </summary>
        internal const string FeeCollectReportTaxPackageVersion = "1.0";

        /// <summary>
        /// Serializes the bundle manifest of that version
        /// </summary>
        internal static readonly XmlSerializer FeeCollectReportTaxPackageSerializer = new XmlSerializer(typeof(WebServiceComms.ReturnBundle));

        /// <summary>
        /// Picks the serializer by the manifest's version and reads the manifest with it
        /// </summary>
        internal static BundleSerializers GetBundleSerializers(XmlDocument manifest)
        {
            string version = manifest.DocumentElement.GetAttribute("FleEfileReportTaxPackageVersion");
            if (version != FeeCollectReportTaxPackageVersion)
                throw new NotSupportedException(String.Format("Unsupported bundle manifest version: {0}", version));

            return new BundleSerializers(FeeCollectReportTaxPackageSerializer,
                FeeCollectReportTaxPackageSerializer.Deserialize(new XmlNodeReader(manifest)));
        }
    }

    /// <summary>
    /// The serializer of one bundle manifest, the manifest it read, and the items it names
    /// </summary>
    internal class BundleSerializers
    {
        internal XmlSerializer Serializer { get; private set; }

        internal object ContentManifest { get; private set; }

        internal BundleSerializers(XmlSerializer serializer, object contentManifest)
        {
            Serializer = serializer;
            ContentManifest = contentManifest;
        }

        /// <summary>
        /// Rebuilds the items the bundle manifest names from the archive
        /// </summary>
        internal List<PackageItem> GetItemsInBundle(WebServiceComms.ReturnBundle bundle, IArchiveExtractorWrapper archive)
        {
            List<PackageItem> items = new List<PackageItem>();

            if (bundle.ReturnExport != null)
                items.Add(new TaxReturnItem(archive.GetByteArrayIn(bundle.ReturnExport.ArchiveFilename)) { ArchiveFilename = bundle.ReturnExport.ArchiveFilename });

            foreach (WebServiceComms.TransmissionManifestReturnBundleEFileBankApp bankApp in bundle.EfileBankApps)
                items.Add(new BankAppItem(bankApp, archive));

            if (bundle.JFile != null)
                items.Add(new JFileItem(archive.GetByteArrayIn(bundle.JFile.ArchiveFilename)) { ArchiveFilename = bundle.JFile.ArchiveFilename });

            if (bundle.EFileAttachment != null)
                items.Add(new AttachmentItem(bundle.EFileAttachment, archive));

            return items;
        }
    }
}
