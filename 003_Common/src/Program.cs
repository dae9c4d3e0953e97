/*
 * Sets up the helper and the client databases, then runs the main window until it closes.
 */
using System;
using System.Windows.Forms;

namespace Common
{
    static class Program
    {
        [STAThread]
        static void Main()
        {
            ConvertHelper.InitConvertHelper();
            ConvertHelper.InitDBs();
            Application.Run(new UI.frmMain());
        }
    }
}
