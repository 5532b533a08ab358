/*
 * Describes one reader's card session for StateManager: its card, signing context and certificate
 * count, and the calls that start, cancel or end a sign-in.
 */
using GARRADEX.SmartCardandCrypto;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// One card reader as StateManager sees it.
    /// </summary>
    public interface IStateManagerCardSlave
    {
        string ReaderName { get; }
        bool IsLoggedIn { get; }
        SmartCard SmartCard { get; }
        SmartCardSigning SigningContext { get; }
        int CertsCount { get; }
        string CardSubject { get; }

        void StartAuthentication(PinEnteredEventArgs pinArgs);
        void CancelAuthentication();
        void LogOff();
    }
}
