/*
 * Declares the ping and shutdown messages, which the engine handles itself, and a pong message
 * that travels as an ordinary one.
 */
namespace Sellaro.IPC.Messages
{
    using System;

    [Serializable]
    public class PingMessage : IpcMessage
    {
        internal override bool IsSpecial => true;
    }

    [Serializable]
    public class PongMessage : IpcMessage
    {
    }

    [Serializable]
    public class EndpointShuttingDownMessage : IpcMessage
    {
        internal override bool IsSpecial => true;
    }
}
