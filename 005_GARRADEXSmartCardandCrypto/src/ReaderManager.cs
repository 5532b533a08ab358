/*
 * Polls the smart card subsystem every ten seconds for connected readers, keeping one
 * ISmartCardReader per reader name and re-raising each reader's card and reader events through
 * this class's own four events. Listen runs the loop on the calling thread: each pass reads the
 * current reader names through a short-lived context, stops and disposes readers whose names have
 * gone, then creates, wires and starts each newly seen reader on the thread pool. StopListening
 * only clears the flag the loop tests, so the loop ends at its next pass.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using GARRADEX.PeldevioCrossCutter;

namespace GARRADEX.SmartCardandCrypto
{
    public class ReaderManager
    {
        /// <summary>
        /// Readers currently tracked, matched to hardware by ReaderName; entries are added and
        /// removed only inside the Listen loop.
        /// </summary>
        private List<ISmartCardReader> readers = new List<ISmartCardReader>();

        public event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardInserted;
        public event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardRemoved;
        public event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardReaderInserted;
        public event EventHandler<SmartCardReader.SmartCardReaderEventArgs> CardReaderRemoved;

        /// <summary>
        /// Tested at the top of each pass of the Listen loop; setting it false ends the loop, but
        /// not until the current ten-second sleep has finished.
        /// </summary>
        public bool isListening { get; set; }

        /// <summary>
        /// Each of the four On methods raises its event only when a handler is attached, so with no
        /// subscribers nothing happens.
        /// </summary>
        private void OnCardReaderRemoved(object reader, SmartCardReader.SmartCardReaderEventArgs args)
        {
            if (CardReaderRemoved != null)
            {
                CardReaderRemoved(reader, args);
            }
        }

        private void OnCardReaderInserted(object reader, SmartCardReader.SmartCardReaderEventArgs args)
        {
            if (CardReaderInserted != null)
            {
                CardReaderInserted(reader, args);
            }
        }

        private void OnCardRemoved(object reader, SmartCardReader.SmartCardReaderEventArgs args)
        {
            if (CardRemoved != null)
            {
                CardRemoved(reader, args);
            }
        }

        private void OnCardInserted(object reader, SmartCardReader.SmartCardReaderEventArgs args)
        {
            if (CardInserted != null)
            {
                CardInserted(reader, args);
            }
        }

        public void Listen()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStartListening, "ReaderManager Listen Start");

            isListening = true;
            // Pause between polls in milliseconds, so a reader being plugged in or out is noticed
            // up to ten seconds later.
            int checkDelay = 10000;

            IntPtr context = IntPtr.Zero;

            try
            {
                while (isListening)
                {
                    Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStartListening, string.Format("ReaderManager checking for changed hardware, next check in {0}ms", checkDelay));

                    #region Remove Unplugged Cards

                    // A fresh context is opened and closed on every pass just to read the names,
                    // so none is held open across the sleep.
                    context = SmartCardReader.GetSCardContext();
                    var allConnectedReaders = SmartCardReader.GetReaderNames(context);
                    SmartCardReader.CloseSCardContext(ref context);
               
                    // Removals are gathered first and applied after the loop, because removing
                    // from readers while enumerating it would throw.
                    List<ISmartCardReader> readersToRemove = new List<ISmartCardReader>();

                    foreach (var reader in readers)
                    {
                        // A tracked reader whose name is absent from this poll is treated as
                        // unplugged, since its own removal event may not have been seen.
                        if (!allConnectedReaders.Contains(reader.ReaderName))
                        {
                            // Card has been Unplugged and Missed by a Card Removed event!
                            Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStartListening, string.Format("Removing Existing Card:{0} - not found in reader list", reader.DisplayName));

                            readersToRemove.Add(reader);

                            var args = new SmartCardReader.SmartCardReaderEventArgs
                                {
                                    Reader = reader,
                                    State = SmartCardReader.EventType.CardReaderInserted
                                };
                            OnCardReaderRemoved(this, args);

                            // The reader stops listening before it is disposed in the following
                            // loop.
                            reader.StopListening();
                        }
                    }

                    foreach (var reader in readersToRemove)
                    {
                        reader.Dispose();
                        readers.Remove(reader);
                    }

                    #endregion

                    #region Add New Cards

                    foreach (var item in allConnectedReaders)
                    {
                        // The name lookup decides whether a reader is new; names already tracked
                        // are skipped, so each name gets at most one reader object.
                        ISmartCardReader existingReader =
                            readers.FirstOrDefault(s => s.ReaderName == item);

                        if (existingReader == null)
                        {
                            existingReader = CreateNewSmartCard(item);
                            readers.Add(existingReader);

                            // Initialisation and event wiring happen before the reader starts
                            // listening, so events it raises from its first moment reach this
                            // manager's subscribers.
                            existingReader.InitialiseSmartCard();
                            existingReader.CardReaderRemoved += OnCardReaderRemoved;
                            existingReader.CardReaderInserted += OnCardReaderInserted;
                            existingReader.CardInserted += OnCardInserted;
                            existingReader.CardRemoved += OnCardRemoved;

                            // Fire off the event before we call Listen() to help ensure the event gets fired in the correct order.
                            var args = new SmartCardReader.SmartCardReaderEventArgs
                                {
                                    Reader = existingReader,
                                    State = SmartCardReader.EventType.CardReaderInserted
                                };
                            OnCardReaderInserted(this, args);

                            Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStartListening, string.Format("Created new SmartCardReader:{0}", existingReader.DisplayName));

                            // Each reader's Listen runs on a thread-pool thread, leaving this loop
                            // free to keep polling.
                            ThreadPool.QueueUserWorkItem(existingReader.Listen);
                        }
                    }

                    // Sleep Loop
                    Thread.Sleep(checkDelay);

                    #endregion
                }
            }
            finally
            {
                // Releases the context if an exception is thrown mid-pass, for example by
                // GetReaderNames before the in-loop close.
                SmartCardReader.CloseSCardContext(ref context);
            }

            Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStartListening, "ReaderManager Listen End");
        }

        public void StartListening()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStartListening, "ReaderManager StartListening");

            // Listen blocks until StopListening is called from another thread, so this call does
            // not return while polling continues.
            Listen();
        }

        public void StopListening()
        {
            Logger.LogData(TraceEventType.Verbose, EventId.SmartCardStopListening, "ReaderManager StopListening");
            isListening = false;
        }

        /// <summary>
        /// Easier to test!
        /// </summary>
        public static ISmartCardReader CreateNewSmartCard(string readerName)
        {
            // Listen calls this factory once for each newly seen reader name.
            return new SmartCardReader(readerName);
        }
    }
}
