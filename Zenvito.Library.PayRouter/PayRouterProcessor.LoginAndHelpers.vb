Imports Zenvito.Library.TransactionData

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "Private Members"

#End Region

#Region "Private Methods"

    'This will loop through the currency data and will add 
    'each currency to the transaction info allowed currency list
    Private Function ProcessCurrencyList(ByVal currencies As String, ByRef currencyInfo As CurrencyInfo, ByRef transactionInfo As TransactionInfo, ByVal validateCurrencies As Boolean) As Common.MethodReturnCodes.MethodReturnCode

        ' Starts as GeneralFail, and only a full pass through every record turns it into
        ' Success.
        Dim methodReturnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralFail
        Dim currencyRecordIndex As Integer
        Dim startPositioninCurrencyFields As Integer
        Dim currencyListLength As Integer
        Dim noOfCurrencies As Integer
        Dim currencyFieldsLength As Integer

        If currencies Is Nothing Or currencyInfo Is Nothing Or transactionInfo Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Null value(s) passed", 0, _errorInfo)
        Else
            'Check for zero lengths
            If currencies.Length = 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Zero length value(s) passed", 0, _errorInfo)
            Else
                currencyFieldsLength = currencies.Length
                'Check we have valid currency list length  (Each Currency record is 4 bytes: iso alpha (3 bytes) + exponent (1 byte))
                If currencyFieldsLength Mod 4 <> 0 Then
                    ' Lengths such as 6 or 9 are rejected here, before anything is added to
                    ' the list.
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, Common.TextUtils.Concatenate("Currency list mod 4 <>0", currencies, ")"), 0, _errorInfo)
                Else
                    currencyListLength = currencies.Length
                    startPositioninCurrencyFields = 0
                    ' The length is a multiple of 4 by now, so the division is exact.
                    ' "GBP2USD2" has length 8, which gives 2 records read at offsets 0 and 4,
                    ' with their exponent digits at offsets 3 and 7.
                    noOfCurrencies = Common.TextUtils.ConvertToInt(CStr(currencyListLength / 4))
                    Dim bFailedToFindCurrency As Boolean = False
                    currencyRecordIndex = -1
                    For ctr = 0 To noOfCurrencies - 1 Step 1
                        ' Without validation the numeric code is "Unknown", and the exponent
                        ' is the single character after the three-letter code.
                        If (Not validateCurrencies) Then
                            'If not currency validation then just add the currency code without validating.
                            transactionInfo.AddAllowedCurrency(currencies.Substring(startPositionInCurrencyFields, 3), "Unknown", Common.TextUtils.ConvertToInt(currencies.Substring(startPositionInCurrencyFields + 3, 1)))
                            startPositionInCurrencyFields = startPositionInCurrencyFields + 4
                        Else
                            'Validate currency iso alpha against our currency record, if not found then fail.
                            currencyRecordIndex = currencyInfo.GetRecordIndex(CurrencyInfo.CurrencyFields.IsoAlpha, currencies.Substring(startPositionInCurrencyFields, 3))
                            'Check that we have a currency match.
                            If currencyRecordIndex = -1 Then
                                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, Common.TextUtils.Concatenate("Currency record not found for iso alpha (", currencies.Substring(startPositionInCurrencyFields, 3), ")"), 0, _errorInfo)
                                bFailedToFindCurrency = True
                                ' Currencies added before the unmatched one stay in
                                ' transactionInfo's allowed list. The method still returns
                                ' GeneralFail, so callers cannot assume the list is untouched
                                ' after a failure.
                                Exit For
                            Else
                                'We've got a currency match so extract the other data (all data is available in the currency record)
                                transactionInfo.AddAllowedCurrency(currencies.Substring(startPositionInCurrencyFields, 3), currencyInfo.GetFieldValue(currencyRecordIndex, CurrencyInfo.CurrencyFields.IsoNumeric), Common.TextUtils.ConvertToInt(currencyInfo.GetFieldValue(currencyRecordIndex, CurrencyInfo.CurrencyFields.Exponent)))
                                startPositionInCurrencyFields = startPositionInCurrencyFields + 4
                            End If
                        End If
                    Next

                    If Not bFailedToFindCurrency Then
                        methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.Success
                    End If
                End If
            End If
        End If

        Return methodReturnCode

    End Function

    ''' <summary>
    ''' Fills fields with one "PAN;expiry" string per PanList entry, in PanList order, so a
    ''' response can be matched back by index. If PanList is Nothing, fields is left as it was
    ''' and GeneralFail is returned.
    ''' </summary>
    Private Function BuildPanlist(ByVal tokeninfo As TokenInfo, ByRef fields As String()) As Integer

        Dim Result As Integer = Common.MethodReturnCodes.MethodReturnCode.GeneralFail
        Dim i As Integer = 0

        If Not tokeninfo.PanList Is Nothing Then
            ' An empty PanList gives a zero-length array, and the method still returns
            ' Success.
            ReDim fields(tokeninfo.PanList.Count - 1)
            For Each pan As Zenvito.Library.TransactionData.PanInfo In tokeninfo.PanList
                fields(i) = Common.TextUtils.Concatenate(pan.PAN, Convert.ToChar(";"), pan.ExpiryDate)
                i += 1
            Next
            Result = Common.MethodReturnCodes.MethodReturnCode.Success
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Same as BuildPanlist, but each entry is only the token. Order again follows PanList.
    ''' </summary>
    Private Function BuildTokenlist(ByVal tokeninfo As TokenInfo, ByRef fields As String()) As Integer
        Dim Result As Integer = Common.MethodReturnCodes.MethodReturnCode.GeneralFail
        Dim i As Integer = 0

        If Not tokeninfo.PanList Is Nothing Then
            ReDim fields(tokeninfo.PanList.Count - 1)
            For Each pan As Zenvito.Library.TransactionData.PanInfo In tokeninfo.PanList
                fields(i) = pan.Token
                i += 1
            Next
            Result = Common.MethodReturnCodes.MethodReturnCode.Success
        End If
        Return Result
    End Function

    ''' <summary>
    ''' tokenList is read by position against PanList. It needs at least PanList.Count entries
    ''' in the same order as the list sent, or indexing throws IndexOutOfRangeException. Always
    ''' returns Success.
    ''' </summary>
    Private Function MapTokenResponseToTokenInfo(ByVal tokenList As String(), ByRef tokenInfo As TokenInfo) As Integer
        Dim iResult As Integer = Common.MethodReturnCodes.MethodReturnCode.Success

        Dim i As Integer = 0
        Dim singleCardCsv As New Common.CSVRecord(False, Convert.ToChar(";"))
        Dim singleCard As String() = {}
        Dim numberofFields As Integer = 0

        For Each pan As Zenvito.Library.TransactionData.PanInfo In tokenInfo.PanList
            ' An empty entry leaves that card unchanged. A non-empty entry must split on ";"
            ' into at least two fields: the token, then the card scheme id.
            If (Not tokenList(i) = "") Then
                singleCardCsv.BreakOutFields(singleCard, numberofFields, tokenList(i))
                pan.Token = singleCard(0)
                pan.CardSchemeId = singleCard(1)
            End If

            i += 1
        Next

        Return iResult
    End Function

    ''' <summary>
    ''' panList is matched by position to PanList, so it needs at least one entry per card, in
    ''' the same order. Always returns Success.
    ''' </summary>
    Private Function MapPanResponseToTokenInfo(ByVal panList As String(), ByRef tokenInfo As TokenInfo) As Integer
        Dim iResult As Integer = Common.MethodReturnCodes.MethodReturnCode.Success

        Dim i As Integer = 0
        Dim singleCardCsv As New Common.CSVRecord(False, Convert.ToChar(";"))
        Dim singleCard As String() = {}
        Dim numberofFields As Integer = 0

        For Each pan As Zenvito.Library.TransactionData.PanInfo In tokenInfo.PanList

            ' The split runs for every entry. Fields are copied only for non-empty entries,
            ' which must hold PAN, expiry and scheme id separated by ";".
            singleCardCsv.BreakOutFields(singleCard, numberofFields, panList(i))

            If (Not panList(i) = "") Then
                pan.PAN = singleCard(0)
                pan.ExpiryDate = singleCard(1)
                pan.CardSchemeId = singleCard(2)
            End If

            i += 1
        Next

        Return iResult
    End Function

    ''' <summary>
    ''' The iMC/bMC host values become the customer receipt rules (first argument True). The
    ''' iCC/bCC values become the merchant receipt rules (False).
    ''' </summary>
    Private Sub StoreReceiptPrintingRules(ByRef transactionInfo As TransactionData.TransactionInfo, ByRef prclientTransactionInfo As Zenvito.Library.PrClient.PRClientTransInfo)

        'First we need to set off the customer receipt rules. Once an item is specified as FALSE / NOT / -1 then it will not be
        'printed so we look for the TRUE / set rules only 
        Dim receiptRules As ReceiptRules = New ReceiptRules

        ' This is set for the customer receipt only. The merchant receipt keeps the
        ' ReceiptRules default.
        receiptRules.PrintCardNumber = True
        ' A positive count obscures that many digits, while zero or negative turns obscuring
        ' off. When the host sets right-justify, the digits are not obscured from the left.
        If prclientTransactionInfo.iMCPANChars > 0 Then
            receiptRules.ObscureDigitCount = prclientTransactionInfo.iMCPANChars

            If prclientTransactionInfo.bMCRJustify Then
                receiptRules.ObscureDigitsLeft = False
            Else
                receiptRules.ObscureDigitsLeft = True
            End If

            receiptRules.ObscureDigits = True
        Else
            receiptRules.ObscureDigits = False
        End If

        ' Each print flag is only ever switched on. A false host flag leaves the ReceiptRules
        ' default in place.
        If prclientTransactionInfo.bMCPrintExpDate Then
            receiptRules.PrintExpiryDate = True
        End If

        If prclientTransactionInfo.bMCPrintStartDate Then
            receiptRules.PrintStartDate = True
        End If

        If prclientTransactionInfo.bMCPrintIssueNo Then
            receiptRules.PrintIssueNumber = True
        End If

        If prclientTransactionInfo.bMCPrintAuthSource Then
            receiptRules.PrintAuthSource = True
        End If

        If prclientTransactionInfo.bMCPrintGratuityLine Then
            receiptRules.PrintGratuityLine = True
        End If

        If prclientTransactionInfo.bMCPrintSignatureLine Then
            receiptRules.PrintSignatureLine = True
        End If

        If prclientTransactionInfo.bMCPrintCvm Then
            receiptRules.PrintCvm = True
        End If

        transactionInfo.SetReceiptRules(True, receiptRules)

        'Now do the same for the merchant receipt rules

        receiptRules = New ReceiptRules

        ' receiptRules was replaced with a new object just above, so no customer setting
        ' carries over. The same positive-count rule applies here.
        If prclientTransactionInfo.iCCPANChars > 0 Then
            receiptRules.ObscureDigitCount = prclientTransactionInfo.iCCPANChars

            If prclientTransactionInfo.bCCRJustify Then
                receiptRules.ObscureDigitsLeft = False
            Else
                receiptRules.ObscureDigitsLeft = True
            End If

            receiptRules.ObscureDigits = True
        Else
            receiptRules.ObscureDigits = False
        End If

        If prclientTransactionInfo.bCCPrintExpDate Then
            receiptRules.PrintExpiryDate = True
        End If

        If prclientTransactionInfo.bCCPrintStartDate Then
            receiptRules.PrintStartDate = True
        End If

        If prclientTransactionInfo.bCCPrintIssueNo Then
            receiptRules.PrintIssueNumber = True
        End If

        If prclientTransactionInfo.bCCPrintAuthSource Then
            receiptRules.PrintAuthSource = True
        End If

        If prclientTransactionInfo.bCCPrintGratuityLine Then
            receiptRules.PrintGratuityLine = True
        End If

        If prclientTransactionInfo.bCCPrintSignatureLine Then
            receiptRules.PrintSignatureLine = True
        End If

        If prclientTransactionInfo.bCCPrintCvm Then
            receiptRules.PrintCvm = True
        End If

        transactionInfo.SetReceiptRules(False, receiptRules)

    End Sub

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Used to log into the payment system. Once logged in successfully then 
    ''' the payment system allows transactions to occurr 
    ''' </summary>
    ''' <remarks>Returns fail if merchant id is zero length</remarks>
    ''' <param name="merchantId">Merchant id</param>
    ''' <param name="clientId">Clerk id</param>
    ''' <param name="password">Password</param>
    ''' <param name="connectionInfo">Connection information which tells payment system how 
    ''' to connect to the payment host</param>
    ''' <returns>Success if loggedin successfully.</returns>
    ''' <seealso cref="Zenvito.Library.Common.MethodReturnCodes"></seealso>
    Public Function LoginClient(ByVal merchantId As String, ByVal clientId As String, ByVal password As String, ByRef connectionInfo As ConnectionInfo, Optional ByVal disableDcc As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.LoginClient

        ' The result stays GeneralFail for null arguments, an empty merchantId or a missing
        ' parameters object. Only merchantId is checked for length, so an empty clientId or
        ' password still goes to InternalLogin.
        Dim methodReturnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralFail

        'Check for nulls.
        If merchantId Is Nothing Or clientId Is Nothing Or password Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Null value(s) passed", 0, _errorInfo)
        Else
            'Check for zero lengths
            If merchantId.Length = 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Zero length value(s) passed", 0, _errorInfo)
            Else

                ' The start node records _loggedIn as it was before this call, and GeneralFail
                ' as the code, since no result exists yet.
                If _logXmlTransaction Then
                    'Add the transaction start tag
                    _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameStart, "LoginClient", _loggedIn, methodReturnCode)
                End If

                ' In this mode _session and _login are kept in fields for LogoutClient,
                ' ResetChipAndPinDevice and GetClientPrivilege. Any earlier references held
                ' there are replaced.
                If _maintainConnection Then

                    'Start and login once
                    'start a new session
                    _session = New PrClient.PRClientSession

                    'create a new login object and pass it the session to use
                    _login = New PrClient.PRClientLogin

                    'Get the parms object from the connection object
                    Dim params As Zenvito.Library.PrClient.PRClientParms
                    params = GetPrClientParametersObject(connectionInfo)

                    'Check for null params
                    If params Is Nothing Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Parameters object is nothing", 0, _errorInfo)
                    Else

                        ' disableDcc can only switch automatic DCC off. False leaves whatever
                        ' value came from connectionInfo.
                        If disableDcc Then
                            ' Disable DCC 
                            params.bAutomaticDcc = False
                        End If

                        'start the session
                        Dim client_start_res As Integer
                        ' Start results 0 and 2 both count as connected. Any other value gives
                        ' ConnectionFailure without calling InternalLogin.
                        client_start_res = _session.StartClient(params, False, False, _merchantLanguageCode)

                        'check if we were successful in connecting to the payment system
                        If client_start_res = PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Or client_start_res = PrClient.PRClientSession.CommsResult.PRRES_INOFFLINEMODE Then
                            'Add the session object to the login object
                            _login.Session = _session

                            'Now Login
                            methodReturnCode = InternalLogin(_login, merchantId, clientId, password, connectionInfo)
                        Else
                            ' unable to connect
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Failed connecting to PayRouter", 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                        End If

                    End If

                    'Check if we were logged in succesfully
                    If methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.Success Then
                        ' _loggedIn is set only on this path. On failure the session is
                        ' stopped, but _session and _login still hold their objects, so
                        ' LogoutClient's Nothing checks will pass.
                        _loggedIn = True
                    Else
                        _session.StopClient()
                    End If


                Else

                    'Start Login Logout, Login Logout for each iteration

                    'start a new session
                    Dim mySession As PrClient.PRClientSession
                    ' This mode never sets _session. The session lives only for this call: it
                    ' is started, used to check the credentials, and stopped before returning.
                    mySession = New PrClient.PRClientSession

                    'Get the parms object from the connection object
                    Dim params As Zenvito.Library.PrClient.PRClientParms
                    params = GetPrClientParametersObject(connectionInfo)

                    'Check for null params
                    If params Is Nothing Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Parameters object is nothing", 0, _errorInfo)
                    Else
                        If disableDcc Then
                            ' Disable DCC 
                            params.bAutomaticDcc = False
                        End If

                        'start the session
                        Dim client_start_res As Integer
                        client_start_res = mySession.StartClient(params, False, False, _merchantLanguageCode)

                        'check if we were successful in connecting to the payment system
                        If client_start_res = PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Or client_start_res = PrClient.PRClientSession.CommsResult.PRRES_INOFFLINEMODE Then
                            'create a new login object and pass it the session to use
                            _login = New PrClient.PRClientLogin

                            'Add the session object to the login object
                            _login.Session = mySession

                            'Now Login
                            methodReturnCode = InternalLogin(_login, merchantId, clientId, password, connectionInfo)


                            ' _loggedIn is not set anywhere on this path, so this test sees
                            ' whatever state earlier calls left.
                            If _loggedIn Then
                                'Logout the login
                                _login.Logout()
                            End If

                            'Stop the session
                            mySession.StopClient()
                        Else
                            ' unable to connect
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Failed connecting to PayRouter", 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                        End If

                    End If

                End If

                ' The end node records the final _loggedIn and the return code.
                If _logXmlTransaction Then
                    'Add the transaction end tag
                    _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameEnd, "LoginClient", _loggedIn, methodReturnCode)
                End If

            End If
        End If

        'Return the result
        Return methodReturnCode

    End Function

    ''' <summary>
    ''' Same flow as the String overload. Only the password type differs, and it is passed
    ''' through to InternalLogin as given.
    ''' </summary>
    Public Function LoginClient(ByVal merchantId As String, ByVal clientId As String, ByVal password As System.Security.SecureString, ByRef connectionInfo As ConnectionInfo, Optional ByVal disableDcc As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.LoginClient

        Dim methodReturnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralFail

        'Check for nulls.
        If merchantId Is Nothing Or clientId Is Nothing Or password Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Null value(s) passed", 0, _errorInfo)
        Else
            'Check for zero lengths
            If merchantId.Length = 0 Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Zero length value(s) passed", 0, _errorInfo)
            Else

                If _logXmlTransaction Then
                    'Add the transaction start tag
                    _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameStart, "LoginClient", _loggedIn, methodReturnCode)
                End If

                If _maintainConnection Then

                    'Start and login once
                    'start a new session
                    _session = New PrClient.PRClientSession

                    'create a new login object and pass it the session to use
                    _login = New PrClient.PRClientLogin

                    'Get the parms object from the connection object
                    Dim params As Zenvito.Library.PrClient.PRClientParms
                    params = GetPrClientParametersObject(connectionInfo)

                    'Check for null params
                    If params Is Nothing Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Parameters object is nothing", 0, _errorInfo)
                    Else

                        ' As in the other overload, this can only turn automatic DCC off.
                        If disableDcc Then
                            ' Disable DCC 
                            params.bAutomaticDcc = False
                        End If

                        'start the session
                        Dim client_start_res As Integer
                        ' Start results 0 and 2 both count as connected here too.
                        client_start_res = _session.StartClient(params, False, False, _merchantLanguageCode)

                        'check if we were successful in connecting to the payment system
                        If client_start_res = PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Or client_start_res = PrClient.PRClientSession.CommsResult.PRRES_INOFFLINEMODE Then
                            'Add the session object to the login object
                            _login.Session = _session

                            'Now Login
                            methodReturnCode = InternalLogin(_login, merchantId, clientId, password, connectionInfo)
                        Else
                            ' unable to connect
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Failed connecting to PayRouter", 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                        End If

                    End If

                    'Check if we were logged in succesfully
                    If methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.Success Then
                        ' _loggedIn is set only here in this overload. A failed login stops
                        ' the session but keeps the _session and _login references.
                        _loggedIn = True
                    Else
                        _session.StopClient()
                    End If


                Else

                    'Start Login Logout, Login Logout for each iteration

                    'start a new session
                    Dim mySession As PrClient.PRClientSession
                    mySession = New PrClient.PRClientSession

                    'Get the parms object from the connection object
                    Dim params As Zenvito.Library.PrClient.PRClientParms
                    params = GetPrClientParametersObject(connectionInfo)

                    'Check for null params
                    If params Is Nothing Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Parameters object is nothing", 0, _errorInfo)
                    Else

                        If disableDcc Then
                            ' Disable DCC 
                            params.bAutomaticDcc = False
                        End If

                        'start the session
                        Dim client_start_res As Integer
                        client_start_res = mySession.StartClient(params, False, False, _merchantLanguageCode)

                        'check if we were successful in connecting to the payment system
                        If client_start_res = PrClient.PRClientSession.CommsResult.PRRES_SUCCESS Or client_start_res = PrClient.PRClientSession.CommsResult.PRRES_INOFFLINEMODE Then
                            'create a new login object and pass it the session to use
                            _login = New PrClient.PRClientLogin

                            'Add the session object to the login object
                            _login.Session = mySession

                            'Now Login
                            methodReturnCode = InternalLogin(_login, merchantId, clientId, password, connectionInfo)


                            If _loggedIn Then
                                'Logout the login
                                _login.Logout()
                            End If

                            'Stop the session
                            mySession.StopClient()
                        Else
                            ' unable to connect
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Failed connecting to PayRouter", 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                        End If

                    End If

                End If

                If _logXmlTransaction Then
                    'Add the transaction end tag
                    _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameEnd, "LoginClient", _loggedIn, methodReturnCode)
                End If

            End If
        End If

        'Return the result
        Return methodReturnCode

    End Function

    ''' <summary>
    ''' Used to log out of the payment system. Once logged out then 
    '''  transactions can no longer be processed 
    ''' </summary>
    ''' <returns>Success if logged out successfully.</returns>
    ''' <remarks>Fails if not loggedin (cannot log out if not loggedin) </remarks>
    ''' <seealso cref="Zenvito.Library.Common.MethodReturnCodes"></seealso>
    Public Function LogoutClient(Optional ByVal sendRemoveCardRequest As Boolean = False) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.LogoutClient

        ' Needs both _session and _login. If either is Nothing, it returns GeneralFail without
        ' writing any XML nodes. _loggedIn is not checked, and Success is returned whatever
        ' Logout and StopClient do.
        Dim methodReturnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralFail

        If _session Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Session object is nothing", 0, _errorInfo)
        Else
            If _login Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Login object is nothing", 0, _errorInfo)
            Else

                If _logXmlTransaction Then
                    'Add the transaction start tag
                    _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameStart, "LogoutClient", _loggedIn, methodReturnCode)
                End If

                ' The remove-card request goes through _session, so it must be sent before the
                ' session is stopped below.
                If sendRemoveCardRequest Then
                    Dim prClientRemoveCard As PrClient.PRClientRemoveCard
                    prClientRemoveCard = New PrClient.PRClientRemoveCard()
                    prClientRemoveCard.Session = _session
                    prClientRemoveCard.RemoveCard()
                End If

                'Logout
                _login.Logout()

                'Stop the session
                _session.StopClient()

                'Reset the member variables
                _login = Nothing
                ' Clearing these makes later calls fail their Nothing checks until the next
                ' maintained login.
                _session = Nothing
                _loggedIn = False

                methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.Success

                If _logXmlTransaction Then
                    'Add the transaction end tag
                    _xmlTransactionInfoParameters.AddLoggedinStatusNode(_pathAndFileNameEnd, "LogoutClient", _loggedIn, methodReturnCode)
                End If
            End If
        End If

        'Return the result
        Return methodReturnCode


    End Function

    ''' <summary>
    ''' Sends a Remove Card request to the Chip and Pin device 
    ''' </summary>
    ''' <returns>Success or failure</returns>
    Public Function ResetChipAndPinDevice() As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ResetChipAndPinDevice
        ' Needs _session and _login. When not logged in, no request reaches the device, yet
        ' Success is still returned.
        Dim methodReturnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralFail

        If _session Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Session object is nothing", 0, _errorInfo)
        Else
            If _login Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Login object is nothing", 0, _errorInfo)
            Else
                If _logXmlTransaction Then
                    'In XML Mode - Add the response string to the XML
                    _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "ResetChipAndPinDevice", methodReturnCode)
                End If

                'Send a remove card request
                If _loggedIn Then
                    Dim prClientRemoveCard As PrClient.PRClientRemoveCard
                    prClientRemoveCard = New PrClient.PRClientRemoveCard()
                    prClientRemoveCard.Session = _session
                    prClientRemoveCard.RemoveCard()
                End If

                methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.Success

                ' The end node records Success even when no remove-card request was sent.
                If _logXmlTransaction Then
                    'In XML Mode -Add the end transaction response node
                    _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "ResetChipAndPinDevice", methodReturnCode)
                End If
            End If
        End If

        'Return the result
        Return methodReturnCode

    End Function

    ''' <summary>
    ''' Changes the password
    ''' </summary>
    ''' <param name="merchantId">Merchant id</param>
    ''' <param name="clientId">Clerk id</param>
    ''' <param name="currentSecPass">Current password</param>
    ''' <param name="newSecPass">New password</param>
    ''' <param name="connectionInfo">Connection information which tells the 
    ''' payment system how to connect to the payment host.</param>
    ''' <returns>Success or failure</returns>
    Public Function ChangePassword(ByVal merchantId As String, ByVal clientId As String, ByVal currentSecPass As System.Security.SecureString, ByVal newSecPass As System.Security.SecureString, ByRef connectionInfo As ConnectionInfo) As Common.MethodReturnCodes.MethodReturnCode Implements ITransactionProcessor.ChangePassword

        ' Uses its own short-lived session, separate from _session, so it works with or
        ' without a current login. All four arguments must be non-empty.
        Dim methodReturnCode As Common.MethodReturnCodes.MethodReturnCode = Common.MethodReturnCodes.MethodReturnCode.GeneralFail

        'Check for nulls
        If merchantId Is Nothing Or clientId Is Nothing Or currentSecPass Is Nothing Or newSecPass Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Null value(s) passed", 0, _errorInfo)
        ElseIf merchantId.Length = 0 Or clientId.Length = 0 Or currentSecPass.Length = 0 Or newSecPass.Length = 0 Then
            ' Check for zero values
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Zero length value(s) passed", 0, _errorInfo)
        Else
            If _logXmlTransaction Then
                'In XML Mode - Add the response string to the XML
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameStart, "ChangePassword", methodReturnCode)
            End If

            'start a new session
            Dim mySession As PrClient.PRClientSession

            'Set up the password update object
            Dim passUpdateObj As PrClient.PRClientPasswordUpdate

            mySession = New PrClient.PRClientSession
            passUpdateObj = New PrClient.PRClientPasswordUpdate

            'Get the parms object from the connection object
            Dim params As Zenvito.Library.PrClient.PRClientParms
            params = GetPrClientParametersObject(connectionInfo)

            'Check for null params
            If params Is Nothing Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Parameters object is nothing", 0, _errorInfo)
            Else
                'start the session
                Dim client_start_res As Integer
                ' Unlike LoginClient, this passes no merchant language code. Any nonzero start
                ' result, including 2, is treated as a failed connection.
                client_start_res = mySession.StartClient(params, False, False)

                'check if we were successful in connecting to the payment system
                If (client_start_res) Then
                    ' unable to connect
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Failed connecting to PayRouter", 0, _errorInfo)
                    ' The password update is never attempted on this path.
                    methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                Else
                    'Attach the session to the password object
                    passUpdateObj.Session = mySession

                    ' Every rejection is reported as ConnectionFailure, with the reason only
                    ' in the log. A return code not listed below leaves GeneralFail.
                    Dim iRetVal As PrClient.PRClientPasswordUpdate.PRPASSUPDATE_RETURNCODE
                    'Send the password update request
                    iRetVal = passUpdateObj.UpdatePassword(merchantId, clientId, currentSecPass, newSecPass)
                    Select Case iRetVal
                        Case PrClient.PRClientPasswordUpdate.PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_SUCCESS
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.Success
                        Case PrClient.PRClientPasswordUpdate.PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_OLDPASSWORDINCORRECT
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Current password is incorrect", 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                        Case PrClient.PRClientPasswordUpdate.PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_FAILED
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, Common.TextUtils.Concatenate("Failed changing password [", passUpdateObj.strErrorMessage, "]"), 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                        Case PrClient.PRClientPasswordUpdate.PRPASSUPDATE_RETURNCODE.PRPASSUPDATE_FAILED_ALREADYUSED_OR_SIMILAR
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Failed changing password. New password has been used before or is too similar to a previous password", 0, _errorInfo)
                            methodReturnCode = Common.MethodReturnCodes.MethodReturnCode.ConnectionFailure
                    End Select

                    'Stop the session
                    mySession.StopClient()
                End If
            End If
            ' The end node is written on every path past the argument checks, including a
            ' missing parameters object.
            If _logXmlTransaction Then
                'In XML Mode - Add the response string to the XML
                _xmlTransactionInfoParameters.AddMethodReturnCodeNode(_pathAndFileNameEnd, "ChangePassword", methodReturnCode)
            End If

        End If

        Return methodReturnCode

    End Function

    ''' <summary>
    ''' Used to obtain the result of a privilege query
    ''' </summary>
    ''' <param name="privilege"> See PayRouterTransactionProcessor.LoginPrivilege enumerator for available types.</param>
    ''' <returns>Returns true or false depending on whether the client was granted the requested priveledge 
    ''' See PayRouterTransactionProcessor.LoginPrivilege enumerator for available types.</returns>
    ''' <remarks></remarks>
    Public Function GetClientPrivilege(ByVal privilege As LoginPrivilege) As Boolean Implements ITransactionProcessor.GetClientPrivilege

        ' Returns False when _login is Nothing. _loggedIn
        ' is not checked, so the answer comes from whatever _login holds, including after a
        ' failed login.
        Dim bHasPrivilege As Boolean = False

        If _logXmlTransaction Then
            ' The start node always records False, since the query has not run yet.
            _xmlTransactionInfoParameters.AddReturnValueNode(_pathAndFileNameStart, "GetClientPrivilege", bHasPrivilege)
        End If

        If _login Is Nothing Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERRORCON, "Login object is nothing", 0, _errorInfo)
        Else
            'Request from the login object
            bHasPrivilege = _login.ClientPrivilege(privilege)
        End If

        If _logXmlTransaction Then
            _xmlTransactionInfoParameters.AddReturnValueNode(_pathAndFileNameEnd, "GetClientPrivilege", bHasPrivilege)
        End If

        Return bHasPrivilege
    End Function


#End Region


End Class
