Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Communications

Partial Friend Class TPRPayLoadPacket

    Private Enum ReceiptInfoResponseFieldCount As Integer
        ''' <summary>RECEIPTINFOHHC v36</summary>
        FieldCount_v36 = 71
        ''' <summary>RECEIPTINFOHHC v39</summary>
        FieldCount_v39 = 72
        ''' <summary>RECEIPTINFOHHC v40</summary>
        FieldCount_v40 = 76
        ''' <summary>RECEIPTINFOHHC v47</summary>
        FieldCount_v47 = 77
        ''' <summary>RECEIPTINFOHHC v56</summary>
        FieldCount_v56 = 78
        ''' <summary>RECEIPTINFOHHC v57</summary>
        FieldCount_v57 = 79
        ''' <summary>RECEIPTINFOHHC v74</summary>
        FieldCount_v74 = 80
        ''' <summary>RECEIPTINFOHHC v75</summary>
        FieldCount_v75 = 81
        ''' <summary>RECEIPTINFOHHC v85</summary>
        FieldCount_v85 = 82
        ''' <summary>RECEIPTINFOHHC v91</summary>
        FieldCount_v91 = 83

    End Enum

    Private Enum AuthRequestFieldCount As Integer
        ''' <summary>AUTHORISE V36</summary>
        FieldCount_v36 = 57
        ''' <summary>AUTHORISE v38</summary>
        FieldCount_v38 = 58
        ''' <summary>AUTHORISE v39</summary>
        FieldCount_v39 = 60
        ''' <summary>AUTHORISE v43</summary>
        FieldCount_v43 = 63
        ''' <summary>AUTHORISE v44</summary>
        FieldCount_v44 = 64
        ''' <summary>AUTHORISE v46</summary>
        FieldCount_V46 = 69
        ''' <summary>AUTHORISE v47</summary>
        FieldCount_v47 = 70
        ''' <summary>AUTHORISE v53</summary>
        FieldCount_v53 = 71
        ''' <summary>AUTHORISE v57</summary>
        FieldCount_v57 = 72
        ''' <summary>AUTHORISE v61</summary>
        FieldCount_v61 = 75
        ''' <summary>AUTHORISE v62</summary>
        FieldCount_v62 = 77
        ''' <summary>AUTHORISE v65</summary>
        FieldCount_v65 = 78
        ''' <summary>AUTHORISE v71</summary>
        FieldCount_v71 = 81
        ''' <summary>AUTHORISE v79</summary>
        FieldCount_v79 = 82
        ''' <summary>AUTHORISE v91</summary>
        FieldCount_v91 = 83
        ''' <summary>AUTHORISE v92</summary>
        FieldCount_v92 = 84
        ''' <summary>AUTHORISE v95</summary>
        FieldCount_v95 = 85
        ''' <summary>AUTHORISE v100</summary>
        FieldCount_v100 = 86
    End Enum

    ''' <summary>
    ''' Number of fields in tx info packet between PR and EPOS
    ''' </summary>
    Private Enum AuthResponseFieldCount As Integer
        ''' <summary>AUTHRESPONSE v36</summary>
        FieldCount_v36 = 41
        ''' <summary>AUTHRESPONSE v38</summary>
        FieldCount_v38 = 43
        ''' <summary>AUTHRESPONSE v39</summary>
        FieldCount_v39 = 44
        ''' <summary>AUTHRESPONSE v50</summary>
        FieldCount_v50 = 47
        ''' <summary>AUTHRESPONSE v56</summary>
        FieldCount_v56 = 48
        ''' <summary>AUTHRESPONSE v61</summary>
        FieldCount_v61 = 49
        ''' <summary>AUTHRESPONSE v62</summary>
        FieldCount_v62 = 50
        ''' <summary>AUTHRESPONSE v63</summary>
        FieldCount_v63 = 51
        ''' <summary>AUTHRESPONSE v64</summary>
        FieldCount_v64 = 52
        ''' <summary>AUTHRESPONSE v67</summary>
        FieldCount_v67 = 53
        ''' <summary>AUTHRESPONSE v68</summary>
        FieldCount_v68 = 54

    End Enum

    Private Enum SaveRequestFieldCount As Integer
        ''' <summary>SAVE v36</summary>
        FieldCount_v36 = 64
        ''' <summary>SAVE v37</summary>
        FieldCount_v37 = 70
        ''' <summary>SAVE V38</summary>
        FieldCount_V38 = 71
        ''' <summary>SAVE v39</summary>
        FieldCount_v39 = 74
        ''' <summary>SAVE v43</summary>
        FieldCount_v43 = 77
        ''' <summary>SAVE v44</summary>
        FieldCount_v44 = 78
        ''' <summary>SAVE v46</summary>
        FieldCount_v46 = 83
        ''' <summary>SAVE v47</summary>
        FieldCount_v47 = 85
        ''' <summary>SAVE v61</summary>
        FieldCount_v61 = 88
        ''' <summary>SAVE v100</summary>
        FieldCount_v100 = 93
    End Enum

    Private Enum SaveResponseFieldCount As Integer
        ''' <summary>SAVRESPONSE v36</summary>
        FieldCount_v36 = 3
        ''' <summary>SAVRESPONSE v50</summary>
        FieldCount_v50 = 4
        ''' <summary>SAVRESPONSE v56</summary>
        FieldCount_v56 = 6
        ''' <summary>SAVRESPONSE v62</summary>
        FieldCount_v62 = 7
        ''' <summary>SAVRESPONSE v63</summary>
        FieldCount_v63 = 8
        ''' <summary>SAVRESPONSE v64</summary>
        FieldCount_v64 = 9

    End Enum

    Private Enum SmAddAmdountResponseCount As Integer
        FieldCount_v36 = 15
        FieldCount_v46 = 18
        FieldCount_v50 = 19
    End Enum
    
    Public Enum PRPAYLOADPACKET_FIELDIDTOVERBOSE As Integer
        ''' <summary>transaction type</summary>
        PRPAYLOADPACKET_FTV_TRANSTYPE
        ''' <summary>data entry type</summary>
        PRPAYLOADPACKET_FTV_DATAENTRY
        ''' <summary>transaction mode</summary>
        PRPAYLOADPACKET_FTV_TRANSMODE
        ''' <summary>authorisation source</summary>
        PRPAYLOADPACKET_FTV_AUTHSRC
        ''' <summary>response code</summary>
        PRPAYLOADPACKET_FTV_RESPCODE
    End Enum

    Public Enum PRPAYLOADPACKET_PACKETTYPE As Integer
        ''' <summary>AUTHREQUEST packet</summary>
        PRPAYLOADPACKET_PT_AUTHREQUEST
        ''' <summary>SAVEREQUEST packet</summary>
        PRPAYLOADPACKET_PT_SAVEREQUEST      ' 1
        ''' <summary>CANCELREQUEST packet</summary>
        PRPAYLOADPACKET_PT_CANCELREQUEST    ' 2
        ''' <summary>RECEIPTINFORESPONSE packet</summary>
        PRPAYLOADPACKET_PT_RECEIPTINFORESPONSE  ' 3
        ''' <summary>PAYROUTERCSV packet</summary>
        PRPAYLOADPACKET_PT_PAYROUTERCSV     ' 4
        ''' <summary>AUTHRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_AUTHRESPONSE     ' 5
        ''' <summary>CANCELRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_CANCELRESPONSE   ' 6
        ''' <summary>SAVRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_SAVERESPONSE     ' 7
        ''' <summary>EMVOPENCARDREQUEST packet</summary>
        PRPAYLOADPACKET_PT_EMVOPENCARDREQUEST   ' 8
        ''' <summary>EMVOPENCARDRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVOPENCARDRESPONSE ' 9
        ''' <summary>EMVADDAMOUNTREQUEST packet</summary>
        PRPAYLOADPACKET_PT_EMVADDAMOUNTREQUEST '10
        ''' <summary>EMVADDAMOUNTRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVADDAMOUNTRESPONSE '11
        ''' <summary>EMVPREONLINEREQUEST packet</summary>
        PRPAYLOADPACKET_PT_EMVPREONLINEREQUEST '12
        ''' <summary>EMVPREONLINERESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVPREONLINERESPONSE '13
        ''' <summary>EMVONLINEAUTHRSPREQUEST packet</summary>
        PRPAYLOADPACKET_PT_EMVAUTHRSPREQUEST '14
        ''' <summary>EMVONLINEAUTHRSPRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVAUTHRSPRESPONSE '15
        ''' <summary>EMVPINBYPASSRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVPINBYPASSRESPONSE '16
        ''' <summary>EMVCLOSECARDREQUESTpacket</summary>
        PRPAYLOADPACKET_PT_EMVCLOSECARDREQUEST  '17
        ''' <summary>EMVCLOSECARDRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVCLOSECARDRESPONSE '18
        ''' <summary>PETROLAUTHREQUEST packet</summary>
        PRPAYLOADPACKET_PT_PETROLAUTHREQUEST    '19
        ''' <summary>PETROLAUTHRESPONE packet</summary>
        PRPAYLOADPACKET_PT_PETROLAUTHRESPONSE   '20
        ''' <summary>PETROLSAVEREQUEST packet</summary>
        PRPAYLOADPACKET_PT_PETROLSAVEREQUEST    '21
        ''' <summary>EMVFALLBACKREQUEST packet</summary>
        PRPAYLOADPACKET_PT_EMVFALLBACKREQUEST   '22
        ''' <summary>EMVFALLBACKRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVFALLBACKRESPONSE  '23
        ''' <summary>E2EESAVEREQUEST packet</summary>
        PRPAYLOADPACKET_PT_E2EESAVEREQUEST      '24
        ''' <summary>EMVNOTIFYCONFIRMREQUEST packet</summary>
        PRPAYLOADPACKET_PT_EMVNOTIFYCONFIRMREQUEST  '25
        ''' <summary>EMVNOTIFYCONFIRMRESPONSE packet</summary>
        PRPAYLOADPACKET_PT_EMVNOTIFYCOFIRMRESPONSE '26
        ''' <summary>EMVCONTACTLESSINFO packet</summary>
        PRPAYLOADPACKET_PT_EMVCONTACTESSINFO   '27
        ''' <summary>PETROLPRODUCTINFO packet</summary>
        PRPAYLOADPACKET_PT_PETROLPRODUCTINFO   '28
        ''' <summary>TERMINAL INSTRUCTION packet</summary>
        PRPAYLOADPACKET_PT_TERMINALINSTRUCTION   '29
        ' Other spellings of the types above, with the same values.
        PRPAYLOADPKT_PRIVATESAVE = PRPAYLOADPACKET_PT_SAVERESPONSE
        PRPAYLOAD_PT_RI = PRPAYLOADPACKET_PT_RECEIPTINFORESPONSE
        PRPAYLOAD_PT_PPI = PRPAYLOADPACKET_PT_PETROLPRODUCTINFO
        PRPYLDPKT_PT_TERMINALINSTRUCTION = PRPAYLOADPACKET_PT_TERMINALINSTRUCTION
    End Enum

    Private Function GetPinValidationID(strType As String) As PRClientTransInfo.PRTRANSINFO_PINVALIDATION
        Dim lRetVal As PRClientTransInfo.PRTRANSINFO_PINVALIDATION
        Const THISPROCNAME As String = "GetPinValidationID"

        Try
            Select Case strType
                Case "T" : lRetVal = PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYTILL
                Case "B" : lRetVal = PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYPASSED
                Case Else : lRetVal = PRClientTransInfo.PRTRANSINFO_PINVALIDATION.PRTRANSINFO_PV_BYZENVITO
            End Select

        Catch ex As Exception
        End Try

        Return lRetVal
    End Function

    ''' <summary>Returns the string identifier for a response code so it can be embedded in a receipt cryptogram</summary>
    Private Function GetResponseCodeStrID(lResponseCode As PRClientTransInfo.PRTRANSINFO_RESPONSECODE) As String
        Select Case lResponseCode
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_AUTHORISED : Return "A"              ' Authorised
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_DECLINED : Return "D"               ' Declined
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_RECEIPTINFOERROR : Return "E"       ' Receipt info invalid
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_REFERRED : Return "R"               ' Referred
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_UNCONFIRMED : Return "U"            ' Unconfirmed
            Case PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_FALLFORWARD : Return "W"            ' Fall Forward
            Case Else : Return " "                                                                            ' Unknown
        End Select
    End Function

    Private Sub GenerateReceiptCryptogram(ByRef oTxInfo As PRClientTransInfo)
        Dim strFieldData As String = ""
        Dim strReceiptCryptogram As String = ""
        Const THISPROCNAME As String = "GenerateReceiptCryptogram"

        '******************************************************************************************
        ' This functions generates the raw data used to sign the transaction for the terminal
        '******************************************************************************************

        Try
            Dim oHash As New Hash
            Dim lAmount As Integer
            Dim lReturnCode As Integer
            Dim lPos As Integer
            Dim oPadExtract As New PadExtract

            oTxInfo.strReceiptCryptogram = ""

            '***************************************************************************************
            ' Take the last 4 digits of the pan, the transaction type, the total amount requested, 
            ' the amount returned to the epos terminal (not the card amount) and the authcode (if there
            ' is one for accepted transaction)
            '***************************************************************************************
            strFieldData = VB6Wrapper.Right(oTxInfo.strPan, 4)
            strFieldData = strFieldData & GetTransTypeStr(oTxInfo.lTransactionType, oTxInfo.bTransactionCancelled)

            lAmount = TextUtils.ConvertToInt(oTxInfo.strSaleAmount) + TextUtils.ConvertToInt(oTxInfo.strCashAmount) + TextUtils.ConvertToInt(oTxInfo.strGratuity)

            strFieldData = strFieldData & oPadExtract.PadString(CStr(lAmount), PadExtract.PaddingType.PAD_LEFTZERO, 11)
            ' Now add in the transaction date and time
            strFieldData = strFieldData & oTxInfo.strTransactionDate & VB6Wrapper.Left(oTxInfo.strTransactionTime, 4)
           
            ' also add the result
            strFieldData &= GetResponseCodeStrID(oTxInfo.lResponseCode)

            ' And generate the receipt cryptogram
            lReturnCode = oHash.GenerateHash(Hash.HashType.HASH_SHA1, strFieldData, strReceiptCryptogram)

            If lReturnCode = 0 Then
                For lPos = 1 To 40 Step 2
                    oTxInfo.strReceiptCryptogram = oTxInfo.strReceiptCryptogram & VB6Wrapper.Mid(strReceiptCryptogram, lPos, 1)
                Next lPos
            End If

            oPadExtract = Nothing

        Catch ex As Exception
        End Try
    End Sub

    Private Function GetDccExtraData(ByRef oTxInfo As PRClientTransInfo) As String
        '   ForeignSourceTimestamp                  ForeignSourceTimestamp - 8 digits - yyyymmdd
        '   RateSrce                                RateSource - 2AN
        '   DccDisplayOptions							DccDisplayOptions - single BCD byte
        '   ExchangeRateDisplayDecimals			ExchangeRateDisplayDecimals - single decimal digit
        '   MarkupTrailerText						    MarkupTrailerText - Three lines of text, each up to 40 char in length
        Dim oStrBuilder As New StringBuilder("")

        oStrBuilder.Append(oTxInfo.DccMargin)
        oStrBuilder.Append("~")

        ' lDccMarginAbs and strDccMarginCIRCUIT should not be returned in the baccccv line
        oStrBuilder.Append("0")
        oStrBuilder.Append("~")

        oStrBuilder.Append(oTxInfo.strForeignSourceTimestamp)
        oStrBuilder.Append("~")

        oStrBuilder.Append(oTxInfo.strRateSource)
        oStrBuilder.Append("~")

        oStrBuilder.Append(oTxInfo.lDccDisplayOptions)
        oStrBuilder.Append("~")

        oStrBuilder.Append(oTxInfo.lExchangeRateDisplayDecimals)
        oStrBuilder.Append("~")

        oStrBuilder.Append(oTxInfo.strMarkupTrailerText)

        Return oStrBuilder.ToString
    End Function

    Public Sub ObscureSensitiveDataInPacket(ByRef strPacket As String, _
                                                  ByVal bControlPacket As Boolean)
        Const THISPROCNAME As String = "ObscureSensitiveDataInPacket"
        Dim oHeaderPkt As TPRHeaderPkt
        Dim oCSVRecord As CSVRecord
        Dim strFieldData As String = ""
        Dim strFieldValue As String = ""
        Dim strCSVPart As String = ""
        Dim strFields(0) As String
        Dim lFieldCount As Int16
        Dim lCsvStart As Integer
        Dim oObscure As TObscureTrackData
        Dim lPos As Integer = 0

        Try
            ' create a new Header record
            oHeaderPkt = New TPRHeaderPkt(_session)
            oCSVRecord = New CSVRecord
            oObscure = New TObscureTrackData

            If TextUtils.GetCharacterCount(strPacket, CByte(Asc(",")), lPos, 0) >= 8 Then
                ' breakout data into individual fields
                strFieldData = strPacket
                oHeaderPkt.BreakOutPacket(strFieldData)

                ' refresh the value of bControlPacket flag
                bControlPacket = (oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DELAY) Or (oHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PING)

                If bControlPacket = False Then
                    ' chech if packet contains header. if it does strCSVPart will contain CSV part of packet and strFields array will contain array od data fields
                    oHeaderPkt.CheckForCSVHeader(strFieldData, strFieldValue, strCSVPart, lCsvStart)
                    oCSVRecord.BreakOutFields(strFields, lFieldCount, strCSVPart)
                    Select Case oHeaderPkt.lPacketType
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCARDINFO
                            ' elements in the response array -- see function BuildOpenCardResponse
                            ' 1 - lStatus
                            ' 2 - PAN
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                strFields(1) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(1))
                                oObscure.ObscureTrackData(strFields(2), strFieldData)
                                strFields(2) = strFieldData
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMADDAMOUNT
                            ' elements in the response array -- see function BuildOpenCardResponse
                            ' 1 - lStatus
                            ' 2 - PAN
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                strFields(2) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(2))
                                oObscure.ObscureTrackData(strFields(3), strFieldData)
                                strFields(3) = strFieldData

                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMPREONLINE
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                ' obscure track 2 field
                                oObscure.ObscureTrackData(strFields(17), strFieldData)
                                strFields(17) = strFieldData

                                ' also obscure pinblock
                                If strFields(24).Trim.StartsWith("OPIN") Then
                                    Dim lCount As Int16
                                    Dim oStrBuilder As New StringBuilder("")
                                    Dim lPinPos As Integer = 1
                                    Dim strPinParts() As String

                                    strPinParts = TextUtils.BreakoutListOfFieldValues(strFields(24), ":")
                                    lCount = strPinParts.Length
                                    If lCount > 1 Then
                                        oStrBuilder.Append(strPinParts(0))
                                        While lPinPos < lCount
                                            oStrBuilder.Append(":")
                                            oStrBuilder.Append(StrDup(strPinParts(lPinPos).Length, "*"))
                                            lPinPos += 1
                                        End While
                                        strFields(24) = oStrBuilder.ToString
                                    End If
                                End If
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCLOSE
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                ' obscure track 2 field
                                oObscure.ObscureTrackData(strFields(25), strFieldData)
                                strFields(25) = strFieldData
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMFALLBACK
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                oObscure.ObscureTrackData(strFields(3), strFieldData)
                                strFields(3) = strFieldData
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDENQUIRY
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                ' Pan
                                strFields(2) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(2))
                                ' Track 2
                                oObscure.ObscureTrackData(strFields(3), strFieldData)
                                strFields(3) = strFieldData
                            Else
                                ' Response packet
                                ' Obscure the pan output parm
                                strFields(2) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(2))
                                ' track 2
                                oObscure.ObscureTrackData(strFields(17), strFieldData)
                                strFields(17) = strFieldData

                                If Not String.IsNullOrEmpty(strFields(26)) Then
                                    ' Hashed Pan
                                    strFields(26) = Zenvito.Library.Common.ObscureData.ObscurePortionOfString(strFields(26), 0, strFields(26).Length - 4)
                                End If
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_AUTHORISE
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                ' Obscure Pan
                                strFields(14) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(14))

                                ' Obscure cv2
                                strFields(20) = ObscureCv2Value(strFields(20))

                                ' Track 2
                                oObscure.ObscureTrackData(strFields(18), strFieldData)
                                strFields(18) = strFieldData

                                ' Hashed Pan
                                If Not String.IsNullOrEmpty(strFields(52)) Then
                                    ' Obscure all but the last 4 digits of the hashed pan.
                                    strFields(52) = Zenvito.Library.Common.ObscureData.ObscurePortionOfString(strFields(52), 0, strFields(52).Length - 4)
                                End If
                            Else
                                ' Response packet
                                strFields(4) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(4))
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SAVETRANS, _
                             TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PRIVATESAVE
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                ' Obscure Pan
                                If TextUtils.IsNumeric(strFields(14)) Then
                                    strFields(14) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(14))
                                End If

                                ' Obscure cv2
                                strFields(20) = ObscureCv2Value(strFields(20))

                                ' Track 2
                                oObscure.ObscureTrackData(strFields(18), strFieldData)
                                strFields(18) = strFieldData
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REPORT
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the Summary report
                                strFields(15) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(15))
                            End If
                         
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCENQUIRY
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                ' Obscure Track2
                                oObscure.ObscureTrackData(strFields(0), strFieldData)
                                strFields(0) = strFieldData
                                'Obscueure pan
                                strFields(1) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(1))
                            Else
                                oObscure.ObscureTrackData(strFields(5), strFieldData)
                                strFields(5) = strFieldData
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PREAUTHINFO
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the Summary report
                                strFields(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(0))
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_DCCNOTIFICATION
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                ' Obscure pan
                                strFields(12) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(12))
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_STANDINCHECK
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the Summary report
                                strFields(1) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(1))
                                ' Obscure track2
                                oObscure.ObscureTrackData(strFields(0), strFieldData)
                                strFields(0) = strFieldData

                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_RECEIPTINFO
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                'Obtain the card number from the old and new Summary Report
                                strFields(16) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(16))
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_GIFTCARDADMIN
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                ' Obscure track data or card numbers.
                                If VB6Wrapper.Instr(strFields(0), "=") > 0 Then
                                    ' Obscure track2
                                    oObscure.ObscureTrackData(strFields(0), strFieldData)
                                    strFields(0) = strFieldData
                                Else
                                    strFields(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(0))
                                End If

                                If VB6Wrapper.Instr(strFields(1), "=") > 0 Then
                                    ' Obscure track2
                                    oObscure.ObscureTrackData(strFields(1), strFieldData)
                                    strFields(1) = strFieldData
                                Else
                                    strFields(1) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(1))
                                End If
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPENQUIRY
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the topup request
                                strFields(1) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(1))
                                'Obscure the track 2 data
                                oObscure.ObscureTrackData(strFields(2), strFieldData)
                                strFields(2) = strFieldData
                            Else
                                'Obtain the card number from the topup response
                                strFields(2) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(2))
                                'Obscure the outgoing pertinent Track 2 data
                                oObscure.ObscureTrackData(strFields(3), strFieldData)
                                strFields(3) = strFieldData
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TOPUPAUTH
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the top up request
                                strFields(2) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(2))
                                'Obscure the track 2 data
                                oObscure.ObscureTrackData(strFields(4), strFieldData)
                                strFields(4) = strFieldData
                            Else
                                'Obtain the card number from the top up response
                                strFields(2) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(2))
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLAUTH

                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the request
                                strFields(8) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(8))
                                'Obscure the track 2 data
                                oObscure.ObscureTrackData(strFields(11), strFieldData)
                                strFields(11) = strFieldData
                            Else
                                'Obtain the card number from the response
                                strFields(3) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(3))
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLSAVE
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the request
                                strFields(8) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(8))
                                'Obscure the track 2 data
                                oObscure.ObscureTrackData(strFields(11), strFieldData)
                                strFields(11) = strFieldData
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_CARDTOKEN
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                'Obtain the card number from the request
                                strFields(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(0))
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PINVERIFY
                            'Obtain the OPIN value from the response
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                If lFieldCount > 1 Then
                                    If strFields(1).Trim.StartsWith("OPIN") Then
                                        Dim lCount As Int16
                                        Dim oStrBuilder As New StringBuilder("")
                                        Dim lPinPos As Integer = 1
                                        Dim strPinParts() As String

                                        strPinParts = TextUtils.BreakoutListOfFieldValues(strFields(1), ":")
                                        lCount = strPinParts.Length
                                        If lCount > 1 Then
                                            oStrBuilder.Append(strPinParts(0))
                                            While lPinPos < lCount
                                                oStrBuilder.Append(":")
                                                oStrBuilder.Append(StrDup(strPinParts(lPinPos).Length, "*"))
                                                lPinPos += 1
                                            End While
                                            strFields(1) = oStrBuilder.ToString
                                        End If
                                    Else
                                        strFields(1) = "PIN:****"
                                    End If
                                End If
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PASSWORD
                            'Obtain the old and new password fields from the request
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                If lFieldCount > 1 Then
                                    strFields(0) = "OLDPWD:****"
                                    strFields(1) = "NEWPWD:****"                                                 
                                End If
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMGETDATA
                            ' when using configuration pins, PED will return sensitive data(SC and security number)
                            ' obscure configuration pin returned by PED excluding firs two digits
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                strFields(0) = Zenvito.Library.Common.ObscureData.ObscurePortionOfString(strFields(0), 0, 0)
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSRECEIPTINFO
                            ' response from TFS will contain track data
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE _
                            AndAlso lFieldCount >= 22 Then
                                Dim strTrack2Parts() As String
                                Dim lCount As Int32

                                ' check track 2 data field, which should contain panElement:expiryDate:ValidDateFrom:IssueNo
                                ' if PAN element is not masked, obascure the PAN and re-construct data field
                                strTrack2Parts = TextUtils.BreakoutListOfFieldValues(strFields(21), ":")
                                lCount = 0
                                If Not strTrack2Parts Is Nothing AndAlso strTrack2Parts.Length > 0 Then
                                    strTrack2Parts(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strTrack2Parts(0))
                                    strFields(21) = ""
                                    For lCount = 0 To strTrack2Parts.Length - 1
                                        strFields(21) = strFields(21) & strTrack2Parts(lCount)
                                        If lCount < strTrack2Parts.Length - 1 Then
                                            strFields(21) = strFields(21) & ":"
                                        End If
                                    Next
                                End If
                            End If

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFSSAVE
                            ' save request from TFS will contain track data
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST _
                            AndAlso lFieldCount >= 26 Then
                                Dim strTrack2Parts() As String
                                Dim lCount As Int32

                                strTrack2Parts = TextUtils.BreakoutListOfFieldValues(strFields(25), ":")
                                lCount = 0
                                If Not strTrack2Parts Is Nothing AndAlso strTrack2Parts.Length > 0 Then
                                    strTrack2Parts(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strTrack2Parts(0))
                                    strFields(25) = ""
                                    For lCount = 0 To strTrack2Parts.Length - 1
                                        strFields(25) = strFields(25) & strTrack2Parts(lCount)
                                        If lCount < strTrack2Parts.Length - 1 Then
                                            strFields(25) = strFields(25) & ":"
                                        End If
                                    Next
                                End If
                            End If
                            ' no need obscure FSN(field 26) in save request

                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TFELLIGIBILITY
                            ' request from TFS will contain track data
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST Then
                                strFields(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(0))
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCONTACTLESSINFO
                            ' elements in the response array -- see function BuildOpenCardResponse
                            ' 1 - lStatus
                            ' 2 - PAN
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                ' obscure pan
                                strFields(0) = Zenvito.Library.Common.ObscureData.ObscureCardNumber(strFields(0))
                                ' obscure track2 data
                                strFieldData = ""
                                oObscure.ObscureTrackData(strFields(1), strFieldData)
                                strFields(1) = strFieldData

                                ' also obcurwe pin
                                If strFields(35).Trim.StartsWith("OPIN") Then
                                    Dim lCount As Int16
                                    Dim oStrBuilder As New StringBuilder("")
                                    Dim lPinPos As Integer = 1
                                    Dim strPinParts() As String

                                    strPinParts = TextUtils.BreakoutListOfFieldValues(strFields(35), ":")
                                    lCount = strPinParts.Length
                                    If lCount > 1 Then
                                        oStrBuilder.Append(strPinParts(0))
                                        While lPinPos < lCount
                                            oStrBuilder.Append(":")
                                            oStrBuilder.Append(StrDup(strPinParts(lPinPos).Length, "*"))
                                            lPinPos += 1
                                        End While
                                        strFields(35) = oStrBuilder.ToString
                                    End If

                                Else
                                    strFields(35) = "PIN:****"
                                End If
                            End If
                        Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_SMCHIPFUELREQUIREMENT
                            ' elements in the response array -- see function BuildSmChipFuelRequirementResponse
                            ' 1 - lStatus
                            ' 2 - PAN

                            ' Responsetext from Chip&Fuel terminal contain masked PAN.
                            If oHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_RESPONSE Then
                                If Not String.IsNullOrEmpty(strFields(2)) Then
                                    strFields(2) = Zenvito.Library.Common.ObscureData.ObscurePortionOfString(strFields(2), 0, strFields(2).Length - 4)
                                End If
                            End If
							
                    End Select

                    ' rebuild control packet
                    strFieldData = ""
                    oCSVRecord.BuildPacket(strFields, lFieldCount, strFieldData)
                    strPacket = strFieldValue & strFieldData
                End If
            End If

        Catch ex As Exception
            ' the packet could not be processed, so none of it is returned in readable form
            strPacket = StrDup(Len(strPacket), "*")
        End Try
    End Sub

    Public Function ObscureCv2Value(strCv2 As String) As String
        Dim strObscuredVal As String = ""
        Dim lLen As Int64

        lLen = VB6Wrapper.Len(strCv2)
        If lLen = 1 Then
            strObscuredVal = "*"
        ElseIf lLen = 2 Then
            strObscuredVal = "**"
        ElseIf lLen = 3 Then
            strObscuredVal = "***"
        ElseIf lLen = 4 Then
            strObscuredVal = "****"
        ElseIf lLen > 5 Then
            strObscuredVal = "*****"
        End If

        Return strObscuredVal
    End Function
    ''' <summary>
    ''' Breaks out the Smart Manager contactless info response into the transaction info
    ''' </summary>
    Private Function BreakOutSmContactlessInfoResponse(ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String)
        Dim lRetVal As Integer = 1
        Dim lFieldCount As Int16 = 0
        Dim strFields(0) As String
        Dim oRecord As New CSVRecord
        Dim lReturnCode As Integer

        lReturnCode = oRecord.BreakOutFields(strFields, lFieldCount, strPacket)

        If lReturnCode <> 0 Then
            m_strErrorMessage = "Error breaking out Smart Manager close card response packet"
            m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTCLOSECARD
        ElseIf lFieldCount < 35 Then
            m_strErrorMessage = "Invalid number of fields in Smart Manager contactess info response packet"
            m_lErrorCode = ERRNO_PRPAYLOADPACKET_CONTACTLESSINFOINVALIDNOFIELDS
        Else
            oTxInfo.strPan = strFields(0)
            oTxInfo.strTrack2Data = strFields(1)
            oTxInfo.strEmvApplicationIdentifier = strFields(2)
            oTxInfo.strEmvApplicationLabel = strFields(3)
            oTxInfo.strEmvPreferredApplicationLabel = strFields(4)
            oTxInfo.lForceOnline = GetForceOnlineTypeID(strFields(5))
            oTxInfo.strCardHolderName = strFields(6)
            oTxInfo.strEmvPanSequenceNo = strFields(7)
            oTxInfo.strStartDate = strFields(8)
            oTxInfo.strExpiryDate = strFields(9)
            ' fields 10,11,12 and 13 are used to populate strCardIdData and strOptions in 
            ' call to CBSetOpenCard function. This is done in prpos.cls.BuildOpenCardResponse
            ' issuer auth resp, REMOVED DUE TO EMV COMPLIANCE - April/May 2006
            oTxInfo.lCustomerVerification = GetCvmTypeId(strFields(14))
            oTxInfo.lResponseCode = GetResponseCodeTypeID(strFields(15))

            oTxInfo.strEmvTerminalType = strFields(16)
            oTxInfo.strEmvTransCryptogram = strFields(17)
            oTxInfo.strEmvAip = strFields(18)
            oTxInfo.strEmvAtc = strFields(19)
            oTxInfo.strEmvUnpredictableNumber = strFields(20)
            oTxInfo.strEmvTvr = strFields(21)
            oTxInfo.strEmvCryptogramTransType = strFields(22)
            oTxInfo.strEmvIssuerAuthData = strFields(23)
            oTxInfo.strEmvDfName = strFields(24)
            oTxInfo.strEmvAppVersion = strFields(25)
            ' argsResponse(26) is reserved
            oTxInfo.strEmvCvmr = strFields(27)
            oTxInfo.strAvailableOfflineSpend = strFields(28)
            oTxInfo.strEmvTerminalCapabilities = strFields(29)
            oTxInfo.strEmvFormfactor = strFields(30)
            oTxInfo.strEmvCustomerExclusiveData = strFields(31)
            oTxInfo.strEmvTransactionInfo = strFields(32)
            oTxInfo.strEmvResponseCode = strFields(33)

            ' TLV data for chip card result is in field 34. Check SerialDccLib's 
            ' CardReadTlvData class for a breakdown.
            ' Alias TLV data is also in field 34.
            ' TLV data for service result is also in field 34.
            _session.AddCardHolderTlvData(strFields(34), False)

            If lFieldCount >= 36 Then
                ' Pin block. If the PC receives a pin block as part of an online request in the offline 
                ' mode, the PC should cancel the transaction.
                If strFields(35).Length > 0 Then
                    ' pin block received in offline mode
                    TPRClientLog.LogErrorCodeAndMsg(0, "Pin block received from ped. This is not allowed in offline mode. Abondoning the transaction")
                Else
                    ' we have successfully parsed the response msg
                    lRetVal = 0
                End If
            Else
                ' we have successfully parsed the response msg
                lRetVal = 0
            End If

        End If

        Return lRetVal
    End Function

    ''' <summary>
    ''' Reading card at beginning of an smart manager style emv transaction.
    ''' </summary>
    Public Function BuildSmContactlessInfoRequest(ByRef oTxInfo As PRClientTransInfo, ByRef oExtraInfo As TPRExtraPacketData, ByRef strPacket As String) As Integer
        Dim strFields(-1) As String
        Dim lFieldCount As Integer = 0
        Dim oRecord As New CSVRecord

        strPacket = ""

        ' Field 1      - CardReaderIndex
        ' Field 2      - Pin Pad Authentication code
        lFieldCount = 2
        ReDim strFields(lFieldCount - 1)

        strFields(0) = CStr(oExtraInfo.lCardReaderIndex)
        strFields(1) = _session.GetPedAuthenticationData()

        oRecord.BuildPacket(strFields, lFieldCount, strPacket)

        Return 0

    End Function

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

End Class
