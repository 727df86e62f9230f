/*
 * Supplies named event handles and shared memory by name; an event is requested unsignaled unless
 * stated.
 */
namespace Sellaro.IPC
{
    using System.IO.MemoryMappedFiles;
    using System.Threading;

    internal interface IIpcWaitHandleFactory
    {
        EventWaitHandle GetEventWaitHandle(string name, bool signaled = false);

        MemoryMappedFile GetSharedMemory(string name);
    }
}
