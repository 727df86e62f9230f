/*
 * Connects one process to a running server over the shared hub: it runs a message engine for its
 * own endpoint and pings the server on a timer. Connection state comes only from pings received:
 * any ping sets Connected, while a failed handshake, a shutdown notice or ten seconds of silence
 * clears it, raising ConnectedChanged on each flip. Send drops messages while disconnected.
 */
namespace Sellaro.IPC
{
    using log4net;
    using Sellaro.IPC.Messages;
    using System;
    using System.IO.MemoryMappedFiles;
    using System.Threading;

    public sealed class IpcMessengerClient : IDisposable, IIpcMessageReceiver, IIpcMessageSender
    {
        private readonly ILog _log;
        private readonly IpcEndpoint _me;
        private bool _connected;
        private readonly IpcMessageEngine _messageEngine;
        private readonly Timer _pingTimer;
        private readonly IpcEndpoint _server;

        public IpcMessengerClient(string myName, string hubIdentifier, string serverName, ILog log)
        {
            this._log = log;
            // Created stopped with Timeout.Infinite; only Start arms it.
            this._pingTimer = new Timer(state => PingTimeoutOnElapsed(), null, Timeout.Infinite, IpcMessageEngine.PingPeriod);
            // false makes the factory open the existing shared memory instead of creating it, so
            // Start fails if the server has not created the region.
            var resourceFactory = new IpcSharedResourceFactory(hubIdentifier, IpcMessageEngine.BufferSize, false, log);
            this._server = new IpcEndpoint(serverName, resourceFactory, this._log, this);
            this._me = new IpcEndpoint(myName, resourceFactory, this._log, this);
            this._messageEngine = new IpcMessageEngine(this._log, this._me, resourceFactory, this);
        }

        public event EventHandler<IpcConnectedChangedEventArgs> ConnectedChanged;

        public event EventHandler<IpcMessageEventArgs> MessageReceived;

        public bool Connected
        {
            get => this._connected;
            private set
            {
                // Compared before assigning so the event fires only on a real change; repeated
                // pings while connected raise nothing.
                var changed = value != this._connected;
                this._connected = value;

                if (!changed)
                    return;

                OnConnectedChanged();
            }
        }

        public ApartmentState? ThreadAppartmentState
        {
            get => this._messageEngine.ThreadApartmentState;
            set => this._messageEngine.ThreadApartmentState = value;
        }

        public void Dispose()
        {
            Stop();
            this._me.Dispose();
            this._messageEngine.Dispose();
            this._server.Dispose();
            this._pingTimer.Dispose();
            GC.SuppressFinalize(this);
        }

        public void OnMessage(IpcMessage message) => MessageReceived?.Invoke(this, new IpcMessageEventArgs(message));

        public void PingReceived(string endpointName)
        {
            this._log.Debug("PING from: " + endpointName);
            // The sender's name is only logged, not checked; refreshing the server's last-ping
            // time keeps ShutdownIfProbablyDead from firing.
            Connected = true;
            this._server.Ping();
        }

        /// <summary>
        /// Ignores the name and marks the client disconnected; the next ping received reconnects
        /// it.
        /// </summary>
        public void RemoteEndpointDead(string endpointName) => this.Connected = false;

        public void Send(IpcMessage message)
        {
            if (!this.Connected)
                return;

            this._messageEngine.Send(message, this._server);
        }

        public void Start()
        {
            this._messageEngine.Start();
            StartPinging();
            this._log.Debug("Running");
        }

        public void Stop()
        {
            StopPinging();
            // The notice is skipped when already disconnected, because Send checks Connected.
            Send(new EndpointShuttingDownMessage());
            this._messageEngine.Stop();
        }

        private void OnConnectedChanged()
        {
            this._log.Info("CONNECTED: " + this._connected);
            ConnectedChanged?.Invoke(this, new IpcConnectedChangedEventArgs(Connected));
        }

        private void PingTimeoutOnElapsed()
        {
            // Pings bypass the Connected check, so a disconnected client keeps announcing itself
            // and can reconnect.
            this._messageEngine.Send(new PingMessage(), this._server);
            // Ten seconds without a server ping marks the connection lost.
            this._server.ShutdownIfProbablyDead();
        }

        private void StartPinging() => this._pingTimer.Change(IpcMessageEngine.PingStart, IpcMessageEngine.PingPeriod);

        private void StopPinging() => this._pingTimer.Change(Timeout.Infinite, IpcMessageEngine.PingPeriod);
    }
}
