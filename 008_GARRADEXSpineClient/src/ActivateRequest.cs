/*
 * Builds the body of the activate post. The constructor fixes the session id, the device id from
 * DeviceIdGenerator and three DefaultSettings values, and Request fills the DefaultSettings
 * template with them.
 */
using GARRADEX.PeldevioCrossCutter;
using System.Diagnostics;
namespace GARRADEX.SpineClient
{
    public class ActivateRequest
    {
        private string authMethod;
        private string appUrl;
        private string logSessionId;
        private string deviceId;
        private string service;
        private string request;
        private readonly string template = DefaultSettings.SpineClientActivateRequestTemplate;
        
        public ActivateRequest(string sessionId)
        {
            this.logSessionId = sessionId;
            this.deviceId = DeviceIdGenerator.GetDeviceId();
            this.authMethod = DefaultSettings.SpineClientActivateAuthMethod;
            this.appUrl = DefaultSettings.SpineClientActivateAppUrl;
            this.service = DefaultSettings.SpineClientActivateService;
            
            Logger.LogData(TraceEventType.Verbose, EventId.ActivateRequestCreated, string.Format("ActivateRequest"));
        }

        public string Request
        {
            get
            {
                if (request == null)
                {
                    // Placeholders {0} to {4} take auth method, app URL, session id, device id and
                    // service in that order. The string is built on the first read and the same
                    // string is returned on every later read.
                    request = string.Format(template, authMethod, appUrl, logSessionId, deviceId, service);
                }
                
                return request;
            }
        }
    }
}
