/*
 * Declares two user32.dll calls and the WM_CLOSE message id; SendMessage marshals its string
 * argument as Unicode, and SetForegroundWindow's Win32 BOOL result becomes a bool.
 */
using System;
using System.Runtime.InteropServices;

namespace GARRADEX.PeldevioIdentityAgent
{
    internal static class NativeMethods
    {
        internal const uint WM_CLOSE = 0x0010;

        [DllImport("user32.dll", CharSet = CharSet.Unicode)]
        internal static extern IntPtr SendMessage(IntPtr windowHandle, uint message, IntPtr wParam, string lParam);

        [DllImport("user32.dll")]
        [return: MarshalAs(UnmanagedType.Bool)]
        internal static extern bool SetForegroundWindow(IntPtr windowHandle);
    }
}
