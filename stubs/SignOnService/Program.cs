// Stand-in for the sign-on service (a sign-in server that cannot be had here). Plain HTTP on
// 127.0.0.1 at the port given at start; the agent reaches it through its ActivatePOSTURL,
// RoleSelectionGETPOSTURL and LogoffPOSTURL settings.
//   mono SignOnService.exe <port> [roles file]
// The roles file holds one job role a line: id<TAB>role text[<TAB>launch uri]; '#' starts a comment.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.RegularExpressions;

namespace SignOnService
{
    public static class Program
    {
        /// <summary>Session length handed out with each ticket, in minutes.</summary>
        const int MaxSessionMinutes = 480;

        // log_session_id -> challenge issued by activate; each is used once.
        static readonly Dictionary<string, string> challenges = new Dictionary<string, string>();
        // sso_ticket -> cn of the signer it was issued to.
        static readonly Dictionary<string, string> tickets = new Dictionary<string, string>();
        static string[][] roles;

        public static void Main(string[] args)
        {
            string rolesFile = args.Length > 1 ? args[1] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "roles.txt");
            roles = File.ReadAllLines(rolesFile)
                .Where(l => l.Trim().Length > 0 && !l.StartsWith("#"))
                .Select(l => l.Split('\t'))
                .ToArray();

            HttpListener listener = new HttpListener();
            listener.Prefixes.Add(string.Format("http://127.0.0.1:{0}/", int.Parse(args[0])));
            listener.Start();
            Console.WriteLine("Sign-on service stand-in listening on http://127.0.0.1:{0}/", args[0]);

            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                string reply;
                try
                {
                    reply = Handle(context.Request);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex);
                    context.Response.StatusCode = 500;
                    reply = ex.Message;
                }
                byte[] body = Encoding.UTF8.GetBytes(reply);
                context.Response.ContentType = "text/xml";
                context.Response.ContentLength64 = body.Length;
                context.Response.OutputStream.Write(body, 0, body.Length);
                context.Response.Close();
            }
        }

        static string Handle(HttpListenerRequest request)
        {
            string body;
            using (StreamReader reader = new StreamReader(request.InputStream, Encoding.UTF8))
            {
                body = reader.ReadToEnd();
            }
            string sessionId = Param(body, "log_session_id");
            string path = request.Url.AbsolutePath;
            Console.WriteLine("{0} {1}", request.HttpMethod, path);

            if (path.EndsWith("/authactivate"))
            {
                string challenge = Convert.ToBase64String(RandomBytes(32));
                challenges[sessionId] = challenge;
                string replyUrl = string.Format("http://{0}/login/authvalidate", request.Url.Authority);
                return Reply("log_session_id", sessionId, "auth_method", Param(body, "auth_method"),
                    "challenge", challenge, "reply_url", replyUrl);
            }
            if (path.EndsWith("/authvalidate"))
            {
                return Validate(body, sessionId);
            }
            if (path.EndsWith("/RoleSelectionGP.jsp"))
            {
                string ticket = request.QueryString["token"] ?? string.Empty;
                string[] role = roles.FirstOrDefault(r => r[0] == request.QueryString["selectedRoleUid"]);
                if (!tickets.ContainsKey(ticket))
                {
                    return "<STATUS>INVALID_TICKET</STATUS>";
                }
                if (role == null)
                {
                    return "<STATUS>UNKNOWN_ROLE</STATUS>";
                }
                return "<STATUS>OK</STATUS>" + (role.Length > 2 ? "<LAUNCH_URI>" + role[2] + "</LAUNCH_URI>" : string.Empty);
            }
            if (path.EndsWith("/authlogout"))
            {
                bool known = tickets.Remove(Param(body, "sso_ticket"));
                return Reply("log_session_id", sessionId, "logout_code", known ? "0" : "1");
            }
            throw new InvalidOperationException("No such service: " + path);
        }

        /// <summary>
        /// Unwraps the S/MIME response, checks its CMS signature and that the signed content is
        /// the challenge issued to this session, then issues a ticket.
        /// </summary>
        static string Validate(string body, string sessionId)
        {
            string challenge;
            if (!challenges.TryGetValue(sessionId, out challenge))
            {
                return Reply("log_session_id", sessionId, "error_code", "1001", "error_message", "No challenge was issued to this session");
            }
            challenges.Remove(sessionId);

            SignedCms cms = new SignedCms();
            try
            {
                string mime = Encoding.ASCII.GetString(Convert.FromBase64String(Param(body, "response")));
                int start = mime.IndexOf("\r\n\r\n");
                cms.Decode(Convert.FromBase64String(mime.Substring(start + 4)));
                cms.CheckSignature(true);
            }
            catch (Exception ex)
            {
                return Reply("log_session_id", sessionId, "error_code", "1002", "error_message", "Signature check failed: " + ex.Message);
            }
            if (!cms.ContentInfo.Content.SequenceEqual(Convert.FromBase64String(challenge)))
            {
                return Reply("log_session_id", sessionId, "error_code", "1003", "error_message", "The signed data is not the challenge issued");
            }

            string cn = cms.SignerInfos[0].Certificate.GetNameInfo(X509NameType.SimpleName, false);
            string ticket = Convert.ToBase64String(RandomBytes(24));
            tickets[ticket] = cn;

            StringBuilder reply = new StringBuilder(Reply("log_session_id", sessionId, "cn", cn, "sso_ticket", ticket,
                "sso_max_session_time", MaxSessionMinutes.ToString()));
            for (int i = 0; i < roles.Length; i++)
            {
                reply.AppendFormat("<gpPARAM name=\"nhsjobrole{0}\" id=\"{1}\">{2}</gpPARAM>", i + 1, roles[i][0], roles[i][1]);
            }
            return reply.ToString();
        }

        static string Param(string body, string name)
        {
            Match match = Regex.Match(body, "<gpPARAM name=\"" + name + "\">(.*?)</gpPARAM>");
            return match.Success ? match.Groups[1].Value : string.Empty;
        }

        static string Reply(params string[] nameValues)
        {
            StringBuilder reply = new StringBuilder();
            for (int i = 0; i < nameValues.Length; i += 2)
            {
                reply.AppendFormat("<gpPARAM name=\"{0}\">{1}</gpPARAM>", nameValues[i], nameValues[i + 1]);
            }
            return reply.ToString();
        }

        static byte[] RandomBytes(int count)
        {
            byte[] bytes = new byte[count];
            using (RandomNumberGenerator random = RandomNumberGenerator.Create())
            {
                random.GetBytes(bytes);
            }
            return bytes;
        }
    }
}
