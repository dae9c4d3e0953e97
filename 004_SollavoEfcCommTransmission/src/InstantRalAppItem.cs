/*
 * Wraps an InstantRAL application's input data as a package item and gives its manifest entry,
 * which records only the item's archive filename.
 */
using System;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    /// <summary>
    /// Represents an item for the submission of an InstantRAL application
    /// </summary>
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("e9173c7c-bd71-4430-aec0-3a88a5e7b7b8")]
    [System.Runtime.InteropServices.ComVisible(true)]
    public class InstantRalAppItem : PackageItem
    {
        //store off the prefix for the filename
        protected override string FilenamePrefix
        {
            get
            {
                return "InstantRAL";
            }
        }

        /// <summary>
        /// The adaptor is passed straight to the base class, and the internal constructor keeps
        /// code outside this assembly from creating items.
        /// </summary>
        internal InstantRalAppItem(IInAdaptor itemData) : base(itemData)
        {
            
        }

        internal override object ToReturnBundleItemManifest()
        {
            // The package's BuildPackage assigns filenames before it builds the manifest, so
            // archiveFilename is expected to be set by the time this runs.
            return new WebServiceComms.TransmissionManifestReturnBundleEFileIRALApp()
            {
                ArchiveFilename = archiveFilename,
            };
        }
    }
}
