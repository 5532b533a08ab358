/*
 * Unit-tests TicketManager with no state manager attached. Its events are handled by lambdas that
 * record calls or set Ticket later from a delayed task, as the agent does after a logon, so the
 * blocking calls can be checked with real waits. The numeric argument each call takes is not
 * otherwise checked here.
 */
using System;
using System.Text;
using System.Threading.Tasks;
using GARRADEX.PeldevioIdentityAgent;
using GARRADEX.TicketAPI;
using Xunit;

namespace AgentTests
{
    public class TicketManagerTests
    {
        /// <summary>
        /// Builds a ticket from ASCII text, with an optional error code that defaults to success.
        /// </summary>
        static AuthNTicket Ticket(string text, ResultCode lastError = ResultCode.Success)
        {
            return new AuthNTicket { Ticket = Encoding.ASCII.GetBytes(text), LastError = lastError };
        }

        [Fact]
        public void InitializeHandsOutIncreasingInstanceNumbers()
        {
            // Numbers from two separate managers increase, so the counter is shared across
            // instances and not kept per manager.
            var first = new TicketManager().Initialize();
            var second = new TicketManager().Initialize();
            Assert.Equal(ResultCode.Success, first.ResultCode);
            Assert.True(second.ReturnValue > first.ReturnValue);
        }

        [Fact]
        public void GetTicketNoAuthAnswersFromTheHeldTicketWithoutAsking()
        {
            var manager = new TicketManager();
            // The handler throws, so the test fails if GetTicketNoAuth ever requests a ticket.
            manager.RequestTicket += (s, e) => { throw new InvalidOperationException("must not ask"); };

            Assert.Equal(ResultCode.ErrorTicketNotAvailable, manager.GetTicketNoAuth(1).ResultCode);

            manager.Ticket = Ticket("abc");
            var result = manager.GetTicketNoAuth(1);
            Assert.Equal(ResultCode.Success, result.ResultCode);
            Assert.Equal("abc", Encoding.ASCII.GetString(result.Ticket));

            // A ticket carrying an error hands out the error and no bytes.
            manager.Ticket = Ticket("abc", ResultCode.ErrorAuthUserAbort);
            result = manager.GetTicketNoAuth(1);
            Assert.Equal(ResultCode.ErrorAuthUserAbort, result.ResultCode);
            Assert.Null(result.Ticket);
        }

        [Fact]
        public void GetTicketWithoutATicketAsksForOneAndWaitsUntilItIsSet()
        {
            var manager = new TicketManager();
            var asked = 0;
            manager.RequestTicket += (s, e) =>
            {
                asked++;
                // Sets the ticket from another thread after 300 ms; GetTicket stays blocked until
                // then.
                Task.Delay(300).ContinueWith(t => manager.Ticket = Ticket("late"));
            };

            var result = manager.GetTicket(2);

            Assert.Equal(1, asked);
            Assert.Equal("late", Encoding.ASCII.GetString(result.Ticket));
            // With a ticket held, it is handed out at once.
            Assert.Equal("late", Encoding.ASCII.GetString(manager.GetTicket(2).Ticket));
            // The second call did not raise RequestTicket again.
            Assert.Equal(1, asked);
        }

        [Fact]
        public void GetTicketReportsNoTicketWhenTheRequestEndsWithout()
        {
            var manager = new TicketManager();
            // Setting Ticket to null ends the wait with no ticket, which the call reports as
            // ErrorTicketNotAvailable.
            manager.RequestTicket += (s, e) => Task.Delay(100).ContinueWith(t => manager.Ticket = null);

            var result = manager.GetTicket(3);

            Assert.Equal(ResultCode.ErrorTicketNotAvailable, result.ResultCode);
            Assert.Null(result.Ticket);
        }

        [Fact]
        public void GetNewTicketDropsTheHeldTicketLogsOffWithoutKillAndAsksAgain()
        {
            var manager = new TicketManager { Ticket = Ticket("old") };
            var steps = new StringBuilder();
            manager.LogoffNoKill += (s, e) => steps.Append("logoff;");
            manager.Logoff += (s, e) => steps.Append("kill;");
            manager.RequestTicket += (s, e) =>
            {
                steps.Append("request;");
                Task.Delay(100).ContinueWith(t => manager.Ticket = Ticket("new"));
            };

            var result = manager.GetNewTicket(4);

            // LogoffNoKill comes before the request, and Logoff is never raised.
            Assert.Equal("logoff;request;", steps.ToString());
            Assert.Equal("new", Encoding.ASCII.GetString(result.Ticket));
        }

        [Fact]
        public void DestroyTicketRaisesLogoffAndSucceeds()
        {
            var manager = new TicketManager();
            var logoffs = 0;
            manager.Logoff += (s, e) => logoffs++;

            // Succeeds even though no ticket is held, and raises Logoff once.
            Assert.Equal(ResultCode.Success, manager.DestroyTicket(5).ResultCode);
            Assert.Equal(1, logoffs);
        }

        [Fact]
        public void GetGAVersionReportsVersionOne()
        {
            var result = new TicketManager().GetGAVersion(6, 0);
            Assert.Equal(ResultCode.Success, result.ResultCode);
            Assert.Equal(1, result.ReturnValue);
        }
    }
}
