/*
 * Fills the user name from the caller's SpecialistLogin and, on OK, writes the typed name and
 * password back into that same object, which the caller reads once the dialog has closed.
 */
using System;
using System.Windows.Forms;
using Common.ETIE;

namespace Common.UI
{
	// Asks for the specialist's login to the ETIE service: OK fills the login's user name and password,
	// Cancel (or closing the window) leaves its Password null.
	public class frmLogin : System.Windows.Forms.Form
	{
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.TextBox tbUsername;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.TextBox tbPassword;
		private System.Windows.Forms.Button btOK;
		private System.Windows.Forms.Button btCancel;

		private SpecialistLogin login;

		public frmLogin(SpecialistLogin login)
		{
			InitializeComponent();

			try
			{ this.Icon = ConvertHelper.GetAppIcon();
			}
			catch {}

			// The caller's object is kept so both handlers write into it directly.
			this.login = login;
			this.tbUsername.Text = login.Username;
		}

		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.tbUsername = new System.Windows.Forms.TextBox();
			this.label2 = new System.Windows.Forms.Label();
			this.tbPassword = new System.Windows.Forms.TextBox();
			this.btOK = new System.Windows.Forms.Button();
			this.btCancel = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 19);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(72, 16);
			this.label1.TabIndex = 0;
			this.label1.Text = "Username:";
			// 
			// tbUsername
			// 
			this.tbUsername.Location = new System.Drawing.Point(96, 16);
			this.tbUsername.Name = "tbUsername";
			this.tbUsername.Size = new System.Drawing.Size(192, 20);
			this.tbUsername.TabIndex = 1;
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(16, 47);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(72, 16);
			this.label2.TabIndex = 2;
			this.label2.Text = "Password:";
			// 
			// tbPassword
			// 
			this.tbPassword.Location = new System.Drawing.Point(96, 44);
			this.tbPassword.Name = "tbPassword";
			this.tbPassword.PasswordChar = '*';
			this.tbPassword.Size = new System.Drawing.Size(192, 20);
			this.tbPassword.TabIndex = 3;
			// 
			// btOK
			// 
			this.btOK.Location = new System.Drawing.Point(128, 80);
			this.btOK.Name = "btOK";
			this.btOK.Size = new System.Drawing.Size(75, 24);
			this.btOK.TabIndex = 4;
			this.btOK.Text = "OK";
			this.btOK.Click += new System.EventHandler(this.btOK_Click);
			// 
			// btCancel
			// 
			this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btCancel.Location = new System.Drawing.Point(213, 80);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(75, 24);
			this.btCancel.TabIndex = 5;
			this.btCancel.Text = "Cancel";
			// 
			// frmLogin
			// 
			this.AcceptButton = this.btOK;
			this.CancelButton = this.btCancel;
			this.ClientSize = new System.Drawing.Size(304, 120);
			this.Controls.Add(this.label1);
			this.Controls.Add(this.tbUsername);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.tbPassword);
			this.Controls.Add(this.btOK);
			this.Controls.Add(this.btCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.MaximizeBox = false;
			this.MinimizeBox = false;
			this.Name = "frmLogin";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
			this.Text = "ETIE Login";
			this.Closed += new System.EventHandler(this.frmLogin_Closed);
			this.ResumeLayout(false);
		}

		private void btOK_Click(object sender, System.EventArgs e)
		{
			this.login.Username = this.tbUsername.Text;
			this.login.Password = this.tbPassword.Text;

			this.DialogResult = System.Windows.Forms.DialogResult.OK;
			this.Close();
		}

		private void frmLogin_Closed(object sender, System.EventArgs e)
		{
			// This also runs after OK. btOK_Click sets DialogResult before Close, so the typed
			// password survives only that path, and every other way of closing nulls it.
			if( this.DialogResult != System.Windows.Forms.DialogResult.OK )
				this.login.Password = null;
		}
	}
}
