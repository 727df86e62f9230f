Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Threading.Tasks
Imports Xunit
Imports Zenvito.Library.Communications

' Each test gets a loopback pair: a client Device connected to a SocketListener, and the Device
' that the listener handed to its delegate. The read loops call Application.DoEvents: run with
' DISPLAY set (Xvfb).
Public Class CommunicationsTests
    Implements IDisposable

    Private ReadOnly _listener As SocketListener
    Private ReadOnly _client As Device
    ''' <summary>
    ''' _server is set by Accept when the listener hands over a connection, so it is not ReadOnly
    ''' and is read and written through Volatile.
    ''' </summary>
    Private _server As Device
    Private ReadOnly _port As Integer
    ''' <summary>
    ''' One-shot switch: Accept clears it before throwing, so only the next accepted connection
    ''' fails.
    ''' </summary>
    Private _failAccept As Boolean

    Public Sub New()
        ' Binding a probe to port 0 lets the system pick a free port, which is read and then
        ' released so the SocketListener can bind it.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        _port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        _listener = New SocketListener(New SocketListenerParameters With {.PortNumber = _port}, AddressOf Accept)
        _listener.StartServer()
        _client = New Device(New SocketDeviceParameters With {.RemoteIpAddress = "127.0.0.1", .RemotePortNumber = _port}, AddressOf Sanitise)
        _client.Configure()
        Assert.Equal(0, _client.Connect())
        ' The accepted Device arrives asynchronously, so the constructor waits up to 5 seconds for
        ' Accept to set _server; if it never does, _server stays Nothing and the first test's
        ' NotNull assertion fails.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(5)
        While Volatile.Read(_server) Is Nothing AndAlso DateTime.Now < deadline
            Thread.Sleep(10)
        End While
    End Sub

    Private Function Accept(ByRef device As Device) As Integer
        If _failAccept Then
            _failAccept = False
            Throw New InvalidOperationException("handler failed")
        End If
        ' Volatile.Write publishes the device to the test thread that polls _server.
        Volatile.Write(_server, device)
        Return 0
    End Function

    ''' <summary>
    ''' Given to every Device as its sanitiser; it copies the input to the output unchanged and
    ''' reports 0.
    ''' </summary>
    Private Shared Function Sanitise(inputPacket As String, ByRef outputPacket As String) As Integer
        outputPacket = inputPacket
        Return 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _client.Disconnect()
        ' _server can still be Nothing when the accept wait in the constructor ran out.
        If _server IsNot Nothing Then _server.Disconnect()
        _listener.StopServer()
    End Sub

    ' Reads count raw bytes from a device, waiting up to 5 seconds.
    Private Shared Function ReadRaw(device As Device, count As Integer) As Byte()
        Dim data As New List(Of Byte)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(5)
        ' Each pass polls Receive and takes at most the bytes still missing, so anything beyond
        ' count stays in the device's input buffer for the next read; after 5 seconds it returns
        ' whatever it has, possibly fewer than count bytes.
        While data.Count < count AndAlso DateTime.Now < deadline
            device.Receive()
            Dim chunk() As Byte = Nothing
            If device.InputBufferSize > 0 AndAlso device.ReadFromInputBuffer(chunk, Math.Min(device.InputBufferSize, count - data.Count)) = 0 Then
                data.AddRange(chunk)
            End If
            Thread.Sleep(5)
        End While
        Return data.ToArray()
    End Function

    ' Runs protocol.ReadPacket on another thread while the test plays the peer.
    Private Shared Function ReadInBackground(protocol As IProtocol, received As List(Of String)) As Task(Of Integer)
        ' ReadPacket blocks while the protocol waits for data and may answer ACK or NAK, so it
        ' runs on a task while the test thread plays the sender; received is filled only once the
        ' read returns, and callers wait on Result before looking at it.
        Return Task.Run(Function()
                            Dim text As String = ""
                            Dim status As Integer = protocol.ReadPacket(text)
                            received.Add(text)
                            Return status
                        End Function)
    End Function

    <Fact>
    Public Sub SocketListenerHandsTheAcceptedConnectionToItsDelegate()
        Assert.NotNull(_server)
        Assert.True(_server.Connected())
        Assert.Equal(0, _client.Send(New Byte() {1, 2, 3}))
        ' Reading from the server Device proves the bytes the client sent arrived on the
        ' connection handed to Accept.
        Assert.Equal(New Byte() {1, 2, 3}, ReadRaw(_server, 3))
    End Sub

    ' A connection whose handling throws does not stop the listener: the next one is handed over.
    <Fact>
    Public Sub SocketListenerGoesOnAcceptingAfterAConnectionFails()
        Dim first As Device = _server
        ' The first of the two new connections makes Accept throw and clear the flag; the second
        ' must still be handed over and replace _server.
        _failAccept = True
        Dim clients As New List(Of Device)
        For attempt As Integer = 1 To 2
            clients.Add(New Device(New SocketDeviceParameters With {.RemoteIpAddress = "127.0.0.1", .RemotePortNumber = _port}, AddressOf Sanitise))
            clients.Last().Configure()
            Assert.Equal(0, clients.Last().Connect())
        Next
        Dim deadline As DateTime = DateTime.Now.AddSeconds(5)
        ' Waits until _server is no longer the device from the constructor, or 5 seconds pass.
        While Volatile.Read(_server) Is first AndAlso DateTime.Now < deadline
            Thread.Sleep(10)
        End While
        clients.ForEach(Sub(client) client.Disconnect())
        first.Disconnect()
        ' A cleared flag shows the failing Accept ran, and a different _server shows the listener
        ' accepted again after it; that last device is disconnected in Dispose.
        Assert.False(_failAccept)
        Assert.NotSame(first, Volatile.Read(_server))
    End Sub

    <Fact>
    Public Sub PayRouterPacketsAreCutByThePayloadLengthInTheirHeader()
        ' The second field is the payload length, 5 for HELLO and 3 for BYE; sending both in one
        ' write means the reader can only split them by that length.
        Dim first As String = "1,5,N,0,0,0,0,0,HELLO"
        Dim second As String = "2,3,N,0,0,0,0,0,BYE"
        Dim reader As New PayRouterProtocol(_server, New PayRouterProtocolParameters With {.ReadPacketTimeout = 5000})
        Dim packet As String = ""

        Assert.Equal(0, New PayRouterProtocol(_client, New PayRouterProtocolParameters).SendPacket(first & second))
        Assert.Equal(0, reader.ReadPacket(packet))
        Assert.Equal(first, packet)
        Assert.Equal(0, reader.ReadPacket(packet))
        Assert.Equal(second, packet)
    End Sub

    ' A last character of two bytes in UTF-8 (É) is waited for whole, not cut after its first byte.
    <Fact>
    Public Sub APayRouterPacketEndingInAWideCharacterIsReadWhole()
        ' The header says 4, one per character, while the UTF-8 payload is 5 bytes because É takes
        ' two, so a read that stopped at 4 bytes would cut É in half.
        Dim sent As String = "1,4,N,0,0,0,0,0,CAF" & ChrW(201)
        Dim packet As String = ""
        Assert.Equal(0, New PayRouterProtocol(_client, New PayRouterProtocolParameters).SendPacket(sent))
        Assert.Equal(0, New PayRouterProtocol(_server, New PayRouterProtocolParameters With {.ReadPacketTimeout = 5000}).ReadPacket(packet))
        Assert.Equal(sent, packet)
    End Sub

    <Fact>
    Public Sub XmlPacketsAreReadWithAndWithoutTheOpiLengthPrefix()
        Dim xml As String = "<?xml version=""1.0""?><ServiceRequest RequestType=""Login"" />"
        ' This reader is built without IsOPIImplementation, yet it reads both the plain packet and
        ' the length-prefixed one below.
        Dim reader As New XmlProtocol(_server, New XmlProtocolParameters With {.ReadPacketTimeout = 5000})
        Dim packet As String = ""

        Assert.Equal(0, New XmlProtocol(_client, New XmlProtocolParameters).SendPacket(xml))
        Assert.Equal(0, reader.ReadPacket(packet))
        Assert.Equal(xml, packet)

        ' OPI: a 4-byte big-endian length goes first, and the reader drops it.
        Assert.Equal(0, New XmlProtocol(_client, New XmlProtocolParameters With {.IsOPIImplementation = True}).SendPacket(xml))
        ' ReadRaw takes the OPI packet off the server unread so its first bytes can be checked,
        ' and the client then sends the same bytes back for the reader; the expected fourth byte
        ' holds the whole length only while the XML is under 256 characters, since CByte overflows
        ' beyond that.
        Dim framed() As Byte = ReadRaw(_server, xml.Length + 4)
        Assert.Equal(New Byte() {0, 0, 0, CByte(xml.Length), AscW("<"c)}, framed.Take(5).ToArray())
        _client.Send(framed)
        Assert.Equal(0, reader.ReadPacket(packet))
        Assert.Equal(xml, packet)
    End Sub

    <Fact>
    Public Sub AReadWithNothingToReadReturnsTheTimeoutCode()
        Dim packet As String = ""
        ' With a 200 ms timeout and no data, the read returns the Retry status and packet stays
        ' empty.
        Dim status As Integer = New XmlProtocol(_server, New XmlProtocolParameters With {.ReadPacketTimeout = 200}).ReadPacket(packet)
        Assert.Equal(CInt(ProtocolReadPacketStatus.Retry), status)
        Assert.Equal("", packet)
    End Sub

    <Fact>
    Public Sub ZontalkNaksABadCrcAndAcksTheResentFrame()
        Dim received As New List(Of String)
        Dim read As Task(Of Integer) = ReadInBackground(New ZontalkProtocol(_server, New ZontalkProtocolParameters With {.ReadPacketTimeout = 5000}), received)

        ' 2-byte length, payload "HI", then a CRC that does not fit it: answered by a framed NAK.
        _client.Send(New Byte() {0, 4, 72, 73, 0, 0})
        Assert.Equal(New Byte() {0, 1, 21}, ReadRaw(_client, 3))

        ' SendPacket frames "HI" with its CRC and returns 0 only on the framed ACK.
        Assert.Equal(0, New ZontalkProtocol(_client, New ZontalkProtocolParameters).SendPacket("HI"))
        ' The background read returns 0 only after the correct frame, and received holds exactly
        ' one packet, so the rejected frame was never passed on.
        Assert.Equal(0, read.Result)
        Assert.Equal("HI", received.Single())
    End Sub

    <Fact>
    Public Sub IsoFramesCarryStxEtxAndLrcAndAreAcknowledged()
        ' SendPacket blocks until it is acknowledged, so it runs on a task while the test reads
        ' the frame and replies with ACK (6).
        Dim sent As Task(Of Integer) = Task.Run(Function() New IsoProtocol(_client, New IsoProcotocolParameters, False).SendPacket("HI"))
        Dim frame() As Byte = ReadRaw(_server, 5)
        ' The frame is STX (2), H, I, ETX (3) and the LRC, the XOR of the data bytes and ETX
        ' without STX: 72 Xor 73 is 1, and 1 Xor 3 is 2.
        Assert.Equal(New Byte() {2, 72, 73, 3, 72 Xor 73 Xor 3}, frame)
        _server.Send(New Byte() {6})
        Assert.Equal(0, sent.Result)

        Dim received As New List(Of String)
        Dim read As Task(Of Integer) = ReadInBackground(New IsoProtocol(_server, New IsoProcotocolParameters, False), received)
        ' The same frame with an LRC of 0 is answered with NAK (21); resending the captured good
        ' frame then gets ACK and completes the read.
        _client.Send(New Byte() {2, 72, 73, 3, 0})
        Assert.Equal(New Byte() {21}, ReadRaw(_client, 1))
        _client.Send(frame)
        Assert.Equal(New Byte() {6}, ReadRaw(_client, 1))
        Assert.Equal(0, read.Result)
        Assert.Equal("HI", received.Single())
    End Sub

    ' A request whose handler throws is answered with an error status, not left waiting.
    <Fact>
    Public Sub HttpListenerAnswersARequestWhoseHandlerFails()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        ' A free port is found as in the constructor and released before the listener takes it.
        Dim url As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        Dim listener As New HttpSSLListener(New HttpListenerParameters With {.Prefix = url},
                                            Function(body As String) As String
                                                Throw New InvalidOperationException("handler failed")
                                            End Function)
        listener.StartServer()
        Try
            Dim request As HttpWebRequest = CType(WebRequest.Create(url), HttpWebRequest)
            request.Method = "POST"
            request.Timeout = 5000
            Using body As New IO.StreamWriter(request.GetRequestStream())
                body.Write("<Request />")
            End Using
            ' HttpWebRequest.GetResponse throws a WebException with ProtocolError for a
            ' non-success status, so the 500 is read from the exception's Response.
            Dim failure As WebException = Assert.Throws(Of WebException)(Sub() request.GetResponse())
            Assert.Equal(WebExceptionStatus.ProtocolError, failure.Status)
            Assert.Equal(HttpStatusCode.InternalServerError, CType(failure.Response, HttpWebResponse).StatusCode)
        Finally
            ' Stops the listener even when an assertion fails.
            listener.StopServer()
        End Try
    End Sub

    ' A well-formed message that breaks its schema fails the older validation too.
    <Fact>
    Public Sub SchemaErrorFailsTheOlderValidation()
        ' The schema files are looked up in a Schemas folder under the test output directory, and
        ' the folder passed ends with a separator.
        Dim folder As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schemas") & IO.Path.DirectorySeparatorChar
        Dim bogus As String = "<ServiceRequest xmlns=""http://www.nrf-arts.org/IXRetail/namespace"" RequestType=""Bogus"" />"
        Assert.Equal(1, CommunicationUtils.ValidateXML_old(bogus, folder, "ServiceRequest"))
    End Sub

    ' A device connects by its address and port; a read or flush with no message in time leaves the websocket open, and a later message is read.
    <Fact>
    Public Sub AnIdleWebSocketReadLeavesTheConnectionOpen()
        Dim peer As New TcpListener(IPAddress.Loopback, 0)
        peer.Start()
        Dim device As New WebSocketDevice(New WebSocketDeviceParameters With {.RemoteIpAddress = "127.0.0.1", .RemotePortNumber = CType(peer.LocalEndpoint, IPEndPoint).Port,
                                                                          .ConnectionAttempts = 1, .ConnectTimeout = 2000, .ReadAttempts = 1, .CheckForConnectionBreak = True})
        ' Connect runs on a task because it blocks until the raw TcpListener, playing the server,
        ' answers the handshake.
        Dim connecting As Task(Of Integer) = Task.Run(Function() device.Connect())
        Dim accepting As Task(Of TcpClient) = peer.AcceptTcpClientAsync()
        ' A device that cannot connect ends before the peer is reached.
        Assert.Equal(0, Task.WaitAny(accepting, connecting))
        Using server As TcpClient = accepting.Result
            Dim stream As NetworkStream = server.GetStream()
            Dim request As New Text.StringBuilder
            ' The HTTP upgrade request is read one byte at a time until the blank line that ends
            ' its headers.
            While Not request.ToString().EndsWith(vbCrLf & vbCrLf)
                request.Append(ChrW(stream.ReadByte()))
            End While
            Dim key As String = Text.RegularExpressions.Regex.Match(request.ToString(), "Sec-WebSocket-Key: *(\S+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            ' Sec-WebSocket-Accept is the base64 SHA-1 of the client's key joined with the fixed
            ' GUID that the WebSocket handshake defines.
            Dim accept As String = Convert.ToBase64String(System.Security.Cryptography.SHA1.Create().ComputeHash(Text.Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
            Dim answer() As Byte = Text.Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & accept & vbCrLf & vbCrLf)
            stream.Write(answer, 0, answer.Length)
            Assert.Equal(0, connecting.Result)

            ' Flushing with nothing waiting must return without closing the connection, since the
            ' frame written next still has to be received.
            device.FlushInputBuffer(True)
            ' &H81 marks a final text frame, 2 is its unmasked payload length, then H and I;
            ' frames from the server side carry no mask.
            stream.Write(New Byte() {&H81, 2, 72, 73}, 0, 4)
            Assert.Equal(0, device.Receive())
            Dim data() As Byte = Nothing
            ' The input buffer holds only the payload, without the two frame header bytes.
            Assert.Equal(0, device.ReadFromInputBuffer(data, 2))
            Assert.Equal(New Byte() {72, 73}, data)
        End Using
        peer.Stop()
    End Sub

End Class
