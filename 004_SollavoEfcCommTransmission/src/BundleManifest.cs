/*
 * Holds one return bundle's manifest as XmlSerializer data, which Package reads and writes. It
 * implements IPackageParams and IReturnBundleParams, so a manifest read back from a zip can serve
 * as its package's parameters. The explicit interface members map TIN and Name to the taxpayer
 * values and turn the integer ClientReturnId into text.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml.Serialization;

using Sollavo.Efc.Comm.Transmission;

namespace Sollavo.Efc.WebServiceComms
{
    /// <summary>
    /// The manifest of one zipped return bundle (xmitbundlemanifest.xml), written and read by Package.
    /// Read back, it is also the package's parameters.
    /// </summary>
    [Serializable]
    public class ReturnBundle : IPackageParams, IReturnBundleParams
    {
        [XmlAttribute]
        public string FleEfileReportTaxPackageVersion { get; set; }

        public int ClientReturnId { get; set; }
        public string XmitClientId { get; set; }
        public int ProductId { get; set; }
        public string ProductVersion { get; set; }
        public string TIN { get; set; }
        public string Name { get; set; }
        public string TaxYear { get; set; }

        public TransmissionManifestReturnBundleReturnExport ReturnExport { get; set; }

        /// <summary>
        /// Each bank app is written as its own repeated EfileBankApp element directly under the
        /// root, with no wrapper element around the list.
        /// </summary>
        [XmlElement("EfileBankApp")]
        public List<TransmissionManifestReturnBundleEFileBankApp> EfileBankApps { get; set; }

        public TransmissionManifestReturnBundleJFile JFile { get; set; }
        public TransmissionManifestReturnBundleEFileAttachment EFileAttachment { get; set; }

        public ReturnBundle()
        {
            EfileBankApps = new List<TransmissionManifestReturnBundleEFileBankApp>();
        }

        string IReturnBundleParams.TaxpayerTin
        {
            get { return TIN; }
        }

        string IReturnBundleParams.TaxpayerName
        {
            get { return Name; }
        }

        string IReturnBundleParams.ClientReturnId
        {
            // Formatted with the invariant culture, so 42 reads back as "42" whatever the current
            // culture is.
            get { return ClientReturnId.ToString(CultureInfo.InvariantCulture); }
        }
    }
}
