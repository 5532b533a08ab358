/*
 * Tests the agent's state machine with recording doubles for the PIN form, tray and card slave,
 * and a real TicketManager that links the ticket API to it. Each StateManagerTests instance gets
 * its own reader folder, exported through SCARD_READER_DIR before StateManager is built; Dispose
 * restores the variable and deletes the folder. Tests drive a flow by raising events on a double
 * (PIN entered, tray menu) or by calling the ticket manager from another thread, then poll with
 * WaitFor until the manager reaches the expected state. Separate classes cover idle logoff over
 * repeated logons and the comparison of an inserted card's certificates with cached ones.
 */
using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using GARRADEX.PeldevioCrossCutter;
using GARRADEX.PeldevioIdentityAgent;
using GARRADEX.PeldevioIdentityAgent.UI.StatusForm;
using GARRADEX.SmartCardandCrypto;
using GARRADEX.TicketAPI;
using Xunit;

namespace AgentTests
{
    /// <summary>
    /// Drives StateManager through its injecting constructor, as Program joins it, with the
    /// PIN form, the tray and the card slave replaced by recorders; readers come from the reader
    /// stand-in (a folder under SCARD_READER_DIR).
    /// </summary>
    public class StateManagerTests : IDisposable
    {
        /// <summary>
        /// A fresh folder per test instance, so readers created by one test are not seen by
        /// another.
        /// </summary>
        readonly string readerDir = Path.Combine(Path.GetTempPath(), "agent-readers-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// Captured before the constructor overwrites the variable, so Dispose can put the old
        /// value back.
        /// </summary>
        readonly string previousReaderDir = Environment.GetEnvironmentVariable("SCARD_READER_DIR");
        readonly RecordingPinForm pinForm = new RecordingPinForm();
        readonly RecordingTray tray = new RecordingTray();
        /// <summary>
        /// The reader name matches the folder StartWithReader creates, so the manager lists a
        /// reader whose slave this is.
        /// </summary>
        readonly RecordingSlave slave = new RecordingSlave { ReaderName = "Reader A" };
        readonly TicketManager ticketManager = new TicketManager();
        readonly StateManager stateManager;

        public StateManagerTests()
        {
            // The logger is set up before any manager is built.
            Logger.Initialise();
            Directory.CreateDirectory(readerDir);
            Environment.SetEnvironmentVariable("SCARD_READER_DIR", readerDir);
            // The same ticketManager is given to the manager and to the pipe server, so calls the
            // tests make on it reach this manager. The recorder passed last is the slave reported
            // for the listed reader, as the LoggedInSlave wait in StartWithReader relies on.
            stateManager = new StateManager(pinForm, new SelectRoleForm(), tray, new ProgressForm(), new SmartCardExpiry(), new NamedPipeServer(ticketManager), ticketManager, slave);
        }

        public void Dispose()
        {
            // The manager is disposed first. Any StatusForm opened by a test is then disposed from
            // a ToList copy, because disposing a form changes OpenForms during the loop.
            stateManager.Dispose();
            foreach (var form in Application.OpenForms.OfType<StatusForm>().ToList())
                form.Dispose();
            Environment.SetEnvironmentVariable("SCARD_READER_DIR", previousReaderDir);
            Directory.Delete(readerDir, true);
        }

        /// <summary>
        /// Polls every 50 ms and fails the test once 20 seconds pass. It is internal static so
        /// IdleLogoffTests can use it too.
        /// </summary>
        internal static void WaitFor(Func<bool> condition)
        {
            var watch = Stopwatch.StartNew();
            while (!condition())
            {
                Assert.True(watch.Elapsed < TimeSpan.FromSeconds(20), "timed out");
                Thread.Sleep(50);
            }
        }

        /// <summary>
        /// Makes a reader in the stand-in, starts the manager and waits until the reader's slave is
        /// listed (seen through LoggedInSlave while the slave reports itself logged in).
        /// </summary>
        void StartWithReader()
        {
            // Creating a subfolder named after the reader makes that reader appear.
            Directory.CreateDirectory(Path.Combine(readerDir, slave.ReaderName));
            // Set before Start so the slave already reports itself logged in when the manager
            // lists it.
            slave.IsLoggedIn = true;
            stateManager.Start();
            WaitFor(() => stateManager.LoggedInSlave == slave);
        }

        void LogOnWithTicket()
        {
            // Puts the manager straight into LoggedOn with an "sso" ticket held, skipping the PIN
            // flow.
            slave.IsLoggedIn = true;
            ticketManager.Ticket = new AuthNTicket { Ticket = Encoding.ASCII.GetBytes("sso") };
            stateManager.CurrentState = StateManagerState.LoggedOn;
        }

        [Fact]
        public void TicketRequestAsksForACardUnlessOneIsLoggedIn()
        {
            StartWithReader();
            // Once listed, the card reports itself not logged in, so the next ticket request has
            // to ask for a card.
            slave.IsLoggedIn = false;

            // GetTicket blocks until a ticket is set, so it runs on its own thread while this
            // thread watches the PIN form.
            var client = new Thread(() => ticketManager.GetTicket(1));
            client.Start();
            WaitFor(() => pinForm.Calls.Contains("CardRequested"));
            Assert.Equal(StateManagerState.SmartCardRequested, stateManager.CurrentState);
            ticketManager.Ticket = new AuthNTicket { Ticket = Encoding.ASCII.GetBytes("sso") };
            // Setting a ticket must release the blocked GetTicket within five seconds.
            Assert.True(client.Join(5000));

            // With a card logged in, the request goes straight to PIN entry.
            ticketManager.Ticket = null;
            slave.IsLoggedIn = true;
            client = new Thread(() => ticketManager.GetTicket(2));
            client.Start();
            WaitFor(() => pinForm.Calls.Contains("CardInserted"));
            Assert.Equal(StateManagerState.Passcode, stateManager.CurrentState);
            // Any non-null ticket, even an empty one, releases the second waiting request.
            ticketManager.Ticket = new AuthNTicket();
            Assert.True(client.Join(5000));
        }

        [Fact]
        public void PinEntryHandsThePinToTheSlaveOfTheReaderItNames()
        {
            StartWithReader();

            // Raises PinEntered for the listed reader: the PIN reaches the slave through
            // StartAuthentication and the form is hidden.
            pinForm.EnterPin("Reader A", "1234");
            Assert.Equal("1234", slave.Pin);
            Assert.Contains("Hide", pinForm.Calls);

            // Reader B is not listed, so the PIN is not passed on, the slave keeps 1234 and the
            // form shows the generic error.
            pinForm.EnterPin("Reader B", "9999");
            Assert.Equal("1234", slave.Pin);
            Assert.Contains("Error:" + UserInterfaceStrings.SmartCardGenericProblem, pinForm.Calls);
        }

        [Fact]
        public void TrayLogoffAndDestroyTicketReturnToLoggedOffAndClearTheTicket()
        {
            StartWithReader();

            LogOnWithTicket();
            tray.Raise("LogOff");
            Assert.Equal(StateManagerState.LoggedOff, stateManager.CurrentState);
            Assert.Null(ticketManager.Ticket);
            // The slave was logged off once, the tray's log-off item was hidden and the icon shows
            // NotConnected.
            Assert.Equal(1, slave.LogOffs);
            Assert.False(tray.LogOffShown);
            Assert.Equal(SystemTrayIcon.NotConnected, tray.Icon);

            LogOnWithTicket();
            // DestroyTicket raises Logoff, which the manager handles like the tray log-off.
            // LogOffs reads 2 because the counter carries over from the first round.
            Assert.Equal(ResultCode.Success, ticketManager.DestroyTicket(3).ResultCode);
            Assert.Equal(StateManagerState.LoggedOff, stateManager.CurrentState);
            Assert.Null(ticketManager.Ticket);
            Assert.Equal(2, slave.LogOffs);
            Assert.Contains("CardRemoved", pinForm.Calls);
        }

        [Fact]
        public void StatusWindowShowsNotLoggedInRowsWhenLoggedOff()
        {
            // No reader folder exists here, so the manager stays LoggedOff.
            stateManager.Start();

            // Any name other than "LogOff" raises the Status event, which opens the status window.
            tray.Raise("Status");

            var form = Application.OpenForms.OfType<StatusForm>().Single();
            Assert.True(form.Visible);
            // Maps each row's label to its second column. ToDictionary would throw if two rows
            // shared a label.
            var rows = form.Controls.OfType<ListView>().Single().Items.Cast<ListViewItem>()
                .ToDictionary(item => item.Text, item => item.SubItems[1].Text);
            Assert.Equal("LoggedOff", rows[UserInterfaceStrings.StatusFormStatus]);
            foreach (var key in new[] { UserInterfaceStrings.StatusFormUserName, UserInterfaceStrings.StatusFormOrganisation, UserInterfaceStrings.StatusFormRole, UserInterfaceStrings.StatusFormLogonTime, UserInterfaceStrings.StatusFormExpiryTime })
                Assert.Equal(UserInterfaceStrings.StatusFormNotLoggedIn, rows[key]);
            // Eight rows in all; the status row and five detail rows are checked above.
            Assert.Equal(8, rows.Count);
        }
    }

    public class IdleLogoffTests
    {
        /// <summary>
        /// The Xvfb display under tests/run gets no input, so its idle time grows by itself.
        /// </summary>
        [Fact]
        public void EveryLogonIsLoggedOffAfterAnIdleSpellNotOnlyTheFirst()
        {
            Logger.Initialise();
            // One-second idle settings make the manager log off quickly on the idle display.
            ConfigReader.Set(ConfigurationKeys.IdleWaitPeriodInSeconds, "1");
            ConfigReader.Set(ConfigurationKeys.IdleSleepIntervalInSeconds, "1");
            var ticketManager = new TicketManager();
            var stateManager = new StateManager(new RecordingPinForm(), new SelectRoleForm(), new RecordingTray(), new ProgressForm(), new SmartCardExpiry(), new NamedPipeServer(ticketManager), ticketManager, null);
            // The values are removed right after the manager is built and before Start, so they do
            // not reach other tests; the loop below still expects one-second idle timing.
            using (var user = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(DefaultSettings.AgentUserKey, true))
                foreach (var key in new[] { ConfigurationKeys.IdleWaitPeriodInSeconds, ConfigurationKeys.IdleSleepIntervalInSeconds })
                    user.DeleteValue(key.ToString());
            try
            {
                stateManager.Start();
                // With no slave injected, the manager's own factory builds a real slave for a
                // named reader without any reader folder.
                var slave = (StateManagerCardSlave)stateManager.CardSlaveFactory(new SmartCardReader("Reader A"));
                for (int logon = 0; logon < 2; logon++)
                {
                    // Calling the slave's logged-in handler directly performs a logon. The second
                    // pass checks that idle logoff fires again after a later logon.
                    slave.ehLoggedIn(slave, new LoggedInEventArgs(null, null, "Test User", "uid", false, null));
                    StateManagerTests.WaitFor(() => stateManager.CurrentState == StateManagerState.LoggedOff);
                }
            }
            finally
            {
                // Disposing in finally stops the manager even if WaitFor fails on a timeout.
                stateManager.Dispose();
            }
        }
    }

    public class CachedCredentialsTests
    {
        // Two self-signed certificates whose key usage is NonRepudiation alone, as the default
        // certificate filter asks.
        static readonly X509Certificate2 CardA = new X509Certificate2(Convert.FromBase64String("MIIBiTCCAS+gAwIBAgIUGKlrx6Vqo8JxjjQR3SPRRz0+GGIwCgYIKoZIzj0EAwIwETEPMA0GA1UEAwwGQ2FyZCBBMCAXDTI2MTIxNTEyMDYxMFoYDzIxMjYxMTIxMTIwNjEwWjARMQ8wDQYDVQQDDAZDYXJkIEEwWTATBgcqhkjOPQIBBggqhkjOPQMBBwNCAAT3wv2DxXOdTo0pytq6Ygg/Vwo4Q7NXnAqBksMJGD3v009D/VcUNTQHKPxABHWu0klFHbQ9gXzu6BgSjc82xyKXo2MwYTAdBgNVHQ4EFgQUzfp2QrixXha8caFLxIuzEIUf4bAwHwYDVR0jBBgwFoAUzfp2QrixXha8caFLxIuzEIUf4bAwDwYDVR0TAQH/BAUwAwEB/zAOBgNVHQ8BAf8EBAMCBkAwCgYIKoZIzj0EAwIDSAAwRQIhALDi/HY55AHPceWVLy3uoI2DPkeRwyjfg1hM3WMa/jXtAiBDLcwKOQqlwjmjWk8FN5PSEkxIj5NUo/om2Mbiq1qACA=="));
        static readonly X509Certificate2 CardB = new X509Certificate2(Convert.FromBase64String("MIIBiTCCAS+gAwIBAgIUZr1RxMtr/2sH159X6R51iauYpi8wCgYIKoZIzj0EAwIwETEPMA0GA1UEAwwGQ2FyZCBCMCAXDTI2MTIxNTEyMDYxMFoYDzIxMjYxMTIxMTIwNjEwWjARMQ8wDQYDVQQDDAZDYXJkIEIwWTATBgcqhkjOPQIBBggqhkjOPQMBBwNCAATeAMav7mS8vzghMsDDCh8vkKaj+5k2cKu0/VL+E8al9s9RwmzBzAVG0+GDuJaUWuT5lf3O7li0hVTxJg7c7Oxfo2MwYTAdBgNVHQ4EFgQUv8+Y7Zzpmu0yWEZmKWhaqPp95ewwHwYDVR0jBBgwFoAUv8+Y7Zzpmu0yWEZmKWhaqPp95ewwDwYDVR0TAQH/BAUwAwEB/zAOBgNVHQ8BAf8EBAMCBkAwCgYIKoZIzj0EAwIDSAAwRQIgAgcq5B61AUG2B1ygo4H9Ej/LEwGJiMizGfCF6l0RIpICIQCOGK2oB6xuyTQjGRJ87Bp6amPEMWtStcrGuhJk/j8hsA=="));

        static SmartCard Card(params X509Certificate2[] certificates)
        {
            // With no arguments this gives a card with an empty certificate collection.
            return new SmartCard(new X509Certificate2Collection(certificates));
        }

        [Fact]
        public void SameAsCachedOnlyWhenEveryInsertedCertificateIsCached()
        {
            // With A and B cached, an inserted card holding only A, or A and B in the other order,
            // counts as the same.
            using (var cached = new CachedCredentials(Card(CardA, CardB)))
            {
                Assert.True(cached.IsSameAsCached(new RecordingSlave { SmartCard = Card(CardA) }));
                Assert.True(cached.IsSameAsCached(new RecordingSlave { SmartCard = Card(CardB, CardA) }));
            }
            using (var cached = new CachedCredentials(Card(CardA)))
            {
                // With only A cached, a card with an extra certificate, a different one or none at
                // all does not count as the same.
                Assert.False(cached.IsSameAsCached(new RecordingSlave { SmartCard = Card(CardA, CardB) }));
                Assert.False(cached.IsSameAsCached(new RecordingSlave { SmartCard = Card(CardB) }));
                Assert.False(cached.IsSameAsCached(new RecordingSlave { SmartCard = Card() }));
            }
        }
    }

    /// <summary>
    /// Records each UI call as text in a concurrent queue, because the manager may call the form
    /// from other threads while the test reads Calls.
    /// </summary>
    class RecordingPinForm : IPinForm
    {
        public readonly ConcurrentQueue<string> Calls = new ConcurrentQueue<string>();
        public event EventHandler<PinEnteredEventArgs> PinEntered;
        public event EventHandler Cancelled;

        public void EnterPin(string readerName, string pin)
        {
            // Raises PinEntered synchronously, so the manager's handler has run by the time
            // EnterPin returns.
            PinEntered(this, new PinEnteredEventArgs { ReaderName = readerName, Pin = pin });
        }

        public IntPtr Handle { get { return IntPtr.Zero; } }
        /// <summary>
        /// A zero handle with IsHandleCreated true lets the form pass as created without any
        /// window.
        /// </summary>
        public bool IsHandleCreated { get { return true; } }
        public void Show() { Calls.Enqueue("Show"); }
        public void Hide() { Calls.Enqueue("Hide"); }
        public void Close() { Calls.Enqueue("Close"); }
        public DialogResult ShowDialog() { return DialogResult.None; }
        /// <summary>
        /// Runs the delegate at once on the calling thread instead of marshalling it to a UI
        /// thread.
        /// </summary>
        public object Invoke(Delegate method) { return method.DynamicInvoke(); }
        public void Dispose() { }
        public void CardRequested() { Calls.Enqueue("CardRequested"); }
        public void CardInserted() { Calls.Enqueue("CardInserted"); }
        public void CardRemoved() { Calls.Enqueue("CardRemoved"); }
        public void AddCardSubject(string cardSubjectDN, string readerName) { }
        public void RemoveCardSubject(string name) { }
        public void ShowWithError(string errorMessage) { Calls.Enqueue("Error:" + errorMessage); }
    }

    class RecordingTray : INotificationArea
    {
        public event EventHandler CacheCredentials;
        public event EventHandler LogOff;
        public event EventHandler Click;
        public event EventHandler ApplicationExiting;
        public event EventHandler Status;
        /// <summary>
        /// Holds the last icon set. LogOffShown starts true so a hide call can be seen.
        /// </summary>
        public SystemTrayIcon Icon;
        public bool LogOffShown = true;

        public void Raise(string menuItem)
        {
            (menuItem == "LogOff" ? LogOff : Status)(this, EventArgs.Empty);
        }

        public void NotifyUser(ToolTipIcon icon, string title, string description) { }
        public void SetIconState(SystemTrayIcon systemTrayIcon) { Icon = systemTrayIcon; }
        public void ShowLogOffMenuItem() { LogOffShown = true; }
        public void HideLogOffMenuItem() { LogOffShown = false; }
        public void Dispose() { }
    }

    /// <summary>
    /// StartAuthentication only records the PIN, and LogOff counts calls and marks the card logged
    /// out. The other members return fixed values.
    /// </summary>
    class RecordingSlave : IStateManagerCardSlave
    {
        public string ReaderName { get; set; }
        public bool IsLoggedIn { get; set; }
        public SmartCard SmartCard { get; set; }
        public SmartCardSigning SigningContext { get { return null; } }
        public int CertsCount { get { return 0; } }
        public string CardSubject { get { return null; } }
        public string Pin;
        public int LogOffs;

        public void StartAuthentication(PinEnteredEventArgs pinArgs) { Pin = pinArgs.Pin; }
        public void CancelAuthentication() { }
        public void LogOff() { LogOffs++; IsLoggedIn = false; }
    }
}
