using System;
using System.IO;

namespace Sollavo.Efc.Comm.Transmission
{
    /// <summary>
    /// Represents a stream out adaptor for the library, includes adaptors to byte arrays and other low-level data types
    /// </summary>
    [System.Runtime.InteropServices.Guid("993B0345-1B7F-48e4-AD04-0820046C2BBC")]
    [System.Runtime.InteropServices.ComVisible(true)]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class StreamOut : IOutAdaptor
    {
        private Stream _stream;

        /// <summary>
        /// The internal stream
        /// </summary>
        public Stream Stream
        {
            get { return _stream; }
        }

        /// <summary>
        /// Creates a new StreamOut
        /// </summary>
        public StreamOut()
        {}

        /// <summary>
        /// Writes the stream back to the adaptor
        /// </summary>
        /// <param name="input">The stream to write to the adaptor</param>
        public void WriteToAdaptor(Stream input)
        {
            _stream = input;
        }
    }
}
