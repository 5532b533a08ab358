/*
 * Parses the reply to the validate post. The constructor reads the job roles and the named gpPARAM
 * values. It protects the SSO ticket and the temporary ticket for the current Windows user,
 * derives an expiry time from the maximum session time, and maps the post-authentication button
 * and state codes to enums. EncryptedSsoTicket returns protected bytes of the kind that
 * LogoutRequest and SetRoleRequest unprotect with the same scope.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Diagnostics;
using GARRADEX.PeldevioCrossCutter;
using System.Security.Cryptography;
namespace GARRADEX.SpineClient
{
    public class ValidateResponse
    {
        private string logSessionId;
        private string serverIp;
        private string ssoLogoutUrl;
        private string cn;
        private string errorUrl;
        private string version;
        /// <summary>
        /// Both tickets are held only as protected bytes. No field keeps their plain text.
        /// </summary>
        private byte[] encryptedSsoTicket;
        private string ssoDomain;
        private string ssoSessionUrl;
        /// <summary>
        /// This is never null after construction, because GetJobRoles always returns a list.
        /// </summary>
        private List<JobRole> garradexJobRoles;
        private string ssoMaxSessionTime;
        private string ssoKeepAlive;
        private string ssoSessionTime;
        private DateTime logonTime;
        private DateTime expiryTime;
        private string authMethod;
        private string appUrl;
        private string service;
        private byte[] encryptedTmpSsoTicket;
        private string sspUrl;

        /// <summary>
        /// These are filled from postauth_btn_shown, postauth_message and postauth_state.
        /// </summary>
        private PostAuthButtons postAuthButtonShow;
        private string postAuthMessage;
        private PostAuthState postAuthState;

        /// <summary>
        /// Returns the full ticket when the reply had a non-empty sso_ticket, otherwise the
        /// temporary ticket. The constructor protects the temporary ticket whether or not the reply
        /// contained one.
        /// </summary>
        public byte[] EncryptedSsoTicket
        {
            get
            {
                if (encryptedSsoTicket != null)
                {
                    return encryptedSsoTicket;
                }
                else
                {
                    return encryptedTmpSsoTicket;
                }
            }
        }

        /// <summary>
        /// This is in UTC. It stays at DateTime.MinValue when sso_max_session_time is missing or is
        /// not an integer.
        /// </summary>
        public DateTime ExpiryTime
        {
            get
            {
                return expiryTime;
            }
        }

        /// <summary>
        /// Local time from DateTime.Now, whereas ExpiryTime is in UTC.
        /// </summary>
        public DateTime LogonTime
        {
            get
            {
                return logonTime;
            }
        }

        public List<JobRole> JobRoles
        {
            get
            {
                return garradexJobRoles;
            }
        }

        public string Cn
        {
            get
            {
                return cn;
            }
        }

        public ValidateResponse.PostAuthButtons PostAuthButtonShow
        {
            get
            {
                return postAuthButtonShow;
            }
        }

        public string PostAuthMessage
        {
            get
            {
                return postAuthMessage;
            }
        }

        public ValidateResponse.PostAuthState PostAuthStateValue
        {
            get
            {
                return postAuthState;
            }
        }

        public string SspUrl
        {
            get
            {
                return sspUrl;
            }
        }

        /// <summary>
        /// Each error property is an empty string when the reply carries no matching element, since
        /// the constructor overwrites the initial values with the parsed text.
        /// </summary>
        public string ErrorCode
        {
            get
            {
                return errorCode;
            }
        }

        public string ErrorMessage
        {
            get
            {
                return errorMessage;
            }
        }

        public string ErrorReporter
        {
            get
            {
                return errorReporter;
            }
        }

        string errorMessage = string.Empty;
        string errorCode = string.Empty;
        string errorReporter = string.Empty;

        public ValidateResponse(string response)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.ValidateResponseCreated, string.Format("ValidateResponse"));
            
             // Roles are read first. An empty list means no nhsjobrole element matched.
             this.garradexJobRoles = RegexHelper.GetJobRoles(response);

            this.logSessionId = RegexHelper.GetNamedParameter(response, "log_session_id");
            this.serverIp = RegexHelper.GetNamedParameter(response, "server_ip");
            this.ssoLogoutUrl = RegexHelper.GetNamedParameter(response, "sso_logout_url");
            this.cn = RegexHelper.GetNamedParameter(response, "cn");
            this.errorUrl = RegexHelper.GetNamedParameter(response, "error_url");
            this.errorMessage = RegexHelper.GetNamedParameter(response, "error_message");
            this.errorCode = RegexHelper.GetNamedParameter(response, "error_code");
            this.errorReporter = RegexHelper.GetNamedParameter(response, "error_reporter");
            this.version = RegexHelper.GetNamedParameter(response, "gas_version");

            this.ssoDomain = RegexHelper.GetNamedParameter(response, "sso_domain");
            this.ssoSessionUrl = RegexHelper.GetNamedParameter(response, "sso_session_url");
            this.ssoMaxSessionTime = RegexHelper.GetNamedParameter(response, "sso_max_session_time");
            this.ssoKeepAlive = RegexHelper.GetNamedParameter(response, "sso_keep_alive");
            this.ssoSessionTime = RegexHelper.GetNamedParameter(response, "sso_session_time");
            // An empty or missing sso_ticket leaves the full ticket null, which makes
            // EncryptedSsoTicket fall back to the temporary ticket.
            if (!string.IsNullOrEmpty(RegexHelper.GetNamedParameter(response, "sso_ticket")))
            {
                // The ticket text is turned into bytes with the system default code page and
                // protected for the current Windows user. Only that user can unprotect the result.
                this.encryptedSsoTicket = ProtectedData.Protect(Encoding.Default.GetBytes(RegexHelper.GetNamedParameter(response, "sso_ticket")), null, DataProtectionScope.CurrentUser);
            }
            else
            {
                this.encryptedSsoTicket = null;
            }
            this.encryptedTmpSsoTicket = ProtectedData.Protect(Encoding.Default.GetBytes(RegexHelper.GetNamedParameter(response, "tmp_sso_ticket")), null, DataProtectionScope.CurrentUser);
            int parsedTime;
            // Example: "720" sets the expiry 720 minutes (12 hours) after the moment of parsing. A
            // value such as "abc" leaves ExpiryTime at its default.
            if (!string.IsNullOrEmpty(this.ssoMaxSessionTime) && int.TryParse(this.ssoMaxSessionTime, out parsedTime))
            {
                this.expiryTime = DateTime.UtcNow.AddMinutes(parsedTime);
            }

            this.authMethod = RegexHelper.GetNamedParameter(response, "auth_method");
            this.appUrl = RegexHelper.GetNamedParameter(response, "app_url");
            this.service = RegexHelper.GetNamedParameter(response, "service");
            this.sspUrl = RegexHelper.GetNamedParameter(response, "ssp_url");

            // Empty and "2" map to None, "1" to Ok and "3" to YesNo. Any other code leaves the
            // field at its default, None, so Cancel is never set here.
            string postAuthButtonShow = RegexHelper.GetNamedParameter(response, "postauth_btn_shown");
            if (string.IsNullOrEmpty(postAuthButtonShow))
            {
                this.postAuthButtonShow = PostAuthButtons.None;
            }
            else if (postAuthButtonShow == "1")
            {
                this.postAuthButtonShow = PostAuthButtons.Ok;
            }
            else if (postAuthButtonShow == "2")
            {
                this.postAuthButtonShow = PostAuthButtons.None;
            }
            else if (postAuthButtonShow == "3")
            {
                this.postAuthButtonShow = PostAuthButtons.YesNo;
            }

            this.postAuthMessage = RegexHelper.GetNamedParameter(response, "postauth_message");
            
            // Empty maps to OK, "1" to Notify, "3" to Force and "4" to Expired. Any other code,
            // such as "2", leaves the default, OK.
            string postAuthState = RegexHelper.GetNamedParameter(response, "postauth_state");
            if (string.IsNullOrEmpty(postAuthState))
            {
                this.postAuthState = PostAuthState.OK;
            }
            else if (postAuthState == "1")
            {
                this.postAuthState = PostAuthState.Notify;
            }
            else if (postAuthState == "3")
            {
                this.postAuthState = PostAuthState.Force;
            }
            else if (postAuthState == "4")
            {
                this.postAuthState = PostAuthState.Expired;
            }

            // This is taken after all parsing, as local time.
            this.logonTime = DateTime.Now;
        }

        /// <summary>
        /// The Ok and YesNo values equal the reply codes that the constructor maps to them.
        /// </summary>
        public enum PostAuthButtons
        {
            None = 0,
            Ok = 1,
            Cancel = 2,
            YesNo = 3
        }

        /// <summary>
        /// These values equal the postauth_state codes that the constructor accepts. There is no
        /// member for 2.
        /// </summary>
        public enum PostAuthState
        {
            OK = 0,
            Notify = 1,
            Force = 3,
            Expired = 4
        }
    }
}
