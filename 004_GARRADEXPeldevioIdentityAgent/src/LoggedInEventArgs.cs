/*
 * Carries the result of a login to event handlers. Role, ticket, training-mode flag and identity
 * strings are fixed in the constructor. SigningContext is not set there and can be assigned later
 * from inside this assembly.
 */
using System;
using GARRADEX.SmartCardandCrypto;
using GARRADEX.SpineClient;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class LoggedInEventArgs : EventArgs
    {
        public AuthNTicket Ticket { get; protected set; }
        public JobRole Role { get; protected set; }
        public bool IsInTrainingMode { get; protected set; }
        public SmartCardSigning SigningContext { get; internal set; }
        internal string AuthenticatedCertificateSubject { get; private set; }
        internal string CommonName { get; private set; }
        internal string Uid { get; private set; }

        /// <summary>
        /// userId is stored as Uid and authSubject as AuthenticatedCertificateSubject, both
        /// readable only inside this assembly.
        /// </summary>
        public LoggedInEventArgs(JobRole role, AuthNTicket ticket, string commonName, string userId, bool isInTrainingMode, string authSubject)
        {
            Role = role;
            Ticket = ticket;
            CommonName = commonName;
            Uid = userId;
            IsInTrainingMode = isInTrainingMode;
            AuthenticatedCertificateSubject = authSubject;
        }
    }
}
