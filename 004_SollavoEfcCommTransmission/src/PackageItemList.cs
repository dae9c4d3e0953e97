/*
 * Extends the list of package items with helpers that name every item, turn the first or all items
 * of a given runtime type into manifest entries, rebuild items from manifest arrays, and add each
 * item's files to an archive.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;


namespace Sollavo.Efc.Comm.Transmission
{
    internal class PackageItemList : List<PackageItem>
    {
        internal void AssignFilenames(ref int filenameCount)
        {
            foreach (PackageItem item in this)
                item.SetFilename(ref filenameCount);
        }

        private PackageItem GetFirst<J>() where J : PackageItem
        {
            foreach (PackageItem item in this)
            {
                if (item is J)
                    return item;
            }            
            return null;
        }

		internal T GetFirstBundleItemManifest<T, J>() where J : PackageItem
		{
			PackageItem item = GetFirst<J>();
			// With no item of type J, returns default(T), which is null for a reference manifest
			// type.
			if (item == null)
				return default(T);
			else
				return (T)item.ToReturnBundleItemManifest();
		}

        internal T[] GetAllBundleItemManifests<T, J>() where J : PackageItem
        {
            ArrayList list = new ArrayList();
            foreach (PackageItem item in this)
            {
            	if (item is J)
            		list.Add(item.ToReturnBundleItemManifest());
            }
            // With no matching items, the typed ToArray gives an empty array.
            return (T[])list.ToArray(typeof(T));
        }

        internal void CreatePackageItemsFromManifest<T, J>(T[] bundleManfests, IArchiveExtractorWrapper archive)
        {
            // A null manifest array adds nothing.
            if (bundleManfests != null)
            {
				PackageItem item;
                foreach (T manifest in bundleManfests)
                {
					// NonPublic binding lets this reach J's internal (manifest, archive)
					// constructor; a J without such a constructor makes CreateInstance throw.
					item = (PackageItem)Activator.CreateInstance(typeof(J), BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, new object[]{manifest, archive}, null);
					this.Add(item);
                }
            }
        }

		internal void BuildArchive(IArchiveBuilderWrapper archive)
		{
			foreach(PackageItem item in this)
			{
				// Null entries are skipped.
				if (item != null)
					item.AddFileToArchive(archive);
			}
		}
    }
}
