Imports Zenvito.Library.Common

''' <summary>
''' One PayRouter packet: the nine-field CSV header (protocol version, payload length, type,
''' direction, attempt, error code, client id, merchant id and an empty field) followed by the
''' payload. BuildPacket writes it, BreakPacket reads it; both return 0 on success and 1 on
''' failure.
''' </summary>
Public Class PayRouterPacket

    ''' <summary>
    ''' RESPONSE and DISCONNECT share the values of ErrorPacket and TerminatePacket, so they build
    ''' as "E" and "T". OtherPacket stands for any type id not listed in BuildPacket.
    ''' </summary>
    Public Enum PacketType
        OtherPacket = 0
        DelayPacket
        ErrorPacket
        TerminatePacket
        SQL_SERVICE
        RESPONSE = ErrorPacket
        DISCONNECT = TerminatePacket
    End Enum

    Public Enum PacketDirection
        TERMINAL_PACKET = 0
        HOST_PACKET = 1
    End Enum

    Private Const HDR_FLDCNT As Integer = 9
    Private Const PKTID_DELAY As String = "D"
    Private Const PKTID_ERROR As String = "E"
    Private Const PKTID_TERMINATE As String = "T"
    Private Const PKTID_SQLSERVICE As String = "SQ"
    Private Const PKTDIR_REQUEST As String = "Q"
    Private Const PKTDIR_RESPONSE As String = "P"

    ''' <summary>
    ''' Holds the raw type id read by BreakPacket. BuildPacket writes it back for OtherPacket, so an
    ''' unrecognised id round-trips. A new instance writes an empty type field.
    ''' </summary>
    Private _typeId As String = ""

    Public Property ProtocolVersion As String = ""
    Public Property PayloadLength As Integer
    Public Property Type As PacketType
    Public Property Direction As PacketDirection
    ''' <summary>
    ''' Starts at 1, so a packet built without setting it reports a first attempt.
    ''' </summary>
    Public Property Attempt As Integer = 1
    Public Property PayRouterErrorCode As Integer
    Public Property ClientId As String = ""
    Public Property MerchantId As String = ""
    Public Property Header As String = ""
    Public Property PayLoad As String = ""

    Public Function BuildPacket(ByRef packet As String) As Integer
        Dim fields(HDR_FLDCNT - 1) As String

        fields(0) = ProtocolVersion
        fields(1) = CStr(PayloadLength)
        Select Case Type
            Case PacketType.DelayPacket : fields(2) = PKTID_DELAY
            Case PacketType.ErrorPacket : fields(2) = PKTID_ERROR
            Case PacketType.TerminatePacket : fields(2) = PKTID_TERMINATE
            Case PacketType.SQL_SERVICE : fields(2) = PKTID_SQLSERVICE
            Case Else : fields(2) = _typeId
        End Select
        ' TERMINAL_PACKET is written as "Q" and anything else as "P". BreakPacket maps only "Q"
        ' back to TERMINAL_PACKET.
        fields(3) = If(Direction = PacketDirection.TERMINAL_PACKET, PKTDIR_REQUEST, PKTDIR_RESPONSE)
        fields(4) = CStr(Attempt)
        fields(5) = CStr(PayRouterErrorCode)
        fields(6) = ClientId
        fields(7) = MerchantId
        fields(8) = ""

        If New CSVRecord().BuildPacket(fields, HDR_FLDCNT, Header) <> 0 Then
            Return 1
        End If
        ' PayloadLength is written as set and is not computed from PayLoad, so callers must keep
        ' the two consistent.
        packet = Header & PayLoad
        Return 0
    End Function

    Public Function BreakPacket(ByVal packet As String) As Integer
        ' Starts as one empty element; BreakOutFields fills it with the header fields.
        Dim fields() As String = {""}
        Dim fieldCount As Integer = 0
        Dim commas As Integer = 0
        Dim i As Integer

        If packet Is Nothing Then
            Return 1
        End If

        ' The header ends at the eighth comma, as the ninth field is empty.
        For i = 0 To packet.Length - 1
            If packet(i) = ","c Then
                commas += 1
                ' The loop stops with i on the eighth comma, so commas inside the payload are
                ' never counted. For "V,5,D,Q,1,0,C,M,hello" it stops at index 15, so the header
                ' is the first 16 characters and the payload is "hello".
                If commas = HDR_FLDCNT - 1 Then Exit For
            End If
        Next
        If commas < HDR_FLDCNT - 1 Then
            Return 1
        End If

        ' Only the header text, up to and including the eighth comma, is split. Fewer than nine
        ' fields fails.
        If New CSVRecord().BreakOutFields(fields, fieldCount, packet.Substring(0, i + 1)) <> 0 OrElse fieldCount < HDR_FLDCNT Then
            Return 1
        End If

        ' Properties change only after every check has passed, so a failed break leaves the
        ' previous values in place.
        Header = packet.Substring(0, i + 1)
        PayLoad = packet.Substring(i + 1)
        ProtocolVersion = fields(0)
        ' The length is taken from the header, not from the payload that follows, and the two are
        ' not compared.
        PayloadLength = TextUtils.ConvertToInt(fields(1))
        _typeId = fields(2)
        Select Case _typeId
            Case PKTID_DELAY : Type = PacketType.DelayPacket
            Case PKTID_ERROR : Type = PacketType.ErrorPacket
            Case PKTID_TERMINATE : Type = PacketType.TerminatePacket
            Case PKTID_SQLSERVICE : Type = PacketType.SQL_SERVICE
            Case Else : Type = PacketType.OtherPacket
        End Select
        Direction = If(fields(3) = PKTDIR_REQUEST, PacketDirection.TERMINAL_PACKET, PacketDirection.HOST_PACKET)
        Attempt = TextUtils.ConvertToInt(fields(4))
        PayRouterErrorCode = TextUtils.ConvertToInt(fields(5))
        ClientId = fields(6)
        MerchantId = fields(7)
        Return 0
    End Function

End Class
