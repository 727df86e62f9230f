/*
 * Hosts the hub: it creates the shared objects, learns clients from their pings and, every ping
 * period, broadcasts a ping and prunes clients silent for ten seconds. A first ping raises
 * ConnectionOpened; a shutdown notice, a failed handshake or a timeout removes the client and
 * raises ConnectionLost. Stop tells all clients it is going away before stopping the engine and
 * emptying the database.
 */
namespace Sellaro.IPC
{
    using log4net;
    using System;
    using Sellaro.IPC.Messages;
    using System.IO.MemoryMappedFiles;
    using System.Threading;
    using Sellaro.Validation;

    /// <summary>
    /// Provides a way to communicate between seperate applications using memory mapped file.
    /// </summary>
    public sealed class IpcMessengerServer : IDisposable, IIpcMessageReceiver
    {
        private readonly IpcDatabase _database;
        private readonly ILog _log;
        private readonly IpcEndpoint _me;
        private readonly Timer _pingTimer;
        private readonly IpcMessageEngine _messageEngine;

        public IpcMessengerServer(string myName, string hubIdentifier, ILog log)
        {
            this._log = log;
            this._pingTimer = new Timer(state => PingTimerOnElapsed(), null, Timeout.Infinite, IpcMessageEngine.PingPeriod);
            // true makes the factory create the shared regions with access for every user, so the
            // server must start before clients open them.
            var resourceFactory = new IpcSharedResourceFactory(hubIdentifier, IpcMessageEngine.BufferSize, true, log);
            this._me = new IpcEndpoint(myName, resourceFactory, this._log, this);
            // The database receives me so it can refuse to add the server's own name.
            this._database = new IpcDatabase(resourceFactory, this._log, this, this._me);
            this._messageEngine = new IpcMessageEngine(this._log, this._me, resourceFactory, this);
        }

        public event EventHandler<IpcConnectionEventArgs> ConnectionLost;

        public event EventHandler<IpcConnectionEventArgs> ConnectionOpened;

        public event EventHandler<IpcMessageEventArgs> MessageReceived;

        public int EndpointCount => this._database.EndpointCount;

        public void Broadcast(IpcMessage message)
        {
            // Sends to a snapshot of known clients; with none the engine returns without sending.
            this._messageEngine.Send(message, this._database.Endpoints);
        }

        public void Dispose()
        {
            Stop();
            this._messageEngine.Dispose();
            this._database.Dispose();
            this._me.Dispose();
            this._pingTimer.Dispose();
            GC.SuppressFinalize(this);
        }

        public void OnConnectionLost(string clientName)
        {
            this._log.Info("Connection lost: " + clientName);
            ConnectionLost?.Invoke(this, new IpcConnectionEventArgs(clientName));
        }

        public void OnConnectionOpened(string clientName)
        {
            this._log.Info("Connection opened: " + clientName);
            ConnectionOpened?.Invoke(this, new IpcConnectionEventArgs(clientName));
        }

        public void OnMessage(IpcMessage message) => MessageReceived?.Invoke(this, new IpcMessageEventArgs(message));

        public void PingReceived(string endpointName)
        {
            // A first ping creates the entry and raises ConnectionOpened; later pings only refresh
            // its last-ping time.
            using (new SellaroLock(this._database))
            {
                // add or update with the client into the database
                if (this._database.TryAdd(endpointName))
                {
                    OnConnectionOpened(endpointName);
                }
                else
                {
                    this._database.Ping(endpointName);
                }
            }
        }

        public void RemoteEndpointDead(string endpointName)
        {
            // ConnectionLost is raised whether or not the name was in the database.
            this._database.RemoveDead(endpointName);
            OnConnectionLost(endpointName);
        }

        public void SendTo(string endpointName, IpcMessage message)
        {
            // Checked before lookup because Get throws for the server's own name.
            if (endpointName == this._me.Name)
                throw new IpcException("You cannot send a message to yourself.");

            // An unknown name is created on the spot by Get, so a send to an absent client waits
            // one second for the acknowledgement, then removes it and raises ConnectionLost.
            var endpoint = this._database.Get(endpointName);
            this._messageEngine.Send(message, endpoint);
        }

        public void Start()
        {
            this._messageEngine.Start();
            StartPinging();
            this._log.Debug("Running");
        }

        public void Stop()
        {
            this._log.Debug($"{GetType().Name}.Stop()");

            StopPinging();

            this._log.Debug($"{GetType().Name} - Broadcast shutting down message");
            // Sent while the engine still runs; clients receiving it mark themselves disconnected.
            Broadcast(new EndpointShuttingDownMessage());

            this._log.Debug($"{GetType().Name}_messageEngine.Stop()");
            this._messageEngine.Stop();
            // Clear rather than Dispose, so the server can Start again with an empty table.
            this._database.Clear();

            this._log.Debug($"{GetType().Name}.Stop() complete");
        }

        private void PingTimerOnElapsed()
        {
            Broadcast(new PingMessage());
            // Runs after the broadcast; endpoints whose last ping is over ten seconds old are
            // removed through RemoteEndpointDead.
            this._database.RemoveDead();
        }

        private void StartPinging() => this._pingTimer.Change(IpcMessageEngine.PingStart, IpcMessageEngine.PingPeriod);

        private void StopPinging() => this._pingTimer.Change(Timeout.Infinite, IpcMessageEngine.PingPeriod);
    }
}
