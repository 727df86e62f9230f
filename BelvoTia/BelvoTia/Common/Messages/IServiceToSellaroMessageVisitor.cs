/*
 * Visitor over the twelve message types sent from the service to Sellaro;
 * IServiceToSellaroMessage.Accept takes it. Adding a message type means adding an overload here,
 * which every implementer must then provide.
 */
namespace BelvoTia.Common.Messages
{
    public interface IServiceToSellaroMessageVisitor
    {
        void Visit(UpdateServiceDetailsMessage message);
        void Visit(StartListeningMessage message);
        void Visit(RegisterMessage message);
        void Visit(AuthenticateAndOpenGuiMessage message);
        void Visit(ServiceStoppingMessage message);
        void Visit(ChipAndPinResponseMessage message);
        void Visit(PrintRecieptMessage message);
        void Visit(PrintZenvitoReceiptMessage message);
        void Visit(PrintElementReceiptMessage message);
        void Visit(ExceptionMessage message);
        void Visit(LogFileMessage message);
        void Visit(PingMeMessage message);
    }
}
