''' <summary>
''' Extends ProtocolParameters with the framing and handshake settings that IsoProtocol reads. These
''' are the start and end bytes (defaults 2 and 3), the check-character method (default Lrc, the
''' only method IsoProtocol computes), the ACK wait in milliseconds (5000) and two retry limits.
''' With MaximumNakCount 3, a reader sends at most two NAKs and fails on the third bad check
''' character. With SendAttempts 3, a sender transmits the packet at most three times. The start and
''' end values are stored into bytes, so they must lie between 0 and 255.
''' </summary>
Public Class IsoProcotocolParameters
    Inherits ProtocolParameters

    Public Enum PacketValidation
        Luhn = 0
        Lrc
        Crc16
        Crc32
    End Enum

    Private Const DefaultAckTimeout As Integer = 5000
    Private Const DefaultMaximumNakCount As Integer = 3
    Private Const DefaultSendAttempts As Integer = 3

    Private _ackTimeout As Integer = DefaultAckTimeout
    Public Property AckTimeout() As Integer
        Get
            Return _ackTimeout
        End Get
        Set(ByVal Value As Integer)
            _ackTimeout = Value
        End Set
    End Property

    Private _startCharacter As Int16 = 2 ' STX
    Public Property StartCharacter() As Int16
        Get
            Return _startCharacter
        End Get
        Set(ByVal Value As Int16)
            _startCharacter = Value
        End Set
    End Property

    Private _endCharacter As Int16 = 3 ' ETX
    Public Property EndCharacter() As Int16
        Get
            Return _endCharacter
        End Get
        Set(ByVal Value As Int16)
            _endCharacter = Value
        End Set
    End Property

    Private _packetValidationMethod As PacketValidation = PacketValidation.Lrc
    Public Property PacketValidationMethod() As PacketValidation
        Get
            Return _packetValidationMethod
        End Get
        Set(ByVal Value As PacketValidation)
            _packetValidationMethod = Value
        End Set
    End Property

    Private _maximumNakCount As Integer = DefaultMaximumNakCount
    Public Property MaximumNakCount() As Integer
        Get
            Return _maximumNakCount
        End Get
        Set(ByVal Value As Integer)
            _maximumNakCount = Value
        End Set
    End Property

    Private _sendAttempts As Integer = DefaultSendAttempts
    Public Property SendAttempts() As Integer
        Get
            Return _sendAttempts
        End Get
        Set(ByVal Value As Integer)
            _sendAttempts = Value
        End Set
    End Property

End Class
