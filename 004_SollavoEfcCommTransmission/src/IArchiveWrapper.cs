/*
 * Declares the archive operations the transmission code uses: building an archive from named
 * entries and reading named entries back.
 */
using System.IO;

using ArchiveBuilderTypes = Sollavo.Efc.ArchiveUtils;

namespace Sollavo.Efc.Comm.Transmission
{
    /// <summary>
    /// This interface is internal, and ZipArchiveBuilderWrapper implements it.
    /// </summary>
    internal interface IArchiveBuilderWrapper
    {
    
        void Add(string filename, Stream stream);

        void Add(string filename, byte[] bytes);


        byte[] ToBytes();

        Stream ToStream();
    }

    /// <summary>
    /// Interface for an ArchiveExtractor
    /// </summary>
    public interface IArchiveExtractorWrapper
    {
         byte[] GetFileBytes(string filename);

		Stream GetFileStream(string filename);

		ByteArrayIn GetByteArrayIn(string filename);
    }
}
