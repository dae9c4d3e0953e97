/*
 * Fills a three-column list from the given entries, in their order, and does nothing else. Close
 * only dismisses the window. Every entry must be a String[] of at least three items, or the cast
 * or indexing throws.
 */
using System;
using System.Windows.Forms;
using System.Collections;

namespace Common.UI
{
	// The send error report: one row per entry of ETIESendErrorLog, a String[3] of who, error code and message.
	public class frmSendReport : System.Windows.Forms.Form
	{
		private System.Windows.Forms.ListView lvErrors;
		private System.Windows.Forms.ColumnHeader columnHeader1;
		private System.Windows.Forms.ColumnHeader columnHeader2;
		private System.Windows.Forms.ColumnHeader columnHeader3;
		private System.Windows.Forms.Button btClose;

		public frmSendReport(ArrayList entries)
		{
			InitializeComponent();

			try
			{ this.Icon = ConvertHelper.GetAppIcon();
			}
			catch {}

			foreach( String[] entry in entries )
			{
				ListViewItem lvi = new ListViewItem(entry[0]);
				lvi.SubItems.Add(entry[1]);
				// Line breaks become two spaces so the message fits one row, and the tooltip keeps
				// the full text.
				lvi.SubItems.Add(entry[2].Replace("\r\n", "  "));
				lvi.ToolTipText = entry[2];
				this.lvErrors.Items.Add(lvi);
			}
		}

		private void InitializeComponent()
		{
			this.lvErrors = new System.Windows.Forms.ListView();
			this.columnHeader1 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader2 = new System.Windows.Forms.ColumnHeader();
			this.columnHeader3 = new System.Windows.Forms.ColumnHeader();
			this.btClose = new System.Windows.Forms.Button();
			this.SuspendLayout();
			// 
			// lvErrors
			// 
			this.lvErrors.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
				| System.Windows.Forms.AnchorStyles.Left) 
				| System.Windows.Forms.AnchorStyles.Right)));
			this.lvErrors.Columns.AddRange(new System.Windows.Forms.ColumnHeader[] {
																					   this.columnHeader1,
																					   this.columnHeader2,
																					   this.columnHeader3});
			this.lvErrors.FullRowSelect = true;
			this.lvErrors.GridLines = true;
			this.lvErrors.Location = new System.Drawing.Point(8, 8);
			this.lvErrors.Name = "lvErrors";
			this.lvErrors.ShowItemToolTips = true;
			this.lvErrors.Size = new System.Drawing.Size(744, 224);
			this.lvErrors.TabIndex = 0;
			this.lvErrors.View = System.Windows.Forms.View.Details;
			// 
			// columnHeader1
			// 
			this.columnHeader1.Text = "Client";
			this.columnHeader1.Width = 180;
			// 
			// columnHeader2
			// 
			this.columnHeader2.Text = "Error code";
			this.columnHeader2.Width = 70;
			// 
			// columnHeader3
			// 
			this.columnHeader3.Text = "Message";
			this.columnHeader3.Width = 480;
			// 
			// btClose
			// 
			this.btClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
			this.btClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
			this.btClose.Location = new System.Drawing.Point(677, 240);
			this.btClose.Name = "btClose";
			this.btClose.Size = new System.Drawing.Size(75, 24);
			this.btClose.TabIndex = 1;
			this.btClose.Text = "Close";
			// 
			// frmSendReport
			// 
			this.AcceptButton = this.btClose;
			this.CancelButton = this.btClose;
			this.ClientSize = new System.Drawing.Size(760, 272);
			this.Controls.Add(this.lvErrors);
			this.Controls.Add(this.btClose);
			this.Name = "frmSendReport";
			this.ShowInTaskbar = false;
			this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
			this.Text = "Send Error Report";
			this.ResumeLayout(false);
		}
	}
}
