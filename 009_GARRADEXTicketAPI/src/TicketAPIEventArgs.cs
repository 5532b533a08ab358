/*
 * Data for a ticket request event: request kind, ticket text, and last error code and message.
 */
using System;

namespace GARRADEX.TicketAPI
{
    public class TicketAPIEventArgs : EventArgs
    {
        public TicketRequestEventType RequestType { get; set; }
		public string Ticket { get; set; }
        public string LastErrorMessage { get; set; }
        public int LastError { get; set; }
    }
}
