' Drives a receipt printer over a serial device by sending raw command strings. Open builds and
' connects the device from the parameters, and it must run before printing, because Print with no
' device sends nothing and returns 1. The array form of Print turns each receipt line into
' commands through ReceiptLineInterpreter. It collects text in a buffer and sends that buffer
' through the string form whenever a barcode, image, paper cut, justified line or the size limit
' needs it. The barcode and image helpers send their own commands straight through Print, and
' Close disconnects the device.
Imports Zenvito.Library.Common.TextUtils
Imports System
Imports System.Threading


Public Class DirectPrinter
    Implements IPrinter

    Private _errorInfo As Common.ErrorInfo
    Private _parameters As DirectPrinterParameters
    ''' <summary>
    ''' Stays Nothing until Open creates it; Print and Close check for Nothing, so before Open they
    ''' do nothing.
    ''' </summary>
    Private _device As Communications.Device
    ''' <summary>
    ''' When True, Print, Open and Close suspend application logging around each device call and
    ''' resume it afterwards.
    ''' </summary>
    Private _disableLogging As Boolean = False
    ''' <summary>
    ''' Command strings spliced into the send buffer. The receipt path sends initializePrinter,
    ''' normalText and lineSpacing at the start and after every line, and it ends with
    ''' resetPrinterFont and defaultLineSpacing.
    ''' </summary>
    Const initializePrinter As String = Chr(27) + Chr(64)
    Const centreTextCommand As String = Chr(27) + Chr(97) + Chr(49)
    Const tallPrintOn As String = Chr(27) + Chr(33) + Chr(16)
    Const inverseMode As String = Chr(29) + Chr(66) + Chr(1)
    Const boldOn As String = Chr(27) + Chr(69) + Chr(1)
    Const intencityOn As String = Chr(27) + Chr(33) + Chr(56)
    Const normalText As String = Chr(27) + Chr(33) + Chr(1)
    Const resetPrinterFont As String = Chr(27) + Chr(33) + Chr(0)
    Const lineSpacing As String = Chr(27) & Chr(51) + Chr(10)
    Const defaultLineSpacing As String = Chr(27) + Chr(50)


    ''' <summary>
    ''' A Nothing parameters object is logged and leaves _parameters unset, so Cutpaper then returns
    ''' 1 without sending anything.
    ''' </summary>
    Public Sub New(ByRef parameters As DirectPrinterParameters,
                   ByVal disableLogging As Boolean)
        If parameters Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", Common.ApplicationLog.ApplicationId.COMMON_LOGGING, _errorInfo, -1)
            Exit Sub
        End If

        _parameters = parameters
        _disableLogging = disableLogging

    End Sub

    ''' <summary>
    ''' Returns the device's Send result, or 1 when Open has not yet created a device.
    ''' </summary>
    Public Function Print(ByVal dataToPrint As String) As Integer Implements IPrinter.Print
        Dim response As Integer = 1

        ' Logging is suppressed only for the send itself and switched back on right after it.
        If _disableLogging Then
            Common.ApplicationLog.DisableLogging()

        End If

        If _device IsNot Nothing Then
            response = _device.Send(GetUtf8ByteArray(dataToPrint))
        End If

        If _disableLogging Then
            Common.ApplicationLog.EnableLogging()

        End If

        Return response
    End Function

    ''' <summary>
    ''' The result stays 1 unless the final buffer send runs, in which case it is that send's
    ''' result; earlier flushes and any caught exception leave it unchanged.
    ''' </summary>
    Public Function Print(ByVal dataToPrint As String()) As Integer Implements IPrinter.Print
        Dim intResponse As Integer = 1
        Dim strDataToSend As String = ""
        Dim receiptLine As String = ""
        Dim endOfFile As Boolean = False
        ' One interpreter serves every line: InterpretLine loads a line, and ResetLastAction
        ' clears it before the next line.
        Dim ReceiptLineInterpreter As New ReceiptLineInterpreter
        Dim isRightJustification As Boolean = False
        Dim isCentred As Boolean = False
        Dim isInverse As Boolean = False
        Dim leftData As String = ""
        Dim rightData As String = ""

        Try

            'Init printer
            strDataToSend = initializePrinter
            ' Each setup command goes out as its own send before any receipt text.
            Print(strDataToSend)

            strDataToSend = normalText
            Print(strDataToSend)

            strDataToSend = lineSpacing
            Print(strDataToSend)


            'Loop through printing the receipt
            For linecount = 0 To dataToPrint.Length - 1

                receiptLine = dataToPrint(linecount)

                ReceiptLineInterpreter.InterpretLine(receiptLine)
                Dim LineAction As LineAction

                ' Actions are read until GetNextAction returns Nothing, so one line can apply
                ' several formats before its text is added; endOfFile is cleared again at the end
                ' of each line.
                While endOfFile = False
                    'Process line by line
                    LineAction = ReceiptLineInterpreter.GetNextAction
                    If LineAction IsNot Nothing Then
                        ' Formatting actions only append their command to the buffer, while the
                        ' barcode, image and cut cases send the pending buffer first so output
                        ' keeps receipt order.
                        If LineAction.Centre Then
                            strDataToSend &= centreTextCommand
                        ElseIf LineAction.Inverse Then
                            strDataToSend &= inverseMode
                            ' Remembered so that the line text is later centred to 56 columns and
                            ' followed by three feeds instead of one.
                            isInverse = True
                        ElseIf LineAction.Bold Then
                            strDataToSend &= boldOn

                        ElseIf LineAction.Tall Then
                            strDataToSend &= tallPrintOn
                        ElseIf LineAction.Intencity Then
                            strDataToSend &= intencityOn
                            'CASE: PRINT 1D BARCODE CONTAINER
                        ElseIf LineAction.Barcode1 Then
                            'PRINT PREVIOUS Data
                            Me.Print(strDataToSend)
                            strDataToSend = ""

                            strDataToSend = Chr(10)

                            'LINE FEED
                            Me.Print(strDataToSend)
                            strDataToSend = Chr(10)

                            'LINE FEED
                            Me.Print(strDataToSend)
                            strDataToSend = ""
                            'init the printer
                            strDataToSend &= initializePrinter
                            strDataToSend &= normalText
                            strDataToSend &= centreTextCommand
                            'GET BARCODE STRING
                            strDataToSend = Me.GetBarCodeString(_parameters.BarcodeType, receiptLine)
                            ' The barcode helper sends its own commands, so the buffer starts
                            ' again as a single line feed.
                            strDataToSend = ""
                            strDataToSend &= Chr(10)
                            'LINE FEED
                        ElseIf LineAction.Barcode2 Then
                            'PRINT PREVIOUS Data
                            Me.Print(strDataToSend)

                            strDataToSend = ""
                            'INIT PRINTER
                            strDataToSend &= initializePrinter & normalText & lineSpacing

                            'GET BARCODE STRING
                            strDataToSend = Me.GetBarCodeString(_parameters.BarcodeType, receiptLine)
                            ' Unlike the first barcode action, no extra feeds are sent before this
                            ' barcode.
                            strDataToSend = ""
                            strDataToSend &= Chr(10)
                            'LINE FEED

                            'CASE: IMAGE
                        ElseIf LineAction.Image Then
                            'PRINT PREVIOUS Data
                            Me.Print(strDataToSend)
                            strDataToSend = ""
                            'PRINT IMAGE
                            Me.PrintImage(_parameters.ImageKeyCode1, _parameters.ImageKeyCode2)
                            strDataToSend = ""

                            'CASE: CUT PAPER
                        ElseIf LineAction.CutPaper Then

                            strDataToSend &= Chr(10)
                            ' The cut line's own text is printed together with the pending buffer
                            ' before the feeds and the cut.
                            strDataToSend &= receiptLine
                            Me.Print(strDataToSend)
                            receiptLine = ""

                            'Increase delay before paper cut
                            Thread.Sleep(1000)

                            strDataToSend = ""
                            ' Each feed goes out as its own send. The count is
                            ' NewLinesBeforePaperCut*2+2, or 3 when that setting is zero; for
                            ' example, a setting of 3 gives 8 feeds.
                            For count As Integer = 1 To IIf(_parameters.NewLinesBeforePaperCut = 0, 1, _parameters.NewLinesBeforePaperCut * 2) + 2
                                strDataToSend &= Chr(10)
                                'LINE FEED
                                Me.Print(strDataToSend)
                                strDataToSend = ""
                            Next

                            ' Cutpaper sends the parameters' pre-cut newlines and then the cut
                            ' sequence; the init commands appended afterwards start the buffer for
                            ' the rest of the receipt.
                            Me.Cutpaper()
                            Me.Print(strDataToSend)
                            strDataToSend = ""
                            strDataToSend &= initializePrinter & normalText & lineSpacing

                        ElseIf LineAction.BlankLine Then
                            ' A blank-line action puts two feeds ahead of the line's own text.
                            strDataToSend &= Chr(10) & Chr(10)

                        ElseIf LineAction.ExtendField Then
                            ' Pads the line to 56 columns by repeating its last character; for
                            ' example, the 9-character "Total ---" gains 47 dashes.
                            receiptLine = receiptLine.PadRight(56, CChar(Right(receiptLine, 1)))

                        End If

                    Else
                        endOfFile = True


                    End If
                    'Extract any justification metadata
                    If receiptLine.Contains("<RJUSTIFY") Then
                        ' A line carrying the right-justify tag sends the buffer first and is then
                        ' rebuilt as left and right text spread across 56 columns.
                        If Me.CheckifLeftRightJustification(receiptLine, leftData, rightData) = 0 Then
                            'PRINT PREVIOUS Data
                            Me.Print(strDataToSend)
                            strDataToSend = ""
                            receiptLine = LeftRightJustifyData(leftData, rightData, 56)

                        End If

                    End If
                End While
                'Just before attaching the next line check that it will not overflow the permiited characters for sending to the printer
                If Len(strDataToSend & receiptLine & Chr(10)) >= 1023 Then
                    'Print current data
                    Me.Print(strDataToSend)
                    ' This runs when adding the line and its feed would reach 1023 characters: the
                    ' buffer is sent, then the printer is re-initialised. For example, 1000
                    ' buffered characters plus a 30-character line give 1031, which triggers it.
                    strDataToSend = initializePrinter
                    Me.Print(strDataToSend)

                    strDataToSend = normalText
                    Me.Print(strDataToSend)

                    strDataToSend = lineSpacing
                    Me.Print(strDataToSend)

                    strDataToSend = ""

                End If
                ' isRightJustification and isCentred are never set to True in this method, so the
                ' line text is added here. An inverse line is centred to 56 columns, given three
                ' feeds, and its flag is cleared.
                If isRightJustification = False AndAlso isCentred = False Then
                    If isInverse = True Then
                        strDataToSend = strDataToSend & CentreText(receiptLine, 56) & Chr(10) & Chr(10) & Chr(10)
                        isInverse = False
                    Else
                        strDataToSend = strDataToSend & receiptLine & Chr(10)

                    End If

                Else
                    strDataToSend &= Chr(10)

                End If
                'Reinitialize end of receipt line marker and interpreter

                endOfFile = False
                ' Clearing the interpreter and appending the init commands keeps one line's
                ' formatting from carrying into the next.
                ReceiptLineInterpreter.ResetLastAction()
                strDataToSend &= initializePrinter & normalText & lineSpacing

            Next


            ' Sends whatever remains, and the result of this send becomes the method's return
            ' value.
            If strDataToSend.Trim <> "" Then
                intResponse = Me.Print(strDataToSend)

            End If

            strDataToSend = resetPrinterFont
            Me.Print(strDataToSend)

            'Reset line spacing
            strDataToSend = defaultLineSpacing
            Me.Print(strDataToSend)

        Catch ex As Exception
            ' Any exception is logged, and the method still returns intResponse.
            Common.ApplicationLog.LogException(ex, Common.ApplicationLog.ApplicationId.COMMON_LOGGING, _errorInfo, -1)

        End Try

        Return intResponse

    End Function

    ''' <summary>
    ''' Returns 0 and fills leftData and rightData when the line holds &lt;RJUSTIFY&gt;; otherwise
    ''' it returns 1 and leaves both as they were. For "Total&lt;RJUSTIFY&gt;9.99&lt;/RJUSTIFY&gt;",
    ''' the tag starts at position 6, leftData is "Total", and rightData is "9.99" once both tags
    ''' are removed.
    ''' </summary>
    Private Function CheckifLeftRightJustification(ByVal receiptLine As String,
                                                   ByRef leftData As String,
                                                   ByRef rightData As String) As Integer
        Dim response As Integer = 1
        Dim rIndex As Integer = 0

        If receiptLine.Trim <> "" AndAlso receiptLine.ToUpper.Contains("<RJUSTIFY>") Then
            rIndex = InStr(receiptLine, "<RJUSTIFY>", CompareMethod.Binary)
            leftData = Mid(receiptLine, 1, rIndex - 1)
            rightData = Mid(receiptLine, rIndex, receiptLine.Length)
            rightData = rightData.Replace("<RJUSTIFY>", "")
            rightData = rightData.Replace("</RJUSTIFY>", "")
            response = 0

        End If
        Return response

    End Function

    ''' <summary>
    ''' Returns 0 whether or not a device was open.
    ''' </summary>
    Public Function Close() As Integer Implements IPrinter.Close
        If _disableLogging Then
            Common.ApplicationLog.DisableLogging()

        End If

        If _device IsNot Nothing Then
            _device.Disconnect()

        End If

        If _disableLogging Then
            Common.ApplicationLog.EnableLogging()

        End If

        Return 0

    End Function


    ''' <summary>
    ''' Returns 1 with no output when parameters are missing. Otherwise it sends the pre-cut
    ''' newlines, then the cut sequence if one is set, and returns 0.
    ''' </summary>
    Public Function Cutpaper() As Integer Implements IPrinter.Cutpaper

        Dim response As Integer = 1

        If _parameters IsNot Nothing Then

            Me.PrintNewLinesBeforePaperCut()

            If _parameters.PaperCutSequence.Length > 0 Then
                Me.Print(_parameters.PaperCutSequence)

            End If
            response = 0

        End If

        Return response

    End Function

    ''' <summary>
    ''' A new device replaces any earlier one and is configured and connected; 0 is returned only
    ''' when Connect returns 0.
    ''' </summary>
    Public Function Open() As Integer Implements IPrinter.Open

        Dim response As Integer = 1

        _device = New Communications.Device(_parameters.SerialDeviceParameters, Nothing)

        If _disableLogging Then
            Common.ApplicationLog.DisableLogging()

        End If

        _device.Configure()

        If _device.Connect <> 0 Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed connecting to serial device", Common.ApplicationLog.ApplicationId.COMMON_LOGGING, _errorInfo, -1)

        Else
            response = 0

        End If

        If _disableLogging Then
            Common.ApplicationLog.EnableLogging()

        End If

        Return response

    End Function
    Public Function PrintNewLinesBeforePaperCut() As Integer Implements IPrinter.PrintNewLinesBeforePaperCut
        ' Sends the newline text the parameters supply for use ahead of a cut, and always returns
        ' 0.
        Me.Print(_parameters.GetNewlinesBeforePaperCut)

        Return 0

    End Function

    Public Function GetNewLineString() As String Implements IPrinter.GetNewLineString
        Return _parameters.GetNewlineString

    End Function

    Public Function PrintNewLine() As Integer Implements IPrinter.PrintNewLine
        ' Sends one newline string from the parameters and returns 0 regardless of the send
        ' result.
        Me.Print(_parameters.GetNewlineString)

        Return 0

    End Function

    Public ReadOnly Property ErrorInformation As Common.ErrorInfo Implements IPrinter.ErrorInformation
        Get
            ' Callers get an ErrorInfo object even when none was recorded; otherwise they get the
            ' stored one's GetCopy result.
            If _errorInfo Is Nothing Then
                Return New Common.ErrorInfo
            Else
                Return _errorInfo.GetCopy

            End If
        End Get

    End Property

    ''' <summary>
    ''' Non-digits are gathered, in order, into a code set A part that is sent first, and the digits
    ''' are paired across them into code set C. So "AB1234" sends "{A", "AB", "{C", Chr(12),
    ''' Chr(34), and "1A2" pairs 1 and 2 as "12". The method always returns "True".
    ''' </summary>
    Private Function PrintCode128BarCode(ByVal formNumber As String) As String
        Dim strData As String = ""
        Dim barCodeStringAscii As String = ""
        Dim originalbarCode As String = ""
        strData = centreTextCommand
        Me.Print(strData)
        strData = Chr(29) & Chr(119) & Chr(2) 'module
        Me.Print(strData)
        strData = Chr(29) & Chr(104) & Chr(50) 'height
        Me.Print(strData)
        Dim dataNumberSize As String = ""
        Dim dataNumberSizeStr As String = (formNumber.Length + 2).ToString 

        For iCount As Integer = 0 To dataNumberSizeStr.Length - 1
            dataNumberSize &= dataNumberSizeStr(iCount)
        Next
        strData = Chr(29) & Chr(107) & Chr(73)
        Dim validData As String = ""
        Dim lineList As New List(Of String)
        Dim data() As Char = formNumber
        For Each c In data
            If Char.IsNumber(c) Then
                If validData = "" Then
                    validData &= c
                Else
                    validData &= c

                    System.Text.RegularExpressions.Regex.IsMatch(validData, "/^\{[A-C][\\x00-\\x7F]+$/")
                    lineList.Add(validData)
                    validData = ""

                End If
            Else
                originalbarCode &= c
            End If
        Next

        If validData <> "" Then
            lineList.Add(validData)
            validData = ""
        End If

        For Each line In lineList
            ' Each two-digit group becomes the character of that value, e.g. "12" becomes
            ' Chr(12). An odd trailing digit goes in code set B, so "123" gives Chr(12), "{B3".
            barCodeStringAscii &= If(line.Length = 2, Chr(line), "{B" & line)
        Next
        ' The 4 counts the "{A" and "{C" switches on top of the two data parts.
        strData &= Chr(4 + originalbarCode.Length + barCodeStringAscii.Length) & "{" & "A"

        strData &= originalbarCode & "{" & "C"
        strData &= barCodeStringAscii
        Me.Print(strData)
        Return "True"
    End Function
    ''' <summary>
    ''' CODE128 is delegated and returns "". Other types pack digit pairs into code set C, send any
    ''' other character in code set B in its place, and return "True". Six digits give 3 characters
    ''' and a length byte of 5.
    ''' </summary>
    Private Function GetBarCodeString(ByVal barcodeID As Zenvito.Library.Printer.PrinterConstants.BarcodeType, ByVal formNumber As String) As String
        Dim responseStr As String = ""
        Dim strData As String = ""

        Dim charArray() As Char = formNumber.ToCharArray(0, formNumber.Length)
        Dim barCodeStringAscii As String = ""

        Select Case barcodeID
            Case Zenvito.Library.Printer.PrinterConstants.BarcodeType.CODE128
                Me.PrintCode128BarCode(formNumber)
            Case Else
                strData = centreTextCommand
                Me.Print(strData)
                strData = Chr(29) & Chr(119) & Chr(2) 'module
                Me.Print(strData)
                strData = Chr(29) & Chr(104) & Chr(50) 'height
                Me.Print(strData)
                Dim dataNumberSize As String = ""
                Dim dataNumberSizeStr As String = (formNumber.Length + 2).ToString

                For iCount As Integer = 0 To dataNumberSizeStr.Length - 1
                    dataNumberSize &= dataNumberSizeStr(iCount)
                Next
                strData = Chr(29) & Chr(107) & Chr(73)
                Dim validData As String = ""
                Dim lineList As New List(Of String)
                Dim data() As Char = formNumber
                ' A non-digit first closes any pending single digit. So "12A3" splits into "12",
                ' "A" and "3", packs to 11 characters, and gets a length byte of 13.
                For Each c In data
                    If Char.IsNumber(c) Then
                        If validData = "" Then
                            validData &= c
                        Else
                            validData &= c

                            System.Text.RegularExpressions.Regex.IsMatch(validData, "/^\{[A-C][\\x00-\\x7F]+$/")
                            lineList.Add(validData)
                            validData = ""

                        End If
                    Else
                        If validData <> "" Then
                            lineList.Add(validData)
                            validData = ""
                        End If
                        lineList.Add(c.ToString)
                    End If
                Next

                If validData <> "" Then
                    lineList.Add(validData)
                    validData = ""
                End If

                For Each line In lineList
                    ' A digit pair is packed into code set C; a lone digit or any other character
                    ' is sent in code set B in its place, then code set C is taken up again.
                    barCodeStringAscii &= If(line.Length = 2, Chr(line), "{B" & line & "{C")
                Next

                ' The length counts "{C" plus the packed characters and code set changes.
                strData &= Chr(barCodeStringAscii.Length + 2) & "{" & "C"
                strData &= barCodeStringAscii
                Me.Print(strData)

                responseStr = "True"

        End Select
        Return responseStr
    End Function

    ''' <summary>
    ''' Sends one fixed command with the two key codes placed as single characters, and returns 0,
    ''' the default of response, whatever the send does.
    ''' </summary>
    Private Function PrintImage(ByVal keyCode1 As Integer, ByVal keyCode2 As Integer) As Integer
        Dim response As Integer
        Dim logoStr As String = ""

        logoStr = ""
        logoStr &= Chr(29)
        logoStr &= "("
        logoStr &= "L"
        logoStr &= Chr(6)
        logoStr &= Chr(0)
        logoStr &= Chr(48)
        logoStr &= Chr(69)
        logoStr &= Chr(keyCode1)
        logoStr &= Chr(keyCode2)
        logoStr &= Chr(2).ToString
        logoStr &= Chr(2).ToString

        Me.Print(logoStr)

        Return response

    End Function


End Class
