using System;
using System.Reflection;

namespace GARRADEX.PeldevioCrossCutter
{
    /// <summary>
    /// The main logger
    /// </summary>
    public class Logging : IDisposable
    {

        #region Members
        /// <summary>
        /// Points to the most recently constructed instance. Each constructor replaces it.
        /// </summary>
        static Logging staticLog; // static logging instance

        FileLogger flog;
        EventLogger elog;
        /// <summary>
        /// Messages whose type is at or above these thresholds are written, using MessageType's
        /// numeric order.
        /// </summary>
        MessageType eventLogType = MessageType.Trace;
        MessageType logfileType = MessageType.Trace;
        /// <summary>
        /// Cleared when EventLogger construction throws and never set again for this instance.
        /// </summary>
        bool eventLogActive = true;
        #endregion
        #region Constructors
        /// <summary>
        /// Create a default logger, using information, audit, and error
        /// messages for the eventlog, and all messages for the file
        /// </summary>
        public Logging()
            : this(MessageType.Information, MessageType.Trace, Assembly.GetEntryAssembly().GetName().Name, Assembly.GetEntryAssembly().GetName().Name)
        {
        }

        /// <summary>
        /// Create a new logger with the specified request levels
        /// </summary>
        /// <param name="eventLogType">Minimum type of max type to log in the event log</param>
        /// <param name="logfileType">Minimum type of message to log in the log file</param>
        public Logging(MessageType eventLogType, MessageType logfileType, string eventLogName, string sourceName)
            : this(eventLogType, logfileType, eventLogName, sourceName, string.Format("{0}.log", System.Reflection.Assembly.GetEntryAssembly().Location), 4096)
        {
        }


        /// <summary>
        /// Create a new logger with the specified request levels
        /// </summary>
        /// <param name="eventLogType">Minimum type of max type to log in the event log</param>
        /// <param name="logfileType">Minimum type of message to log in the log file</param>
        public Logging(MessageType eventLogType, MessageType logfileType, string eventLogName, string sourceName, string filename, int maxFileSizeKB)
        {
            this.eventLogType = eventLogType;
            this.logfileType = logfileType;
            flog = new FileLogger();
            flog.LogPath = filename;
            flog.MaximumLogFileSizeKB = maxFileSizeKB;
            // The file logger's own filter is set to 0, and every row is written at level 0.
            // Filtering therefore happens only by MessageType in Log.
            flog.RequiredLoggingLevel = 0;

            // A row of 80 dashes marks the start of each logging instance in the file.
            flog.Log(new string('-', 80), 0);
            try
            {
                elog = new EventLogger(eventLogName, sourceName);
            }
            catch (Exception ex)
            {
                // Cleared before logging the failure, so that call writes only to the file and
                // never touches the null elog.
                eventLogActive = false;
                this.Log(MessageType.Error, ex, "Event Log logging could not be initialised and has been disabled.");
            }

            // Build is taken as days since 1 Jan 2000, and Revision as two-second units since
            // midnight. For example, Revision 18000 shows as 10:00.
            this.Log(MessageType.Trace, "Logging: Started for {0}, v{1} ({2} {3})",
                Assembly.GetCallingAssembly().GetName().Name,
                Assembly.GetCallingAssembly().GetName().Version,
                new DateTime(2000, 1, 1).AddDays(Assembly.GetCallingAssembly().GetName().Version.Build).ToShortDateString(),
                new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day).AddSeconds(Assembly.GetCallingAssembly().GetName().Version.Revision * 2).ToShortTimeString()
                );

            this.Log(MessageType.Audit, "Logging: Log file verbosity set to " + logfileType.ToString("F"));
            this.Log(MessageType.Audit, "Logging: Event log verbosity set to " + eventLogType.ToString("F"));

            // Assigned last, so StaticLog never exposes an instance whose constructor failed
            // part-way.
            staticLog = this;

        }

        /// <summary>
        /// Close up
        /// </summary>
        ~Logging()
        {
            // The finalizer releases nothing; only Dispose closes the event log.
            Dispose(false);
        }

        #endregion
        #region Properties
        /// <summary>
        /// Gets the most recently created logging instance
        /// </summary>
        public static Logging StaticLog
        {
            get { return staticLog; }
        }
        #endregion
        #region Methods
        /// <summary>Log a message</summary>
        /// <param name="type">Type of the message</param>
        /// <param name="message">Message to log</param>
        /// <param name="items">Items inserted using &#123;0&#125;, &#123;1&#125; notation with C# string formatting rules</param>
        /// <remarks><para>This signature uses the C# string formatting routines, meaning that string messages
        /// are delimited with inverted commas, and multiple items can be handled using &#123;0&#125;, &#123;1&#125;, etc. for positioning.</para></remarks>

        public void Log(MessageType type, string message, params object[] items)
        {
            //Remove non-printable characters from the message and any string items
            message = CleanString(message);
            // Only string items are cleaned. The array is modified in place, so an array passed
            // explicitly by the caller is changed too.
            for (int i = 0; items != null && i < items.Length; i++)
            {
                if (items[i] is string)
                {
                    items[i] = CleanString((string)items[i]);
                }
            }

            // Add a placeholder for each item the message does not reference
            if (items != null && items.Length > 0)
            {
                // Appends ": {i}" for each unreferenced index, so "Failed" with two items becomes
                // "Failed: {0}: {1}".
                for (int i = 0; i < items.Length; i++)
                {
                    if (!message.Contains("{" + i))
                    {
                        message += ": {" + i + "}";
                    }
                }
            }
            try
            {
                // Written at level 0, so FileLogger's own level check always passes. File rows
                // carry the type name as a prefix, while event log entries rely on the entry type.
                if (type >= logfileType)
                {
                    flog.Log(string.Format(type.ToString() + ": " + message, items).Trim(), 0);
                }
            }
            catch
            {
                // Do nowt - we often 'test' the logging and this might cause exceptions that needn't cause the application to fail
            }
            // Kept separate from the file write, so a file failure does not stop the event log
            // write. Formatting errors are swallowed here as well.
            try
            {
                if (eventLogActive && type >= eventLogType) elog.Log(string.Format(message, items), type);
            }
            catch
            {
                // Do nowt - we often 'test' the logging and this might cause exceptions that needn't cause the application to fail
            }
        }

        /// <summary>
        /// Log an entry in the events log
        /// </summary>
        /// <param name="args">The log event arguments</param>
        public void Log(LogEventArgs args)
        {
            // The message is already formatted and is formatted again with no items. Literal
            // braces in it make both writes fail silently.
            this.Log(args.Type, args.Message);
        }



        /// <summary>
        /// Log an information message with the supplied items inserted
        /// </summary>
        /// <param name="message">The message</param>
        /// <param name="items">Items inserted using &#123;0&#125;, &#123;1&#125; notation with C# string formatting rules</param>
        public void Log(string message, params object[] items)
        {
            this.Log(MessageType.Information, message, items);
        }


        /// <summary>
        /// Log an exception with an error message and the exception message and stack trace
        /// </summary>
        /// <param name="exception">The exception</param>
        /// <param name="message">The error message</param>
        /// <param name="items">Items inserted using &#123;0&#125;, &#123;1&#125; notation with C# string formatting rules</param>
        public void Log(MessageType type, Exception exception, string message, params object[] items)
        {
            if (items != null && items.Length > 0) message = string.Format(message, items);
            // The short form (message plus exception text) is used only when neither sink is at
            // Trace or Information and the type is not Error. Otherwise the full type, message and
            // stack trace are logged.
            if (logfileType != MessageType.Trace && eventLogType != MessageType.Trace && logfileType != MessageType.Information && eventLogType != MessageType.Information && type != MessageType.Error)
            {
                // Log as a select few variables
                this.Log(type, "{0}: {1}", message, exception.Message);
            }
            else
            {
                // Log as a group
                string output = string.Format("{0}\r\n\r\n{1}\r\n{2}\r\n{3}", message, exception.GetType().ToString(), exception.Message, exception.StackTrace);
                this.Log(type, output);

                // Check if we had an inner exception
                if (exception.InnerException != null)
                {
                    // Only the first inner exception is logged; deeper levels are not.
                    output = string.Format("{0} (Inner Exception Captured)\r\n\r\n{1}\r\n{2}\r\n{3}", message, exception.InnerException.GetType().ToString(), exception.InnerException.Message, exception.InnerException.StackTrace);
                    this.Log(type, output);
                }
            }
        }

        /// <summary>
        /// Log an audit message
        /// </summary>
        /// <param name="message">The message</param>
        /// <param name="items">Optional formatting parameters</param>
        public void AuditLog(string message, params object[] items)
        {
            this.Log(MessageType.Audit, message, items);
        }


        /// <summary>
        /// Clean up, make sure all data is saved out to the logs and release file handles
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the event logger holds a handle. The file logger opens and closes its file on each
        /// write.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && elog != null)
            {
                elog.Dispose();
                elog = null;
            }
        }

        /// <summary>
        /// Remove non-printable characters
        /// </summary>
        /// <param name="raw">String to rationalise</param>
        /// <returns>A clean string</returns>
        /// <Remarks>This may destroy rtf fields in individual strings, but is quicker than checking which are rtf fields</Remarks>
        private string CleanString(string raw)
        {
            string ret = string.Empty;

            // Characters below 32 are dropped, except CR and LF, which become the literal text
            // "\r" and "\n" when at least two characters follow them. "a\r\nb" becomes "a\rb", and
            // a trailing line break is removed.
            char[] data = raw.ToCharArray();
            for (int i = 0; i < data.Length; i++)
            {
                if (data[i] > 31)
                {
                    ret += data[i];
                }
                else if (data[i] == 13 && i < data.Length - 2)
                {
                    ret += "\\r";
                }
                else if (data[i] == 10 && i < data.Length - 2)
                {
                    ret += "\\n";
                }
            }

            return ret;
        }
                    
        #endregion
    }
}
