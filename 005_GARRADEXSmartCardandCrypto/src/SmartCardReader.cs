/*
 * Watches one named PC/SC smart card reader and turns its status changes into card and reader
 * insert or remove events. It also wraps the Win32 smart card and CryptoAPI calls used to pick a
 * card or certificate, sign data, build an S/MIME payload and read a serial number.
 * InitialiseSmartCard takes an immediate snapshot and sets the wait timeout. Listen then calls
 * Poll in a loop on the caller's thread until StopListening clears the flag. Each Poll first
 * raises events for the transition from previousState to currentState, then blocks in GetCardState
 * for the next change, feeding back the last raw status word kept in the state field. The signing,
 * selection and context helpers stand apart from that loop.
 */
namespace GARRADEX.SmartCardandCrypto
{
    using System;
    using System.Collections.Generic;
    using System.Security.Cryptography.X509Certificates;
    using System.Runtime.InteropServices;
    using System.Threading;
    using System.Text;
    using GARRADEX.PeldevioCrossCutter;


    /// <summary>
    /// Encapsulates access to a smartcard reader
    /// </summary>
    public class SmartCardReader : ISmartCardReader, IDisposable
    {
        /// <summary>
        /// Event args for the SmartCardRemoved event
        /// </summary>
        public class SmartCardReaderEventArgs : EventArgs
        {
            /// <summary>
            /// Gets or sets the state of this event (e.g. Card Removed, Card Inserted, etc)
            /// </summary>
            /// <value>The state.</value>
            public EventType State { get; set; }

            /// <summary>
            /// Gets or sets the reader.
            /// </summary>
            /// <value>The reader.</value>
            public ISmartCardReader Reader { get; set; }
        }

        /// <summary>
        /// The type of an event that has occured on the card
        /// </summary>
        public enum EventType
        {
            /// <summary>
            /// the smartcard has been inserted
            /// </summary>
            CardInserted,

            /// <summary>
            /// the smartcard has been removed
            /// </summary>
            CardRemoved,

            /// <summary>
            /// a new card reader has been inserted
            /// </summary>
            CardReaderInserted,

            /// <summary>
            /// a card reader has been removed
            /// </summary>
            CardReaderRemoved,
        }

        /// <summary>
        /// The current state of the card
        /// </summary>
        private EventType currentState;

        /// <summary>
        /// An event that will beemitted when the smartcard is inserted
        /// </summary>
        private EventHandler<SmartCardReaderEventArgs> CardInsertedEvent;

        /// <summary>
        /// An event that will beemitted when the smartcard is removed
        /// </summary>
        private EventHandler<SmartCardReaderEventArgs> CardRemovedEvent;

        /// <summary>
        /// An event that is emitted when the card reader is inserted into the system
        /// </summary>
        private EventHandler<SmartCardReaderEventArgs> CardReaderInsertedEvent;

        /// <summary>
        /// An event that is emitted when the card reader is removed from the system
        /// </summary>
        private EventHandler<SmartCardReaderEventArgs> CardReaderRemovedEvent;

        /// <summary>
        /// The previous state of the card
        /// </summary>
        protected EventType previousState;

        /// <summary>
        /// The card state
        /// </summary>
        private SCard.CARD_READERSTATE cardstate;

        /// <summary>
        /// The timeout for querying cards
        /// </summary>
        private uint timeout;

        /// <summary>
        /// The state of the card
        /// </summary>
        private uint state = 0;

        /// <summary>
        /// Card UID
        /// </summary>
        /// <value>The UID.</value>
        public string uid { get; protected set; }

        /// <summary>
        /// A variable that determines whether this class should keep listening or not
        /// </summary>
        private Boolean listen = true;

        /// <summary>
        /// Initializes a new instance of the <see cref="SmartCardReader"/> class.
        /// </summary>
        /// <param name="readerName">Name of the reader.</param>
        public SmartCardReader(string readerName)
        {
            ReaderName = readerName;
            // Binds the native reader-state record to this reader before any status query;
            // GetCardState passes this same record to SCardGetStatusChange on every call, and
            // Dispose releases its reader pointer.
            cardstate.Initialise(readerName);
        }

        /// <summary>
        /// Occurs when [card inserted].
        /// </summary>
        public event EventHandler<SmartCardReaderEventArgs> CardInserted
        {
            // The public events only add to and remove from the private delegate fields; the
            // OnComplete methods read those fields to fire them.
            add { CardInsertedEvent += value; }
            remove { CardInsertedEvent -= value; }
        }

        /// <summary>
        /// Occurs when [card removed].
        /// </summary>
        public event EventHandler<SmartCardReaderEventArgs> CardRemoved
        {
            add { CardRemovedEvent += value; }
            remove { CardRemovedEvent -= value; }
        }

        /// <summary>
        /// Occurs when [card reader inserted].
        /// </summary>
        public event EventHandler<SmartCardReaderEventArgs> CardReaderInserted
        {
            add { CardReaderInsertedEvent += value; }
            remove { CardReaderInsertedEvent -= value; }
        }

        /// <summary>
        /// Occurs when [card reader removed].
        /// </summary>
        public event EventHandler<SmartCardReaderEventArgs> CardReaderRemoved
        {
            add { CardReaderRemovedEvent += value; }
            remove { CardReaderRemovedEvent -= value; }
        }

        /// <summary>
        /// Gets the state of the current card
        /// </summary>
        /// <value>The state of the current.</value>
        public EventType CurrentState
        {
            get
            {
                // Holds the last state Poll or InitialiseSmartCard settled on, which can be one
                // change ahead of the events raised so far, because Poll raises events for a new
                // state only on its next pass.
                return this.currentState;
            }
        }

        /// <summary>
        /// Gets or sets the name of the reader
        /// </summary>
        /// <value>The name of the reader.</value>
        public string ReaderName
        {
            // Passed unchanged, including any null characters, to SCardConnect in GetSerialNumber.
            get;
            set;
        }

        /// <summary>
        /// Gets the display name.
        /// </summary>
        /// <value>The display name.</value>
        public string DisplayName
        {
            get
            {
                // Names cut from the reader list by GetReaderNames end in a null character, so all
                // nulls are stripped for display while ReaderName itself stays as given.
                return ReaderName.Replace("\0", "");
            }
        }

        /// <summary>
        /// Initialises the smart card.
        /// This is done primarily as a means of ensuring that the state of the card
        /// is not missed between our requests to check the state.
        /// </summary>
        public void InitialiseSmartCard()
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialilseSmartcardCard, "SmartCard: InitialilseSmartcardCard");
            uint eventState = 0;
            try
            {
                // A zero timeout and a zero known state make this a non-blocking snapshot of
                // whatever the reader reports now.
                eventState = GetCardState(0, 0);
                if ((eventState & (uint)SCard.CardStates.STATE_PRESENT) != 0)
                {
                    // Marking the previous state as removed means the first Poll sees
                    // removed-to-inserted and raises CardInserted for a card that was already in
                    // the reader at startup.
                    previousState = EventType.CardRemoved;
                    currentState = EventType.CardInserted;
                }
                else
                {
                    // Both fields end up CardRemoved, so with no card present the first Poll
                    // raises nothing.
                    previousState = EventType.CardInserted;
                    currentState=EventType.CardRemoved;
                    previousState = currentState;
                }
            }
            catch (SmartCardException e)
            {
                // No readers is the expected case when nothing is plugged in, so it is logged only
                // as verbose; any other error code is logged with the exception.
                if (e.ErrorValue.Equals(SCard.SCardErrors.SCARD_E_NO_READERS_AVAILABLE))
                {
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardNoReadersStart, "SmartCard: No reader available when starting up");
                }
                else
                {
                    Logger.LogData(EventId.SmartCardInitialiseSmartCardSmartCardExceptionStart, string.Concat("SmartCard: Exception occurred when starting up Error Value: ", e.ErrorValue), e);
                }
                // Setting both fields to CardReaderRemoved raises no event on the first Poll, and
                // that Poll waits 10 seconds before querying because the current state is
                // reader-removed.
                previousState = EventType.CardReaderRemoved;
                currentState = EventType.CardReaderRemoved;
            }
            catch (Exception ex)
            {
                Logger.LogData(EventId.SmartCardInitialiseSmartCardGeneralExceptionStart, "SmartCard: Exception occurred when starting up", ex);
                previousState = EventType.CardReaderRemoved;
                currentState = EventType.CardReaderRemoved;
            }
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardStarted, "SmartCard: InitialiseSmartCard previous: " + previousState + " current: " + currentState);
            // Converts the configured seconds to the milliseconds SCardGetStatusChange expects,
            // e.g. 30 becomes 30000. It is set last, so a Poll run before this method waits with a
            // zero timeout; values above 4294967 seconds overflow uint and wrap in an unchecked
            // context.
            timeout = ConfigReader.GetUInt32(ConfigurationKeys.CardStateTimeOutInSeconds) * 1000;
        }

        /// <summary>
        /// Listens this instance.
        /// </summary>
        /// <param name="threadingStateInfo">The threading state info.</param>
        public void Listen(Object threadingStateInfo)
        {
            // The object parameter fits a thread or thread-pool callback. The loop checks listen
            // only between polls, so after StopListening it can still run for one full blocked
            // wait plus any 10 second sleep.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardRunning, "SmartCard: Listening Start");
            while (listen)
            {
                Poll();
            }
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardRunning, "SmartCard: Listening End");
        }

        /// <summary>
        /// Method to check smart card status.
        /// </summary>
        internal void Poll()
        {
            // Events are raised first for the transition recorded by the previous pass, then the
            // next change is awaited; a newly detected state is acted on only in the following
            // call.
            if (previousState != currentState)
            {
                Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardRunning, "SmartCard: InitialiseSmartCard previous: " + previousState + " current: " + currentState);
            }
            // A reader coming back with any card state raises CardReaderInserted, and the next
            // check can add CardInserted in the same pass, e.g. CardReaderRemoved to CardInserted
            // fires reader-inserted and then card-inserted.
            if (previousState.Equals(EventType.CardReaderRemoved))
            {
                if (currentState.Equals(EventType.CardInserted) || currentState.Equals(EventType.CardRemoved))
                {
                    OnCompleteSmartcardReaderInsert();
                }
            }
            // A card appearing after a removed card, or together with a returning reader, raises
            // CardInserted.
            if (previousState.Equals(EventType.CardRemoved) || previousState.Equals(EventType.CardReaderRemoved))
            {
                if (currentState.Equals(EventType.CardInserted))
                {
                    OnCompleteSmartcardInsert();
                }
            }
            // Losing the card, or the whole reader while a card was in, raises CardRemoved;
            // CardInserted to CardReaderRemoved therefore fires card-removed and then, from the
            // check below, reader-removed.
            if (previousState.Equals(EventType.CardInserted))
            {
                if (currentState.Equals(EventType.CardRemoved) || currentState.Equals(EventType.CardReaderRemoved))
                {
                    OnCompleteSmartcardRemove();
                }
            }
            // Reader loss after either card state raises CardReaderRemoved, always after
            // CardRemoved when a card had been in.
            if (previousState.Equals(EventType.CardInserted) || previousState.Equals(EventType.CardRemoved))
            {
                if (currentState.Equals(EventType.CardReaderRemoved))
                {
                    OnCompleteSmartcardReaderRemove();
                }
            }
            // Consuming the transition here keeps each event from firing again on later passes
            // while nothing changes.
            previousState = currentState;
            try
            {
                // While no reader is available each pass sleeps 10 seconds before retrying, so a
                // missing reader does not spin the loop.
                if (currentState.Equals(EventType.CardReaderRemoved))
                {
                    Thread.Sleep(10000);
                }
                // The last raw status word is passed back in, so the native wait blocks until
                // something differs from it or the timeout passes. On a timeout GetCardState
                // returns 0, which has no changed bit and leaves currentState as it was.
                state = GetCardState(timeout, state);
                Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardRunning, String.Format("SmartCardReaderName: {0}", DisplayName));
                Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardRunning, String.Format("SmartCardState: {0}", SCard.DumpState(state)));
                
                // Only a reported change is acted on. A present card that is flagged in use leaves
                // currentState untouched and is reported only once a change shows it present
                // without that flag; an absent card always becomes CardRemoved.
                if ((state & (uint)SCard.CardStates.STATE_CHANGED) != 0)
                {
                    if ((state & (uint)SCard.CardStates.STATE_PRESENT) != 0)
                    {
                        if ((state & (uint)SCard.CardStates.STATE_INUSE) == 0)
                        {
                            if (currentState != EventType.CardInserted)
                            {
                                currentState = EventType.CardInserted;
                            }
                        }
                    }
                    else
                    {
                        currentState = EventType.CardRemoved;
                    }
                }
            }
            catch (SmartCardException e)
            {
                // Clearing the stored status after a no-readers error makes the next query start
                // from zero instead of a stale word, while other native errors keep it. Either way
                // the state becomes reader-removed, which raises the reader-removed events and the
                // 10 second back-off on the next pass.
                if (e.ErrorValue.Equals(SCard.SCardErrors.SCARD_E_NO_READERS_AVAILABLE))
                {
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardInitialiseSmartCardNoReaders, "SmartCard: No reader available");
                    state = 0;
                }
                else
                {
                    Logger.LogData(EventId.SmartCardInitialiseSmartCardSmartCardException, "SmartCard: SmartCardException occurred when getting state Error Value: " + e.ErrorValue, e);
                }
                currentState = EventType.CardReaderRemoved;
            }
            catch (Exception ex)
            {
                // Unexpected exceptions also sleep 10 seconds here, so with the back-off at the
                // top of the next pass the gap before the next query is about 20 seconds.
                Logger.LogData(EventId.SmartCardInitialiseSmartCardGeneralException, "SmartCard: Exception occurred when getting state", ex);
                currentState=EventType.CardReaderRemoved;
                Thread.Sleep(10000);
            }
        }

        /// <summary>
        /// Provides support for selecting the certificate(s) to use
        /// </summary>
        /// <param name="store">Handle to store from which certificate will be chosen</param>
        /// <returns>
        /// Address of CERT CONTEXT pointer to the chose certificate
        /// </returns>
        public IntPtr SelectSmartcardCertificate(IntPtr store)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSelectSmartcardCertificateUnmanaged, "SmartCardSelectSmartcardCertificateUnmanaged");
            IntPtr pCertificate = IntPtr.Zero;
            // With CERT_FIND_ANY and no previous context, the call returns the first certificate
            // in the store, or IntPtr.Zero when the store has none; the native context is handed
            // back to the caller as is.
            pCertificate = Win32CryptoAPI.CertFindCertificateInStore(
                store,
                Win32CryptoAPI.X509_ASN_ENCODING | Win32CryptoAPI.PKCS_7_ASN_ENCODING,
                0,
                Win32CryptoAPI.CERT_FIND_ANY,
                IntPtr.Zero,
                IntPtr.Zero);
            return pCertificate;
        }

        /// <summary>
        /// Gets a human readable description of various smartcard errors
        /// </summary>
        /// <param name="err">The error</param>
        /// <returns>string of the error for display</returns>
        public static string GetFriendlySCardError(SCard.SCardErrors err)
        {
            // Maps related PC/SC codes onto a few user-facing strings: PIN problems, blocked PIN,
            // general failure, cancellation, memory, sharing, no card, reader, unknown card and
            // not-ready. Any code not listed falls through to the enum name, or to the number if
            // the value has no name.
            switch(err){
                case SCard.SCardErrors.SCARD_E_INVALID_CHV:
                case SCard.SCardErrors.SCARD_W_WRONG_CHV:
                case SCard.SCardErrors.SCARD_W_CARD_NOT_AUTHENTICATED:
                    return UserInterfaceStrings.SmartCardErrorPin;
                case SCard.SCardErrors.SCARD_W_CHV_BLOCKED:
                    return UserInterfaceStrings.SmartCardErrorPinBlocked;
                case SCard.SCardErrors.SCARD_F_INTERNAL_ERROR:
                case SCard.SCardErrors.SCARD_E_INVALID_HANDLE:
                case SCard.SCardErrors.SCARD_E_INVALID_PARAMETER:
                case SCard.SCardErrors.SCARD_E_INVALID_TARGET:
                case SCard.SCardErrors.SCARD_F_WAITED_TOO_LONG:
                case SCard.SCardErrors.SCARD_E_INSUFFICIENT_BUFFER:
                case SCard.SCardErrors.SCARD_E_TIMEOUT:
                case SCard.SCardErrors.SCARD_E_CANT_DISPOSE:
                case SCard.SCardErrors.SCARD_E_PROTO_MISMATCH:
                case SCard.SCardErrors.SCARD_E_INVALID_VALUE:
                case SCard.SCardErrors.SCARD_F_COMM_ERROR:
                case SCard.SCardErrors.SCARD_F_UNKNOWN_ERROR:
                case SCard.SCardErrors.SCARD_E_INVALID_ATR:
                case SCard.SCardErrors.SCARD_E_NOT_TRANSACTED:
                case SCard.SCardErrors.SCARD_E_PCI_TOO_SMALL:
                case SCard.SCardErrors.SCARD_E_NO_SERVICE:
                case SCard.SCardErrors.SCARD_E_SERVICE_STOPPED:
                case SCard.SCardErrors.SCARD_E_UNEXPECTED:
                case SCard.SCardErrors.SCARD_E_ICC_INSTALLATION:
                case SCard.SCardErrors.SCARD_E_ICC_CREATEORDER:
                case SCard.SCardErrors.SCARD_E_UNSUPPORTED_FEATURE:
                case SCard.SCardErrors.SCARD_E_DIR_NOT_FOUND:
                case SCard.SCardErrors.SCARD_E_FILE_NOT_FOUND:
                case SCard.SCardErrors.SCARD_E_NO_DIR:
                case SCard.SCardErrors.SCARD_E_NO_FILE:
                case SCard.SCardErrors.SCARD_E_NO_ACCESS:
                case SCard.SCardErrors.SCARD_E_WRITE_TOO_MANY:
                case SCard.SCardErrors.SCARD_E_BAD_SEEK:
                case SCard.SCardErrors.SCARD_E_UNKNOWN_RES_MNG:
                case SCard.SCardErrors.SCARD_E_NO_SUCH_CERTIFICATE:
                case SCard.SCardErrors.SCARD_E_CERTIFICATE_UNAVAILABLE:
                case SCard.SCardErrors.SCARD_E_COMM_DATA_LOST:
                case SCard.SCardErrors.SCARD_E_NO_KEY_CONTAINER:
                case SCard.SCardErrors.SCARD_W_UNSUPPORTED_CARD:
                case SCard.SCardErrors.SCARD_W_UNRESPONSIVE_CARD:
                case SCard.SCardErrors.SCARD_W_UNPOWERED_CARD:
                case SCard.SCardErrors.SCARD_W_RESET_CARD:
                case SCard.SCardErrors.SCARD_W_SECURITY_VIOLATION:
                case SCard.SCardErrors.SCARD_W_EOF:
                    return UserInterfaceStrings.SmartCardErrorGeneral;
                case SCard.SCardErrors.SCARD_E_CANCELLED:
                case SCard.SCardErrors.SCARD_E_SYSTEM_CANCELLED:
                case SCard.SCardErrors.SCARD_P_SHUTDOWN:
                case SCard.SCardErrors.SCARD_W_CANCELLED_BY_USER:
                    return UserInterfaceStrings.SmartCardErrorCancelled;
                case SCard.SCardErrors.SCARD_E_NO_MEMORY:
                    return UserInterfaceStrings.SmartCardErrorNoMemory;
                case SCard.SCardErrors.SCARD_E_SHARING_VIOLATION:
                    return UserInterfaceStrings.SmartCardErrorSharingViolation;
                case SCard.SCardErrors.SCARD_E_NO_SMARTCARD:
                case SCard.SCardErrors.SCARD_W_REMOVED_CARD:
                    return UserInterfaceStrings.SmartCardErrorNoSmartCard;
                case SCard.SCardErrors.SCARD_E_UNKNOWN_READER:
                case SCard.SCardErrors.SCARD_E_READER_UNAVAILABLE:
                case SCard.SCardErrors.SCARD_E_READER_UNSUPPORTED:
                case SCard.SCardErrors.SCARD_E_NO_READERS_AVAILABLE:
                    return UserInterfaceStrings.SmartCardErrorReaderError;
                case SCard.SCardErrors.SCARD_E_UNKNOWN_CARD:
                    return UserInterfaceStrings.SmartCardErrorUnrecognisedCard;
                case SCard.SCardErrors.SCARD_E_NOT_READY:
                case SCard.SCardErrors.SCARD_E_SERVER_TOO_BUSY:
                    return UserInterfaceStrings.SmartCardErrorNotReady;
                default:
                    return err.ToString();
            }
        }

        /// <summary>
        /// Signs the data.
        /// </summary>
        /// <param name="cert">The pCertificate</param>
        /// <param name="dataToSign">Data to sign</param>
        /// <returns>The signed data - null if there is a failure</returns>
        public string SignData(IntPtr cert, byte[] dataToSign)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSignData, "SmartCardSignData");
            string Signature = null;
            // Builds a CryptSignMessage request that signs one buffer with SHA-1 using the given
            // certificate context and embeds that certificate in the PKCS#7 output. Returns the
            // encoded message as Base64, or null when the native call reports failure.
            Win32CryptoAPI.CRYPT_SIGN_MESSAGE_PARA pParams = new Win32CryptoAPI.CRYPT_SIGN_MESSAGE_PARA();
            IntPtr[] pbToBeSignedDataBlob = new IntPtr[1];

            try
            {
                // cbSize must hold the marshalled size of the structure so the native side reads
                // the right layout.
                pParams.cbSize = Marshal.SizeOf(pParams);
                pParams.dwMsgEncodingType = Win32CryptoAPI.X509_ASN_ENCODING | Win32CryptoAPI.PKCS_7_ASN_ENCODING;
                pParams.pSigningCert = cert;
                pParams.HashAlgorithm.pszObjId = Win32CryptoAPI.szOID_OIWSEC_sha1;
                pParams.HashAlgorithm.Parameters.cbData = 0;
                pParams.HashAlgorithm.Parameters.pbData = IntPtr.Zero;
                // rgpMsgCert must point to an array of certificate-context pointers, so one
                // pointer-sized block is allocated for the single entry.
                pParams.cMsgCert = 1;
                pParams.rgpMsgCert = Marshal.AllocHGlobal(Marshal.SizeOf(pParams.rgpMsgCert));

                // The loop writes the pointer value low byte first into that block, e.g. in a
                // 64-bit process 0x12345678 becomes bytes 78 56 34 12 00 00 00 00, forming the
                // one-element array that cMsgCert = 1 describes.
                UInt64 myTest = (UInt64)cert;
                byte[] ipArray = new byte[Marshal.SizeOf(cert)];
                for (int i = 0; i < Marshal.SizeOf(cert); i++)
                {
                    ipArray[i] = (byte)(myTest & 0xFF);
                    myTest >>= 8;
                }
                Marshal.Copy(ipArray, 0, pParams.rgpMsgCert, Marshal.SizeOf(cert));

                // Every unused count is zero and every unused array pointer is null, so no
                // authenticated or unauthenticated attributes, CRLs or extra hash data are sent.
                pParams.cAuthAttr = 0;
                pParams.dwInnerContentType = 0;
                pParams.cMsgCrl = 0;
                pParams.cUnauthAttr = 0;
                pParams.dwFlags = 0;
                pParams.pvHashAuxInfo = IntPtr.Zero;
                pParams.rgUnauthAttr = IntPtr.Zero;
                pParams.pvHashAuxInfo = IntPtr.Zero;
                pParams.rgpMsgCrl = IntPtr.Zero;
                pParams.rgAuthAttr = IntPtr.Zero;

                // Output capacity in bytes. CryptSignMessage overwrites cbSignedBlob with the real
                // length, which is why only that many bytes are Base64-encoded below; a signed
                // message larger than this makes the call fail and the method return null.
                uint cbSignedBlob = 30000;
                byte[] pbSignedBlob = new byte[cbSignedBlob];

                // The content is copied to unmanaged memory and passed as parallel one-element
                // arrays of pointers and lengths, matching the message count of 1.
                pbToBeSignedDataBlob[0] = Marshal.AllocHGlobal(dataToSign.Length);
                Marshal.Copy(dataToSign, 0, pbToBeSignedDataBlob[0], dataToSign.Length);

                int[] cbToBeSignedDataBlob = new int[1] { dataToSign.Length };

                if (Win32CryptoAPI.CryptSignMessage(ref pParams,
                        false,      // Return  the signed message included in the signed message 
                        1,           // Just one UTF-8 message string
                       pbToBeSignedDataBlob,
                        cbToBeSignedDataBlob,
                        pbSignedBlob,
                        ref cbSignedBlob) == true)
                {
                    Signature = Convert.ToBase64String(pbSignedBlob, 0, ((int)cbSignedBlob));
                }
                else
                {
                    int err = Marshal.GetLastWin32Error();
                }
            }
            finally
            {
                // Free the handles
                if (pParams.rgpMsgCert != IntPtr.Zero)
                {
                    // The finally block frees both HGlobal blocks even if marshalling or the
                    // native call throws; the zero checks skip entries that were never allocated.
                    Marshal.FreeHGlobal(pParams.rgpMsgCert);
                }
                if (pbToBeSignedDataBlob != null)
                {
                    for (int i = 0; i < pbToBeSignedDataBlob.Length; i++)
                    {
                        if (pbToBeSignedDataBlob[i] != IntPtr.Zero)
                        {
                            Marshal.FreeHGlobal(pbToBeSignedDataBlob[i]);
                        }
                    }
                }
            }
            return Signature;

        }

        /// <summary>
        /// Gets the SMIME response.
        /// </summary>
        /// <param name="signedData">The signed data.</param>
        /// <returns>the SMIME response as a string - null if thre is a failure</returns>
        public string GetSMIMEResponse(string signedData)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetSMIMEResponse, "SmartCardGetSMIMEResponse");
            // Wraps the Base64 signature from SignData in an attachment-style S/MIME header block
            // for smime.p7m, then Base64-encodes the whole text again, so the caller gets the
            // complete MIME message in encoded form.
            string mimeMessage =
                "MIME-Version: 1.0\r\n" +
                "Content-Disposition: attachment; filename=\"smime.p7m\"\r\n" +
                "Content-Type: application/x-pkcs7-mime; name=\"smime.p7m\"\r\n" +
                "Content-Transfer-Encoding: base64\r\n" +
                "\r\n" +
                signedData + "\r\n" +
                "\r\n";

            // Each char is cast to one byte, keeping only its low 8 bits; the fixed headers and
            // any Base64 input are ASCII, so each character keeps its value, e.g. 'M' (0x4D) stays
            // 0x4D.
            byte[] asciiBytes = new byte[mimeMessage.Length];
            for (int i = 0; i < mimeMessage.Length; i++)
            {
                asciiBytes[i] = (byte)mimeMessage[i];
            }

            return Convert.ToBase64String(asciiBytes);
        }

        /// <summary>
        /// Closes the S card context.
        /// </summary>
        /// <param name="hSC">The h SC.</param>
        public static void CloseSCardContext(ref IntPtr hSC)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardCloseSCardContext, "SmartCardCloseSCardContext");
            // Releases only a non-zero context and zeroes the caller's variable through ref, so a
            // second call on the same variable does nothing.
            if (hSC != IntPtr.Zero)
            {
                SCard.SCardReleaseContext(hSC);
                hSC = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Selects the smartcard.
        /// </summary>
        /// <param name="hSC">The smartcard handle</param>
        /// <returns>true if the smartcard selection was a success</returns>
        public bool SelectSmartcard(IntPtr hSC)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSelectSmartcard, "SmartCardSelectSmartcard");
            // Shows the Windows card-selection dialog over the given context with minimal UI, and
            // returns true only when SCardUIDlgSelectCard reports success.
            SCard.SCardErrors errorVal = SCard.SCardErrors.SCARD_S_SUCCESS;
            Win32CryptoAPI.OPENCARDNAME_EX openCardName = new Win32CryptoAPI.OPENCARDNAME_EX();
            // dwStructSize must be set before the call so the API accepts the structure; the card
            // and reader name buffers are sized by nMaxCard and nMaxRdr.
            openCardName.dwStructSize = Marshal.SizeOf(openCardName);
            openCardName.hSCardContext = hSC;
            openCardName.nMaxCard = 256;
            openCardName.lpstrCard = Marshal.AllocHGlobal(openCardName.nMaxCard);
            openCardName.nMaxRdr = 256;
            openCardName.lpstrRdr = Marshal.AllocHGlobal(openCardName.nMaxRdr);
            openCardName.dwFlags = Win32CryptoAPI.OpenCardSearchCriteria.SC_DLG_MINIMAL_UI;


            errorVal = Win32CryptoAPI.SCardUIDlgSelectCard(ref openCardName);
            if (SCard.SCardErrors.SCARD_S_SUCCESS != errorVal)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Starts listening to the card state.
        /// </summary>
        public void StartListening()
        {
            // Re-snapshots the reader and reloads the timeout before re-arming the flag; it does
            // not run Listen, which blocks and is started separately by the caller.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardStartListening, "SmartCardStartListening");
            InitialiseSmartCard();
            listen = true;
        }

        /// <summary>
        /// Stops listening to the card state.
        /// </summary>
        public void StopListening()
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardStopListening, "SmartCardStopListening");
            // Only clears the flag; a Listen loop already inside Poll finishes that pass first.
            listen = false;
        }

        /// <summary>
        /// Provides support for selecting the certificate(s) to use
        /// </summary>
        /// <param name="store">Store from which certificate will be chosen</param>
        /// <returns>
        /// The chose certificate
        /// </returns>
        public X509Certificate2 SelectSmartcardCertificate(X509Store store)
        {
            // Shows the CryptoAPI certificate picker over the open store's native handle, then
            // wraps the returned context in X509Certificate2. The store must be open so
            // StoreHandle is valid, and a zero context from a cancelled dialog is passed to the
            // constructor unchanged.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSelectSmartcardCertificateManaged, "SmartCardSelectSmartcardCertificateManaged");

            IntPtr pCertContext = IntPtr.Zero;
            IntPtr storeHandle = IntPtr.Zero;

            storeHandle = store.StoreHandle;
            pCertContext = Win32CryptoAPI.CryptUIDlgSelectCertificateFromStore(storeHandle, IntPtr.Zero, "CryptoIdentityAgent", "SelectSmartcardCertificate", 0, 0, IntPtr.Zero);
            return new X509Certificate2(pCertContext);
        }

        /// <summary>
        /// Called when [completesmartcardremove].
        /// </summary>
        private void OnCompleteSmartcardRemove()
        {
            // Handlers run synchronously on the polling thread, so a slow handler delays the next
            // status wait; the arguments carry only the state, with Reader left unset.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardOnCompleteSmartcardRemove, "SmartCard: OnCompleteSmartcardRemove Listener:" + (CardRemovedEvent != null).ToString());

            if (CardRemovedEvent != null)
            {
                SmartCardReaderEventArgs args = new SmartCardReaderEventArgs();
                args.State = EventType.CardRemoved;
                CardRemovedEvent(this, args);
            }
        }

        /// <summary>
        /// Called when [completesmartcardinsert].
        /// </summary>
        private void OnCompleteSmartcardInsert()
        {
            // Raised from Poll when a removed or reader-removed state is followed by an inserted
            // card.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardOnCompleteSmartcardInsert, "SmartCard: OnCompleteSmartcardInsert Listener:" + (CardInsertedEvent != null).ToString());

            if (CardInsertedEvent != null)
            {
                SmartCardReaderEventArgs args = new SmartCardReaderEventArgs();
                args.State = EventType.CardInserted;
                CardInsertedEvent(this, args);
            }
        }

        /// <summary>
        /// Called when [completesmartcardreaderinsert].
        /// </summary>
        private void OnCompleteSmartcardReaderInsert()
        {
            // Raised from Poll when the previous state was reader-removed and a card state
            // follows, before any CardInserted of the same pass.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardOnCompleteSmartcardReaderInsert, "SmartCard: OnCompleteSmartcardReaderInsert Listener:" + (CardReaderInsertedEvent != null).ToString());

            if (CardReaderInsertedEvent != null)
            {
                SmartCardReaderEventArgs args = new SmartCardReaderEventArgs();
                args.State = EventType.CardReaderInserted;
                CardReaderInsertedEvent(this, args);
            }
        }

        /// <summary>
        /// Called when [completesmartcardreaderremove].
        /// </summary>
        private void OnCompleteSmartcardReaderRemove()
        {
            // Raised from Poll when a card state is followed by reader-removed.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardOnCompleteSmartcardReaderRemove, "SmartCard: OnCompleteSmartcardReaderRemove Listener:" + (CardReaderRemovedEvent != null).ToString());

            if (CardReaderRemovedEvent != null)
            {
                SmartCardReaderEventArgs args = new SmartCardReaderEventArgs();
                args.State = EventType.CardReaderRemoved;
                CardReaderRemovedEvent(this, args);
            }
        }

        /// <summary>
        /// Gets the state of the card
        /// </summary>
        /// <param name="timeout">The timeout period for cards to become ready</param>
        /// <param name="currState">The curr state.</param>
        /// <returns>
        /// The state of the card
        /// </returns>
        private uint GetCardState(uint timeout, uint currState)
        {
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetCardState, "SmartCardGetCardState");
            // Opens a user-scope context, waits once on this reader's state record and releases
            // the context, so each call uses a fresh context. Returns the event state on success
            // and 0 on timeout, and throws SmartCardException for any other result, including a
            // failed context.
            uint eventState = 0;
            IntPtr hSC = IntPtr.Zero;
            SCard.SCardErrors errorVal = SCard.SCardErrors.SCARD_S_SUCCESS;
            try
            {
                errorVal = SCard.SCardEstablishContext(SCard.SCardScope.SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, ref hSC);
                if (SCard.SCardErrors.SCARD_S_SUCCESS != errorVal)
                {
                    throw new SmartCardException(errorVal.ToString(), errorVal);
                }
                // The record's current state is set to the caller's last seen word so the wait
                // starts from it; the reported status comes back in dwEventState and Poll passes
                // it in as currState next time.
                if (currState != cardstate.dwCurrentState)
                {
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetCardState, String.Format("SmartCardGetCardStatecurrentState overwritten with {0:x}", currState));
                    cardstate.dwCurrentState = currState;
                }
                // One entry in the reader-state array; the call blocks up to timeout milliseconds
                // for a change from dwCurrentState.
                errorVal = SCard.SCardGetStatusChange(hSC, timeout, ref cardstate, 1);
                if (SCard.SCardErrors.SCARD_S_SUCCESS == errorVal)
                {
                    eventState = cardstate.dwEventState;
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetCardState, String.Format("SmartCardGetCardStategot state: 0x{0:x}", eventState));
                }
                else if (SCard.SCardErrors.SCARD_E_TIMEOUT == errorVal)
                {
                    // A timeout is not an error: eventState stays 0, which Poll reads as no
                    // change.
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetCardState, String.Format("SmartCardGetCardStateTIMED-OUT ", eventState));
                }
                else
                {
                    Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetCardState, String.Format("SmartCardGetCardStateError ", errorVal));
                    throw new SmartCardException(errorVal.ToString(), errorVal);
                }
            }
            finally
            {
                // Released on every path, including the throws above, so no context stays open
                // between polls.
                if (IntPtr.Zero != hSC)
                {
                    SCard.SCardReleaseContext(hSC);
                    hSC = IntPtr.Zero;
                }
            }

            return eventState;
        }
        /// <summary>
        /// Gets the reader names.
        /// </summary>
        /// <param name="hSC">The h SC.</param>
        /// <returns>A list of card reader names</returns>
        public static List<string> GetReaderNames(IntPtr hSC)
        {

            List<string> readernames = new List<string>();
            byte[] pmszReaders = null;
            uint pcch = 0;

            // Two-call pattern: first with no buffer to learn the length pcch, then with a buffer
            // of that size. A failed first call returns an empty list rather than throwing, while
            // a failed second call throws.
            SCard.SCardErrors Errors = SCard.SCardListReaders(hSC, null, pmszReaders, ref pcch);
            if (!Errors.Equals(SCard.SCardErrors.SCARD_S_SUCCESS))
            {
                // No smart card reader found or an error occured
            }
            else if (pcch > 0)
            {
                pmszReaders = new byte[pcch];

                Errors = SCard.SCardListReaders(hSC, null, pmszReaders, ref pcch);

                if (!Errors.Equals(SCard.SCardErrors.SCARD_S_SUCCESS))
                {
                    throw new SmartCardException(Errors.ToString(), Errors);
                }

                // Cuts the multi-string at each null that ends a non-empty name, each name keeping
                // its trailing null. For bytes A,0,B,0,0 with pcch 5: the null at 1 yields "A\0"
                // and szStart 2, the null at 3 yields "B\0" and szStart 4, and the final null at 4
                // is skipped because szPos equals szStart.
                int szStart = 0;
                int szPos = 0;
                while (szPos < pcch)
                {
                    if (0 == pmszReaders[szPos] && szPos > szStart)
                    {
                        szPos++;

                        // Decodes szStart up to szPos as UTF-8; szPos was already advanced past
                        // the null byte, so it is part of the name.
                        string csReader = System.Text.Encoding.UTF8.GetString(pmszReaders, szStart, szPos - szStart);
                        readernames.Add(csReader);
                        szStart = szPos;
                    }
                    else
                    {
                        szPos++;
                    }
                }
            }
            return readernames;
        }

        /// <summary>
        /// Gets the S card context.
        /// </summary>
        /// <returns>The smart card context</returns>
        internal static IntPtr GetSCardContext()
        {
            // Returns IntPtr.Zero instead of throwing when no context can be made; a non-zero
            // result belongs to the caller, who releases it with CloseSCardContext.
            Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardGetSCardContext, "SmartCardGetSCardContext");
            SCard.SCardErrors errorVal = SCard.SCardErrors.SCARD_S_SUCCESS;
            IntPtr hSC = IntPtr.Zero; // Handle to the smartcard context  
            errorVal = SCard.SCardEstablishContext(SCard.SCardScope.SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, ref hSC);
            if (SCard.SCardErrors.SCARD_S_SUCCESS != errorVal)
            {
                return IntPtr.Zero;
            }
            return hSC;
        }

        /// <summary>
        /// Perform application-defined tasks associated with freeing, releasing, or resetting unmanaged resources.
        /// </summary>
        public void Dispose()
        {
            // The reader-name pointer in cardstate is released with FreeHGlobal and then zeroed,
            // so a second Dispose does nothing.
            if (cardstate.szReader != IntPtr.Zero)
            {
                //Free the memory for the reader
                Marshal.FreeHGlobal(cardstate.szReader);
                cardstate.szReader = IntPtr.Zero;
            }
        }

        /// <summary>
        /// Gets the serial number.
        /// </summary>
        /// <returns>A stirng containing the smart card serial number</returns>
        public string GetSerialNumber()
        {
            // Connects to ReaderName in direct share mode with no preferred protocol, which
            // addresses the reader without needing a usable card, then reads the vendor IFD serial
            // number attribute. Returns the ASCII text without trailing nulls, or an empty string
            // when connecting or the read fails.
            IntPtr cardHandle = IntPtr.Zero;
            IntPtr activeProtocol = IntPtr.Zero;
            IntPtr hSC = GetSCardContext();

            SCard.SCardErrors result = SCard.SCardConnect(hSC, ReaderName, (uint)SCard.SCardShareMode.SCARD_SHARE_DIRECT, 0, ref cardHandle, ref activeProtocol);

            if (result.Equals(SCard.SCardErrors.SCARD_S_SUCCESS))
            {

                byte[] sAttr = new byte[0];
                IntPtr pcbAttrLen = IntPtr.Zero;

                // The first call gives the length, the second the serial number.
                SCard.SCardGetAttrib(cardHandle, (uint)SCard.SCard_Attr_VendorIfdSerialNo.SCARD_ATTR_VENDOR_IFD_SERIAL_NO, sAttr, ref pcbAttrLen);
                // The length reported by the first call sizes the buffer; the second call may
                // update pcbAttrLen again, and only that many bytes are decoded.
                sAttr = new byte[pcbAttrLen.ToInt32()];
                if (SCard.SCardGetAttrib(cardHandle, (uint)SCard.SCard_Attr_VendorIfdSerialNo.SCARD_ATTR_VENDOR_IFD_SERIAL_NO, sAttr, ref pcbAttrLen) == SCard.SCardErrors.SCARD_S_SUCCESS)
                    return Encoding.ASCII.GetString(sAttr, 0, pcbAttrLen.ToInt32()).TrimEnd('\0');
            }
            return string.Empty;
        }
    }
}
