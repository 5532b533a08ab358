/*
 * Lends one shared authentication ticket to callers and lets a host supply it through the Ticket
 * setter. GetTicket blocks when no ticket is held: it raises RequestTicket and waits on a
 * manual-reset event until something assigns Ticket, which signals the event. GetNewTicket clears
 * the ticket, raises LogoffNoKill, then goes through GetTicket to wait for a replacement.
 * DestroyTicket only raises Logoff. Instance numbers come from a process-wide counter and are only
 * logged.
 */
namespace GARRADEX.PeldevioIdentityAgent
{
    using System;
    using System.Diagnostics;
    using System.Globalization;
    using GARRADEX.PeldevioCrossCutter;
    using GARRADEX.TicketAPI;
    using Logger = GARRADEX.PeldevioCrossCutter.Logger;

    /// <summary>
    /// Provides a simple interface for distributing and forcing a refresh of the AuthNTicket
    /// </summary>
    public class TicketManager : ITicketManager, ITicketServer
    {
        // Track the number of ticket API instances
        private static int ticketApiInstance;
        
        /// <summary>
        /// Starts unsignalled; GetTicket resets it before requesting, and the Ticket setter signals
        /// it, even when null is assigned.
        /// </summary>
        private System.Threading.ManualResetEvent ticketReceivedEvent = new System.Threading.ManualResetEvent(false);
        /// <summary>
        /// Volatile so a value assigned on another thread is seen by waiting readers; each method
        /// copies it to a local so its null check and later reads use the same object.
        /// </summary>
        private volatile AuthNTicket ticket;

        public event EventHandler<EventArgs> RequestTicket;

        public event EventHandler<EventArgs> Logoff;

        public event EventHandler<EventArgs> LogoffNoKill;

        public AuthNTicket Ticket
        {
            get { return ticket; }
            set 
            { 
                // Stored before signalling, so a woken GetTicket reads the new value rather than
                // the old one.
                ticket = value;
                ticketReceivedEvent.Set();
            }
        }
        
        public ApiResult Initialize()
        {
            // Interlocked keeps concurrent callers from getting the same number; the first call
            // returns 1.
            int instance = System.Threading.Interlocked.Increment(ref ticketApiInstance);
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerInitialize, string.Format(CultureInfo.InvariantCulture, "Allocatedinstance {0}", instance));
            return new ApiResult { ResultCode = ResultCode.Success, ReturnValue = instance };
        }

        public TicketResult GetTicket(uint instance)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetTicket, string.Format(CultureInfo.InvariantCulture, "Instance {0}", instance));
            AuthNTicket ticketLocal = ticket;
            if (ticketLocal == null)
            {
                // we don't have a ticket - ask for one
                ticketReceivedEvent.Reset();
                Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetTicket, string.Format(CultureInfo.InvariantCulture, "Instance {0} - no ticket available, requesting a new ticket", instance));
                // A null delegate means no subscribers; either way the wait below ends only when
                // something assigns Ticket.
                if (RequestTicket != null)
                {
                    RequestTicket(this, new EventArgs());
                }
                // No timeout: this returns only after the Ticket setter runs.
                ticketReceivedEvent.WaitOne();
                // make it local
            }
            // Re-read because the handler has replaced the field while this thread waited.
            ticketLocal = ticket;
            if (ticketLocal == null)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetTicket, string.Format(CultureInfo.InvariantCulture, "Instance {0} - requesting a new ticket failed", instance));
                // Reached when the assigned ticket was null, for example after GetNewTicket
                // cleared it and nothing supplied a new one.
                return new TicketResult { ResultCode = unchecked((ResultCode)0x80100009) };
            }
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetTicket, string.Format(CultureInfo.InvariantCulture, "Instance {0} - result {1}", instance, ticketLocal.LastError));
            // The ticket string is handed out only when LastError is Success; any other code comes
            // back with a null Ticket.
            return new TicketResult { ResultCode = ticketLocal.LastError, Ticket = ticketLocal.LastError == ResultCode.Success ? ticketLocal.Ticket : null };
        }

        public TicketResult GetTicketNoAuth(uint instance)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetTicketNoAuth, string.Format(CultureInfo.InvariantCulture, "Instance {0}", instance));
            AuthNTicket ticketLocal = ticket;
            if (ticketLocal == null)
            {
                // Unlike GetTicket, this never raises RequestTicket or waits; no ticket gives the
                // same failure code at once.
                return new TicketResult { ResultCode = unchecked((ResultCode)0x80100009) };
            }
            return new TicketResult { ResultCode = ticketLocal.LastError, Ticket = ticketLocal.LastError == ResultCode.Success ? ticketLocal.Ticket : null };
        }

        public TicketResult GetNewTicket(uint instance)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetNewTicket, string.Format(CultureInfo.InvariantCulture, "Instance {0}", instance));
            // Going through the property also signals the event, and the null makes GetTicket take
            // its request-and-wait path.
            Ticket = null;

            // deliberately no user interaction this time
            if (LogoffNoKill != null)
            {
                LogoffNoKill(this, new EventArgs());
            }
            return GetTicket(instance);
        }

        public ApiResult DestroyTicket(uint instance)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerDestroyTicket, string.Format(CultureInfo.InvariantCulture, "Instance {0}", instance));

            // there's no point requesting a new ticket when the user has logged off
            if (Logoff != null)
            {
                // The held ticket is not cleared here, and Success is returned whatever the
                // handlers do.
                Logoff(this, new EventArgs());
            }
            return new ApiResult { ResultCode = ResultCode.Success };
        }

        public ApiResult Finalize(uint instance)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerFinalize, string.Format(CultureInfo.InvariantCulture, "Instance {0}", instance));
            // Nothing is released and the instance counter is not decremented.
            return new ApiResult { ResultCode = ResultCode.Success };
        }

        public ApiResult GetGAVersion(uint instance, int componentType)
        {
            // componentType is only logged; every call reports version 1.
            Logger.LogData(TraceEventType.Verbose, EventId.TicketManagerGetGAVersion, string.Format(CultureInfo.InvariantCulture, "Instance {0}, ProductType {1}", instance, componentType));

            // we can't do much more than pretend to be something that works, so version 1 it is
            return new ApiResult { ResultCode = ResultCode.Success, ReturnValue = 1 };
        }
    }
}
