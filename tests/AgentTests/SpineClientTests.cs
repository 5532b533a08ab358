/*
 * Runs end-to-end logon tests of the sign-on client against a separate service process started
 * under mono, plus parsing tests on hand-built response text. The class fixture is built once for
 * the test class. It writes a role file, picks a loopback port, starts the service and reads its
 * first output line, stores the three URL settings the client reads, and makes a PKCS#12
 * certificate with openssl. Each logon test calls Activate, signs the returned challenge (or other
 * data) with that certificate, posts the result to Authenticate and then checks the ticket, role
 * and error fields. Dispose kills the process and removes the URL settings and the temporary
 * folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using GARRADEX.PeldevioCrossCutter;
using GARRADEX.SmartCardandCrypto;
using GARRADEX.SpineClient;
using Microsoft.Win32;
using Xunit;

namespace AgentTests
{
    /// <summary>
    /// Starts the sign-on service stand-in on a free port, points the agent's settings at it and
    /// makes a signing certificate with its private key.
    /// </summary>
    public sealed class SignOnServiceFixture : IDisposable
    {
        /// <summary>
        /// Lists exactly the settings the constructor writes, so Dispose can remove them from the
        /// agent's user registry key afterwards.
        /// </summary>
        static readonly ConfigurationKeys[] UrlKeys = { ConfigurationKeys.ActivatePOSTURL, ConfigurationKeys.RoleSelectionGETPOSTURL, ConfigurationKeys.LogoffPOSTURL };
        /// <summary>
        /// A GUID in "N" form gives each fixture its own folder, which holds roles.txt and every
        /// file openssl writes.
        /// </summary>
        readonly string folder = Path.Combine(Path.GetTempPath(), "signon-" + Guid.NewGuid().ToString("N"));
        readonly Process service;
        /// <summary>
        /// Loaded from the password-protected c.pfx, so it carries the private key that SignData
        /// signs with.
        /// </summary>
        public readonly X509Certificate2 Certificate;

        public SignOnServiceFixture()
        {
            Directory.CreateDirectory(folder);
            // Each line is tab-separated: role id, role text in the form Org,
            // "group":"sub":"position", and an optional launch URI. R1 has three quoted parts and
            // no URI; R2 has two quoted parts and a URI. The tests check how the client maps each
            // case.
            File.WriteAllText(Path.Combine(folder, "roles.txt"),
                "R1\tTrust A, \"Clinical\":\"Nursing\":\"Staff Nurse\"\nR2\tTrust B, \"Admin\":\"Clerk\"\thttps://app.example.test/start\n");
            // Binding to port 0 lets the OS choose a free port. The listener is stopped at once so
            // the service can bind that port itself.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();

            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SignOnService.exe");
            service = Process.Start(new ProcessStartInfo("mono", string.Format("\"{0}\" {1} \"{2}\"", exe, port, Path.Combine(folder, "roles.txt")))
            { UseShellExecute = false, RedirectStandardOutput = true });
            // Blocks until the service writes its first line of output, so the constructor does
            // not go on before the process has started writing.
            service.StandardOutput.ReadLine();

            // The three paths are the endpoints the client posts to for activation, role selection
            // and logout.
            string root = "http://127.0.0.1:" + port;
            ConfigReader.Set(ConfigurationKeys.ActivatePOSTURL, root + "/login/authactivate");
            ConfigReader.Set(ConfigurationKeys.RoleSelectionGETPOSTURL, root + "/saml/RoleSelectionGP.jsp");
            ConfigReader.Set(ConfigurationKeys.LogoffPOSTURL, root + "/login/authlogout");

            // -nodes leaves the key unencrypted so the next command can read it. -utf8 makes
            // openssl read the subject as UTF-8, so the common name keeps its non-ASCII letters,
            // which the first test expects back as both uid and Cn.
            Openssl("req -x509 -newkey rsa:2048 -nodes -utf8 -keyout k.pem -out c.pem -days 2 -subj \"/O=Test Trust/CN=Zoë Ångström\"");
            // Packs the key and certificate into c.pfx under the password "test", which the next
            // line opens with the same password.
            Openssl("pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -inkey k.pem -in c.pem -out c.pfx -passout pass:test");
            Certificate = new X509Certificate2(Path.Combine(folder, "c.pfx"), "test");
        }

        /// <summary>
        /// Runs openssl in the fixture folder so its relative file names land there. Reading stderr
        /// to the end before WaitForExit keeps a full pipe from stalling the child. The output and
        /// exit code are not checked.
        /// </summary>
        void Openssl(string arguments)
        {
            using (var process = Process.Start(new ProcessStartInfo("openssl", arguments) { WorkingDirectory = folder, UseShellExecute = false, RedirectStandardError = true }))
            {
                process.StandardError.ReadToEnd();
                process.WaitForExit();
            }
        }

        public void Dispose()
        {
            // The service is killed before the settings and folder are removed. DeleteValue with
            // false does not throw for an absent value, and ?. skips the loop if the key does not
            // exist.
            service.Kill();
            service.Dispose();
            using (var user = Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey, true))
                foreach (var key in UrlKeys)
                    user?.DeleteValue(key.ToString(), false);
            Directory.Delete(folder, true);
        }
    }

    public class SpineClientTests : IClassFixture<SignOnServiceFixture>
    {
        readonly SignOnServiceFixture service;
        /// <summary>
        /// xUnit makes a new test-class instance per test, so each test gets a fresh client while
        /// the fixture is shared.
        /// </summary>
        readonly GASClient client = new GASClient();

        public SpineClientTests(SignOnServiceFixture service)
        {
            this.service = service;
        }

        /// <summary>
        /// The shared logon flow: dataToSign maps the issued challenge to the text actually signed.
        /// SignData returns the signature and sets uid from the certificate. Authenticate then gets
        /// the reply URL, challenge and service signature from Activate, together with the uid and
        /// the signed data.
        /// </summary>
        ValidateResponse LogOn(Func<string, string> dataToSign, out string uid)
        {
            ActivateResponse activate = client.Activate();
            string signed = new SmartCardSigning().SignData(dataToSign(activate.Challenge), service.Certificate, out uid);
            return client.Authenticate(activate.ReplyUrl, activate.Challenge, activate.Signature, uid, signed);
        }

        /// <summary>
        /// Reverses DPAPI encryption for the current user with no extra entropy, then decodes the
        /// bytes with the platform default encoding.
        /// </summary>
        static string Unprotect(byte[] ticket)
        {
            return Encoding.Default.GetString(ProtectedData.Unprotect(ticket, null, DataProtectionScope.CurrentUser));
        }

        [Fact]
        public void SignedChallengeLogsOnWithNameExpiryAndParsedRoles()
        {
            string uid;
            // The identity function signs exactly the challenge, which is the success path.
            ValidateResponse response = LogOn(challenge => challenge, out uid);

            Assert.Equal("Zoë Ångström", uid);
            Assert.Equal("", response.ErrorCode);
            Assert.Equal("Zoë Ångström", response.Cn);
            Assert.NotEqual("", Unprotect(response.EncryptedSsoTicket));
            // Expects an expiry about eight hours ahead. The window is computed after the logon
            // returns, so an expiry set a moment earlier still falls inside 479 to 480 minutes.
            Assert.InRange(response.ExpiryTime, DateTime.UtcNow.AddMinutes(479), DateTime.UtcNow.AddMinutes(480));
            Assert.Equal(new[] { "R1", "R2" }, response.JobRoles.Select(r => r.Id));
            JobRole nurse = response.JobRoles[0];
            Assert.Equal(new[] { "Trust A", "Clinical", "Nursing", "Staff Nurse" }, new[] { nurse.Organisation, nurse.StaffGroup, nurse.StaffSubGroup, nurse.Position });
            JobRole clerk = response.JobRoles[1];
            // R2 has only two quoted parts: the first becomes StaffGroup, the last becomes
            // Position and StaffSubGroup stays null.
            Assert.Equal(new[] { "Trust B", "Admin", null, "Clerk" }, new[] { clerk.Organisation, clerk.StaffGroup, clerk.StaffSubGroup, clerk.Position });
            // ToString gives the organisation followed by the quoted position in parentheses.
            Assert.Equal("Trust B (\"Clerk\")", clerk.ToString());
        }

        [Fact]
        public void SignatureOverOtherDataGivesTheServicesErrorAndNoTicket()
        {
            string uid;
            // Signs 32 zero bytes in base64 instead of the challenge, so the service rejects the
            // signature.
            ValidateResponse response = LogOn(challenge => Convert.ToBase64String(new byte[32]), out uid);

            // The service's code and message are passed through, while Cn is empty and the ticket
            // decrypts to an empty string rather than being absent.
            Assert.Equal("1003", response.ErrorCode);
            Assert.Equal("The signed data is not the challenge issued", response.ErrorMessage);
            Assert.Equal("", response.Cn);
            Assert.Empty(response.JobRoles);
            Assert.Equal("", Unprotect(response.EncryptedSsoTicket));
        }

        [Fact]
        public void SetRoleGivesStatusAndLaunchUriOnlyForARoleThatHasOne()
        {
            string uid;
            ValidateResponse response = LogOn(challenge => challenge, out uid);

            // Both calls use the same ticket. Only R2 has a launch URI in roles.txt, so only the
            // clerk response carries one.
            SetRoleResponse nurse = client.SetRole(response.EncryptedSsoTicket, response.JobRoles[0], false);
            SetRoleResponse clerk = client.SetRole(response.EncryptedSsoTicket, response.JobRoles[1], true);

            Assert.Equal("OK", nurse.Status);
            Assert.False(nurse.HasLaunchUri);
            Assert.Equal("OK", clerk.Status);
            Assert.Equal("https://app.example.test/start", clerk.LaunchUri);
        }

        [Fact]
        public void LogOffMakesTheServiceForgetTheTicket()
        {
            string uid;
            ValidateResponse response = LogOn(challenge => challenge, out uid);

            client.LogOff(response.EncryptedSsoTicket, uid);

            // After logoff the old ticket is refused: SetRole reports INVALID_TICKET as its
            // status.
            Assert.Equal("INVALID_TICKET", client.SetRole(response.EncryptedSsoTicket, response.JobRoles[0], false).Status);
        }

        /// <summary>
        /// Empty codes give None and OK. Button code "2" also gives None, state "3" gives Force
        /// with YesNo, and button "9" (no case listed) falls back to None while state "4" gives
        /// Expired.
        /// </summary>
        [Theory]
        [InlineData("", "", ValidateResponse.PostAuthButtons.None, ValidateResponse.PostAuthState.OK)]
        [InlineData("1", "1", ValidateResponse.PostAuthButtons.Ok, ValidateResponse.PostAuthState.Notify)]
        [InlineData("2", "2", ValidateResponse.PostAuthButtons.None, ValidateResponse.PostAuthState.OK)]
        [InlineData("3", "3", ValidateResponse.PostAuthButtons.YesNo, ValidateResponse.PostAuthState.Force)]
        [InlineData("9", "4", ValidateResponse.PostAuthButtons.None, ValidateResponse.PostAuthState.Expired)]
        public void PostAuthCodesMapToButtonsAndState(string buttons, string state, ValidateResponse.PostAuthButtons expectedButtons, ValidateResponse.PostAuthState expectedState)
        {
            // A ValidateResponse can be built straight from response text; each value is a gpPARAM
            // element selected by its name attribute.
            var response = new ValidateResponse(string.Format(
                "<gpPARAM name=\"postauth_btn_shown\">{0}</gpPARAM><gpPARAM name=\"postauth_state\">{1}</gpPARAM><gpPARAM name=\"postauth_message\">Update</gpPARAM>", buttons, state));

            Assert.Equal(expectedButtons, response.PostAuthButtonShow);
            Assert.Equal(expectedState, response.PostAuthStateValue);
            Assert.Equal("Update", response.PostAuthMessage);
        }

        [Fact]
        public void TicketFallsBackToTheTemporaryTicketOnlyWhenNoneIsGiven()
        {
            const string tmp = "<gpPARAM name=\"tmp_sso_ticket\">TMP</gpPARAM>";

            // An empty sso_ticket falls back to tmp_sso_ticket, while a non-empty one wins. Both
            // results are stored encrypted, hence the Unprotect.
            Assert.Equal("TMP", Unprotect(new ValidateResponse(tmp + "<gpPARAM name=\"sso_ticket\"></gpPARAM>").EncryptedSsoTicket));
            Assert.Equal("SSO", Unprotect(new ValidateResponse(tmp + "<gpPARAM name=\"sso_ticket\">SSO</gpPARAM>").EncryptedSsoTicket));
        }

        [Fact]
        public void VersionTakesMajorAndMinorFromTheSettingAndTheRestFromTheAssembly()
        {
            // The expected strings are built from the assembly's own version at run time, so the
            // test does not depend on its number.
            Version assembly = typeof(VersionHelper).Assembly.GetName().Version;
            try
            {
                ConfigReader.Set(ConfigurationKeys.GACVersion, "5.2.9.9");
                Assert.Equal(string.Format("5. 2. {0}. {1}", assembly.Build, assembly.Revision), VersionHelper.GetGacVersion());
                ConfigReader.Set(ConfigurationKeys.GACVersion, "7");
                // With a single part in the setting, the minor number also comes from the
                // assembly.
                Assert.Equal(string.Format("7. {0}. {1}. {2}", assembly.Minor, assembly.Build, assembly.Revision), VersionHelper.GetGacVersion());
            }
            finally
            {
                // Removing the setting in finally lets later tests read the default even if an
                // assertion fails.
                using (var user = Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey, true))
                    user?.DeleteValue(ConfigurationKeys.GACVersion.ToString(), false);
            }
        }
    }
}
