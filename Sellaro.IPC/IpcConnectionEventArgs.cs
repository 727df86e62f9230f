/*
 * Event data naming the client whose connection the server reports as opened or lost.
 */
namespace Sellaro.IPC
{
    using System;

    public class IpcConnectionEventArgs : EventArgs
    {
        private readonly string _clientName;

        public IpcConnectionEventArgs(string clientName)
        {
            this._clientName = clientName;
        }

        public string ClientName => this._clientName;
    }
}
