/*
 * Event data that carries an entered PIN with its card subject, reader and login flags to
 * StartAuthentication.
 */
using System;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class PinEnteredEventArgs : EventArgs
    {
        public string CardSubject;
        public string ReaderName;
        public string Pin;
        public bool TrainingMode;
        public bool CacheCredentials;
    }
}
