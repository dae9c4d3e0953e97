/*
 * Collects per-client send errors in a static list of three-string entries (identifier and name,
 * code, message) and shows them in frmSendReport. Init must be called before any other member, and
 * it discards earlier entries.
 */
using System;
using System.Collections;

namespace Common.UI
{
    public class ETIESendErrorLog
    {
        private static ArrayList entries;

        public static void Init()
        {
            entries = new ArrayList();
        }

        public static void Clear()
        {
            entries.Clear();
        }

        public static void View()
        {
            frmSendReport f = new frmSendReport(entries);
            f.ShowDialog();
            f.Dispose();
        }

        public static Int32 Count()
        {
            return entries.Count;
        }

        public static void Add(String SSN, String ErrorCode, String ErrorText)
        {
            String[] entry;
            entry = new String[3];
            entry[0] = SSN;
            entry[1] = ErrorCode;
            entry[2] = ErrorText;

            entries.Add(entry);
        }
    }
}
