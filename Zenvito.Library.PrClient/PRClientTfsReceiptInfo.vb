' Requests tax-free receipt details for a form from PayRouter and holds the decoded reply for
' callers to read through read-only properties. ReceiptInfo checks the session set through Session
' and has BuildPayload encode the request as a CSV record sized by the session's protocol version.
' It then prepends a header packet, sends the request and dispatches on the returned packet type.
' Only a receipt-info reply reaches BreakOutPayload, which fills the m_ fields and decides
' success; every other path leaves a code and message in m_lErrorCode and m_strErrorMessage.
' Stored fields are not cleared between calls, so after a failure or an older-protocol reply they
' can still hold values from an earlier call.
Imports Zenvito.Library.Common

Public Class PRClientTfsReceiptInfo
    Private Const FUNCTION_RETURN_SUCCESS As Integer = 0
    Private Const FUNCTION_RETURN_FAILURE As Integer = 1
    ''' <summary>
    ''' Value sent in request field 6 from protocol 5.6 on; ReceiptInfo never passes one, so
    ''' Standard (0) is what goes out.
    ''' </summary>
    Private Enum TfSpecialNeeds
        Standard = 0
    End Enum

    Dim m_strTransactionDate As String = ""
    Dim m_strTransactionTime As String = ""
    ''' <summary>
    ''' Decoded from the single-letter refund field, so only the CASH or CREDITCARD member is ever
    ''' stored here.
    ''' </summary>
    Dim m_lRefundType As PRTFSRECEIPT_REFUNDTYPE
    Dim m_strCurrencyCode As String = ""
    Dim m_strPurchaseAmount As String = ""
    Dim m_strVatAmount As String = ""
    Dim m_strAdminFee As String = ""
    Dim m_strRefundAmount As String = ""
    Dim m_strProductDescription As String = ""
    Dim m_lQuantity As Integer
    Dim m_strTouristName As String = ""
    Dim m_strShopNumber As String = ""
    Dim m_strFormNumber As String = ""
    Dim m_lTransactionReference As Integer
    Dim m_strUserRefText1 As String = ""
    Dim m_strUserRefText2 As String = ""
    ''' <summary>
    ''' Holds AUTHORISED, CANCELLED or NONE; the alias and REFUNDED members are never assigned by
    ''' this class.
    ''' </summary>
    Dim m_lResponseCode As PRTFSRECEIPT_RESPONSECODE
    Dim m_strVatRate As String = ""
    Dim m_strRenderedCheck As String = ""
    Dim m_strFormNumber2 As String = ""
    Dim m_strCardData As String = ""

    ''' <summary>
    ''' Shared error slot written by whichever method fails; callers read it through strErrorMessage
    ''' and lErrorCode after a failure return.
    ''' </summary>
    Dim m_strErrorMessage As String = ""
    Dim m_lErrorCode As Integer

    ''' <summary>
    ''' Must be assigned through Session before ReceiptInfo; it supplies login state, protocol
    ''' version, client and merchant IDs, transport and the config path.
    ''' </summary>
    Dim _session As PRClientSession

    ' Names for the number of fields in the various packets
    Private Enum RequestFieldCount
        ''' <summary>
        ''' BuildPayload picks one of these: 2 fields before 4.9, 6 from 4.9 and 7 from 5.6.
        ''' </summary>
        FieldCount_v48 = 2
        FieldCount_v49 = 6
        FieldCount_v56 = 7
    End Enum
    Private Enum ResponseFieldCount
        ''' <summary>
        ''' Minimum response field counts: 18 before 4.5, 21 from 4.5 and 22 from 4.9; a shorter
        ''' reply is rejected.
        ''' </summary>
        FieldCount_v36 = 18
        FieldCount_v45 = 21
        FieldCount_v49 = 22
    End Enum


    ' Response packet field indexes
    Const FLDCNT_REQ As Short = CShort(RequestFieldCount.FieldCount_v48)
    Const FLDCNT_RSP As Short = CShort(ResponseFieldCount.FieldCount_v36)
    ''' <summary>
    ''' Indexes into the broken-out response; index 2, the transaction type, is never read.
    ''' </summary>
    Const FLD_RSP_DATE As Short = 0
    Const FLD_RSP_TIME As Short = 1
    Const FLD_RSP_TRANSTYPE As Short = 2
    Const FLD_RSP_REFUNDTYPE As Short = 3
    Const FLD_RSP_CURRCODE As Short = 4
    Const FLD_RSP_PURCHAMOUNT As Short = 5
    Const FLD_RSP_VATAMOUNT As Short = 6
    Const FLD_RSP_ADMINFEE As Short = 7
    Const FLD_RSP_REFUNDAMOUNT As Short = 8
    Const FLD_RSP_PRODDESC As Short = 9
    Const FLD_RSP_QUANTITY As Short = 10
    Const FLD_RSP_TOURISTNAME As Short = 11
    Const FLD_RSP_SHOPNUMBER As Short = 12
    Const FLD_RSP_FORMNUMBER As Short = 13
    Const FLD_RSP_RESPCODE As Short = 14
    Const FLD_RSP_TRANSREF As Short = 15
    Const FLD_RSP_USERREFTEXT1 As Short = 16
    Const FLD_RSP_USERREFTEXT2 As Short = 17
    ''' <summary>
    ''' Indexes 18 to 20 exist only from protocol 4.5 and index 21 only from 4.9, matching
    ''' ResponseFieldCount.
    ''' </summary>
    Const FLD_RSP_VATRATE As Short = 18
    Const FLD_RSP_FORMNUMBER2 As Short = 19
    Const FLD_RSP_RENDEREDCHECK As Short = 20
    Const FLD_RSP_CARDDATA As Short = 21

    ' Request packet field indexes
    Const FLD_REQ_CLIENTID As Short = 1
    ''' <summary>
    ''' Form number occupies field 0 and client ID field 1; fields 2 to 5 are added from 4.9 and
    ''' field 6 from 5.6.
    ''' </summary>
    Const FLD_REQ_FORMNUMBER As Short = 0
    Const FLD_REQ_TRANSACTIONREFERENCE As Short = 2
    Const FLD_REQ_PROVIDER As Short = 3
    Const FLD_REQ_TFMERCHANTNAME As Short = 4
    Const FLD_REQ_TFCLIENTNAME As Short = 5
    Const FLD_REQ_TFSPECIALNEEDS As Short = 6

    ' Other definitions
    Const DEF_TRANSTYPE As String = "T"
    ''' <summary>
    ''' Response code letters; any other value in field 14 decodes to NONE.
    ''' </summary>
    Const RC_AUTHORISED As String = "A"
    Const RC_CANCELLED As String = "C"
    ''' <summary>
    ''' Refund type letters; only C is tested, so A, an empty field or any other letter decodes to
    ''' credit card.
    ''' </summary>
    Const REFUND_CREDITCARD As String = "A"
    Const REFUND_CASH As String = "C"

    Public Enum PRTFSRECEIPT_REFUNDTYPE
        PRTFSRECEIPT_RT_CREDITCARD = 0
        PRTFSRECEIPT_RT_CASH = 1
        ' Aliases of 028
        PRTFSRECEIPT_REFUNDTYPE_NORMAL = PRTFSRECEIPT_RT_CREDITCARD
        ' refund types with no code of their own
        PRTFSRECEIPT_REFUNDTYPE_REISSUE = 2
        ''' <summary>
        ''' Neither this member nor REISSUE is ever produced by BreakOutPayload, which maps only to
        ''' 0 or 1.
        ''' </summary>
        PRTFSRECEIPT_REFUNDTYPE_VAT = 3
    End Enum

    Public Enum PRTFSRECEIPT_RESPONSECODE
        PRTFSRECEIPT_RC_NONE = 0
        PRTFSRECEIPT_RC_AUTHORISED = 1
        ''' <summary>
        ''' The REFUNDED member (3) below is never produced by BreakOutPayload.
        ''' </summary>
        PRTFSRECEIPT_RC_CANCELLED = 2
        ' Aliases of 028
        PRTFSRECEIPT_RESPONSECODE_ACCEPTED = PRTFSRECEIPT_RC_AUTHORISED
        ' a form already refunded: no code of its own
        PRTFSRECEIPT_RESPONSECODE_REFUNDED = 3
    End Enum

    ''' <summary>
    ''' Returns 0 only when the reply is a receipt-info packet that BreakOutPayload decodes; every
    ''' other outcome returns 1 with the error fields set. The checks run in order so that each
    ''' later one calls into a session that exists, is logged in and is connected.
    ''' </summary>
    Public Function ReceiptInfo( _
                             ByVal strClientId As String, _
                             ByVal strFormNumber As String, _
                             ByVal lTransactionReference As Integer, _
                             ByVal lProvider As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER, _
                             ByVal strTfMerchantName As String, _
                             ByVal strTfClientName As String _
                             ) As Integer

        Dim lRetVal As Integer
        Dim PktHdr As TPRHeaderPkt
        Dim strHeader As String = ""
        Dim strPayload As String = ""
        Dim strInPacket As String = ""
        Dim strInPayload As String = ""

        Try

            ' Starts as failure; only the receipt-info branch below can change it.
            lRetVal = FUNCTION_RETURN_FAILURE
            PktHdr = New TPRHeaderPkt(_session)

            ' Perform checks
            If (_session Is Nothing) Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> FUNCTION_RETURN_SUCCESS Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.InOfflineMode Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            Else

                ' Build payload
                BuildPayload(strPayload, strClientId, strFormNumber, lTransactionReference, lProvider, strTfMerchantName, strTfClientName)

                ' Build header packet
                PktHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSRECEIPTINFO
                PktHdr.lPayLoadLength = VB6Wrapper.Len(strPayload)
                PktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                PktHdr.lAttempt = 1
                PktHdr.lPktErrorCode = 0
                ' Header IDs come from the session, not from strClientId, which travels only
                ' inside the payload.
                PktHdr.strClientId = _session.GetCurrentClientID()
                PktHdr.strMerchantId = _session.GetCurrentMerchantID()

                ' Create the packet header
                If (PktHdr.BuildPacket(strHeader) <> FUNCTION_RETURN_SUCCESS) Then
                    m_strErrorMessage = PktHdr.strErrorMessage
                    m_lErrorCode = PktHdr.lErrorCode

                ' Send and receive packet from PayRouter
                ElseIf (_session.SendAndReceive( _
                                TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSRECEIPTINFO, _
                                TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, _
                                strHeader & strPayload, _
                                strInPacket, _
                                strInPayload) <> FUNCTION_RETURN_SUCCESS) Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                ' Break out the header
                ElseIf (PktHdr.BreakOutPacket(strInPacket) <> FUNCTION_RETURN_SUCCESS) Then
                    m_strErrorMessage = PktHdr.strErrorMessage
                    m_lErrorCode = PktHdr.lErrorCode

                Else
                    ' Process payload
                    Select Case (PktHdr.lPacketType)
                        ' For an error packet the message comes from the payload and the code from
                        ' the header; if the payload can't be decoded, the session's error is used
                        ' instead. Either way lRetVal stays failure.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            If (_session.BreakoutErrorMessage(strInPayload, m_strErrorMessage) <> FUNCTION_RETURN_SUCCESS) Then
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode
                            Else
                                m_lErrorCode = PktHdr.lPktErrorCode
                            End If

                            ' Filter the error code
                            _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            m_strErrorMessage = "Connection to PayRouter closed"
                            m_lErrorCode = ERRNO_GENERAL_TERMINATE

                        ' Only branch that can succeed; provider and form number are passed on
                        ' because they decide whether the rendered check is replaced from local
                        ' storage.
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSRECEIPTINFO
                            ' Break out the payload
                            lRetVal = BreakOutPayload(strInPayload, lProvider, strFormNumber)

                        Case Else
                            m_strErrorMessage = "Got unexpected packet from PayRouter"
                            m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                    End Select
                End If

            End If

            ' Log error if there was one
            If (lRetVal = FUNCTION_RETURN_FAILURE) Then
                ' Logs each failure found inside the Try, precondition failures included; the
                ' Catch path below sets the error fields without reaching this call.
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientTfsCancel.ReceiptInfo() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = FUNCTION_RETURN_FAILURE
        End Try

        ReceiptInfo = lRetVal

    End Function

    ''' <summary>
    ''' Splits the CSV reply into fields and copies them into the m_ fields, gated by the session's
    ''' protocol version. Returns 0 on success, or 1 with the error fields set if splitting fails,
    ''' too few fields arrive or an exception occurs.
    ''' </summary>
    Private Function BreakOutPayload( _
                             ByVal strPacket As String, _
                             ByVal lProvider As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER, _
                             ByVal strFormNumber As String) As Integer

        Dim lRetVal As Integer
        Dim CsvRec As CSVRecord
        ' Starts with one element; the field array and sFieldCount come back from BreakOutFields.
        Dim strField(0) As String
        Dim sFieldCount As Short
        Dim lTotalFieldCount As Integer = 0
        Dim StoredTaxFreeform As StoreTaxfreeForm = Nothing

        Try

            lRetVal = FUNCTION_RETURN_FAILURE

            CsvRec = New CSVRecord

            ' get response field count for respective protocol version 
            If CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v4_9 Then
                lTotalFieldCount = ResponseFieldCount.FieldCount_v49
            ElseIf CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v4_5 Then
                lTotalFieldCount = ResponseFieldCount.FieldCount_v45
            Else
                lTotalFieldCount = ResponseFieldCount.FieldCount_v36
            End If

            ' Break out fields

            If (CsvRec.BreakOutFields(strField, sFieldCount, strPacket) <> FUNCTION_RETURN_SUCCESS) Then
                m_strErrorMessage = "Failed breaking out tfs receipt info response"
                m_lErrorCode = ERRNO_TFSRECEIPTINFO_BREAKOUTPAYLOAD
                Exit Try
            End If

            ' Fields beyond the minimum are accepted and ignored; the check guarantees that every
            ' index read below exists for this version.
            If (sFieldCount < lTotalFieldCount) Then
                m_strErrorMessage = "Too few fields in tfs receipt info response"
                m_lErrorCode = ERRNO_TFSRECEIPTINFO_TOOFEWFIELDS
                Exit Try
            End If

            m_strTransactionDate = strField(FLD_RSP_DATE)
            m_strTransactionTime = strField(FLD_RSP_TIME)
            If strField(FLD_RSP_REFUNDTYPE) = REFUND_CASH Then
                m_lRefundType = PRTFSRECEIPT_REFUNDTYPE.PRTFSRECEIPT_RT_CASH
            Else
                m_lRefundType = PRTFSRECEIPT_REFUNDTYPE.PRTFSRECEIPT_RT_CREDITCARD
            End If
            m_strCurrencyCode = strField(FLD_RSP_CURRCODE)
            m_strPurchaseAmount = strField(FLD_RSP_PURCHAMOUNT)
            m_strVatAmount = strField(FLD_RSP_VATAMOUNT)
            m_strAdminFee = strField(FLD_RSP_ADMINFEE)
            m_strRefundAmount = strField(FLD_RSP_REFUNDAMOUNT)
            m_strProductDescription = strField(FLD_RSP_PRODDESC)
            ' Quantity and transaction reference are parsed with TextUtils.ConvertToInt and their
            ' raw text is not kept.
            m_lQuantity = TextUtils.ConvertToInt(strField(FLD_RSP_QUANTITY))
            m_strTouristName = strField(FLD_RSP_TOURISTNAME)
            m_strUserRefText1 = strField(FLD_RSP_USERREFTEXT1)
            m_strUserRefText2 = strField(FLD_RSP_USERREFTEXT2)

            m_strShopNumber = strField(FLD_RSP_SHOPNUMBER)
            m_strFormNumber = strField(FLD_RSP_FORMNUMBER)
            If strField(FLD_RSP_RESPCODE) = RC_AUTHORISED Then
                m_lResponseCode = PRTFSRECEIPT_RESPONSECODE.PRTFSRECEIPT_RC_AUTHORISED
            ElseIf strField(FLD_RSP_RESPCODE) = RC_CANCELLED Then
                m_lResponseCode = PRTFSRECEIPT_RESPONSECODE.PRTFSRECEIPT_RC_CANCELLED
            Else
                m_lResponseCode = PRTFSRECEIPT_RESPONSECODE.PRTFSRECEIPT_RC_NONE
            End If
            m_lTransactionReference = TextUtils.ConvertToInt(strField(FLD_RSP_TRANSREF))
            ' VAT rate, second form number and rendered check are read only from 4.5 on; on older
            ' versions these fields keep their previous values.
            If (CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v4_5) Then
                m_strVatRate = strField(FLD_RSP_VATRATE)
                m_strFormNumber2 = strField(FLD_RSP_FORMNUMBER2)
                m_strRenderedCheck = strField(FLD_RSP_RENDEREDCHECK)
                ' For the GBISO provider with no form number in the request, the reply's rendered
                ' check is replaced by the form StoreTaxfreeForm loads from the config location.
                If lProvider = PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER.PRTFSSAVE_SP_GBISO And strFormNumber = "" Then
                    StoredTaxFreeform = New StoreTaxfreeForm()
                    StoredTaxFreeform.GetTaxfreeForm(_session.Parameters.strConfigFileLocation)
                    m_strRenderedCheck = StoredTaxFreeform.TaxfreeForm
                End If
            End If

            ' Card data is read only from 4.9, where the 22-field minimum above guarantees index
            ' 21 exists.
            If (CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v4_9) Then
                m_strCardData = strField(FLD_RSP_CARDDATA)
            End If

            lRetVal = FUNCTION_RETURN_SUCCESS

        Catch ex As Exception
            m_strErrorMessage = "PRClientTfsReceiptInfo.BreakOutPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = FUNCTION_RETURN_FAILURE
        End Try

        BreakOutPayload = lRetVal

    End Function

    ''' <summary>
    ''' Encodes the request as a CSV record into strPacket; the protocol version decides the field
    ''' count and which fields are filled. Returns 0, or 1 with the error fields set if an exception
    ''' occurs.
    ''' </summary>
    Private Function BuildPayload( _
                             ByRef strPacket As String, _
                             ByVal strClientId As String, _
                             ByVal strFormNumber As String, _
                             ByVal lTransactionReference As Integer, _
                             ByVal lProvider As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER, _
                             ByVal strTfMerchantName As String, _
                             ByVal strTfClientName As String, _
                             Optional ByVal lTfSpecialNeeds As Integer = TfSpecialNeeds.Standard) As Integer


        Dim lRetVal As Integer
        Dim CsvRec As CSVRecord
        Dim strField() As String = {}
        Dim numberOfFields As Integer = 0

        Try

            lRetVal = FUNCTION_RETURN_FAILURE

            CsvRec = New CSVRecord

            ' get request field count for the respective protocol version 
            If CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v5_6 Then
                numberOfFields = RequestFieldCount.FieldCount_v56
            ElseIf CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v4_9 Then
                numberOfFields = RequestFieldCount.FieldCount_v49
            Else
                numberOfFields = RequestFieldCount.FieldCount_v48
            End If

            ' ReDim with upper bound numberOfFields gives numberOfFields + 1 elements, and the
            ' last of them is never filled.
            ReDim strField(numberOfFields)

            ' Build text fields 
            strField(FLD_REQ_CLIENTID) = strClientId
            strField(FLD_REQ_FORMNUMBER) = strFormNumber

            If (CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v4_9) Then
                ' Integer and enum values go into the string array by implicit conversion to their
                ' numeric text, so the provider is sent as its number.
                strField(FLD_REQ_TRANSACTIONREFERENCE) = lTransactionReference
                strField(FLD_REQ_PROVIDER) = lProvider
                strField(FLD_REQ_TFMERCHANTNAME) = strTfMerchantName
                strField(FLD_REQ_TFCLIENTNAME) = strTfClientName
            End If

            If (CType(_session.Parameters.lPrProtocolVersion.Version, Integer) >= ProtocolVersion.SupportedVersions.v5_6) Then
                strField(FLD_REQ_TFSPECIALNEEDS) = lTfSpecialNeeds
            End If

            ' Build Packet
            strPacket = ""
            CsvRec.BuildPacket(strField, numberOfFields, strPacket)

            lRetVal = FUNCTION_RETURN_SUCCESS

        Catch ex As Exception
            m_strErrorMessage = "PRClientTfsReceiptInfo.BuildPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRetVal = FUNCTION_RETURN_FAILURE
        End Try

        BuildPayload = lRetVal

    End Function


    ReadOnly Property strTransactionDate() As String
        Get
            strTransactionDate = m_strTransactionDate
        End Get
    End Property

    ReadOnly Property strTransactionTime() As String
        Get
            strTransactionTime = m_strTransactionTime
        End Get
    End Property

    ReadOnly Property lRefundType() As PRTFSRECEIPT_REFUNDTYPE
        Get
            lRefundType = m_lRefundType
        End Get
    End Property

    ReadOnly Property strCurrencyCode() As String
        Get
            strCurrencyCode = m_strCurrencyCode
        End Get
    End Property

    ReadOnly Property strPurchaseAmount() As String
        Get
            strPurchaseAmount = m_strPurchaseAmount
        End Get
    End Property

    ReadOnly Property strVatAmount() As String
        Get
            strVatAmount = m_strVatAmount
        End Get
    End Property

    ReadOnly Property strAdminFee() As String
        Get
            strAdminFee = m_strAdminFee
        End Get
    End Property

    ReadOnly Property strRefundAmount() As String
        Get
            strRefundAmount = m_strRefundAmount
        End Get
    End Property

    ReadOnly Property strProductDescription() As String
        Get
            strProductDescription = m_strProductDescription
        End Get
    End Property

    ReadOnly Property lQuantity() As Integer
        Get
            lQuantity = m_lQuantity
        End Get
    End Property

    ReadOnly Property strTouristName() As String
        Get
            strTouristName = m_strTouristName
        End Get
    End Property

    ReadOnly Property strShopNumber() As String
        Get
            strShopNumber = m_strShopNumber
        End Get
    End Property

    ReadOnly Property strFormNumber() As String
        Get
            strFormNumber = m_strFormNumber
        End Get
    End Property

    ReadOnly Property lTransactionReference() As Integer
        Get
            lTransactionReference = m_lTransactionReference
        End Get
    End Property

    ReadOnly Property strUserRefText1() As String
        Get
            strUserRefText1 = m_strUserRefText1
        End Get
    End Property

    ReadOnly Property strUserRefText2() As String
        Get
            strUserRefText2 = m_strUserRefText2
        End Get
    End Property

    ReadOnly Property lResponseCode() As PRTFSRECEIPT_RESPONSECODE
        Get
            lResponseCode = m_lResponseCode
        End Get
    End Property

    ''' <summary>
    ''' Set by whichever step failed last and not cleared on success, so it means something only
    ''' after a failure return.
    ''' </summary>
    ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ReadOnly Property strFormNumber2() As String
        Get
            Return m_strFormNumber2
        End Get
    End Property

    ''' <summary>
    ''' For GBISO requests without a form number, holds the locally stored form instead of the
    ''' reply's text.
    ''' </summary>
    ReadOnly Property strRenderedCheck() As String
        Get
            Return m_strRenderedCheck
        End Get
    End Property

    ReadOnly Property strVatRate() As String
        Get
            Return m_strVatRate
        End Get
    End Property

    ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Must be set before ReceiptInfo, which reports an error when it is Nothing.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set
            _session = Value
        End Set
    End Property

    ''' <summary>
    ''' Updated only when the protocol is 4.9 or later.
    ''' </summary>
    ReadOnly Property strCardData() As String
        Get
            Return m_strCardData
        End Get
    End Property


End Class
