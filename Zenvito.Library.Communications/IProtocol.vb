Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' The shown implementations return 0 for success, 1 for failure and 2 for cancellation. XML
''' ReadPacket also returns 3 on timeout.
''' </summary>
Public Interface IProtocol

    Function Configure() As Integer

    Function StartProtocol() As Integer

    Function SendPacket(packet As String) As Integer
    Function SendPacket(packet As Byte()) As Integer

    Function ReadPacket(ByRef packet As String) As Integer
    Function ReadPacket(ByRef packet As Byte()) As Integer

    Function SendAndReadPacket(outgoingPacket As String, ByRef incomingPacket As String) As Integer
    Function SendAndReadPacket(outgoingPacket As Byte(), ByRef incomingPacket As Byte()) As Integer

    ''' <summary>
    ''' Sets a flag that the read and send loops check. The shown implementations never clear it.
    ''' </summary>
    Sub Cancel()

    ReadOnly Property ErrorInformation() As ErrorInfo

End Interface

''' <summary>
''' The ReadPacket results named for the callers. Retry is the XML timeout with nothing read, after
''' which the caller may read again.
''' </summary>
Public Enum ProtocolReadPacketStatus
    Success = 0
    [Error] = 1
    Cancel = 2
    Retry = 3
End Enum
