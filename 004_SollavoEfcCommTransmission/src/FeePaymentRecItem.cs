/*
 * Represents a fee payment record inside a transmission package: it names its archive file with a
 * "FeePaymentRec" prefix and builds a manifest entry that records only that archive file name.
 */
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("b3b4e33a-e403-40b4-ba98-128aa770e62f")
    ]
    public class FeePaymentRecItem : PackageItem
    {
        protected override string FilenamePrefix
        {
            get { return "FeePaymentRec"; }
        }

        internal FeePaymentRecItem(IInAdaptor itemData)
            : base(itemData)
        {
        }
        internal override object ToReturnBundleItemManifest()
        {
            // Reads archiveFilename at call time, so SetFilename must run first or the manifest
            // carries a null file name.
            return new WebServiceComms.TransmissionManifestFeePaymentRecord() { ArchiveFilename = archiveFilename };
        }
    }
}
