/*
 * Contract for anything that can send an IpcMessage; the client implements it.
 */
namespace Sellaro.IPC
{
    using Sellaro.IPC.Messages;

    public interface IIpcMessageSender
    {
        void Send(IpcMessage message);
    }
}
