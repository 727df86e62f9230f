/*
 * Wraps the pair of named auto-reset events that form one endpoint's side of the handshake, plus
 * the time of its last ping. A sender sets the peer's sent event and then waits on the peer's
 * received event; the peer's listener waits on its own sent event and sets its received event when
 * done. A failed or abandoned wait, or ten seconds without a ping, is reported to the receiver as
 * a dead endpoint.
 */
namespace Sellaro.IPC
{
    using log4net;
    using Sellaro.IPC.Messages;
    using System;
    using System.Threading;

    internal sealed class IpcEndpoint : IDisposable
    {
        private readonly ILog _log;
        private readonly EventWaitHandle _messageReceived;
        private readonly EventWaitHandle _messageSent;
        private readonly string _name;
        private readonly IIpcMessageReceiver _receiver;

        /// <summary>
        /// The time when the server last received a ping from this endpoint,
        /// so we can handle this endpoint going away suddenly without us getting
        /// the <see cref="EndpointShuttingDownMessage"/>
        /// </summary>
        private DateTime _lastPing = DateTime.UtcNow;

        public IpcEndpoint(string name, IIpcWaitHandleFactory ipcWaitHandleFactory, ILog log,
            IIpcMessageReceiver receiver)
        {
            this._name = name;
            this._log = log;
            this._receiver = receiver;
            _messageReceived = ipcWaitHandleFactory.GetEventWaitHandle(this._name + "received");
            _messageSent = ipcWaitHandleFactory.GetEventWaitHandle(this._name + "sent");
        }

        public string Name => this._name;

        public void Dispose()
        {
            this._messageReceived.Close();
            this._messageReceived.Dispose();
            this._messageSent.Close();
            this._messageSent.Dispose();
            GC.SuppressFinalize(this);
        }

        public void SignalMessageReceived()
        {
            // signal the event that my client is done
            this._messageReceived.Set();
        }

        public void SignalMessageSent()
        {
            HandleDead(() => this._messageSent.Set());
        }

        public bool WaitForMessageSent(int timeout = -1) => this._messageSent.WaitOne(timeout);

        public void WaitUntilMessageReceived()
        {
            // Waits at most one second for the peer to acknowledge.
            HandleDead(() => this._messageReceived.WaitOne(1000));
        }

        /// <summary>
        /// Only a true result returns quietly; a false result or an AbandonedMutexException reports
        /// the peer dead by name. For example, a received wait that times out after 1000 ms removes
        /// the endpoint.
        /// </summary>
        private void HandleDead(Func<bool> function)
        {
            try
            {
                if (function())
                    return;
            }
            catch (AbandonedMutexException e)
            {
                this._log.Debug("AbandonedMutexException", e);
            }

            this._receiver.RemoteEndpointDead(Name);
        }

        public void ShutdownIfProbablyDead()
        {
            // With pings every 2000 ms, about five missed pings pass before the 10-second limit
            // reports the endpoint dead.
            if (DateTime.UtcNow.Subtract(this._lastPing) > new TimeSpan(0, 0, 0, 10))
                this._receiver.RemoteEndpointDead(Name);
        }

        public void Ping() => this._lastPing = DateTime.UtcNow;
    }
}
