' Provides shared helpers for the client library. They write till details to an XML file, show the
' input window for a request, and build a printer driver from the Guardian configuration. They
' also copy data between the TransactionData objects and the client-side till, transaction and
' taxfree objects, check that the norsato\guardian folders exist and can be written, and load the
' taxfree product list from XML. The class holds no fields, so each call stands alone. The folder
' check uses IsPathWritable to test write access and DisplayMessageToUser to report each problem
' in a message box.
#Region " Imports "
Imports System.IO
Imports System.Windows
Imports System.Xml
Imports System.Xml.Serialization
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Printer
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.WPFClient
#End Region

''' <summary>
''' ConfigurePrinterObject is the only instance member here; every other member can be called on the
''' class without creating an object.
''' </summary>
Public Class GuardianClientUtils

    ''' <summary>
    ''' Despite its name, this serializes tillInfo to XML and writes it to outputLocation. It
    ''' returns True only after the writer has been closed without error, and False for any
    ''' exception, with no detail passed back.
    ''' </summary>
    Public Shared Function DeserializeAddressInfo(ByVal tillInfo As TillInformation, ByVal outputLocation As String) As Boolean
        Dim functionReturnValue As Boolean = False

        Try
            ' StreamWriter opened on a path replaces any existing file there rather than appending
            ' to it.
            Using writer As StreamWriter = New StreamWriter(outputLocation)
            ' The serializer is built from the runtime type of tillInfo. If tillInfo is Nothing,
            ' GetType throws here, and the Catch turns that into False.
            Dim serialiser As XmlSerializer = New XmlSerializer(tillInfo.GetType())
            serialiser.Serialize(writer, tillInfo)
            End Using
            functionReturnValue = True
        Catch ex As Exception
            functionReturnValue = False
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Shows a MainInterface window for the given request and returns whatever its GetInputValue
    ''' yields; any waiting or validation happens inside that call.
    ''' </summary>
    Public Shared Function DisplayGUI(ByVal request As Zenvito.Library.Common.RequestDetails) As String
        Dim mainUi As New MainInterface With {.Request = request}
        Return mainUi.GetInputValue()
    End Function

    ''' <summary>
    ''' Builds the printer driver that matches ClientConfig.PrinterType and hands it back through
    ''' the ByRef _oPrinter. It returns False on any exception. Because _oPrinter is assigned only
    ''' as the last step of each branch, a failure while reading the configuration leaves the
    ''' caller's variable as it was.
    ''' </summary>
    Public Function ConfigurePrinterObject(ByRef _oPrinter As Printer.IPrinter, ByVal _guardianConfig As GuardianConfig, Optional ByRef rmsPrinterObject As Object = Nothing) As Boolean
        Dim functionReturnValue As Boolean = False

        Try
            ' Windows and OPOS types get their own branches, and every other printer type falls
            ' through to the serial direct printer in Case Else.
            Select Case _guardianConfig.ClientConfig.PrinterType
                Case PrinterTypes.Windows
                    Dim params As New Printer.WindowsPrinterParameters
                    params.PrinterName = _guardianConfig.ClientConfig.WindowsPrinterName
                    params.FontName = _guardianConfig.ClientConfig.WindowsPrinterFontName
                    params.FontSize = _guardianConfig.ClientConfig.WindowsFontSize
                    params.FontBold = _guardianConfig.ClientConfig.WindowsFontBold
                    _oPrinter = New Printer.WindowsPrinter(params)
                Case PrinterTypes.OPOS
                    ' Non-RMS tills get a newly created OPOS control, while RMS tills reuse the
                    ' printer object supplied by the caller. Apart from that object and the
                    ' RmsPrinter flag, the two branches set the same fields.
                    If _guardianConfig.ServerConfig.RMSTill = GuardianConfigConstants.TILLTYPE.TILLTYPE_NONRMS Then
                        Dim Params As New Printer.OposPrinterParameters
                        Params.PrinterObject = New POS.Devices.OPOSPOSPrinter
                        Params.AppendLinefeed = _guardianConfig.ClientConfig.AppendLineFeed
                        Params.NewLinesBeforePaperCut = _guardianConfig.ClientConfig.LineFeedsBeforePaperCut
                        Params.DeviceName = _guardianConfig.ClientConfig.OPOSPrinterDeviceName
                        Params.RmsPrinter = False

                        ' The taxfree barcode and image settings come from CommonConfig rather
                        ' than ClientConfig. The Windows branch above sets none of them.
                        Params.BarcodeType = _guardianConfig.CommonConfig.TaxFreeProviderDetails.TaxfreeBarcodeType
                        Params.ImageKeyCode1 = _guardianConfig.CommonConfig.TaxFreeProviderDetails.ImageKeyCode1
                        Params.ImageKeyCode2 = _guardianConfig.CommonConfig.TaxFreeProviderDetails.ImageKeyCode2
                        Params.BarcodeWidth = _guardianConfig.CommonConfig.TaxFreeProviderDetails.BarcodeWidth
                        Params.BarcodeHeight = _guardianConfig.CommonConfig.TaxFreeProviderDetails.BarcodeHeight
                        _oPrinter = New Printer.OposPrinter(Params)
                    Else
                        Dim Params As New Printer.OposPrinterParameters
                        ' rmsPrinterObject defaults to Nothing, so a caller on an RMS till must
                        ' pass its own printer object, or the OPOS printer is built with Nothing
                        ' as PrinterObject.
                        Params.PrinterObject = rmsPrinterObject 'TILLObject
                        Params.AppendLinefeed = _guardianConfig.ClientConfig.AppendLineFeed
                        Params.NewLinesBeforePaperCut = _guardianConfig.ClientConfig.LineFeedsBeforePaperCut
                        Params.DeviceName = _guardianConfig.ClientConfig.OPOSPrinterDeviceName
                        Params.RmsPrinter = True

                        Params.BarcodeType = _guardianConfig.CommonConfig.TaxFreeProviderDetails.TaxfreeBarcodeType
                        Params.ImageKeyCode1 = _guardianConfig.CommonConfig.TaxFreeProviderDetails.ImageKeyCode1
                        Params.ImageKeyCode2 = _guardianConfig.CommonConfig.TaxFreeProviderDetails.ImageKeyCode2
                        Params.BarcodeWidth = _guardianConfig.CommonConfig.TaxFreeProviderDetails.BarcodeWidth
                        Params.BarcodeHeight = _guardianConfig.CommonConfig.TaxFreeProviderDetails.BarcodeHeight
                        _oPrinter = New Printer.OposPrinter(Params)
                    End If
                ' Serial settings are translated from the configuration's strings and numbers into
                ' SerialDeviceParameters values. Each Select below handles one setting.
                Case Else
                    Dim Params As New Printer.DirectPrinterParameters
                    Dim serialParams As New SerialDeviceParameters
                    serialParams.ComPort = _guardianConfig.ClientConfig.PrinterPort
                    serialParams.BaudRate = _guardianConfig.ClientConfig.PrinterBaudRate
                    ' ToUpper makes the match case-insensitive, so "even" selects Even parity. Any
                    ' unrecognised text, including an empty string, selects Space parity. A
                    ' Nothing value throws here, and the method returns False.
                    Select Case _guardianConfig.ClientConfig.PrinterParity.ToUpper
                        Case "NONE"
                            serialParams.Parity = SerialDeviceParameters.SerialParity.Parity_None
                        Case "EVEN"
                            serialParams.Parity = SerialDeviceParameters.SerialParity.Parity_Even
                        Case "MARK"
                            serialParams.Parity = SerialDeviceParameters.SerialParity.Parity_Mark
                        Case "ODD"
                            serialParams.Parity = SerialDeviceParameters.SerialParity.Parity_Odd
                        Case Else
                            serialParams.Parity = SerialDeviceParameters.SerialParity.Parity_Space
                    End Select
                    ' Only 5 to 8 are recognised. Any other value, for example 9 or 0, falls back
                    ' to 5 data bits.
                    Select Case _guardianConfig.ClientConfig.PrinterDatabits
                        Case 5
                            serialParams.Databits = SerialDeviceParameters.SerialDataBits.DataBits_5
                        Case 6
                            serialParams.Databits = SerialDeviceParameters.SerialDataBits.DataBits_6
                        Case 7
                            serialParams.Databits = SerialDeviceParameters.SerialDataBits.DataBits_7
                        Case 8
                            serialParams.Databits = SerialDeviceParameters.SerialDataBits.DataBits_8
                        Case Else
                            serialParams.Databits = SerialDeviceParameters.SerialDataBits.DataBits_5
                    End Select
                    ' There is no Case Else here, so a value other than "1", "2" or "1.5" leaves
                    ' Stopbit at whatever a new SerialDeviceParameters holds.
                    Select Case _guardianConfig.ClientConfig.PrinterStopBit
                        Case "1"
                            serialParams.Stopbit = SerialDeviceParameters.SerialStopBit.StopBits_1
                        Case "2"
                            serialParams.Stopbit = SerialDeviceParameters.SerialStopBit.StopBits_2
                        Case "1.5"
                            serialParams.Stopbit = SerialDeviceParameters.SerialStopBit.StopBits_1_5
                    End Select
                    ' A flow-control value outside the three listed constants selects RTS-only
                    ' flow control rather than None.
                    Select Case _guardianConfig.ClientConfig.PrinterFlowControl
                        Case GuardianConfigConstants.CONNECTIONINFO_FLOWCONTROL.CI_FC_NONE
                            serialParams.FlowControl = SerialDeviceParameters.SerialFlowControl.FlowControl_None
                        Case GuardianConfigConstants.CONNECTIONINFO_FLOWCONTROL.CI_FC_RTS_CTS
                            serialParams.FlowControl = SerialDeviceParameters.SerialFlowControl.FlowControl_Hardware_RTS_CTS
                        Case GuardianConfigConstants.CONNECTIONINFO_FLOWCONTROL.CI_FC_XON_XOFF
                            serialParams.FlowControl = SerialDeviceParameters.SerialFlowControl.FlowControl_XON_XOFF
                        Case Else
                            serialParams.FlowControl = SerialDeviceParameters.SerialFlowControl.FlowControl_RTS
                    End Select
                    Params.SerialDeviceParameters = serialParams
                    Params.AppendLinefeed = _guardianConfig.ClientConfig.AppendLineFeed
                    Params.NewLinesBeforePaperCut = _guardianConfig.ClientConfig.LineFeedsBeforePaperCut
                    ' LogoID is set only for the direct printer, and BarcodeWidth and
                    ' BarcodeHeight are set only in the OPOS branches.
                    Params.LogoID = _guardianConfig.ClientConfig.TaxfreeLogoFileName
                    Params.BarcodeType = _guardianConfig.CommonConfig.TaxFreeProviderDetails.TaxfreeBarcodeType
                    Params.ImageKeyCode1 = _guardianConfig.CommonConfig.TaxFreeProviderDetails.ImageKeyCode1
                    Params.ImageKeyCode2 = _guardianConfig.CommonConfig.TaxFreeProviderDetails.ImageKeyCode2
                    _oPrinter = New Printer.DirectPrinter(Params, True)
            End Select

            functionReturnValue = True
        Catch ex As Exception
            ' Any exception in building the parameters or constructing the printer ends up here.
            functionReturnValue = False
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Copies the merchant, address, operator, phone, receipt, site and till fields into a new
    ''' TransactionData.TillInformation. Fields not listed here keep their defaults.
    ''' </summary>
    Public Shared Function GetInternalTillInformationObject(ByVal tillInformation As TillInformation) As Zenvito.Library.TransactionData.TillInformation
        Dim tillInfo As New Zenvito.Library.TransactionData.TillInformation

        ' A Nothing input is logged as an error, but the method still returns a new, empty
        ' TillInformation rather than Nothing, so callers get an object with unset fields.
        If tillInformation Is Nothing Then
            ApplicationLog.Log(Zenvito.Library.Common.ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, New ErrorInfo())
        Else
            tillInfo.MerchantName = tillInformation.MerchantName
            tillInfo.Address1 = tillInformation.Address1
            tillInfo.Address2 = tillInformation.Address2
            tillInfo.Address3 = tillInformation.Address3
            tillInfo.Address4 = tillInformation.Address4

            tillInfo.OperatorId = tillInformation.OperatorId
            tillInfo.PhoneNumber = tillInformation.PhoneNumber
            tillInfo.ReceiptNumber = tillInformation.ReceiptNumber
            tillInfo.SiteNumber = tillInformation.SiteNumber
            tillInfo.TillNumber = tillInformation.TillNumber

        End If

        Return tillInfo
    End Function

    ''' <summary>
    ''' Copies the taxfree amounts, receipts, VAT rate and form number into a new TaxfreeInfo. There
    ''' is no null check, so a Nothing transactionInfo throws on the first read.
    ''' </summary>
    Public Shared Function GetExternalTaxfreeInfoObject(ByVal transactionInfo As Zenvito.Library.TransactionData.TransactionInfo) As TaxfreeInfo
        Dim taxInfo As New TaxfreeInfo()
        taxInfo.AdministrationFee = transactionInfo.TaxFreeAdminFee
        taxInfo.CustomerReceipt = transactionInfo.TaxfreeCustomerReceipt
        taxInfo.MerchantReceipt = transactionInfo.TaxfreeMerchantReceipt
        taxInfo.RefundAmount = transactionInfo.TaxFreeRefundAmount
        taxInfo.SaleAmount = transactionInfo.TransactionAmount
        ' The taxfree receipt is taken through GetDecodedTaxfreeReceipt, while the customer and
        ' merchant receipts above are copied as stored.
        taxInfo.TaxfreeReceipt = transactionInfo.GetDecodedTaxfreeReceipt
        taxInfo.VatRate = transactionInfo.TaxFreeVatRate
        taxInfo.FormNumber = transactionInfo.TaxFreeFormNumber

        Return taxInfo
    End Function

    ''' <summary>
    ''' Builds the client-side TransactionInfo from a TransactionData.TransactionInfo. Fields are
    ''' copied directly, amounts are converted to integers, and each internal enum is mapped onto
    ''' the matching client enum with a fallback for unlisted values.
    ''' </summary>
    Public Shared Function GetExternalTransactionInfoObject(ByVal transactionInfo As Zenvito.Library.TransactionData.TransactionInfo) As Zenvito.Library.GuardianClient.TransactionInfo
        Dim transInfo As New Zenvito.Library.GuardianClient.TransactionInfo

        transInfo.AuthorisationCode = transactionInfo.AuthorisationCode
        transInfo.TransactionRefNo = transactionInfo.TransactionReference
        ' Cashback, transaction, gratuity and, further down, donation amounts go through
        ' TextUtils.ConvertToInt. The client object therefore holds them as integers, not in their
        ' source form.
        transInfo.CashbackAmount = TextUtils.ConvertToInt(transactionInfo.CashAmount)
        transInfo.TransactionAmount = TextUtils.ConvertToInt(transactionInfo.TransactionAmount)
        transInfo.GratuityAmount = TextUtils.ConvertToInt(transactionInfo.GratuityAmount)
        ' Only authorised, cancelled, declined and referred have their own response codes. None,
        ' unknown and any state not listed here all report TRANSINFO_RC_NONE.
        Select Case transactionInfo.CurrentTransactionState
            Case Zenvito.Library.TransactionData.TransactionInfo.TransactionState.TRANSTATE_AUTHORISED
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED
            Case Zenvito.Library.TransactionData.TransactionInfo.TransactionState.TRANSTATE_CANCELLED
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_CANCELLED
            Case Zenvito.Library.TransactionData.TransactionInfo.TransactionState.TRANSTATE_DECLINED
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_DECLINED
            Case Zenvito.Library.TransactionData.TransactionInfo.TransactionState.TRANSTATE_NONE
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_NONE
            Case Zenvito.Library.TransactionData.TransactionInfo.TransactionState.TRANSTATE_REFERRED
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_REFERRED
            Case Zenvito.Library.TransactionData.TransactionInfo.TransactionState.TRANSTATE_UNKNONWN
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_NONE
            Case Else
                transInfo.ResponseCode = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_NONE
        End Select
        ' At least 10 characters are needed so that the first 6 and last 4 digits can be taken
        ' from non-overlapping parts of the card number. For example, "1234567890123456" gives
        ' "123456" and "3456". A shorter or Nothing number gives two empty strings.
        If Not transactionInfo.CardNumber Is Nothing AndAlso transactionInfo.CardNumber.Length >= 10 Then
            transInfo.PanFirst6Digits = transactionInfo.CardNumber.Substring(0, 6)
            transInfo.PanLast4Digits = transactionInfo.CardNumber.Substring(transactionInfo.CardNumber.Length - 4, 4)
        Else
            transInfo.PanFirst6Digits = ""
            transInfo.PanLast4Digits = ""
        End If
        transInfo.SchemeName = transactionInfo.CardScheme
        transInfo.EmvAppicationLabel = transactionInfo.EmvApplicationLabel
        transInfo.EmvAppicationId = transactionInfo.EmvApplicationIdentifier
        transInfo.MerchantNo = transactionInfo.MerchantNumber
        transInfo.TerminalId = transactionInfo.TerminalId
        transInfo.CurrencyCode = transactionInfo.CurrencyCode
        ' Card-holder device, signature, PIN-and-signature and PIN each map one-to-one. Any other
        ' verification method is reported as none.
        Select Case transactionInfo.CustomerVerificationMethod
            Case Zenvito.Library.TransactionData.TransactionInfo.CustomerVerification.CARDVERIFIED_CARDHOLDER_DEVICE
                transInfo.CustomerVerification = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.TRANSINFO_CV_CARDHOLDERDEVICE
            Case Zenvito.Library.TransactionData.TransactionInfo.CustomerVerification.CARDVERIFIED_BYSIGNATURE
                transInfo.CustomerVerification = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.TRANSINFO_CV_SIGNATURE
            Case Zenvito.Library.TransactionData.TransactionInfo.CustomerVerification.CARDVERIFIED_PIN_SIGNATURE
                transInfo.CustomerVerification = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.TRANSINFO_CV_PINANDSIGNATURE
            Case Zenvito.Library.TransactionData.TransactionInfo.CustomerVerification.CARDVERIFIED_PIN
                transInfo.CustomerVerification = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.TRANSINFO_CV_PIN
            Case Else
                transInfo.CustomerVerification = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CUSTOMERVERIFICATION.TRANSINFO_CV_NONE
        End Select
        Select Case transactionInfo.DataEntry
            Case Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.DATAENTRY_CHIP
                transInfo.DataEntryMethod = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.TRANSINFO_DE_CHIP
            ' Swiped and swiped-with-PIN entries both report as swiped, so the client object does
            ' not show whether a PIN was used with a swipe.
            Case Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.DATAENTRY_SWIPED, Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.DATAENTRY_SWIPED_WITHPIN
                transInfo.DataEntryMethod = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.TRANSINFO_DE_SWIPED
            Case Zenvito.Library.TransactionData.TransactionInfo.DataEntryType.DATAENTRY_TAPPED
                transInfo.DataEntryMethod = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.TRANSINFO_DE_TAPPED
            ' Every entry type other than chip, swipe or tap, including any unlisted value, is
            ' reported as keyed.
            Case Else
                transInfo.DataEntryMethod = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_DATAENTRYMETHOD.TRANSINFO_DE_KEYED
        End Select
        Select Case transactionInfo.CardClassification
            Case Zenvito.Library.TransactionData.TransactionInfo.CardClass.CARDCLASS_FUEL
                transInfo.CardClass = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CARDCLASS.TRANSINFO_CC_FUEL
            ' Only fuel cards are classed separately. Every other card class is reported as
            ' credit/debit.
            Case Else
                transInfo.CardClass = Zenvito.Library.GuardianClient.TransactionInfo.TRANSINFO_CARDCLASS.TRANSINFO_CC_CREDITDEBIT
        End Select
        transInfo.FuelBunkerCard = transactionInfo.FuelBunkerCard
        transInfo.PrintFuelBunkerTotal = transactionInfo.FuelPrintBunkerTotal
        transInfo.CustomerMileage = transactionInfo.OdometerReading
        transInfo.CustomerRegNo = transactionInfo.RegistrationNumber
        transInfo.CustomerReceipt = transactionInfo.CustomerReceipt
        transInfo.Token = transactionInfo.Token
        transInfo.TaxfreeElligible = transactionInfo.TaxfreeElligible
        'Check if DccAccepted field has been set or not, to avoid using the cardservice.
        If transactionInfo.DccAccepted Then
            ' Each DCC value is read through GetDccFieldValue with a field selector for currency
            ' code, amount and exchange rate.
            transInfo.DccCurrencyCode = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DccFields_CurrenyCode)
            transInfo.DccAmount = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DccFields_Amount)
            transInfo.ExchangeRate = transactionInfo.GetDccFieldValue(Zenvito.Library.TransactionData.TransactionInfo.DccFields.DccFields_FX)
        Else
            ' Without an accepted DCC offer, all three DCC fields are set to empty strings rather
            ' than left unset.
            transInfo.DccCurrencyCode = ""
            transInfo.DccAmount = ""
            transInfo.ExchangeRate = ""
        End If


        ' CardNumber.Length is read here without the guard used for the PAN digits, so CardNumber
        ' must not be Nothing or this call throws.
        transInfo.PanLength = transactionInfo.CardNumber.Length
        transInfo.CvvResult = transactionInfo.Cv2CheckResult
        transInfo.AvsResuklt = transactionInfo.AvsCheckResult
        transInfo.CardHolderName = transactionInfo.CardHolderName
        ' When there is no fuel product information, the disallowed-products value is an empty
        ' string.
        If transactionInfo.FuelProductInfo IsNot Nothing Then
            transInfo.DisallowedFuelProducts = transactionInfo.FuelProductInfo.GetDisallowedProducts
        Else
            transInfo.DisallowedFuelProducts = ""
        End If

        transInfo.TrackingToken = transactionInfo.TrackingToken
        transInfo.DonationAmount = TextUtils.ConvertToInt(transactionInfo.DonationAmount)
        transInfo.TransRRN = transactionInfo.MerchantReferenceNumber

        transInfo.DccGratuityAmount = transactionInfo.DccGratuityAmount

        Return transInfo
    End Function

    ''' <summary>
    ''' Returns 0 only when config, receipts, reports and logfiles all already exist under
    ''' defaultDrive and each is writable, checked in that order. Any other outcome returns 1.
    ''' Creating a missing folder ends the check for this call, so the folders after it are only
    ''' reached on a later call. defaultDrive is joined directly onto the path, so it must end
    ''' with a separator: "C:\" gives "C:\norsato\guardian\config\".
    ''' </summary>
    Public Shared Function CheckFoldersandPermissions(ByVal defaultDrive As String) As Integer

        ' Starts at 1 so that every path not reaching the innermost success branch, including a
        ' folder that was just created, reports failure.
        Dim functionReturnValue As Integer = 1
        Dim fs As New Zenvito.Library.Common.FileSystem
        ' This one errorMessage is passed ByRef to each IsPathWritable call, and on failure it
        ' holds the detail shown to the user.
        Dim errorMessage As String = ""

        Try
            'Check whether the Config Folder exists or not
            If Not fs.DoesFolderExist(defaultDrive & "norsato\guardian\config\") Then
                ' A CreateFolder result other than 0 counts as failure. A successful creation
                ' shows no message but still leaves the result at 1.
                If fs.CreateFolder(defaultDrive & "norsato\guardian\config\") <> 0 Then
                    DisplayMessageToUser("Could not Create Folder " & defaultDrive & "norsato\guardian\config\.  User may not have the required privileges" & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & fs.ErrorInformation.ErrorMessage)
                End If
            Else
                If Not IsPathWritable(defaultDrive & "norsato\guardian\config\", errorMessage) Then
                    DisplayMessageToUser("User does not have the required privileges to folder " & defaultDrive & "norsato\guardian\config\." & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & errorMessage)
                Else
                    If Not fs.DoesFolderExist(defaultDrive & "norsato\guardian\receipts\") Then
                        If fs.CreateFolder(defaultDrive & "norsato\guardian\receipts\") <> 0 Then
                            DisplayMessageToUser("Could not Create Folder " & defaultDrive & "norsato\guardian\receipts\.  User may not have the required privileges" & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & fs.ErrorInformation.ErrorMessage)
                        End If
                    Else
                        If Not IsPathWritable(defaultDrive & "norsato\guardian\receipts\", errorMessage) Then
                            DisplayMessageToUser("User does not have the required privileges to folder " & defaultDrive & "norsato\guardian\receipts\." & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & errorMessage)
                        Else
                            If Not fs.DoesFolderExist(defaultDrive & "norsato\guardian\reports\") Then
                                If fs.CreateFolder(defaultDrive & "norsato\guardian\reports\") <> 0 Then
                                    DisplayMessageToUser("Could not Create Folder " & defaultDrive & "norsato\guardian\reports\.  User may not have the required privileges" & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & fs.ErrorInformation.ErrorMessage)
                                End If
                            Else
                                If Not IsPathWritable(defaultDrive & "norsato\guardian\reports\", errorMessage) Then
                                    DisplayMessageToUser("User does not have the required privileges to folder " & defaultDrive & "norsato\guardian\reports\." & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & errorMessage)
                                Else
                                    If Not fs.DoesFolderExist(defaultDrive & "norsato\guardian\logfiles\") Then
                                        If fs.CreateFolder(defaultDrive & "norsato\guardian\logfiles\") <> 0 Then
                                            DisplayMessageToUser("Could not Create Folder " & defaultDrive & "norsato\guardian\logfiles\.  User may not have the required privileges" & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & fs.ErrorInformation.ErrorMessage)
                                        End If
                                    Else
                                        If Not IsPathWritable(defaultDrive & "norsato\guardian\logfiles\", errorMessage) Then
                                            DisplayMessageToUser("User does not have the required privileges to folder " & defaultDrive & "norsato\guardian\logfiles\." & vbCrLf & vbCrLf & "Please contact your EPOS Supplier" & vbCrLf & vbCrLf & "Details: " & errorMessage)
                                        Else
                                            ' Reached only when all four folders already existed
                                            ' and each passed the write probe.
                                            functionReturnValue = 0
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any unexpected exception is shown to the user with its message text, and the method
            ' returns 1.
            Call DisplayMessageToUser(ex.Message)
        End Try

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Every user-facing error from this class goes through this MsgBox call, which waits until the
    ''' user dismisses the box, so these paths need an interactive session.
    ''' </summary>
    Public Shared Sub DisplayMessageToUser(ByVal message As String)
        MsgBox(message)
    End Sub

    ''' <summary>
    ''' Tests write access by creating an empty probe file in path and then removing it. It returns
    ''' True if the create succeeded, and otherwise returns False with the file system's error text
    ''' in errorMessage.
    ''' </summary>
    Public Shared Function IsPathWritable(ByVal path As String, ByRef errorMessage As String) As Boolean
        'Determine whether the Windows user has write permissions for this path or file.
        'ASSUMPTION: The fie does not exist

        Dim functionReturnValue As Boolean = False

        ' The probe name is "SP_" plus a timestamp with no extension. Because hh is the 12-hour
        ' clock, probes made at 01:05:09 and at 13:05:09 on the same day get the same name.
        Dim newFile As String = "SP_" & Now.ToString("yyyyMMddhhmmss")

        Dim fs As New Zenvito.Library.Common.FileSystem

        ' Both the create and the delete use the same ParsePath result, so they name the same
        ' file. A CreateEmptyFile result other than 0 means the create failed.
        If fs.CreateEmptyFile(Zenvito.Library.Common.FileSystem.ParsePath(path, Zenvito.Library.Common.FileSystem.OS.Windows) & newFile) <> 0 Then
            ' errorMessage is written only on failure. On success it keeps whatever value the
            ' caller passed in.
            errorMessage = fs.ErrorInformation.ErrorMessage
        Else
            'Remove the new file
            fs.DeleteFile(Zenvito.Library.Common.FileSystem.ParsePath(path, Zenvito.Library.Common.FileSystem.OS.Windows) & newFile)
            ' The result of the DeleteFile call is not checked, so the method returns True even if
            ' the probe file could not be removed.
            functionReturnValue = True
        End If

        Return functionReturnValue
    End Function

    ''' <summary>
    ''' Loads TaxfreeProducts.xml from norsato\guardian\config\ on the given drive. An empty
    ''' defaultDrive means "C:\". A value without a colon is reduced to its first letter, so "D"
    ''' or "Dfoo" both become "D:". There is no Try here, so a missing file or bad XML throws to
    ''' the caller.
    ''' </summary>
    Public Shared Function LoadTaxfreeProducts(ByVal defaultDrive As String) As Zenvito.Library.GuardianClient.TaxfreeProducts
        Dim fileName As String = ""
        Dim dir As String = ""
        ' The empty-drive default "C:\" is used as it stands, while the other branch passes dir
        ' through ParsePath.
        If defaultDrive = "" Then
            dir = "C:\"
        Else
            If Not defaultDrive.Contains(":") Then
                ' Left takes one character, so "D" and "Dfoo" both give "D:". A value that already
                ' has a colon, such as "E:\pos\", is used whole.
                dir = Left(defaultDrive, 1) & ":"
            Else
                dir = defaultDrive
            End If
            dir = Zenvito.Library.Common.FileSystem.ParsePath(dir, Zenvito.Library.Common.FileSystem.OS.Windows)

        End If

        ' The full path is built from the base drive, "norsato\guardian\", "config\" and the fixed
        ' file name, each folder part first passed through ParsePath.
        fileName = TextUtils.Concatenate(dir, Zenvito.Library.Common.FileSystem.ParsePath("norsato\guardian\", Zenvito.Library.Common.FileSystem.OS.Windows), Zenvito.Library.Common.FileSystem.ParsePath("config\", Zenvito.Library.Common.FileSystem.OS.Windows), "TaxfreeProducts.xml")
        ' The reader is opened before the Try, so a missing or locked file throws straight from
        ' the constructor, with no reader left open.
        Dim reader As StreamReader = New StreamReader(fileName)
        Dim deserialiser As XmlSerializer = New XmlSerializer(GetType(TaxfreeProducts))
        Dim products As Object = Nothing
        Try
            products = deserialiser.Deserialize(reader)
        Finally
            ' The Finally closes the file even when Deserialize throws on bad XML, and that
            ' exception still goes on to the caller.
            reader.Close()
        End Try
        ' If deserialisation produced Nothing, CType returns Nothing rather than throwing.
        Return CType(products, TaxfreeProducts)
    End Function

    ''' <summary>
    ''' The instruction is passed ByRef, so a handler can replace the caller's ClientInstruction
    ''' with another instance as well as change its fields.
    ''' </summary>
    Public Delegate Sub ProcessClientInstruction(ByRef clientInstruction As ClientInstruction)
End Class
