Imports System.Globalization
Imports System.Resources
Imports System.Threading
Imports Zenvito.Library.Common

''' <summary>
''' The texts the parts show and print, in the merchant's language. The English texts are in
''' LocalisedStrings.resx; another language is a LocalisedStrings.[language code].resx beside it
''' (for example LocalisedStrings.fr-FR.resx). A text that the language lacks, and a language
''' that is unknown, fall back to English.
''' </summary>
Public Module LocalisationLibrary

    Private Const DefaultLanguageCode As String = "en-IE"

    Private ReadOnly _strings As New ResourceManager("Zenvito.Library.Localisation.LocalisedStrings", GetType(LocalisationLibrary).Assembly)
    Private _culture As CultureInfo = New CultureInfo(DefaultLanguageCode)
    ' The thread's own cultures, kept by IntialiseLibrary until ResetCulture puts them back
    Private _threadCulture As CultureInfo = Nothing
    Private _threadUICulture As CultureInfo = Nothing

    ''' <summary>
    ''' Chooses the language of the texts and the culture of dates and amounts, e.g. "en-IE", and
    ''' sets it on the calling thread.
    ''' </summary>
    Public Sub IntialiseLibrary(languageCode As String)
        Dim culture As CultureInfo = Nothing

        Try
            If Not String.IsNullOrEmpty(languageCode) Then
                culture = New CultureInfo(languageCode)
                If (culture.CultureTypes And CultureTypes.UserCustomCulture) <> 0 Then
                    culture = Nothing
                End If
            End If
        Catch ex As Exception
            culture = Nothing
        End Try

        If culture Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogWarning, TextUtils.Concatenate("Unknown language code [", languageCode, "], English used"))
            culture = New CultureInfo(DefaultLanguageCode)
        End If
        _culture = culture

        If _threadCulture Is Nothing Then
            _threadCulture = Thread.CurrentThread.CurrentCulture
            _threadUICulture = Thread.CurrentThread.CurrentUICulture
        End If
        Thread.CurrentThread.CurrentCulture = _culture
        Thread.CurrentThread.CurrentUICulture = _culture
    End Sub

    ''' <summary>
    ''' Gives the thread back the cultures it had before IntialiseLibrary. The texts stay in the
    ''' merchant's language.
    ''' </summary>
    Public Sub ResetCulture()
        If _threadCulture IsNot Nothing Then
            Thread.CurrentThread.CurrentCulture = _threadCulture
            Thread.CurrentThread.CurrentUICulture = _threadUICulture
            _threadCulture = Nothing
            _threadUICulture = Nothing
        End If
    End Sub

    Public Function GetCultureInfo() As CultureInfo
        Return _culture
    End Function

    Public Function GetDecimalSeparator() As String
        Return _culture.NumberFormat.NumberDecimalSeparator
    End Function

    ''' <summary>
    ''' The text of a message in the chosen language; an empty string for a number that is no
    ''' message.
    ''' </summary>
    Public Function GetLocalisedString(message As MessageStrings) As String
        Dim name As String = [Enum].GetName(GetType(MessageStrings), message)
        Dim text As String = Nothing

        If name IsNot Nothing Then
            text = _strings.GetString(name, _culture)
        End If

        Return If(text, "")
    End Function

    ''' <summary>
    ''' Every message shown or printed; the name is the key of its text in LocalisedStrings.resx.
    ''' </summary>
    Public Enum MessageStrings
        ' PrClient card checks; 029 passes 97, 99 and 112-119 by number
        errORITHMS_MISMATCH = 97
        errBACKGROUND_PROCESSING_FAILURE = 99
        msgidPinCancelled = 112
        msgidExpiryDateInvalid = 113
        msgidCardNotRecognised = 114
        msgidIssueNumberInvalid = 115
        msgidCardNotAccepted = 116
        msgidCashNotAllowed = 117
        msgidGoodsAndServicesOnly = 118
        msgidStartDateInvalid = 119
        msgidKeyedEntryNotAllowed
        msgidNoCardRange
        msgidNoMailOrderCode
        ' PrClient transaction errors (029)
        EMV_NO_SUPPORTED_CARDS
        Err_InvalidProductCode
        MSG_CARDNOTIC
        MSG_CARDNOTKEY
        MSG_CARDNOTSWIPED
        MSG_CONTACTLESSCARDNOTSWIPED
        MSG_EJCOMMNOPRECOMM
        MSG_NODELIMITSCONFIGURED
        MSG_NODELIMITSCONFIGUREDFORCURR
        MSG_SCHEMEDOESNOTSUPPORT
        MSSC_FA_ERROR
        MSSC_TRANSACTION_COMPLETE
        mREFUND_FAILED
        errADDITIONALINFOMANDATORY
        errADDRESSDIGITSMANDATORY
        errCLIENTREFERENCEMANDATORY
        errCV2MANDATORY
        errEXPIRYMANDATORY
        errISSUENUMBERMANDATORY
        errMILEAGEMANDATORY
        errPOSTCODEMANDATORY
        errREGNUMBERMANDATORY
        errSTARTDATEMANDATORY
        errUNENCRYPTEDIDMANDATORY
        errWORKORDERMANDATORY
        ' Text receipt lines (020)
        PRNMSG_ADDITIONALINFO
        PRNMSG_AID
        PRNMSG_APPEXPDATE
        PRNMSG_APPSTARTDATE
        PRNMSG_AUTHSRC
        PRNMSG_AVAILABLESPEND
        PRNMSG_CREDIT
        PRNMSG_CUSTCOPY
        PRNMSG_CUSTNOTPRES
        PRNMSG_CUSTPRESENT
        PRNMSG_CUSTSIGN
        PRNMSG_DEBIT
        PRNMSG_DEBITCREDIT
        PRNMSG_DRIVERCODE
        PRNMSG_DUPLICATE
        PRNMSG_FUELCLIENTREF
        PRNMSG_ISSUENO
        PRNMSG_KEEPCOPY
        PRNMSG_MERCHCOPY
        PRNMSG_MERCHNO
        PRNMSG_MERCHSIGN
        PRNMSG_MILEAGE
        PRNMSG_PANSEQNO
        PRNMSG_RECPTNO
        PRNMSG_REFTEXT
        PRNMSG_REG
        PRNMSG_REGISTER
        PRNMSG_STARTDATE
        PRNMSG_SUPPID
        PRNMSG_TERMINAL
        PRNMSG_TRANSCONFIRMED
        PRNMSG_TRANSCRYPTOGRAM
        PRNMSG_TRANSCRYPTOGRAMDECL
        PRNMSG_UNENCRYPTEDID
        PRNMSG_VEHICLECODE
        PRNMSG_WORKORDER
        ' HTML receipt lines (020)
        PRTAID
        PRTARQC
        PRTCPSEQN
        PRTIN
        PRTSD
        PRTTC
        ' Messages and captions the server sends to the till (027)
        AuthoriseCaption
        CardMustBeSwiped
        CheckSignature
        ConfirmAuthorised
        ConfirmCancelled
        ConfirmDeclined
        ConnectingToServer
        ConnectionClosed
        CustomerPresent
        DeclineCaption
        Disconnecting
        DonationEnquiry
        EnterPassportNumber
        EnterPhoneNumber
        ErrorCannotPrint
        ErrorCardNotAccepted
        ErrorCardReaderUnavailble
        ErrorCardSwipeDisabled
        ErrorCardTimeout
        ErrorConnectToServer
        ErrorCustomerAbort
        ErrorDuplicateTransaction
        ErrorEcommTransaction
        ErrorGetTaxfreeFormNumber
        ErrorInvalidFuelProducts
        ErrorInvalidTaxfreeProducts
        ErrorKeyCardOnTill
        ErrorMSPTransaction
        ErrorMaxCashBack
        ErrorNoFuelProducts
        ErrorPosAborted
        ErrorSystemError
        ErrorTaxfreeAlreadyVoided
        ErrorTaxfreeFormNotFound
        ErrorTaxfreeMinimumAmount
        ErrorTaxfreeNotElligible
        ErrorTaxfreeProcessingFailed
        ErrorTaxfreePurchaseTotal
        ErrorTaxfreeTokenInvalid
        ErrorTaxfreeTransactionReference
        ErrorTaxfreeVoidForm
        ErrorTransactionProcessing
        ErrorUnknown
        ErrorVoidTransaction
        FallForwardInsert
        FallForwardTap
        InsertCard
        InsertOrSwipe
        InsertOrTap
        InterruptAccept
        InterruptDecline
        KeyCard
        ManualAvailable
        Ok
        OverTender
        PosOffline
        PrintDuplicateReceipt
        Printing
        PrintingReport
        Processing
        ReTap
        ReaderUnavailable
        RefundSignature
        RemoveCard
        SelectTaxfreeOperation
        SwipeGBISOCard
        SwipeInsertOrTap
        TransactionReferenceNumber
        VoidTransaction
        XReport
        ZReport
        c_Ok
        ' Prompts of a fully integrated transaction (027)
        msgAccept
        msgAcceptReject
        msgCallAuthorisationCentre
        msgCustomerSignature
        msgDCCNotAvailable
        msgEnterAdditionalInfo
        msgEnterAddressDigits
        msgEnterCardDigits
        msgEnterCardNumber
        msgEnterCashback
        msgEnterCashbackEnqueue
        msgEnterCashbackZenvito
        msgEnterDriverCode
        msgEnterExpiryDate
        msgEnterInternalRefMessage
        msgEnterIssueNumber
        msgEnterOdometerReading
        msgEnterPostalCode
        msgEnterProductRestriction
        msgEnterReference1
        msgEnterReference2
        msgEnterReference3
        msgEnterReference4
        msgEnterStartDate
        msgEnterSupplementaryId
        msgEnterUnEncryptedId
        msgEnterVehicleCode
        msgEnterWorkOrder
        msgMerchantNumber
        msgNo
        msgOptRegNo
        msgPrintNoYes
        msgPrintYesNo
        msgProcessAsKeyedData
        msgReject
        msgUseAuthCode
        msgYes
        ' Messages of a non-GUI transaction (027)
        MSG_CANCELLED_BY_MERCHANT
        MSG_CARD_READ_ERROR
        MSG_CONNECTION_FAILED
        MSG_ENTER_CARD_DETAILS
        MSG_NONCHIP_CARD_READ_DSABLED
        MSG_PRESENT_CARD
        MSG_PROCESSING
        MSG_RECEIPT_NOTFOUND
        MSG_REMOVE_CARD
        MSG_SYSTEM_ERROR
        MSG_TRANSACTION_NOT_AUTHORISED
        ' Client screens (004, 030)
        WaitingForCommand
        PrintCancelButton
        PrintKeyCardButton
        PrintOkButton
        PrintReEnterButton
        lblPayAmountErrorID
        lblSplitPayRemainTenders
        lblSplitPaySingleTenderValueID
    End Enum

End Module
