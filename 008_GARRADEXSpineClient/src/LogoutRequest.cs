/*
 * Builds the body of the logout post. The constructor turns the protected ticket back into text
 * and gathers the session id, uid, device id and service. Request fills the DefaultSettings
 * template with service, ticket, session id, device id and uid in that order on the first read,
 * then keeps the string.
 */
using System.Text;
using GARRADEX.PeldevioCrossCutter;
using System.Diagnostics;
using System.Security.Cryptography;
namespace GARRADEX.SpineClient
{
    public class LogoutRequest
    {
        private string service;
        private string ssoTicket;
        private string logSessionId;
        private string deviceId;
        private string uid;
        private string request;
        public string Request
        {
            get
            {
                if (request == null)
                {
                    request = string.Format(template, this.service, this.ssoTicket, this.logSessionId, this.deviceId, this.uid);
                }
                
                return request;
            }
        }
        private readonly string template = DefaultSettings.SpineClientLogoutRequestTemplate;

        public LogoutRequest(string sessionId, byte[] ssoTicket, string uid)
        {
            this.logSessionId = sessionId;
            // Unprotect with CurrentUser succeeds only for the Windows user who protected the
            // bytes and throws CryptographicException otherwise. The result is decoded with the
            // system default code page.
            this.ssoTicket = Encoding.Default.GetString(ProtectedData.Unprotect(ssoTicket, null, DataProtectionScope.CurrentUser));
            this.uid = uid;
            this.deviceId = DeviceIdGenerator.GetDeviceId();
            this.service = DefaultSettings.SpineClientLogoutService;
            
            Logger.LogData(TraceEventType.Verbose, EventId.LogoutRequestCreated, string.Format("LogoutRequest"));
        }
    }
}
