/*
 * Declares P/Invoke signatures for CryptoAPI, certificate store, certificate dialog and smart card
 * dialog functions, together with the constants, structures and enums they take. SmartCardSigning
 * uses this sequence: CryptAcquireContext opens the card's provider, CryptGetProvParam with
 * PP_USER_CERTSTORE reads its certificate store, CryptSetProvParam with PP_KEYEXCHANGE_PIN enters
 * the PIN, and CryptReleaseContext and CertCloseStore free the handles. Every import sets
 * SetLastError, so callers must read Marshal.GetLastWin32Error straight after the call. Structures
 * use the default sequential layout, so their field order must stay identical to the native
 * definitions.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace GARRADEX.SmartCardandCrypto
{
  /// <summary> 
  /// This class wraps the Microsoft CryptoAPI and all the structure that it uses. 
  /// </summary> 
  public class Win32CryptoAPI
  {
    #region Constants

    /// <summary>
    /// Provider name passed to CryptAcquireContext; it must match the registered provider name
    /// exactly.
    /// </summary>
    public const String MS_SCARD_PROV = @"Microsoft Base Smart Card Crypto Provider";
    public const String GA_SCARD_PROV = @"Gemalto Classic Card CSP";

    // "Security Algorithms for Systems Using ASN.1 [ISO8825]" of the Joint Working Group for Open Systems 
    // Interconnection Twenty-One of the International Electrotechnical Commission and the International 
    // Telegraph and Telephone Consultative Committee (CCITT). 
    public const String szOID_OIWSEC_sha1 = "1.3.14.3.2.26";

    /// <summary>
    /// Certificate and message encodings are ORed together when a call needs both, e.g. 0x00000001
    /// | 0x00010000 = 0x00010001.
    /// </summary>
    public const uint X509_ASN_ENCODING = 0x00000001;
    public const uint PKCS_7_ASN_ENCODING = 0x00010000;
    public const uint CERT_FIND_ANY = 0;

    #endregion

    #region Unsafe CryptoAPI Functions

    // Close Certificate store
    [DllImport("Crypt32.dll", SetLastError = true, CharSet = CharSet.Auto)]
    public static extern bool CertCloseStore(IntPtr hCertStore, uint dwFlags);

    /// <summary>
    /// Returns a certificate context or IntPtr.Zero when nothing more matches. Passing the previous
    /// result as pPrevCertContext continues the enumeration, and the API frees that previous
    /// context.
    /// </summary>
    [DllImport("Crypt32.dll", SetLastError = true, CharSet = CharSet.Auto)]
    public static extern IntPtr CertFindCertificateInStore(IntPtr hCertStore,
              uint dwCertEncodingType, uint dwFindFlags, uint dwFindType,
                            IntPtr pvFindPara, IntPtr pPrevCertContext);

    /// <summary>
    /// Usually called twice: first with a null pbSignedBlob to learn the size in pcbSignedBlob,
    /// then with a buffer of that size. rgpbToBeSigned and rgcbToBeSigned are parallel arrays of
    /// cToBeSigned entries.
    /// </summary>
    [DllImport("Crypt32.dll", SetLastError = true)]
    public static extern bool CryptSignMessage(
        ref CRYPT_SIGN_MESSAGE_PARA pSignPara,
        bool fDetachedSignature,
        uint cToBeSigned,
        IntPtr[] rgpbToBeSigned,
        Int32[] rgcbToBeSigned,
        byte[] pbSignedBlob,
        ref uint pcbSignedBlob);

    #region AdvAPI32

    /// <summary>
    /// pszContainer may be a reader path such as \\.\ReaderName\ (the form SmartCardSigning
    /// builds). A handle written to hProv must later be released with CryptReleaseContext.
    /// </summary>
    [DllImport("Advapi32.dll", CharSet = CharSet.Auto, SetLastError = true)]
    public static extern bool CryptAcquireContext(ref IntPtr hProv,
                string pszContainer, string pszProvider,
                        ProvType dwProvType, ProviderFlags dwFlags);

    /// <summary>
    /// dwFlags must be zero.
    /// </summary>
    [DllImport("advapi32.dll", SetLastError = true)]
    public static extern bool CryptReleaseContext(IntPtr hProv, uint dwFlags);

    /// <summary>
    /// The overloads differ only in how the output buffer is marshalled. dwDataLen holds the buffer
    /// size on input and the written size on output.
    /// </summary>
    [DllImport("Advapi32.dll", SetLastError = true)]
    public static extern bool CryptGetProvParam(IntPtr hProv,
        ProvParam dwParam, [MarshalAs(UnmanagedType.LPArray), In, Out]
              byte[] pbData, ref uint dwDataLen, uint dwFlags);

    /// <summary>
    /// This overload returns a handle such as the PP_USER_CERTSTORE store; dwDataLen is set to the
    /// pointer size beforehand.
    /// </summary>
    [DllImport("Advapi32.dll", SetLastError = true)]
    public static extern bool CryptGetProvParam(IntPtr hProv,
          ProvParam dwParam, out IntPtr pbData, ref uint dwDataLen, uint dwFlags);

    /// <summary>
    /// This overload is for ANSI string parameters such as PP_NAME.
    /// </summary>
    [DllImport("Advapi32.dll", SetLastError = true)]
    public static extern bool CryptGetProvParam(IntPtr hProv,
        ProvParam dwParam, [MarshalAs(UnmanagedType.LPStr)]
              StringBuilder pbData, ref uint dwDataLen, uint dwFlags);

    #endregion AdvAPI32

    #region CryptUI

    /// <summary>
    /// Returns the chosen certificate context, or IntPtr.Zero if the user cancels.
    /// </summary>
    [DllImport("Cryptui.dll", SetLastError = true)]
    public static extern IntPtr CryptUIDlgSelectCertificateFromStore(
                         IntPtr hCertStore, IntPtr hwnd,
                         [MarshalAs(UnmanagedType.LPTStr)]
                            string pwszTitle, [MarshalAs(UnmanagedType.LPTStr)]
                                    string pwszDisplayString,
                                uint dwDontUseColumn, uint dwFlags,
                              IntPtr pvReserved);

    #endregion CryptUI

    #endregion IMPORTS

    #region STRUCTURES

    /// <summary>
    /// A byte count paired with a pointer to unmanaged memory; the struct does not own that memory.
    /// </summary>
    public struct CRYPTOAPI_BLOB
    {
      public Int32 cbData;
      public IntPtr pbData;
    }

    /// <summary>
    /// The OID is marshalled as an ANSI string, e.g. szOID_OIWSEC_sha1.
    /// </summary>
    public struct CRYPT_ALGORITHM_IDENTIFIER
    {
      [MarshalAs(UnmanagedType.LPStr)]
      public String pszObjId;
      public CRYPTOAPI_BLOB Parameters;
    }

    /// <summary>
    /// cbSize must be set to Marshal.SizeOf of this struct before the call. HashAlgorithm is
    /// embedded inline, not referenced by a pointer.
    /// </summary>
    public struct CRYPT_SIGN_MESSAGE_PARA
    {
      public Int32 cbSize;
      public UInt32 dwMsgEncodingType;
      public IntPtr pSigningCert;
      public CRYPT_ALGORITHM_IDENTIFIER HashAlgorithm;
      public IntPtr pvHashAuxInfo;
      public Int32 cMsgCert;
      public IntPtr rgpMsgCert;
      public Int32 cMsgCrl;
      public IntPtr rgpMsgCrl;
      public Int32 cAuthAttr;
      public IntPtr rgAuthAttr;
      public Int32 cUnauthAttr;
      public IntPtr rgUnauthAttr;
      public uint dwFlags;
      public int dwInnerContentType;
    }

    #region ENUMS

    public enum CertFind : uint
    {
      CERT_FIND_ANY = 0
    }

    /// <summary>
    /// Same value as ProvParam.PP_KEYEXCHANGE_PIN.
    /// </summary>
    public enum CryptSetProvParamVals : uint
    {
      PP_KEYEXCHANGE_PIN = 32
    }

    /// <summary>
    /// The CRYPT_ and X509_ names share the same bits, so combining them yields the same flag.
    /// </summary>
    [Flags]
    public enum EncodingTypes : uint
    {
      CRYPT_ASN_ENCODING = 0x00000001,
      CRYPT_NDR_ENCODING = 0x00000002,
      X509_ASN_ENCODING = 0x00000001,
      X509_NDR_ENCODING = 0x00000002,
      PKCS_7_ASN_ENCODING = 0x00010000,
      PKCS_7_NDR_ENCODING = 0x00020000
    }


    /// <summary>
    /// Passed by ref to SCardUIDlgSelectCard. dwStructSize must hold the struct size, and lpstrRdr
    /// must point to a buffer of nMaxRdr characters to receive the reader name.
    /// </summary>
    public struct OPENCARDNAME_EX
    {
      public Int32 dwStructSize;
      public IntPtr hSCardContext;
      public IntPtr hwndOwner;
      public OpenCardSearchCriteria dwFlags;
      public String lpstrTitle;						// Displayed at top of dialog box
      public String lpstrSearchDesc;						// Could be displayed in the dialog box
      public IntPtr hIcon;								// Displayed in the dialog box if present
      public IntPtr pOpenCardSearchCriteria;
      public IntPtr lpfnConnect;							// Do not want 
      public IntPtr pvUserData;							// Do not want
      public UInt32 dwShareMode;							// Do not want
      public UInt32 dwPreferredProtocols;
      public IntPtr lpstrRdr;								// Receives reader name 
      public Int32 nMaxRdr;							// Size of reader name buffer
      public IntPtr lpstrCard;							// Card Used by Connect - Not Required
      public Int32 nMaxCard;							// Not Required
      public UInt32 dwActiveProtocol;						// Receives active protocol
      public IntPtr hCardHandle;							// Receives connection handle
    }

    public enum OpenCardSearchCriteria : uint
    {
      SC_DLG_MINIMAL_UI = 0x00000001,
      SC_DLG_NO_UI = 0x00000002,
      SC_DLG_FORCE_UI = 0x00000004
    }

    // CryptoAPI structures given as uints, as cpp enums may be int or uints.
    public enum ProvParam : uint
    {
      PP_ENUMALGS = 1,
      PP_ENUMCONTAINERS = 2,
      PP_IMPTYPE = 3,
      PP_NAME = 4,
      PP_VERSION = 5,
      PP_CONTAINER = 6,
      PP_CHANGE_PASSWORD = 7,
      PP_KEYSET_SEC_DESCR = 8, // get/set security descriptor of keyset 
      PP_CERTCHAIN = 9, // for retrieving certificates from tokens 
      PP_KEY_TYPE_SUBTYPE = 10,
      PP_PROVTYPE = 16,
      PP_KEYSTORAGE = 17,
      PP_APPLI_CERT = 18,
      PP_SYM_KEYSIZE = 19,
      PP_SESSION_KEYSIZE = 20,
      PP_UI_PROMPT = 21,
      PP_ENUMALGS_EX = 22,
      PP_ENUMMANDROOTS = 25,
      PP_ENUMELECTROOTS = 26,
      PP_KEYSET_TYPE = 27,
      PP_ADMIN_PIN = 31,
      /// <summary>
      /// Set through the string overload of CryptSetProvParam, which supplies the PIN to the card.
      /// </summary>
      PP_KEYEXCHANGE_PIN = 32,
      PP_SIGNATURE_PIN = 33,
      PP_SIG_KEYSIZE_INC = 34,
      PP_KEYX_KEYSIZE_INC = 35,
      PP_UNIQUE_CONTAINER = 36,
      PP_SGC_INFO = 37,
      PP_USE_HARDWARE_RNG = 38,
      PP_KEYSPEC = 39,
      PP_ENUMEX_SIGNING_PROT = 40,
      PP_CRYPT_COUNT_KEY_USE = 41,
      /// <summary>
      /// The returned store handle is owned by the caller and is closed with CertCloseStore.
      /// </summary>
      PP_USER_CERTSTORE = 42,
      PP_SMARTCARD_READER = 43,
      PP_SMARTCARD_GUID = 45,
      PP_ROOT_CERTSTORE = 46,
    }

    public enum ProvType : uint
    {
      PROV_RSA_FULL = 1,
    }

    public enum ProviderFlags : uint
    {
      CRYPT_VERIFYCONTEXT = 0xF0000000,
      CRYPT_NEWKEYSET = 0x00000008,
      CRYPT_DELETEKEYSET = 0x00000010,
      CRYPT_MACHINE_KEYSET = 0x00000020,
      /// <summary>
      /// Makes the provider fail rather than show any prompt, which lets polling loops retry
      /// without blocking on user input.
      /// </summary>
      CRYPT_SILENT = 0x00000040
    }
    #endregion ENUMS
    #endregion STRUCTURES

    #region Unsafe Advanced Functions

    /// <summary>
    /// Returns the smart card error code directly instead of a bool.
    /// </summary>
    [DllImport("Scarddlg.dll", SetLastError = true)]
    public static extern SCard.SCardErrors SCardUIDlgSelectCard(ref OPENCARDNAME_EX pDlgStruc);

    [DllImport("Advapi32.dll", SetLastError = true)]
    public static extern bool CryptSetProvParam(
                    IntPtr hProv, ProvParam dwParam, IntPtr pbData, uint dwFlags);

    /// <summary>
    /// The string is sent as a null-terminated ANSI buffer, which is the form used to pass a PIN.
    /// </summary>
    [DllImport("Advapi32.dll", SetLastError = true)]
    public static extern bool CryptSetProvParam(
                    IntPtr hProv, ProvParam dwParam, [MarshalAs(UnmanagedType.LPStr)]
                            String pbData, uint dwFlags);

    #endregion Unsafe Advanced Functions
  }
}
