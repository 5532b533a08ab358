/*
 * Declares the contract for a smart card reader monitor. Callers start or stop listening, and the
 * insertion or removal of cards and readers is raised as events. The current state and reader
 * names are exposed as properties.
 */
using System;
using GARRADEX.SmartCardandCrypto;

namespace GARRADEX.SmartCardandCrypto
{
    public interface ISmartCardReader
    {
        void StartListening();
        void StopListening();

        event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardInserted;
        event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardRemoved;
        event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardReaderInserted;
        event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardReaderRemoved;

        SmartCardReader.EventType CurrentState { get; }
        String ReaderName { get; set; }
        String DisplayName { get; }

        void Dispose();

        void InitialiseSmartCard();

        /// <summary>
        /// The single object parameter matches the signature of a thread start or thread-pool
        /// callback.
        /// </summary>
        void Listen(object threadingStateInfo);
    }
}
