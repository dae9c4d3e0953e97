/*
 * Converts a list of VersionItem entries into the manifest's version array, one element per item
 * in list order, using each item's ToVersionDataManifest.
 */
using System.Collections.Generic;


namespace Sollavo.Efc.Comm.Transmission
{ 
	internal class VersionItemList : List<VersionItem>
	{
		public WebServiceComms.TransmissionManifestReturnBundleEFileVersion[] ToVersionDataArray()
		{
			// An empty list yields a zero-length array rather than null.
			WebServiceComms.TransmissionManifestReturnBundleEFileVersion[] dataArray =
				new WebServiceComms.TransmissionManifestReturnBundleEFileVersion[this.Count];

			for (int i = 0; i < this.Count; i++)
			{
				dataArray[i] = this[i].ToVersionDataManifest();
			}
			return dataArray;
		}
	}
}
