' Drives a barcode scanner through a PayRouter session by sending open, read and close requests
' and delivering the scanned barcodes to a caller-supplied callback. StartScanner or
' RestartScanner sends the open request and then starts a thread-pool timer. The timer calls
' ReadBarcodes right away and again every lBarcodeInterval milliseconds. StopScanner sends the
' close request and delivers any barcodes held in that response. Every request goes through
' InternalSendReceive, and BreakOutPayload stores the response code and message in fields that
' ExtractBarcodes and the polling logic then read.
Imports Zenvito.Library.Common

Public Class PrClientBarcode
    ''' <summary>
    ''' Field counts for the open-scan request. FieldCount_v60 sizes the two-field request sent at
    ''' protocol v6_0 or later.
    ''' </summary>
    Public Enum OpenScanRequestCount As Integer
        FieldCount_v58 = 1
        FieldCount_v60 = 2
    End Enum
    ''' <summary>
    ''' Picks the scan-mode letter BuildPayload sends ("A" for Aptos, "K" otherwise) and whether
    ''' ReadBarcodes stops polling after the first delivered batch.
    ''' </summary>
    Public Enum Mode As Integer
        Aptos = 1
        KG
    End Enum


#Region "Private Declarations"

    Private _errorInfo As New ErrorInfo
    Private _errorMessage As String = ""
    ''' <summary>
    ''' Set by StopScanner before the close request so timer ticks skip polling while the scanner
    ''' closes. It is reset when the close fails, and cleared by RestartScanner.
    ''' </summary>
    Private _stopScanner As Boolean = False
    ''' <summary>
    ''' Holds the code of the last response that BreakOutPayload parsed. ReadBarcodes blanks it
    ''' after a failed request so the no-data check cannot hide the failure.
    ''' </summary>
    Private _responseCode As String = ""
    Private _responseMessage As String = ""
    Private _session As PRClientSession
    Private _barcodeTimer As System.Threading.Timer
    Private _scannerStarted As Boolean = False
    Private _listBarcodeCallBack As ListBarcodeCallBack
    ''' <summary>
    ''' Lock taken with TryEnter in ReadBarcodes, so a timer tick that arrives while a poll is still
    ''' running is skipped rather than queued.
    ''' </summary>
    Private _syncObject As Object = New Object
    Private _sessionId As String
    ''' <summary>
    ''' False only while InternalSendReceive is processing a request.
    ''' </summary>
    Private _isIdle As Boolean = True
    Private _mode As Mode

    Private Const REQUEST_FIELDCOUNT As Integer = 1
    Private Const RESPONSE_FIELDCOUNT As Integer = 2

    ' Request field positions within the packet
    Private Const FLDID_REQ_SESSIONID As Integer = 0
    Private Const FLDID_REQ_SCANMODE As Integer = 1
    ' Response field positions within the packet
    Private Const FLDID_RSP_RESPONSECODE As Integer = 0
    Private Const FLDID_RSP_RESPONSEMESSAGE As Integer = 1

    ''' <summary>
    ''' Request actions that InternalSendReceive maps to the open, read-barcode and close packet
    ''' types.
    ''' </summary>
    Private Const START_SCANNER As String = "O"
    Private Const READ_BARCODES As String = "G"
    Private Const STOP_SCANNER As String = "C"


    ''' <summary>
    ''' Response codes: "A" carries barcodes, "E" makes BreakOutPayload report failure, and "N"
    ''' means nothing was scanned yet, so polling goes on silently.
    ''' </summary>
    Private Const RESPONSE_SUCCESS As String = "A"
    Private Const RESPONSE_ERROR As String = "E"
    Private Const RESPONSE_NODATA As String = "N"

    Private Const READ_SUCCESS As Integer = 0
    Private Const READ_FAILURE As Integer = 1


#End Region
#Region "Public Delegates for CallBack"
    Public Delegate Sub ListBarcodeCallBack(ByVal barcodeList As List(Of String), ByVal state As Integer)
#End Region

    Public Sub New(ByRef session As PRClientSession, ByVal listBarCodeCallBack As ListBarcodeCallBack, _
                   ByVal sessionId As String, ByVal mode As Mode)
        ' With a null callback every field keeps its default, including a null session, so later
        ' requests take the no-session error branch.
        If listBarCodeCallBack Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If
        _session = session
        _listBarcodeCallBack = listBarCodeCallBack
        _sessionId = sessionId
        _mode = mode
    End Sub
    Public Function StartScanner() As Integer
        Dim result As Integer = READ_FAILURE
        ' Once started, this returns success without a new request, even after the timer was
        ' disposed. RestartScanner is the entry that reopens in that case.
        If _scannerStarted = True Then
            result = READ_SUCCESS
            Return result   ' Check if scanner is started already , if already started return READ_SUCCESS
        End If
        If InternalSendReceive(START_SCANNER) <> READ_SUCCESS Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                "Failed Starting Scanner", 0, _errorInfo, -1)
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Barcode Scanner started.. Reading Barcodes", 0, Nothing, -1)
            ' A due time of 0 runs the first ReadBarcodes at once on a thread-pool thread, after
            ' the open request has already succeeded.
            _barcodeTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ReadBarcodes), _
                                                   Nothing, _
                                                   0, _
                                                   _session.Parameters.lBarcodeInterval)
            _scannerStarted = True
            result = READ_SUCCESS
        End If
        Return result
    End Function

    Public Function RestartScanner() As Integer
        Dim result As Integer = READ_FAILURE
        ' Short-circuits only while a timer still exists. After DisposeTimer has run (when Aptos
        ' stops after its first batch, or after a read failure), this sends a fresh open request
        ' and starts a new timer.
        If _scannerStarted = True AndAlso _barcodeTimer IsNot Nothing Then
            result = READ_SUCCESS
            Return result
        End If
        If InternalSendReceive(START_SCANNER) <> READ_SUCCESS Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                "Failed Restarting Scanner", 0, _errorInfo, -1)
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Barcode Scanner Restarted.. Reading Barcodes", 0, Nothing, -1)
            _stopScanner = False
            _barcodeTimer = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf ReadBarcodes), _
                                                   Nothing, _
                                                   0, _
                                                   _session.Parameters.lBarcodeInterval)
            _scannerStarted = True
            result = READ_SUCCESS
        End If
        Return result
    End Function


    ''' <summary>
    ''' The callback runs on the caller's thread here, but on a timer thread in ReadBarcodes.
    ''' _scannerStarted stays True afterwards, so StartScanner will not reopen the scanner.
    ''' </summary>
    Public Sub StopScanner()
        Dim barcodeList As New List(Of String)
        If _scannerStarted Then
            _stopScanner = True
            If InternalSendReceive(STOP_SCANNER) <> READ_SUCCESS Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                    "Failed Stopping Scanner", 0, _errorInfo, -1)
                _stopScanner = False
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Barcode Scanner stopped", 0, _errorInfo, -1)

                ' The timer is stopped only after the close succeeds. A failed close leaves
                ' polling running, with _stopScanner reset to False.
                If _barcodeTimer IsNot Nothing Then
                    DisposeTimer()
                End If

                ' _responseCode now comes from the close response. Barcodes in that response are
                ' delivered, and "N" produces no callback.
                If ExtractBarcodes(barcodeList) Then
                    _listBarcodeCallBack.Invoke(barcodeList, READ_SUCCESS)
                ElseIf _responseCode <> RESPONSE_NODATA Then
                    _listBarcodeCallBack.Invoke(barcodeList, READ_FAILURE)
                End If
            End If
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Scanner not started.", 0, _errorInfo, -1)
        End If
    End Sub
    Public ReadOnly Property IsIdle() As Object
        Get
            Return _isIdle
        End Get
    End Property

#Region "Data Sending / Receiving Class"
    ''' <summary>
    ''' Returns 0 only when a scan response packet arrives and BreakOutPayload accepts it. Each
    ''' other path keeps 1, stores the error in _errorInfo and logs it. Example: a terminate packet
    ''' sets ERRNO_GENERAL_TERMINATE and returns 1.
    ''' </summary>
    Private Function InternalSendReceive(ByVal requestAction As String) As Integer
        Dim result As Integer = 1
        Dim payloadFieldList As String = _
            ""
        Dim response As String = ""
        Dim reply As String = ""
        Dim payLoad As String = ""
        Dim lPacketType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE
        Dim ErrMsg As String = ""
        Try
            _isIdle = False
            Dim pktHdr As New TPRHeaderPkt(_session)
            Select Case requestAction
                Case START_SCANNER
                    lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_OPENSCAN
                Case READ_BARCODES
                    lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_READBARCODE
                Case STOP_SCANNER
                    lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CLOSESCAN
            End Select
            ' The checks run in order: session present, connection intact, payload built, header
            ' built, exchange done, response header parsed. The first failing check decides the
            ' recorded error.
            If _session Is Nothing Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorMessage = "Communications object not created. Must start client"
                _errorInfo.ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsConnectionIntact("") <> READ_SUCCESS Then
                _errorInfo = New ErrorInfo()
                _errorInfo.ErrorMessage = _session.strErrorMessage
                _errorInfo.ErrorNumber = _session.lErrorCode
            ElseIf BuildPayload(payLoad, requestAction) = READ_SUCCESS Then
                ' The header describes a single request attempt with blank client and merchant
                ' ids. Its payload length is the length of the CSV payload that is appended after
                ' the header string.
                pktHdr.lPacketType = lPacketType
                pktHdr.lPayLoadLength = VB6Wrapper.Len(payLoad)
                pktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                pktHdr.lAttempt = 1
                pktHdr.lPktErrorCode = 0
                pktHdr.strClientId = ""
                pktHdr.strMerchantId = ""
                If pktHdr.BuildPacket(payloadFieldList, False) <> READ_SUCCESS Then
                    _errorInfo = New ErrorInfo()
                    _errorInfo.ErrorMessage = pktHdr.strErrorMessage
                    _errorInfo.ErrorNumber = pktHdr.lErrorCode
                ElseIf _session.SendAndReceive(lPacketType, _
                                              TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, _
                                              payloadFieldList & payLoad, _
                                              response, _
                                              reply, _
                                              False, _
                                              Nothing) <> _
                                              READ_SUCCESS Then
                    _errorInfo = New ErrorInfo()
                    _errorInfo.ErrorMessage = _session.strErrorMessage
                    _errorInfo.ErrorNumber = _session.lErrorCode
                ElseIf pktHdr.BreakOutPacket(response) <> READ_SUCCESS Then
                    _errorInfo = New ErrorInfo()
                    _errorInfo.ErrorMessage = pktHdr.strErrorMessage
                    _errorInfo.ErrorNumber = pktHdr.lErrorCode
                Else
                    Select Case pktHdr.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            _errorInfo = New ErrorInfo()
                            If _session.BreakoutErrorMessage(reply, ErrMsg) <> READ_SUCCESS Then
                                _errorInfo.ErrorMessage = _session.strErrorMessage
                                _errorInfo.ErrorNumber = _session.lErrorCode
                            Else
                                _errorInfo.ErrorNumber = pktHdr.lPktErrorCode
                                _errorInfo.ErrorMessage = ErrMsg
                            End If
                            ' The error number and message are passed both as input and as output,
                            ' so the filtered values replace the originals inside _errorInfo.
                            _session.FilterPayRouterError(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage, _errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            _errorInfo = New ErrorInfo()
                            _errorInfo.ErrorMessage = "Connection to PayRouter closed"
                            _errorInfo.ErrorNumber = ERRNO_GENERAL_TERMINATE
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CLOSESCANRSP, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_OPENSCANRSP, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_READBARCODERSP
                            result = BreakOutPayload(reply)
                        Case Else
                            _errorInfo = New ErrorInfo()
                            _errorInfo.ErrorMessage = "Got unexpected packet from PayRouter"
                            _errorInfo.ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    End Select
                End If
            End If
            If result = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If
            _isIdle = True
            InternalSendReceive = result
        Catch ex As Exception
            _errorInfo = New ErrorInfo()
            _errorInfo.ErrorMessage = "PRClientBarcode.InternalSendReceive() Failed - " & ex.Message
            _errorInfo.ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
        End Try

    End Function
    ''' <summary>
    ''' Runs on each timer tick. A failed request or an "E" response stops the timer and reports
    ''' READ_FAILURE. An "N" response does nothing, so the next tick polls again. An "A" response
    ''' delivers its barcodes.
    ''' </summary>
    Private Sub ReadBarcodes(ByVal state As Object)
        Dim barcodeList As New List(Of String)
        Dim readSuccess As Boolean = False

        If System.Threading.Monitor.TryEnter(_syncObject) And _stopScanner = False Then
            If InternalSendReceive(READ_BARCODES) = READ_SUCCESS Then
                If ExtractBarcodes(barcodeList) Then
                    readSuccess = True
                End If
            Else
                ' Blanking the code makes the no-data test below true, so a failed request always
                ' stops the timer and reports failure. Without it, a stale "N" from an earlier
                ' poll would hide the failure.
                _responseCode = ""
            End If

            If readSuccess Then
                _listBarcodeCallBack.Invoke(barcodeList, READ_SUCCESS)
                ' In Aptos mode at protocol version 27 or more, polling ends after the first
                ' delivered batch. _scannerStarted stays True, so a later StartScanner sends nothing;
                ' RestartScanner polls again.
                If _mode = Mode.Aptos Then
                    If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
                        DisposeTimer()  ' Stop scan to POS Aptos
                    End If
                End If

            ElseIf _responseCode <> RESPONSE_NODATA Then
                DisposeTimer()
                _listBarcodeCallBack.Invoke(barcodeList, READ_FAILURE)
            End If

            System.Threading.Monitor.Exit(_syncObject)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Always returns success. Example at v6_0 or later: opening in Aptos mode gives the fields
    ''' [sessionId, "A"], while a read or close request gives only [sessionId]. Below v6_0, every
    ''' request is just [sessionId].
    ''' </summary>
    Private Function BuildPayload(ByRef payload As String, ByVal requestAction As String) As Integer
        Dim csvRecord As New CSVRecord
        Dim requestFields() As String
        ' Only the open request grows to two fields at v6_0 or later, which gives the scan-mode
        ' slot set below an index to use.
        If requestAction = START_SCANNER AndAlso _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
            ReDim requestFields(OpenScanRequestCount.FieldCount_v60 - 1)
        Else
            ReDim requestFields(REQUEST_FIELDCOUNT - 1)
        End If

        payload = ""
        requestFields(FLDID_REQ_SESSIONID) = _sessionId
        If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v6_0 Then
            If requestAction = START_SCANNER Then
                If _mode = Mode.Aptos Then
                    requestFields(FLDID_REQ_SCANMODE) = "A" ' aptos send continuously
                Else
                    requestFields(FLDID_REQ_SCANMODE) = "K" 'key generation one stop send
                End If
            End If
        End If
        csvRecord.BuildPacket(requestFields, requestFields.Length, payload)
        Return READ_SUCCESS
    End Function
    ''' <summary>
    ''' Fewer than two fields fails and leaves _responseCode unchanged, and fields beyond the second
    ''' are ignored. Any code other than "E", including "N", returns 0, so the transport counts as
    ''' successful even when no barcodes came back.
    ''' </summary>
    Private Function BreakOutPayload(ByVal payload As String) As Integer
        Dim result As Integer = 1
        Dim fields() As String = {}
        Dim responseFieldCount As Integer = 0

        Dim csvRecord As New CSVRecord
        csvRecord.BreakOutFields(fields, responseFieldCount, payload)

        If responseFieldCount < RESPONSE_FIELDCOUNT Then
            ' Response fields lesser than what is required.
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_BARCODE_INVALIDFIELDCOUNT, "Field count of Barcode response packet does not match with field count of request packet")
            _errorInfo = New ErrorInfo()
            _errorInfo.ErrorMessage = "Field count of Barcode response packet does not match with field count of request packet"
            _errorInfo.ErrorNumber = ERRNO_BARCODE_INVALIDFIELDCOUNT
            Return result
        End If

        _responseCode = fields(FLDID_RSP_RESPONSECODE)
        _responseMessage = fields(FLDID_RSP_RESPONSEMESSAGE)

        If _responseCode <> RESPONSE_ERROR Then
            result = 0
        End If
        Return result
    End Function

    ''' <summary>
    ''' Only an "A" code yields True. The response message is split on the separator character built
    ''' from code 28, so "123&lt;sep&gt;456" appends "123" and "456". An "A" with an empty message
    ''' still returns True.
    ''' </summary>
    Private Function ExtractBarcodes(ByRef barcodeList As Object) As Boolean
        Dim barCodeArr(-1) As String
        Dim fieldCount As Integer = 0
        Dim fieldIter As Integer = 0
        Dim recordSeparator As Char = Convert.ToChar(CShort(28))
        Dim responseCSV As New CSVRecord(False, recordSeparator)
        Dim result As Boolean = False

        If _responseCode = RESPONSE_SUCCESS Then
            responseCSV.BreakOutFields(barCodeArr, fieldCount, _responseMessage)
            While fieldIter < fieldCount
                ' barcodeList is typed Object, so Add is resolved at run time and needs a
                ' list-like argument.
                barcodeList.Add(barCodeArr(fieldIter))
                fieldIter += 1
            End While
            result = True
        End If

        Return result
    End Function
    ''' <summary>
    ''' Does nothing when no timer exists. The timer is first set to never fire, so no further ticks
    ''' are scheduled, and then disposed. Setting it to Nothing is what makes RestartScanner reopen
    ''' the scanner and makes StopScanner skip disposal.
    ''' </summary>
    Private Sub DisposeTimer()
        If _barcodeTimer Is Nothing Then Exit Sub
        _barcodeTimer.Change(System.Threading.Timeout.Infinite, _
                                           System.Threading.Timeout.Infinite)
        _barcodeTimer.Dispose()
        _barcodeTimer = Nothing
    End Sub
End Class
