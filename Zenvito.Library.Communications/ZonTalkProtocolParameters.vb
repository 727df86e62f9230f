' Holds the Zontalk settings with their defaults: AckTimeout 5000, EnqTimeout 5000,
' MaximumNakCount 3 and SendAttempts 3.
Option Explicit On
Option Strict On
Option Infer On

Public Class ZontalkProtocolParameters
    Inherits ProtocolParameters

#Region "Class Level"

    ''' <summary>
    ''' With PassThruMode on, ZontalkProtocol sends raw bytes with no CRC and no ACK wait; reads
    ''' still expect a 2-byte length header.
    ''' </summary>
    Private _passThruMode As Boolean = False
    ''' <summary>
    ''' This flag matters only while PassThruMode is on: the header and CRC are then added on send,
    ''' but no ACK is awaited.
    ''' </summary>
    Private _passThruModeButAddHeaderAndTrailor As Boolean = False
    ''' <summary>
    ''' AckTimeout is in milliseconds, because it is passed to AddMilliseconds for the send-side
    ''' reply wait.
    ''' </summary>
    Private _ackTimeout As Integer = DefaultAckTimeout
    ''' <summary>
    ''' MaximumNakCount bounds both the NAKs sent for bad frames received and the resends after
    ''' non-ACK replies. A value of 0 means a single bad frame or reply ends the exchange.
    ''' </summary>
    Private _maximumNakCount As Integer = DefaultMaximumNakCount
    Private _sendAttempts As Integer = DefaultSendAttempts
    Private _enqTimeout As Integer = DefaultEnqTimeout

    Private Const DefaultAckTimeout As Integer = 5000
    Private Const DefaultEnqTimeout As Integer = 5000
    Private Const DefaultMaximumNakCount As Integer = 3
    Private Const DefaultSendAttempts As Integer = 3

#End Region

#Region "Properties"

    Public Property PassThruMode() As Boolean

        Get
            Return _passThruMode
        End Get
        Set(ByVal value As Boolean)
            _passThruMode = value
        End Set

    End Property

    Public Property PassThruModeButAddHeaderAndTrailor() As Boolean

        Get
            Return _passThruModeButAddHeaderAndTrailor
        End Get
        Set(ByVal value As Boolean)
            _passThruModeButAddHeaderAndTrailor = value
        End Set

    End Property


    Public Property AckTimeout() As Integer

        Get
            Return _ackTimeout
        End Get
        Set(ByVal value As Integer)
            _ackTimeout = value
        End Set

    End Property

    Public Property EnqTimeout() As Integer

        Get
            Return _enqTimeout
        End Get
        Set(ByVal value As Integer)
            _enqTimeout = value
        End Set

    End Property

    Public Property MaximumNakCount() As Integer

        Get
            Return _maximumNakCount
        End Get
        Set(ByVal value As Integer)
            _maximumNakCount = value
        End Set

    End Property
    Public Property SendAttempts() As Integer

        Get
            Return _sendAttempts
        End Get
        Set(ByVal value As Integer)
            _sendAttempts = value
        End Set

    End Property

#End Region

End Class
