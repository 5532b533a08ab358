/*
 * Contract for starting and stopping a listener that accepts ticket requests.
 */
namespace GARRADEX.TicketAPI
{
    public interface ITicketAPI
    {
        void StartListening();

        void StopListening();
    }
}
