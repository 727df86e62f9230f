/*
 * Defines an exception type with no members beyond the base Exception.
 */
namespace Sellaro.IPC.Exceptions
{
    using System;

    public class FailedToSendMessageException : Exception {}
}
