' Drives an OPOS receipt printer that is held as a late-bound object in OposPrinterParameters. It
' turns arrays of marked-up receipt lines into escape-coded text. Print(String()) feeds each line
' to ReceiptLineInterpreter and appends escape sequences for the actions it returns. Barcode,
' image, cut and right-justify lines are diverted into direct device calls, and a growing buffer
' is flushed through Print(String). Open must run before printing and Close afterwards. Most calls
' return 0 or the device's result on success, and 1 after logging an exception; the RmsPrinter
' flag picks between calls on the object itself and calls on its CO() child.
Imports Zenvito.Library.Common
Imports System.Drawing

Public Class OposPrinter
    Implements IPrinter


    Private _errorInfo As ErrorInfo
    Private _parameters As OposPrinterParameters

    ''' <summary>
    ''' These escape-prefixed markup strings travel inside the text buffer handed to PrintNormal,
    ''' not as separate device calls.
    ''' </summary>
    Private Const centreText As String = Chr(27) & "|cA"
    Private Const boldOn As String = Chr(27) & "|bC"
    Private Const normalText As String = Chr(27) & "|N"
    Private Const tallPrintOn As String = Chr(27) & "|3C"
    Private Const intencityOn As String = Chr(27) & "!8"


    ''' <summary>
    ''' A Nothing argument is only logged, so _parameters stays Nothing and later members that read
    ''' it fail.
    ''' </summary>
    Sub New(ByRef parameters As OposPrinterParameters)
        If parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        _parameters = parameters
    End Sub

    Public Function Print(dataToPrint As String) As Integer Implements IPrinter.Print
        ' Returns PrintNormal's result, or 1 when it throws and the exception is logged.
        Try
            ' Every buffer flush in this class lands here, because Me.Print(printData) passes a
            ' single String and resolves to this overload.
            Return _parameters.PrinterObject.PrintNormal(2, dataToPrint)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
            Return 1
        End Try

    End Function

    ''' <summary>
    ''' Builds one text buffer across all lines and sends it early only before a device call that
    ''' must keep output order, or when the buffer nears its size limit. Returns 1 if anything
    ''' throws; otherwise it returns the result of the final flush.
    ''' </summary>
    Public Function Print(dataToPrint() As String) As Integer Implements IPrinter.Print
        Dim returnValue As Integer = 1
        Dim printData As String = ""
        Dim printLine As String = ""
        Dim endOFtransmission As Boolean = False
        Dim action As LineAction
        Dim interpreter As ReceiptLineInterpreter
        interpreter = New ReceiptLineInterpreter
        ' When firstHeaderLine is set, the current line was consumed as a barcode, and the
        ' post-loop step emits only a newline for it. The footer and detail flags start False, so
        ' ordinary lines take the innermost formatting branch.
        Dim firstHeaderLine As Boolean = False
        Dim firstFooterLine As Boolean = False
        Dim firstDetailLine As Boolean = False
        ' Filled by CheckifLeftRightJustification with the text before and after the tag.
        Dim left As String = ""
        Dim right As String = ""

        Try

            printData = normalText 'Start this function off by ensuring that normal text is set
            Print(printData)
            For i As Integer = 0 To dataToPrint.Length - 1
                printLine = dataToPrint(i)

                'This step ensures the receipt line markup is interpreted. The instruction set for each line is stored in a queue. Interpretation is done horizontally at this point.
                interpreter.InterpretLine(printLine)

                'This loop reads through each instruction set for a receipt line and action each instruction by setting the lineAction memeber variables.
                Do Until endOFtransmission

                    'Get the next instruction from the queue of instruction set
                    action = interpreter.GetNextAction()

                    ' A Nothing action means this line's queue is exhausted and ends the inner
                    ' loop. Because of the ElseIf chain, only the first set flag of an action is
                    ' honoured, in the order shown.
                    If Not action Is Nothing Then
                        'Based in the action, insert the code ommand sequence for any markup within the string buffer
                        If action.Centre Then
                            printData = printData & centreText
                        ElseIf action.Bold Then
                            printData = printData & boldOn
                        ElseIf action.Tall = True Then
                            printData = printData & tallPrintOn
                        ElseIf action.Intencity = True Then
                            printData = printData & intencityOn
                        ElseIf action.Barcode1 = True Then
                            ' The pending text and two newline strings go out as three separate
                            ' writes before the barcode call.
                            Me.Print(printData)
                            printData = _parameters.GetNewlineString

                            Me.Print(printData)
                            printData = _parameters.GetNewlineString

                            Me.Print(printData)
                            printData = ""
                            printData = printData & normalText & centreText
                            ' The whole receipt line is the barcode data. The symbology argument
                            ' is 106 for GlobalBlue and 120 for every other type; height and width
                            ' come from the parameters.
                            If _parameters.BarcodeType = PrinterConstants.BarcodeType.GlobalBlue Then
                                _parameters.PrinterObject.PrintBarCode(2, printLine, 106, _parameters.BarcodeHeight, _parameters.BarcodeWidth, -2, -13)
                            Else
                                _parameters.PrinterObject.PrintBarCode(2, printLine, 120, _parameters.BarcodeHeight, _parameters.BarcodeWidth, -2, -13)

                            End If
                            printData = ""
                            printData = printData & _parameters.GetNewlineString
                            ' With this flag set, the line's text is not printed again as plain
                            ' text after the barcode.
                            firstHeaderLine = True
                        ElseIf action.Barcode2 = True Then
                            ' Same as Barcode1 except that no leading newline writes are made.
                            Me.Print(printData)
                            printData = ""
                            printData = printData & normalText & centreText

                            If _parameters.BarcodeType = PrinterConstants.BarcodeType.GlobalBlue Then
                                _parameters.PrinterObject.PrintBarCode(2, printLine, 106, _parameters.BarcodeHeight, _parameters.BarcodeWidth, -2, -13)
                            Else
                                _parameters.PrinterObject.PrintBarCode(2, printLine, 120, _parameters.BarcodeHeight, _parameters.BarcodeWidth, -2, -13)
                            End If

                            printData = ""
                            printData = printData & _parameters.GetNewlineString
                            firstHeaderLine = True
                        ElseIf action.Image Then
                            ' Pending text must reach the device before the image command so the
                            ' output keeps its order.
                            Me.Print(printData)
                            printData = ""
                            PrintImage(_parameters.ImageKeyCode1, _parameters.ImageKeyCode2)

                            printData = ""
                        ElseIf action.CutPaper Then
                            ' The line's text is sent with the cut. Clearing printLine stops the
                            ' post-loop step from printing it a second time.
                            printData = printData & _parameters.GetNewlineString
                            printData = printData & printLine
                            Me.Print(printData)
                            printLine = ""
                            ' Blocks the calling thread for one second between sending the text
                            ' and feeding paper.
                            System.Threading.Thread.Sleep(1000)
                            printData = ""
                            ' Cutpaper also sends the configured pre-cut newlines, so this feed
                            ' goes out twice before the cut.
                            PrintNewLinesBeforePaperCut()
                            Cutpaper()
                            printData = ""
                            'Insert a command to kill the text
                            printData = printData & normalText
                        ElseIf action.BlankLine Then
                            printData = printData & _parameters.GetNewlineString
                        ElseIf (action.ExtendField) Then
                            ' Pads to 56 characters with the line's own last character. Example:
                            ' "Total -" (7 characters) gains 49 more "-" characters.
                            printLine = printLine.PadRight(56, Strings.Right(printLine, 1))
                        End If
                    Else
                        endOFtransmission = True
                    End If


                    ' This check runs after every action. Once a tagged line is replaced, the tag
                    ' is gone, so the split happens at most once per line; pending text is flushed
                    ' before printLine is replaced.
                    If printLine.Contains("<RJUSTIFY") Then
                        If CheckifLeftRightJustification(printLine, left, right) = 0 Then
                            Me.Print(printData)
                            printData = ""
                            printLine = TextUtils.LeftRightJustifyData(left, right, 56)
                        End If
                    End If
                Loop

                ' Flushes when the buffer plus this line and a linefeed would reach 1023
                ' characters; for example, 1000 buffered + 30 line + 1 = 1031. Normal text is then
                ' sent on its own, and the buffer restarts empty.
                If (Len(printData & printLine & vbLf) >= 1023) Then
                    Me.Print(printData)
                    printData = normalText
                    Me.Print(printData)
                    printData = ""
                End If


                If Not firstHeaderLine Then
                    If Not firstFooterLine Then
                        If Not firstDetailLine Then
                            'If the data is found. Do some center text manipulation if need be

                            printData = printData & printLine & _parameters.GetNewlineString

                        Else
                            printData = printData & TextUtils.CentreText(printLine, 56) & vbLf & vbLf & vbLf
                            firstDetailLine = False
                        End If
                    Else
                        printData = printData & _parameters.GetNewlineString
                    End If
                Else

                    printData = printData & _parameters.GetNewlineString
                End If

                ' Resets per-line state: the inner-loop flag, the interpreter's last action, a
                ' trailing normal-text code so styles do not carry into the next line, and the
                ' barcode flag.
                endOFtransmission = False
                interpreter.ResetLastAction()

                printData = printData & normalText
                firstHeaderLine = False
            Next

            ' The buffer always holds at least normalText here, so without an exception the method
            ' returns the result of this last Print.
            If (printData.Trim <> "") Then
                returnValue = Print(printData)
            End If

        Catch ex As Exception
            ' An exception leaves returnValue at 1, but any text already flushed stays printed.
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try

        Return returnValue
    End Function
    ''' <summary>
    ''' RMS printers are released through Release; others release the claim and then close. Because
    ''' the calls are late-bound, a failing or missing member surfaces as an exception here, and the
    ''' method returns 1.
    ''' </summary>
    Public Function Close() As Integer Implements IPrinter.Close
        Dim returnValue As Integer = 1
        Try

            If _parameters.RmsPrinter Then
                _parameters.PrinterObject.Release()
            Else
                _parameters.PrinterObject.ReleaseDevice()
                _parameters.PrinterObject.close()
            End If


            returnValue = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Feeds the configured newlines first, then cuts with argument 100 on the CO() child for RMS
    ''' printers or on the object itself otherwise.
    ''' </summary>
    Public Function Cutpaper() As Integer Implements IPrinter.Cutpaper
        Dim returnValue As Integer = 1
        Try
            PrintNewLinesBeforePaperCut()
            If _parameters.RmsPrinter Then
                _parameters.PrinterObject.CO().CutPaper(100)
            Else

                _parameters.PrinterObject.CutPaper(100)
            End If

            returnValue = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try
        Return returnValue
    End Function
    ''' <summary>
    ''' Splits a line at its first &lt;RJUSTIFY&gt; tag and returns 0. It returns 1, leaving the
    ''' ByRef outputs untouched, when the line is blank or untagged. Example:
    ''' "Total&lt;RJUSTIFY&gt;9.99&lt;/RJUSTIFY&gt;" gives index 6, left "Total", and right "9.99"
    ''' once both tags are removed.
    ''' </summary>
    Private Function CheckifLeftRightJustification(ByVal receiptLine As String, ByRef leftData As String, ByRef rightData As String) As Integer
        Dim returnValue As Integer = 1
        Dim index As Integer = 0
        If Not receiptLine.Trim = "" Then

            If receiptLine.ToUpper.Contains("<RJUSTIFY>") Then
                index = InStr(receiptLine, "<RJUSTIFY>")

                leftData = Mid(receiptLine, 1, index - 1)
                rightData = Mid(receiptLine, index, receiptLine.Length)
                rightData = rightData.Replace("<RJUSTIFY>", "")
                rightData = rightData.Replace("</RJUSTIFY>", "")
                returnValue = 0
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Sends all pre-cut newlines in one write. The Print result is discarded and 0 is always
    ''' returned.
    ''' </summary>
    Function PrintNewLinesBeforePaperCut() As Integer Implements IPrinter.PrintNewLinesBeforePaperCut

        Me.Print(_parameters.GetNewlinesBeforePaperCut)
        Return 0
    End Function

    Function PrintNewLine() As Integer Implements IPrinter.PrintNewLine

        Me.Print(_parameters.GetNewlineString)
        Return 0
    End Function

    Public Function GetNewLineString() As String Implements IPrinter.GetNewLineString

        Return _parameters.GetNewlineString
    End Function

    ''' <summary>
    ''' Follows the OPOS order of open, claim, then enable. Claiming is skipped when ClaimDevice is
    ''' False or the device is already claimed. A failing OPOS open result code returns 1.
    ''' </summary>
    Public Function Open() As Integer Implements IPrinter.Open
        Dim returnValue As Integer = 1
        Dim ret As Integer
        Try
            ' The RMS path opens the CO() child using the object's own Name() and checks no
            ' result, so DeviceName is used only on the other path.
            If _parameters.RmsPrinter Then
                _parameters.PrinterObject.CO().Open(_parameters.PrinterObject.Name())
                If _parameters.ClaimDevice Then
                    If _parameters.PrinterObject.CO.Claimed = False Then
                        _parameters.PrinterObject.CO().ClaimDevice(_parameters.ClaimDeviceTimeout)
                    End If
                End If

                If _parameters.PrinterObject.CO.DeviceEnabled = False Then
                    _parameters.PrinterObject.CO.DeviceEnabled = True
                End If
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, TextUtils.Concatenate("DeviceName=", _parameters.DeviceName, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
                ' Only this path checks open's result. A nonzero code is logged, and the method
                ' returns 1 before claiming or enabling.
                ret = _parameters.PrinterObject.open(_parameters.DeviceName)
                If ret <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed opening the printer, ResultCode=" & ret, 0, _errorInfo, -1)
                    Return returnValue
                End If

                If _parameters.ClaimDevice Then
                    If _parameters.PrinterObject.claimed = False Then
                        _parameters.PrinterObject.ClaimDevice(_parameters.ClaimDeviceTimeout)
                    End If
                End If

                If _parameters.PrinterObject.DeviceEnabled = False Then
                    _parameters.PrinterObject.DeviceEnabled = True
                End If
            End If

            returnValue = 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)

        End Try

        Return returnValue
    End Function

    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IPrinter.ErrorInformation
        Get
            ' Callers get a fresh ErrorInfo when none is held, otherwise GetCopy's result for the
            ' stored one.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return _errorInfo.GetCopy()
            End If


        End Get
    End Property

    ''' <summary>
    ''' Builds a fixed byte sequence with the two configured key codes inserted as single characters
    ''' and sends it as text through Print. There is no Return statement, so the function yields 0.
    ''' </summary>
    Private Function PrintImage(ByVal keyCode1 As Integer, ByVal keyCode2 As Integer) As Integer

        Dim printData As String = ""
        printData = ""

        printData = printData & Chr(&H1D)
        printData = printData & Chr(&H28)
        printData = printData & Chr(&H4C)
        printData = printData & Chr(&H6)
        printData = printData & Chr(&H0)
        printData = printData & Chr(&H30)
        printData = printData & Chr(&H45)
        printData = printData & Chr(keyCode1)
        printData = printData & Chr(keyCode2)
        printData = printData & Chr(&H2)
        printData = printData & Chr(&H2)

        Me.Print(printData)
    End Function



End Class
