' Runs a top-up card enquiry against PayRouter over an existing PRClientSession and keeps the
' reply for callers to read. TopupEnquiry checks the session state and has BuildPayLoad turn the
' card number, track data, entry type and provider into a CSV payload. It prefixes a TPRHeaderPkt
' header, sends both through SendAndReceive and dispatches on the reply's packet type. A top-up
' reply goes to BreakOutPayLoad, which stores the response fields and passes the permitted values,
' option ids and option texts to PopulateOptionsStructure to build the option array. Session must
' be assigned before the enquiry, and the read-only properties and query methods reflect the last
' reply that parsed successfully.
Option Strict Off
Option Explicit On

Imports System.Exception
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.TransactionData

Public Class PRClientTopUpEnquiry
    ''' <summary>
    ''' Every private helper returns these codes, so "If lResult Then" treats any nonzero result as
    ''' failure and 0 as success.
    ''' </summary>
    Private Const PR_SUCCESS As Integer = 0
    Private Const PR_FAILURE As Integer = 1

#Region "Enums"
    Enum PRTOPUPENQUIRY_DATAFIELDS
        PRTOPUPENQUIRY_DF_EXIPRYDATE = 0 'Must start with 0
    End Enum

    ''' <summary>
    ''' The ordinal values here do not match the DataFields bit positions: bit 0 yields OPTIONAL (2)
    ''' and bit 1 yields REQUIRED (1).
    ''' </summary>
    Enum PRTOPUPENQUIRY_REQUIREMENTTYPE
        PRTOPUPENQUIRY_RT_NOTREQUIRED = 0   'Must start with 0
        PRTOPUPENQUIRY_RT_REQUIRED          'Monotonically increasing from 0
        PRTOPUPENQUIRY_RT_OPTIONAL          'Monotonically increasing from 0
    End Enum

    ''' <summary>
    ''' BuildPayLoad turns each member into a one-letter provider code, and any value outside the
    ''' first two is sent as the e-topup code.
    ''' </summary>
    Enum PRTOPUPENQUIRY_TOPUPPROVIDER
        PRTOPUPENQUIRY_TP_PAYPOINT = 0  'Must start with 0
        PRTOPUPENQUIRY_TP_PAYZONE       'Monotonically increasing from 0
        PRTOPUPENQUIRY_TP_ETOPUP        'Monotonically increasing from 0
    End Enum

    Enum PRTOPUP_DATAENTRY
        PRTOPUP_DE_KEYED = 0    'Must start with 0
        PRTOPUP_DE_SWIPED       'Monotonically increasing from 0
    End Enum

    ''' <summary>
    ''' IsTransactionTypeAllowed maps SALE to bit 0 and REFUND to bit 5 of the AllowedTransactions
    ''' response field.
    ''' </summary>
    Enum PRTOPUP_ALLOWEDTRANSACTIONS
        PRTOPUP_AT_SALE = 0     'Must start with 0
        PRTOPUP_AT_REFUND       'Monotonically increasing from 0
    End Enum
#End Region

#Region "Structures"
    ''' <summary>
    ''' One selectable top-up option built from the response, holding an id, a display text and a
    ''' value.
    ''' </summary>
    Private Structure PRTOPUP_OPTIONS
        Dim lOptionId As Integer
        Dim strOptionText As String
        Dim lOptionValue As Integer
    End Structure
#End Region

#Region "Private Constant Variables"
    ''' <summary>
    ''' Number of CSV fields passed to CSVRecord.BuildPacket, matching the four REQPKT_FLDID
    ''' positions below.
    ''' </summary>
    Private Const REQPKT_FLDCNT As Short = 4

    Private Const REQPKT_FLDID_DATAENTRY As Short = 0
    Private Const REQPKT_FLDID_CARDNO As Short = 1
    Private Const REQPKT_FLDID_TRACKDATA As Short = 2
    Private Const REQPKT_FLDID_PROVIDER As Short = 3

    ''' <summary>
    ''' Minimum field count a response payload must carry; BreakOutPayLoad rejects fewer and ignores
    ''' any extra fields.
    ''' </summary>
    Private Const RSPPKT_FLDCNT As Short = 13

    Private Const RSPPKT_FLDID_ALLOWEDTRANS As Short = 0
    Private Const RSPPKT_FLDID_DATAFIELDS As Short = 1
    Private Const RSPPKT_FLDID_CARDNO As Short = 2
    Private Const RSPPKT_FLDID_TRACKDATA As Short = 3
    Private Const RSPPKT_FLDID_EXPDATE As Short = 4
    Private Const RSPPKT_FLDID_PHONECOMPANY As Short = 5
    Private Const RSPPKT_FLDID_CARDSCHEME As Short = 6
    Private Const RSPPKT_FLDID_BALANCEINFO1 As Short = 7
    Private Const RSPPKT_FLDID_BALANCEINFO2 As Short = 8
    Private Const RSPPKT_FLDID_PERMITTEDVALUES As Short = 9
    Private Const RSPPKT_FLDID_CURRENCY As Short = 10
    Private Const RSPPKT_FLDID_OPTIONID As Short = 11
    Private Const RSPPKT_FLDID_OPTIONTEXT As Short = 12

    ''' <summary>
    ''' One-letter provider codes written into the PROVIDER request field.
    ''' </summary>
    Private Const PROVIDER_PAYPOINT As String = "P"
    Private Const PROVIDER_PAYZONE As String = "Z"
    Private Const PROVIDER_ETOPUP As String = "E"
#End Region

#Region "Private Variables"
    ''' <summary>
    ''' Bit masks copied from the reply and decoded by IsTransactionTypeAllowed and
    ''' DataFieldRequirement.
    ''' </summary>
    Private m_lAllowedTransactions As Integer
    Private m_lDataFields As Integer
    Private m_strCardNumber As String = ""
    Private m_strExpiryDate As String = ""
    Private m_strPhoneCompany As String = ""
    Private m_strSchemeName As String = ""
    Private m_strBalanceInfo1 As String = ""
    Private m_strBalanceInfo2 As String = ""
    Private m_strCurrencies As String = ""
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Reallocated on each successful PopulateOptionsStructure run and holds Nothing until then;
    ''' m_lOptionCount tracks its length.
    ''' </summary>
    Private m_stOptions() As PRTOPUP_OPTIONS
    Private m_lOptionCount As Integer
    Private m_strTrackData As String = ""

    ''' <summary>
    ''' Supplies the connection, login state, client and merchant ids and error filtering; it must
    ''' be set through Session before TopupEnquiry is called.
    ''' </summary>
    Private _session As PRClientSession
#End Region

#Region "Public Variables"

#End Region

    ''' <summary>
    ''' Returns PR_SUCCESS (0) only when a top-up enquiry reply is received and fully parsed; any
    ''' other outcome returns PR_FAILURE with the reason in strErrorMessage and lErrorCode. Neither
    ''' result fields nor error fields are cleared on entry, so values from an earlier call remain
    ''' until overwritten.
    ''' </summary>
    Public Function TopupEnquiry(ByVal strCardNumber As String, ByVal strTrackData As String, ByVal lDataEntryType As PRTOPUP_DATAENTRY, ByVal lProvider As PRTOPUPENQUIRY_TOPUPPROVIDER) As Integer

        Dim lReturn As Integer
        Dim lResult As Integer
        Dim stHeader As TPRHeaderPkt
        Dim strRequestHdr As String = ""
        Dim strRequestPayload As String = ""
        Dim strResponseData As String = ""
        Dim strResponseBody As String = ""

        Try

            ' Only the top-up reply case can change this, so every Exit Do, error packet or
            ' terminate packet leaves the call failed.
            lReturn = PR_FAILURE

            stHeader = New TPRHeaderPkt(_session)

            ' Single-pass loop used as a block that Exit Do can leave early; "Loop While False"
            ' stops it from repeating.
            Do
                'Make sure we have an active connection to PayRouter, and that we are logged in
                If _session Is Nothing Then
                    m_strErrorMessage = "Communications object not created. Must start client"
                    m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
                    Exit Do
                End If

                If Not _session.IsClientLoggedIn Then
                    m_strErrorMessage = "Client not currently logged into PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                    Exit Do
                End If

                If _session.IsConnectionIntact("") Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                    Exit Do
                End If

                'Check if we are in offline mode
                If _session.InOfflineMode Then
                    m_strErrorMessage = "Offline mode not supported for this request type"
                    m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
                    Exit Do
                End If

                'Build the request payload
                lResult = BuildPayLoad(strCardNumber, strTrackData, lDataEntryType, lProvider, strRequestPayload)
                ' BuildPayLoad has already recorded its own error message and code, so nothing is
                ' copied here.
                If lResult Then Exit Do

                'Build the request header
                stHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPENQUIRY
                ' The header carries the payload's character length so the receiver can find the
                ' end of the CSV body.
                stHeader.lPayLoadLength = Len(strRequestPayload)
                stHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                stHeader.lAttempt = 1
                stHeader.lPktErrorCode = 0
                stHeader.strClientId = _session.GetCurrentClientID
                stHeader.strMerchantId = _session.GetCurrentMerchantID
                lResult = stHeader.BuildPacket(strRequestHdr, False)
                If lResult Then
                    m_strErrorMessage = stHeader.strErrorMessage
                    m_lErrorCode = stHeader.lErrorCode
                    Exit Do
                End If

                'Send the request packet to PayRouter

                lResult = _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPENQUIRY, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TOPUPENQUIRY,
                                                  strRequestHdr & strRequestPayload, strResponseData, strResponseBody, False, Nothing)
                ' Transport failures come back in the session's error fields, which are copied so
                ' callers only need this object's properties.
                If lResult Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode
                    Exit Do
                End If


                'If we get here, we should have a response. Process it
                lResult = stHeader.BreakOutPacket(strResponseData)
                ' The header is parsed from strResponseData, while the payload body arrives
                ' separately in strResponseBody.
                If lResult Then
                    m_strErrorMessage = stHeader.strErrorMessage
                    m_lErrorCode = stHeader.lErrorCode
                    Exit Do
                End If

                'Check the packet type
                Select Case stHeader.lPacketType
                    ' A nonzero result from BreakoutErrorMessage means the error body could not be
                    ' parsed, so the session's error is used; otherwise the message comes from the
                    ' body and the code from the packet header. The same variables are passed as
                    ' input and output so the filter can rewrite them in place.
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                        'Got an error back from PayRouter.
                        If _session.BreakoutErrorMessage(strResponseBody, m_strErrorMessage) Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                        Else
                            m_lErrorCode = stHeader.lPktErrorCode
                        End If
                        'Filter the error
                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                    ' A terminate command ends the enquiry as a failure with a fixed message.
                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                        'Got a command to terminate
                        m_strErrorMessage = "Connection to PayRouter closed"
                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPENQUIRY
                        ' BreakOutPayLoad returns 0 on success; a parse failure leaves its own
                        ' error already stored.
                        lReturn = IIf(BreakOutPayLoad(strResponseBody) = 0, PR_SUCCESS, PR_FAILURE)

                    ' Any other packet type is treated as a protocol error.
                    Case Else
                        'Got something that we do not expect
                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                End Select
            Loop While False

            ' Every failed pass is logged once here; exceptions go to the Catch below and are not
            ' logged.
            If lReturn = PR_FAILURE Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)

        Catch ex As System.Exception
            ' Any exception becomes a trapped-error code, with the method name and exception text
            ' prefixed to the message.
            m_strErrorMessage = "PRClientTopupEnquiry.TopupEnquiry() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = PR_FAILURE

        End Try

        Return lReturn

    End Function


    ''' <summary>
    ''' Fills the four request fields in REQPKT_FLDID order and has CSVRecord join them into
    ''' strPacket. For a keyed PayZone enquiry the fields are "K", the card number, the track data
    ''' and "Z".
    ''' </summary>
    Private Function BuildPayLoad(ByVal strCardNumber As String, ByVal strTrackData As String, ByVal lDataEntryType As PRTOPUP_DATAENTRY,
                                  ByVal lProvider As PRTOPUPENQUIRY_TOPUPPROVIDER, ByRef strPacket As String) As Integer

        Dim lReturn As Integer
        Dim objCSV As CSVRecord
        ' The declaration gives indices 0 to 4, but only the first REQPKT_FLDCNT positions are
        ' filled and passed on.
        Dim strPayLoadFields(REQPKT_FLDCNT) As String

        Try
            lReturn = PR_FAILURE
            objCSV = New CSVRecord()

            ' Cleared first so a failure never leaves a previous caller's value in the ByRef
            ' output.
            strPacket = ""

            'Add the payload fields into the array for the fields in the payload packet
            Select Case lDataEntryType
                ' Only SWIPED sends "S"; KEYED and any other value send "K".
                Case PRTOPUP_DATAENTRY.PRTOPUP_DE_SWIPED
                    strPayLoadFields(REQPKT_FLDID_DATAENTRY) = "S"
                Case Else
                    strPayLoadFields(REQPKT_FLDID_DATAENTRY) = "K"
            End Select
            strPayLoadFields(REQPKT_FLDID_CARDNO) = strCardNumber
            strPayLoadFields(REQPKT_FLDID_TRACKDATA) = strTrackData
            Select Case lProvider
                Case PRTOPUPENQUIRY_TOPUPPROVIDER.PRTOPUPENQUIRY_TP_PAYPOINT
                    strPayLoadFields(REQPKT_FLDID_PROVIDER) = PROVIDER_PAYPOINT
                Case PRTOPUPENQUIRY_TOPUPPROVIDER.PRTOPUPENQUIRY_TP_PAYZONE
                    strPayLoadFields(REQPKT_FLDID_PROVIDER) = PROVIDER_PAYZONE
                Case Else
                    strPayLoadFields(REQPKT_FLDID_PROVIDER) = PROVIDER_ETOPUP
            End Select

            'Break the payload fields into a CSV record
            If objCSV.BuildPacket(strPayLoadFields, REQPKT_FLDCNT, strPacket) Then
                ' A nonzero return from CSVRecord.BuildPacket means the join failed, and Exit Try
                ' skips the success assignment.
                m_strErrorMessage = "Error building topup enquiry payload packet"
                m_lErrorCode = ERRNO_PRTOPUPENQUIRY_BUILDPAYLOAD
                Exit Try
            End If

            lReturn = PR_SUCCESS

        Catch ex As System.Exception
            m_strErrorMessage = "PRClientTopupEnquiry.BuildPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = PR_FAILURE

        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Splits the response CSV into fields, copies fields 0 to 10 into the result variables and
    ''' builds the option array from fields 9, 11 and 12. It returns PopulateOptionsStructure's
    ''' result, so a bad option list fails the whole reply even after the plain fields have been
    ''' stored.
    ''' </summary>
    Private Function BreakOutPayLoad(ByVal strPacket As String) As Integer

        Dim lReturn As Integer
        ' Starts with one element; CSVRecord.BreakOutFields receives it ByRef and fills it with
        ' the parsed fields.
        Dim strPayLoadFields(0) As String
        Dim strValues As String
        Dim strOptionIds As String
        Dim strOptionTexts As String
        Dim objCSV As CSVRecord
        Dim lFieldCount As Short

        Try
            lReturn = PR_FAILURE

            'Break the CSV packet we received down into fields
            objCSV = New CSVRecord()
            If objCSV.BreakOutFields(strPayLoadFields, lFieldCount, strPacket) Then
                m_strErrorMessage = "Error breaking out topup enquiry response payload packet"
                m_lErrorCode = ERRNO_PRTOPUPENQUIRY_BREAKPAYLOAD
                Exit Try
            End If

            'Have we received the right number of fields
            If lFieldCount < RSPPKT_FLDCNT Then
                ' Anything under RSPPKT_FLDCNT would make the fixed-index reads below go out of
                ' range, so such a reply is rejected first.
                m_strErrorMessage = "Invalid number of fields in topup enquiry response payload packet"
                m_lErrorCode = ERRNO_PRTOPUPENQUIRY_INVALIDNOFIELDS
                Exit Try
            End If

            'Read in these values from the array
            m_lAllowedTransactions = ConvertToInt(strPayLoadFields(RSPPKT_FLDID_ALLOWEDTRANS))
            ' Both bitmask fields go through ConvertToInt before IsTransactionTypeAllowed and
            ' DataFieldRequirement test their bits.
            m_lDataFields = ConvertToInt(strPayLoadFields(RSPPKT_FLDID_DATAFIELDS))

            ' Card number and track data are taken from the reply, so these properties show what
            ' PayRouter returned, not what was sent.
            m_strCardNumber = strPayLoadFields(RSPPKT_FLDID_CARDNO)
            m_strTrackData = strPayLoadFields(RSPPKT_FLDID_TRACKDATA)
            m_strExpiryDate = strPayLoadFields(RSPPKT_FLDID_EXPDATE)
            m_strPhoneCompany = strPayLoadFields(RSPPKT_FLDID_PHONECOMPANY)
            m_strSchemeName = strPayLoadFields(RSPPKT_FLDID_CARDSCHEME)
            m_strBalanceInfo1 = strPayLoadFields(RSPPKT_FLDID_BALANCEINFO1)
            m_strBalanceInfo2 = strPayLoadFields(RSPPKT_FLDID_BALANCEINFO2)

            ' Permitted values, option ids and option texts are only staged here;
            ' PopulateOptionsStructure validates and combines them.
            strValues = strPayLoadFields(RSPPKT_FLDID_PERMITTEDVALUES)
            m_strCurrencies = strPayLoadFields(RSPPKT_FLDID_CURRENCY)
            strOptionIds = strPayLoadFields(RSPPKT_FLDID_OPTIONID)
            strOptionTexts = strPayLoadFields(RSPPKT_FLDID_OPTIONTEXT)

            ' Currencies are stored as received, with no splitting.
            lReturn = PopulateOptionsStructure(strValues, strOptionIds, strOptionTexts)

        Catch ex As System.Exception
            m_strErrorMessage = "PRClientTopupEnquiry.BreakOutPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = PR_FAILURE

        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Tests one bit of the AllowedTransactions mask. For a mask of 33 (&amp;H21) both SALE and
    ''' REFUND are allowed; for 1 only SALE is.
    ''' </summary>
    Public Function IsTransactionTypeAllowed(ByVal lTransactionType As PRTOPUP_ALLOWEDTRANSACTIONS) As Boolean

        Try
            'Send back the relevent bit of information
            Select Case lTransactionType
                Case PRTOPUP_ALLOWEDTRANSACTIONS.PRTOPUP_AT_SALE
                    'This maps to bit 0 in the AllowedTransactions field sent back
                    Return (m_lAllowedTransactions And &H1) <> 0

                ' Bit 5 is the mask &H20, which is 32.
                Case PRTOPUP_ALLOWEDTRANSACTIONS.PRTOPUP_AT_REFUND
                    'This maps to bit 5 in the AllowedTransactions field sent back
                    Return (m_lAllowedTransactions And &H20) <> 0
            End Select
            'Must be something we don't recognise - assume not allowed
            Return False

        Catch ex As System.Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Decodes the DataFields mask for one field. Bit 0 is tested first, so a mask of 3 reports
    ''' OPTIONAL, 2 reports REQUIRED and 0 reports NOTREQUIRED.
    ''' </summary>
    Public Function DataFieldRequirement(ByVal lDataField As PRTOPUPENQUIRY_DATAFIELDS) As PRTOPUPENQUIRY_REQUIREMENTTYPE

        Try
            'Send back the relevent bit of information
            Select Case lDataField
                Case PRTOPUPENQUIRY_DATAFIELDS.PRTOPUPENQUIRY_DF_EXIPRYDATE
                    'This maps to bit 0 in the DataFields field sent back
                    'Expiry Date is the only DataField currently requested by the Top-up providers
                    If (m_lDataFields And &H1) <> 0 Then
                        Return PRTOPUPENQUIRY_REQUIREMENTTYPE.PRTOPUPENQUIRY_RT_OPTIONAL
                    ElseIf (m_lDataFields And &H2) <> 0 Then
                        Return PRTOPUPENQUIRY_REQUIREMENTTYPE.PRTOPUPENQUIRY_RT_REQUIRED
                    Else
                        Return PRTOPUPENQUIRY_REQUIREMENTTYPE.PRTOPUPENQUIRY_RT_NOTREQUIRED
                    End If

            End Select
            'Must be something we don't recognise - assume not allowed
            Return PRTOPUPENQUIRY_REQUIREMENTTYPE.PRTOPUPENQUIRY_RT_NOTREQUIRED

        Catch ex As System.Exception
            Return PRTOPUPENQUIRY_REQUIREMENTTYPE.PRTOPUPENQUIRY_RT_NOTREQUIRED

        End Try

    End Function

    ''' <summary>
    ''' Turns the three staged strings into m_stOptions, with one entry for each permitted value. A
    ''' single option id or a single text is repeated for every value; otherwise entries pair by
    ''' position. For example, values "10-30,10", id "7" and text "Top up" give three options with
    ''' id 7, that text, and values 10, 20 and 30.
    ''' </summary>
    Private Function PopulateOptionsStructure(ByVal strValues As String, ByVal strOptionIds As String, ByVal strOptionTexts As String) As Integer

        Dim lReturn As Integer
        ' Each array starts with one element and is replaced ByRef by the breakout helpers, which
        ' also set the matching counts.
        Dim strTmpValues(0) As String
        Dim strTmpOptionIds(0) As String
        Dim strTmpOptionTexts(0) As String
        Dim lValues As Integer
        Dim lOptionIds As Integer
        Dim lOptionTexts As Integer
        Dim lLoop As Integer

        Try
            lReturn = PR_FAILURE

            'Copy what may be a complex list to a basic array
            If Instr(strValues, "-") > 0 Then
                ' A hyphen anywhere in the value field selects the range format; otherwise the
                ' field is read as a plain list.
                BreakOutValueRange(strTmpValues, lValues, strValues)
            Else
                BreakOutStringToArray(strTmpValues, lValues, strValues)
            End If
            ' Option ids and texts are always plain lists, never ranges.
            BreakOutStringToArray(strTmpOptionIds, lOptionIds, strOptionIds)
            BreakOutStringToArray(strTmpOptionTexts, lOptionTexts, strOptionTexts)

            'Sanity check - there must be values and option Ids
            'Also, where there is more than one text, the same number of texts as values and option Ids
            If (lValues = 0) Or (lOptionIds = 0) Or
               ((lOptionTexts > 1) And (Not (lOptionTexts = lValues))) Or
               ((lOptionTexts > 1) And (Not (lOptionTexts = lOptionIds))) Then
                ' A value list, an id list, or an invalid range that yielded no entries leaves a
                ' count of 0 and fails here, as does a text count above 1 that differs from the
                ' value or id count.
                m_strErrorMessage = "Error breaking out topup enquiry response payload packet"
                m_lErrorCode = ERRNO_PRTOPUPENQUIRY_BREAKPAYLOAD
                Exit Try
            End If

            'Build the structure of allowed options
            ReDim m_stOptions(lValues - 1)
            ' The count is set only after validation passes, so a rejected reply keeps the
            ' previous count and array.
            m_lOptionCount = lValues
            ' When a list holds more than one id, entries are read by this loop's index, so the id
            ' list needs at least as many entries as there are values; otherwise the index error
            ' lands in the Catch as a trapped error.
            For lLoop = 0 To lValues - 1
                If lOptionTexts > 0 Then
                    ' A single id is shared by every option.
                    If lOptionIds = 1 Then
                        m_stOptions(lLoop).lOptionId = ConvertToInt(strTmpOptionIds(0))
                    Else
                        m_stOptions(lLoop).lOptionId = ConvertToInt(strTmpOptionIds(lLoop))
                    End If
                    ' Likewise, a single text labels every option.
                    If lOptionTexts = 1 Then
                        m_stOptions(lLoop).strOptionText = strTmpOptionTexts(0)
                    Else
                        m_stOptions(lLoop).strOptionText = strTmpOptionTexts(lLoop)
                    End If
                    ' The string value is converted to Integer implicitly, which Option Strict Off
                    ' allows.
                    m_stOptions(lLoop).lOptionValue = strTmpValues(lLoop)
                Else
                    'No options
                    m_stOptions(lLoop).lOptionId = ConvertToInt(strTmpOptionIds(0))
                    ' With no texts, every option takes the first id and an empty text.
                    m_stOptions(lLoop).strOptionText = ""
                    m_stOptions(lLoop).lOptionValue = strTmpValues(lLoop)
                End If

            Next lLoop

            lReturn = PR_SUCCESS

        Catch ex As System.Exception
            m_strErrorMessage = "PRClientTopupEnquiry.PopulateOptionsStructure() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = PR_FAILURE

        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Copies one option's fields into the ByRef outputs, where the index runs from 0 to
    ''' lOptionCount - 1. Any exception is swallowed, so an out-of-range index, or a call before any
    ''' successful enquiry, leaves the outputs unchanged.
    ''' </summary>
    Public Sub GetOptionDetail(ByRef lOptionIndex As Integer, ByRef lOptionId As Integer, ByRef strOptionText As String, ByRef lOptionValue As Integer)
        Try
            lOptionId = m_stOptions(lOptionIndex).lOptionId
            strOptionText = m_stOptions(lOptionIndex).strOptionText
            lOptionValue = m_stOptions(lOptionIndex).lOptionValue
        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Expands "min-max,increment" into individual values. For "10-90,10" the hyphen is at 3 and
    ''' the comma at 6, so min is "10", max is Mid(s, 4, 2) = "90" and the increment is "10", giving
    ''' nine values from 10 to 90.
    ''' </summary>
    Private Sub BreakOutValueRange(ByRef strTmpValues() As String, ByRef lValues As Integer, ByVal strValues As String)

        'This assumes the values list is in the format "10-90,10" (minimum-maximum,increment)
        Try

            ' Reset first so that any format the parser rejects reports zero values, which
            ' PopulateOptionsStructure then refuses.
            lValues = 0
            'Is there a comma after the hyphen in strValues?
            Dim iFirstComma As Integer = Instr(strValues, ",")
            ' The hyphen must come before the first comma; otherwise the string is not parsed.
            Dim iHyphen As Integer = Instr(strValues, "-")

            If iFirstComma = 0 Or iHyphen = 0 Or iHyphen > iFirstComma Then
                'Invalid strValues received.
            Else
                ' Minimum value as at first hyphen
                Dim iMin As Integer = ConvertToInt(Left(strValues, iHyphen - 1))
                ' Maximum Value is from first hyphen to first comma
                Dim iMax As Integer = ConvertToInt(Mid(strValues, iHyphen + 1, iFirstComma - iHyphen - 1))
                ' Increment is from first comma to end of string
                Dim iIncrement As Integer = ConvertToInt(Mid(strValues, iFirstComma + 1))
                ' With a positive increment and max below min, the loop body never runs and the
                ' count stays 0.
                Dim iCurrentValue As Integer
                For iCurrentValue = iMin To iMax Step iIncrement
                    ' Grow the array
                    ReDim Preserve strTmpValues(lValues)
                    ' Each value is stored as a string so the result matches the array shape that
                    ' BreakOutStringToArray produces.
                    strTmpValues(lValues) = iCurrentValue
                    lValues = lValues + 1
                Next
            End If

        Catch ex As System.Exception
            'Unexpected Error.
            'No caller to pass an error back to.
        End Try

    End Sub

    ''' <summary>
    ''' Splits a delimited list into strArray and sets lFieldCount to the number of entries. On an
    ''' exception the ByRef count is left as it was, and the callers' counts start at 0.
    ''' </summary>
    Private Sub BreakOutStringToArray(ByRef strArray() As String, ByRef lFieldCount As Integer, ByVal strValue As String)

        ' CSVRecord.BreakOutFields reports its count as a Short, so it is read into this local and
        ' then copied to the Integer output.
        Dim lValues As Short

        Try
            'BreakOut the values into the return array
            Dim objCSV As New CSVRecord
            ' Colons are turned into commas before parsing, so colon-separated and comma-separated
            ' lists are handled the same way.
            strValue = Replace(strValue, ":", ",")
            objCSV.BreakOutFields(strArray, lValues, strValue)
            lFieldCount = lValues

        Catch ex As System.Exception
            'Unexpected Error.
            'No caller to pass an error back to.

        End Try

    End Sub

#Region "Properties"

    ''' <summary>
    ''' Raw AllowedTransactions bitmask from the last parsed reply; IsTransactionTypeAllowed decodes
    ''' its individual bits.
    ''' </summary>
    Public ReadOnly Property lAllowedTransactions() As Integer
        Get
            Return m_lAllowedTransactions
        End Get
    End Property

    ''' <summary>
    ''' Raw DataFields bitmask from the last parsed reply; DataFieldRequirement decodes it.
    ''' </summary>
    Public ReadOnly Property lDataFields() As Integer
        Get
            Return m_lDataFields
        End Get
    End Property

    Public ReadOnly Property strCardNumber() As String
        Get
            Return m_strCardNumber
        End Get
    End Property

    Public ReadOnly Property strExpiryDate() As String
        Get
            Return m_strExpiryDate
        End Get
    End Property

    Public ReadOnly Property strPhoneCompany() As String
        Get
            Return m_strPhoneCompany
        End Get
    End Property

    Public ReadOnly Property strSchemeName() As String
        Get
            Return m_strSchemeName
        End Get
    End Property

    Public ReadOnly Property strBalanceInfo1() As String
        Get
            Return m_strBalanceInfo1
        End Get
    End Property

    Public ReadOnly Property strBalanceInfo2() As String
        Get
            Return m_strBalanceInfo2
        End Get
    End Property

    Public ReadOnly Property strCurrencies() As String
        Get
            Return m_strCurrencies
        End Get
    End Property

    ''' <summary>
    ''' Error properties are overwritten only on failure paths, so they are meaningful only after a
    ''' PR_FAILURE return.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Length of the option array; valid indices for GetOptionDetail run from 0 to one less than
    ''' this value.
    ''' </summary>
    Public ReadOnly Property lOptionCount() As Integer
        Get
            Return m_lOptionCount
        End Get
    End Property

    Public ReadOnly Property strTrackData() As String
        Get
            Return m_strTrackData
        End Get
    End Property

    ''' <summary>
    ''' Must be assigned before TopupEnquiry, which otherwise fails with the communications-object
    ''' error.
    ''' </summary>
    Public Property Session As PRClientSession
        Get
            Return _session
        End Get
        Set
            _session = Value
        End Set
    End Property

#End Region

End Class
