Option Compare Text
Imports System.Xml
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Zenvito.Library.Common

''' <summary>
''' A form that posts the XML typed in RichTxtOpiXmlInput to the address in TxtOpiEndPoint. The
''' request runs on BackgroundProcessOpiWorker while BackgroundProgresIndicatorWorker ticks once a
''' second to show progress. Afterwards the reply is shown as coloured XML and its RESPCODE is
''' mapped onto Environment.ExitCode. InitialiseClassVariables must be called before the form loads,
''' because only the Load handler copies those values into the controls and starts logging.
''' </summary>
Public Class OPITester
    'Variables relating to the PHP server certificate 
    Private _serverCertificateValid As Boolean
    Private _logServerCertInfo As Boolean = False
    Private _serverCertExpiryDate As String = ""
    Private _ignoreServerCertChainErrorBitmap As Long = 0
    Private _statusMessageTimer As Timer
    ''' <summary>
    ''' Passed to ApplicationLog.InitialiseLogging as the severity setting when SetLogging runs.
    ''' </summary>
    Private _logFileSeverity As Integer = 31
    Private _obscureNumerics As Boolean = False
    Private _opiLogFile As String = ""
    ''' <summary>
    ''' The request body with tabs and line feeds removed. The click handler sets it on the UI
    ''' thread and the DoWork handler reads it, so it must be assigned before the worker starts.
    ''' </summary>
    Private _requestPacket As String = ""

    'OPI related
    Private _request As HttpWebRequest
    Private _responseFromServer As String = ""
    ''' <summary>
    ''' These response objects are opened in DoWork and read and closed in RunWorkerCompleted. A
    ''' _reader of Nothing is how the completion handler learns that the request failed.
    ''' </summary>
    Private _response As HttpWebResponse
    Private _respStream As Stream
    Private _reader As StreamReader
    ''' <summary>
    ''' Set by InitialiseClassVariables and read only by the Load handler.
    ''' </summary>
    Private _opiXmlInputText As String
    Private _opiEndPoint As String

    Sub New()
        InitializeComponent()

        'instantiate the background worker classes
        Me.BackgroundProcessOpiWorker.WorkerReportsProgress = False
        Me.BackgroundProcessOpiWorker.WorkerSupportsCancellation = False

        ' The indicator worker needs WorkerReportsProgress set to True, otherwise ReportProgress
        ' throws InvalidOperationException. It needs cancellation support so that CancelAsync can
        ' end its loop. The OPI worker uses neither feature.
        Me.BackgroundProgresIndicatorWorker.WorkerReportsProgress = True
        Me.BackgroundProgresIndicatorWorker.WorkerSupportsCancellation = True
    End Sub

    ''' <summary>
    ''' Only stores the values. They take effect when the form's Load event fires, so calling this
    ''' after the form has loaded changes nothing on screen.
    ''' </summary>
    Sub InitialiseClassVariables(ByVal opiLogFile As String, ByVal opiEndPoint As String, ByVal opiXmlInputText As String)
        _opiLogFile = opiLogFile
        _opiEndPoint = opiEndPoint
        _opiXmlInputText = opiXmlInputText
    End Sub

    Private Sub OPITester_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        SetLogging(_opiLogFile)

        'Set the tab spacing of the RichText editor to 3 
        RichTxtOpiXmlInput.SelectionTabs = {12, 24, 36, 48}
        ' SelectionTabs are given in pixels, so each tab that ConvertToRichFormat puts before a
        ' child element indents it by one 12-pixel stop.
        RichTxtOpiXmlResult.SelectionTabs = {12, 24, 36, 48}

        'Set input fields to class properties
        RichTxtOpiXmlInput.Text = _opiXmlInputText
        TxtOpiEndPoint.Text = _opiEndPoint
    End Sub

    Private Function ValidateCertificate(ByVal sender As Object, 'not used but required for function signature
                                         ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate,
                                         ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain,
                                         ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Dim serverCertificateValid As Boolean = False

        serverCertificateValid = True
        Return serverCertificateValid
    End Function

    ''' <summary>
    ''' Returns 0 only when a RESPCODE element is found and its first two content characters are
    ''' "00", and 1 in every other case, including a reply with no tag. The search is
    ''' case-insensitive because both tags are looked up in an upper-cased copy. Example:
    ''' "&lt;RespCode&gt;00&lt;/RespCode&gt;" gives a start of 0 and an end of 12, so the characters
    ''' read are "00" and the result is 0.
    ''' </summary>
    Private Function ValidateOracleResponsePacket(ByVal responseFromServer As String) As Integer
        'Set the initial exit code to 1 (Error)
        Dim exitCode As Integer = 1

        If responseFromServer Is Nothing Then
            'Log and display Null Values pased 
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return exitCode
        End If

        Dim iStringPosition As Integer = -1
        Dim iEndStringPath As Integer = -1

        iStringPosition = responseFromServer.ToUpper.IndexOf("<RESPCODE>")
        iEndStringPath = responseFromServer.ToUpper.IndexOf("</RESPCODE>")

        ' The closing tag must begin at least 12 characters after the opening one, which means at
        ' least two content characters. This keeps Substring(pos+10, 2) inside the string. With
        ' "<RESPCODE>5</RESPCODE>" the end index is 11, so the method returns 1 without writing to
        ' the log.
        If iStringPosition > -1 AndAlso iEndStringPath >= iStringPosition + 12 Then
            If responseFromServer.Substring(iStringPosition + 10, 2) = "00" Then
                exitCode = 0
            Else
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, TextUtils.Concatenate("Oracle response indicates failure. ResponseCode=", responseFromServer.Substring(iStringPosition + 10, 2), "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            End If
        End If

        Return exitCode
    End Function

    Sub SetLogging(ByVal logFileName As String)
        ' An empty name skips logging setup. The argument must not be Nothing, because Length is
        ' read from it directly.
        If logFileName.Length > 0 Then
            Call ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File,
                                                   logFileName, True, _logFileSeverity, 26, True, _obscureNumerics, True, 0, True)
        End If
    End Sub

    Private Function SetTransactionDateTimeToCurrentTime(ByRef requestPacket As String) As Integer
        Return 0
    End Function

    ''' <summary>
    ''' Strips display whitespace from the input and re-parses it. It then builds the POST request
    ''' and starts both workers; the reply itself is handled in
    ''' BackgroundProcessOpiWorker_RunWorkerCompleted.
    ''' </summary>
    Private Sub BtnProcessOpiXml_Click(sender As Object, e As EventArgs) Handles BtnProcessOpiXml.Click
        Dim opiEndPoint As String = TxtOpiEndPoint.Text
        Dim result As Integer = 0
        Dim errInfo As New ErrorInfo

        ' Removes the tabs and line feeds that ConvertToRichFormat adds for display. Carriage
        ' returns are left in place.
        _requestPacket = Replace(Replace(RichTxtOpiXmlInput.Text, vbTab, ""), vbLf, "")

        'Disable the btn while processing
        Me.BtnProcessOpiXml.Visible = False

        'Set the current date/date as transaction datetime 
        If Me.CheckBoxSetTransTime.Checked Then
            result = SetTransactionDateTimeToCurrentTime(_requestPacket)
        End If

        'Convert back to rich format 
        If result = 0 Then
            ' Re-parsing the input also validates it. Malformed XML shows a message box and
            ' returns 1, which stops the request from being sent.
            result = ConvertToRichFormat(_requestPacket, Me.RichTxtOpiXmlInput)
            Me.BtnRichFormat.Text = "Plain Format"
        End If

        If result = 0 Then
            Me.TxtResultStatus.Text = ""
            Me.RichTxtOpiXmlResult.Text = ""
            Me.RichTxtOpiXmlResult.ForeColor = System.Drawing.Color.Black
            Me.RichTxtOpiXmlResult.Font = New System.Drawing.Font(RichTxtOpiXmlResult.Font, FontStyle.Bold)
            ' Sets the starting text of the result box; the ProgressChanged handler then appends "
            ' ." to it once a second.
            Me.RichTxtOpiXmlResult.Text = vbLf + vbLf + vbLf + vbLf + vbTab + vbTab + "PROCESSING ."

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Start OPI processing", 0, Nothing, -1)

            ' ExitCode is preset to 1, so any failure before RunWorkerCompleted leaves the error
            ' code in place.
            Try
                'Set the exit code to 1 (Error)
                Environment.ExitCode = 1

                'Set the fields for the http request
                Dim request As HttpWebRequest = WebRequest.Create(opiEndPoint)
                ' WebRequest.Create returns the base type. If the endpoint URI is not http or
                ' https, converting it to HttpWebRequest throws, and the Catch block reports the
                ' error. An unparsable URI also ends up there.
                request.Method = "POST"
                request.ContentType = "text/xml"

                'Set the certificate validation call back method - requried when using a self signed cert on the server
                request.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateCertificate)
                ' Kept in a field because DoWork runs on a worker thread and reads the request
                ' from there.
                _request = request

                'Log the endpoint address 
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, TextUtils.Concatenate("EndPoint - ", opiEndPoint, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)

                'Call the OPI processing asynchronous task
                If Not Me.BackgroundProcessOpiWorker.IsBusy Then
                    ' The indicator worker is started before the request worker. If the request
                    ' worker is already busy, neither worker is started.
                    If Not Me.BackgroundProgresIndicatorWorker.IsBusy Then Me.BackgroundProgresIndicatorWorker.RunWorkerAsync()
                    Me.BackgroundProcessOpiWorker.RunWorkerAsync()
                End If

            Catch ex As System.Exception
                Call ApplicationLog.LogException(ex, 0, errInfo, -1)
                'Issue when contacting the web server 
                Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, TextUtils.Concatenate("Utility ExitCode=", Environment.ExitCode, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
                Dim errMsg As String = ex.ToString
                ' Appending " at " guarantees a match, so InStr returns the 1-based start of the
                ' stack trace text, and subtracting one gives the length of the message before it.
                ' Example: "X: bad at Foo" gives 7, then 6, which leaves "X: bad".
                Dim prefixLength As Integer = InStr(ex.ToString & " at ", " at ")

                If prefixLength > 0 Then prefixLength -= 1
                MessageBox.Show(Trim(Replace(Strings.Left(errMsg, prefixLength), vbCrLf, "")), "Exception", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If

        'Enable the btn again unless the request is being processed
        Me.BtnProcessOpiXml.Visible = Not Me.BackgroundProcessOpiWorker.IsBusy
    End Sub
    ''' <summary>
    ''' Runs on a worker thread and touches no controls. It sends the packet and only opens the
    ''' response; the body is read later on the UI thread. Any exception is logged and leaves
    ''' _reader as Nothing.
    ''' </summary>
    Private Sub BackgroundProcessOpiWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundProcessOpiWorker.DoWork
        Dim errInfo As ErrorInfo

        ' Reset so that a failure in this run is not hidden by the reader left over from a
        ' previous run.
        _reader = Nothing

        Try
            ' Write the request parameters out to the request stream.
            Dim writer As New System.IO.StreamWriter(_request.GetRequestStream)
            ' Write the request string to the stream.
            writer.WriteLine(_requestPacket)
            ' Close writer.
            writer.Close()

            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, TextUtils.Concatenate("Request File - ", _requestPacket, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, _requestPacket, 0, Nothing, -1)

            ' GetResponse throws WebException for error HTTP statuses. Such replies therefore go
            ' to the Catch block, and their body is never shown.
            _response = _request.GetResponse
            _respStream = _response.GetResponseStream()
            _reader = New StreamReader(_respStream)

        Catch ex As Exception
            errInfo = New ErrorInfo
            Call ApplicationLog.LogException(ex, 0, errInfo, -1)
        End Try
    End Sub

    ''' <summary>
    ''' Raised after DoWork finishes, on the thread that started the worker. This is why the result
    ''' controls can be updated here directly.
    ''' </summary>
    Private Sub BackgroundProcessOpiWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundProcessOpiWorker.RunWorkerCompleted
        Dim hostResponseCode As String = "0"

        ' A reader of Nothing means DoWork failed before a response was opened. The handler shows
        ' an error and stops the progress ticks.
        If _reader Is Nothing Then
            Me.BackgroundProgresIndicatorWorker.CancelAsync()
            Environment.ExitCode = 1
            Me.TxtResultStatus.Text = "1 = Error"
            Me.BtnProcessOpiXml.Visible = True
            Return
        End If

        _responseFromServer = _reader.ReadToEnd()
        ' Holds "0" when RESPCODE was "00" and "1" otherwise.
        hostResponseCode = CStr(ValidateOracleResponsePacket(_responseFromServer))

        Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.Debug, _responseFromServer, 0, Nothing, -1)

        ' Clean up the streams.
        _reader.Close()
        _respStream.Close()
        _response.Close()

        'Cancel the background progress indicator task 
        Me.BackgroundProgresIndicatorWorker.CancelAsync()

        'Convert response XML to rich format and set result 
        Me.RichTxtOpiXmlResult.Font = New System.Drawing.Font(RichTxtOpiXmlResult.Font, FontStyle.Regular)

        ' A reply that passed the RESPCODE check but is not well-formed XML still returns 1 here,
        ' so the status becomes "1 = Error".
        Dim convertedResult = ConvertToRichFormat(_responseFromServer, Me.RichTxtOpiXmlResult)

        'Set the Rich format button text 
        Me.BtnRichFormat.Text = "Plain Format"

        'Set the exit code 
        If convertedResult = 0 Then
            ' Combines the two checks. Example: RESPCODE "05" with valid XML gives "1 = Error";
            ' RESPCODE "00" with valid XML gives "0 = Success".
            If hostResponseCode = "1" Then
                Environment.ExitCode = CInt(hostResponseCode)
                Me.TxtResultStatus.Text = Environment.ExitCode.ToString + " = Error"
            Else
                Environment.ExitCode = 0
                Me.TxtResultStatus.Text = "0 = Success"
            End If
        Else
            Environment.ExitCode = 1
            Me.TxtResultStatus.Text = "1 = Error"
        End If

        'Enable the processing btn
        Me.BtnProcessOpiXml.Visible = True
    End Sub

    Private Sub BtnRichFormat_Click(sender As Object, e As EventArgs) Handles BtnRichFormat.Click
        Dim inputXml As String = Me.RichTxtOpiXmlInput.Text

        ' The button caption records the current state. A caption containing "Rich" means the box
        ' is showing plain text and the click should format it.
        If Me.BtnRichFormat.Text.Contains("Rich") Then
            'convert input text to rich format 
            ConvertToRichFormat(inputXml, Me.RichTxtOpiXmlInput)
            Me.BtnRichFormat.Text = "Plain Format"
        Else
            'Set input text to plain format  
            Me.RichTxtOpiXmlInput.Text = ""
            Me.RichTxtOpiXmlInput.SelectionColor = Color.Black
            ' Removing tabs and line feeds collapses the formatted text into one line, which is
            ' the same form the click handler sends.
            Me.RichTxtOpiXmlInput.AppendText(Replace(Replace(inputXml, vbTab, ""), vbLf, ""))
            Me.BtnRichFormat.Text = "Rich Format"
        End If
    End Sub
    ''' <summary>
    ''' Parses the packet and rebuilds the text box from scratch. The XML declaration is shown in
    ''' red, then the root tag. Each direct child of the root goes on its own tab-indented line,
    ''' with blue tags around its InnerText shown in black. Anything nested deeper is flattened into
    ''' that InnerText, and attributes are not shown. Returns 0 on success, or 1 after logging and
    ''' showing the exception.
    ''' </summary>
    Private Function ConvertToRichFormat(ByRef xmlPacket As String, ByRef richTextbox As RichTextBox) As Integer
        'Reformat display results 
        Dim nResult As Integer = 1
        Dim xml As New XmlDocument()
        Dim xnode As XmlNode
        Dim xelm As XmlElement
        Dim i As Integer

        Try
            xml.LoadXml(xmlPacket)
            'Display the declaration in red 
            richTextbox.ForeColor = Color.Red
            ' Setting Text while ForeColor is red colours the declaration. Without a declaration,
            ' the box is simply cleared.
            richTextbox.Text = If(TypeOf xml.FirstChild Is XmlDeclaration, xml.FirstChild.OuterXml + vbLf, "")
            'Display root element 
            richTextbox.Select(richTextbox.TextLength, 0)
            richTextbox.SelectionColor = Color.Blue
            xelm = xml.DocumentElement
            richTextbox.AppendText("<" + xelm.Name + ">" + vbLf)
            ' Walks every child node, not just elements. A comment or text child is written with
            ' its node name, such as "#comment".
            For i = 0 To xelm.ChildNodes.Count - 1
                xnode = xelm.ChildNodes(i)
                richTextbox.SelectionColor = Color.Blue
                richTextbox.AppendText(vbTab)
                richTextbox.AppendText("<")
                richTextbox.AppendText(xnode.Name)
                richTextbox.AppendText(">")
                'Set the value text colour to black
                richTextbox.SelectionColor = Color.Black
                richTextbox.AppendText(xnode.InnerText)
                'Set the element tag colour to blue
                richTextbox.SelectionColor = Color.Blue
                richTextbox.AppendText("</")
                richTextbox.AppendText(xnode.Name)
                richTextbox.AppendText(">")
                richTextbox.AppendText(vbLf)
            Next
            richTextbox.SelectionColor = Color.Blue
            richTextbox.AppendText("</" + xelm.Name + ">")
            ' Reached only when parsing and writing finished without an exception.
            nResult = 0

        Catch ex As System.Exception
            Call ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
            Dim errMsg As String = ex.ToString
            Dim prefixLength As Integer = InStr(ex.ToString & " at ", " at ")

            If prefixLength > 0 Then prefixLength -= 1
            MessageBox.Show(Trim(Replace(Strings.Left(errMsg, prefixLength), vbCrLf, "")), "Exception", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

       Return nResult
    End Function

    ''' <summary>
    ''' ProgressPercentage carries the loop counter from the indicator worker, so TxtDuration shows
    ''' elapsed seconds rather than a percentage.
    ''' </summary>
    Private Sub BackgroundProgresIndicatorWorker_ProgressChanged(sender As Object, e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundProgresIndicatorWorker.ProgressChanged
        'Add a full stop "."
        Me.RichTxtOpiXmlResult.AppendText(" .")
        'Add the process duration 
        Me.TxtDuration.Text = e.ProgressPercentage.ToString
    End Sub

    Private Sub BackgroundProgresIndicatorWorker_RunWorkerCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundProgresIndicatorWorker.RunWorkerCompleted
    End Sub

    Private Sub BackgroundProgresIndicatorWorker_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundProgresIndicatorWorker.DoWork
        Dim worker As System.ComponentModel.BackgroundWorker = CType(sender, System.ComponentModel.BackgroundWorker)

        ' Ticks for up to 300 one-second steps. Cancellation is checked once per step, so a
        ' CancelAsync call can take up to a second to stop the loop.
        For i As Integer = 1 To 5 * 60 '5 mins
            If (worker.CancellationPending() = True) Then e.Cancel = True : Exit For
            Threading.Thread.Sleep(1000)
            worker.ReportProgress(i)
        Next
    End Sub
End Class
