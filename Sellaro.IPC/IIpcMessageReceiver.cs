/*
 * Callbacks through which the engine and endpoints report incoming messages, pings and dead peers.
 */
namespace Sellaro.IPC
{
    using Sellaro.IPC.Messages;

    internal interface IIpcMessageReceiver
    {
        void OnMessage(IpcMessage message);

        void PingReceived(string endpointName);

        void RemoteEndpointDead(string endpointName);
    }
}
