/*
 * Keeps the server's table of remote endpoints keyed by name, creating them from pings and
 * removing them when they die or stop pinging. TryAdd builds an endpoint from a name with the
 * shared factory, and Get recreates a missing entry on demand. The no-argument RemoveDead asks
 * each endpoint to check its last ping, which calls back into the receiver to remove it by name.
 */
namespace Sellaro.IPC
{
    using log4net;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Runtime.Remoting.Contexts;

    /// <summary>
    /// As a ContextBoundObject marked [Synchronization], the runtime lets only one thread at a time
    /// run inside the instance.
    /// </summary>
    [Synchronization]
    internal sealed class IpcDatabase : ContextBoundObject, IDisposable
    {
        private readonly Dictionary<string, IpcEndpoint> _endpoints = new Dictionary<string, IpcEndpoint>();
        private readonly IIpcWaitHandleFactory _ipcWaitHandleFactory;
        private readonly ILog _log;
        private readonly IpcEndpoint _me;
        private readonly IIpcMessageReceiver _receiver;
        private bool _disposed;

        /// <summary>
        /// me is the local endpoint; TryAdd compares against its name so the server never lists
        /// itself.
        /// </summary>
        public IpcDatabase(IIpcWaitHandleFactory ipcWaitHandleFactory, ILog log, IIpcMessageReceiver receiver, IpcEndpoint me)
        {
            // init database or it will throw
            ipcWaitHandleFactory.GetEventWaitHandle("databaselock", true);
            ipcWaitHandleFactory.GetSharedMemory("database");
            this._ipcWaitHandleFactory = ipcWaitHandleFactory;
            this._log = log;
            this._receiver = receiver;
            this._me = me;
        }

        /// <summary>
        /// Returns a snapshot array, so callers can enumerate while endpoints are added or removed.
        /// </summary>
        public IpcEndpoint[] Endpoints => this._endpoints.Values.ToArray();

        public int EndpointCount => this._endpoints.Count;

        public void Dispose()
        {
            if (this._disposed)
                return;
            this._disposed = true;
            // ToList copies the values before each endpoint is disposed; a second Dispose returns
            // at once through _disposed.
            this._endpoints.Values.ToList().ForEach(c => c.Dispose());
            GC.SuppressFinalize(this);
        }

        public void Add(IpcEndpoint endpoint)
        {
            this._log.Debug("Adding client to database: " + endpoint.Name);
            // A duplicate name is ignored and the first endpoint stays in place, though the debug
            // line is still logged.
            if (!this._endpoints.ContainsKey(endpoint.Name))
                this._endpoints.Add(endpoint.Name, endpoint);
        }

        public void Clear()
        {
            // Disposes every endpoint's event handles before emptying the table; unlike Dispose it
            // can run repeatedly and leaves the database usable.
            foreach (var endpoint in _endpoints.Values)
            {
                endpoint.Dispose();
            }
            _endpoints.Clear();
        }

        public IpcEndpoint Get(string endpointName)
        {
            // A name missing from the table is recreated through TryAdd rather than failing. For
            // the local endpoint's own name TryAdd returns false, so the indexer below throws
            // KeyNotFoundException, which is logged and rethrown.
            if (this._endpoints.TryGetValue(endpointName, out var endpoint))
                return endpoint;

            try
            {
                //Recovery work around to add the endpoint back into the dictionary, so it can resume processing.
                TryAdd(endpointName);
                this._log.Info($"Endpoint {endpointName} added back into the IPCDatabase endpoints dictionary.");

                return this._endpoints[endpointName];
            }
            catch (Exception exception)
            {
                this._log.Error(
                    $"Failed to add the endpoint {endpointName} back into the IPCDatabase endpoints dictionary", exception);
                // rethrow the exception as we cannot recover from this.
                throw;
            }
        }

        public void Ping(string endpointName)
        {
            // Throws KeyNotFoundException for an unknown name; the server calls this only after
            // TryAdd returned false.
            this._endpoints[endpointName].Ping();
        }

        public void RemoveDead(string endpointName)
        {
            this._log.Debug("Removing client from database: " + endpointName);
            if (this._endpoints.TryGetValue(endpointName, out var endpoint))
            {
                this._endpoints.Remove(endpointName);
                endpoint.Dispose();

                this._log.Debug("Endpoint removed: " + endpointName);
            }

            this._log.Debug("Removing client from database: " + endpointName + " complete.");
        }

        public void RemoveDead()
        {
            // Iterates over a copy because ShutdownIfProbablyDead can call back into
            // RemoteEndpointDead, which removes entries during the loop.
            foreach (var endpoint in this._endpoints.Values.ToList())
                endpoint.ShutdownIfProbablyDead();
        }

        public bool TryAdd(string name)
        {
            // Returns true only when a new endpoint was created; the local name and an existing
            // name both give false.
            if (name == this._me.Name)
                return false;
            if (!this._endpoints.ContainsKey(name))
            {
                Add(new IpcEndpoint(name, this._ipcWaitHandleFactory, this._log, this._receiver));
                return true;
            }

            return false;
        }
    }
}
