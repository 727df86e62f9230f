/*
 * Event data carrying the new connected state, raised by the client when its connection flag
 * flips.
 */
namespace Sellaro.IPC
{
    using System;

    public class IpcConnectedChangedEventArgs : EventArgs
    {
        private readonly bool _connected;

        public IpcConnectedChangedEventArgs(bool connected)
        {
            this._connected = connected;
        }

        public bool Connected => this._connected;
    }
}
