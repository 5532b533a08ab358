/*
 * Declares the PIN prompt's contract: StateManager tells it when a card is requested, inserted or
 * removed, and listens for PinEntered or Cancelled.
 */
using System;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// The PIN prompt as StateManager drives it.
    /// </summary>
    public interface IPinForm : IForm
    {
        event EventHandler<PinEnteredEventArgs> PinEntered;
        event EventHandler Cancelled;

        void CardRequested();
        void CardInserted();
        void CardRemoved();
        void AddCardSubject(string cardSubjectDN, string readerName);
        void RemoveCardSubject(string name);
        void ShowWithError(string errorMessage);
    }
}
