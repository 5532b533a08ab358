using GARRADEX.SmartCardandCrypto;

namespace GARRADEX.PeldevioIdentityAgent
{
    public class CardRemoveEventArgs : System.EventArgs
    {
        /// <summary>
        /// How the removal was noticed: by the reader hardware, by software, or by a timeout.
        /// </summary>
        public enum RemovalTypeEnum
        {
            HardwareDetected,
            SoftwareDetected,
            Timeout
        }

        /// <summary>
        /// Gets the way in which the smart card was detected as been removed from the reader
        /// </summary>
        /// <value>
        /// The type of the removal.
        /// </value>
        public RemovalTypeEnum RemovalType {get;protected set;}

        /// <summary>
        /// Gets the Smart Card reader that is still in use by the agent instance.
        /// This value will be null until the removal of the smart card has been confirmed (in the case of USB
        /// card readers)
        /// </summary>
        /// <value>
        /// The card reader.
        /// </value>
        public ISmartCardReader CardReader { get; protected set; }

        /// <summary>
        /// cardReader may be null, as the property's contract allows.
        /// </summary>
        public CardRemoveEventArgs(ISmartCardReader cardReader, RemovalTypeEnum removalType)
        {
            CardReader = cardReader;
            RemovalType = removalType;
        }
    }
}
