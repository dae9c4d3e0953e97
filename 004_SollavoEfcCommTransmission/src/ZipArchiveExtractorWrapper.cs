/*
 * Reads named files out of a zip stream for the manifest loaders, through an
 * ArchiveEntryCollectionZip bound to that stream.
 */
using System;
using System.IO;

namespace Sollavo.Efc.Comm.Transmission
{
    internal partial class ZipArchiveExtractorWrapper : IArchiveExtractorWrapper
    {
        private ArchiveUtils.Zip.ArchiveEntryCollectionZip entryCollection;

        internal ZipArchiveExtractorWrapper(Stream archiveStream)
        {
            entryCollection = new ArchiveUtils.Zip.ArchiveEntryCollectionZip();
            entryCollection.Archive = archiveStream;
        }

        #region IArchiveExtractorWrapper Members

        public ByteArrayIn GetByteArrayIn(string filename)
        {
            // Wraps the named entry's bytes from GetFileBytes in a ByteArrayIn adaptor.
            return InOutAdaptorFactory.CreateByteArrayIn(GetFileBytes(filename));
        }

        public System.IO.Stream GetFileStream(string filename)
        {
            foreach (ArchiveUtils.ArchiveEntry e in entryCollection)
            {
                // Names match case-insensitively under the current culture, and the first matching
                // entry wins.
                if (String.Equals(e.Name, filename, StringComparison.CurrentCultureIgnoreCase))
                {
                    MemoryStream ms = new MemoryStream();
                    e.Read(ms);
                    // Rewinds the copy so callers read from the start.
                    ms.Position = 0;
                    return ms;
                }
            }

            // Reached only when no entry matches.
            throw new FileNotFoundException(String.Format("File not found in archive: {0}", filename));
        }
        #endregion
    }
}
