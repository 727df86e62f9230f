' STAND-IN PayRouter switch (see PayRouterSwitch.vb): the loopback listener, the packet framing, the
' encryption levels and the per-connection dispatch.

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
    Public Const RSA_KEY_INDEX As String = "1"

    Private ReadOnly _settings As SwitchSettings
    Private _listener As TcpListener
    Private ReadOnly _connections As New List(Of TcpClient)
    Private _running As Boolean
    Private _rsa As System.Security.Cryptography.RSACryptoServiceProvider

    Public ReadOnly Property Ledger As SwitchLedger
    Public ReadOnly Property Port As Integer
    ''' <summary>Set by the first accepted start PayRouter ("i") request.</summary>
    Public Started As Boolean

    Public ReadOnly Property Settings As SwitchSettings
        Get
            Return _settings
        End Get
    End Property

    Public Sub New(ByVal settings As SwitchSettings)
        _settings = settings
        Ledger = New SwitchLedger(settings)
        Ledger.StoredPanDecryptor = Function(pan) If(pan.StartsWith(RSA_KEY_INDEX & ":"), RsaDecrypt(pan.Substring(RSA_KEY_INDEX.Length + 1)), Nothing)
    End Sub

    ''' <summary>Listens again on the same port after Stop, keeping the transactions and the RSA key.</summary>
    Public Sub Start()
        _listener = New TcpListener(IPAddress.Loopback, If(Port <> 0, Port, _settings.Port))
        _listener.Start()
        _Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        _running = True
        Dim listener As TcpListener = _listener
        Dim acceptThread As New Thread(Sub() AcceptLoop(listener)) With {.IsBackground = True}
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

    ''' <summary>The RSA key pair, made on first use; it lives as long as the process.</summary>
    Private Function RsaKey() As System.Security.Cryptography.RSACryptoServiceProvider
        SyncLock Me
            If _rsa Is Nothing Then _rsa = New System.Security.Cryptography.RSACryptoServiceProvider(2048)
            Return _rsa
        End SyncLock
    End Function

    ''' <summary>"k" answer: public key (.NET XML, as 003's Rsa takes it), key index, expiry, key size.</summary>
    Friend Function PublicKeyPayload() As String
        Return SwitchPacket.Csv(RsaKey().ToXmlString(False), RSA_KEY_INDEX, Date.Today.AddYears(1).ToString("yyyyMMdd"), "2048")
    End Function

    ''' <summary>Undoes 003's Rsa.Encrypt (RSA-OAEP, hex); Nothing when it was made with another key.</summary>
    Friend Function RsaDecrypt(ByVal hexText As String) As String
        Try
            Dim bytes() As Byte = Nothing
            Call New Hex().ConvertHexStringToByteArray(hexText, bytes)
            Return Encoding.UTF8.GetString(RsaKey().Decrypt(bytes, True))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Sub AcceptLoop(ByVal listener As TcpListener)
        While _running AndAlso listener Is _listener
            Try
                ' Polled rather than blocking, so that Stop closes a listener no thread is waiting on.
                If Not listener.Pending() Then
                    Thread.Sleep(20)
                    Continue While
                End If
                Dim client As TcpClient = listener.AcceptTcpClient()
                SyncLock _connections
                    _connections.Add(client)
                End SyncLock
                Dim connection As New SwitchConnection(client, Me, New SqlServiceGateway(_settings))
                Dim worker As New Thread(AddressOf connection.Run) With {.IsBackground = True}
                worker.Start()
            Catch ex As SocketException
                Exit While
            Catch ex As ObjectDisposedException
                Exit While
            Catch ex As InvalidOperationException
                Exit While
            End Try
        End While
    End Sub
End Class

''' <summary>
''' Reads whole packets from one client (the header up to its eighth comma, then as many
''' characters as its length field says), unwraps "Y" packets, answers, and wraps the answer the
''' same way. Tags: 3 level 1, 4 level 2 (AES with PKCS7 padding), 9 level 3 (AES with 003's own
''' fill), K an activating client's public key request (AES keyed from its activation code, the
''' ciphertext sent as characters).
''' </summary>
Friend Class SwitchConnection
    Private Const ENCRYPTED As String = "Y"

    Private ReadOnly _client As TcpClient
    Private ReadOnly _server As SwitchServer
    Private ReadOnly _ledger As SwitchLedger
    Private ReadOnly _sql As SqlServiceGateway
    Private ReadOnly _session As New SwitchLedger.ClientSession
    Private _aesKey As String = ""
    Private _aesIv As String = ""

    Public Sub New(ByVal client As TcpClient, ByVal server As SwitchServer, ByVal sql As SqlServiceGateway)
        _client = client
        _server = server
        _ledger = server.Ledger
        _sql = sql
        _session.IsOpen = Function() Not (_client.Client.Poll(0, SelectMode.SelectRead) AndAlso _client.Client.Available = 0)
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
                    received.RemoveRange(0, Encoding.UTF8.GetByteCount(text.Substring(0, payloadOffset + payloadLength)))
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

        Dim comma As Integer = payload.IndexOf(","c)
        Dim tag As String = If(comma < 0, "", payload.Substring(0, comma).Trim())
        Dim key As String = _aesKey, iv As String = _aesIv
        If tag = "K" AndAlso Not ActivationKey(request, key, iv) Then
            Return request.Reply("E", "Client activation code not known", 30068).Build()
        End If
        Dim inner As String = If(comma < 0, Nothing, Unwrap(tag, payload.Substring(comma + 1), key, iv))
        Dim innerLength, innerOffset As Integer
        Dim innerHeader As String = ""
        Dim innerEncrypted As Boolean
        If inner Is Nothing OrElse CommunicationUtils.ReadHeader(inner, innerLength, innerOffset, innerHeader, innerEncrypted) <> PASS Then
            Return request.Reply("E", "Unable to decrypt packet", 30068).Build()
        End If
        Dim response As String = Dispatch(SwitchPacket.Parse(innerHeader, inner.Substring(innerOffset))).Build()
        Return request.Reply(ENCRYPTED, tag & "," & Wrap(tag, response, key, iv)).Build()
    End Function

    ''' <summary>The key is the first 32 hex digits of the code's SHA-1, the IV its last 8 and 24 of its MD5.</summary>
    Private Function ActivationKey(ByVal request As SwitchPacket, ByRef key As String, ByRef iv As String) As Boolean
        Dim code As String = Nothing
        If Not _server.Settings.ActivationCodes.TryGetValue(request.MerchantId & ":" & request.ClientId, code) Then Return False
        Dim sha1 As String = "", md5 As String = ""
        Dim hasher As New Hash
        hasher.GenerateHash(Hash.HashType.Sha1Hash, code, sha1)
        hasher.GenerateHash(Hash.HashType.Md5Hash, code, md5)
        key = sha1.Substring(0, 32)
        iv = sha1.Substring(32, 8) & md5.Substring(0, 24)
        Return True
    End Function

    Private Shared Function Unwrap(ByVal tag As String, ByVal cipherText As String, ByVal key As String, ByVal iv As String) As String
        Dim plain As String = ""
        Dim result As Integer = 1
        Select Case tag
            Case "3" : result = New VisibleCharacter().Decrypt(cipherText, plain)
            Case "4" : result = New Aes().Decrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, key, iv, cipherText, plain)
            Case "9" : result = New Aes().Decrypt(Aes.AesEncrytionType.AES_CBC_NoPad, key, iv, cipherText, plain)
            Case "K"
                Dim hexText As String = ""
                Call New Hex().ConvertCharStringToHexString(cipherText, hexText)
                result = New Aes().Decrypt(Aes.AesEncrytionType.AES_CBC_NoPad, key, iv, hexText, plain)
        End Select
        Return If(result = 0, plain, Nothing)
    End Function

    Private Shared Function Wrap(ByVal tag As String, ByVal plain As String, ByVal key As String, ByVal iv As String) As String
        Dim cipherText As String = ""
        Select Case tag
            Case "3" : Call New VisibleCharacter().Encrypt(plain, cipherText)
            Case "4" : Call New Aes().Encrypt(Aes.AesEncrytionType.AES_CBC_PKCS7_PAD, key, iv, plain, cipherText)
            Case "9" : Call New Aes().Encrypt(Aes.AesEncrytionType.AES_CBC_NoPad, key, iv, plain, cipherText)
            Case "K"
                Dim hexText As String = ""
                Call New Aes().Encrypt(Aes.AesEncrytionType.AES_CBC_NoPad, key, iv, plain, hexText)
                Call New Hex().ConvertHexStringToCharString(hexText, cipherText)
        End Select
        Return cipherText
    End Function

    ''' <summary>"s": IV, AES key under this switch's RSA key, key index. Taken on, it is answered "A".</summary>
    Private Function SessionKey(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim aesKey As String = If(f.Length >= 3 AndAlso f(2).Trim() = SwitchServer.RSA_KEY_INDEX, _server.RsaDecrypt(f(1)), Nothing)
        If aesKey Is Nothing Then Return request.Reply("E", "Session key rejected", 30073)
        _aesKey = aesKey
        _aesIv = f(0)
        Return request.Reply("s", "A")
    End Function

    ''' <summary>"i" start PayRouter: merchant, client and password of one of -merchant, database user and
    ''' password, pass phrase, session key and IV. D when the -odbc database does not open as that user,
    ''' M when this switch was started before, else A.</summary>
    Private Function StartPayRouter(ByVal request As SwitchPacket) As SwitchPacket
        Dim f() As String = SwitchPacket.Fields(request.Payload)
        Dim password As String = Nothing
        If f.Length < 6 OrElse Not _server.Settings.Merchants.TryGetValue(f(0) & ":" & f(1), password) OrElse password <> f(2) Then
            Return request.Reply("E", "Unknown client or wrong password", 30006)
        End If
        Dim database As New System.Data.Odbc.OdbcConnectionStringBuilder(_server.Settings.OdbcConnectionString)
        database("UID") = f(3)
        database("PWD") = f(4)
        Try
            Using connection As New System.Data.Odbc.OdbcConnection(database.ConnectionString)
                connection.Open()
            End Using
        Catch ex As Exception
            Return request.Reply("i", "D")
        End Try
        SyncLock _server
            Dim already As Boolean = _server.Started
            _server.Started = True
            Return request.Reply("i", If(already, "M", "A"))
        End SyncLock
    End Function

    Private Function Dispatch(ByVal request As SwitchPacket) As SwitchPacket
        Try
            Select Case request.Type
                Case "P" : Return request.Reply("P", "")
                Case "k" : Return request.Reply("k", _server.PublicKeyPayload())
                Case "s" : Return SessionKey(request)
                Case "i" : Return StartPayRouter(request)
                Case "L" : Return _ledger.Login(_session, request)
                Case "o" : Return _ledger.Logout(_session, request)
                Case SqlServiceGateway.SQL_SERVICE : Return _sql.Handle(request)
                ' The scanner and card reader packets come on the terminal's own link (029 SMARTMANAGER
                ' settings): they are the terminal's, not a login's.
                Case "BO" : Return request.Reply("BO", SwitchPacket.Csv("A", ""))
                Case "BR", "BC" : Return request.Reply(request.Type, _server.Settings.ScannedBarcodes())
                Case "1" : Return _ledger.CardReaderStatus(request)
                Case "&" : Return request.Reply("&", "")
            End Select
            ' Offline uploads and private confirms come at the start of a connection, before any
            ' login, in the name of the client in their header.
            Dim beforeLogin As Boolean = (request.Type = "!" OrElse request.Type = "_") AndAlso _ledger.IsKnownClient(request)
            If Not beforeLogin AndAlso Not _ledger.IsLoggedIn(_session, request) Then
                Return request.Reply("E", "Client not logged in", 30006)
            End If
            Select Case request.Type
                Case "TI" : Return _ledger.TerminalInstruction(request)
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
                Case "F" : Return _ledger.CardToken(request)
                Case "(" : Return _ledger.TaxfreeRefundData(request)
                Case ";" : Return _ledger.TaxfreeSave(request)
                Case ":" : Return _ledger.TaxfreeReceiptInfo(request)
                Case "~" : Return _ledger.TaxfreeConfirm(request)
                Case "g" : Return _ledger.GiftCardAdmin(request)
                Case "BT" : Return _ledger.BulkTokens(request)
            End Select
            Return request.Reply("E", "Packet type " & request.Type & " not supported by this switch", 30002)
        Catch ex As Exception
            Return request.Reply("E", "Switch failure - " & ex.Message, 30000)
        End Try
    End Function
End Class
