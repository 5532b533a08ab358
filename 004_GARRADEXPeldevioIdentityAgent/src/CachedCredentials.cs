using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Timers;
using System.Windows.Forms;
using Timer = System.Timers.Timer;
using GARRADEX.PeldevioCrossCutter;
using GARRADEX.SmartCardandCrypto;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Keeps the card's certificates and, optionally, its PIN, and runs two prompt cycles. The PIN
    /// cycle accepts the cached PIN. The two-factor cycle accepts only a PIN the card itself takes.
    /// If either response timer elapses, CachedCredentialsExpired is raised.
    /// </summary>
    public class CachedCredentials : IDisposable
    {
        /// <summary>
        /// Set only by the constructor that takes a PIN; stays null otherwise.
        /// </summary>
        private SecureString encryptedPin;

        /// <summary>
        /// Timer to be triggered when we expect a 2f auth response.
        /// </summary>
        private Timer requireTwoFactorResponse;
        private Timer requestTwoFactor;

        /// <summary>
        /// Timer to be triggered when we expect a pin response.
        /// </summary>
        private Timer requirePinEntryResponse;

        /// <summary>
        /// The timer to be triggered when we were to request the user
        /// to enter in the pin.
        /// </summary>
        private Timer requestPinEntry;

        private delegate void voidDelegate();
        /// <summary>
        /// Raised with null event args when either response window runs out.
        /// </summary>
        public EventHandler CachedCredentialsExpired;
        private PinForm pinForm = null;

        /// <summary>
        /// Gets the cached smart card details.
        /// </summary>
        /// <value>
        /// The cached smart card details.
        /// </value>
        public SmartCard CachedSmartCardDetails { get; protected set; }

        public INotificationArea NotificationArea { get; set; }
        public SmartCardSigning SigningContext { get; set; }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        public void Dispose() {
            /* Dispose of the object.
             * The first parameter signals that Dispose was called directly.
             * Passing false would indicate that the destructor is determining the
             * best time to dispose (which could be at a time where disposing
             * other objects in unsafe).
             */
            Dispose(true);
            // Stop the garbage collector from needing to call the destructor.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Determines whether [is same pin as cache] [the specified candidate pin].
        /// </summary>
        /// <param name="candidatePin">The candidate pin.</param>
        /// <returns></returns>
        private bool VerifyPinAgainstCachedCopy(string candidatePin) {
            bool isSame = false;

            // Throws instead of returning false when no PIN was cached or the candidate is empty;
            // callers here do not catch it.
            if (encryptedPin == null || string.IsNullOrEmpty(candidatePin)) {
                throw new ArgumentNullException();
            }

            isSame = ComparePin(candidatePin, encryptedPin);

            return isSame;
        }

        /// <summary>
        /// Verifies the two factor authentication.
        /// </summary>
        /// <param name="candidatePin">The candidate pin.</param>
        /// <returns> True when the smart card is detected and we are able to authenticate with the Pin</returns>
        private bool VerifyTwoFactorAuthentication(string candidatePin) {
            bool result = false;

            // Without a signing context this always returns false, so only the cached PIN can
            // satisfy a prompt.
            if (SigningContext != null)
            {
                //Make the smart card perform key access, if the PIN is wrong it will fail quickly and throw.
                //Otherwise, if another process tries to use the smart card the two factor process will cordon it off so
                //we may have to wait a while.
                try
                {
                    // Any exception counts as a failed check, not only a wrong PIN.
                    SigningContext.SetSmartCardPIN(candidatePin);
                    // The Pin is correct otherwise SetSmartCardPin would have thrown
                    result = true;
                }
                catch { }
            }

            return result;
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">If true, it was called from Dispose,
        /// otherwise it was called by the garbage collector.</param>
        protected virtual void Dispose(bool disposing) {
            // Only the timers are released; the finalizer path (disposing false) releases nothing.
            if (disposing) {
                if (requireTwoFactorResponse != null) {
                    requireTwoFactorResponse.Dispose();
                    requireTwoFactorResponse = null;
                }
                if (requirePinEntryResponse != null) {
                    requirePinEntryResponse.Dispose();
                    requirePinEntryResponse = null;
                }
                if (requestPinEntry != null) {
                    requestPinEntry.Dispose();
                    requestPinEntry = null;
                }
                if (requestTwoFactor != null) {
                    requestTwoFactor.Dispose();
                    requestTwoFactor = null;
                }
            }
        }

        /// <summary>
        /// Removes the cache.
        /// </summary>
        public void RemoveCache() {
            // Only hides the prompt; timers, the cached PIN and certificates are untouched.
            HidePinForm();
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~CachedCredentials() {
            // Finalizer calls Dispose(false).
            Dispose(false);
        }

        /// <summary>
        /// Determines whether the certificates of the given <see cref="IStateManagerCardSlave"/>
        /// are same as those cached within this instance.
        /// </summary>
        /// <param name="slave"></param>
        /// <returns></returns>
        public bool IsSameAsCached(IStateManagerCardSlave slave)
        {
            // False when the inserted card has no certificates. True only when every inserted
            // thumbprint is among the cached ones; cached extras are allowed. Cached {A,B} with
            // inserted {A} gives true; inserted {A,C} gives false.
            bool containsCert = slave.SmartCard.Certificates.Count() > 0;
            foreach (var insertedCert in slave.SmartCard.Certificates)
            {
                bool containsMatch =
                    CachedSmartCardDetails.Certificates.FirstOrDefault(c => c.Thumbprint == insertedCert.Thumbprint) != null;

                if (!containsMatch)
                {
                    containsCert = false;
                    break;
                }
            }
            return containsCert;
        }

        /// <summary>
        /// No PIN is cached here, so a PIN the card rejects at the software prompt reaches
        /// VerifyPinAgainstCachedCopy with nothing to compare.
        /// </summary>
        public CachedCredentials(SmartCard smartCard)
            : this()
        {
            CachedSmartCardDetails = smartCard;
        }

        /// <summary>
        /// pin must not be null, since EncryptString calls ToCharArray on it.
        /// </summary>
        public CachedCredentials(SmartCard smartCard, string pin)
            : this() {
            CachedSmartCardDetails = smartCard;

            // convert the given smart card pin into a secure string
            encryptedPin = EncryptString(pin);

        }

        /// <summary>
        /// Encrypts the string.
        /// </summary>
        /// <param name="plain">The plain.</param>
        /// <returns></returns>
        private static SecureString EncryptString(string plain) {
            SecureString encrypted = new SecureString();
            foreach (char c in plain.ToCharArray()) {
                encrypted.AppendChar(c);
            }

            return encrypted;
        }

        /// <summary>
        /// Compares the pin.
        /// </summary>
        /// <param name="pin">The pin.</param>
        /// <param name="encryptedString">The encrypted string.</param>
        /// <returns></returns>
        private static bool ComparePin(string pin, SecureString encryptedString)
        {
            if (encryptedString != null && !String.IsNullOrEmpty(pin))
            {
                // The BSTR has to be copied to a managed string before ZeroFreeBSTR clears and
                // frees it. The managed copy is not cleared.
                IntPtr ptrSecure = Marshal.SecureStringToBSTR(encryptedString);
                string stringPin = Marshal.PtrToStringBSTR(ptrSecure);
                Marshal.ZeroFreeBSTR(ptrSecure);
                // Ordinal, case-sensitive comparison.
                return stringPin.Equals(pin);
            }
            return false;
        }

        /// <summary>
        /// Gets the interval.
        /// </summary>
        /// <param name="hours">The hours.</param>
        /// <param name="minutes">The minutes.</param>
        /// <param name="seconds">The seconds.</param>
        /// <returns></returns>
        private static double GetInterval(double hours = 0, double minutes = 0, double seconds = 0) {
            // Converts to milliseconds for Timer.Interval. GetInterval(1, 30, 15) =
            // ((1*60+30)*60+15)*1000 = 5,415,000.
            double result = hours;
            result *= 60;
            result += minutes;
            result *= 60;
            result += seconds;
            result *= 1000;
            return result;
        }

        /// <summary>
        /// Starts true, so IdleStateChange does nothing until the card is reported absent.
        /// </summary>
        private bool cardPresent = true;

        /// <summary>
        /// Initializes a new instance of the <see cref="CachedCredentials"/> class.
        /// </summary>
        protected CachedCredentials() {
            // System.Timers.Timer raises Elapsed on a thread-pool thread and, with AutoReset left
            // true, repeats until stopped. Handlers therefore marshal UI work to the form's
            // thread.
            requireTwoFactorResponse = new Timer();
            requirePinEntryResponse = new Timer();
            requestPinEntry = new Timer();
            requestTwoFactor = new Timer();

            requestTwoFactor.Elapsed +=
                new ElapsedEventHandler(RequestTwoFactorElapsed);

            // Config is read once, here; a changed value needs a new instance. Timer.Interval
            // throws ArgumentException for zero or less.
            requestTwoFactor.Interval = GetInterval(0, ConfigReader.GetInt32(ConfigurationKeys.PersistenceRepresentTwofactorIntervalInMinutes), 0);
            // The two-factor cycle runs from construction; the PIN cycle waits for StartTimers.
            requestTwoFactor.Start();

            requireTwoFactorResponse.Elapsed +=
                new ElapsedEventHandler(RequireTwoFactorResponseElapsed);

            // Response windows are only started by the request handlers, never by StartTimers.
            requireTwoFactorResponse.Interval =
                GetInterval(0, 0, ConfigReader.GetInt32(ConfigurationKeys.TimeToShowTwofactorReauthenticationInSeconds));


            requirePinEntryResponse.Elapsed +=
                new ElapsedEventHandler(RequirePinEntryResponseElapsed);

            requirePinEntryResponse.Interval =
                GetInterval(0, 0, ConfigReader.GetInt32(ConfigurationKeys.TimeToShowReauthenticationInSeconds));

            requestPinEntry.Elapsed += new ElapsedEventHandler(RequestPinEntryElapsed);
            requestPinEntry.Interval = GetInterval(0, ConfigReader.GetInt32(ConfigurationKeys.PersistenceRepresentIntervalInMinutes), 0);
        }

        /// <summary>
        /// Starts the timers.
        /// </summary>
        public void StartTimers() {
            // Only the request timers; a response window already running is left alone.
            Logger.LogData(TraceEventType.Information, EventId.DebugGeneral, "Starting cache mode authentication timers");
            requestPinEntry.Start();
            requestTwoFactor.Start();
        }

        /// <summary>
        /// Stops the timers.
        /// </summary>
        public void StopTimers() {
            Logger.LogData(TraceEventType.Information, EventId.DebugGeneral, "Stopping cache mode authentication timers");
            requestPinEntry.Stop();
            requestTwoFactor.Stop();
        }

        /// <summary>
        /// Restarts the timers.
        /// </summary>
        public void RestartTimers() {
            // Stop first, because Start on an already enabled timer does not reset its countdown.
            StopTimers();
            StartTimers();
        }

        /// <summary>
        /// Shows the pin form.
        /// </summary>
        /// <param name="message">The message.</param>
        protected void ShowPinForm(EventHandler<PinEnteredEventArgs> pinForm_PinEnteredHard, string message = "") {
            // One form is reused while open; HidePinForm drops it so the next prompt builds a
            // fresh one.
            if (pinForm == null) {
                pinForm = new PinForm();
            }
            // The handler is added on every call, even when the form is already shown. The form
            // can then carry both handlers, which the success paths remove.
            pinForm.PinEntered += pinForm_PinEnteredHard;

            // When already visible, the new message is not shown and the dialog is not reopened.
            if (!pinForm.Visible) {
                pinForm.ShowMessage(message);
                ShowPinformDialog();
            }
        }

        private void ShowPinformDialog()
        {
            if (pinForm.InvokeRequired)
            {
                // BeginInvoke returns at once. ShowDialog otherwise blocks this thread until the
                // form closes.
                pinForm.BeginInvoke(new voidDelegate(ShowPinformDialog));
            }
            else
            {
                pinForm.ShowDialog();
            }
        }

        /// <summary>
        /// Requests the two factor elapsed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Timers.ElapsedEventArgs"/> instance containing the event data.</param>
        private void RequestTwoFactorElapsed(object sender, ElapsedEventArgs e) {
            DisplayNotification(ToolTipIcon.Info, UserInterfaceStrings.CachingTitle, UserInterfaceStrings.CachingTwofactorEntryRequested);
            // The PIN cycle is paused so only the two-factor prompt is pending.
            requestPinEntry.Stop();
            requirePinEntryResponse.Stop();
            requireTwoFactorResponse.Start();
            ShowPinForm(PinEnteredRequiredHardwareAuthentication, UserInterfaceStrings.PinFormRequiredTwoFactor);
        }

        /// <summary>
        /// Requires the two factor response elapsed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Timers.ElapsedEventArgs"/> instance containing the event data.</param>
        private void RequireTwoFactorResponseElapsed(object sender, ElapsedEventArgs e) {
            // Both request timers are stopped so no new prompt appears after expiry.
            requestPinEntry.Stop();
            requestTwoFactor.Stop();
            DisplayNotification(ToolTipIcon.Error, UserInterfaceStrings.CachingTitle, UserInterfaceStrings.CachingTwofactorEntryTimeExpired);
            HidePinForm();
            if (CachedCredentialsExpired != null) {
                CachedCredentialsExpired(this, null);
            }
        }

        /// <summary>
        /// Pins the entered required software authentication.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="PinEnteredEventArgs"/> instance containing the event data.</param>
        private void PinEnteredRequiredSoftwareAuthentication(object sender, PinEnteredEventArgs e) {

            // A PIN the card accepts also clears any pending two-factor request.
            if (VerifyTwoFactorAuthentication(e.Pin)) {
                requestTwoFactor.Stop();
                requestTwoFactor.Stop();
                requireTwoFactorResponse.Stop();
                requirePinEntryResponse.Stop();
                // Removal by a new delegate works because delegates compare by method and target;
                // one matching subscription is removed.
                pinForm.PinEntered -= new EventHandler<PinEnteredEventArgs>(PinEnteredRequiredHardwareAuthentication);
                pinForm.PinEntered -= new EventHandler<PinEnteredEventArgs>(PinEnteredRequiredSoftwareAuthentication);
                HidePinForm();
            } else {
                // Stop then Start restarts the PIN interval from zero.
                if (VerifyPinAgainstCachedCopy(e.Pin)) {
                    requirePinEntryResponse.Stop();
                    requestPinEntry.Stop();
                    requestPinEntry.Start();
                    requirePinEntryResponse.Stop();
                    pinForm.PinEntered -= new EventHandler<PinEnteredEventArgs>(PinEnteredRequiredSoftwareAuthentication);
                    HidePinForm();
                } else {
                    // The form stays open and the response window keeps running.
                    pinForm.ShowErrorMessage(UserInterfaceStrings.PinFormMaybeRequiredTwoFactorError);
                }
            }
        }

        /// <summary>
        /// Pins the entered required hardware authentication.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="PinEnteredEventArgs"/> instance containing the event data.</param>
        private void PinEnteredRequiredHardwareAuthentication(object sender, PinEnteredEventArgs e) {
            // Only the card's own check counts here; the cached copy is not consulted.
            if (VerifyTwoFactorAuthentication(e.Pin)) {
                requestTwoFactor.Stop();
                requestTwoFactor.Stop();
                requireTwoFactorResponse.Stop();
                requirePinEntryResponse.Stop();
                pinForm.PinEntered -= new EventHandler<PinEnteredEventArgs>(PinEnteredRequiredHardwareAuthentication);
                pinForm.PinEntered -= new EventHandler<PinEnteredEventArgs>(PinEnteredRequiredSoftwareAuthentication);
                HidePinForm();
            } else {
                pinForm.ShowErrorMessage("Wrong Pin?");
            }
        }

        /// <summary>
        /// Hides the pin form.
        /// </summary>
        private void HidePinForm() {
            // Off the form's thread this posts itself there, so Hide and the nulling run on that
            // thread.
            if (pinForm != null) {
                if (pinForm.InvokeRequired)
                {
                    pinForm.BeginInvoke(new voidDelegate(HidePinForm));
                }
                else
                {
                    pinForm.Hide();
                    pinForm = null;
                }
            }
        }

        /// <summary>
        /// Display notification to the user
        /// </summary>
        /// <param name="icon">The tooltip icon</param>
        /// <param name="title">The notify title</param>
        /// <param name="description">The notify description</param>
        private void DisplayNotification(ToolTipIcon icon, string title, string description)
        {
            // Without a notification area, notifications are dropped.
            if (NotificationArea != null)
            {
                NotificationArea.NotifyUser(icon, title, description);
            }
        }

        /// <summary>
        /// Requests the pin entry elapsed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Timers.ElapsedEventArgs"/> instance containing the event data.</param>
        private void RequestPinEntryElapsed(object sender, ElapsedEventArgs e) {
            DisplayNotification(ToolTipIcon.Info, UserInterfaceStrings.CachingTitle, UserInterfaceStrings.CachingPinEntryRequested);
            // Stopped so the prompt is not requested again while it is open; the two-factor cycle
            // keeps running.
            requestPinEntry.Stop();
            requirePinEntryResponse.Start();
            ShowPinForm(PinEnteredRequiredSoftwareAuthentication, String.Empty);
        }

        /// <summary>
        /// Requires the pin entry response elapsed.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="System.Timers.ElapsedEventArgs"/> instance containing the event data.</param>
        private void RequirePinEntryResponseElapsed(object sender, ElapsedEventArgs e) {
            requestPinEntry.Stop();
            requestTwoFactor.Stop();
            DisplayNotification(ToolTipIcon.Error, UserInterfaceStrings.CachingTitle, UserInterfaceStrings.CachingPinEntryTimeExpired);
            HidePinForm();
            if (CachedCredentialsExpired != null) {
                CachedCredentialsExpired(this, null);
            }
        }

        /// <summary>
        /// Acts only while the card is absent: true restarts the request timers, false stops them.
        /// </summary>
        internal void IdleStateChange(bool state)
        {
            if (!CardPresent)
            {
                if (state)
                {
                    RestartTimers();
                }
                else
                {
                    StopTimers();
                }

            }
        }

        public bool CardPresent
        {
            get
            {
                return cardPresent;
            }
            set
            {
                cardPresent = value;

                // Inserting stops the request timers. Setting false starts nothing; timers resume
                // only through StartTimers or IdleStateChange.
                if (cardPresent)
                {
                    Logger.LogData(TraceEventType.Information, EventId.DebugGeneral, "Card is been inserted");
                    StopTimers(); //only remove if inserted
                }
            }
        }
    }

    /// <summary>
    /// Default implementation of IDispose for integrationTesting.
    /// </summary>
    public class IDisposableImplementer : IDisposable
    {
        public IDisposableImplementer()
        {
        }

        public void Dispose()
        {
        }
    }
}
