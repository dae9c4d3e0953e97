using System;
using System.Collections.Generic;
using Sollavo.Efc.WebServiceComms;

namespace Sollavo.Efc.Comm.Transmission
{
    /// <summary>
    /// Represents a list of ReturnBundle objects for manifest generation
    /// </summary>
    public class ReturnBundleList : List<ReturnBundle>
    {
        /// <summary>
        /// Assigns the filenames to the items in the bundles
        /// </summary>
        /// <param name="filenameCount">The index of the current file</param>
        internal void AssignFilenames(ref int filenameCount)
        {
            foreach (ReturnBundle bundle in this)
            {
                bundle.AssignFileNames(ref filenameCount);
            }
        }

        /// <summary>
        /// Converts the bundles to an array of type TransmissionManifestReturnBundle
        /// </summary>
        /// <returns>An array of ReturnBundleManifests representing the bundles</returns>
        internal TransmissionManifestReturnBundle[] ToReturnBundleArray()
        {
            // count may return as zero, so create 0 element list if this is the case
            TransmissionManifestReturnBundle[] manifestBundlesList = new TransmissionManifestReturnBundle[Count];

            Int32 index = 0;
            foreach (ReturnBundle bundle in this)
            {
                manifestBundlesList[index++] = bundle.ToBundleManifest();
            }

            return manifestBundlesList;
        }

        /// <summary>
        /// Adds the items from the bundles to the zip by writing them to the stream
        /// </summary>
        /// <param name="archive">The archive to which the items belong</param>
        internal void AddFilesToArchive(IArchiveBuilderWrapper archive)
        {
            foreach (ReturnBundle returnBundle in this)
            {
                returnBundle.BuildArchive(archive);
            }
        }

        /// <summary>
        /// Populates the list with objects found in the provided bundleManifest
        /// arrays and the provided archive.
        /// </summary>
        /// <param name="bundleManifests">The list of bundle manifests used for constructing the bundles in the package</param>
        /// <param name="archive">The archive that was extracted from the file specified in the package manifest</param>
        internal void CreateBundlesFromManifest(TransmissionManifestReturnBundle[] bundleManifests, IArchiveExtractorWrapper archive)
        {
            if (bundleManifests != null)
            {
                foreach (TransmissionManifestReturnBundle bundleManifest in bundleManifests)
                {
                    this.Add(new ReturnBundle().SetDataManifest(bundleManifest, archive));
                }
            }
        }
    }
}
