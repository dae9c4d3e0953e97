using System.Globalization;

using Sollavo.Efc.WebServiceComms;
using Sollavo.Efc.ArchiveUtils.Zip;

namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// A transmission item which all items are composed of
	/// </summary>
	public abstract partial class PackageItem
	{
		/// <summary>
		/// assigns the archive filename irrespective of the package item
		/// </summary>
		/// <param name="index"></param>
		internal void SetArchiveFilename(int index)
		{
			this.archiveFilename = FilenamePrefix + index.ToString("00#", NumberFormatInfo.InvariantInfo);
		}
	}
}
