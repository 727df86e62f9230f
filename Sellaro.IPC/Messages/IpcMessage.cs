namespace Sellaro.IPC.Messages
{
    using System;

    [Serializable]
    public abstract class IpcMessage
    {
        /// <summary>
        /// The identity of the process that sent the message.
        /// </summary>
        public string From { get; internal set; }

        internal virtual bool IsSpecial => false;
    }
}
