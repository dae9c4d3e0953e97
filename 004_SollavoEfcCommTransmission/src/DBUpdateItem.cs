/*
 * Represents a database update as a package item whose data comes entirely from the base class; it
 * adds only its own filename prefix and a manifest entry.
 */
using System;
using System.Runtime.InteropServices;
using Sollavo.Efc.ArchiveUtils;
using Sollavo.Efc.ArchiveUtils.Zip;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
	[Guid("674b865d-36f2-4cc1-b863-68193d1e7144")]
	[ComVisible(true)]
	[ClassInterface(ClassInterfaceType.AutoDual)]
	public class DBUpdateItem : PackageItem
	{
		#region constructors

		internal DBUpdateItem(IInAdaptor itemData)
			: base(itemData)
		{
		}
		#endregion

		#region notimplemented (abstract) members

		protected override string FilenamePrefix
		{
			get { return "DBUpdate"; }
		}

		internal override object ToReturnBundleItemManifest()
		{
			// The manifest carries just the archive filename; no other fields are set.
			TransmissionManifestReturnBundleDBUpdate manifest = new TransmissionManifestReturnBundleDBUpdate();
			manifest.ArchiveFilename = archiveFilename;

			return manifest;
		}
		#endregion
	}
}
