/*
 * Watches the desktop for newly shown windows and brings any window whose text matches a
 * registered label to the foreground. StartCapturing installs a Win32 WinEvent hook for show
 * events, out of context, across all processes and threads. Each callback reads the window's text
 * with WM_GETTEXTLENGTH and WM_GETTEXT messages and looks it up in the label set. The label set
 * and the callback delegate are static, so they are shared by every instance.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class SmartCardDialogHook : IDisposable
    {
        private const uint EventObjectNameChange = 0x800C;
        private const uint EventObjectShow = 0x8002;
        private const uint WinEventOutOfContext = 0;
        private const uint WMGetText = 0x000D;
        private const Int32 WMGetTextLength = 0x000E;

        private IntPtr eventHook = IntPtr.Zero;
        
        private delegate void WinEventDelegate(IntPtr windowHandleEventHook, uint eventType, IntPtr windowHandle, Int32 idObject, Int32 idChild, uint dwEventThread, uint dwmsEventTime);

        /// <summary>
        /// Held in a static field so the delegate handed to unmanaged code stays reachable while
        /// the hook is installed; if it were garbage-collected, later callbacks would fail.
        /// </summary>
        static WinEventDelegate procDelegate = new WinEventDelegate(WinEventProc);
        /// <summary>
        /// Only the keys are used, as a case-insensitive set of labels; the byte values are never
        /// read.
        /// </summary>
        static Dictionary<string, byte> detectionStrings = new Dictionary<string, byte>(StringComparer.InvariantCultureIgnoreCase);

        [DllImport("user32.dll")]
        private static extern IntPtr SetWinEventHook(uint eventMin, uint eventMax, IntPtr hmodWinEventProc, WinEventDelegate lpfnWinEventProc, uint idProcess, uint threadId, uint flags);

        [DllImport("user32.dll")]
        private static extern bool UnhookWinEvent(IntPtr windowHandleEventHook);

        [DllImport("user32.dll", SetLastError = true, CharSet = CharSet.Unicode)]
        extern static Int32 RegisterWindowMessage(string message);

        [DllImport("user32.dll", SetLastError = false, CharSet = CharSet.Unicode)]
        extern static bool SendMessage(IntPtr windowHandle, uint message, Int32 wparam, StringBuilder lparam);

        [DllImport("user32.dll", SetLastError = true)]
        extern static IntPtr SendMessage(IntPtr windowHandle, Int32 message, Int32 wparam, Int32 lparam);

        [DllImport("user32.dll")]
        extern static IntPtr SetForegroundWindow(IntPtr windowHandle);

        public void StartCapturing()
        {
            // Using the same event as both minimum and maximum limits the hook to show events, and
            // zero process and thread ids cover every process and thread.
            eventHook = SetWinEventHook(EventObjectShow, EventObjectShow, IntPtr.Zero, procDelegate, 0, 0, WinEventOutOfContext);
        }

        public void StopCapturing()
        {
            UnhookWinEvent(eventHook);
            eventHook = IntPtr.Zero;
        }

        public void AddWindowLabel(String label)
        {
            if (!detectionStrings.ContainsKey(label))
            {
                detectionStrings.Add(label, new byte());
            }
        }

        public void Dispose()
        {
            if (eventHook != IntPtr.Zero)
            {
                StopCapturing();
            }
        }

        private static void WinEventProc(IntPtr windowHandleEventHook, uint eventType, IntPtr windowHandle, Int32 idObject, Int32 idChild, uint eventThread, uint dwmsEventTime)
        {

            // Objects are structure members, menu items, and controls
            // Children can be child objects of which obj is the one - ignoring them for now.
            if (idObject != 0 || idChild != 0)
                return;


            string controlText = GetControlText(windowHandle);

            if (detectionStrings.ContainsKey(controlText))
            {
                SetForegroundWindow(windowHandle);
            }

        }

        private static string GetControlText(IntPtr windowHandle)
        {
            StringBuilder s = new StringBuilder();

            // The reported length excludes the terminating null, so the buffer gets one extra
            // char; a zero length skips the second message and returns an empty string.
            int length = SendMessage(windowHandle, WMGetTextLength, 0, 0).ToInt32();
            if (length > 0)
            {
                s = new StringBuilder(length + 1);
                SendMessage(windowHandle, WMGetText, s.Capacity, s);
            }

            return s.ToString();
        }

    }
}
