/*
 * Visitor over the six message types sent to the app; an implementer supplies one Visit overload
 * for each type.
 */
namespace BelvoTia.Common.Messages
{
    public interface ISellaroToAppMessageVisitor
    {
        void Visit(ChipAndPinRequestMessage message);
        void Visit(PrintMessage message);
        void Visit(InstallUpdateMessage message);
        void Visit(RequestLogsMessage message);
        void Visit(CashDrawerMessage message);
        void Visit(PingMessage message);
    }
}
