/*
 * Builds the zip extractor over an in-memory copy of the archive, taken from either a byte array
 * or a ByteArrayIn adaptor, and reads single entries out as byte arrays. GetFileBytes relies on
 * GetFileStream, defined in the class's other part, to open an entry. Dispose passes disposal on
 * to the ArchiveExtractorZip held in entryCollection.
 */
using System;
using System.Collections.Generic;
using System.IO;

using Sollavo.Efc.ArchiveUtils.Zip;

 
namespace Sollavo.Efc.Comm.Transmission
{
    internal partial class ZipArchiveExtractorWrapper : IArchiveExtractorWrapper, IDisposable
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="ZipArchiveExtractorWrapper"/> class.
        /// </summary>
        /// <param name="file">The file.</param>
        public ZipArchiveExtractorWrapper(byte[] file)
        {
            MemoryStream zipFileStream = new MemoryStream();
           
            zipFileStream.Write(file, 0, file.Length);
            entryCollection = new ArchiveExtractorZip( zipFileStream );           
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ZipArchiveExtractorWrapper"/> class.
        /// </summary>
        /// <param name="file">The file.</param>
        public ZipArchiveExtractorWrapper(ByteArrayIn file)
        {
            MemoryStream zipFileStream = new MemoryStream();
            // The adaptor is read whole into an array before its bytes are copied into the stream.
            byte[] byteArray = file.ReadFromAdaptor();

            zipFileStream.Write(byteArray, 0, byteArray.Length);
            zipFileStream.Flush();
            entryCollection = new ArchiveExtractorZip(zipFileStream);
        }

        #region IArchiveExtractor Members
        public byte[] GetFileBytes(string filename)
        {
            byte[] bytes;
            // Both streams are disposed once the entry has been copied, and the caller receives a
            // plain array that outlives them.
            using (Stream fileStream = GetFileStream(filename))
            using (MemoryStream memoryStream = new MemoryStream())
            {
                CommonUtils.Utilities.CopyTo(fileStream, memoryStream);
                bytes = memoryStream.ToArray();
            }
            return bytes;
        }


        #endregion       
        #region IDisposable Members

        public void Dispose()
        {
            this.entryCollection.Dispose();            
        }

        #endregion
    }
}
