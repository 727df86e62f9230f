' Rewrites and runs the tmscall.vbs script found in a given location. UpdateTmsScript reads the
' script line by line and replaces known Const assignments with values built from the caller's
' merchant, currency, acquirer, fuel and device settings. It then writes every line back to the
' same file. The private Get helpers turn those settings into the application codes used in the
' rewritten constants. DoTmsCall runs the script, so any rewrite must finish first if the run is
' to use the new values; apart from the file itself, no state is kept between calls.
Imports Zenvito.Library.Common

Public Class TmsCall

    ''' <summary>
    ''' The script name is appended to the caller's location both when running the script and when
    ''' rewriting it.
    ''' </summary>
    Const VBSCRIPT As String = "tmscall.vbs"
    ''' <summary>
    ''' Currency and acquirer codes are compared exactly and case-sensitively with the caller's
    ''' strings; a value that matches none of them falls to the default branches in the helpers
    ''' below.
    ''' </summary>
    Const CURR_EURO As String = "EUR"
    Const CURR_GBP As String = "GBP"
    Const ACQ_AIB As String = "AIB"
    Const ACQ_ELAVON As String = "Elavon"
    Const ACQ_BARCLAYS As String = "Barclays"
    Const ACQ_STREAMLINE As String = "Streamline"
    Const ACQ_LLOYDS As String = "Lloyds"
    Const ACQ_HSBC As String = "HSBC"

    Public Sub DoTmsCall(ByVal strScriptLocation As String, Optional ByVal strParameter As String = "")
        Try
            ' Any exception from building the path or starting the process is caught and
            ' discarded, so the caller gets no error.
            Zenvito.Library.Common.ProcessUtils.ShellProcess(TextUtils.Concatenate(FileSystem.ParsePath(strScriptLocation, FileSystem.OS.USING_REMOTE_OS), TmsCall.VBSCRIPT, "", "", "", "", "", "", "", "", "", "", "", "", ""), True, strParameter)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rewrites tmscall.vbs in place, line by line. A line is replaced only when it contains a
    ''' known "CONST name", matched case-insensitively. All other lines are kept as read. An error
    ''' raised here, such as a failed write when the rewritten file is closed, is passed on to the
    ''' caller; a script that does not open is only logged by FileSystem.
    ''' </summary>
    Public Sub UpdateTmsScript(ByVal strMerchantId As String, ByVal strClientID As String, ByVal strScriptLocation As String, ByVal strCurrency As String,
        ByVal strAcquirer As String, ByVal strFuelType As String, ByVal bSwipeOnTill As Boolean, ByVal strComPort As String, ByVal strChipAndPinDevice As String, ByVal p2pePed As Boolean, ByVal onlinePin As Boolean)
        Dim PromisysFile As FileSystem
        Dim TmsScriptFileHandle As Integer
        Dim strCommand As String
        Dim strOriginalCommand As String
        Dim strOfflineApplication As String
        Dim strFuelApplication As String
        Dim strZontalkApplication As String
        Dim astrFullConfigFile() As String = {}

        Dim intLoopIndex As Integer
        Dim intIndex As Integer
        Dim strZontalkLocation As String = ""

        Try
            PromisysFile = New FileSystem()

            strScriptLocation = FileSystem.ParsePath(strScriptLocation, FileSystem.OS.USING_REMOTE_OS)

            ' Get the Zontalk location
            strZontalkLocation = strScriptLocation.Replace(FileSystem.ParsePath("config\"), FileSystem.ParsePath("tms\bin\"))

            TmsScriptFileHandle = PromisysFile.OpenFile(FileSystem.ParsePath(strScriptLocation, FileSystem.OS.USING_REMOTE_OS) & tmsCall.VBSCRIPT, FileSystem.OpenFileMode.READ)
            ' A handle of zero or less means the open failed, so nothing is read or written and
            ' the method returns normally.
            If TmsScriptFileHandle > 0 Then

                strOfflineApplication = GetOfflineApplication(strCurrency)
                strFuelApplication = GetFuelApplication(strCurrency, strFuelType)

                ' The VeriFone SC5000 gets an empty application code, so a long enough
                ' APPLICATION_DOWNLOADVX810 line is written with an empty quoted value.
                If strChipAndPinDevice = "VeriFone SC5000" Then
                    strZontalkApplication = ""
                Else
                    strZontalkApplication = GetZontalkApplication(strChipAndPinDevice, strAcquirer, strCurrency, bSwipeOnTill, p2pePed, onlinePin)
                End If


                ' Counts the lines read so far and also gives the next free slot in the buffer.
                intLoopIndex = 0

                While Not PromisysFile.IsEndOfFile(TmsScriptFileHandle)

                    strCommand = ""
                    PromisysFile.ReadLineFromFile(TmsScriptFileHandle, strCommand)

                    ' Only the first matching branch applies. Each test looks for the text
                    ' anywhere in the upper-cased line, so a commented-out line containing the
                    ' name is replaced too. A line that matches nothing is kept as read.
                    If VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST ZONTALKEXE") > 0 Then
                        ' Convert.ToChar(34) and Chr(34) both give a double quote, so each path is
                        ' written as a quoted VBScript string.
                        strCommand = "Const ZONTALKEXE=" & Convert.ToChar(34) & strZontalkLocation & "zontalkclient.exe" & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST ZONTALCOPYEXE") > 0 Then
                        strCommand = "Const ZONTALCOPYEXE=" & Convert.ToChar(34) & strZontalkLocation & "zenvito.utilities.zontalkcopyfiles.exe" & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST ZONTALKENGAGEEXE") > 0 Then
                        strCommand = "Const ZONTALKENGAGEEXE=" & Convert.ToChar(34) & strZontalkLocation & "zenvito.utilities.zontalkutility.exe" & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST CONFIGFILEDIR") > 0 Then
                        strCommand = "Const CONFIGFILEDIR=" & Convert.ToChar(34) & strScriptLocation & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST COPYFILE_FROMDIR") > 0 Then
                        strCommand = "Const COPYFILE_FROMDIR=" & Convert.ToChar(34) & strScriptLocation & "work\" & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST COPYFILE_TODIR") > 0 Then
                        strCommand = "Const COPYFILE_TODIR=" & Convert.ToChar(34) & strScriptLocation & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST COPYFILE_LOGFILE") > 0 Then
                        ' String.Replace is case-sensitive and replaces every "config" in the
                        ' path, not only the last folder.
                        strCommand = "Const COPYFILE_LOGFILE=" & Convert.ToChar(34) & strScriptLocation.Replace("config", "logfiles") & "zoncopyfile.log" & Convert.ToChar(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST PRMERCHANTID") > 0 Then
                        strCommand = "Const PRMERCHANTID=" & Chr(34) & strMerchantId & Chr(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST PRCLIENTID") > 0 Then
                        strCommand = "Const PRCLIENTID=" & Chr(34) & strClientID & Chr(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST APPLICATION_DOWNLOADVX810") > 0 Then
                        ' The line is trimmed before the length test, so it is stored trimmed even
                        ' when it is not replaced.
                        strCommand = VB6Wrapper.Trim(strCommand)
                        intIndex = VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST APPLICATION_DOWNLOADVX810")
                        ' The name is 31 characters long, so at least four characters must follow
                        ' it; with the name at position 1, the line needs 35 or more characters. A
                        ' shorter line is kept unchanged.
                        If (intIndex > 0) AndAlso VB6Wrapper.Len(strCommand) >= intIndex + VB6Wrapper.Len("CONST APPLICATION_DOWNLOADVX810") + 3 Then
                            strCommand = "CONST APPLICATION_DOWNLOADVX810=" & Chr(34) & strZontalkApplication & Chr(34)
                        End If

                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST APPLICATION_FUELFILES") > 0 Then
                        strCommand = "Const APPLICATION_FUELFILES=" & Chr(34) & strFuelApplication & Chr(34)
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST APPLICATION_OFFLINEFILE") > 0 Then
                        strCommand = VB6Wrapper.Trim(strCommand)
                        intIndex = VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST APPLICATION_OFFLINEFILE")
                        If (intIndex > 0) AndAlso VB6Wrapper.Len(strCommand) >= intIndex + VB6Wrapper.Len("CONST APPLICATION_OFFLINEFILE") + 3 Then
                            ' Keeps the first three characters of the old quoted value and appends
                            ' the new suffix; for example, Const
                            ' APPLICATION_OFFLINEFILE="ABCUUGEXML" with EUR becomes "ABCUIGEXML",
                            ' because the value starts at the name's position plus 29 plus 2.
                            strCommand = "Const APPLICATION_OFFLINEFILE=" & Chr(34) & VB6Wrapper.Mid(strCommand, intIndex + VB6Wrapper.Len("CONST APPLICATION_OFFLINEFILE") + 2, 3) & strOfflineApplication & Chr(34)
                        End If
                    ElseIf VB6Wrapper.Instr(VB6Wrapper.UCase(strCommand), "CONST COMPORT") > 0 Then
                        ' Ports shorter than four characters leave the line as read; otherwise the
                        ' value starting at the fourth character is written unquoted, so "COM3"
                        ' gives Const COMPORT=3.
                        If VB6Wrapper.Len(strComPort) >= 4 Then
                            strCommand = "Const COMPORT=" & VB6Wrapper.Mid(strComPort, 4, -1)
                        End If
                    End If


                    ' The buffer grows by one element for each line so the whole file is held
                    ' before the rewrite.
                    ReDim Preserve astrFullConfigFile(intLoopIndex)
                    astrFullConfigFile(intLoopIndex) = strCommand

                    intLoopIndex = intLoopIndex + 1

                End While

                ' Close and open in write mode
                PromisysFile.CloseFile(TmsScriptFileHandle)

                ' The same path is reopened for writing, and this handle is not checked before the
                ' lines are written.
                TmsScriptFileHandle = PromisysFile.OpenFile(FileSystem.ParsePath(strScriptLocation, FileSystem.OS.USING_REMOTE_OS) & tmsCall.VBSCRIPT, FileSystem.OpenFileMode.WRITE)

                ' Writes the buffered lines back in the order they were read.
                For intIndex = 0 To intLoopIndex - 1
                    PromisysFile.WriteLineToFile(TmsScriptFileHandle, astrFullConfigFile(intIndex))
                Next

                PromisysFile.CloseFile(TmsScriptFileHandle)

            End If
        Catch ex As Exception
            ' Rethrows the original exception with its stack trace.
            Throw
        End Try

    End Sub

    Private Function GetOfflineApplication(ByVal strCurrency As String) As String
        Dim strOfflineApplication As String

        ' Only EUR selects UIGEXML; GBP, an empty string and any other value select UUGEXML.
        If (strCurrency = CURR_EURO) Then
            strOfflineApplication = "UIGEXML"
        Else
            strOfflineApplication = "UUGEXML"
        End If

        Return strOfflineApplication
    End Function

    Private Function GetZontalkApplication(ByVal strChipAndPinDevice As String, ByVal strAcquirer As String, ByVal strCurrency As String,
        ByVal bSwipeOnTill As Boolean, ByVal p2pePed As Boolean, ByVal onlinePin As Boolean) As String

        Dim strZontalkApplication As String = ""

        ' Builds a currency letter, an acquirer letter and a swipe letter, then adds a device
        ' prefix; for example, VeriFone VX810, GBP, Barclays and swipe on till give "GENPUBT".
        If (strCurrency = CURR_EURO) Then
            strZontalkApplication &= "I"
        ElseIf (strCurrency = CURR_GBP) Then
            strZontalkApplication &= "U"
        Else
            strZontalkApplication &= "D"
        End If

        ' An acquirer not listed adds no letter, so the code becomes one character shorter.
        Select Case strAcquirer
            Case ACQ_AIB
                strZontalkApplication &= "A"
            Case ACQ_ELAVON
                strZontalkApplication &= "E"
            Case ACQ_BARCLAYS
                strZontalkApplication &= "B"
            Case ACQ_STREAMLINE
                strZontalkApplication &= "S"
            Case ACQ_LLOYDS
                strZontalkApplication &= "L"
            Case ACQ_HSBC
                strZontalkApplication &= "H"
        End Select

        If (bSwipeOnTill) Then
            strZontalkApplication &= "T"
        Else
            strZontalkApplication &= "P"
        End If

        ' Device names are tested before the P2PE flags, so the VX810 and Engage prefixes ignore
        ' p2pePed and onlinePin; for example, another device with EUR, HSBC, no till swipe, P2PE
        ' and online PIN gives "C41SREDOPIHP".
        If strChipAndPinDevice = "VeriFone VX810" Then
            strZontalkApplication = "GENP" & strZontalkApplication
        ElseIf strChipAndPinDevice = "Engage" Then
            strZontalkApplication = "C51" & strZontalkApplication
        ElseIf p2pePed Then
            If onlinePin Then
                strZontalkApplication = "C41SREDOP" & strZontalkApplication
            Else
                strZontalkApplication = "C41SRED" & strZontalkApplication
            End If
        Else
            strZontalkApplication = "C41" & strZontalkApplication
        End If

        Return strZontalkApplication
    End Function

    Private Function GetFuelApplication(ByVal strCurrency As String, ByVal strFuelType As String) As String
        Dim strFuelApplication As String

        strFuelApplication = ""

        ' Both an empty fuel type and Nothing compare equal to "" in VB, so either gives an empty
        ' result; otherwise the fuel type is followed by IFE for EUR or UFE for any other
        ' currency, for example "X" with GBP gives "XUFE".
        If Not (strFuelType = "") Then
            If (strCurrency = CURR_EURO) Then
                strFuelApplication = strFuelType & "IFE"
            Else
                strFuelApplication = strFuelType & "UFE"
            End If
        End If

        Return strFuelApplication
    End Function
End Class
