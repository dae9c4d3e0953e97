/*
 * Declares Windows API constants and P/Invoke entry points from user32, kernel32, shell32 and
 * shlwapi, plus three managed helpers built on them. StrCmpLogical wraps the natural-order string
 * comparison. FindWindowWithProcessID walks sibling windows to find one by class, title and owning
 * process. ExecuteFile starts a program and can wait for it to exit. Window and menu handles are
 * passed as int throughout.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace Common.WinAPI
{
	/// <summary>
	/// Win32 API
	/// </summary>
	public class Win32
	{
		/// <summary>
		/// Message, key, window-walk and dialog-result values used with the SendMessage,
		/// PostMessage and GetWindow declarations below.
		/// </summary>
		public const uint MK_LBUTTON = 0x0001;
		public const uint WM_LBUTTONDOWN = 0x0201;
		public const uint WM_LBUTTONUP = 0x0202;
		public const uint WM_MOUSEMOVE = 0x0200;
		public const uint GW_CHILD = 5;
		public const uint GW_HWNDNEXT = 2;
		public const uint WM_KEYDOWN = 0x100;
		public const uint WM_KEYUP = 0x101;
		public const uint VK_RETURN = 0x0d;
		public const uint VK_ESCAPE = 0x1b;
		public const uint CB_FINDSTRING = 0x014C;
        public const uint CB_SETCURSEL = 0x014E;
		public const uint WM_COMMAND = 0x0111;
		public const uint WM_SYSCOMMAND = 0x0112;
		public const uint WM_MENUSELECT = 0x011F;
		public const uint WM_SETTEXT = 0x000C;
		public const uint WM_QUIT = 0x0012;
		public const uint WM_CHAR = 0x0102;
		public const uint IDOK = 0x0001;
		public const uint IDCANCEL = 0x0002;

        /// <summary>
        /// Possible return values of GetDriveType.
        /// </summary>
        public const uint DRIVE_UNKNOWN = 0;
        public const uint DRIVE_NO_ROOT_DIR = 1;
        public const uint DRIVE_REMOVABLE = 2;
        public const uint DRIVE_FIXED = 3;
        public const uint DRIVE_REMOTE = 4;
        public const uint DRIVE_CDROM = 5;
        public const uint DRIVE_RAMDISK = 6;

		public const uint KEYEVENTF_KEYUP = 0x0002;

		[DllImport("user32.dll")]
		public static extern short VkKeyScan( char c );

		[DllImport("user32.dll")]
		public static extern void keybd_event( byte bVK, byte bScan, uint dwFlags, int pFlags );

		[DllImport("user32.dll")]
		public static extern int SetForegroundWindow(int hWnd);

		[DllImport("user32.dll")]
		public static extern int GetForegroundWindow();

		[DllImport("user32.dll")]
		public static extern int GetTopWindow(int hWnd);

		[DllImport("shell32.dll")] 
		public static extern int ShellExecute( int hWnd, string Operation, string FileName, string Parameters, string Directory, int ShowCmd);

		[DllImport("user32.dll")]
		public static extern int MoveWindow( int hWnd, int x, int y, int wx, int wy, int Repaint );

		[DllImport("user32.dll")]
		public static extern void PostQuitMessage( int ExitCode );

		[DllImport("user32.dll")]
		public static extern int ShowWindow(int hWnd,int nCmdShow);

		[DllImport("user32.dll")]
		public static extern int IsWindowVisible( int hWnd );

		[DllImport("user32.dll")] 
		public static extern int IsWindow( int hWnd );

		[DllImport("user32.dll")] 
		public static extern int FindWindow(string lpClassName, string lpWindowName);

		[DllImport("user32.dll")] 
		public static extern int GetWindow( int hWnd, uint uiDirection );

		[DllImport("user32.dll")]
		public static extern int GetDlgItem( int hWnd, uint uid );
		
		/// <summary>
		/// There are two SendMessage overloads: this one takes an integer lParam, and the other
		/// marshals a string for messages such as WM_SETTEXT or CB_FINDSTRING.
		/// </summary>
		[DllImport("user32.dll")]
		public static extern int SendMessage( int hWnd, uint Msg, uint wParam, int lParam);
		
		[DllImport("user32.dll", CharSet=CharSet.Auto)]
		public static extern int PostMessage( int hWnd, uint Msg, uint wParam, int lParam);

		[DllImport("user32.dll")]
		public static extern int SendMessage( int hWnd, uint Msg, uint wParam, string lParam);

		[DllImport("user32.dll")]
		public static extern int GetDesktopWindow();

		/// <summary>
		/// Gets the title for the specified window
		/// </summary>
		
		[DllImport("User32.Dll")]
		public static extern void GetWindowText(int hWnd, StringBuilder s, int nMaxCount);
		
		/// <summary>
		/// Sets a new title for the specified window
		/// </summary>
		
		[DllImport("User32.Dll")]
		public static extern void SetWindowText(int hWnd, string s);

		/// <summary>
		/// Like GetWindowText, fills the caller's StringBuilder with up to nMaxCount characters.
		/// </summary>
		[DllImport("User32.Dll")]
		public static extern void GetClassName(int hWnd, StringBuilder s, int nMaxCount);

		/// <summary>
		/// retrieves the process id of a window
		/// </summary>

		[DllImport("User32.Dll")]
		public static extern int GetWindowThreadProcessId(int hwnd, ref uint lpdwProcessId);
		
		[DllImport("User32.Dll")]
		public static extern int GetSystemMenu( int hWnd, int bRevert );
		
		[DllImport("User32.Dll")]
		public static extern int GetMenu(int hWnd);

		[DllImport("User32.Dll")]
		public static extern int GetMenuItemCount(int hMenu);

		[DllImport("User32.Dll")]
		public static extern int GetSubMenu( int hMenu, int nPos );
		
		[DllImport("User32.Dll")]
		public static extern int GetMenuItemID( int hMenu, int nPos );
		
		[DllImport("User32.Dll")]
		public static extern int GetMenuString( int hMenu, uint uIDItem, StringBuilder lpString, int nMaxCount, uint uFlag );
		
		[DllImport("User32.Dll")]
		public static extern int MessageBox( int hWnd, string Caption, string Title, uint uFlag );
		
		[DllImport("Kernel32.dll")]
		public static extern int GetVolumeInformation(string PathName, StringBuilder VolumeNameBuffer, uint VolumeNameSize,
			ref uint VolumeSerialNumber, ref uint MaximumComponentLength, ref uint FileSystemFlags, StringBuilder FileSystemNameBuffer, uint FileSystemNameSize);

		[DllImport("KERNEL32.dll")]
		public static extern int GetDriveType( string s );

        [DllImport("Shlwapi.dll", CharSet = CharSet.Unicode)]
        public static extern int StrCmpLogicalW(IntPtr psz1, IntPtr psz2);
        /// <summary>
        /// Copies both strings into unmanaged Unicode memory, compares them with StrCmpLogicalW and
        /// then frees both copies. StrCmpLogicalW treats runs of digits as numbers, so file2 sorts
        /// before file10. The result is negative, zero or positive.
        /// </summary>
        public static int StrCmpLogical(String psz1, String psz2)
        {
            IntPtr i1, i2;

            i1 = Marshal.StringToHGlobalUni(psz1);
            i2 = Marshal.StringToHGlobalUni(psz2);

            int ret = StrCmpLogicalW(i1, i2);

            Marshal.FreeHGlobal(i1);
            Marshal.FreeHGlobal(i2);

            return ret;
        }
		/// <summary>
		/// Walks the direct children of hWndParent, or of the desktop when it is 0, in GetWindow
		/// order and returns the first window that matches. A null class or title and a zero
		/// process ID each match anything. Returns 0 when no window matches; descendants of the
		/// children are not searched.
		/// </summary>
		public static int FindWindowWithProcessID(int hWndParent, String wszClassName, String wszWindowName, uint dwProcessID)
		{
			int hWnd;
			StringBuilder wszBuffer = new StringBuilder(256);

			if(hWndParent == 0)
				hWndParent = GetDesktopWindow();

			hWnd = GetWindow(hWndParent, GW_CHILD);
			
			uint dwCurrentProcessID = 0;
			while(hWnd != 0)
			{
				// One buffer with capacity 256 holds the class name and then the title; the limit
				// of 255 leaves room for the terminating null.
				GetClassName(hWnd, wszBuffer, 255);
				if(wszClassName == null || wszBuffer.ToString().Equals(wszClassName))
				{
					GetWindowText(hWnd, wszBuffer, 255);
					if(wszWindowName == null || wszBuffer.ToString().Equals(wszWindowName))
					{
						dwCurrentProcessID = 0;
						GetWindowThreadProcessId(hWnd, ref dwCurrentProcessID);
						if(dwProcessID == 0 || dwProcessID == dwCurrentProcessID)
							break;
					}
				}
				hWnd = GetWindow(hWnd, GW_HWNDNEXT);
			}
			return hWnd;
		}

        /// <summary>
        /// Returns false when the file does not exist or Start throws; otherwise returns Start's
        /// result, blocking until the process exits when WaitForClose is set. The finally block
        /// disposes the Process on every path after the existence check, including the return from
        /// the catch.
        /// </summary>
        public static Boolean ExecuteFile(String FileName, Boolean WaitForClose)
        {
            System.Diagnostics.Process myProcess = new System.Diagnostics.Process();
            myProcess.StartInfo.FileName = FileName;

            if (!System.IO.File.Exists(myProcess.StartInfo.FileName))
            {
                return false;
            }
            Boolean ret;
            try
            {
                ret = myProcess.Start();
                if (ret)
                {
                    if (WaitForClose)
                    {
                        myProcess.WaitForExit();
                    }
                }
            }
            catch (Exception Ex)
            {
                return false;
            }
            finally
            {
                myProcess.Dispose();
            }

            return ret;
        }
	}
}
