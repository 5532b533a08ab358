/*
 * Operations of a ticket backend; NamedPipeServer maps each command byte to one call, passing the
 * client's instance number and, for GetGAVersion, its argument.
 */
namespace GARRADEX.TicketAPI
{
    public interface ITicketServer
    {
        ApiResult Initialize();
        TicketResult GetTicket(uint instance);
        TicketResult GetTicketNoAuth(uint instance);
        TicketResult GetNewTicket(uint instance);
        ApiResult DestroyTicket(uint instance);
        ApiResult Finalize(uint instance);
        ApiResult GetGAVersion(uint instance, int componentType);
    }
}
