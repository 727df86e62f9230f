/*
 * Event data wrapping one received IpcMessage, raised by both client and server when an ordinary
 * message arrives.
 */
namespace Sellaro.IPC
{
    using System;
    using Sellaro.IPC.Messages;

    public class IpcMessageEventArgs : EventArgs
    {
        private readonly IpcMessage _message;

        public IpcMessageEventArgs(IpcMessage message)
        {
            this._message = message;
        }

        public IpcMessage Message => this._message;
    }
}
