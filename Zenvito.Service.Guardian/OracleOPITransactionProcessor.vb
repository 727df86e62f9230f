' Connects an HTTP listener to the card-payment engine, turning incoming payment and card-token
' requests into engine calls and engine results back into response objects. StartServer builds an
' OracleOPIServer and hands it ProcessTransaction and GetPanTokens as callbacks, so every request
' enters through one of those two public functions. ProcessTransaction creates a fresh
' NonGuiTransaction per request, held in _guardianProcessor, fills a TransactionInfo from the
' request, and runs reversal, void/refund, or enquiry plus authorisation. After each authorisation
' it writes a one-line sequence file that a later reversal reads back. GetPanTokens splits card
' lists into chunks of the configured maximum and merges each chunk's results into one response.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.GuardianServer
Imports Zenvito.Library.OracleOPI
Imports Zenvito.Library.TransactionData

''' <summary>
''' Helper routines that return Integer follow one convention: 0 means success and 1 means failure,
''' with the reason written to the log rather than returned.
''' </summary>
Public Class OracleOPITransactionProcessor


    ''' <summary>
    ''' Configuration passed to the constructor; every other member reads server, merchant and
    ''' receipt settings from it, so it must be non-null before StartServer or any request arrives.
    ''' </summary>
    Private _guardianConfig As GuardianConfig
    ''' <summary>
    ''' Created by StartServer; StopServer and IsTransactionInProgress depend on it having been set.
    ''' </summary>
    Private _oracleOPIServer As OracleOPIServer
    Private _oracleOPIParameters As OracleOPIParameters
    ''' <summary>
    ''' Replaced by a new engine instance on every ProcessTransaction call and read again by
    ''' EndTransaction on a background thread, so it always refers to the most recent request's
    ''' engine.
    ''' </summary>
    Private _guardianProcessor As NonGuiTransaction

    Private Const ErrorMessageSystemError As String = "SYSTEM ERROR"
    Private Const ErrorMessageTransactionNotFound As String = "TRANSACTION NOT FOUND"

    ''' <summary>
    ''' The file sits in the folder parsed from ConfigFileLocation and holds the reference, client
    ''' sequence number and state of the last authorisation attempt.
    ''' </summary>
    Private Const SequenceNumberFileName As String = "sequencenumber.txt"

    Private Const ResponseTextApproved As String = "Approved"
    Private Const ResponseTextPartialApproved As String = "Approved for Partial"
    Private Const ResponseTextError As String = "Error"

    Public Sub New(guardianConfig As GuardianConfig)
        _guardianConfig = guardianConfig
    End Sub

    ''' <summary>
    ''' Writes one comma-separated line of transaction reference, client sequence number and
    ''' transaction state so a later reversal can be matched against it. For example, reference 1234
    ''' and sequence 56 give a line beginning "1234,56,". Returns 1 if transInfo is null or the file
    ''' cannot be opened, otherwise 0; callers ignore the result.
    ''' </summary>
    Private Function StoreSequenceNumberAndTransactionReference(transInfo As TransactionInfo) As Integer

        Dim functionReturnValue As Integer = 1

        If transInfo Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Return functionReturnValue
        End If

        Dim sequenceFile As New FileSystem
        Dim fileHandle As Integer = 0
        Dim filenameAndPath As String = Concatenate(FileSystem.ParsePath(_guardianConfig.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows), SequenceNumberFileName)
        ' The open mode creates the file on first use, so no setup step has to create it before
        ' the first authorisation.
        fileHandle = sequenceFile.OpenFile(filenameAndPath, FileSystem.OpenFileMode.Create_New_If_None_Exists_Else_Open_For_Writing)
        If fileHandle <= 0 Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Failed opening file", filenameAndPath), 0, New ErrorInfo)
            Return functionReturnValue
        End If
        sequenceFile.WriteLineToFile(fileHandle, Concatenate(transInfo.TransactionReference, ",", transInfo.UniqueClientReference, ",", transInfo.CurrentTransactionState))
        sequenceFile.CloseFile(fileHandle)
        functionReturnValue = 0

        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Reads the first line of the sequence file and accepts it only if it has at least three
    ''' fields, numeric reference and sequence fields, a sequence equal to the incoming
    ''' UniqueClientReference, and a state equal to Authorised. Only then is
    ''' transInfo.TransactionReference set from the first field. For example, the line
    ''' "1234,56,&lt;state&gt;" with an incoming sequence of "56" and an authorised state yields
    ''' reference 1234, while an incoming "57" fails. The result is a reversal that can target only
    ''' the most recent stored authorisation.
    ''' </summary>
    Private Function GetSequenceNumberAndTransactionReference(ByRef transInfo As TransactionInfo) As Integer

        Dim functionReturnValue As Integer = 1

        If transInfo Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Return functionReturnValue
        End If

        Dim sequenceFile As New FileSystem
        Dim fileHandle As Integer = 0
        Dim filenameAndPath As String = Concatenate(FileSystem.ParsePath(_guardianConfig.ServerConfig.ConfigFileLocation, FileSystem.OS.Windows), SequenceNumberFileName)
        Dim currentLine As String = ""
        Dim fieldArray(-1) As String
        fileHandle = sequenceFile.OpenFile(filenameAndPath, FileSystem.OpenFileMode.Open_For_Reading)
        If fileHandle <= 0 Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Failed opening file", filenameAndPath), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        sequenceFile.ReadLineFromFile(fileHandle, currentLine)
        sequenceFile.CloseFile(fileHandle)

        ' Extra fields beyond the third are ignored; only the count check below guards the
        ' indexing.
        fieldArray = BreakoutListOfFieldValues(currentLine, ",")
        If fieldArray.Length < 3 Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Invalid number of fields in sequence number file record [", currentLine, "]"), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        If fieldArray(0).Length = 0 Or Not IsNumeric(fieldArray(0)) Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Invalid transaction reference in sequence number file record [", fieldArray(0), "]"), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        If fieldArray(1).Length = 0 Or Not IsNumeric(fieldArray(1)) Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Invalid OPI sequence number in sequence number file record [", fieldArray(1), "]"), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        ' This is a string comparison, so "056" and "56" do not match even though both are
        ' numeric.
        If fieldArray(1) <> transInfo.UniqueClientReference Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Incoming OPI sequence number does not match OPI sequence number found in sequence number file record [Incoming=", transInfo.UniqueClientReference, ", stored=", fieldArray(1), "]"), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        If fieldArray(2).Length = 0 Or Not IsNumeric(fieldArray(2)) Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Invalid transaction status in sequence number file record [", fieldArray(2), "]"), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        ' A stored Failed or Declined state also ends here, because
        ' StoreSequenceNumberAndTransactionReference writes those states too.
        If CInt(fieldArray(2)) <> TransactionInfo.TransactionState.Authorised Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Transaction is not in authorised state in sequence number file record [", fieldArray(2), "]"), 0, New ErrorInfo)
            Return functionReturnValue
        End If

        transInfo.TransactionReference = ConvertToInt(fieldArray(0))

        functionReturnValue = 0

        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Maps the request onto transInfo: mode, merchant currency and the request's sequence number
    ''' are always set. The amount and any reference or type are then set according to the request's
    ''' transaction type. SaleWithCash and unknown types leave the return value at 1, which
    ''' ProcessTransaction turns into a system-error response.
    ''' </summary>
    Private Function PopulateTransactionInfoObject(opiRequest As TransactionRequest, ByRef transInfo As TransactionInfo) As Integer

        Dim functionReturnValue As Integer = 1

        If opiRequest Is Nothing Or transInfo Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Return functionReturnValue
        End If

        transInfo.TransMode = TransactionInfo.TransactionMode.AttendedRetail
        transInfo.CurrencyCode = _guardianConfig.ServerConfig.MerchantsCurrency
        ' The sequence number is copied before the type switch because the Reversal branch
        ' compares it against the stored value.
        transInfo.UniqueClientReference = opiRequest.SequenceNo

        Select Case OracleUtils.GetTransactionTypeId(opiRequest)

            Case OracleUtils.OracleTransactionType.Sale
                transInfo.TransType = TransactionInfo.TransactionType.Sale
                transInfo.TransactionAmount = opiRequest.TransAmount
                functionReturnValue = 0
                Exit Select

            Case OracleUtils.OracleTransactionType.SaleWithCash
                Log(ApplicationLog.LogFileSeverity.Severity_Error, "Sale With Cash transaction type not supported", 0, New ErrorInfo)
                Exit Select

            ' Void and refund take the original transaction's reference from OriginalRRN; a
            ' non-numeric value becomes whatever ConvertToInt yields.
            Case OracleUtils.OracleTransactionType.Void, OracleUtils.OracleTransactionType.Refund
                transInfo.TransactionReference = ConvertToInt(opiRequest.OriginalRRN)
                transInfo.TransactionAmount = opiRequest.TransAmount
                functionReturnValue = 0
                Exit Select

            ' A reversal does not carry its own reference; it is recovered from the sequence file,
            ' which also fills TransactionReference through the ByRef parameter.
            Case OracleUtils.OracleTransactionType.Reversal
                If GetSequenceNumberAndTransactionReference(transInfo) <> 0 Then
                    Log(ApplicationLog.LogFileSeverity.Severity_Error, "Failed matching incoming OPI serquence number against store value for reversal", 0, New ErrorInfo)
                    Exit Select
                End If

                transInfo.TransactionAmount = opiRequest.TransAmount
                functionReturnValue = 0
                Exit Select

            Case OracleUtils.OracleTransactionType.PreAuth
                transInfo.TransType = TransactionInfo.TransactionType.PreAuth
                transInfo.TransactionAmount = opiRequest.TransAmount
                functionReturnValue = 0
                Exit Select

            Case Else
                Log(ApplicationLog.LogFileSeverity.Severity_Error, Concatenate("Unknown Opi transaction type [", opiRequest.TransType, "]"), 0, New ErrorInfo)
                Exit Select

        End Select

        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Copies one chunk of request cards into tokenData's PAN list, first setting Enquire or Add
    ''' from the request type; any other type leaves TransType as it was. A non-empty token, PAN or
    ''' expiry date that is not numeric stops the loop and returns 1. Cards before the bad one have
    ''' already been added to tokenData, but the caller discards tokenData on failure. Empty fields
    ''' are allowed through.
    ''' </summary>
    Private Function PopulateTokenInfoObject(request As TokenRequest, cardList As List(Of CardInfo), ByRef tokenData As TokenInfo) As Integer

        Dim functionReturnValue As Integer = 1
        Dim errorFlag As Boolean = False

        If cardList Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Return functionReturnValue
        End If

        Dim panTransactionType = OracleUtils.GetPanTransactionTypeId(request)

        Select Case panTransactionType
            Case OracleUtils.OraclePanTokenTransactionType.EnquireCards
                tokenData.TransType = TokenInfo.TransactionType.Enquire
                Exit Select

            Case OracleUtils.OraclePanTokenTransactionType.AddCard
                tokenData.TransType = TokenInfo.TransactionType.Add
                Exit Select
        End Select

        For Each card In cardList
            If card.TransToken <> "" AndAlso Not IsNumeric(card.TransToken) Then
                errorFlag = True
            End If
            If card.PAN <> "" AndAlso Not IsNumeric(card.PAN) Then
                errorFlag = True
            End If
            If card.ExpiryDate <> "" AndAlso Not IsNumeric(card.ExpiryDate) Then
                errorFlag = True
            End If
            ' errorFlag is never reset, so the first invalid card ends processing of the whole
            ' chunk.
            If errorFlag Then
                Exit For
            End If

            Dim panEntry = New PanInfo()
            panEntry.Record = card.Record
            panEntry.Token = card.TransToken
            ' The card's IssuerId is stored as the scheme id; PopulatePantokenResponseObject
            ' converts it back to a scheme string for the response.
            panEntry.CardSchemeId = card.IssuerId
            panEntry.PAN = card.PAN
            panEntry.ExpiryDate = card.ExpiryDate
            tokenData.AddToPanList(panEntry)
        Next
        If errorFlag = False Then
            functionReturnValue = 0
        End If
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Fills the minimal error response: the request's sequence number and type, a mapped response
    ''' code and the message. An empty message is replaced with "TRANSACTION ABORTED" so the
    ''' response text is never blank.
    ''' </summary>
    Private Sub PopulateOpiErrorResponseObject(opiRequest As TransactionRequest, ByRef opiResponse As TransactionResponse, errorMessage As String, responseCode As OracleUtils.OracleResponseCode)

        If opiResponse Is Nothing Or errorMessage Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        End If

        opiResponse.SequenceNo = opiRequest.SequenceNo
        opiResponse.TransType = opiRequest.TransType
        opiResponse.RespCode = OracleUtils.GetResponseCode(responseCode)
        If errorMessage.Length = 0 Then
            errorMessage = "TRANSACTION ABORTED"
        End If
        opiResponse.RespText = errorMessage

    End Sub


    ''' <summary>
    ''' Builds the success response from the engine's results. Reversals get a short response with
    ''' the code always Approved. Other types get a transaction-type string, swapped expiry date,
    ''' card scheme, entry mode, response code from the final state, offline flag, masked PAN, codes
    ''' and ids, and receipt print data. Null inputs fall back to a system-error response instead.
    ''' </summary>
    Private Sub PopulateOpiResponseObject(opiRequest As TransactionRequest, ByRef opiResponse As TransactionResponse, transInfo As TransactionInfo, merchantReceipt As String)

        If opiResponse Is Nothing Or transInfo Is Nothing Or merchantReceipt Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            PopulateOpiErrorResponseObject(opiRequest, opiResponse, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
            Exit Sub

        End If

        Dim objPadExtract As New PadExtract
        Dim receiptText As New Text.StringBuilder("")

        Dim printMerchantReceipt As Boolean = False
        Dim printCustomerReceipt As Boolean = False

        opiResponse.SequenceNo = transInfo.UniqueClientReference
        ' The numeric reference is padded to 12 characters by PadExtract using its Left padding
        ' type.
        opiResponse.RRN = objPadExtract.PadString(CStr(transInfo.TransactionReference), PadExtract.PaddingType.Left, 12)

        ' A reversal returns early with only type, code, text and offline flag set; no card,
        ' receipt or entry-mode data is added. Its offline flag uses literal "Y"/"N" and tests
        ' Host_OffLine, unlike the Guardian_OffLine test used further down.
        If OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Reversal Then
            opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Reversal)
            opiResponse.RespCode = OracleUtils.GetResponseCode(OracleUtils.OracleResponseCode.Approved)
            opiResponse.RespText = transInfo.AuthorisationMessage

            If transInfo.AuthSource = TransactionInfo.AuthorisationSource.Host_OffLine Then
                opiResponse.OfflineFlag = "Y"
            Else
                opiResponse.OfflineFlag = "N"
            End If
            Exit Sub

        End If

        ' Void and refund are identified from the request because PopulateTransactionInfoObject
        ' does not set TransType for them; for other requests the engine's TransType decides, with
        ' anything unrecognised reported as a Sale.
        If OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Void Then
            opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Void)

        ElseIf OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Refund Then
            opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Refund)

        Else
            Select Case transInfo.TransType
                Case TransactionInfo.TransactionType.PreAuth
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.PreAuth)
                    Exit Select

                Case TransactionInfo.TransactionType.CashOut
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.SaleWithCash)
                    Exit Select

                Case Else
                    opiResponse.TransType = OracleUtils.GetTransactionTypeString(OracleUtils.OracleTransactionType.Sale)
                    Exit Select
            End Select
        End If

        ' Swaps the two-character halves of the first four characters: "2612" becomes "1226".
        ' Shorter or empty values produce an empty expiry date.
        If transInfo.ExpiryDate.Length >= 4 Then
            opiResponse.ExpiryDate = Concatenate(transInfo.ExpiryDate.Substring(2, 2), transInfo.ExpiryDate.Substring(0, 2))
        Else
            opiResponse.ExpiryDate = ""
        End If
        opiResponse.IssuerId = OracleUtils.GetCardschemeString(transInfo.CardScheme)

        ' Contactless with no cardholder verification is tested first, so it overrides the
        ' data-entry type. Chip, magnetic stripe and wave follow. Only when none of these match
        ' does the verification method choose Manual, EMV, PIN entry or NA.
        If transInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.Contactless_NoCvm Then

            opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Contactless_NoCvm)

        ElseIf transInfo.DataEntry = TransactionInfo.DataEntryType.Emv_Chip Then

            opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Chip)

        ElseIf transInfo.DataEntry = TransactionInfo.DataEntryType.Magnetic_Stripe Then

            opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.MagStripe)

        ElseIf transInfo.DataEntry = TransactionInfo.DataEntryType.Wave Then

            opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Wave)

        Else

            Select Case transInfo.CustomerVerificationMethod
                Case TransactionInfo.CustomerVerification.Manual
                    opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.Manual)
                    Exit Select

                Case TransactionInfo.CustomerVerification.EMV
                    opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.EMV)
                    Exit Select

                Case TransactionInfo.CustomerVerification.Pinpad_PinEntry
                    opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.PinEntry)
                    Exit Select

                Case Else
                    opiResponse.EntryMode = OracleUtils.GetDataEntryString(OracleUtils.OracleDataEntry.NA)
                    Exit Select
            End Select

        End If

        ' Authorised and Completed both count as approved; any other state, such as Declined or
        ' Failed from ProcessTransaction's authorisation step, is sent as Failure while still
        ' carrying the card details.
        Select Case transInfo.CurrentTransactionState

            Case TransactionInfo.TransactionState.Authorised, TransactionInfo.TransactionState.Completed

                opiResponse.RespCode = OracleUtils.GetResponseCode(OracleUtils.OracleResponseCode.Approved)
                Exit Select

            Case Else
                opiResponse.RespCode = OracleUtils.GetResponseCode(OracleUtils.OracleResponseCode.Failure)
                Exit Select

        End Select

        opiResponse.RespText = transInfo.AuthorisationMessage

        Select Case transInfo.AuthSource
            Case TransactionInfo.AuthorisationSource.Guardian_OffLine
                opiResponse.OfflineFlag = OracleUtils.GetOfflineModeString(OracleUtils.OracleOfflineMode.Offline)
                Exit Select

            Case Else
                opiResponse.OfflineFlag = OracleUtils.GetOfflineModeString(OracleUtils.OracleOfflineMode.NotOffline)
                Exit Select

        End Select

        opiResponse.TransToken = transInfo.Token
        ' The PAN is passed through ObscureData.ObscureCardNumber with an argument of 4 rather
        ' than sent in full.
        opiResponse.PAN = ObscureData.ObscureCardNumber(transInfo.CardNumber, 4)
        opiResponse.AuthCode = transInfo.AuthorisationCode
        opiResponse.MerchantId = transInfo.MerchantNumber
        opiResponse.TerminalId = transInfo.TerminalId
        opiResponse.OtherAmount = transInfo.GratuityAmount

        ' Each final state selects a pair of receipt types for the merchant and customer copies; a
        ' state other than these three leaves both flags False, so no print data is produced.
        If transInfo.CurrentTransactionState = TransactionInfo.TransactionState.Completed Then
            printMerchantReceipt = GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, transInfo, GuardianServerUtils.ReceiptType.NonARQCManualTransaction)
            printCustomerReceipt = GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, transInfo, GuardianServerUtils.ReceiptType.NonARQCManualTransactionCustomer)
        ElseIf transInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined Then
            printMerchantReceipt = GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, transInfo, GuardianServerUtils.ReceiptType.Cashout_DeclinedSignature)
            printCustomerReceipt = GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, transInfo, GuardianServerUtils.ReceiptType.Cashout_Declined)
        ElseIf transInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
            printMerchantReceipt = GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, transInfo, GuardianServerUtils.ReceiptType.Cashout_Failed)
            printCustomerReceipt = GuardianServerUtils.IsReceiptPrintingRequired(_guardianConfig, transInfo, GuardianServerUtils.ReceiptType.CashoutAuthorisationError)
        End If
        Log(ApplicationLog.LogFileSeverity.Severity_Info, Concatenate("Print Merchant Receipt=", printMerchantReceipt, ", Print Customer Receipt=", printCustomerReceipt))

        ' Line breaks become "#" and the merchant copy is followed by "@". For example, a merchant
        ' receipt "A" LfCr "B" and a customer receipt "C" give "A#B@C". An empty merchant receipt
        ' is skipped along with its "@" separator.
        If printMerchantReceipt = True AndAlso merchantReceipt.Length > 0 Then
            receiptText.Append(merchantReceipt.Replace(AsciiCharacter.LfCr, "#"))
            receiptText.Append("@")
        End If

        If printCustomerReceipt = True Then
            receiptText.Append(transInfo.CustomerReceipt.Replace(AsciiCharacter.LfCr, "#"))
        End If

        opiResponse.PrintData = receiptText.ToString

    End Sub

    ''' <summary>
    ''' Appends one chunk's token results to the response and copies the request's sequence number
    ''' and type each time, so repeated calls across chunks accumulate cards in one response.
    ''' Entries lacking either a token or a PAN are dropped, so the response can list fewer cards
    ''' than were requested. For enquiries the PAN is masked with ObscureCardNumber and 4; for adds
    ''' it is returned as held.
    ''' </summary>
    Private Function PopulatePantokenResponseObject(request As TokenRequest, ByRef response As TokenResponse, tokenData As TokenInfo) As Integer

        Dim functionReturnValue As Integer = 1

        If request Is Nothing Or tokenData Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Return functionReturnValue
        End If
        response.SequenceNo = request.SequenceNo
        response.TransType = request.TransType

        For Each panEntry In tokenData.PanList
            If panEntry.Token <> "" And panEntry.PAN <> "" Then
                Dim card = New CardInfo()
                card.Record = panEntry.Record
                card.TransToken = panEntry.Token
                card.IssuerId = OracleUtils.GetCardschemeStringFromCardSchemeId(ConvertToInt(panEntry.CardSchemeId))
                If tokenData.TransType = TokenInfo.TransactionType.Enquire Then
                    'Oracle may send a request back when doing enquiry and may expect obscured PAN in response
                    card.PAN = ObscureData.ObscureCardNumber(panEntry.PAN, 4)
                Else
                    card.PAN = panEntry.PAN
                End If
                card.ExpiryDate = panEntry.ExpiryDate
                response.AddToCardInfo(card)
            End If
        Next

        functionReturnValue = 0
        Return functionReturnValue

    End Function

    ''' <summary>
    ''' Sets the token error fields on the shared response. Cards already added from earlier chunks
    ''' stay in CardInfoList, but the RespCode set here stops UpdateResponseCode from overriding the
    ''' error.
    ''' </summary>
    Private Sub PopulatePanTokenErrorResponseObject(request As TokenRequest, ByRef response As TokenResponse, errorMessage As String, responseCode As OracleUtils.OraclePanTokenResponseCode)

        If request Is Nothing Or errorMessage Is Nothing Then
            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        End If

        response.SequenceNo = request.SequenceNo
        response.TransType = request.TransType
        response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(responseCode)
        response.RespText = errorMessage
    End Sub

    ''' <summary>
    ''' Runs only when no error path has set RespCode. It compares result and request card counts:
    ''' with 10 requested, 0 returned gives ForcedConnectionAbort/"Error", 7 gives
    ''' PartiallySuccessful, and 10 gives Successful.
    ''' </summary>
    Private Sub UpdateResponseCode(request As TokenRequest, ByRef response As TokenResponse)
        If response.RespCode = "" Then 'No errors occurred. Partial or full response
            If response.CardInfoList.Count = 0 Then
                response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.ForcedConnectionAbort)
                response.RespText = ResponseTextError
            ElseIf response.CardInfoList.Count < request.CardInfoList.Count Then
                response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.PartiallySuccessful)
                response.RespText = ResponseTextPartialApproved
            Else
                response.RespCode = OracleUtils.GetOraclePanTokenResponseCode(OracleUtils.OraclePanTokenResponseCode.Successful)
                response.RespText = ResponseTextApproved
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on a background thread started by ProcessTransaction; it ends whichever engine instance
    ''' _guardianProcessor holds when the thread runs.
    ''' </summary>
    Private Sub EndTransaction()
        If _guardianProcessor IsNot Nothing Then
            _guardianProcessor.EndTransaction()
        End If
    End Sub

    ''' <summary>
    ''' Must run before any request can arrive, because it creates the listener and registers
    ''' ProcessTransaction and GetPanTokens as its handlers. The log path is the configured location
    ''' and file name joined with no separator, so the location needs its own trailing separator.
    ''' </summary>
    Public Sub StartServer()

        _oracleOPIParameters = New OracleOPIParameters()
        _oracleOPIParameters.LogFile = _guardianConfig.ServerConfig.LogFileLocation & _guardianConfig.ServerConfig.LogFileName
        _oracleOPIParameters.Prefix = _guardianConfig.ServerConfig.Prefix
        ' The client-certificate option is driven by the GetBulkTokens configuration setting
        ' rather than a setting of its own.
        _oracleOPIParameters.ClientCertificateEnabled = _guardianConfig.ServerConfig.GetBulkTokens

        _oracleOPIServer = New OracleOPIServer(_oracleOPIParameters, AddressOf ProcessTransaction, AddressOf GetPanTokens)
        _oracleOPIServer.StartHTTPListener()

    End Sub


    ''' <summary>
    ''' Does nothing if StartServer was never called.
    ''' </summary>
    Public Sub StopServer()
        If _oracleOPIServer IsNot Nothing Then
            _oracleOPIServer.StopHTTPListener()
        End If
    End Sub

    ''' <summary>
    ''' Handles one payment request and always returns a response object; exceptions are logged and
    ''' the response is returned as filled so far. The flow runs in order: start the engine,
    ''' populate transInfo, then branch. Reversal uses the stored sequence file, void/refund calls
    ''' VoidTransaction, and any other type goes through card enquiry then authorisation and
    ''' confirmation. The success flag decides whether the full response or the error response
    ''' already written is returned.
    ''' </summary>
    Public Function ProcessTransaction(opiRequest As TransactionRequest) As TransactionResponse

        Dim response As New TransactionResponse

        Try

            If opiRequest Is Nothing Then
                Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
                ' With a null request the error builder reads the request's fields and throws; the
                ' Catch below logs it and the empty response is returned.
                PopulateOpiErrorResponseObject(opiRequest, response, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
                Return response
            End If

            Dim success As Boolean = True

            Dim transInfo As New TransactionInfo

            Dim customerReference As String = ""

            ' A new engine is created per request and stored in the shared field, replacing the
            ' previous one that EndTransaction may still be closing.
            _guardianProcessor = New NonGuiTransaction(_guardianConfig, _guardianConfig.CommonConfig.TillInformation)
            If _guardianProcessor.StartTransaction() <> Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_SUCCESS Then
                Log(ApplicationLog.LogFileSeverity.Severity_Error, "Failed starting OPI transaction", 0, New ErrorInfo)
                ' Failure to start is reported with the InTransactionAlready code and the engine's
                ' own error message.
                PopulateOpiErrorResponseObject(opiRequest, response, _guardianProcessor.ErrorMessage, OracleUtils.OracleResponseCode.InTransactionAlready)
                success = False
            Else

                ' POPULATE TRANSACTIONINFO OBJECT TO PASS TO PROCESS FUNCTIONS

                Log(ApplicationLog.LogFileSeverity.Severity_Info, "Populating Transaction Info with Incoming Request")
                If PopulateTransactionInfoObject(opiRequest, transInfo) <> 0 Then
                    Log(ApplicationLog.LogFileSeverity.Severity_Error, "Converting request object to transaction info object failed", 0, New ErrorInfo)
                    PopulateOpiErrorResponseObject(opiRequest, response, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
                    success = False
                Else

                    Log(ApplicationLog.LogFileSeverity.Severity_Info, "Populating Transaction Info Successful")

                    Log(ApplicationLog.LogFileSeverity.Severity_Info, "Transaction type " + opiRequest.TransType)

                    ' VOID OR REVERSAL
                    If OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Reversal Then
                        If _guardianProcessor.ReverseTransaction(transInfo) = False Then
                            ' ERROR MESSAGE DISPLAY
                            PopulateOpiErrorResponseObject(opiRequest, response, ErrorMessageTransactionNotFound, OracleUtils.OracleResponseCode.TransactionToBeVoidedOrRefundedNotFound)
                            success = False
                        Else
                            success = True
                        End If
                    ElseIf OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Void Or OracleUtils.GetTransactionTypeId(opiRequest) = OracleUtils.OracleTransactionType.Refund Then
                        ' The client reference is blanked while VoidTransaction runs and restored
                        ' only on success; on failure the error response takes its sequence number
                        ' from the request instead.
                        customerReference = transInfo.UniqueClientReference
                        transInfo.UniqueClientReference = ""
                        If _guardianProcessor.VoidTransaction(transInfo) = False Then
                            ' ERROR MESSAGE DISPLAY
                            PopulateOpiErrorResponseObject(opiRequest, response, ErrorMessageTransactionNotFound, OracleUtils.OracleResponseCode.TransactionToBeVoidedOrRefundedNotFound)
                            success = False
                        Else
                            transInfo.UniqueClientReference = customerReference
                            success = True
                        End If
                    Else

                        ' ENQUIRY
                        Log(ApplicationLog.LogFileSeverity.Severity_Info, "Card Enquiry")
                        ' TRANSACTION_RETRY only logs and leaves success True, so authorisation
                        ' proceeds; only TRANSACTION_FAILURE stops here, with CancelledByCustomer
                        ' choosing between two error codes.
                        Select Case _guardianProcessor.CardEnquiry(transInfo, Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_DATAENTRY.All, False, False)
                            Case Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_RETRY
                                Log(ApplicationLog.LogFileSeverity.Severity_Info, "Card enquiry returned magstripe fallback")
                                Exit Select
                            Case Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_FAILURE
                                Log(ApplicationLog.LogFileSeverity.Severity_Info, "Card enquiry returned failure")
                                ' ERROR MESSAGE DISPLAY
                                If _guardianProcessor.CancelledByCustomer = True Then
                                    PopulateOpiErrorResponseObject(opiRequest, response, _guardianProcessor.ErrorMessage, OracleUtils.OracleResponseCode.CancelledByCustomer)
                                Else
                                    PopulateOpiErrorResponseObject(opiRequest, response, _guardianProcessor.ErrorMessage, OracleUtils.OracleResponseCode.InTransactionAlready)
                                End If

                                success = False
                                Exit Select
                            Case Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_SUCCESS
                                Exit Select
                            Case Zenvito.Library.GuardianServer.GuardianServerConstants.ARQC_SUCCESS
                                Exit Select
                        End Select

                        Log(ApplicationLog.LogFileSeverity.Severity_Info, "Continue transaction " & success)

                        If success = True Then

                            ' AUTHORISATION

                            Log(ApplicationLog.LogFileSeverity.Severity_Info, "Authorise Transaction")
                            ' Only TRANSACTION_SUCCESS leads to confirmation; the final state then
                            ' decides how to confirm. Any other return value becomes an error
                            ' response using the engine's message.
                            Select Case _guardianProcessor.AuthoriseTransaction(transInfo)

                                Case Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_SUCCESS

                                    Select Case transInfo.CurrentTransactionState
                                        Case TransactionInfo.TransactionState.Authorised
                                            ' CONFIRM IMMEDIATELY
                                            _guardianProcessor.ConfirmTransaction(GuardianServerConstants.TRANSACTION_CONFIRMTYPE.SUCCESSFUL, _guardianProcessor.TransactionReference, "", transInfo)
                                            ' Stored after confirming so that a following reversal
                                            ' with the same sequence number can find this
                                            ' reference; the result of the store is not checked.
                                            StoreSequenceNumberAndTransactionReference(transInfo)

                                            ' Blocks this request's thread for five seconds before
                                            ' the response is built, and applies only to
                                            ' authorised transactions.
                                            Threading.Thread.Sleep(5000)
                                            Exit Select

                                        Case TransactionInfo.TransactionState.Failed, TransactionInfo.TransactionState.Declined
                                            ' CONFIRM IMMEDIATELY
                                            _guardianProcessor.ConfirmTransaction(GuardianServerConstants.TRANSACTION_CONFIRMTYPE.UNSUCCESSFUL, _guardianProcessor.TransactionReference, "", transInfo)
                                            ' Declined and failed results are also stored, but
                                            ' GetSequenceNumberAndTransactionReference rejects any
                                            ' state other than Authorised, so they cannot be
                                            ' reversed.
                                            StoreSequenceNumberAndTransactionReference(transInfo)
                                            Exit Select

                                        Case Else
                                            Log(ApplicationLog.LogFileSeverity.Severity_Error, "Unexpected transaction state", 0, New ErrorInfo)
                                            PopulateOpiErrorResponseObject(opiRequest, response, ErrorMessageSystemError, OracleUtils.OracleResponseCode.SystemError)
                                            success = False

                                    End Select

                                    Exit Select

                                Case Else
                                    Log(ApplicationLog.LogFileSeverity.Severity_Info, "Authorise transaction returned failure")
                                    PopulateOpiErrorResponseObject(opiRequest, response, _guardianProcessor.ErrorMessage, OracleUtils.OracleResponseCode.InTransactionAlready)
                                    success = False
                                    Exit Select

                            End Select

                        End If
                    End If
                End If

                ' The engine is ended on a separate thread while the response is built.
                ' PopulateOpiResponseObject therefore reads MerchantReceipt from an engine that
                ' may be closing at the same time.
                Dim t As New Threading.Thread(AddressOf EndTransaction)
                t.Start()
                If success = True Then
                    PopulateOpiResponseObject(opiRequest, response, transInfo, _guardianProcessor.MerchantReceipt)
                End If
            End If
        Catch ex As Exception
            LogException(ex, 0, New ErrorInfo)
        End Try
        Return response

    End Function

    ''' <summary>
    ''' Handles a card-token request by opening one bulk-token connection and sending the request's
    ''' cards in chunks no larger than MaxPanTokens. Each chunk's results are merged into a single
    ''' response, and the final status code is set at the end. Any failure in a chunk writes an
    ''' error code and stops further chunks. Earlier chunks' cards remain in the response.
    ''' </summary>
    Public Function GetPanTokens(request As TokenRequest) As TokenResponse

        Dim response As New TokenResponse

        Dim maxPanTokensAllowedPerRequest As Integer = 0
        Dim cardListToProcess As New List(Of CardInfo)

        Try
            If request Is Nothing Then
                Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo)
                PopulatePanTokenErrorResponseObject(request, response, ErrorMessageSystemError, OracleUtils.OraclePanTokenResponseCode.SystemError)
                Return response
            End If

            Dim tokenData As TokenInfo

            ' A zero maximum is rejected before the loop because it would be used as the loop
            ' step, and a step of zero would never advance i.
            If _guardianConfig.ServerConfig.MaxPanTokens = 0 Then
                Log(ApplicationLog.LogFileSeverity.Severity_Error, "Maximum number of Pantokens not defined", 0, New ErrorInfo)
                PopulatePanTokenErrorResponseObject(request, response, ErrorMessageSystemError, OracleUtils.OraclePanTokenResponseCode.SystemError)
                Return response
            End If

            Dim bulkTokensProcessor = New BulkPanTokens(_guardianConfig)

            If bulkTokensProcessor.CreatePayrouterConnection() <> Zenvito.Library.GuardianServer.GuardianServerConstants.TRANSACTION_SUCCESS Then
                Log(ApplicationLog.LogFileSeverity.Severity_Error, "Failed connecting to Payrouter", 0, New ErrorInfo)
                PopulatePanTokenErrorResponseObject(request, response, ResponseTextError, OracleUtils.OraclePanTokenResponseCode.ForcedConnectionAbort)
                Return response
            End If

            Dim requestedPanTokensCount = request.CardInfoList.Count
            maxPanTokensAllowedPerRequest = _guardianConfig.ServerConfig.MaxPanTokens

            ' With 25 cards and a maximum of 10, i takes 0, 10 and 20, giving chunks of 10, 10 and
            ' 5. With no cards the loop body never runs and UpdateResponseCode reports
            ' ForcedConnectionAbort.
            For i = 0 To requestedPanTokensCount - 1 Step maxPanTokensAllowedPerRequest
                '   We will split the card tokens on the max pantokens allowed per request and send individual requests to Edc in chunks of max pantokens
                cardListToProcess = request.CardInfoList.Skip(i).Take(maxPanTokensAllowedPerRequest).ToList

                Log(ApplicationLog.LogFileSeverity.Severity_Info, "Populating Token Info with Incoming Request")
                ' A fresh TokenInfo per chunk keeps one chunk's PAN list from being sent again
                ' with the next.
                tokenData = New TokenInfo()
                If PopulateTokenInfoObject(request, cardListToProcess, tokenData) <> 0 Then
                    Log(ApplicationLog.LogFileSeverity.Severity_Error, "Converting request object to token info object failed", 0, New ErrorInfo)
                    PopulatePanTokenErrorResponseObject(request, response, ErrorMessageSystemError, OracleUtils.OraclePanTokenResponseCode.SystemError)
                    Exit For
                End If
                Log(ApplicationLog.LogFileSeverity.Severity_Info, "Populating Token Info Successful")


                If bulkTokensProcessor.GetBulkPanTokens(tokenData) = False Then
                    PopulatePanTokenErrorResponseObject(request, response, ResponseTextError, OracleUtils.OraclePanTokenResponseCode.ForcedConnectionAbort)
                    Exit For
                End If

                If PopulatePantokenResponseObject(request, response, tokenData) <> 0 Then
                    PopulatePanTokenErrorResponseObject(request, response, ResponseTextError, OracleUtils.OraclePanTokenResponseCode.ForcedConnectionAbort)
                    Exit For
                End If
            Next
            ' Sets the overall success or partial code only after all chunks, comparing the merged
            ' card count with the request's total; the bulk-token connection is closed afterwards.
            UpdateResponseCode(request, response)
            bulkTokensProcessor.EndTransaction()

        Catch ex As Exception
            LogException(ex, 0, New ErrorInfo)
        End Try

        Return response

    End Function

    ''' <summary>
    ''' Reads the listener created by StartServer, so it needs StartServer to have run first.
    ''' </summary>
    Public ReadOnly Property IsTransactionInProgress As Boolean
        Get
            Return _oracleOPIServer.IsTransactionInProgress
        End Get
    End Property

End Class
