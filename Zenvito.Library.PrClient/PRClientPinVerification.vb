Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption

''' <summary>
''' Handles one request and reply for verifying a PIN over a PRClientSession that is logged in.
''' Callers set Session first and then call VerifyPin or VerifyFuelCardPin. On a return of 0 they
''' read lResponseCode; on a return of 1 they read strErrorMessage and lErrorCode.
''' </summary>
Public Class PRClientPinVerification

    ''' <summary>
    ''' Outcome decoded from the first field of the reply. It is only meaningful after a call
    ''' returned 0, because failures leave the previous value in place.
    ''' </summary>
    Public Enum PRPINVERIFY_RESPONSECODE
        PRPINVERIFY_RC_PINCORRECT = 0
        PRPINVERIFY_RC_PININCORRECT = 1
        PRPINVERIFY_RC_PINBYPASSED = 2
        PRPINVERIFY_RC_PINTIMEOUT = 3
        PRPINVERIFY_RC_PINCANCELLED = 4
    End Enum

    ''' <summary>
    ''' Number of CSV fields in a request, chosen by the session's negotiated protocol version.
    ''' Version 4.1 and later adds a message ID as a seventh field.
    ''' </summary>
    Private Enum RequestFieldCount
        FieldCount_v40 = 6
        FieldCount_v41 = 7
    End Enum

    ''' <summary>
    ''' Response field counts per protocol version; the parsing in BreakOutPayload reads only the
    ''' first field whatever the version.
    ''' </summary>
    Private Enum ResponseFieldCount
        FieldCount_v40 = 1
        FieldCount_v41 = 2
    End Enum

    Const FLD_REQ_CNT As Short = 6
    Const FLD_RSP_CNT As Short = 1

    ''' <summary>
    ''' Positions of each request field in the CSV record. FLD_REQ_MESSAGEID is index 6, so it only
    ''' fits the seven-field v4.1 layout.
    ''' </summary>
    Const FLD_REQ_NUMATTEMPTS As Short = 0
    Const FLD_REQ_MINPINLEN As Short = 1
    Const FLD_REQ_MAXPINLEN As Short = 2
    Const FLD_REQ_PINHASH As Short = 3
    Const FLD_REQ_PINBYPASSALLOWED As Short = 4
    Const FLD_REQ_PINTIMEOUT As Short = 5
    Const FLD_REQ_MESSAGEID As Short = 6

    ''' <summary>
    ''' Positions in the response record; only the response code at index 0 is read here.
    ''' </summary>
    Const FLD_RSP_RESPONSECODE As Short = 0
    Const FLD_RSP_PININFO As Short = 1

    Const PINBYPASS_YES As String = "Y"
    Const PINBYPASS_NO As String = "N"

    ''' <summary>
    ''' Single-letter codes that the reply's first field starts with; BreakOutPayload maps each one
    ''' to exactly one PRPINVERIFY_RESPONSECODE value.
    ''' </summary>
    Const RC_PINCORRECT As String = "A"
    Const RC_PININCORRECT As String = "D"
    Const RC_PINBYPASSED As String = "B"
    Const RC_PINTIMEOUT As String = "T"
    Const RC_PINCANCELLED As String = "C"

    ''' <summary>
    ''' Last error reported by any method of this instance. Each failure overwrites both the message
    ''' and the code, and a success does not clear them.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Integer
    ''' <summary>
    ''' Holds the decoded result of the most recent successful BreakOutPayload.
    ''' </summary>
    Private m_lResponseCode As PRPINVERIFY_RESPONSECODE

    ''' <summary>
    ''' Must be assigned through Session before any verification call. A Nothing session is reported
    ''' as a communications error rather than thrown.
    ''' </summary>
    Private _session As PRClientSession

    ''' <summary>
    ''' Sends a PIN-verify request carrying a PIN hash supplied by the caller and waits for the
    ''' reply. Returns 0 when a recognised response code was decoded, and 1 otherwise. The steps
    ''' are: guard checks on the session, build the CSV payload, add a header packet in front, send
    ''' and receive, parse the reply header, then dispatch on the reply's packet type.
    ''' </summary>
    Public Function VerifyPin _
            (
                lEntryAttempts As Integer,
                lMinPinlENgth As Integer,
                lMaxPinLength As Integer,
                strPinHash As String,
                bAllowPinByPass As Boolean,
                lPinEntryTimeout As Integer
            ) As Integer

        Dim lRc As Integer
        Dim lPktType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE

        Dim strSmPkt As String = ""
        Dim strPayload As String = ""
        Dim strSmRespPkt As String = ""
        Dim strRespPayload As String = ""

        Dim smHdrPkt As TPRHeaderPkt

        Try

            ' Start at failure, so that every branch that does not reach a successful
            ' BreakOutPayload returns 1 and triggers the local log below.
            lRc = 1
            ' The header is created before the session guards. The guards run in order (session
            ' exists, client logged in, connection intact), and only the first one that fails sets
            ' the error.
            smHdrPkt = New TPRHeaderPkt(_session)

            ' Send the message to PayRouter
            ' -----------------------------

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf (_session.IsClientLoggedIn() = False) Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            Else

                ' On a nonzero result BuildPayload has already set the error fields, so nothing is
                ' sent and lRc stays 1.
                If BuildPayload _
                      (
                            lEntryAttempts, lMinPinlENgth, lMaxPinLength,
                            strPinHash, bAllowPinByPass, lPinEntryTimeout,
                            strPayload
                      ) = 0 Then

                    lPktType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY

                    ' Send packet to Payrouter
                    ' ------------------------

                    smHdrPkt.lPacketType = lPktType
                    ' The header carries the payload length, so it must be set from the finished
                    ' payload before BuildPacket runs.
                    smHdrPkt.lPayLoadLength = Len(strPayload)
                    smHdrPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    ' A single attempt; nothing in this method resends the request.
                    smHdrPkt.lAttempt = 1
                    smHdrPkt.lPktErrorCode = 0
                    smHdrPkt.strClientId = _session.GetCurrentClientID()
                    smHdrPkt.strMerchantId = _session.GetCurrentMerchantID()

                    ' Serialises the header into strSmPkt. The header and payload strings are then
                    ' sent joined together as one message.
                    If smHdrPkt.BuildPacket(strSmPkt, False) <> 0 Then
                        m_strErrorMessage = smHdrPkt.strErrorMessage
                        m_lErrorCode = smHdrPkt.lErrorCode
                    Else
                        ' Waits for a reply or for the general timeout, and returns the reply
                        ' header and payload separately. The final Boolean is True only when the
                        ' session's operating mode is TCP/IP.
                        If _session.SendAndReceive _
                            (
                                TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY,
                                TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL,
                                strSmPkt & strPayload,
                                strSmRespPkt,
                                strRespPayload,
                                CType(Iif(_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS, True, False), Boolean), Nothing _
                            ) <> 0 Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                        ElseIf smHdrPkt.BreakOutPacket(strSmRespPkt) <> 0 Then
                            m_strErrorMessage = smHdrPkt.strErrorMessage
                            m_lErrorCode = smHdrPkt.lErrorCode
                        Else
                            ' The reply type decides the outcome: an error packet, a terminate
                            ' notice, the matching PIN-verify reply, or anything else, which is
                            ' treated as unexpected.
                            Select Case smHdrPkt.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    ' Extracts the error text from the reply payload. If that
                                    ' extraction fails, the session's error replaces it; otherwise
                                    ' the code is taken from the reply header.
                                    If _session.BreakoutErrorMessage(strRespPayload, m_strErrorMessage) <> 0 Then
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        m_lErrorCode = smHdrPkt.lPktErrorCode
                                    End If
                                    ' Passes the code and message through the session's filter and
                                    ' writes the filtered pair back into the same fields.
                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                                ' Only this branch can return 0, and only when BreakOutPayload
                                ' recognises the response code. An unknown code still returns 1
                                ' and is logged.
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY
                                    ' Got the response expected
                                    lRc = BreakOutPayload(strRespPayload)
                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If

                ' If anything failed along this path log error msg locally
                ' --------------------------------------------------------

                If lRc = 1 Then
                    ' We got an error returned. Write the error details to the local log
                    ' ------------------------------------------------------------------
                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                End If

            End If

        Catch exp As Exception
            ' Any exception is turned into a trapped-error code carrying the exception text, and 1
            ' is returned instead of the exception propagating.
            m_strErrorMessage = "PRClientPinVerification.VerifyPin() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRc = 1
        End Try

        Return lRc

    End Function

    ''' <summary>
    ''' Performs the same exchange as VerifyPin, except that the PIN hash is produced locally. A PIN
    ''' is obtained for the card number through TPrFuelPin, hashed with SHA-1, and that hash is
    ''' placed in the request.
    ''' </summary>
    Public Function VerifyFuelCardPin _
            (
                strCardNumber As String,
                lEntryAttempts As Integer,
                lMinPinlENgth As Integer,
                lMaxPinLength As Integer,
                bAllowPinByPass As Boolean,
                lPinEntryTimeout As Integer
            ) As Integer

        Dim lRc As Integer
        Dim lPktType As TPRHeaderPkt.PRHEADERPKT_PACKETTYPE

        Dim strSmPkt As String = ""
        Dim strPayload As String = ""

        Dim strSmRespPkt As String = ""
        Dim strRespPayload As String = ""

        Dim smHdrPkt As TPRHeaderPkt

        Dim objTransInfo As PRClientTransInfo
        Dim objFuelPin As TPrFuelPin
        Dim objHash As Hash
        Dim strPinHash As String = ""

        Try

            lRc = 1
            smHdrPkt = New TPRHeaderPkt(_session)
            ' These helpers are created before the session guards, so they exist even on the
            ' early-failure paths that never use them.
            objTransInfo = New PRClientTransInfo
            objFuelPin = New TPrFuelPin
            objHash = New Hash

            ' Send the message to PayRouter
            ' -----------------------------

            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            ElseIf (_session.IsClientLoggedIn() = False) Then
                m_strErrorMessage = "Client not currently logged into PayRouter"
                m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
            ElseIf _session.IsConnectionIntact("") <> 0 Then
                m_strErrorMessage = _session.strErrorMessage
                m_lErrorCode = _session.lErrorCode
            Else

                ' The card number goes to GetPin in the PAN field, and the PIN obtained is read
                ' back from strPin of the same object.
                objTransInfo.strPan = strCardNumber

                ' A failure here, or in the hashing step that follows, skips building and sending
                ' the payload. lRc stays at 1, so the error is logged below.
                If objFuelPin.GetPin(objTransInfo, TPrFuelPin.PRPIN_ALGORITHM.PRPIN_AL_GARVOTIX) <> 0 Then
                    m_strErrorMessage = objFuelPin.strErrorMessage
                    m_lErrorCode = objFuelPin.lErrorCode

                ElseIf objHash.GenerateHash(Hash.HashType.SHA1, objTransInfo.strPin, strPinHash) <> 0 Then
                    m_strErrorMessage = objHash.ErrorInformation.ErrorMessage
                    ' Fixed error code for a hashing failure; the message comes from the Hash
                    ' object's error information.
                    m_lErrorCode = 30037

                ElseIf BuildPayload _
                      (
                            lEntryAttempts, lMinPinlENgth, lMaxPinLength,
                            strPinHash, bAllowPinByPass, lPinEntryTimeout,
                            strPayload
                      ) = 0 Then

                    lPktType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY

                    ' Send packet to Payrouter
                    ' ------------------------

                    smHdrPkt.lPacketType = lPktType
                    smHdrPkt.lPayLoadLength = Len(strPayload)
                    smHdrPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                    smHdrPkt.lAttempt = 1
                    smHdrPkt.lPktErrorCode = 0
                    smHdrPkt.strClientId = _session.GetCurrentClientID()
                    smHdrPkt.strMerchantId = _session.GetCurrentMerchantID()

                    If smHdrPkt.BuildPacket(strSmPkt, False) <> 0 Then
                        m_strErrorMessage = smHdrPkt.strErrorMessage
                        m_lErrorCode = smHdrPkt.lErrorCode
                    Else
                        If _session.SendAndReceive _
                            (
                                TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY,
                                TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL,
                                strSmPkt & strPayload,
                                strSmRespPkt,
                                strRespPayload,
                                CType(Iif(_session.Parameters.lOperatingMode = PRClientParms.PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS, True, False), Boolean), Nothing _
                            ) <> 0 Then
                            m_strErrorMessage = _session.strErrorMessage
                            m_lErrorCode = _session.lErrorCode
                        ElseIf smHdrPkt.BreakOutPacket(strSmRespPkt) <> 0 Then
                            m_strErrorMessage = smHdrPkt.strErrorMessage
                            m_lErrorCode = smHdrPkt.lErrorCode
                        Else
                            ' Reply dispatch is identical to VerifyPin: only a PIN-verify reply
                            ' that BreakOutPayload accepts gives a return of 0.
                            Select Case smHdrPkt.lPacketType
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                    If _session.BreakoutErrorMessage(strRespPayload, m_strErrorMessage) <> 0 Then
                                        m_strErrorMessage = _session.strErrorMessage
                                        m_lErrorCode = _session.lErrorCode
                                    Else
                                        m_lErrorCode = smHdrPkt.lPktErrorCode
                                    End If

                                    _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                    m_strErrorMessage = "Connection to PayRouter closed"
                                    m_lErrorCode = ERRNO_GENERAL_TERMINATE
                                Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY
                                    ' Got the response expected
                                    lRc = BreakOutPayload(strRespPayload)
                                Case Else
                                    m_strErrorMessage = "Got unexpected packet from PayRouter"
                                    m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                            End Select
                        End If
                    End If
                End If

                ' If anything failed along this path log error msg locally
                ' --------------------------------------------------------

                If lRc = 1 Then
                    ' We got an error returned. Write the error details to the local log
                    ' ------------------------------------------------------------------
                    TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
                End If

            End If

        Catch exp As Exception
            ' Exceptions from any step, including getting the PIN and hashing it, end here with
            ' the trapped-error code and a return of 1.
            m_strErrorMessage = "PRClientPinVerification.VerifyFuelCardPin() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRc = 1
        End Try

        Return lRc

    End Function

    ''' <summary>
    ''' Builds the CSV request body into strPayload and returns 0 on success. The field layout
    ''' depends on the session's protocol version, so _session must be set; both callers check this
    ''' before calling.
    ''' </summary>
    Private Function BuildPayload _
            (
                lAttempts As Integer,
                lMinPinLen As Integer,
                lMaxPinLen As Integer,
                strPinHash As String,
                bAllowPinByPass As Boolean,
                lPinTimeout As Integer,
                ByRef strPayload As String
            ) As Integer

        Dim lRc As Integer
        Dim strFields(-1) As String
        Dim lFieldCount As Integer = 0

        Try

            ' Stays 1 unless CSVRecord succeeds, so an exception or a build failure returns 1 with
            ' the error fields set.
            lRc = 1

            ' For a v4.1 or later session lFieldCount becomes 7; otherwise it becomes 6.
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_1 Then
                lFieldCount = RequestFieldCount.FieldCount_v41
            Else
                lFieldCount = RequestFieldCount.FieldCount_v40
            End If

            ' ReDim takes the upper bound, so count minus one gives slots 0 to 6 for v4.1 and
            ' slots 0 to 5 for v4.0.
            ReDim strFields(lFieldCount - 1)

            strPayload = ""
            ' Numbers are written as plain text. For example, attempts 3, lengths 4 and 12, bypass
            ' True and timeout 30 give the fields "3", "4", "12", the hash, "Y" and "30".
            strFields(FLD_REQ_NUMATTEMPTS) = CStr(lAttempts)
            strFields(FLD_REQ_MINPINLEN) = CStr(lMinPinLen)
            strFields(FLD_REQ_MAXPINLEN) = CStr(lMaxPinLen)
            strFields(FLD_REQ_PINHASH) = strPinHash
            strFields(FLD_REQ_PINBYPASSALLOWED) = CStr(Iif(bAllowPinByPass, PINBYPASS_YES, PINBYPASS_NO))
            strFields(FLD_REQ_PINTIMEOUT) = CStr(lPinTimeout)

            ' The seventh slot exists only in the v4.1 layout, so the same version test guards
            ' this write; the message ID is sent empty.
            If _session.Parameters.lSmProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v4_1 Then
                strFields(FLD_REQ_MESSAGEID) = ""
            End If

            ' CSVRecord joins exactly lFieldCount fields. If it fails, the failure is reported
            ' with a code specific to PIN verification.
            If New CSVRecord().BuildPacket(strFields, lFieldCount, strPayload) <> 0 Then
                m_strErrorMessage = "Failed building pin verification request packet"
                m_lErrorCode = ERRNO_PRPINVERIFY_FAILEDBUILDPACKET
            Else
                lRc = 0
            End If

        Catch exp As Exception
            m_strErrorMessage = "PRClientPinVerification.BuildPayload() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRc = 1
        End Try

        Return lRc

    End Function

    ''' <summary>
    ''' Decodes a PIN-verify reply payload into lResponseCode. Returns 0 only for one of the five
    ''' known codes, and 1 for an empty payload, an unknown code or an exception.
    ''' </summary>
    Public Function BreakOutPayload(ByRef strPayload As String) As Integer

        Dim lRc As Integer

        Try

            Dim objCsvRcd As New CSVRecord
            Dim strFields(-1) As String
            Dim lFieldCount As Integer = 0
            Dim strRespCode As String

            lRc = 1

            ' An empty payload is rejected up front; Exit Try jumps to the return with lRc still
            ' 1.
            If Len(strPayload) = 0 Then
                m_strErrorMessage = "Failed breaking out pin verification response payload packet"
                m_lErrorCode = ERRNO_PRPINVERIFY_BREAKOUTPAYLOAD
                Exit Try
            End If

            ' If the array is still empty after this call, reading field 0 below throws and the
            ' Catch reports a trapped error.
            objCsvRcd.BreakOutFields(strFields, lFieldCount, strPayload)

            ' Only the first character of field 0 counts, after trimming. For example, "Approved"
            ' yields "A" (PIN correct). " A" yields a space, which trims to "" and falls into the
            ' unknown-code branch.
            strRespCode = Trim(Mid(strFields(FLD_RSP_RESPONSECODE), 1, 1))
            Select Case strRespCode
                Case RC_PINCORRECT
                    m_lResponseCode = PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINCORRECT
                    lRc = 0

                Case RC_PININCORRECT
                    m_lResponseCode = PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PININCORRECT
                    lRc = 0

                Case RC_PINBYPASSED
                    m_lResponseCode = PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINBYPASSED
                    lRc = 0

                Case RC_PINTIMEOUT
                    m_lResponseCode = PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINTIMEOUT
                    lRc = 0

                Case RC_PINCANCELLED
                    m_lResponseCode = PRPINVERIFY_RESPONSECODE.PRPINVERIFY_RC_PINCANCELLED
                    lRc = 0

                ' An unrecognised code leaves lResponseCode at its previous value and returns 1.
                Case Else
                    m_strErrorMessage = "Unknown response code in pin verification response payload packet"
                    m_lErrorCode = ERRNO_PRPINVERIFY_UNKNOWNRESPONSECODE
            End Select

        Catch exp As Exception
            ' Exceptions from splitting or indexing the fields are reported with the trapped-error
            ' code.
            m_strErrorMessage = "PRClientPinVerification.BreakoutPayload() Failed - " & exp.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lRc = 1
        End Try

        Return lRc

    End Function

    ''' <summary>
    ''' Error text from the last failure in any method. It remains after a later success, because
    ''' nothing clears it.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get
            Return m_strErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' Numeric code set alongside strErrorMessage on every failure path.
    ''' </summary>
    Public ReadOnly Property lErrorCode() As Integer
        Get
            Return m_lErrorCode
        End Get
    End Property

    ''' <summary>
    ''' Valid only after a verification call or BreakOutPayload returned 0.
    ''' </summary>
    Public ReadOnly Property lResponseCode() As PRPINVERIFY_RESPONSECODE
        Get
            Return m_lResponseCode
        End Get
    End Property

    ''' <summary>
    ''' The session used for login state, connection checks, protocol version, client and merchant
    ''' IDs, and transport. A different one can be assigned between calls.
    ''' </summary>
    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property


End Class
