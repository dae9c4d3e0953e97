using System;
using System.Collections.Generic;
using System.IO;

using Sollavo.Efc.ArchiveUtils.Zip;

 
namespace Sollavo.Efc.Comm.Transmission
{
    internal class ZipArchiveExtractorWrapper : IArchiveExtractorWrapper, IDisposable
    {
        ArchiveExtractorZip _extractor;

        /// <summary>
        /// Initializes a new instance of the <see cref="ZipArchiveExtractorWrapper"/> class.
        /// </summary>
        /// <param name="file">The file.</param>
        public ZipArchiveExtractorWrapper(byte[] file)
        {
            MemoryStream zipFileStream = new MemoryStream();
           
            zipFileStream.Write(file, 0, file.Length);
            _extractor=  new ArchiveExtractorZip( zipFileStream );           
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="ZipArchiveExtractorWrapper"/> class.
        /// </summary>
        /// <param name="file">The file.</param>
        public ZipArchiveExtractorWrapper(ByteArrayIn file)
        {
            MemoryStream zipFileStream = new MemoryStream();
            byte[] byteArray = file.ReadFromAdaptor();

            zipFileStream.Write(byteArray, 0, byteArray.Length);
            zipFileStream.Flush();
            _extractor = new ArchiveExtractorZip(zipFileStream);
        }

        #region IArchiveExtractor Members
        public byte[] GetFileBytes(string filename)
        {
            byte[] bytes;
            using (Stream fileStream = GetFileStream(filename))
            using (MemoryStream memoryStream = new MemoryStream())
            {
                CommonUtils.Utilities.CopyTo(fileStream, memoryStream);
                bytes = memoryStream.ToArray();
            }
            return bytes;
        }

		public Stream GetFileStream(string filename)
		{
			return _extractor.FindFile(filename);
		}

        /// <summary>
        /// Get the file as a byte array
        /// </summary>
        /// <param name="filename">Name of the file to get</param>
        /// <returns>the byte array</returns>
        public ByteArrayIn GetByteArrayIn(string filename)
        {
			return new ByteArrayIn(GetFileBytes(filename));
        }


        #endregion       
        #region IDisposable Members

        public void Dispose()
        {
            this._extractor.Dispose();            
        }

        #endregion
    }
}
