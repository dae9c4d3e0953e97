using System.IO;

namespace Sollavo.Efc.CommonUtils
{
    /// <summary>
    /// Stream helpers shared by the transmission classes
    /// </summary>
    public static class Utilities
    {
        /// <summary>
        /// Copies the input stream, from its current position to its end, into the output stream
        /// </summary>
        public static void CopyTo(Stream input, Stream output)
        {
            input.CopyTo(output);
        }
    }
}
