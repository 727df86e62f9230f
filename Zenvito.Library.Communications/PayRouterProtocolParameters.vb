''' <summary>
''' Adds nothing to ProtocolParameters; PayRouterProtocol only uses ReadPacketTimeout.
''' </summary>
Public Class PayRouterProtocolParameters
    Inherits ProtocolParameters
End Class
