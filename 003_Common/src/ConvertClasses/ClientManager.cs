using System;
using System.Data;
using System.IO;
using System.Xml;
using Common.DebugClasses;

namespace Common.ConvertClasses
{
    // Reads the EFiles (*.xml) of the transmit folder into the clients' table. An EFile:
    //   <PR_1040>
    //     <SoftwareID>..</SoftwareID>
    //     <Taxpayer><SSN>581234567</SSN><Name>..</Name></Taxpayer>
    //     <Spouse><SSN>..</SSN><Name>..</Name></Spouse>
    //     <FilingJointly>Y</FilingJointly>
    //     <Form>L</Form>  (L long form, S short form)
    //     ...the return...
    //   </PR_1040>
    // named like EFile_N38U581234567PR.xml: a status letter ("N" new) before 38U<SSN>PR.xml, made "A" once accepted.
    // A client is found by SSN, so a send's result stays with it when its file is read again.
    public class ClientManager
    {
        public Boolean FillItemsDatabase(WClientDB db, String Folder, Boolean bSubFolders)
        {
            if (db == null)
            {
                db = ConvertHelper.DBClients;
            }

            foreach (DataRow dr in db.dt.Rows)
            {
                dr[3] = DBNull.Value;
            }

            String[] files;
            try
            {
                files = Directory.GetFiles(Folder, "*.xml", bSubFolders ? SearchOption.AllDirectories : SearchOption.TopDirectoryOnly);
            }
            catch
            {
                Log.WriteLine("ERROR[FillItemsDatabase]: Can't read folder: \"{0}\"", Folder);
                return false;
            }
            Array.Sort(files);

            foreach (String f in files)
            {
                XmlDocument doc = new XmlDocument();
                try
                {
                    doc.Load(f);
                }
                catch
                {
                    Log.WriteLine("ERROR[FillItemsDatabase]: Can't read EFile: \"{0}\"", f);
                    continue;
                }

                String ssn = gv(doc, "/PR_1040/Taxpayer/SSN");
                if (ssn.Length <= 0)
                {
                    continue;
                }

                DataRow row = null;
                foreach (DataRow dr in db.dt.Rows)
                {
                    if (ssn.Equals(dr[0]))
                    {
                        row = dr;
                        break;
                    }
                }
                if (row == null)
                {
                    row = db.dt.NewRow();
                    row[0] = ssn;
                    row[2] = "0";
                    db.dt.Rows.Add(row);
                }

                row[1] = gv(doc, "/PR_1040/Spouse/SSN");
                row[3] = f;
                row[4] = gv(doc, "/PR_1040/Taxpayer/Name");
                row[5] = gv(doc, "/PR_1040/Spouse/Name");
                row[6] = gv(doc, "/PR_1040/FilingJointly");
                row[7] = gv(doc, "/PR_1040/Form");
                row[9] = File.GetLastWriteTime(f).ToString("yyyyMMddHHmmssff");
                if (row[10].ToString().Length <= 0)
                {
                    row[10] = row[9];
                }
            }
            return true;
        }

        private String gv(XmlDocument doc, String Path)
        {
            XmlNode node = doc.SelectSingleNode(Path);
            if (node == null)
            {
                return "";
            }
            return node.InnerText.Trim();
        }
    }
}
