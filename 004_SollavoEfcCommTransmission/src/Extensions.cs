using System.IO;
using System.Text;
using System.Xml;
using System.Xml.Serialization;

using Sollavo.Efc.Comm.Transmission;
using ReturnBundle = Sollavo.Efc.WebServiceComms.ReturnBundle;

namespace Sollavo.Efc.TransmissionUtils.Extensions
{
    /// <summary>
    /// XML and parameter helpers used by Package
    /// </summary>
    public static class TransmissionExtensions
    {
        /// <summary>
        /// Loads the XML held in the bytes
        /// </summary>
        public static XmlDocument ToXmlDocument(this byte[] xml)
        {
            XmlDocument document = new XmlDocument();
            using (MemoryStream stream = new MemoryStream(xml))
            {
                document.Load(stream);
            }
            return document;
        }

        /// <summary>
        /// Writes the document to a new stream, positioned at its start
        /// </summary>
        public static MemoryStream WriteToStream(this XmlDocument document)
        {
            MemoryStream stream = new MemoryStream();
            document.Save(stream);
            stream.Position = 0;
            return stream;
        }

        /// <summary>
        /// Serializes the parameters, as their own type, into an XML document
        /// </summary>
        public static XmlDocument Serialize(this IPackageParams packageParams)
        {
            XmlSerializer serializer = new XmlSerializer(packageParams.GetType());
            using (MemoryStream stream = new MemoryStream())
            {
                serializer.Serialize(stream, packageParams);
                return stream.ToArray().ToXmlDocument();
            }
        }

        /// <summary>
        /// The document as indented UTF-8 text
        /// </summary>
        public static byte[] ToReadableXML(this XmlDocument document)
        {
            XmlWriterSettings settings = new XmlWriterSettings { Encoding = Encoding.UTF8, Indent = true };
            using (MemoryStream stream = new MemoryStream())
            {
                using (XmlWriter writer = XmlWriter.Create(stream, settings))
                {
                    document.Save(writer);
                }
                return stream.ToArray();
            }
        }

        /// <summary>
        /// Fills the package-level values of a bundle manifest
        /// </summary>
        public static void Populate(this IPackageParams packageParams, ReturnBundle manifest)
        {
            manifest.XmitClientId = packageParams.XmitClientId;
            manifest.ProductId = packageParams.ProductId;
            manifest.ProductVersion = packageParams.ProductVersion;
        }

        /// <summary>
        /// Fills the taxpayer's values of a bundle manifest
        /// </summary>
        public static void PopulateReturnDetail(this IReturnBundleParams bundleParams, ReturnBundle manifest)
        {
            manifest.TIN = bundleParams.TaxpayerTin;
            manifest.Name = bundleParams.TaxpayerName;
            manifest.TaxYear = bundleParams.TaxYear;
        }
    }
}
