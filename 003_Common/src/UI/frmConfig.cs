/*
 * Loads the three login settings from ConvertHelper.cfg into the dialog and, only on OK, writes
 * the edited values back and saves them; Cancel closes without touching cfg.
 */
using System;
using System.Windows.Forms;

namespace Common.UI
{
	// Edits the login settings that WConfig.Save writes to PREF_LgCfg.cfg.
	public class frmConfig : System.Windows.Forms.Form
	{
		private System.Windows.Forms.CheckBox cbAskForLogin;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox tbUsername;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox tbPassword;
		private System.Windows.Forms.Button btOK;
		private System.Windows.Forms.Button btCancel;

		public frmConfig()
		{
			InitializeComponent();

			try
			{ this.Icon = ConvertHelper.GetAppIcon();
			}
			catch {}

			// The boxes start from the decoded values held in cfg, so the saved password reappears
			// masked.
			this.cbAskForLogin.Checked = ConvertHelper.cfg.AskForLogin;
			this.tbUsername.Text = ConvertHelper.cfg.LoginUsername;
			this.tbPassword.Text = ConvertHelper.cfg.LoginPassword;
		}

		private void InitializeComponent()
		{
			this.cbAskForLogin = new System.Windows.Forms.CheckBox();
			this.label1 = new System.Windows.Forms.Label();
			this.tbUsername = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.tbPassword = new System.Windows.Forms.TextBox();
			this.btOK = new System.Windows.Forms.Button();
			this.btCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// cbAskForLogin
			// 
			this.cbAskForLogin.Location = new System.Drawing.Point(16, 16);
			this.cbAskForLogin.Name = "cbAskForLogin";
			this.cbAskForLogin.Size = new System.Drawing.Size(272, 20);
			this.cbAskForLogin.TabIndex = 0;
			this.cbAskForLogin.Text = "Ask for login when sending";
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 48);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(72, 16);
			this.label1.TabIndex = 1;
			this.label1.Text = "Username:";
			// 
			// tbUsername
			// 
			this.tbUsername.Location = new System.Drawing.Point(96, 45);
			this.tbUsername.Name = "tbUsername";
			this.tbUsername.Size = new System.Drawing.Size(192, 20);
			this.tbUsername.TabIndex = 2;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(16, 76);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(72, 16);
			this.label2.TabIndex = 3;
			this.label2.Text = "Password:";
			// 
			// tbPassword
			// 
			this.tbPassword.Location = new System.Drawing.Point(96, 73);
			this.tbPassword.Name = "tbPassword";
			this.tbPassword.PasswordChar = '*';
			this.tbPassword.Size = new System.Drawing.Size(192, 20);
			this.tbPassword.TabIndex = 4;
			// 
			// btOK
			// 
			this.btOK.Location = new System.Drawing.Point(128, 112);
			this.btOK.Name = "btOK";
			this.btOK.Size = new System.Drawing.Size(75, 24);
			this.btOK.TabIndex = 5;
			this.btOK.Text = "OK";
			this.btOK.Click += new System.EventHandler(this.btOK_Click);
			// 
			// btCancel
			// 
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btCancel.Location = new System.Drawing.Point(213, 112);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(75, 24);
			this.btCancel.TabIndex = 6;
			this.btCancel.Text = "Cancel";
			// 
			// frmConfig
			// 
			this.AcceptButton = this.btOK;
			this.CancelButton = this.btCancel;
			this.ClientSize = new System.Drawing.Size(304, 152);
			this.Controls.Add(this.cbAskForLogin);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.tbUsername);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.tbPassword);
			this.Controls.Add(this.btOK);
			this.Controls.Add(this.btCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmConfig";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "Configure Application";
			this.ResumeLayout(false);
		}

		private void btOK_Click(object sender, System.EventArgs e)
		{
			ConvertHelper.cfg.AskForLogin = this.cbAskForLogin.Checked;
			ConvertHelper.cfg.LoginUsername = this.tbUsername.Text;
			ConvertHelper.cfg.LoginPassword = this.tbPassword.Text;
			// cfg is updated first so Save writes what was typed.
			ConvertHelper.cfg.Save();

			this.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.Close();
		}
	}
}
