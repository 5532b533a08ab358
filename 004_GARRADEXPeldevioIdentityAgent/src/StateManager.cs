/*
 * Runs the smart-card logon lifecycle as a state machine held in CurrentState. Reader add and
 * remove events create or drop card slaves, and card, PIN, role and progress form events move the
 * state between LoggedOff, SmartCardRequested, Passcode, SelectRole, LoggedOn and Error. Ticket
 * requests arrive through the ticket manager and pipe server, and the inactivity timer, session
 * timer, cached-credential expiry and tray menu all end in LogOff. LogOff logs off logged-in
 * slaves and resets identity fields in a finally block. Start must run after construction to wire
 * events and start the reader thread; Dispose stops them.
 */
using GARRADEX.PeldevioCrossCutter;
using static GARRADEX.PeldevioCrossCutter.Logging;
using GARRADEX.PeldevioIdentityAgent.UI;
using GARRADEX.PeldevioIdentityAgent.UI.StatusForm;
using GARRADEX.SmartCardandCrypto;
using GARRADEX.SpineClient;
using GARRADEX.TicketAPI;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Management;
using System.Reflection;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Threading;
using System.Windows.Forms;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class StateManager : IStateManager, IDisposable
    {
        /// <summary>
        /// Static, so one expiry form is shared by every StateManager; the injecting constructor
        /// overwrites it for all instances, not only the one being built.
        /// </summary>
        static ISmartCardExpiry smartCardExpiryForm = new SmartCardExpiry();

        public StateManager()
        {
            // Field initializers run before any constructor body, so the ticketManager passed here
            // is the default TicketManager created by its field initializer, not one injected
            // later.
            TicketApi = new NamedPipeServer(ticketManager);
            dialogHook = new SmartCardDialogHook();
            // Each configured dialog title is registered with the hook before StartCapturing, so
            // titles from configuration are all known when capturing begins.
            foreach (var label in ConfigReader.GetStringArray(ConfigurationKeys.SmartCardDialogPromptTitles)) 
                dialogHook.AddWindowLabel(label);
            dialogHook.StartCapturing();
        }

        /// <summary>
        /// Chains to the parameterless constructor, so the default pipe server and dialog hook are
        /// built first and the default forms from the field initializers exist before being
        /// replaced by the injected ones.
        /// </summary>
        public StateManager (IPinForm pinForm, ISelectRoleForm roleForm, INotificationArea notificationArea, IProgressForm progressForm, ISmartCardExpiry smartCardExpiry, ITicketAPI ticketApi, ITicketManager ticketManager, IStateManagerCardSlave stateManagerCardSlave) : this()
        {
            this.pinForm = pinForm;
            this.roleForm = roleForm;             
            this.notificationArea = notificationArea;
            this.progressForm = progressForm;
            StateManager.smartCardExpiryForm = smartCardExpiry;            
            // Replaces the pipe server made by this(); that earlier server keeps the default
            // ticket manager it was given, while the injected ticketManager is the one Start
            // subscribes to.
            TicketApi = ticketApi;
            this.ticketManager = ticketManager;
            // When set, CardSlaveFactory returns this single slave for every reader instead of
            // creating and wiring a new one.
            this.stateManagerCardSlave = stateManagerCardSlave;
        }

        private SmartCardDialogHook dialogHook;
        private CachedCredentials cachedCredentials;

        public StateManagerState CurrentState
        {
            get { return currentState; }
            // Every assignment logs and refreshes the tray icon, even when the new value equals
            // the old one, so repeated sets of LoggedOff still update the notification area.
            set
            {
                currentState = value;
                Logger.LogData(TraceEventType.Information, EventId.StateManagerStateChanged, "Statechangedto " + currentState.ToString());
                NotifyUserofCurrentState();
            }
        }
        internal bool ApplicationInitiated { get; set; }
        /// <summary>
        /// First slave reporting a logon, or null when none is logged in; the list is not locked,
        /// so it reads whatever the reader events have added so far.
        /// </summary>
        public IStateManagerCardSlave LoggedInSlave { get { return slaves.FirstOrDefault(s => s.IsLoggedIn == true); } }

        /// <summary>
        /// Holds one slave per reader-added notification; entries are removed by matching reader
        /// name when that reader is removed.
        /// </summary>
        readonly List<IStateManagerCardSlave> slaves = new List<IStateManagerCardSlave>();

        internal IPinForm pinForm = new PinForm(true);
        internal ISelectRoleForm roleForm = new SelectRoleForm();
        internal IProgressForm progressForm = new ProgressForm();
        internal INotificationArea notificationArea = new NotificationArea();
        bool starting = true;

        internal GARRADEX.TicketAPI.ITicketAPI TicketApi;

        private StatusForm statusForm;

        private static ISmartCardExpiry SmartCardExpiryForm
        {
            get
            {
                // Reading Handle makes the form create its window, so IsHandleCreated is normally
                // true afterwards and the null return is only reached if creation did not produce
                // a handle.
                IntPtr handle = smartCardExpiryForm.Handle; //force the handle to be created

                if (smartCardExpiryForm.IsHandleCreated)
                {
                    return smartCardExpiryForm;
                }

                return null;
            }
        }

        internal StateManagerState currentState;

        internal JobRole selectedRole;
        internal string uid;
        internal string CommonName;
        internal ErrorDetails errorDetails;

        AppTimers inactivityTimer = new AppTimers();
        internal SessionTimer spineSessionTimer = new SessionTimer();

        internal ITicketManager ticketManager = new TicketManager();
        internal DateTime authenticationLogonTime = DateTime.MinValue;
        internal DateTime authenticationExpiryTime = DateTime.MinValue;

        Thread readerManagerWorker;
        IStateManagerCardSlave stateManagerCardSlave;

        /// <summary>
        /// PinUI, SelectRoleUI and ProgressForm return null when the form has no window yet,
        /// letting TearDownUI skip forms that cannot marshal calls onto their thread.
        /// </summary>
        private IPinForm PinUI
        {
            get
            {
                if (pinForm.IsHandleCreated)
                {
                    return pinForm;
                }
                return null;
            }
        }

        private ISelectRoleForm SelectRoleUI 
        { 
            get
            {
                if (roleForm.IsHandleCreated)
                {
                    return roleForm;
                }
                return null;
            }
        }

        private IProgressForm ProgressForm
        {
            get
            {
                if (progressForm.IsHandleCreated)
                {
                    return progressForm;
                }
                return null;
            }
        }

        /// <summary>
        /// Start the state manager
        /// </summary>
        public void Start()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerStarting, "StateManagerStart");

            // Forcing the pin form's window now means later ExecuteOnUi calls from reader and
            // ticket threads find IsHandleCreated true; without it those calls would be logged and
            // dropped.
            IntPtr handle = pinForm.Handle; //ensure underlying window handle is set 

            //subscribe to pin form events
            pinForm.PinEntered += new EventHandler<PinEnteredEventArgs>(PinForm_PinEntered);
            pinForm.Cancelled += PinFormCancelled;
            progressForm.UserPressedCancel += ProgressFormUserPressedCancel;

            // Select Role form events
            roleForm.Cancelled += roleForm_Cancelled;

            notificationArea.CacheCredentials += NotificationArea_CacheCredentials;
            notificationArea.LogOff += NotificationAreaLogOff;
            notificationArea.Click += NotificationArea_Click;
            notificationArea.ApplicationExiting += NotificationArea_ApplicationExiting;
            notificationArea.Status += notificationArea_Status;

            // Set before the reader thread starts, so the first card insertion sees LoggedOff and
            // takes the path that opens the PIN prompt.
            CurrentState = StateManagerState.LoggedOff;
            ThreadStart tStart = new ThreadStart(StartSmartCard);
            // Reader listening runs on its own thread so Start can go on to start the ticket
            // server and timers; its handlers then touch forms only through ExecuteOnUi.
            readerManagerWorker = new Thread(tStart);
            readerManagerWorker.Start();            
            StartTicketAPIServer();

            ticketManager.RequestTicket += OnTicketManagerRequestTicket;
            ticketManager.Logoff += OnLogoff;
            //assume logoff without kill should be treated the same as normal logoff by the client
            ticketManager.LogoffNoKill += ticketManager_LogoffNoKill;

            inactivityTimer.IdlePeriodOver += InactivityTimerIdlePeriodOver;
            inactivityTimer.IdleStateChanged += InactivityTimerIdleStateChanged;            
            inactivityTimer.Start();
            spineSessionTimer.SessionExpired += SpineSessionTimerSpineSessionExpired;
            // The session timer is only initialized here; SlaveLoggedIn restarts the inactivity
            // timer but nothing in this class starts the session timer, and LogOff stops it.
            spineSessionTimer.Initialize();

            starting = false;
        }

        private void roleForm_Cancelled(object sender, EventArgs e)
        {
            // Logoff now as the card has not been validated at this stage.
            this.LogOff(false);
        }

        private void InactivityTimerIdleStateChanged(object sender, IdleStateChangedEventArgs e)
        {
            // Forwards idle changes only while credentials are cached; with no cache the event is
            // ignored.
            if (CachedCredentials != null) CachedCredentials.IdleStateChange(e.NewIdleState);
        }

        public CachedCredentials CachedCredentials
        { 
            get
            {
                return cachedCredentials;
            }

            set
            {
                //Remove existing credentials
                if (cachedCredentials != null) cachedCredentials.Dispose();
                cachedCredentials = value;                 
                                    
                if (cachedCredentials != null)
                {
                    cachedCredentials.CachedCredentialsExpired += CachedCredentialsExpired;
                }
            }
        }  

        private void CachedCredentialsExpired(object sender, EventArgs e)
        {
            // Uses the default arguments, so expiry also closes associated processes and tears
            // down the UI.
            LogOff();
        }

        private void NotificationArea_CacheCredentials(object sender, EventArgs e)
        { 
            CachedCredentials cachedCredentialsTemp = null;
            // Caches the first logged-in slave's card only; if no slave is logged in the property
            // is set to null, which disposes any existing cache.
            foreach (IStateManagerCardSlave slave in slaves)
            {
                if (slave.IsLoggedIn)
                {                 
                    cachedCredentialsTemp = new CachedCredentials(slave.SmartCard);
                    break;
                }                
            }

            this.CachedCredentials = cachedCredentialsTemp;
        }

        private void ticketManager_LogoffNoKill(object sender, EventArgs e)
        {
            //Assumption is that aside from ticket holders being told there is a force logoff m/c - that
            //they shouldnt do anything until they see the message that the login is complete.
            //after force logout is complete the ticket holders should get an exception and have to log and wait for this process before they can continue
            //this should prevent leaving ticket holders in an invalid state.
            this.LogOff(false);
        }

        void SpineSessionTimerSpineSessionExpired(object sender, EventArgs e)
        {
            // The user is told authentication failed before LogOff, whose own notification then
            // reports the logged-out name.
            notificationArea.NotifyUser(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, UserInterfaceStrings.AuthenticationFailed);
            LogOff();
        }

        void notificationArea_Status(object sender, EventArgs e)
        {
            // Built once and reused, so each Status click refreshes the same window rather than
            // opening another.
            if (statusForm == null)
            {
                statusForm = new StatusForm();
            }           

            String errorMessage = null;

            // errorDetails is kept after LogOff resets state, so the last error is still shown
            // while logged off until a card insertion clears it.
            if (errorDetails != null)
            {
                errorMessage = errorDetails.ErrorMessage;
            }

            if (CurrentState == StateManagerState.LoggedOn)
            {
                 // Logged-on view shows identity and times; a null selectedRole shows
                 // NoRolesAssigned for organisation and role, and the "F" format gives the full
                 // long date and time in local time.
                 statusForm.InitialiseDisplay(new Dictionary<string, string>
                                                    {
                                                        { UserInterfaceStrings.StatusFormStatus, CurrentState.ToString() },                                                        
                                                        { UserInterfaceStrings.StatusFormUserName, CommonName },
                                                        { UserInterfaceStrings.StatusFormOrganisation, selectedRole != null ? selectedRole.Organisation : UserInterfaceStrings.NoRolesAssigned},
                                                        { UserInterfaceStrings.StatusFormRole, selectedRole != null ? selectedRole.Position : UserInterfaceStrings.NoRolesAssigned},
                                                        { UserInterfaceStrings.StatusFormLogonTime, authenticationLogonTime.ToLocalTime().ToString("F", Constants.DateFormatProvider)},
                                                        { UserInterfaceStrings.StatusFormExpiryTime, authenticationExpiryTime.ToLocalTime().ToString("F", Constants.DateFormatProvider)},
                                                        { UserInterfaceStrings.StatusForrmLastError, errorMessage},
                                                        {UserInterfaceStrings.StatusFormVersion, GetFileVersion()}
                                                    }
                 );
            }
            else
            {
                 // Any state other than LoggedOn shows the not-logged-in text for every identity
                 // field, while still showing the last error and the file version.
                 statusForm.InitialiseDisplay(new Dictionary<string, string>
                                                    {
                                                        { UserInterfaceStrings.StatusFormStatus, CurrentState.ToString() },
                                                        { UserInterfaceStrings.StatusFormUserName, UserInterfaceStrings.StatusFormNotLoggedIn},
                                                        { UserInterfaceStrings.StatusFormOrganisation, UserInterfaceStrings.StatusFormNotLoggedIn},
                                                        { UserInterfaceStrings.StatusFormRole, UserInterfaceStrings.StatusFormNotLoggedIn},
                                                        { UserInterfaceStrings.StatusFormLogonTime, UserInterfaceStrings.StatusFormNotLoggedIn},
                                                        { UserInterfaceStrings.StatusFormExpiryTime, UserInterfaceStrings.StatusFormNotLoggedIn},
                                                        { UserInterfaceStrings.StatusForrmLastError, errorMessage},
                                                        {UserInterfaceStrings.StatusFormVersion, GetFileVersion()}
                                                    }
                );
            }            
            statusForm.Show();
        }

        private static String GetFileVersion()
        {
            // Reads the file version resource of the running assembly's file, not the assembly
            // version attribute.
            var versionLocation = Assembly.GetExecutingAssembly().Location;
            return FileVersionInfo.GetVersionInfo(versionLocation).FileVersion;
        }

        void InactivityTimerIdlePeriodOver(object sender, EventArgs e)
        {
            //Yes are you there message gone we are logging off
            LogOff();            
        }       

        public void StopTasks()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerStopTasks, "StateManagerStopTasks");
        }

        /// <summary>
        /// Log Off - kills related apps and logs off the spine and hides UI.
        /// </summary>
        /// <param name="IsKillAssociatedProcesses">if true will kill all configured associated apps</param>
        public void LogOff(bool IsKillAssociatedProcesses=true, bool killUI=true)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerLogOff, "StateManagerLogOff");
            
            // An early return makes repeated calls harmless, so the several paths that can fire
            // together (card removal, timer expiry, ticket logoff) perform the logoff once.
            if (currentState == StateManagerState.LoggedOff)
                return;

            spineSessionTimer.Stop();
            try
            {                
                // A missing ticket or uid is only logged; the slave logoff below still runs.
                if (ticketManager.Ticket == null)
                {
                    Logger.LogData(TraceEventType.Verbose, EventId.StateManagerWebLogOffNoTicket, "StateManager.LogOff could not be performed as there is no ticket");
                }
                if (uid == null)
                {
                    Logger.LogData(TraceEventType.Verbose, EventId.StateManagerWebLogOffNoUid, "StateManager.LogOff could not be performed as there is no uid from the SmartCard");
                }
                if (slaves != null)
                {
                    // Processes are killed and a notification shown per logged-in slave, so with
                    // two logged-in slaves both steps run twice.
                    foreach (var slave in slaves)
                    {
                        if (slave != null && slave.IsLoggedIn) 
                        { 
                            slave.LogOff();

                            if (IsKillAssociatedProcesses)
                            {
                                KillAssociatedProcesses();
                            }
                            notificationArea.NotifyUser(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, String.Format("{0} {1}", CommonName, UserInterfaceStrings.LoggedOutLowerCase));
                        }
                    }
                }          
                //clear cached cred.
                if (CachedCredentials != null)
                {
                    // RemoveCache clears the stored credentials, then assigning null also disposes
                    // the instance through the property setter.
                    CachedCredentials.RemoveCache();
                    CachedCredentials = null;
                }
                
                if (killUI)
                {
                    TearDownUI();
                }

                if (statusForm != null && statusForm.Visible)
                {
                    statusForm.Hide();
                }

            }
            catch (Exception ex)
            {
                //should get the message from the server in the detail argument so logging it will show the message from the server
                Logger.LogData(EventId.StateManagerWebLogOffError, "StateManager.LogOff Error occurred when logging off the spine", ex);                                                          
                // SetErrorState sets Error and records the message, but the finally block then
                // sets LoggedOff, so Error is only transient here while errorDetails remains for
                // the status window.
                SetErrorState(ex);
                //cannot throw up exception as the webservice is still connected
                //this at the moment is acceptable as I want all the thread running the webservice callback when it returns from the web service.
            }
            finally
            {
                //tidy up section, lock and set internal variables to default state.
                //internal use only - no locking
                CurrentState = StateManagerState.LoggedOff;
                // Runs even when the slave logoff throws, so identity, ticket and role are always
                // cleared and the next ticket request starts from LoggedOff.
                uid = null;
                CommonName = null;
                                
                ticketManager.Ticket = null;
                selectedRole = null;
                // Hiding the menu item keeps the user from requesting a logoff while nobody is
                // logged on.
                notificationArea.HideLogOffMenuItem();
            }          
        }

        private static void InstallCertificate(byte[] data)
        {
            try
            {
                // With no store location given, X509Store opens the current user's personal store.
                X509Store store = new X509Store(StoreName.My);
                store.Open(OpenFlags.ReadWrite);
                X509Certificate2 cert;
                try
                {
                    cert = new X509Certificate2(data);
                }
                catch (Exception ex)
                {
                    Logger.LogData(TraceEventType.Error, EventId.StateManagerInstallCertificateFailedLoad, "Failedtoload certificate");
                    // Wrapped so the outer catch logs it; no exception leaves this method, so
                    // callers cannot tell a failed install from a successful one.
                    throw new Exception("Certificateappearedto load successfully but also seems to be null.", ex);
                }
                store.Add(cert);
                store.Close();
            }
            catch (Exception e)
            {
                Logger.LogData(TraceEventType.Error, EventId.StateManagerInstallCertificateFailedLoad, e.Message); ;
            }
        }       

        public void Dispose()
        {
            // The reader thread and pipe server are stopped before the forms are disposed, so no
            // late event tries to marshal onto a disposed form.
            readerManagerWorker.Abort();
            TicketApi.StopListening();
            inactivityTimer.Stop();
            spineSessionTimer.Stop();

            uid = null;
            CommonName = null;

            // The status form and the static expiry form are not disposed here.
            if (progressForm != null) progressForm.Dispose();
            if (roleForm != null) roleForm.Dispose();
            if (pinForm != null) pinForm.Dispose();
            if (notificationArea != null) notificationArea.Dispose();
            if (dialogHook != null) dialogHook.Dispose();

            Logger.LogData(TraceEventType.Verbose, EventId.NotificationAreaApplicationExiting, "StateManagernotificationArea_ApplicationExiting");
        }

        void NotifyUserofCurrentState()
        {
            ToolTipIcon toolTipIcon = ToolTipIcon.Info;
            string strMsg;
            // Only LoggedOn, LoggedOff and Error change the tray icon; the other states keep the
            // previous icon. LoggedOn returns early and builds no message.
            switch (currentState)
            {
                case StateManagerState.LoggedOn:
                    notificationArea.SetIconState(SystemTrayIcon.Connected);
                    return;
                case StateManagerState.LoggedOff:
                    strMsg = UserInterfaceStrings.LoggedOutSentenceCase;
                    notificationArea.SetIconState(SystemTrayIcon.NotConnected);
                    
                    break;
                case StateManagerState.SelectRole:
                    strMsg = UserInterfaceStrings.SelectRole;
                    break;
                case StateManagerState.Passcode:
                    strMsg = UserInterfaceStrings.EnterPasscode;
                    break;
                case StateManagerState.Error:
                    toolTipIcon = ToolTipIcon.Error;
                    strMsg = UserInterfaceStrings.Error;
                    notificationArea.SetIconState(SystemTrayIcon.Error);
                    break;
                case StateManagerState.SmartCardRequested:
                    strMsg = UserInterfaceStrings.InsertSmartCard;
                    break;
                default:
                    // Any state without its own message uses the enum member name as text.
                    strMsg = currentState.ToString();
                    break;
            }
            NotifyUserInDebug(toolTipIcon, UserInterfaceStrings.AppTitle, strMsg);            
        }

        /// <summary>
        /// Start Ticket API Server
        /// </summary>
        private void StartTicketAPIServer()
        {
            TicketApi.StartListening();
        }

        void StopTicketAPIServer()
        {
            TicketApi.StopListening();
        }

        /// <summary>
        /// Wait for a Smart Card Event
        /// </summary>
        private void StartSmartCard()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerStartSmartCard, "StateManagerStartSmartCard");
            // Each reader added or removed raises an event that creates or drops a slave; card
            // insert and remove events come from those slaves, not from this ReaderManager.
            ReaderManager readerManager = new ReaderManager();
            readerManager.CardReaderInserted += SmartCard_CardReaderInserted;
            readerManager.CardReaderRemoved += SmartCard_CardReaderRemoved;
            readerManager.Listen();
        }

        /// <summary>
        /// Prompt the party to download an update
        /// </summary>
        /// <param name="validateResponse"></param>
        /// <param name="mustUpdate"></param>
        /// <returns></returns>
        internal bool PromptForUpdate (ValidateResponse validateResponse, bool mustUpdate)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerPromptForUpdate, "StateManagerPromptForUpdate");
            bool hasUserRequestedUpdate = false;
            string errorReason = String.Empty;

            // Used only when the response has neither a post-auth message nor an error code, so
            // the dialog still shows text.
            string message = "An unkown expiry error has occurred.";
            
            // Reset on every call because the form is static and shared; otherwise a General type
            // left from an earlier error would carry over to a plain expiry prompt.
            SmartCardExpiryForm.MessageType = ErrorMessageType.Expiry;
            // PostAuthMessage takes precedence over ErrorCode; when both are set the error code is
            // neither logged nor shown and the type stays Expiry.
            if (!String.IsNullOrEmpty(validateResponse.PostAuthMessage))
            {
                message = validateResponse.PostAuthMessage;
            }
            else if (!String.IsNullOrEmpty(validateResponse.ErrorCode))
            {
                StaticLog.Log(MessageType.Error, "Login Process Failed: ErrorCode={0}, ErrorMessage={1}, ErrorReported={2}", validateResponse.ErrorCode, validateResponse.ErrorMessage, validateResponse.ErrorReporter);
                message =
                    String.Format(
                        String.Format("{0}\r\n\r\nDetails:\r\n{1}: {2}", UserInterfaceStrings.AuthenticationError, validateResponse.ErrorCode, validateResponse.ErrorMessage));
                
                SmartCardExpiryForm.MessageType = ErrorMessageType.General;
            }
           
            // The dialog shows modally on the calling thread; the method returns true only when it
            // closes with Yes, and any other result, including a close, counts as declined.
            SmartCardExpiryForm.MustUpdate = mustUpdate;
            SmartCardExpiryForm.Detail = message;
            DialogResult result = SmartCardExpiryForm.ShowDialog();
            if (result == DialogResult.Yes)
            {
                hasUserRequestedUpdate = true;
            }

           return hasUserRequestedUpdate;
        }

        /// <summary>
        /// Prompt to redirect to the the update application url
        /// </summary>
        /// <param name="validateResponse"></param>
        internal void RedirectToUpdateApplication(ValidateResponse validateResponse)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerRedirectToUpdateApplication, "StateManagerRedirectToUpdateApplication");
            // Each missing input is logged and the method returns without launching anything; uid
            // comes from the last slave logon and is null after LogOff.
            if (validateResponse == null)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.StateManagerRedirectToUpdateApplicationNoValidateResponse, "StateManagerRedirectToUpdateApplicationcould not be performed as there is no validate response");
                return;
            }
            if (validateResponse.SspUrl == null)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.StateManagerRedirectToUpdateApplicationNoSspUrl, "StateManagerRedirectToUpdateApplicationcould not be performed as there is no Ssp Url in the validate response");
                return;
            }
            if (validateResponse.EncryptedSsoTicket == null)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.StateManagerRedirectToUpdateApplicationNoTicket, "StateManagerRedirectToUpdateApplicationcould not be performed as there is no ticket");
                return;
            }
            if (uid == null)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.StateManagerRedirectToUpdateApplicationNoUid, "StateManagerRedirectToUpdateApplicationcould not be performed as there is no uid from the SmartCard");
                return;
            }

            var encoding = Encoding.Default;
            // DPAPI with CurrentUser scope only decrypts data protected by the same Windows user;
            // a failure throws out of this method uncaught.
            var ssoTicket = ProtectedData.Unprotect(validateResponse.EncryptedSsoTicket, null, DataProtectionScope.CurrentUser);
            string ssoTicketString = encoding.GetString(ssoTicket);
            string ssoTicketEscapedString = Uri.EscapeDataString(ssoTicketString);
            string uuidEscapedString = Uri.EscapeDataString(uid);
            // String.Replace swaps every occurrence of each placeholder, so a template using
            // <UUID> twice gets the escaped uid in both places.
            var fullUrl =
                validateResponse.SspUrl.Replace("<SSO_TICKET>",
                                                ssoTicketEscapedString).Replace(
                                                    "<UUID>",
                                                    uuidEscapedString);

            LaunchURI(fullUrl, ConfigurationKeys.LaunchURIPathCertExpiry);
        }

        internal static void LaunchURI(string uri, ConfigurationKeys configType)
        {
            // The configured browser path may hold environment variables such as %ProgramFiles%,
            // which are expanded before the checks below.
            var browserPath = Environment.ExpandEnvironmentVariables(ConfigReader.GetString(configType));
            Process p = new Process();
            // With an empty path, or a path containing a backslash that names no existing file,
            // the URI is opened through the shell's default handler; a bare name like a program
            // name without a backslash is not checked and is run with the URI as argument.
            if (string.IsNullOrEmpty(browserPath) || (browserPath.Contains("\\") && !File.Exists(browserPath)))
            {
                p.StartInfo.FileName = uri;
            }
            else
            {
                p.StartInfo.FileName = browserPath;
                p.StartInfo.Arguments = uri;
            }
            p.StartInfo.UseShellExecute = true;
            p.Start();
        }

        private static void LaunchApps()
        {
            try
            {
                // Lower-cased so "Files" and "FILES" select the same branch; "none" or any value
                // other than files or directory launches nothing.
                var method = ConfigReader.GetString(ConfigurationKeys.LaunchAppsType).ToLower();
                if (!method.Equals("none"))
                {
                    var files = new string[0];
                    var launchTarget = Environment.ExpandEnvironmentVariables(ConfigReader.GetString(ConfigurationKeys.LaunchAppsPath));                   

                    var process = new Process();
                    switch (method)
                    {
                        case "files":
                            // Semicolon list, empty entries dropped, so "a.exe;;b.lnk" yields two
                            // entries.
                            files = launchTarget.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                            break;
                        case "directory":
                            if (Directory.Exists(launchTarget))
                            {
                                // Recurses into every subdirectory; a missing directory leaves the
                                // list empty rather than throwing.
                                files = Directory.GetFiles(launchTarget, "*.*", SearchOption.AllDirectories);
                            }
                            break;                        
                    }

                    foreach (var file in files)
                    {
                        // An entry runs when it is an existing, non-hidden file or begins with
                        // "http" in any case; other entries are skipped silently.
                        if ((File.Exists(file) && (FileAttributes.Hidden != (File.GetAttributes(file) & FileAttributes.Hidden))) || file.StartsWith("http", StringComparison.InvariantCultureIgnoreCase))
                        {
                            try
                            {
                                StaticLog.Log(MessageType.Information,
                                            "StateManager: Launching User Application {0}", file);

                                // One Process object is reused for each entry with a new file
                                // name; a failure is logged and the loop goes on with the next
                                // entry.
                                process.StartInfo.FileName = file;
                                process.StartInfo.UseShellExecute = true;                                
                                process.Start();
                            }
                            catch (Exception ex)
                            {
                                StaticLog.Log(MessageType.Error, ex,
                                            "StateManager: Failed to launch user application {0}", file);                                
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                StaticLog.Log(MessageType.Error, ex,
                            "StateManager: Unknown error launching user applications");                                
            }
        }

        private void NotificationArea_ApplicationExiting(object sender, EventArgs e)
        {
            // Dispose stops the reader thread, pipe server and timers before Application.Exit ends
            // the message loop.
            this.Dispose();
            Application.Exit();
        }

        private void OnLogoff(object sender, EventArgs e)
        {
            // The UI is torn down first, and LogOff tears it down again because killUI defaults to
            // true.
            TearDownUI();
            LogOff();
        }

        private void OnTicketManagerRequestTicket(object sender, EventArgs e)
        {
            // Marks the logon as started by a ticket request rather than by a card insertion.
            ApplicationInitiated = true;
            // With no logged-in slave the PIN form asks for a card; otherwise it goes straight to
            // passcode entry for the card already present.
            if (slaves.FirstOrDefault(s => s.IsLoggedIn == true) == null)
            {

                CurrentState = StateManagerState.SmartCardRequested;
                ExecuteOnUi(pinForm, pinForm.CardRequested);
            }
            else
            {
                CurrentState = StateManagerState.Passcode;
                ExecuteOnUi(pinForm, pinForm.CardInserted);
            }          
        }

        private void NotificationArea_Click(object sender, EventArgs e)
        {
            MouseEventArgs mea = e as MouseEventArgs;

            // Only a left click shows the state message; other buttons are ignored here.
            if (mea.Button == MouseButtons.Left)
            {
                NotifyUserofCurrentState();
            }
        }

        /// <summary>
        /// Card removed event handler
        /// The card removal takes precedence as when the smart card is 
        /// removed from a reader no processing can be occurring.
        /// Once the state is card removed we say that an lock is being
        /// asked for.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        void SmartCard_CardRemoved(object sender, CardRemoveEventArgs e)
        {               
        }

        void SmartCard_CardReaderRemoved(object sender, SmartCardReader.SmartCardReaderEventArgs e)
        {
            // The exact-type check rejects subclasses and other senders, which are only logged as
            // an error.
            if (sender != null && sender.GetType().Equals(typeof(SmartCardReader)))
            {                
                var reader = (ISmartCardReader)sender;
                StaticLog.Log(MessageType.Information, "Card Reader Removed: {0}", reader.ReaderName);

                if (reader != null)
                {                                        
                    // Walks backwards so RemoveAt does not shift slaves not yet visited; every
                    // slave with the matching reader name is removed.
                    for (int i = (slaves.Count-1); i >= 0; i--)
                    {                        
                        if (slaves[i].ReaderName.Equals(reader.ReaderName))                         
                        {
                            slaves.RemoveAt(i);
                            StaticLog.Log(MessageType.Information, "Card Reader located and removed from list: {0}", reader.ReaderName);
                        }
                    }
                }
            }
            else
            {
                StaticLog.Log(MessageType.Error, "StateManager: Card reader removal notified, but there was a problem obtaining the name.");
            }
        }

        void SmartCard_CardReaderInserted(object sender, SmartCardReader.SmartCardReaderEventArgs e)
        {
            ISmartCardReader reader = null;
            // Prefers the sender when it is exactly a SmartCardReader and falls back to the reader
            // carried in the event arguments.
            if (sender != null && sender.GetType().Equals(typeof(SmartCardReader)))
            {
                reader = (ISmartCardReader)sender;                               
            }
            else if (e.Reader != null)
            {
                reader = e.Reader;                
            }

            if (reader != null)
            {
                StaticLog.Log(MessageType.Information, "Card Reader Added: {0}", reader.ReaderName);
                // The factory wires removal, logon and insertion events on new slaves, so each
                // reader's card events reach this class.
                var slave = CardSlaveFactory(reader);

                slaves.Add(slave);
            }
            else
            {
                StaticLog.Log(MessageType.Error, "StateManager: Card Reader Added, but there was a problem determining the detail.");
            }
        }

        void SmartCard_CardInserted(object sender, CardRemoveEventArgs e)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerCardInserted, "StateManagerCardInsertedEvent from SmartCard");

            var reader = e.CardReader;
            if (reader != null)
            {
                // Looks up the slave for the reader the card went into, by reader name.
                var slave = slaves.FirstOrDefault(s => s.ReaderName.Equals(reader.ReaderName));

                if (slave.SigningContext != null)
                {
                    // A card is accepted only with exactly one certificate; zero or more than one
                    // each show their own error and stop the insertion.
                    if (slave.CertsCount == 0)
                    {
                        notificationArea.NotifyUser(ToolTipIcon.Error, UserInterfaceStrings.AppTitle, UserInterfaceStrings.SmartCardNoCertificates);
                        return;
                    }

                    if (slave.CertsCount > 1)
                    {
                        notificationArea.NotifyUser(ToolTipIcon.Error, UserInterfaceStrings.AppTitle, UserInterfaceStrings.SmartCardTooManyCertificates);
                        return;
                    }

                    // A usable card clears the last error so the status window no longer shows it.
                    errorDetails = null;

                    //detect unlocking                            
                    if (CurrentState != StateManagerState.SmartCardRequested && CachedCredentials != null && CachedCredentials.IsSameAsCached(slave))
                    {
                        // Reinsertion of the cached card while not waiting for a requested card
                        // counts as unlocking; the new signing context is handed to the cache and
                        // no state change or prompt follows.
                        CachedCredentials.SigningContext = slave.SigningContext;
                        CachedCredentials.CardPresent = true;
                        return;
                    }

                    // LoggedOn, Disconnected, Inactive, InactiveDisconnected and Error ignore a
                    // new card; LoggedOff and SmartCardRequested open the PIN prompt for it.
                    switch (CurrentState)
                    {
                        case StateManagerState.LoggedOn:
                        case StateManagerState.Disconnected:                        
                        case StateManagerState.Inactive:
                        case StateManagerState.InactiveDisconnected:
                        case StateManagerState.Error:
                            return;

                        case StateManagerState.LoggedOff:
                            pinForm.AddCardSubject(slave.CardSubject, slave.ReaderName);
                            CurrentState = StateManagerState.Passcode;
                            ExecuteOnUi(pinForm, pinForm.CardInserted);
                            break;

                        case StateManagerState.SelectRole:
                        case StateManagerState.Passcode:
                            // A second card arriving while one is mid-logon sets Error and closes
                            // the forms; removing a card later returns the state to LoggedOff.
                            CurrentState = StateManagerState.Error;
                            notificationArea.NotifyUser(ToolTipIcon.Error, UserInterfaceStrings.AppTitle, UserInterfaceStrings.DoubleInsertion);                                    
                            TearDownUI();
                            break;

                        case StateManagerState.SmartCardRequested:
                            pinForm.AddCardSubject(slave.CardSubject, slave.ReaderName);
                            CurrentState = StateManagerState.Passcode;
                            ExecuteOnUi(pinForm, pinForm.CardInserted);
                            break;
                    }
                }
                else
                {
                    //clearly have a unrecognisable smartcard here.
                    NotifyUserInDebug(ToolTipIcon.Error, UserInterfaceStrings.AppTitle, "No signing context");

                    return;
                }
            }
        }

        public IStateManagerCardSlave CardSlaveFactory(ISmartCardReader reader)
        {
            // Without an injected slave, a new StateManagerCardSlave is created per reader and its
            // three events are wired to this class.
            if (stateManagerCardSlave == null)
            {
                var slave = new StateManagerCardSlave(this, reader);
                slave.ehCardRemoved += ReaderSlaveCardRemoved;
                slave.ehLoggedIn += SlaveLoggedIn;
                slave.ehCardInserted += SmartCard_CardInserted;

                return slave;
            }
            else
            {
                return stateManagerCardSlave;
            }
        }

        private void ReaderSlaveCardRemoved(object sender, CardRemoveEventArgs e)
        {
            IStateManagerCardSlave slave = sender as IStateManagerCardSlave;

            if (slave != null)
            {                
                // The state when the card leaves decides the outcome: a requested card is dropped
                // from the prompt, a mid-logon card ends the logon, and a logged-on card either
                // locks or logs off.
                switch (CurrentState)
                {                 
                    case StateManagerState.SmartCardRequested:                        
                        CachedCredentials = null;
                        pinForm.RemoveCardSubject(slave.CardSubject);                        
                        break;

                    case StateManagerState.SelectRole:
                    case StateManagerState.Passcode:                        
                        // Disposing and then setting null disposes the cache twice through the
                        // setter, then LogOff clears the logon in progress.
                        if (CachedCredentials != null)
                        {
                            CachedCredentials.Dispose();
                            CachedCredentials = null;
                        }
                        LogOff();                        
                        TearDownUI();
                        break;
                   
                    case StateManagerState.LoggedOn:
                        //detect inactive lock after log on
                        if (CachedCredentials != null && CachedCredentials.IsSameAsCached(slave))
                        {
                            // Removing the cached card after logon marks it absent and drops its
                            // signing context instead of logging off, so reinsertion can unlock.
                            CachedCredentials.CardPresent = false;
                            CachedCredentials.SigningContext = null;
                            return;
                        }
                        //This is a logout
                        if (slave.IsLoggedIn)
                        {
                            // Logs off only when the removed card's slave is the one logged in;
                            // the UI is torn down either way.
                            LogOff();                            
                        }
                        TearDownUI();
                        break;

                    case StateManagerState.LoggedOff:                                           
                            break;
                }

                // Certificates the card placed in the personal store are removed whenever its card
                // leaves, whatever the state was.
                if (slave.SmartCard != null)
                { 
                    slave.SmartCard.RemoveCertificatesFromPersonalStore();
                }

                Logger.LogData(TraceEventType.Verbose, EventId.StateManagerCardRemoved, "StateManagerCardRemovedEvent from SmartCard");
                NotifyUserInDebug(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, UserInterfaceStrings.SmartCardRemoved);

                // With no slave still logged in, Error, Passcode and SelectRole fall back to
                // LoggedOff; LoggedOn and SmartCardRequested are left as they are.
                if (!slaves.Any(s => s.IsLoggedIn)){
                    if (currentState == StateManagerState.Error || currentState == StateManagerState.Passcode || StateManagerState.SelectRole == currentState)
                    {
                        CurrentState = StateManagerState.LoggedOff;
                    }
                }
            }
        }

        private void SlaveLoggedIn(object sender, LoggedInEventArgs e)
        {
            // Identity and role come from the slave's logon event and stay until LogOff clears
            // them.
            uid = e.Uid;
            CommonName = e.CommonName;
            selectedRole = e.Role;
            CurrentState = StateManagerState.LoggedOn;
            // The idle period may have stopped the inactivity timer; each logon starts it again.
            inactivityTimer.ReStart();
            
            ToolTipIcon toolTipIcon = ToolTipIcon.Info;
            string strMsg;
            if (selectedRole != null)
            {
                toolTipIcon = ToolTipIcon.Info;
                // For a name "A B", position "P" and organisation "O" this yields "A B" plus the
                // logged-in text and " as", then a new line with "   P", then another with "   O";
                // an empty name reads "You are".
                strMsg = string.Format("{0} {1} as{2}   {3}{2}   {4}", !string.IsNullOrEmpty(CommonName) ? CommonName : "You are", UserInterfaceStrings.LoggedInLowerCase, Environment.NewLine, selectedRole.Position, selectedRole.Organisation);                
            }
            else
            {
                toolTipIcon = ToolTipIcon.Warning;
                strMsg = string.Format("{0} {1}{2}   {3}", !string.IsNullOrEmpty(CommonName) ? CommonName : "You are", UserInterfaceStrings.LoggedInLowerCase, Environment.NewLine, UserInterfaceStrings.LoggedInNoRole);                
            }
            notificationArea.NotifyUser(toolTipIcon, UserInterfaceStrings.AppTitle, strMsg);

            // Configured apps launch only after the notification, once per slave logon.
            LaunchApps();    
        }

        private void PinForm_PinEntered(object sender, PinEnteredEventArgs e)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.StateManagerPinEntered, "StateManagerPinEntered");            
            try
            {
                // The PIN form is hidden while authentication runs and the progress form offers
                // cancel; on failure the PIN form is shown again with an error.
                pinForm.Hide();
                //keep hidden for now as this will block our call to tickets till some time out period has passed.
                //we can always reshow if its not expired                             
                progressForm.CancelEnabled = true;
                progressForm.Show();

                // Chooses the slave whose reader matches the one the PIN was entered for.
                var slave = slaves.FirstOrDefault(s => s.ReaderName == e.ReaderName);
                slave.StartAuthentication(e);
                
            }
            catch (SmartCardException ex)
            {
                Logger.LogData(EventId.StateManagerPinEnteredSmartCardException, "SmartCardExceptionoccurredduring WebAuthenticate", ex);
                // Smart-card errors map to a friendly text for their error value, falling back to
                // the generic problem text when none is found.
                string friendlyError = SmartCardReader.GetFriendlySCardError(ex.ErrorValue);
                if (string.IsNullOrEmpty(friendlyError))
                {
                    friendlyError = UserInterfaceStrings.SmartCardGenericProblem;
                }
                ExecuteOnUi(pinForm, () => pinForm.ShowWithError(friendlyError));
                return;
            }
            catch (Exception ex)
            {
                Logger.LogData(EventId.StateManagerPinEnteredGeneralException, "Exceptionoccurredduring WebAuthenticate", ex);
                ExecuteOnUi(pinForm, () => pinForm.ShowWithError(UserInterfaceStrings.SmartCardGenericProblem));
                return;
            }

            return;
        }

        private void ProgressFormUserPressedCancel(object sender, EventArgs e)
        {
            // Cancel is sent to every slave, since only reader names identify which one is
            // authenticating.
            foreach (var slave in slaves)
            {                
                slave.CancelAuthentication();
            }
        }

        private void PinFormCancelled(object sender, EventArgs e)
        {
          LogOff();
        }

        private void NotificationAreaLogOff(object sender, EventArgs e)
        {
           LogOff();
        }
        
        private void KillAssociatedProcesses()
        {
            var processNames = ConfigReader.GetStringArray(ConfigurationKeys.ProcessesToKill);

            // The kill runs on a separate thread only when names are configured; the configured
            // kill-apps launch that follows runs on the calling thread either way.
            if (processNames.Length > 0)
            {
                Thread killAppThrd = new Thread(KillAssociatedProcessesThread);
                killAppThrd.Start(processNames);
            }

            // launch a process to unmount ephemeral resources
            LaunchProcesses(ConfigReader.GetString(ConfigurationKeys.KillAppsType), ConfigReader.GetString(ConfigurationKeys.KillAppsPath));
        }

        private void KillAssociatedProcessesThread(object processNamesObj)
        {
            // Only a string array is accepted, matching what KillAssociatedProcesses passes to
            // Thread.Start.
            if (processNamesObj != null && processNamesObj.GetType().Equals(typeof(string[])))
            {
                Logger.LogData(TraceEventType.Verbose, EventId.StateManagerKillAssociatedProcesses, "StateManagerKillAssociatedProcesses");
                //first try nicely - process may decide not to close
                //this will stop file handles being locked perminately if such
                //a process has created files that are kept alive rather than temporary resources

                try
                {
                    var processNames = (string[])processNamesObj;
                    // Keyed by process name, so once one process of a name is sent WM_CLOSE, no
                    // other process of that name is killed in the second pass.
                    var kvp = new Dictionary<string, IntPtr>();
                    var count = 0;                    
                                        
                    if (processNames == null)
                    {
                        Logger.LogData(TraceEventType.Verbose, EventId.StateManagerKillAssociatedProcessesNoProcessList, "StateManagerKillAssociatedProcessescould not find a registry value for " + ConfigurationKeys.ProcessesToKill);
                        return;
                    }
                    // Only processes with a configured name that belong to the current user name
                    // are targeted.
                    Process[] processestoKill = GetProcessesToKill(processNames);        
            
                        foreach (Process p in processestoKill)
                        {
                            try
                            {
                                if (p != null && p.MainWindowHandle != IntPtr.Zero)
                                {
                                    StaticLog.Log(MessageType.Information, "Closing process {0} ({1}) via WM_CLOSE message...", p.ProcessName, p.Id);
                                    // SendMessage waits until the window has processed WM_CLOSE,
                                    // giving the application a chance to save and close its files.
                                    NativeMethods.SendMessage(p.MainWindowHandle, NativeMethods.WM_CLOSE, IntPtr.Zero, null);
                                    if (!kvp.ContainsKey(p.ProcessName))
                                    {
                                        kvp.Add(p.ProcessName, p.MainWindowHandle);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                if (p == null)
                                {
                                    Logger.LogData(EventId.StateManagerKillAssociatedProcessesNullKillError, "StateManagerKillAssociatedProcessesException occurred when attempting to null process", ex);
                                }
                                else
                                {
                                    Logger.LogData(EventId.StateManagerKillAssociatedProcessesKillError, "StateManagerKillAssociatedProcessesException occurred when attempting to kill process named: " + p.ProcessName, ex);
                                }
                            }
                        }

                    //then kill process main window handle gone
                    foreach (Process p in processestoKill)
                    {
                        try
                        {
                            // Processes with no main window, whose names got no WM_CLOSE, are
                            // killed straight away.
                            if (p != null && !kvp.ContainsKey(p.ProcessName))
                            {
                                    StaticLog.Log(MessageType.Information, "Closing process {0} ({1}) via kill...", p.ProcessName, p.Id);
                                    p.Kill();
                            }
                        }
                        catch (Exception ex)
                        {
                            if (p == null)
                            {
                                Logger.LogData(EventId.StateManagerKillAssociatedProcessesNullKillError, "StateManagerKillAssociatedProcessesException occurred when attempting to null process", ex);
                            }
                            else
                            {
                                Logger.LogData(EventId.StateManagerKillAssociatedProcessesKillError, "StateManagerKillAssociatedProcessesException occurred when attempting to kill process named: " + p.ProcessName, ex);
                            }
                        }
                    }


                    // processestoKill never changes inside the loop, so a non-empty list always
                    // means five one-second sleeps, count going 0 to 4, about five seconds of
                    // grace.
                    while (processestoKill.Length > 0 && count++ < 5)
                    {
                        Thread.Sleep(1000);
                    }

                    //forcibly kill anyway
                    foreach (var processToKill in processestoKill)
                    {
                        // Any captured process still present with the same Id and name after the
                        // wait is killed, including those that ignored WM_CLOSE.
                        foreach (Process p in Process.GetProcesses())
                        {
                            if (processToKill.Id.Equals(p.Id) && processToKill.ProcessName.Equals(p.ProcessName))
                            {
                                try
                                {
                                    if (processToKill != null)
                                    {
                                        StaticLog.Log(MessageType.Information, "Closing process {0} ({1}) via kill...", processToKill.ProcessName, processToKill.Id);
                                        processToKill.Kill();
                                    }
                                }
                                catch (Exception ex)
                                {
                                    if (processToKill == null)
                                    {
                                        Logger.LogData(EventId.StateManagerKillAssociatedProcessesNullKillError, "StateManagerKillAssociatedProcessesException occurred when attempting to null process", ex);
                                    }
                                    else
                                    {
                                        Logger.LogData(EventId.StateManagerKillAssociatedProcessesKillError, "StateManagerKillAssociatedProcessesException occurred when attempting to kill process named: " + processToKill.ProcessName, ex);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogData(EventId.StateManagerKillAssociatedProcessesError, "StateManagerKillAssociatedProcessesException occurred when killing associated processes", ex);
                }
            }
        }

        private Process[] GetProcessesToKill(string[] processNames)
        {
            var result = Process.GetProcesses().Where(p => 
            {
                // Name comparison is case-sensitive and uses process names without the ".exe"
                // extension.
                if (processNames.Contains(p.ProcessName))
                {
                    // Each matching process runs its own WMI query for its Win32_Process record by
                    // id.
                    string query = "Select * From Win32_Process Where ProcessID = " + p.Id;
                    ManagementObjectSearcher searcher = new ManagementObjectSearcher(query);
                    ManagementObjectCollection processList = searcher.Get();

                    foreach (ManagementObject obj in processList)
                    {
                        string[] argList = new string[] { string.Empty };

                        // Win32_Process.GetOwner returns 0 on success and writes the owning user
                        // name into the array's first element.
                        int returnVal = Convert.ToInt32(obj.InvokeMethod("GetOwner", argList));

                        // Only the first record returned is checked, and only the user name is
                        // compared, not the domain.
                        return returnVal == 0 && argList.Contains(Environment.UserName);
                    }
                    return false;
                }
                
                return false;
            });
            return result.ToArray();
        }
        /// <summary>
        /// Runs the configured kill-apps entries with the same rules as LaunchApps: "none", "files"
        /// semicolon list or "directory" recursion, existing non-hidden files or "http" entries.
        /// </summary>
        private static void LaunchProcesses(string type, string path)
        {
            try
            {
                // A null type would throw here and be caught by the outer handler, which logs it
                // and launches nothing.
                var method = type.ToLower();
                if (!method.Equals("none"))
                {
                    var files = new string[0];
                    var launchTarget = Environment.ExpandEnvironmentVariables(path);

                    var process = new Process();
                    switch (method)
                    {
                        case "files":
                            files = launchTarget.Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries);
                            break;
                        case "directory":
                            if (Directory.Exists(launchTarget))
                            {
                                files = Directory.GetFiles(launchTarget, "*.*", SearchOption.AllDirectories);
                            }
                            break;
                    }

                    foreach (var file in files)
                    {
                        if ((File.Exists(file) && (FileAttributes.Hidden != (File.GetAttributes(file) & FileAttributes.Hidden))) || file.StartsWith("http", StringComparison.InvariantCultureIgnoreCase))
                        {
                            try
                            {
                                StaticLog.Log(MessageType.Information,
                                            "StateManager: Launching User Application {0}", file);

                                process.StartInfo.FileName = file;
                                process.StartInfo.UseShellExecute = true;
                                process.Start();
                            }
                            catch (Exception ex)
                            {
                                StaticLog.Log(MessageType.Error, ex,
                                            "StateManager: Failed to launch user application {0}", file);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                StaticLog.Log(MessageType.Error, ex,
                            "StateManager: Unknown error launching user applications");
            }
        }

        internal void TearDownUI() 
        {
            // Each form is only touched when its window exists; the pin form is told the card was
            // removed and the role form is hidden, both on the form's own thread.
            if (PinUI != null) ExecuteOnUi(PinUI, PinUI.CardRemoved);
            if (SelectRoleUI != null) ExecuteOnUi(SelectRoleUI, SelectRoleUI.Hide);
        }

        /// <summary>
        /// Executes delegate on UI thread.
        /// </summary>
        /// <param name="formToInvokeOn">Form to invoke on.</param>
        /// <param name="method">Delegate to execute on UI.</param>
        internal void ExecuteOnUi(IForm formToInvokeOn, Action method)
        {
            // Instance wrapper over the static helper so callers in this class need no class
            // prefix.
            StateManager.ExecuteOnUiThread(formToInvokeOn, method);
        }

        /// <summary>
        /// Executes delegate on UI thread.
        /// </summary>
        /// <param name="formToInvokeOn">Form to invoke on.</param>
        /// <param name="method">Delegate to execute on UI.</param>
        internal static void ExecuteOnUiThread(IForm formToInvokeOn, Action method)
        {
            //should only occur once we have an active ui thread.
            //call invoke.required on each control otherwise
            if (formToInvokeOn.IsHandleCreated)
            { 
                // Invoke runs the delegate on the thread that owns the form's window; without a
                // handle the call is logged and the action never runs.
                formToInvokeOn.Invoke(method);
            }
            else
            {
                //there is no control/form to invoke the action for us.                
                Logger.LogData(TraceEventType.Error, EventId.StateManagerExecuteOnUiNoHandle, string.Format("Thereisno handle on the form {0}, so cannot invoke methods on it", formToInvokeOn.ToString()));                
            }

        }

        /// <summary>
        /// Notify user in debug
        /// </summary>
        /// <param name="icon"></param>
        /// <param name="title"></param>
        /// <param name="description"></param>
        internal void NotifyUserInDebug(ToolTipIcon icon, string title, string description)
        {
             
        }

        private void SetErrorState(Exception ex)
        {
            // Setting Error through the property switches the tray icon to its error state, and
            // the message is kept for the status window.
            CurrentState = StateManagerState.Error;
            errorDetails = new ErrorDetails();
            errorDetails.ErrorMessage = ex.Message;            
         }        
    }
}
