/*
 * Loads the application's settings from two XML files beside the executable and writes back the
 * login part. WConfig.Load reads folders, flags, the acknowledgement template and a list of
 * software authentication entries from PREF_Config.cfg. It then reads the login settings from
 * PREF_LgCfg.cfg, whose user name and password pass through SimpleEncoding; Save writes only that
 * second file. Each list entry starts as a copy of the common entry and is then overridden by its
 * own XML elements, so the common entry has to be loaded before the list is built.
 */
using System;
using System.IO;
using Common.Crypt;
using System.Xml;

namespace Common.ConvertClasses
{
    /// <summary>
    /// Holds one set of authentication strings read from XML; every field is a non-null string
    /// after construction, so a missing XML element never leaves a field null.
    /// </summary>
    public class TSoftwareAuthenticationParameters
    {
        public String XmlID;
        public String VendorID;
        public String VendorPassword;

        public String Name;
        public String Version;

        public String Certificate_ShortForm;
        public String Certificate_LongForm;


        public TSoftwareAuthenticationParameters()
        {
            XmlID = VendorID = VendorPassword = Name = Version = "";
            Certificate_ShortForm = Certificate_LongForm = "";
        }
        /// <summary>
        /// Returns the inner text of the first element matching the relative XPath under parent, or
        /// DefaultValue when parent is null, nothing matches or the XPath throws.
        /// </summary>
        private String gv(XmlNode parent, String Path, String DefaultValue)
        {
            if (parent == null)
            {
                return DefaultValue;
            }
            XmlNode node;
            try
            {
                node = parent.SelectSingleNode(Path);
                if (node == null)
                {
                    return DefaultValue;
                }
                return node.InnerText;
            }
            catch
            {
                return DefaultValue;
            }
        }
        /// <summary>
        /// Each field passes its own current value as the default, so elements missing from nod
        /// leave that field unchanged; this is what lets values copied in by CopyFrom survive. A
        /// null nod changes nothing and still returns true.
        /// </summary>
        public Boolean LoadFromNode(XmlNode nod)
        {
            try
            {
                XmlID = gv(nod, "XmlID", XmlID);
                VendorID = gv(nod, "VendorID", VendorID);
                VendorPassword = gv(nod, "VendorPassword", VendorPassword);
                Name = gv(nod, "Name", Name);
                Version = gv(nod, "Version", Version);
                Certificate_ShortForm = gv(nod, "Certificate_ShortForm", Certificate_ShortForm);
                Certificate_LongForm = gv(nod, "Certificate_LongForm", Certificate_LongForm);
            }
            catch
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Copies every field from Orig; a null Orig leaves this object as it is.
        /// </summary>
        public void CopyFrom(TSoftwareAuthenticationParameters Orig)
        {
            if (Orig == null)
            {
                return;
            }
            XmlID = Orig.XmlID;
            VendorID = Orig.VendorID;
            VendorPassword = Orig.VendorPassword;
            Name = Orig.Name;
            Version = Orig.Version;
            Certificate_ShortForm = Orig.Certificate_ShortForm;
            Certificate_LongForm = Orig.Certificate_LongForm;
        }
    }

    public class WConfig
    {
        public String TransmitFolder;
        public String AckFolder;
        public String DatabaseFolder;
 
        public String DefaultViewIndex;

        public Boolean AllwaysTrustInvalidCertificate;

        /// <summary>
        /// Searches SAP_List in order for the first entry whose XmlID equals the argument,
        /// comparing case-sensitively, so of two entries with the same XmlID only the first is ever
        /// returned. Returns null for a null argument or no match and never falls back to
        /// SAP_Default. Before Load, or when the file has no list, SAP_List is empty and every
        /// lookup returns null.
        /// </summary>
        public TSoftwareAuthenticationParameters GetSoftwareAuthenticationParameters(String XmlSoftwareID)
        {
            if (XmlSoftwareID == null)
            {
                return null;
            }
            foreach (TSoftwareAuthenticationParameters p in SAP_List)
            {
                if (XmlSoftwareID.Equals(p.XmlID))
                {
                    return p;
                }
            }
            return null;
        }
        /// <summary>
        /// Filled from CommonSoftwareAuthentication and used only as the template that each list
        /// entry copies before reading its own elements.
        /// </summary>
        private TSoftwareAuthenticationParameters SAP_Default;
        private TSoftwareAuthenticationParameters[] SAP_List;
        
        public String ETIE_ProductionAddress;
        public String AckTemplate;

        // login
        public Boolean AskForLogin;
        public String LoginUsername;
        public String LoginPassword;
        private SimpleEncoding crypt;

        /// <summary>
        /// Gives every string a non-null starting value, so the defaults passed to gv in Load and
        /// the values written by Save are never null; AskForLogin starts true.
        /// </summary>
        public WConfig()
        {
            AllwaysTrustInvalidCertificate = false;
            crypt = new SimpleEncoding();
            AskForLogin = true;
            LoginUsername = LoginPassword = "";
            DefaultViewIndex = "0";
            AckFolder = "";
            TransmitFolder = "";
            DatabaseFolder = "";
            ETIE_ProductionAddress = "";
            AckTemplate = "";

            SAP_Default = new TSoftwareAuthenticationParameters();
            SAP_List = new TSoftwareAuthenticationParameters[0];

        }
        /// <summary>
        /// Same lookup as the parameters' gv but without a try block, so an XPath or node error
        /// here propagates to the catch in Load.
        /// </summary>
        private String gv(XmlNode parent, String Path, String DefaultValue)
        {
            if (parent == null)
            {
                return DefaultValue;
            }
            XmlNode node;
            node = parent.SelectSingleNode(Path);
            if (node == null)
            {
                return DefaultValue;
            }
            return node.InnerText;
        }
        public void Load()
        {
            XmlDocument doc = new XmlDocument();
            XmlNode nod;
            String FName;

            try
            {
                // A missing PREF_Config.cfg returns from Load entirely, so PREF_LgCfg.cfg is not
                // read either and the login fields keep their constructor values.
                FName = System.IO.Path.Combine(ConvertHelper.ApplicationPath, "PREF_Config.cfg");
                if (!System.IO.File.Exists(FName))
                {
                    return;
                }

                doc.Load(FName);
                nod = doc.SelectSingleNode("/AppConfig_PR/Config");

                DefaultViewIndex = gv(nod, "DefaultViewIndex", DefaultViewIndex);
                ETIE_ProductionAddress = gv(nod, "ETIE_ProductionAddress", ETIE_ProductionAddress);
                // Path.Combine keeps a rooted value as it is and otherwise places it under
                // ApplicationPath; the empty default used when the element is absent on first load
                // yields ApplicationPath itself.
                TransmitFolder = System.IO.Path.Combine(ConvertHelper.ApplicationPath, gv(nod, "TransmitFolder", TransmitFolder));
                AckFolder = System.IO.Path.Combine(ConvertHelper.ApplicationPath, gv(nod, "AckFolder", AckFolder));
                DatabaseFolder = System.IO.Path.Combine(ConvertHelper.ApplicationPath, gv(nod, "DatabaseFolder", DatabaseFolder));

                // Only the exact text YES turns the flag on; yes, any other text or a missing
                // element leaves it false.
                AllwaysTrustInvalidCertificate = "YES".Equals(gv(nod, "AllwaysTrustInvalidCertificate", "")) ? true : false;


                // SAP_Default
                nod = doc.SelectSingleNode("/AppConfig_PR/Config/CommonSoftwareAuthentication");
                SAP_Default.LoadFromNode(nod);
                
                // Each child node becomes one entry, first a copy of SAP_Default and then its own
                // elements, so a child that names only XmlID inherits every other field. Without
                // the list node, SAP_List keeps its previous contents.
                nod = doc.SelectSingleNode("/AppConfig_PR/Config/SoftwareAuthenticationList");
                if (nod != null)
                {
                    Int32 n;
                    n = nod.ChildNodes.Count;
                    SAP_List = new TSoftwareAuthenticationParameters[n];

                    for (Int32 i = 0; i < n; i++)
                    {
                        TSoftwareAuthenticationParameters sap = new TSoftwareAuthenticationParameters();
                        sap.CopyFrom(SAP_Default);
                        sap.LoadFromNode(nod.ChildNodes[i]);
                        SAP_List[i] = sap;
                    }
                }
                
                // A missing AckTemplate node makes this line throw into the catch below; because
                // it runs last, every setting above has already been assigned by then.
                AckTemplate = doc.SelectSingleNode("/AppConfig_PR/AckTemplate").InnerXml;
            }
            catch 
            {
                System.Windows.Forms.MessageBox.Show("Error occured when loading application configuration!");
            }

            // Uses a fresh document for the login file. Errors here reset only the login fields
            // and show no message.
            doc = new XmlDocument();
            try
            {
                FName = System.IO.Path.Combine(ConvertHelper.ApplicationPath, "PREF_LgCfg.cfg");
                if (!System.IO.File.Exists(FName))
                {
                    return;
                }

                doc.Load(FName);
                nod = doc.SelectSingleNode("/AppConfig_PR/Config");

                // A missing element counts as 1, so login is asked for unless the file holds some
                // other value.
                AskForLogin = ("1".Equals(gv(nod, "AskForLogin", "1")));

                LoginUsername = crypt.Dec(gv(nod, "LoginUsername", LoginUsername));
                LoginPassword = crypt.Dec(gv(nod, "LoginPassword", LoginPassword));
            }
            catch
            {
                AskForLogin = true;
                LoginUsername = LoginPassword = "";
            }


        }
        /// <summary>
        /// Writes only the login settings, overwriting PREF_LgCfg.cfg with the same
        /// AppConfig_PR/Config layout that Load reads back; the settings from PREF_Config.cfg are
        /// never saved here.
        /// </summary>
        public void Save()
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                XmlNode nod;
                nod = doc.CreateElement("AppConfig_PR");
                doc.AppendChild(nod);


                XmlNode root;
                root = nod;

                XmlElement el;
                el = doc.CreateElement("Config");
                root.AppendChild(el);
                root = el;



                nod = doc.CreateElement("AskForLogin");
                nod.InnerText = AskForLogin ? "1" : "0";
                root.AppendChild(nod);

                nod = doc.CreateElement("LoginUsername");
                nod.InnerText = crypt.Enc(LoginUsername);
                root.AppendChild(nod);

                nod = doc.CreateElement("LoginPassword");
                nod.InnerText = crypt.Enc(LoginPassword);
                root.AppendChild(nod);
                
                doc.Save(System.IO.Path.Combine(ConvertHelper.ApplicationPath, "PREF_LgCfg.cfg"));
            }
            catch
            {
                System.Windows.Forms.MessageBox.Show("Error occured when saving application configuration!");
            }

        }
    }

}
