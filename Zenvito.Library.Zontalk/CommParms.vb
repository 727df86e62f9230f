' Holds the fixed choices for serial and modem settings (ports, parity, data bits, stop bits, baud
' rates, dial types and flow control), fills list controls with them, and converts between stored
' numeric IDs and display strings. The FillBoxWith methods take any late-bound object with an
' items collection that has Clear and add, so the text a user picks can be passed back to the Get
' and IsValid methods. Most methods use On Error GoTo to a trailing label, so a runtime error
' yields a fallback value instead of being raised; IsValidDataBits rethrows instead, and
' FillBoxWithDatabits and GetParityStr have no handler.
Imports Zenvito.Library.Common
Public Class CommParms
    ''' <summary>
    ''' Joined with a number to form names such as "COM3"; GetCommPortStr and GetCommPortID read
    ''' that number back from the fourth character onward.
    ''' </summary>
    Const COMMS_PORTNO = "COM"
    Public Const COMMS_PARITY_EVEN = "EVEN"
    Public Const COMMS_PARITY_ODD = "ODD"
    Public Const COMMS_PARITY_NONE = "NONE"
    Public Const COMMS_PARITY_SPACE = "SPACE"
    Public Const COMMS_PARITY_MARK = "MARK"
    Const COMMS_DATABIT_5 As Short = 5
    Const COMMS_DATABIT_6 As Short = 6
    Const COMMS_DATABIT_7 As Short = 7
    Const COMMS_DATABIT_8 As Short = 8
    Const COMMS_STOPBIT_1 As Short = 1
    ''' <summary>
    ''' Double because 1.5 stop bits is not a whole number; 1.5 is exact in binary, so the equality
    ''' test in IsValidStopbit matches it.
    ''' </summary>
    Const COMMS_STOPBIT_15 As Double = 1.5
    Const COMMS_STOPBIT_2 As Short = 2
    Const COMMS_BAUD_110 As Short = 110
    Const COMMS_BAUD_300 As Short = 300
    Const COMMS_BAUD_1200 As Short = 1200
    Const COMMS_BAUD_2400 As Short = 2400
    Const COMMS_BAUD_4800 As Short = 4800
    Const COMMS_BAUD_9600 As Short = 9600
    Const COMMS_BAUD_19200 As Short = 19200
    Const COMMS_BAUD_38400 As Int32 = 38400
    Const COMMS_BAUD_57600 As Int32 = 57600
    Const COMMS_BAUD_115200 As Int32 = 115200
    Const COMMS_DIALTYPE_TONE = "TONE"
    Const COMMS_DIALTYPE_PULSE = "PULSE"
    Const COMMS_DIALTYPE_ISDN = "ISDN"
    ''' <summary>
    ''' These IDs follow the same 0, 1, 2 order in which FillBoxWithDialTypes adds the names, so a
    ''' box index equals the dial type ID.
    ''' </summary>
    Const COMMS_DIALTYPEID_TONE As Short = 0
    Const COMMS_DIALTYPEID_PULSE As Short = 1
    Const COMMS_DIALTYPEID_ISDN As Short = 2
    Const COMMS_FLOWCONTROL_XONXOFF = "Xon/Xoff"
    Const COMMS_FLOWCONTROL_HARDWARE = "Hardware"
    Const COMMS_FLOWCONTROL_NONE = "None"
    ''' <summary>
    ''' These IDs do not follow the box order: FillBoxWithFlowControlTypes lists Xon/Xoff, Hardware,
    ''' None at indexes 0, 1, 2, but their IDs are 1, 2, 0, so convert through GetFlowControlID
    ''' instead of using the index.
    ''' </summary>
    Const COMMS_FLOWCONTROLID_NONE As Short = 0
    Const COMMS_FLOWCONTROLID_XONXOFF As Short = 1
    Const COMMS_FLOWCONTROLID_HARDWARE As Short = 2
    Function IsValidDataBits(ByVal iDatabits As Short) As Boolean
        Try
            Select Case iDatabits
                Case COMMS_DATABIT_5, COMMS_DATABIT_6, COMMS_DATABIT_7, COMMS_DATABIT_8
                    Return True
                Case Else
                    Return False
            End Select
        Catch ex As System.Exception
            IsValidDataBits = False
            Throw ex
        End Try
    End Function

    Function IsValidStopbit(ByVal dStopbit As Double) As Boolean
        On Error GoTo L0
        Select Case dStopbit
            Case COMMS_STOPBIT_1, COMMS_STOPBIT_15, COMMS_STOPBIT_2
                Return True
            Case Else
                Return False
        End Select
' Reached only through the error handler, because every Select branch above returns first.
L0:
        Return False
    End Function

    Function IsValidBaudRate(ByVal lBaudRate As Integer) As Boolean
        On Error GoTo L0
        ' Matching branches set the result and fall through to End Function; a rate such as 14400
        ' matches no Case and returns the default False.
        Select Case lBaudRate
            Case COMMS_BAUD_110, COMMS_BAUD_300, COMMS_BAUD_1200
                IsValidBaudRate = True
            Case COMMS_BAUD_2400, COMMS_BAUD_4800, COMMS_BAUD_9600
                IsValidBaudRate = True
            Case COMMS_BAUD_19200, COMMS_BAUD_38400
                IsValidBaudRate = True
            Case COMMS_BAUD_57600, COMMS_BAUD_115200
                Return True
        End Select
L0:
    End Function

    Sub FillBoxWithPorts(ByRef oBox As Object, Optional ByVal bExcludeLPT As Boolean = False)
        On Error GoTo L0
        Dim n As Integer

        ' Clearing first keeps repeated calls from duplicating entries; with bExcludeLPT False the
        ' box ends with 258 items, LPT1, LPT2, then COM1 through COM256, and an error partway
        ' through leaves it partly filled.
        oBox.items.Clear()
        If Not bExcludeLPT Then oBox.items.add("LPT1")
        If Not bExcludeLPT Then oBox.items.add("LPT2")

        For n = 1 To 256
            oBox.items.add(COMMS_PORTNO & n)
        Next n
L0:
    End Sub

    Sub FillBoxWithParity(ByRef oBox As Object)
        On Error GoTo L0
        oBox.items.Clear()
        ' The order EVEN, ODD, NONE, SPACE, MARK matches the numbers 0 to 4 that GetParityStr
        ' accepts, so a selected index can be passed to it as text.
        oBox.items.add(COMMS_PARITY_EVEN)
        oBox.items.add(COMMS_PARITY_ODD)
        oBox.items.add(COMMS_PARITY_NONE)
        oBox.items.add(COMMS_PARITY_SPACE)
        oBox.items.add(COMMS_PARITY_MARK)
L0:
    End Sub

    Sub FillBoxWithDatabits(ByRef oBox As Object)
        ' With no error handler, a failure from oBox reaches the caller.
        oBox.items.Clear()
        oBox.items.add(COMMS_DATABIT_5)
        oBox.items.add(COMMS_DATABIT_6)
        oBox.items.add(COMMS_DATABIT_7)
        oBox.items.add(COMMS_DATABIT_8)
    End Sub

    Sub FillBoxWithBaudRates(ByRef oBox As Object)
        On Error GoTo L0
        oBox.items.Clear()
        oBox.items.add(COMMS_BAUD_110)
        oBox.items.add(COMMS_BAUD_300)
        oBox.items.add(COMMS_BAUD_1200)
        oBox.items.add(COMMS_BAUD_2400)
        oBox.items.add(COMMS_BAUD_4800)
        oBox.items.add(COMMS_BAUD_9600)
        oBox.items.add(COMMS_BAUD_19200)
        oBox.items.add(COMMS_BAUD_38400)
        oBox.items.add(COMMS_BAUD_57600)
        oBox.items.add(COMMS_BAUD_115200)
L0:
    End Sub

    Sub FillBoxWithStopBits(ByRef oBox As Object)
        On Error GoTo L0
        oBox.items.Clear()
        oBox.items.add(COMMS_STOPBIT_1)
        oBox.items.add(COMMS_STOPBIT_15)
        oBox.items.add(COMMS_STOPBIT_2)
L0:
    End Sub

    Sub FillBoxWithDialTypes(ByRef oBox As Object)
        On Error GoTo L0
        oBox.items.Clear()
        oBox.items.add(COMMS_DIALTYPE_TONE)
        oBox.items.add(COMMS_DIALTYPE_PULSE)
        oBox.items.add(COMMS_DIALTYPE_ISDN)
L0:
    End Sub

    Sub FillBoxWithFlowControlTypes(ByRef oBox As Object)
        On Error GoTo L0
        oBox.items.Clear()
        oBox.items.add(COMMS_FLOWCONTROL_XONXOFF)
        oBox.items.add(COMMS_FLOWCONTROL_HARDWARE)
        oBox.items.add(COMMS_FLOWCONTROL_NONE)
L0:
    End Sub

    Function GetCommPortStr(ByVal strPort As String) As String
        On Error GoTo L0
        If Len(strPort) < 4 Then Return ""
        ' And binds tighter than Or, so this accepts LPT1, LPT2, or a number from the fourth
        ' character in 1 to 256; for example "COM12" gives "12", is in range and comes back
        ' unchanged, while "COM0" returns "".
        If strPort = "LPT1" Or strPort = "LPT2" Or ZenvitoString.Str2Lng(Mid(strPort, 4)) > 0 And ZenvitoString.Str2Lng(Mid(strPort, 4)) <= 256 Then
            Return strPort
        Else
            Return ""
        End If
L0:
        Return ""
    End Function

    Function GetCommPortID(ByVal strPort As String) As Short
        On Error GoTo L0
        ' Strings of three characters or fewer, including empty, fall back to port 1; otherwise
        ' "COM7" returns Str2Int applied to "7".
        If Len(strPort) <= 3 Then Return 1
        Return ZenvitoString.Str2Int(Mid(strPort, 4))
L0:
        Return 1
    End Function

    Function GetParityStr(ByVal strParity As String) As String
        Dim nParity As Integer = 0
        ' Non-numeric text skips the Select and returns ""; an integer outside 0 to 4 returns the
        ' text of SerialParity.None rather than one of this class's parity constants.
        If Integer.TryParse(strParity, nParity) Then
            Select Case nParity
                Case 0
                    Return COMMS_PARITY_EVEN
                Case 1
                    Return COMMS_PARITY_ODD
                Case 4
                    Return COMMS_PARITY_MARK
                Case 3
                    Return COMMS_PARITY_SPACE
                Case 2
                    Return COMMS_PARITY_NONE
                Case Else
                    Return CStr(Communications.SerialDeviceParameters.SerialParity.None)
            End Select
        End If

        Return ""
    End Function

    Function GetDialTypeStr(ByVal iDialType As Short) As String
        On Error GoTo L0
        ' Unlike GetDialTypeID, an unknown ID gives "" instead of a default name.
        Select Case iDialType
            Case COMMS_DIALTYPEID_TONE
                Return COMMS_DIALTYPE_TONE
            Case COMMS_DIALTYPEID_PULSE
                Return COMMS_DIALTYPE_PULSE
            Case COMMS_DIALTYPEID_ISDN
                Return COMMS_DIALTYPE_ISDN
            Case Else
                Return ""
        End Select
L0:
        Return ""
    End Function

    Function GetDialTypeID(ByVal strDialType As String) As Short
        On Error GoTo L0
        Select Case strDialType
            Case COMMS_DIALTYPE_TONE
                Return COMMS_DIALTYPEID_TONE
            Case COMMS_DIALTYPE_PULSE
                Return COMMS_DIALTYPEID_PULSE
            Case COMMS_DIALTYPE_ISDN
                Return COMMS_DIALTYPEID_ISDN
            Case Else
                ' Unknown or empty names become the tone ID 0, the same value a real TONE setting
                ' gives.
                Return COMMS_DIALTYPEID_TONE
        End Select
L0:
        Return COMMS_DIALTYPEID_TONE
    End Function

    Function GetFlowControlID(ByVal strFlowControl As String) As Short
        On Error GoTo L0
        Select Case strFlowControl
            Case COMMS_FLOWCONTROL_XONXOFF
                Return COMMS_FLOWCONTROLID_XONXOFF
            Case COMMS_FLOWCONTROL_HARDWARE
                Return COMMS_FLOWCONTROLID_HARDWARE
            ' "None" and any unrecognised text both map to ID 0.
            Case Else
                Return COMMS_FLOWCONTROLID_NONE
        End Select
L0:
        Return COMMS_FLOWCONTROLID_NONE
    End Function

    Function GetFlowControlStr(ByVal iFlowControlID As Short) As String
        On Error GoTo L0
        Select Case iFlowControlID
            Case COMMS_FLOWCONTROLID_XONXOFF
                Return COMMS_FLOWCONTROL_XONXOFF
            Case COMMS_FLOWCONTROLID_HARDWARE
                Return COMMS_FLOWCONTROL_HARDWARE
            Case COMMS_FLOWCONTROLID_NONE
                Return COMMS_FLOWCONTROL_NONE
            ' Any ID outside 0 to 2 shows as "None", which GetFlowControlID turns back into 0.
            Case Else
                Return COMMS_FLOWCONTROL_NONE
        End Select
L0:
        Return COMMS_FLOWCONTROL_NONE
    End Function

    Function IsValidFlowControlID(ByVal iFlowControlID As Short) As Boolean
        On Error GoTo L0
        ' Accepts exactly the IDs that GetFlowControlStr maps by name, 0 through 2.
        Select Case iFlowControlID
            Case COMMS_FLOWCONTROLID_XONXOFF
                Return True
            Case COMMS_FLOWCONTROLID_HARDWARE
                Return True
            Case COMMS_FLOWCONTROLID_NONE
                Return True
            Case Else
                Return False
        End Select
L0:
        Return False
    End Function
End Class
