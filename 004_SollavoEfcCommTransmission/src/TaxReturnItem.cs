/*
 * Wraps the tax return export as a package item.
 */
using System;
using System.Runtime.InteropServices;
namespace Sollavo.Efc.Comm.Transmission
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("dee43130-ede1-462a-821e-ffe917bb488a")]
	public class TaxReturnItem : PackageItem
	{
		protected override string FilenamePrefix
		{
			get
			{
				return "TaxReturn";
			}
		}

		internal TaxReturnItem( IInAdaptor itemData )
			:base(itemData)
		{

		}

		/// <summary>
		/// Package accepts one such entry per bundle and throws "Multiple return exports defined"
		/// on a second.
		/// </summary>
		internal override object ToReturnBundleItemManifest()

		{
			return new Sollavo.Efc.WebServiceComms.TransmissionManifestReturnBundleReturnExport
							{ArchiveFilename = archiveFilename };
		}
	}
}
