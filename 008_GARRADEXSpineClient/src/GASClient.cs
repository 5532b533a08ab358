/*
 * Talks to the authentication service over HTTP. Activate creates a fresh random session id and
 * posts the activate body. Authenticate posts the validate body under that same session id.
 * SetRole sends a GET built from the protected token and the role. LogOff posts a logout body and
 * then clears the session id. The session id is the only state carried between calls, so
 * Authenticate and LogOff use whatever Activate last stored on this instance. Every request
 * carries a user agent built from the GAC version, and each reply is read whole as text and handed
 * to the matching response parser.
 */
using System;
using System.Text;
using System.Net;
using System.IO;
using GARRADEX.PeldevioCrossCutter;
using System.Diagnostics;
using GARRADEX.SpineClient.Structures;
using System.Security.Cryptography;

namespace GARRADEX.SpineClient
{
    public class GASClient : IAuthN
    {
        private string sessionId;

        public ActivateResponse Activate()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.GASClientActivate, "GASClient Activate");
            Uri gasStartSSOUrl = new Uri(ConfigReader.GetString(ConfigurationKeys.ActivatePOSTURL));
            // A new id replaces any earlier one, so calling Activate again moves later
            // Authenticate and LogOff calls onto the new session.
            sessionId = GenerateSessionId();
            ActivateRequest activateRequest = new ActivateRequest(sessionId);

            string responseString = WebPostRequestResponse(gasStartSSOUrl, activateRequest.Request);

            return new ActivateResponse(responseString);
        }

        public ValidateResponse Authenticate(string authUrl, string challenge, string signature, string uid, string response)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.GASClientAuthenticate, "GASClient Authenticate");
            Uri gasValidateURL = new Uri(authUrl);
            // sessionId is null here if Activate has not run on this instance or LogOff has
            // already cleared it.
            ValidateRequest validateRequest = new ValidateRequest(sessionId, challenge, signature, uid, response);

            string responseString = WebPostRequestResponse(gasValidateURL, validateRequest.Request);
            
            return new ValidateResponse(responseString);
        }

        public SetRoleResponse SetRole(byte[] token, JobRole role, bool trainingMode)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.GASClientSetRole, "GASClient SetRole");
            // The training flag becomes "1" or "0". The built request is a complete URL, so it is
            // sent as a GET with no body.
            SetRoleRequest setRoleRequest = new SetRoleRequest(ConfigReader.GetString(ConfigurationKeys.RoleSelectionGETPOSTURL), token, role.Id, trainingMode ? "1" : "0");
           
            string responseString = WebGetRequestResponse(setRoleRequest.Request);
            return new SetRoleResponse(responseString);
        }

        public LogoutResponse LogOff(byte[] token, string uid)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.GASClientLogOff, "GASClient LogOff");
            Uri gasLogoutUrl = new Uri(ConfigReader.GetString(ConfigurationKeys.LogoffPOSTURL));
            LogoutRequest logoutRequest = new LogoutRequest(sessionId, token, uid);
            
            string responseString = WebPostRequestResponse(gasLogoutUrl, logoutRequest.Request);            
            // The id is cleared only after the post returns. If the post throws, the old session
            // id is kept.
            sessionId = null;
            return new LogoutResponse(responseString);

        }

        private string WebPostRequestResponse(Uri uri, string postData)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.WebPostRequest, "Http POST url: " + uri);
            // WebRequest.Create gives an HttpWebRequest for http and https URIs. For any other
            // scheme the "as" cast yields null.
            HttpWebRequest request = WebRequest.Create(uri) as HttpWebRequest;
            request.Method = "POST";
            // StreamWriter writes UTF-8, so the length is the body's UTF-8 byte count.
            request.ContentLength = Encoding.UTF8.GetByteCount(postData);

            //Constructing the userAgent using the GAC Version
            request.UserAgent = GenerateUserAgent();
         
            // Method, length and user agent are set before the request stream is opened. Disposing
            // the writer and the stream completes the body.
            using (Stream stream = request.GetRequestStream())
            using (StreamWriter writer = new StreamWriter(stream))
            {
                writer.Write(postData);
                writer.Flush();
            }

            //Get the RESPONSE
            HttpWebResponse response = request.GetResponse() as HttpWebResponse;

            string result = string.Empty;
            // GetResponse throws WebException for an error status, so the body is read only from a
            // successful reply. StreamReader decodes it as UTF-8 unless the body starts with a
            // byte order mark.
            using (Stream stream = response.GetResponseStream())
            using (StreamReader reader = new StreamReader(stream))
            {
                result = reader.ReadToEnd();
            }

            return result;
        }

        private string GenerateUserAgent()
        {
            // For example, a GAC version of "5. 2. 30. 4" gives "Mozilla/4.0(compatible;IE;GACv5.
            // 2. 30. 4)".
            return string.Format("Mozilla/4.0(compatible;IE;GACv{0})", VersionHelper.GetGacVersion());
        }

        private string WebGetRequestResponse(string requestString)
        {
            // Only the part before "?" is logged, which keeps the query string out of the log.
            string logUrl = requestString == null ? null : requestString.Split('?')[0];
            Logger.LogData(TraceEventType.Verbose, EventId.WebGetRequest, "Http GET url: " + logUrl);
            HttpWebRequest request = WebRequest.Create(requestString) as HttpWebRequest;
            request.Method = "GET";

            //Constructing the userAgent using the GAC Version
            request.UserAgent = GenerateUserAgent();

            //Get the RESPONSE
            HttpWebResponse response = request.GetResponse() as HttpWebResponse;
            string result = string.Empty;
            using (Stream stream = response.GetResponseStream())
            using (StreamReader reader = new StreamReader(stream))
            {
                result = reader.ReadToEnd();
            }

            return result;
        }

        private string GenerateSessionId()
        {
            // Seven random bytes encode to ten Base64 characters plus "==". Removing "=" leaves a
            // ten-character id that can still contain "+" and "/".
            byte[] buffer = new byte[7];
            RNGCryptoServiceProvider randomProvider = new RNGCryptoServiceProvider();

            //Fill the buffer with the random bytes suitable for cryptography
            randomProvider.GetBytes(buffer);

            //Encode the Buffer to produce the Session 
            string sessionId = Convert.ToBase64String(buffer).Replace("=", string.Empty);

            return sessionId;
        }
    }
}
