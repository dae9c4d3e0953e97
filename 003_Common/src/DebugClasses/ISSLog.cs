using System;
using System.IO;

namespace Common.DebugClasses
{
    public class ISSLog
    {
        // Starts the log of this run in PREF_Send.log beside the program.
        public static void LogSetup()
        {
            Log.FileName = Path.Combine(ConvertHelper.ApplicationPath, "PREF_Send.log");
            Log.WriteLine("INFO: {0} started {1}", ConvertHelper.GetFormTitle(), DateTime.Now);
        }
    }
}
