using System;
using System.Diagnostics;
using System.Globalization;
using System.Security.Principal;
using System.Threading;
using System.Windows.Forms;

using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.PeldevioIdentityAgent
{
    // NHSID-BI-00-01-01
    // Maximise : Keep most of the code in a thin TCB UI to fit safety goal of working with smart cards.
    public static class Program
    {

        /// <summary>
        /// The static field keeps the owned mutex reachable for the life of the process. A name
        /// without a Global\ prefix lives in the session namespace, so this gives one instance per
        /// user name per session.
        /// </summary>
        private static Mutex singleInstance;
        /// <summary>
        /// Once the logger has thrown inside a handler, later handlers skip it and write straight
        /// to Trace.
        /// </summary>
        static bool failedLogging = false;
        private static IStateManager stateManager = null;

        /// <summary>
        /// The main entry point for the application.
        /// Threading extracted from the state machine.
        /// </summary>
        [STAThread]
        public static void Main()
        {
            // no need to restore current working directory for our executable, unless the loader or we change the CWD.
            // log before we attach 
            Logger.Initialise();
            // The logger is initialised before the try block so that failures during startup can
            // still be recorded.
            Logger.LogData(TraceEventType.Verbose, EventId.PeldevioIdentityAgentStartup, "PeldevioIdentityAgent Starting up");

            try
            {
                bool createdNewMutex;
                // generate a mutex named for the local account so we are aware when there is a 2nd instance.
                singleInstance = new Mutex(true, Environment.UserName, out createdNewMutex);

                // Only the instance that created the mutex runs the agent. A second instance shows
                // a message and falls through to the stop log.
                if (createdNewMutex)
                {
                    Application.EnableVisualStyles();
                    Application.SetCompatibleTextRenderingDefault(false);

                    // set up state change handlers when all windows of the app are closed.
                    Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
                    Application.ThreadException += OnApplicationThreadException;
                    AppDomain.CurrentDomain.UnhandledException += CurrentDomain_UnhandledException;
                    Application.ApplicationExit += Application_ApplicationExit;

                    stateManager = new StateManager();
                    stateManager.Start();
                    // Run is called without a main form, so hiding or closing windows does not end
                    // the loop. It ends only through an explicit exit.
                    Application.Run();
                }
                else
                {
                    // note this is Mandatory, we need to be in MB_OK (default) not any of the alternatives.
                    MessageBox.Show(UserInterfaceStrings.ApplicationSingleInstanceOnly, UserInterfaceStrings.AppTitle);
                    // we had an instance, exit!
                }
            }
            catch (Exception ex)
            {
                // Exceptions that escape startup or the message loop are logged here, and then
                // Main returns normally.
                Logger.LogData(EventId.PeldevioIdentityAgentExceptionRunning, "Exception occured when running", ex);
            }

            Logger.LogData(TraceEventType.Verbose, EventId.PeldevioIdentityAgentStopping, "PeldevioIdentityAgent Stopping");
        }

        /// <summary>
        /// Called when all application windows are closed.
        /// </summary>
        /// <param name="sender">Sender of the event.</param>
        /// <param name="e">Parameters associated with the event.</param>
        private static void Application_ApplicationExit(Object sender, EventArgs e)
        {
            // A local copy is taken so the null check and the Dispose call use the same reference.
            IStateManager sm = stateManager;
            if (sm != null)
            {
                sm.Dispose();
            }

            Logger.LogData(TraceEventType.Information, EventId.PeldevioIdentityAgentStopping, "Application Exited");
        }

        /// <summary>
        /// Handles unhandled application exceptions if they occur.
        /// </summary>
        /// <param name="sender">Sender of the event.</param>
        /// <param name="e">Parameters associated with the event.</param>
        private static void CurrentDomain_UnhandledException(Object sender, UnhandledExceptionEventArgs e)
        {
            try
            {
                // The argument is null-checked on this Trace path and in the catch, but not on the
                // Logger path.
                if (failedLogging)
                {
                    Trace.WriteLine(String.Concat(Thread.CurrentThread.ManagedThreadId, ": AppDomain Exception occured when running ", (e != null && e.ExceptionObject != null && e.ExceptionObject is Exception) ? Logger.GetFormattedException(e.ExceptionObject as Exception, false) : "<null>"));
                }
                else
                {
                    Logger.LogData(TraceEventType.Critical, EventId.PeldevioIdentityAgentExceptionRunning, String.Format(CultureInfo.InvariantCulture, "AppDomain Exception occured when running: {0}", (e.ExceptionObject != null && e.ExceptionObject is Exception) ? Logger.GetFormattedException(e.ExceptionObject as Exception, false) : "<null>"));
                }
            }
            catch (Exception)
            {
                Trace.WriteLine(String.Concat(Thread.CurrentThread.ManagedThreadId, ": CurrentDomain_UnhandledException couldn't log unhandled exception ", (e != null && e.ExceptionObject != null && e.ExceptionObject is Exception) ? Logger.GetFormattedException(e.ExceptionObject as Exception, false) : "<null>"));
                // Every later exception from either handler now goes straight to Trace.
                failedLogging = true;
            }
        }

        private static void OnApplicationThreadException(object sender, ThreadExceptionEventArgs e)
        {
            try
            {
                if (failedLogging)
                {
                    Trace.WriteLine(String.Concat(Thread.CurrentThread.ManagedThreadId, ": Thread Exception occured when running ", (e != null && e.Exception != null) ? Logger.GetFormattedException(e.Exception, false) : "<null>"));
                }
                else
                {
                    Logger.LogData(EventId.PeldevioIdentityAgentExceptionRunning, "Thread Exception occured when running", e.Exception);
                }
            }
            catch (Exception)
            {
                // Even getting an "unhandled thread exception" doesn't guarantee logging.
                Trace.WriteLine(String.Concat(Thread.CurrentThread.ManagedThreadId, ": OnApplicationThreadException couldn't log unhandled exception ", (e != null && e.Exception != null) ? Logger.GetFormattedException(e.Exception, false) : "<null>"));
                failedLogging = true;
            }
        }
    }
}
