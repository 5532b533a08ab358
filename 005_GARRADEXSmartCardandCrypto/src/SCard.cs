/*
 * Declares the P/Invoke signatures for winscard.dll's context, reader-list, status-change, connect
 * and attribute calls, along with the enums and reader-state struct they exchange. The context
 * that SCardEstablishContext writes to phContext is the hContext of the list, status and connect
 * calls, and SCardReleaseContext releases it. CARD_READERSTATE entries are set up by Initialise
 * and passed to SCardGetStatusChange, and DumpState turns the state word they come back with into
 * log text. The enum values are the native numbers, so changing one changes what is sent to
 * winscard or recognised from it.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace GARRADEX.SmartCardandCrypto
{
    /// <summary>
    /// Wraps the PC/SC calls of winscard.dll that the readers use, with Windows' types and values:
    /// DWORD is 32 bits, SCARDCONTEXT and SCARDHANDLE are pointer-size.
    /// </summary>
    public class SCard
    {
        /// <summary>
        /// PC/SC results, with the values of winerror.h.
        /// </summary>
        public enum SCardErrors : uint
        {
            /// <summary>
            /// The enum is uint so codes from 0x80000000 up fit. The extern methods return it
            /// directly, so a native code not listed here still arrives, and its ToString gives a
            /// number instead of a name.
            /// </summary>
            SCARD_S_SUCCESS = 0,
            SCARD_F_INTERNAL_ERROR = 0x80100001,
            SCARD_E_CANCELLED = 0x80100002,
            SCARD_E_INVALID_HANDLE = 0x80100003,
            SCARD_E_INVALID_PARAMETER = 0x80100004,
            SCARD_E_INVALID_TARGET = 0x80100005,
            SCARD_E_NO_MEMORY = 0x80100006,
            SCARD_F_WAITED_TOO_LONG = 0x80100007,
            SCARD_E_INSUFFICIENT_BUFFER = 0x80100008,
            SCARD_E_UNKNOWN_READER = 0x80100009,
            SCARD_E_TIMEOUT = 0x8010000A,
            SCARD_E_SHARING_VIOLATION = 0x8010000B,
            SCARD_E_NO_SMARTCARD = 0x8010000C,
            SCARD_E_UNKNOWN_CARD = 0x8010000D,
            SCARD_E_CANT_DISPOSE = 0x8010000E,
            SCARD_E_PROTO_MISMATCH = 0x8010000F,
            SCARD_E_NOT_READY = 0x80100010,
            SCARD_E_INVALID_VALUE = 0x80100011,
            SCARD_E_SYSTEM_CANCELLED = 0x80100012,
            SCARD_F_COMM_ERROR = 0x80100013,
            SCARD_F_UNKNOWN_ERROR = 0x80100014,
            SCARD_E_INVALID_ATR = 0x80100015,
            SCARD_E_NOT_TRANSACTED = 0x80100016,
            SCARD_E_READER_UNAVAILABLE = 0x80100017,
            SCARD_P_SHUTDOWN = 0x80100018,
            SCARD_E_PCI_TOO_SMALL = 0x80100019,
            SCARD_E_READER_UNSUPPORTED = 0x8010001A,
            SCARD_E_DUPLICATE_READER = 0x8010001B,
            SCARD_E_CARD_UNSUPPORTED = 0x8010001C,
            SCARD_E_NO_SERVICE = 0x8010001D,
            SCARD_E_SERVICE_STOPPED = 0x8010001E,
            SCARD_E_UNEXPECTED = 0x8010001F,
            SCARD_E_ICC_INSTALLATION = 0x80100020,
            SCARD_E_ICC_CREATEORDER = 0x80100021,
            SCARD_E_UNSUPPORTED_FEATURE = 0x80100022,
            SCARD_E_DIR_NOT_FOUND = 0x80100023,
            SCARD_E_FILE_NOT_FOUND = 0x80100024,
            SCARD_E_NO_DIR = 0x80100025,
            SCARD_E_NO_FILE = 0x80100026,
            SCARD_E_NO_ACCESS = 0x80100027,
            SCARD_E_WRITE_TOO_MANY = 0x80100028,
            SCARD_E_BAD_SEEK = 0x80100029,
            SCARD_E_INVALID_CHV = 0x8010002A,
            SCARD_E_UNKNOWN_RES_MNG = 0x8010002B,
            SCARD_E_NO_SUCH_CERTIFICATE = 0x8010002C,
            SCARD_E_CERTIFICATE_UNAVAILABLE = 0x8010002D,
            SCARD_E_NO_READERS_AVAILABLE = 0x8010002E,
            SCARD_E_COMM_DATA_LOST = 0x8010002F,
            SCARD_E_NO_KEY_CONTAINER = 0x80100030,
            SCARD_E_SERVER_TOO_BUSY = 0x80100031,
            SCARD_W_UNSUPPORTED_CARD = 0x80100065,
            SCARD_W_UNRESPONSIVE_CARD = 0x80100066,
            SCARD_W_UNPOWERED_CARD = 0x80100067,
            SCARD_W_RESET_CARD = 0x80100068,
            SCARD_W_REMOVED_CARD = 0x80100069,
            SCARD_W_SECURITY_VIOLATION = 0x8010006A,
            SCARD_W_WRONG_CHV = 0x8010006B,
            SCARD_W_CHV_BLOCKED = 0x8010006C,
            SCARD_W_EOF = 0x8010006D,
            SCARD_W_CANCELLED_BY_USER = 0x8010006E,
            SCARD_W_CARD_NOT_AUTHENTICATED = 0x8010006F,
        }

        /// <summary>
        /// Bits of CARD_READERSTATE's dwCurrentState and dwEventState.
        /// </summary>
        [Flags]
        public enum CardStates : uint
        {
            /// <summary>
            /// STATE_UNAWARE is zero, so it never shows up in a bitwise test; DumpState names it
            /// only when no other bit is set.
            /// </summary>
            STATE_UNAWARE = 0x0000,
            STATE_IGNORE = 0x0001,
            STATE_CHANGED = 0x0002,
            STATE_UNKNOWN = 0x0004,
            STATE_UNAVAILABLE = 0x0008,
            STATE_EMPTY = 0x0010,
            STATE_PRESENT = 0x0020,
            STATE_ATRMATCH = 0x0040,
            STATE_EXCLUSIVE = 0x0080,
            STATE_INUSE = 0x0100,
            STATE_MUTE = 0x0200,
            STATE_UNPOWERED = 0x0400,
        }

        public enum SCardScope : uint
        {
            SCARD_SCOPE_USER = 0,
            SCARD_SCOPE_TERMINAL = 1,
            SCARD_SCOPE_SYSTEM = 2,
        }

        public enum SCardShareMode : uint
        {
            SCARD_SHARE_EXCLUSIVE = 1,
            SCARD_SHARE_SHARED = 2,
            SCARD_SHARE_DIRECT = 3,
        }

        /// <summary>
        /// SCARD_ATTR_VALUE(SCARD_CLASS_VENDOR_INFO, 0x0103).
        /// </summary>
        public enum SCard_Attr_VendorIfdSerialNo : uint
        {
            /// <summary>
            /// Worked value: class 1 shifted into the high word plus tag 0x0103 gives 0x00010103,
            /// which is cast to uint for SCardGetAttrib's dwAttrId.
            /// </summary>
            SCARD_ATTR_VENDOR_IFD_SERIAL_NO = 0x00010103,
        }

        /// <summary>
        /// SCARD_READERSTATEA: the reader name is an ANSI string this struct owns once Initialise
        /// has run; the owner frees szReader.
        /// </summary>
        [StructLayout(LayoutKind.Sequential)]
        public struct CARD_READERSTATE
        {
            /// <summary>
            /// Holds memory from StringToHGlobalAnsi, which the garbage collector never frees.
            /// Copying the struct copies only the pointer, so it must be freed once, through one
            /// copy, with Marshal.FreeHGlobal.
            /// </summary>
            public IntPtr szReader;
            public IntPtr pvUserData;
            /// <summary>
            /// The state the caller last saw. SCardGetStatusChange returns once the reader differs
            /// from it and reports the new state in dwEventState, which the caller copies here
            /// before waiting again.
            /// </summary>
            public uint dwCurrentState;
            public uint dwEventState;
            public uint cbAtr;
            /// <summary>
            /// SizeConst 36 matches the native rgbAtr[36] buffer; cbAtr says how many of its bytes
            /// hold the card's ATR.
            /// </summary>
            [MarshalAs(UnmanagedType.ByValArray, SizeConst = 36)]
            public byte[] rgbAtr;

            /// <summary>
            /// Prepares the struct for a first SCardGetStatusChange. With STATE_UNAWARE as the
            /// current state, the call reports the reader's actual state at once instead of
            /// waiting, and rgbAtr gets the 36-byte array the field is declared to marshal.
            /// </summary>
            public void Initialise(string readerName)
            {
                // Each call allocates new unmanaged memory and overwrites szReader, so any
                // previous string must be freed before the struct is initialised again.
                szReader = Marshal.StringToHGlobalAnsi(readerName);
                pvUserData = IntPtr.Zero;
                dwCurrentState = (uint)CardStates.STATE_UNAWARE;
                dwEventState = 0;
                cbAtr = 0;
                rgbAtr = new byte[36];
            }
        }

        [DllImport("winscard.dll")]
        public static extern SCardErrors SCardEstablishContext(SCardScope dwScope, IntPtr pvReserved1, IntPtr pvReserved2, ref IntPtr phContext);

        [DllImport("winscard.dll")]
        public static extern SCardErrors SCardReleaseContext(IntPtr hContext);

        /// <summary>
        /// With a null mszReaders, pcchReaders receives the length the list needs.
        /// </summary>
        [DllImport("winscard.dll", EntryPoint = "SCardListReadersA", CharSet = CharSet.Ansi)]
        public static extern SCardErrors SCardListReaders(IntPtr hContext, string mszGroups, byte[] mszReaders, ref uint pcchReaders);

        /// <summary>
        /// The ref argument marshals one struct in and back out, copying rgbAtr both ways;
        /// dwTimeout is in milliseconds.
        /// </summary>
        [DllImport("winscard.dll", EntryPoint = "SCardGetStatusChangeA")]
        public static extern SCardErrors SCardGetStatusChange(IntPtr hContext, uint dwTimeout, ref CARD_READERSTATE rgReaderStates, uint cReaders);

        [DllImport("winscard.dll", EntryPoint = "SCardConnectA", CharSet = CharSet.Ansi)]
        public static extern SCardErrors SCardConnect(IntPtr hContext, string szReader, uint dwShareMode, uint dwPreferredProtocols, ref IntPtr phCard, ref IntPtr pdwActiveProtocol);

        /// <summary>
        /// pcbAttrLen carries the buffer size in and the attribute's length out; with a null
        /// pbAttr, the native call only reports the length needed.
        /// </summary>
        [DllImport("winscard.dll")]
        public static extern SCardErrors SCardGetAttrib(IntPtr hCard, uint dwAttrId, byte[] pbAttr, ref IntPtr pcbAttrLen);

        /// <summary>
        /// Names the state bits set in a reader state, for the log.
        /// </summary>
        public static string DumpState(uint state)
        {
            List<string> names = new List<string>();
            // Enum.GetValues returns members in ascending value order, so names appear lowest bit
            // first, and bits not declared in CardStates add no name but still show in the hex
            // prefix.
            foreach (CardStates bit in Enum.GetValues(typeof(CardStates)))
            {
                if (bit != CardStates.STATE_UNAWARE && (state & (uint)bit) != 0)
                {
                    names.Add(bit.ToString());
                }
            }
            // Example: 0x22 gives "0x22 STATE_CHANGED|STATE_PRESENT", and 0 gives "0x0
            // STATE_UNAWARE".
            return string.Format("0x{0:x} {1}", state, names.Count == 0 ? "STATE_UNAWARE" : string.Join("|", names));
        }
    }
}
