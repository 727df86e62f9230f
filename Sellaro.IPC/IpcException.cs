/*
 * Exception carrying a caller-supplied message, used by the server to reject sends to itself.
 */
namespace Sellaro.IPC
{
    using System;

    public class IpcException : Exception
    {
        public IpcException(string message) : base(message)
        {
        }
    }
}
