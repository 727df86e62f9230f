/*
 * Special message whose text the receiving engine logs at info level instead of raising an event.
 */
namespace Sellaro.IPC.Messages
{
    using System;

    [Serializable]
    public class DebugMessage : IpcMessage
    {
        public DebugMessage(string text)
        {
            Text = text;
        }

        public string Text { get; set; }

        internal override bool IsSpecial => true;
    }
}
