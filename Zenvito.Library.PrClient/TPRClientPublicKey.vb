' Requests the current public encryption key from PayRouter and copies the reply into a
' TPrEncryptionKeyFile. GetPublicKey builds a request header with a one-character placeholder
' payload, sends it through the parent session and acts on the reply's header type. For a
' public-key reply, BreakOutPayLoad splits the CSV payload into key, index, expiry date and, when
' present, key size. Both methods return 0 on success and 1 on failure, recording the reason in
' strErrorMessage and lErrorCode.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Friend Class TPRClientPublicKey

#Region "Declarations"

    ' Count of fields in payload for responses
    Private Const FLDCNT_RESPPKT_v33 As Short = 3
    Private Const FLDCNT_RESPPKT As Short = 4

    ' Fields in the response packets
    Private Const FLDID_KEY As Short = 0
    Private Const FLDID_INDEX As Short = 1
    Private Const FLDID_EXPDATE As Short = 2
    ''' <summary>
    ''' Key size is read only when the reply has at least four fields.
    ''' </summary>
    Private Const FLDID_KEYSIZE As Short = 3

    ' Internal error message and error code
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer

    Private _session As PRClientSession  'This is the referenced parent object reference
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' A Nothing session is logged and left unset; a later GetPublicKey call then fails through its
    ''' exception handler with the trapped-error code.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)
        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Error, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            _session = session
        End If

    End Sub

    ''' <summary>
    ''' bSessionDeclined changes only the packet type given to SendAndReceive, while the header
    ''' still says public key. bSmRequest goes to header building, to the send, and to the
    ''' protocol-version choice in BreakOutPayLoad. Merchant and client IDs default to empty.
    ''' </summary>
    Public Function GetPublicKey(ByRef oKeyFile As TPrEncryptionKeyFile, ByVal bSessionDeclined As Boolean,
                                 Optional ByVal strMerchantId As String = "", Optional ByVal strClientID As String = "", Optional ByVal bSmRequest As Boolean = False) As Integer

        Dim strPacket As String = "", strOutPayload As String = "", strInPayload As String = "", strD As String = ""

        Try

            GetPublicKey = 1

            Dim oHeader As New TPRHeaderPkt(_session)

            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY
            oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
            oHeader.lAttempt = 1
            oHeader.lPktErrorCode = 0
            oHeader.strClientId = strClientID
            oHeader.strMerchantId = strMerchantId

            'note this packet has an empty payload but have to load size for error checking to work
            strOutPayload = "0"
            ' Gives a length of 1 from the "0" placeholder, which is sent after the header.
            oHeader.lPayLoadLength = Len(strOutPayload)

            If oHeader.BuildPacket(strPacket, bSmRequest) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                Return 1
            End If

            ' strD receives the reply data that both the error branch and the public-key branch
            ' parse.
            If _session.SendAndReceive(CInt(IIf(bSessionDeclined, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEYSESSIONDECLINED, TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY)), TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PUBLICKEY, strPacket & strOutPayload, strInPayload, strD, bSmRequest, Nothing) <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
                Return 1
            End If

            'break out  header from packet received if any

            If oHeader.BreakOutPacket(strInPayload) <> 0 Then
                m_strErrorMessage = oHeader.strErrorMessage
                m_lErrorCode = oHeader.lErrorCode
                Return 1
            End If

            ' An error reply takes its text from BreakoutErrorMessage and its code from the
            ' header. If that breakout fails, both come from the session instead. Either way they
            ' are then filtered, and the result stays 1.
            Select Case oHeader.lPacketType
                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                    If _session.BreakoutErrorMessage(strD, m_strErrorMessage) <> 0 Then
                        m_strErrorMessage = _session.strErrorMessage
                        m_lErrorCode = _session.lErrorCode
                    Else
                        m_lErrorCode = oHeader.lPktErrorCode
                    End If

                    ' Filter any PayRouter error code to a payment host aligned code
                    Call _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                    GoTo GetPublicKey_exit

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                    m_strErrorMessage = "Connection to PayRouter closed"
                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                    Return 1

                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PUBLICKEY
                    ' Success here depends only on the payload breakout.
                    GetPublicKey = BreakOutPayLoad(strD, oKeyFile, bSmRequest)
                    GoTo GetPublicKey_exit

                Case Else
                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                    Return 1
            End Select

GetPublicKey_exit:


        Catch ex As Exception
            m_strErrorMessage = "TPRClientPublicKey.GetPublicKey() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
        End Try

    End Function

    Private Function BreakOutPayLoad(ByVal strPayLoad As String, ByRef oKeyFile As TPrEncryptionKeyFile, ByVal bSmRequest As Boolean) As Integer

        Dim strPayLoadFields(0) As String
        Dim nCount As Short

        Try

            BreakOutPayLoad = 1

            ' Get the correct protocol version
            Dim version As ProtocolVersion.SupportedVersions

            ' Picks the SM or PR protocol version to match the link the request used.
            If bSmRequest Then
                version = _session.Parameters.lSmProtocolVersion.Version
            Else
                version = _session.Parameters.lPrProtocolVersion.Version
            End If

            Dim ocsv As New CSVRecord

            ' break out response packet based on the number of fields in the response
            ' packet from the Payrouter.

            If ocsv.BreakOutFields(strPayLoadFields, nCount, strPayLoad) <> 0 Then
                m_strErrorMessage = "Failed breaking out public key response packet."
                m_lErrorCode = ERRNO_PRPUBLICKEY_BREAKOUTFIELDS
                Exit Function
            ElseIf (version = ProtocolVersion.SupportedVersions.v3_3) And (nCount < 3) Or (version > 0 And nCount < 4) Then
                m_strErrorMessage = "Invalid number of fields in public key response packet."
                m_lErrorCode = ERRNO_PRPUBLICKEY_INVALINUMFIELDS
                Exit Function
            End If

            oKeyFile.strKey = strPayLoadFields(FLDID_KEY)
            oKeyFile.lKeyIndex = TextUtils.ConvertToInt(strPayLoadFields(FLDID_INDEX))
            ' The expiry must be eight digits, read as year (characters 1-4), month (5-6) and day
            ' (7-8) for DateSerial. Anything else fails, and the raw field is logged as an error.
            If Not (Len(strPayLoadFields(FLDID_EXPDATE)) = 8) Or Not IsNumeric(strPayLoadFields(FLDID_EXPDATE)) Then
                m_strErrorMessage = "Invalid key expiry date in public key response packet."
                m_lErrorCode = 30203
                TPRClientLog.Logit(strPayLoadFields(FLDID_EXPDATE), True)
                Exit Function
            End If

            oKeyFile.dtKeyExpiryDate = DateSerial(TextUtils.ConvertToInt(Mid(strPayLoadFields(FLDID_EXPDATE), 1, 4)),
                                                TextUtils.ConvertToInt(Mid(strPayLoadFields(FLDID_EXPDATE), 5, 2)),
                                                TextUtils.ConvertToInt(Mid(strPayLoadFields(FLDID_EXPDATE), 7, 2)))

            ' A three-field reply leaves lKeySize unchanged.
            If nCount >= 4 Then
                oKeyFile.lKeySize = TextUtils.ConvertToInt(strPayLoadFields(FLDID_KEYSIZE))
            End If

            BreakOutPayLoad = 0

        Catch ex As Exception
            m_strErrorMessage = "TPRClientPublicKey.BreakOutPayLoad() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return 1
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

#End Region

End Class
