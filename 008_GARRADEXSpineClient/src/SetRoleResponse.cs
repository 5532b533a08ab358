/*
 * Parses the role-setting reply by taking the contents of the first STATUS, LAUNCH_URI and HTML
 * tags.
 */
using System.Diagnostics;
using GARRADEX.PeldevioCrossCutter;
namespace GARRADEX.SpineClient
{
    public class SetRoleResponse
    {
        public string Html 
        {
            get;
            private set;
        }

        public string Status 
        {
            get;
            private set;
        }

        public string LaunchUri
        {
            get;
            private set;
        }

        /// <summary>
        /// This is false both when LAUNCH_URI is missing and when it is present but empty.
        /// </summary>
        public bool HasLaunchUri
        {
            get
            {
                return !string.IsNullOrEmpty(LaunchUri);
            }
        }

        public SetRoleResponse(string response)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.SetRoleResponseCreated, string.Format("SetRoleResponse"));
            Status = RegexHelper.GetXmlTagValue(response, "STATUS");
            LaunchUri = RegexHelper.GetXmlTagValue(response, "LAUNCH_URI");
            // HTML content that spans more than one line does not match, so Html becomes an empty
            // string in that case.
            Html = RegexHelper.GetXmlTagValue(response, "HTML");
        }
    }
}
