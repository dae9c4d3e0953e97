/*
 * Builds a zip archive in memory from named streams or byte arrays. The archive is closed on the
 * first call to ToBytes or ToStream, after which its finished bytes can be read. Dispose releases
 * the memory stream.
 */
using System;
using Sollavo.Efc.ArchiveUtils.Zip;
using System.IO;
namespace Sollavo.Efc.Comm.Transmission
{
    internal class ZipArchiveBuilderWrapper : IArchiveBuilderWrapper, IDisposable
    {
        ArchiveBuilderZip zipArchive;

        MemoryStream zipStream;
        /// <summary>
        /// Guards CloseZipArchive, so ToBytes and ToStream can both be called without closing the
        /// archive twice.
        /// </summary>
        bool closed;
        /// <summary>
        /// Initializes a new instance of the <see cref="ZipArchiveBuilderWrapper"/> class.
        /// </summary>
        internal ZipArchiveBuilderWrapper()
        {
            zipStream = new MemoryStream();
            zipArchive = new ArchiveBuilderZip(zipStream);
        }

        #region IArchiveBuilder Members

        public void Add(string filename, Stream stream)
        {
            zipArchive.Add(filename, stream);
        }

        public void Add(string filename, byte[] bytes)
        {
            // Wraps the bytes in a MemoryStream, so both overloads share one path.
            zipArchive.Add(filename, new MemoryStream(bytes));
        }

        public byte[] ToBytes()
        {
            CloseZipArchive();
            byte[] buff = new byte[zipStream.Length];
            zipStream.Position = 0;
            zipStream.Read(buff, 0, (int)zipStream.Length);
            return buff;
        }

        private void CloseZipArchive()
        {
            if (!closed)
            {
                this.zipArchive.Close();
                closed = true;
            }
        }

        public Stream ToStream()
        {
            CloseZipArchive();
            zipStream.Position = 0;
            // Returns the internal stream, which Dispose disposes, so callers copy it before
            // disposing, as Package does inside its using blocks.
            return this.zipStream;
        }

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            this.zipStream.Dispose();
        }

        #endregion
    }
}
