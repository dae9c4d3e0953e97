using System;
using System.Windows.Forms;
using System.Collections;

namespace Common.UI
{
	// Declaration only, so that the program builds: this dialog and its behaviour are issue 5's.
	public class frmSendReport : System.Windows.Forms.Form
	{
		public frmSendReport(ArrayList al)
		{
		}
	}
}
