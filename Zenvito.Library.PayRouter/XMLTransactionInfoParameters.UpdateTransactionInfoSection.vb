Imports System.Xml
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData

Partial Public Class XMLTransactionInfoParameters

    ''' <summary>
    ''' Overlays transactionInfo with whatever the configured XML file holds under the given
    ''' section, or under the root when section is empty. Elements that are absent leave the
    ''' existing values on transactionInfo as they were. The return value is PARSE_OK,
    ''' FILE_NOT_FOUND, NODE_MISSING, DATA_NOT_INTEGER or EXCEPTION.
    ''' </summary>
    Public Function UpdateTransactionInfoSection(ByVal section As String, ByRef transactionInfo As TransactionInfo) As PARSEFILETYPE

        ' A fresh XmlDocument is built on every call and is never stored in _fileXmlDocumentDict.
        ' This read is therefore separate from the cached documents that
        ' ReplaceCurrentCardReaderStatusNode edits and saves, and from the path strings that cache
        ' is keyed by.
        Dim xmlDocument As New XmlDocument()
        ' parentNode is the node that every top-level field name below is resolved against. It is
        ' the named section when one is given, and the root element otherwise.
        Dim parentNode As XmlNode = Nothing
        ' parentNode2 is reused for each nested block in turn: customer receipt rules, data field
        ' requirements, DCC fields, fuel product info, merchant receipt rules and tax-free product
        ' info. Each use sits inside the If of the NodeFoundGetit call that fills it for that
        ' block.
        Dim parentNode2 As XmlNode = Nothing

        ' local variables to hold values read from XML
        Dim authSource As String = ""
        ' These string locals take the raw element text before it is tested and converted. The
        ' matching member on transactionInfo is written only after the test passes, so text that
        ' fails leaves that member at its earlier value.
        Dim avsCheckResult As String = ""
        Dim cardClassification As String = ""
        Dim cardOnFileIndicator As String = ""
        Dim cardOnFileInitiatedBy As String = ""
        Dim cardTokenAction As String = ""
        Dim currentTransactionState As String = ""
        Dim obscureDigitCount As String = ""
        Dim odometerReading As String = ""
        Dim responseReason As String = ""
        Dim startTransactionDataEntryTypes As String = ""
        Dim customerVerificationMethod As String = ""
        Dim cv2CheckResult As String = ""
        Dim cv2NumberLength As String = ""
        Dim dataEntry As String = ""
        Dim dataFieldReq As String = ""
        Dim ecommSecurityAttempted As String = ""
        Dim ecommSecurityResult As String = ""
        Dim forceOnlineReason As String = ""
        Dim errorNumber As String = ""
        Dim taxFreeProvidedBy As String = ""
        Dim taxFreeQuantity As String = ""
        Dim taxfreeReferenceNumber As String = ""
        Dim taxFreeRefundCalculationType As String = ""
        Dim taxfreeTokenLookup As String = ""
        Dim taxFreeTypeOfRefund As String = ""
        Dim transType As String = ""
        Dim transMode As String = ""
        Dim transactionReference As String = ""
        ' parseResult starts as PARSE_OK and is only ever overwritten on a failure, never reset. A
        ' DATA_NOT_INTEGER does not stop the read, so later fields are still loaded after one bad
        ' value.
        Dim parseResult As XMLTransactionInfoParameters.PARSEFILETYPE = XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK

        ' The currency loop and the tax-free product loop both use AllowedCurrencyIndex as their
        ' counter. Each For statement sets it to zero again, so the starting value here plays no
        ' part in either loop.
        Dim AllowedCurrencyIndex As Integer = 0
        Dim dccCurrencyCode As String = ""
        ' Of the DCC text values, only the exponent, the display options and the rate decimals are
        ' converted with CInt. Rate, amount, margin, narrative and the rest go on to the DCC calls
        ' as strings.
        Dim exchangeRate As String = ""
        Dim dccAmount As String = ""
        Dim dccCurrencyExponent As String = ""
        Dim dccReceiptTrailor As String = ""
        Dim dccMargin As String = ""
        Dim dccNarrative As String = ""
        Dim dccRateSourceTimeStamp As String = ""
        Dim dccRateSource As String = ""
        Dim dccDisplayOptions As String = ""
        Dim dccRateDisplayDecimals As String = ""
        Dim dccMarkupTrailerText As String = ""
        Dim dccCurrencyName As String = ""
        Dim tokenCardAction As String = ""
        ' Every count read below (currencies, allowed products, transaction products, tax-free
        ' products) bounds a loop whose Ids run from zero to count minus one.
        Dim allowedCurrencyCount As String = ""
        ' Holds the AllowedCurrency element matched for the current Id. It is read only inside the
        ' If whose NodeFoundGetit call filled it.
        Dim nodeFound As XmlNode = Nothing
        Dim productCount As String = ""
        ' Plays the same part for the tax-free Product element of the current Id.
        Dim nodeFound2 As XmlNode = Nothing
        ' currencyCode, currencyName and currencyExponent carry over from one currency Id to the
        ' next. Each is passed to AddAllowedCurrency only after its own read for the current Id
        ' returned True, so values from an earlier Id are never mixed in.
        Dim currencyCode As String = ""
        Dim currencyName As String = ""
        Dim currencyExponent As String = ""
        Dim dataFieldReqName As String = ""
        ' Set on every pass of the requirements loop from the member name being visited, before
        ' its element is looked up.
        Dim dataField As TransactionInfo.DataFields

        ' A new ReceiptRules is filled here rather than the rules already on transactionInfo. Any
        ' rule element missing from MerchantReceiptRules therefore reaches SetReceiptRules with
        ' whatever a new ReceiptRules holds, not the earlier merchant value.
        Dim merchantReceiptRules As New ReceiptRules
        ' Customer and merchant rules use separate instances, so the two SetReceiptRules calls
        ' never receive the same object.
        Dim customerReceiptRules As New ReceiptRules
        Dim allowedTransactionTypes As String = ""
        Dim transactionFeatures As String = ""
        Dim transactionSetting As String = ""
        ' The five tax-free product locals are refilled for each product Id. A product is added
        ' only when every one of them was read for that Id in the same pass.
        Dim taxFreeProductCode As String = ""
        Dim taxFreeProductDescription As String = ""
        Dim taxFreeVatRate As String = ""
        Dim taxFreeProductQuantity As String = ""
        Dim saleAmount As String = ""
        Dim allowedProductCount As String = ""
        ' Holds the AllowedProduct element matched for the current Id. transactionProductNode
        ' below plays the same part for TransactionProduct entries.
        Dim productNode As XmlNode = Nothing
        Dim transactionProductNode As XmlNode = Nothing
        ' productcode is shared by the allowed-product and transaction-product loops. Each loop
        ' reads it again before using it, so a code from the allowed list never reaches
        ' AddSingleTransactionProduct.
        Dim productcode As String = ""
        Dim description As String = ""

        ' Accumulates the separated product records. It is set back to empty right before its
        ' loop, so each call builds the string from scratch.
        Dim allowedProducts As String = ""
        Dim transactionProductCount As String = ""
        ' Amount and Quantity are converted with CInt before they are stored. Litres stays as the
        ' text read from the file.
        Dim amount As String = ""
        Dim litres As String = ""
        Dim quantity As String = ""

        Dim receiptLineCount As String = ""

        Dim issueNumberLength As String = ""
        ' These are the ASCII FS and RS control characters. They delimit the fields and records of
        ' the allowed-product string built below.
        Dim strFieldSeparator1 As Char = Convert.ToChar(&H1CS)
        Dim strFieldSeparator2 As Char = Convert.ToChar(&H1ES)
        ' Drives both fuel product loops one after the other. Each For statement restarts it at
        ' zero.
        Dim ProductLineItemIndex As Integer = 0
        ' Overwritten for every requirement element that is found, so NotUsed holds only until the
        ' first parse.
        Dim fieldReq As TransactionInfo.DataFieldRequirement = TransactionInfo.DataFieldRequirement.NotUsed

        ' The file is opened again on every call, so changes to it are seen on the next read.
        If (System.IO.File.Exists(_configPathAndFileName)) Then

            ' A file that exists but is not well-formed XML returns EXCEPTION.
            Try
                ' If the file is removed or locked between the Exists test and this call, Load
                ' throws and the Catch below returns EXCEPTION.
                xmlDocument.Load(_configPathAndFileName)
            Catch ex As Exception
                ' Returning here leaves transactionInfo and _xmlErrorFound untouched, because no
                ' field has been read at this point.
                Return XMLTransactionInfoParameters.PARSEFILETYPE.EXCEPTION
            End Try

            ' make sure root is found
            If (IsNothing(xmlDocument.SelectSingleNode("/" & _rootNodeName))) Then
                ' The leading slash makes the path absolute. It matches only when the document
                ' element itself is named _rootNodeName; a same-named element deeper in the file
                ' does not count.
                _xmlErrorFound = "Root Node '" & _rootNodeName & "' not found in XML file"
                ' With the root missing, no field is read and NODE_MISSING is returned. A missing
                ' section, handled in the next branch, instead leaves parseResult at PARSE_OK. A
                ' caller can tell that case from a full read only through _xmlErrorFound.
                parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING

            ElseIf section.Length > 0 AndAlso IsNothing(xmlDocument.SelectSingleNode("/" & _rootNodeName & "/" & section)) Then
                ' if section not found - just record the error and continue
                _xmlErrorFound = "Section node '" & section & "' not found within '" & _rootNodeName & "' root node"

            Else

                ' read data from Xml Node
                Try
                    ' With an empty section, every field name below is looked up directly beneath
                    ' the root node.
                    If section.Length > 0 Then
                        ' This selects the same path the ElseIf just tested, so parentNode is not
                        ' Nothing here. Because section is joined into the XPath text, a value
                        ' such as "Outer/Inner" selects a nested element. When several elements
                        ' match, only the first in document order is used.
                        parentNode = xmlDocument.SelectSingleNode("/" & _rootNodeName & "/" & section)
                    Else
                        parentNode = xmlDocument.SelectSingleNode("/" & _rootNodeName)
                    End If

                    ' Plain fields like this are handed to NodeFoundReadContent by reference and
                    ' its Boolean result is discarded. No text check is made on them, and they can
                    ' never set an error code.
                    NodeFoundReadContent(parentNode, "AddressDigits", transactionInfo.AddressDigits)
                    If NodeFoundReadContent(parentNode, "AllowedCurrencyCount", allowedCurrencyCount) Then
                        ' A count of zero or less is reported as DATA_NOT_INTEGER, the same as
                        ' non-numeric text. AndAlso keeps CInt from running on text that failed
                        ' the numeric test.
                        If TextUtils.IsNumeric(allowedCurrencyCount) AndAlso CInt(allowedCurrencyCount) >= 1 Then
                            ' For a count of 3 the loop asks for Ids 0, 1 and 2. The Id is
                            ' compared as text with the result of ToString, so an element written
                            ' with Id="01" is never found for Id 1.
                            For AllowedCurrencyIndex = 0 To CInt(allowedCurrencyCount) - 1
                                ' The descendant axis matches AllowedCurrency elements at any
                                ' depth below the parent node, keyed by a zero-based Id. Ids 0 to
                                ' count minus one are tried. A missing Id, or an entry lacking
                                ' IsoCurrencyCode, CurrencyName or CurrencyExponent, is skipped
                                ' without setting an error.
                                If NodeFoundGetit(parentNode, "descendant::AllowedCurrency [@Id=""" & AllowedCurrencyIndex.ToString() & """]", nodeFound) Then
                                    ' The three reads are nested, so a missing IsoCurrencyCode
                                    ' also prevents CurrencyName and CurrencyExponent from being
                                    ' read for that Id.
                                    If NodeFoundReadContent(nodeFound, "IsoCurrencyCode", currencyCode) Then
                                        If NodeFoundReadContent(nodeFound, "CurrencyName", currencyName) Then
                                            If NodeFoundReadContent(nodeFound, "CurrencyExponent", currencyExponent) Then
                                                If TextUtils.IsNumeric(currencyExponent) Then
                                                    ' Nothing in this method clears the allowed
                                                    ' currencies before this call, unlike the
                                                    ' ClearAllProducts call made for fuel products
                                                    ' further down. Code and name go in as element text;
                                                    ' only the exponent is converted.
                                                    transactionInfo.AddAllowedCurrency(currencyCode, currencyName, CInt(currencyExponent))
                                                Else
                                                    ' A non-numeric exponent drops just this currency,
                                                    ' and the loop moves on to the next Id.
                                                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If

                    ' AllowedTransactionTypes is held in the file as one integer rather than as a
                    ' list of child elements.
                    If NodeFoundReadContent(parentNode, "AllowedTransactionTypes", allowedTransactionTypes) Then
                        If TextUtils.IsNumeric(allowedTransactionTypes) Then
                            ' The whole integer is handed to WriteAllowedTransactionTypesValue,
                            ' which applies it to transactionInfo.
                            WriteAllowedTransactionTypesValue(CInt(allowedTransactionTypes), transactionInfo)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' AuthorisationCode and AuthorisationMessage are copied as text, with no check
                    ' on their length or content in this method.
                    NodeFoundReadContent(parentNode, "AuthorisationCode", transactionInfo.AuthorisationCode)
                    NodeFoundReadContent(parentNode, "AuthorisationMessage", transactionInfo.AuthorisationMessage)

                    ' The path names a child element, so only AuthSource/AuthSourceValue is read.
                    ' Any other child of AuthSource, and any text placed directly inside it, is
                    ' not consulted.
                    If NodeFoundReadContent(parentNode, "AuthSource/AuthSourceValue", authSource) Then
                        If TextUtils.IsNumeric(authSource) Then
                            ' CType turns the numeric text into the enum without checking
                            ' membership, so an integer that names no member is still stored. The
                            ' same holds for every ...Value element read below.
                            transactionInfo.AuthSource = CType(authSource, TransactionInfo.AuthorisationSource)
                        Else
                            ' The AuthSource already on transactionInfo stays in place when the
                            ' text fails the numeric test.
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "AvsCheckResult/AvsCheckResultValue", avsCheckResult) Then
                        If TextUtils.IsNumeric(avsCheckResult) Then
                            transactionInfo.AvsCheckResult = CType(avsCheckResult, TransactionInfo.AvsResult)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "CardClassification/CardClassificationValue", cardClassification) Then
                        If TextUtils.IsNumeric(cardClassification) Then
                            transactionInfo.CardClassification = CType(cardClassification, TransactionInfo.CardClass)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "CardHolderName", transactionInfo.CardHolderName)
                    NodeFoundReadContent(parentNode, "CardNumber", transactionInfo.CardNumber)

                    ' As with AuthSource, only the ...Value child is read for CardOnFileIndicator
                    ' and for CardOnFileTransactionInitiatedBy below. The enum target for the
                    ' latter is CARD_ON_FILE_TRANS_INITIATED_BY.
                    If NodeFoundReadContent(parentNode, "CardOnFileIndicator/CardOnFileIndicatorValue", cardOnFileIndicator) Then
                        If TextUtils.IsNumeric(cardOnFileIndicator) Then
                            transactionInfo.CardOnFileIndicator = CType(cardOnFileIndicator, TransactionInfo.CardOnFile)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "CardOnFileTransactionInitiatedBy/CardOnFileTransactionInitiatedByValue", cardOnFileInitiatedBy) Then
                        If TextUtils.IsNumeric(cardOnFileInitiatedBy) Then
                            transactionInfo.CardOnFileTransactionInitiatedBy = CType(cardOnFileInitiatedBy, TransactionInfo.CARD_ON_FILE_TRANS_INITIATED_BY)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "CardScheme", transactionInfo.CardScheme(False))

                    If NodeFoundReadContent(parentNode, "CardTokenAction/CardTokenActionValue", cardTokenAction) Then
                        If TextUtils.IsNumeric(cardTokenAction) Then
                            transactionInfo.CardTokenAction = CType(cardTokenAction, TransactionInfo.TokenAction)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' CashAmount, ContactlessAvailableOfflineSpend and CurrencyCode are handed
                    ' over without a numeric test, although the enum fields around them are
                    ' tested. Whatever checking they get happens outside this method.
                    NodeFoundReadContent(parentNode, "CashAmount", transactionInfo.CashAmount)
                    NodeFoundReadContent(parentNode, "ContactlessAvailableOfflineSpend", transactionInfo.ContactlessAvailableOfflineSpend)
                    NodeFoundReadContent(parentNode, "CurrencyCode", transactionInfo.CurrencyCode)
                    If NodeFoundReadContent(parentNode, "CurrentTransactionState/CurrentTransactionStateValue", currentTransactionState) Then
                        If TextUtils.IsNumeric(currentTransactionState) Then
                            transactionInfo.CurrentTransactionState = CType(currentTransactionState, TransactionInfo.TransactionState)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "CustomerCountryCode", transactionInfo.CustomerCountryCode)
                    NodeFoundReadContent(parentNode, "CustomerReceipt", transactionInfo.CustomerReceipt)

                    ' customer receipt rules
                    If (NodeFoundGetit(parentNode, "CustomerReceiptRules", parentNode2)) Then
                        ' ObscureDigits gates the whole customer block. Without that element, none
                        ' of the other rule elements are read and SetReceiptRules(False, …) is not
                        ' called, so this method leaves the customer rules on transactionInfo as
                        ' they were.
                        If NodeFoundReadContent(parentNode2, "ObscureDigits", customerReceiptRules.ObscureDigits) Then
                            If NodeFoundReadContent(parentNode2, "ObscureDigitCount", obscureDigitCount) Then
                                If TextUtils.IsNumeric(obscureDigitCount) Then
                                    ' ObscureDigitCount is optional within the block. When it is
                                    ' absent, the new ReceiptRules keeps its own count.
                                    customerReceiptRules.ObscureDigitCount = CInt(obscureDigitCount)
                                Else
                                    ' A bad count is flagged, but the block carries on, so the
                                    ' print flags and SetReceiptRules below still run.
                                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                End If
                            End If
                            ' Each of these flags is optional. One that is missing keeps the value
                            ' a new ReceiptRules starts with.
                            NodeFoundReadContent(parentNode2, "ObscureDigitsLeft", customerReceiptRules.ObscureDigitsLeft)
                            NodeFoundReadContent(parentNode2, "PrintCardNumber", customerReceiptRules.PrintCardNumber)
                            NodeFoundReadContent(parentNode2, "PrintExpiryDate", customerReceiptRules.PrintExpiryDate)
                            NodeFoundReadContent(parentNode2, "PrintStartDate", customerReceiptRules.PrintStartDate)
                            NodeFoundReadContent(parentNode2, "PrintIssueNumber", customerReceiptRules.PrintIssueNumber)
                            NodeFoundReadContent(parentNode2, "PrintSignatureLine", customerReceiptRules.PrintSignatureLine)
                            NodeFoundReadContent(parentNode2, "PrintCvm", customerReceiptRules.PrintCvm)
                            ' False marks these as the customer rules. The merchant block below
                            ' passes True with its own instance.
                            transactionInfo.SetReceiptRules(False, customerReceiptRules)
                        End If
                    End If

                    NodeFoundReadContent(parentNode, "CustomerRenderedReceipt", transactionInfo.CustomerRenderedReceipt)
                    If NodeFoundReadContent(parentNode, "CustomerVerificationMethod/CustomerVerificationMethodValue", customerVerificationMethod) Then
                        If TextUtils.IsNumeric(customerVerificationMethod) Then
                            transactionInfo.CustomerVerificationMethod = CType(customerVerificationMethod, TransactionInfo.CustomerVerification)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "Cv2AvsMessage", transactionInfo.Cv2AvsMessage)
                    If NodeFoundReadContent(parentNode, "Cv2CheckResult/Cv2CheckResultValue", cv2CheckResult) Then
                        If TextUtils.IsNumeric(cv2CheckResult) Then
                            transactionInfo.Cv2CheckResult = CType(cv2CheckResult, TransactionInfo.Cv2Result)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' Cv2Number is copied as text, while its length is tested and converted
                    ' separately below. Nothing here compares the two.
                    NodeFoundReadContent(parentNode, "Cv2Number", transactionInfo.Cv2Number)
                    If NodeFoundReadContent(parentNode, "Cv2NumberLength", cv2NumberLength) Then
                        If TextUtils.IsNumeric(cv2NumberLength) Then
                            ' If the text passes the numeric test but carries a fraction, CInt
                            ' rounds it to the nearest whole number, with halves going to the even
                            ' neighbour. For example, "3.5" gives 4 and "2.5" gives 2.
                            transactionInfo.Cv2NumberLength = CInt(cv2NumberLength)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "DataEntry/DataEntryValue", dataEntry) Then
                        If TextUtils.IsNumeric(dataEntry) Then
                            transactionInfo.DataEntry = CType(dataEntry, TransactionInfo.DataEntryType)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If

                    ' Requirements are added one element at a time through
                    ' AddDataFieldRequirement. Nothing in this method removes a requirement that
                    ' the file no longer lists.
                    If NodeFoundGetit(parentNode, "DataFieldRequirements", parentNode2) Then
                        ' Each child of DataFieldRequirements is looked up by the exact name of a
                        ' DataFields member. Renaming a member stops its element from being read
                        ' with no error, and children with any other name are ignored.
                        For Each dataFieldReqName In [Enum].GetNames(GetType(TransactionInfo.DataFields))
                            ' Parsing a name that GetNames has just returned cannot fail, so this
                            ' line only maps the name back to its DataFields value.
                            dataField = CType([Enum].Parse(GetType(TransactionInfo.DataFields), dataFieldReqName), TransactionInfo.DataFields)
                            ' dataFieldReq keeps the previous member's text between passes, but it
                            ' is used only after a successful read for the current member.
                            If NodeFoundReadContent(parentNode2, dataFieldReqName, dataFieldReq) Then
                                ' Enum.Parse accepts a member name or its number and matches names
                                ' case-sensitively; any other text throws. That ends the whole
                                ' read with EXCEPTION rather than DATA_NOT_INTEGER, and the
                                ' requirements already added stay on transactionInfo.
                                fieldReq = CType([Enum].Parse(GetType(TransactionInfo.DataFieldRequirement), dataFieldReq), TransactionInfo.DataFieldRequirement)
                                transactionInfo.AddDataFieldRequirement(dataField, fieldReq)
                            End If
                        Next dataFieldReqName
                    End If
                    ' DccAccepted is read but not consulted by the DCC block; only DccAllowed
                    ' gates the second stage there.
                    NodeFoundReadContent(parentNode, "DccAccepted", transactionInfo.DccAccepted)
                    NodeFoundReadContent(parentNode, "DccAllowed", transactionInfo.DccAllowed)
                    ' DCC data is applied in two stages. SetDccValues takes the core rate fields,
                    ' then AddDccInformation adds the display details, but only while DccAllowed
                    ' is set.
                    If (NodeFoundGetit(parentNode, "DccFields", parentNode2)) Then
                        ' SetDccValues runs only when DccAmount, DccCurrencyCode,
                        ' DccCurrencyExponent, ExchangeRate, DccMargin and DccReceiptTrailor are
                        ' all present. A missing one skips the DCC block with no error; only a
                        ' non-numeric exponent is reported.
                        If (NodeFoundReadContent(parentNode2, "DccAmount", dccAmount)) Then
                            If (NodeFoundReadContent(parentNode2, "DccCurrencyCode", dccCurrencyCode)) Then
                                If (NodeFoundReadContent(parentNode2, "DccCurrencyExponent", dccCurrencyExponent)) Then
                                    If TextUtils.IsNumeric(dccCurrencyExponent) Then
                                        If (NodeFoundReadContent(parentNode2, "ExchangeRate", exchangeRate)) Then
                                            If (NodeFoundReadContent(parentNode2, "DccMargin", dccMargin)) Then
                                                If (NodeFoundReadContent(parentNode2, "DccReceiptTrailor", dccReceiptTrailor)) Then
                                                    ' The argument order differs from the read order:
                                                    ' currency code, exchange rate, amount, exponent,
                                                    ' receipt trailer, margin, then an empty string.
                                                    ' Only the exponent is converted; amount, rate and
                                                    ' margin go in as element text.
                                                    transactionInfo.SetDccValues(dccCurrencyCode, exchangeRate, dccAmount, CInt(dccCurrencyExponent), dccReceiptTrailor, dccMargin, "")

                                                    ' DccAllowed is read from the file a few lines
                                                    ' above. This gate uses the file's value when that
                                                    ' element exists and the earlier value on
                                                    ' transactionInfo when it does not, so that read has
                                                    ' to stay ahead of this block.
                                                    If (transactionInfo.DccAllowed) Then
                                                        ' When any display element below is missing or not
                                                        ' numeric, AddDccInformation is skipped, but the
                                                        ' SetDccValues call above has already been made.
                                                        ' transactionInfo can then hold the core DCC values
                                                        ' without the display details.
                                                        If (NodeFoundReadContent(parentNode2, "DccNarrative", dccNarrative)) Then
                                                            If (NodeFoundReadContent(parentNode2, "DccRateSourceTimeStamp", dccRateSourceTimeStamp)) Then
                                                                If (NodeFoundReadContent(parentNode2, "DccRateSource", dccRateSource)) Then
                                                                    If (NodeFoundReadContent(parentNode2, "DccDisplayOptions", dccDisplayOptions)) Then
                                                                        If TextUtils.IsNumeric(dccDisplayOptions) Then
                                                                            If (NodeFoundReadContent(parentNode2, "DccRateDisplayDecimals", dccRateDisplayDecimals)) Then
                                                                                If TextUtils.IsNumeric(dccRateDisplayDecimals) Then
                                                                                    If (NodeFoundReadContent(parentNode2, "DccMarkupTrailerText", dccMarkupTrailerText)) Then
                                                                                        ' The name is DccFields' DccCurrencyName, as
                                                                                        ' AddTransactionInfoNode writes it; without that
                                                                                        ' element it is empty.
                                                                                        NodeFoundReadContent(parentNode2, "DccCurrencyName", dccCurrencyName)
                                                                                        ' The exchange rate, receipt trailer, currency code
                                                                                        ' and exponent read for SetDccValues are passed here
                                                                                        ' again, so both calls see the same values.
                                                                                        transactionInfo.AddDccInformation(exchangeRate, dccNarrative, dccReceiptTrailor, dccCurrencyCode, dccCurrencyName, CInt(dccCurrencyExponent), dccRateSourceTimeStamp, dccRateSource, CInt(dccDisplayOptions), CInt(dccRateDisplayDecimals), dccMarkupTrailerText)
                                                                                    End If
                                                                                Else
                                                                                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                                                End If
                                                                            End If
                                                                        Else
                                                                            ' A bad display option is flagged, and the decimals
                                                                            ' and trailer text are then not read at all.
                                                                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Else
                                        ' A non-numeric DccCurrencyExponent stops the block before
                                        ' ExchangeRate is read, so neither SetDccValues nor
                                        ' AddDccInformation runs.
                                        parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                    End If
                                End If
                            End If
                        End If
                    End If


                    NodeFoundReadContent(parentNode, "DeviceSerialNumber", transactionInfo.DeviceSerialNumber)
                    NodeFoundReadContent(parentNode, "DriverCode", transactionInfo.DriverCode)
                    NodeFoundReadContent(parentNode, "EcommerceCardHolderAuthValue", transactionInfo.EcommerceCardHolderAuthValue)
                    NodeFoundReadContent(parentNode, "EcommerceIndicator", transactionInfo.EcommerceIndicator)
                    NodeFoundReadContent(parentNode, "EcommProcessing", transactionInfo.EcommProcessing)
                    If NodeFoundReadContent(parentNode, "EcommSecurityAttempted/EcommSecurityAttemptedValue", ecommSecurityAttempted) Then
                        If TextUtils.IsNumeric(ecommSecurityAttempted) Then
                            transactionInfo.EcommSecurityAttempted = CType(ecommSecurityAttempted, TransactionInfo.EcommerceSecurityAttempted)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "EcommSecurityResult/EcommSecurityResultValue", ecommSecurityResult) Then
                        If TextUtils.IsNumeric(ecommSecurityResult) Then
                            transactionInfo.EcommSecurityResult = CType(ecommSecurityResult, TransactionInfo.EcommerceSecurityResult)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "EcommerceTransactionId", transactionInfo.EcommerceTransactionId)
                    ' The Emv elements from here to EmvUnpredictableNumber are each copied as
                    ' text, one element to one member, with no format or length check in this
                    ' method.
                    NodeFoundReadContent(parentNode, "EmvAip", transactionInfo.EmvAip)
                    NodeFoundReadContent(parentNode, "EmvApplicationIdentifier", transactionInfo.EmvApplicationIdentifier)
                    NodeFoundReadContent(parentNode, "EmvApplicationLabel", transactionInfo.EmvApplicationLabel)
                    NodeFoundReadContent(parentNode, "EmvAppVersion", transactionInfo.EmvAppVersion)
                    NodeFoundReadContent(parentNode, "EmvAtc", transactionInfo.EmvAtc)
                    NodeFoundReadContent(parentNode, "EmvAuc", transactionInfo.EmvAuc)
                    NodeFoundReadContent(parentNode, "EmvCid", transactionInfo.EmvCid)
                    NodeFoundReadContent(parentNode, "EmvCryptogramAmount", transactionInfo.EmvCryptogramAmount)
                    NodeFoundReadContent(parentNode, "EmvCvmr", transactionInfo.EmvCvmr)
                    NodeFoundReadContent(parentNode, "EmvDfName", transactionInfo.EmvDfName)
                    NodeFoundReadContent(parentNode, "EmvIacDefault", transactionInfo.EmvIacDefault)
                    NodeFoundReadContent(parentNode, "EmvIacDenial", transactionInfo.EmvIacDenial)
                    NodeFoundReadContent(parentNode, "EmvIacOnline", transactionInfo.EmvIacOnline)
                    NodeFoundReadContent(parentNode, "EmvIad", transactionInfo.EmvIad)
                    NodeFoundReadContent(parentNode, "EmvIssuerAuthData", transactionInfo.EmvIssuerAuthData)
                    NodeFoundReadContent(parentNode, "EmvIssuerScriptData", transactionInfo.EmvIssuerScriptData)
                    NodeFoundReadContent(parentNode, "EmvOfflineAuthCode", transactionInfo.EmvOfflineAuthCode)
                    NodeFoundReadContent(parentNode, "EmvPanSequenceNumber", transactionInfo.EmvPanSequenceNumber)
                    NodeFoundReadContent(parentNode, "EmvPreferredApplicationLabel", transactionInfo.EmvPreferredApplicationLabel)
                    NodeFoundReadContent(parentNode, "EmvResponseCode", transactionInfo.EmvResponseCode)
                    NodeFoundReadContent(parentNode, "EmvTerminalCapabilities", transactionInfo.EmvTerminalCapabilities)
                    NodeFoundReadContent(parentNode, "EmvTerminalTransactionDate", transactionInfo.EmvTerminalTransactionDate)
                    NodeFoundReadContent(parentNode, "EmvTerminalType", transactionInfo.EmvTerminalType)
                    NodeFoundReadContent(parentNode, "EmvTransactionCryptogram", transactionInfo.EmvTransactionCryptogram)
                    NodeFoundReadContent(parentNode, "EmvTransactionType", transactionInfo.EmvTransactionType)
                    NodeFoundReadContent(parentNode, "EmvTsi", transactionInfo.EmvTsi)
                    NodeFoundReadContent(parentNode, "EmvTvr", transactionInfo.EmvTvr)
                    NodeFoundReadContent(parentNode, "EmvUnpredictableNumber", transactionInfo.EmvUnpredictableNumber)
                    NodeFoundReadContent(parentNode, "ExpiryDate", transactionInfo.ExpiryDate)
                    If NodeFoundReadContent(parentNode, "ForceOnlineReason/ForceOnlineReasonValue", forceOnlineReason) Then
                        If TextUtils.IsNumeric(forceOnlineReason) Then
                            transactionInfo.ForceOnlineReason = CType(forceOnlineReason, TransactionInfo.ForceOnline)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' FuelBunkerCard, FuelCardPinVerified and FuelPrintBunkerTotal are top-level
                    ' fields. They are read whether or not the FuelProductInfo block below exists.
                    NodeFoundReadContent(parentNode, "FuelBunkerCard", transactionInfo.FuelBunkerCard)
                    NodeFoundReadContent(parentNode, "FuelCardPinVerified", transactionInfo.FuelCardPinVerified)
                    NodeFoundReadContent(parentNode, "FuelPrintBunkerTotal", transactionInfo.FuelPrintBunkerTotal)

                    If NodeFoundGetit(parentNode, "FuelProductInfo", parentNode2) Then
                        ' The ErrorInformation sub-paths are resolved relative to FuelProductInfo,
                        ' so an ErrorInformation element elsewhere in the section is not used.
                        NodeFoundReadContent(parentNode2, "ErrorInformation/ErrorSource", transactionInfo.FuelProductInfo.ErrorInformation.ErrorSource)
                        ' Only the error number is checked as numeric. ErrorSource and
                        ' ErrorMessage are copied as text.
                        If NodeFoundReadContent(parentNode2, "ErrorInformation/ErrorNumber", errorNumber) Then
                            If TextUtils.IsNumeric(errorNumber) Then
                                transactionInfo.FuelProductInfo.ErrorInformation.ErrorNumber = CInt(errorNumber)
                            Else
                                parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                            End If
                        End If
                        NodeFoundReadContent(parentNode2, "ErrorInformation/ErrorMessage", transactionInfo.FuelProductInfo.ErrorInformation.ErrorMessage)

                        ' allowed products
                        transactionInfo.FuelProductInfo.ClearAllProducts()
                        ' The ClearAllProducts call above runs whenever FuelProductInfo exists,
                        ' even when this count is missing or not numeric. Such a file leaves the
                        ' product lists as that call left them.
                        If NodeFoundReadContent(parentNode2, "AllowedProductCount", allowedProductCount) Then
                            If TextUtils.IsNumeric(allowedProductCount) Then
                                ' Each allowed product is written as five fields split by 0x1C and
                                ' closed by 0x1E: the code, the description and three empty
                                ' fields. Code 10 with description Unleaded gives "10", 0x1C,
                                ' "Unleaded", 0x1C, 0x1C, 0x1C, 0x1C, 0x1E.
                                allowedProducts = ""
                                ' The count is not checked for being at least one. Zero or a
                                ' negative number makes the loop run no times, which leaves the
                                ' list empty rather than raising an error.
                                For ProductLineItemIndex = 0 To CInt(allowedProductCount) - 1
                                    ' The space before the predicate in the currency and tax-free
                                    ' paths, and its absence here, make no difference to XPath.
                                    ' Each form finds an element with the given Id at any depth
                                    ' under its parent.
                                    If NodeFoundGetit(parentNode2, "descendant::AllowedProduct[@Id=""" & ProductLineItemIndex.ToString() & """]", productNode) Then
                                        If NodeFoundReadContent(productNode, "ProductCode", productcode) Then
                                            ' A product missing ProductDescription adds nothing to
                                            ' the string and sets no error code.
                                            If NodeFoundReadContent(productNode, "ProductDescription", description) Then
                                                ' allow for adding new fields - just discard extra fields
                                                allowedProducts = allowedProducts & productcode & strFieldSeparator1 & description & strFieldSeparator1 & strFieldSeparator1 & strFieldSeparator1 & strFieldSeparator2
                                            End If
                                        End If
                                    End If
                                Next
                                ' When no product had both ProductCode and ProductDescription the
                                ' string stays empty. SetAllowedProducts is then not called,
                                ' leaving the list as it was cleared above.
                                If allowedProducts.Length > 0 Then
                                    ' The string holds every product found in this call, appended
                                    ' in Id order.
                                    transactionInfo.FuelProductInfo.SetAllowedProducts(allowedProducts, False)
                                End If
                            Else
                                parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                            End If
                        End If

                        ' transaction products
                        If NodeFoundReadContent(parentNode2, "TransactionProductCount", transactionProductCount) Then
                            ' The count is read again straight from the TransactionProductCount
                            ' child. Like the other counts, non-numeric text is reported as
                            ' DATA_NOT_INTEGER and the later fields are still read.
                            transactionProductCount = parentNode2.SelectSingleNode("TransactionProductCount").InnerText
                            ' As above, a count of zero or less reads no transaction products.
                            If TextUtils.IsNumeric(transactionProductCount) Then
                                ' For a count of 2 the loop asks for TransactionProduct Ids 0 and
                                ' 1. Each product is added as soon as its fields pass, so an error
                                ' on a later Id does not undo earlier adds.
                                For ProductLineItemIndex = 0 To CInt(transactionProductCount) - 1
                                    If NodeFoundGetit(parentNode2, "descendant::TransactionProduct[@Id=""" & ProductLineItemIndex.ToString() & """]", transactionProductNode) Then
                                        ' A missing ProductCode, Amount, Litres or Quantity skips
                                        ' the product with no error code. Only a non-numeric
                                        ' Amount or Quantity is flagged.
                                        If NodeFoundReadContent(transactionProductNode, "ProductCode", productcode) Then
                                            If NodeFoundReadContent(transactionProductNode, "Amount", amount) Then
                                                ' all these values are mandatory in file - as the PED must be in control of the field
                                                If TextUtils.IsNumeric(amount) Then
                                                    If NodeFoundReadContent(transactionProductNode, "Litres", litres) Then
                                                        If NodeFoundReadContent(transactionProductNode, "Quantity", quantity) Then
                                                            ' all these values are mandatory in file - as the PED must be in control of the field
                                                            If TextUtils.IsNumeric(quantity) Then
                                                                ' Amount and Quantity are stored as integers after
                                                                ' their numeric checks. Litres is passed on as text
                                                                ' without any check.
                                                                transactionInfo.FuelProductInfo.AddSingleTransactionProduct(productcode, CInt(amount), litres, CInt(quantity))
                                                            Else
                                                                parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    ' A non-numeric Amount stops the Litres and Quantity
                                                    ' reads for this product and flags DATA_NOT_INTEGER;
                                                    ' the loop then moves on to the next Id.
                                                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                            End If
                        End If

                        NodeFoundReadContent(parentNode2, "ReceiptLineCount", receiptLineCount)
                        ' DisallowedProducts is taken as one text value, not built from child
                        ' elements the way the allowed list is.
                        NodeFoundReadContent(parentNode2, "DisallowedProducts", transactionInfo.FuelProductInfo.DisallowedProducts)

                    End If

                    NodeFoundReadContent(parentNode, "GratuityAmount", transactionInfo.GratuityAmount)
                    NodeFoundReadContent(parentNode, "GratuityRequestSent", transactionInfo.GratuityRequestSent)
                    NodeFoundReadContent(parentNode, "GuardianConfigId", transactionInfo.GuardianConfigId)
                    NodeFoundReadContent(parentNode, "HaveOnlineFuelAllowedProducts", transactionInfo.HaveOnlineFuelAllowedProducts)
                    NodeFoundReadContent(parentNode, "IssueNumber", transactionInfo.IssueNumber)
                    If NodeFoundReadContent(parentNode, "IssueNumberLength", issueNumberLength) Then
                        If TextUtils.IsNumeric(issueNumberLength) Then
                            transactionInfo.IssueNumberLength = CInt(issueNumberLength)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "MerchantNumber", transactionInfo.MerchantNumber)

                    ' merchant receipt rules
                    If (NodeFoundGetit(parentNode, "MerchantReceiptRules", parentNode2)) Then
                        ' As in the customer block, a missing ObscureDigits skips the merchant
                        ' rules entirely, and SetReceiptRules(True, …) is not called.
                        If NodeFoundReadContent(parentNode2, "ObscureDigits", merchantReceiptRules.ObscureDigits) Then
                            ' obscureDigitCount is shared with the customer block, but it is only
                            ' used after a fresh read succeeds, so a customer count never leaks
                            ' into the merchant rules.
                            If NodeFoundReadContent(parentNode2, "ObscureDigitCount", obscureDigitCount) Then
                                If TextUtils.IsNumeric(obscureDigitCount) Then
                                    merchantReceiptRules.ObscureDigitCount = CInt(obscureDigitCount)
                                Else
                                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                End If
                            End If
                            NodeFoundReadContent(parentNode2, "ObscureDigitsLeft", merchantReceiptRules.ObscureDigitsLeft)
                            NodeFoundReadContent(parentNode2, "PrintCardNumber", merchantReceiptRules.PrintCardNumber)
                            NodeFoundReadContent(parentNode2, "PrintExpiryDate", merchantReceiptRules.PrintExpiryDate)
                            NodeFoundReadContent(parentNode2, "PrintStartDate", merchantReceiptRules.PrintStartDate)
                            NodeFoundReadContent(parentNode2, "PrintIssueNumber", merchantReceiptRules.PrintIssueNumber)
                            NodeFoundReadContent(parentNode2, "PrintSignatureLine", merchantReceiptRules.PrintSignatureLine)
                            NodeFoundReadContent(parentNode2, "PrintCvm", merchantReceiptRules.PrintCvm)
                            ' True marks these as the merchant rules, paired with the separate
                            ' merchantReceiptRules instance.
                            transactionInfo.SetReceiptRules(True, merchantReceiptRules)
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "MerchantReferenceNumber", transactionInfo.MerchantReferenceNumber)
                    NodeFoundReadContent(parentNode, "MerchantRenderedReceipt", transactionInfo.MerchantRenderedReceipt)
                    NodeFoundReadContent(parentNode, "ObscuredCardNumber", transactionInfo.ObscuredCardNumber)
                    If NodeFoundReadContent(parentNode, "OdometerReading", odometerReading) Then
                        If TextUtils.IsNumeric(odometerReading) Then
                            ' A reading beyond the Int32 range passes the numeric test but throws
                            ' in CInt, which ends the read with EXCEPTION.
                            transactionInfo.OdometerReading = CInt(odometerReading)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' OPINBlock, and SREDBlock further down, are copied as text with no check in
                    ' this method.
                    NodeFoundReadContent(parentNode, "OPINBlock", transactionInfo.OPINBlock)
                    NodeFoundReadContent(parentNode, "PostalCode", transactionInfo.PostalCode)
                    NodeFoundReadContent(parentNode, "ProductRestriction", transactionInfo.ProductRestriction)
                    NodeFoundReadContent(parentNode, "ReferenceText1", transactionInfo.ReferenceText1)
                    NodeFoundReadContent(parentNode, "ReferenceText2", transactionInfo.ReferenceText2)
                    NodeFoundReadContent(parentNode, "ReferenceText3", transactionInfo.ReferenceText3)
                    NodeFoundReadContent(parentNode, "ReferenceText4", transactionInfo.ReferenceText4)
                    NodeFoundReadContent(parentNode, "ReferralPhoneNumber", transactionInfo.ReferralPhoneNumber)
                    NodeFoundReadContent(parentNode, "RegistrationNumber", transactionInfo.RegistrationNumber)
                    ' ResponseReason is stored as a plain integer, not cast to an enum the way the
                    ' ...Value fields are.
                    If NodeFoundReadContent(parentNode, "ResponseReason", responseReason) Then
                        If TextUtils.IsNumeric(responseReason) Then
                            transactionInfo.ResponseReason = CInt(responseReason)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "SchemeReference", transactionInfo.SchemeReference)
                    NodeFoundReadContent(parentNode, "SREDBlock", transactionInfo.SREDBlock)
                    NodeFoundReadContent(parentNode, "StartDate", transactionInfo.StartDate)
                    NodeFoundReadContent(parentNode, "StartTransactionAcceptedByPed", transactionInfo.StartTransactionAcceptedByPed)
                    If NodeFoundReadContent(parentNode, "StartTransactionDataEntryTypes", startTransactionDataEntryTypes) Then
                        If TextUtils.IsNumeric(startTransactionDataEntryTypes) Then
                            ' The whole integer is handed to WriteStartTransactionDataEntryTypes,
                            ' which applies it to transactionInfo.
                            WriteStartTransactionDataEntryTypes(CInt(startTransactionDataEntryTypes), transactionInfo)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' The element must be spelled SupplemntaryId in the file, exactly as written
                    ' here, because XML names are matched character by character.
                    NodeFoundReadContent(parentNode, "SupplemntaryId", transactionInfo.SupplemntaryId)
                    NodeFoundReadContent(parentNode, "TaxFreeActualVatRate", transactionInfo.TaxFreeActualVatRate)
                    NodeFoundReadContent(parentNode, "TaxFreeAdminFee", transactionInfo.TaxFreeAdminFee)
                    NodeFoundReadContent(parentNode, "TaxfreeCardData", transactionInfo.TaxfreeCardData)
                    NodeFoundReadContent(parentNode, "TaxfreeClientId", transactionInfo.TaxfreeClientId)
                    NodeFoundReadContent(parentNode, "TaxfreeCustomerReceipt", transactionInfo.TaxfreeCustomerReceipt)
                    ' TaxfreeElligible likewise must use this exact spelling and casing in the
                    ' file.
                    NodeFoundReadContent(parentNode, "TaxfreeElligible", transactionInfo.TaxfreeElligible)
                    NodeFoundReadContent(parentNode, "TaxFreeFormNumber", transactionInfo.TaxFreeFormNumber)
                    NodeFoundReadContent(parentNode, "TaxfreeFormNumber2", transactionInfo.TaxfreeFormNumber2)
                    NodeFoundReadContent(parentNode, "TaxfreeMerchantId", transactionInfo.TaxfreeMerchantId)
                    NodeFoundReadContent(parentNode, "TaxfreeMerchantReceipt", transactionInfo.TaxfreeMerchantReceipt)
                    NodeFoundReadContent(parentNode, "TaxfreeOperatorId", transactionInfo.TaxfreeOperatorId)
                    ' Tax free product info
                    If NodeFoundGetit(parentNode, "TaxFreeProductInfo", parentNode2) Then
                        ' A non-numeric ProductCount is reported. A count of zero or less simply
                        ' adds no tax-free products.
                        If NodeFoundReadContent(parentNode2, "ProductCount", productCount) Then
                            If TextUtils.IsNumeric(productCount) Then
                                ' AllowedCurrencyIndex is reused here as the zero-based product
                                ' Id. The currency loop above has already finished by this point.
                                For AllowedCurrencyIndex = 0 To CInt(productCount) - 1
                                    ' Product is matched at any depth beneath TaxFreeProductInfo,
                                    ' so a Product nested inside another child of that block is
                                    ' also found when its Id matches.
                                    If NodeFoundGetit(parentNode2, "descendant::Product [@Id=""" & AllowedCurrencyIndex.ToString() & """]", nodeFound2) Then
                                        ' A product missing ProductCode or ProductDescription is
                                        ' skipped with no error code, and the loop goes on to the
                                        ' next Id.
                                        If NodeFoundReadContent(nodeFound2, "ProductCode", taxFreeProductCode) Then
                                            If NodeFoundReadContent(nodeFound2, "ProductDescription", taxFreeProductDescription) Then
                                                ' The element name ProductvatRate, with a lower-case
                                                ' v, must match the file exactly, because XML names
                                                ' are case-sensitive. The VAT rate itself is passed
                                                ' on as text without a check.
                                                If NodeFoundReadContent(nodeFound2, "ProductvatRate", taxFreeVatRate) Then
                                                    If NodeFoundReadContent(nodeFound2, "ProductQuantity", taxFreeProductQuantity) Then
                                                        ' Quantity is tested before SaleAmount is read, so a
                                                        ' bad quantity flags DATA_NOT_INTEGER without
                                                        ' SaleAmount being looked at.
                                                        If TextUtils.IsNumeric(taxFreeProductQuantity) Then
                                                            If NodeFoundReadContent(nodeFound2, "SaleAmount", saleAmount) Then
                                                                If TextUtils.IsNumeric(saleAmount) Then
                                                                    ' A product is added only when code, description,
                                                                    ' VAT rate, quantity and sale amount are all
                                                                    ' present. Quantity and SaleAmount must also be
                                                                    ' numeric.
                                                                    transactionInfo.TaxFreeProductInfo.AddProductInfo(taxFreeProductCode, taxFreeProductDescription, taxFreeVatRate, CInt(taxFreeProductQuantity), CInt(saleAmount))
                                                                Else
                                                                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                                End If
                                                            End If
                                                        Else
                                                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            Else
                                parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                            End If
                        End If
                    End If

                    If NodeFoundReadContent(parentNode, "TaxFreeProvidedBy/TaxFreeProvidedByValue", taxFreeProvidedBy) Then
                        If TextUtils.IsNumeric(taxFreeProvidedBy) Then
                            transactionInfo.TaxFreeProvidedBy = CType(taxFreeProvidedBy, TransactionInfo.TaxFreeProvider)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "TaxFreeQuantity", taxFreeQuantity) Then
                        If TextUtils.IsNumeric(taxFreeQuantity) Then
                            ' The file's TaxFreeQuantity element fills the member spelled
                            ' TaxFreeQuatity.
                            transactionInfo.TaxFreeQuatity = CInt(taxFreeQuantity)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "TaxfreeReferenceNumber", taxfreeReferenceNumber) Then
                        If TextUtils.IsNumeric(taxfreeReferenceNumber) Then
                            ' CInt drops leading zeros, so "000123" is stored as 123. A value
                            ' beyond the Int32 range throws an OverflowException, which ends the
                            ' read with EXCEPTION.
                            transactionInfo.TaxfreeReferenceNumber = CInt(taxfreeReferenceNumber)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' TaxFreeRefundAmount is copied as text, unlike TaxfreeReferenceNumber just
                    ' above, which must pass as an integer.
                    NodeFoundReadContent(parentNode, "TaxFreeRefundAmount", transactionInfo.TaxFreeRefundAmount)
                    If NodeFoundReadContent(parentNode, "TaxFreeRefundCalculationType/TaxFreeRefundCalculationTypeValue", taxFreeRefundCalculationType) Then
                        If TextUtils.IsNumeric(taxFreeRefundCalculationType) Then
                            transactionInfo.TaxFreeRefundCalculationType = CType(taxFreeRefundCalculationType, TransactionInfo.TaxFreeRefundCalcType)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "TaxfreeRenderedReceipt", transactionInfo.TaxfreeRenderedReceipt)
                    NodeFoundReadContent(parentNode, "TaxFreeSiteId", transactionInfo.TaxFreeSiteId)
                    NodeFoundReadContent(parentNode, "TaxFreeTillId", transactionInfo.TaxFreeTillId)
                    NodeFoundReadContent(parentNode, "TaxfreeToken", transactionInfo.TaxfreeToken)
                    If NodeFoundReadContent(parentNode, "TaxfreeTokenLookup/TaxfreeTokenLookupValue", taxfreeTokenLookup) Then
                        If TextUtils.IsNumeric(taxfreeTokenLookup) Then
                            transactionInfo.TaxfreeTokenLookup = CType(taxfreeTokenLookup, TransactionInfo.TaxFreeTokenType)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "TaxFreeTouristName", transactionInfo.TaxFreeTouristName)
                    NodeFoundReadContent(parentNode, "TaxfreeTransaction", transactionInfo.TaxfreeTransaction)
                    If NodeFoundReadContent(parentNode, "TaxFreeTypeOfRefund/TaxFreeTypeOfRefundValue", taxFreeTypeOfRefund) Then
                        If TextUtils.IsNumeric(taxFreeTypeOfRefund) Then
                            transactionInfo.TaxFreeTypeOfRefund = CType(taxFreeTypeOfRefund, TransactionInfo.TaxFreeRefundType)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "TaxFreeVatAmount", transactionInfo.TaxFreeVatAmount)
                    NodeFoundReadContent(parentNode, "TaxFreeVatRate", transactionInfo.TaxFreeVatRate)
                    NodeFoundReadContent(parentNode, "TerminalId", transactionInfo.TerminalId)
                    NodeFoundReadContent(parentNode, "TestCaseId", transactionInfo.TestCaseId)
                    NodeFoundReadContent(parentNode, "Token", transactionInfo.Token)
                    If NodeFoundReadContent(parentNode, "TokenCardAction/TokenCardActionValue", tokenCardAction) Then
                        If TextUtils.IsNumeric(tokenCardAction) Then
                            ' TokenCardAction is cast to the same TokenAction enum as
                            ' CardTokenAction above, but it comes from a different element.
                            transactionInfo.TokenCardAction = CType(tokenCardAction, TransactionInfo.TokenAction)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "TrackData", transactionInfo.TrackData)
                    NodeFoundReadContent(parentNode, "TrackingToken", transactionInfo.TrackingToken)
                    ' TransactionAmount, TransactionDate and, further down, TransactionTime are
                    ' copied as text, with no amount or date parsing here.
                    NodeFoundReadContent(parentNode, "TransactionAmount", transactionInfo.TransactionAmount)
                    NodeFoundReadContent(parentNode, "TransactionDate", transactionInfo.TransactionDate)
                    If NodeFoundReadContent(parentNode, "TransactionFeatures", transactionFeatures) Then
                        If TextUtils.IsNumeric(transactionFeatures) Then
                            ' The whole integer is handed to WriteTransactionFeatures, which
                            ' applies it to transactionInfo.
                            WriteTransactionFeatures(CInt(transactionFeatures), transactionInfo)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' The path is TransactionMode/TransModeValue. Here the child name does not
                    ' repeat the parent name as the other ...Value paths do, and the file has to
                    ' use it exactly as written.
                    If NodeFoundReadContent(parentNode, "TransactionMode/TransModeValue", transMode) Then
                        If TextUtils.IsNumeric(transMode) Then
                            transactionInfo.TransMode = CType(transMode, TransactionInfo.TransactionMode)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "TransactionReference", transactionReference) Then
                        If TextUtils.IsNumeric(transactionReference) Then
                            ' The same integer rules apply: leading zeros are lost, and a value
                            ' beyond the Int32 range ends the read with EXCEPTION.
                            transactionInfo.TransactionReference = CInt(transactionReference)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    If NodeFoundReadContent(parentNode, "TransactionSetting", transactionSetting) Then
                        If TextUtils.IsNumeric(transactionSetting) Then
                            ' The whole integer is handed to WriteTransactionSetting, which
                            ' applies it to transactionInfo.
                            WriteTransactionSetting(CInt(transactionSetting), transactionInfo)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    NodeFoundReadContent(parentNode, "TransactionSettled", transactionInfo.TransactionSettled)
                    NodeFoundReadContent(parentNode, "TransactionTime", transactionInfo.TransactionTime)
                    If NodeFoundReadContent(parentNode, "TransType/TransTypeValue", transType) Then
                        If TextUtils.IsNumeric(transType) Then
                            ' The TransType cast follows the same pattern as the other ...Value
                            ' reads: only the numeric test stands between the text and the enum
                            ' member.
                            transactionInfo.TransType = CType(transType, TransactionInfo.TransactionType)
                        Else
                            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                    End If
                    ' These last three fields are plain text. Reaching the end without an
                    ' exception leaves parseResult at PARSE_OK, or at DATA_NOT_INTEGER if any test
                    ' above failed.
                    NodeFoundReadContent(parentNode, "TransactionUniqueId", transactionInfo.TransactionUniqueId)
                    NodeFoundReadContent(parentNode, "UniqueClientReference", transactionInfo.UniqueClientReference)
                    NodeFoundReadContent(parentNode, "VehicleCode", transactionInfo.VehicleCode)

                Catch ex As Exception
                    ' The exception is discarded and _xmlErrorFound is not set. Fields read before
                    ' the failure keep their new values on transactionInfo, so the record can be
                    ' partly updated.
                    parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.EXCEPTION
                End Try
            End If
        Else
            ' _xmlErrorFound is not set for a missing file, so it may still hold a message from an
            ' earlier call.
            parseResult = XMLTransactionInfoParameters.PARSEFILETYPE.FILE_NOT_FOUND
        End If

        ' With several failures the value is simply the last one set. An EXCEPTION from the catch
        ' replaces any earlier DATA_NOT_INTEGER.
        Return parseResult

    End Function

End Class
