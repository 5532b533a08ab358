/*
 * Parses the reply to the logout post. The constructor reads eight named gpPARAM values from the
 * response text, and only the log session id is exposed.
 */
using System.Diagnostics;
using GARRADEX.PeldevioCrossCutter;
namespace GARRADEX.SpineClient
{
    public class LogoutResponse
    {
        private string version;
        private string service;
        private string latestGacVersion;
        private string downloadGacUrl;
        private string serverIp;
        private string logoutCode;
        private string errorUrl;
        private string logSessionId;

        public string LogSessionId
        {
            get
            {
                return logSessionId;
            }
        }

        public LogoutResponse(string response)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.LogoutResponseCreated, string.Format("LogoutResponse"));

            // An absent name gives an empty string. A null response makes the regex match throw
            // ArgumentNullException.
            this.version = RegexHelper.GetNamedParameter(response, "gas_version");
            this.service = RegexHelper.GetNamedParameter(response, "service");
            this.latestGacVersion = RegexHelper.GetNamedParameter(response, "latest_gac_version");
            this.downloadGacUrl = RegexHelper.GetNamedParameter(response, "download_gac_url");
            this.serverIp = RegexHelper.GetNamedParameter(response, "server_ip");
            this.logoutCode = RegexHelper.GetNamedParameter(response, "logout_code");
            this.errorUrl = RegexHelper.GetNamedParameter(response, "error_url");
            this.logSessionId = RegexHelper.GetNamedParameter(response, "log_session_id");
        }
    }
}
