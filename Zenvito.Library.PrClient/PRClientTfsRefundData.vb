''' <summary>
''' Asks PayRouter for tax-free refund figures on a purchase and keeps the figures from the reply.
''' RefundData checks the session and has BuildPayLoad turn the caller's values into a CSV payload
''' whose field count follows the session's protocol version. It then prefixes a request header,
''' sends the packet and reads back the reply header. A reply of the same packet type goes to
''' BreakOutPayload, which stores the calculation type, refund amount, admin fee, VAT rate and VAT
''' amount in the member fields that the properties expose. Session must be set before RefundData is
''' called, and failures are reported through the error code and message fields.
''' </summary>
Public Class PRClientTfsRefundData
    ''' <summary>
    ''' Return codes used by every function here: 0 means success and 1 means failure.
    ''' </summary>
    Private Const FUNCTION_RETURN_SUCCESS As Integer = 0
    Private Const FUNCTION_RETURN_FAILED As Integer = 1

#Region "Constants"

    Private Const FLDCNT_REQ As Int16   = 3
    Private Const FLDCNT_RSP As Int16   = 4

    Private Const FLD_REQ_TOTALAMOUNT   As Int16 = 0
    Private Const FLD_REQ_REFUNDID      As Int16 = 1
    Private Const FLD_REQ_SERVERPROVIDER As Int16 = 2
    Private Const FLD_REQ_TFMERCHANTNAME As Int16 = 3
    Private Const FLD_REQ_TFCLIENTNAME   As Int16 = 4
    Private Const FLD_REQ_VATRATE        As Int16 = 5

    Private Const FLD_RSP_CALCTYPE      As Int16 = 0
    Private Const FLD_RSP_REFUNDAMT     As Int16 = 1
    Private Const FLD_RSP_ADMINFEE      As Int16 = 2
    Private Const FLD_RSP_VATRATE       As Int16 = 3
    Private Const FLD_RSP_VATAMOUNT     As Int16 = 4

    Private Const CALCTYPE_NONE         As String = "0"
    Private Const CALCTYPE_01           As String = "1"
    Private Const CALCTYPE_02           As String = "2"

    Private Const PROVIDER_ID_GBTAXFREE As String = "1"
    Private Const PROVIDER_ID_EUROREFUND As String = "2"
    Private Const PROVIDER_ID_GBISO As String = "3"

#End Region

#Region "Calculation type enum"

    ''' <summary>
    ''' The first three values equal the code strings "0", "1" and "2" in the reply. BreakOutPayload
    ''' never sets PREMI, which has no code of its own.
    ''' </summary>
    Public Enum PRTFSREFUNDDATA_CALCULATIONTYPE
        'Note - this enum is tied to the strings used to represent the calculation type codes in the refund
        'data response packet
        PRTFSREFUNDDATA_CT_NONE = 0
        PRTFSREFUNDDATA_CT_TYPE01 = 1
        PRTFSREFUNDDATA_CT_TYPE02 = 2
        ' Aliases of 028
        PRTFSREFUNDDATA_CALCULATIONTYPE_BASIC = PRTFSREFUNDDATA_CT_TYPE01
        PRTFSREFUNDDATA_CALCULATIONTYPE_EXCT = PRTFSREFUNDDATA_CT_TYPE02
        ' no code of its own
        PRTFSREFUNDDATA_CALCULATIONTYPE_PREMI = 3
    End Enum

#End Region

#Region "Member variables"

    Private m_strErrorMessage                   As String = ""                       ' Error message
    Private m_lErrorCode                        As Integer                           ' Error number
    ''' <summary>
    ''' Stays at CT_NONE (0) until a reply has been broken out.
    ''' </summary>
    Private m_lCalculationType                  As PRTFSREFUNDDATA_CALCULATIONTYPE
    Private m_strRefundAmount                   As String = ""
    Private m_strAdminFee                       As String = ""
    ''' <summary>
    ''' Used in both directions: BreakOutPayload fills it from a reply, and BuildPayLoad sends it as
    ''' the VAT rate field for v5.2 and later. A v5.2 request therefore carries the rate kept from
    ''' this instance's last successful reply, or an empty string before any reply.
    ''' </summary>
    Private m_strVatRate                        As String = ""
    Private m_strVatAmount                      As String = ""
    Private _session As PRClientSession

#End Region

    '''/ <summary>
    '''/ Builds the payload of a tfs refund data request packet
    '''/ </summary>
    '''/ <param name="strPurchaseAmount">Amount of the purchase for which the refund data is requested</param>
    '''/ <param name="lRefundId">Refund Id</param>
    '''/ <param name="lServiceprovider">Service provider for the TFS</param>
    '''/ <param name="strTfMerchantName">TF Merchant Name</param>
    '''/ <param name="strTfClientName">TF Client Name</param>
    '''/ <param name="strPacket">Function will return data packet here</param>
    '''/ <returns>0 for success, non-zero for failure</returns>
    Private Function BuildPayLoad(ByVal strPurchaseAmount As String, ByVal lRefundId As Int32, ByVal lServiceprovider As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER, ByVal strTfMerchantName As String, ByVal strTfClientName As String, ByRef strPacket As String) As Integer
        Dim strField(-1) As String
        Dim lNumFields As Integer = 0
        Dim RecordClass As New Common.CSVRecord
        strPacket = ""


        ' Versions are tested highest first so that a v5.2 session is not caught by the v4.9 test.
        ' For example, a v4.9 session gets 5 fields, which are indexes 0 to 4.
        If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_2 Then
            lNumFields = RequestFieldCount.FieldCount_v52
        ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9 Then
            lNumFields = RequestFieldCount.FieldCount_v49
        Else
            lNumFields = RequestFieldCount.FieldCount_v48
        End If

        ' An upper bound of lNumFields gives one slot more than the field count. Any slot that the
        ' session's version does not fill is left as Nothing.
        ReDim strField(lNumFields)

            ' These first three fields are sent for every protocol version.
            strField(FLD_REQ_TOTALAMOUNT) = strPurchaseAmount
            strField(FLD_REQ_REFUNDID) = CStr(lRefundId)
            strField(FLD_REQ_SERVERPROVIDER) = CStr(lServiceprovider)

        ' The merchant and client names take indexes 3 and 4, which is why the v4.9 count is 5.
        If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9 Then
            strField(FLD_REQ_TFMERCHANTNAME) = strTfMerchantName
            strField(FLD_REQ_TFCLIENTNAME) = strTfClientName
        End If

        ' The VAT rate takes index 5, which is why the v5.2 count is 6.
        If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_2 Then
            strField(FLD_REQ_VATRATE) = m_strVatRate
        End If


        RecordClass.BuildPacket(strField, lNumFields, strPacket)

        ' Always returns success, and RefundData does not check the result.
        Return (FUNCTION_RETURN_SUCCESS)

    End Function

    '''/ <summary>
    '''/ Requests tfs refund data for a purchase amount
    '''/ </summary>
    '''/ <param name="strPurchaseAmount">amount of purchase for which to request refund data</param>
    Public Function RefundData(ByVal strPurchaseAmount As String, ByVal lRefundId As Int32, ByVal lServiceprovider As PRClientTfsSave.PRTFSSAVE_SERVERPROVIDER, ByVal strTfMerchantName As String, ByVal strTfClientName As String) As Integer

        Dim fSendResult As Integer
        Dim fResult As Integer
        Dim HeaderPkt As TPRHeaderPkt
        Dim strPayLoad As String = ""
        Dim strSendHeader As String = ""

        Dim strCompletePacket As String = ""
        Dim strBrokenOutCompletePacketPayLoad As String = ""

        Try
            ' Starts as failed so that every path except a successfully broken-out reply ends in
            ' failure.
            fResult = FUNCTION_RETURN_FAILED
            HeaderPkt = New TPRHeaderPkt(_session)

            ' The checks run in order, and the first one that fails supplies the error. Later
            ' checks, the send, and any reply handling are then skipped.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf Not _session.IsClientLoggedIn() Then        ' Check if client is logged in
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf (_session.IsConnectionIntact("") <> FUNCTION_RETURN_SUCCESS) Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            ElseIf _session.InOfflineMode() Then
                m_strErrorMessage = "Offline mode not supported for this request type"
                m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
            Else

                ' Build up payload from caller's data 
                BuildPayLoad(strPurchaseAmount, lRefundId, lServiceprovider, strTfMerchantName, strTfClientName, strPayLoad)

                With HeaderPkt
                    .lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSREFUNDDATA
                    ' The header carries the payload length, and the payload is appended to the
                    ' header text in the SendAndReceive call.
                    .lPayLoadLength = VB6Wrapper.Len(strPayLoad)
                    .lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    .lAttempt = 1
                    .lPktErrorCode = 0
                    .strClientId = _session.GetCurrentClientID()
                    .strMerchantId = _session.GetCurrentMerchantID()
                    ' The header is built as text on its own. If that fails, nothing is sent and
                    ' the header object's error is copied.
                    If (.BuildPacket(strSendHeader, False) <> FUNCTION_RETURN_SUCCESS) Then
                        m_strErrorMessage = .strErrorMessage
                        m_lErrorCode = .lErrorCode


                    Else
                        ' On success this fills strCompletePacket with the whole reply and
                        ' strBrokenOutCompletePacketPayLoad with its payload.
                        fSendResult = _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSREFUNDDATA, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_TFS, (strSendHeader + strPayLoad), strCompletePacket, strBrokenOutCompletePacketPayLoad, False, Nothing)
                        If (fSendResult <> FUNCTION_RETURN_SUCCESS) Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode

                        ElseIf (.BreakOutPacket(strCompletePacket) <> FUNCTION_RETURN_SUCCESS) Then
                            m_strErrorMessage = .strErrorMessage
                            m_lErrorCode = .lErrorCode

                        Else
                            Select Case .lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR      ' Checking if the reply to our request message was an error message
                                    ' If the error payload cannot be broken out, the session's
                                    ' error is used instead. Otherwise the call fills the message,
                                    ' and the code comes from the reply header.
                                    If (_session.BreakoutErrorMessage(strBrokenOutCompletePacketPayLoad, m_strErrorMessage) <> FUNCTION_RETURN_SUCCESS) Then ' If we got an error message back from PayRouter
                                        m_strErrorMessage = _session.strErrorMessage                        ' breakout the error code and message from the packet (payload)
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        m_lErrorCode = .lPktErrorCode
                                    End If

                                    'Check to see if this error number is on the list of error numbers that need to be filtered
                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSREFUNDDATA  ' Checking if reply has same packet type as message we sent
                                    ' This is the only branch where fResult can become success.
                                    fResult = BreakOutPayload(strBrokenOutCompletePacketPayLoad)

                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select

                        End If
                    End If
                End With
            End If

            ' Every failure found above is logged here. An exception caught below is not logged,
            ' because the catch runs after this line.
            If (fResult = FUNCTION_RETURN_FAILED) Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch objException As System.Exception
            ' An exception becomes a failure result with a trapped-error code, so callers see a
            ' return value instead of an exception.
            m_strErrorMessage = "PRClientTfsRefundData.RefundData() Failed - " & objException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            fResult = FUNCTION_RETURN_FAILED

        End Try

        Return (fResult)

    End Function

    '''/ <summary>
    '''/ Break out payload from TFS refund data response packet
    '''/ </summary>
    '''/ <param name="strPacket">Packet to be broken out</param>
    '''/ <returns>0 for success, non-zero for failure</returns>
    Private Function BreakOutPayload(ByVal strPacket As String) As Integer
        Dim fResult As Integer
        Dim strField(0) As String
        Dim lNumFields As Int16

        Try
            fResult = FUNCTION_RETURN_FAILED

            Dim CSVRecord As New Common.CSVRecord()

            ' BreakOutFields fills strField and lNumFields from the CSV text of the reply payload.
            If (CSVRecord.BreakOutFields(strField, lNumFields, strPacket) <> FUNCTION_RETURN_SUCCESS) Then
                m_strErrorMessage = "Failed breaking out tfs refund data response packet"
                m_lErrorCode = ERRNO_TFSREFUNDDATA_BREAKOUTPAYLOAD

            ElseIf lNumFields < ResponseFieldCount.FieldCount_v48 Then
                m_strErrorMessage = "Too few fields in tfs refund data response packet"
                m_lErrorCode = 30243

            Else

                ' The code "1" maps to TYPE01 and "2" maps to TYPE02. Any other text, including
                ' "0" or an empty field, gives CT_NONE.
                If strField(FLD_RSP_CALCTYPE) = CALCTYPE_01 Then
                    m_lCalculationType = PRTFSREFUNDDATA_CALCULATIONTYPE.PRTFSREFUNDDATA_CT_TYPE01
                ElseIf strField(FLD_RSP_CALCTYPE) = CALCTYPE_02 Then
                    m_lCalculationType = PRTFSREFUNDDATA_CALCULATIONTYPE.PRTFSREFUNDDATA_CT_TYPE02
                Else
                    m_lCalculationType = PRTFSREFUNDDATA_CALCULATIONTYPE.PRTFSREFUNDDATA_CT_NONE
                End If

                m_strRefundAmount = strField(FLD_RSP_REFUNDAMT)
                m_strAdminFee = strField(FLD_RSP_ADMINFEE)
                ' The stored rate is the reply's text with "0" appended, so "17.5" is kept as
                ' "17.50". This stored text is also what the next v5.2 request sends.
                m_strVatRate = strField(FLD_RSP_VATRATE) & "0"

                ' The VAT amount at index 4 is read only for v4.9 and later, chosen by the
                ' session's version rather than by the number of fields received. For older
                ' sessions, m_strVatAmount keeps whatever value it already had.
                If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_9 Then
                    m_strVatAmount = strField(FLD_RSP_VATAMOUNT)
                End If

                fResult = FUNCTION_RETURN_SUCCESS
            End If
        Catch objException As System.Exception
            m_strErrorMessage = "PRClientTfsRefundData.BreakOutPayload() Failed - " & objException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            fResult = FUNCTION_RETURN_FAILED

        End Try

        Return (fResult)

    End Function

    Public ReadOnly Property strErrorMessage() As String
        Get
            Return (m_strErrorMessage)
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return (m_lErrorCode)
        End Get
    End Property

    Public ReadOnly Property lCalculationType() As PRTFSREFUNDDATA_CALCULATIONTYPE
        Get
            Return (m_lCalculationType)
        End Get
    End Property

    Public ReadOnly Property strAdminFee() As String
        Get
            Return (m_strAdminFee)
        End Get
    End Property

    Public ReadOnly Property strVatRate() As String
        Get
            Return (m_strVatRate)
        End Get
    End Property


    ''' <summary>
    ''' Must be set before RefundData is called. BuildPayLoad and BreakOutPayload both read the
    ''' protocol version through it.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set
    End Property

    Public ReadOnly Property strRefundAmount As String
        Get
            Return m_strRefundAmount
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other results, this one can be written from outside. A later successful v4.9 or
    ''' newer reply overwrites it.
    ''' </summary>
    Public Property strVatAmount As String
        Get
            Return m_strVatAmount
        End Get
        Set(ByVal value As String)
            m_strVatAmount = value
        End Set
    End Property

#Region "Request Fields"
    ''' <summary>
    ''' Each count is one more than the highest request index filled for that version: 2, 4 and 5.
    ''' </summary>
    Private Enum RequestFieldCount
        FieldCount_v48 = 3
        FieldCount_v49 = 5
        FieldCount_v52 = 6
    End Enum
#End Region

#Region "Response Fields"
    ''' <summary>
    ''' FieldCount_v48 is the smallest reply that BreakOutPayload accepts. Whether the VAT amount is
    ''' read depends on the protocol version, not on these counts.
    ''' </summary>
    Private Enum ResponseFieldCount
        FieldCount_v48 = 4
        FieldCount_v49 = 5
    End Enum
#End Region

End Class
