' Holds the settings for a socket listener, adding an address, port, blocking flag, optional
' socket and XSD location to the inherited DeviceParameters. Each property stores and returns its
' backing field without checks.
Imports System.IO.Ports
Imports Zenvito.Library.Common.ApplicationLog

Public Class SocketListenerParameters
    Inherits DeviceParameters

    'Variable Declarations
    Private _myIpAddress As String = ""
    ''' <summary>
    ''' SocketListener treats 0 as no port configured and then ignores these parameters entirely.
    ''' </summary>
    Private _PortNumber As Integer = 0
    ''' <summary>
    ''' Defaults to False when the caller never sets it.
    ''' </summary>
    Private _blockedSocket As Boolean = False
    Private _socket As System.Net.Sockets.Socket
    Private _xsdLocation As String = ""

    Property MyIpAddress() As String
        Get
            Return _myIpAddress
        End Get
        Set(ByVal Value As String)
            _myIpAddress = Value
        End Set
    End Property

    Property PortNumber() As Integer
        Get
            Return _PortNumber
        End Get
        Set(ByVal Value As Integer)
            _PortNumber = Value
        End Set
    End Property

    Property BlockedSocket() As Boolean
        Get
            Return _blockedSocket
        End Get
        Set(ByVal Value As Boolean)
            _blockedSocket = Value
        End Set
    End Property

    'If the Connection side is the server this will be populated
    Property Socket() As System.Net.Sockets.Socket
        Get
            Return _socket
        End Get
        Set(ByVal Value As System.Net.Sockets.Socket)
            _socket = Value
        End Set
    End Property

    Property XSDLocation() As String
        Get
            Return _xsdLocation
        End Get
        Set(ByVal Value As String)
            _xsdLocation = Value
        End Set
    End Property
End Class
