/*
 * Runs smart-card sign-in off the UI thread and then drives role selection. StartAuthentication
 * seals the PIN and starts BackgroundWorker_DoWork, which sets the card PIN, calls Activate,
 * prunes the personal certificate store, signs the challenge with the first authentication
 * certificate and calls Authenticate, reporting progress along the way. On completion, errors
 * reopen the PIN form, while results go to HandleBackgroundResults, which picks a role by count or
 * shows the role form. SetRole then calls the server, publishes ticket and credentials to the
 * StateManager, raises LoggedInHandler and may start a second worker that checks and repairs the
 * card with the kept PIN.
 */
#region using
using System;
using System.CodeDom;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Security;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Security.Principal;
using System.Windows.Forms;
using GARRADEX.PeldevioCrossCutter;
using static GARRADEX.PeldevioCrossCutter.Logging;
using GARRADEX.SmartCardandCrypto;
using GARRADEX.SpineClient;
using GARRADEX.SpineClient.Structures;
using JobRole = GARRADEX.SpineClient.JobRole;
#endregion

namespace GARRADEX.PeldevioIdentityAgent
{
  /// <summary>
  /// Holds per-attempt state across two phases: fields written during DoWork and completion are
  /// read later by SetRole, which may run only after the user picks a role from the role form.
  /// </summary>
  public class AuthenticationBackgroundWorker
  {
    /// <summary>
    /// Invoked from SetRole with the role, ticket, common name, uid, training mode and certificate
    /// subject; when null, no login notification is sent.
    /// </summary>
    internal EventHandler<LoggedInEventArgs> LoggedInHandler;
    /// <summary>
    /// Filled from the out value of SignData and passed to Authenticate; stays null when no
    /// activate response came back.
    /// </summary>
    private string uid;
    private string cn;
    /// <summary>
    /// Both times stay MinValue until Authenticate succeeds, then are copied to the StateManager.
    /// </summary>
    private DateTime authenticationLogonTime = DateTime.MinValue;
    private DateTime authenticationExpiryTime = DateTime.MinValue;
    private string authenticatedCertSubject;
    /// <summary>
    /// Created by each StartAuthentication and kept after sign-in so the heal worker can reuse it;
    /// disposed and cleared when that worker completes.
    /// </summary>
    private SecureString pinSecure;
    /// <summary>
    /// Built only when the PIN event asks for caching; SetRole hands whatever it holds to the
    /// StateManager.
    /// </summary>
    private CachedCredentials cachedCredentials;
    private ActivateResponse activateResponse;
    /// <summary>
    /// Built by HandleBackgroundResults; SetRole does nothing while it is null, so a role choice
    /// made before a completed run has no effect.
    /// </summary>
    private JobSelectDetails jobSelectDetails;
    private BackgroundWorker backgroundWorker;
    private BackgroundWorker cardHealWorker;

    /// <summary>
    /// One reusable worker is wired here; BackgroundWorker.RunWorkerAsync throws while the worker
    /// is still busy, so attempts must not overlap.
    /// </summary>
    public AuthenticationBackgroundWorker(StateManagerCardSlave slave) {
      Slave = slave;
      backgroundWorker = new BackgroundWorker();
      backgroundWorker.WorkerReportsProgress = true;
      backgroundWorker.DoWork += BackgroundWorker_DoWork;
      backgroundWorker.WorkerSupportsCancellation = true;
      backgroundWorker.ProgressChanged += BackgroundWorker_ProgressChanged;
      backgroundWorker.RunWorkerCompleted += BackgroundWorker_RunWorkerCompleted;
    }

    /// <summary>
    /// Raised after every completion, whether the run was cancelled, failed or succeeded.
    /// </summary>
    public event EventHandler BackgroundWorkFinished;
    public StateManagerCardSlave Slave { get; protected set; }

    private StateManager StateManager { get { return Slave.StateManager; } }

    /// <summary>
    /// Role may be null. Order matters: the server role call runs first, then the ticket and
    /// credentials are published before listeners hear of the login, then the optional update
    /// prompt and card heal follow.
    /// </summary>
    internal void SetRole(JobRole role) {
      if (jobSelectDetails != null) {
        WebSetRole(
          role,
          jobSelectDetails.validateResponse.EncryptedSsoTicket,
          jobSelectDetails.totalResponse.TrainingMode);

        this.StateManager.ticketManager.Ticket = jobSelectDetails.ticket;

        this.StateManager.CachedCredentials = cachedCredentials;

        var loggedInArgs = new LoggedInEventArgs(
          role,
          jobSelectDetails.ticket,
          cn,
          uid,
          jobSelectDetails.totalResponse.TrainingMode,
          authenticatedCertSubject);

        if (LoggedInHandler != null)
          LoggedInHandler(this, loggedInArgs);

        // ** Takes care of EvergreenLastChance **
        CheckShouldShowUpdateRequired(jobSelectDetails.validateResponse);

        // show card healing results if applicable
        this.StateManager.ApplicationInitiated = false;

        // Heal runs only when CardHealingEnabled is configured, and only while pinSecure is still
        // set.
        if (ConfigReader.GetBool(ConfigurationKeys.CardHealingEnabled))
          StartCardHeal();
      }
    }

    /// <summary>
    /// The PIN is copied character by character into a SecureString sealed by MakeReadOnly; the
    /// plain string still goes to DoWork in the event args, which needs it for SetSmartCardPIN and
    /// CachedCredentials.
    /// </summary>
    internal void StartAuthentication(PinEnteredEventArgs pinEnteredEventArgs) {
      pinSecure = new SecureString();

      foreach (var c in pinEnteredEventArgs.Pin.ToCharArray()) {
        pinSecure.AppendChar(c);
      }

      pinSecure.MakeReadOnly();

      backgroundWorker.RunWorkerAsync(pinEnteredEventArgs);
    }

    /// <summary>
    /// Only sets CancellationPending; DoWork stops at its next check, so a server call already
    /// under way still finishes.
    /// </summary>
    internal void CancelAuthentication() {
      backgroundWorker.CancelAsync();
    }

    /// <summary>
    /// Skipped when pinSecure is null, as it is after a previous heal has completed and cleared it.
    /// </summary>
    private void StartCardHeal() {
      if (pinSecure != null) {
        cardHealWorker = new BackgroundWorker();
        cardHealWorker.DoWork += CardHealWorker_DoWork;
        cardHealWorker.RunWorkerCompleted += CardHealWorker_RunWorkerCompleted;
        cardHealWorker.RunWorkerAsync();
      }
    }

    /// <summary>
    /// Runs on its own worker: CheckCard returning true means a repair is needed. Exceptions are
    /// logged and swallowed, so completion always runs and disposes the PIN.
    /// </summary>
    private void CardHealWorker_DoWork(object sender, DoWorkEventArgs e) {
      StaticLog.Log(MessageType.Information, "AuthenticationWorker: Starting card heal on reader {0}...", Slave.CleanReaderName);

      try {
        if (CardManagement.CheckCard(Slave.CleanReaderName, pinSecure)) {
          StaticLog.Log(MessageType.Information, "AuthenticationWorker: Card heal required on reader {0}...", Slave.CleanReaderName);

          this.StateManager.notificationArea.NotifyUser(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, "Card repair in operation...");

          var repairResult = CardManagement.RepairCard(Slave.CleanReaderName, pinSecure);
          // A result equal to unsigned 1 counts as success; any other value is logged and reported
          // as not completed.
          if (repairResult.Equals(1u)) {
            StaticLog.Log(MessageType.Information, "AuthenticationWorker: Card heal complete on reader {0}...", Slave.CleanReaderName);

            this.StateManager.notificationArea.NotifyUser(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, "Card repair finished.");
          }
          else {
            StaticLog.Log(MessageType.Information, "AuthenticationWorker: Card heal did not complete on reader {0}, result {1}.", Slave.CleanReaderName, repairResult);

            this.StateManager.notificationArea.NotifyUser(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, "Card repair was not completed.");
          }
        }

        StaticLog.Log(MessageType.Information, "AuthenticationWorker: Card heal check complete on reader {0}.", Slave.CleanReaderName);
      }
      catch (Exception ex) {
        StaticLog.Log(MessageType.Error, ex, "AuthenticationWorker: Card heal on reader {0} failed with exception.", Slave.CleanReaderName);
      }
    }

    /// <summary>
    /// Disposes the PIN after every heal attempt, successful or not; a later heal needs a fresh
    /// StartAuthentication.
    /// </summary>
    private void CardHealWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) {
      pinSecure.Dispose();
      pinSecure = null;
      cardHealWorker = null;
    }

    /// <summary>Prepares data to be sent back</summary>
    private void BackgroundWorker_DoWork(object sender, DoWorkEventArgs e) {
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerPerformBackgroundValidation, "StateManagerbackgroundWorker_DoWork");
      var worker = sender as BackgroundWorker;
      var pinEnteredEventArgs = (PinEnteredEventArgs)e.Argument;
      var currentSlave = Slave;

      var signingContext = currentSlave.SigningContext;
      string signedData = null;

      // Progress goes 0, then 10 after the PIN, 30 after Activate, 60 after signing, 80 after
      // Authenticate and 100 once the result is set; each value lands on progressForm.Progress.
      worker.ReportProgress(0);

      // Cancellation is checked between each slow step; setting e.Cancel makes completion skip
      // both error and result handling.
      if (backgroundWorker.CancellationPending) {
        e.Cancel = true;
        return;
      }

      try {
        // A wrong or blocked PIN surfaces here as SmartCardException, which is rethrown so it
        // reaches HandleBackgroundError and becomes a friendly card message.
        signingContext.SetSmartCardPIN(pinEnteredEventArgs.Pin);
        worker.ReportProgress(10);

        // The credentials keep the signing context and notification area so they can be reused
        // after this run.
        if (pinEnteredEventArgs.CacheCredentials) {
          cachedCredentials = new CachedCredentials(currentSlave.SmartCard, pinEnteredEventArgs.Pin);
          cachedCredentials.SigningContext = signingContext;
          cachedCredentials.NotificationArea = this.StateManager.notificationArea;
        }
      }
      catch (SmartCardException ex) {
        Logger.LogData(EventId.StateManagerWebAuthenticatePinFailure, "Exeptionoccurredwhen setting pin", ex);
        e.Cancel = true;
        throw;
      }

      if (backgroundWorker.CancellationPending) {
        e.Cancel = true;
        return;
      }

      // WebActivate returns null after setting the error state; the run continues, but with no
      // challenge nothing is signed, Authenticate is skipped and a result with a null
      // ValidateResponse is returned.
      activateResponse = WebActivate();
      worker.ReportProgress(30);

      if (backgroundWorker.CancellationPending) {
        e.Cancel = true;
        return;
      }

      // if we have certificates
      var certificates = new List<X509Certificate2>();

      foreach (var certificate in signingContext.CertificateStore.Certificates) {
        certificates.Add(certificate);
      }

      // Certificates passing the issuer filter are the ones kept in the personal store; the usage
      // filter narrows those to authentication certificates, of which the first is used.
      var validCerts = FilterByIssuer.FilterList(certificates);
      var authenticationCerts = FilterByUsage.FilterList(validCerts);

      // Removes from the user's personal store every certificate whose issuer matches the filter
      // but whose thumbprint is not among this card's valid certificates. Store failures are only
      // logged and do not stop sign-in.
      try {
        var storeMy = new X509Store(StoreName.My);
        storeMy.Open(OpenFlags.ReadWrite);
        var filteredCertsToBeRemoved = new List<X509Certificate2>();

        foreach (var certificate in storeMy.Certificates) {
          if (FilterByIssuer.Matches(certificate) && !validCerts.Any(cert => cert.Thumbprint == certificate.Thumbprint)) {
            filteredCertsToBeRemoved.Add(certificate);
          }
        }

        // Removal happens after the scan, so the store collection is not changed while it is
        // enumerated.
        foreach (var certificateToBeRemoved in filteredCertsToBeRemoved) {
          storeMy.Remove(certificateToBeRemoved);
        }

        storeMy.Close();
      }
      catch (Exception ex) {
        Logger.LogData(TraceEventType.Error, EventId.CertificateStoreAccessFail, ex.Message);
      }

      if (authenticationCerts != null && authenticationCerts.Count > 0) {
        var certificateToUse = authenticationCerts[0];
        authenticatedCertSubject = certificateToUse.Subject;

        // SignData writes the uid into StateManager.uid through its out parameter; that value is
        // then copied to the local uid for Authenticate.
        if (activateResponse != null) {
          // sign using desired certificate
          signedData = signingContext.SignData(activateResponse.Challenge, certificateToUse, out this.StateManager.uid);
          uid = this.StateManager.uid;
        }

        if (backgroundWorker.CancellationPending) {
          e.Cancel = true;
          return;
        }

        worker.ReportProgress(60);

        ValidateResponse validResponse = null;

        // Authenticate is attempted only with both an activate response and a non-empty signature.
        if (activateResponse != null && !string.IsNullOrEmpty(signedData)) {
          validResponse = WebAuthenticate(signedData);

          if (backgroundWorker.CancellationPending) {
            e.Cancel = true;
            return;
          }

          if (validResponse != null) {
            this.StateManager.NotifyUserInDebug(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, UserInterfaceStrings.Authenticated);
          }
        }

        worker.ReportProgress(80);

        // A result is produced on this path even when ValidateResponse is null, so completion goes
        // to HandleBackgroundResults rather than the error handler.
        e.Result = new BackgroundValidateResponse {
          ValidateResponse = validResponse,
          TrainingMode = pinEnteredEventArgs.TrainingMode
        };

        worker.ReportProgress(100);
      }
      else {
        // A card with no authentication certificate ends the run with a plain exception, which
        // HandleBackgroundError shows as the generic problem message.
        Exception ex = new Exception("Novalidcertificates were found in the SmartCard");
        Logger.LogData(EventId.SmartCardNoValidCertificatesFound, "Novalidcertificates were found in the SmartCard", ex);
        throw ex;
      }
    }

    private void BackgroundWorker_ProgressChanged(object sender, ProgressChangedEventArgs e) {
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerPerformBackgroundValidation, "StateManagerbackgroundWorker_ProgressChanged");
      // BackgroundWorker raises ProgressChanged on the synchronization context captured by
      // RunWorkerAsync, so the form is updated there rather than on the worker thread.
      this.StateManager.progressForm.Progress = e.ProgressPercentage;
    }

    /// <summary>Processes return value from work done in the background</summary>
    private void BackgroundWorker_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e) {
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerPerformBackgroundValidation, "StateManagerbackgroundWorker_RunWorkerCompleted");
      this.StateManager.progressForm.Hide();

      // A cancelled run only hides the progress form and raises BackgroundWorkFinished.
      if (!e.Cancelled) {
        if (e.Error != null) {
          HandleBackgroundError(e.Error);
        }
        else {
          var totalResponse = (BackgroundValidateResponse)e.Result;
          HandleBackgroundResults(totalResponse);
        }
      }

      if (BackgroundWorkFinished != null)
        BackgroundWorkFinished(this, new EventArgs());
    }

    /// <summary>
    /// Both branches reopen the PIN form through ExecuteOnUi; only a SmartCardException gets a
    /// mapped message.
    /// </summary>
    private void HandleBackgroundError(Exception ex) {
      if (ex is SmartCardException) {
        var smartCardException = ex as SmartCardException;

        Logger.LogData(EventId.StateManagerWebAuthenticatePinFailure, "SmartCardExceptionoccurredduring WebAuthenticate", smartCardException);

        var friendlyError = SmartCardReader.GetFriendlySCardError(smartCardException.ErrorValue);

        // Error values with no mapped text fall back to the generic smart card message.
        if (string.IsNullOrEmpty(friendlyError))
          friendlyError = UserInterfaceStrings.SmartCardGenericProblem;

        this.StateManager.ExecuteOnUi(this.StateManager.pinForm, () => {
            this.StateManager.pinForm.ShowWithError(friendlyError);
          });
      }
      else {
        Logger.LogData(EventId.StateManagerWebAuthenticateError, "Exceptionoccurredduring WebAuthenticate", ex);
        this.StateManager.ExecuteOnUi(StateManager.pinForm, () => {
            this.StateManager.pinForm.ShowWithError(UserInterfaceStrings.SmartCardGenericProblem);
          });
      }
    }

    /// <summary>
    /// Ticket data is copied only when a ValidateResponse exists; without one, jobSelectDetails
    /// holds an empty ticket, no form is shown and SetRole is never reached.
    /// </summary>
    private void HandleBackgroundResults(BackgroundValidateResponse totalResponse) {
      jobSelectDetails = new JobSelectDetails();
      jobSelectDetails.totalResponse = totalResponse;
      jobSelectDetails.validateResponse = totalResponse.ValidateResponse;

      jobSelectDetails.ticket = new AuthNTicket();

      if (jobSelectDetails.validateResponse != null) {
        jobSelectDetails.ticket.Ticket = jobSelectDetails.validateResponse.EncryptedSsoTicket;
        jobSelectDetails.ticket.ExpiryTime = jobSelectDetails.validateResponse.ExpiryTime;

        // inspect the response before any role selected
        bool mustShowUpdateRequired = CheckMustShowUpdateRequired(jobSelectDetails.validateResponse);

        // A required update has already logged off inside CheckMustShowUpdateRequired, so role
        // selection is skipped.
        if (mustShowUpdateRequired == false) {
          // Null roles so log out
          this.StateManager.CurrentState = StateManagerState.SelectRole;
          JobRole role = null;

          // A null role list differs from an empty one: it always logs off, after a guarded
          // SetRole(null) whose failure is only logged.
          if (jobSelectDetails.validateResponse.JobRoles == null) {
            try {
              this.SetRole(null);
            }
            catch (Exception ex) {
              StaticLog.Log(MessageType.Error, ex, "Error setting role when null roles received.");
            }

            this.StateManager.LogOff(true, true);

            this.StateManager.notificationArea.NotifyUser(
              ToolTipIcon.Error,
              UserInterfaceStrings.LoggedOutSentenceCase,
              UserInterfaceStrings.NullRoles);

            return;
          }
          // Zero roles: SetRole(null) publishes the login first, so a log off here follows an
          // already raised LoggedInHandler.
          if (jobSelectDetails.validateResponse.JobRoles.Count() == 0) {
            SetRole(null);

            // With an empty role list the session continues on a null role unless NoRolesLogoff
            // is true.
            if (ConfigReader.GetBool(ConfigurationKeys.NoRolesLogoff)) {
              this.StateManager.LogOff(true, true);

              this.StateManager.notificationArea.NotifyUser(
                ToolTipIcon.Error,
                UserInterfaceStrings.LoggedOutSentenceCase,
                UserInterfaceStrings.NoRolesAssigned);

              return;
            }
          }
          else if (jobSelectDetails.validateResponse.JobRoles.Count() == 1) {
            role = jobSelectDetails.validateResponse.JobRoles[0];
            SetRole(role);
          }
          else if (jobSelectDetails.validateResponse.JobRoles.Count() > 1) {
            this.StateManager.roleForm.RolesList = jobSelectDetails.validateResponse.JobRoles;
            this.StateManager.roleForm.AuthenticationWorker = this;
            this.StateManager.roleForm.UserName = jobSelectDetails.validateResponse.Cn;
            this.StateManager.roleForm.Show();
          }
        }
      }
    }

    /// <summary>Checks if an update to the client is required</summary>
    /// <remarks>All the update code is centralised here so we only have one place to sort u,o pron</remarks>
    private bool CheckMustShowUpdateRequired(ValidateResponse validateResponse) {
      // A non-empty ErrorCode or an Ok-only button forces the update prompt; Force also opens the
      // updater, and in both cases the user is logged off and true returned. Example: empty
      // ErrorCode with YesNo buttons returns false and leaves the optional prompt to SetRole.
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerCheckMustUpdateRequired, "StateManagerCheckMustShowUpdateRequired");
      var forceUpdate = false;

      if (!string.IsNullOrEmpty(validateResponse.ErrorCode) || validateResponse.PostAuthButtonShow == ValidateResponse.PostAuthButtons.Ok) {
        this.StateManager.PromptForUpdate(validateResponse, true);
        forceUpdate = true;
      }

      if (forceUpdate) {
        if (validateResponse.PostAuthStateValue == ValidateResponse.PostAuthState.Force) {
          this.StateManager.RedirectToUpdateApplication(validateResponse);
        }

        // ** Log off because of Bad Version **
        this.StateManager.LogOff(false, true);
      }

      return forceUpdate;
    }

    /// <summary>Checks if the client is out of date and should be updated</summary>
    /// <remarks>There extra code required for this cases is separated from the essential update code</remarks>
    private void CheckShouldShowUpdateRequired(ValidateResponse validateResponse) {
      // Only YesNo buttons prompt here; when accepted, the updater opens and the card checker is
      // suspended, while the login just raised stays in place.
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerCheckShouldUpdateRequired, "StateManagerCheckShouldShowUpdateRequired");

      if (validateResponse.PostAuthButtonShow == ValidateResponse.PostAuthButtons.YesNo) {
        var updateYes = this.StateManager.PromptForUpdate(validateResponse, false);

        if (updateYes) {
          this.StateManager.RedirectToUpdateApplication(validateResponse);
          Slave.SuspendCardChecker();
        }
      }
    }

    /// <summary>sets something in the state manager object</summary>
    private void SetErrorState(Exception ex) {
      // Only records the error state and message; it does not stop the background run, whose later
      // steps see null responses.
      StateManager.CurrentState = StateManagerState.Error;
      StateManager.errorDetails = new ErrorDetails();
      StateManager.errorDetails.ErrorMessage = ex.Message;
    }

    private ActivateResponse WebActivate() {
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerWebActivate, "StateManagerWebActivate");
      ActivateResponse response = null;

      try {
        // Exceptions from Activate are turned into a null response plus the error state.
        response = Slave.spineClient.Activate();
      }
      catch (Exception ex) {
        Logger.LogData(EventId.StateManagerWebActivateError, "StateManagerWebActivateError occurred when activating", ex);
        SetErrorState(ex);
      }

      return response;
    }

    private ValidateResponse WebAuthenticate(string signedData) {
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerWebActivate, "StateManagerWebAuthenticate");
      ValidateResponse response = null;

      try {
        // Reuses the reply URL, challenge and signature of the stored activate response, together
        // with the uid and the card signature.
        response = Slave.spineClient.Authenticate(
          activateResponse.ReplyUrl,
          activateResponse.Challenge,
          activateResponse.Signature,
          uid,
          signedData);

        cn = response.Cn;
        authenticationExpiryTime = response.ExpiryTime;
        authenticationLogonTime = response.LogonTime;
        this.StateManager.authenticationExpiryTime = authenticationExpiryTime;
        this.StateManager.authenticationLogonTime = authenticationLogonTime;
        this.StateManager.CommonName = cn;
        // The session timer is started from the server expiry time before any role is chosen.
        this.StateManager.spineSessionTimer.Start(response.ExpiryTime);
        this.StateManager.NotifyUserInDebug(ToolTipIcon.Info, UserInterfaceStrings.AppTitle, UserInterfaceStrings.Authenticated);
      }
      catch (Exception ex) {
        Logger.LogData(EventId.StateManagerWebAuthenticateError, "StateManagerWebAuthenticateError occurred when authenticating", ex);
        SetErrorState(ex);
      }

      return response;
    }

    private void WebSetRole(JobRole role, byte[] ticket, bool trainingMode) {
      Logger.LogData(TraceEventType.Verbose, EventId.StateManagerWebSetRole, "StateManagerWebSetRole");

      if (role == null)
        Logger.LogData(TraceEventType.Verbose, EventId.StateManagerWebSetRole, "StateManagerWebSetRolewith an empty role");

      // The role is recorded on the StateManager before the server call, so it stays set even if
      // that call fails.
      this.StateManager.selectedRole = role;

      try {
        // A failure logs the card slave off and sets the error state but is not rethrown, so
        // SetRole still publishes the ticket and raises LoggedInHandler afterwards.
        Slave.SetRole(role, ticket, trainingMode);
      }
      catch (Exception ex) {
        Logger.LogData(EventId.StateManagerWebSetRoleError, "StateManagerWebSetRoleError occurred when setting role", ex);
        Slave.LogOff();
        SetErrorState(ex);
      }
    }
  }
}
