/*
 * The labels, progress bar, timer and bCanceled are public fields for the caller to fill, start
 * and poll. The form itself only works out the time estimate and records a cancel. dtStart is
 * taken in the constructor, so elapsed time counts from when the form is built, not from when the
 * timer is started. With ControlBox off, Cancel is the only way the user can end a run.
 */
using System;
using System.Windows.Forms;

namespace Common.UI
{
	// Shows the EFile being sent (lbID its file, lbName, lbSSN) and the progress of the run; timerEstimation
	// shows the time spent and the time left. Cancel sets bCanceled, which stops the run after the current EFile.
	public class frmProgress : System.Windows.Forms.Form
	{
		public System.Windows.Forms.ProgressBar progressBar;
		public Boolean bCanceled;
		public System.Windows.Forms.Timer timerEstimation;
		public System.Windows.Forms.Label lbID;
		public System.Windows.Forms.Label lbName;
		public System.Windows.Forms.Label lbSSN;
		private System.Windows.Forms.Label label1;
		private System.Windows.Forms.Label label2;
		private System.Windows.Forms.Label label3;
		private System.Windows.Forms.Label lbEstimation;
		private System.Windows.Forms.Button btCancel;

		private DateTime dtStart;

		public frmProgress()
		{
			InitializeComponent();

			try
			{ this.Icon = ConvertHelper.GetAppIcon();
			}
			catch {}

			this.dtStart = DateTime.Now;
		}

		private void InitializeComponent()
		{
			this.label1 = new System.Windows.Forms.Label();
			this.lbID = new System.Windows.Forms.Label();
			this.label2 = new System.Windows.Forms.Label();
			this.lbName = new System.Windows.Forms.Label();
			this.label3 = new System.Windows.Forms.Label();
			this.lbSSN = new System.Windows.Forms.Label();
			this.progressBar = new System.Windows.Forms.ProgressBar();
			this.lbEstimation = new System.Windows.Forms.Label();
			this.btCancel = new System.Windows.Forms.Button();
			this.timerEstimation = new System.Windows.Forms.Timer();
			this.SuspendLayout();
			// 
			// label1
			// 
			this.label1.Location = new System.Drawing.Point(16, 16);
			this.label1.Name = "label1";
			this.label1.Size = new System.Drawing.Size(56, 16);
			this.label1.Text = "EFile:";
			// 
			// lbID
			// 
			this.lbID.AutoEllipsis = true;
			this.lbID.Location = new System.Drawing.Point(80, 16);
			this.lbID.Name = "lbID";
			this.lbID.Size = new System.Drawing.Size(320, 16);
			// 
			// label2
			// 
			this.label2.Location = new System.Drawing.Point(16, 40);
			this.label2.Name = "label2";
			this.label2.Size = new System.Drawing.Size(56, 16);
			this.label2.Text = "Name:";
			// 
			// lbName
			// 
			this.lbName.Location = new System.Drawing.Point(80, 40);
			this.lbName.Name = "lbName";
			this.lbName.Size = new System.Drawing.Size(320, 16);
			// 
			// label3
			// 
			this.label3.Location = new System.Drawing.Point(16, 64);
			this.label3.Name = "label3";
			this.label3.Size = new System.Drawing.Size(56, 16);
			this.label3.Text = "SSN:";
			// 
			// lbSSN
			// 
			this.lbSSN.Location = new System.Drawing.Point(80, 64);
			this.lbSSN.Name = "lbSSN";
			this.lbSSN.Size = new System.Drawing.Size(320, 16);
			// 
			// progressBar
			// 
			this.progressBar.Location = new System.Drawing.Point(16, 92);
			this.progressBar.Name = "progressBar";
			this.progressBar.Size = new System.Drawing.Size(384, 20);
			// 
			// lbEstimation
			// 
			this.lbEstimation.Location = new System.Drawing.Point(16, 124);
			this.lbEstimation.Name = "lbEstimation";
			this.lbEstimation.Size = new System.Drawing.Size(296, 16);
			// 
			// btCancel
			// 
			this.btCancel.Location = new System.Drawing.Point(325, 120);
			this.btCancel.Name = "btCancel";
			this.btCancel.Size = new System.Drawing.Size(75, 24);
			this.btCancel.TabIndex = 0;
			this.btCancel.Text = "Cancel";
			this.btCancel.Click += new System.EventHandler(this.btCancel_Click);
			// 
			// timerEstimation
			// 
			this.timerEstimation.Interval = 1000;
			this.timerEstimation.Tick += new System.EventHandler(this.timerEstimation_Tick);
			// 
			// frmProgress
			// 
			this.ClientSize = new System.Drawing.Size(416, 160);
			this.ControlBox = false;
			this.Controls.Add(this.label1);
			this.Controls.Add(this.lbID);
			this.Controls.Add(this.label2);
			this.Controls.Add(this.lbName);
			this.Controls.Add(this.label3);
			this.Controls.Add(this.lbSSN);
			this.Controls.Add(this.progressBar);
			this.Controls.Add(this.lbEstimation);
			this.Controls.Add(this.btCancel);
			this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
			this.Name = "frmProgress";
			this.Text = "Sending EFiles";
			this.Closed += new System.EventHandler(this.frmProgress_Closed);
			this.ResumeLayout(false);
		}

		private void btCancel_Click(object sender, System.EventArgs e)
		{
			this.bCanceled = true;
			// Disabled after the first click, since a second click would change nothing.
			this.btCancel.Enabled = false;
		}

		private void timerEstimation_Tick(object sender, System.EventArgs e)
		{
			TimeSpan spent = DateTime.Now - this.dtStart;
			string s = "Elapsed: " + spent.ToString(@"hh\:mm\:ss");
			if( this.progressBar.Value > 0 )
			{
				// The time per finished step is applied to the remaining steps: 30 s spent at 3 of
				// 10 gives 30 × 7 / 3 = 70 s left. The line is skipped at 0 to avoid dividing by
				// zero.
				TimeSpan left = TimeSpan.FromSeconds(spent.TotalSeconds * (this.progressBar.Maximum - this.progressBar.Value) / this.progressBar.Value);
				s += "   Left: " + left.ToString(@"hh\:mm\:ss");
			}
			this.lbEstimation.Text = s;
		}

		private void frmProgress_Closed(object sender, System.EventArgs e)
		{
			// Stops the ticks so nothing updates the closed window.
			this.timerEstimation.Enabled = false;
		}
	}
}
