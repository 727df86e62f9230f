/*
 * Defines an exception whose parameterless constructor supplies a fixed not-running message.
 */
namespace Sellaro.IPC.Exceptions
{
    using System;

    public class ServiceUnavailableException : Exception
    {
        public ServiceUnavailableException() : base("The service does not appear to be running") {}
    }
}
