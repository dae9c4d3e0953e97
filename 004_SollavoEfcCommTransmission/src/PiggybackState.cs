/*
 * Holds one piggyback state entry, a client e-file id paired with a jurisdiction, and converts it
 * into the manifest type used by the web service.
 */
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("a8f80700-6300-474e-8952-ca0ea6de78b1")
    ]
    public class PiggybackState
    {
        string clientEfileId;
        Jurisdiction jurisdiction;

        public string ClientEfileId { get { return clientEfileId; } }
        public Jurisdiction Jurisdiction { get { return jurisdiction; } }

        public PiggybackState(string clientEfileIdField, Jurisdiction jurisdictionField)
        {
            clientEfileId = clientEfileIdField;
            jurisdiction = jurisdictionField;
        }

        internal WebServiceComms.TransmissionManifestReturnBundleEFilePiggybackState ToPiggybackManifest()
        {
            // Reads Jurisdiction.EfcType at call time, so the jurisdiction must be non-null or
            // this throws NullReferenceException.
            return new WebServiceComms.TransmissionManifestReturnBundleEFilePiggybackState(){ClientEfileId=this.ClientEfileId, Jurisdiction=this.Jurisdiction.EfcType};
        }
    }
}
