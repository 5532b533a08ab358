using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.SmartCardandCrypto
{
    /// <summary>
    /// Issuer allow-list read once per process, in the static constructor. A configuration change
    /// only applies to a new process.
    /// </summary>
    public static class FilterByIssuer
    {
        private static string[] issuerList;

        static FilterByIssuer()
        {
            // Each entry is compared with X509Certificate2.IssuerName.Name, so it must be the full
            // distinguished name, formatted exactly as that property returns it.
            issuerList = ConfigReader.GetStringArray(ConfigurationKeys.TrustedCertificateIssuers);

            // If the IssuerList contains one item which is '*', set it as null, as else logic in the Matches function will reject any
            // certificate whereas all certificates should return true when the identifier '*' is defined.
            if ((issuerList.Length.Equals(1)) && (issuerList[0].Equals("*")))
            {
                // Only a list whose sole entry is '*' means any issuer. A '*' among other entries
                // is compared as a literal issuer name.
                issuerList = null;
            }
        }

        #region Public Methods

        /// <summary>
        /// Tests a Certificate against the Issuer List. If the list is null, always returns true. Otherwise it returns true when the certificate's Issuer Name
        /// is contained in the Issuer List.
        /// </summary>
        /// <param name="certificate">The certificate to test.</param>
        /// <returns>True if the Issuer List is null, or the certificate's Issuer Name is contained in the Issuer List</returns>
        public static bool Matches(X509Certificate2 certificate)
        {
            var result = false;

            //If the Issuer List is null then the ConfigKey contained the special identifier "*" and any certificate will do.
            if (issuerList != null)
            {
                // This is an exact, case-sensitive string comparison. For example, "CN=A, O=B"
                // does not match an issuer formatted as "CN=A,O=B".
                if (issuerList.Contains(certificate.IssuerName.Name))
                {
                    result = true;
                }
            }
            else
            {
                result = true;
            }

            return result;
        }

        /// <summary>
        /// Filters a X509Certificate2Collection against the Issuer List.
        /// </summary>
        /// <param name="collection">The X509Certificate2Collection to test.</param>
        /// <returns>A list of X509Certificate2 certificates where the certificate's Issuer name is contained in the Issuer List</returns>
        public static List<X509Certificate2> FilterCollection(X509Certificate2Collection collection)
        {
            var returnList = new List<X509Certificate2>();

            foreach (X509Certificate2 cert in collection)
            {
                if (Matches(cert))
                {
                    returnList.Add(cert);
                }
            }

            return returnList;
        }

        /// <summary>
        /// Filters a list of X509Certificate2 against the Issuer List.
        /// </summary>
        /// <param name="list">The List of X509Certificate2 to test.</param>
        /// <returns>A list of X509Certificate2 certificates where the certificate's Issuer name is contained in the Issuer List</returns>
        public static List<X509Certificate2> FilterList(List<X509Certificate2> list)
        {
            var returnList = new List<X509Certificate2>();
            
            foreach (X509Certificate2 cert in list)
            {
                if (Matches(cert))
                {
                    returnList.Add(cert);
                }
            }

            return returnList;
        }

        #endregion
    }
}
