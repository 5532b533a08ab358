/*
 * Defines the shared vocabulary of the namespace: named configuration keys, the categories a log
 * message can carry, numeric event ids for each logged occurrence, and a callback signature
 * through which client applications receive log details as LogEventArgs. The file holds only
 * declarations with no behaviour or state. The configuration keys and message types take their
 * numbers from declaration order. Every event id has its number written out.
 */
using System;
using System.Security.Cryptography.X509Certificates;

namespace GARRADEX.PeldevioCrossCutter
{
    /// <summary>
    /// Enumerates all of the configuration parameters 
    /// for the application.
    /// </summary>
    public enum ConfigurationKeys
    {
        /// <summary>
        /// Members get implicit values from their position, starting at zero. ActivatePOSTURL is 0
        /// and TrustedCertificateIssuers, the 37th member, is 36. Inserting or reordering a member
        /// therefore shifts the number of every member after it. The list is not strictly
        /// alphabetical: CardRemovalCheck follows CertificateFilterFlag, so a new key's place does
        /// not follow from sorting.
        /// </summary>
        ActivatePOSTURL,
        CardHealingEnabled,
        CardRemovalCheckTimeOutInSeconds,
        CardStateTimeOutInSeconds,
        CertificateFilterFlag,
        CardRemovalCheck,
        EnablePersistenceOption,
        EnableTrainingOption,
        GACVersion,
        KillAppsPath,
        KillAppsType,
        IdleSleepIntervalInSeconds,
        IdleWaitPeriodInSeconds,
        LaunchAppsPath,
        LaunchAppsType,
        LaunchURIPathDefault,
        LaunchURIPathCertExpiry,
        LoggingFileFilter,
        LoggingEventLogFilter,
        LoggingFileName,
        LoggingFileWrapSizeKB,
        LogoffPOSTURL,
        NoRolesLogoff,
        PersistenceCredentials,
        PersistenceRepresentIntervalInMinutes,
        PersistenceRepresentTwofactorIntervalInMinutes,
        ProcessesToKill,
        RolesDisplayType,
        RoleSelectionGETPOSTURL,
        SmartCardDialogPromptTitles,
        TermsAndConditionsURL,
        TimeToShowTwofactorReauthenticationInSeconds,
        TimeToShowReauthenticationInSeconds,
        TitleFontName,
        TitleFontSize,
        ToolTipDurationInSeconds,
        TrustedCertificateIssuers
    }

    /// <summary>
    /// The message type for all logging messages.
    /// </summary>
    public enum MessageType
    {
        /// <summary>
        /// Values come from declaration order, from Verbose = 0 up to Audit = 5. Moving or
        /// inserting a member changes the numbers of those after it.
        /// </summary>
        Verbose,
        Trace,
        Information,
        Warning,
        Error,
        Audit
    }

    /// <summary>
    /// This defines the event ids for all messages logged in the application. 
    /// </summary>
#pragma warning disable 1591
    public enum EventId
    {
        #region PeldevioIdentityAgent messages
        /// <summary>
        /// Each id carries an explicit number, so moving members around leaves their values
        /// unchanged, unlike the two enums above. Numbering runs from 0 to 106 without gaps across
        /// all regions. C# allows two members to share a value without error, so a new member needs
        /// a number not yet used here, such as 107.
        /// </summary>
        PeldevioIdentityAgentStartup = 0,
        PeldevioIdentityAgentExceptionRunning = 1,
        PeldevioIdentityAgentStopping = 2,
        #endregion
        #region StateManager messages
        /// <summary>
        /// The StateManager block covers 3 to 37. One StateManager id,
        /// StateManagerInstallCertificateFailedLoad = 106, sits in the last block instead, so a
        /// block does not list every id with its prefix.
        /// </summary>
        StateManagerStarting = 3,
        StateManagerStartSmartCard = 4,
        StateManagerPinEntered = 5,
        StateManagerCardRemoved = 6,
        StateManagerCardInserted = 7,
        StateManagerStateChanged = 8,
        StateManagerWebAuthenticatePinFailure = 9,
        StateManagerPinEnteredSmartCardException = 10,
        StateManagerPinEnteredGeneralException = 11,
        StateManagerPinEnteredNoRoleSelected = 12,
        StateManagerStopTasks = 13,
        StateManagerLogOff = 14,
        StateManagerWebActivate = 15,
        StateManagerWebActivateError = 16,
        StateManagerWebSetRole = 17,
        StateManagerWebAuthenticateError = 18,
        StateManagerWebSetRoleError = 19,
        StateManagerWebLogOffError = 20,
        StateManagerWebLogOffNoTicket = 21,
        StateManagerWebLogOffNoUid = 22,
        StateManagerExecuteOnUiNoHandle = 23,
        StateManagerCheckMustUpdateRequired = 24,
        StateManagerCheckShouldUpdateRequired = 25,
        StateManagerPromptForUpdate = 26,
        StateManagerRedirectToUpdateApplication = 27,
        StateManagerRedirectToUpdateApplicationNoValidateResponse = 28,
        StateManagerRedirectToUpdateApplicationNoSspUrl = 29,
        StateManagerRedirectToUpdateApplicationNoTicket = 30,
        StateManagerRedirectToUpdateApplicationNoUid = 31,
        StateManagerPerformBackgroundValidation = 32,
        StateManagerKillAssociatedProcesses = 33,
        StateManagerKillAssociatedProcessesNoProcessList = 34,
        StateManagerKillAssociatedProcessesError = 35,
        StateManagerKillAssociatedProcessesKillError = 36,
        StateManagerKillAssociatedProcessesNullKillError = 37,
        #endregion
        #region SmartCard messages
        /// <summary>
        /// The SmartCard block covers 38 to 67. SmartCardNoValidCertificatesFound (101) and
        /// SmartCardInitialilseSmartcardCard (87) sit in the last block instead, so a search by
        /// prefix must cover the whole enum.
        /// </summary>
        SmartCardStartListening = 38,
        SmartCardInitialiseSmartCardStarting = 39,
        SmartCardInitialiseSmartCardNoReadersStart = 40,
        SmartCardInitialiseSmartCardSmartCardExceptionStart = 41,
        SmartCardInitialiseSmartCardGeneralExceptionStart = 42,
        SmartCardInitialiseSmartCardStarted = 43,
        SmartCardInitialiseSmartCardRunning = 44,
        SmartCardInitialiseSmartCardNoReaders = 45,
        SmartCardInitialiseSmartCardSmartCardException = 46,
        SmartCardInitialiseSmartCardGeneralException = 47,
        SmartCardOnCompleteSmartcardInsert = 48,
        SmartCardOnCompleteSmartcardReaderInsert = 49,
        SmartCardOnCompleteSmartcardRemove = 50,
        SmartCardOnCompleteSmartcardReaderRemove = 51,
        SmartCardGetCardState = 52,
        SmartCardSelectSmartcardCertificateUnmanaged = 53,
        SmartCardSelectSmartcardCertificateManaged = 54,
        SmartCardSignData = 55,
        SmartCardGetSMIMEResponse = 56,
        SmartCardCloseSCardContext = 57,
        SmartCardSelectSmartcard = 58,
        SmartCardGetSCardContext = 59,
        SmartCardStopListening = 60,
        SmartCardSigningStarting = 61,
        SmartCardSigningSetSmartCardPIN = 62,
        SmartCardSigningSignData = 63,
        SmartCardSigningFilterCertificates = 64,
        SmartCardSigningGetPollForCryptoProviderAndStore = 65,
        SmartCardSigningFilterCertificatesCouldNotParseCertFlag = 66,
        SmartCardSigningDispose = 67,
        #endregion
        #region Cross Cutter specific messages
        /// <summary>
        /// This block runs from 68 to 106 and mixes several prefixes: request/response creation,
        /// client calls, named pipe, ticket manager and timer events. Its last member, 106, is the
        /// highest number in use.
        /// </summary>
        CardSlaveLogoff = 68,
        ConfigReaderGetConfigurationValue = 69,
        DeviceIdGeneratorNoMacAddress = 70,
        DeviceIdGeneratorNoIpAddress = 71,
        /// <summary>
        /// Request and response ids for each exchange come in adjacent pairs, for example Activate
        /// at 72/73 and Logout at 78/79.
        /// </summary>
        ActivateRequestCreated = 72,
        ActivateResponseCreated = 73,
        ValidateRequestCreated = 74,
        ValidateResponseCreated = 75,
        SetRoleRequestCreated = 76,
        SetRoleResponseCreated = 77,
        LogoutRequestCreated = 78,
        LogoutResponseCreated = 79,
        GASClientActivate = 80,
        GASClientAuthenticate = 81,
        GASClientSetRole = 82,
        GASClientLogOff = 83,
        WebPostRequest = 84,
        WebGetRequest = 85,
        NotificationAreaApplicationExiting = 86,
        SmartCardInitialilseSmartcardCard = 87,
        NamedPipeServerStart = 88,
        NamedPipeServerStop = 89,
        NamedPipeServerComm = 90,
        NamedPipeServerCommError = 91,
        /// <summary>
        /// Ticket manager ids take the consecutive run 92 to 98.
        /// </summary>
        TicketManagerInitialize = 92,
        TicketManagerGetTicket = 93,
        TicketManagerGetTicketNoAuth = 94,
        TicketManagerGetNewTicket = 95,
        TicketManagerDestroyTicket = 96,
        TicketManagerFinalize = 97,
        TicketManagerGetGAVersion = 98,
        SessionElapsed = 99,
        IdleTimeElapsed = 100,
        SmartCardNoValidCertificatesFound = 101,
        ConfigReaderSetConfigurationValue = 102,
        DebugGeneral = 103,
        CertificateStoreAccessFail = 104,
        ErrorSmartCardCertificateDelete = 105,
        /// <summary>
        /// Being the last member, this one has no trailing comma. Adding a member after it needs a
        /// comma added here and the next number, 107.
        /// </summary>
        StateManagerInstallCertificateFailedLoad = 106
        #endregion
    }
#pragma warning restore 1591
    /// <summary>
    /// Delegate declaration for client applications to receive log event
    /// information from the cross cutter application.
    /// </summary>
    /// <param name="args">The <see cref="LogEventArgs"/> class containing the relevant information.</param>
    public delegate void LogEventHandler(LogEventArgs args);
}
