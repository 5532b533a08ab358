using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using GARRADEX.PeldevioCrossCutter;
using GARRADEX.SmartCardandCrypto;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Certificates are the input filtered by issuer, then by usage. Dispose removes matching
    /// certificates from the current user's personal store.
    /// </summary>
    public class SmartCard : IDisposable
    {
        public SmartCard(X509Certificate2Collection certificates)
        {
            var filteredList = FilterByIssuer.FilterCollection(certificates);
            filteredList = FilterByUsage.FilterList(filteredList);
            Certificates = filteredList;
        }

        /// <summary>
        /// Gets the card subject.
        /// </summary>
        /// <value>
        /// The card subject.
        /// </value>
        public string CardSubject
        {
            get
            {
                // Throws InvalidOperationException when filtering left no certificates.
                return Certificates.First().Subject;
            }
        }

        /// <summary>
        /// Gets the certificates.
        /// </summary>
        /// <value>
        /// The certificates.
        /// </value>
        public IEnumerable<X509Certificate2> Certificates { get; protected set; }

        /// <summary>
        /// Gets the thumbprints.
        /// </summary>
        /// <value>
        /// The thumbprints.
        /// </value>
        public IEnumerable<String> Thumbprints
        {
            get
            {
                // Recomputed lazily on each enumeration.
                return Certificates.Select(c => c.Thumbprint);
            }
        }

        /// <summary>
        /// Gets or sets the pin.
        /// </summary>
        /// <value>
        /// The pin.
        /// </value>
        public String Pin { get; set; }

        /// <summary>
        /// Removes the certificates from personal store.
        /// </summary>
        public void RemoveCertificatesFromPersonalStore()
        {
            try
            {
                // StoreName.My without a location opens the current user's store.
                var store = new X509Store(StoreName.My);
                store.Open(OpenFlags.ReadWrite);
                // store.Certificates returns a copy, so removing from the store inside the loop
                // does not disturb the enumeration.
                foreach (X509Certificate2 c in store.Certificates)
                {
                    if (Thumbprints.Contains(c.Thumbprint))
                    {
                        store.Remove(c);
                    }
                }

                store.Close();
            }
            catch (Exception e)
            {
                // Failures are logged, not thrown.
                Logger.LogData(TraceEventType.Error, EventId.ErrorSmartCardCertificateDelete, e.Message);
            }
        }

        /// <summary>
        /// Releases unmanaged and - optionally - managed resources.
        /// </summary>
        public void Dispose()
        {
            
            try
            {
                RemoveCertificatesFromPersonalStore();
            }
            catch (Exception)
            { }
            
        }

    }
}
