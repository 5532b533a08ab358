using System;
using System.Diagnostics;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.PeldevioCrossCutter
{

    /// <summary>
    /// Contains method to log entries to the event logs
    /// </summary>
    public class EventLogger : IDisposable
    {
        // Name of event source
        string sourceName;

        // Name of event log
        string logName;

        // Event log reference
        EventLog eventLog;

        #region Constructor
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="logName">Name of the log</param>
        /// <param name="sourceName">Name of the source</param>
        public EventLogger(string logName, string sourceName)
        {
            //set source and register it.
            this.sourceName = sourceName;
            this.logName = logName;
            // A registration failure is only written to the console. The logger is still built,
            // and its writes may then fail silently in Log.
            try
            {
                EventLogger.RegisterEventSource(this.sourceName, this.logName);
            }
            catch (Exception eventEx)
            {
                Console.WriteLine("Error registering event source: " + eventEx.Message);
            }

            // Bound to the local machine's log under the given source.
            eventLog = new EventLog(this.logName, Environment.MachineName, this.sourceName);
            // setup overflow to overwrite logs as needed
            try
            {
                // Changing the overflow policy can fail without sufficient rights. The existing
                // policy is then kept. The 0 retention days is ignored for OverwriteAsNeeded.
                if (eventLog.OverflowAction != OverflowAction.OverwriteAsNeeded)
                {
                    eventLog.ModifyOverflowPolicy(OverflowAction.OverwriteAsNeeded, 0);
                }
            }
            catch
            {
                // wasn't able to modify the policy
            }

        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~EventLogger()
        {
            Dispose(false);
        }
        #endregion
        #region Methods

        /// <summary>
        /// Skips creation when the source exists, because CreateEventSource throws for an existing
        /// source.
        /// </summary>
        public static void RegisterEventSource(string sourceName, string logName)
        {
            if (!EventLog.SourceExists(sourceName))
            {
                EventLog.CreateEventSource(sourceName, logName);
            }
        }



        /// <summary>
        /// Log an event
        /// </summary>
        /// <param name="message">Message to log</param>
        /// <param name="type">Message type</param>
        public void Log(string message, MessageType type)
        {
            // Every type other than Warning or Error, including Audit and Trace, is written as
            // Information.
            EventLogEntryType evType = EventLogEntryType.Information;
            if ((type == MessageType.Warning)) evType = EventLogEntryType.Warning;
            if ((type == MessageType.Error)) evType = EventLogEntryType.Error;

            try
            {
                // Write failures are swallowed, so logging never throws into the caller.
                eventLog.WriteEntry(message, evType);
            }
            catch
            {
                // event source wasn't registered (permission issues?)
            }
        }

        /// <summary>
        /// Close up, remove the handle
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }


        /// <summary>
        /// Only an explicit Dispose releases the EventLog. The finalizer path does nothing, since
        /// managed members may already be finalized.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposing && eventLog != null)
            {
                try
                {
                    eventLog.Close();
                }
                catch
                {
                    //Ignore error if could not close the log
                }

                eventLog.Dispose();
                // Nulling the field makes a repeated Dispose a no-op.
                eventLog = null;
            }
        }
        #endregion
    }
}
