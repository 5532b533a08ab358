/*
 * Builds the body of the validate post that GASClient.Authenticate sends. The constructor takes
 * the session id, challenge, signature, uid and signed response from the caller. It wraps the
 * signed data in the DefaultSettings MIME template and Base64-encodes it, then adds the device id
 * and four DefaultSettings values. Request fills the template with ten values in a fixed order on
 * the first read and then keeps the string.
 */
using System;
using System.Text;
using GARRADEX.PeldevioCrossCutter;
using System.Diagnostics;
namespace GARRADEX.SpineClient
{
    public class ValidateRequest
    {
        private string authMethod;
        private string appUrl;
        private string logSessionId;
        private string deviceId;
        private string service;
        private string challenge;
        private string signature;
        private string uid;
        private string cardType;
        private string response;
        private string request;
        public string Request
        {
            get
            {
                if (request == null)
                {
                    // The order in this call, not the constructor's order, decides which
                    // placeholder each value fills. cardType goes to {8} and the encoded response
                    // to {9}.
                    request = string.Format(template, authMethod, appUrl, logSessionId, deviceId, service, challenge, signature, uid, cardType, response);
                }
                
                return request;
            }
        }
        private readonly string template = DefaultSettings.SpineClientValidateRequestTemplate;

        public ValidateRequest(string sessionId, string challenge, string signature, string uid, string response)
        {
            this.logSessionId = sessionId;
            this.challenge = challenge;
            this.signature = signature;
            this.response = GetSMIMEResponse(response);
            this.uid = uid;
            this.deviceId = DeviceIdGenerator.GetDeviceId();
            this.cardType = DefaultSettings.SpineClientValidateCardType; 
            this.authMethod = DefaultSettings.SpineClientValidateAuthMethod;
            this.appUrl = DefaultSettings.SpineClientValidateAppUrl;
            this.service = DefaultSettings.SpineClientValidateService;

            Logger.LogData(TraceEventType.Verbose, EventId.ValidateRequestCreated, string.Format("ValidateRequest"));
        }

        public string GetSMIMEResponse(string SignedData)
        {
            // The MIME text becomes bytes through the system default code page before Base64
            // encoding, so the receiver sees those bytes and not UTF-8.
            string MimeContent = string.Format(DefaultSettings.MimeResponse, SignedData);
            return Convert.ToBase64String(Encoding.Default.GetBytes(MimeContent)); 
            
        }
    }
}
