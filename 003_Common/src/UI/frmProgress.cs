using System;
using System.Windows.Forms;

namespace Common.UI
{
	// Declaration only, so that the program builds: this dialog and its behaviour are issue 5's.
	public class frmProgress : System.Windows.Forms.Form
	{
		public System.Windows.Forms.ProgressBar progressBar;
		public Boolean bCanceled;
		public System.Windows.Forms.Timer timerEstimation;
		public System.Windows.Forms.Label lbID;
		public System.Windows.Forms.Label lbName;
		public System.Windows.Forms.Label lbSSN;
	}
}
