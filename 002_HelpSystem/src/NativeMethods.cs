/*
 * Declares the Win32 calls the viewer makes. They read and set a window's style word, register a
 * private window message and post it, and read a value from an INI file.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace HelpSystem
{
    static class NativeMethods
    {
        public const int GWL_STYLE = -16;
        /// <summary>
        /// 0xffff is the Win32 broadcast handle, so PostMessage with it reaches every top-level
        /// window.
        /// </summary>
        public static readonly IntPtr HWND_BROADCAST = new IntPtr(0xffff);

        [DllImport("user32.dll")]
        public static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll")]
        public static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        public static extern int RegisterWindowMessage(string lpString);

        [DllImport("user32.dll")]
        public static extern bool PostMessage(IntPtr hWnd, int Msg, IntPtr wParam, IntPtr lParam);

        [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
        public static extern int GetPrivateProfileString(string lpAppName, string lpKeyName, string lpDefault, StringBuilder lpReturnedString, int nSize, string lpFileName);
    }
}
