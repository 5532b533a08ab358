namespace GARRADEX.PeldevioCrossCutter
{
    using System;
    
    [Serializable]
    public class LogEventArgs : EventArgs
    {
        
        /// <summary>
        /// Initializes a new instance of the <see cref="LogEventArgs"/> class.
        /// </summary>
        /// <param name="type">
        /// The type.
        /// </param>
        /// <param name="message">
        /// The message.
        /// </param>
        /// <param name="parameters">
        /// The parameters.
        /// </param>
        public LogEventArgs(MessageType type, string message, params object[] parameters)
        {
            // Formatted once, here. Braces in the message with no matching parameter, or a lone
            // brace, throw FormatException from the constructor.
            this.Message = string.Format(message, parameters);
            this.Type = type;
            // Left null; no member here ever sets it.
            this.Source = null;
        }

        /// <summary>
        /// Gets or sets the message.
        /// </summary>
        /// <value>
        /// The message.
        /// </value>
        public string Message { get; set; }

        /// <summary>
        /// Gets or sets the type.
        /// </summary>
        /// <value>The type.</value>
        public MessageType Type { get; set; }

        /// <summary>
        /// Gets or sets the source.
        /// </summary>
        /// <value>
        /// The source.
        /// </value>
        public string Source { get; set; }
    }
}
