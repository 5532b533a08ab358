using System;
using System.Linq;
using System.Runtime.InteropServices;						// Interop servicss
using System.Xml;													// XmlDocument
using System.Security.Cryptography.X509Certificates;		// X509Certificates
using System.Security.Cryptography.Pkcs;					// ContentInfo, SignedCms, CmsSigner
using System.Text.RegularExpressions;                       // RegEx
using GARRADEX.PeldevioCrossCutter;
using static GARRADEX.PeldevioCrossCutter.Logging;

namespace GARRADEX.SmartCardandCrypto
  {
  /// <summary>
  /// This class enables digital signing by using the signing certificate on a smart card.
  /// </summary>
  public class SmartCardSigning : IDisposable
  {
    // Store smart card reader handle
    private IntPtr cspHandle = IntPtr.Zero;
    // Store handle of certificate store
    private IntPtr st = IntPtr.Zero;
    // Store certificates of store
    private X509Store certStore;
    // Store formatted reader name
    private string readerName;

    // Public read-only access to certificate store
    public X509Store CertificateStore
    {
      get
      {
        return certStore;
      }
    }

    /// <summary>
    /// Creates a signer for the given reader and loads the certificates of its card.
    /// </summary>
    /// <param name="readername">The name of the reader to retrieve the certificates.</param>
    /// <returns>The signer if certificates loaded, or null.</returns>
    public static SmartCardSigning GetSmartCardSigner(String readername)
    {
      // LOG
      Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSigningStarting, "SmartCardSigningStarting");
  
      // The instance is returned only once its certificate store has loaded; otherwise the caller
      // gets null.
      SmartCardSigning sc = new SmartCardSigning();

      // Format reader name by adding '\\.\' and a trailing '\',
      // as it is required by CryptAcquireContext.
      String formateReaderName = String.Format(@"\\.\{0}\", readername);
      // For example, "Reader 0" becomes \\.\Reader 0\ and is passed as the container name when the
      // provider is acquired.
      sc.readerName = formateReaderName;

      // Find smart card images and load certificate store
      if (!sc.GetPollForCryptoProviderAndStore(1))
        return null;

      return sc;
    }


    /// <summary>
    /// Enumerates a certificate store and determines if it contains
    /// the specified certificate subject.
    /// </summary>
    /// <returns>0 if the subject was found without duplicates.
    /// -1 if the subject was not found.
    /// 1 if duplicate certificates found with the subject supplied</returns>
    public int CheckCert(SmartCardSigning comp, String certificateSubject)
    {
      Boolean found = false;
      Boolean duplicatefound = false;
      int result = -1;

      foreach (X509Certificate2 cert in comp.certStore.Certificates)
      {
        // This is an exact, case-sensitive match on the whole subject string, so a null subject
        // never matches and gives -1.
        if (cert.Subject.Equals(certificateSubject))
        {
          found = true;
        }


        // The outer loop walks comp's store and this loop walks this instance's store. A repeated
        // subject sets duplicatefound even when it differs from certificateSubject.
        foreach (X509Certificate2 cert1 in certStore.Certificates)
        {
          if (cert1.Subject.Equals(cert.Subject))
          {

            // Comparing serial numbers stops a certificate from counting as its own duplicate.
            if (!cert1.SerialNumber.Equals(cert.SerialNumber))
            {
              duplicatefound = true;
            }
          }
        }

      }


      // -1 is returned whenever the subject is absent, whether or not duplicates exist.
      if (found == true && duplicatefound == false)
      {
        result = 0;
      }
      else if (found == true)
      {
        if (duplicatefound == true)
        {
          result = 1;
        }
      }

      return result;
    }

    /// <summary>
    /// Enters and/or sets the pin on the smart card.
    /// </summary>
    /// <param name="thePIN">The PIN.</param>
    public void SetSmartCardPIN(String thePIN)
    {
      // LOG
      Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSigningSetSmartCardPIN, "SmartCardSigningSetSmartCardPIN");
      
      // Enter / set PIN 
      if (!Win32CryptoAPI.CryptSetProvParam(cspHandle,
                Win32CryptoAPI.ProvParam.PP_KEYEXCHANGE_PIN,
                                  thePIN,
                                          0))
      {
        // This must be read straight after the call, which declares SetLastError, before any other
        // call can overwrite it.
        SCard.SCardErrors error = 
              (SCard.SCardErrors)(uint)Marshal.GetLastWin32Error();
        throw new SmartCardException("Error occurred when checking pin on the SmartCard " + error.ToString(), error);
      }
      
    }

    /// <summary>
    /// Signs the message with the RSA private key on the smart card.
    /// </summary>
    /// <param name="data">The base64 encoded string representing the value to be signed.</param>
    /// <param name="cert">The signing certificate.</param>
    /// <param name="uid">The UID associated with the key (to use as KeyInfo)</param>
    /// <returns>The base64 encoded signature</returns>
    public String SignData(String data, X509Certificate2 cert, out String uid)
    {
      // LOG
      Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSigningSignData, "SmartCardSigningSignData");
      
      // The out parameter is set before the early null return so that it is always assigned.
      uid = null;

      // convert message into a bytes array
      byte[] contentBytes = Convert.FromBase64String(data);

      // store the cert 
      X509Certificate2 certificate = cert;
      // The data is decoded first, so invalid base64 throws FormatException even when cert is
      // null.
      if (certificate == null)
        return null;

      // Retrieve user id
      string str = certificate.SubjectName.Name;
      // This takes the text after the first "CN=" up to the next comma or the end. For example,
      // "CN=User1, O=Org" gives "User1".
      Regex reg1 = new Regex("(?<=CN=).*?(?=,|$)");
      Match match1 = reg1.Match(str);

      // Pre .net 3.5 SP1 the LDAP parser behind the X500DistinguishedName
      // string cannot handle Non US-ASCII characters.
      // Instead we can use regular expression to get the right value.
      if (match1 != null)
      {
        // With no CN, Match returns an unsuccessful match whose Value is empty, so uid becomes an
        // empty string rather than null.
        uid = match1.Value;
      }


      // Sign the CMS/PKCS #7 message
      // cannot set encoding of the ContentInfo to any specific
      //because we are using Least Privileged Code 
      ContentInfo contentInfo = new ContentInfo(contentBytes);
      // false makes the signature attached, so the content is embedded in the encoded message.
      SignedCms signedCms = new SignedCms(contentInfo, false);
      CmsSigner cmsSigner = new CmsSigner(SubjectIdentifierType.IssuerAndSerialNumber, certificate);
      // Only the signing certificate is embedded, not its chain.
      cmsSigner.IncludeOption = X509IncludeOption.EndCertOnly;
      // This needs the certificate's private key and throws CryptographicException if the key
      // can't be used.
      signedCms.ComputeSignature(cmsSigner);

      // Encode the CMS/PKCS #7 message
      // return encoded 
      return Convert.ToBase64String(signedCms.Encode(), Base64FormattingOptions.InsertLineBreaks);
    }

    /// <summary>
    /// Cleans up certificates when class instance is destoyed.
    /// </summary>
    public void Dispose()
    {
      // LOG
      try
      {
        Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSigningDispose, "SmartCardSigningDispose");
      }
      catch
      {
        // If there is a problem with the logger, then we dont want to stop the application from death.
      }

      // The empty try puts the release in a finally block, which a thread abort cannot interrupt
      // part-way.
      try
      {
      }
      finally
      {
        // Each handle is zeroed after release, so a second Dispose does nothing.
        if (cspHandle != IntPtr.Zero)
        {
          Win32CryptoAPI.CryptReleaseContext(cspHandle, 0);
          cspHandle = IntPtr.Zero;
        }
        if (st != IntPtr.Zero)
        {
          Win32CryptoAPI.CertCloseStore(st, 0);
          st = IntPtr.Zero;
        }
        // Close the certificate store.
        if (certStore != null)
        {
          certStore.Close();
          certStore = null;
        }
      }
    }

    /// <summary>
    /// Polls for the crypto provider and certificate store and times out after a timeout in seconds
    /// </summary>
    private bool GetPollForCryptoProviderAndStore(int timeout)
    {

      // LOG
      Logger.LogData(System.Diagnostics.TraceEventType.Verbose, EventId.SmartCardSigningGetPollForCryptoProviderAndStore, "SmartCardSigningGetPollForCryptoProviderAndStore");

      // The deadline is this moment plus timeout seconds, and time spent inside the API calls
      // counts against it.
      DateTime timeoutdateandtime = DateTime.Now;

      int sleepTime = 20;
      this.st = IntPtr.Zero;
      int lastError;
      System.Diagnostics.Stopwatch testTimer = new System.Diagnostics.Stopwatch();



      // Poll until timeout
      while (DateTime.Now < timeoutdateandtime.AddSeconds(timeout))
      {

        // Optimisation Note! 
        // using Microsoft provider instead of the CSP gives a
        // major boost to app performance as it doesnt need
        // to prime the card.

        // Retrieve the smart card provider.
        testTimer.Start();
        // The return value is ignored. Success is judged only by whether a store handle comes
        // back. CRYPT_SILENT makes the call fail rather than show UI.
        Win32CryptoAPI.CryptAcquireContext(ref this.cspHandle,
                                               this.readerName,
                                        @"Microsoft Base Smart Card Crypto Provider",
                                           Win32CryptoAPI.ProvType.PROV_RSA_FULL,
                                 Win32CryptoAPI.ProviderFlags.CRYPT_SILENT);

        lastError = Marshal.GetLastWin32Error();
        testTimer.Stop();

        StaticLog.Log(MessageType.Information, "Signing: Acquire context took {0:#,000}ms", testTimer.ElapsedMilliseconds);
        testTimer.Reset();

        if (lastError != 0)
        {
          StaticLog.Log(MessageType.Error, "Signing: Acquire context resulted in error {0}", lastError);
        }

        /////////////////////////////////////////////////////////////


        // Retrieve handle of certificate store.
        uint iLen = (uint)Marshal.SizeOf(this.st);

        // iLen is the pointer size, 4 or 8 bytes, which matches the store handle written to st.
        testTimer.Start();
        Win32CryptoAPI.CryptGetProvParam(this.cspHandle,
                          Win32CryptoAPI.ProvParam.PP_USER_CERTSTORE,
                                       out this.st,
                                       ref iLen,
                                       0);

        lastError = Marshal.GetLastWin32Error();
        testTimer.Stop();

        StaticLog.Log(MessageType.Information, "Signing: Read certificates took {0:#,000}ms", testTimer.ElapsedMilliseconds);
        testTimer.Reset();

        if (lastError != 0)
        {
          StaticLog.Log(MessageType.Error, "Signing: Read certificates resulted in error {0}", lastError);
        }
        

        // Releasing the context here stops each failed attempt from leaking a provider handle
        // before the next acquire.
        if (this.st == IntPtr.Zero)
        {
          // Clear up as we go again.
          Win32CryptoAPI.CryptReleaseContext(cspHandle, 0);
          cspHandle = IntPtr.Zero;
        }
        else
        {
          if (this.st != IntPtr.Zero)
          {
            // Create a certificate store instance and 
            // initialise it from st store handle.
            this.certStore = new X509Store(this.st);

            // clean up the handle
            // cleanup Certificate store
            if (this.st != IntPtr.Zero)
            {
              // The handle is zeroed so Dispose won't close it again. cspHandle stays open on
              // success because SetSmartCardPIN uses it.
              Win32CryptoAPI.CertCloseStore(this.st, 0);
              this.st = IntPtr.Zero;
            }
          }

          // Found OK.
          return true;
        }

        // The thread waits 20 ms only after a failed attempt.
        System.Threading.Thread.Sleep(sleepTime);
      }

      // we didnt find anything after the timeout.
      return false;

    }

  }
}
