' Translates payment message codes to and from the transaction enumerations, copies receipt
' printing options onto a transaction, and builds and parses the PayRouter CSV save packet.
' BuildPrCsvPacket takes a save request from the card-class-specific builder, adds a fixed
' fourteen-field header in front and the transaction reference at the end. BreakOutPrCsvPacket
' splits such a packet and fills the transaction from positions that follow that header. It treats
' exactly 49 fields as the petrol layout and any other count as credit/debit. Packet and printing
' methods return 0 on success and 1 on failure, recording the reason in m_strErrorMessage and
' m_lErrorCode. SetPrintingInfo reads strEmvCvmr, so that field must be filled before it is
' called.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Partial Friend Class TPRPayLoadPacket

#Region "Field IDs"

    ''' <summary>
    ''' Field index 43 of a split CSV packet. The credit/debit layout reads it as the merchant
    ''' number and the petrol layout reads it as the registration number.
    ''' </summary>
    Private Const FLDID_AUTHRESP_CARDHOLDERAUTHVALUE As Integer = 43
#End Region

    ''' <summary>
    ''' Converts the single-character auth source field of a received packet into the enumeration.
    ''' For example, "1" gives ONLINEAUTH and "9" gives NONE, and no exception ever reaches the
    ''' caller. Used by both layouts in BreakOutPrCsvPacket.
    ''' </summary>
    Public Function GetAuthSourceTypeID(ByVal strAuthSource As String) As PRClientTransInfo.PRTRANSINFO_AUTHSOURCE

        ' ------------------------------------------------------------------------------
        ' Function : GetAuthSourceTypeID
        ' Purpose : Given a auth source string taken from a message returns
        '           enumeration Authsource.
        '
        ' Parameters: strAuthSource (in)    - 
        ' Outputs  : 
        ' Returns  : 
        ' ------------------------------------------------------------------------------

        Try

            ' The codes are tested as strings, so " 1" or "01" is not "1" and falls to NONE. A
            ' Nothing string compares equal to "" in Visual Basic.
            Select Case strAuthSource
                ' An empty field is treated the same as "0", so a packet that leaves the auth
                ' source blank is still read as device-generated rather than NONE.
                Case "0", ""
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_DEVICEGENAUTH
                Case "1"
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_ONLINEAUTH
                Case "2"
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_VOICEAUTH
                Case "4"
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEPREAUTH
                Case "3"
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_STANDINDEVGEN
                Case "6"
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEDEVGEN
                Case "7"
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_OFFLINEVOICE
                ' Code "5" and any code above "7" have no case and end up here.
                Case Else
                    GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_NONE
            End Select

        Catch Excep As Exception

            ' A failure in the mapping reports NONE, the same value as an unknown code, so callers
            ' cannot tell the two apart.
            GetAuthSourceTypeID = PRClientTransInfo.PRTRANSINFO_AUTHSOURCE.PRTRANSINFO_AS_NONE

        End Try

    End Function

    ''' <summary>
    ''' Converts a received CV2 result letter into the enumeration. Empty and unrecognised letters
    ''' both become NORESULT. GetCV2ResponseCodeStr reverses this, so "M", "N" and "C" round-trip,
    ''' while any other letter comes back as "".
    ''' </summary>
    Private Function GetCV2ResponseCodeID(ByVal strCV2RespCode As String) As PRClientTransInfo.PRTRANSINFO_CV2RESPCODE

        ' ------------------------------------------------------------------------------
        ' Function : GetCV2ResponseCodeID
        ' Purpose : Given a type name string taken from a message returns
        '           enumeration CV2RespCode.
        '
        ' Parameters: strCV2RespCode (in)    - 
        ' Outputs  : 
        ' Returns  : 
        ' ------------------------------------------------------------------------------

        Try

            ' Only the exact letters M, N and C give a definite result. Anything else, including a
            ' Nothing string, leaves the result as NORESULT.
            Select Case strCV2RespCode
                Case "" 'No Result Given
                    GetCV2ResponseCodeID = PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NORESULT
                Case "M"
                    GetCV2ResponseCodeID = PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_MATCHED
                Case "N"
                    GetCV2ResponseCodeID = PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTMATCHED
                Case "C"
                    GetCV2ResponseCodeID = PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTCHECKED
                Case Else
                    GetCV2ResponseCodeID = PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NORESULT
            End Select

        Catch Excep As Exception

            ' An exception gives the same neutral NORESULT as a missing code, so a caller never
            ' has to handle an error here.
            GetCV2ResponseCodeID = PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NORESULT

        End Try

    End Function

    ''' <summary>
    ''' Produces the wire letter for a CV2 result enumeration, the reverse of GetCV2ResponseCodeID.
    ''' NORESULT and any value outside the four known members are written as an empty field rather
    ''' than a letter.
    ''' </summary>
    Private Function GetCV2ResponseCodeStr(ByVal lCV2RespCode As PRClientTransInfo.PRTRANSINFO_CV2RESPCODE) As String

        ' ------------------------------------------------------------------------------
        ' Function : GetCV2ResponseCodeStr
        ' Purpose : Given a type name string taken from a message returns
        '           enumeration CV2RespCode.
        '
        ' Parameters: strCV2RespCode (in)    - 
        ' Outputs  : 
        ' Returns  : 
        ' ------------------------------------------------------------------------------

        Try

            Select Case lCV2RespCode
                Case PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NORESULT '0
                    GetCV2ResponseCodeStr = ""
                Case PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_MATCHED '1
                    GetCV2ResponseCodeStr = "M"
                Case PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTMATCHED   '2
                    GetCV2ResponseCodeStr = "N"
                Case PRClientTransInfo.PRTRANSINFO_CV2RESPCODE.PRTRANSINFO_CV2RESP_NOTCHECKED '3
                    GetCV2ResponseCodeStr = "C"
                ' An enumeration value that has no case, for example a number cast into the type,
                ' is written as an empty field.
                Case Else
                    GetCV2ResponseCodeStr = ""
            End Select

        Catch Excep As Exception

            ' A failure also yields an empty field, so the packet keeps its field count instead of
            ' dropping a column.
            GetCV2ResponseCodeStr = ""

        End Try

    End Function

    ''' <summary>
    ''' Converts a received AVS result letter into the enumeration. It has the same shape as the CV2
    ''' mapping, plus "P" for a partial match. Empty and unknown letters both become NORESULT.
    ''' </summary>
    Private Function GetAVSResponseCodeID(ByVal strAVSRespCode As String) As PRClientTransInfo.PRTRANSINFO_AVSRESPCODE

        ' ------------------------------------------------------------------------------
        ' Function : GetAVSResponseCodeID
        ' Purpose : Given a type name string taken from a message returns
        '           enumeration AVSRespCode.
        '
        ' Parameters: strAVSRespCode (in)    - 
        ' Outputs  : 
        ' Returns  :
        ' ------------------------------------------------------------------------------
        Try

            ' "P" exists only for AVS. Passing it to the CV2 mapping gives NORESULT.
            Select Case strAVSRespCode
                Case ""
                    GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NORESULT
                Case "M"
                    GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_MATCHED
                Case "N"
                    GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NOTMATCHED
                Case "C"
                    GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NOTCHECKED
                Case "P"
                    GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_PARTIALMATCH
                Case Else
                    GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NORESULT
            End Select

        Catch Excep As Exception

            ' The mapping never raises. An exception is reported as NORESULT.
            GetAVSResponseCodeID = PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NORESULT

        End Try

    End Function

    ''' <summary>
    ''' Produces the wire letter for an AVS enumeration value, the reverse of GetAVSResponseCodeID.
    ''' For example, PARTIALMATCH gives "P" and NORESULT gives "".
    ''' </summary>
    Private Function GetAVSResponseCodeStr(ByVal lAvsRespCodeID As PRClientTransInfo.PRTRANSINFO_AVSRESPCODE) As String

        ' ------------------------------------------------------------------------------
        ' Function : GetAVSResponseCodeStr
        ' Purpose : Given a type name string taken from a message returns
        '           enumeration AVSRespCode.
        '
        ' Parameters: strAVSRespCode (in)    - 
        ' Outputs  : 
        ' Returns  :
        ' ------------------------------------------------------------------------------

        Try

            Select Case lAvsRespCodeID
                Case PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NORESULT
                    GetAVSResponseCodeStr = ""
                Case PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_MATCHED
                    GetAVSResponseCodeStr = "M"
                Case PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NOTMATCHED
                    GetAVSResponseCodeStr = "N"
                Case PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_NOTCHECKED
                    GetAVSResponseCodeStr = "C"
                Case PRClientTransInfo.PRTRANSINFO_AVSRESPCODE.PRTRANSINFO_AVSRESP_PARTIALMATCH
                    GetAVSResponseCodeStr = "P"
                ' Unlisted enumeration values become an empty field, the same as NORESULT.
                Case Else
                    GetAVSResponseCodeStr = ""
            End Select

        Catch Excep As Exception

            GetAVSResponseCodeStr = ""

        End Try

    End Function

    ''' <summary>
    ''' Decodes the printing options string with TPRClientReceiptInfo and copies the merchant copy
    ''' and customer copy settings onto oTxInfo. Returns 0 on success. If decoding or copying
    ''' throws, it returns 1 with the error members set, and oTxInfo may already hold some of the
    ''' copied values.
    ''' </summary>
    Public Function SetPrintingInfo(ByRef oTxInfo As PRClientTransInfo, ByVal strPrintInfo As String) As Integer

        Try
            Dim oPrintingInfo As New TPRClientReceiptInfo

            ' BreakOutReceiptInfo does the actual parsing of strPrintInfo. Everything below only
            ' copies its results across, so any change to the options string format belongs there.
            oPrintingInfo.BreakOutReceiptInfo(strPrintInfo)

            ' Copy the printing info into the transinfo object
            With oTxInfo
                ' Merchant receipt settings come first. The customer receipt block below mirrors
                ' it using the Cust-prefixed properties.
                .bPrintMerchantReceipt = oPrintingInfo.bMerchantReceipt
                ' The flags are inverted: a PAN printed from the left means no justification, so
                ' bMerchPanLeft = True sets bMCRJustify = False.
                .bMCRJustify = Not oPrintingInfo.bMerchPanLeft

                ' -1 from the receipt info means no length was given and is stored as 0, which the
                ' transaction treats as undefined. For example, -1 becomes 0, while 6 stays 6.
                If oPrintingInfo.lMerchPanLength = -1 Then
                    .iMCPANChars = 0 '0 = UNDEFINED
                Else
                    .iMCPANChars = oPrintingInfo.lMerchPanLength
                End If

                .bMCPrintExpDate = oPrintingInfo.bMerchExpiryDate
                .bMCPrintStartDate = oPrintingInfo.bMerchStartDate
                .bMCPrintIssueNo = oPrintingInfo.bMerchIssueNo
                .bMCPrintSignatureLine = oPrintingInfo.bMerchSignature
                .bMCPrintGratuityLine = oPrintingInfo.bMerchGratuity
                .bMCPrintCustomerName = oPrintingInfo.bMerchCustName
                .bMCPrintAuthSource = oPrintingInfo.bMerchAuthSource

                ' Customer receipt settings, copied the same way as the merchant ones above.
                .bPrintCustomerReceipt = oPrintingInfo.bCustomerReceipt
                ' As for the merchant copy, bCustPanLeft = True gives bCCRJustify = False.
                .bCCRJustify = Not oPrintingInfo.bCustPanLeft

                ' Both receipts print the cardholder verification by default. Only the EMV CVM
                ' result check below can turn them off, and it always turns off both together.
                .bMCPrintCvm = True 'default to true unless the cvmr has been set
                .bCCPrintCvm = True 'default to true unless the cvmr has been set
                ' The check uses the CVM result already stored on the transaction. A value shorter
                ' than two characters, including an empty one, leaves both flags True.
                If Len(.strEmvCvmr) >= 2 Then
                    ' Only the last two characters matter. A CVM result ending in "01" clears both
                    ' flags, and any other ending keeps them True.
                    If Right$(.strEmvCvmr, 2) = "01" Then
                        .bMCPrintCvm = False
                        .bCCPrintCvm = False
                    End If
                End If

                ' Same -1 to 0 rule as the merchant PAN length. For example, -1 stores 0 and 4
                ' stores 4.
                If oPrintingInfo.lCustPanLength = -1 Then
                    .iCCPANChars = 0 '0 = UNDEFINED
                Else
                    .iCCPANChars = oPrintingInfo.lCustPanLength
                End If

                .bCCPrintExpDate = oPrintingInfo.bCustExpiryDate
                .bCCPrintStartDate = oPrintingInfo.bCustStartDate
                .bCCPrintIssueNo = oPrintingInfo.bCustIssueNo
                .bCCPrintSignatureLine = oPrintingInfo.bCustSignature
                .bCCPrintGratuityLine = oPrintingInfo.bCustGratuity
                .bCCPrintCustomerName = oPrintingInfo.bCustCustName
                .bCCPrintAuthSource = oPrintingInfo.bCustAuthSource
            End With

            ' Destroy the object
            oPrintingInfo = Nothing

            ' Success is 0, following the same return convention as the packet builders in this
            ' class.
            SetPrintingInfo = 0

        Catch Excep As Exception

            ' The error text and code are stored on the instance, where the caller can read them
            ' after a return value of 1.
            m_strErrorMessage = "TPRClientAuthSaveCancelPkt.SetPrintingInfo() Failed - " & Excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            SetPrintingInfo = 1

        End Try

    End Function

    ''' <summary>
    ''' Builds a complete CSV save packet in strPacket and returns 0 on success. The inner builder
    ''' produces the transaction fields, and this method wraps them in the header that
    ''' BreakOutPrCsvPacket expects. For example, with client ID A and merchant ID B the header is
    ''' 1.5,0,S,Q,1,0,A,B,0,0,0,0,,0, so the inner fields begin at index 14 and A and B land at
    ''' indices 6 and 7. The trans ref is then appended as the final field.
    ''' </summary>
    Private Function BuildPrCsvPacket(ByRef oTxInfo As PRClientTransInfo, _
                                      ByRef oExtraInfo As TPRExtraPacketData, _
                                      ByRef strPacket As String) As Integer


        Try
            ' Starting at 1 means that when an inner builder returns non-zero, the method returns
            ' failure without changing the value again.
            BuildPrCsvPacket = 1

            ' The receipt cryptogram is generated before either branch, so it is set on oTxInfo
            ' whether or not the build then succeeds. Credit/debit cards, or any card when the
            ' session parameter bUseAuthPacketForFuel is set, use the normal save request. All
            ' other card classes use the petrol save request.
            GenerateReceiptCryptogram(oTxInfo)
            ' Build the save request
            If oTxInfo.lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT Or _session.Parameters.bUseAuthPacketForFuel Then
                ' Build a normal sale save request
                If BuildPrSaveRequest(oTxInfo, strPacket, oExtraInfo, True) = 0 Then
                    ' Put the Version number etc at the front
                    strPacket = "1.5," & "0" & ",S,Q,1,0," & oExtraInfo.strClientID & "," & oExtraInfo.strMerchantID & _
                      ",0,0,0,0,,0," & strPacket

                    ' Add the transref to the end
                    strPacket = strPacket & "," & CStr(oTxInfo.lTransRefNo)

                    ' The header and trailer are added only when BuildPrSaveRequest returns 0. If
                    ' it fails, the return stays 1 and strPacket holds whatever the builder left
                    ' there.
                    BuildPrCsvPacket = 0
                End If
            Else
                ' Fuel sales can be sent through the auth packet instead by calling
                '   PRClient_SetAllowFuelThroughSessionSale (False) when enabling
                ' Build a petrol sale save request
                If BuildPrPetrolSaveRequest(oTxInfo, strPacket, True) = 0 Then
                    ' Put the Version number etc at the front
                    strPacket = "1.5," & "0" & ",S,Q,1,0," & oExtraInfo.strClientID & "," & oExtraInfo.strMerchantID & _
                      ",0,0,0,0,,0," & strPacket

                    ' Add the transref to the end
                    strPacket = strPacket & "," & CStr(oTxInfo.lTransRefNo)

                    ' The petrol path uses the same header and trailer as the sale path, so both
                    ' kinds of packet start their payload at field 14 when split.
                    BuildPrCsvPacket = 0
                End If
            End If

        Catch Excep As Exception

            ' Exceptions from the cryptogram step or from either builder end here, with the return
            ' value set to 1.
            m_strErrorMessage = "TPRPayloadPacket.BuildPrCsvPacket() Failed - " & Excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BuildPrCsvPacket = 1

        End Try

    End Function

    ''' <summary>
    ''' Splits a received CSV packet and fills oTxInfo, and oExtraInfo's client and merchant IDs,
    ''' from fixed field positions. It may also pass TLV and PED values to the session. Returns 0
    ''' when the packet is parsed. It returns 1 when splitting fails or when an exception occurs,
    ''' for example a petrol-layout read past the end of the array.
    ''' </summary>
    Private Function BreakOutPrCsvPacket(ByRef oTxInfo As PRClientTransInfo, _
                                         ByVal strPacket As String, _
                                         ByRef oExtraInfo As TPRExtraPacketData) As Integer

        ' A single-element placeholder. BreakOutFields is given it by reference together with
        ' lNumFlds.
        Dim strFields(0) As String
        Dim lNumFlds As Short
        ' Set by GetTransTypeID to show whether the transaction type field marks a cancellation,
        ' then copied to bTransactionCancelled.
        Dim bTxCancelled As Boolean
        Dim lRet As Integer

        Try
            BreakOutPrCsvPacket = 1

            ' CSVRecord performs the splitting. This method only maps positions to transaction
            ' properties.
            Dim oCSVRecord As New CSVRecord

            lRet = oCSVRecord.BreakOutFields(strFields, lNumFlds, strPacket)

            ' A split failure sets the error members and returns 1 without touching oTxInfo.
            If lRet <> 0 Then
                m_strErrorMessage = "Error breaking out PayRouter Csv packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKPRCSV
            Else
                ' Determine if it is a credit/debit
                If lNumFlds = 49 Then
                    ' A packet with exactly 49 fields is taken as the petrol layout, and its card
                    ' class is set from the count alone. Any other count, for example 48 or 100,
                    ' is read with the credit/debit layout below.
                    oTxInfo.lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_PETROL
                Else
                    oTxInfo.lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT
                End If
                ' The credit/debit layout checks each index against lNumFlds before reading it.
                ' For example, with 60 fields every index up to 59 is read, and properties for
                ' index 60 and above keep the values oTxInfo already had.
                If (oTxInfo.lCardClass = PRClientTransInfo.PRTRANSINFO_CARDCLASS.PRTRANSINFO_CC_CREDITDEBIT) Then
                    ' Put the important fields back into the record so that we can lte the merchantpacket function
                    ' sort the breakout out as easier lthan writing another one.
                    ' Convert to full financial response, depending on what fields are there.

                    'Change fields from new packet to be old packet
                    If lNumFlds > 7 Then
                        ' Indices 6 and 7 hold the client and merchant IDs that BuildPrCsvPacket
                        ' writes into the header. Indices 8 to 13 are the header's constant values
                        ' and are not read back.
                        oExtraInfo.strMerchantID = strFields(7)
                    End If
                    If lNumFlds > 6 Then
                        oExtraInfo.strClientID = strFields(6)
                    End If
                    ' The transaction data proper starts at index 14, immediately after the
                    ' fourteen header fields.
                    If lNumFlds > 14 Then
                        oTxInfo.strTransactionDate = strFields(14)
                    End If
                    If lNumFlds > 15 Then
                        oTxInfo.strTransactionTime = strFields(15)
                    End If
                    If lNumFlds > 16 Then
                        ' GetTransTypeID returns the type through its result and the cancelled
                        ' flag through bTxCancelled, so the two assignments must stay together.
                        oTxInfo.lTransactionType = GetTransTypeID(strFields(16), bTxCancelled)
                        oTxInfo.bTransactionCancelled = bTxCancelled
                    End If
                    If lNumFlds > 17 Then
                        oTxInfo.lDataEntry = GetDataEntryTypeID(strFields(17))
                    End If
                    If lNumFlds > 18 Then
                        oTxInfo.lTransactionMode = GetTransModeTypeID(strFields(18))
                    End If
                    If lNumFlds > 19 Then
                        oTxInfo.lForceOnline = GetForceOnlineTypeID(strFields(19))
                    End If
                    If lNumFlds > 20 Then
                        oTxInfo.strISOCode = strFields(20)
                    End If
                    If lNumFlds > 21 Then
                        oTxInfo.strDccCurrCode = strFields(21)
                    End If
                    If lNumFlds > 22 Then
                        oTxInfo.strExchangeRate = strFields(22)
                    End If
                    If lNumFlds > 23 Then
                        oTxInfo.strSaleAmount = strFields(23)
                    End If
                    If lNumFlds > 24 Then
                        oTxInfo.strCashAmount = strFields(24)
                    End If
                    If lNumFlds > 25 Then
                        oTxInfo.strGratuity = strFields(25)
                    End If
                    If lNumFlds > 26 Then
                        oTxInfo.strDccAmount = strFields(26)
                    End If
                    If lNumFlds > 27 Then
                        ' Coded fields such as the DCC status, CV2 status, auth source and
                        ' response code go through their mapping functions rather than being
                        ' stored as text.
                        oTxInfo.lDccStatus = GetDccStatusID(strFields(27))
                    End If
                    If lNumFlds > 28 Then
                        oTxInfo.strPan = strFields(28)
                    End If
                    If lNumFlds > 29 Then
                        oTxInfo.strStartDate = strFields(29)
                    End If
                    If lNumFlds > 30 Then
                        oTxInfo.strExpiryDate = strFields(30)
                    End If
                    If lNumFlds > 31 Then
                        oTxInfo.strIssueNo = strFields(31)
                    End If
                    If lNumFlds > 32 Then
                        oTxInfo.strTrack2Data = strFields(32)
                    End If
                    If lNumFlds > 33 Then
                        oTxInfo.lCV2Status = GetCv2StatusTypeID(strFields(33))
                    End If
                    If lNumFlds > 34 Then
                        oTxInfo.strCVV = strFields(34)
                    End If
                    If lNumFlds > 35 Then
                        oTxInfo.strPostalCode = strFields(35)
                    End If
                    If lNumFlds > 36 Then
                        oTxInfo.strAddressDigits = strFields(36)
                    End If
                    If lNumFlds > 37 Then
                        oTxInfo.strUserRef1 = strFields(37)
                    End If
                    If lNumFlds > 38 Then
                        oTxInfo.strUserRef2 = strFields(38)
                    End If
                    If lNumFlds > 39 Then
                        oTxInfo.strUserRef3 = strFields(39)
                    End If
                    If lNumFlds > 40 Then
                        oTxInfo.strUserRef4 = strFields(40)
                    End If
                    If lNumFlds > 41 Then
                        oTxInfo.strScheme = strFields(41)
                    End If
                    ' Index 44 is the auth code. Indices 42 and 43 are read further down, so the
                    ' checks are not in index order and each one stands on its own.
                    If lNumFlds > 44 Then
                        oTxInfo.strAuthCode = strFields(44)
                    End If
                    If lNumFlds > 45 Then
                        oTxInfo.strMessage = strFields(45)
                    End If
                    If lNumFlds > 46 Then
                        ' Uses GetAuthSourceTypeID in this file, so an empty or unknown auth
                        ' source here becomes device-generated or NONE respectively.
                        oTxInfo.lAuthSource = GetAuthSourceTypeID(strFields(46))
                    End If
                    If lNumFlds > 47 Then
                        oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(47))
                    End If
                    If lNumFlds > 48 Then
                        oTxInfo.strCardHolderName = strFields(48)
                    End If
                    ' Indices 42 and 43 are the terminal ID and, through the field constant, the
                    ' merchant number.
                    If lNumFlds > 42 Then
                        oTxInfo.strTerminalID = strFields(42)
                    End If
                    If lNumFlds > FLDID_AUTHRESP_CARDHOLDERAUTHVALUE Then
                        oTxInfo.strMerchantNo = strFields(FLDID_AUTHRESP_CARDHOLDERAUTHVALUE)
                    End If
                    ' Index 49 holds a verification letter: S for signature, N for online PIN, F
                    ' for offline PIN and B for PIN and signature. Any other letter sets NONE. A
                    ' credit/debit packet has this field only when it has more than 49 fields,
                    ' because a 49-field packet is routed to the petrol layout.
                    If lNumFlds > 49 Then
                        ' No need to convert to a LibraryCV, it is now a payrouter one
                        Select Case strFields(49)
                            Case "S" 'Signature
                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                            Case "N" 'Online Pin
                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                            Case "F" 'Offline Pin
                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                            Case "B" 'Pin and signature
                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                            Case Else
                                oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
                        End Select
                    End If
                    If lNumFlds > 50 Then
                        oTxInfo.strEmvApplicationLabel = strFields(50)
                    End If
                    If lNumFlds > 51 Then
                        oTxInfo.strEmvPreferredApplicationLabel = strFields(51)
                    End If
                    If lNumFlds > 52 Then
                        oTxInfo.strEmvApplicationIdentifier = strFields(52)
                    End If
                    If lNumFlds > 54 Then
                        oTxInfo.strEmvTransCryptogram = strFields(54)
                    End If
                    If lNumFlds > 55 Then
                        oTxInfo.strEmvResponseCode = strFields(55)
                    End If
                    If lNumFlds > 56 Then
                        oTxInfo.strEmvCryptogramAmount = strFields(56)
                    End If
                    If lNumFlds > 57 Then
                        oTxInfo.strEmvCryptogramTransType = strFields(57)
                    End If
                    If lNumFlds > 58 Then
                        oTxInfo.strEmvTerminalTransDate = strFields(58)
                    End If
                    If lNumFlds > 59 Then
                        oTxInfo.strEmvAip = strFields(59)
                    End If
                    If lNumFlds > 60 Then
                        oTxInfo.strEmvAtc = strFields(60)
                    End If
                    If lNumFlds > 61 Then
                        oTxInfo.strEmvUnpredictableNumber = strFields(61)
                    End If
                    If lNumFlds > 62 Then
                        oTxInfo.strEmvTvr = strFields(62)
                    End If
                    If lNumFlds > 63 Then
                        oTxInfo.strEmvIad = strFields(63)
                    End If
                    If lNumFlds > 64 Then
                        oTxInfo.strEmvAuc = strFields(64)
                    End If
                    If lNumFlds > 65 Then
                        oTxInfo.strEmvCid = strFields(65)
                    End If
                    If lNumFlds > 66 Then
                        oTxInfo.strEmvCvmr = strFields(66)
                    End If
                    If lNumFlds > 67 Then
                        oTxInfo.strEmvAppVersion = strFields(67)
                    End If
                    If lNumFlds > 68 Then
                        oTxInfo.strEmvTsi = strFields(68)
                    End If
                    If lNumFlds > 69 Then
                        oTxInfo.strEmvTerminalType = strFields(69)
                    End If
                    If lNumFlds > 70 Then
                        oTxInfo.strEmvTerminalCapabilities = strFields(70)
                    End If
                    If lNumFlds > 71 Then
                        oTxInfo.strEmvIacDenial = strFields(71)
                    End If
                    If lNumFlds > 72 Then
                        oTxInfo.strEmvIacOnline = strFields(72)
                    End If
                    If lNumFlds > 73 Then
                        oTxInfo.strEmvIacDefault = strFields(73)
                    End If
                    If lNumFlds > 74 Then
                        oTxInfo.strEmvDfName = strFields(74)
                    End If
                    ' The PAN sequence number sits at index 53, between the application identifier
                    ' at 52 and the cryptogram at 54, and is read here after the later EMV fields.
                    If lNumFlds > 53 Then
                        oTxInfo.strEmvPanSequenceNo = strFields(53)
                    End If
                    If lNumFlds > 75 Then
                        oTxInfo.strClientSequenceNumber = strFields(75)
                    End If
                    If lNumFlds > 76 Then
                        oTxInfo.lTfsStatus = GetTfsStatusId(strFields(76))
                    End If
                    If lNumFlds > 78 Then
                        oTxInfo.strEmvRespAdditionalData = strFields(78)
                    End If
                    If lNumFlds > 81 Then
                        oTxInfo.strRegistrationNo = strFields(81)
                    End If
                    If lNumFlds > 82 Then
                        oTxInfo.strCardIdentityText = strFields(82)
                    End If
                    If lNumFlds > 83 Then
                        oTxInfo.strPetrolProductInfo = strFields(83)
                    End If
                    If lNumFlds > 84 Then
                        oTxInfo.strExtraFuelInfo = strFields(84)
                    End If
                    If lNumFlds > 85 Then
                        oTxInfo.strBankNetReference = strFields(85)
                    End If
                    If lNumFlds > 86 Then
                        oTxInfo.strAvailableOfflineSpend = strFields(86)
                    End If
                    If lNumFlds > 87 Then
                        oTxInfo.strCardHolderAuthentication = strFields(87)
                    End If
                    ' The issuer key index at 77 is read after the fields up to 87. Indices 79, 80
                    ' and 88 to 93 are not mapped to any property.
                    If lNumFlds > 77 Then
                        oTxInfo.strEmvIssuerKeyIndex = strFields(77)
                    End If
                    ' Indices 94 to 96 are passed to the session rather than stored on oTxInfo.
                    ' Setting bIgnoreTlvData in oExtraInfo skips all three while the other fields
                    ' are still read.
                    If lNumFlds > 94 AndAlso Not oExtraInfo.bIgnoreTlvData Then
                        _session.AddCardHolderTlvData(strFields(94), True)
                    End If
                    If lNumFlds > 95 AndAlso Not oExtraInfo.bIgnoreTlvData Then
                        _session.SetPedSerialNumber(strFields(95))
                    End If
                    If lNumFlds > 96 AndAlso Not oExtraInfo.bIgnoreTlvData Then
                        _session.SetPedPtid(strFields(96))
                    End If
                    ' The last two mapped EMV fields, at indices 97 and 98.
                    If lNumFlds > 97 Then
                        oTxInfo.strEmvCustomerExclusiveData = strFields(97)
                    End If
                    If lNumFlds > 98 Then
                        oTxInfo.strEmvissuerScriptResult = strFields(98)
                    End If

                    ' The transaction reference is always taken from the last element of the split
                    ' array, matching the trailer that BuildPrCsvPacket appends. For example, in a
                    ' 100-field packet it is index 99.
                    oTxInfo.lTransRefNo = ConvertToInt(strFields(strFields.Length - 1))

                    BreakOutPrCsvPacket = 0

                Else
                    'Change fields from new packet to be old packet
                    oExtraInfo.strMerchantID = strFields(7)
                    ' The petrol layout reads every position without a count check. Any index
                    ' missing from the split array throws, and the catch below then returns 1.
                    oExtraInfo.strClientID = strFields(6)
                    oTxInfo.strTransactionDate = strFields(14)
                    oTxInfo.strTransactionTime = strFields(15)
                    ' Same transaction type decoding and cancelled flag pairing as in the
                    ' credit/debit layout.
                    oTxInfo.lTransactionType = GetTransTypeID(strFields(16), bTxCancelled)
                    oTxInfo.bTransactionCancelled = bTxCancelled
                    oTxInfo.lDataEntry = GetDataEntryTypeID(strFields(17))
                    oTxInfo.lTransactionMode = GetTransModeTypeID(strFields(18))
                    oTxInfo.lForceOnline = GetForceOnlineTypeID(strFields(19))
                    oTxInfo.strISOCode = strFields(20)
                    ' From index 21 the petrol layout differs from credit/debit: there are no DCC,
                    ' cash or gratuity fields, so the sale amount comes straight after the ISO
                    ' code.
                    oTxInfo.strSaleAmount = strFields(21)
                    oTxInfo.strPan = strFields(22)
                    oTxInfo.strStartDate = strFields(23)
                    oTxInfo.strExpiryDate = strFields(24)
                    oTxInfo.strTrack2Data = strFields(25)
                    oTxInfo.strUserRef1 = strFields(26)
                    oTxInfo.strUserRef2 = strFields(27)
                    oTxInfo.strScheme = strFields(28)
                    oTxInfo.strTerminalID = strFields(29)
                    oTxInfo.strMerchantNo = strFields(30)
                    oTxInfo.strAuthCode = strFields(31)
                    oTxInfo.strMessage = strFields(32)
                    oTxInfo.lAuthSource = GetAuthSourceTypeID(strFields(33))
                    oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(34))
                    oTxInfo.strCardHolderName = strFields(35)
                    ' Index 36 uses the same verification letters as index 49 in the credit/debit
                    ' layout.
                    Select Case strFields(36)
                        Case "S" 'Signature
                            oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_SIGNATURE
                        Case "N" 'Online Pin
                            oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_ONLINEPIN
                        Case "F" 'Offline Pin
                            oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_OFFLINEPIN
                        Case "B" 'Pin and signature
                            oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_PINANDSIGNATURE
                        Case Else
                            oTxInfo.lCustomerVerification = PRClientTransInfo.PRTRANSINFO_CUSTOMERVERIFICATION.PRTRANSINFO_CV_NONE
                    End Select
                    ' Only "U" marks an unattended device. Any other value, including an empty
                    ' field, means attended.
                    If strFields(37) = "U" Then
                        oTxInfo.bUnattendedDevice = True
                    Else
                        oTxInfo.bUnattendedDevice = False
                    End If
                    ' The numeric fields at indices 38, 42, 45 and 48 are converted with
                    ' ConvertToInt rather than stored as text.
                    oTxInfo.lPinEncryptionMethod = ConvertToInt(strFields(38))
                    oTxInfo.lPinValidation = GetPinValidationID(strFields(39))
                    oTxInfo.strProductRestriction = strFields(40)
                    ' Only "I" marks an international card. Every other value is treated as
                    ' national.
                    If strFields(41) = "I" Then
                        oTxInfo.lInternationalCard = PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_INTERNATIONAL
                    Else
                        oTxInfo.lInternationalCard = PRClientTransInfo.PRTRANSINFO_INTERNATIONALCARD.PRTRANSINFO_IC_NATIONAL
                    End If
                    oTxInfo.lOdometerReading = ConvertToInt(strFields(42))
                    ' In this layout field 43 holds the registration number, not the merchant
                    ' number read from it in the credit/debit layout.
                    oTxInfo.strRegistrationNo = strFields(FLDID_AUTHRESP_CARDHOLDERAUTHVALUE)
                    oTxInfo.strCardIdentityText = strFields(44)
                    oTxInfo.strPin = strFields(46)
                    oTxInfo.strPetrolProductInfo = strFields(47)
                    ' Index 48 is the last of the 49 fields, which is where BuildPrCsvPacket
                    ' appends the transaction reference.
                    oTxInfo.lTransRefNo = ConvertToInt(strFields(48))

                    ' The hours-engine-run value at index 45 is read last, after the transaction
                    ' reference, though its position lies between the card identity text at 44 and
                    ' the PIN at 46.
                    oTxInfo.lHoursEngineRun = ConvertToInt(strFields(45))

                    ' Petrol parsing succeeds only if every fixed position was read and converted
                    ' without an exception.
                    BreakOutPrCsvPacket = 0

                End If
            End If

        Catch Excep As Exception
            ' Exceptions, including reading past the end of the split array in the petrol layout,
            ' are recorded here and return 1. Properties assigned before the failure stay on
            ' oTxInfo.
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPrCsvPacket() Failed - " & Excep.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            BreakOutPrCsvPacket = 1
        End Try

    End Function

End Class
