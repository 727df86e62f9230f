' Builds and checks the comma-separated packets for an SQL service exchange, signing each with an
' SHA1 hash that includes a salt supplied by the caller. Callers fill request slots with
' AddRequestField and call BuildRequestPacket, which hashes and serialises them. They then pass
' the reply to BreakOutResponsePacket and read the results through GetResponseField. Both field
' arrays are sized in the constructor and indexed by enum values. The response fields that are
' present and hashed depend on the protocol version.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption

Public Class SqlServicePacket

    Private _errorInfo As ErrorInfo
    Private _requestFields() As String
    Private _responseFields() As String
    Private _logFileIndex As Integer = 0

    ''' <summary>
    ''' The alias members share indexes 0 and 1 with SqlQuery and FieldsList, so either name reaches
    ''' the same slot; Hash (2) is the last request slot.
    ''' </summary>
    Public Enum RequestFields
        SqlQuery
        FieldsList
        Hash
        SqlServiceCommand = SqlQuery
        SqlServiceData = FieldsList
    End Enum

    ''' <summary>
    ''' Values are positions in the split response packet as well as slots in _responseFields:
    ''' FieldsList 0, Hash 1, FieldNameList 2, RecordCount 3.
    ''' </summary>
    Public Enum ResponseFields
        FieldsList
        Hash
        FieldNameList
        RecordCount
        SqlServiceData = FieldsList
        SqlServiceFieldList = FieldNameList
    End Enum

    Private Enum SqlServiceRequestFieldCount
        RequestFieldCount_v36 = 3
    End Enum

    ''' <summary>
    ''' Minimum number of response fields for each protocol level; 4 also covers every
    ''' ResponseFields index.
    ''' </summary>
    Private Enum SqlServiceResponseFieldCount
        ResponseFieldCount_v36 = 2
        ResponseFieldCount_v40 = 3
        ResponseFieldCount_v48 = 4
    End Enum

    Public Sub New()

        'create arrays
        Dim count As Integer = 0
        ReDim _requestFields(SqlServiceRequestFieldCount.RequestFieldCount_v36 - 1)
        For count = 0 To SqlServiceRequestFieldCount.RequestFieldCount_v36 - 1
            _requestFields(count) = ""
        Next

        ' Sized for the largest version, so every ResponseFields index is valid whatever version a
        ' reply comes from.
        ReDim _responseFields(SqlServiceResponseFieldCount.ResponseFieldCount_v48 - 1)
        For count = 0 To SqlServiceResponseFieldCount.ResponseFieldCount_v48 - 1
            _responseFields(count) = ""
        Next
    End Sub

    ''' <summary>
    ''' Returns 1 and leaves packet unchanged if salt or version is Nothing; otherwise it always
    ''' returns 0. version is used only in that null check.
    ''' </summary>
    Function BuildRequestPacket(ByRef version As ProtocolVersion, ByRef packet As String, ByVal salt As String) As Integer

        If salt Is Nothing Or version Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, "Null value(s) passed", 0, _errorInfo, _logFileIndex)
            BuildRequestPacket = 1
            Exit Function
        End If

        Dim csv As New CSVRecord
        Dim hasher As New Hash
        Dim hashedString As String = ""

        packet = ""
        ' The request hash covers query, field list and salt in that order; empty strings fill the
        ' remaining argument slots.
        hasher.GenerateHash(Hash.HashType.SHA1, TextUtils.Concatenate(_requestFields(RequestFields.SqlQuery), _
            _requestFields(RequestFields.FieldsList), salt, "", "", "", "", "", "", "", "", "", "", "", ""), hashedString)
        _requestFields(RequestFields.Hash) = hashedString

        'Build packet
        csv.BuildPacket(_requestFields, RequestFields.Hash + 1, packet)
        BuildRequestPacket = 0
    End Function

    ''' <summary>
    ''' Returns 0 only when the packet has enough fields for the version and its hash matches;
    ''' otherwise it returns 1.
    ''' </summary>
    Function BreakOutResponsePacket(ByRef version As ProtocolVersion, ByVal packet As String, ByVal salt As String) As Integer
        BreakOutResponsePacket = 1 'assume failure

        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, "Null value(s) passed", 0, _errorInfo, _logFileIndex)
            Exit Function
        End If

        ' Chr(44) is a comma, the field separator.
        Dim csv As New CSVRecord(False, Chr(44), False)
        Dim fieldCount As Integer = 0
        Dim fields() As String = {""}
        Dim hasher As New Hash
        Dim hashedString As String = ""
        Dim RequiredResponseFieldCount As Integer = 0

        csv.BreakOutFields(fields, fieldCount, packet)

        ' Every field the hash below reads must be present: 4 from v4_8, 3 from v4_0, else 2.
        Select Case version.Version
            Case Is >= ProtocolVersion.SupportedVersions.v4_8
                RequiredResponseFieldCount = SqlServiceResponseFieldCount.ResponseFieldCount_v48
            Case Is >= ProtocolVersion.SupportedVersions.v4_0
                RequiredResponseFieldCount = SqlServiceResponseFieldCount.ResponseFieldCount_v40
            Case Else
                RequiredResponseFieldCount = SqlServiceResponseFieldCount.ResponseFieldCount_v36
        End Select

        ' Checked before any fields(...) index is read; extra fields beyond the required count are
        ' ignored. Example: a v4_0 reply with 2 fields fails here.
        If fieldCount < RequiredResponseFieldCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                TextUtils.Concatenate("Invalid number of fields in sql service response packet (", fieldCount, ")", _
                "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, _logFileIndex)
            Exit Function
        End If

        ' From v4_8 the hash covers data, salt, field names and record count in that order; the
        ' salt sits second, unlike the request hash.
        If version.Version >= ProtocolVersion.SupportedVersions.v4_8 Then
            'Get RecordCount field
            _responseFields(ResponseFields.RecordCount) = fields(ResponseFields.RecordCount)
            _responseFields(ResponseFields.FieldNameList) = fields(ResponseFields.FieldNameList)
            hasher.GenerateHash(Hash.HashType.SHA1, TextUtils.Concatenate(fields(ResponseFields.FieldsList), salt, _
                fields(ResponseFields.FieldNameList), fields(ResponseFields.RecordCount), "", "", "", "", "", "", "", "", "", "", ""), hashedString)
        ElseIf version.Version >= ProtocolVersion.SupportedVersions.v4_0 Then
            ' Replies before v4_8 carry no record count, so "1" is stored in its place.
            _responseFields(ResponseFields.RecordCount) = "1"
            _responseFields(ResponseFields.FieldNameList) = fields(ResponseFields.FieldNameList)
            hasher.GenerateHash(Hash.HashType.SHA1, TextUtils.Concatenate(fields(ResponseFields.FieldsList), salt, _
                fields(ResponseFields.FieldNameList), "", "", "", "", "", "", "", "", "", "", "", ""), hashedString)
        Else
            ' FieldNameList is not touched here, so it keeps any value from an earlier reply or ""
            ' from the constructor.
            _responseFields(ResponseFields.RecordCount) = "1"
            hasher.GenerateHash(Hash.HashType.SHA1, TextUtils.Concatenate(fields(ResponseFields.FieldsList), salt, _
                "", "", "", "", "", "", "", "", "", "", "", "", ""), hashedString)
        End If

        ' Compared ignoring case, so a hash that differs only in letter case still matches.
        ' RecordCount and FieldNameList set above stay updated even when the function returns 1
        ' here.
        If String.Compare(hashedString, fields(ResponseFields.Hash), StringComparison.OrdinalIgnoreCase) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, _
                "Hash in sql service response packet does not match packet contents", 0, _errorInfo, _logFileIndex)
            Exit Function
        End If

        'copy vales to class variables
        _responseFields(ResponseFields.FieldsList) = fields(ResponseFields.FieldsList)
        ' Data and hash are stored only after the hash check passes.
        _responseFields(ResponseFields.Hash) = fields(ResponseFields.Hash)
        BreakOutResponsePacket = 0

    End Function

    ''' <summary>
    ''' A null value is logged and ignored, leaving the slot as it was.
    ''' </summary>
    Sub AddRequestField(ByVal field As SqlServicePacket.RequestFields, ByVal value As String)
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, "Null value(s) passed", 0, _errorInfo, _logFileIndex)
            Exit Sub
        End If

        'Check field is within requestfield array length
        If field >= _requestFields.Length Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, "field value is greater than request field array length", 0, _errorInfo, _logFileIndex)
            Exit Sub
        End If

        _requestFields(field) = value
    End Sub

    ''' <summary>
    ''' Returns "" for an out-of-range field and for a slot that no reply has filled yet.
    ''' </summary>
    Function GetResponseField(ByVal field As SqlServicePacket.ResponseFields) As String
        GetResponseField = ""

        'Check field is within responsefield array length
        If field >= _responseFields.Length Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.err, "field value is greater than request field array length", 0, _errorInfo, _logFileIndex)
            Exit Function
        End If

        GetResponseField = _responseFields(field)
    End Function


    ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                ErrorInformation = New ErrorInfo
            Else
                ErrorInformation = _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Passed to each ApplicationLog.Log call in this class; defaults to 0.
    ''' </summary>
    Property LogFileIndex() As Integer
        Get
            LogFileIndex = _logFileIndex
        End Get
        Set(ByVal Value As Integer)
            _logFileIndex = Value
        End Set
    End Property

End Class
