' Translates between the codes carried in OPI messages and the library's own enums, in both
' directions. Inbound, GetTransactionTypeId, GetPanTransactionTypeId and GetProtocolVersion read a
' request's TransType or ProxyInfo and pick an enum member. Outbound, the other functions turn
' enum members, card scheme names or scheme ids back into short code strings. All members are
' Shared and keep no state, so calls can come in any order, but GetDataEntryString needs a
' protocol version, which GetProtocolVersion derives from the request. Null inputs are logged
' through ApplicationLog and yield the Unknown member or an empty string instead of throwing.
Imports Zenvito.Library.Common
Imports Zenvito.Library.PayRouter

Public Class OracleUtils
    ''' <summary>
    ''' Unknown and Other have no wire code in either direction: GetTransactionTypeId never returns
    ''' Other, and GetTransactionTypeString returns an empty string for both.
    ''' </summary>
    Public Enum OracleTransactionType
        Unknown
        Sale
        Refund
        Void
        Reversal
        SaleWithCash
        VoidRefund
        PreAuthorisation
        ManualAuthorisation
        Topup
        AuthorisationRelease
        Checkout
        Other
    End Enum

    Public Enum OraclePanTokenTransactionType
        Unknown
        GetBulkToken
        GetBulkPan
    End Enum

    Public Enum OraclePanTokenResponseCode
        Unknown
        Approved
        PartialProcess
        SystemError
        GeneralError
    End Enum

    Public Enum OracleOfflineMode
        Unknown
        Offline
        Online
    End Enum

    Public Enum OracleResponseCode
        Unknown
        Approved
        Declined
        SystemError
        UserCancel
        GeneralError
        TransactionNotFound
        CancelledByCustomer
    End Enum

    Public Enum OracleDataEntry
        Unknown
        SwipeNoPIN
        Key
        ChipNoPin
        ChipAndPin
        Tapped
        SignatureVerification
        TappedMagStripeSignature
        TappedMagStripeNoCVM
        TappedAndPin
        TappedAndDevice
        TappedNoCVM
        SwipeAndPin 'v6 does not have separate SwipeNoCVM so SwipeAndPin used for both - TV15.1
        SwipeNoCVM
        KeyedNoCVM
        ChipPinAndSignature
        ChipFallback
        ChipNoCVM
        EWallet 'Added for customer specific requirement - V15.1
    End Enum

    ''' <summary>
    ''' V18 shares V6's underlying value, so the two are equal in every comparison and
    ''' GetDataEntryString treats V18 exactly like V6; Unknown is 0, the default value of the enum.
    ''' </summary>
    Public Enum OracleProtocolVersion
        Unknown
        V6
        V19
        V20
        V21
        ' The versions before V19 that this enum knows
        V18 = V6
    End Enum

    ''' <summary>
    ''' Returns Unknown for a null request, after logging it, and for any TransType outside the
    ''' listed codes; matching is an exact string comparison, so " 01" or "1" does not match "01".
    ''' </summary>
    Public Shared Function GetTransactionTypeId(ByVal opiRequest As TransactionRequest) As OracleTransactionType
        Dim transactionType As OracleTransactionType = OracleTransactionType.Unknown

        If (opiRequest Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0)
        Else
            Select Case opiRequest.TransType
                Case "01"
                    transactionType = OracleTransactionType.Sale

                Case "02"
                    transactionType = OracleTransactionType.SaleWithCash

                Case "03"
                    transactionType = OracleTransactionType.Refund

                Case "04"
                    transactionType = OracleTransactionType.Reversal

                Case "08"
                    transactionType = OracleTransactionType.Void

                Case "39"
                    transactionType = OracleTransactionType.VoidRefund

                Case "05"
                    transactionType = OracleTransactionType.PreAuthorisation

                ' ManualAuthorisation is recognised here, but GetTransactionTypeString has no case
                ' for it, so converting it back yields an empty string.
                Case "37"
                    transactionType = OracleTransactionType.ManualAuthorisation

                Case "06"
                    transactionType = OracleTransactionType.Topup

                Case "16"
                    transactionType = OracleTransactionType.AuthorisationRelease

                Case "07"
                    transactionType = OracleTransactionType.Checkout

                Case Else
                    transactionType = OracleTransactionType.Unknown
            End Select
        End If

        Return transactionType
    End Function

    ''' <summary>
    ''' Reverses GetTransactionTypeId for the types listed. Unknown, Other and ManualAuthorisation
    ''' fall through the Select and return the empty initial value, so a caller building a message
    ''' must handle an empty code.
    ''' </summary>
    Public Shared Function GetTransactionTypeString(ByVal transactionType As OracleTransactionType) As String
        Dim transactionIdText As String = ""

        Select Case transactionType
            Case OracleTransactionType.Refund
                transactionIdText = "03"

            Case OracleTransactionType.Reversal
                transactionIdText = "04"

            Case OracleTransactionType.Sale
                transactionIdText = "01"

            Case OracleTransactionType.SaleWithCash
                transactionIdText = "02"

            Case OracleTransactionType.Void
                transactionIdText = "08"

            Case OracleTransactionType.VoidRefund
                transactionIdText = "39"

            Case OracleTransactionType.PreAuthorisation
                transactionIdText = "05"

            Case OracleTransactionType.Topup
                transactionIdText = "06"

            Case OracleTransactionType.Checkout
                transactionIdText = "07"

            Case OracleTransactionType.AuthorisationRelease
                transactionIdText = "16"

        End Select

        Return transactionIdText
    End Function

    ''' <summary>
    ''' Only Online maps to "N"; Offline and also Unknown map to "Y", so an unset mode is reported
    ''' as offline.
    ''' </summary>
    Public Shared Function GetOfflineModeString(ByVal offlineMode As OracleOfflineMode) As String
        Dim offlineIndicatorText As String = ""

        Select Case offlineMode
            Case OracleOfflineMode.Online
                offlineIndicatorText = "N"
            Case Else
                offlineIndicatorText = "Y"
        End Select

        Return offlineIndicatorText
    End Function

    ''' <summary>
    ''' Unmatched members, including SystemError and Unknown, keep "96"; UserCancel and
    ''' CancelledByCustomer share "P3", so the returned code alone cannot tell them apart.
    ''' </summary>
    Public Shared Function GetResponseCode(ByVal responseCode As OracleResponseCode) As String
        Dim oracleResponseText As String = "96"

        Select Case responseCode
            Case OracleResponseCode.Approved
                oracleResponseText = "00"

            Case OracleResponseCode.Declined
                oracleResponseText = "05"

            Case OracleResponseCode.UserCancel
                oracleResponseText = "P3"

            Case OracleResponseCode.GeneralError
                oracleResponseText = "06"

            Case OracleResponseCode.TransactionNotFound
                oracleResponseText = "25"

            Case OracleResponseCode.CancelledByCustomer
                oracleResponseText = "P3"

            Case Else
                oracleResponseText = "96"

        End Select

        Return oracleResponseText
    End Function

    ''' <summary>
    ''' Resolves the scheme name to a CardScheme id through a new CardScheme instance, then applies
    ''' the same table as GetCardschemeStringFromCardSchemeId, so a change to one table must be
    ''' copied to the other. A null name is logged and gives an empty string, while a name resolving
    ''' to an id outside the table gives "08".
    ''' </summary>
    Public Shared Function GetCardschemeString(ByVal cardSchemeName As String) As String
        Dim oracleCardschemeText As String = ""

        If (cardSchemeName Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0)
        Else
            Select Case (New CardScheme).GetCardSchemeIdFromSchemeName(cardSchemeName)
                Case CardScheme.CardSchemeId.AMEX
                    oracleCardschemeText = "01"
                Case CardScheme.CardSchemeId.JCB
                    oracleCardschemeText = "18"
                Case CardScheme.CardSchemeId.MASTERCARD
                    oracleCardschemeText = "02"
                Case CardScheme.CardSchemeId.UNIONPAY
                    oracleCardschemeText = "24"
                Case CardScheme.CardSchemeId.MAESTRO
                    oracleCardschemeText = "19"
                Case CardScheme.CardSchemeId.DUET
                    oracleCardschemeText = "17"
                Case CardScheme.CardSchemeId.EUROCARD
                    oracleCardschemeText = "03"
                Case CardScheme.CardSchemeId.VISA_DELTA
                    oracleCardschemeText = "04"
                Case CardScheme.CardSchemeId.VISA_ELECTRON
                    oracleCardschemeText = "05"
                Case CardScheme.CardSchemeId.OTHER
                    oracleCardschemeText = "06"
                Case Else
                    oracleCardschemeText = "08"
            End Select
        End If

        Return oracleCardschemeText
    End Function

    ''' <summary>
    ''' Takes the id as a plain Integer and compares it against the CardScheme.CardSchemeId members;
    ''' OTHER gives "06", while any value not listed gives "08".
    ''' </summary>
    Public Shared Function GetCardschemeStringFromCardSchemeId(ByVal cardSchemeId As Integer) As String
        Dim oracleCardschemeText As String = ""

        'Nasty constant embedded here so no longer using database to identify card schemes - TV15.3
        'Added Union pay to fix merchant specific issue with card not supported error

        Select Case cardSchemeId
            Case CardScheme.CardSchemeId.AMEX
                oracleCardschemeText = "01"
            Case CardScheme.CardSchemeId.JCB
                oracleCardschemeText = "18"
            Case CardScheme.CardSchemeId.MASTERCARD
                oracleCardschemeText = "02"
            Case CardScheme.CardSchemeId.UNIONPAY
                oracleCardschemeText = "24"
            Case CardScheme.CardSchemeId.MAESTRO
                oracleCardschemeText = "19"
            Case CardScheme.CardSchemeId.DUET
                oracleCardschemeText = "17"
            Case CardScheme.CardSchemeId.EUROCARD
                oracleCardschemeText = "03"
            Case CardScheme.CardSchemeId.VISA_DELTA
                oracleCardschemeText = "04"
            Case CardScheme.CardSchemeId.VISA_ELECTRON
                oracleCardschemeText = "05"
            Case CardScheme.CardSchemeId.OTHER
                oracleCardschemeText = "06"
            Case Else
                oracleCardschemeText = "08"
        End Select

        Return oracleCardschemeText
    End Function

    ''' <summary>
    ''' Picks one of two code tables by protocol version, and any entry type a table lacks keeps the
    ''' initial "09". Example: ChipAndPin gives "05" under V6 but "23" under V19 or V20, and
    ''' SwipeAndPin gives "09" under V6 because the V6 table has no case for it.
    ''' </summary>
    Public Shared Function GetDataEntryString(ByVal dataEntryType As OracleDataEntry, ByVal protocolVersion As OracleProtocolVersion) As String
        Dim dataEntryText As String = "09"

        ' V18 equals V6 and so also takes this branch, while Unknown, V19, V20 and V21 all use the
        ' later table; the early return keeps the V6 result from being overwritten by that table.
        If (protocolVersion = OracleProtocolVersion.V6) Then

            Select Case dataEntryType
                Case OracleDataEntry.ChipAndPin
                    dataEntryText = "05"
                Case OracleDataEntry.ChipNoPin
                    dataEntryText = "04"
                Case OracleDataEntry.Key
                    dataEntryText = "02"
                Case OracleDataEntry.SwipeNoPIN
                    dataEntryText = "01"
                Case OracleDataEntry.Tapped
                    dataEntryText = "08"
                Case Else
                    'Do nothing
            End Select


            Return dataEntryText
        End If

        ' SignatureVerification, ChipFallback, ChipNoCVM, EWallet and Unknown have no case here
        ' and stay "09".
        Select Case dataEntryType
            Case OracleDataEntry.ChipNoPin
                dataEntryText = "22"

            Case OracleDataEntry.ChipAndPin
                dataEntryText = "23"

            Case OracleDataEntry.ChipPinAndSignature
                dataEntryText = "24"

            Case OracleDataEntry.Key
                dataEntryText = "20"

            Case OracleDataEntry.KeyedNoCVM
                dataEntryText = "21"

            Case OracleDataEntry.SwipeNoPIN
                dataEntryText = "17"

            Case OracleDataEntry.SwipeAndPin
                dataEntryText = "18"

            Case OracleDataEntry.SwipeNoCVM
                dataEntryText = "19"

            Case OracleDataEntry.Tapped
                dataEntryText = "13"

            Case OracleDataEntry.TappedMagStripeSignature
                dataEntryText = "11"

            Case OracleDataEntry.TappedMagStripeNoCVM
                dataEntryText = "12"

            Case OracleDataEntry.TappedAndPin
                dataEntryText = "14"

            Case OracleDataEntry.TappedAndDevice
                dataEntryText = "15"

            Case OracleDataEntry.TappedNoCVM
                dataEntryText = "16"

        End Select

        Return dataEntryText
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetTransactionTypeId for token requests: a null request is
    ''' logged and gives Unknown, and only "25" and "26" are recognised.
    ''' </summary>
    Public Shared Function GetPanTransactionTypeId(ByVal request As TokenRequest) As OraclePanTokenTransactionType
        Dim transactionType As OraclePanTokenTransactionType = OraclePanTokenTransactionType.Unknown

        If (request Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0)
        Else
            Select Case request.TransType
                Case "25"
                    transactionType = OraclePanTokenTransactionType.GetBulkToken

                Case "26"
                    transactionType = OraclePanTokenTransactionType.GetBulkPan

                Case Else
                    transactionType = OraclePanTokenTransactionType.Unknown
            End Select
        End If

        Return transactionType
    End Function

    ''' <summary>
    ''' SystemError and Unknown have no case and fall to "96", the same fallback GetResponseCode
    ''' uses.
    ''' </summary>
    Public Shared Function GetOraclePanTokenResponseCode(ByVal responseCode As OraclePanTokenResponseCode) As String
        Dim oracleResponseText As String = "96"

        Select Case responseCode
            Case OraclePanTokenResponseCode.Approved
                oracleResponseText = "00"

            Case OraclePanTokenResponseCode.PartialProcess
                oracleResponseText = "10"

            Case OraclePanTokenResponseCode.GeneralError
                oracleResponseText = "06"

            Case Else
                oracleResponseText = "96"
        End Select

        Return oracleResponseText
    End Function

    ''' <summary>
    ''' Returns Unknown for a null request or an unlisted prefix, and an Unknown result then selects
    ''' the non-V6 table in GetDataEntryString.
    ''' </summary>
    Public Shared Function GetProtocolVersion(ByVal opiRequest As TransactionRequest) As OracleProtocolVersion
        Dim protocolVersion As OracleProtocolVersion = OracleProtocolVersion.Unknown
        Dim versionString As String = ""
        Dim startPos As Integer

        If (opiRequest Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0)
        Else
            ' startPos is never assigned, so it is passed with its default of 0; the text
            ' returned, up to the character given by 46, is the prefix compared below.
            versionString = TextUtils.ExtractUpToSpecifiedCharacter(opiRequest.ProxyInfo, startPos, 46)

            Select Case versionString
                Case "OPIV6"
                    protocolVersion = OracleProtocolVersion.V6

                Case "OPIV19"
                    protocolVersion = OracleProtocolVersion.V19

                ' Three SPI prefixes collapse to V20, so this method never returns V21 and callers
                ' cannot tell the three apart from the result.
                Case "SPIV20", "SPIV21", "SPIV22"
                    protocolVersion = OracleProtocolVersion.V20
            End Select
        End If

        Return protocolVersion
    End Function
End Class
