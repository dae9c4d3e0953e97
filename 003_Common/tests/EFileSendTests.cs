/*
 * Runs the program against a fresh temporary folder that holds a Transmit subfolder and a copied
 * PREF_Config.cfg. EFiles are written there, and StartProgram points the static ConvertHelper
 * state at the folder. The tests then check the main window's private controls by reflection, or
 * check the clients' table directly. OpenWithHistory gives most tests the same four clients. Modal
 * dialogs are answered by WithDialog's timer. Every test shares the static ConvertHelper state,
 * which is why parallel runs are turned off.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using Common.ConvertClasses;
using Common.Crypt;
using Common.UI;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Common.Tests
{
    public partial class EFileSendTests : IDisposable
    {
        /// <summary>
        /// Unique per test through a GUID, so no two tests share a program folder. Dispose deletes
        /// it.
        /// </summary>
        private readonly String dir;
        /// <summary>
        /// Disposed in Dispose unless the test already closed it.
        /// </summary>
        private frmMain form;

        public EFileSendTests()
        {
            dir = Path.Combine(Path.GetTempPath(), "efilesend-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "Transmit"));
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PREF_Config.cfg"), Path.Combine(dir, "PREF_Config.cfg"));
        }

        public void Dispose()
        {
            if (service != null)
            {
                service.Stop();
            }
            if (form != null && !form.IsDisposed)
            {
                form.Dispose();
            }
            // Errors are swallowed so cleanup never fails a test.
            try { Directory.Delete(dir, true); } catch { }
        }

        /// <summary>
        /// Writes a minimal EFile named the way ClientManager expects, with status N. For example,
        /// 581234567 gives Transmit/EFile_N38U581234567PR.xml. Values go in unescaped, so they must
        /// not contain XML special characters.
        /// </summary>
        private String AddEFile(String ssn, String name, String spouseSsn, String spouseName, String jointly, String form, String withheld = "980.00")
        {
            String f = Path.Combine(dir, "Transmit", "EFile_N38U" + ssn + "PR.xml");
            File.WriteAllText(f, "<PR_1040><SoftwareID>PRSW2008</SoftwareID><TaxYear>2008</TaxYear><Taxpayer><SSN>" + ssn + "</SSN><Name>" + name
                + "</Name></Taxpayer><Spouse><SSN>" + spouseSsn + "</SSN><Name>" + spouseName + "</Name></Spouse><FilingJointly>"
                + jointly + "</FilingJointly><Form>" + form + "</Form><Income>21400.00</Income><TaxWithheld>" + withheld + "</TaxWithheld></PR_1040>");
            return f;
        }

        // What InitConvertHelper and InitDBs do, for a program whose folder is dir.
        private void StartProgram()
        {
            // Each call replaces the static state, so a second call acts as a restart that rereads
            // the config and the saved clients' table.
            ConvertHelper.ApplicationPath = dir;
            ConvertHelper.SLogin = new Common.ETIE.SpecialistLogin();
            ConvertHelper.cfg = new WConfig();
            ConvertHelper.cfg.Load();
            ConvertHelper.InitDBs();
            ConvertHelper.Conv = new ConvertHandler();
        }

        /// <summary>
        /// Matches on column 0 (SSN), as ClientManager does. Returns null when no row has that SSN.
        /// </summary>
        private static DataRow Row(String ssn)
        {
            foreach (DataRow dr in ConvertHelper.DBClients.dt.Rows)
            {
                if (ssn.Equals(dr[0])) return dr;
            }
            return null;
        }

        // Four clients, Ready, Rejected, Accepted and one whose EFile is gone, as sends and a restart leave them.
        private void OpenWithHistory()
        {
            AddEFile("581234567", "JUAN DEL PUEBLO", "582345678", "MARIA DEL PUEBLO", "Y", "L");
            AddEFile("583456789", "ANA RIVERA", "", "", "N", "S");
            AddEFile("584567890", "PEDRO SANTIAGO", "", "", "N", "L");
            String gone = AddEFile("586789012", "ROSA COLON", "", "", "N", "S");
            StartProgram();
            // The rows must exist before their history columns can be written.
            ConvertHelper.Conv.GetClients();
            // An error code with no confirmation number is what the list shows as Rejected.
            Row("583456789")[11] = "E102";
            DataRow dr = Row("584567890");
            // Columns 11, 12, 8 and 10 hold error code "0", the confirmation number, SentBy and
            // Updated; together they make the client Accepted.
            dr[11] = "0";
            dr[12] = "PR2008000123456";
            dr[8] = "preparer1";
            dr[10] = "2009041510300000";
            // The table is saved while all four files exist. After the delete, the restart's read
            // clears column 3 and finds no file for the fourth client, so its EFile stays DBNull.
            ConvertHelper.DBClients.SaveToDisk();
            File.Delete(gone);

            StartProgram();
            form = new frmMain();
            form.Show();
            // Lets the shown window handle its pending messages before tests read the list.
            Application.DoEvents();
        }

        private T Get<T>(String field)
        {
            // A renamed field makes GetField return null, and this line then throws.
            return (T)typeof(frmMain).GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(form);
        }

        private ListView List { get { return Get<ListView>("lvEFiles"); } }

        private ListViewItem Item(String name)
        {
            foreach (ListViewItem lvi in List.Items)
            {
                // Sub-item 1 is the name column; the tests read the SSN at 2 and the status at 3.
                if (lvi.SubItems[1].Text == name) return lvi;
            }
            return null;
        }

        private String Names()
        {
            List<String> names = new List<String>();
            foreach (ListViewItem lvi in List.Items) names.Add(lvi.SubItems[1].Text);
            // Names are joined in list order, so assertions check order as well as content.
            return String.Join(",", names.ToArray());
        }

        // Runs act while a timer hands the dialog titled title, once it shows, to answer.
        private static Boolean WithDialog(String title, Action<Form> answer, Action act)
        {
            // A modal dialog blocks act inside its own message loop. This WinForms timer ticks on
            // the same thread inside that loop, so answer runs while the dialog is open. If no
            // such window appears during act, the result is false.
            Boolean shown = false;
            Timer t = new Timer();
            t.Interval = 50;
            t.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                {
                    if (f.Text == title && f.Visible)
                    {
                        // Stopped before answer so a tick during the dialog's closing cannot call
                        // answer twice.
                        t.Stop();
                        shown = true;
                        answer(f);
                        return;
                    }
                }
            };
            t.Start();
            act();
            // Also covers the case where the dialog never appeared.
            t.Stop();
            t.Dispose();
            return shown;
        }

        [Fact]
        public void Start_OpensTheTitledMainWindowWithTheViewFromConfig()
        {
            // The program is copied next to the edited config and EFile. The working directory is
            // set elsewhere, so these can only be found through the program's own folder.
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Common.exe"), Path.Combine(dir, "Common.exe"));
            String cfg = Path.Combine(dir, "PREF_Config.cfg");
            // Index 2 is the errors view, which is why "Errors" must appear among the window
            // names.
            File.WriteAllText(cfg, File.ReadAllText(cfg).Replace("<DefaultViewIndex>0<", "<DefaultViewIndex>2<"));
            AddEFile("581234567", "JUAN DEL PUEBLO", "", "", "N", "S");

            ProcessStartInfo psi = new ProcessStartInfo("mono", "\"" + Path.Combine(dir, "Common.exe") + "\"");
            psi.UseShellExecute = false;
            psi.WorkingDirectory = Path.GetTempPath();
            Process p = Process.Start(psi);
            try
            {
                List<String> names = null;
                // Polls every 100 ms for up to 600 tries, about 60 s, and stops early once both
                // names show or the process exits.
                for (Int32 i = 0; i < 600 && (names == null || !names.Contains("Errors") || !names.Contains("Send Selected EFiles")) && !p.HasExited; i++)
                {
                    System.Threading.Thread.Sleep(100);
                    names = X11.WindowNames("Puerto Rico EFile Send V1");
                }
                Assert.NotNull(names);
                Assert.Contains("Errors", names);
                Assert.Contains("Send Selected EFiles", names);
            }
            finally
            {
                // Killed so the process never outlives the test.
                if (!p.HasExited) p.Kill();
            }
        }

        [Fact]
        public void List_ShowsEachEFileWithFormattedSsnStatusAndColour()
        {
            OpenWithHistory();

            // The order follows the sorted file names, SSNs 581…, 583…, 584… and 586…, because
            // ClientManager sorts the files before reading them.
            Assert.Equal("JUAN DEL PUEBLO,ANA RIVERA,PEDRO SANTIAGO,ROSA COLON", Names());
            ListViewItem juan = Item("JUAN DEL PUEBLO"), ana = Item("ANA RIVERA"), pedro = Item("PEDRO SANTIAGO"), rosa = Item("ROSA COLON");
            Assert.Equal("581-23-4567", juan.SubItems[2].Text);
            Assert.Equal("Ready", juan.SubItems[3].Text);
            Assert.Equal("Rejected,  ErrorCode: \"E102\"", ana.SubItems[3].Text);
            Assert.Equal("Accepted", pedro.SubItems[3].Text);
            Assert.Equal(Color.FromArgb(0, 0, 0).ToArgb(), juan.ForeColor.ToArgb());
            Assert.Equal(Color.FromArgb(140, 0, 30).ToArgb(), ana.ForeColor.ToArgb());
            Assert.Equal(Color.FromArgb(0, 120, 30).ToArgb(), pedro.ForeColor.ToArgb());
            Assert.Equal(Color.FromArgb(70, 70, 70).ToArgb(), rosa.ForeColor.ToArgb());
            Assert.Equal(Color.FromArgb(255, 255, 255).ToArgb(), juan.BackColor.ToArgb());
            Assert.Equal(Color.FromArgb(243, 249, 255).ToArgb(), ana.BackColor.ToArgb());
            // Ready and Rejected clients start checked; the Accepted client and the one without a
            // file do not.
            Assert.True(juan.Checked && ana.Checked);
            Assert.False(pedro.Checked || rosa.Checked);
        }

        [Fact]
        public void Views_ShowAllReadyErrorsOrAccepted()
        {
            OpenWithHistory();
            ComboBox cb = Get<ComboBox>("cbView");
            String[] expected = { "JUAN DEL PUEBLO,ANA RIVERA,PEDRO SANTIAGO,ROSA COLON", "JUAN DEL PUEBLO,ROSA COLON", "ANA RIVERA", "PEDRO SANTIAGO" };
            // Going from 3 down to 0 makes each step a real change. The handler is invoked
            // directly because setting SelectedIndex in code does not raise
            // SelectionChangeCommitted.
            for (Int32 i = 3; i >= 0; i--)
            {
                cb.SelectedIndex = i;
                typeof(frmMain).GetMethod("cbView_SelectionChangeCommitted", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new Object[] { cb, EventArgs.Empty });
                Assert.Equal(expected[i], Names());
            }
        }

        [Fact]
        public void Find_ByNameSsnOrFormattedSsn()
        {
            OpenWithHistory();
            TextBox tb = Get<TextBox>("tbSearch");
            // Setting Text raises TextChanged, which refilters the list. The name match ignores
            // case.
            tb.Text = "rivera";
            Assert.Equal("ANA RIVERA", Names());
            // Matches a prefix of the raw SSN 584567890; the next search matches the dashed form.
            tb.Text = "58456";
            Assert.Equal("PEDRO SANTIAGO", Names());
            tb.Text = "581-23";
            Assert.Equal("JUAN DEL PUEBLO", Names());
            tb.Text = "";
            Assert.Equal(4, List.Items.Count);
        }

        [Fact]
        public void SelectAllAndNone_AcceptedOrFilelessCannotBeChecked()
        {
            OpenWithHistory();
            Get<Button>("btnSelNone").PerformClick();
            foreach (ListViewItem lvi in List.Items)
            {
                Assert.False(lvi.Checked);
                // The Tag holds the client's DataRow, and "0" in column 2 means unselected, so
                // checking and the table stay in step.
                Assert.Equal("0", ((DataRow)lvi.Tag)[2]);
            }

            Get<Button>("btnSelAll").PerformClick();
            Assert.True(Item("JUAN DEL PUEBLO").Checked && Item("ANA RIVERA").Checked);
            Assert.Equal("1", Row("583456789")[2]);
            Assert.False(Item("PEDRO SANTIAGO").Checked || Item("ROSA COLON").Checked);

            // Checking the Accepted client shows a Warning and the check is undone.
            Boolean warned = WithDialog("Warning", f => f.Close(), () => Item("PEDRO SANTIAGO").Checked = true);
            Assert.True(warned);
            Assert.False(Item("PEDRO SANTIAGO").Checked);
            Assert.Equal("0", Row("584567890")[2]);

            // The client without a file is undone too, but silently, so no warning is found.
            warned = WithDialog("Warning", f => f.Close(), () => Item("ROSA COLON").Checked = true);
            Assert.False(warned);
            Assert.False(Item("ROSA COLON").Checked);
            Assert.Equal("0", Row("586789012")[2]);
        }

        [Fact]
        public void InfoPanel_ShowsTheSelectedEFileSentOrNot()
        {
            OpenWithHistory();
            RichTextBox info = Get<RichTextBox>("rtfInfo");

            Item("PEDRO SANTIAGO").Selected = true;
            Application.DoEvents();
            Assert.True(info.Visible);
            foreach (String s in new[] { "584-56-7890", "PEDRO SANTIAGO", "Accepted", "PR2008000123456", "preparer1", "Long", "Filling jointly: No" })
                Assert.Contains(s, info.Text);

            Item("JUAN DEL PUEBLO").Selected = true;
            Application.DoEvents();
            foreach (String s in new[] { "581-23-4567", "582-34-5678", "MARIA DEL PUEBLO", "Ready", "Filling jointly: Yes" })
                Assert.Contains(s, info.Text);
            Assert.DoesNotContain("Error reading", info.Text);
        }

        [Fact]
        public void Configure_SavesTheLoginEncodedAndARestartReadsItBack()
        {
            OpenWithHistory();
            // Fills the dialog's private controls and clicks OK, which saves the settings.
            Boolean shown = WithDialog("Configure Application", f =>
            {
                Type t = f.GetType();
                ((CheckBox)t.GetField("cbAskForLogin", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f)).Checked = false;
                ((TextBox)t.GetField("tbUsername", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f)).Text = "preparer1";
                ((TextBox)t.GetField("tbPassword", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f)).Text = "s3cret";
                ((Button)t.GetField("btOK", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f)).PerformClick();
            }, () => Get<Button>("btConfig").PerformClick());
            Assert.True(shown);

            String saved = File.ReadAllText(Path.Combine(dir, "PREF_LgCfg.cfg"));
            // False is stored as "0", and neither the user name nor the password appears in plain
            // text.
            Assert.Contains("<AskForLogin>0</AskForLogin>", saved);
            Assert.DoesNotContain("preparer1", saved);
            Assert.DoesNotContain("s3cret", saved);

            // The restart rereads the file, which proves the encoding is undone on load.
            StartProgram();
            Assert.False(ConvertHelper.cfg.AskForLogin);
            Assert.Equal("preparer1", ConvertHelper.cfg.LoginUsername);
            Assert.Equal("s3cret", ConvertHelper.cfg.LoginPassword);
        }

        [Fact]
        public void Close_ClosesTheMainWindow()
        {
            OpenWithHistory();
            Get<Button>("btClose").PerformClick();
            // Closing a window opened with Show disposes it.
            Assert.True(form.IsDisposed);
        }

        [Theory]
        [InlineData("12345", "12345")]
        [InlineData("581234567", "581-23-4567")]
        [InlineData("581-23-4567", "581-23-4567")]
        public void FormatSSN_DashesNineDigitsOnly(String ssn, String shown)
        {
            // Only a nine-digit string gets dashes. Here five digits and an already dashed string
            // come back unchanged.
            StartProgram();
            form = new frmMain();
            Assert.Equal(shown, typeof(frmMain).GetMethod("FormatSSN", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(form, new Object[] { ssn }));
        }

        [Fact]
        public void SimpleEncoding_HidesTheTextAndDecodesIt()
        {
            SimpleEncoding c = new SimpleEncoding();
            String e = c.Enc("preparer1");
            Assert.DoesNotContain("preparer", e);
            Assert.Equal("preparer1", c.Dec(e));
            // Round-trips non-ASCII text, whose characters take several UTF-8 bytes each (€ takes
            // three), because Mix works byte by byte.
            Assert.Equal("Año ñ €", c.Dec(c.Enc("Año ñ €")));
            Assert.Equal("", c.Dec(""));
            Assert.Equal("", c.Enc(""));
        }

        [Fact]
        public void ClientManager_KeepsTheHistoryWhenTheFileIsReadAgainOrRenamed()
        {
            String f = AddEFile("584567890", "PEDRO SANTIAGO", "", "", "N", "L");
            // This unreadable EFile is skipped, so only one row is made.
            File.WriteAllText(Path.Combine(dir, "Transmit", "EFile_N38U589999999PR.xml"), "<PR_1040><Taxpayer>");
            StartProgram();
            Assert.True(ConvertHelper.Conv.GetClients());
            Assert.Equal(1, ConvertHelper.DBClients.dt.Rows.Count);
            Row("584567890")[12] = "PR2008000123456";
            ConvertHelper.DBClients.SaveToDisk();
            // The last 19 characters are N, 38U, nine SSN digits and PR.xml (1+3+9+6). Index
            // Length-19 is therefore the status letter, which becomes A.
            String accepted = f.Remove(f.Length - 19, 1).Insert(f.Length - 19, "A");
            File.Move(f, accepted);

            StartProgram();
            Assert.True(ConvertHelper.Conv.GetClients());
            Assert.Equal(1, ConvertHelper.DBClients.dt.Rows.Count);
            // The row is found by SSN, so it follows the renamed file and keeps its confirmation
            // number.
            Assert.Equal(accepted, Row("584567890")[3]);
            Assert.Equal("PR2008000123456", Row("584567890")[12]);

            // Without the folder the read fails, but column 3 is cleared before the folder is
            // listed, so the row is left with DBNull.
            Directory.Delete(Path.Combine(dir, "Transmit"), true);
            Assert.False(ConvertHelper.Conv.GetClients());
            Assert.Equal(DBNull.Value, Row("584567890")[3]);
        }
    }
}
