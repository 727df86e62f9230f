Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.PrClient

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

    ''' <summary>
    ''' Asks the gateway what a card allows and needs, and writes the answer into transactionInfo
    ''' and currencyInfo. It checks the arguments, gets a session (a freshly started and logged-in
    ''' client, or the held _session), and sends the card enquiry. On a return of 0 it copies the
    ''' allowed types, field requirements and card details, loads the currency list, and can run a
    ''' DCC enquiry and an add-amount request for the country code. It ends by logging out and
    ''' stopping the client, or by dropping a held connection on InternalError, and returns the
    ''' result code.
    ''' </summary>
    Public Function CardEnquiry(ByVal merchantid As String, ByVal clientid As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, ByRef transactionInfo As TransactionInfo, ByRef currencyInfo As CurrencyInfo, Optional ByVal dccLookup As Boolean = False, Optional ByVal validateCurrencies As Boolean = False, Optional ByVal getCustomerCountryCode As Boolean = False, Optional ByVal getEntryOnPed As Boolean = True) As MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.CardEnquiry

        ' result starts at InternalError, so every early return and every path that never sets
        ' it reports InternalError.
        Dim result As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.InternalError
        ' This becomes True only after a successful login or when the held connection is chosen.
        ' Every gateway request below, and the Logout call, sit behind it.
        Dim sessionOk As Boolean
        Dim prClientSession As PRClientSession
        Dim prClientLogin As PRClientLogin
        Dim prClientParameters As PRClientParms
        Dim prClientCardEnquiry As PRClientCardEnquiry
        Dim prClientDccEnquiry As PRClientDccEnquiry
        ' These two are filled from transactionInfo in the switches below and passed straight to
        ' CardEnquiry. prClientDataEntry is read again later to choose how the DCC enquiry
        ' identifies the card.
        Dim prClientTransactionMode As PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE
        Dim prClientDataEntry As PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY
        Dim track2 As String
        Dim track1 As String
        ' currencyCode and currencyName start as empty strings inside the session block. In the
        ' DCC step they are overwritten by GetAllowedCurrencyInfo, together with exponent.
        Dim currencyCode As String
        Dim currencyName As String
        Dim exponent As Integer
        ' csv and the two extra DCC variables are used only when the DCC enquiry allows
        ' conversion, to split strExtraDccInfo into fields.
        Dim csv As CSVRecord
        Dim extraDccFields() As String
        Dim extraDccFieldCount As Integer

        ' Only merchantid is also checked for zero length; an empty clientid or password goes
        ' on. An empty password selects _securePass below.
        If (merchantid Is Nothing) Or (clientid Is Nothing) Or (password Is Nothing) Or (transactionInfo Is Nothing) Or (currencyInfo Is Nothing) Then
            ' A Nothing argument is refused before any client object exists and before the start
            ' snapshot is written. There is nothing to stop or log out, so the method returns
            ' InternalError at once.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, "Null value(s) passed", 0, _errorInfo)
            Return result
        ElseIf merchantid.Length = 0 Then
            ' An empty merchantid takes the same early exit. For example, merchantid "" with every
            ' other argument set still returns InternalError with no gateway traffic and no XML
            ' snapshots.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, "Zero length value(s) passed", 0, _errorInfo)
            Return result
        End If

        ' The transaction is logged as it arrives and again at the end with the final result,
        ' so both snapshots can be compared.
        If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameStart, "CardEnquiry", transactionInfo, _errorInfo, result)

        ' sessionOk gates all the gateway work. It stays False when the parameters are
        ' missing, the client fails to start or the login does not return Success.
        sessionOk = False

        ' Both client objects are created before the connection branch. On the held-connection
        ' path prClientSession is then replaced by _session, so this new one is never started
        ' there.
        prClientSession = New PRClientSession
        prClientLogin = New PRClientLogin

        ' _maintainConnection chooses between two paths. One connection is started, logged in and
        ' closed within this call; the other uses a held session shared across calls.
        If Not (_maintainConnection) Then

            ' The client parameters are built from connectionInfo. A Nothing result leaves result
            ' at InternalError and sessionOk False, but the closing StopClient still runs on the
            ' new session.
            prClientParameters = GetPrClientParametersObject(connectionInfo)

            If prClientParameters Is Nothing Then

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, "Parameters object is nothing", 0, _errorInfo)

            ElseIf prClientSession.StartClient(prClientParameters, False, False) Then

                ' A True return from StartClient is treated as a failed start here. The caller
                ' gets CommunicationError rather than InternalError, no login is tried, and the
                ' client is still stopped at the end.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, "Failed connecting to PayRouter", 0, _errorInfo)
                result = MethodReturnCodes.MethodReturnCode.CommunicationError

            Else

                'If the password is blank the secure password is used.
                prClientLogin.Session = prClientSession

                If password.Length > 0 Then
                    result = InternalLogin(prClientLogin, merchantid, clientid, password, connectionInfo)
                Else
                    result = InternalLogin(prClientLogin, merchantid, clientid, _securePass, connectionInfo)
                End If

                ' Only Success opens the gateway block. Any other value InternalLogin returns is
                ' what the caller receives, and with no held connection the client is stopped
                ' without a Logout.
                If result = MethodReturnCodes.MethodReturnCode.Success Then sessionOk = True

            End If

        Else
            ' On this path no StartClient or login is done, and the held _session is used for
            ' every request below.
            prClientSession = _session
            sessionOk = True
        End If

        ' Every gateway request from here on uses prClientSession, however it was obtained. If
        ' this is False the method goes straight to the closing steps with result unchanged.
        If sessionOk Then


            ' The tracks start empty, so the Unknown entry case, which assigns nothing, sends two
            ' empty tracks.
            track2 = ""
            track1 = ""
            currencyCode = ""
            currencyName = ""
            ' The action is reset on every call so an earlier PIN bypass or insert-card
            ' request is not reported again. Only return codes 3 and 4 set it.
            _performAction = PerformAction.NoAction

            ' The entry type decides which track carries data and which entry code goes to the
            ' gateway. Unknown sets neither track nor prClientDataEntry, so the entry code keeps
            ' its default value.
            Select Case transactionInfo.DataEntry

                Case TransactionInfo.DataEntryType.Manual
                    ' Manual entry sends the card number in track2 with entry code NONE. That NONE
                    ' code later also makes the DCC enquiry send the card number rather than track
                    ' data.
                    track2 = transactionInfo.CardNumber
                    track1 = ""
                    prClientDataEntry = PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_NONE

                    'Refund disassociation check for web client
                    If _webClient = False Then
                        ' For a non-web manual refund or refund void with a merchant
                        ' reference, track2 sends "RRN:" plus that reference in place of the
                        ' card number. For example, reference 123456 becomes "RRN:123456".
                        If (transactionInfo.TransType = TransactionInfo.TransactionType.Refund Or transactionInfo.TransType = TransactionInfo.TransactionType.RefundVoid) AndAlso Not String.IsNullOrEmpty(transactionInfo.MerchantReferenceNumber) Then
                            track2 = "RRN:" & transactionInfo.MerchantReferenceNumber
                        End If
                    End If

                Case TransactionInfo.DataEntryType.Swiped
                    track2 = ""
                    ' Swiped entry sends the whole TrackData in track1 and leaves track2 empty.
                    track1 = transactionInfo.TrackData
                    prClientDataEntry = PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_SWIPED

                Case TransactionInfo.DataEntryType.Keyed
                    track2 = ""
                    ' Web clients pass their track data for keyed entry; other clients send
                    ' empty tracks and rely on the gateway to capture the card.
                    If _webClient = True Then track1 = transactionInfo.TrackData Else track1 = ""
                    prClientDataEntry = PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_KEYED

                Case TransactionInfo.DataEntryType.Contactless
                    track2 = ""
                    ' Contactless follows the keyed rule: web clients send TrackData in track1,
                    ' and other clients send empty tracks with the contactless entry code.
                    If _webClient = True Then track1 = transactionInfo.TrackData Else track1 = ""
                    prClientDataEntry = PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_CONTACTLESS

                Case TransactionInfo.DataEntryType.Unknown

            End Select

            ' Manual mode maps to POS, and any mode other than eCommerce, Manual or MailOrder
            ' is sent as unknown.
            If transactionInfo.TransMode = TransactionInfo.TransactionMode.eCommerce Then
                prClientTransactionMode = PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TRANSACTIONMODE_RESERVED1
            ElseIf transactionInfo.TransMode = TransactionInfo.TransactionMode.Manual Then
                prClientTransactionMode = PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TRANSACTIONMODE_POS
            ElseIf transactionInfo.TransMode = TransactionInfo.TransactionMode.MailOrder Then
                prClientTransactionMode = PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TRANSACTIONMODE_MAIL_ORDER
            Else
                prClientTransactionMode = PRClientCardEnquiry.PRCARDENQUIRY_TRANSACTIONMODE.PRCARDENQUIRY_TRANSACTIONMODE_UNKNOWN
            End If

            ' A new enquiry object is created on every call and bound to the session chosen above,
            ' so its result and error fields belong to this call only.
            prClientCardEnquiry = New PRClientCardEnquiry
            prClientCardEnquiry.Session = prClientSession
            ' This tells the gateway whether it may collect card entry on the PED during the
            ' enquiry.
            prClientCardEnquiry.GetEntryOnPed = getEntryOnPed

            ' The PED serial number and SRED block are handed to _session before the enquiry is
            ' sent. Each is passed only when it is neither Nothing nor empty, so an empty value
            ' leaves what _session already holds.
            If Not String.IsNullOrEmpty(transactionInfo.DeviceSerialNumber) Then
                _session.SetPedSerialNumber(transactionInfo.DeviceSerialNumber)
            End If
            If Not String.IsNullOrEmpty(transactionInfo.SREDBlock) Then
                _session.AddCardHolderTlvData(transactionInfo.SREDBlock, True)
            End If

            ' Return 0 carries the card details, 1 is an error and 2 to 4 ask the caller to
            ' act. Any other value adds nothing to transactionInfo and leaves result at
            ' InternalError.
            Select Case prClientCardEnquiry.CardEnquiry(prClientTransactionMode, track2, track1, prClientDataEntry, PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CARD_CREDIT)

                ' Return 1 logs the gateway's own error text and code, then classes the error
                ' through PayRouterErrors.ConvertErrorCode.
                Case 1
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, prClientCardEnquiry.strErrorMessage, prClientCardEnquiry.lErrorCode, _errorInfo)
                    ' An UnrecoverableCommsError sets result to InternalError, so a held
                    ' connection is dropped through LogoutClient below. Other errors return
                    ' CommunicationError and keep the held connection.
                    If PayRouterErrors.ConvertErrorCode(prClientCardEnquiry.lErrorCode) <> PayRouterErrors.PayRouterErrorCode.UnrecoverableCommsError Then
                        result = MethodReturnCodes.MethodReturnCode.CommunicationError
                    Else
                        result = MethodReturnCodes.MethodReturnCode.InternalError
                    End If
                ' The card has to be swiped on the till, so this returns InternalError; with a
                ' held connection that also drops the connection.
                Case 2
                    ' Information-level entries like this one pass Nothing rather than _errorInfo
                    ' to the log.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Card must be swiped on till", 0, Nothing)
                    result = MethodReturnCodes.MethodReturnCode.InternalError
                ' Returns 3 and 4 return Success without copying any card details; the caller
                ' must act on _performAction.
                Case 3
                    ' On this return transactionInfo gets no card details, allowed types or
                    ' currencies. Only _performAction tells the caller what to do next.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Prompt for pin bypass", 0, Nothing)
                    _performAction = PerformAction.PromptForPinBypass
                    result = MethodReturnCodes.MethodReturnCode.Success
                Case 4
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Card must be inserted on ped", 0, Nothing)
                    ' Like return 3, this reports Success with no card details copied, so the
                    ' caller must read _performAction before using transactionInfo.
                    _performAction = PerformAction.InsertCardOnPed
                    result = MethodReturnCodes.MethodReturnCode.Success
                ' Return 0 is the only path that fills transactionInfo. It is also the only one
                ' that reaches the currency, DCC and country-code steps.
                Case 0

                    ' Each transaction type the card permits is added to the transaction;
                    ' types the card does not permit are not added here.
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_PURCHASE) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.Sale)
                    ' Each allowed type is tested separately. For example, a card that allows
                    ' purchase and refund adds Sale and Refund and nothing else from this list.
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_BALANCE) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.CheckBalance)
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_REFUND) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.Refund)
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_AUTHORISE) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.Auth)
                    ' The gateway's COMPLETE type is recorded as Payment.
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_COMPLETE) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.Payment)
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_REFUND_VOID) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.RefundVoid)
                    ' AUTH_CANCEL is recorded as PreAuthCancellation.
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_AUTH_CANCEL) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.PreAuthCancellation)
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_ACTIVATION) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.Activate)
                    ' REACTIVATE is recorded as Registration.
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_REACTIVATE) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.Registration)
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_TOPUP) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.TopUp)
                    If prClientCardEnquiry.IsTransactionTypeAllowed(PRClientCardEnquiry.PRCARDENQUIRY_ALLOWEDTRANSACTIONS.PRCARDENQUIRY_TRANS_LOADREVERSALSALE) = True Then transactionInfo.AddTransactionType(TransactionInfo.TransactionType.LoadReversal)

                    ' The enquiry is always requested as a credit card, but the class the
                    ' gateway reports decides which requirement set is read. Fuel cards use
                    ' the petrol field list and set the bunker and delivery-note flags.
                    If prClientCardEnquiry.lCardClass <> PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_FUEL Then

                        ' A requirement is recorded only when it is mandatory or optional; any
                        ' other requirement value adds nothing for that field.
                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_ADDRESS_DIGITS) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            ' Each field asks DataFieldRequirement up to twice: first for
                            ' mandatory and, if that fails, for optional. For example, an optional
                            ' address-digits field fails the first test and passes the second, so
                            ' AddressDigits is added as Optional.
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.AddressDigits, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_ADDRESS_DIGITS) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.AddressDigits, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_ISSUE_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.IssueNumber, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_ISSUE_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.IssueNumber, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' The gateway's VRN field is recorded as RegistrationNumber. The fuel list
                        ' maps its own VRN the same way.
                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_VRN) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.RegistrationNumber, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_VRN) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.RegistrationNumber, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_CV2) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.Cv2Number, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_CV2) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.Cv2Number, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_START_DATE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.StartDate, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_START_DATE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.StartDate, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' EAN_NUMBER is recorded as AdditionalInfo. The fuel list below maps its
                        ' own EAN_NUMBER to the same field.
                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_EAN_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.AdditionalInfo, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_EAN_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.AdditionalInfo, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' EMPLOYEE_NUMBER is recorded as UnEncryptedId, the field the gateway
                        ' value of that name fills later.
                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_EMPLOYEE_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.UnEncryptedId, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_EMPLOYEE_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.UnEncryptedId, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_EXPIRY_DATE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.ExpiryDate, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_EXPIRY_DATE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.ExpiryDate, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_CARDHOLDER_NAME) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.CardHolderName, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_CARDHOLDER_NAME) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.CardHolderName, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' ODOMETER is the last field in the general list. This list never records
                        ' PostCode; only the fuel list does.
                        If prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_ODOMETER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.OdometerReading, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.DataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_DATAFIELDS.PRCARDENQUIRY_DATAFIELDS_ODOMETER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.OdometerReading, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                    Else
                        ' Data Field Requirements for fuel cards.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_VRN) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            ' Fuel cards use PetrolDataFieldRequirement with the same
                            ' mandatory-then-optional test. So a fuel card never gets CV2, expiry
                            ' date, issue number, start date, address digits or cardholder name
                            ' requirements from this block.
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.RegistrationNumber, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_VRN) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.RegistrationNumber, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_ODOMETER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.OdometerReading, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_ODOMETER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.OdometerReading, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_POSTCODE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.PostCode, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_POSTCODE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.PostCode, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' MANUAL_MILEAGE is recorded as DriverCode.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_MANUAL_MILEAGE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.DriverCode, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_MANUAL_MILEAGE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.DriverCode, TransactionInfo.DataFieldRequirement.Optional)
                        End If
                        ' SUPP_ID is recorded as VehicleCode.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_SUPP_ID) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.VehicleCode, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_SUPP_ID) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.VehicleCode, TransactionInfo.DataFieldRequirement.Optional)
                        End If
                        ' IVA_NUMBER is recorded as FuelClientReference.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_IVA_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.FuelClientReference, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_IVA_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.FuelClientReference, TransactionInfo.DataFieldRequirement.Optional)
                        End If
                        ' The fuel EAN_NUMBER, like the general one, is recorded as
                        ' AdditionalInfo.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_EAN_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.AdditionalInfo, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_EAN_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.AdditionalInfo, TransactionInfo.DataFieldRequirement.Optional)
                        End If
                        ' The fuel EMPLOYEE_NUMBER is recorded as UnEncryptedId, matching the
                        ' general list.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_EMPLOYEE_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.UnEncryptedId, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_EMPLOYEE_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.UnEncryptedId, TransactionInfo.DataFieldRequirement.Optional)
                        End If
                        ' JOB_NUMBER is recorded as WorkOrder.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_JOB_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.WorkOrder, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_JOB_NUMBER) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.WorkOrder, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' VAT_RECEIPT_NO is recorded as CustomerReferenceNumber.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_VAT_RECEIPT_NO) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.CustomerReferenceNumber, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_VAT_RECEIPT_NO) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.CustomerReferenceNumber, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' PERSONAL_MILEAGE is recorded as FuelUserRegistration.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_PERSONAL_MILEAGE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.FuelUserRegistration, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_PERSONAL_MILEAGE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.FuelUserRegistration, TransactionInfo.DataFieldRequirement.Optional)
                        End If


                        ' DELIVERY_NO is recorded as InvoiceNumber.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_DELIVERY_NO) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.InvoiceNumber, TransactionInfo.DataFieldRequirement.Mandatory)
                        ElseIf prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_DELIVERY_NO) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_OPTIONAL Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.InvoiceNumber, TransactionInfo.DataFieldRequirement.Optional)
                        End If

                        ' Free text, cost centre and hubodo are recorded only when mandatory.
                        ' An optional requirement for these is not passed on.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT1) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.ReferenceText1, TransactionInfo.DataFieldRequirement.Mandatory)
                        End If

                        ' FREE_TEXT1 to FREE_TEXT4 map in order to ReferenceText1 to
                        ' ReferenceText4. These are the same four texts the numeric flags mark
                        ' later.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT2) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.ReferenceText2, TransactionInfo.DataFieldRequirement.Mandatory)
                        End If

                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT3) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.ReferenceText3, TransactionInfo.DataFieldRequirement.Mandatory)
                        End If

                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_FREE_TEXT4) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.ReferenceText4, TransactionInfo.DataFieldRequirement.Mandatory)
                        End If

                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_COST_CENTRE) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.CostCentre, TransactionInfo.DataFieldRequirement.Mandatory)
                        End If

                        ' HUBODO is recorded as OdoHubo.
                        If prClientCardEnquiry.PetrolDataFieldRequirement(PRClientCardEnquiry.PRCARDENQUIRY_PETROLDATAFIELDS.PRCARDENQUIRY_PETROLDATAFIELDS_HUBODO) = PRClientCardEnquiry.PRCARDENQUIRY_REQUIREMENTTYPE.PRCARDENQUIRY_REQUIREMENT_MANDATORY Then
                            transactionInfo.AddDataFieldRequirement(TransactionInfo.DataFields.OdoHubo, TransactionInfo.DataFieldRequirement.Mandatory)
                        End If

                        ' These card properties are read only for fuel cards.
                        transactionInfo.FuelBunkerCard = prClientCardEnquiry.CardProperty(PRClientCardEnquiry.PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_PROPERTY_BUNKER)
                        ' For non-fuel cards, FuelBunkerCard, FuelPrintBunkerTotal and
                        ' DeliveryNote keep the values they had on the incoming transaction.
                        transactionInfo.FuelPrintBunkerTotal = prClientCardEnquiry.CardProperty(PRClientCardEnquiry.PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_PROPERTY_PRINTBUNKER)
                        transactionInfo.DeliveryNote = prClientCardEnquiry.CardProperty(PRClientCardEnquiry.PRCARDENQUIRY_CARDPROPERTIES.PRCARDENQUIRY_PROPERTY_DELIVERY_NOTE)

                    End If

                    ' The gateway may report a different entry method than was requested. Only
                    ' a swiped result copies track data back, and the DCC enquiry below reads
                    ' that track data.
                    Select Case prClientCardEnquiry.lDataEntry
                        ' The keyed, contactless and swiped gateway codes map back one to one. Any
                        ' other code, including NONE, becomes Manual.
                        Case PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_KEYED : transactionInfo.DataEntry = TransactionInfo.DataEntryType.Keyed
                        Case PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_CONTACTLESS : transactionInfo.DataEntry = TransactionInfo.DataEntryType.Contactless
                        ' TrackData is overwritten only here, with the gateway's strTrackData. A
                        ' keyed, contactless or manual result keeps whatever TrackData the caller
                        ' sent.
                        Case PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_SWIPED : transactionInfo.DataEntry = TransactionInfo.DataEntryType.Swiped : transactionInfo.TrackData = prClientCardEnquiry.strTrackData
                        Case Else : transactionInfo.DataEntry = TransactionInfo.DataEntryType.Manual
                    End Select

                    ' The card number and other details are replaced with the values the
                    ' gateway returns.
                    transactionInfo.CardNumber = prClientCardEnquiry.strCardNumber
                    ' The CV2 and issue number lengths are taken as numbers from the gateway, not
                    ' worked out from any values already on the transaction.
                    transactionInfo.Cv2NumberLength = prClientCardEnquiry.CV2NumberLength
                    transactionInfo.IssueNumberLength = prClientCardEnquiry.IssueNumberLength
                    transactionInfo.CardScheme = prClientCardEnquiry.strSchemeName
                    transactionInfo.AddressDigits = prClientCardEnquiry.strAddressDigits
                    transactionInfo.PostalCode = prClientCardEnquiry.strPostCode
                    transactionInfo.RegistrationNumber = prClientCardEnquiry.strRegistration
                    ' The mileage arrives as text and is converted to an integer here.
                    transactionInfo.OdometerReading = TextUtils.ConvertToInt(prClientCardEnquiry.strMileage)
                    transactionInfo.SupplemntaryId = prClientCardEnquiry.strSupplementaryId
                    ' These fuel-related values are copied whatever the card class, so a non-fuel
                    ' card also overwrites DriverCode, VehicleCode, FuelClientReference,
                    ' AdditionalInfo, UnEncryptedId and WorkOrder.
                    transactionInfo.DriverCode = prClientCardEnquiry.DriverCode
                    transactionInfo.VehicleCode = prClientCardEnquiry.VehicleCode
                    transactionInfo.FuelClientReference = prClientCardEnquiry.FuelClientReference
                    transactionInfo.AdditionalInfo = prClientCardEnquiry.AdditionalInfo
                    transactionInfo.UnEncryptedId = prClientCardEnquiry.UnEncryptedId
                    transactionInfo.WorkOrder = prClientCardEnquiry.WorkOrder

                    ' Assume only those Fuel Products allowed by the card are also allowed by the server
                    transactionInfo.FuelProductInfo.SetAllowedProducts(prClientSession.GetServerFuelProdeucts())

                    ' A CV2 already on the transaction is kept; the gateway value only fills
                    ' an empty one.
                    If transactionInfo.Cv2Number.Length = 0 Then
                        If prClientCardEnquiry.strCv2.Length > 0 Then
                            transactionInfo.Cv2Number = prClientCardEnquiry.strCv2
                        End If
                    End If

                    ' The two halves of a four-character expiry date are swapped. For example,
                    ' "2612" becomes "1226". Any other length leaves ExpiryDate unchanged.
                    If prClientCardEnquiry.strExpiryDate.Length = 4 Then transactionInfo.ExpiryDate = TextUtils.Concatenate(prClientCardEnquiry.strExpiryDate.Substring(2, 2), prClientCardEnquiry.strExpiryDate.Substring(0, 2))

                    ' Each listed gateway card class maps to a CardClassification, and any class
                    ' not listed becomes NotDefined. Only FUEL also changed which requirement list
                    ' was read above.
                    Select Case prClientCardEnquiry.lCardClass
                        Case PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CARD_CREDIT : transactionInfo.CardClassification = TransactionInfo.CardClass.CreditCard
                        Case PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CARD_DEBIT_CHEQUE : transactionInfo.CardClassification = TransactionInfo.CardClass.DebitOrChequeCard
                        Case PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CARD_FOODSTAMP : transactionInfo.CardClassification = TransactionInfo.CardClass.FoodStampCard
                        Case PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_CARD_GIFT : transactionInfo.CardClassification = TransactionInfo.CardClass.GiftCard
                        Case PRClientCardEnquiry.PRCARDENQUIRY_CARDCLASS.PRCARDENQUIRY_FUEL : transactionInfo.CardClassification = TransactionInfo.CardClass.FuelCard
                        Case Else : transactionInfo.CardClassification = TransactionInfo.CardClass.NotDefined
                    End Select

                    ' These only mark reference texts as numeric; a text already marked stays
                    ' marked.
                    If prClientCardEnquiry.ReferenceText1Numeric Then
                        ' The indexes 1 to 4 match ReferenceText1 to ReferenceText4, which the
                        ' fuel FREE_TEXT requirements feed.
                        transactionInfo.SetReferenceTextAsNumeric(1)
                    End If
                    If prClientCardEnquiry.ReferenceText2Numeric Then
                        transactionInfo.SetReferenceTextAsNumeric(2)
                    End If
                    If prClientCardEnquiry.ReferenceText3Numeric Then
                        transactionInfo.SetReferenceTextAsNumeric(3)
                    End If
                    If prClientCardEnquiry.ReferenceText4Numeric Then
                        transactionInfo.SetReferenceTextAsNumeric(4)
                    End If

                    ' This must run before the DCC step, which reads allowed currency 0 from
                    ' the list this call loads. If it fails, result is InternalError and the
                    ' DCC and country-code steps are skipped.
                    If ProcessCurrencyList(prClientCardEnquiry.strCurrencies, currencyInfo, transactionInfo, validateCurrencies) = MethodReturnCodes.MethodReturnCode.Success Then

                        ' With dccLookup False, the enquiry succeeds as soon as the currency list
                        ' is processed.
                        If dccLookup Then

                            ' The DCC enquiry runs on the same session as the card enquiry, before
                            ' any logout or stop.
                            prClientDccEnquiry = New PRClientDccEnquiry
                            prClientDccEnquiry.Session = prClientSession
                            ' An enquiry made with no entry type is sent to DCC as manual with
                            ' the card number; every other entry type is sent as swiped with
                            ' the transaction's track data.
                            If prClientDataEntry = PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_NONE Then prClientDccEnquiry.lDataEntry = PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DATAENTRY_MANUAL Else prClientDccEnquiry.lDataEntry = PRClientDccEnquiry.PRDCCENQUIRY_DATAENTRY.PRDCCENQUIRY_DATAENTRY_SWIPED
                            ' The requested entry code decides here, not the one the gateway
                            ' reported. A swiped, keyed or contactless request sends
                            ' transactionInfo.TrackData, which after a swiped result is the track
                            ' data copied back above.
                            If prClientDataEntry = PRClientCardEnquiry.PRCARDENQUIRY_DATAENTRY.PRCARDENQUIRY_DATAENTRY_NONE Then prClientDccEnquiry.strCardNumber = transactionInfo.CardNumber Else prClientDccEnquiry.strTrackData = transactionInfo.TrackData

                            ' The first allowed currency is the one offered for conversion.
                            transactionInfo.GetAllowedCurrencyInfo(0, currencyCode, currencyName, exponent)
                            ' currencyCode is whatever GetAllowedCurrencyInfo wrote for allowed
                            ' currency 0, and it names the conversion currency in the request.
                            prClientDccEnquiry.strDccCurrencyCode = currencyCode
                            ' No amount is sent, so the enquiry asks only for the rate and
                            ' currency details.
                            prClientDccEnquiry.strDccAmount = ""

                            ' TopUp is sent as a purchase. A transaction type not listed here
                            ' leaves lTransactionType unset.
                            Select Case transactionInfo.TransType
                                ' CheckBalance and LoadReversal are among the transaction types
                                ' that match no case here.
                                Case TransactionInfo.TransactionType.RefundVoid : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_REFUND_VOID
                                Case TransactionInfo.TransactionType.PreAuthCancellation : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_PREAUTH_CANCEL
                                Case TransactionInfo.TransactionType.Payment : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_COMPLETION
                                Case TransactionInfo.TransactionType.Refund : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_REFUND
                                Case TransactionInfo.TransactionType.Auth : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_PREAUTH
                                Case TransactionInfo.TransactionType.Sale : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_PURCHASE
                                Case TransactionInfo.TransactionType.Activate : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_ACTIVATE
                                Case TransactionInfo.TransactionType.Registration : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_REACTIVATE
                                Case TransactionInfo.TransactionType.TopUp : prClientDccEnquiry.lTransactionType = PRClientDccEnquiry.PRDCCENQUIRY_TRANSTYPES.PRDCCENQUIRY_TRANS_PURCHASE
                            End Select

                            ' The customer counts as present only in Manual transaction mode,
                            ' which was sent as POS above.
                            prClientDccEnquiry.bCustomerPresent = (transactionInfo.TransMode = TransactionInfo.TransactionMode.Manual)

                            ' A failed DCC enquiry is only logged; result is still set to
                            ' Success below and the card enquiry stands.
                            If prClientDccEnquiry.DccEnquiry() <> 0 Then

                                ' The gateway text is wrapped in brackets, so a message X is
                                ' logged as "Dcc enquiry failed [X]". The code logged is 0, not
                                ' the gateway's error code.
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, TextUtils.Concatenate("Dcc enquiry failed [", prClientDccEnquiry.strErrorMessage, "]"), 0, _errorInfo)

                            ElseIf prClientDccEnquiry.bDccAllowed Then

                                ' This runs only when DccEnquiry returned 0 and bDccAllowed is
                                ' True. A successful enquiry that does not allow DCC adds nothing
                                ' to transactionInfo.
                                csv = New CSVRecord
                                ' extraDccFields is reset to an empty array before BreakOutFields
                                ' fills it, and extraDccFieldCount holds the count it returns.
                                extraDccFields = New String() {}
                                Dim extraDccInfo As String
                                ' Both values default to empty strings. If the split yields one
                                ' field, dccMargin takes it and secondField stays empty; if it
                                ' yields none, both stay empty.
                                Dim dccMargin As String = ""
                                Dim secondField As String = ""

                                ' Colons are replaced with commas so the CSV parser splits the
                                ' extra DCC information on them. For example, "A:B" gives
                                ' fields "A" and "B".
                                extraDccInfo = prClientDccEnquiry.strExtraDccInfo.Replace(":", ",")
                                csv.BreakOutFields(extraDccFields, extraDccFieldCount, extraDccInfo)

                                ' The count guards each index, so missing fields stay empty
                                ' strings. The first field goes to SetDccValues and the second
                                ' to AddDccInformation.
                                If extraDccFieldCount >= 1 Then dccMargin = extraDccFields(0)
                                If extraDccFieldCount >= 2 Then secondField = extraDccFields(1)

                                ' AddDccInformation receives the gateway's rate, narrative,
                                ' disclaimer, currency code, name and exponent, timestamp and
                                ' display settings, with secondField as its eighth argument.
                                transactionInfo.AddDccInformation(prClientDccEnquiry.strExchangeRate, prClientDccEnquiry.strDccNarrative, prClientDccEnquiry.strReceiptDisclaimer, prClientDccEnquiry.strCurrencyCode, prClientDccEnquiry.strCurrencyName, prClientDccEnquiry.lCurrencyExponent, prClientDccEnquiry.strForeignSourceTimestamp, secondField, prClientDccEnquiry.lDccDisplayOptions, prClientDccEnquiry.lExchangeRateDisplayDecimals, prClientDccEnquiry.strMarkupTrailerText)

                                ' SetDccValues gets the DCC currency, rate, amount and exponent,
                                ' with empty strings in the fifth and seventh places and dccMargin
                                ' in the sixth.
                                transactionInfo.SetDccValues(prClientDccEnquiry.strCurrencyCode, prClientDccEnquiry.strExchangeRate, prClientDccEnquiry.strAmount, prClientDccEnquiry.lCurrencyExponent, "", dccMargin, "")

                            End If

                            ' The DCC object is released before result is set, whichever of the
                            ' three DCC outcomes happened.
                            prClientDccEnquiry = Nothing
                            result = MethodReturnCodes.MethodReturnCode.Success
                        Else
                            ' Without a DCC lookup, a processed currency list is enough for
                            ' Success.
                            result = MethodReturnCodes.MethodReturnCode.Success
                        End If

                        ' Both branches above set Success, so this test passes whenever the
                        ' currency list was processed.
                        If result = MethodReturnCodes.MethodReturnCode.Success Then

                            ' The country code is requested only for keyed or contactless
                            ' entry, judged after the gateway's reported entry method was
                            ' applied above.
                            If getCustomerCountryCode AndAlso (transactionInfo.DataEntry = TransactionInfo.DataEntryType.Keyed Or transactionInfo.DataEntry = TransactionInfo.DataEntryType.Contactless) Then

                                ' The add-amount request is made only to read back a country code.
                                ' It runs on the same session as the card enquiry.
                                Dim prClientAddAmount As New PRClientAddAmount
                                Dim addAmountTransInfo As New PRClientTransInfo

                                prClientAddAmount.Session = prClientSession

                                ' The add-amount request is always sent in POS mode, whatever
                                ' the transaction mode.
                                addAmountTransInfo.lTransactionMode = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSMODE.PRTRANSINFO_TRANSMODE_POS

                                ' DataEntry here is the value the gateway reported, and the guard
                                ' above lets only Keyed or Contactless through. So the Else branch
                                ' always means contactless.
                                If transactionInfo.DataEntry = TransactionInfo.DataEntryType.Keyed Then
                                    addAmountTransInfo.lDataEntry = PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_KEYED
                                Else
                                    addAmountTransInfo.lDataEntry = PrClient.PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DATAENTRY_CONTACTLESS
                                End If

                                ' The currency code and amount are taken from transactionInfo as
                                ' they stand, not from the DCC results.
                                addAmountTransInfo.strISOCode = transactionInfo.CurrencyCode
                                addAmountTransInfo.strSaleAmount = transactionInfo.TransactionAmount

                                ' Auth, Payment and PreAuthCancellation are sent as a
                                ' pre-auth; every other type is sent as a purchase.
                                If transactionInfo.TransType = TransactionInfo.TransactionType.Auth Or transactionInfo.TransType = TransactionInfo.TransactionType.Payment Or transactionInfo.TransType = TransactionInfo.TransactionType.PreAuthCancellation Then
                                    addAmountTransInfo.lTransactionType = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANS_PREAUTH
                                Else
                                    addAmountTransInfo.lTransactionType = PrClient.PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TRANS_PURCHASE
                                End If

                                ' A failed add-amount request is only logged; result stays
                                ' Success and CustomerCountryCode is left unchanged.
                                If prClientAddAmount.PerformAddAmountRequest(addAmountTransInfo) <> 0 Then
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.FileTransfer, "AddAmount processing failed", 0, _errorInfo)
                                Else
                                    ' The country code is read back from the same
                                    ' PRClientTransInfo object that was passed to
                                    ' PerformAddAmountRequest.
                                    transactionInfo.CustomerCountryCode = addAmountTransInfo.strCountryCode
                                End If

                            End If

                        End If

                    Else
                        ' A currency list that cannot be processed makes the whole enquiry
                        ' fail, even though the card details above were already copied.
                        result = MethodReturnCodes.MethodReturnCode.InternalError
                    End If

            End Select

            ' Logout only runs when sessionOk is true, so a failed start or login is never
            ' logged out, only stopped.
            If Not (_maintainConnection) Then
                ' When no connection is held, Logout runs after every enquiry outcome, including
                ' returns 1 to 4 and a return outside 0 to 4.
                prClientLogin.Logout()
            End If

        End If

        ' StopClient runs on every path when no connection is held, including when the
        ' parameters were missing or StartClient failed. With a held connection, only an
        ' InternalError result drops it, so a communication error keeps it open.
        If Not (_maintainConnection) Then
            ' StopClient follows Logout, so a per-call connection is closed before the end
            ' snapshot is written.
            prClientSession.StopClient()
        ElseIf result = MethodReturnCodes.MethodReturnCode.InternalError Then
            ' LogoutClient is passed False. This is reached by an InternalError from return 1,
            ' return 2, a return outside 0 to 4 or a failed currency list.
            LogoutClient(False)
        End If

        ' The end snapshot records transactionInfo after the enquiry filled it, together with the
        ' final result. The early returns for bad arguments skip both snapshots.
        If _logXmlTransaction Then _xmlTransactionInfoParameters.AddTransactionInfoNode(_pathAndFileNameEnd, "CardEnquiry", transactionInfo, _errorInfo, result)

        ' result is InternalError unless a path above set Success or CommunicationError, or
        ' InternalLogin returned another code.
        Return result

    End Function

End Class
