/*
 * Defines the values exchanged over the ticket pipe: the command byte a client sends, the result
 * code that starts every reply, and the result objects a backend returns.
 */
using System.IO.Pipes;

namespace GARRADEX.TicketAPI
{
    /// <summary>
    /// Byte 0 of each request is cast to this enum, so these numbers are the wire codes; 0 and
    /// values above 7 have no member.
    /// </summary>
    public enum TicketApiCommand
    {
        Initialize = 1,
        GetGAVersion = 2,
        GetTicket = 3,
        GetTicketNoAuth = 4,
        GetNewTicket = 5,
        DestroyTicket = 6,
        Finalize = 7,
    }

    /// <summary>
    /// Written as a four-byte little-endian uint at the start of every reply; codes are grouped by
    /// their upper 16 bits, matching the blank-line groups and the Cfg, Dev and Auth name prefixes.
    /// </summary>
    public enum ResultCode : uint
    {
        Success                             = 0x00000000,

        ErrorInternal                       = 0x80100001,
        ErrorNotInitialized                 = 0x80100002,
        ErrorInvalidParameter               = 0x80100003,
        ErrorBufferTooSmall                 = 0x80100004,
        ErrorInvalidInstanceHandle          = 0x80100005,
        ErrorServerBusy                     = 0x80100006,
        ErrorServerCommFailed               = 0x80100007,
        ErrorResourceAllocationFailed       = 0x80100008,
        ErrorTicketNotAvailable             = 0x80100009,
        ErrorInternalError                  = 0x8010000A,
        ErrorNotImplemented                 = 0x8010000B,

        ErrorCfgVersionConflict             = 0x80800001,
        ErrorCfgNotInstalled                = 0x80800002,
        ErrorCfgNoServerFound               = 0x80800003,
        ErrorCfgLoadResFailed               = 0x80800004,
        ErrorCfgAuthMethodNotAvailable      = 0x80800005,
        ErrorCfgAuthMethodNotPossible       = 0x80800006,
        ErrorCfgResourceNotAvailable        = 0x80800007,

        ErrorDevSmartcardNotSupported       = 0x80200001,
        ErrorDevReaderNotAvailable          = 0x80200002,
        ErrorDevSmartcardNotValid           = 0x80200003,
        ErrorDevPinBlocked                  = 0x80200004,
        ErrorDevCardTransactionFailed       = 0x80200005,
        ErrorDevNoCertFound                 = 0x80200006,
        ErrorDevNoKeyFound                  = 0x80200007,

        ErrorAuthUserAbort                  = 0x80400001,
        ErrorAuthAuthenticationFailed       = 0x80400002,
        ErrorAuthAuthenticationNotPossible  = 0x80400003,
        ErrorAuthUserNotValid               = 0x80400004,
        ErrorAuthAuthServerNotAvailable     = 0x80400005,
        ErrorAuthAuthDataSyntaxError        = 0x80400006,
        ErrorAuthAuthNotValid               = 0x80400007,
        ErrorAuthAuthMethodNotSupported     = 0x80400008,
    }

    /// <summary>
    /// The ticket bytes are sent, followed by a zero byte, only when ResultCode is Success;
    /// otherwise only the code is sent.
    /// </summary>
    public class TicketResult
    {
        public byte[] Ticket { get; set; }
        public ResultCode ResultCode { get; set; }
    }

    /// <summary>
    /// ReturnValue is sent as four bytes after the code only when ResultCode is Success.
    /// </summary>
    public class ApiResult
    {
        public int ReturnValue { get; set; }
        public ResultCode ResultCode { get; set; }
    }
}
