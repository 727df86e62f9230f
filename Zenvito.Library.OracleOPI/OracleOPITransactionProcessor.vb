' Bridges incoming OPI HTTP requests to the Guardian transaction engine and maps the results back
' into OPI responses. StartServer hands ProcessTransaction and GetPanTokens to an OracleOPIServer
' as callbacks. For payments, PopulateTransactionInfoObject builds a TransactionInfo, the request
' type chooses VoidTransaction, TransactionLookup or FullyIntegratedTransaction, and
' PopulateOpiResponseObject sets the response fields and which of them are serialised for the
' protocol version. A one-line sequence number file links each finished transaction to its OPI
' sequence number so that a later reversal can find it. Bulk PAN/token requests go to
' BulkPanTokens in fixed-size batches and are merged into one response. _merchantReceipt and the
' cashback fields of the shared ServerConfig carry state between the engine callbacks and the
' request being handled.
Imports Zenvito.Library.Common
Imports System.Runtime.InteropServices
Imports System.Text
Imports Zenvito.Library.TransactionData

Public Class OracleOPITransactionProcessor

    ''' <summary>
    ''' Supplied at construction and read throughout for file locations, currency, log settings and
    ''' token batch size; PopulateTransactionInfoObject also writes its cashback fields on every
    ''' payment request.
    ''' </summary>
    Private _guardianConfig As Zenvito.Library.GuardianConfiguration.GuardianConfig
    ''' <summary>
    ''' Stays Nothing until StartServer runs, which is why StopServer tests it before stopping the
    ''' listener.
    ''' </summary>
    Private _oracleOPIServer As OracleOPIServer
    Private _oracleOPIParameters As OracleOPIParameters
    ''' <summary>
    ''' Built once in the constructor around DeviceRequestHandler and passed to every
    ''' VoidTransaction and FullyIntegratedTransaction, so device prompts and receipt prints raised
    ''' by the engine come back to this instance.
    ''' </summary>
    Private _deviceRequestHandler As Zenvito.Library.GuardianServer.GuardianServerUtils.HandleDeviceRequest
    ''' <summary>
    ''' Per instance rather than per call, this links the device callback to the response builder of
    ''' the transaction being processed at that moment.
    ''' </summary>
    Dim _merchantReceipt() As String

    Private Const ErrorMessageSystemError As String = "SYSTEM ERROR"
    Private Const ErrorMessageTransactionNotFound As String = "TRANSACTION NOT FOUND"
    ''' <summary>
    ''' Name of the one-record file written after each completed payment and read back for
    ''' reversals; it sits in the directory taken from ConfigFileLocation.
    ''' </summary>
    Private Const SequenceNumberFileName As String = "sequencenumber.txt"
    ''' <summary>
    ''' Used with the Approved, PartialProcess and GeneralError codes when UpdateResponseCode
    ''' settles a bulk token response.
    ''' </summary>
    Private Const ResponseTextApproved As String = "Approved"
    Private Const ResponseTextPartialApproved As String = "Approved for Partial"
    ''' <summary>
    ''' Also used as the error text when the token service connection or a batch fails.
    ''' </summary>
    Private Const ResponseTextError As String = "Error"

    ''' <summary>
    ''' Stores the configuration and creates the device callback delegate; nothing listens for
    ''' requests until StartServer is called.
    ''' </summary>
    Sub New(guardianConfig As Zenvito.Library.GuardianConfiguration.GuardianConfig)
        _guardianConfig = guardianConfig
        _deviceRequestHandler = New Zenvito.Library.GuardianServer.GuardianServerUtils.HandleDeviceRequest(AddressOf DeviceRequestHandler)

    End Sub
    ''' <summary>
    ''' Writes "TransactionReference,UniqueClientReference,state" as the file's only line;
    ''' WriteNewEmpty discards the previous record, so only the latest transaction can be matched by
    ''' a reversal. For example, reference 1234 and sequence number 000567 give "1234,000567,"
    ''' followed by the integer value of CurrentTransactionState. Returns 0 on success and 1 for
    ''' Nothing input or a file that cannot be opened.
    ''' </summary>
    Private Function StoreSequenceNumberAndTransactionReference(tranInfo As Library.TransactionData.TransactionInfo) As Integer
        Dim result As Integer = 1
        Dim fileAccess As FileSystem
        Dim fileHandle As Integer
        Dim sequenceNumberFile As String

        If (tranInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
        Else
            fileAccess = New FileSystem
            fileHandle = 0
            ' The path is the ParsePath result followed directly by the file name, with no
            ' separator added here; GetSequenceNumberAndTransactionReference builds the same path
            ' so both methods use one file.
            sequenceNumberFile = TextUtils.Concatenate(FileSystem.ParsePath(_guardianConfig.ServerConfig.ConfigFileLocation), SequenceNumberFileName)
            'Open File
            fileHandle = fileAccess.OpenFile(sequenceNumberFile, FileSystem.OpenFileMode.WriteNewEmpty)
            ' A handle of zero or less counts as failure and leaves the result at 1;
            ' ProcessTransaction ignores the return value, so a failed write is only logged and
            ' the payment response is unaffected.
            If fileHandle <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed opening file", sequenceNumberFile), 0, New ErrorInfo)
            Else

                'Write transaction reference and OPI sequence number to sequence number file with status
                fileAccess.WriteLineToFile(fileHandle, TextUtils.Concatenate(tranInfo.TransactionReference, ",", tranInfo.UniqueClientReference, ",", CInt(tranInfo.CurrentTransactionState)))
                ' Closing straight after the single write means a reversal arriving later reads
                ' the complete record.
                fileAccess.CloseFile(fileHandle)

                'Indicate success
                result = 0
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' Reads the record written by StoreSequenceNumberAndTransactionReference and, only when it
    ''' passes every check, copies its transaction reference into tranInfo for the reversal. Returns
    ''' 0 on a match and 1 on Nothing input, an unreadable file or any failed check.
    ''' </summary>
    Private Function GetSequenceNumberAndTransactionReference(ByRef tranInfo As Library.TransactionData.TransactionInfo) As Integer
        Dim result As Integer = 1
        Dim fileAccess As FileSystem
        Dim fileHandle As Integer
        Dim sequenceNumberFile As String
        Dim response As String
        ' Starts as an empty array so the variable is never Nothing before the record is parsed.
        Dim fieldValues() As String = New String() {}

        If (tranInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
        Else
            fileAccess = New FileSystem
            fileHandle = 0
            sequenceNumberFile = TextUtils.Concatenate(FileSystem.ParsePath(_guardianConfig.ServerConfig.ConfigFileLocation), SequenceNumberFileName)
            ' ReadLineFromFile fills this by reference; it starts empty so a failed read still
            ' gives a string to split and log.
            response = ""

            'Open File
            fileHandle = fileAccess.OpenFile(sequenceNumberFile, FileSystem.OpenFileMode.ReadOnly)
            If fileHandle <= 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed opening file", sequenceNumberFile), 0, New ErrorInfo)
            Else
                'Read record from the file
                fileAccess.ReadLineFromFile(fileHandle, response)
                ' Checks run in order and the first failure is logged and ends the method: at
                ' least three fields, a numeric reference, a numeric sequence number equal as text
                ' to the incoming UniqueClientReference, and a numeric state equal to Authorised.
                ' The comparison is on text, so a stored "000567" does not match an incoming
                ' "567".
                fileAccess.CloseFile(fileHandle)

                'Extract information from file record
                fieldValues = TextUtils.BreakoutListOfFieldValues(response, ",")

                'Record validation
                If fieldValues.Length < 3 Then
                    'Invalid number of fields
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid number of fields in sequence number file record [", response, "]"), 0, New ErrorInfo)
                ElseIf fieldValues(0).Length = 0 Or Not TextUtils.IsNumeric(fieldValues(0)) Then
                    'Invalid transaction reference
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid transaction reference in sequence number file record [", fieldValues(0), "]"), 0, New ErrorInfo)
                ElseIf fieldValues(1).Length = 0 Or Not TextUtils.IsNumeric(fieldValues(1)) Then
                    'Invalid OPI sequence number 
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid OPI sequence number in sequence number file record [", fieldValues(1), "]"), 0, New ErrorInfo)
                ElseIf fieldValues(1) <> tranInfo.UniqueClientReference Then
                    'Invalid OPI sequence number 
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Incoming OPI sequence number does not match OPI sequence number found in sequence number file record [Incoming=", tranInfo.UniqueClientReference, ", stored=", fieldValues(1), "]"), 0, New ErrorInfo)
                ElseIf fieldValues(2).Length = 0 Or Not TextUtils.IsNumeric(fieldValues(2)) Then
                    'Invalid transaction status
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid transaction status in sequence number file record [", fieldValues(2), "]"), 0, New ErrorInfo)
                ElseIf CInt(fieldValues(2)) <> TransactionInfo.TransactionState.Authorised Then
                    'Invalid transaction status
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Transaction is not in authorised state in sequence number file record [", fieldValues(2), "]"), 0, New ErrorInfo)
                Else
                    ' Only the reference is taken from the file; the sequence number already
                    ' matches and the state has already been checked. For example, record
                    ' "1234,000567,<Authorised value>" with incoming "000567" sets
                    ' TransactionReference to 1234 and returns 0.
                    tranInfo.TransactionReference = TextUtils.ConvertToInt(fieldValues(0))

                    'Indicate success
                    result = 0
                End If

            End If
        End If

        Return result
    End Function
    ''' <summary>
    ''' Copies the OPI request into tranInfo according to the request's transaction type and returns
    ''' 0 on success. It returns 1 for Nothing input, SaleWithCash on protocol V19 or lower, a
    ''' reversal that cannot be matched to the stored record, or an unknown type; ProcessTransaction
    ''' treats any non-zero value as True and sends a system error.
    ''' </summary>
    Private Function PopulateTransactionInfoObject(opiRequest As TransactionRequest, ByRef tranInfo As TransactionInfo) As Integer
        Dim result As Integer = 1
        Dim opiProtocolVersion As OracleUtils.OracleProtocolVersion
        Dim oracleTransType As OracleUtils.OracleTransactionType


        If (opiRequest Is Nothing Or tranInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
        Else
            'Transaction mode 
            If opiRequest.CardPresent = "2" Then
                ' A CardPresent value of "2" selects Manual mode; any other value, empty included,
                ' selects EFT.
                tranInfo.TransMode = TransactionInfo.TransactionMode.Manual
            Else
                tranInfo.TransMode = TransactionInfo.TransactionMode.EFT
            End If

            ' Currency always comes from configuration, never from the request; the request's
            ' SequenceNo is then kept as UniqueClientReference so the response and the sequence
            ' number file can echo it.
            tranInfo.CurrencyCode = _guardianConfig.ServerConfig.MerchantsCurrency

            'Unique client reference (also used to store OPI transaction reference)
            tranInfo.UniqueClientReference = opiRequest.SequenceNo

            'Determine OPI protocol
            opiProtocolVersion = OracleUtils.GetProtocolVersion(opiRequest)

            'Transaction type 
            oracleTransType = OracleUtils.GetTransactionTypeId(opiRequest)

            ' Cleared on every request before the type is examined so that cashback settings
            ' turned on for an earlier SaleWithCash do not carry into this transaction.
            _guardianConfig.ServerConfig.CashbackEnabled = 0
            Select Case oracleTransType
                Case OracleUtils.OracleTransactionType.Sale
                    tranInfo.TransType = TransactionInfo.TransactionType.Sale
                    tranInfo.TransactionAmount = opiRequest.TransAmount
                    ' A positive tip is taken out of the total as gratuity; otherwise OtherAmount
                    ' plays that role. TransAmount "1000" with TipAmount "150" gives
                    ' TransactionAmount "850" and GratuityAmount "150"; with no tip and
                    ' OtherAmount "0" the amount stays "1000". PopulateOpiResponseObject adds the
                    ' gratuity back when it builds the response.
                    If TextUtils.ConvertToInt(opiRequest.TipAmount) > 0 Then
                        tranInfo.GratuityAmount = opiRequest.TipAmount
                        tranInfo.TransactionAmount = CStr(TextUtils.ConvertToInt(opiRequest.TransAmount) - TextUtils.ConvertToInt(opiRequest.TipAmount))
                    Else
                        tranInfo.GratuityAmount = opiRequest.OtherAmount
                        tranInfo.TransactionAmount = CStr(TextUtils.ConvertToInt(opiRequest.TransAmount) - TextUtils.ConvertToInt(opiRequest.OtherAmount))
                    End If

                    'Success
                    result = 0

                Case OracleUtils.OracleTransactionType.SaleWithCash
                    ' Comparison relies on the ordering of the protocol version enum, so V19 and
                    ' every earlier version reject this type.
                    If opiProtocolVersion <= OracleUtils.OracleProtocolVersion.V19 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Sale With Cash transaction type not supported", 0, New ErrorInfo)
                    Else
                        ' A positive OtherAmount makes this a cash transaction carrying that
                        ' amount; otherwise it runs as a Sale with cashback entry WITHCARD and the
                        ' cashback prompt switched on in the shared config.
                        If TextUtils.ConvertToInt(opiRequest.OtherAmount) > 0 Then
                            tranInfo.TransType = TransactionInfo.TransactionType.CashNoSurcharge
                            tranInfo.CashAmount = opiRequest.OtherAmount
                        Else
                            tranInfo.TransType = TransactionInfo.TransactionType.Sale
                            _guardianConfig.ServerConfig.CashbackEnabled = GuardianConfiguration.GuardianConfigConstants.CASHBACKENTRY.WITHCARD
                            _guardianConfig.ServerConfig.CashbackPrompt = 1
                        End If
                        ' Only the tip is taken off here; e.g. TransAmount "2000" and TipAmount
                        ' "0" leave "2000".
                        tranInfo.TransactionAmount = CStr(TextUtils.ConvertToInt(opiRequest.TransAmount) - TextUtils.ConvertToInt(opiRequest.TipAmount))
                        tranInfo.GratuityAmount = opiRequest.TipAmount

                        'Success
                        result = 0
                    End If


                ' These types carry the original RRN so the engine can locate the transaction to
                ' cancel; TransType is not set here, and the request type still drives
                ' ProcessTransaction.
                Case OracleUtils.OracleTransactionType.Void, OracleUtils.OracleTransactionType.VoidRefund, OracleUtils.OracleTransactionType.AuthorisationRelease
                    'Original transaction reference number
                    tranInfo.MerchantReferenceNumber = opiRequest.OriginalRRN
                    tranInfo.TransactionAmount = opiRequest.TransAmount

                    'Success
                    result = 0

                ' Relies on the last stored record: if the incoming sequence number differs or
                ' that record was not Authorised, the reversal fails here before any engine call.
                Case OracleUtils.OracleTransactionType.Reversal
                    'Retrieve original sequence number and transaction reference for matching in transaction info file
                    If GetSequenceNumberAndTransactionReference(tranInfo) <> 0 Then
                        'Sequence number matching failed
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed matching incoming OPI serquence number against store value for reversal", 0, New ErrorInfo)
                    Else
                        tranInfo.TransactionAmount = opiRequest.TransAmount

                        'Success
                        result = 0
                    End If

                Case OracleUtils.OracleTransactionType.Refund
                    tranInfo.TransType = TransactionInfo.TransactionType.Refund
                    tranInfo.TransactionAmount = opiRequest.TransAmount

                    'Success
                    result = 0

                ' A zero amount is sent as ZeroValueAuthorisation, any other amount as a normal
                ' Authorisation.
                Case OracleUtils.OracleTransactionType.PreAuthorisation
                    tranInfo.TransactionAmount = opiRequest.TransAmount
                    If TextUtils.ConvertToInt(opiRequest.TransAmount) = 0 Then
                        tranInfo.TransType = TransactionInfo.TransactionType.ZeroValueAuthorisation
                    Else
                        tranInfo.TransType = TransactionInfo.TransactionType.Authorisation
                    End If

                    'Success
                    result = 0
                ' A top-up is an Authorisation against the original RRN in Manual mode;
                ' ProcessTransaction may also set CancelPreauths from the request.
                Case OracleUtils.OracleTransactionType.Topup
                    tranInfo.TransactionAmount = opiRequest.TransAmount
                    tranInfo.TransType = TransactionInfo.TransactionType.Authorisation
                    tranInfo.MerchantReferenceNumber = opiRequest.OriginalRRN
                    tranInfo.TransMode = TransactionInfo.TransactionMode.Manual

                    'Success
                    result = 0
                ' Checkout captures against the original RRN as EmvTransactionCapture in Manual
                ' mode.
                Case OracleUtils.OracleTransactionType.Checkout
                    tranInfo.TransactionAmount = opiRequest.TransAmount
                    tranInfo.TransType = TransactionInfo.TransactionType.EmvTransactionCapture
                    tranInfo.MerchantReferenceNumber = opiRequest.OriginalRRN
                    tranInfo.TransMode = TransactionInfo.TransactionMode.Manual

                    'Success
                    result = 0
                ' The raw TransType text is logged and the result stays 1.
                Case Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Unknown Opi transaction type [", opiRequest.TransType, "]"), 0, New ErrorInfo)
            End Select
        End If
        Return result
    End Function
    ''' <summary>
    ''' Turns one batch of request cards into PanInfo entries in panTokenInfo and returns 0 only if
    ''' every card passed. Token, PAN and expiry may each be empty, but a non-empty value must be
    ''' numeric; the first bad card stops the loop, and the cards already added stay in panTokenInfo
    ''' although GetPanTokens then abandons the batch.
    ''' </summary>
    Private Function PopulateTokenInfoObject(request As TokenRequest, cardList As List(Of CardInfo), ByRef panTokenInfo As TokenInfo) As Integer
        Dim result As Integer = 1
        Dim oraclePanTransType As OracleUtils.OraclePanTokenTransactionType
        Dim pan As PanInfo
        Dim invalidCardData As Boolean = False

        If IsNothing(cardList) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
        Else

            ' Only GetBulkToken and GetBulkPan set TransType; any other type leaves it as
            ' TokenInfo created it.
            oraclePanTransType = OracleUtils.GetPanTransactionTypeId(request)
            Select Case oraclePanTransType
                Case OracleUtils.OraclePanTokenTransactionType.GetBulkToken
                    panTokenInfo.TransType = TokenInfo.TransactionType.GetBulkToken

                Case OracleUtils.OraclePanTokenTransactionType.GetBulkPan
                    panTokenInfo.TransType = TokenInfo.TransactionType.GetBulkPan
            End Select

            'Populate list of tokens and associated data
            For Each card In cardList
                'Validate card data
                If card.TransToken <> "" AndAlso Not TextUtils.IsNumeric(card.TransToken) Then
                    invalidCardData = True
                End If

                If card.PAN <> "" AndAlso Not TextUtils.IsNumeric(card.PAN) Then
                    invalidCardData = True
                End If

                If card.ExpiryDate <> "" AndAlso Not TextUtils.IsNumeric(card.ExpiryDate) Then
                    invalidCardData = True
                End If

                If invalidCardData Then
                    Exit For
                End If

                'Populate card data
                pan = New PanInfo
                ' The request's IssuerId is kept as CardSchemeId; PopulatePantokenResponseObject
                ' turns the scheme id back into an issuer string.
                pan.Record = card.Record
                pan.Token = card.TransToken
                pan.CardSchemeId = card.IssuerId
                pan.PAN = card.PAN
                pan.ExpiryDate = card.ExpiryDate

                panTokenInfo.AddToPanList(pan)
            Next
            ' An empty batch also succeeds, with nothing added to the PAN list.
            If Not invalidCardData Then
                result = 0
            End If

        End If

        Return result

    End Function
    ''' <summary>
    ''' Fills an error response that echoes the request's sequence number and type with the given
    ''' code and text. If the response or message is Nothing the call only logs and leaves the
    ''' response untouched.
    ''' </summary>
    Private Sub PopulateOpiErrorResponseObject(opiRequest As TransactionRequest, ByRef opiResponse As TransactionResponse, errorMessage As String, responseCode As OracleUtils.OracleResponseCode)

        If (opiResponse Is Nothing Or errorMessage Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        Else
            opiResponse.SequenceNo = opiRequest.SequenceNo
            opiResponse.TransType = opiRequest.TransType
            opiResponse.RespCode = OracleUtils.GetResponseCode(responseCode)
            ' An engine failure with an empty ErrorMessage therefore reaches the client as
            ' "TRANSACTION ABORTED".
            If errorMessage.Length = 0 Then
                errorMessage = "TRANSACTION ABORTED"
            End If
            opiResponse.RespText = errorMessage
        End If
    End Sub
    ''' <summary>
    ''' Maps a completed transaction into the OPI response and sets the Serialise flags that choose
    ''' which fields are sent for this request type and protocol version. Reversals get a short
    ''' fixed reply; every other type gets card details (except Topup), result code and text,
    ''' offline flag, token, print data, DCC fields and amounts. If either object is Nothing a
    ''' system error response is built instead.
    ''' </summary>
    Private Sub PopulateOpiResponseObject(opiRequest As TransactionRequest, ByRef opiResponse As TransactionResponse, tranInfo As Library.TransactionData.TransactionInfo)
        Dim padder As PadExtract = New PadExtract
        Dim printDataBuilder As StringBuilder = New StringBuilder("")
        Dim printMerchantReceipt As Boolean = False
        Dim printCustomerReceipt As Boolean = False
        Dim opiProtocolVersion As OracleUtils.OracleProtocolVersion
        Dim oracleTransType As OracleUtils.OracleTransactionType
        Dim cancelledText As String = "TRANSACTION CANCELLED"

        If (opiResponse Is Nothing Or tranInfo Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
            PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
            Exit Sub
        Else
            ' Taken from tranInfo rather than the request; the void path restores the incoming
            ' value before this runs.
            opiResponse.SequenceNo = tranInfo.UniqueClientReference
            ' PadExtract pads the reference on the left to 12 characters.
            opiResponse.RRN = padder.PadString(tranInfo.MerchantReferenceNumber, PadExtract.PaddingType.PadLeft, 12)


            'Determine OPI protocol
            opiProtocolVersion = OracleUtils.GetProtocolVersion(opiRequest)

            'Transaction type
            oracleTransType = OracleUtils.GetTransactionTypeId(opiRequest)
            ' Any reversal that reaches this point reports Approved with the cancelled text,
            ' whatever state the engine returned, and no card or amount fields are filled. The
            ' offline flag here is a literal "Y" or "N" instead of GetOfflineModeString.
            If oracleTransType = OracleUtils.OracleTransactionType.Reversal Then
                opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Reversal)
                opiResponse.RespCode = OracleUtils.GetResponseCode(OracleUtils.OracleResponseCode.Approved)
                opiResponse.RespText = cancelledText
                If tranInfo.AuthSource = TransactionInfo.AuthorisationSource.Offline Then
                    opiResponse.OfflineFlag = "Y"
                Else
                    opiResponse.OfflineFlag = "N"
                End If
                'Serialisation condition
                If opiProtocolVersion > OracleUtils.OracleProtocolVersion.V19 Then
                    opiResponse.SerialiseAlternateTransRef = True
                End If
            Else
                ' These request types are echoed back as themselves; only Sale and Refund requests
                ' fall to the else branch.
                If oracleTransType = OracleUtils.OracleTransactionType.Void Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Void)
                ElseIf oracleTransType = OracleUtils.OracleTransactionType.VoidRefund Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.VoidRefund)
                ElseIf oracleTransType = OracleUtils.OracleTransactionType.PreAuthorisation Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.PreAuthorisation)
                ElseIf oracleTransType = OracleUtils.OracleTransactionType.Topup Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Topup)
                ElseIf oracleTransType = OracleUtils.OracleTransactionType.Checkout Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Checkout)
                ElseIf oracleTransType = OracleUtils.OracleTransactionType.SaleWithCash Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.SaleWithCash)
                ElseIf oracleTransType = OracleUtils.OracleTransactionType.AuthorisationRelease Then
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.AuthorisationRelease)
                Else
                    ' There the engine's TransType decides: Refund maps to the Refund string and
                    ' anything else to Sale.
                    Select Case tranInfo.TransType
                        Case TransactionInfo.TransactionType.Refund
                            opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Refund)
                        Case Else
                            opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Sale)
                    End Select
                End If

                ' Top-ups return no card details or amount from this block.
                If oracleTransType <> OracleUtils.OracleTransactionType.Topup Then
                    opiResponse.TransAmount = tranInfo.TransactionAmount
                    'Expiry date
                    If tranInfo.ExpiryDate.Length >= 4 Then
                        ' The two character pairs are swapped, so "2512" becomes "1225"; anything
                        ' shorter than four characters gives an empty expiry.
                        opiResponse.ExpiryDate = TextUtils.Concatenate(tranInfo.ExpiryDate.Substring(2, 2), tranInfo.ExpiryDate.Substring(0, 2))
                    Else
                        opiResponse.ExpiryDate = ""
                    End If

                    'Card scheme
                    opiResponse.IssuerId = OracleUtils.GetCardschemeString(tranInfo.CardScheme(False))

                    'CVM used
                    If tranInfo.DataEntry = TransactionInfo.DataEntryType.Key Then
                        Select Case tranInfo.CustomerVerificationMethod
                            Case TransactionInfo.CustomerVerification.None
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.KeyedNoCVM, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.Signature
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Key, opiProtocolVersion)
                        End Select
                    ElseIf tranInfo.DataEntry = TransactionInfo.DataEntryType.Swipe Then
                        ' Swiped cards map Signature, None and PIN; any other CVM leaves EntryMode
                        ' unset.
                        Select Case tranInfo.CustomerVerificationMethod
                            Case TransactionInfo.CustomerVerification.Signature
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.SwipeNoPIN, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.None
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.SwipeNoCVM, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.PIN
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.SwipeAndPin, opiProtocolVersion)
                        End Select
                    ElseIf tranInfo.DataEntry = TransactionInfo.DataEntryType.Contactless Then
                        'Complicated scenario, mapping overloaded. Altho' the DataEntryType can be determined (Inserted/Swiped/Tapped), determining the remaining
                        'EntryModes is difficult.
                        'For contactless this can be achieved using CVM in combination with a test as to whether the transaction is Paywave.
                        'At present, Paywave switch is in the TranInfo file.
                        'For now, map CVM to appropriate value for entrymode
                        opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Tapped, opiProtocolVersion)

                        ' Tapped is written first as the default, so a contactless CVM outside
                        ' these four cases still reports Tapped.
                        Select Case tranInfo.CustomerVerificationMethod
                            Case TransactionInfo.CustomerVerification.Signature
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Tapped, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.None
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.TappedNoCVM, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.PIN
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.TappedAndPin, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.Device
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.TappedAndDevice, opiProtocolVersion)
                        End Select
                    Else
                        'Populate all other entry modes as Insert
                        Select Case tranInfo.CustomerVerificationMethod
                            ' This branch covers Insert and any other data entry type; CVMs
                            ' without a chip mapping report Unknown.
                            Case TransactionInfo.CustomerVerification.SignatureAndPin
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.ChipPinAndSignature, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.PIN
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.ChipAndPin, opiProtocolVersion)
                            Case TransactionInfo.CustomerVerification.None
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.ChipNoPin, opiProtocolVersion)
                            Case Else
                                opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Unknown, opiProtocolVersion)
                        End Select
                    End If

                    'Pan
                    opiResponse.PAN = ObscureData.ObscureCardNumber(tranInfo.CardNumber, 4)

                End If

                'Response code
                Select Case tranInfo.CurrentTransactionState
                    ' Approved and Authorised both give Approved; Declined and every other state
                    ' give Declined.
                    Case TransactionInfo.TransactionState.Approved, TransactionInfo.TransactionState.Authorised
                        opiResponse.RespCode = OracleUtils.GetResponseCode(OracleUtils.OracleResponseCode.Approved)
                    Case Else
                        opiResponse.RespCode = OracleUtils.GetResponseCode(OracleUtils.OracleResponseCode.Declined)
                End Select

                'Response message
                If oracleTransType = OracleUtils.OracleTransactionType.AuthorisationRelease Or oracleTransType = OracleUtils.OracleTransactionType.Void Or oracleTransType = OracleUtils.OracleTransactionType.VoidRefund Then
                    ' Void-type requests return the cancelled text; all others return the engine's
                    ' authorisation message.
                    opiResponse.RespText = cancelledText
                Else
                    opiResponse.RespText = tranInfo.AuthorisationMessage
                End If

                'Authorisation mode (Online/Offline)
                Select Case tranInfo.AuthSource
                    ' Only an Online source reports Online; any other value, unset included,
                    ' reports Offline.
                    Case TransactionInfo.AuthorisationSource.Online
                        opiResponse.OfflineFlag = OracleUtils.GetOfflineModeString(OracleUtils.OracleOfflineMode.Online)
                    Case Else
                        opiResponse.OfflineFlag = OracleUtils.GetOfflineModeString(OracleUtils.OracleOfflineMode.Offline)
                End Select

                'Transaction token
                If String.IsNullOrEmpty(tranInfo.Token) Or tranInfo.Token = "0" Then
                    ' With no usable token a 19-character value is made from the fixed prefix
                    ' followed by local day, month, two-digit year, hour, minute, second and
                    ' millisecond, so two responses in the same millisecond would get the same
                    ' value.
                    Dim ts As DateTime = DateTime.Now
                    opiResponse.TransToken = TextUtils.Concatenate("9999", ts.ToString("ddMMyy"), ts.ToString("HHmmss"), ts.ToString("fff"))
                Else
                    opiResponse.TransToken = tranInfo.Token
                End If

                'Auth code
                opiResponse.AuthCode = tranInfo.AuthorisationCode

                'Merchant number
                opiResponse.MerchantId = tranInfo.MerchantNumber

                'Terminal number
                opiResponse.TerminalId = tranInfo.TerminalId

                ' Each state uses its own pair of receipt types for IsReceiptPrintingRequired;
                ' states other than these three leave both flags False and the print data empty.
                If tranInfo.CurrentTransactionState = TransactionInfo.TransactionState.Approved Then
                    printMerchantReceipt = GuardianServer.GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, tranInfo, GuardianServer.GuardianServerUtils.ReceiptType.SaleApproved)
                    printCustomerReceipt = GuardianServer.GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, tranInfo, GuardianServer.GuardianServerUtils.ReceiptType.RefundApproved)
                ElseIf tranInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined Then
                    printMerchantReceipt = GuardianServer.GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, tranInfo, GuardianServer.GuardianServerUtils.ReceiptType.SaleDeclined)
                    printCustomerReceipt = GuardianServer.GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, tranInfo, GuardianServer.GuardianServerUtils.ReceiptType.RefundDeclined)
                ElseIf tranInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
                    printMerchantReceipt = GuardianServer.GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, tranInfo, GuardianServer.GuardianServerUtils.ReceiptType.CardAuthorisation)
                    printCustomerReceipt = GuardianServer.GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, tranInfo, GuardianServer.GuardianServerUtils.ReceiptType.CardAuthorisationCustomer)
                End If

                'print receipt flags
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("Print Merchant Receipt=", printMerchantReceipt, ", Print Customer Receipt=", printCustomerReceipt))

                'Add merchant receipt data
                If printMerchantReceipt Then

                    'Add header
                    If _merchantReceipt IsNot Nothing AndAlso _merchantReceipt.Length > 0 Then
                        ' _merchantReceipt holds the lines captured by DeviceRequestHandler
                        ' when the device printed a merchant receipt, and it is cleared at
                        ' the start of each transaction. The lines are joined with LfCr.
                        For index = 0 To _merchantReceipt.Length - 1

                            ' The separator goes before every line except the first, so lines A,
                            ' B, C become A LfCr B LfCr C with nothing after C.
                            If index <> 0 Then
                                printDataBuilder.Append(AsciiCharacter.LfCr)
                            End If
                            printDataBuilder.Append(_merchantReceipt(index))
                        Next
                    End If
                    ' The "@" is added whenever the merchant receipt is due, even with no captured
                    ' lines, and ends the merchant section ahead of any customer text; a
                    ' customer-only receipt has no "@".
                    printDataBuilder.Append("@")
                End If

                'Add customer receipt data
                If printCustomerReceipt Then
                    printDataBuilder.Append(tranInfo.CustomerReceipt)
                End If

                ' Empty when neither receipt is due.
                opiResponse.PrintData = printDataBuilder.ToString()

                'Serialisation conditions
                If oracleTransType <> OracleUtils.OracleTransactionType.AuthorisationRelease Then
                    ' Print data is sent for every type except AuthorisationRelease.
                    opiResponse.SerialisePrintData = True
                End If
                ' DCC fields go out only above V18 and not for Topup, Void, VoidRefund,
                ' SaleWithCash or AuthorisationRelease; the indicator is "1" when DCC was accepted
                ' and "0" otherwise.
                If opiProtocolVersion > OracleUtils.OracleProtocolVersion.V18 And Not (oracleTransType = OracleUtils.OracleTransactionType.Topup Or oracleTransType = OracleUtils.OracleTransactionType.Void Or oracleTransType = OracleUtils.OracleTransactionType.VoidRefund Or oracleTransType = OracleUtils.OracleTransactionType.SaleWithCash Or oracleTransType = OracleUtils.OracleTransactionType.AuthorisationRelease) Then
                    'DCC fields
                    If tranInfo.DccAccepted Then
                        opiResponse.DccIndicator = "1"
                    Else
                        opiResponse.DccIndicator = "0"
                    End If
                    opiResponse.DccExchangeRate = tranInfo.GetDccFieldValue(TransactionInfo.DccFields.ExchangeRate)
                    opiResponse.BillingCurrency = tranInfo.GetDccFieldValue(TransactionInfo.DccFields.ForeignCurrency)
                    opiResponse.BillingAmount = tranInfo.GetDccFieldValue(TransactionInfo.DccFields.ForeignAmount)

                    'Serialisation conditions
                    opiResponse.SerialiseDccIndicator = True
                    opiResponse.SerialiseDccExchangeRate = True
                    opiResponse.SerialiseBillingCurrency = True
                    opiResponse.SerialiseBillingAmount = True
                End If

                ' From V20, AlternateTransRef is always sent, the token is also sent for the void
                ' types and Topup, and Topup adds AuthCode and Balance.
                If opiProtocolVersion >= OracleUtils.OracleProtocolVersion.V20 Then
                    opiResponse.SerialiseAlternateTransRef = True
                    If oracleTransType = OracleUtils.OracleTransactionType.Void Or oracleTransType = OracleUtils.OracleTransactionType.VoidRefund Or oracleTransType = OracleUtils.OracleTransactionType.AuthorisationRelease Or oracleTransType = OracleUtils.OracleTransactionType.Topup Then
                        opiResponse.SerialiseTransToken = True
                    End If
                    If oracleTransType = OracleUtils.OracleTransactionType.Topup Then
                        opiResponse.SerialiseAuthCode = True
                        opiResponse.SerialiseBalance = True
                    End If
                End If

                ' Up to V20, OtherAmount carries the gratuity and TransAmount is rebuilt by adding
                ' back the request's tip, else its OtherAmount, else the stored gratuity,
                ' replacing the value written earlier. Request TransAmount "1000" with TipAmount
                ' "150" was stored as "850", so the response again shows "1000".
                If opiProtocolVersion <= OracleUtils.OracleProtocolVersion.V20 Then
                    'Other amount
                    opiResponse.OtherAmount = (tranInfo.GratuityAmount)

                    'TransAmount 
                    If TextUtils.ConvertToInt(opiRequest.TipAmount) > 0 Then
                        opiResponse.TransAmount = CStr(TextUtils.ConvertToInt(tranInfo.TransactionAmount) + TextUtils.ConvertToInt(opiRequest.TipAmount))
                    ElseIf TextUtils.ConvertToInt(opiRequest.OtherAmount) > 0 Then
                        opiResponse.TransAmount = CStr(TextUtils.ConvertToInt(tranInfo.TransactionAmount) + TextUtils.ConvertToInt(opiRequest.OtherAmount))
                    Else
                        opiResponse.TransAmount = CStr(TextUtils.ConvertToInt(tranInfo.TransactionAmount) + TextUtils.ConvertToInt(tranInfo.GratuityAmount))
                    End If

                    'Serialisation conditions
                    If oracleTransType = OracleUtils.OracleTransactionType.Sale Then
                        opiResponse.SerialiseOtherAmount = True
                    End If
                    If opiProtocolVersion = OracleUtils.OracleProtocolVersion.V19 Then
                        opiResponse.SerialiseTipAmount = True
                    End If
                Else
                    'Tip amount
                    If TextUtils.ConvertToInt(opiRequest.TipAmount) > 0 Then
                        opiResponse.TipAmount = opiRequest.TipAmount
                        opiResponse.OtherAmount = opiRequest.TipAmount

                    ElseIf TextUtils.ConvertToInt(opiRequest.OtherAmount) > 0 Then
                        'OtherAmount as Gratuity Amount Scenario
                        opiResponse.TipAmount = opiRequest.OtherAmount
                        opiResponse.OtherAmount = opiRequest.OtherAmount
                    Else
                        opiResponse.TipAmount = tranInfo.GratuityAmount
                        opiResponse.OtherAmount = tranInfo.GratuityAmount
                    End If

                    'TransAmount 
                    opiResponse.TransAmount = CStr(TextUtils.ConvertToInt(tranInfo.TransactionAmount) + TextUtils.ConvertToInt(opiResponse.TipAmount))

                    'Serialisation conditions
                    If oracleTransType = OracleUtils.OracleTransactionType.Sale Or oracleTransType = OracleUtils.OracleTransactionType.Refund Or oracleTransType = OracleUtils.OracleTransactionType.SaleWithCash Then
                        opiResponse.SerialiseTipAmount = True
                        opiResponse.SerialiseOtherAmount = True
                    End If

                    'Conditions in case of Cashback transaction
                    If tranInfo.TransType = TransactionInfo.TransactionType.CashNoSurcharge Then
                        opiResponse.CashbackAmount = tranInfo.CashAmount
                        opiResponse.OtherAmount = tranInfo.CashAmount

                        'Serialisation condition
                        opiResponse.SerialiseCashbackAmount = True
                        opiResponse.SerialiseOtherAmount = True
                    End If
                End If
                ' Card and amount fields are sent for these five types and then trimmed: above V19
                ' TransAmount is dropped for SaleWithCash, Refund and Checkout, and Checkout also
                ' loses PAN, expiry and issuer. EntryMode and AuthCode go to all but Checkout, and
                ' Balance only to Sale and PreAuthorisation.
                If oracleTransType = OracleUtils.OracleTransactionType.Sale _
                    Or oracleTransType = OracleUtils.OracleTransactionType.SaleWithCash _
                    Or oracleTransType = OracleUtils.OracleTransactionType.PreAuthorisation _
                    Or oracleTransType = OracleUtils.OracleTransactionType.Refund _
                    Or oracleTransType = OracleUtils.OracleTransactionType.Checkout Then

                    opiResponse.SerialiseTransAmount = True
                    opiResponse.SerialisePAN = True
                    opiResponse.SerialiseExpiryDate = True
                    opiResponse.SerialiseIssuerId = True
                    opiResponse.SerialiseTransToken = True

                    If (oracleTransType = OracleUtils.OracleTransactionType.SaleWithCash Or oracleTransType = OracleUtils.OracleTransactionType.Refund Or oracleTransType = OracleUtils.OracleTransactionType.Checkout) And opiProtocolVersion > OracleUtils.OracleProtocolVersion.V19 Then
                        opiResponse.SerialiseTransAmount = False
                    End If


                    If oracleTransType = OracleUtils.OracleTransactionType.Checkout And opiProtocolVersion > OracleUtils.OracleProtocolVersion.V19 Then
                        opiResponse.SerialisePAN = False
                        opiResponse.SerialiseExpiryDate = False
                        opiResponse.SerialiseIssuerId = False
                    End If

                    If oracleTransType <> OracleUtils.OracleTransactionType.Checkout Then
                        opiResponse.SerialiseEntryMode = True
                        opiResponse.SerialiseAuthCode = True
                    End If
                    If oracleTransType <> OracleUtils.OracleTransactionType.Checkout And oracleTransType <> OracleUtils.OracleTransactionType.Refund And oracleTransType <> OracleUtils.OracleTransactionType.SaleWithCash Then
                        opiResponse.SerialiseBalance = True
                    End If
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Appends one batch's results to the response; GetPanTokens calls it once per batch, so the
    ''' card list grows across batches while SequenceNo and TransType are rewritten with the same
    ''' values. Entries missing either a token or a PAN are skipped, and UpdateResponseCode counts
    ''' those as omitted. Returns 0 whenever both inputs exist, even if nothing was added.
    ''' </summary>
    Private Function PopulatePantokenResponseObject(request As TokenRequest, ByRef response As TokenResponse, panTokenInfo As TokenInfo) As Integer
        Dim result As Integer = 1
        Dim card As CardInfo
        If request Is Nothing Or panTokenInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
        Else
            'Sequence no 
            response.SequenceNo = request.SequenceNo

            'Transaction type
            response.TransType = request.TransType

            'Populate list of tokens and associated data
            For Each pan In panTokenInfo.PanList
                If pan.Token <> "" And pan.PAN <> "" Then
                    card = New CardInfo
                    card.Record = pan.Record
                    card.TransToken = pan.Token
                    ' The stored scheme id is converted to an integer and mapped back to an issuer
                    ' string.
                    card.IssuerId = OracleUtils.GetCardschemeStringFromCardSchemeId(TextUtils.ConvertToInt(pan.CardSchemeId))

                    'Mask PAN if this is a GetBulkToken request
                    If panTokenInfo.TransType = TokenInfo.TransactionType.GetBulkToken Then
                        card.PAN = ObscureData.ObscureCardNumber(pan.PAN, 4)
                    Else
                        card.PAN = pan.PAN
                    End If

                    card.ExpiryDate = pan.ExpiryDate
                    response.AddToCardInfo(card)
                End If
            Next

            result = 0
        End If

        Return result
    End Function
    ''' <summary>
    ''' Unlike the payment version, an empty message is sent as it is, and the method returns early
    ''' without touching the response when the request or message is Nothing.
    ''' </summary>
    Private Sub PopulatePanTokenErrorResponseObject(request As TokenRequest, ByRef response As TokenResponse, errorMessage As String, responseCode As OracleUtils.OraclePanTokenResponseCode)

        If (request Is Nothing Or errorMessage Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        Else
            response.SequenceNo = request.SequenceNo
            response.TransType = request.TransType
            response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(responseCode)
            response.RespText = errorMessage
        End If
    End Sub
    ''' <summary>
    ''' Sets the final code only if no batch step has already set an error code. No cards returned
    ''' gives GeneralError; fewer than requested gives PartialProcess, e.g. 7 of 10; a full count
    ''' gives Approved.
    ''' </summary>
    Private Sub UpdateResponseCode(request As TokenRequest, ByRef response As TokenResponse)
        'If there were no errors, determine if some were OmitedSequences
        If response.RespCode = "" Then
            'If the response card list count is zero then return an error response ALL OmittedSequences
            If response.CardInfoList.Count = 0 Then
                response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.GeneralError)
                response.RespText = ResponseTextError
            ElseIf response.CardInfoList.Count < request.CardInfoList.Count Then
                response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.PartialProcess)
                response.RespText = ResponseTextPartialApproved
            Else
                response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.Approved)
                response.RespText = ResponseTextApproved
            End If

        End If
    End Sub
    Private Sub EndTransaction()
    End Sub
    ''' <summary>
    ''' Builds the listener parameters from configuration and starts the HTTP listener with this
    ''' instance's two request handlers. The log path joins location and file name with + and no
    ''' separator, so the location needs its own trailing separator. ClientCertificateEnabled
    ''' follows the GetBulkTokens setting.
    ''' </summary>
    Public Sub StartServer()
        _oracleOPIParameters = New OracleOPIParameters()
        _oracleOPIParameters.LogFile = _guardianConfig.ServerConfig.LogFileLocation + _guardianConfig.ServerConfig.LogFileName
        _oracleOPIParameters.Prefix = _guardianConfig.ServerConfig.Prefix
        _oracleOPIParameters.ClientCertificateEnabled = _guardianConfig.ServerConfig.GetBulkTokens

        _oracleOPIServer = New OracleOPIServer(_oracleOPIParameters, AddressOf ProcessTransaction, AddressOf GetPanTokens)
        _oracleOPIServer.StartHTTPListener()

    End Sub

    ''' <summary>
    ''' Does nothing when StartServer has not run.
    ''' </summary>
    Public Sub StopServer()
        If _oracleOPIServer IsNot Nothing Then
            _oracleOPIServer.StopHTTPListener()
        End If
    End Sub
    ''' <summary>
    ''' Handles one payment request and always returns a response object: every failure path sets an
    ''' error response and leaves the Try early, and any exception is logged, returning whatever had
    ''' been filled in so far. The response is built from tranInfo only when proceed is still True.
    ''' </summary>
    Public Function ProcessTransaction(opiRequest As TransactionRequest) As TransactionResponse
        Dim opiResponse As New TransactionResponse
        Dim tranInfo As TransactionInfo
        Dim proceed As Boolean = True
        Dim reversalOriginalOpiSequenceNumber As String = ""

        Try
            'Check if requestobject has been passed
            If (opiRequest Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
                PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
                Exit Try
            End If

            'Convert request object to transactioninfo object
            tranInfo = New TransactionInfo
            ' The reset has to come before any engine call, because DeviceRequestHandler
            ' overwrites the field only when a merchant receipt is printed; without it, a
            ' transaction with no merchant print would return the previous transaction's lines.
            _merchantReceipt = Nothing
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Populating Transaction Info with Incoming Request")
            ' Any non-zero result counts as True here, so every conversion failure becomes a
            ' system error.
            If PopulateTransactionInfoObject(opiRequest, tranInfo) Then
                'Conversion failed, populate error response object and exit.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Converting request object to transaction info object failed", 0, New ErrorInfo)
                PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
                proceed = False
                Exit Try
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Populating Transaction Info Successful")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Transaction type " & opiRequest.TransType)

            Dim oracleTransType As OracleUtils.OracleTransactionType

            ' Unknown types never get this far, because PopulateTransactionInfoObject has already
            ' failed for them.
            oracleTransType = OracleUtils.GetTransactionTypeId(opiRequest)
            Select Case oracleTransType

                ' tranInfo already holds the transaction reference read from the sequence number
                ' file; an engine failure is reported as TRANSACTION NOT FOUND and a success uses
                ' the fixed reversal reply.
                Case OracleUtils.OracleTransactionType.Reversal
                    'Obtain original OPI sequence number and transaction reference
                    '(Transaction reference is obtained from the TransactionInfo.txt file or internal guardian database)
                    If New GuardianServer.VoidTransaction(_deviceRequestHandler, _guardianConfig, _guardianConfig.CommonConfig.TillInformation, Nothing).ProcessRequest(tranInfo, False, False) <> 0 Then
                        'Void/reversal failed, populate error response object and exit.
                        PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageTransactionNotFound, OracleUtils.OracleResponseCode.TransactionNotFound)
                        proceed = False
                        Exit Try
                    End If
                    'Declined or void/reversal success, return current trasactioninfo to the http server
                    proceed = True

                ' The incoming sequence number is set aside and blanked in tranInfo for the lookup
                ' and void, then restored after a successful void so the response echoes it; error
                ' responses read it from the request, so they are unaffected by the blank value.
                Case OracleUtils.OracleTransactionType.Void, OracleUtils.OracleTransactionType.VoidRefund, OracleUtils.OracleTransactionType.AuthorisationRelease
                    'Set incoming sequence number to a variable and reset client reference number in transactioninfo object
                    reversalOriginalOpiSequenceNumber = tranInfo.UniqueClientReference
                    tranInfo.UniqueClientReference = ""

                    If OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.AuthorisationRelease Then
                        'Perform txn lookup and retrieve required tran info
                        Dim lookup As New GuardianServer.TransactionLookup(_guardianConfig)
                        ' A release has to locate the original transaction first; on success its
                        ' PRN becomes the MerchantReferenceNumber used by the void and returned as
                        ' the RRN.
                        If lookup.ProcessRequest(tranInfo) <> 0 Then
                            'Void/reversal failed, populate error response object and exit.
                            PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageTransactionNotFound, OracleUtils.OracleResponseCode.TransactionNotFound)
                            proceed = False
                            Exit Try
                        Else
                            'If success - transaction PRN will be determined and can be passed back to client in the response.
                            'Set client reference, mrn and try to complete the Auth Release
                            tranInfo.UniqueClientReference = reversalOriginalOpiSequenceNumber
                            tranInfo.MerchantReferenceNumber = tranInfo.TransactionPRN
                            proceed = True
                        End If
                    End If

                    'Perform void/release
                    If New GuardianServer.VoidTransaction(_deviceRequestHandler, _guardianConfig, _guardianConfig.CommonConfig.TillInformation, Nothing).ProcessRequest(tranInfo, False, False) <> 0 Then
                        'Void/reversal failed, populate error response object and exit.
                        PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageTransactionNotFound, OracleUtils.OracleResponseCode.TransactionNotFound)
                        proceed = False
                        Exit Try
                    End If

                    'Void success, return current trasactioninfo to the http server
                    tranInfo.UniqueClientReference = reversalOriginalOpiSequenceNumber
                    proceed = True

                ' Reached by Sale, SaleWithCash, Refund, PreAuthorisation, Topup and Checkout.
                Case Else

                    Dim integratedTransaction As GuardianServer.FullyIntegratedTransaction
                    integratedTransaction = New GuardianServer.FullyIntegratedTransaction(_deviceRequestHandler, Nothing, _guardianConfig, _guardianConfig.CommonConfig.TillInformation, False, False)
                    If OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Topup Then
                        ' A top-up asks the engine to cancel pre-authorisations only when
                        ' NewIncrementalAuth is exactly "1".
                        If opiRequest.NewIncrementalAuth = "1" Then
                            tranInfo.CancelPreauths = True
                        End If
                    End If
                    ' The engine's own error message is passed on and becomes "TRANSACTION
                    ' ABORTED" if it is empty.
                    If integratedTransaction.ProcessTransaction(tranInfo, False, False) <> 0 Then
                        'Transaction failed, populate error response object and exit.
                        PopulateOpiErrorResponseObject(opiRequest, opiResponse, integratedTransaction.ErrorInformation.ErrorMessage, OracleUtils.OracleResponseCode.GeneralError)
                        proceed = False
                        Exit Try
                    Else
                        'Transaction success - set the relevant fields which need to be sent back to the client (in case of Sale, Refund and Preauth) 
                        Select Case tranInfo.CurrentTransactionState
                            ' Declined results are stored too, but a later reversal accepts the
                            ' stored record only in the Authorised state.
                            Case TransactionInfo.TransactionState.Approved, TransactionInfo.TransactionState.Declined, TransactionInfo.TransactionState.Authorised
                                'Store reference and OPI sequence number in credit tran info file
                                StoreSequenceNumberAndTransactionReference(tranInfo)
                                proceed = True

                            ' Any other final state gets a system error and no mapped response.
                            Case Else
                                'Error - do nothing
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Unexpected transaction state", 0, New ErrorInfo)
                                PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
                                proceed = False
                        End Select
                    End If
            End Select

            'Transaction (other than a void/release) was successful, return current trasactioninfo to the http server
            If proceed Then
                'Convert transactioninfo object to response object
                PopulateOpiResponseObject(opiRequest, opiResponse, tranInfo)
            End If

        Catch ex As Exception
            ' The exception is only logged; the caller still receives the partly filled response.
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try

        Return opiResponse
    End Function


    ''' <summary>
    ''' Answers a bulk PAN/token request by sending the cards to the token service in batches of
    ''' MaxPanTokens and merging every batch's results into one response. A failing batch sets an
    ''' error code and stops the loop, keeping cards from earlier batches; UpdateResponseCode then
    ''' leaves that code in place.
    ''' </summary>
    Public Function GetPanTokens(request As TokenRequest) As TokenResponse
        Dim response As New TokenResponse
        Dim maxPanTokens As Integer = 0
        Dim cardList As New List(Of CardInfo)
        Dim panTokenInfo As TokenInfo
        Dim panTokenService As GuardianServer.BulkPanTokens
        Dim index As Integer
        ' Batches start at 0, MaxPanTokens, 2×MaxPanTokens and so on: 25 cards with a maximum of
        ' 10 are sent as 10, 10 and 5.
        Dim batchCount As Integer
        Dim cardCount As Integer

        Try
            'Check if requestobject has been passed
            If (request Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo)
                PopulatePanTokenErrorResponseObject(request, response, ErrorMessageSystemError, OracleUtils.OraclePanTokenResponseCode.SystemError)
                Exit Try
            End If

            'Check if maximum number in a bulk pan/token request is defined
            If _guardianConfig.ServerConfig.MaxPanTokens = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Maximum number of Pantokens not defined", 0, New ErrorInfo)
                PopulatePanTokenErrorResponseObject(request, response, ErrorMessageSystemError, OracleUtils.OraclePanTokenResponseCode.SystemError)
                Exit Try
            End If

            'Start the transaction
            panTokenService = New GuardianServer.BulkPanTokens(_guardianConfig)

            'Get Payrouter connection
            If panTokenService.CreatePayrouterConnection() <> 0 Then
                ' Nothing has been sent yet, so the response holds only this error.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed connecting to Payrouter", 0, New ErrorInfo)
                PopulatePanTokenErrorResponseObject(request, response, ResponseTextError, OracleUtils.OraclePanTokenResponseCode.GeneralError)
                Exit Try
            End If

            'Determine total number of Tokens requested
            cardCount = request.CardInfoList.Count

            'Retrieve maximum tokens per payrouter request
            maxPanTokens = _guardianConfig.ServerConfig.MaxPanTokens

            'Calculate total number of batches to send to Guardian Payrouter
            For index = 0 To (cardCount - 1) Step maxPanTokens
                'Retrieve batch from card list
                cardList = request.CardInfoList.Skip(index).Take(maxPanTokens).ToList()

                'Populate the tokeninfo object with data received from the host.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Populating Token Info with Incoming Request")
                ' A fresh TokenInfo per batch keeps one batch's PAN list from being resent with
                ' the next.
                panTokenInfo = New TokenInfo
                If PopulateTokenInfoObject(request, cardList, panTokenInfo) Then
                    'Conversion to tokeninfo object failed, populate error response object and exit.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Converting request object to token info object failed", 0, New ErrorInfo)
                    PopulatePanTokenErrorResponseObject(request, response, ErrorMessageSystemError, OracleUtils.OraclePanTokenResponseCode.SystemError)
                    Exit For
                End If
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Populating Token Info Successful")

                'Send tokeninfo object to Payrouter
                If Not panTokenService.GetBulkPanTokens(panTokenInfo) Then
                    'Unable to get pantokens from payrouter, generate error response
                    PopulatePanTokenErrorResponseObject(request, response, ResponseTextError, OracleUtils.OraclePanTokenResponseCode.GeneralError)
                    Exit For
                End If

                'Convert tokeninfo object to response object
                If PopulatePantokenResponseObject(request, response, panTokenInfo) Then
                    'Conversion to response object failed, populate error response object and exit.
                    PopulatePanTokenErrorResponseObject(request, response, ResponseTextError, OracleUtils.OraclePanTokenResponseCode.GeneralError)
                    Exit For
                End If

            Next

            'Determine if the transaction was executed without errors
            UpdateResponseCode(request, response)

            'End the transaction
            panTokenService.EndTransaction()

        Catch ex As Exception
            ' The exception is only logged and the response built so far is returned.
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try

        Return response
    End Function


    ''' <summary>
    ''' Answers device requests raised by the engine during a transaction. Customer selection gets
    ''' answer 0, and a merchant receipt print request stores its lines for
    ''' PopulateOpiResponseObject; customer receipts come from tranInfo instead. Every request,
    ''' handled or not, is marked successful and sent so the engine carries on.
    ''' </summary>
    Public Function DeviceRequestHandler(ByRef requestDetails As RequestDetails) As RequestDetails
        Try

            Select Case requestDetails.TypeofRequest
                Case RequestConstants.RequestType.RequestCustomerSelection
                    'Management Functions text is returned to guardian as there is no what to respond through OCPI.
                    requestDetails.QuestionResponse = 0

                Case RequestConstants.RequestType.PrintReceipt
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, " Print receipt")
                    ' Only merchant prints are kept, and each one replaces any lines stored
                    ' earlier in the same transaction.
                    If requestDetails.MerchantReceipt Then
                        _merchantReceipt = requestDetails.ReceiptTextLines
                    End If

            End Select

            requestDetails.Success = True
            requestDetails.RequestSuccessfullySent = True

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try
        Return requestDetails
    End Function
    ''' <summary>
    ''' Reads the value straight from the listener created by StartServer.
    ''' </summary>
    Public ReadOnly Property IsTransactionInProgress As Boolean
        Get
            Return _oracleOPIServer.IsTransactionInProgress
        End Get
    End Property

End Class
