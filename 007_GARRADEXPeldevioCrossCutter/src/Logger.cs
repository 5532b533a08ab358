using System;
using System.Diagnostics;
using System.Text;

namespace GARRADEX.PeldevioCrossCutter
{
    /// <summary>
    /// Static front end. Until Initialise has run, LogData(TraceEventType, ...) writes only to the
    /// console, and LogData(EventId, ...) drops its entry.
    /// </summary>
    public static class Logger
    {
        /// <summary>
        /// Initialise the logger using the values configured
        /// </summary>
        public static void Initialise()
        {
            // Set filtering status
            // Retrieve the log level filtering values
            string levelName = ConfigReader.GetString(ConfigurationKeys.LoggingEventLogFilter);
            // Enum.IsDefined below is case-sensitive, so "warning" or an empty setting both fall
            // back to Information.
            string fileLevelName = ConfigReader.GetString(ConfigurationKeys.LoggingFileFilter);

            // Parse the enum values
            MessageType eventEnum = Enum.IsDefined(typeof(MessageType), levelName) == true ? (MessageType)Enum.Parse(typeof(MessageType), levelName) : MessageType.Information;
            MessageType fileEnum = Enum.IsDefined(typeof(MessageType), fileLevelName) == true ? (MessageType)Enum.Parse(typeof(MessageType), fileLevelName) : MessageType.Information;

            //retrieve logging variables from registry
            string logFile = Environment.ExpandEnvironmentVariables(ConfigReader.GetString(ConfigurationKeys.LoggingFileName));
            int filesize;
            // Wrap size in KB. A missing or non-numeric setting gives 4096 (4 MB).
            filesize = int.TryParse(ConfigReader.GetString(ConfigurationKeys.LoggingFileWrapSizeKB), out filesize) ? filesize : 4096;
            // set the logging options for static logging

            log = new Logging(eventEnum, fileEnum, "Identity Agent", "Agent", logFile, filesize);
            // Set only after the Logging instance exists, so LogData never calls a null log. A
            // second call replaces the instance.
            enabled = true;          
        }

        /// <summary>
        /// The identity agent source
        /// </summary>
        private static readonly TraceSource IdentityAgentSource = new TraceSource("Identity Agent");

        /// <summary>
        /// The log
        /// </summary>
        private static Logging log = null;

        /// <summary>
        /// flag to state if static logging is enabled
        /// </summary>
        private static bool enabled = false;

        /// <summary>
        /// Provides static logging support
        /// </summary>
        /// <param name="eventType">Type of the trace event.</param>
        /// <param name="id">The id.</param>
        /// <param name="data">The data.</param>
        public static void LogData(TraceEventType eventType, EventId id, object data)
        {
            // Before Initialise, the id is printed as a number padded to three digits, e.g. 7 as
            // "007", and the thread id to two.
            if (enabled)
            {
                log.Log(ConvertTraceType(eventType), "{0}: {1}", id, data);
            }
            else
            {
                // static log entry not initialised, write to console
                Console.WriteLine(string.Format("{0:s} {1} {2:000} {3:00}: {4}",
                    DateTime.Now.ToString(), eventType, (int)id, System.Threading.Thread.CurrentThread.ManagedThreadId, data));
            }
        }

        /// <summary>
        /// Provides static logging support for errors
        /// </summary>
        /// <param name="id">The id.</param>
        /// <param name="data">The data.</param>
        /// <param name="ex">The exception.</param>
        public static void LogData(EventId id, object data, Exception ex)
        {
            // Does nothing before Initialise. The id is never written by this overload.
            if (enabled)
            {
                // data appears after "Error occurred: ".
                log.Log(MessageType.Error, ex, "Error occurred: {0}", data);
            }
        }

        /// <summary>
        /// Recurses once per InnerException, so a chain of three exceptions gives three blocks.
        /// Each nested block starts with "Inner Exception:".
        /// </summary>
        public static string GetFormattedException(Exception ex, bool isRecursive=false)
        {
            StringBuilder errorBuilder = new StringBuilder();

            if (isRecursive)
                errorBuilder.AppendFormat("Inner Exception:{0}", Environment.NewLine);
            
            errorBuilder.AppendFormat("[{0}: {1}]{2}", ex.GetType().Name, ex.Message, Environment.NewLine);
            errorBuilder.AppendFormat("{0}{1}", ex.StackTrace, Environment.NewLine);

            if (ex.InnerException != null)
                errorBuilder.Append(string.Format("{0}{1}", GetFormattedException(ex.InnerException, true),
                                        Environment.NewLine));

            return errorBuilder.ToString();
        }

        /// <summary>
        /// Converts the type of the trace to MessageType.
        /// </summary>
        /// <param name="tet">The tet.</param>
        /// <returns></returns>
        private static MessageType ConvertTraceType(TraceEventType tet)
        {
            // Maps by name. IsDefined is case-sensitive, so the ignoreCase flag on Parse never
            // matters. A TraceEventType with no same-named MessageType member becomes Information.
            if (Enum.IsDefined(typeof(MessageType), tet.ToString()))
            {
                return (MessageType)Enum.Parse(typeof(MessageType), tet.ToString(), true);
            }
            else
            {
                return MessageType.Information;
            }
        }
    }
}
