' Runs the EMV message exchange with SmartManager through the PayRouter session, and two offline
' helpers of the partial TPROfflineTransaction class. HandleEmvRequestAndResponse works in one
' order: build a typed payload, build a header that carries the payload length, agree a secure
' channel, then send both as one string. It checks that the reply header type fits the request
' before parsing the reply into the shared PRClientTransInfo and TPRExtraPacketData objects, and
' then maps failures to fallback outcomes. PrepareTransactionObjectForCloseCard sets the response
' code and authorisation source from the entry method, the current disposition and the floor
' limit. CancelTransaction finds a stored offline record by client ID, merchant ID and transaction
' reference, then deletes it and adds a rebuilt copy marked cancelled. All three return 1 on
' failure and leave the failure text and number in m_strErrorMessage and m_lErrorCode.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Localisation

Partial Friend Class TPROfflineTransaction
	'Routine error variables

    Private Function HandleEmvRequestAndResponse(ByVal lEmvPacketType As EMV_PACKETTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer
        ' Returns 0 on success and 1 on failure. It returns 2 when the error lets the caller move
        ' to magstripe, 3 when a pre-online request is answered with a PIN-bypass packet, and 5
        ' when the parsed reply carries the fall-forward response code.
        Dim lOutcome As Integer
        Dim oOutboundPayLoadPacket As TPRPayLoadPacket
        Dim oHeader As TPRHeaderPkt
        Dim strOutboundPayLoad As String
        Dim strOutboundHeader As String
        Dim strInboundPacket As String
        Dim strInboundPayLoad As String
        Dim lReturnCode As Integer

        ' The buffers start empty and are filled by the build, send and breakout calls below.
        strOutboundPayLoad = ""
        strOutboundHeader = ""
        strInboundPacket = ""
        strInboundPayLoad = ""

        Try

            ' Failure is the default. Only the skip case, the all-OK branch, the 3 and 5 branches
            ' and the smartcard-error fallback case overwrite it.
            lOutcome = 1

            'Is there a need to actually send a card info (EMV open card) message
            ' to SmartManager?
            If lEmvPacketType = EMV_PACKETTYPE.EMV_PT_FALLBACK AndAlso oExtraInfo.bClearFallback Then
                'Nope
                lOutcome = 0
            Else
                'Need to set up and send messages.....

                'Create the header and payload objects
                oHeader = New TPRHeaderPkt(_session)
                ' The same payload object later breaks out the reply, so its error fields describe
                ' whichever of the two steps failed.
                oOutboundPayLoadPacket = New TPRPayLoadPacket(_session)

                'Set up some generic header things
                oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                ' Each call starts a fresh request: first attempt, no packet error. Only the
                ' PIN-bypass case below turns the direction into a response.
                oHeader.lAttempt = 1
                oHeader.lPktErrorCode = 0
                ' Client and merchant IDs are read from the session on every call, so the header
                ' matches the session's current context.
                oHeader.strClientId = _session.GetCurrentClientID()
                oHeader.strMerchantId = _session.GetCurrentMerchantID()

                'Set up the specific parts of the message (header type, payload type and payload construction)
                Select Case lEmvPacketType
                    ' Open-card and add-amount reset the force-online flag to don't-force before
                    ' building, so a value left from an earlier call is not sent. The final
                    ' success check reads the flag as it stands after the reply is parsed.
                    Case EMV_PACKETTYPE.EMV_PT_OPENCARD
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_DONTFORCE
                        ' The header type is set only when the payload built with return 0. On any
                        ' other return the header is never built, and the payload object's error
                        ' is copied below.
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVOPENCARDREQUEST, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO
                        End If
                    Case EMV_PACKETTYPE.EMV_PT_ADDAMOUNT
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_DONTFORCE
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTREQUEST, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT
                        End If
                    ' Pre-online, PIN-bypass, close-card, fallback and contactless send
                    ' oTxInfo.lForceOnline as it already is.
                    Case EMV_PACKETTYPE.EMV_PT_PREONLINE
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPREONLINEREQUEST, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE
                        End If
                    ' PIN bypass goes out as a response packet. Its reply is expected as a
                    ' pre-online packet in the parsing switch further down.
                    Case EMV_PACKETTYPE.EMV_PT_PINBYPASS
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPINBYPASSRESPONSE, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS
                            oHeader.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE
                        End If
                    Case EMV_PACKETTYPE.EMV_PT_CLOSECARD
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCLOSECARDREQUEST, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE
                        End If
                    Case EMV_PACKETTYPE.EMV_PT_FALLBACK
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVFALLBACKREQUEST, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK
                        End If
					Case EMV_PACKETTYPE.EMV_PT_CONTACTESSINFO
                        lReturnCode = oOutboundPayLoadPacket.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCONTACTESSINFO, oTxInfo, strOutboundPayLoad, oExtraInfo)
                        If lReturnCode = 0 Then
                            oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO
                        End If
                End Select

                'Was a payload built without errors?
                If lReturnCode <> 0 Then
                    'Nope
                    Me.m_strErrorMessage = oOutboundPayLoadPacket.strErrorMessage
                    ' A payload build failure stops here: no header is built and nothing is sent.
                    Me.m_lErrorCode = oOutboundPayLoadPacket.lErrorCode
                Else
                    'Build the outgoing header packet
                    oHeader.lPayLoadLength = VB6Wrapper.Len(strOutboundPayLoad)
                    ' After the header builds, a secure channel is agreed, then header and payload
                    ' are sent as one string with the general SmartManager timeout. If the secure
                    ' channel step fails, no error field is set in this method. lOutcome stays 1,
                    ' and the special cases below read whatever m_lErrorCode already holds.
                    If oHeader.BuildPacket(strOutboundHeader, False) <> 0 Then
                        'Failed to build packet
                        Me.m_strErrorMessage = oHeader.strErrorMessage
                        Me.m_lErrorCode = oHeader.lErrorCode
                    Else
                        'Now we have a header and a payload, the session needs to be secured
                        If EstablishSecureSmChannel() <> 0 Then
                            'Failed to agree a shared secret
                        Else
                            'Send the request and receive the response
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_NULL, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_SMGENERAL, strOutboundHeader & strOutboundPayLoad, strInboundPacket, strInboundPayLoad, True, Nothing) <> 0 Then
                                'Failed to send/receive inbound packet
                                Me.m_strErrorMessage = _session.strErrorMessage
                                Me.m_lErrorCode = _session.lErrorCode
                            Else
                                'Extract the header from the inbound data
                                If oHeader.BreakOutPacket(strInboundPacket) <> 0 Then
                                    ' oHeader is reused for the reply, so after BreakOutPacket its
                                    ' packet type is the reply's type. On failure its error fields
                                    ' are copied.
                                    Me.m_strErrorMessage = oHeader.strErrorMessage
                                    Me.m_lErrorCode = oHeader.lErrorCode
                                Else
                                    'Was the response an error packet?
                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR Then
                                        'Yes
                                        'Extract the error message from the payload
                                        If _session.BreakoutErrorMessage(strInboundPayLoad, Me.m_strErrorMessage) <> 0 Then
                                            ' If the error text cannot be taken from the reply
                                            ' payload, the session's own error replaces it.
                                            Me.m_strErrorMessage = _session.strErrorMessage
                                            Me.m_lErrorCode = _session.lErrorCode
                                        Else
                                            ' The number comes from the reply header's packet
                                            ' error code. Either way the pair is then passed to
                                            ' FilterPayRouterError, which gets the same two fields
                                            ' as both input and output.
                                            Me.m_lErrorCode = oHeader.lPktErrorCode
                                        End If

                                        'Filter the error message so that we only display the general payrouter
                                        ' status message (so not to confuse the customer)
                                        Call _session.FilterPayRouterError(Me.m_lErrorCode, _
                                                                  Me.m_strErrorMessage, _
                                                                  Me.m_lErrorCode, _
                                                                  Me.m_strErrorMessage)
                                    Else
                                        'Has some sort of time out occured or has the connection to payrouter been broken for some reason?
                                        If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE Then
                                            'Yes
                                            Me.m_strErrorMessage = "Connection to PayRouter closed"
                                            ' A terminate packet maps to 30001. That code is not
                                            ' one of those the fallback handling below treats
                                            ' specially, so the outcome stays 1.
                                            Me.m_lErrorCode = 30001
                                        Else
                                            'Get rid of any errors from previous EMV calls
                                            lReturnCode = -1

                                            'Get the payload from the packet
                                            Select Case lEmvPacketType
                                                ' lReturnCode was set to -1 just before this switch.
                                                ' A reply whose header type does not fit the request
                                                ' therefore leaves -1 and is reported as an
                                                ' unexpected packet. For example, an open-card
                                                ' request answered with a close packet skips the
                                                ' breakout and yields
                                                ' ERRNO_GENERAL_GOTUNEXPECTEDPKT.
                                                Case EMV_PACKETTYPE.EMV_PT_OPENCARD
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVOPENCARDRESPONSE, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    End If
                                                Case EMV_PACKETTYPE.EMV_PT_ADDAMOUNT
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTRESPONSE, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    End If
                                                ' A pre-online request accepts two replies. A
                                                ' pre-online packet is parsed; a PIN-bypass packet
                                                ' is not parsed and gives lReturnCode 3, which
                                                ' becomes outcome 3.
                                                Case EMV_PACKETTYPE.EMV_PT_PREONLINE
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPREONLINERESPONSE, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    ElseIf oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPINBYPASS Then
                                                        'This is used in "fallback" scenario where the PIN was bypassed. This is for reversals
                                                        lReturnCode = 3
                                                    End If
                                                ' The PIN-bypass response is answered by a
                                                ' pre-online packet, which is parsed as a pre-online
                                                ' response.
                                                Case EMV_PACKETTYPE.EMV_PT_PINBYPASS
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPREONLINERESPONSE, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    End If
                                                Case EMV_PACKETTYPE.EMV_PT_CLOSECARD
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCLOSECARDRESPONSE, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    End If
                                                Case EMV_PACKETTYPE.EMV_PT_FALLBACK
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVFALLBACKRESPONSE, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    End If
												' Contactless info uses the same payload type for
												' the request and the reply.
												Case EMV_PACKETTYPE.EMV_PT_CONTACTESSINFO
                                                    If oHeader.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO Then
                                                        lReturnCode = oOutboundPayLoadPacket.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCONTACTESSINFO, oTxInfo, strInboundPayLoad, oExtraInfo)
                                                    End If
                                            End Select

                                            'Did we get an error?
                                            If lReturnCode = -1 Then
                                                'Yes
                                                Me.m_strErrorMessage = "Got unexpected packet from PayRouter"
                                                Me.m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                                                lOutcome = 1
                                            Else
                                                ' A breakout is treated as failed only when it
                                                ' returns 1. Any value other than -1, 1 or 3 goes on
                                                ' to the response-code check.
                                                If lReturnCode = 1 Then
                                                    'An error occured in unpacking the payload
                                                    Me.m_strErrorMessage = oOutboundPayLoadPacket.strErrorMessage
                                                    Me.m_lErrorCode = oOutboundPayLoadPacket.lErrorCode

                                                    lOutcome = 1
                                                Else
                                                    If lReturnCode = 3 Then
                                                        'This respnse is used by "fallback" scenario
                                                        lOutcome = 3
                                                    Else
                                                        ' This reads oTxInfo after the breakout call filled
                                                        ' it from the reply. A fall-forward response code
                                                        ' yields 5 instead of 0.
                                                        If oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_FALLFORWARD Then
                                                            'This is to handle when fallback is received as the response code. TransactionStart will then re-start the transaction.
                                                            lOutcome = 5
                                                        Else
                                                            'everything OK
                                                            lOutcome = 0
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

                'Error handling - special cases
                If lOutcome = 1 Then

                    'We have failed - maybe allow fallback to magstripe if possible
                    If Me.m_lErrorCode = 12100 Then
                        'Can't access sc verification 
                        lOutcome = 2
                    ElseIf (Me.m_lErrorCode = 15000 Or Me.m_lErrorCode = 30011 Or Me.m_lErrorCode = 30079) And _
                                            lEmvPacketType = EMV_PACKETTYPE.EMV_PT_FALLBACK Then
                        'We've detected smartcard error !!
                        oExtraInfo.lFallbackResponse = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                        ' Error 12100 is tested first and gives outcome 2 for every packet type,
                        ' fallback included. For a fallback request, codes 15000, 30011 and 30079
                        ' instead become success, with an authorised fallback response in
                        ' oExtraInfo. For other packet types the same codes give 2 only when
                        ' external swipe is enabled, and otherwise leave 1.
                        lOutcome = 0
                    Else
                        'are we going to allow force fallback to magstripe ??
                        If (Me.m_lErrorCode = 15000 Or Me.m_lErrorCode = 30011 Or Me.m_lErrorCode = 30079) And _
                            _session.Parameters.bExternalSwipe = True Then
                            'We've detected smartcard or visual emv failures and external swipe is enabled
                            'Next screen...
                            lOutcome = 2
                        End If
                    End If
                    ' Logging is separate from the outcome choice. With external swipe enabled,
                    ' the message is written for these codes whatever the outcome became,
                    ' including the fallback case where the outcome is already 0.
                    If (Me.m_lErrorCode = 30011 Or Me.m_lErrorCode = 30079) And _
                            _session.Parameters.bExternalSwipe = True Then
                        Call TPRClientLog.Logit("Cannot connect to SmartManager - Allowing fallback to magstripe if necessary", True)
                    ElseIf Me.m_lErrorCode = 15000 And _
                            _session.Parameters.bExternalSwipe = True Then
                        Call TPRClientLog.Logit("Smart card device not responding - Allowing fallback to magstripe if necessary", True)
                    End If
                Else
                    'we have passed OK - need to allow fallback to magstripe ???
                    If oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FALLBACKTOMAGSTRIPE Then
                        ' This is reached for outcomes 0, 3 and 5. If the force-online flag now
                        ' asks for fallback to magstripe, the outcome becomes 1 with a localised
                        ' message and ERRNO_OFFLINE_FALLBACKNOTALLOWED.
                        Me.m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSSC_FA_ERROR)
                        Me.m_lErrorCode = ERRNO_OFFLINE_FALLBACKNOTALLOWED
                        lOutcome = 1
                    End If
                End If
            End If

        Catch oExcep As System.Exception
            ' Any exception, including one from the session or packet objects, becomes
            ' ERRNO_GENERAL_TRAPPEDERROR with outcome 1. The fallback special cases above are not
            ' applied to it.
            Me.m_strErrorMessage = "TPROfflineTransaction.HandleEmvRequestAndResponse() Failed - " & oExcep.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lOutcome = 1
        End Try

        Return lOutcome
    End Function

    ''' <summary>
    ''' Sets oTxInfo's response code and authorisation source from the entry method, the current
    ''' disposition, the force-online flag and oExtraInfo's floor limit. The branches are tried in
    ''' order and the first match wins. Every branch except the first marks the source as
    ''' device-generated. It returns 0 unless an exception is caught, in which case it returns 1.
    ''' </summary>
    Private Function PrepareTransactionObjectForCloseCard(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer
        Dim lOutcome As Integer

        Try

            lOutcome = 1

            ' A card whose true entry was dipped but which is recorded with another entry method
            ' leaves oTxInfo untouched.
            If oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED And _
                oExtraInfo.lTrueDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then

                'We have tried to dip, but SM has no EMV enabled card in place...

            ElseIf oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_TAPPED And _
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_NONE And _
                    oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE Then

                'No disposition of the transaction has been made and we are tapped
                'Do offline authorisation based ont he floor limit:

                If TextUtils.ConvertToInt(oTxInfo.strSaleAmount) <= oExtraInfo.lFloorLimit Then
                    'OK going to go OFFLINE
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                    ' Only a tapped transaction with no response code and the PR-decide flag is
                    ' decided here. The sale amount string is converted to an integer and compared
                    ' inclusively, so with a floor limit of 2000 an amount of "2000" is authorised
                    ' and "2001" is referred.
                    oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
                Else
                    'Going to decline this transaction....
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                    ' Over the floor limit the result is referred, not declined.
                    oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
                End If

            ElseIf oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED Or _
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED Or _
                    oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED Then

                'This should be the ElseIf when using VisualEMV only
                'No need to do anything - just handles the case where sm99 doesn't return
                ' a disposition and visualemv is being used

                oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH

            ElseIf oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_OVERFLOORLIMIT Then

                'We are staying as online for FLBA and if amount > Floorlimit then it is automatically declined
                'or ELSE   No need to do anything - just handles the case where sm99 doesn't return
                ' a disposition and visualemv is being used

                oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                ' The over-floor-limit flag gives referred whatever the amount. This branch is
                ' reached only when no authorised, declined or referred code is already present.
                oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
            Else
                'External visualemv failure or anything else ??
                'No need to do anything - just handles the case where sm99 doesn't return
                ' a disposition and visualemv is being used

                'AMOUNT FOR THE TRANSACTION IS STILL BEING ADDED CLIENT SIDE FOR OFFLINE REPORTING PURPOSES

                'TAPPING UP, AND THEN RUNNING AN OFFLINE TXN WILL UNDERCOUNT THE
                'TAPPED UPLOAD BY THE SALE AMOUNT

                'WILL UNDERCOUNT UPLOAD TOTALS IF TA TO MANUALENTRY SWITCHING !!!

                oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED
                ' Each remaining case, such as a tapped or other transaction with no response code
                ' and no handled flag, is also referred with a device-generated source.
                oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
            End If

            ' Reached after every branch, including the first, which changes nothing.
            lOutcome = 0

        Catch oExcep As Exception
            Me.m_strErrorMessage = "TPROfflineTransaction.PrepareTransactionObjectForCloseCard() Failed - " & oExcep.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lOutcome = 1
        End Try

        Return lOutcome
    End Function

    ''' <summary>
    ''' Marks a stored offline transaction as cancelled. For a client ID ending in "-TM" it only
    ''' updates oTxInfo. Otherwise it scans the offline file for the record matching the client ID,
    ''' merchant ID and original reference, then deletes it and adds a rebuilt copy flagged
    ''' cancelled. Returns 0 on success and 1 otherwise.
    ''' </summary>
    Private Function CancelTransaction(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData) As Integer
        Dim lResult As Integer
        Dim strOfflineData As String = ""
        Dim oTransFile As TPRTransactionFile
        Dim oOfflineHeader As TPRHeaderPkt
        Dim oOfflinePayload As TPRPayLoadPacket
        Dim lNumberOfRecordsInTransFile As Integer
        Dim i As Integer
        Dim strOfflineHeader As String = ""

        Dim strOfflinePayLoad As String = ""
        Dim lHeaderType As Integer
        ' Holds the single record position passed to DeleteRecords.
        Dim lRecordsToDelete() As Integer
        Dim bFailed As Boolean
        ' Set only when the matching record is found with bTransactionCancelled False. A matching
        ' record that is already cancelled sets bFailed with error 7000 instead.
        Dim bTransactionFoundButAlreadyCancelled As Boolean
        Dim lOriginalTransRefNo As Integer

        Try

            lResult = 1
            oTransFile = New TPRTransactionFile

            oOfflineHeader = New TPRHeaderPkt(_session)
            oOfflinePayload = New TPRPayLoadPacket(_session)

            ' Kept because each candidate record is parsed into oTxInfo during the scan. The match
            ' test reads oTxInfo.lTransRefNo after that parse, so the searched-for number must be
            ' held apart.
            lOriginalTransRefNo = oTxInfo.lTransRefNo
            ' True means the offline file path is taken; the sub-terminal branch clears it.
            Dim bFail As Boolean = True
            If VB6Wrapper.Len(_session.GetCurrentClientID()) >= 3 Then
                ' The client ID's characters from position Len-2 on are compared with "-TM". The
                ' length check before it needs at least three characters. With 1-based positions,
                ' as in VB6 Mid, an ID "ABC-TM" of length 6 gives position 4 and the tail "-TM".
                If VB6Wrapper.Mid(_session.GetCurrentClientID(), (VB6Wrapper.Len(_session.GetCurrentClientID()) - 2), -1) = "-TM" Then
                    'SCO under sub terminal
                    oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN
                    oTxInfo.bTransactionCancelled = True
                    oTxInfo.strMessage = "TRANSACTION CANCELLED"
                    ' This path returns 0 without opening or changing the offline file.
                    bFail = False
                    lResult = 0
                End If
            End If
            If bFail Then
                ' A missing file at the configured location fails with
                ' ERRNO_OFFLINETX_FILENOTFOUND before anything is opened.
                If Not oTransFile.DoesTransactionFileExist(_session.Parameters.strOfflineTransFileLocation) Then
                    'No transaction file exists in root?
                    Me.m_strErrorMessage = "Offline transaction file not found"
                    Me.m_lErrorCode = ERRNO_OFFLINETX_FILENOTFOUND
                Else
                    'Open the file
                    If oTransFile.OpenTransactionFile(_session.Parameters.strOfflineTransFileLocation, True, lNumberOfRecordsInTransFile) <> 0 Then
                        'Failed to open transaction file
                        Me.m_strErrorMessage = oTransFile.strErrorMessage
                        Me.m_lErrorCode = oTransFile.lErrorCode
                    Else
                        'Read in each record looking for the one to process
                        bFailed = False
                        bTransactionFoundButAlreadyCancelled = False

                        ' Records are read in order, from 1 to the count reported when the file
                        ' was opened, and are decrypted when bOfflineEncryptTransFile is set. A
                        ' read, header split or header parse error stops the scan with bFailed
                        ' set. When the scan exits on a match, i is that record's position, which
                        ' is used later as the delete index.
                        For i = 1 To lNumberOfRecordsInTransFile
                            If oTransFile.GetNextRecord(strOfflineData, _session.Parameters.bOfflineEncryptTransFile) <> 0 Then
                                Me.m_strErrorMessage = oTransFile.strErrorMessage
                                Me.m_lErrorCode = oTransFile.lErrorCode
                                bFailed = True

                                Exit For
                            ElseIf oOfflineHeader.CheckForCSVHeader(strOfflineData, strOfflineHeader, strOfflinePayLoad, lHeaderType) <> 0 Then
                                Me.m_strErrorMessage = oOfflineHeader.strErrorMessage
                                Me.m_lErrorCode = oOfflineHeader.lErrorCode
                                bFailed = True

                                Exit For
                            ElseIf oOfflineHeader.BreakOutPacket(strOfflineHeader) <> 0 Then
                                Me.m_strErrorMessage = oOfflineHeader.strErrorMessage
                                Me.m_lErrorCode = oOfflineHeader.lErrorCode
                                bFailed = True

                                Exit For
                            Else
                                ' A record is a candidate only if its header client ID equals
                                ' oExtraInfo.strClientID and its merchant ID equals the session's
                                ' current merchant. Other records are skipped without parsing.
                                If oExtraInfo.strClientID = oOfflineHeader.strClientId And _session.GetCurrentMerchantID() = oOfflineHeader.strMerchantId Then
                                    'Possibly the one to delete - check the transaction normally
                                    If oOfflinePayload.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oTxInfo, strOfflineData, oExtraInfo) <> 0 Then
                                        Me.m_strErrorMessage = oOfflinePayload.strErrorMessage
                                        Me.m_lErrorCode = oOfflinePayload.lErrorCode
                                        bFailed = True

                                        Exit For
                                    ElseIf lOriginalTransRefNo = oTxInfo.lTransRefNo Then
                                        'Do we accept the transaction thats found ?
                                        If oTxInfo.bTransactionCancelled = True Then
                                            ' A match already flagged cancelled fails with code
                                            ' 7000 and the localised transaction-complete text, so
                                            ' a second cancel reports an error.
                                            Me.m_strErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.MSSC_TRANSACTION_COMPLETE)
                                            Me.m_lErrorCode = 7000
                                            bFailed = True
                                            Exit For
                                        Else
                                            bTransactionFoundButAlreadyCancelled = True
                                            Exit For
                                        End If
                                    End If
                                End If
                            End If
                        Next i

                        'Close transaction file
                        oTransFile.CloseTransactionFile()

                        ' On every path that throws no exception, the file is closed before this
                        ' check. No failure and no match gives ERRNO_OFFLINETX_TRANSNOTFOUND. A
                        ' failure keeps the error set in the loop with result 1. A match goes on
                        ' to the rewrite.
                        If Not bFailed And Not bTransactionFoundButAlreadyCancelled Then
                            Me.m_strErrorMessage = "Offline transaction not found in offline transaction file"
                            Me.m_lErrorCode = ERRNO_OFFLINETX_TRANSNOTFOUND
                        Else
                            If bTransactionFoundButAlreadyCancelled Then
                                'We've foundthe transaction in the file, need to still cancel it
                                ReDim lRecordsToDelete(0)
                                ' i is the 1-based position where the scan stopped, and the
                                ' one-entry list is handed to DeleteRecords.
                                lRecordsToDelete(0) = i

                                'Update the details of oTxInfo to mark the transaction as cancelled
                                oTxInfo.strMessage = "TRANSACTION CANCELLED"
                                ' These fields overwrite what was parsed from the file: the
                                ' cancelled record is stored as authorised, offline
                                ' device-generated, with the cancelled flag set.
                                oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED
                                oTxInfo.lAuthSource = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN
                                oTxInfo.bTransactionCancelled = True

                                'Modify the transaction to have the correct information for packing
                                ' okay this stupid.... whats the deal with this merchant ID thing then??
                                oExtraInfo.strMerchantID = _session.GetCurrentMerchantID()

                                ' Delete, rebuild and add run in that order, each only if the one
                                ' before returned 0. The backup flag is True whenever a backup
                                ' location is configured, and the same location is passed to both
                                ' file calls. Each failure keeps that object's error and result 1.
                                If oTransFile.DeleteRecords(_session.Parameters.strOfflineTransFileLocation, IIf(_session.Parameters.strOfflineBackupTransFileLocation = "", False, True), _session.Parameters.strOfflineBackupTransFileLocation, lRecordsToDelete, 1) <> 0 Then
                                    'Failed to delete record from the txn file before re-adding it
                                    Me.m_strErrorMessage = oTransFile.strErrorMessage
                                    Me.m_lErrorCode = oTransFile.lErrorCode

                                    'Failed to remove transaction from file
                                ElseIf oOfflinePayload.BuildPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV, oTxInfo, strOfflineData, oExtraInfo) <> 0 Then
                                    Me.m_strErrorMessage = oOfflinePayload.strErrorMessage
                                    Me.m_lErrorCode = oOfflinePayload.lErrorCode
                                ElseIf oTransFile.AddTransaction(_session.Parameters.strOfflineTransFileLocation, IIf(_session.Parameters.strOfflineBackupTransFileLocation = "", False, True), _session.Parameters.strOfflineBackupTransFileLocation, _session.Parameters.bOfflineEncryptTransFile, strOfflineData) <> 0 Then
                                    Me.m_strErrorMessage = oTransFile.strErrorMessage
                                    Me.m_lErrorCode = oTransFile.lErrorCode
                                Else
                                    ' On the file path, only this branch sets the result to 0.
                                    lResult = 0
                                End If
                            End If
                        End If
                    End If
                End If
            End If

        Catch oExcep As System.Exception
            ' Any exception, for example from file access or packet parsing, gives
            ' ERRNO_GENERAL_TRAPPEDERROR and result 1.
            Me.m_strErrorMessage = "TPROfflineTransaction.CancelTransaction() Failed - " & oExcep.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lResult = 1
        End Try

        Return lResult
    End Function

End Class
