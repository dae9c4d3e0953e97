/*
 * Tests the Send button of frmMain end to end: each test calls UseService, adds EFiles, calls
 * Open, then calls Send and checks the dialogs, list rows, database rows and files that result.
 * UseService rewrites the address in PREF_Config.cfg to a free loopback port and can start
 * StandIn.ETIE.Service there. Send clicks btSend and, until the click returns, runs one shared
 * look delegate from two places: a timer that catches modal dialogs, and the static requesting
 * hook. RequestWatch calls that hook whenever the program creates a request under the registered
 * address. Each dialog is recorded once, then answered by title or closed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Reflection;
using System.Windows.Forms;
using Common.ConvertClasses;
using Common.UI;
using Xunit;

namespace Common.Tests
{
    // Sending, against the ETIE stand-in (stubs/ETIE) run in this process on a free loopback port.
    public partial class EFileSendTests
    {
        /// <summary>
        /// Set only by UseService(true); stays null when no service is started.
        /// </summary>
        private StandIn.ETIE.Service service;

        // Runs on the program's thread each time it makes a request to the service, the progress window open.
        private static Action requesting;

        /// <summary>
        /// Registered for the service address, so every WebRequest.Create under it passes through
        /// here and calls the hook on the requesting thread before the request exists.
        /// </summary>
        private class RequestWatch : IWebRequestCreate
        {
            public WebRequest Create(Uri uri)
            {
                // The hook is null outside Send, so requests made at other times only create the
                // request.
                if (requesting != null) requesting();
                // CreateDefault picks the handler by scheme alone, so it does not come back into
                // this class.
                return WebRequest.CreateDefault(uri);
            }
        }

        // Points dir's PREF_Config.cfg at a free loopback port, with the stand-in listening there when start is set.
        private void UseService(Boolean start)
        {
            // Port 0 lets the system choose a free port; the listener is stopped at once so the
            // service can bind that port.
            TcpListener l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            String address = "http://127.0.0.1:" + ((IPEndPoint)l.LocalEndpoint).Port + "/ETIE/";
            l.Stop();
            WebRequest.RegisterPrefix(address, new RequestWatch());
            String cfg = Path.Combine(dir, "PREF_Config.cfg");
            File.WriteAllText(cfg, File.ReadAllText(cfg).Replace("http://127.0.0.1:8095/ETIE/", address));
            // The ACK files the send writes land here, and Send_WritesTheAckFileFromTheTemplate
            // reads them.
            Directory.CreateDirectory(Path.Combine(dir, "ACK"));
            if (start)
            {
                service = new StandIn.ETIE.Service(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ETIE.settings.xml"), address);
                service.Start();
            }
        }

        /// <summary>
        /// A null storedUser leaves the login settings as StartProgram set them, which in these
        /// tests brings up the ETIE Login dialog. Otherwise the login prompt is turned off and the
        /// given user and password are used. An empty password makes the send stop before it
        /// starts.
        /// </summary>
        private void Open(String storedUser, String storedPassword)
        {
            StartProgram();
            if (storedUser != null)
            {
                ConvertHelper.cfg.AskForLogin = false;
                ConvertHelper.cfg.LoginUsername = storedUser;
                ConvertHelper.cfg.LoginPassword = storedPassword;
            }
            form = new frmMain();
            form.Show();
            // Lets the new form process its pending messages before the test goes on.
            Application.DoEvents();
        }

        private static T Field<T>(Object o, String name)
        {
            // Reads an instance field of either visibility by name; a missing field makes GetValue
            // fail on null, and a field of another type fails the cast.
            return (T)o.GetType().GetField(name, BindingFlags.NonPublic | BindingFlags.Public | BindingFlags.Instance).GetValue(o);
        }

        // Clicks Send and hands each dialog, once it shows, to the answer for its title (a message box is closed);
        // gives each dialog shown as "title" or "title: message". A timer looks for the modal dialogs; the progress
        // window, which can open and close between two ticks, is looked for as each request to the service is made.
        private List<String> Send(Dictionary<String, Action<Form>> answers)
        {
            List<String> shown = new List<String>();
            // look runs on every tick and every request, so seen keeps each form from being
            // recorded or answered twice.
            HashSet<Form> seen = new HashSet<Form>();
            Action look = delegate
            {
                // Copied first, because answering a dialog can close it or open another, which
                // would change OpenForms while it is being enumerated.
                foreach (Form f in ToList(Application.OpenForms))
                {
                    if (f is frmMain || !f.Visible || !seen.Add(f)) continue;
                    // A form with a msgbox_text field counts as a message box: its message is
                    // recorded after the title and, if no answer is given, the form is closed.
                    FieldInfo text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
                    shown.Add(text == null ? f.Text : f.Text + ": " + text.GetValue(f));
                    // A dialog with no answer that is not a message box is left open.
                    if (answers.ContainsKey(f.Text)) answers[f.Text](f);
                    else if (text != null) f.Close();
                }
            };
            // A Windows Forms timer ticks on the UI thread, so the modal dialogs' own message
            // loops dispatch its ticks while PerformClick is still running.
            Timer t = new Timer();
            t.Interval = 10;
            t.Tick += delegate { look(); };
            // The progress window can open and close between two ticks, so it is caught as each
            // request is made.
            requesting = look;
            t.Start();
            // Blocks until the whole send, with its dialogs, is over.
            Get<Button>("btSend").PerformClick();
            // Cleared before the timer stops, so later requests made outside Send do not call
            // look.
            requesting = null;
            t.Stop();
            t.Dispose();
            return shown;
        }

        private static List<Form> ToList(FormCollection forms)
        {
            List<Form> l = new List<Form>();
            foreach (Form f in forms) l.Add(f);
            return l;
        }

        private static Action<Form> Login(String user, String password)
        {
            return f =>
            {
                Field<TextBox>(f, "tbUsername").Text = user;
                Field<TextBox>(f, "tbPassword").Text = password;
                Field<Button>(f, "btOK").PerformClick();
            };
        }

        // The send error report's rows, as "who|code|message".
        private static Action<Form> ReadReport(List<String> rows)
        {
            // Each row becomes its text, then sub-items 1 and 2, joined by '|'; the report is
            // closed afterwards so the send can finish.
            return f =>
            {
                foreach (ListViewItem lvi in Field<ListView>(f, "lvErrors").Items)
                    rows.Add(lvi.Text + "|" + lvi.SubItems[1].Text + "|" + lvi.SubItems[2].Text);
                f.Close();
            };
        }

        [Fact]
        public void Send_LogsInThroughTheDialogShowsProgressAndRecordsTheAcceptedReturns()
        {
            UseService(true);
            AddEFile("581234567", "JUAN DEL PUEBLO", "582345678", "MARIA DEL PUEBLO", "Y", "L");
            AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            Open(null, null);

            List<String> progress = new List<String>();
            // The progress answer records lbSSN when the window shows and again on each change, so
            // progress lists the SSNs in the order they were sent.
            List<String> shown = Send(new Dictionary<String, Action<Form>> {
                { "ETIE Login", Login("preparer1", "s3cret") },
                { "Sending EFiles", f => { Label l = Field<Label>(f, "lbSSN"); progress.Add(l.Text); l.TextChanged += delegate { progress.Add(l.Text); }; } } });

            Assert.Equal(new[] { "ETIE Login", "Sending EFiles", "Send: EFiling successfully completed!" }, shown);
            Assert.Equal(new[] { "581234567", "583456789" }, progress);
            // Reloaded from disk, so the checks cover what the send saved, not only what is in
            // memory.
            WClientDB saved = new WClientDB(Path.Combine(dir, "Database"), "DbClients08");
            foreach (DataRow dr in saved.dt.Rows)
            {
                // Column 12 holds the confirmation number (Send_WritesTheAckFileFromTheTemplate
                // finds it in the ACK file), column 8 the user, and column 10 a send time within
                // five minutes.
                Assert.True(dr[12].ToString().Length > 10, dr[12].ToString());
                Assert.Equal("preparer1", dr[8]);
                Assert.True((DateTime.Now - DateTime.ParseExact((String)dr[10], "yyyyMMddHHmmssff", null)).TotalMinutes < 5);
            }
            Assert.Equal(2, saved.dt.Rows.Count);
            Assert.Equal("Accepted", Item("JUAN DEL PUEBLO").SubItems[3].Text);
            Assert.Equal("Accepted", Item("ANA RIVERA").SubItems[3].Text);
        }

        [Fact]
        public void Send_RejectedReturnShowsRejectedAndIsListedInTheReport()
        {
            UseService(true);
            AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            AddEFile("586789012", "ROSA COLON", "", "", "N", "S", "25000.00");
            // A stored login skips the login dialog, so the progress window is the first dialog.
            Open("preparer1", "s3cret");

            List<String> report = new List<String>();
            List<String> shown = Send(new Dictionary<String, Action<Form>> { { "Send Error Report", ReadReport(report) } });

            Assert.Equal(new[] { "Sending EFiles", "Send Error Report" }, shown);
            Assert.Equal(new[] { "586789012, ROSA COLON|310|310: Tax withheld 25000.00 exceeds the income 21400.00." }, report);
            Assert.Equal("Rejected,  ErrorCode: \"310\"", Item("ROSA COLON").SubItems[3].Text);
            // A rejected return gets no confirmation number, while the accepted one in the same
            // run still does.
            Assert.Equal("", Row("586789012")[12]);
            Assert.Equal("Accepted", Item("ANA RIVERA").SubItems[3].Text);
        }

        [Fact]
        public void Send_FailedLoginStopsTheRun()
        {
            UseService(true);
            AddEFile("581234567", "JUAN DEL PUEBLO", "", "", "N", "L");
            AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            Open(null, null);

            List<String> shown = Send(new Dictionary<String, Action<Form>> { { "ETIE Login", Login("preparer1", "wrong") } });

            // The progress window opens before the login is refused.
            Assert.Equal(new[] { "ETIE Login", "Sending EFiles", "Send: Login failed!" }, shown);
            foreach (DataRow dr in ConvertHelper.DBClients.dt.Rows)
                Assert.Equal("", dr[11].ToString() + dr[12] + dr[8]);
        }

        [Fact]
        public void Send_CancelledLoginOrEmptyStoredLoginSendsNothing()
        {
            UseService(true);
            AddEFile("581234567", "JUAN DEL PUEBLO", "", "", "N", "L");
            Open(null, null);
            // Cancelling ends the run before any progress window or message opens.
            List<String> shown = Send(new Dictionary<String, Action<Form>> { { "ETIE Login", f => Field<Button>(f, "btCancel").PerformClick() } });
            Assert.Equal(new[] { "ETIE Login" }, shown);
            Assert.Null(ConvertHelper.SLogin.Password);

            // A second Open in the same directory with an empty stored password stops the send at
            // the start.
            Open("preparer1", "");
            shown = Send(new Dictionary<String, Action<Form>>());
            Assert.Equal(new[] { "Unable to start sending: You tried to send EFiles without Login and/or Password introduced in configuration!" }, shown);
            Assert.Equal("Ready", Item("JUAN DEL PUEBLO").SubItems[3].Text);
            // Nothing was sent, so no database file was written.
            Assert.False(File.Exists(Path.Combine(dir, "Database", "DbClients08.xml")));
        }

        [Fact]
        public void Send_NoServiceIs997AndAnUnreadableEFileIs998()
        {
            // The port is released and nothing listens on it, so every request fails to connect.
            UseService(false);
            AddEFile("581234567", "JUAN DEL PUEBLO", "", "", "N", "L");
            String gone = AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            Open("preparer1", "s3cret");
            // Deleted after Open, so the EFile is still listed but cannot be read when it is sent.
            File.Delete(gone);

            List<String> report = new List<String>();
            Send(new Dictionary<String, Action<Form>> { { "Send Error Report", ReadReport(report) } });

            Assert.Equal(new[] { "581234567, JUAN DEL PUEBLO|-997|Unable to establish connection.",
                "583456789, ANA RIVERA|-998|Can't read XML EFile from disk." }, report);
        }

        [Fact]
        public void Send_WritesTheAckFileFromTheTemplate()
        {
            UseService(true);
            AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            Open("preparer1", "s3cret");
            Send(new Dictionary<String, Action<Form>>());

            String ack = File.ReadAllText(Path.Combine(dir, "ACK", "38U583456789PR.ACK"));
            // Only the date part of the postmark is checked; the time that follows varies.
            Assert.StartsWith("<Acknowledgement><SSN>583456789</SSN><Postmark>" + DateTime.Now.ToString("yyyy'-'MM'-'dd'T'"), ack);
            Assert.EndsWith("</Postmark><ConfirmationNumber>" + Row("583456789")[12] + "</ConfirmationNumber><Status>A</Status></Acknowledgement>", ack);
        }

        [Fact]
        public void Send_RenamesTheAcceptedEFile()
        {
            UseService(true);
            String f = AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            Open("preparer1", "s3cret");
            Send(new Dictionary<String, Action<Form>>());

            Assert.False(File.Exists(f));
            // After acceptance the EFile is moved to Transmit under a new name.
            Assert.True(File.Exists(Path.Combine(dir, "Transmit", "EFile_A38U583456789PR.xml")));
        }
    }
}
