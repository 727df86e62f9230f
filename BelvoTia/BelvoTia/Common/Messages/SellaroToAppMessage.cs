using System;

namespace BelvoTia.Common.Messages
{
    /// <summary>
    /// A message that the Sellaro App API hands to the app (see AppV2ApiMessageReader); the app
    /// handles it through ISellaroToAppMessageVisitor.
    /// </summary>
    [Serializable]
    public abstract class SellaroToAppMessage
    {
        public abstract void Accept(ISellaroToAppMessageVisitor visitor);
    }

    [Serializable]
    public class ChipAndPinRequestMessage : SellaroToAppMessage
    {
        public override void Accept(ISellaroToAppMessageVisitor visitor)
        {
            visitor.Visit(this);
        }
    }

    [Serializable]
    public class PrintMessage : SellaroToAppMessage
    {
        public override void Accept(ISellaroToAppMessageVisitor visitor)
        {
            visitor.Visit(this);
        }
    }

    [Serializable]
    public class InstallUpdateMessage : SellaroToAppMessage
    {
        public override void Accept(ISellaroToAppMessageVisitor visitor)
        {
            visitor.Visit(this);
        }
    }

    [Serializable]
    public class RequestLogsMessage : SellaroToAppMessage
    {
        public override void Accept(ISellaroToAppMessageVisitor visitor)
        {
            visitor.Visit(this);
        }
    }

    [Serializable]
    public class CashDrawerMessage : SellaroToAppMessage
    {
        public override void Accept(ISellaroToAppMessageVisitor visitor)
        {
            visitor.Visit(this);
        }

        /// <summary>
        /// Named in the type mappings only; the files give it no members.
        /// </summary>
        public enum CashDrawerMessageType
        {
        }
    }

    [Serializable]
    public class PingMessage : SellaroToAppMessage
    {
        public override void Accept(ISellaroToAppMessageVisitor visitor)
        {
            visitor.Visit(this);
        }
    }
}
