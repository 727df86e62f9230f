' Sends a certificate validation request to PayRouter and reads back the AId it assigns.
' ProcessCertificateValidation checks the session and its connection, then has BuildPayload form a
' seven-field CSV record from the hardware type, release title, EMV and contactless info and
' country code. It wraps that record in a certificate validation header addressed with the
' caller's merchant and client IDs and exchanges it over the session. A matching reply goes to
' BreakOutPayload, which stores the first field as the AId. Failures store a new ErrorInfo, which
' callers read through ErrorInformation.
Imports Zenvito.Library.Common

Public Class PrClientCertificateValidation

    ''' <summary>
    ''' Is Nothing until the first failure, and each failure replaces it with a new instance.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    Private _session As PRClientSession
    ''' <summary>
    ''' Stays zero until a validation reply has been parsed.
    ''' </summary>
    Private _aid As Integer

    ''' <summary>
    ''' The request has seven fields, at indices 0 to 6 below; only the first response field is
    ''' read.
    ''' </summary>
    Private Const REQUEST_FIELDCOUNT As Integer = 7
    Private Const RESPONSE_FIELDCOUNT As Integer = 1

    Private Const FLDID_REQ_MERCHANTGROUP As Integer = 0
    Private Const FLDID_REQ_ACQUIRERCODE As Integer = 1
    Private Const FLDID_REQ_HARDWARETYPE As Integer = 2
    Private Const FLDID_REQ_RELTITLE As Integer = 3
    Private Const FLDID_REQ_EMVINFO As Integer = 4
    Private Const FLDID_REQ_CTLSINFO As Integer = 5
    Private Const FLDID_REQ_COUNTRYCODE As Integer = 6

    Private Const FLDID_RSP_AID As Integer = 0

    Public Sub New(ByRef session As PRClientSession)
        _session = session
    End Sub

    ''' <summary>
    ''' Merchant group and acquirer code are sent empty, and the two integers are sent as decimal
    ''' text; for example, country code 826 becomes "826". Returns 0 in every case, whatever
    ''' CSVRecord.BuildPacket reports, so the caller goes on to send once the session checks pass.
    ''' </summary>
    Private Function BuildPayload(ByVal hwType As Integer, ByVal relTitle As String, ByVal emvInfo As String, ByVal ctlsInfo As String, ByVal countryCode As Integer, ByRef payload As String) As Integer
        ' Build the payload fields and packet.

        Dim aField(REQUEST_FIELDCOUNT - 1) As String
        Dim oCSVRecord As New CSVRecord

        aField(FLDID_REQ_MERCHANTGROUP) = ""
        aField(FLDID_REQ_ACQUIRERCODE) = ""
        aField(FLDID_REQ_HARDWARETYPE) = CStr(hwType)
        aField(FLDID_REQ_RELTITLE) = relTitle
        aField(FLDID_REQ_EMVINFO) = emvInfo
        aField(FLDID_REQ_CTLSINFO) = ctlsInfo
        aField(FLDID_REQ_COUNTRYCODE) = CStr(countryCode)
        oCSVRecord.BuildPacket(aField, aField.Length, payload)

        Return 0
    End Function

    Private Function BreakOutPayload(ByVal payload As String) As Integer
        Dim rtnValue As Integer = 1
        Dim oCSVRecord As New CSVRecord
        Dim fields() As String = {}
        Dim fieldCount As Integer = 0

        ' Fields after the first are ignored, and fieldCount is whatever CSVRecord reports for the
        ' payload.
        oCSVRecord.BreakOutFields(fields, fieldCount, payload)
        If fieldCount < 1 Then
            ' This failure is logged here and logged again by the caller, which logs any result of
            ' 1.
            TPRClientLog.LogErrorCodeAndMsg(ERRNO_CERTVALIDATION_INVALIDFIELDCOUNT, "Invalid number of fields in Certificate validation response packet")
            Me._errorInfo = New ErrorInfo With {
                .ErrorMessage = "Invalid number of fields in Certificate validation response packet",
                .ErrorNumber = ERRNO_CERTVALIDATION_INVALIDFIELDCOUNT
            }
        Else
            ' A non-numeric first field makes CInt throw. That exception is caught in
            ' ProcessCertificateValidation and reported as a trapped error.
            Me._aid = CInt(fields(FLDID_RSP_AID))
            rtnValue = 0
        End If

        Return rtnValue
    End Function

    ''' <summary>
    ''' Returns 0 only when a certificate validation reply was parsed; otherwise it returns 1 with
    ''' the cause in ErrorInformation. Unlike the card token request, it does not check login or
    ''' offline state, and the header uses the IDs passed in rather than the session's.
    ''' </summary>
    Public Function ProcessCertificateValidation(ByVal merchantId As String, ByVal clientId As String, ByVal hwType As Integer, ByVal relTitle As String, ByVal emvInfo As String, ByVal ctlsInfo As String, ByVal countryCode As Integer) As Integer
        Dim success As Integer = 1
        Dim oTPRHeaderPkt As TPRHeaderPkt
        Dim strHeaderPkt As String = ""
        Dim strPayLoad As String = ""
        Dim strRspHeaderPkt As String = ""
        Dim strRspPayload As String = ""
        Dim strErrorMsg As String = ""

        Try
            oTPRHeaderPkt = New TPRHeaderPkt(_session)

            If _session Is Nothing Then
                Me._errorInfo = New ErrorInfo With {
                    .ErrorMessage = "Communications object not created. Must start client",
                    .ErrorNumber = ERRNO_GENERAL_COMMSOBJNOTCREATED
                }
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                Me._errorInfo = New ErrorInfo With {
                    .ErrorMessage = _session.strErrorMessage,
                    .ErrorNumber = _session.lErrorCode
                }
            ElseIf BuildPayload(hwType, relTitle, emvInfo, ctlsInfo, countryCode, strPayLoad) = 0 Then
                oTPRHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CERTIFICATEVALIDATION
                oTPRHeaderPkt.lPayLoadLength = VB6Wrapper.Len(strPayLoad)
                oTPRHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                oTPRHeaderPkt.lAttempt = 1
                oTPRHeaderPkt.lPktErrorCode = 0
                oTPRHeaderPkt.strClientId = clientId
                oTPRHeaderPkt.strMerchantId = merchantId

                ' Each step below runs only if the one before succeeded, and the exchange uses the
                ' SMGENERAL timeout.
                If oTPRHeaderPkt.BuildPacket(strHeaderPkt, False) <> 0 Then
                    Me._errorInfo = New ErrorInfo With {
                        .ErrorMessage = oTPRHeaderPkt.strErrorMessage,
                        .ErrorNumber = oTPRHeaderPkt.lErrorCode
                    }
                ElseIf _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CERTIFICATEVALIDATION,
                                                         TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL,
                                                         strHeaderPkt + strPayLoad,
                                                         strRspHeaderPkt,
                                                         strRspPayload,
                                                         False,
                                                         Nothing) <> 0 Then
                    Me._errorInfo = New ErrorInfo With {
                        .ErrorMessage = _session.strErrorMessage,
                        .ErrorNumber = _session.lErrorCode
                    }
                ElseIf oTPRHeaderPkt.BreakOutPacket(strRspHeaderPkt) <> 0 Then
                    Me._errorInfo = New ErrorInfo With {
                        .ErrorMessage = oTPRHeaderPkt.strErrorMessage,
                        .ErrorNumber = oTPRHeaderPkt.lErrorCode
                    }
                Else
                    ' The reply header's type decides the outcome; only a certificate validation
                    ' reply can set success to 0.
                    Select Case oTPRHeaderPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                            Me._errorInfo = New ErrorInfo()
                            'Server had an error
                            If _session.BreakoutErrorMessage(strRspPayload, strErrorMsg) <> 0 Then
                                Me._errorInfo.ErrorMessage = _session.strErrorMessage
                                Me._errorInfo.ErrorNumber = _session.lErrorCode
                            Else
                                Me._errorInfo.ErrorNumber = oTPRHeaderPkt.lPktErrorCode()
                                Me._errorInfo.ErrorMessage = strErrorMsg
                            End If

                            ' Code and message pass through the session's PayRouter error filter
                            ' before being stored for callers.
                            _session.FilterPayRouterError(Me._errorInfo.ErrorNumber, Me._errorInfo.ErrorMessage, Me._errorInfo.ErrorNumber, Me._errorInfo.ErrorMessage)

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                            Me._errorInfo = New ErrorInfo With {
                                    .ErrorMessage = "Connection to PayRouter closed",
                                    .ErrorNumber = ERRNO_GENERAL_TERMINATE
                                }

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CERTIFICATEVALIDATION
                            success = BreakOutPayload(strRspPayload)

                        Case Else
                            Me._errorInfo = New ErrorInfo With {
                                .ErrorMessage = "Got unexpected packet from PayRouter",
                                .ErrorNumber = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            }
                    End Select
                End If
            End If

            ' A failure from any branch above is logged here once.
            If success = 1 Then
                TPRClientLog.LogErrorCodeAndMsg(_errorInfo.ErrorNumber, _errorInfo.ErrorMessage)
            End If

            Return success

        Catch ex As Exception
            ' Exceptions, including one from BreakOutPayload's conversion, become a trapped-error
            ' result of 1.
            Me._errorInfo = New ErrorInfo With {
                .ErrorMessage = "PrClientCertificateValidation.ProcessCertificateValidation() Failed - " + ex.Message,
                .ErrorNumber = ERRNO_GENERAL_TRAPPEDERROR
            }
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Returns a new empty ErrorInfo while no failure has occurred; otherwise it returns GetCopy of
    ''' the stored one.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo
        Get
            If Me._errorInfo Is Nothing Then
                Return New ErrorInfo()
            Else
                Return Me._errorInfo.GetCopy()
            End If
        End Get
    End Property

    ''' <summary>
    ''' Read after a 0 result; PrClientCertificateConfiguration passes it to the config update.
    ''' </summary>
    Public ReadOnly Property AId As Integer
        Get
            Return Me._aid
        End Get
    End Property

End Class
