' Holds the settings for one TCP socket device on top of the common device parameters: remote host
' and port, whether the socket blocks, an already-connected socket for listener devices, and an
' encryption flag. SocketDevice.Connect dials RemoteIpAddress and RemotePortNumber unless
' ListenerDevice is True, in which case it adopts the Socket property as it stands. ToString
' renders the settings as one line and appends the resolved endpoint in brackets when a host is
' set.
Imports System.Text


Public Class SocketDeviceParameters
    Inherits DeviceParameters

    Private _remoteIpAddress As String = ""
    Private _remotePortNumber As Integer = 0
    Private _blockedSocket As Boolean = False
    Private _socket As Net.Sockets.Socket
    Private _listenerDevice As Boolean = False
    Private _encrypted As Boolean = False


    Public Overrides Function ToString() As String
        ' Returns "RemoteIpAddress=127.0.0.1 [IP], RemotePortNumber=1234 [Number], BlockedSocket=true, Encrypted=True"

        Dim parsedAddress As Net.IPAddress = Nothing
        Dim hostEntry As Net.IPHostEntry
        Dim localStringBuilder As New StringBuilder("")
        Dim ipAddressString As String = String.Empty


        ' Build the string
        localStringBuilder.Append(TextUtils.Concatenate("RemoteIpAddress=", _remoteIpAddress, ", "))
        localStringBuilder.Append(TextUtils.Concatenate("RemotePortNumber=", _remotePortNumber, ", "))
        localStringBuilder.Append(TextUtils.Concatenate("BlockedSocket=", _blockedSocket, ", "))
        localStringBuilder.Append(TextUtils.Concatenate("Encrypted=", _encrypted))
        ' The bracketed suffix is only added when a host is set; a literal address is echoed
        ' without a lookup, while a host name costs a DNS query on every call.
        If String.IsNullOrEmpty(_remoteIpAddress) = False Then
            ' Any failure here, such as a name that cannot be resolved, is swallowed, so the
            ' string then simply ends after the Encrypted field.
            Try
                If Net.IPAddress.TryParse(_remoteIpAddress, parsedAddress) = True Then
                    localStringBuilder.Append(String.Format(" [{0}:{1}]", _remoteIpAddress, _remotePortNumber))
                Else
                    hostEntry = Net.Dns.GetHostEntry(_remoteIpAddress)
                    If hostEntry Is Nothing = False Then
                        ' If the lookup returns no addresses, ipAddressString stays empty and the
                        ' suffix reads " [:1234]" for port 1234.
                        If hostEntry.AddressList.Length = 1 Then
                            ipAddressString = hostEntry.AddressList(0).ToString
                        ElseIf hostEntry.AddressList.Length > 1 Then
                            ' With several addresses the last one is shown, the same entry
                            ' SocketDevice.Connect dials.
                            ipAddressString = hostEntry.AddressList(hostEntry.AddressList.Length - 1).ToString
                        End If
                        localStringBuilder.Append(String.Format(" [{0}:{1}]", ipAddressString, _remotePortNumber))
                    End If
                End If
            Catch ex As Exception
                ' Do nothing
            End Try
        End If
        Return localStringBuilder.ToString
    End Function


    Public Property RemoteIpAddress As String
        Get
            Return _remoteIpAddress
        End Get
        Set(value As String)
            _remoteIpAddress = value
        End Set
    End Property

    Public Property RemotePortNumber As Integer
        Get
            Return _remotePortNumber
        End Get
        Set(value As Integer)
            _remotePortNumber = value
        End Set
    End Property

    Public Property BlockedSocket As Boolean
        Get
            Return _blockedSocket
        End Get
        Set(value As Boolean)
            _blockedSocket = value
        End Set
    End Property

    ''' <summary>
    ''' Read by SocketDevice only when ListenerDevice is True; a client device builds its own socket
    ''' and ignores this one.
    ''' </summary>
    Public Property Socket As Net.Sockets.Socket
        Get
            Return _socket
        End Get
        Set(value As Net.Sockets.Socket)
            _socket = value
        End Set
    End Property

    ''' <summary> This is only for accepted devices </summary>
    Public Property ListenerDevice As Boolean
        Get
            Return _listenerDevice
        End Get
        Set(value As Boolean)
            _listenerDevice = value
        End Set
    End Property

    Public Property Encrypted As Boolean
        Get
            Return _encrypted
        End Get
        Set(value As Boolean)
            _encrypted = value
        End Set
    End Property
End Class
