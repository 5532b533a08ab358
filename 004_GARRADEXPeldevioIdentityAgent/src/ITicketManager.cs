using System;
using GARRADEX.TicketAPI;

namespace GARRADEX.PeldevioIdentityAgent
{
    /// <summary>
    /// Holds the ticket handed to ticket clients; StateManager serves it over the ticket API and
    /// answers its requests.
    /// </summary>
    public interface ITicketManager : ITicketServer
    {
        AuthNTicket Ticket { get; set; }

        event EventHandler<EventArgs> RequestTicket;
        event EventHandler<EventArgs> Logoff;
        event EventHandler<EventArgs> LogoffNoKill;
    }
}
