/*
 * Pulls values out of the service replies with regular expressions rather than an XML parser. It
 * reads named gpPARAM elements, job-role elements together with their id attribute, and plain tag
 * contents. Each pattern uses a lookbehind for the opening tag, a lazy match, and a lookahead for
 * the closing tag. Because "." does not match a newline, content that spans lines is not matched.
 */
using System.Collections.Generic;
using System.Text.RegularExpressions;
namespace GARRADEX.SpineClient
{
    public static class RegexHelper
    {
        public static string GetNamedParameter(string responseToMatch, string propertyName)
        {
            // The name is inserted into the pattern as given. Only the first matching element is
            // returned. When nothing matches, the named group is unsuccessful and its Value is an
            // empty string, so the method returns "" rather than null.
            const string builder = "(?<=<gpPARAM name=\"{0}\">)(?<Value>.*?)(?=</gpPARAM>)";
            string value = null;

            Regex regex = new Regex(string.Format(builder, propertyName), RegexOptions.Multiline);
            Match match = regex.Match(responseToMatch); 
            if (match != null && match.Groups["Value"] != null)
            {
                value = match.Groups["Value"].Value;
            }

            return value;
        }

        public static List<JobRole> GetJobRoles(string responseToMatch)
        {
            // Matches names made of "nhsjobrole" and optional digits. The id attribute must follow
            // the name directly, with exactly one space and no other attributes in between.
            const string builder = "(?<=<gpPARAM name=\"nhsjobrole[0-9]*\" id=\"(?<ID>.*?)\">)(?<Value>.*?)(?=</gpPARAM>)";
            List<JobRole> roles = new List<JobRole>();
            Regex regex = new Regex(string.Format(builder), RegexOptions.Multiline);
            MatchCollection matches = regex.Matches(responseToMatch);
            // A reply with no role elements yields an empty list, and roles keep the order in
            // which they appear in the reply.
            if (matches != null)
            {
                foreach (Match match in matches)
                {
                    string id = match.Groups["ID"].Value;
                    string value = match.Groups["Value"].Value;
                    roles.Add(new JobRole(id, value));
                }
            }

            return roles;
        }

        public static string GetXmlTagValue(string responseToMatch, string tagName)
        {
            // Example: tag "STATUS" on "<STATUS>OK</STATUS>" gives "OK". A tag that carries
            // attributes does not match.
            string builder = string.Format("(?<=<{0}>)(?<Value>.*?)(?=</{0}>)", tagName);
            string value = null;

            Regex regex = new Regex(builder, RegexOptions.Multiline);
            Match match = regex.Match(responseToMatch);
            if (match != null && match.Groups["Value"] != null)
            {
                value = match.Groups["Value"].Value;
            }

            return value;
        }
    }
}
