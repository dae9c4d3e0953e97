/*
 * Keeps the program's shared state in static fields and sets it up at start. InitConvertHelper
 * must run first: it fixes ApplicationPath, which WConfig.Load needs, loads cfg, may install a
 * certificate policy, finds the icon and string-table resources and creates the ConvertHandler.
 * InitDBs then opens the client database from cfg.DatabaseFolder. The resource helpers read what
 * that setup stored.
 */
using System;
using System.Text;
using System.Windows.Forms;
using System.IO;
using System.Reflection;
using System.Drawing;
using System.Resources;
using System.Threading;
using System.Net;
using Common.ETIE;
using Common.ConvertClasses;

namespace Common
{
    class ConvertHelper
    {
        public static WConfig cfg;
        public static WClientDB DBClients;
        public static SpecialistLogin SLogin;
        public static String ApplicationPath;

        public static UI.ConvertHandler Conv;

        public static String GetFormTitle()
        {
            String s_title = "";

            String sVer = Application.ProductVersion;
            String[] sVtokens = sVer.Split('.');
            if (sVtokens == null)
            {
                s_title = "1";
            }
            if (sVtokens.Length < 1)
            {
                s_title = "1";
            }
            try {
                if (Convert.ToInt32(sVtokens[1]) != 0)
                {
                    s_title = sVtokens[0] + "." + sVtokens[1];
                }
                else
                {
                    s_title = sVtokens[0];
                }
            }
            catch
            {
                s_title = sVtokens[0];
            }
            
            s_title = Application.ProductName + " V" + s_title;
            return s_title;
        }

        public static Icon GetAppIcon()
        {
            return appIcon;
        }

        /// <summary>
        /// Pumps window messages once, then keeps pumping with 1 ms sleeps until the wall-clock
        /// time passed reaches the timeout. A value of 0 pumps once and returns, and a negative
        /// value leaves the loop on its first check.
        /// </summary>
        public static void Sleep_And_DoEvents(Int32 millisecondsTimeOut) {
            Application.DoEvents();

            if (millisecondsTimeOut == 0) {
                return;
            }
            DateTime dtStart = DateTime.Now;
            while (true) {
                Application.DoEvents();
                if ((DateTime.Now - dtStart).TotalMilliseconds >= millisecondsTimeOut) {
                    break;
                }
                System.Threading.Thread.Sleep(1);
            }
        }

        private static ResourceManager rm;
        /// <summary>
        /// Returns an empty string when no string table was found or the lookup throws;
        /// ResourceManager.GetString returns null for an unknown key, so callers can still receive
        /// null.
        /// </summary>
        public static String ResReadString(String ResValue)
        {
            String str = "";

            if (rm != null)
            {
                try
                {
                    str = rm.GetString(ResValue);
                }
                catch
                {
                    str = "";
                }
            }
            return str;
        }

        /// <summary>
        /// Picks the first manifest resource of the calling assembly whose name ends with the given
        /// file name, ignoring case, so logo.png matches App.Images.Logo.png; returns null when
        /// nothing matches.
        /// </summary>
        public static Stream ResOpenStream(String Resource_FileName)
        {
            String[] sResourceNames = Assembly.GetCallingAssembly().GetManifestResourceNames();

            String ResName = null;
            foreach (String n in sResourceNames)
            {
                if (n.ToUpper().EndsWith(Resource_FileName.ToUpper()))
                {
                    ResName = n;
                    break;
                }
            }
            if (ResName != null)
            {
                return Assembly.GetCallingAssembly().GetManifestResourceStream(ResName);
            }
            return null;
        }

        /// <summary>
        /// Any failure, including a resource that is not found and so gives a null stream, returns
        /// false instead of throwing.
        /// </summary>
        public static Boolean ResExtractFile(String Resource_FileName, String Destination_FileName)
        {
            
            try
            {
                Stream inStm = ConvertHelper.ResOpenStream(Resource_FileName);

                byte[] raw = new byte[inStm.Length];
                inStm.Read(raw, 0, raw.Length);
                inStm.Close();

                FileStream fsOut = File.OpenWrite(Destination_FileName);
                fsOut.Write(raw, 0, raw.Length);
                fsOut.Flush();
                fsOut.Close();
            }
            catch
            {
                return false;
            }

            return true;
        }
        /// <summary>
        /// Needs cfg from InitConvertHelper. On failure DBClients keeps its previous value and
        /// nothing is reported.
        /// </summary>
        public static void InitDBs() {
            try {
                DBClients = new WClientDB(cfg.DatabaseFolder, "DbClients08");
            } catch {
            }
        }
        public static void InitConvertHelper()
        {
            // Set before the configuration is loaded, because WConfig.Load builds its file paths
            // from it.
            ApplicationPath = Path.GetDirectoryName(Application.ExecutablePath);

            SLogin = new SpecialistLogin();
            try {
                cfg = new WConfig();
                cfg.Load();
            } catch {
            }
            try {
                // Installed process-wide only when the configuration sets
                // AllwaysTrustInvalidCertificate to YES; it then applies to later
                // ServicePointManager connections.
                if (cfg.AllwaysTrustInvalidCertificate) {
                    System.Net.ServicePointManager.CertificatePolicy = new TrustHaciendaCertificatePolicy();
                }
            } catch {
            }
            Common.DebugClasses.ISSLog.LogSetup();

            String[] sResourceNames = Assembly.GetCallingAssembly().GetManifestResourceNames();
            string sUpperName;
            sIconResourceName = "";
            sStringResourceName = "";
            // The icon is the first resource name that contains both .ICO and .APP. in any case; a
            // match at position 0 does not count.
            foreach (String n in sResourceNames)
            {
                sUpperName = n.ToUpper();
                if (sUpperName.IndexOf(".ICO") > 0)
                {
                    if (sUpperName.IndexOf(".APP.") > 0)
                    {
                        sIconResourceName = n;
                        break;
                    }
                }
            }
            // The string table is the first name containing .CONVERTRES, and its text up to
            // .RESOURCES is the base name ResourceManager expects, so Common.ConvertRes.resources
            // gives Common.ConvertRes.
            foreach (String n in sResourceNames)
            {
                sUpperName = n.ToUpper();
                if (sUpperName.IndexOf(".CONVERTRES") > 0)
                {
                    sStringResourceName = n.Substring(0, sUpperName.IndexOf(".RESOURCES"));
                    break;
                }
            }
            appIcon = null;
            if (!sIconResourceName.Equals(""))
            {
                try
                {
                    appIcon = new Icon(Assembly.GetCallingAssembly().GetManifestResourceStream(sIconResourceName));
                }
                catch
                {
                    appIcon = null;
                }
            }
            rm = null;
            if (!sStringResourceName.Equals(""))
            {
                try
                {
                    // The string table is opened against the executing assembly, whereas the
                    // scanned names and the icon come from the calling assembly.
                    rm = new ResourceManager(sStringResourceName, Assembly.GetExecutingAssembly());
                }
                catch
                {
                    rm = null;
                }
            }
            Conv = new UI.ConvertHandler();
        }

        private static Icon appIcon;
        private static String sIconResourceName;
        private static String sStringResourceName;
    }
}
