/*
 * Creates the input and output adaptor objects over byte arrays, streams and files, in two forms
 * that build the same types with the same arguments. The COM-visible class offers the methods as
 * instance members, and the static class offers them to .NET callers without an instance.
 */
using System.IO;

using System.Runtime.InteropServices;

namespace Sollavo.Efc.Comm.Transmission
{
    [
    ClassInterface(ClassInterfaceType.AutoDual),
    ComVisible(true),
    GuidAttribute("FC3C6229-D569-40c0-B265-93BB378C3E3F")
    ]
    public class InOutAdaptorInteropFactory
    {
        /// <summary>
        /// Instance methods here because COM clients cannot call static members; each one only
        /// forwards its argument to the matching constructor.
        /// </summary>
        public ByteArrayIn CreateByteArrayIn(byte[] inputArray)
        {
            return new ByteArrayIn(inputArray);
        }

        public ByteArrayOut CreateByteArrayOut()
        {
            return new ByteArrayOut();
        }

        /// <summary>
        /// The stream is handed to StreamIn as it is; this factory neither opens nor disposes it.
        /// </summary>
        public StreamIn CreateStreamIn(Stream incomingStream)
        {
            return new StreamIn(incomingStream);
        }

        public StreamOut CreateStreamOut()
        {
            return new StreamOut();
        }

        /// <summary>
        /// Only the file name is passed on, and the factory itself does not touch the file system.
        /// </summary>
        public FileIn CreateFileIn(string filename)
        {
            return new FileIn(filename);
        }

        public FileOut CreateFileOut(string filename)
        {
            return new FileOut(filename);
        }
    }

    /// <summary>
    /// Static counterpart of InOutAdaptorInteropFactory, so .NET code can create the same adaptors
    /// without first creating a factory instance.
    /// </summary>
    public static class InOutAdaptorFactory
    {
        public static ByteArrayIn CreateByteArrayIn(byte[] inputArray)
        {
            return new ByteArrayIn(inputArray);
        }

        public static ByteArrayOut CreateByteArrayOut()
        {
            return new ByteArrayOut();
        }

        public static StreamIn CreateStreamIn(Stream incomingStream)
        {
            return new StreamIn(incomingStream);
        }

        public static StreamOut CreateStreamOut()
        {
            return new StreamOut();
        }

        public static FileIn CreateFileIn(string filename)
        {
            return new FileIn(filename);
        }

        public static FileOut CreateFileOut(string filename)
        {
            return new FileOut(filename);
        }
    }

}
