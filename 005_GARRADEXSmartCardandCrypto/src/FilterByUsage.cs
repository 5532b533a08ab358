using System.Collections.Generic;
using System.Security.Cryptography.X509Certificates;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.SmartCardandCrypto
{
    /// <summary>
    /// Keeps certificates whose KeyUsage extension equals the configured X509KeyUsageFlags value.
    /// The value is read once per process, in the static constructor.
    /// </summary>
    public static class FilterByUsage
    {
        private static string filterFlag;
        private static X509KeyUsageFlags certFilterFlag;

        static FilterByUsage()
        {
            try
            {
                filterFlag = ConfigReader.GetString(ConfigurationKeys.CertificateFilterFlag);
                // Enum.Parse accepts a flag name, a comma-separated list of names, or a number,
                // and names are case-sensitive. For example, "DigitalSignature, NonRepudiation"
                // parses to 0x80 | 0x40 = 0xC0.
                certFilterFlag = (X509KeyUsageFlags)System.Enum.Parse(typeof(X509KeyUsageFlags), filterFlag);
            }
            catch (System.ArgumentException ex)
            {
                Logger.LogData(EventId.SmartCardSigningFilterCertificatesCouldNotParseCertFlag, string.Format("SmartCardSigning FilterCertificates Could not parse config value {0} as a X509KeyUsageFlags", filterFlag), ex);
            }
        }



        #region Public Methods

        /// <summary>
        /// Tests a Certificate against the Usage Filter. If the usage filter is empty, always returns true. Otherwise it returns true when the certificate
        /// has KeyUsage and the KeyUsage is the same as the usage filter.
        /// </summary>
        /// <param name="certificate">The certificate to test.</param>
        /// <returns>True if the usage is empty, or the KeyUsage is the same as the usage filter.</returns>
        public static bool Matches(X509Certificate2 certificate)
        {
            var result = false;
           
            //If the filter is empty then no certificates are blocked.
            if (string.IsNullOrEmpty(filterFlag))
            {
                result = true;
            }
            else
            {
                // While a filter is set, a certificate with no KeyUsage extension never matches.
                foreach (X509Extension ext in certificate.Extensions)
                {

                    X509KeyUsageExtension keyExt = ext as X509KeyUsageExtension;
                    if (keyExt != null)
                    {
                        try
                        {
                            // This is exact equality, not a subset test. For example, a
                            // certificate with DigitalSignature and NonRepudiation (0xC0) does not
                            // match a filter of NonRepudiation (0x40).
                            if (keyExt.KeyUsages.Equals(certFilterFlag))
                            {
                                result = true;
                            }
                        }
                        catch (System.ArgumentException ex)
                        {
                            Logger.LogData(EventId.SmartCardSigningFilterCertificatesCouldNotParseCertFlag, string.Format("SmartCardSigning FilterCertificates Could not parse config value {0} as a X509KeyUsageFlags", filterFlag), ex);
                        }
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Filters a X509Certificate2Collection against the key usage filter.
        /// </summary>
        /// <param name="collection">The X509Certificate2Collection to test.</param>
        /// <returns>A list of X509Certificate2 certificates where the certificate has KeyUsage and the KeyUsage is the same as the usage filter.</returns>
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
        /// Filters a list of X509Certificate2 against the key usage filter.
        /// </summary>
        /// <param name="list">The List of X509Certificate2 to test.</param>
        /// <returns>A list of X509Certificate2 certificates where the certificate has KeyUsage and the KeyUsage is the same as the usage filter.</returns>
        public static List<X509Certificate2> FilterList(IEnumerable<X509Certificate2> list)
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
