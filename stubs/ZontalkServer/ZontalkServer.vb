' STAND-IN terminal-download (TMS) server. The real Zontalk service can't be had; this small server
' on 127.0.0.1 speaks the framing part 010's client uses (ENQ on connect; frames of a 2-byte
' big-endian length, the payload and its CRC-16 (polynomial 8005, start 0, MSB first); a 1-byte
' ACK 06 or NAK 15 frame back) and serves the files of one folder:
'   VFI,..,XDL,F|P,..     every file at the top of the folder
'   VFI,..,XCDL,<name>,.. every file of the subfolder <name> (a component)
'   8.0,len,=,Q,..        TMS enquiry: the components whose version (newest file time) differs
'                         from the "name~version" list sent in field 16
'   VFI,..,XUPDL,..       takes the files sent (open, write, close packets) into the upload folder
' Files go out as open (O), write (W) and close (C) packets, then session success (S); a request
' it can't serve gets session unsuccessful (U).
' Start: mono ZontalkServer.exe [port] <folder> [uploadFolder]   (port 4545, uploads <folder>/uploads)

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' Listens only on the loopback address, and a background accept loop gives each client its own
''' background thread running Serve. Serve sends ENQ, then reads one framed request at a time until
''' the client closes or a read or write fails. Each request is split on commas and handed to
''' SendFiles, ReceiveFiles or EnquiryResponse. Those three send and read only through SendFrame and
''' ReadFrame, so every payload in either direction is CRC-checked and acknowledged. Components
''' takes each subfolder's version from its newest file time and skips the upload folder; the
''' enquiry reports only subfolders that are missing from the client's list or differ from it. Start
''' must run before Port or Stop is used, since the listener is created there.
''' </summary>
Public Class ZontalkServer

    Private Const ENQ As Byte = 5
    Private Const ACK As Byte = 6
    Private Const NAK As Byte = &H15
    Private ReadOnly _folder As String
    Private ReadOnly _uploadFolder As String
    Private _listener As TcpListener
    Private ReadOnly _latin1 As Encoding = Encoding.GetEncoding(28591)

    Public Sub New(folder As String, Optional uploadFolder As String = Nothing)
        _folder = Path.GetFullPath(folder)
        _uploadFolder = Path.GetFullPath(If(uploadFolder, Path.Combine(folder, "uploads")))
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start(Optional port As Integer = 0)
        _listener = New TcpListener(IPAddress.Loopback, port)
        _listener.Start()
        Dim acceptThread As New Thread(AddressOf AcceptClients) With {.IsBackground = True}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        _listener.Stop()
    End Sub

    Private Sub AcceptClients()
        Try
            While True
                Dim client As TcpClient = _listener.AcceptTcpClient()
                Dim session As New Thread(Sub() Serve(client)) With {.IsBackground = True}
                session.Start()
            End While
        Catch ex As SocketException
            ' Stopped
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
            ' Stopped before the first accept
        End Try
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            stream.ReadTimeout = 60000
            Try
                stream.WriteByte(ENQ)
                Do
                    Dim request As Byte() = ReadFrame(stream)
                    If request Is Nothing Then Exit Do
                    Dim fields As String() = _latin1.GetString(request).Split(","c)
                    Console.WriteLine("Request: " & String.Join(",", fields.Take(4)))
                    If fields(0) = "VFI" AndAlso fields.Length > 3 AndAlso fields(2) = "XDL" Then
                        SendFiles(stream, _folder, BlockSize(fields))
                    ElseIf fields(0) = "VFI" AndAlso fields.Length > 3 AndAlso fields(2) = "XCDL" Then
                        SendFiles(stream, ComponentFolder(fields(3)), BlockSize(fields))
                    ElseIf fields(0) = "VFI" AndAlso fields.Length > 2 AndAlso fields(2) = "XUPDL" Then
                        ReceiveFiles(stream)
                    ElseIf fields.Length > 16 AndAlso fields(2) = "=" AndAlso fields(3) = "Q" Then
                        SendFrame(stream, _latin1.GetBytes(EnquiryResponse(fields)))
                    Else
                        SendFrame(stream, _latin1.GetBytes("U"))
                    End If
                Loop
            Catch ex As IOException
                ' The client went away
            End Try
        End Using
    End Sub

    Private Shared Function BlockSize(fields As String()) As Integer
        Dim size As Integer
        If fields.Length > 7 AndAlso Integer.TryParse(fields(7), size) AndAlso size > 0 AndAlso size < 65536 Then Return size
        Return 512
    End Function

    Private Function ComponentFolder(name As String) As String
        If name.IndexOfAny(New Char() {"/"c, "\"c}) >= 0 OrElse name.StartsWith(".") Then Return ""
        Return Path.Combine(_folder, name)
    End Function

    Private Function Components() As Dictionary(Of String, String)
        Dim found As New Dictionary(Of String, String)
        For Each folder As String In Directory.GetDirectories(_folder)
            If Path.GetFullPath(folder) = _uploadFolder Then Continue For
            Dim files As String() = Directory.GetFiles(folder)
            If files.Length > 0 Then
                found(Path.GetFileName(folder)) = files.Max(Function(f) File.GetLastWriteTimeUtc(f)).ToString("yyyyMMddHHmmss")
            End If
        Next
        Return found
    End Function

    ''' <summary>
    ''' Header fields 0-7, then the status text (field 8) and the "name~version$.." list (field 9);
    ''' field 2 is "E" when nothing is due.
    ''' </summary>
    Private Function EnquiryResponse(fields As String()) As String
        Dim held As New Dictionary(Of String, String)
        If fields(11) = "U" Then
            For Each entry As String In fields(16).Split("$"c)
                Dim parts As String() = entry.Split("~"c)
                If parts.Length = 2 Then held(parts(0)) = parts(1)
            Next
        End If
        Dim due As List(Of String) = Components().
            Where(Function(c) Not held.ContainsKey(c.Key) OrElse held(c.Key) <> c.Value).
            Select(Function(c) c.Key & "~" & c.Value).ToList()
        Dim payload As String
        If due.Count = 0 Then
            payload = "No updates for terminal " & fields(8) & ","
            Return String.Format("8.0,{0},E,R,0,0,,,{1}", payload.Length, payload)
        End If
        payload = "Updates available," & String.Join("$", due)
        Return String.Format("8.0,{0},=,R,0,0,,,{1}", payload.Length, payload)
    End Function

    Private Sub SendFiles(stream As NetworkStream, folder As String, blockSize As Integer)
        If folder = "" OrElse Not Directory.Exists(folder) Then
            SendFrame(stream, _latin1.GetBytes("U"))
            Return
        End If
        Dim files As String() = Directory.GetFiles(folder).OrderBy(Function(f) f).ToArray()
        SendFrame(stream, _latin1.GetBytes("MSending " & files.Length & " file(s)"))
        For Each fileName As String In files
            Dim data As Byte() = File.ReadAllBytes(fileName)
            SendFrame(stream, _latin1.GetBytes("OD" & data.Length.ToString("X8") & "00000000" &
                File.GetLastWriteTime(fileName).ToString("yyyyMMddHHmmss") & "XXXXXXXX" & Path.GetFileName(fileName)))
            Dim offset As Integer = 0
            While offset < data.Length
                Dim size As Integer = Math.Min(blockSize, data.Length - offset)
                Dim packet(6 + size) As Byte
                packet(0) = AscW("W"c)
                packet(1) = CByte(size >> 8) : packet(2) = CByte(size And 255)
                packet(3) = CByte(offset >> 24) : packet(4) = CByte((offset >> 16) And 255)
                packet(5) = CByte((offset >> 8) And 255) : packet(6) = CByte(offset And 255)
                Array.Copy(data, offset, packet, 7, size)
                SendFrame(stream, packet)
                offset += size
            End While
            SendFrame(stream, _latin1.GetBytes("C"))
        Next
        SendFrame(stream, _latin1.GetBytes("S"))
    End Sub

    Private Sub ReceiveFiles(stream As NetworkStream)
        Directory.CreateDirectory(_uploadFolder)
        Dim output As FileStream = Nothing
        Try
            Do
                Dim packet As Byte() = ReadFrame(stream)
                If packet Is Nothing OrElse packet.Length = 0 Then Exit Do
                Select Case ChrW(packet(0))
                    Case "O"c, "A"c
                        If output IsNot Nothing Then output.Dispose()
                        Dim name As String = Path.GetFileName(_latin1.GetString(packet, 40, packet.Length - 40).Replace("\", "/"))
                        output = New FileStream(Path.Combine(_uploadFolder, name), If(packet(0) = AscW("A"c), FileMode.Append, FileMode.Create))
                    Case "W"c
                        output.Seek((CInt(packet(3)) << 24) Or (CInt(packet(4)) << 16) Or (CInt(packet(5)) << 8) Or packet(6), SeekOrigin.Begin)
                        output.Write(packet, 7, packet.Length - 7)
                    Case "C"c
                        output.Dispose()
                        output = Nothing
                    Case "S"c, "U"c
                        Exit Do
                End Select
            Loop
        Finally
            If output IsNot Nothing Then output.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Reads one frame and answers ACK when its CRC is right, else NAK and reads the resent frame.
    ''' Returns the payload, or Nothing when the client has closed.
    ''' </summary>
    Private Function ReadFrame(stream As NetworkStream) As Byte()
        Do
            Dim header As Byte() = ReadBytes(stream, 2)
            If header Is Nothing Then Return Nothing
            Dim frame As Byte() = ReadBytes(stream, header(0) * 256 + header(1))
            If frame Is Nothing Then Return Nothing
            If frame.Length > 2 Then
                Dim payload As Byte() = frame.Take(frame.Length - 2).ToArray()
                Dim crc As Integer = Crc16(payload)
                If frame(frame.Length - 2) = (crc >> 8) AndAlso frame(frame.Length - 1) = (crc And 255) Then
                    stream.Write(New Byte() {0, 1, ACK}, 0, 3)
                    Return payload
                End If
            End If
            stream.Write(New Byte() {0, 1, NAK}, 0, 3)
        Loop
    End Function

    ''' <summary>
    ''' Sends a frame and waits for the client's ACK, sending it again on a NAK (three times at most).
    ''' </summary>
    Private Sub SendFrame(stream As NetworkStream, payload As Byte())
        Dim crc As Integer = Crc16(payload)
        Dim length As Integer = payload.Length + 2
        Dim frame As Byte() = New Byte() {CByte(length >> 8), CByte(length And 255)}.
            Concat(payload).Concat(New Byte() {CByte(crc >> 8), CByte(crc And 255)}).ToArray()
        For attempt As Integer = 1 To 4
            stream.Write(frame, 0, frame.Length)
            Dim header As Byte() = ReadBytes(stream, 2)
            If header Is Nothing Then Throw New IOException("Client closed")
            Dim reply As Byte() = ReadBytes(stream, header(0) * 256 + header(1))
            If reply IsNot Nothing AndAlso reply.Length = 1 AndAlso reply(0) = ACK Then Return
        Next
        Throw New IOException("No ACK from client")
    End Sub

    Private Shared Function ReadBytes(stream As NetworkStream, count As Integer) As Byte()
        Dim buffer(count - 1) As Byte
        Dim read As Integer = 0
        While read < count
            Dim n As Integer = stream.Read(buffer, read, count - read)
            If n = 0 Then Return Nothing
            read += n
        End While
        Return buffer
    End Function

    Public Shared Function Crc16(data As Byte()) As Integer
        Dim crc As Integer = 0
        For Each b As Byte In data
            crc = crc Xor (CInt(b) << 8)
            For bit As Integer = 1 To 8
                crc = If((crc And &H8000) <> 0, ((crc << 1) Xor &H8005) And &HFFFF, (crc << 1) And &HFFFF)
            Next
        Next
        Return crc
    End Function

End Class

Public Module ZontalkServerProgram

    Public Sub Main(args As String())
        Dim port As Integer = 4545
        Dim rest As String() = args
        If args.Length > 1 AndAlso Integer.TryParse(args(0), port) Then rest = args.Skip(1).ToArray() Else port = 4545
        If rest.Length = 0 Then
            Console.WriteLine("Usage: ZontalkServer.exe [port] <folder> [uploadFolder]")
            Return
        End If
        Dim server As New ZontalkServer(rest(0), If(rest.Length > 1, rest(1), Nothing))
        server.Start(port)
        Console.WriteLine("ZontalkServer listening on 127.0.0.1:" & server.Port & ", serving " & Path.GetFullPath(rest(0)))
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module
