/*
 * Lists the e-file rows held in the shared ConvertHelper.DBClients.dt table and lets the user
 * filter them, check rows and send the checked ones through ConvertHelper.Conv.ProcessSelected.
 * Each ListViewItem keeps its DataRow in Tag. Column 2 of that row holds the selection flag as the
 * string "1" or "0", and the check handlers, the All/None buttons and UpdateLVI keep the flag and
 * the checkbox in step. Column 12 (confirmation) marks a row accepted, column 11 holds an error
 * code, and a DBNull in column 3 makes a row unsendable. Selecting an item fills an RTF template
 * with the row's fields for the details pane.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using LorviBex.Logging;
using System.Data;
using Common.Transmitters.FTP;
using Common.Converting;
using Common.Xml.PR_1040;

namespace Common.UI
{
	public class frmMain : System.Windows.Forms.Form
	{
		private System.Windows.Forms.GroupBox groupBox1;
		private System.Windows.Forms.TextBox tbSearch;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.ComboBox cbView;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.ListView lvEFiles;
		private System.Windows.Forms.Button btSend;
		private System.Windows.Forms.Button btConfig;
		private System.Windows.Forms.Button btClose;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.ColumnHeader columnHeader4;
		private System.Windows.Forms.Button btnSelAll;
		private System.Windows.Forms.Button btnSelNone;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.RichTextBox rtfInfo;
		private System.Windows.Forms.GroupBox gbInfos;
		private System.Windows.Forms.TextBox tbTemplateRTF;

		/// <summary>
		/// True only while btSend_Click runs; while it is set, Close, Configure and Send do nothing
		/// and ItemCheck undoes any checkbox change.
		/// </summary>
		private bool bSending;

		public frmMain()
		{
			//
			// Required for Windows Form Designer support
			//
			InitializeComponent();

			// If the icon cannot be loaded, the failure is ignored and the form keeps its default
			// icon.
			try
			{ this.Icon = ConvertHelper.GetAppIcon();
			}
			catch {}

			this.Text = ConvertHelper.GetFormTitle();

			// If the configured index cannot be converted or is outside the four view entries
			// (0–3), the view falls back to All (0).
			try
			{ this.cbView.SelectedIndex = Convert.ToInt32(ConvertHelper.cfg.DefaultViewIndex); }
			catch
			{ this.cbView.SelectedIndex = 0;}
		}

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			bSending = false;

			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// This method is required for Windows Form Designer support.
		/// Do not change the method contents inside the source code editor. The Forms designer might
		/// not be able to load this method if it was changed manually.
		/// </summary>
		private void InitializeComponent()
		{
			this.groupBox1 = new System.Windows.Forms.GroupBox();
			this.btnSelNone = new System.Windows.Forms.Button();
			this.btnSelAll = new System.Windows.Forms.Button();
			this.label3 = new System.Windows.Forms.Label();
			this.cbView = new System.Windows.Forms.ComboBox();
			this.label1 = new System.Windows.Forms.Label();
			this.lvEFiles = new System.Windows.Forms.ListView();
			this.columnHeader4 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.tbSearch = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.btSend = new System.Windows.Forms.Button();
			this.btConfig = new System.Windows.Forms.Button();
			this.btClose = new System.Windows.Forms.Button();
			this.gbInfos = new System.Windows.Forms.GroupBox();
			this.tbTemplateRTF = new System.Windows.Forms.TextBox();
			this.rtfInfo = new System.Windows.Forms.RichTextBox();
			this.groupBox1.SuspendLayout();
			this.gbInfos.SuspendLayout();
			this.SuspendLayout();
			// 
			// groupBox1
			// 
			this.groupBox1.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | (System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
			this.groupBox1.Controls.Add(this.btnSelNone);
			this.groupBox1.Controls.Add(this.btnSelAll);
			this.groupBox1.Controls.Add(this.label3);
			this.groupBox1.Controls.Add(this.cbView);
			this.groupBox1.Controls.Add(this.label1);
			this.groupBox1.Controls.Add(this.lvEFiles);
			this.groupBox1.Controls.Add(this.tbSearch);
			this.groupBox1.Controls.Add(this.label2);
			this.groupBox1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.groupBox1.Location = new System.Drawing.Point(8, 8);
			this.groupBox1.Name = "groupBox1";
			this.groupBox1.Size = new System.Drawing.Size(592, 504);
			this.groupBox1.TabIndex = 4;
			this.groupBox1.TabStop = false;
			this.groupBox1.Text = "EFiles";
			// 
			// btnSelNone
			// 
			this.btnSelNone.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnSelNone.Location = new System.Drawing.Point(339, 22);
			this.btnSelNone.Name = "btnSelNone";
			this.btnSelNone.Size = new System.Drawing.Size(56, 20);
			this.btnSelNone.TabIndex = 11;
			this.btnSelNone.Text = "None";
			this.btnSelNone.Click += new System.EventHandler(this.btnSelNone_Click);
			// 
			// btnSelAll
			// 
			this.btnSelAll.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btnSelAll.Location = new System.Drawing.Point(283, 22);
			this.btnSelAll.Name = "btnSelAll";
			this.btnSelAll.Size = new System.Drawing.Size(56, 20);
			this.btnSelAll.TabIndex = 10;
			this.btnSelAll.Text = "All";
			this.btnSelAll.Click += new System.EventHandler(this.btnSelAll_Click);
			// 
			// label3
			// 
			this.label3.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label3.Location = new System.Drawing.Point(243, 25);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(48, 16);
			this.label3.TabIndex = 12;
			this.label3.Text = "Select:";
			// 
			// cbView
			// 
			this.cbView.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.cbView.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
			this.cbView.Items.AddRange(new object[] {
														"All",
														"Ready",
														"Errors",
														"Accepted"});
			this.cbView.Location = new System.Drawing.Point(464, 21);
			this.cbView.Name = "cbView";
			this.cbView.Size = new System.Drawing.Size(120, 21);
			this.cbView.TabIndex = 9;
			this.cbView.SelectionChangeCommitted += new System.EventHandler(this.cbView_SelectionChangeCommitted);
			// 
			// label1
			// 
			this.label1.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label1.Location = new System.Drawing.Point(432, 25);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(40, 16);
			this.label1.TabIndex = 8;
			this.label1.Text = "View:";
			// 
			// lvEFiles
			// 
			this.lvEFiles.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | (System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
			this.lvEFiles.CheckBoxes = true;
			this.lvEFiles.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																					   this.columnHeader4,
																					   this.columnHeader1,
																					   this.columnHeader2,
																					   this.columnHeader3});
			this.lvEFiles.FullRowSelect = true;
			this.lvEFiles.GridLines = true;
			this.lvEFiles.HideSelection = false;
			this.lvEFiles.Location = new System.Drawing.Point(8, 48);
			this.lvEFiles.MultiSelect = false;
			this.lvEFiles.Name = "lvEFiles";
			this.lvEFiles.Size = new System.Drawing.Size(575, 448);
			this.lvEFiles.TabIndex = 7;
			this.lvEFiles.View = System.Windows.Forms.View.Details;
			this.lvEFiles.SelectedIndexChanged += new System.EventHandler(this.lvEFiles_SelectedIndexChanged);
			this.lvEFiles.ItemCheck += new System.Windows.Forms.ItemCheckEventHandler(this.lvEFiles_ItemCheck);
			this.lvEFiles.ItemChecked += new System.Windows.Forms.ItemCheckedEventHandler(this.lvEFiles_ItemChecked);
			// 
			// columnHeader4
			// 
			this.columnHeader4.Text = "";
			this.columnHeader4.Width = 22;
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "Name";
			this.columnHeader1.Width = 200;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "SSN";
			this.columnHeader2.Width = 80;
			// 
			// columnHeader3
			// 
			this.columnHeader3.Text = "Status";
			this.columnHeader3.Width = 244;
			// 
			// tbSearch
			// 
			this.tbSearch.Location = new System.Drawing.Point(38, 21);
			this.tbSearch.Name = "tbSearch";
			this.tbSearch.Size = new System.Drawing.Size(162, 20);
			this.tbSearch.TabIndex = 5;
			this.tbSearch.Text = "";
			this.tbSearch.TextChanged += new System.EventHandler(this.tbSearch_TextChanged);
			// 
			// label2
			// 
			this.label2.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.label2.Location = new System.Drawing.Point(9, 24);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(104, 16);
			this.label2.TabIndex = 4;
			this.label2.Text = "Find:";
			// 
			// btSend
			// 
			this.btSend.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.btSend.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btSend.Location = new System.Drawing.Point(608, 16);
			this.btSend.Name = "btSend";
			this.btSend.Size = new System.Drawing.Size(336, 56);
			this.btSend.TabIndex = 5;
			this.btSend.Text = "Send Selected EFiles";
			this.btSend.Click += new System.EventHandler(this.btSend_Click);
			// 
			// btConfig
			// 
			this.btConfig.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.btConfig.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btConfig.Location = new System.Drawing.Point(608, 80);
			this.btConfig.Name = "btConfig";
			this.btConfig.Size = new System.Drawing.Size(336, 32);
			this.btConfig.TabIndex = 6;
			this.btConfig.Text = "Configure Application";
			this.btConfig.Click += new System.EventHandler(this.btConfig_Click);
			// 
			// btClose
			// 
			this.btClose.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
			this.btClose.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.btClose.Location = new System.Drawing.Point(608, 120);
			this.btClose.Name = "btClose";
			this.btClose.Size = new System.Drawing.Size(336, 32);
			this.btClose.TabIndex = 7;
			this.btClose.Text = "Close";
			this.btClose.Click += new System.EventHandler(this.btClose_Click);
			// 
			// gbInfos
			// 
			this.gbInfos.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
				| System.Windows.Forms.AnchorStyles.Right)));
			this.gbInfos.Controls.Add(this.tbTemplateRTF);
			this.gbInfos.Controls.Add(this.rtfInfo);
			this.gbInfos.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.gbInfos.Location = new System.Drawing.Point(608, 160);
			this.gbInfos.Name = "gbInfos";
			this.gbInfos.Size = new System.Drawing.Size(336, 352);
			this.gbInfos.TabIndex = 8;
			this.gbInfos.TabStop = false;
			this.gbInfos.Text = "Selected EFile Info";
			// 
			// tbTemplateRTF
			// 
			this.tbTemplateRTF.Enabled = false;
			this.tbTemplateRTF.HideSelection = false;
			this.tbTemplateRTF.Location = new System.Drawing.Point(8, 16);
			this.tbTemplateRTF.Name = "tbTemplateRTF";
			this.tbTemplateRTF.ReadOnly = true;
			this.tbTemplateRTF.TabIndex = 5;
			this.tbTemplateRTF.Text = @"{\rtf1\ansi\ansicpg1252\deff0\deflang1033{\fonttbl{\f0\fswiss\fcharset0 Arial;}{\f1\fswiss\fprq2\fcharset0 Arial;}}
{\colortbl ;\red0\green0\blue0;\red40\green50\blue185;\red0\green100\blue30;\red70\green0\blue128;\red175\green0\blue0;}
{\*\generator Msftedit 5.41.15.1507;}\viewkind4\uc1\pard\cf1\b\f0\fs20 TaxPayer\par
\b0   SSN\cf0 : \cf2 [[VAR1]]\par
\cf0   Full Name: \cf2 [[VAR2]]\cf0\par
\par
\b Spouse\b0  \par
  SSN: \cf2 [[VAR6]]\cf0\par
  Full Name: \cf2 [[VAR7]]\cf0\par
\par
Filling jointly: \cf2 [[VAR9]]\cf0\par
Form: \cf2 [[VAR5]]\cf0\par
\par
Posted:\cf3  [[VAR3]]\par
\cf0 Updated:\cf3  [[VAR8]]\par
\par
\cf0\b Status\b0 : \cf4\b\f1 [[VAR4]]\cf0\b0\f0\par
\par
Confirmation Number:\cf3  \cf5\b\f1 [[VAR10]]\cf3\b0\f0\par
\cf0 EFile Sent by:\cf2  \cf5 [[VAR11]]\cf2\par
}";
			this.tbTemplateRTF.Visible = false;
			this.tbTemplateRTF.WordWrap = false;
			// 
			// rtfInfo
			// 
			this.rtfInfo.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) | (System.Windows.Forms.AnchorStyles.Left | System.Windows.Forms.AnchorStyles.Right);
			this.rtfInfo.BackColor = System.Drawing.SystemColors.Control;
			this.rtfInfo.BorderStyle = System.Windows.Forms.BorderStyle.None;
			this.rtfInfo.ForeColor = System.Drawing.SystemColors.ControlText;
			this.rtfInfo.Location = new System.Drawing.Point(8, 24);
			this.rtfInfo.Name = "rtfInfo";
			this.rtfInfo.ReadOnly = true;
			this.rtfInfo.Size = new System.Drawing.Size(320, 320);
			this.rtfInfo.TabIndex = 0;
			this.rtfInfo.TabStop = false;
			this.rtfInfo.Text = "";
			this.rtfInfo.Visible = false;
			// 
			// frmMain
			// 
			this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
			this.ClientSize = new System.Drawing.Size(952, 518);
			this.Controls.Add(this.gbInfos);
			this.Controls.Add(this.btClose);
			this.Controls.Add(this.btConfig);
			this.Controls.Add(this.btSend);
			this.Controls.Add(this.groupBox1);
			this.MinimumSize = new System.Drawing.Size(780, 400);
			this.Name = "frmMain";
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Puerto Rico EFile Send";
			this.Load += new System.EventHandler(this.frmMain_Load);
			this.groupBox1.ResumeLayout(false);
			this.gbInfos.ResumeLayout(false);
			this.ResumeLayout(false);

		}
		#endregion



		private void btClose_Click(object sender, System.EventArgs e)
		{
			if( bSending )
				return;

			this.Close();
		}

		private void btConfig_Click(object sender, System.EventArgs e)
		{
			if( bSending )
				return;

			new frmConfig().ShowDialog();
		}

		private void btSend_Click(object sender, System.EventArgs e)
		{
			if( bSending )
				return;

			this.bSending = true;

			// Credentials come from the login dialog or from configuration. After the dialog, a
			// null Password counts as cancellation and ends the send before any flag is changed.
			if (ConvertHelper.cfg.AskForLogin)
			{
				ConvertHelper.SLogin.Username = ConvertHelper.SLogin.Password = "";
				frmLogin lf = new frmLogin(ConvertHelper.SLogin);
				lf.ShowDialog();
				
				if (ConvertHelper.SLogin.Password == null) 
				{	
					this.bSending = false;
					return;
				}
			}
			else
			{
				ConvertHelper.SLogin.Password = ConvertHelper.cfg.LoginPassword;
				ConvertHelper.SLogin.Username = ConvertHelper.cfg.LoginUsername;

				// Empty configured credentials abort the send and leave every row flag as it was.
				if (ConvertHelper.SLogin.Password.Length <= 0 || ConvertHelper.SLogin.Username.Length <= 0)
				{	
					MessageBox.Show("You tried to send EFiles without Login and/or Password introduced in configuration!", "Unable to start sending" , MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
					this.bSending = false;
					return;
				}
			}
 
			// Every row is cleared first and only listed items copy their checkbox in. Rows hidden
			// by the current view or search are therefore never sent, even if they were flagged
			// earlier.
			foreach( DataRow tmprow in ConvertHelper.DBClients.dt.Rows )
			{
				tmprow[2] = "0";
			}

			foreach(ListViewItem lvi in this.lvEFiles.Items)
			{
				DataRow dr = (DataRow)(lvi.Tag);
				dr[2] = lvi.Checked ? "1" : "0";
			}

			// Called only after the column 2 flags are final. The list is rebuilt afterwards to
			// show status changes, using the current view and no search text.
			ConvertHelper.Conv.ProcessSelected();

			this.bSending = false;
			this.RefreshLV(null);
		}
		

		private void frmMain_Load(object sender, System.EventArgs e)
		{
			LoadClients();
			RefreshLV(null);
		}

		private void LoadClients()
		{
			// After the fetch, every row is flagged "1"; UpdateLVI later clears the flag on
			// accepted rows and rows without a blob.
			ConvertHelper.Conv.GetClients();

			foreach( DataRow tmprow in ConvertHelper.DBClients.dt.Rows )
			{
				tmprow[2] = "1";
			}
		}


		private void RefreshLV(string SearchString)
		{
			this.lvEFiles.BeginUpdate();
			this.lvEFiles.Items.Clear();
			int count = 0;

			string LSearchString = "";

			if( SearchString != null )
				LSearchString = SearchString.ToUpper();
				
			foreach( DataRow tmprow in ConvertHelper.DBClients.dt.Rows )
			{
				// View 0 shows every row. View 1 (Ready) shows rows with neither a confirmation
				// nor an error, view 2 shows errors that were not accepted, and view 3 shows
				// accepted rows only.
				switch( this.cbView.SelectedIndex )
				{
					case 1: // Ready
						if( tmprow[12].ToString().Length > 0) continue; // Accepted
						if( tmprow[11].ToString().Length > 0) continue; // Error
						break;
					case 2: // Errors
						if( tmprow[12].ToString().Length > 0) continue; // Accepted
						if( tmprow[11].ToString().Length <= 0) continue; // Error
						break;
					case 3: // Accepted
						if( tmprow[12].ToString().Length <= 0) continue; // Accepted
						break;
				}

				// The upper-cased term is matched against the upper-cased name (column 4), the raw
				// SSN and the dashed SSN. For example, "123-45" matches a stored "123456789"
				// through "123-45-6789".
				if( SearchString != null )
				{
					bool found = false;

					if( tmprow[4].ToString().ToUpper().IndexOf(LSearchString) >= 0 )
						found = true;

					if( !found && tmprow[0].ToString().IndexOf(LSearchString) >= 0 )
						found = true;
					
					if( !found && FormatSSN(tmprow[0].ToString()).IndexOf(LSearchString) >= 0 )
						found = true;

					if( !found )
						continue;
				}


				count++;

				ListViewItem lvi = new ListViewItem();

				lvi.ForeColor = Color.Black;

				// count grows only for rows that pass both filters, so shading alternates by
				// visible position: the first row is white and the second light blue.
				if( count % 2 == 0 )
					lvi.BackColor = Color.FromArgb(243, 249, 255);
				else
					lvi.BackColor = Color.FromArgb(255, 255, 255);
				
				// Three empty subitems make indices 1–3 exist before UpdateLVI writes name, SSN
				// and status.
				lvi.SubItems.Add("");
				lvi.SubItems.Add("");
				lvi.SubItems.Add("");

				lvi.Tag = tmprow;
				this.UpdateLVI(lvi);

				this.lvEFiles.Items.Add(lvi);
			}

			this.lvEFiles.EndUpdate();
		}

		/// <summary>
		/// Settings are applied in order, so the later one wins. An accepted row is green and
		/// unchecked; otherwise the checkbox follows the flag and an error turns the text red. A
		/// missing blob overrides both.
		/// </summary>
		private void UpdateLVI(ListViewItem lvi)
		{	
			DataRow dr = (DataRow)lvi.Tag;

			if( dr == null )
				return;

			lvi.SubItems[1].Text = (string)dr[4];
			lvi.SubItems[2].Text = this.FormatSSN((string)dr[0]);
			lvi.SubItems[3].Text = this.GetStatus(dr);
			lvi.ForeColor = Color.FromArgb(0, 0, 0);

			if( dr[12].ToString().Length > 0 )
			{ // This one has been already Accepted
				lvi.Checked = false;
				dr[2] = "0";
				lvi.ForeColor = Color.FromArgb(0, 120, 30);
			}
			else // It shouldn't be checked if haven't been accepted.
			{
				lvi.Checked = ("1".Equals((string)dr[2]));

				if( dr[11].ToString().Length > 0 )
				{ // If has error
					lvi.ForeColor = Color.FromArgb(140, 0, 30);
				}
			}

			if( dr[3] == System.DBNull.Value )
			{ // If has no blob, is unusable!
				lvi.Checked = false;
				dr[2] = "0";
				lvi.ForeColor = Color.FromArgb(70, 70, 70);
			}
		}

		private string GetStatus(DataRow dr)
		{
			// Acceptance takes precedence, so a row with both a confirmation and an error code
			// reads "Accepted".
			if( dr[12].ToString().Length > 0 ) // Accepted
				return "Accepted";
			else if( dr[11].ToString().Length > 0 ) // Error
				return "Rejected,  ErrorCode: \"" + dr[11].ToString() + "\"";
			else
				return "Ready";
		}

		private string GetSourceRTFText()
		{
			// Appending "" turns a null Text into an empty string.
			return this.tbTemplateRTF.Text + "";
		}

		/// <summary>
		/// Inputs shorter than 9 characters come back unchanged. Longer ones are trimmed, stripped
		/// of dashes and re-dashed: "123-45-6789" becomes "123456789", then "123-456789", then
		/// "123-45-6789".
		/// </summary>
		private string FormatSSN(string SSN)
		{
			if( SSN == null )
				SSN = "";
			
			if( SSN.Length < 9 )
				return SSN;
				
			SSN = SSN.Trim();
			SSN = SSN.Replace("-", "");
			SSN = SSN.Insert(3, "-");
			SSN = SSN.Insert(6, "-");
			
			return SSN;
		}

		/// <summary>
		/// Any code other than "L" or "S" shows as an empty form name.
		/// </summary>
		private string gForm(string s)
		{
			if (s.Equals("L")) return "Long";
			if (s.Equals("S")) return "Short";
			return "";
		}

		/// <summary>
		/// Only "Y" reads as Yes; any other value, including empty, reads No.
		/// </summary>
		private string gFilling(string s)
		{
			if (s.Equals("Y")) return "Yes";
			return "No";
		}

		private string GetStatusFinalRTFText(DataRow dr)
		{

			// Each token is replaced whole, brackets included, so "[[VAR1]]" never touches
			// "[[VAR10]]" or "[[VAR11]]".
			try
			{
				string rtf = this.GetSourceRTFText();
				
				rtf = rtf.Replace("[[VAR2]]", dr[4].ToString());
				rtf = rtf.Replace("[[VAR1]]", this.FormatSSN(dr[0].ToString()));
				
				rtf = rtf.Replace("[[VAR7]]", dr[5].ToString());
                rtf = rtf.Replace("[[VAR6]]", this.FormatSSN(dr[1].ToString()));

                rtf = rtf.Replace("[[VAR4]]", this.GetStatus(dr));
				rtf = rtf.Replace("[[VAR5]]", this.gForm(dr[7].ToString()));
				rtf = rtf.Replace("[[VAR9]]", this.gFilling(dr[6].ToString()));
				// Columns 9 and 10 must be 16-digit stamps: year, month, day, hour, minute, second
				// and hundredths. If either fails to parse, the whole pane shows the fixed error
				// text below.
				DateTime dt = DateTime.ParseExact(dr[9].ToString(), "yyyyMMddHHmmssff", null);
				rtf = rtf.Replace("[[VAR3]]", dt.ToString());
				dt = DateTime.ParseExact(dr[10].ToString(), "yyyyMMddHHmmssff", null);
				rtf = rtf.Replace("[[VAR8]]", dt.ToString());
				rtf = rtf.Replace("[[VAR10]]", dr[12].ToString());
				rtf = rtf.Replace("[[VAR11]]", dr[8].ToString());

				return rtf;
			}
			catch
			{ // Error reading status
				return "{\\rtf1\\ansi\\ansicpg1252\\deff0\\deflang1033{\\fonttbl{\\f0\\fswiss\\fcharset0 Arial;}}\n\\viewkind4\\uc1\\pard\\f0\\fs20 " + 
					"Error reading informations" + 
					"\\par\n}";
			}
		}

		private void lvEFiles_SelectedIndexChanged(object sender, System.EventArgs e)
		{
			// MultiSelect is off, so at most one item is selected; with none selected the details
			// pane is hidden.
			if( this.lvEFiles.SelectedIndices.Count <= 0 )
			{
				this.rtfInfo.Visible = false;
				return;
			}

			ListViewItem lvi = this.lvEFiles.SelectedItems[0];
			DataRow dr = (DataRow)lvi.Tag;
			
			string rtf = this.GetStatusFinalRTFText(dr); // La Data, todos los campos de host + status final
			this.rtfInfo.Rtf = rtf;
			this.rtfInfo.Visible = true;
		}

		private void btnSelAll_Click(object sender, System.EventArgs e)
		{
			this.lvEFiles.BeginUpdate();			

			DataRow dr;
			// Only listed items are touched, and accepted or blob-less rows are skipped.
			foreach(ListViewItem lvi in this.lvEFiles.Items)
			{
				dr = (DataRow)lvi.Tag;
				if( dr[12].ToString().Length <= 0 && dr[3] != System.DBNull.Value ) // Accepted = Blank && has blob
				{
					lvi.Checked = true;
					dr[2] = "1";
				}
			}

			this.lvEFiles.EndUpdate();				
		}

		private void btnSelNone_Click(object sender, System.EventArgs e)
		{
			this.lvEFiles.BeginUpdate();			

			DataRow dr;
			// Clears only listed items; rows hidden by the filter keep their flags.
			foreach(ListViewItem lvi in this.lvEFiles.Items)
			{
				lvi.Checked = false;
				dr = (DataRow)lvi.Tag;
				dr[2] = "0";
			}

			this.lvEFiles.EndUpdate();
		}

		private void lvEFiles_ItemCheck(object sender, System.Windows.Forms.ItemCheckEventArgs e)
		{
			// During a send, every checkbox change is reverted.
			if( this.bSending )
			{
				e.NewValue = e.CurrentValue;
				return;
			}

			if( this.lvEFiles.SelectedIndices.Count <= 0 )
			{
				this.rtfInfo.Visible = false;
			}
			
			if( e == null )
				return;
				
			if( e.Index < 0 )
				return;
				
			ListViewItem lvi = this.lvEFiles.Items[e.Index];
			DataRow dr = (DataRow)lvi.Tag;
			// A check is refused for accepted rows, with a warning, and silently for rows without
			// a blob.
			if( e.NewValue != CheckState.Unchecked )
			{ // Tried to change it to checked...
				if( dr[12].ToString().Length > 0 )
				{ // but it has been already accepted
					e.NewValue = CheckState.Unchecked;
					MessageBox.Show("You tried to select an EFile that had already been accepted!", "Warning" , MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
				}

				if( dr[3] == System.DBNull.Value )
				{
					e.NewValue = CheckState.Unchecked;
				}
			}
					
			// The flag always follows the final NewValue. ItemChecked then compares it with the
			// checkbox to undo a refused check.
			dr[2] = (e.NewValue == CheckState.Checked) ? "1" : "0";
		}

		private void lvEFiles_ItemChecked(object sender, System.Windows.Forms.ItemCheckedEventArgs e)
		{ // A ListView that takes the check lvEFiles_ItemCheck refused gets it put back
			// Toggling raises ItemCheck again, which writes the flag from the new value, so the
			// second pass finds both in agreement and stops.
			if( e.Item.Checked != "1".Equals((string)((DataRow)e.Item.Tag)[2]) )
				e.Item.Checked = !e.Item.Checked;
		}


		private void cbView_SelectionChangeCommitted(object sender, System.EventArgs e)
		{
			this.RefreshLV(null);
		}

		private void tbSearch_TextChanged(object sender, System.EventArgs e)
		{
			// An empty box passes null, so no search filter applies.
			if( this.tbSearch.Text.Length <= 0 )
			{
				this.RefreshLV(null);
				return;
			}

			this.RefreshLV(this.tbSearch.Text);
		}




	}
}
