' Builds the text and byte packets of the Zontalk protocol and parses the ones that come back; a
' one-letter code at the start of each packet selects its layout. Outgoing requests are either
' comma-separated records assembled by CSVRecord.BuildPacket or fixed-position commands such as
' open, write, close, config and set-directory. Incoming packets go through BreakOutPacket, which
' calls GetPacketType and hands the packet to a private parser. Each parser first resets the
' member fields it owns and then fills them, so the read-only properties show only the last packet
' of that kind. Failures return 1 and store a message and code, which are not cleared when a later
' call succeeds.
Option Explicit On

Imports Zenvito.Library.Common

#Region "Zontalk Packet"
Public Class TZontalkPacket


#Region "Packet constants definition"
    ' === PACKET TYPE DEFINITION ================================================================
    Private Const PT_OPENFILE As String = "O"
    ''' <summary>
    ''' Each constant is the one character that opens a packet. InternalGetPacketType compares the
    ''' upper-cased first character against these, so a lower-case type letter maps to the same
    ''' type.
    ''' </summary>
    Private Const PT_WRITEDATA As String = "W"
    Private Const PT_INSERTDATA As String = "I"
    Private Const PT_CLOSEFILE As String = "C"
    Private Const PT_CONFIGSYS As String = "L"
    Private Const PT_MESSAGE As String = "M"
    Private Const PT_PASSWORD As String = "P"
    Private Const PT_TIME As String = "T"
    Private Const PT_SESSIONSUCCESS As String = "S"
    Private Const PT_SESSIONUNSUCCESSFUL As String = "U"
    Private Const PT_APPENDTOFILE As String = "A"
    Private Const PT_SETDIRECTORY As String = "D"
    Private Const PT_RESUMEFILE As String = "R"
    Private Const PT_DBUPDATE As String = "B"

#End Region


#Region "Packet type constants and enumerations"

    ''' <summary>
    ''' Members take the implicit values 0 to 14 in declaration order. ZONTALK_PT_UNKNOWN sits in
    ''' the middle, so inserting a member anywhere above it changes the integer value of every
    ''' member after it.
    ''' </summary>
    Public Enum ZONTALK_PACKETTYPE As Integer

        ZONTALK_PT_OPENFILE
        ZONTALK_PT_WRITEDATA
        ZONTALK_PT_INSERTDATA
        ZONTALK_PT_CLOSEFILE
        ZONTALK_PT_CONFIGSYS
        ZONTALK_PT_MESSAGE
        ZONTALK_PT_PASSWORD
        ZONTALK_PT_TIME
        ZONTALK_PT_SESSIONSUCCESS
        ZONTALK_PT_SESSIONUNSUCCESSFUL
        ZONTALK_PT_UNKNOWN
        ZONTALK_PT_APPENDTOFILE
        ZONTALK_PT_SETDIRECTORY
        ZONTALK_PT_RESUMEFILE
        ZONTALK_PT_DBUPDATE
    End Enum

    ''' <summary>
    ''' BreakOutOpenFilePacket sets this from the second character of an open or append packet: "C"
    ''' gives code, and any other character gives data.
    ''' </summary>
    Public Enum ZONTALK_FILETYPE As Integer
        ZONTALK_FT_CODE
        ZONTALK_FT_DATA
    End Enum

#End Region


    '===========================================================================================
    ' THE ERROR CODE AND ERROR MESSAGE CAN BE RETRIEVED BY QUERYING THE
    ' EXPOSED PROPERTIES
    '===========================================================================================
    Dim m_strErrorMessage As String     ' Holds the error message if operation fails
    ''' <summary>
    ''' This code and the message above are written only on failure. A successful call leaves an
    ''' older error in place, so read them only after a call has returned non-zero.
    ''' </summary>
    Dim m_lErrorCode As Integer         ' Holds the error code if operation fails

    '===========================================================================================
    Dim m_lFileType As ZONTALK_FILETYPE
    ''' <summary>
    ''' BreakOutOpenFilePacket fills these fields. BreakOutTimePacket also resets and overwrites the
    ''' six date and time fields, so a time packet replaces the timestamp taken from an earlier
    ''' open-file packet.
    ''' </summary>
    Dim m_lFileChecksum As Integer
    Dim m_lFileSize As Integer
    Dim m_iYear As Short
    Dim m_iMonth As Short
    Dim m_iDay As Short
    Dim m_iHour As Short
    Dim m_iMinute As Short
    Dim m_iSecond As Short
    Dim m_strReserved As String
    Dim m_strFileName As String

    ''' <summary>
    ''' BreakOutWriteDataPacket and BreakOutSingleFieldPacket both use m_strData, so it holds the
    ''' payload of whichever of those packets was parsed last.
    ''' </summary>
    Dim m_strData As String
    Dim m_lDataSize As Integer
    Dim m_lDataOffset As Integer


    ''' <summary>
    ''' Sends twelve fields, or only the first ten when bZenvitoZontalkService is False. Returns 0
    ''' on success; on a trapped error it stores the message and code and returns 1.
    ''' </summary>
    Public Function BuildDownloadRequestPacket(ByVal strPlatformName As String, ByVal bFullDownload As Boolean, ByVal strApplicationID As String, _
                                               ByVal strTerminalId As String, ByVal strEpromID As String, ByVal lBlockSize As Integer, ByVal strPTid As String, _
                                               ByVal lMemorySize As Integer, ByVal strConfigTitle As String _
                                               , ByVal strReleaseTitle As String, ByVal bZenvitoZontalkService As Boolean, ByRef strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lErrPosition As Integer = 1
        ' Build the Zontalk download request packet

        Dim csvFields As New CSVRecord
        ' The upper bound 11 gives twelve slots, indexes 0 to 11.
        Dim strFields(11) As String

        strFields(0) = "VFI"
        strFields(1) = strPlatformName
        strFields(2) = "XDL"
        ' "F" requests a full download and "P" a partial one.
        strFields(3) = CStr(IIf(bFullDownload, "F", "P"))
        strFields(4) = strApplicationID
        strFields(5) = strTerminalId
        strFields(6) = strEpromID 'e.g. Smartcard number or serial number

        strFields(7) = CStr(lBlockSize)
        strFields(8) = CStr(lMemorySize)
        strFields(9) = strPTid
        strFields(10) = strReleaseTitle
        strFields(11) = strConfigTitle

        ' Build the packet
        strPacket = ""
        ' Fields 10 and 11 (release and config titles) are counted only when
        ' bZenvitoZontalkService is set; the count passed is 12 or 10.
        Call csvFields.BuildPacket(strFields, CInt(IIf(bZenvitoZontalkService, 12, 10)), strPacket)

        Return 0
VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildDownloadResquestPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1


    End Function



    ''' <summary>
    ''' Reads most of its values from the profile and sends eighteen fields. Field 3 carries the
    ''' component name in the position where the plain download request puts the full/partial flag.
    ''' </summary>
    Public Function BuildComponentDownloadRequestPacket(ByVal profile As ZontalkProfile, _
                                               ByVal componentName As String, _
                                               ByRef strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lErrPosition As Integer = 1
        ' Build the Zontalk download request packet

        Dim csvFields As New CSVRecord
        ' The upper bound 18 gives nineteen slots, but only indexes 0 to 17 are filled, and
        ' BuildPacket is told to use 18 of them.
        Dim strFields(18) As String

        strFields(0) = "VFI"
        strFields(1) = profile.PlatformName
        strFields(2) = "XCDL"
        strFields(3) = componentName
        strFields(4) = profile.ApplicationName
        strFields(5) = profile.TerminalId
        strFields(6) = ""
        strFields(7) = CStr(profile.BlockSize)
        strFields(8) = CStr(profile.MemorySize)
        strFields(9) = profile.PTID
        strFields(10) = profile.ReleaseTitle
        strFields(11) = ""
        ' Fields 12 to 15 are fixed literals and are sent unchanged with every component request.
        strFields(12) = "275-170-545"
        strFields(13) = "0"
        strFields(14) = "USB"
        strFields(15) = "11"
        strFields(16) = profile.LocaleId
        ' The platform type enum goes out as its integer value in text form.
        strFields(17) = CStr(CInt(profile.ZontalkPlatformType))

        ' Build the packet
        strPacket = ""
        Call csvFields.BuildPacket(strFields, 18, strPacket)

        Return 0
VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildComponentDownloadRequestPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1


    End Function

    ''' <summary>
    ''' This packet is the single type character with no payload, and the function always returns 0.
    ''' </summary>
    Public Function BuildSessionSuccessfulPacket(ByRef strPacket As String) As Integer
        strPacket = PT_SESSIONSUCCESS
        Return 0
    End Function

    ''' <summary>
    ''' Cuts the text at the first ETX, removes every STX, checks for the resume type letter and
    ''' reads the rest as hexadecimal plus one. Example: STX &amp; "R1F" &amp; ETX becomes "R1F",
    ''' then "1F", which is 31, so the result is 32. Returns 0 when the input has 3 or fewer
    ''' characters, has no ETX, or does not start with the resume letter. There is no error handler,
    ''' so a remainder that is not hexadecimal raises an exception to the caller.
    ''' </summary>
    Public Function ExtractResumePosition(ByVal strData As String) As Integer
        ' Extracts the resume position from the file response data

        Dim nPosition As Integer = 0
        If Len(strData) > 3 Then
            Dim lPackEnd As Integer
            lPackEnd = InStr(strData, Chr(ETX))
            If lPackEnd > 0 Then
                strData = Mid(strData, 1, lPackEnd - 1)
                strData = Replace(strData, Chr(STX), "")
                If Len(strData) > 0 AndAlso Mid(strData, 1, 1) = PT_RESUMEFILE Then
                    strData = Mid(strData, 2)
                    nPosition = CInt("&h" & strData) + 1
                End If
            End If
        End If
        Return nPosition
    End Function
    ''' <summary>
    ''' Only the first character is taken and upper-cased. An empty packet gives an empty string,
    ''' which matches no case and returns ZONTALK_PT_UNKNOWN.
    ''' </summary>
    Public Function GetPacketType(ByVal strPacket As String) As ZONTALK_PACKETTYPE
        Return InternalGetPacketType(UCase(Mid(strPacket, 1, 1)))
    End Function

    ''' <summary>
    ''' Convert.ToChar maps the byte to the character with the same code, so the byte overload
    ''' classifies a packet exactly as the string overload would.
    ''' </summary>
    Public Function GetPacketType(ByVal packet As Byte) As ZONTALK_PACKETTYPE
        Return InternalGetPacketType(UCase(Convert.ToChar(packet)))
    End Function

    ''' <summary>
    ''' The match is exact against one-character strings. Any other input, and any error raised
    ''' while matching, returns ZONTALK_PT_UNKNOWN.
    ''' </summary>
    Private Function InternalGetPacketType(ByVal strpacket As String) As ZONTALK_PACKETTYPE
        On Error GoTo VB_ErrorHandler
        Select Case strpacket

            Case PT_OPENFILE

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_OPENFILE

            Case PT_WRITEDATA

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_WRITEDATA

            Case PT_INSERTDATA

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_INSERTDATA

            Case PT_CLOSEFILE

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_CLOSEFILE

            Case PT_CONFIGSYS

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_CONFIGSYS

            Case PT_MESSAGE

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_MESSAGE

            Case PT_PASSWORD

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_PASSWORD

            Case PT_TIME

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_TIME

            Case PT_SESSIONSUCCESS

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONSUCCESS

            Case PT_SESSIONUNSUCCESSFUL

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONUNSUCCESSFUL

            Case PT_APPENDTOFILE
                Return ZONTALK_PACKETTYPE.ZONTALK_PT_APPENDTOFILE

            Case PT_SETDIRECTORY
                Return ZONTALK_PACKETTYPE.ZONTALK_PT_SETDIRECTORY

            Case PT_RESUMEFILE
                Return ZONTALK_PACKETTYPE.ZONTALK_PT_RESUMEFILE

            Case PT_DBUPDATE
                Return ZONTALK_PACKETTYPE.ZONTALK_PT_DBUPDATE

            Case Else

                Return ZONTALK_PACKETTYPE.ZONTALK_PT_UNKNOWN

        End Select
VB_ErrorHandler:
        Return ZONTALK_PACKETTYPE.ZONTALK_PT_UNKNOWN

    End Function

    ''' <summary>
    ''' Returns the result of the chosen parser: 0 on success, 1 on failure with the error fields
    ''' set.
    ''' </summary>
    Public Function BreakOutPacket(ByVal strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler

        Dim lReturnValue As Integer
        Dim lErrPosition As Integer = 1

        ' Get the packet type
        Select Case GetPacketType(strPacket)

            ' Append packets share the open-file layout, so one parser handles both.
            Case ZONTALK_PACKETTYPE.ZONTALK_PT_OPENFILE, ZONTALK_PACKETTYPE.ZONTALK_PT_APPENDTOFILE

                lReturnValue = BreakOutOpenFilePacket(strPacket)

            Case ZONTALK_PACKETTYPE.ZONTALK_PT_WRITEDATA

                lReturnValue = BreakOutWriteDataPacket(strPacket)

            ' These types carry nothing to parse. They return 0 and leave every member field as it
            ' was.
            Case ZONTALK_PACKETTYPE.ZONTALK_PT_CLOSEFILE, ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONSUCCESS, ZONTALK_PACKETTYPE.ZONTALK_PT_SESSIONUNSUCCESSFUL, ZONTALK_PACKETTYPE.ZONTALK_PT_SETDIRECTORY, ZONTALK_PACKETTYPE.ZONTALK_PT_DBUPDATE

                lReturnValue = 0

            Case ZONTALK_PACKETTYPE.ZONTALK_PT_CONFIGSYS, ZONTALK_PACKETTYPE.ZONTALK_PT_MESSAGE, ZONTALK_PACKETTYPE.ZONTALK_PT_PASSWORD

                ' The type is computed again here so the single-field parser knows whether to turn
                ' FS characters back into "=".
                lReturnValue = BreakOutSingleFieldPacket(GetPacketType(strPacket), strPacket)

            Case ZONTALK_PACKETTYPE.ZONTALK_PT_TIME

                lReturnValue = BreakOutTimePacket(strPacket)

            ' Insert-data and resume-file packets have no case above, so they also land here and
            ' are reported as unknown.
            Case Else

                m_strErrorMessage = "Unknown zontalk packet type"
                m_lErrorCode = ERRNO_ZONPKT_UNKNOWNPKT
                Return 1

        End Select

        Return lReturnValue

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BreakOutPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function

    ''' <summary>
    ''' Parses the fixed layout that BuildOpenFilePacket writes. Character 1 is the type, 2 is the
    ''' file type, 3 to 10 are the size in hex, 11 to 18 are the checksum in hex, 19 to 32 are the
    ''' date and time as yyyyMMddHHmmss, 33 to 40 are reserved, and the file name starts at
    ''' character 41.
    ''' </summary>
    Private Function BreakOutOpenFilePacket(ByVal strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lErrPosition As Integer = 1
        ' RESET BUFFERS
        m_lFileType = ZONTALK_FILETYPE.ZONTALK_FT_CODE
        m_lFileChecksum = 0
        m_lFileSize = 0
        m_iYear = 0
        m_iMonth = 0
        m_iDay = 0
        m_iHour = 0
        m_iMinute = 0
        m_iSecond = 0
        m_strReserved = ""
        m_strFileName = ""
        ' The fields were reset before this check, so a rejected packet leaves them zeroed and
        ' empty. The 40-character header must be complete, and a 40-character packet is accepted
        ' with an empty file name.
        If Len(strPacket) <= 39 Then
            m_strErrorMessage = "Invalid zontalk pakcet length"
            m_lErrorCode = ERRNO_ZONPKT_INVALIDPACKETLEN
            Return 1
        End If
        ' Break out the file type
        If Mid(strPacket, 2, 1) = "C" Then
            m_lFileType = ZONTALK_FILETYPE.ZONTALK_FT_CODE
        Else
            m_lFileType = ZONTALK_FILETYPE.ZONTALK_FT_DATA
        End If
        ' Break out the file size
        m_lFileSize = CommandLine.HexStringToLong(Mid(strPacket, 3, 8))
        ' Break out the file checksum
        m_lFileChecksum = CommandLine.HexStringToLong(Mid(strPacket, 11, 8))
        ' Break out the file date and time
        m_iYear = ZenvitoString.Str2Int(Mid(strPacket, 19, 4))
        m_iMonth = ZenvitoString.Str2Int(Mid(strPacket, 23, 2))
        m_iDay = ZenvitoString.Str2Int(Mid(strPacket, 25, 2))
        m_iHour = ZenvitoString.Str2Int(Mid(strPacket, 27, 2))
        m_iMinute = ZenvitoString.Str2Int(Mid(strPacket, 29, 2))
        m_iSecond = ZenvitoString.Str2Int(Mid(strPacket, 31, 2))
        ' Break out the reserved field
        m_strReserved = Mid(strPacket, 33, 8)
        ' Break out the file Name
        m_strFileName = Mid(strPacket, 41)
        ' Example: if characters 3 to 10 are "00001000", m_lFileSize is 4096.
        Return 0
VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BreakOutOpenFilePacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function
    ''' <summary>
    ''' Builds the 40-character header that BreakOutOpenFilePacket expects, followed by the file
    ''' name. The checksum is always "00000000" and the reserved field is always "XXXXXXXX". Exit
    ''' Function returns the Integer default, 0, on success.
    ''' </summary>
    Public Function BuildOpenFilePacket(ByRef strPacket As String, ByVal strFilename As String, ByVal bCode As Boolean, ByVal lFileSize As Integer, Optional bFixedDateTime As Boolean = False) As Integer
        Dim pdXt As New PadExtract
        On Error GoTo VB_ErrorHandler

        ' Create the packet at the server to open a file
        ' at the terminal
        If Not bFixedDateTime Then
            ' Example: lFileSize 4096 gives Hex "1000", which PadString with RJ_ZERO pads to
            ' "00001000". The timestamp is the local time in 24-hour form, 14 characters long.
            strPacket = "O" & IIf(bCode, "C", "D") _
            & pdXt.PadString(Conversion.Hex(lFileSize), PadExtract.PADDING.RJ_ZERO, 8) _
            & "00000000" _
            & Date.Now.ToString("yyyyMMddHHmmss") _
            & "XXXXXXXX" _
            & strFilename
        Else
            ' With bFixedDateTime set, a constant timestamp replaces the current time, so
            ' identical inputs always produce identical packets.
            strPacket = "O" & IIf(bCode, "C", "D") _
            & pdXt.PadString(Conversion.Hex(lFileSize), PadExtract.PADDING.RJ_ZERO, 8) _
            & "00000000" _
            & "20150522" _
            & "110000" _
            & "XXXXXXXX" _
            & strFilename
        End If

        Exit Function

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildOpenFilePacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function
    ''' <summary>
    ''' Splits the trimmed text at its first "=" and replaces that sign with FS.
    ''' BreakOutSingleFieldPacket reverses this. Example: " A=B=C " becomes "L" &amp; "A" &amp; FS
    ''' &amp; "B=C". If there is no "=", or "=" is the first character, the packet stays empty and
    ''' the function still returns 0.
    ''' </summary>
    Public Function BuildConfigSysPacket(ByRef strPacket As String, ByVal strData As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lPosition As Integer
        ' Reset buffer
        strPacket = ""
        ' Break out the data fields
        strData = Trim(strData)
        lPosition = InStr(strData, "=")
        If lPosition > 1 Then
            strPacket = "L" & Mid$(strData, 1, lPosition - 1) & Chr(FS) & Mid$(strData, lPosition + 1)
        End If
        Exit Function

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildConfigSysPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function

    ''' <summary>
    ''' The folder name is preceded by one character whose code is its length; for example, a
    ''' 5-character folder gives "D" &amp; Chr(5) &amp; folder. A Nothing folder raises an error on
    ''' .Length, which goes to the handler and returns 1.
    ''' </summary>
    Public Function BuildSetDirectoryPacket(ByRef strPacket As String, ByVal strFolder As String) As Integer
        On Error GoTo VB_ErrorHandler
        strPacket = "D" & Chr(strFolder.Length) & strFolder
        Exit Function

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildSetDirectoryPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function

    ''' <summary>
    ''' Sends only the close type character; Exit Function returns 0.
    ''' </summary>
    Public Function BuildCloseFilePacket(ByRef strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        ' Reset buffer
        strPacket = PT_CLOSEFILE
        Exit Function

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildCloseFilePacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function
    ''' <summary>
    ''' Builds a 7-character header before the data: "W", then a 2-byte size and a 4-byte offset,
    ''' each written most significant byte first. Example: 300 characters at offset &amp;H12345 give
    ''' the size bytes 1 and 44 and the offset bytes 0, 1, &amp;H23 and &amp;H45.
    ''' </summary>
    Public Function BuildWriteDataToFilePacket(ByRef strPacket As String, ByVal strData As String, ByVal lOffset As Integer) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lDataSize As Integer
        Dim btSize(1) As Byte
        Dim btOffset(3) As Byte
        ' Build the data size bytes
        lDataSize = Len(strData)
        ' The size is masked to 16 bits, so the header can describe at most 65535 characters.
        btSize(0) = (lDataSize And 65280) \ &H100
        btSize(1) = lDataSize And 255
        ' Build the offset bytes
        btOffset(0) = (lOffset And &HFF000000) \ &H1000000
        btOffset(1) = (lOffset And &HFF0000) \ &H10000
        btOffset(2) = (lOffset And &HFF00&) \ &H100
        btOffset(3) = lOffset And &HFF&
        ' Build the packet

        strPacket = PT_WRITEDATA & Chr(btSize(0)) & Chr(btSize(1)) & Chr(btOffset(0)) & Chr(btOffset(1)) & Chr(btOffset(2)) & Chr(btOffset(3)) & strData
        Exit Function

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildCloseFilePacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        MsgBox(Err.Description)
        Return 1

    End Function

    ''' <summary>
    ''' Produces the same 7-byte header as the string overload, then appends the bytes of strData
    ''' into writePacketBytes. strPacket is not written.
    ''' </summary>
    Public Function BuildWriteDataToFilePacket(ByRef strPacket As String, ByVal strData As String, ByVal lOffset As Integer, ByRef writePacketBytes As Byte()) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lDataSize As Integer
        ' Build the data size bytes
        lDataSize = Len(strData)
        ' The upper bound 6 gives the seven header slots at indexes 0 to 6.
        ReDim writePacketBytes(6)
        writePacketBytes(0) = TextUtils.GetAsciiCode(PT_WRITEDATA)
        writePacketBytes(1) = (lDataSize And 65280) \ &H100
        writePacketBytes(2) = lDataSize And 255
        ' Build the offset bytes
        writePacketBytes(3) = (lOffset And &HFF000000) \ &H1000000
        writePacketBytes(4) = (lOffset And &HFF0000) \ &H10000
        writePacketBytes(5) = (lOffset And &HFF00&) \ &H100
        writePacketBytes(6) = lOffset And &HFF&

        writePacketBytes = ByteArrayUtils.Concatenate(writePacketBytes, TextUtils.GetByteArray(strData), Nothing)
        Return 0

VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BuildCloseFilePacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1
    End Function

    ''' <summary>
    ''' Sends sixteen fields, several of them fixed literals. The packet argument must already hold
    ''' a string, such as "", because Nothing is rejected with a critical log entry and a return
    ''' value of 1.
    ''' </summary>
    Public Function BuildUploadFilesRequestPacket(ByVal profile As ZontalkProfile, ByRef packet As String) As Integer

        Dim nRes As Integer = 1

        If profile Is Nothing Or packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.CriticalError, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else

            Dim csvFields As New CSVRecord()
            Dim fields(15) As String

            fields(0) = "VFI"
            fields(1) = profile.PlatformName
            fields(2) = "XUPDL"
            fields(3) = "P"
            fields(4) = profile.ApplicationName
            fields(5) = profile.TerminalId
            fields(6) = ""
            fields(7) = CStr(profile.BlockSize)
            fields(8) = CStr(profile.MemorySize)
            fields(9) = profile.PTID
            fields(10) = profile.ReleaseTitle
            fields(11) = ""
            fields(12) = "999-999-999"
            fields(13) = "0"
            fields(14) = "IP"
            fields(15) = "0"

            packet = ""
            csvFields.BuildPacket(fields, 16, packet)
            nRes = 0

        End If

        Return nRes

    End Function

    ''' <summary>
    ''' First builds the enquiry payload, then a 9-field header whose second field is the payload's
    ''' length in characters, and returns the header followed by the payload. Example: a
    ''' 120-character payload gives a header field "120". Returns 1 after logging if an input is
    ''' Nothing or the payload cannot be built.
    ''' </summary>
    Public Function BuildTMSDownloadRequestPacket(ByVal profile As ZontalkProfile, ByRef packet As String, _
                                                  ByVal components As String() _
                                                  ) As Integer

        Dim nRes As Integer = 1
        Dim enquiryPayload As String = ""
        Dim downloadHeader As String = ""
        Dim csvRecord As New CSVRecord()
        ' The upper bound 9 gives ten slots, but only indexes 0 to 8 are filled and sent.
        Dim fields(9) As String

        If profile Is Nothing Or packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.CriticalError, "Null value(s) passed", 0, New ErrorInfo(), -1)
        ElseIf BuildTMSEnquiryRequestPayload(profile, enquiryPayload, components) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.CriticalError, "Error building TMS eqnuiry payload", 0, New ErrorInfo(), -1)
        Else

            fields(0) = "8.0"
            fields(1) = CStr(enquiryPayload.Length)
            fields(2) = "="
            fields(3) = "Q"
            fields(4) = "0"
            fields(5) = "0"
            fields(6) = ""
            fields(7) = ""
            fields(8) = ""

            csvRecord.BuildPacket(fields, 9, downloadHeader)
            packet = TextUtils.Concatenate(downloadHeader, enquiryPayload, "", "", "", "", "", "", "", "", "", "", "", "", "")

            nRes = 0

        End If

        Return nRes

    End Function

    ''' <summary>
    ''' Field 3 is "B" when no component list is given and "U" when one is, and field 8 joins the
    ''' component names with "$". The profile must not be Nothing; BuildTMSDownloadRequestPacket
    ''' checks this before calling. Always returns 0.
    ''' </summary>
    Private Function BuildTMSEnquiryRequestPayload(ByVal profile As ZontalkProfile, ByRef packet As String, _
                                                  ByVal components As String() _
                                                  ) As Integer

        Dim csvFields As New CSVRecord()
        Dim fields(18) As String

        fields(0) = profile.TerminalId
        fields(1) = profile.PTID
        fields(2) = profile.ApplicationName
        If components Is Nothing Then
            fields(3) = "B"
        Else
            fields(3) = "U"
        End If

        fields(4) = "Z"
        fields(5) = profile.CountryCode
        fields(6) = "1102"
        fields(7) = profile.PlatformName
        fields(8) = TextUtils.BuildListOfFieldValues(components, "$")
        fields(9) = profile.SerialNumber
        fields(10) = profile.ReleaseTitle
        fields(11) = profile.ConfigTitle
        fields(12) = "3"
        fields(13) = ""
        fields(14) = ""
        fields(15) = profile.CurrencyCode
        fields(16) = profile.LocaleId
        fields(17) = CStr(CInt(profile.ZontalkPlatformType))
        packet = ""
        csvFields.BuildPacket(fields, 18, packet)


        Return 0

    End Function

    ''' <summary>
    ''' Returns 0 after storing the components, 2 when field 2 is "E" (field 8 is logged as info),
    ''' and 1 for a Nothing packet or an empty download list. There is no error handler, and fields
    ''' 2, 8 and 9 are indexed directly, so the response needs at least ten fields.
    ''' </summary>
    Public Function BreakOutTMSEnquiryResponsePacket(ByVal packet As String) As Integer
        Dim nResult As Integer = 1

        If packet Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.CriticalError, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            Dim csvFields As New CSVRecord()
            Dim dlResponse As String() = New String() {}
            Dim nFieldCount As Integer = 0
            Dim strDownloads As String() = New String() {}
            Dim componentSeparator As String = "$"
            Dim strComponentDetails As String() = New String() {}
            Dim versionSeparator As String = "~"

            csvFields.BreakOutFields(dlResponse, nFieldCount, packet)

            If (dlResponse(2) = "E") Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, dlResponse(8), 0, Nothing, -1)
                nResult = 2
            Else
                ' Field 9 lists entries separated by "$", each written as name~version. Example:
                ' "APP~1.2$LIB" gives APP with version 1.2 and LIB with no version.
                strDownloads = TextUtils.BreakoutListOfFieldValues(dlResponse(9), componentSeparator)
                If (strDownloads.Length = 0) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.CriticalError, "No downloads in response ", 0, New ErrorInfo(), -1)
                Else
                    ' The array is replaced and the count reset, so results from an earlier
                    ' response are discarded.
                    _components = New Components(strDownloads.Length - 1) {}
                    _componentCount = 0
                    For i As Integer = 0 To strDownloads.Length - 1
                        strComponentDetails = TextUtils.BreakoutListOfFieldValues(strDownloads(i), versionSeparator)
                        If strComponentDetails.Length > 0 Then
                            _components(i).componentName = strComponentDetails(0)
                            If strComponentDetails.Length > 1 Then _components(i).version = strComponentDetails(1)
                            _componentCount += 1
                        End If
                    Next
                    nResult = 0
                End If

            End If

        End If
        Return nResult
    End Function

    ''' <summary>
    ''' Expects "T" followed by yyyyMMddHHmmss, at least 15 characters. The six date and time fields
    ''' are zeroed first, so a rejected packet leaves them at 0.
    ''' </summary>
    Private Function BreakOutTimePacket(ByVal strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lErrPosition As Integer = 1

        m_iYear = 0
        m_iMonth = 0
        m_iDay = 0
        m_iHour = 0
        m_iMinute = 0
        m_iSecond = 0
        If Len(strPacket) < 15 Then
            m_strErrorMessage = "Invalid zontalk pakcet length"
            m_lErrorCode = ERRNO_ZONPKT_INVALIDPACKETLEN
            Return 1
        End If

        ' Break out the date
        m_iYear = ZenvitoString.Str2Int(Mid(strPacket, 2, 4))
        m_iMonth = ZenvitoString.Str2Int(Mid(strPacket, 6, 2))
        m_iDay = ZenvitoString.Str2Int(Mid(strPacket, 8, 2))
        ' Break out the time

        m_iHour = ZenvitoString.Str2Int(Mid(strPacket, 10, 2))
        m_iMinute = ZenvitoString.Str2Int(Mid(strPacket, 12, 2))
        m_iSecond = ZenvitoString.Str2Int(Mid(strPacket, 14, 2))
        Return 0
VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BreakOutTimePacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function

    ''' <summary>
    ''' Parses the layout written by BuildWriteDataToFilePacket: size in characters 2 and 3, offset
    ''' in characters 4 to 7, data from character 8. The data length is not compared with the size
    ''' in the header.
    ''' </summary>
    Private Function BreakOutWriteDataPacket(ByVal strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lErrPosition As Integer = 1

        m_strData = ""
        m_lDataSize = 0
        m_lDataOffset = 0
        ' A header-only packet of exactly 7 characters is accepted and leaves m_strData empty.
        If Len(strPacket) < 7 Then
            m_strErrorMessage = "Invalid zontalk pakcet length"
            m_lErrorCode = ERRNO_ZONPKT_INVALIDPACKETLEN
            Return 1
        End If

        m_lDataSize = CommandLine.ByteStringToLong(Mid(strPacket, 2, 2))
        m_lDataOffset = CommandLine.ByteStringToLong(Mid(strPacket, 4, 4))

        ' Break out the data

        If Len(strPacket) > 7 Then
            m_strData = Mid(strPacket, 8)
        End If
        Return 0
VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BreakOutWriteDataPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function

    ''' <summary>
    ''' Reads the size and offset from the byte form that the byte overload of
    ''' BuildWriteDataToFilePacket produces, skipping the type byte at index 0. It does not touch
    ''' m_strData and has no error handler.
    ''' </summary>
    Public Sub SetDataSizeAndoffset(ByVal packet As Byte())
        m_lDataSize = CommandLine.ByteArrayToLong(ByteArrayUtils.Extract(packet, 1, 2))
        m_lDataOffset = CommandLine.ByteArrayToLong(ByteArrayUtils.Extract(packet, 3, 6))
    End Sub

    ''' <summary>
    ''' Stores everything after the type character. For config packets it turns every FS back into
    ''' "=", reversing BuildConfigSysPacket. A packet made of only the type character leaves
    ''' m_strData empty.
    ''' </summary>
    Private Function BreakOutSingleFieldPacket(ByVal lPacketType As ZONTALK_PACKETTYPE, ByVal strPacket As String) As Integer
        On Error GoTo VB_ErrorHandler
        Dim lErrPosition As Integer = 1
        ' Reset buffer
        m_strData = ""

        If Len(strPacket) > 1 Then
            m_strData = Mid(strPacket, 2)
            If lPacketType = ZONTALK_PACKETTYPE.ZONTALK_PT_CONFIGSYS Then
                m_strData = Replace(m_strData, Chr(FS), "=")
            End If
        End If

        Return 0
VB_ErrorHandler:
        m_strErrorMessage = "TZontalkPacket.BreakOutSingleFieldPacket() Failed - " & Err.Description
        m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
        Return 1

    End Function

    ' =====================================================================
    ' PROPERTY INTERFACE

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    '--------------------------------------------------------------------------------
    ReadOnly Property lFileType() As ZONTALK_FILETYPE
        Get
            lFileType = m_lFileType
        End Get
    End Property
    ReadOnly Property lFileChecksum() As Integer
        Get
            lFileChecksum = m_lFileChecksum
        End Get
    End Property
    ReadOnly Property lFileSize() As Integer
        Get
            lFileSize = m_lFileSize
        End Get
    End Property
    ReadOnly Property iYear() As Short
        Get
            iYear = m_iYear
        End Get
    End Property
    ReadOnly Property iMonth() As Short
        Get
            iMonth = m_iMonth
        End Get
    End Property
    ReadOnly Property iDay() As Short
        Get
            iDay = m_iDay
        End Get
    End Property
    ReadOnly Property iHour() As Short
        Get
            iHour = m_iHour
        End Get
    End Property
    ReadOnly Property iMinute() As Short
        Get
            iMinute = m_iMinute
        End Get
    End Property
    ReadOnly Property iSecond() As Short
        Get
            iSecond = m_iSecond
        End Get
    End Property
    ReadOnly Property strReserved() As String
        Get
            strReserved = m_strReserved
        End Get
    End Property
    ''' <summary>
    ''' This is the only writable property among the parsed fields, and the next open or append
    ''' packet that is parsed overwrites a value set here.
    ''' </summary>
    Property strFilename() As String
        Get
            strFilename = m_strFileName
        End Get
        Set(ByVal Value As String)
            m_strFileName = Value
        End Set
    End Property
    ReadOnly Property strData() As String
        Get
            strData = m_strData
        End Get
    End Property
    ReadOnly Property lDataSize() As Integer
        Get
            lDataSize = m_lDataSize
        End Get
    End Property
    ReadOnly Property lDataOffset() As Integer
        Get
            lDataOffset = m_lDataOffset
        End Get
    End Property

    ''' <summary>
    ''' Filled only by BreakOutTMSEnquiryResponsePacket. Until a response has been parsed it is
    ''' Nothing, so the indexed properties below raise an error.
    ''' </summary>
    Private _components As Components()
    Private _componentCount As Integer = 0
    ''' <summary>
    ''' Counts only the entries that gave at least one detail value.
    ''' </summary>
    Public ReadOnly Property NoOfComponents() As Integer
        Get
            Return _componentCount
        End Get
    End Property

    ''' <summary>
    ''' As the default property, obj(i) returns the name of component i, counting from 0.
    ''' </summary>
    Default Public ReadOnly Property ComponentName(ByVal index As Integer) As String
        Get
            Return _components(index).componentName
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for an entry that had no "~" part.
    ''' </summary>
    Public ReadOnly Property ComponentVersion(ByVal index As Integer) As String
        Get
            Return _components(index).version
        End Get
    End Property

    Public Structure Components
        Dim componentName As String
        Dim version As String
    End Structure
End Class
#End Region
