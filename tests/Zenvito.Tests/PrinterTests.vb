Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports Xunit
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Printer

Public Class PrinterTests

    Private Const Esc As String = ChrW(27)

    Private Shared Function ActionsOf(interpreter As ReceiptLineInterpreter, ByRef line As String) As List(Of LineAction)
        Dim actions As New List(Of LineAction)
        interpreter.ResetLastAction()
        interpreter.InterpretLine(line)
        Dim action As LineAction = interpreter.GetNextAction()
        While action IsNot Nothing
            actions.Add(action)
            action = interpreter.GetNextAction()
        End While
        Return actions
    End Function

    <Fact>
    Public Sub ReceiptLineInterpreterTurnsTagsIntoActionsAndStripsThem()
        Dim interpreter As New ReceiptLineInterpreter
        Dim line As String = "<C><B>Total</B></C>"
        Dim actions As List(Of LineAction) = ActionsOf(interpreter, line)
        Assert.Equal("Total", line)
        Assert.Equal(2, actions.Count)
        Assert.True(actions(0).Bold)
        Assert.True(actions(1).Centre)

        line = "<BC>1234</BC>"
        Assert.True(ActionsOf(interpreter, line).Single().Barcode1)
        Assert.Equal("1234", line)
        line = "<TearOff>"
        Assert.True(ActionsOf(interpreter, line).Single().CutPaper)
        line = "   "
        Assert.True(ActionsOf(interpreter, line).Single().BlankLine)
        line = "plain"
        Assert.Empty(ActionsOf(interpreter, line))
    End Sub

    ''' <summary>
    ''' Prints the lines and returns the bytes that reached the device. Open makes a serial Device, and Mono's
    ''' SerialPort cannot open a pty (it sets DTR/RTS), so the printer is given a Device on a loopback socket in its place.
    ''' </summary>
    Private Shared Function PrintOverLoopback(params As DirectPrinterParameters, lines As String()) As String
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim device As New Device(New SocketDeviceParameters With {.RemoteIpAddress = "127.0.0.1", .RemotePortNumber = CType(listener.LocalEndpoint, IPEndPoint).Port}, Nothing)
        device.Configure()
        Assert.Equal(0, device.Connect())
        Using peer As TcpClient = listener.AcceptTcpClient()
            Dim printer As New DirectPrinter(params, False)
            GetType(DirectPrinter).GetField("_device", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(printer, device)
            Assert.Equal(0, printer.Print(lines))
            printer.Close()
            listener.Stop()
            Return New StreamReader(peer.GetStream(), Encoding.GetEncoding(28591)).ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub DirectPrinterSendsEscPosForCentreBoldBarcodeAndCut()
        Dim params As New DirectPrinterParameters With {.BarcodeType = PrinterConstants.BarcodeType.CODE128, .NewLinesBeforePaperCut = 1}
        Dim sent As String = PrintOverLoopback(params, New String() {"<C>Receipt</C>", "<B>Total</B>", "<BC>12345</BC>", "Thank you<TearOff>"})
        Assert.StartsWith(Esc & "@", sent)
        Assert.Contains(Esc & "a1Receipt" & vbLf, sent)
        Assert.Contains(Esc & "E" & ChrW(1) & "Total" & vbLf, sent)
        ' CODE128: GS k 73, the length, code set A for the letters (none), C for the digit pairs 12 34 and B for the last 5.
        Assert.Contains(ChrW(29) & "kI" & ChrW(9) & "{A{C" & ChrW(12) & ChrW(34) & "{B5", sent)
        Dim cut As String = params.PaperCutSequence
        Assert.Contains(cut, sent)
        Assert.Contains(vbLf & "Thank you", sent)
        ' The cut line is printed before the cut only: after it only the resets follow (init, normal text, line spacing; then font and spacing defaults).
        Dim reset As String = Esc & "@" & Esc & "!" & ChrW(1) & Esc & "3" & vbLf
        Assert.Equal(reset & vbLf & reset & Esc & "!" & ChrW(0) & Esc & "2", sent.Substring(sent.IndexOf(cut) + cut.Length))
    End Sub

    <Fact>
    Public Sub DirectPrinterPrintsAGlobalBlueBarcodeWithLettersAndTheRestOfTheReceipt()
        Dim sent As String = PrintOverLoopback(New DirectPrinterParameters With {.BarcodeType = PrinterConstants.BarcodeType.GlobalBlue}, New String() {"<BC>AB123</BC>", "Thank you"})
        ' The letters and the lone last digit go in code set B in their place, the digit pair 12 in code set C.
        Assert.Contains(ChrW(29) & "kI" & ChrW(18) & "{C{BA{C{BB{C" & ChrW(12) & "{B3{C", sent)
        Assert.Contains("Thank you" & vbLf, sent)
    End Sub

    <Fact>
    Public Sub OposPrinterDrivesTheOposControl()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        POS.Devices.OPOSPOSPrinter.OutputFolder = folder
        Dim params As New OposPrinterParameters With {.PrinterObject = New POS.Devices.OPOSPOSPrinter, .DeviceName = "Receipt", .NewLinesBeforePaperCut = 1}
        Dim printer As New OposPrinter(params)

        Assert.Equal(0, printer.Open())
        Assert.Equal(0, printer.Print(New String() {"<B>Total</B>", "<BC>1234</BC>", "Thank you<TearOff>"}))
        Assert.Equal(0, printer.Cutpaper())
        Assert.Equal(0, printer.Close())

        Dim text As String = File.ReadAllText(Path.Combine(folder, "Receipt.txt"))
        Assert.Contains(Esc & "|bCTotal", text)
        Assert.Contains("[BARCODE 106 0x0] 1234", text)
        Assert.EndsWith("[CUT 100%]" & vbLf, text)
        ' The cut line is printed once, before the first cut.
        Assert.Contains("Thank you", text)
        Assert.DoesNotContain("Thank you", text.Substring(text.IndexOf("[CUT")))
    End Sub

    <Fact>
    Public Sub PrintersReportAPrintThatFailed()
        Dim printer As New OposPrinter(New OposPrinterParameters With {.PrinterObject = New POS.Devices.OPOSPOSPrinter, .DeviceName = "Receipt"})
        ' Never opened: the control refuses to print (OPOS_E_CLOSED).
        Assert.Equal(101, printer.Print("Total"))
        Assert.Equal(1, New WindowsPrinter(New WindowsPrinterParameters With {.PrinterName = "NoSuchPrinter", .FontName = "Arial", .FontSize = 10}).Print("Total"))
    End Sub

End Class
