/*
 * Parses the reply to the activate post. The constructor pulls fourteen named values out of the
 * raw response text with RegexHelper.GetNamedParameter and keeps them in fields. Only the
 * challenge, signature, log session id and reply URL are exposed, and GASClient.Activate returns
 * this object to its caller.
 */
using System.Diagnostics;
using GARRADEX.PeldevioCrossCutter;
namespace GARRADEX.SpineClient
{
    public class ActivateResponse
    {
        private string version;
        private string signature;
        private string serverIp;
        private string sspUrl;
        private string appUrl;
        private string logSessionId;
        private string service;
        private string errorUrl;
        private string ticket;
        private string authMethod;
        private string replyUrl;
        private string challenge;
        private string downloadGacUrl;
        private string latestGacVersion;

        /// <summary>
        /// A null response makes the first lookup throw ArgumentNullException from the regex match,
        /// so no field is set in that case.
        /// </summary>
        public ActivateResponse(string response)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.ActivateResponseCreated, string.Format("ActivateResponse"));

            // Each lookup finds the first gpPARAM element with that name attribute. A name missing
            // from the reply gives an empty string rather than null, so later code cannot tell an
            // absent parameter from an empty one.
            this.version = RegexHelper.GetNamedParameter(response, "gas_version");
            this.signature = RegexHelper.GetNamedParameter(response, "signature");
            this.serverIp = RegexHelper.GetNamedParameter(response, "server_ip");
            this.sspUrl = RegexHelper.GetNamedParameter(response, "ssp_url");
            this.appUrl = RegexHelper.GetNamedParameter(response, "app_url");
            this.logSessionId = RegexHelper.GetNamedParameter(response, "log_session_id");
            this.service = RegexHelper.GetNamedParameter(response, "service");
            this.errorUrl = RegexHelper.GetNamedParameter(response, "error_url");
            this.ticket = RegexHelper.GetNamedParameter(response, "ticket");
            this.authMethod = RegexHelper.GetNamedParameter(response, "auth_method");
            this.replyUrl = RegexHelper.GetNamedParameter(response, "reply_url");
            this.challenge = RegexHelper.GetNamedParameter(response, "challenge");
            this.downloadGacUrl = RegexHelper.GetNamedParameter(response, "download_gac_url");
            this.latestGacVersion = RegexHelper.GetNamedParameter(response, "latest_gac_version");
        }

        /// <summary>
        /// The getters return the parsed text unchanged, with no trimming, decoding or check that a
        /// value was present.
        /// </summary>
        public string Challenge
        {
            get
            {
                return this.challenge;
            }
        }

        public string Signature
        {
            get
            {
                return this.signature;
            }
        }

        public string LogSessionId
        {
            get
            {
                return this.logSessionId;
            }
        }

        public string ReplyUrl
        {
            get
            {
                return this.replyUrl;
            }
        }
    }
}
