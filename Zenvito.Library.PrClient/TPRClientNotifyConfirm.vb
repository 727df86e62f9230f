' Sends a notify-confirm request to PayRouter over a client session that is already logged in, and
' checks the reply. Notify first validates the session. BuildPayload then encodes the confirm
' type, the auth code and, from protocol v4.5, the auth message as a CSV record. Notify prefixes a
' request header and calls SendAndReceive, and the reply header decides the outcome. Every path
' runs through one exit block, which logs the stored error code and message when the result is
' failure, and strErrorMessage and lErrorCode then describe that failure.
Option Explicit On
Option Strict Off

Imports Zenvito.Library.Common

''' <summary>
''' This class implements notify confirm functionality to buide
''' the notify confirm packs and communicate with the Payment
''' Host.
''' </summary>
Public Class TPRClientNotifyConfirm

#Region "Private constants"

    ' Different types of payload for request packets
    Private Enum FieldCount
        ''' <summary>
        ''' Each value is used directly as the payload field count and to size the field array: two
        ''' fields before protocol v4.5, three from v4.5 on.
        ''' </summary>
        fldCountRequestv44 = 2
        fldCountRequestv45 = 3
    End Enum

    ' Fields in the request packets
    Private Const FLDID_REQ_CONFIRMTYPE As Short = 0
    Private Const FLDID_REQ_AUTHCODE As Short = 1
    Private Const FLDID_REQ_AUTHMESSAGE As Short = 2

    ' Notification confirm types
    Private Const CONFIRMTYPE_AUTHORISED As String = "A"
    Private Const CONFIRMTYPE_CANCELLED As String = "C"
    Private Const CONFIRMTYPE_DECLINED As String = "D"

#End Region

    ''' <summary>
    ''' Public selector passed to Notify; BuildPayload maps it to the one-letter codes defined
    ''' above.
    ''' </summary>
    Enum PRNOTIFYCONFIRM_CONFIRMTYPE
        PRNOTIFYCONFIRM_CT_AUTHORISED
        PRNOTIFYCONFIRM_CT_CANCELLED
        PRNOTIFYCONFIRM_CT_DECLINED
    End Enum

#Region "Declarations"

    ''' <summary>
    ''' Hold the last failure for the read-only properties; a successful call does not clear them.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer = 0
    Private _session As PRClientSession

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns 0 when PayRouter answers with a notify-confirm packet and 1 otherwise, leaving the
    ''' reason in strErrorMessage and lErrorCode.
    ''' </summary>
    Public Function Notify(ByVal lConfirmType As PRNOTIFYCONFIRM_CONFIRMTYPE,
                            ByVal strAuthCode As String, ByVal strAuthMessage As String) As Integer

        Dim strPacket As String = ""
        Dim strOutPayLoad As String = "", strInPayload As String = ""
        Dim strError As String = ""

        Try

            ' Set to failure first, so every jump to error_exit ahead of the success case reports
            ' 1.
            Notify = 1

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
                GoTo error_exit
            ElseIf Not _session.IsClientLoggedIn() Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                GoTo error_exit
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo error_exit
            End If

            ' BuildPayload fills in the error fields itself when it fails.
            If BuildPayload(strOutPayLoad, lConfirmType, strAuthCode, strAuthMessage) <> 0 Then GoTo error_exit

            ' Goes straight to ApplicationLog, so this line is written whatever TPRClientLog's
            ' enabled flag says.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Information, String.Format("In TPRClientNotifyConfirm.Notify:strOutPayload: '{0}'", strOutPayLoad), 0, Nothing, -1)

            Dim oHeader As New TPRHeaderPkt(_session)

            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM
            ' The header carries the payload length, and the header and payload are sent as one
            ' concatenated string.
            oHeader.lPayLoadLength = Len(strOutPayLoad)
            oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            oHeader.lAttempt = 1
            oHeader.lPktErrorCode = 0
            oHeader.strClientId = _session.GetCurrentClientID
            oHeader.strMerchantId = _session.GetCurrentMerchantID

            If oHeader.BuildPacket(strPacket, False) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                GoTo error_exit
            End If

            ' The flag passed is True only in TCP/IP operating mode. strError receives error text
            ' that the encrypted-packet branch below uses.
            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, strPacket & strOutPayLoad, strInPayload, strError, CBool(IIf(_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS, True, False)), Nothing) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                GoTo error_exit
            End If

            'break out  header from packet received if any

            If oHeader.BreakOutPacket(strInPayload) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                GoTo error_exit
            End If

            ' The reused header now describes the reply. An encrypted-type reply counts as a
            ' failure: its code comes from the header and its text from SendAndReceive, both run
            ' through FilterPayRouterError. Only a notify-confirm reply counts as success.
            Select Case oHeader.lPacketType
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ENCRYPTED
                    m_lErrorCode = oHeader.lPktErrorCode
                    m_strErrorMessage = strError
                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                    GoTo error_exit
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                    GoTo error_exit
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMNOTIFYCONFIRM
                    ' good packet exit with success status
                    Notify = 0
                    GoTo error_exit

                Case Else
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    GoTo error_exit
            End Select

error_exit:
            ' The success case also jumps here, so logging is gated on the result.
            If Notify = 1 Then
                Call TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientDccPrompt.Notify() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Call TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Notify = 1
        End Try

    End Function

    ''' <summary>
    ''' Returns 0 with strOutPayload set, or 1 only when an exception is trapped. For example, a
    ''' v4.4 session that is authorised with code "123" gives the fields {"A","123"}, encoded with
    ''' count 2. At v4.5 a third field holds strAuthMessage.
    ''' </summary>
    Private Function BuildPayload(ByRef strOutPayload As String, ByVal lConfirmType As PRNOTIFYCONFIRM_CONFIRMTYPE, ByVal strAuthCode As String,
                            ByVal strAuthMessage As String) As Long

        Try
            BuildPayload = 1
            Dim lFieldCount As Integer = 0

            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_5 Then
                lFieldCount = FieldCount.fldCountRequestv45
            Else
                lFieldCount = FieldCount.fldCountRequestv44
            End If

            ' The upper bound is the count minus one, which gives exactly two or three elements.
            Dim vNotifyConfData(lFieldCount - 1) As String
            Dim ocsv As New CSVRecord

            Select Case lConfirmType
                Case PRNOTIFYCONFIRM_CONFIRMTYPE.PRNOTIFYCONFIRM_CT_AUTHORISED
                    vNotifyConfData(FLDID_REQ_CONFIRMTYPE) = CONFIRMTYPE_AUTHORISED
                Case PRNOTIFYCONFIRM_CONFIRMTYPE.PRNOTIFYCONFIRM_CT_DECLINED
                    vNotifyConfData(FLDID_REQ_CONFIRMTYPE) = CONFIRMTYPE_DECLINED
                ' Cancelled and any unlisted value both map to C.
                Case Else
                    vNotifyConfData(FLDID_REQ_CONFIRMTYPE) = CONFIRMTYPE_CANCELLED
            End Select

            vNotifyConfData(FLDID_REQ_AUTHCODE) = strAuthCode
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_5 Then
                vNotifyConfData(FLDID_REQ_AUTHMESSAGE) = strAuthMessage
            End If

            ocsv.BuildPacket(vNotifyConfData, lFieldCount, strOutPayload)
            BuildPayload = 0

        Catch ex As Exception
            m_strErrorMessage = "PRClientDccPrompt.BuildPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPayload = 1
        End Try

    End Function

#End Region

#Region "Public Properties"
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
    ''' Must be set before Notify is called; while it is Nothing, Notify fails with the comms-object
    ''' error.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(ByVal Value As PRClientSession)
            _session = Value
        End Set
    End Property

#End Region

End Class
