' Writes trace entries to ApplicationLog for each stage of a client call: entry and exit markers,
' the inputs of a sale, refund or taxfree operation, confirm, fuel balance, void, duplicate
' receipt, report and run-task requests, and the outputs read back from a TransactionInfo when a
' transaction or taxfree operation ends. The start and end methods form pairs by their messages,
' but the class does not check that they are called in order. Most field lines share one shape: an
' INPUT or OUTPUT prefix, a label passed to PadExtract.PadString with RightPad and 30, then "="
' and the value. Every public method wraps its work in a Try/Catch that discards any exception, so
' a failure is not passed to the caller, though it ends that method's remaining lines. Only
' LogError writes at ErrorLevel; the others use TraceLevel.
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianServer

''' <summary>
''' The class holds no fields, and each method builds its own PadExtract, so calls share no state
''' and may be made in any order.
''' </summary>
Friend Class AddinLog

#Region "Start/End Logging"

    ''' <summary>
    ''' Start log
    ''' </summary>
    Public Sub StartLog(Optional ByVal supressInitialLogMsg As Boolean = False)
        Try
            ' When the caller passes True, nothing is written. Otherwise the entry marker carries
            ' the executing assembly's version, so each session in the log shows which build
            ' handled it.
            If supressInitialLogMsg = False Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "*" & "** NorsaTo Guardian called by client... " & "(v" & Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & ")")
            End If
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    ''' <summary>
    ''' End log
    ''' </summary>
    Public Sub EndLog(Optional ByRef supressLogMsg As Boolean = False)
        Try
            ' The flag is declared ByRef but is only read here. When it is True, the exit marker
            ' is left out so that it can match a suppressed StartLog.
            If supressLogMsg = False Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "*" & "** Leaving NorsaTo Guardian...")
            End If
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    Public Sub LogNonGuiStart()
        Try
            ' This marker and the next two are fixed text with no data, and they mark the
            ' boundaries of a non-GUI transaction in the trace.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Starting non-GUI transaction...")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    Public Sub LogNonGuiEnd()
        Try
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "End of non-GUI transaction...")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    Public Sub LogNonGuiAbortTransaction()
        Try
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "User is aborting non-GUI transaction...")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

#End Region

#Region "Transaction Logging"
    ''' <summary>
    ''' Log that we are starting a transaction
    ''' </summary>
    Public Sub LogStartTransaction(ByVal transInfo As TransactionData.TransactionInfo, ByVal sale As Boolean, Optional ByVal splitTendering As Boolean = False, Optional ByVal tenderIndex As Integer = 0, Optional ByVal nonGuiTransaction As Boolean = False)
        Try
            Dim padex As New PadExtract
            ' The non-GUI line is written first, before any field lines, so it heads the input
            ' block for that transaction.
            If nonGuiTransaction = True Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : Non GUI Transaction")
            End If
            ' The split flag and tender index are written only for split tendering. Inside this
            ' branch the flag always prints TRUE, and a normal transaction leaves out both lines.
            If splitTendering = True Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Split tendering", PadExtract.PaddingType.RightPad, 30) & "=" & Iif(splitTendering = True, "TRUE", "FALSE"))
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Tender index", PadExtract.PaddingType.RightPad, 30) & "=" & tenderIndex)
            End If
            ' sale True logs SALE, and any other value logs REFUND. There is no third transaction
            ' type in this line.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Transaction type", PadExtract.PaddingType.RightPad, 30) & "=" & Iif(sale = True, "SALE", "REFUND"))
            ' Amounts are logged as the raw TransactionInfo values with a "(in lowest
            ' denomination)" note, not converted to major units. For example, a TransactionAmount
            ' of 1250 appears as "=1250 (in lowest denomination)".
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Sale/Refund amount", PadExtract.PaddingType.RightPad, 30) & "=" & transInfo.TransactionAmount & " (in lowest denomination)")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Gratuity amount", PadExtract.PaddingType.RightPad, 30) & "=" & transInfo.GratuityAmount & " (in lowest denomination)")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Cashback amount", PadExtract.PaddingType.RightPad, 30) & "=" & transInfo.CashAmount & " (in lowest denomination)")
            ' Both checks are needed. A missing FuelProductInfo or a zero product count leaves out
            ' the Products line, so BuildTransactionProductString is only called when there is at
            ' least one product.
            If transInfo.FuelProductInfo IsNot Nothing Then
                If transInfo.FuelProductInfo.TransactionProductCount > 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Products", PadExtract.PaddingType.RightPad, 30) & "=" & transInfo.FuelProductInfo.BuildTransactionProductString())
                End If
            End If
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "Taxfree logging"
    Public Sub LogTaxfreeStartOperation(ByVal transInfo As TransactionData.TransactionInfo, ByVal operation As TaxfreeHook.TAXFREEHOOK_OPERATION)
        ' i and sb are declared outside the Try. Because of this, the products string starts empty
        ' even if the loop below never runs.
        Dim i As Integer = 0
        Dim sb As New System.Text.StringBuilder("")

        Try
            ' :NOTE: Observe the exception handler at the end of this procedure. It will silently trap/ignore this error !

            Dim padex As New PadExtract
            ' The taxfree operation decides the label. Issue, void and reprint each get their own
            ' text, and any other operation value is logged as "Display Taxfree Form".
            Select Case operation
                Case TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TF_ISSUENEWFORM
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Operation", PadExtract.PaddingType.RightPad, 30) & "=Issue New Taxfree Form")
                Case TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TT_VOIDFORM
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Operation", PadExtract.PaddingType.RightPad, 30) & "=Void Taxfree Form")
                Case TaxfreeHook.TAXFREEHOOK_OPERATION.INT_TT_REPRINTFORM
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Operation", PadExtract.PaddingType.RightPad, 30) & "=RePrint Taxfree Form")
                Case Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Operation", PadExtract.PaddingType.RightPad, 30) & "=Display Taxfree Form")
            End Select
            ' Unlike LogStartTransaction, these taxfree amounts carry no "(in lowest
            ' denomination)" note.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Transaction Amount", PadExtract.PaddingType.RightPad, 30) & "=" & transInfo.TransactionAmount)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Taxfree Form Number", PadExtract.PaddingType.RightPad, 30) & "=" & transInfo.TaxFreeFormNumber)

            ' If TaxFreeProductInfo is Nothing, or ProductCount is 0 (the loop runs 0 To -1), the
            ' Taxfree Products line is still written, with an empty value.
            If transInfo.TaxFreeProductInfo IsNot Nothing Then
                For i = 0 To (transInfo.TaxFreeProductInfo.ProductCount - 1)
                    ' Each product adds code, ":", quantity, ":", sale amount through
                    ' TextUtils.Concatenate. The remaining empty strings only fill that call's
                    ' parameter list.
                    sb.Append(TextUtils.Concatenate(transInfo.TaxFreeProductInfo.GetProductCode(i), ":", transInfo.TaxFreeProductInfo.GetProductQuantity(i), ":", transInfo.TaxFreeProductInfo.GetSaleAmount(i), "", "", "", "", "", "", "", "", "", ""))
                    ' A "-" goes between products but not after the last. With ProductCount 3,
                    ' dashes follow indices 0 and 1 only, giving three entries joined by two
                    ' dashes.
                    If i < (transInfo.TaxFreeProductInfo.ProductCount - 1) Then
                        sb.Append("-")
                    End If
                Next i
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "INPUT  : " & padex.PadString("Taxfree Products", PadExtract.PaddingType.RightPad, 30) & "=" & sb.ToString())
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "Confirm"
    ''' <summary>
    ''' Log confirm operation
    ''' </summary>
    Public Sub LogConfirm(ByVal confirmType As GuardianServerConstants.TRANSACTION_CONFIRMTYPE, ByVal transactionReference As String, ByVal authCode As String)
        Try
            Dim sType As String
            ' Only AUTHORISE and DECLINE have their own text. Any other confirm type, including
            ' unexpected values, is logged as CANCELLED.
            Select Case confirmType
                Case GuardianServerConstants.TRANSACTION_CONFIRMTYPE.TRANSACTION_CONFIRM_AUTHORISE
                    sType = "AUTHORISED"
                Case GuardianServerConstants.TRANSACTION_CONFIRMTYPE.TRANSACTION_CONFIRM_DECLINE
                    sType = "DECLINED"
                Case Else
                    sType = "CANCELLED"
            End Select

            ' The confirm details are written on one line rather than as separate INPUT/OUTPUT
            ' field lines. Reference and auth code are inserted as given, so Nothing or empty
            ' strings leave their values blank.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "CONFIRM TRANSACTION : " & "Type=" & sType & ", " & "TransactionReference=" & transactionReference & ", " & "AuthCode=" & authCode)
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

#End Region

#Region "Fuel Balance Logging"
    Public Sub LogFuelBalanceStart()
        Try
            ' The start and end of a fuel balance enquiry are separate calls. Only
            ' LogFuelBalanceEnd carries the card details and the result.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Starting Fuel Balance Enquiry")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    Public Sub LogFuelBalanceEnd(ByVal cardNumber As String, ByVal scheme As String, ByVal responseCode As FuelBalanceInfo.FuelBalanceResponseCode, ByVal cardBalance As Integer)
        Try
            Dim sb As New Text.StringBuilder("")
            ' Only the first 6 and last 4 characters of the card number are logged, and only when
            ' it has at least 10 characters so the two parts cannot overlap. A 16-digit
            ' "1234567890123456" gives "First 6 Digits=123456 Last 4 Digits=3456, " (Substring
            ' from index 12). A 9-character number leaves out the card part entirely. A Nothing
            ' card number throws on .Length, and the catch then drops the whole line.
            If cardNumber.Length >= 10 Then sb.Append(TextUtils.Concatenate("First 6 Digits=", cardNumber.Substring(0, 6), " Last 4 Digits=", cardNumber.Substring(cardNumber.Length - 4, 4), ", ", "", "", "", "", "", "", "", "", "", ""))
            sb.Append(TextUtils.Concatenate("Card Scheme=", scheme, ", ", "", "", "", "", "", "", "", "", "", "", "", ""))
            ' The line ends with "ResponseCode=", and the Select below adds the code's text. A
            ' response code missing from the Select leaves the value empty.
            sb.Append(TextUtils.Concatenate("Card Balance=", cardBalance, ", ResponseCode=", "", "", "", "", "", "", "", "", "", "", "", ""))
            Select Case responseCode
                Case FuelBalanceInfo.FuelBalanceResponseCode.eAuthorised
                    sb.Append("AUTHORISED")
                Case FuelBalanceInfo.FuelBalanceResponseCode.eCardExpired
                    sb.Append("CARD EXPIRED")
                Case FuelBalanceInfo.FuelBalanceResponseCode.eCardNotFound
                    sb.Append("CARD NOT FOUND")
                Case FuelBalanceInfo.FuelBalanceResponseCode.eCardNotSupported
                    sb.Append("CARD NOT SUPPORTED")
                Case FuelBalanceInfo.FuelBalanceResponseCode.eCardRefused
                    sb.Append("CARD DECLINED")
                Case FuelBalanceInfo.FuelBalanceResponseCode.eInsufficientFunds
                    sb.Append("INSUFFICIENT FUNDS")
                Case FuelBalanceInfo.FuelBalanceResponseCode.eInvalidCurrency
                    sb.Append("INVALID CURRENCY")
            End Select
            ' All the fuel balance fields go out as one entry, built in sb, rather than one line
            ' per field.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, sb.ToString)
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "Error Logging"
    Public Sub LogError(ByVal errorMessage As String)
        Try
            ' This is the only method that logs at ErrorLevel. It passes 0 and a new, empty
            ' ErrorInfo along with the "ERROR  : " prefixed message.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorLevel, "ERROR  : " & errorMessage, 0, New ErrorInfo)
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "End Transaction"
    ''' <summary>
    ''' txInfo is declared ByRef but is only read. The method writes one OUTPUT line per result
    ''' field, in a fixed order that the log reader sees as the transaction's output block.
    ''' </summary>
    Public Sub LogEndTransaction(ByRef txInfo As TransactionData.TransactionInfo)
        Try
            Dim padex As New PadExtract
            ' Authorised, Declined, Cancelled and Referred have their own text. Every other
            ' transaction state is logged as "Aborted by operator".
            Select Case txInfo.CurrentTransactionState
                Case TransactionData.TransactionInfo.TransactionState.Authorised
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=Authorised")
                Case TransactionData.TransactionInfo.TransactionState.Declined
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=Declined")
                Case TransactionData.TransactionInfo.TransactionState.Cancelled
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=Cancelled (at accept/reject stage by the user)")
                Case TransactionData.TransactionInfo.TransactionState.Referred
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=Referred")
                Case Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=Aborted by operator")
            End Select

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Transaction amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TransactionAmount & " (in lowest denomination)")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Cash back amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.CashAmount & " (in lowest denomination)")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Gratuity amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.GratuityAmount & " (in lowest denomination)")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Donation amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.DonationAmount & " (in lowest denomination)")
            ' Only the five listed verification methods write a line. An unlisted value writes no
            ' Customer verification line at all, unlike the Card Class, CVV and AVS selects, which
            ' have a fallback.
            Select Case txInfo.CustomerVerificationMethod
                Case TransactionData.TransactionInfo.CustomerVerification.eNoVerification
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer verification", PadExtract.PaddingType.RightPad, 30) & "=None")
                Case TransactionData.TransactionInfo.CustomerVerification.ePin
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer verification", PadExtract.PaddingType.RightPad, 30) & "=Pin verified")
                Case TransactionData.TransactionInfo.CustomerVerification.ePinAndSignature
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer verification", PadExtract.PaddingType.RightPad, 30) & "=pin and signature")
                Case TransactionData.TransactionInfo.CustomerVerification.eSignature
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer verification", PadExtract.PaddingType.RightPad, 30) & "=Signature")
                Case TransactionData.TransactionInfo.CustomerVerification.eCardholderDevice
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer verification", PadExtract.PaddingType.RightPad, 30) & "=Cardholder Device")
            End Select
            ' Chip, keyed, tapped and swiped entries each write a line. A silent swipe and any
            ' unlisted entry type write no Data entry method line.
            Select Case txInfo.DataEntry
                Case TransactionData.TransactionInfo.DataEntryType.eICCChip
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Data entry method", PadExtract.PaddingType.RightPad, 30) & "=" & "Chip")
                Case TransactionData.TransactionInfo.DataEntryType.eKeyed
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Data entry method", PadExtract.PaddingType.RightPad, 30) & "=" & "Keyed")
                Case TransactionData.TransactionInfo.DataEntryType.eCTLSTapped
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Data entry method", PadExtract.PaddingType.RightPad, 30) & "=" & "Tapped")
                Case TransactionData.TransactionInfo.DataEntryType.eSwiped
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Data entry method", PadExtract.PaddingType.RightPad, 30) & "=" & "Swiped")
                Case TransactionData.TransactionInfo.DataEntryType.eSilentSwiped
            End Select

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Transaction Reference", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TransactionReference)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Authorisation code", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.AuthorisationCode)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Currency code", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.CurrencyCode)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Emv application id", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.EmvApplicationIdentifier)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Emv application label", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.EmvApplicationLabel)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Merchant number", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.MerchantNumber)
            ' The card number is masked to its first 6 characters here and its last 4 below. VB
            ' Left and Right return the whole string when it is shorter, so a 4-character number
            ' logs the same 4 characters in both lines.
            If String.IsNullOrEmpty(txInfo.CardNumber) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Pan first 6 digits", PadExtract.PaddingType.RightPad, 30) & "=")
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Pan first 6 digits", PadExtract.PaddingType.RightPad, 30) & "=" & Left(txInfo.CardNumber, 6))
            End If
            If String.IsNullOrEmpty(txInfo.CardNumber) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Pan last 4 digits", PadExtract.PaddingType.RightPad, 30) & "=")
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Pan last 4 digits", PadExtract.PaddingType.RightPad, 30) & "=" & Right(txInfo.CardNumber, 4))
            End If
            ' This line expects CardNumber to be set. A Nothing value throws on .Length, and the
            ' catch then ends the method, so none of the lines below are written. An empty string
            ' logs a length of 0.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Pan length", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.CardNumber.Length)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Scheme name", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.CardScheme)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Terminal id", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TerminalId)
            ' Credit, debit, fuel, gift and loyalty cards have their own names. Any other
            ' classification is logged as OTHER.
            Select Case txInfo.CardClassification
                Case TransactionData.TransactionInfo.CardClass.eCreditCard
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Card Class", PadExtract.PaddingType.RightPad, 30) & "=" & "CREDIT")
                Case TransactionData.TransactionInfo.CardClass.eDebitCard
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Card Class", PadExtract.PaddingType.RightPad, 30) & "=" & "DEBIT")
                Case TransactionData.TransactionInfo.CardClass.eFuelCard
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Card Class", PadExtract.PaddingType.RightPad, 30) & "=" & "FUEL")
                Case TransactionData.TransactionInfo.CardClass.eGiftCard
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Card Class", PadExtract.PaddingType.RightPad, 30) & "=" & "GIFTCARD")
                Case TransactionData.TransactionInfo.CardClass.eLoyaltyCard
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Card Class", PadExtract.PaddingType.RightPad, 30) & "=" & "LOYALTY")
                Case Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Card Class", PadExtract.PaddingType.RightPad, 30) & "=" & "OTHER")
            End Select
            ' Boolean flags are logged as TRUE or FALSE text through IIf rather than the VB
            ' default "True" or "False".
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Fuel Bunker Card", PadExtract.PaddingType.RightPad, 30) & "=" & Iif(txInfo.FuelBunkerCard = True, "TRUE", "FALSE"))
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Fuel Print Bunker Tottal", PadExtract.PaddingType.RightPad, 30) & "=" & Iif(txInfo.FuelPrintBunkerTotal = True, "TRUE", "FALSE"))
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer Mileage", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.OdometerReading)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer Registraion", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.RegistrationNumber)
            ' Only a fixed marker is logged, never the token value. Len treats Nothing as 0, so a
            ' missing or empty token leaves the value blank.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Token", PadExtract.PaddingType.RightPad, 30) & "=" & Iif(Len(txInfo.Token) > 0, "TOKEN RETURNED TO CLIENT", ""))
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Taxfree Elligible", PadExtract.PaddingType.RightPad, 30) & "=" & Iif(txInfo.TaxfreeElligible = True, "TRUE", "FALSE"))
            ' Occurrences of AsciiCharacter.LfCr in the receipt are replaced with the literal text
            ' "<CR><LF>", so the whole receipt is written as a single log entry. This line needs
            ' CustomerReceipt to be set; a Nothing value ends the method in the catch.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer Receipt", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.CustomerReceipt.Replace(AsciiCharacter.LfCr, "<CR><LF>"))
            ' Matched, not checked and not matched have their own text. Any other CVV value, such
            ' as an unset one, is logged as "No CVV result". The AVS select below follows the same
            ' pattern and adds a partial-match case.
            Select Case txInfo.Cv2CheckResult
                Case TransactionData.TransactionInfo.Cv2Result.eMatched
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("CVV Result", PadExtract.PaddingType.RightPad, 30) & "=" & "CVV matched")
                Case TransactionData.TransactionInfo.Cv2Result.eNotChecked
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("CVV Result", PadExtract.PaddingType.RightPad, 30) & "=" & "CVV not checked")
                Case TransactionData.TransactionInfo.Cv2Result.eNotMatched
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("CVV Result", PadExtract.PaddingType.RightPad, 30) & "=" & "CVV not matched")
                Case Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("CVV Result", PadExtract.PaddingType.RightPad, 30) & "=" & "No CVV result")
            End Select
            Select Case txInfo.AvsCheckResult
                Case TransactionData.TransactionInfo.AvsResult.eMatched
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("AVS Result", PadExtract.PaddingType.RightPad, 30) & "=" & "AVS matched")
                Case TransactionData.TransactionInfo.AvsResult.eNotChecked
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("AVS Result", PadExtract.PaddingType.RightPad, 30) & "=" & "AVS not checked")
                Case TransactionData.TransactionInfo.AvsResult.eNotMatched
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("AVS Result", PadExtract.PaddingType.RightPad, 30) & "=" & "AVS not matched")
                Case TransactionData.TransactionInfo.AvsResult.ePartiallyMatched
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("AVS Result", PadExtract.PaddingType.RightPad, 30) & "=" & "AVS partial match")
                Case Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("AVS Result", PadExtract.PaddingType.RightPad, 30) & "=" & "No AVS result")
            End Select
            ' The DCC values come from GetDccFieldValue, one field per call. They are logged as
            ' returned, with no denomination note.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Dcc Currency Code", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.GetDccFieldValue(TransactionData.TransactionInfo.DccFields.eDccCurrencyCode))
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Dcc Amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.GetDccFieldValue(TransactionData.TransactionInfo.DccFields.eDccTransactionAmount))
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Exchange Rate", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.GetDccFieldValue(TransactionData.TransactionInfo.DccFields.eDccExchangeRate))
            ' FuelProductInfo is read here without the Nothing test that LogStartTransaction
            ' applies. When it is Nothing, the catch ends the method and the RRN and Dcc gratuity
            ' lines are not written.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Disallowed Fuel Products", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.FuelProductInfo.GetDisallowedProducts())
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("RRN", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.MerchantReferenceNumber)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Dcc Gratuity Amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.GetDccFieldValue(TransactionData.TransactionInfo.DccFields.eDccGratuityAmount))
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    ''' <summary>
    ''' Only the success flag decides Response. False covers both errors and cancellations, which
    ''' this log does not tell apart.
    ''' </summary>
    Public Sub LogTaxfreeEndOperation(ByRef txInfo As TransactionData.TransactionInfo, ByVal success As Boolean)
        Try
            Dim padex As New PadExtract
            ' success True logs "Success", and False logs "Failed (error/cancelled)". The form and
            ' amount fields below are written in both cases.
            If success = True Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=" & "Success")
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Response", PadExtract.PaddingType.RightPad, 30) & "=" & "Failed (error/cancelled)")
            End If
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("FormNumber", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TaxFreeFormNumber)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("TransactionAmount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TransactionAmount)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Refund Amount", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TaxFreeRefundAmount)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Vat Rate", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TaxFreeVatRate)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Administration Fee", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TaxFreeAdminFee)
            ' The taxfree merchant and customer receipts get the same LfCr to "<CR><LF>"
            ' replacement as the card receipt, so each is one entry. Both must be set; a Nothing
            ' merchant receipt ends the method before the customer receipt line.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Merchant Receipt", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TaxfreeMerchantReceipt.Replace(AsciiCharacter.LfCr, "<CR><LF>"))
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "OUTPUT : " & padex.PadString("Customer Receipt", PadExtract.PaddingType.RightPad, 30) & "=" & txInfo.TaxfreeCustomerReceipt.Replace(AsciiCharacter.LfCr, "<CR><LF>"))
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "Runtask Logging"
    ''' <summary>
    ''' Log runtask event
    ''' </summary>
    Public Sub LogRunTask(ByVal lTask As RunTaskHook.GUARDIAN_TASKTYPE)
        Try
            ' The task text comes from GetTaskName and is placed between square brackets.
            ' GetTaskName runs inside the Try, so anything it throws is also discarded.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Run task [" & GetTaskName(lTask) & "]")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "Void Logging"
    ''' <summary>
    ''' Void transaction by reference
    ''' </summary>
    Public Sub LogVoidTransaction(ByVal transactionReference As Integer)
        Try
            ' This overload takes a numeric transaction reference. The string overload below logs
            ' an RRN instead and adds an "RRN - " prefix inside the brackets, so the two kinds can
            ' be told apart in the log.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Void transaction [" & transactionReference & "]")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    ''' <summary>
    ''' Void transaction using rrn
    ''' </summary>
    Public Sub LogVoidTransaction(ByVal transactionRRN As String)
        Try
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Void transaction [ RRN - " & transactionRRN & "]")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub
#End Region

#Region "DuplicateReceipt Logging"
    ''' <summary>
    ''' Dupliate receipt by reference
    ''' </summary>
    Public Sub LogDuplicateReceipt(ByVal transactionReference As Integer)
        Try
            ' Only the reference is logged. Nothing records whether the duplicate receipt was
            ' produced.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Duplicate receipt [" & transactionReference & "]")
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

#End Region

#Region "TILL Logging"

    ''' <summary>
    ''' Log call to report printing
    ''' </summary>
    Public Sub LogReport(ByVal reportType As ReportHook.REPORTHOOK_REPORTTYPE, ByVal closeBatch As Boolean)
        Try
            ' Only the X report type gets the X-REPORT text. Every other report type is logged as
            ' Z-REPORT together with the closeBatch flag.
            If reportType = ReportHook.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_XREPORT Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Generate report [X-REPORT]")
            Else
                ' CStr of a Boolean gives "True" or "False", and ToUpper turns these into TRUE or
                ' FALSE to match the other flag lines.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.TraceLevel, "Generate report [Z-REPORT], Closebatch=" & CStr(closeBatch).ToUpper)
            End If
        Catch exLogger As Exception
            ' :N/A Dont re-throw an internal application log error !
        End Try
    End Sub

    Private Function GetTaskName(ByVal task As RunTaskHook.GUARDIAN_TASKTYPE) As String
        Dim strTaskName As String = ""
        Select Case task
            Case RunTaskHook.GUARDIAN_TASKTYPE.TASK_UPLOADOFFLINETRANSACTIONS
            Case RunTaskHook.GUARDIAN_TASKTYPE.TASK_DOTIMSCALL
            Case RunTaskHook.GUARDIAN_TASKTYPE.TASK_CLOSEBATCH
        End Select
        Return strTaskName

    End Function

#End Region

End Class
