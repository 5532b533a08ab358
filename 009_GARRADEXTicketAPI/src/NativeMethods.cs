/*
 * Reads the current session's user name and window station name through the Remote Desktop
 * Services (WTS) API, for use in the pipe name. Each getter queries one WTSInfoClass value for the
 * local server and current session, converts the returned buffer to a string and frees the buffer
 * in a finally block.
 */
using System;
using System.Runtime.InteropServices;

namespace GARRADEX.TicketAPI
{
    internal class NativeMethods
    {
        /// <summary>
        /// As the session ID, -1 selects the session of the calling process.
        /// </summary>
        internal const int WTSCurrentSession = -1;

        /// <summary>
        /// Server handle IntPtr.Zero means the local server; on success the API allocates ppBuffer,
        /// which must be released with WTSFreeMemory.
        /// </summary>
        [DllImport("wtsapi32.dll")]
        internal static extern bool WTSQuerySessionInformation(
            IntPtr hServer,
            int sessionId,
            WTSInfoClass wtsInfoClass,
            out IntPtr ppBuffer,
            out uint pBytesReturned);

        [DllImport("wtsapi32.dll", ExactSpelling = true, SetLastError = false)]
        internal static extern void WTSFreeMemory(IntPtr memory);

        /// <summary>
        /// Members are passed by their zero-based position, so the order must match the native
        /// WTS_INFO_CLASS enumeration, where WTSUserName is 5 and WTSWinStationName is 6.
        /// </summary>
        internal enum WTSInfoClass
        {
            WTSInitialProgram,
            WTSApplicationName,
            WTSWorkingDirectory,
            WTSOEMId,
            WTSSessionId,
            WTSUserName,
            WTSWinStationName,
            WTSDomainName,
            WTSConnectState,
            WTSClientBuildNumber,
            WTSClientName,
            WTSClientDirectory,
            WTSClientProductId,
            WTSClientHardwareId,
            WTSClientAddress,
            WTSClientDisplay,
            WTSClientProtocolType,
            WTSIdleTime,
            WTSLogonTime,
            WTSIncomingBytes,
            WTSOutgoingBytes,
            WTSIncomingFrames,
            WTSOutgoingFrames,
            WTSClientInfo,
            WTSSessionInfo
        }

        internal static string GetSessionName()
        {
            IntPtr buffer = IntPtr.Zero;

            try
            {
                uint bytesReturned;
                if (!WTSQuerySessionInformation(IntPtr.Zero, WTSCurrentSession, WTSInfoClass.WTSWinStationName, out buffer, out bytesReturned))
                {
                    // Null marks failure; the finally block still runs, with buffer possibly still
                    // zero.
                    return null;
                }

                // Read as ANSI, which matches the default ANSI marshalling of the import.
                return Marshal.PtrToStringAnsi(buffer);
            }
            finally
            {
                WTSFreeMemory(buffer);
                buffer = IntPtr.Zero;
            }
        }

        internal static string GetUserName()
        {
            IntPtr buffer = IntPtr.Zero;

            try
            {
                uint bytesReturned;
                if (!WTSQuerySessionInformation(IntPtr.Zero, WTSCurrentSession, WTSInfoClass.WTSUserName, out buffer, out bytesReturned))
                {
                    return null;
                }

                return Marshal.PtrToStringAnsi(buffer);
            }
            finally
            {
                WTSFreeMemory(buffer);
                buffer = IntPtr.Zero;
            }
        }
    }
}
