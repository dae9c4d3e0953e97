/*
 * Wraps one named attachment as a package item. It takes its bytes either from caller content
 * through an IInAdaptor or from an archive entry named in a manifest. It converts back to a
 * manifest attachment entry.
 */
using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
    [ComVisible( true )]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("593DA5C5-0001-4278-B610-E80C8A7C14C3")]
	public class AttachmentItem : PackageItem
	{
		string name;

		protected override string FilenamePrefix
		{
			get
			{
				return "Attachment";
			}
		}

		public string Name
		{
			get
			{
				return name;
			}
			
		}


		internal AttachmentItem(string name, IInAdaptor itemData  )
			:base( itemData )
		{
			this.name = name;
			// Reads the adaptor's bytes now, so the item keeps the content itself rather than the
			// adaptor.
			this.itemData = itemData.ReadFromAdaptor();
		}

        /// <summary>
        /// This is the consturcotr that is used when getting the values from a mainifest file
        /// </summary>
        /// <param name="manifestBundle"></param>
        /// <param name="archive"></param>
        internal AttachmentItem(TransmissionManifestReturnBundleEFileAttachment manifestBundle, IArchiveExtractorWrapper archive )
        {
            name = manifestBundle.Filename;

            this.archiveFilename = manifestBundle.ArchiveFilename;

            // archiveFilename must be set first, since it names the archive entry read here.
            itemData = archive.GetFileBytes(archiveFilename);


        }

		internal override object ToReturnBundleItemManifest()
        {
            return new TransmissionManifestReturnBundleEFileAttachment()
            {
                Filename = Name,
				ArchiveFilename= ArchiveFilename
            };
		}

	}
}
