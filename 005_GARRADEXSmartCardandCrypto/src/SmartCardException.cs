/*
 * Exception that carries the SCard error code behind a smart card failure, along with the usual
 * message and optional inner exception.
 */
using System;
using System.Runtime.Serialization;

namespace GARRADEX.SmartCardandCrypto
{
    [Serializable]
    public class SmartCardException : Exception
    {
        public SCard.SCardErrors ErrorValue { get; set; }

        public SmartCardException()
        {
        }

        /// <summary>
        /// The error enum's name becomes the message text.
        /// </summary>
        public SmartCardException(SCard.SCardErrors errorValue)
            : base(errorValue.ToString())
        {
            ErrorValue = errorValue;
        }

        public SmartCardException(string message, SCard.SCardErrors errorValue)
            : base(message)
        {
            ErrorValue = errorValue;
        }

        public SmartCardException(string message, SCard.SCardErrors errorValue, Exception inner)
            : base(message, inner)
        {
            ErrorValue = errorValue;
        }

        /// <summary>
        /// Serialization constructor; ErrorValue is not read back from info here.
        /// </summary>
        protected SmartCardException(
            SerializationInfo info,
            StreamingContext context)
            : base(info, context)
        {

        }
    }
}
