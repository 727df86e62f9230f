' STAND-IN PayRouter switch (see PayRouterSwitch.vb): the loopback listener, the packet framing and
' the per-connection dispatch.

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Encryption

''' <summary>
''' One packet: the nine-field CSV header (version, payload length, type, Q/P, attempt, error
''' code, client id, merchant id, empty) followed by the payload.
''' </summary>
Public Class SwitchPacket
    Public Version As String = ""
    Public Type As String = ""
    Public Direction As String = "Q"
    Public ErrorCode As Integer
    Public ClientId As String = ""
    Public MerchantId As String = ""
    Public Payload As String = ""

    Public Shared Function Parse(ByVal header As String, ByVal payload As String) As SwitchPacket
        Dim fields() As String = {""}
        Dim count As Integer
        Call New CSVRecord().BreakOutFields(fields, count, header)
        If count < 9 Then Return Nothing
        Return New SwitchPacket With {.Version = fields(0), .Type = fields(2), .Direction = fields(3),
            .ErrorCode = TextUtils.ConvertToInt(fields(5)), .ClientId = fields(6), .MerchantId = fields(7), .Payload = payload}
    End Function

    ''' <summary>A response of the given type to this request, with the same ids and version.</summary>
    Public Function Reply(ByVal type As String, ByVal payload As String, Optional ByVal errorCode As Integer = 0) As SwitchPacket
        Return New SwitchPacket With {.Version = Version, .Type = type, .Direction = "P", .ErrorCode = errorCode,
            .ClientId = ClientId, .MerchantId = MerchantId, .Payload = payload}
    End Function

    Public Function Build() As String
        Dim fields() As String = {Version, CStr(Payload.Length), Type, Direction, "1", CStr(ErrorCode), ClientId, MerchantId, ""}
        Dim header As String = ""
        Call New CSVRecord().BuildPacket(fields, 9, header)
        Return header & Payload
    End Function

    Public Shared Function Csv(ByVal ParamArray fields() As String) As String
        Dim record As String = ""
        Call New CSVRecord().BuildPacket(fields, fields.Length, record)
        Return record
    End Function

    Public Shared Function Fields(ByVal payload As String) As String()
        Dim result() As String = {""}
        Dim count As Integer
        Call New CSVRecord().BreakOutFields(result, count, payload)
        Return result
    End Function
End Class

Public Class SwitchServer
    Private ReadOnly _settings As SwitchSettings
    Private _listener As TcpListener
    Private ReadOnly _connections As New List(Of TcpClient)
    Private _running As Boolean

    Public ReadOnly Property Ledger As SwitchLedger
    Public ReadOnly Property Port As Integer

    Public Sub New(ByVal settings As SwitchSettings)
        _settings = settings
        Ledger = New SwitchLedger(settings)
    End Sub

    Public Sub Start()
        _listener = New TcpListener(IPAddress.Loopback, _settings.Port)
        _listener.Start()
        _Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        _running = True
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    ''' <summary>Closes the listener and every open connection, as a switch going down would.</summary>
    Public Sub [Stop]()
        _running = False
        _listener.Stop()
        SyncLock _connections
            For Each client As TcpClient In _connections
                client.Close()
            Next
            _connections.Clear()
        End SyncLock
    End Sub

    Private Sub AcceptLoop()
        While _running
            Try
                Dim client As TcpClient = _listener.AcceptTcpClient()
                SyncLock _connections
                    _connections.Add(client)
                End SyncLock
                Dim connection As New SwitchConnection(client, Ledger, New SqlServiceGateway(_settings))
                Dim worker As New Thread(AddressOf connection.Run) With {.IsBackground = True}
                worker.Start()
            Catch ex As SocketException
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            End Try
        End While
    End Sub
End Class

''' <summary>
''' Reads whole packets from one client (the header up to its eighth comma, then as many
''' characters as its length field says), unwraps level-1 "Y" packets, answers and wraps the
''' answer the same way.
''' </summary>
Friend Class SwitchConnection
    Private Const ENCRYPTED As String = "Y"
    Private Const LEVEL1_TAG As String = "3"

    Private ReadOnly _client As TcpClient
    Private ReadOnly _ledger As SwitchLedger
    Private ReadOnly _sql As SqlServiceGateway
    Private ReadOnly _session As New SwitchLedger.ClientSession

    Public Sub New(ByVal client As TcpClient, ByVal ledger As SwitchLedger, ByVal sql As SqlServiceGateway)
        _client = client
        _ledger = ledger
        _sql = sql
    End Sub

    Public Sub Run()
        Dim stream As NetworkStream = _client.GetStream()
        Dim received As New List(Of Byte)
        Dim chunk(4095) As Byte
        Try
            Do
                Dim count As Integer = stream.Read(chunk, 0, chunk.Length)
                If count <= 0 Then Exit Do
                received.AddRange(chunk.Take(count))
                Dim text As String = Encoding.UTF8.GetString(received.ToArray())
                Dim payloadLength, payloadOffset As Integer
                Dim header As String = ""
                Dim encrypted As Boolean
                ' Several packets may arrive together; each complete one is answered in turn.
                While CommunicationUtils.ReadHeader(text, payloadLength, payloadOffset, header, encrypted) = PASS _
                        AndAlso text.Length - payloadOffset >= payloadLength
                    Dim reply As String = Answer(header, text.Substring(payloadOffset, payloadLength))
                    Dim bytes() As Byte = Encoding.UTF8.GetBytes(reply)
                    stream.Write(bytes, 0, bytes.Length)
                    Dim used As Integer = Encoding.UTF8.GetByteCount(text.Substring(0, payloadOffset + payloadLength))
                    received.RemoveRange(0, used)
                    text = Encoding.UTF8.GetString(received.ToArray())
                End While
            Loop
        Catch ex As Exception
            ' The client went away or the switch is stopping.
        Finally
            _ledger.Logout(_session)
            _sql.Close()
            _client.Close()
        End Try
    End Sub

    Private Function Answer(ByVal header As String, ByVal payload As String) As String
        Dim request As SwitchPacket = SwitchPacket.Parse(header, payload)
        If request Is Nothing Then Return ""
        If request.Type <> ENCRYPTED Then Return Dispatch(request).Build()

        ' Level 1: the payload is "3," and the whole inner packet in visible-character form.
        Dim comma As Integer = payload.IndexOf(","c)
        Dim inner As String = ""
        Dim cipher As New VisibleCharacter
        If comma < 0 OrElse payload.Substring(0, comma).Trim() <> LEVEL1_TAG OrElse cipher.Decrypt(payload.Substring(comma + 1), inner) <> 0 Then
            Return request.Reply("E", "Encryption level not supported by this switch", 30068).Build()
        End If
        Dim innerLength, innerOffset As Integer
        Dim innerHeader As String = ""
        Dim innerEncrypted As Boolean
        If CommunicationUtils.ReadHeader(inner, innerLength, innerOffset, innerHeader, innerEncrypted) <> PASS Then
            Return request.Reply("E", "Unable to break out encrypted packet", 30069).Build()
        End If
        Dim response As String = Dispatch(SwitchPacket.Parse(innerHeader, inner.Substring(innerOffset))).Build()
        Dim wrapped As String = ""
        cipher.Encrypt(response, wrapped)
        Return request.Reply(ENCRYPTED, LEVEL1_TAG & "," & wrapped).Build()
    End Function

    Private Function Dispatch(ByVal request As SwitchPacket) As SwitchPacket
        Try
            Select Case request.Type
                Case "P" : Return request.Reply("P", "")
                Case "L" : Return _ledger.Login(_session, request)
                Case "o" : Return _ledger.Logout(_session, request)
                Case SqlServiceGateway.SQL_SERVICE : Return _sql.Handle(request)
            End Select
            If Not _ledger.IsLoggedIn(_session, request) Then
                Return request.Reply("E", "Client not logged in", 30006)
            End If
            Select Case request.Type
                Case "TI" : Return _ledger.TerminalInstruction(_session, request)
                Case "C" : Return _ledger.CardEnquiry(request)
                Case "A" : Return _ledger.Authorise(request)
                Case "S", "!" : Return _ledger.Save(request)
                Case "X" : Return _ledger.Cancel(request)
                Case "$", "_" : Return _ledger.Confirm(request)
                Case "z" : Return _ledger.ReceiptInfo(request)
                Case "R" : Return _ledger.Report(request)
                Case "I" : Return _ledger.ReportLine(request)
                Case "B" : Return _ledger.Batch(request)
                Case "Q" : Return _ledger.BatchEnquiry(request)
            End Select
            Return request.Reply("E", "Packet type " & request.Type & " not supported by this switch", 30002)
        Catch ex As Exception
            Return request.Reply("E", "Switch failure - " & ex.Message, 30000)
        End Try
    End Function
End Class
