' Loads an XML configuration file, finds its root element or a named section beneath it, and
' copies the child elements into the caller's TransactionInfo object, returning a PARSEFILETYPE
' status. Plain values are copied as element text; enumerated codes come from a
' "<Name>/<Name>Value" pair that is checked with TextUtils.IsNumeric and then cast; repeating
' items are read from a count element and fetched by Id attribute from 0 to count minus one.
' Grouped data is gathered into locals and handed over through TransactionInfo's setter and Add
' methods. A non-numeric code only marks DATA_NOT_INTEGER and parsing continues, while any
' exception ends it with NODE_MISSING.
Imports System.Xml
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.TransactionData.TransactionInfo

Partial Public Class XMLTransactionInfoParameters

#Region "'Concrete' routines to read values from transaction info XML file section and write it into the passed TransactionInfo object"

#Region "Read section"
    ''' <summary>
    ''' The result is chosen in this order: FILE_NOT_FOUND when the file does not exist;
    ''' NODE_MISSING when the root or section is absent or when anything inside the Try throws;
    ''' otherwise DATA_NOT_INTEGER if any checked numeric value failed, and PARSE_OK only when every
    ''' check passed. The caller's transactionInfo must already be an instance, because the method
    ''' sets properties on it and never creates one. If it is Nothing, the first assignment throws
    ''' and the result is NODE_MISSING.
    ''' </summary>
    Public Function ReadTransactionInfoSection(ByVal pathAndFileName As String, ByVal rootNodeName As String, ByVal section As String,
                ByRef transactionInfo As TransactionData.TransactionInfo) _
                As XMLTransactionInfoParameters.PARSEFILETYPE
        ' The whole file is loaded into a fresh document on every call, so nothing read here is
        ' kept between calls except what is written into transactionInfo and the _xmlErrorFound
        ' field.
        Dim xmlDoc As New XmlDocument
        Dim xmlSectionNode As XmlNode = Nothing
        ' Reused as the parent for each grouped block: CustomerReceiptRules,
        ' DataFieldRequirements, DccFields, FuelProductInfo, MerchantReceiptRules and
        ' TaxFreeProductInfo. Each block reassigns it before reading, so a value left over from
        ' the previous block is never used.
        Dim xmlSubNode As XmlNode = Nothing

        ' These locals hold an enum code between the numeric check and the cast. When a check
        ' fails, the matching property is not assigned at all, so the initial 0 never reaches
        ' transactionInfo through these variables.
        Dim _AuthSource As Integer = 0
        Dim _AvsCheckResult As Integer = 0
        Dim _CardClassification As Integer = 0
        Dim _CardOnFileIndicator As Integer = 0
        Dim _CardOnFileTransactionInitiatedBy As Integer = 0
        Dim _CardTokenAction As Integer = 0
        Dim _CurrentTransactionState As Integer = 0
        Dim _CustomerVerificationMethod As Integer = 0
        Dim _Cv2CheckResult As Integer = 0
        Dim _DataEntry As Integer = 0
        Dim _EcommSecurityAttempted As Integer = 0
        Dim _EcommSecurityResult As Integer = 0
        Dim _ForceOnlineReason As Integer = 0
        Dim _TaxFreeProvidedBy As Integer = 0
        Dim _TaxFreeRefundCalculationType As Integer = 0
        Dim _TaxfreeTokenLookup As Integer = 0
        Dim _TaxFreeTypeOfRefund As Integer = 0
        Dim _TransMode As Integer = 0
        Dim _TransType As Integer = 0
        ' Starts at PARSE_OK and only moves away from it. Once a numeric check fails it stays
        ' DATA_NOT_INTEGER for the rest of the parse, and the Catch block replaces it with
        ' NODE_MISSING whatever it held before.
        Dim parseResponse As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK

        Dim iLoop As Integer = 0
        Dim _ccCurrencyCode As String = ""
        Dim _ccExchangeRate As String = ""
        Dim _ccAuthAmount As String = ""
        ' Unlike the enum locals, this one is always passed on. If DccCurrencyExponent is not
        ' numeric, SetDccValues and AddDccInformation still receive 0 here.
        Dim _ccExponent As Integer = 0
        Dim _ccReceiptTrailor As String = ""
        Dim _Margin As String = ""
        Dim _dccNarrative As String = ""
        Dim _dccRateSourceTimeStamp As String = ""
        Dim _dccRateSource As String = ""
        Dim _DisplayOptions As Integer = 0
        Dim _RateDisplayDecimals As Integer = 0
        Dim _MarkupTrailer As String = ""
        Dim _TokenCardAction As Integer = 0
        Dim _ccISOCurrencyCode As String = ""
        Dim _ccCurrencyName As String = ""
        Dim _ccCurrencyExponent As Integer = 0
        Dim _dataFieldString As String = ""
        ' Has no initial value because each pass of the DataFieldRequirements loop assigns it
        ' before it is used.
        Dim _dataFieldRequirement As DataFieldRequirement
        ' Each call builds new rule objects, and they are passed to SetReceiptRules only when
        ' their XML block contains an ObscureDigits element.
        Dim _customerReceiptRules As New TransactionData.ReceiptRules
        Dim _merchantReceiptRules As New TransactionData.ReceiptRules
        Dim _AllowedTransTypes As Integer = 0
        Dim _StartTransactionDataEntryTypes As Integer = 0
        Dim _TrxFeatures As Integer = 0
        Dim _TransSetting As Integer = 0
        Dim _productCode As String = ""
        Dim _productDescription As String = ""
        Dim _productvatRate As String = ""
        Dim _productQuantity As Integer = 0
        Dim _saleAmount As Integer = 0
        Dim _fuelProductCode As String = ""
        Dim _fuelProductDescription As String = ""
        Dim _allowedProductsString As String = ""
        Dim _transProductAmount As Integer = 0
        Dim _transProductLitres As String = ""
        Dim _transProductQuantity As Integer = 0
        ' Character codes 28 and 30 are the ASCII field and record separators. They delimit the
        ' fields and records of the allowed-products string built further down.
        Dim FS As Char = Convert.ToChar(28)
        Dim RS As Char = Convert.ToChar(30)
        Dim _loop As Integer = 0

        ' File.Exists also returns False for an empty path or a path the process cannot reach, so
        ' all of these report FILE_NOT_FOUND.
        If System.IO.File.Exists(pathAndFileName) Then
            ' The load sits outside the Try, so a file that is not well-formed XML raises an
            ' XmlException to the caller instead of producing a PARSEFILETYPE value.
            xmlDoc.Load(pathAndFileName)

            'Check requested root node in config file
            If IsNothing(xmlDoc.SelectSingleNode("/" & rootNodeName)) Then
                ' _xmlErrorFound is a field of the class shared with its other members. This
                ' method writes it only on the NODE_MISSING paths, so callers should read it only
                ' after getting that result.
                _xmlErrorFound = "Root Node '" & rootNodeName & "' not found in XML file"
                parseResponse = PARSEFILETYPE.NODE_MISSING
            ElseIf section.Length > 0 AndAlso
            IsNothing(xmlDoc.SelectSingleNode("/" & rootNodeName & "/" & section)) Then
                _xmlErrorFound = "Section node '" & section & "' not found within '" & rootNodeName & "' root node"
                parseResponse = PARSEFILETYPE.NODE_MISSING
            Else
                If section.Length > 0 Then
                    ' The section is appended as one more XPath step. For example, root "Config"
                    ' with section "TransactionInfo" selects "/Config/TransactionInfo", and
                    ' because the text is joined unchanged, a section such as "A/B" selects a
                    ' deeper node.
                    xmlSectionNode = xmlDoc.SelectSingleNode("/" & rootNodeName & "/" & section)
                Else
                    ' With an empty section name the root element itself holds the value elements.
                    xmlSectionNode = xmlDoc.SelectSingleNode("/" & rootNodeName)
                End If
                ' Every read below sits in this one Try, so the first missing element or failed
                ' conversion abandons all remaining fields. Properties already set on
                ' transactionInfo before the failure stay set. Child elements are found by name,
                ' so their order in the file does not matter.
                Try
                    'This next block duplicates the form of the routine for the software
                    'element used by the transaction router's client library object used 
                    'to call the transaction router in the 'real world'. The first level
                    'sub-node in the transactioninfo section is meant to be one to one
                    'with the data value being set in the transactionInfo object being
                    'loaded. The transactioninfo object is to all intents and purposes
                    'the 'love letter' to the transaction router system. Some transaction
                    'info values can be duplicated in one or other of the data holder
                    'classes (receipt rules and DCC info) the xml file for each section
                    'therefore has a third level for the 'sub field'  normally used to
                    'hold the specific value that will be passed down the chain to the
                    'transaction router. This resultant structure is meant to demonstrate
                    'to anyone trying to understand what gets passed down the chain from
                    'the application layer to the transaction router, how each instituiaion
                    'uses the transactioninfo as a survival package to pass the relevant
                    'data around its own components and then into the transaction router
                    'to start a transaction or make some other kind of service level request.
                    '
                    'It also adds a nice touch to the XML part of XMLTransactionInfoparameters
                    'object - the xml file for each section of the config is formatted to
                    'match exactly the section of the TransactionInfo object to which the
                    'data belongs.
                    '
                    'For other objects in this library which use parameters loaded via file,
                    'for example the PayRouter class, it is better to simply map second level
                    'element names to the xml file first level element names, the version
                    'shown here would impose a large overhead on those classes, whereas for
                    'the TransactionInfo object handled here, the overhead amounted to just
                    'a few extra lines of parse code.

                    transactionInfo.AddressDigits = xmlSectionNode.SelectSingleNode("AddressDigits").InnerText
                    'the relevant api property is delcared as an integer, it is being set
                    'here in string format and the api will do the conversion.
                    For iLoop = 0 To CInt(xmlSectionNode.SelectSingleNode("AllowedCurrencyCount").InnerText) - 1
                        ' The descendant axis searches the whole subtree below the section, so an
                        ' AllowedCurrency nested anywhere inside it matches, and with duplicate
                        ' Ids the first in document order wins. With a count of 3, Ids "0", "1"
                        ' and "2" are looked up; with 0 the loop body never runs. A missing Id
                        ' gives Nothing, and reading its child throws, which ends in NODE_MISSING.
                        Dim xmlItemNode As XmlNode = xmlSectionNode.SelectSingleNode("descendant::AllowedCurrency [@Id=""" & iLoop.ToString & """]")
                        _ccISOCurrencyCode = xmlItemNode.SelectSingleNode("IsoCurrencyCode").InnerText()
                        _ccCurrencyName = xmlItemNode.SelectSingleNode("CurrencyName").InnerText
                        ' No IsNumeric check guards this CInt, so non-numeric text throws and the
                        ' whole parse reports NODE_MISSING rather than DATA_NOT_INTEGER.
                        _ccCurrencyExponent = CInt(xmlItemNode.SelectSingleNode("CurrencyExponent").InnerText)
                        transactionInfo.AddAllowedCurrency(_ccISOCurrencyCode, _ccCurrencyName, _ccCurrencyExponent)
                    Next

                    ' The value is converted with CInt without a numeric check and handed
                    ' unchanged to WriteAllowedTransactionTypesValue, which stores it in
                    ' transactionInfo. Text that does not convert ends the parse with
                    ' NODE_MISSING.
                    _AllowedTransTypes = CInt(xmlSectionNode.SelectSingleNode("AllowedTransactionTypes").InnerText())
                    WriteAllowedTransactionTypesValue(_AllowedTransTypes, transactionInfo)

                    transactionInfo.AuthorisationCode = xmlSectionNode.SelectSingleNode("AuthorisationCode").InnerText
                    transactionInfo.AuthorisationMessage = xmlSectionNode.SelectSingleNode("AuthorisationMessage").InnerText

                    ' Every "<Name>/<Name>Value" block below follows this pattern. A failed check
                    ' leaves the property at whatever it held and sets DATA_NOT_INTEGER, and the
                    ' parse goes on. CType from Integer to an enum does not test that the number
                    ' is a defined member, so a value such as 99 is stored as is. A numeric string
                    ' beyond the Integer range makes CInt throw, which ends in NODE_MISSING.
                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("AuthSource/AuthSourceValue").InnerText()) Then
                        _AuthSource = CInt(xmlSectionNode.SelectSingleNode("AuthSource/AuthSourceValue").InnerText())
                        transactionInfo.AuthSource = CType(_AuthSource, TransactionInfo.AuthorisationSource)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("AvsCheckResult/AvsCheckResultValue").InnerText()) Then
                        _AvsCheckResult = CInt(xmlSectionNode.SelectSingleNode("AvsCheckResult/AvsCheckResultValue").InnerText())
                        transactionInfo.AvsCheckResult = CType(_AvsCheckResult, TransactionInfo.AvsResult)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("CardClassification/CardClassificationValue").InnerText()) Then
                        _CardClassification = CInt(xmlSectionNode.SelectSingleNode("CardClassification/CardClassificationValue").InnerText())
                        transactionInfo.CardClassification = CType(_CardClassification, TransactionInfo.CardClass)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.CardHolderName = xmlSectionNode.SelectSingleNode("CardHolderName").InnerText
                    transactionInfo.CardNumber = xmlSectionNode.SelectSingleNode("CardNumber").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("CardOnFileIndicator/CardOnFileIndicatorValue").InnerText()) Then
                        _CardOnFileIndicator = CInt(xmlSectionNode.SelectSingleNode("CardOnFileIndicator/CardOnFileIndicatorValue").InnerText())
                        transactionInfo.CardOnFileIndicator = CType(_CardOnFileIndicator, TransactionInfo.CardOnFile)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("CardOnFileTransactionInitiatedBy/CardOnFileTransactionInitiatedByValue").InnerText()) Then
                        _CardOnFileTransactionInitiatedBy = CInt(xmlSectionNode.SelectSingleNode("CardOnFileTransactionInitiatedBy/CardOnFileTransactionInitiatedByValue").InnerText())
                        transactionInfo.CardOnFileTransactionInitiatedBy = CType(_CardOnFileTransactionInitiatedBy, TransactionInfo.CARD_ON_FILE_TRANS_INITIATED_BY)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.CardScheme(False) = xmlSectionNode.SelectSingleNode("CardScheme").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("CardTokenAction/CardTokenActionValue").InnerText()) Then
                        _CardTokenAction = CInt(xmlSectionNode.SelectSingleNode("CardTokenAction/CardTokenActionValue").InnerText())
                        transactionInfo.CardTokenAction = CType(_CardTokenAction, TransactionInfo.TokenAction)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.CashAmount = xmlSectionNode.SelectSingleNode("CashAmount").InnerText
                    transactionInfo.ContactlessAvailableOfflineSpend = xmlSectionNode.SelectSingleNode("ContactlessAvailableOfflineSpend").InnerText
                    transactionInfo.CurrencyCode = xmlSectionNode.SelectSingleNode("CurrencyCode").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("CurrentTransactionState/CurrentTransactionStateValue").InnerText()) Then
                        _CurrentTransactionState = CInt(xmlSectionNode.SelectSingleNode("CurrentTransactionState/CurrentTransactionStateValue").InnerText())
                        transactionInfo.CurrentTransactionState = CType(_CurrentTransactionState, TransactionInfo.TransactionState)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.CustomerCountryCode = xmlSectionNode.SelectSingleNode("CustomerCountryCode").InnerText
                    transactionInfo.CustomerReceipt = xmlSectionNode.SelectSingleNode("CustomerReceipt").InnerText

                    xmlSubNode = xmlSectionNode.SelectSingleNode("CustomerReceiptRules")
                    ' The CustomerReceiptRules element itself must exist, or the SelectSingleNode
                    ' call on Nothing throws. Only ObscureDigits decides whether the rules are
                    ' applied. Once it is present, all nine child elements are required, and CBool
                    ' accepts "True", "False" or a number (non-zero meaning True); any other text
                    ' throws.
                    If Not IsNothing(xmlSubNode.SelectSingleNode("ObscureDigits")) Then
                        _customerReceiptRules.ObscureDigits = CBool(xmlSubNode.SelectSingleNode("ObscureDigits").InnerText())
                        _customerReceiptRules.ObscureDigitsLeft = CBool(xmlSubNode.SelectSingleNode("ObscureDigitsLeft").InnerText())
                        _customerReceiptRules.ObscureDigitCount = CInt(xmlSubNode.SelectSingleNode("ObscureDigitCount").InnerText())
                        _customerReceiptRules.PrintCardNumber = CBool(xmlSubNode.SelectSingleNode("PrintCardNumber").InnerText())
                        _customerReceiptRules.PrintExpiryDate = CBool(xmlSubNode.SelectSingleNode("PrintExpiryDate").InnerText())
                        _customerReceiptRules.PrintStartDate = CBool(xmlSubNode.SelectSingleNode("PrintStartDate").InnerText())
                        _customerReceiptRules.PrintIssueNumber = CBool(xmlSubNode.SelectSingleNode("PrintIssueNumber").InnerText())
                        _customerReceiptRules.PrintSignatureLine = CBool(xmlSubNode.SelectSingleNode("PrintSignatureLine").InnerText())
                        _customerReceiptRules.PrintCvm = CBool(xmlSubNode.SelectSingleNode("PrintCvm").InnerText())
                        ' Here False is passed with the customer rules, and further down True is
                        ' passed with the merchant rules.
                        transactionInfo.SetReceiptRules(False, _customerReceiptRules)
                    End If

                    transactionInfo.CustomerRenderedReceipt = xmlSectionNode.SelectSingleNode("CustomerRenderedReceipt").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("CustomerVerificationMethod/CustomerVerificationMethodValue").InnerText()) Then
                        _CustomerVerificationMethod = CInt(xmlSectionNode.SelectSingleNode("CustomerVerificationMethod/CustomerVerificationMethodValue").InnerText())
                        transactionInfo.CustomerVerificationMethod = CType(_CustomerVerificationMethod, TransactionInfo.CustomerVerification)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.Cv2AvsMessage = xmlSectionNode.SelectSingleNode("Cv2AvsMessage").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("Cv2CheckResult/Cv2CheckResultValue").InnerText()) Then
                        _Cv2CheckResult = CInt(xmlSectionNode.SelectSingleNode("Cv2CheckResult/Cv2CheckResultValue").InnerText())
                        transactionInfo.Cv2CheckResult = CType(_Cv2CheckResult, TransactionInfo.Cv2Result)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.Cv2Number = xmlSectionNode.SelectSingleNode("Cv2Number").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("Cv2NumberLength").InnerText()) Then
                        ' Numeric lengths are written straight to the property with no enum
                        ' involved. A failed check leaves the property unchanged.
                        transactionInfo.Cv2NumberLength = CInt(xmlSectionNode.SelectSingleNode("Cv2NumberLength").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("DataEntry/DataEntryValue").InnerText()) Then
                        _DataEntry = CInt(xmlSectionNode.SelectSingleNode("DataEntry/DataEntryValue").InnerText())
                        transactionInfo.DataEntry = CType(_DataEntry, TransactionInfo.DataEntryType)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    xmlSubNode = xmlSectionNode.SelectSingleNode("DataFieldRequirements")
                    ' The loop is driven by the enum's member names, not by the file, so every
                    ' member of TransactionInfo.DataFields needs an element with exactly that name
                    ' under DataFieldRequirements. Adding a member to the enum therefore makes
                    ' every existing config file fail with NODE_MISSING until the element is
                    ' added. Extra elements in the file are ignored.
                    For Each _dataFieldString In System.Enum.GetNames(GetType(TransactionInfo.DataFields))
                        Dim _field = CType(System.Enum.Parse(GetType(TransactionInfo.DataFields), _dataFieldString), TransactionInfo.DataFields)
                        ' Enum.Parse is case-sensitive here and accepts either a member name of
                        ' DataFieldRequirement or a numeric string. A missing element or
                        ' unrecognised text throws and ends the parse.
                        _dataFieldRequirement = CType(System.Enum.Parse(GetType(DataFieldRequirement), xmlSubNode.SelectSingleNode(_dataFieldString).InnerText()), DataFieldRequirement)
                        transactionInfo.AddDataFieldRequirement(_field, _dataFieldRequirement)
                    Next

                    'bool required for both dcc and fuel prodcust module support,
                    'and represents a potential security breach if it appears in
                    'an inappropriately loaded  config file...
                    If xmlSectionNode.SelectSingleNode("DccAccepted").InnerText = True.ToString Then
                        transactionInfo.DccAccepted = True
                    Else
                        transactionInfo.DccAccepted = False
                    End If
                    ' These flags are set by comparing the text with True.ToString, which is
                    ' "True". Text that does not match, including "False", "1" or an empty
                    ' element, gives False without any error, unlike the CBool reads elsewhere.
                    ' The element must still exist.
                    If xmlSectionNode.SelectSingleNode("DccAllowed").InnerText = True.ToString Then
                        transactionInfo.DccAllowed = True
                    Else
                        transactionInfo.DccAllowed = False
                    End If

                    'do the basic(always present) values,
                    xmlSubNode = xmlSectionNode.SelectSingleNode("DccFields")
                    ' These basic DCC values are read whatever DccAllowed holds, so the DccFields
                    ' element and its six children must always be present.
                    _ccAuthAmount = xmlSubNode.SelectSingleNode("DccAmount").InnerText
                    _ccCurrencyCode = xmlSubNode.SelectSingleNode("DccCurrencyCode").InnerText
                    If TextUtils.IsNumeric(xmlSubNode.SelectSingleNode("DccCurrencyExponent").InnerText()) Then
                        _ccExponent = CInt(xmlSubNode.SelectSingleNode("DccCurrencyExponent").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If
                    ' The exchange rate and margin are kept as text and passed on unchecked. Only
                    ' the exponent is tested for being numeric.
                    _ccExchangeRate = xmlSubNode.SelectSingleNode("ExchangeRate").InnerText
                    _Margin = xmlSubNode.SelectSingleNode("DccMargin").InnerText
                    _ccReceiptTrailor = xmlSubNode.SelectSingleNode("DccReceiptTrailor").InnerText
                    'meaning-less (mandatory) values will be set to "" for some rules-based dcc messages
                    transactionInfo.SetDccValues(_ccCurrencyCode, _ccExchangeRate, _ccAuthAmount, _ccExponent, _ccReceiptTrailor, _Margin, "")
                    'having done all possible basic(always present) values,
                    'we now do the additional values if DccAllowed is true - if false we cannot attach
                    'any additional values anyway, so any value is superluous
                    If transactionInfo.DccAllowed Then
                        ' This block depends on DccAllowed having been assigned from the file a
                        ' few steps earlier. If that read were moved below this point, the
                        ' decision would use whatever value the object held before. When
                        ' DccAllowed is False, none of these elements are read, so they may be
                        ' absent.
                        _dccNarrative = xmlSubNode.SelectSingleNode("DccNarrative").InnerText
                        _dccRateSourceTimeStamp = xmlSubNode.SelectSingleNode("DccRateSourceTimeStamp").InnerText
                        _dccRateSource = xmlSubNode.SelectSingleNode("DccRateSource").InnerText
                        ' If either display value is not numeric, the result becomes
                        ' DATA_NOT_INTEGER. AddDccInformation is still called, passing 0 for that
                        ' value.
                        If TextUtils.IsNumeric(xmlSubNode.SelectSingleNode("DccDisplayOptions").InnerText()) Then
                            _DisplayOptions = CInt(xmlSubNode.SelectSingleNode("DccDisplayOptions").InnerText())
                        Else
                            parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                        If TextUtils.IsNumeric(xmlSubNode.SelectSingleNode("DccRateDisplayDecimals").InnerText()) Then
                            _RateDisplayDecimals = CInt(xmlSubNode.SelectSingleNode("DccRateDisplayDecimals").InnerText())
                        Else
                            parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                        End If
                        _MarkupTrailer = xmlSubNode.SelectSingleNode("DccMarkupTrailerText").InnerText
                        'having got all the values parsed out, set the info container...
                        transactionInfo.AddDccInformation(_ccExchangeRate, _dccNarrative, _ccReceiptTrailor, _ccCurrencyCode, xmlSubNode.SelectSingleNode("DccCurrencyName").InnerText, _ccExponent,
                                    _dccRateSourceTimeStamp, _dccRateSource, _DisplayOptions, _RateDisplayDecimals, _MarkupTrailer)
                    End If

                    transactionInfo.DeviceSerialNumber = xmlSectionNode.SelectSingleNode("DeviceSerialNumber").InnerText
                    transactionInfo.DriverCode = xmlSectionNode.SelectSingleNode("DriverCode").InnerText
                    transactionInfo.EcommerceCardHolderAuthValue = xmlSectionNode.SelectSingleNode("EcommerceCardHolderAuthValue").InnerText
                    transactionInfo.EcommerceIndicator = xmlSectionNode.SelectSingleNode("EcommerceIndicator").InnerText
                    ' CBool throws on text other than "True", "False" or a number, so an
                    ' unexpected value here ends the parse with NODE_MISSING, whereas the
                    ' string-compared flags would simply become False.
                    transactionInfo.EcommProcessing = CBool(xmlSectionNode.SelectSingleNode("EcommProcessing").InnerText())

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("EcommSecurityAttempted/EcommSecurityAttemptedValue").InnerText()) Then
                        _EcommSecurityAttempted = CInt(xmlSectionNode.SelectSingleNode("EcommSecurityAttempted/EcommSecurityAttemptedValue").InnerText())
                        transactionInfo.EcommSecurityAttempted = CType(_EcommSecurityAttempted, TransactionInfo.EcommerceSecurityAttempted)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("EcommSecurityResult/EcommSecurityResultValue").InnerText()) Then
                        _EcommSecurityResult = CInt(xmlSectionNode.SelectSingleNode("EcommSecurityResult/EcommSecurityResultValue").InnerText())
                        transactionInfo.EcommSecurityResult = CType(_EcommSecurityResult, TransactionInfo.EcommerceSecurityResult)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.EcommerceTransactionId = xmlSectionNode.SelectSingleNode("EcommerceTransactionId").InnerText
                    transactionInfo.EmvAip = xmlSectionNode.SelectSingleNode("EmvAip").InnerText
                    transactionInfo.EmvApplicationIdentifier = xmlSectionNode.SelectSingleNode("EmvApplicationIdentifier").InnerText
                    transactionInfo.EmvApplicationLabel = xmlSectionNode.SelectSingleNode("EmvApplicationLabel").InnerText
                    transactionInfo.EmvAppVersion = xmlSectionNode.SelectSingleNode("EmvAppVersion").InnerText
                    transactionInfo.EmvAtc = xmlSectionNode.SelectSingleNode("EmvAtc").InnerText
                    transactionInfo.EmvAuc = xmlSectionNode.SelectSingleNode("EmvAuc").InnerText
                    transactionInfo.EmvCid = xmlSectionNode.SelectSingleNode("EmvCid").InnerText
                    transactionInfo.EmvCryptogramAmount = xmlSectionNode.SelectSingleNode("EmvCryptogramAmount").InnerText
                    transactionInfo.EmvCvmr = xmlSectionNode.SelectSingleNode("EmvCvmr").InnerText
                    transactionInfo.EmvDfName = xmlSectionNode.SelectSingleNode("EmvDfName").InnerText
                    transactionInfo.EmvIacDefault = xmlSectionNode.SelectSingleNode("EmvIacDefault").InnerText
                    transactionInfo.EmvIacDenial = xmlSectionNode.SelectSingleNode("EmvIacDenial").InnerText
                    transactionInfo.EmvIacOnline = xmlSectionNode.SelectSingleNode("EmvIacOnline").InnerText
                    transactionInfo.EmvIad = xmlSectionNode.SelectSingleNode("EmvIad").InnerText
                    transactionInfo.EmvIssuerAuthData = xmlSectionNode.SelectSingleNode("EmvIssuerAuthData").InnerText
                    transactionInfo.EmvIssuerScriptData = xmlSectionNode.SelectSingleNode("EmvIssuerScriptData").InnerText
                    transactionInfo.EmvOfflineAuthCode = xmlSectionNode.SelectSingleNode("EmvOfflineAuthCode").InnerText
                    transactionInfo.EmvPanSequenceNumber = xmlSectionNode.SelectSingleNode("EmvPanSequenceNumber").InnerText
                    transactionInfo.EmvPreferredApplicationLabel = xmlSectionNode.SelectSingleNode("EmvPreferredApplicationLabel").InnerText
                    transactionInfo.EmvResponseCode = xmlSectionNode.SelectSingleNode("EmvResponseCode").InnerText
                    transactionInfo.EmvTerminalCapabilities = xmlSectionNode.SelectSingleNode("EmvTerminalCapabilities").InnerText
                    transactionInfo.EmvTerminalTransactionDate = xmlSectionNode.SelectSingleNode("EmvTerminalTransactionDate").InnerText
                    transactionInfo.EmvTerminalType = xmlSectionNode.SelectSingleNode("EmvTerminalType").InnerText
                    transactionInfo.EmvTransactionCryptogram = xmlSectionNode.SelectSingleNode("EmvTransactionCryptogram").InnerText
                    transactionInfo.EmvTransactionType = xmlSectionNode.SelectSingleNode("EmvTransactionType").InnerText
                    transactionInfo.EmvTsi = xmlSectionNode.SelectSingleNode("EmvTsi").InnerText
                    transactionInfo.EmvTvr = xmlSectionNode.SelectSingleNode("EmvTvr").InnerText
                    transactionInfo.EmvUnpredictableNumber = xmlSectionNode.SelectSingleNode("EmvUnpredictableNumber").InnerText
                    transactionInfo.ExpiryDate = xmlSectionNode.SelectSingleNode("ExpiryDate").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("ForceOnlineReason/ForceOnlineReasonValue").InnerText()) Then
                        _ForceOnlineReason = CInt(xmlSectionNode.SelectSingleNode("ForceOnlineReason/ForceOnlineReasonValue").InnerText())
                        transactionInfo.ForceOnlineReason = CType(_ForceOnlineReason, TransactionInfo.ForceOnline)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    ' The three fuel flags use the same comparison with "True" as the DCC flags,
                    ' so any other text silently gives False.
                    If xmlSectionNode.SelectSingleNode("FuelBunkerCard").InnerText = True.ToString Then
                        transactionInfo.FuelBunkerCard = True
                    Else
                        transactionInfo.FuelBunkerCard = False
                    End If
                    If xmlSectionNode.SelectSingleNode("FuelCardPinVerified").InnerText = True.ToString Then
                        transactionInfo.FuelCardPinVerified = True
                    Else
                        transactionInfo.FuelCardPinVerified = False
                    End If
                    If xmlSectionNode.SelectSingleNode("FuelPrintBunkerTotal").InnerText = True.ToString Then
                        transactionInfo.FuelPrintBunkerTotal = True
                    Else
                        transactionInfo.FuelPrintBunkerTotal = False
                    End If

                    'do the fuel product info fields which are always present
                    xmlSubNode = xmlSectionNode.SelectSingleNode("FuelProductInfo")
                    ' The FuelProductInfo element must exist, and so must its ErrorInformation
                    ' child with ErrorSource, ErrorNumber and ErrorMessage. A non-numeric
                    ' ErrorNumber leaves the previous number in place.
                    transactionInfo.FuelProductInfo.ErrorInformation.ErrorSource = xmlSubNode.SelectSingleNode("ErrorInformation/ErrorSource").InnerText
                    If TextUtils.IsNumeric(xmlSubNode.SelectSingleNode("ErrorInformation/ErrorNumber").InnerText()) Then
                        transactionInfo.FuelProductInfo.ErrorInformation.ErrorNumber = CInt(xmlSubNode.SelectSingleNode("ErrorInformation/ErrorNumber").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If
                    transactionInfo.FuelProductInfo.ErrorInformation.ErrorMessage = xmlSubNode.SelectSingleNode("ErrorInformation/ErrorMessage").InnerText
                    'do the allowed and tranaction products allowed for either no owner or the fuel product info module
                    Dim _allowedPrdCount As Integer = CInt(xmlSubNode.SelectSingleNode("AllowedProductCount").InnerText())
                    ' The string is rebuilt from empty on every call, so products from an earlier
                    ' parse never carry over into it.
                    _allowedProductsString = ""

                    For _loop = 0 To _allowedPrdCount - 1
                        ' The search starts at the section node, not at FuelProductInfo, so an
                        ' AllowedProduct with a matching Id anywhere under the section is
                        ' accepted. An Id missing from 0 to count minus one gives Nothing and ends
                        ' the parse with NODE_MISSING.
                        Dim xmlItemNode As XmlNode = xmlSectionNode.SelectSingleNode("descendant::AllowedProduct[@Id=""" & _loop.ToString & """]")
                        _fuelProductCode = xmlItemNode.SelectSingleNode("ProductCode").InnerText
                        _fuelProductDescription = xmlItemNode.SelectSingleNode("ProductDescription").InnerText
                        ' Each product becomes one record: code, FS, description, then three FS
                        ' characters leaving two empty fields, closed by RS. For products "01"
                        ' Unleaded and "02" Diesel, the result is 01 FS Unleaded FS FS FS RS 02 FS
                        ' Diesel FS FS FS RS. With a count of 0 the string stays empty.
                        _allowedProductsString &= _fuelProductCode & FS &
                            _fuelProductDescription & FS & FS & FS & RS
                    Next
                    ' Cleared before the allowed products are set, as clearing empties those too. When
                    ' there are no allowed products nothing is passed, so none are held.
                    transactionInfo.FuelProductInfo.ClearAllProducts()
                    If _allowedProductsString.Length > 0 Then
                        transactionInfo.FuelProductInfo.SetAllowedProducts(_allowedProductsString, False)
                    End If

                    ' Each TransactionProduct Id from 0 to count minus one is added with one
                    ' AddSingleTransactionProduct call. The lookup again starts from the section
                    ' node, and a gap in the Ids ends the parse.
                    For _loop = 0 To CInt(xmlSubNode.SelectSingleNode("TransactionProductCount").InnerText()) - 1
                        Dim xmlItemNode As XmlNode = xmlSectionNode.SelectSingleNode("descendant::TransactionProduct[@Id=""" & _loop.ToString & """]")
                        _fuelProductCode = xmlItemNode.SelectSingleNode("ProductCode").InnerText
                        ' Amount and Quantity go through CInt, which rounds halves to the even
                        ' neighbour: "12.5" becomes 12 and "13.5" becomes 14. Litres stays as
                        ' text.
                        _transProductAmount = CInt(xmlItemNode.SelectSingleNode("Amount").InnerText())
                        _transProductLitres = xmlItemNode.SelectSingleNode("Litres").InnerText
                        _transProductQuantity = CInt(xmlItemNode.SelectSingleNode("Quantity").InnerText())
                        transactionInfo.FuelProductInfo.AddSingleTransactionProduct(_fuelProductCode, _transProductAmount, _transProductLitres, _transProductQuantity)
                    Next
                    'hard wired the following to just pick up the value and
                    '  do-nothing with it, it's just to keep the xml node
                    '  position in as it's always present in supplied config xml
                    Dim _receiptLineCount As Integer = CInt(xmlSubNode.SelectSingleNode("ReceiptLineCount").InnerText())
                    ' The unused ReceiptLineCount read above still requires that element, since a
                    ' missing node throws before this line runs.
                    transactionInfo.FuelProductInfo.DisallowedProducts = xmlSubNode.SelectSingleNode("DisallowedProducts").InnerText

                    transactionInfo.GratuityAmount = xmlSectionNode.SelectSingleNode("GratuityAmount").InnerText
                    ' GratuityRequestSent uses CBool, so unexpected text throws rather than
                    ' becoming False.
                    transactionInfo.GratuityRequestSent = CBool(xmlSectionNode.SelectSingleNode("GratuityRequestSent").InnerText())
                    transactionInfo.GuardianConfigId = xmlSectionNode.SelectSingleNode("GuardianConfigId").InnerText
                    If xmlSectionNode.SelectSingleNode("HaveOnlineFuelAllowedProducts").InnerText = True.ToString Then
                        transactionInfo.HaveOnlineFuelAllowedProducts = True
                    Else
                        transactionInfo.HaveOnlineFuelAllowedProducts = False
                    End If
                    transactionInfo.IssueNumber = xmlSectionNode.SelectSingleNode("IssueNumber").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("IssueNumberLength").InnerText()) Then
                        transactionInfo.IssueNumberLength = CInt(xmlSectionNode.SelectSingleNode("IssueNumberLength").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.MerchantNumber = xmlSectionNode.SelectSingleNode("MerchantNumber").InnerText

                    xmlSubNode = xmlSectionNode.SelectSingleNode("MerchantReceiptRules")
                    If Not IsNothing(xmlSubNode.SelectSingleNode("ObscureDigits")) Then
                        _merchantReceiptRules.ObscureDigits = CBool(xmlSubNode.SelectSingleNode("ObscureDigits").InnerText())
                        _merchantReceiptRules.ObscureDigitsLeft = CBool(xmlSubNode.SelectSingleNode("ObscureDigitsLeft").InnerText())
                        _merchantReceiptRules.ObscureDigitCount = CInt(xmlSubNode.SelectSingleNode("ObscureDigitCount").InnerText())
                        _merchantReceiptRules.PrintCardNumber = CBool(xmlSubNode.SelectSingleNode("PrintCardNumber").InnerText())
                        _merchantReceiptRules.PrintExpiryDate = CBool(xmlSubNode.SelectSingleNode("PrintExpiryDate").InnerText())
                        _merchantReceiptRules.PrintStartDate = CBool(xmlSubNode.SelectSingleNode("PrintStartDate").InnerText())
                        _merchantReceiptRules.PrintIssueNumber = CBool(xmlSubNode.SelectSingleNode("PrintIssueNumber").InnerText())
                        _merchantReceiptRules.PrintSignatureLine = CBool(xmlSubNode.SelectSingleNode("PrintSignatureLine").InnerText())
                        _merchantReceiptRules.PrintCvm = CBool(xmlSubNode.SelectSingleNode("PrintCvm").InnerText())
                        transactionInfo.SetReceiptRules(True, _merchantReceiptRules)
                    End If

                    transactionInfo.MerchantReferenceNumber = xmlSectionNode.SelectSingleNode("MerchantReferenceNumber").InnerText
                    transactionInfo.MerchantRenderedReceipt = xmlSectionNode.SelectSingleNode("MerchantRenderedReceipt").InnerText
                    transactionInfo.ObscuredCardNumber = xmlSectionNode.SelectSingleNode("ObscuredCardNumber").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("OdometerReading").InnerText()) Then
                        ' The odometer value is stored as an Integer. A failed check keeps the old
                        ' reading and sets DATA_NOT_INTEGER.
                        transactionInfo.OdometerReading = CInt(xmlSectionNode.SelectSingleNode("OdometerReading").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.OPINBlock = xmlSectionNode.SelectSingleNode("OPINBlock").InnerText
                    transactionInfo.PostalCode = xmlSectionNode.SelectSingleNode("PostalCode").InnerText
                    transactionInfo.ProductRestriction = xmlSectionNode.SelectSingleNode("ProductRestriction").InnerText
                    transactionInfo.ReferenceText1 = xmlSectionNode.SelectSingleNode("ReferenceText1").InnerText
                    transactionInfo.ReferenceText2 = xmlSectionNode.SelectSingleNode("ReferenceText2").InnerText
                    transactionInfo.ReferenceText3 = xmlSectionNode.SelectSingleNode("ReferenceText3").InnerText
                    transactionInfo.ReferenceText4 = xmlSectionNode.SelectSingleNode("ReferenceText4").InnerText
                    transactionInfo.ReferralPhoneNumber = xmlSectionNode.SelectSingleNode("ReferralPhoneNumber").InnerText
                    transactionInfo.RegistrationNumber = xmlSectionNode.SelectSingleNode("RegistrationNumber").InnerText
                    ' ResponseReason has no numeric check, so non-numeric or out-of-range text
                    ' ends the parse with NODE_MISSING.
                    transactionInfo.ResponseReason = CInt(xmlSectionNode.SelectSingleNode("ResponseReason").InnerText())
                    transactionInfo.SchemeReference = xmlSectionNode.SelectSingleNode("SchemeReference").InnerText
                    transactionInfo.SREDBlock = xmlSectionNode.SelectSingleNode("SREDBlock").InnerText
                    transactionInfo.StartDate = xmlSectionNode.SelectSingleNode("StartDate").InnerText

                    If xmlSectionNode.SelectSingleNode("StartTransactionAcceptedByPed").InnerText = True.ToString Then
                        transactionInfo.StartTransactionAcceptedByPed = True
                    Else
                        transactionInfo.StartTransactionAcceptedByPed = False
                    End If
                    ' As with the allowed transaction types, the integer goes unchecked to a Write
                    ' helper that updates transactionInfo.
                    _StartTransactionDataEntryTypes = CInt(xmlSectionNode.SelectSingleNode("StartTransactionDataEntryTypes").InnerText())
                    WriteStartTransactionDataEntryTypes(_StartTransactionDataEntryTypes, transactionInfo)

                    transactionInfo.SupplemntaryId = xmlSectionNode.SelectSingleNode("SupplemntaryId").InnerText

                    ' START added new features 06072010
                    transactionInfo.TaxFreeActualVatRate = xmlSectionNode.SelectSingleNode("TaxFreeActualVatRate").InnerText
                    transactionInfo.TaxFreeAdminFee = xmlSectionNode.SelectSingleNode("TaxFreeAdminFee").InnerText
                    transactionInfo.TaxfreeCardData = xmlSectionNode.SelectSingleNode("TaxfreeCardData").InnerText
                    transactionInfo.TaxfreeClientId = xmlSectionNode.SelectSingleNode("TaxfreeClientId").InnerText
                    transactionInfo.TaxfreeCustomerReceipt = xmlSectionNode.SelectSingleNode("TaxfreeCustomerReceipt").InnerText

                    If xmlSectionNode.SelectSingleNode("TaxfreeElligible").InnerText = True.ToString Then
                        transactionInfo.TaxfreeElligible = True
                    Else
                        transactionInfo.TaxfreeElligible = False
                    End If

                    transactionInfo.TaxFreeFormNumber = xmlSectionNode.SelectSingleNode("TaxFreeFormNumber").InnerText
                    transactionInfo.TaxfreeFormNumber2 = xmlSectionNode.SelectSingleNode("TaxfreeFormNumber2").InnerText
                    transactionInfo.TaxfreeMerchantId = xmlSectionNode.SelectSingleNode("TaxfreeMerchantId").InnerText
                    transactionInfo.TaxfreeMerchantReceipt = xmlSectionNode.SelectSingleNode("TaxfreeMerchantReceipt").InnerText
                    transactionInfo.TaxfreeOperatorId = xmlSectionNode.SelectSingleNode("TaxfreeOperatorId").InnerText
                    'do the tax free product info
                    xmlSubNode = xmlSectionNode.SelectSingleNode("TaxFreeProductInfo")
                    For iLoop = 0 To CInt(xmlSubNode.SelectSingleNode("ProductCount").InnerText()) - 1
                        ' Both the element name and the Id must match exactly. The search covers
                        ' every descendant of the section, and the names AllowedProduct and
                        ' TransactionProduct differ from Product, so those elements are not picked
                        ' up here.
                        Dim xmlItemNode As XmlNode = xmlSectionNode.SelectSingleNode("descendant::Product [@Id=""" & iLoop.ToString & """]")
                        _productCode = xmlItemNode.SelectSingleNode("ProductCode").InnerText
                        _productDescription = xmlItemNode.SelectSingleNode("ProductDescription").InnerText
                        _productvatRate = xmlItemNode.SelectSingleNode("ProductvatRate").InnerText
                        _productQuantity = CInt(xmlItemNode.SelectSingleNode("ProductQuantity").InnerText())
                        ' Quantity and sale amount are converted with CInt and no numeric check,
                        ' so non-numeric text ends the parse, while a value such as "9.5" is
                        ' rounded to 10.
                        _saleAmount = CInt(xmlItemNode.SelectSingleNode("SaleAmount").InnerText())
                        transactionInfo.TaxFreeProductInfo.AddProductInfo(_productCode, _productDescription, _productvatRate, _productQuantity, _saleAmount)
                    Next
                    'do the rest of the tax free top level info
                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TaxFreeProvidedBy/TaxFreeProvidedByValue").InnerText()) Then
                        _TaxFreeProvidedBy = CInt(xmlSectionNode.SelectSingleNode("TaxFreeProvidedBy/TaxFreeProvidedByValue").InnerText())
                        transactionInfo.TaxFreeProvidedBy = CType(_TaxFreeProvidedBy, TransactionInfo.TaxFreeProvider)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TaxFreeQuantity").InnerText()) Then
                        ' The element is named TaxFreeQuantity while the property is
                        ' TaxFreeQuatity; both names are used as they stand, so renaming one does
                        ' not change the other.
                        transactionInfo.TaxFreeQuatity = CInt(xmlSectionNode.SelectSingleNode("TaxFreeQuantity").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TaxfreeReferenceNumber").InnerText()) Then
                        ' The reference number is stored as an Integer, so a longer digit string
                        ' that passes IsNumeric but exceeds the Integer range makes CInt throw.
                        transactionInfo.TaxfreeReferenceNumber = CInt(xmlSectionNode.SelectSingleNode("TaxfreeReferenceNumber").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.TaxFreeRefundAmount = xmlSectionNode.SelectSingleNode("TaxFreeRefundAmount").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TaxFreeRefundCalculationType/TaxFreeRefundCalculationTypeValue").InnerText()) Then
                        _TaxFreeRefundCalculationType = CInt(xmlSectionNode.SelectSingleNode("TaxFreeRefundCalculationType/TaxFreeRefundCalculationTypeValue").InnerText())
                        transactionInfo.TaxFreeRefundCalculationType = CType(_TaxFreeRefundCalculationType, TransactionInfo.TaxFreeRefundCalcType)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.TaxfreeRenderedReceipt = xmlSectionNode.SelectSingleNode("TaxfreeRenderedReceipt").InnerText
                    transactionInfo.TaxFreeSiteId = xmlSectionNode.SelectSingleNode("TaxFreeSiteId").InnerText
                    transactionInfo.TaxFreeTillId = xmlSectionNode.SelectSingleNode("TaxFreeTillId").InnerText
                    transactionInfo.TaxfreeToken = xmlSectionNode.SelectSingleNode("TaxfreeToken").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TaxfreeTokenLookup/TaxfreeTokenLookupValue").InnerText()) Then
                        _TaxfreeTokenLookup = CInt(xmlSectionNode.SelectSingleNode("TaxfreeTokenLookup/TaxfreeTokenLookupValue").InnerText())
                        transactionInfo.TaxfreeTokenLookup = CType(_TaxfreeTokenLookup, TransactionInfo.TaxFreeTokenType)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.TaxFreeTouristName = xmlSectionNode.SelectSingleNode("TaxFreeTouristName").InnerText

                    If xmlSectionNode.SelectSingleNode("TaxfreeTransaction").InnerText = True.ToString Then
                        transactionInfo.TaxfreeTransaction = True
                    Else
                        transactionInfo.TaxfreeTransaction = False
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TaxFreeTypeOfRefund/TaxFreeTypeOfRefundValue").InnerText()) Then
                        _TaxFreeTypeOfRefund = CInt(xmlSectionNode.SelectSingleNode("TaxFreeTypeOfRefund/TaxFreeTypeOfRefundValue").InnerText())
                        transactionInfo.TaxFreeTypeOfRefund = CType(_TaxFreeTypeOfRefund, TransactionInfo.TaxFreeRefundType)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.TaxFreeVatAmount = xmlSectionNode.SelectSingleNode("TaxFreeVatAmount").InnerText
                    transactionInfo.TaxFreeVatRate = xmlSectionNode.SelectSingleNode("TaxFreeVatRate").InnerText
                    ' END added new features 06072010
                    transactionInfo.TerminalId = xmlSectionNode.SelectSingleNode("TerminalId").InnerText
                    transactionInfo.TestCaseId = xmlSectionNode.SelectSingleNode("TestCaseId").InnerText
                    transactionInfo.Token = xmlSectionNode.SelectSingleNode("Token").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TokenCardAction/TokenCardActionValue").InnerText()) Then
                        _TokenCardAction = CInt(xmlSectionNode.SelectSingleNode("TokenCardAction/TokenCardActionValue").InnerText())
                        ' TokenCardAction is cast to the same TransactionInfo.TokenAction enum as
                        ' CardTokenAction above, but it is read from its own element.
                        transactionInfo.TokenCardAction = CType(_TokenCardAction, TransactionInfo.TokenAction)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.TrackData = xmlSectionNode.SelectSingleNode("TrackData").InnerText
                    transactionInfo.TrackingToken = xmlSectionNode.SelectSingleNode("TrackingToken").InnerText
                    transactionInfo.TransactionAmount = xmlSectionNode.SelectSingleNode("TransactionAmount").InnerText
                    transactionInfo.TransactionDate = xmlSectionNode.SelectSingleNode("TransactionDate").InnerText

                    _TrxFeatures = CInt(xmlSectionNode.SelectSingleNode("TransactionFeatures").InnerText())
                    ' TransactionFeatures is converted without a numeric check and passed to
                    ' WriteTransactionFeatures, the third of the Write helpers used here.
                    WriteTransactionFeatures(_TrxFeatures, transactionInfo)

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TransactionMode/TransModeValue").InnerText()) Then
                        ' This one value goes through TextUtils.ConvertToInt instead of CInt after
                        ' the same IsNumeric check.
                        _TransMode = TextUtils.ConvertToInt(xmlSectionNode.SelectSingleNode("TransactionMode/TransModeValue").InnerText())
                        transactionInfo.TransMode = CType(_TransMode, TransactionInfo.TransactionMode)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TransactionReference").InnerText()) Then
                        transactionInfo.TransactionReference = CInt(xmlSectionNode.SelectSingleNode("TransactionReference").InnerText())
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    _TransSetting = CInt(xmlSectionNode.SelectSingleNode("TransactionSetting").InnerText())
                    ' TransactionSetting takes the same unchecked CInt route into
                    ' WriteTransactionSetting. TransactionSettled, on the next line, uses CBool
                    ' and throws on unexpected text.
                    WriteTransactionSetting(_TransSetting, transactionInfo)
                    transactionInfo.TransactionSettled = CBool(xmlSectionNode.SelectSingleNode("TransactionSettled").InnerText())

                    transactionInfo.TransactionTime = xmlSectionNode.SelectSingleNode("TransactionTime").InnerText

                    If TextUtils.IsNumeric(xmlSectionNode.SelectSingleNode("TransType/TransTypeValue").InnerText()) Then
                        _TransType = CInt(xmlSectionNode.SelectSingleNode("TransType/TransTypeValue").InnerText())
                        transactionInfo.TransType = CType(_TransType, TransactionInfo.TransactionType)
                    Else
                        parseResponse = PARSEFILETYPE.DATA_NOT_INTEGER
                    End If

                    transactionInfo.TransactionUniqueId = xmlSectionNode.SelectSingleNode("TransactionUniqueId").InnerText
                    transactionInfo.UniqueClientReference = xmlSectionNode.SelectSingleNode("UniqueClientReference").InnerText
                    transactionInfo.VehicleCode = xmlSectionNode.SelectSingleNode("VehicleCode").InnerText

                Catch ex As Exception
                    ' Every exception lands here: a missing element, a failed CInt, CBool or
                    ' Enum.Parse, or a Nothing transactionInfo. All of them give the same message
                    ' and result. The exception details are dropped, and an earlier
                    ' DATA_NOT_INTEGER is overwritten.
                    _xmlErrorFound = "Node missing"
                    parseResponse = PARSEFILETYPE.NODE_MISSING
                End Try
            End If
        Else
            ' _xmlErrorFound is not written on this path, so any text it holds comes from an
            ' earlier call.
            parseResponse = PARSEFILETYPE.FILE_NOT_FOUND
        End If

        ' Only one status is returned per call, so a caller cannot tell how many fields failed or
        ' which ones.
        Return parseResponse

    End Function
#End Region

#End Region

End Class
