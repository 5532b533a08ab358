/*
 * Builds the full GET URL for setting the role. The constructor unprotects the token, decodes it
 * with the default code page and percent-escapes it. It also collects the role id, mode flag, GAC
 * version and fallback status. Request fills the DefaultSettings template with the URL and these
 * values in that order on the first read.
 */
using System;
using System.Text;
using GARRADEX.PeldevioCrossCutter;
using System.Security.Cryptography;
using System.Diagnostics;
namespace GARRADEX.SpineClient
{
    public class SetRoleRequest
    {
        private string url;
        private string token;
        private string selectedRoleId;
        private string ssbMode;
        private string gacVersion;
        private string fallbackStatus;
        private string request;
        public string Request
        {
            get
            {
                if (request == null)
                {
                    request = string.Format(template, url, token, selectedRoleId, ssbMode, gacVersion, fallbackStatus);
                }
                
                return request;
            }
        }

        private readonly string template = DefaultSettings.SpineClientSetRoleRequestTemplate;

        public SetRoleRequest(string url, byte[] token, string selectedRoleId, string ssbMode)
        {
            this.url = url;
            // Escaping lets token characters such as "+", "/" or "=" travel inside a URL without
            // changing its meaning.
            this.token = Uri.EscapeDataString(Encoding.Default.GetString(ProtectedData.Unprotect(token, null, DataProtectionScope.CurrentUser)));
            this.selectedRoleId = selectedRoleId;
            this.ssbMode = ssbMode;
            this.gacVersion = VersionHelper.GetGacVersion();
            this.fallbackStatus = DefaultSettings.SpineClientSetRoleFallbackStatus;

            Logger.LogData(TraceEventType.Verbose, EventId.SetRoleRequestCreated, string.Format("SetRoleRequest"));
        }
    }
}
