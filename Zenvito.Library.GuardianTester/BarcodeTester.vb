Imports Zenvito.Library.Common
Imports Zenvito.Library.PrClient

''' <summary>
''' Drives the PayRouter client's barcode scanner (PrClientBarcode) over a session logged in with
''' the details on the form, and lists each barcode read and each call's result.
''' </summary>
Public Class BarcodeTester

    Private _session As PRClientSession
    Private _barcode As PrClientBarcode

    ''' <summary>
    ''' Starts the client from the PrClient config file and logs in, once per form.
    ''' </summary>
    Private Function Connect() As Boolean
        Dim parameters As New PRClientParms
        Dim session As New PRClientSession
        Dim login As New PRClientLogin

        If _session IsNot Nothing Then Return True
        parameters.SetSettingsFromConfigFile(FileSystem.ExtractPathFromFile(txtConfigFile.Text), FileSystem.ExtractFilename(txtConfigFile.Text))
        If session.StartClient(parameters, False, False) <> 0 Then
            lstBarcodes.Items.Add("StartClient failed: " & session.strErrorMessage)
            Return False
        End If
        login.Session = session
        If login.Login(txtMerchantId.Text, txtClientId.Text, txtPassword.Text, PRClientLogin.PRLOGIN_CLIENTTYPE.PRSESSION_CT_COMINTEGRATED) <> PRClientLogin.PRLOGIN_LOGINRESPONSE.PRLOGIN_LR_LOGGEDIN Then
            lstBarcodes.Items.Add("Login failed: " & session.strErrorMessage)
            session.StopClient()
            Return False
        End If
        _session = session
        _barcode = New PrClientBarcode(_session, AddressOf BarcodesRead, txtSessionId.Text, PrClientBarcode.Mode.Aptos)
        Return True
    End Function

    ''' <summary>
    ''' The scanner's callback, on a timer thread: state 0 lists the barcodes, 1 a failed read.
    ''' </summary>
    Private Sub BarcodesRead(ByVal barcodeList As List(Of String), ByVal state As Integer)
        If InvokeRequired Then
            BeginInvoke(New PrClientBarcode.ListBarcodeCallBack(AddressOf BarcodesRead), barcodeList, state)
        ElseIf state <> 0 Then
            lstBarcodes.Items.Add("Read failed")
        Else
            For Each barcode As String In barcodeList
                lstBarcodes.Items.Add(barcode)
            Next
        End If
    End Sub

    Private Sub cmdStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStart.Click
        If Connect() Then lstBarcodes.Items.Add("StartScanner=" & _barcode.StartScanner())
    End Sub

    Private Sub cmdRestart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRestart.Click
        If Connect() Then lstBarcodes.Items.Add("RestartScanner=" & _barcode.RestartScanner())
    End Sub

    Private Sub cmdStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdStop.Click
        If _barcode IsNot Nothing Then _barcode.StopScanner()
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

    Private Sub BarcodeTester_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        If _session IsNot Nothing Then
            _barcode.StopScanner()
            _session.StopClient()
        End If
    End Sub
End Class
