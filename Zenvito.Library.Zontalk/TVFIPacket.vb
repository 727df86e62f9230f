Imports Zenvito.Library.Common

''' <summary>
''' Each method splits a comma-separated packet with CSVRecord.BreakOutFields into a field array,
''' reads or replaces a field at a fixed index, and, when changing the packet, joins the fields back
''' into the ByRef string with BuildPacket; field 2 holds the request kind and field 3 its flag.
''' </summary>
Public Class TVFIPacket

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer


    Sub New()

    End Sub

    Enum VFITYPE
        VFITYPE_FULL
        VFITYPE_PARTIAL
        VFITYPE_UPLOAD
        VFITYPE_TMSENQUIRY
    End Enum

    Public Function IsVfiPacket(strConfigFileLoc As String, strPacket As String) As Boolean
        Dim lFileHandle As Short

        ' InStr here is case-sensitive and matches "VFI" anywhere in the packet, not only in a
        ' header field.
        If InStr(strPacket, "VFI") > 0 Then
            IsVfiPacket = True

            Dim fs As New FileSystem
            ' The folder is normalised for the current OS and then joined directly to "vfi.txt",
            ' so it must already end with a path separator.
            strConfigFileLoc = FileSystem.ParsePath(strConfigFileLoc, FileSystem.CurrentOS)
            ' Each matching packet is written to the log file before returning True.
            lFileHandle = CShort(fs.OpenFile(strConfigFileLoc & "vfi.txt", FileSystem.OpenFileMode.WRITE_ONLY))
            fs.WriteLineToFile(lFileHandle, strPacket)
            fs.CloseFile(lFileHandle)
        Else
            IsVfiPacket = False

        End If
    End Function

    Public Function GetPacketType(strPacket As String, ByRef bLastTmsRequest As Boolean) As VFITYPE
        Dim lNumElements As Short
        Dim strElements(-1) As String

        ' PARTIAL is preset so that a parse failure or too few fields, which jumps to
        ' ErrorHandler, still returns PARTIAL.
        GetPacketType = VFITYPE.VFITYPE_PARTIAL

        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        csv.BreakOutFields(strElements, lNumElements, strPacket)

        bLastTmsRequest = False

        ' A "P" flag wins over any request kind; this test is case-sensitive, unlike the "F" test
        ' in IsFullDownload.
        If strElements(3) = "P" Then Return VFITYPE.VFITYPE_PARTIAL

        Select Case strElements(2)
            Case "XDL"  'full download
                Return VFITYPE.VFITYPE_FULL
            Case "XCDL"  'tms enquiry
                Return VFITYPE.VFITYPE_TMSENQUIRY
            Case "XCDLF" 'tms full download
                ' XCDLF falls through to Exit Function instead of returning, so the result is
                ' TMSENQUIRY and the ByRef flag is left True; for example, "a,b,XCDLF,F" gives
                ' TMSENQUIRY with bLastTmsRequest True.
                GetPacketType = VFITYPE.VFITYPE_TMSENQUIRY
                bLastTmsRequest = True
            Case Else   'VF request - bring the full config file
                Return VFITYPE.VFITYPE_UPLOAD
        End Select

        Exit Function

ErrorHandler:
    End Function

    Public Function IsFullDownload(strPacket As String) As Boolean
        Dim lNumElements As Short
        Dim strElements(-1) As String

        IsFullDownload = False

        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        csv.BreakOutFields(strElements, lNumElements, strPacket)

        ' A packet with fewer than four fields is never a full download.
        If lNumElements >= 4 Then
            If UCase(strElements(3)) = "F" Then
                IsFullDownload = True
            End If
        End If

ErrorHandler:
    End Function

    Public Function GetBlockSize(strPacket As String) As Integer
        Dim lNumElements As Short
        Dim strElements(-1) As String

        GetBlockSize = 0
        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        csv.BreakOutFields(strElements, lNumElements, strPacket)

        If lNumElements >= 8 Then
            ' A non-numeric field 7 makes CInt raise, and the handler leaves the preset 0.
            GetBlockSize = CInt(strElements(7))
        End If

ErrorHandler:
    End Function
    Public Sub SubstituteDownloadType(ByRef strPacket As String)
        Dim lNumElements As Short
        Dim strElements(-1) As String


        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        Dim pad As New PadExtract

        csv.BreakOutFields(strElements, lNumElements, strPacket)

        ' Only the XCDLF kind is changed; every other kind is rebuilt as it was parsed.
        If strElements(2) = "XCDLF" Then strElements(2) = "XCDL"

        csv.BuildPacket(strElements, lNumElements, strPacket)
ErrorHandler:
    End Sub
    Public Sub SubstituteTerminalId(strTerminalId As String, ByRef strPacket As String)
        Dim lNumElements As Short
        Dim strElements(-1) As String

        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        Dim pad As New PadExtract


        csv.BreakOutFields(strElements, lNumElements, strPacket)

        ' A packet with fewer than six fields raises here, so BuildPacket is skipped.
        strElements(5) = strTerminalId
        csv.BuildPacket(strElements, lNumElements, strPacket)

ErrorHandler:

    End Sub
    Public Sub SubsituteRelConfigTitle(strReleaseTitle As String, strConfigTitle As String, ByRef strInPacket As String)
        Dim strElements(-1) As String
        Dim lNumElements As Short


        On Error GoTo ErrorHandler


        Dim csv As New CSVRecord
        csv.BreakOutFields(strElements, lNumElements, strInPacket)

        ' ReDim Preserve makes indices 10 and 11 exist for short packets, and drops any fields
        ' past index 11 from the array.
        ReDim Preserve strElements(11)
        ' Existing titles are kept; only empty slots are filled.
        If strElements(10) = "" Then strElements(10) = strReleaseTitle
        If strElements(11) = "" Then strElements(11) = strConfigTitle

        csv.BuildPacket(strElements, lNumElements, strInPacket)

ErrorHandler:
        Exit Sub

    End Sub

    Public Sub SubstituteApplicationId(strApplicationID As String, ByRef strPacket As String, Optional bSubstituteApplicationOnPartial As Boolean = False)
        Dim lNumElements As Short
        Dim strElements(-1) As String
        Dim bLastTmsRequest As Boolean

        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        Dim pad As New PadExtract

        csv.BreakOutFields(strElements, lNumElements, strPacket)

        ' The packet is parsed a second time inside GetPacketType, and an unreadable packet comes
        ' back as PARTIAL.
        Dim packetType As VFITYPE = GetPacketType(strPacket, bLastTmsRequest)

        ' UPLOAD packets are never changed, and PARTIAL ones are changed only when the caller opts
        ' in.
        If (packetType = VFITYPE.VFITYPE_FULL) Or _
           (packetType = VFITYPE.VFITYPE_TMSENQUIRY) Or _
           ((packetType = VFITYPE.VFITYPE_PARTIAL) And bSubstituteApplicationOnPartial) Then

            strElements(4) = strApplicationID
            csv.BuildPacket(strElements, lNumElements, strPacket)
        End If

        Exit Sub

ErrorHandler:

    End Sub

    Public Function GetPTid(ByRef strPacket As String) As String
        Dim lNumElements As Short
        Dim strElements(-1) As String

        On Error GoTo ErrorHandler

        Dim csv As New CSVRecord
        csv.BreakOutFields(strElements, lNumElements, strPacket)

        ' If the packet has fewer than ten fields, the handler is reached and the function returns
        ' Nothing.
        Return strElements(9)

ErrorHandler:
    End Function

End Class
