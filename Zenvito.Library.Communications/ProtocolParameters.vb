''' <summary>
''' Base class for all protocol parameters
''' </summary>
''' <remarks></remarks>
Public Class ProtocolParameters
    ''' <summary>
    ''' In milliseconds, because ReadPacket passes it to AddMilliseconds: 30000 is 30 seconds.
    ''' </summary>
    Private Const DefaultReadPacketTimeout As Integer = 30000
    Private _readPacketTimeout As Integer = DefaultReadPacketTimeout
    ''' <summary>
    ''' Timeout period for reading responses to commands
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ReadPacketTimeout() As Integer
        Get
            Return _readPacketTimeout
        End Get
        Set(ByVal Value As Integer)
            ' Not validated. With zero or a negative value ReadPacket never polls and reports a
            ' timeout.
            _readPacketTimeout = Value
        End Set
    End Property
End Class
