using System;
using System.IO;
using System.Net;
using System.Text;
using System.Xml;
using System.Xml.Serialization;
using Common.ConvertClasses;

namespace Common.ETIE
{
    // The specialist's login; a null Password means the login was cancelled.
    public class SpecialistLogin
    {
        public String Username;
        public String Password;
    }

    // The service's answer to a login: ResponseCode 0 logged in, -999 stop, any other a refused login.
    public class ServiceTicket
    {
        public Int32 ResponseCode;
        public String ResponseMessage;
        public String SessionKey;
        public String SessionRole;
        public String Expiration;
        public String UserName;
        public String UserType;
    }

    // The service's answer to an upload: ReceiptNumber is the confirmation number, "" when the return was rejected.
    public class Response
    {
        public String ResponseCode;
        public String ResponseMessage;
        public String ReceiptNumber;
    }

    // The client of the ETIE e-file service at cfg.ETIE_ProductionAddress (XML over HTTP): logs in with the
    // specialist's login and the credentials of the software that made the EFile, then uploads the EFile.
    public class ETIEengine
    {
        private WConfig cfg;
        private String sXML;
        private String sForm;
        private TSoftwareAuthenticationParameters sap;

        public ETIEengine(WConfig cfg)
        {
            this.cfg = cfg;
        }

        // The EFile to send next and its form, "L" long or "S" short.
        public void SetClientInfo(String xml, String form)
        {
            sXML = xml;
            sForm = form;
            sap = null;
            try
            {
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(xml);
                XmlNode n = doc.SelectSingleNode("/PR_1040/SoftwareID");
                if (n != null)
                {
                    sap = cfg.GetSoftwareAuthenticationParameters(n.InnerText.Trim());
                }
            }
            catch
            {
            }
        }

        // null when the service can't be reached.
        public ServiceTicket Login(SpecialistLogin login)
        {
            ServiceTicket ticket = new ServiceTicket();
            if (sap == null)
            {
                ticket.ResponseCode = -999;
                ticket.ResponseMessage = "No software authentication parameters in PREF_Config.cfg for the EFile's SoftwareID.";
                return ticket;
            }
            try
            {
                return (ServiceTicket)Post("Login", typeof(ServiceTicket), "Login",
                    "Username", login.Username, "Password", login.Password, "Form", sForm,
                    "Software/VendorID", sap.VendorID, "Software/VendorPassword", sap.VendorPassword,
                    "Software/Name", sap.Name, "Software/Version", sap.Version,
                    "Software/Certificate", "L".Equals(sForm) ? sap.Certificate_LongForm : sap.Certificate_ShortForm);
            }
            catch (WebException e) when (e.Response == null)
            {
                return null;
            }
            catch (Exception e)
            {
                ticket.ResponseCode = -999;
                ticket.ResponseMessage = "Login: " + Reason(e);
                return ticket;
            }
        }

        public Response Upload(ServiceTicket ticket)
        {
            Response response;
            try
            {
                response = (Response)Post("Upload", typeof(Response), "Upload", "SessionKey", ticket.SessionKey, "EFile", sXML);
            }
            catch (Exception e)
            {
                response = new Response();
                response.ResponseCode = "-999";
                response.ResponseMessage = "Upload: " + Reason(e);
            }
            if (response.ReceiptNumber == null)
            {
                response.ReceiptNumber = "";
            }
            return response;
        }

        // Posts <root> with the elements named by the path, value pairs (one level of nesting) and reads the answer as type.
        private Object Post(String action, Type type, String root, params String[] pairs)
        {
            XmlDocument doc = new XmlDocument();
            doc.AppendChild(doc.CreateElement(root));
            for (Int32 i = 0; i < pairs.Length; i += 2)
            {
                XmlNode parent = doc.DocumentElement;
                String[] names = pairs[i].Split('/');
                if (names.Length > 1)
                {
                    parent = doc.DocumentElement.SelectSingleNode(names[0]) ?? parent.AppendChild(doc.CreateElement(names[0]));
                }
                parent.AppendChild(doc.CreateElement(names[names.Length - 1])).InnerText = pairs[i + 1] ?? "";
            }
            byte[] body = Encoding.UTF8.GetBytes(doc.OuterXml);

            HttpWebRequest req = (HttpWebRequest)WebRequest.Create(new Uri(new Uri(cfg.ETIE_ProductionAddress), action));
            req.Method = "POST";
            req.ContentType = "text/xml; charset=utf-8";
            req.ContentLength = body.Length;
            using (Stream s = req.GetRequestStream())
            {
                s.Write(body, 0, body.Length);
            }
            using (WebResponse resp = req.GetResponse())
            using (Stream s = resp.GetResponseStream())
            {
                return new XmlSerializer(type).Deserialize(s);
            }
        }

        // The exception's message, with the service's own text when it answered with an error.
        private static String Reason(Exception e)
        {
            WebException we = e as WebException;
            if (we != null && we.Response != null)
            {
                using (StreamReader sr = new StreamReader(we.Response.GetResponseStream()))
                {
                    return we.Message + " " + sr.ReadToEnd();
                }
            }
            return e.Message;
        }
    }
}
