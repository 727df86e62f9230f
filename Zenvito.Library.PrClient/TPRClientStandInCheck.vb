Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Communications

Friend Class TPRClientStandInCheck

	Private m_lErrorCode As Integer
	Private m_strErrorMessage As String = ""
	Private m_strPan As String = ""
	Private m_strTrackData As String = ""

	Private _session As PRClientSession

    ''' <summary>
    ''' Track data goes in field 0 and the PAN in field 1, so the request record reads track first,
    ''' then PAN.
    ''' </summary>
    Private Const FLDCNT_REQ As Short = 2

    Private Const FLD_PAN As Short = 1
    Private Const FLD_TRACKDATA As Short = 0

    Public Enum STANDINCHECK_RETURNCODE
        STANDINCHECK_RC_NOTINSTANDIN = 0
        STANDINCHECK_RC_INSTANDIN = 1
        STANDINCHECK_RC_ERROR = 2
    End Enum

    Public Sub New(ByRef session As PRClientSession)

        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LOGFILE_ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Sub
        Else
            _session = session
        End If

    End Sub

    Public Function DoStandInCheck(ByRef oTxInfo As PRClientTransInfo, ByVal strPan As String, ByVal strTrackData As String) As STANDINCHECK_RETURNCODE

        Dim oHeader As TPRHeaderPkt
        Dim strHeader As String = ""
        Dim strPayLoad As String = ""
        Dim strResponsePacket As String = ""
        Dim strResponsePayload As String = ""

        Try

            DoStandInCheck = STANDINCHECK_RETURNCODE.STANDINCHECK_RC_NOTINSTANDIN
            oHeader = New TPRHeaderPkt(_session)

            ' These checks run in order: no session, then not logged in, then connection broken.
            ' The first that fails sets its error and nothing is sent.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf _session.IsClientLoggedIn = False Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            Else
                Dim bSendStandinPacket As Boolean = False

                'CVM Validation. Part 1/2 of CVM fix
                'We have CVM for scheme 6 (Amex Led project). In that case, we match the card with Amex.
                'If we use CVM, we type the pan and the card expiry only on the terminal. We don’t swipe it. This was not an issue with the same card type.
                'In some scenario, we haven’t check the status card. When card would not be in stand.
                'If we try to process a card in stand in, PayRouter decline it. We have added a check to identify the data capture type. If it is typed it will return the same card type. If it is swiped, we will trigger the match.
                If (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_KEYED) Or (oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED) Or _
                        strPan <> "" Or strTrackData <> "" Then
                    ' For keyed or swiped entry, or when either argument is non-empty, the card
                    ' data already in oTxInfo is used. Otherwise it is fetched through the
                    ' add-amount exchange.
                    m_strPan = oTxInfo.strPan
                    m_strTrackData = oTxInfo.strTrack2Data
                Else
                    ' DoSmartManagerAddAmount returns 0 on success. Any non-zero result sets this
                    ' flag, which skips the send and leaves the add-amount error recorded.
                    If DoSmartManagerAddAmount(oTxInfo, m_strPan, m_strTrackData) Then
                        bSendStandinPacket = True
                    End If
                End If
                'End CVM Validation

                'Build the packet
                If Not bSendStandinPacket Then
                    ' BuildPayload returns 0 on success. On failure nothing is sent and its error
                    ' stays in m_lErrorCode.
                    If BuildPayload(strPayLoad, m_strPan, m_strTrackData) = 0 Then

                        oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STANDINCHECK
                        ' The payload is built before the header because the header has to carry
                        ' its length.
                        oHeader.lPayLoadLength = VB6Wrapper.Len(strPayLoad)

                        oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        oHeader.lAttempt = 1
                        oHeader.lPktErrorCode = 0
                        oHeader.strClientId = _session.GetCurrentClientID
                        oHeader.strMerchantId = _session.GetCurrentMerchantID

                        ' BuildPacket, SendAndReceive and BreakOutPacket return True on failure
                        ' and keep the cause in their own error properties, which are copied here.
                        If oHeader.BuildPacket(strHeader, False) Then
                            m_strErrorMessage = oHeader.strErrorMessage
                            m_lErrorCode = oHeader.lErrorCode
                            Exit Function
                        End If

                        ' Send to PayRouter, wait for resposnse and return message                       
                        If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STANDINCHECK, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_AUTHORISE, strHeader & strPayLoad, strResponsePacket, strResponsePayload, False, Nothing) Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                            Exit Function
                        End If

                        ' The request header object is reused to parse the reply, so lPacketType
                        ' below is the response type.
                        If oHeader.BreakOutPacket(strResponsePacket) Then
                            m_strErrorMessage = oHeader.strErrorMessage
                            m_lErrorCode = oHeader.lErrorCode
                            Exit Function
                        End If

                        Select Case oHeader.lPacketType

                            'Deal with PayRouter Errors
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                'Pull out the error code and message from the payload
                                If _session.BreakoutErrorMessage(strResponsePayload, m_strErrorMessage) Then
                                    m_strErrorMessage = _session.strErrorMessage
                                    m_lErrorCode = _session.lErrorCode
                                Else
                                    ' Here the payload parsed, so the message came from
                                    ' BreakoutErrorMessage and the code is taken from the response
                                    ' header.
                                    m_lErrorCode = oHeader.lPktErrorCode
                                End If
                                'Get the client to filter the error code
                                _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                            'Client has been told to shutdown
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                m_strErrorMessage = "Connection to PayRouter closed"
                                m_lErrorCode = ERRNO_GENERAL_TERMINATE

                            'We got what is probably a standincheck response packet
                            Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STANDINCHECK

                                'Now work out if payrouter is in standin
                                If IsPayRouterInStandin(strResponsePayload) Then
                                    'We are in standin
                                    DoStandInCheck = STANDINCHECK_RETURNCODE.STANDINCHECK_RC_INSTANDIN
                                Else
                                    'We are online

                                    DoStandInCheck = STANDINCHECK_RETURNCODE.STANDINCHECK_RC_NOTINSTANDIN

                                End If

                            ' Any other packet type is treated as an error and the return value
                            ' stays NOTINSTANDIN.
                            Case Else
                                m_strErrorMessage = "Got unexpected packet from PayRouter"
                                m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                        End Select

                    End If

                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPrClientStandInCheck.SoStandinCheck() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            DoStandInCheck = STANDINCHECK_RETURNCODE.STANDINCHECK_RC_NOTINSTANDIN
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success and 1 on failure, with the error stored in the class fields.
    ''' strFields(1) holds two slots, indices 0 and 1.
    ''' </summary>
    Private Function BuildPayload(ByRef strRecord As String, ByVal strPan As String, ByVal strTrackData As String) As Long

        Dim strFields(1) As String

        Try

            BuildPayload = 1  'Overwritten if all goes well
            Dim oCSVRecord As New CSVRecord

            strFields(FLD_PAN) = strPan
            strFields(FLD_TRACKDATA) = strTrackData

            oCSVRecord.BuildPacket(strFields, FLDCNT_REQ, strRecord)

            BuildPayload = 0
        Catch ex As Exception
            m_strErrorMessage = "TPrClientStandinChec1k.BuildPayload() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = 1
        End Try

    End Function

    ' Determine from the payload if the PayRouter is in standin.
    Private Function IsPayRouterInStandin(ByVal strPayload As String) As Boolean

        On Error GoTo L0
        If (strPayload = "A") Then
            Return False
        End If

        Return True

L0:
        ' Return Nothing from a Boolean function gives False, so an error here reports online.
        Return Nothing

    End Function

    ''' <summary>
    ''' Gets the PAN and track data for chip transactions through an EMV add-amount exchange with
    ''' PayRouter. Returns 0 on success and 1 otherwise. strPan and strTrackData are written only on
    ''' success, and every failure is logged.
    ''' </summary>
    Private Function DoSmartManagerAddAmount(ByRef oTxInfo As PRClientTransInfo, ByRef strPan As String, ByRef strTrackData As String) As Long

        Dim oPayloadPacket As TPRPayLoadPacket
        Dim oHeader As TPRHeaderPkt
        Dim strPayloadPacket As String = ""
        Dim strPacket As String = ""
        Dim strResponsePacket As String = ""
        Dim strReturnedPayload As String = ""
        Dim oExtraData As New TPRExtraPacketData
        Dim oReturnedTxInfo As New PRClientTransInfo
        Dim oCardConfiguration As New TPRCardConfiguration(_session)

        Dim strIsoCurrencyCodeNumeric As String = ""
        Dim lIsoCurrCodeExponent As Integer

        Try

            DoSmartManagerAddAmount = 1 'Failure, unless set otherwise

            'We should only enter here when smart manager is enabled.
            oCardConfiguration.ReadConfiguration(_session.Parameters.strOfflineConfigFileLocation, False, _session.GetCurrentMerchantID, _session.GetCurrentClientID)
            ' The payload carries the ISO code in alpha form, so the numeric code is sent
            ' separately in the extra data.
            oCardConfiguration.GetIsoCurrencyCodeNumericAndExponent(oTxInfo.strISOCode, strIsoCurrencyCodeNumeric, lIsoCurrCodeExponent)
            'Need to send this information to smart manager so that it can translate it.
            oExtraData.strIsoCurrCodeNumeric = strIsoCurrencyCodeNumeric

            oHeader = New TPRHeaderPkt(_session)
            oPayloadPacket = New TPRPayLoadPacket(_session)

            'Transaction information
            'Used to generate the payload packet to smart manager.
            oReturnedTxInfo.strSaleAmount = oTxInfo.strSaleAmount
            oReturnedTxInfo.strCashAmount = oTxInfo.strCashAmount
            oReturnedTxInfo.strISOCode = oTxInfo.strISOCode
            'Payload packet passes strISOCode as alpha code,
            'Exponent is required to convert it back to numeric        
            oReturnedTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED

            oReturnedTxInfo.lTransactionType = oTxInfo.lTransactionType
            oReturnedTxInfo.lCurrencyExponent = lIsoCurrCodeExponent

            'Header information 
            'Used to generate the header to smart manager.
            oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            oHeader.lAttempt = 1
            oHeader.lPktErrorCode = 0
            oHeader.strClientId = _session.GetCurrentClientID
            oHeader.strMerchantId = _session.GetCurrentMerchantID
            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT

            'Generating the payload
            If oPayloadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTREQUEST, oReturnedTxInfo, strPayloadPacket, oExtraData) Then
                m_strErrorMessage = oPayloadPacket.strErrorMessage
                m_lErrorCode = oPayloadPacket.lErrorCode
            Else

                oHeader.lPayLoadLength = VB6Wrapper.Len(strPayloadPacket)
                ' Create the packet header
                If oHeader.BuildPacket(strPacket, False) Then
                    m_strErrorMessage = oHeader.strErrorMessage
                    m_lErrorCode = oHeader.lErrorCode
                Else
                    ' Send to PayRouter, wait for response and return message
                    If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, strPacket & strPayloadPacket, strResponsePacket, strReturnedPayload, True, Nothing) Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    ElseIf oHeader.BreakOutPacket(strResponsePacket) Then
                        m_strErrorMessage = oHeader.strErrorMessage
                        m_lErrorCode = oHeader.lErrorCode
                    ElseIf oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR Then
                        'PayRouter reported an error. Could be online or offline
                        'Get the error code and message
                        If _session.BreakoutErrorMessage(strReturnedPayload, m_strErrorMessage) Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                        Else
                            m_lErrorCode = oHeader.lPktErrorCode
                        End If

                        'Get the client to filter the error code
                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                    ElseIf oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE Then
                        'Client has been shutdown in the meantime
                        m_strErrorMessage = "Connection to PayRouter closed"
                        m_lErrorCode = ERRNO_GENERAL_TERMINATE
                    Else
                        ' Any reply that is neither an error nor a terminate is parsed as the
                        ' add-amount response.
                        If oPayloadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTRESPONSE, oReturnedTxInfo, strReturnedPayload, oExtraData) Then
                            m_strErrorMessage = oPayloadPacket.strErrorMessage
                            m_lErrorCode = oPayloadPacket.lErrorCode
                        Else
                            strPan = oReturnedTxInfo.strPan
                            strTrackData = oReturnedTxInfo.strTrack2Data
                            DoSmartManagerAddAmount = 0
                        End If
                    End If
                End If
            End If

            ' Failures are logged here, and exceptions are logged in the Catch block.
            If DoSmartManagerAddAmount = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRClientStandinCheck.DoSmartManagerAddAmount() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
        End Try


    End Function

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property
    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property strPan() As String
        Get
            strPan = m_strPan
        End Get
    End Property
    Public ReadOnly Property strTrackData() As String
        Get
            strTrackData = m_strTrackData
        End Get
    End Property


End Class
