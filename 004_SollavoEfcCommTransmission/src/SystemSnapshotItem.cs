/*
 * Wraps system snapshot content as a package item with no fields of its own.
 */
using Sollavo.Efc.WebServiceComms;

using System;
using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission {
	[ComVisible( true )]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    [Guid("3b0d0e68-9272-40e7-8b0c-45087c215956")]
	public class SystemSnapshotItem : PackageItem
    {

		protected override string FilenamePrefix { 
			get 
			{
			return "SystemSnapshot";
			}
		}

		internal SystemSnapshotItem( IInAdaptor itemData )
			:base(itemData)
		{
		}
		/// <summary>
		/// The entry carries only the archive filename that the package assigned to this item
		/// through SetArchiveFilename.
		/// </summary>
		internal override object ToReturnBundleItemManifest()
		{
			return new TransmissionManifestSystemSnapshot()
			{
				ArchiveFilename = archiveFilename
			};
		}

	}
}
