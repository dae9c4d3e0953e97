using System;
using System.Windows.Forms;
using Common.ETIE;

namespace Common.UI
{
	// Declaration only, so that the program builds: this dialog and its behaviour are issue 5's.
	public class frmLogin : System.Windows.Forms.Form
	{
		public frmLogin(SpecialistLogin login)
		{
		}
	}
}
