/*
 * Wraps J file content as a package item that carries no fields of its own.
 */
using System;
using System.Runtime.InteropServices;
namespace Sollavo.Efc.Comm.Transmission
{
	[ClassInterface(ClassInterfaceType.AutoDual)]
	[ComVisible(true)]
	[Guid("c888d0ae-cc61-4415-8b1c-428f8974b025")]
	public class JFileItem : PackageItem
	{
		protected override string FilenamePrefix
		{
			get
			{
				return "JFile";
			}
		}

		internal JFileItem( IInAdaptor itemData )
			:base(itemData)
		{
		}

		/// <summary>
		/// Package stores this entry in the bundle's single JFile slot.
		/// </summary>
		internal override object ToReturnBundleItemManifest()
		{
			return new Sollavo.Efc.WebServiceComms.TransmissionManifestReturnBundleJFile
			{
				ArchiveFilename = archiveFilename
			};
		}
	}

}
