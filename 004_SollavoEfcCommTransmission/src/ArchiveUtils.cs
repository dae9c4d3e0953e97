using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;

namespace Sollavo.Efc.ArchiveUtils
{
    /// <summary>
    /// A file held in an archive
    /// </summary>
    public class ArchiveEntry
    {
        private readonly ZipArchiveEntry entry;

        internal ArchiveEntry(ZipArchiveEntry entry)
        {
            this.entry = entry;
        }

        /// <summary>
        /// The name of the file in the archive
        /// </summary>
        public string Name
        {
            get { return entry.FullName; }
        }

        /// <summary>
        /// Writes the file's uncompressed contents to the output stream
        /// </summary>
        public void Read(Stream output)
        {
            using (Stream input = entry.Open())
            {
                CommonUtils.Utilities.CopyTo(input, output);
            }
        }
    }
}

namespace Sollavo.Efc.ArchiveUtils.Zip
{
    /// <summary>
    /// Writes files into a zip archive on a stream
    /// </summary>
    public class ArchiveBuilderZip
    {
        private readonly ZipArchive archive;

        public ArchiveBuilderZip(Stream output)
        {
            archive = new ZipArchive(output, ZipArchiveMode.Create, true);
        }

        /// <summary>
        /// Adds a file holding the input stream from its current position to its end
        /// </summary>
        public void Add(string name, Stream input)
        {
            using (Stream entryStream = archive.CreateEntry(name).Open())
            {
                CommonUtils.Utilities.CopyTo(input, entryStream);
            }
        }

        /// <summary>
        /// Finishes the archive; the output stream stays open
        /// </summary>
        public void Close()
        {
            archive.Dispose();
        }
    }

    /// <summary>
    /// The entries of the zip archive held in the Archive stream
    /// </summary>
    public class ArchiveEntryCollectionZip : IEnumerable<ArchiveEntry>, IDisposable
    {
        private Stream archiveStream;
        private ZipArchive archive;

        public Stream Archive
        {
            get { return archiveStream; }
            set
            {
                Dispose();
                archiveStream = value;
                archive = new ZipArchive(value, ZipArchiveMode.Read, true);
            }
        }

        public IEnumerator<ArchiveEntry> GetEnumerator()
        {
            foreach (ZipArchiveEntry entry in archive.Entries)
            {
                yield return new ArchiveEntry(entry);
            }
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }

        public void Dispose()
        {
            if (archive != null)
            {
                archive.Dispose();
                archive = null;
            }
        }
    }

    /// <summary>
    /// Reads the zip archive held in a stream
    /// </summary>
    public class ArchiveExtractorZip : ArchiveEntryCollectionZip
    {
        public ArchiveExtractorZip(Stream archiveStream)
        {
            Archive = archiveStream;
        }
    }
}
