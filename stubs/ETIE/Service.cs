// Stand-in for the ETIE e-file web service of the tax authority, which "Puerto Rico EFile Send" sends returns to.
// Plain XML over HTTP on a loopback address:
//   POST <Address>Login   <Login><Username/><Password/><Form>L|S</Form>
//                           <Software><VendorID/><VendorPassword/><Name/><Version/><Certificate/></Software></Login>
//     answers <ServiceTicket><ResponseCode/><ResponseMessage/><SessionKey/><SessionRole/><Expiration/><UserName/><UserType/>
//   POST <Address>Upload  <Upload><SessionKey/><EFile>the return's XML, as text</EFile></Upload>
//     answers <Response><ResponseCode/><ResponseMessage/><ReceiptNumber/> (the confirmation number, "" when rejected)
// Users, registered software and the tax year received come from ETIE.settings.xml.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml;

namespace StandIn.ETIE
{
    public class Service
    {
        private class Session
        {
            public String User;
            public String Form;
            public DateTime Expires;
        }

        public readonly String Address;
        private readonly XmlDocument settings = new XmlDocument();
        private readonly Dictionary<String, Session> sessions = new Dictionary<String, Session>();
        private readonly Dictionary<String, String> accepted = new Dictionary<String, String>(); // SSN -> confirmation number
        private Int32 serial;
        private HttpListener listener;
        private Thread thread;

        public Service(String settingsFile, String address)
        {
            settings.Load(settingsFile);
            Address = address ?? Text(settings, "/ETIE_Settings/Address");
            if (!new Uri(Address).IsLoopback)
            {
                throw new ArgumentException("The stand-in listens on a loopback address only: " + Address);
            }
        }

        public void Start()
        {
            listener = new HttpListener();
            listener.Prefixes.Add(Address);
            listener.Start();
            thread = new Thread(Serve);
            thread.IsBackground = true;
            thread.Start();
        }

        public void Stop()
        {
            listener.Close();
            thread.Join();
        }

        private void Serve()
        {
            while (true)
            {
                HttpListenerContext c;
                try
                {
                    c = listener.GetContext();
                }
                catch
                {
                    return; // stopped
                }
                Handle(c);
            }
        }

        private void Handle(HttpListenerContext c)
        {
            Int32 status = 200;
            String answer;
            String action = c.Request.Url.AbsolutePath.Substring(new Uri(Address).AbsolutePath.Length);
            try
            {
                if (c.Request.HttpMethod != "POST" || (action != "Login" && action != "Upload"))
                {
                    status = 404;
                    answer = "No such action: " + c.Request.HttpMethod + " " + action;
                }
                else
                {
                    XmlDocument req = new XmlDocument();
                    req.Load(c.Request.InputStream);
                    answer = action == "Login" ? Login(req.DocumentElement) : Upload(req.DocumentElement);
                }
            }
            catch (Exception e)
            {
                status = 400;
                answer = "Request not understood: " + e.Message;
            }
            Console.WriteLine("{0:s} {1} {2}: {3}", DateTime.Now, status, action, answer.Length > 300 ? answer.Substring(0, 300) : answer);
            try
            {
                byte[] b = Encoding.UTF8.GetBytes(answer);
                c.Response.StatusCode = status;
                c.Response.ContentType = (status == 200 ? "text/xml" : "text/plain") + "; charset=utf-8";
                c.Response.ContentLength64 = b.Length;
                c.Response.OutputStream.Write(b, 0, b.Length);
                c.Response.Close();
            }
            catch
            {
            }
        }

        private String Login(XmlElement req)
        {
            String user = Text(req, "Username"), form = Text(req, "Form");
            XmlNode u = Find("/ETIE_Settings/Users/User", "Username", user);
            if (u == null || Text(u, "Password") != Text(req, "Password"))
            {
                return Ticket("101", "Invalid user name or password.");
            }
            XmlNode sw = Find("/ETIE_Settings/SoftwareList/Software", "VendorID", Text(req, "Software/VendorID"));
            if (sw == null || Text(sw, "VendorPassword") != Text(req, "Software/VendorPassword"))
            {
                return Ticket("102", "The software is not registered: wrong vendor ID or vendor password.");
            }
            String cert = form == "L" ? "Certificate_LongForm" : form == "S" ? "Certificate_ShortForm" : null;
            if (cert == null || Text(sw, cert) != Text(req, "Software/Certificate"))
            {
                return Ticket("103", "The software's certificate is not valid for form \"" + form + "\".");
            }

            byte[] k = new byte[16];
            using (RandomNumberGenerator rng = RandomNumberGenerator.Create())
            {
                rng.GetBytes(k);
            }
            String key = BitConverter.ToString(k).Replace("-", "");
            Session s = new Session();
            s.User = user;
            s.Form = form;
            s.Expires = DateTime.Now.AddMinutes(Int32.Parse(Text(settings, "/ETIE_Settings/SessionMinutes")));
            sessions[key] = s;
            return Answer("ServiceTicket", "ResponseCode", "0", "ResponseMessage", "Logged in.", "SessionKey", key,
                "SessionRole", Text(u, "Role"), "Expiration", s.Expires.ToString("s"), "UserName", user, "UserType", Text(u, "Type"));
        }

        private String Upload(XmlElement req)
        {
            String key = Text(req, "SessionKey");
            Session s;
            if (!sessions.TryGetValue(key, out s))
            {
                return Receipt("201", "The session key is not valid: log in first.", "");
            }
            if (DateTime.Now > s.Expires)
            {
                sessions.Remove(key);
                return Receipt("202", "The session has expired: log in again.", "");
            }

            String ssn;
            List<String[]> errors = Check(Text(req, "EFile"), s.Form, out ssn);
            if (errors.Count > 0)
            {
                List<String> messages = new List<String>();
                foreach (String[] e in errors)
                {
                    messages.Add(e[0] + ": " + e[1]);
                }
                return Receipt(errors[0][0], String.Join("<BR>", messages.ToArray()), "");
            }

            serial++;
            String number = "PR" + Text(settings, "/ETIE_Settings/TaxYear") + DateTime.Now.ToString("yyyyMMdd") + serial.ToString("D6");
            accepted[ssn] = number;
            return Receipt("0", "Return accepted from " + s.User + ".", number);
        }

        // The return's checks; each fault found gives {code, message}.
        private List<String[]> Check(String efile, String form, out String ssn)
        {
            List<String[]> errors = new List<String[]>();
            ssn = "";
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.LoadXml(efile);
            }
            catch (XmlException x)
            {
                errors.Add(new String[] { "301", "The EFile is not well-formed XML: " + x.Message });
                return errors;
            }
            XmlElement r = doc.DocumentElement;
            if (r.Name != "PR_1040")
            {
                errors.Add(new String[] { "302", "The EFile is not a PR_1040 return but <" + r.Name + ">." });
                return errors;
            }

            String year = Text(settings, "/ETIE_Settings/TaxYear");
            if (Text(r, "TaxYear") != year)
            {
                errors.Add(new String[] { "303", "Tax year \"" + Text(r, "TaxYear") + "\" is not received here; this service receives " + year + " returns." });
            }
            ssn = Text(r, "Taxpayer/SSN");
            if (!NineDigits(ssn))
            {
                errors.Add(new String[] { "304", "The taxpayer's SSN \"" + ssn + "\" is not 9 digits." });
            }
            if (Text(r, "Taxpayer/Name").Trim().Length == 0)
            {
                errors.Add(new String[] { "305", "The taxpayer's name is missing." });
            }
            String jointly = Text(r, "FilingJointly"), spouse = Text(r, "Spouse/SSN");
            if (jointly != "Y" && jointly != "N")
            {
                errors.Add(new String[] { "306", "FilingJointly is \"" + jointly + "\"; it must be Y or N." });
            }
            if (jointly == "Y" || spouse.Length > 0)
            {
                if (!NineDigits(spouse) || spouse == ssn)
                {
                    errors.Add(new String[] { "307", "The spouse's SSN \"" + spouse + "\" is not 9 digits or is the taxpayer's." });
                }
                if (Text(r, "Spouse/Name").Trim().Length == 0)
                {
                    errors.Add(new String[] { "307", "The spouse's name is missing." });
                }
            }
            if (Text(r, "Form") != form)
            {
                errors.Add(new String[] { "308", "The return is form \"" + Text(r, "Form") + "\", but the session's certificate is for form \"" + form + "\"." });
            }

            Decimal income, withheld;
            Boolean haveIncome = Amount(r, "Income", errors, out income), haveWithheld = Amount(r, "TaxWithheld", errors, out withheld);
            if (haveIncome && haveWithheld && withheld > income)
            {
                errors.Add(new String[] { "310", "Tax withheld " + withheld.ToString(CultureInfo.InvariantCulture) + " exceeds the income " + income.ToString(CultureInfo.InvariantCulture) + "." });
            }

            String number;
            if (accepted.TryGetValue(ssn, out number))
            {
                errors.Add(new String[] { "311", "A return for SSN " + ssn + " was already accepted, confirmation number " + number + "." });
            }
            return errors;
        }

        private static Boolean Amount(XmlElement r, String name, List<String[]> errors, out Decimal v)
        {
            String s = Text(r, name);
            if (!Decimal.TryParse(s, NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, out v))
            {
                errors.Add(new String[] { "309", name + " \"" + s + "\" is not an amount (digits with an optional decimal point)." });
                return false;
            }
            return true;
        }

        private static Boolean NineDigits(String s)
        {
            if (s.Length != 9)
            {
                return false;
            }
            foreach (Char ch in s)
            {
                if (ch < '0' || ch > '9')
                {
                    return false;
                }
            }
            return true;
        }

        private XmlNode Find(String path, String child, String value)
        {
            foreach (XmlNode n in settings.SelectNodes(path))
            {
                if (Text(n, child) == value)
                {
                    return n;
                }
            }
            return null;
        }

        private static String Text(XmlNode parent, String path)
        {
            XmlNode n = parent.SelectSingleNode(path);
            return n == null ? "" : n.InnerText;
        }

        private static String Ticket(String code, String message)
        {
            return Answer("ServiceTicket", "ResponseCode", code, "ResponseMessage", message);
        }

        private static String Receipt(String code, String message, String number)
        {
            return Answer("Response", "ResponseCode", code, "ResponseMessage", message, "ReceiptNumber", number);
        }

        // <root><name>value</name>...</root> from name, value pairs.
        private static String Answer(String root, params String[] pairs)
        {
            StringBuilder sb = new StringBuilder();
            XmlWriterSettings ws = new XmlWriterSettings();
            ws.OmitXmlDeclaration = true;
            using (XmlWriter w = XmlWriter.Create(sb, ws))
            {
                w.WriteStartElement(root);
                for (Int32 i = 0; i < pairs.Length; i += 2)
                {
                    w.WriteElementString(pairs[i], pairs[i + 1]);
                }
                w.WriteEndElement();
            }
            return sb.ToString();
        }
    }
}
