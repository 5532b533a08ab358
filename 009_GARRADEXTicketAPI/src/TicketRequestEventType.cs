namespace GARRADEX.TicketAPI
{
    /// <summary>
    /// Separate from TicketApiCommand; these values are not the pipe's command bytes.
    /// </summary>
    public enum TicketRequestEventType
    {
        GetTicket,
        GetNewTicket, //InvalidateTicket followed by GetTicket
        GetTicketNoAuth, //Return a specified ticket without authentication
        GetLastError,
        GetLastErrorMessage,
        GetVersion
    }
}
