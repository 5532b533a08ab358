/*
 * Exercises ReaderManager, SmartCardReader, SmartCardSigning and the two certificate filters. Card
 * readers are driven through the file system, and certificates are made fresh with the openssl
 * command line. Reader and card events are queued as "Kind:ReaderName" strings and awaited with
 * timeouts, since listening runs on background threads. The filter tests rewrite a setting in the
 * user registry key, rerun the filter's static constructor, and restore the setting in finally so
 * other tests see the default again.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.Pkcs;
using System.Security.Cryptography.X509Certificates;
using System.Threading;
using GARRADEX.PeldevioCrossCutter;
using GARRADEX.SmartCardandCrypto;
using Microsoft.Win32;
using Xunit;

namespace AgentTests
{
    /// <summary>
    /// The smart card library on the card reader stand-in (readers are folders under
    /// SCARD_READER_DIR, a card is a "card" file in one) and on certificates made with openssl.
    /// </summary>
    public class SmartCardTests
    {
        /// <summary>One reader directory for the whole test process, set before winscard is first called.</summary>
        static readonly string ReaderDir = UseReaderDir();

        /// <summary>
        /// Reuses a SCARD_READER_DIR already set in the environment; otherwise it picks a new
        /// folder under the temp path and sets the variable for this process only. CreateDirectory
        /// does nothing to an existing folder, so both paths end with the folder present.
        /// </summary>
        static string UseReaderDir()
        {
            string dir = Environment.GetEnvironmentVariable("SCARD_READER_DIR");
            if (string.IsNullOrEmpty(dir))
            {
                dir = Path.Combine(Path.GetTempPath(), "readers-" + Guid.NewGuid().ToString("N"));
                Environment.SetEnvironmentVariable("SCARD_READER_DIR", dir);
            }
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// Returns a unique reader name and its folder path without creating the folder. Each test
        /// chooses when the reader appears: the first test creates it after listening starts so
        /// that ReaderInserted fires, and the second creates it before.
        /// </summary>
        static string NewReader(out string folder)
        {
            string name = "Test Reader " + Guid.NewGuid().ToString("N").Substring(0, 8);
            folder = Path.Combine(ReaderDir, name);
            return name;
        }

        /// <summary>Collects events by "Event:ReaderName" and waits for one to arrive.</summary>
        class Events
        {
            /// <summary>
            /// Thread-safe queue, because handlers run on the listening threads while the test
            /// thread waits.
            /// </summary>
            readonly BlockingCollection<string> seen = new BlockingCollection<string>();

            public EventHandler<SmartCardReader.SmartCardReaderEventArgs> Handler(string kind)
            {
                // Uses the event's Reader when set and the sender otherwise. If Reader is null,
                // the sender must be an ISmartCardReader, or the cast throws inside the handler.
                return (sender, e) => seen.Add(kind + ":" + (e.Reader ?? (ISmartCardReader)sender).DisplayName);
            }

            /// <summary>
            /// Takes events until the expected one appears, discarding the others, so unrelated or
            /// earlier events do not fail the test; an event discarded here cannot satisfy a later
            /// WaitFor. Each TryTake waits only for the time left, clamped at zero. Example: with
            /// 10 seconds and a non-matching event at 3 s, the next take waits about 7 s.
            /// </summary>
            public void WaitFor(string expected, int seconds)
            {
                var until = DateTime.Now.AddSeconds(seconds);
                string item;
                while (seen.TryTake(out item, until - DateTime.Now > TimeSpan.Zero ? until - DateTime.Now : TimeSpan.Zero))
                {
                    if (item == expected)
                        return;
                }
                Assert.Fail("no " + expected + " within " + seconds + " s");
            }
        }

        [Fact]
        public void ReaderManagerRaisesReaderAndCardEventsAsFoldersAndCardFilesComeAndGo()
        {
            string folder;
            string name = NewReader(out folder);
            var events = new Events();
            var manager = new ReaderManager();
            manager.CardReaderInserted += events.Handler("ReaderInserted");
            manager.CardReaderRemoved += events.Handler("ReaderRemoved");
            manager.CardInserted += events.Handler("CardInserted");
            manager.CardRemoved += events.Handler("CardRemoved");
            // StartListening runs on its own background thread, which cannot keep the process
            // alive if it never returns.
            var listener = new Thread(manager.StartListening) { IsBackground = true };
            listener.Start();
            try
            {
                Thread.Sleep(500);
                Directory.CreateDirectory(folder);
                events.WaitFor("ReaderInserted:" + name, 15);
                File.WriteAllText(Path.Combine(folder, "card"), "1234\n");
                events.WaitFor("CardInserted:" + name, 10);
                File.Delete(Path.Combine(folder, "card"));
                events.WaitFor("CardRemoved:" + name, 10);
                Directory.Delete(folder, true);
                events.WaitFor("ReaderRemoved:" + name, 15);
            }
            finally
            {
                // StopListening runs even after a failed wait, and the folder is removed here only
                // if the test did not get that far.
                manager.StopListening();
                if (Directory.Exists(folder))
                    Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void ListeningReaderReportsTheCardAlreadyInItThenItsRemovalAndInsertion()
        {
            string folder;
            string name = NewReader(out folder);
            Directory.CreateDirectory(folder);
            File.WriteAllText(Path.Combine(folder, "card"), "1234\n");
            var reader = new SmartCardReader(name);
            var events = new Events();
            reader.CardInserted += events.Handler("CardInserted");
            reader.CardRemoved += events.Handler("CardRemoved");
            try
            {
                // StartListening reads the current state before returning: with the card file
                // already present, CurrentState is CardInserted before Listen ever runs.
                reader.StartListening();
                Assert.Equal(SmartCardReader.EventType.CardInserted, reader.CurrentState);
                Assert.Equal(name, reader.GetSerialNumber());
                // Listen raises the events on a background thread, and its first one must be
                // CardInserted for the card that was already present.
                new Thread(reader.Listen) { IsBackground = true }.Start();
                events.WaitFor("CardInserted:" + name, 10);
                File.Delete(Path.Combine(folder, "card"));
                events.WaitFor("CardRemoved:" + name, 10);
                File.WriteAllText(Path.Combine(folder, "card"), "1234\n");
                events.WaitFor("CardInserted:" + name, 10);
            }
            finally
            {
                reader.StopListening();
                Directory.Delete(folder, true);
            }
        }

        [Fact]
        public void SignDataGivesACmsSignatureOverTheChallengeAndTheUidFromTheCn()
        {
            // withKey true gives a PKCS#12 certificate that carries the private key SignData
            // needs.
            var cert = MakeCertificate("/O=Test Trust/CN=555000111222", null, true);
            byte[] challenge = Guid.NewGuid().ToByteArray();
            string uid;
            string signature = new SmartCardSigning().SignData(Convert.ToBase64String(challenge), cert, out uid);

            Assert.Equal("555000111222", uid);
            var cms = new SignedCms();
            cms.Decode(Convert.FromBase64String(signature));
            // CheckSignature(true) verifies only the signature, not the certificate chain, so the
            // self-signed certificate passes.
            cms.CheckSignature(true);
            // The signed content must be the decoded challenge bytes, not their Base64 text.
            Assert.Equal(challenge, cms.ContentInfo.Content);
            Assert.Equal(cert.Thumbprint, cms.SignerInfos[0].Certificate.Thumbprint);

            // A null certificate gives a null signature and a null uid rather than an exception.
            Assert.Null(new SmartCardSigning().SignData(Convert.ToBase64String(challenge), null, out uid));
            Assert.Null(uid);
        }

        [Fact]
        public void FilterByIssuerKeepsAnyIssuerForAStarAloneAndOtherwiseOnlyListedIssuers()
        {
            // Self-signed, so each certificate's IssuerName equals the subject given here; no key
            // is needed.
            var a = MakeCertificate("/O=Test/CN=Issuer A", null, false);
            var b = MakeCertificate("/O=Test/CN=Issuer B", null, false);
            var both = new X509Certificate2Collection(new[] { a, b });
            try
            {
                Reload(typeof(FilterByIssuer), ConfigurationKeys.TrustedCertificateIssuers, "*");
                Assert.Equal(2, FilterByIssuer.FilterCollection(both).Count);

                // A lone "*" lets every issuer through, but once another entry follows, only the
                // listed issuer names pass.
                Reload(typeof(FilterByIssuer), ConfigurationKeys.TrustedCertificateIssuers, "*;" + a.IssuerName.Name);
                Assert.Equal(new[] { a }, FilterByIssuer.FilterCollection(both));
                Assert.False(FilterByIssuer.Matches(b));
            }
            finally
            {
                // Null deletes the user value and reruns the constructor, so later tests see the
                // filter without the setting.
                Reload(typeof(FilterByIssuer), ConfigurationKeys.TrustedCertificateIssuers, null);
            }
        }

        [Fact]
        public void FilterByUsageKeepsOnlyTheExactKeyUsageOrAllWhenTheFilterIsEmpty()
        {
            var nonRepudiation = MakeCertificate("/CN=Usage NR", "keyUsage=nonRepudiation", false);
            var twoUsages = MakeCertificate("/CN=Usage DS NR", "keyUsage=digitalSignature,nonRepudiation", false);
            var noUsage = MakeCertificate("/CN=Usage none", null, false);
            var all = new[] { nonRepudiation, twoUsages, noUsage }.ToList();
            try
            {
                Reload(typeof(FilterByUsage), ConfigurationKeys.CertificateFilterFlag, "NonRepudiation");
                // The filter compares the whole key usage value, so the certificate with
                // digitalSignature plus nonRepudiation fails a NonRepudiation filter.
                Assert.Equal(new[] { nonRepudiation }, FilterByUsage.FilterList(all));

                // An empty filter keeps all three, including the certificate with no key usage
                // extension.
                Reload(typeof(FilterByUsage), ConfigurationKeys.CertificateFilterFlag, "");
                Assert.Equal(3, FilterByUsage.FilterList(all).Count);
            }
            finally
            {
                Reload(typeof(FilterByUsage), ConfigurationKeys.CertificateFilterFlag, null);
            }
        }

        [Fact]
        public void FriendlySCardErrorsNameTheirGroup()
        {
            // Each code maps to the UI string for its group: a timeout is general, server-too-busy
            // is not ready, and a removed card is no smart card. A code with no group, such as
            // SCARD_E_DUPLICATE_READER, comes back as its enum name.
            Assert.Equal(UserInterfaceStrings.SmartCardErrorPin, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_W_WRONG_CHV));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorPinBlocked, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_W_CHV_BLOCKED));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorGeneral, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_TIMEOUT));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorCancelled, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_W_CANCELLED_BY_USER));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorNoMemory, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_NO_MEMORY));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorSharingViolation, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_SHARING_VIOLATION));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorNoSmartCard, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_W_REMOVED_CARD));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorReaderError, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_NO_READERS_AVAILABLE));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorUnrecognisedCard, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_UNKNOWN_CARD));
            Assert.Equal(UserInterfaceStrings.SmartCardErrorNotReady, SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_SERVER_TOO_BUSY));
            Assert.Equal("SCARD_E_DUPLICATE_READER", SmartCardReader.GetFriendlySCardError(SCard.SCardErrors.SCARD_E_DUPLICATE_READER));
        }

        /// <summary>
        /// Stores the setting in the user key (or deletes it for null) and runs the filter's static
        /// constructor again, which reads it once per process.
        /// </summary>
        static void Reload(Type filter, ConfigurationKeys key, string value)
        {
            if (value == null)
            {
                using (var user = Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey, true))
                    user?.DeleteValue(key.ToString(), false);
            }
            else
            {
                ConfigReader.Set(key, value);
            }
            // Invoking the static constructor through reflection reruns its body on the already
            // initialised type, so the new setting takes effect without a new process.
            // TypeInitializer is null for a class without static initialisation, which would make
            // this throw.
            filter.TypeInitializer.Invoke(null, null);
        }

        /// <summary>
        /// A self-signed certificate from openssl; with its key, as PKCS#12 with the SHA1/3DES
        /// algorithms Mono imports.
        /// </summary>
        static X509Certificate2 MakeCertificate(string subject, string extension, bool withKey)
        {
            // Each certificate is made in its own temporary folder, which is deleted in finally
            // even if openssl fails. The certificate is read from its file before the deletion.
            string dir = Path.Combine(Path.GetTempPath(), "cert-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            try
            {
                Openssl(dir, "req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -days 2 -subj \"" + subject + "\""
                    + (extension == null ? "" : " -addext " + extension));
                if (!withKey)
                    return new X509Certificate2(File.ReadAllBytes(Path.Combine(dir, "c.pem")));
                // The export password "test" must match the one passed to the constructor below.
                Openssl(dir, "pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -inkey k.pem -in c.pem -out c.pfx -passout pass:test");
                return new X509Certificate2(Path.Combine(dir, "c.pfx"), "test", X509KeyStorageFlags.Exportable);
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        static void Openssl(string dir, string arguments)
        {
            // All of stderr is read before WaitForExit, so openssl cannot block on a full pipe. A
            // nonzero exit fails the test with openssl's error text, and openssl must be on the
            // PATH.
            var start = new ProcessStartInfo("openssl", arguments) { WorkingDirectory = dir, UseShellExecute = false, RedirectStandardError = true };
            using (var process = Process.Start(start))
            {
                string error = process.StandardError.ReadToEnd();
                process.WaitForExit();
                Assert.True(process.ExitCode == 0, error);
            }
        }
    }
}
