using System;
using System.Data;
using System.IO;

namespace Common.ConvertClasses
{
    // The clients' table, kept as <Name>.xml in the database folder. All columns are strings;
    // the EFile column is DBNull when the client has no file in the transmit folder.
    public class WClientDB
    {
        public DataTable dt;
        private String FileName;

        private static readonly String[] Columns = {
            "SSN", "SpouseSSN", "Selected", "EFile", "Name", "SpouseName", "FilingJointly",
            "Form", "SentBy", "Posted", "Updated", "ErrorCode", "ConfirmationNumber" };

        public WClientDB(String Folder, String Name)
        {
            Directory.CreateDirectory(Folder);
            FileName = Path.Combine(Folder, Name + ".xml");

            dt = new DataTable(Name);
            foreach (String c in Columns)
            {
                dt.Columns.Add(c, typeof(String)).DefaultValue = "";
            }
            dt.Columns[3].DefaultValue = DBNull.Value;

            if (File.Exists(FileName))
            {
                dt.ReadXml(FileName);
            }
        }

        public void SaveToDisk()
        {
            dt.WriteXml(FileName, XmlWriteMode.WriteSchema);
        }
    }
}
