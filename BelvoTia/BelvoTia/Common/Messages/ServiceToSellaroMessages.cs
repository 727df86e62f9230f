using System;

// The messages of IServiceToSellaroMessageVisitor and the type mappings; the files name them and
// nothing more.
namespace BelvoTia.Common.Messages
{
    [Serializable]
    public class UpdateServiceDetailsMessage
    {
    }

    [Serializable]
    public class StartListeningMessage
    {
    }

    [Serializable]
    public class RegisterMessage
    {
    }

    [Serializable]
    public class AuthenticateAndOpenGuiMessage
    {
    }

    [Serializable]
    public class ChipAndPinResponseMessage
    {
    }

    [Serializable]
    public class PrintRecieptMessage
    {
    }

    [Serializable]
    public class PrintZenvitoReceiptMessage
    {
    }

    [Serializable]
    public class PrintElementReceiptMessage
    {
    }

    [Serializable]
    public class ExceptionMessage
    {
    }

    [Serializable]
    public class LogFileMessage
    {
    }

    [Serializable]
    public class PingMeMessage
    {
    }
}

namespace BelvoTia.Common
{
    // Its wire name (TypeMetadataMappings) puts it in BelvoTia.Common.
    [Serializable]
    public class ServiceStoppingMessage
    {
    }
}
