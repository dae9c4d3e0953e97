using System.Globalization;

using Sollavo.Efc.WebServiceComms;
using Sollavo.Efc.ArchiveUtils.Zip;

namespace Sollavo.Efc.Comm.Transmission
{
	/// <summary>
	/// A transmission item which all items are composed of
	/// </summary>
	public abstract class PackageItem
	{
		protected byte[] itemData;
		protected string archiveFilename;


		public byte[] ItemData
		{
			get
			{
				return itemData;
			}
		}


		public string ArchiveFilename
		{
			get
			{
				return archiveFilename;
			}
		}

		protected abstract string FilenamePrefix{get;}

		protected PackageItem()
		{
		}

		public PackageItem(IInAdaptor itemData)
		{
			this.itemData = itemData.ReadFromAdaptor();
		}

	

		/// <summary>
		/// assigns the archive filename irrespective of the package item
		/// </summary>
		/// <param name="index"></param>
		internal void SetArchiveFilename(int index)
		{
			this.archiveFilename = FilenamePrefix + index.ToString("00#", NumberFormatInfo.InvariantInfo);
		}


		/// <summary>
		/// To be implemented in overrides.
		/// Create the proper Manifest Class
		/// </summary>
		/// <returns></returns>
		internal abstract object ToReturnBundleItemManifest();
	}
}
