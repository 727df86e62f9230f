/*
 * Internal exception type carrying no data beyond the base Exception.
 */
namespace Sellaro.IPC
{
    using System;

    internal class IpcDeadClientException : Exception
    {
        public IpcDeadClientException()
        {
        }
    }
}
