using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Common.Tests
{
    // Reads the names of the windows on the X display, to see another process's windows.
    static class X11
    {
        [DllImport("libX11.so.6")] static extern IntPtr XOpenDisplay(IntPtr name);
        [DllImport("libX11.so.6")] static extern IntPtr XDefaultRootWindow(IntPtr display);
        [DllImport("libX11.so.6")] static extern int XQueryTree(IntPtr display, IntPtr w, out IntPtr root, out IntPtr parent, out IntPtr children, out int n);
        [DllImport("libX11.so.6")] static extern int XFetchName(IntPtr display, IntPtr w, out IntPtr name);
        [DllImport("libX11.so.6")] static extern int XFree(IntPtr data);

        // One connection, kept open: an X server resets when its last client leaves, and a program that starts
        // meanwhile can't open the display.
        static IntPtr d = XOpenDisplay(IntPtr.Zero);

        // The names of the top-level window called title and of all windows inside it; null when there is none.
        public static List<String> WindowNames(String title)
        {
            foreach (IntPtr w in Children(d, XDefaultRootWindow(d)))
            {
                if (title.Equals(Name(d, w)))
                {
                    List<String> names = new List<String>();
                    Collect(d, w, names);
                    return names;
                }
            }
            return null;
        }

        static void Collect(IntPtr d, IntPtr w, List<String> names)
        {
            names.Add(Name(d, w));
            foreach (IntPtr c in Children(d, w))
            {
                Collect(d, c, names);
            }
        }

        static IntPtr[] Children(IntPtr d, IntPtr w)
        {
            IntPtr root, parent, list;
            int n;
            if (XQueryTree(d, w, out root, out parent, out list, out n) == 0 || list == IntPtr.Zero)
            {
                return new IntPtr[0];
            }
            IntPtr[] children = new IntPtr[n];
            Marshal.Copy(list, children, 0, n);
            XFree(list);
            return children;
        }

        static String Name(IntPtr d, IntPtr w)
        {
            IntPtr p;
            if (XFetchName(d, w, out p) == 0 || p == IntPtr.Zero)
            {
                return null;
            }
            String s = Marshal.PtrToStringAnsi(p);
            XFree(p);
            return s;
        }
    }
}
