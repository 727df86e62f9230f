/*
 * Moves messages between processes through one shared memory region guarded by a named auto-reset
 * event that acts as a cross-process write lock. Send takes that lock, serializes the message into
 * the region, sets each target's sent event and waits for each target's acknowledgement before
 * releasing it. Start opens the shared resources and launches a listener that reads the region and
 * queues each message, plus two consumers: one hands ordinary messages to the receiver, one
 * handles pings, debug text and shutdown notices. Stop cancels the consumers, ends the listener
 * loop and joins all three.
 */
namespace Sellaro.IPC
{
    using log4net;
    using Sellaro.IPC.Exceptions;
    using Sellaro.IPC.Messages;
    using Sellaro.Validation;
    using System;
    using System.Collections.Concurrent;
    using System.IO;
    using System.IO.MemoryMappedFiles;
    using System.Linq;
    using System.Threading;

    /// <summary>
    /// The engine driving the message passing and queuing logic, used in both the client and the server
    /// </summary>
    internal class IpcMessageEngine : IDisposable
    {
        /// <summary>
        /// Size of the view read on each receive: 1024*256 = 262,144 bytes, also the size the
        /// server's factory gives each shared region.
        /// </summary>
        public const long BufferSize = 1024*256; // 256Kb
        /// <summary>
        /// Client and server both ping at this interval; IpcEndpoint treats ten seconds without a
        /// ping as death, so this must stay well below that.
        /// </summary>
        public const int PingPeriod = 2000; // In milliseconds: take care if you change this!
        public const int PingStart = 500; // In milliseconds: take care if you change this!
        /// <summary>
        /// How long Send waits for the write lock before dropping the message with only a debug
        /// log.
        /// </summary>
        private const int SendAssumeAnEndpointDiedUncleanlyTimeout = 500;
        /// <summary>
        /// Listener wait slice, so the loop rechecks _stopping at least every 200 ms.
        /// </summary>
        private const int ThreadWaitTimeout = 200;

        private readonly BlockingCollection<IpcMessage> _messageQueue = new BlockingCollection<IpcMessage>();
        /// <summary>
        /// Separate queues keep pings and shutdown notices flowing even while a slow receiver
        /// handler blocks the ordinary queue.
        /// </summary>
        private readonly BlockingCollection<IpcMessage> _specialMessageQueue = new BlockingCollection<IpcMessage>();
        private readonly object _syncLock = new object();
        private readonly ILog _log;
        private readonly IpcEndpoint _me;
        private readonly IIpcMessageReceiver _receiver;
        private readonly IIpcWaitHandleFactory _resourceFactory;
        private CancellationTokenSource _cancellationTokenSource;
        /// <summary>
        /// True while this instance holds the shared write lock, so Stop can release it if a Send
        /// is in progress.
        /// </summary>
        private bool _iveGotMessageWriteLock;
        private Thread _listenThread;
        private MemoryMappedFile _messageSharedMemory;
        private EventWaitHandle _messageSharedMemoryAvailable;
        private Thread _processThread;
        private Thread _specialProcessThread;
        /// <summary>
        /// Polled by the listener loop; the consumer threads stop through the cancellation token
        /// instead.
        /// </summary>
        private bool _stopping;

        public IpcMessageEngine(ILog log, IpcEndpoint me, IIpcWaitHandleFactory resourceFactory, IIpcMessageReceiver receiver)
        {
            this._log = log;
            this._me = me;
            this._resourceFactory = resourceFactory;
            this._receiver = receiver;
        }

        /// <summary>
        /// Applied only to the two consumer threads when Start creates them, so it must be set
        /// before Start.
        /// </summary>
        public ApartmentState? ThreadApartmentState { get; set; }

        public void Dispose()
        {
            this.Stop();
            this._cancellationTokenSource?.Dispose();
            this._messageSharedMemory?.Dispose();
            this._messageSharedMemoryAvailable?.Dispose();
            GC.SuppressFinalize(this);
        }

        public void Send(IpcMessage message, params IpcEndpoint[] endpoints)
        {
            if (!endpoints.Any())
                return;

            // The lock event is auto-reset, so a successful wait takes it and blocks senders in
            // every process until the Set in finally. After 500 ms without it the message is
            // dropped.
            if (!this._messageSharedMemoryAvailable.WaitOne(SendAssumeAnEndpointDiedUncleanlyTimeout))
            {
                this._log.Debug("Shared memory not available. Not sending message to: " +
                                string.Join(", ", endpoints.Select(e => e.Name)) + "; message type: " +
                                message.GetType().Name);
                return;
            }

            this._iveGotMessageWriteLock = true;

            this._log.Debug("Shared memory available. Sending message to: " +
                            string.Join(", ", endpoints.Select(e => e.Name)) + "; message type: " +
                            message.GetType().Name);

            try
            {
                message.From = this._me.Name;
                this._messageSharedMemory.Write(message);

                // All targets are signalled before any acknowledgement is awaited, so they read
                // concurrently; each wait lasts up to one second, so three unresponsive targets
                // hold the lock about three seconds.
                foreach (var endpoint in endpoints)
                {
                    this._log.Debug("Signalling message sent: " + endpoint.Name + "; message type: " + message.GetType().Name);
                    endpoint.SignalMessageSent();
                }

                foreach (var endpoint in endpoints)
                {
                    this._log.Debug("Waiting for message received: " + endpoint.Name + "; message type : " + message.GetType().Name);
                    endpoint.WaitUntilMessageReceived();
                }
            }
            finally
            {
                // Released even when serialization throws, otherwise every process would stay
                // locked out of the region.
                this._messageSharedMemoryAvailable.Set();
                this._iveGotMessageWriteLock = false;
            }
        }

        public void Start()
        {
            using (new SellaroLock(this._syncLock))
            {
                GetSharedResources();

                this._stopping = false;
                // A fresh token source per Start lets the engine restart after Stop, whose token
                // is already cancelled.
                this._cancellationTokenSource = new CancellationTokenSource();

                this._specialProcessThread = NewProcessThread(this._specialMessageQueue, message => Special(message));
                this._specialProcessThread.Start();

                this._processThread = NewProcessThread(this._messageQueue, message => this._receiver.OnMessage(message));
                this._processThread.Start();

                this._listenThread = NewListenThread();
                this._listenThread.Start();
            }
        }

        public void Stop()
        {
            using (new SellaroLock(this._syncLock))
            {
                this._log.Debug(GetType().Name + ".Stop()");

                // release the message write lock if we can
                if (this._iveGotMessageWriteLock)
                    this._messageSharedMemoryAvailable.Set();

                // Cancelling unblocks the consumers' Take calls; the listener exits on _stopping
                // within one 200 ms wait slice, so the joins below complete.
                this._cancellationTokenSource?.Cancel();

                this._stopping = true;

                this._listenThread?.Join();
                this._processThread?.Join();
                this._specialProcessThread?.Join();

                this._log.Debug(GetType().Name + ".Stop() complete.");
            }
        }

        private void GetSharedResources()
        {
            try
            {
                this._messageSharedMemory = this._resourceFactory.GetSharedMemory("messsages");
                this._messageSharedMemoryAvailable = this._resourceFactory.GetEventWaitHandle("messageslock", true);
            }
            catch (FileNotFoundException exception)
            {
                this._log.Debug("Failed construct", exception);
                throw;
            }
            catch (WaitHandleCannotBeOpenedException exception)
            {
                this._log.Debug("Failed construct", exception);
                throw;
            }
        }

        private Thread NewListenThread()
        {
            return new Thread(() =>
            {
                while (!this._stopping)
                {
                    // A signal means a sender has written the region; a timeout just loops to
                    // recheck _stopping.
                    if (this._me.WaitForMessageSent(ThreadWaitTimeout))
                    {
                        try
                        {
                            this._log.Debug("Message received. Message being read from shared memory.");
                            var message = (IpcMessage)this._messageSharedMemory.Read(BufferSize);

                            // IsSpecial routes pings, debug text and shutdown notices to their own
                            // queue.
                            if (message.IsSpecial)
                            {
                                this._log.Debug("Message is a special message; adding it to the special message queue.");
                                this._specialMessageQueue.Add(message);
                            }
                            else
                            {
                                this._log.Debug("Message is not a special message; adding message to the message queue.");
                                this._messageQueue.Add(message);
                            }
                        }
                        catch (Exception exception)
                        {
                            this._log.Debug("Exception in ListenForMessages!", exception);
                        }
                        finally
                        {
                            // The acknowledgement is sent even after a failed read, so the
                            // sender's one-second wait does not expire and report this endpoint
                            // dead.
                            this._log.Debug("Processing finally, signalling message received.");
                            // signal the sending app that the message has been received
                            this._me.SignalMessageReceived();
                        }
                    }
                }
            })
            { IsBackground = true, Name = GetType().Name + "_ListenForMessages" };
        }

        private Thread NewProcessThread(BlockingCollection<IpcMessage> queue, Action<IpcMessage> action)
        {
            var thread = new Thread(() =>
            {
                while (true)
                {
                    try
                    {
                        // Blocks until a message arrives or Stop cancels the token; cancellation
                        // is the only exit from the loop, other errors are logged and consumption
                        // continues.
                        var message = queue.Take(this._cancellationTokenSource.Token);
                        action(message);
                    }
                    catch (OperationCanceledException)
                    {
                        break;
                    }
                    catch (Exception exception)
                    {
                        this._log.Error(exception);
                    }
                }
            })
            { IsBackground = true, Name = GetType().Name + "_ProcessMessages" };

            if (ThreadApartmentState != null)
                thread.SetApartmentState(ThreadApartmentState.GetValueOrDefault());

            return thread;
        }

        /// <summary>
        /// Returns true for the three special types and false for any other, but the consumer
        /// thread discards the result.
        /// </summary>
        private bool Special(IpcMessage message)
        {
            this._log.Debug("Processing special message: " + message.GetType().Name + " from: " + message.From);
            switch (message)
            {
                case DebugMessage debugMessage:
                    this._log.Info(debugMessage.Text);
                    return true;

                case PingMessage _:
                    // The server adds or refreshes the sender on a ping; the client marks itself
                    // connected.
                    this._receiver.PingReceived(message.From);
                    return true;

                case EndpointShuttingDownMessage _:
                    this._log.Info("Endpoint shutting down: " + message.From);
                    this._receiver.RemoteEndpointDead(message.From);
                    return true;
            }
            return false;
        }
    }
}
