using System;
using System.Collections;

namespace Common.UI
{
    public class ETIESendErrorLog
    {
        private static ArrayList al;

        public static void Init()
        {
            al = new ArrayList();
        }

        public static void Clear()
        {
            al.Clear();
        }

        public static void View()
        {
            frmSendReport f = new frmSendReport(al);
            f.ShowDialog();
            f.Dispose();
        }

        public static Int32 Count()
        {
            return al.Count;
        }

        public static void Add(String SSN, String ErrorCode, String ErrorText)
        {
            String[] entry;
            entry = new String[3];
            entry[0] = SSN;
            entry[1] = ErrorCode;
            entry[2] = ErrorText;

            al.Add(entry);
        }
    }
}
