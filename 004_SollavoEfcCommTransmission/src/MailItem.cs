/*
 * Represents a mail message inside a transmission package, holding the EFINs it is addressed to
 * beside its data bytes. An item is built either from an input adaptor before sending or from a
 * received manifest plus the archive it came in. The address list is checked only when
 * ToReturnBundleItemManifest builds the outgoing manifest, so bad EFINs surface at that point
 * rather than when they are added.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("2756ED36-228A-4895-9995-5999B6671EFF")
    ]
    public class MailItem : PackageItem
    {
        /// <summary>
        /// Throws on an empty list or on any entry int.TryParse rejects, for example "12a" or
        /// "9999999999", which exceeds the int range; the delegate returns true only so that
        /// TrueForAll visits every entry.
        /// </summary>
        private void VerifyEFINs(List<string> destEFINs)
        {
            if (destEFINs.Count == 0)
                throw new Exception("MailItem must contain at least one EFIN to send mail to (ToEFIN property)");
            destEFINs.TrueForAll(delegate(string efin)
                {
                    int number;
                    if (!int.TryParse(efin, out number))
                        throw new Exception("Non numeric EFIN found in send to list: " + efin);
                    return true;
                });
        }

        private List<string> _destEFINs = new List<string>();

        /// <summary>
        /// Returns the live list, so entries added through it are also checked and sent.
        /// </summary>
        public IList<string> DestEFINs
        {
            get { return _destEFINs; }
        }

        public void AddDestEFIN(string eFIN)
        {
            _destEFINs.Add(eFIN);
        }

        protected override string FilenamePrefix
        {
            get { return "Mail"; }
        }

        /// <summary>
        /// A null destEFINs array leaves the list empty, so EFINs must then be added before the
        /// manifest is built or VerifyEFINs throws.
        /// </summary>
        internal MailItem(string[] destEFINs, IInAdaptor itemData)
            : base(itemData)
        {
            if (destEFINs != null)
                _destEFINs.AddRange(destEFINs);
        }

        /// <summary>
        /// Uses the parameterless base constructor because the bytes come from the archive, found
        /// by the file name the manifest records, not from an adaptor.
        /// </summary>
        internal MailItem(WebServiceComms.TransmissionManifestMail manifest, IArchiveExtractorWrapper archive)
        {
            _destEFINs.AddRange(manifest.ToEFIN);

            archiveFilename = manifest.ArchiveFilename;
            itemData = archive.GetFileBytes(archiveFilename);
        }

        internal override object ToReturnBundleItemManifest()
        {
            WebServiceComms.TransmissionManifestMail manifest = new WebServiceComms.TransmissionManifestMail();

            // Validation runs before the array copy, so an invalid list throws and no manifest is
            // returned.
            VerifyEFINs(_destEFINs);
            manifest.ToEFIN = _destEFINs.ToArray();

            manifest.ArchiveFilename = archiveFilename;

            return manifest;
        }
    }
}
