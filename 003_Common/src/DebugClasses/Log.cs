using System;
using System.IO;

namespace Common.DebugClasses
{
    // The program's text log: appends to the file ISSLog.LogSetup names; writes nothing before it.
    public class Log
    {
        public static String FileName;

        public static void Write(String text)
        {
            if (FileName == null)
            {
                return;
            }
            try
            {
                File.AppendAllText(FileName, text);
            }
            catch
            {
            }
        }

        public static void WriteLine(String format, params Object[] args)
        {
            Write(String.Format(format, args) + Environment.NewLine);
        }
    }
}
