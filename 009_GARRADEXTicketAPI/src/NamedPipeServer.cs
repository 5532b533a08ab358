/*
 * Serves ticket requests over a local named pipe named per user and session, and forwards each one
 * to an ITicketServer. WaitForConnection creates a pipe instance and posts an asynchronous wait.
 * OnAcceptConnection posts the next wait, then reads one request of 5 to 9 bytes. OnReadComplete
 * decodes it, InvokeTicketServer calls the backend, a Write*Result method sends the reply, and
 * OnWriteComplete closes the connection. Each connection's stream and buffer travel in a
 * NamedPipeState through the async calls, while currentStream and isStopped are shared with
 * StopListening; PerformStreamAction wraps each stream call so pipe errors are logged rather than
 * thrown.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.IO.Pipes;
using System.Security.AccessControl;
using System.Security.Principal;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.TicketAPI
{
    /// <summary>
    /// Provides a Named Pipe server that passes API calls onto an ITicketServer object.
    /// </summary>
    public class NamedPipeServer : ITicketAPI
    {
        /// <summary>
        /// Joined with the WTS user and session names to form the pipe name, so each user session
        /// gets its own pipe.
        /// </summary>
        private const string PipeNamePrefix = "CryptoIdentityAgentPipe";
        /// <summary>
        /// Smallest request: one command byte plus a four-byte little-endian instance number.
        /// </summary>
        private const int MinClientMessageLength = 5;
        /// <summary>
        /// Largest request: the five-byte minimum plus a four-byte little-endian argument; also the
        /// size of the receive buffer.
        /// </summary>
        private const int MaxClientMessageLength = 9;

        private ITicketServer ticketServer;

        /// <summary>
        /// Set by each WaitForConnection to the newest instance, so StopListening closes only that
        /// one.
        /// </summary>
        private NamedPipeServerStream currentStream;
        //We need this flag to correctly stop listening.  Otherwise we will get some Named Pipe Access Violation when closing the Pipe just after
        //Server issues a wait for connection with pending client trying to read
        private bool isStopped;

        /// <summary>
        /// Instantiates a new <see cref="NamedPipeServer"/>.
        /// </summary>
        /// <param name="ticketServer">The underlying server instance the named pipe server will delegate API calls to.</param>
        public NamedPipeServer(ITicketServer ticketServer)
        {
            this.ticketServer = ticketServer;
        }

        /// <summary>
        /// Start listening for connections.
        /// </summary>
        public void StartListening()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerStart, string.Empty);
            // Posts the first asynchronous wait and returns; later waits are posted from the
            // accept callback.
            WaitForConnection();
        }

        /// <summary>
        /// Stop listening to connections.
        /// </summary>
        public void StopListening()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerStop, string.Empty);

            // Set before the close so OnAcceptConnection, which checks it, skips completing and
            // reading the connection.
            isStopped = true;

            // An IOException or ObjectDisposedException from closing a broken or already closed
            // instance is only logged by PerformStreamAction.
            PerformStreamAction(currentStream, stream => { if (stream != null) { stream.Close(); stream.Dispose(); } });
        }

        private static string GetPipeName()
        {
            // If either WTS query fails it returns null, which string concatenation treats as
            // empty.
            return PipeNamePrefix + NativeMethods.GetUserName() + NativeMethods.GetSessionName();
        }

        /// <summary>
        /// On IOException it logs, then closes and disposes the stream so the connection ends,
        /// logging a second disposal error; an ObjectDisposedException, as from a stream already
        /// closed, is only logged. Other exception types reach the caller.
        /// </summary>
        private static void PerformStreamAction(NamedPipeServerStream stream, Action<NamedPipeServerStream> action)
        {
            //Named Pipe stream generates IOException when calling its public methods after underlying stream is closed 
            try
            {
                Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, "Performing stream action");
                action(stream);
                Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, "Performed stream action");
            }
            catch (IOException ex)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerCommError, ex);
                try
                {
                    stream.Close();
                    stream.Dispose();
                }
                catch (ObjectDisposedException exEx)
                {
                    Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerCommError, exEx);
                }
            }
            catch (ObjectDisposedException ex)
            {
                Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerCommError, ex);
            }
        }

        private void WaitForConnection()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, "WaitForConnection");

            try
            {
                // The ACL refuses read and write to network logons and gives the current process
                // user full control, so remote clients are refused while this user can connect.
                var sec = new PipeSecurity();
                
                sec.AddAccessRule(new PipeAccessRule(new SecurityIdentifier(WellKnownSidType.NetworkSid, null), PipeAccessRights.ReadWrite, AccessControlType.Deny));
                sec.AddAccessRule(new PipeAccessRule(WindowsIdentity.GetCurrent().User, PipeAccessRights.FullControl, AccessControlType.Allow));
                
                // Message mode lets one read return one whole client message, Asynchronous backs
                // the Begin/End calls, and with at most 20 instances creating another while all
                // are in use throws the IOException handled below.
                currentStream = new NamedPipeServerStream(GetPipeName(), PipeDirection.InOut, 20, PipeTransmissionMode.Message, PipeOptions.Asynchronous, 4096, 4096, sec);
            }
            catch (IOException ex)
            {
                Logger.LogData(EventId.NamedPipeServerCommError, "WaitForConnection - number of concurrent session exceeded", ex);
                return;
            }
            catch (Exception ex) //Catchall to make sure API does not crash during call
            {
                Logger.LogData(EventId.NamedPipeServerCommError, "WaitForConnection - unexpected exception thrown", ex);
                return;
            }

            // The state carries this instance through the callbacks, because currentStream may
            // already point at a newer instance when they run.
            var state = new NamedPipeState { Stream = currentStream };

            PerformStreamAction(state.Stream, pipeStream => currentStream.BeginWaitForConnection(OnAcceptConnection, state));
        }

        private void OnAcceptConnection(IAsyncResult result)
        {
            // The next listener is posted first so further clients can connect while this one is
            // served.
            WaitForConnection();

            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, "OnAcceptConnection");

            var state = (NamedPipeState)result.AsyncState;

            if (isStopped)
                return;

            PerformStreamAction(state.Stream, stream =>
            {
                // If the wait ended because the stream was closed, this throws and
                // PerformStreamAction handles it.
                state.Stream.EndWaitForConnection(result);

                // NamedPipeState is a struct, so the buffer is set on this local copy and that
                // copy is passed to BeginRead as the new state; the fresh buffer is zeroed.
                state.ReceiveBuffer = new byte[MaxClientMessageLength];
                state.Stream.BeginRead(state.ReceiveBuffer, 0, state.ReceiveBuffer.Length, OnReadComplete, state);
            });
        }

        private void OnReadComplete(IAsyncResult result)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, "OnReadComplete");

            var state = (NamedPipeState)result.AsyncState;

            var bytesRead = 0;

            PerformStreamAction(state.Stream, stream =>
                                                  {
                                                      // If EndRead fails, bytesRead stays 0 and the length
                                                      // check below rejects it.
                                                      bytesRead = state.Stream.EndRead(result);
                                                  });

            try
            {
                // For example, 0 bytes after a failed read throws here and the catch answers with
                // ErrorInternalError; if the stream is closed, that write fails and is only
                // logged.
                if (bytesRead < MinClientMessageLength)
                {
                    throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Pipe returned too few bytes: {0}.", bytesRead));
                }

                if (bytesRead > MaxClientMessageLength)
                {
                    throw new InvalidOperationException(string.Format(CultureInfo.InvariantCulture, "Pipe returned too many bytes: {0}.", bytesRead));
                }

                // Byte 0 is the command; a byte with no TicketApiCommand member still casts and
                // matches only the default case in InvokeTicketServer.
                var cmd = (TicketApiCommand)state.ReceiveBuffer[0];

                // Bytes 1 to 4 hold the instance in little-endian order; for example 01 02 00 00
                // gives 0x0201 = 513.
                var instance = ((uint)state.ReceiveBuffer[4] << 24) +
                              ((uint)state.ReceiveBuffer[3] << 16) +
                              ((uint)state.ReceiveBuffer[2] << 8) +
                              state.ReceiveBuffer[1];

                var arg = 0;
                // Six to eight bytes also take this branch, with unread high bytes zero from the
                // fresh buffer; bytes 02 00 00 00 give arg 2, and a top byte of 0x80 or more makes
                // arg negative because the shift is done on int.
                if (bytesRead > MinClientMessageLength)
                {
                    arg = (state.ReceiveBuffer[8] << 24) +
                                 (state.ReceiveBuffer[7] << 16) +
                                 (state.ReceiveBuffer[6] << 8) +
                                 state.ReceiveBuffer[5];
                }

                InvokeTicketServer(cmd, instance, state, arg);
            }
            catch (Exception ex) //Catchall to make sure API does not crash during call
            {
                Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerCommError, ex);
                // A null result makes WriteApiResult answer with ErrorInternalError, so a
                // malformed request still gets a four-byte reply.
                WriteApiResult(null, state);
            }
        }

        /// <summary>
        /// Ends the reply write and closes the stream, so a connection carries one request and at
        /// most one reply.
        /// </summary>
        private void OnWriteComplete(IAsyncResult result)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, "OnWriteComplete");

            var state = (NamedPipeState)result.AsyncState;

            PerformStreamAction(state.Stream, stream =>
            {
                state.Stream.EndWrite(result);
                state.Stream.Close();
                state.Stream.Dispose();
            });
        }

        /// <summary>
        /// Each recognised command calls one backend method and writes one reply; only GetGAVersion
        /// uses arg, and Initialize ignores instance.
        /// </summary>
        private void InvokeTicketServer(TicketApiCommand cmd, uint instance, NamedPipeState state, int arg)
        {
            Logger.LogData(TraceEventType.Verbose, EventId.NamedPipeServerComm, string.Format(CultureInfo.InvariantCulture, "InvokeTicketServer - {0}:{1}", instance, cmd));

            switch (cmd)
            {
                default:
                    break;

                case TicketApiCommand.Initialize:
                    WriteApiResult(ticketServer.Initialize(), state);
                    break;

                case TicketApiCommand.GetTicket:
                    WriteTicketResult(ticketServer.GetTicket(instance), state);
                    break;

                case TicketApiCommand.GetTicketNoAuth:
                    WriteTicketResult(ticketServer.GetTicketNoAuth(instance), state);
                    break;

                case TicketApiCommand.GetNewTicket:
                    WriteTicketResult(ticketServer.GetNewTicket(instance), state);
                    break;

                case TicketApiCommand.DestroyTicket:
                    WriteApiResult(ticketServer.DestroyTicket(instance), state);
                    break;

                case TicketApiCommand.Finalize:
                    WriteApiResult(ticketServer.Finalize(instance), state);
                    break;

                case TicketApiCommand.GetGAVersion:
                    WriteApiResult(ticketServer.GetGAVersion(instance, arg), state);
                    break;
            }
        }

        private void WriteTicketResult(TicketResult result, NamedPipeState state)
        {
            // Failure replies carry only the code; a null result is reported as
            // ErrorTicketNotAvailable.
            if (result == null || result.ResultCode != ResultCode.Success)
            {
                WriteErrorResult(state.Stream, result != null ? result.ResultCode : ResultCode.ErrorTicketNotAvailable, state);
                return;
            }

            byte[] message;

            // Success reply: four-byte little-endian code, the raw ticket bytes with no length
            // prefix, then a zero byte, so a 10-byte ticket gives 15 bytes.
            using (var memoryStream = new MemoryStream(sizeof(uint) + result.Ticket.Length + 1))
            using (var resultWriter = new BinaryWriter(memoryStream))
            {
                resultWriter.Write((uint)result.ResultCode);
                resultWriter.Write(result.Ticket);
                resultWriter.Write((byte)0);

                message = memoryStream.ToArray();
            }

            PerformStreamAction(state.Stream, stream =>
            {
                state.Stream.BeginWrite(message, 0, message.Length, OnWriteComplete, state);
            });
        }

        private void WriteApiResult(ApiResult result, NamedPipeState state)
        {
            // A null result, such as the one passed after a bad request in OnReadComplete, is
            // reported as ErrorInternalError.
            if (result == null || result.ResultCode != ResultCode.Success)
            {
                WriteErrorResult(state.Stream, result != null ? result.ResultCode : ResultCode.ErrorInternalError, state);
                return;
            }

            byte[] message;

            // The success reply is eight bytes, the four-byte code then the four-byte
            // little-endian ReturnValue; the stream grows past its initial capacity.
            using (var memoryStream = new MemoryStream(sizeof(uint) + 1))
            using (var resultWriter = new BinaryWriter(memoryStream))
            {
                resultWriter.Write((uint)result.ResultCode);
                resultWriter.Write(result.ReturnValue);

                message = memoryStream.ToArray();
            }

            PerformStreamAction(state.Stream, stream =>
            {
                state.Stream.BeginWrite(message, 0, message.Length, OnWriteComplete, state);
            });
        }

        /// <summary>
        /// Sends only the four-byte little-endian code, so ErrorTicketNotAvailable goes out as 09
        /// 00 10 80.
        /// </summary>
        private void WriteErrorResult(NamedPipeServerStream stream, ResultCode errorCode, NamedPipeState state)
        {
            byte[] message;

            using (var memoryStream = new MemoryStream(sizeof(uint)))
            using (var resultWriter = new BinaryWriter(memoryStream))
            {
                resultWriter.Write((uint)errorCode);
                message = memoryStream.ToArray();
            }

            PerformStreamAction(state.Stream, pipeStream =>
            {
                pipeStream.BeginWrite(message, 0, message.Length, OnWriteComplete, state);
            });
        }

        private void WriteSuccessResult(NamedPipeServerStream stream, NamedPipeState state)
        {
            byte[] message;

            using (var memoryStream = new MemoryStream(sizeof(uint)))
            using (var resultWriter = new BinaryWriter(memoryStream))
            {
                resultWriter.Write(0);
                message = memoryStream.ToArray();
            }

            PerformStreamAction(state.Stream, pipeStream =>
            {
                pipeStream.BeginWrite(message, 0, message.Length, OnWriteComplete, state);
            });
        }

        /// <summary>
        /// Per-connection state handed as AsyncState to each Begin call; being a struct, it is
        /// boxed there, and each callback unboxes its own copy.
        /// </summary>
        private struct NamedPipeState
        {
            public NamedPipeServerStream Stream;
            public byte[] ReceiveBuffer;
        }
    }
}
