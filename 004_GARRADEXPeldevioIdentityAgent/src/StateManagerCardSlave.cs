/*
 * Tracks one smart card reader and the login bound to the card in it. On insertion it builds a
 * signing context from the card's certificates, creates an authentication worker and prepares a
 * poll timer. A successful login records the certificate subject and starts the timer when the
 * removal check is configured on. Each timer tick checks that the card still matches that subject,
 * and raises a software-detected removal if it does not. LogOff tells the Spine client, clears the
 * login state and stops polling. CreateSigningContext must succeed before StartAuthentication,
 * because that is where Authenticator is set.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Timers;
using System.Windows.Forms;
using GARRADEX.PeldevioCrossCutter;
using static GARRADEX.PeldevioCrossCutter.Logging;
using GARRADEX.SmartCardandCrypto;
using static GARRADEX.SmartCardandCrypto.SmartCardReader;
using GARRADEX.SpineClient;
using Timer = System.Timers.Timer;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class StateManagerCardSlave : IStateManagerCardSlave, IDisposable
    {
        protected internal StateManager StateManager { get; set; }
        /// <summary>
        /// The client used for SetRole and LogOff calls to Spine.
        /// </summary>
        internal IAuthN spineClient = new GASClient();
        public string ReaderName { get { return CardReader.ReaderName; } set { CardReader.ReaderName = value; } }
        /// <summary>
        /// Strips CR, LF, tab and NUL from both ends of the reader name for log messages.
        /// </summary>
        internal string CleanReaderName { get { return ReaderName.Trim("\r\n\t\0" .ToCharArray()); } }
        /// <summary>
        /// Replaced by the configured value in the constructor. It decides whether polling starts
        /// after login.
        /// </summary>
        private bool isCardRemovalCheckEnabled = true;
        public ISmartCardReader CardReader { get; set; }
        private SmartCardSigning signingContext;
        /// <summary>
        /// Kept so that the Elapsed handler is attached only once, however often
        /// CreateSigningContext runs.
        /// </summary>
        private ElapsedEventHandler cardPollTimerHandler;
        /// <summary>
        /// Read once when the object is built, and converted from seconds to milliseconds, e.g. 30
        /// becomes 30000.
        /// </summary>
        private int cardPollDefaultInterval = ConfigReader.GetInt32(ConfigurationKeys.CardRemovalCheckTimeOutInSeconds) * 1000;
        public SmartCardSigning SigningContext { get { return signingContext; } }
        /// <summary>
        /// Null when no card is loaded. Otherwise it is the subject of the first certificate, and
        /// First throws if the card has none.
        /// </summary>
        public string CardSubject { get { string ret = null; if (SmartCard != null) { ret = certs.First().Subject; } return ret; } }
        /// <summary>
        /// Requires SmartCard to be set, since it is dereferenced directly.
        /// </summary>
        public IEnumerable<string> AllThumbprints { get { return SmartCard.Thumbprints; } }
        public IEnumerable<System.Security.Cryptography.X509Certificates.X509Certificate2> certs { get { if (SmartCard != null) { return SmartCard.Certificates; } else { return null; } } }
        public SmartCard SmartCard { get; protected set; }
        public bool IsLoggedIn { get; set; }
        /// <summary>
        /// Replaced with a new worker on each successful CreateSigningContext.
        /// </summary>
        public AuthenticationBackgroundWorker Authenticator { get; protected set; }
        /// <summary>
        /// Set on login and cleared on LogOff. Each poll passes it to CheckCert.
        /// </summary>
        private string authenticatedCertSubject;

        public StateManagerCardSlave(StateManager stateManager, ISmartCardReader cardReader)
        {
            StateManager = stateManager;
            CardReader = cardReader;
            // Reader events can arrive on reader threads, which is why the notifications go
            // through NotifyUser's thread marshalling.
            cardReader.CardRemoved += cardReader_CardRemoved;
            cardReader.CardInserted += cardReader_CardInserted;
            isCardRemovalCheckEnabled = ConfigReader.GetBool(ConfigurationKeys.CardRemovalCheck);
        }

#region Signing Context
        /// <summary>
        /// Fetches a fresh context for the reader. If a login is active and the new context is not
        /// Equal to the old one, it forces a log off first. The old context is always disposed and
        /// replaced. On success it creates a new Authenticator, resets the timer interval and wraps
        /// the certificates in a new SmartCard. The timer itself is enabled only later, by
        /// AuthenticatorLoggedIn.
        /// </summary>
        public bool CreateSigningContext()
        {
            StaticLog.Log(MessageType.Information, "{0}: Creating signing context...",ReaderName);

            var ctx = GetCardSigner();

            StaticLog.Log(MessageType.Information, "{0}: Existing signing context '{1}', comparing new...", ReaderName, GetSigningID(ctx));
            // All four conditions must hold: a new context, a login, an existing context, and the
            // two not being Equal. A first insertion or a same-card reinsertion skips the forced
            // log off.
            if (ctx != null && IsLoggedIn && !ReferenceEquals(ctx, null) && !ReferenceEquals(signingContext, null)
                && !signingContext.Equals(ctx)
               )
            {
                //Impose a log off
                StaticLog.Log(MessageType.Information, "{0}: Different card, logging off existing identity '{1}'...", ReaderName, GetSigningID(signingContext));
                StateManager.LogOff(true, true);
                signingContext.Dispose();
                signingContext = null;
            }
            // Runs even for the same card, because the old object is replaced by the newly fetched
            // one.
            if (!ReferenceEquals(signingContext, null))
            {
                signingContext.Dispose();
            }

            signingContext = ctx;

            if (signingContext != null)
            {
                StaticLog.Log(MessageType.Information, "{0}: Signing context OK", ReaderName);

                Authenticator = new AuthenticationBackgroundWorker(this);
                Authenticator.LoggedInHandler = AuthenticatorLoggedIn;
                cardPollTimer.Interval = cardPollDefaultInterval;

                StaticLog.Log(MessageType.Information, "{0}: Setting card check timer to {1}ms interval...", ReaderName, cardPollTimer.Interval);

                if (cardPollTimerHandler == null)
                {
                    cardPollTimerHandler = timer_Elapsed;
                    cardPollTimer.Elapsed += cardPollTimerHandler;
                }
                // AutoReset keeps the timer firing every interval rather than once.
                cardPollTimer.AutoReset = true;
                SmartCard = new SmartCard(signingContext.CertificateStore.Certificates);
            }

            var result = (signingContext != null);
            StaticLog.Log(MessageType.Information, "{0}: CreateSigningContext = {1}", ReaderName, result);
            return result;
        }

        /// <summary>
        /// Used only in log messages. It gives an empty string when there are no certificates, and
        /// otherwise the distinguished name of the first one.
        /// </summary>
        private static string GetSigningID(SmartCardSigning signing)
        {
            var ret = string.Empty;
            if (signing != null && signing.CertificateStore != null && signing.CertificateStore.Certificates != null && signing.CertificateStore.Certificates.Count >= 1)
            {
                ret = signing.CertificateStore.Certificates[0].SubjectName.Name;
            }
            return ret;
        }

        internal SmartCardSigning GetCardSigner()
        {
            // Looks up the signer by the reader's DisplayName, not by ReaderName.
            return SmartCardSigning.GetSmartCardSigner(CardReader.DisplayName);
        }
#endregion

#region Events
        public int CertsCount 
        {
            get 
            {
                if (this.certs != null)
                    return this.certs.Count(); 
                else return 0;
            }
        }

        public event EventHandler<CardRemoveEventArgs> ehCardRemoved;
        public event EventHandler<CardRemoveEventArgs> ehCardInserted;
        /// <summary>
        /// A public delegate field rather than an event, invoked by AuthenticatorLoggedIn.
        /// </summary>
        public EventHandler<LoggedInEventArgs> ehLoggedIn;

        private void cardReader_CardRemoved(object sender, SmartCardReaderEventArgs e)
        {
            RaiseCardRemovedEvent(CardRemoveEventArgs.RemovalTypeEnum.HardwareDetected);
        }

        /// <summary>
        /// The user is told about the insertion before the context is built. The failure balloon is
        /// suppressed if someone is already logged on.
        /// </summary>
        private void cardReader_CardInserted(object sender, SmartCardReaderEventArgs e)
        {
            StateManager.notificationArea.NotifyUser(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, UserInterfaceStrings.SmartCardInserted);

            if (CreateSigningContext())
            {
                //Raise some kind of event to say so
                CardRemoveEventArgs cea = new CardRemoveEventArgs(CardReader,
                    CardRemoveEventArgs.RemovalTypeEnum.HardwareDetected);
                if (ehCardInserted != null)
                    ehCardInserted(this, cea);
            }
            else
            {
                StaticLog.Log(MessageType.Error, "CardSlave: Failed to create signing context on reader {0}.", CleanReaderName);
                if (!StateManager.CurrentState.Equals(StateManagerState.LoggedOn))
                    StateManager.notificationArea.NotifyUser(ToolTipIcon.Error, UserInterfaceStrings.AppTitle,
                                                 UserInterfaceStrings.SmartCardErrorNoContext);
            }
        }

        /// <summary>
        /// The timer is stopped first so no poll runs while the card is being torn down.
        /// Subscribers run before SmartCard is disposed, so they can still read CardSubject and the
        /// certificates.
        /// </summary>
        private void RaiseCardRemovedEvent(CardRemoveEventArgs.RemovalTypeEnum removalType)
        {
            var cea = new CardRemoveEventArgs(CardReader, removalType);

            StopCardCheckTimer();
            if (ehCardRemoved != null)
                ehCardRemoved(this, cea);

            if (SmartCard != null) //Do after Trigger!!!
            {
                SmartCard.Dispose();
                SmartCard = null;
            }

        }

        /// <summary>
        /// A System.Timers.Timer raises Elapsed on thread-pool threads, so ticks can overlap. The
        /// mutex below serialises them.
        /// </summary>
        private readonly Timer cardPollTimer = new Timer();
        /// <summary>
        /// A named mutex, initially unowned. Because it is named, every instance that opens
        /// "CardCheckTimer" shares it, so only one poll runs at a time across all readers.
        /// </summary>
        private Mutex timerMutex = new Mutex(false, "CardCheckTimer");

        /// <summary>
        /// WaitOne(0) does not wait: if another poll holds the mutex, this tick is skipped. A poll
        /// is made only while the reader reports CardInserted. A CheckCert result of -1 raises a
        /// removal, 1 suspends checking, and any other value does nothing. The temporary context is
        /// disposed each time.
        /// </summary>
        private void timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            if (timerMutex.WaitOne(0))
            {
                if (cardPollTimer.Interval != cardPollDefaultInterval)
                {
                    // Setting Interval restarts the countdown. After a 900000 ms suspension, this
                    // returns the timer to the default, e.g. 30000 ms.
                    cardPollTimer.Interval = cardPollDefaultInterval; //Restore interval, if previous change (suspended).
                }

                StaticLog.Log(MessageType.Verbose, "CardSlave: polling for card on reader {0}", ReaderName);
                //Test here that we still have a valid signing context; otherwise issue a hardware removed event.
                //This can happen if the readers Smartcard is changed, with no removal event from the reader.

                if (CardReader.CurrentState == EventType.CardInserted)
                {
                    var ctxt = GetCardSigner();
                    if (ctxt == null)
                    {
                        StaticLog.Log(MessageType.Verbose, "CardSlave: Context is null on reader {0}",ReaderName);
                        RaiseCardRemovedEvent(CardRemoveEventArgs.RemovalTypeEnum.SoftwareDetected);
                    }
                    else
                    {
                        int checkResult = signingContext.CheckCert(ctxt, authenticatedCertSubject);
                        if (checkResult.Equals(-1))
                        {
                            StaticLog.Log(MessageType.Verbose, "CardSlave: Context is different on reader {0}",ReaderName);
                            RaiseCardRemovedEvent(CardRemoveEventArgs.RemovalTypeEnum.SoftwareDetected);
                        }
                        else if (checkResult.Equals(1))
                        {
                            StaticLog.Log(MessageType.Verbose, "CardSlave: Card update detected on reader {0}", ReaderName);

                            SuspendCardChecker();
                        }
                    }
                    if (ctxt != null)
                        ctxt.Dispose();
                }
                timerMutex.ReleaseMutex();
            }
        }

        /// <summary>
        /// Stores the login and its certificate subject, and starts polling only when the removal
        /// check is configured on. SigningContext becomes null if the sender is not a
        /// SmartCardSigning.
        /// </summary>
        private void AuthenticatorLoggedIn(object sender, LoggedInEventArgs e)
        {
            IsLoggedIn = true;

            this.authenticatedCertSubject = e.AuthenticatedCertificateSubject;

            cardPollTimer.Enabled = isCardRemovalCheckEnabled;
            e.SigningContext = sender as SmartCardSigning;

            if (ehLoggedIn != null)
                ehLoggedIn(this, e);
        }

        protected void reader_cardRemoved(object reader, SmartCardReaderEventArgs args)
        {

        }
#endregion

        #region IDisposable Support
        public void Dispose()
        {
            Dispose(true);
        }

        /// <summary>
        /// Only the signing context is released here. It is nulled so that a second call does
        /// nothing.
        /// </summary>
        public virtual void Dispose(bool dispose)
        {
            if (signingContext != null)
            {
                signingContext.Dispose();
                signingContext = null;
            }
            GC.SuppressFinalize(this);
        }
        #endregion

        #region Authentication
        /// <summary>
        /// Requires a prior successful CreateSigningContext, which is where Authenticator is
        /// created.
        /// </summary>
        public void StartAuthentication(PinEnteredEventArgs pinArgs)
        {
            Authenticator.StartAuthentication(pinArgs);
        }

        public void CancelAuthentication()
        {
            Authenticator.CancelAuthentication();
            // Polling stops as well, since no login exists to watch.
            StopCardCheckTimer();
        }

        /// <summary>
        /// The timer keeps running: the next tick fires after 15 × 60 × 1000 = 900000 ms and
        /// restores the default interval.
        /// </summary>
        internal void SuspendCardChecker()
        {
            StaticLog.Log(MessageType.Verbose, "CardSlave: Card checker suspended for 15 minutes on reader {0}", ReaderName);

            //Extend timer to 15 min blocking further checking!
            cardPollTimer.Interval = 15*60*1000.0; //15 min window for user to change smartcard.

            //Called from the thread that raises the event for a card change, i.e. background thread
        }

        /// <summary>
        /// A null role skips the Spine call, but the state still becomes LoggedOn and Logoff is
        /// shown. A launch URI is opened only when the response carries one.
        /// </summary>
        internal void SetRole(JobRole role, byte[] ticket, bool trainingMode)
        {
            if (role != null)
            {
                SetRoleResponse setRoleResponse = spineClient.SetRole(ticket, role, trainingMode);

                if (setRoleResponse.HasLaunchUri)
                {
                    StateManager.LaunchURI(setRoleResponse.LaunchUri, ConfigurationKeys.LaunchURIPathDefault);
                }
            }
            StateManager.CurrentState = StateManagerState.LoggedOn;
            StateManager.notificationArea.ShowLogOffMenuItem();
        }

        public void LogOff()
        {
            // Spine is contacted only when a ticket exists. Failures are logged and swallowed, so
            // the local state below is always reset.
            if (StateManager.ticketManager.Ticket != null)
            {
                Logger.LogData(TraceEventType.Information, EventId.CardSlaveLogoff, ReaderName);
                try
                {
                    spineClient.LogOff(StateManager.ticketManager.Ticket.Ticket, StateManager.uid);
                }
                catch (Exception e)
                {
                    StaticLog.Log(MessageType.Error,e,"Failed to log off from Spine");
                }
            }
            IsLoggedIn = false;
            authenticatedCertSubject = null;
            StopCardCheckTimer();
        }
        #endregion

        private void StopCardCheckTimer()
        {
            StaticLog.Log(MessageType.Verbose, "CardSlave: polling timer stopped on reader {0}", ReaderName);

            // Disabling stops further ticks until AuthenticatorLoggedIn enables the timer again.
            cardPollTimer.Enabled = false;
        }
    }
}
