/*
 * Base for every item placed in a transmission package, holding the item's bytes and its file name
 * inside the archive. A builder numbers the items with SetFilename through a shared counter, then
 * each item writes its bytes under that name and supplies its manifest entry through
 * ToReturnBundleItemManifest.
 */
using System;

using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("6ab56fad-cd01-4690-bc29-624ed02a0496")
    ]
    public abstract partial class PackageItem
    {
        protected string archiveFilename;
        protected byte[] itemData;

        public static Type ManifestType = typeof(Object);

        abstract internal object ToReturnBundleItemManifest();

        /// <summary>
        /// Takes the counter by reference so that successive items get successive numbers; with a
        /// "Mail" prefix and count 3 the name is "Mail3.bin" and count becomes 4.
        /// </summary>
        internal virtual string SetFilename(ref int count)
        {
            archiveFilename = FilenamePrefix + count.ToString() + FilenameExtension;
            count++;
            return archiveFilename;
        }

        protected virtual string FilenamePrefix
        {
            get { return "BundleItem"; }
        }

        protected virtual string FilenameExtension
        {
            get { return ".bin"; }
        }

        // Properties

        public string ArchiveFilename
        {
            get { return this.archiveFilename; }
            internal set { this.archiveFilename = value; }
        }

        public Byte[] ItemData
        {
            get { return this.itemData; }
            set { itemData = value; }
        }

        //Constructors

        internal PackageItem(IInAdaptor itemData)
        {
            // The adaptor is read once here, and later changes to its source do not reach this
            // item.
            this.itemData = itemData.ReadFromAdaptor();
        }

        internal PackageItem()
        {
        }

        /// <summary>
        /// Uses the name set by SetFilename, so calling this first would add the bytes under a null
        /// name.
        /// </summary>
        internal virtual void AddFileToArchive(IArchiveBuilderWrapper archive)
        {
            archive.Add(this.ArchiveFilename, this.ItemData);
        }
    }
}
