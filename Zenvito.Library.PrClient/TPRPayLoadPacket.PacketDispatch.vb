' Translates between a transaction-info object and comma-separated payload packet strings.
' BuildPacket and BreakOutPacket pick a per-type builder or parser from the packet type, and the
' small Get* helpers turn enum values into the one-letter or digit codes used in packet fields,
' and back. All of them report through an integer result (PR_OK or PR_FAIL) and record the reason
' in m_strErrorMessage and m_lErrorCode. Petrol product info responses are not stored on the
' transaction; they are rewritten as a pc.csv file beside the session's configuration. The
' constructor must be given a session for that file to land in the configuration folder rather
' than the current directory.
Imports System.IO
Imports Zenvito.Library.Common
Imports PR_CommonFS = Zenvito.Library.Common.FileSystem

''' <summary>
''' Partial definition of a class that deals with PayLoad packet data
''' </summary>
''' <remarks></remarks>
Partial Friend Class TPRPayLoadPacket
    ''' <summary>
    ''' Success code returned by the dispatchers and parsers; also compared against
    ''' CSVRecord.BreakOutFields, which uses the same zero-means-success convention.
    ''' </summary>
    Private Const PR_OK As Integer = 0
    ''' <summary>
    ''' Failure code; every failure path here sets m_strErrorMessage and m_lErrorCode before
    ''' returning it.
    ''' </summary>
    Private Const PR_FAIL As Integer = 1

    ''' <summary>
    ''' Holds only the latest failure text: the methods here overwrite it on error but never clear
    ''' it on success, so read it only after a PR_FAIL result.
    ''' </summary>
    Private m_strErrorMessage As String = "" 'holds latest error description 

    'SSL security has been attempted, but had problems communicating with the Visa Directory Server

    'SSL security has been attempted, but had problems communicating with the MasterCard Directory Server

    Public Sub New(ByRef session As PRClientSession)
        ' With no session the method logs and returns early, leaving _session unset;
        ' BreakOutPetrolProductInfoResponse then writes pc.csv to the current directory instead of
        ' the configuration folder.
        If (session Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.NORMAL, "Null value(s) passed", 0, New ErrorInfo(), -1)
            Return

        End If

        Me._session = session
    End Sub

    ''' <summary>
    ''' Maps the card-security-attempted enum to its packet code. SSL gives "S", the scheme-specific
    ''' values give "V" or "M", the combined values come from the SEC_* constants, and no-security
    ''' or any unlisted value gives "". Note that "S" here means SSL, while GetSecurityResultStr
    ''' uses "S" for a successful authentication, so the two fields must not be swapped.
    ''' </summary>
    Private Function GetSecurityAttemptStr(ByVal lSec As PRClientTransInfo.PRTRANSINFO_MCVISASECURITY) As String
        Try
            Dim strSecurity As String = ""

            Select Case lSec
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_NOSECURITY
                        strSecurity = ""
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_SSL
                        strSecurity = "S"
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_VBV
                        strSecurity = "V"
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_MCSECURECODE
                        strSecurity = "M"
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_SSLVBV
                        strSecurity = SEC_SSLVBV
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITY.PRTRANSINFO_SEC_SSLMCSECURECODE
                        strSecurity = SEC_SSLMCSECURECODE
                End Select
            Return strSecurity

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Maps the security-result enum to a single letter: "S" for successful, "A" for attempted, "U"
    ''' for unable to verify. No-result and any unlisted value give "", so an empty field cannot
    ''' tell them apart.
    ''' </summary>
    Private Function GetSecurityResultStr(ByVal lRes As PRClientTransInfo.PRTRANSINFO_MCVISASECURITYRESULT) As String
        Try
            Dim strSecurity As String = ""

            Select Case lRes
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITYRESULT.PRTRANSINFO_SECRES_NORESULT
                        strSecurity = ""
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITYRESULT.PRTRANSINFO_SECRES_AUTHSUCCESSFUL
                        strSecurity = "S"
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITYRESULT.PRTRANSINFO_SECRES_AUTHATTEMPTED
                        strSecurity = "A"
                Case PRClientTransInfo.PRTRANSINFO_MCVISASECURITYRESULT.PRTRANSINFO_SECRES_UNABLETOVERIFY
                        strSecurity = "U"
                End Select
            Return strSecurity
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive, so "i" or "I " fall through. Nothing and unknown
    ''' letters give NOTRECURRING. This is the inverse of GetRecurringPaymentStr, and
    ''' NOTRECURRING round-trips through "".
    ''' </summary>
    Private Function GetRecurringPaymentId(ByVal paymentType As String) As PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT
        Dim paymentIdentifier As PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT = PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_NOTRECURRING

        ' Guards the Select so a missing value keeps the NOTRECURRING default set just above.
        If paymentType IsNot Nothing Then

            Select Case paymentType
                Case "I" : paymentIdentifier = PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_FIRSTPAYMENTFUTURERECURRING
                Case "H" : paymentIdentifier = PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_FIRSTPAYMENTFUTUREADHOC
                Case "R" : paymentIdentifier = PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_RECURRINGPAYMENT
                Case "A" : paymentIdentifier = PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_ADHOCPAYMENT
            End Select
        End If

        Return paymentIdentifier
    End Function

    ''' <summary>
    ''' NOTRECURRING and any unlisted value give "", which GetRecurringPaymentId maps back to
    ''' NOTRECURRING.
    ''' </summary>
    Private Function GetRecurringPaymentStr(ByVal paymentType As PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT) As String
        Dim paymentIdentifier As String = ""
        Select Case paymentType
            Case PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_FIRSTPAYMENTFUTURERECURRING
                paymentIdentifier = "I"
            Case PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_FIRSTPAYMENTFUTUREADHOC
                paymentIdentifier = "H"
            Case PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_RECURRINGPAYMENT
                paymentIdentifier = "R"
            Case PRClientTransInfo.PRTRANSINFO_RECURRINGPAYMENT.PRTRANSINFO_TFS_ADHOCPAYMENT
                paymentIdentifier = "A"
        End Select
        Return paymentIdentifier
    End Function

    ''' <summary>
    ''' Has no Try, unlike the security helpers. Unlike the other mappers, "not specified" becomes
    ''' an explicit "X" rather than "", so "" appears only for a value outside the three listed
    ''' cases.
    ''' </summary>
    Private Function GetCardOnFileTransactionInitiatedBy(ByVal cardOnFileTransactionInitiatedBy As PRClientTransInfo.CARD_ON_FILE_TRANS_INITIATED_BY) As String
        Dim paymentIdentifier As String = ""

        Select Case cardOnFileTransactionInitiatedBy
            Case PRClientTransInfo.CARD_ON_FILE_TRANS_INITIATED_BY.NOT_SPECIFIED
                paymentIdentifier = "X"
            Case PRClientTransInfo.CARD_ON_FILE_TRANS_INITIATED_BY.MERCHANT_INITIATED
                paymentIdentifier = "M"
            Case PRClientTransInfo.CARD_ON_FILE_TRANS_INITIATED_BY.CUSTOMER_INITIATED
                paymentIdentifier = "C"
        End Select

        Return paymentIdentifier
    End Function

    ''' <summary>
    ''' Encodes the TFS status as a digit string, "0" to "5" in enum order (for example
    ''' REJECTEDBYOPERATOR gives "4"). Any unlisted value gives "", which GetTfsStatusId reads back
    ''' as NOTSUPPORTED.
    ''' </summary>
    Private Function GetTfsStatusStr(ByVal lTfs As PRClientTransInfo.PRTRANSINFO_TFSSTATUS) As String
        Try
            Dim strTfs As String = ""

            'convert enumerated TFS status to string
            Select Case lTfs
                Case PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_NOTSUPPORTED
                        strTfs = "0"
                Case PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_INELIGABLEAMOUNT
                        strTfs = "1"
                Case PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_INELIGABLECOUNTRY
                        strTfs = "2"
                Case PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_INELIGABLEBIN
                        strTfs = "3"
                Case PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_REJECTEDBYOPERATOR
                        strTfs = "4"
                Case PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_ACCEPTEDBYOPERATOR
                        strTfs = "5"
                End Select
            Return strTfs

        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Inverse of GetTfsStatusStr. The function-name variable is preset to NOTSUPPORTED, so
    ''' Nothing, "", "9" or " 1" all decode to NOTSUPPORTED and re-encode as "0". The empty Catch
    ''' returns whatever value was assigned before the exception.
    ''' </summary>
    Private Function GetTfsStatusId(ByVal strTfs As String) As PRClientTransInfo.PRTRANSINFO_TFSSTATUS
        Try
            GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_NOTSUPPORTED

            'convert string TFS status to enumerated value
            Select Case strTfs
                Case "0"
                        GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_NOTSUPPORTED
                Case "1"
                        GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_INELIGABLEAMOUNT
                Case "2"
                        GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_INELIGABLECOUNTRY
                Case "3"
                        GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_INELIGABLEBIN
                Case "4"
                        GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_REJECTEDBYOPERATOR
                Case "5"
                        GetTfsStatusId = PRClientTransInfo.PRTRANSINFO_TFSSTATUS.PRTRANSINFO_TFS_ACCEPTEDBYOPERATOR
                End Select

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Builds packet from Tx question and Tx answer info 
    ''' </summary>
    ''' <param name="lPacketType">type of packet</param>
    ''' <param name="oTxInfo">transaction info to put in packet</param>
    ''' <param name="strPacket">string to be built if successful</param>
    ''' <param name="oExtraInfo">optional extra info to put in packet</param>
    ''' <returns>0 if successful, 1 if failed - sets error flag</returns>
    ''' <remarks></remarks>
    Public Function BuildPacket(ByVal lPacketType As PRPAYLOADPACKET_PACKETTYPE, ByRef oTxInfo As PRClientTransInfo, ByRef strPacket As String, Optional ByRef oExtraInfo As TPRExtraPacketData = Nothing) As Integer
        ' Starting from PR_FAIL means the Case Else branch returns failure without any extra
        ' assignment.
        Try
            Dim lRes As Integer = PR_FAIL

            Select Case lPacketType
                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHREQUEST
                        lRes = BuildPrAuthRequest(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVEREQUEST
                        ' Plain and end-to-end-encrypted save requests share one builder; only the
                        ' final Boolean differs.
                        lRes = BuildPrSaveRequest(oTxInfo, strPacket, oExtraInfo, False)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_E2EESAVEREQUEST
                        lRes = BuildPrSaveRequest(oTxInfo, strPacket, oExtraInfo, True)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELREQUEST
                        lRes = BuildPrCancelRequest(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV
                        lRes = BuildPrCsvPacket(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE
                        lRes = BuildPrAuthResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELRESPONSE
                        lRes = BuildPrCancelResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE
                        lRes = BuildPrSaveResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVOPENCARDREQUEST
                        lRes = BuildSmOpenCardRequest(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTREQUEST
                        lRes = BuildSmAddAmountRequest(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPREONLINEREQUEST
                        lRes = BuildSmPreOnlineRequest(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCLOSECARDREQUEST
                        lRes = BuildSmCloseCardRequest(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVAUTHRSPREQUEST
                        lRes = BuildSmAuthResponseRequest(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPINBYPASSRESPONSE
                        lRes = BuildSmPinBypassResponse(oTxInfo, strPacket, oExtraInfo)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHREQUEST
                        lRes = BuildPrPetrolAuthRequest(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLSAVEREQUEST
                        ' The petrol save request always passes False as the last argument; there
                        ' is no encrypted petrol variant in this dispatcher.
                        lRes = BuildPrPetrolSaveRequest(oTxInfo, strPacket, False)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVFALLBACKREQUEST
                        lRes = BuildSmFallbackRequest(oTxInfo, strPacket, oExtraInfo)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHRESPONSE
                        lRes = BuildPrPetrolAuthResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCONTACTESSINFO
                        lRes = BuildSmContactlessInfoRequest(oTxInfo, oExtraInfo, strPacket)

                ' An unrecognised packet type sets the error fields and falls through to return
                ' the preset PR_FAIL. Types that BreakOutPacket accepts, such as
                ' RECEIPTINFORESPONSE or PETROLPRODUCTINFO, land here because they cannot be
                ' built.
                Case Else
                    m_strErrorMessage = "Unknown transaction type"
                    m_lErrorCode = ERRNO_PRPAYLOADPACKET_UNKNOWNTRANSTYPE
                End Select

            Return lRes

        Catch ex As Exception
            ' Any exception from a builder ends up here, so callers see a single failure code with
            ' the builder's message prefixed by this method's name.
            m_strErrorMessage = "TPRPayloadPacketPkt.BuildPacket() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return PR_FAIL
        End Try
    End Function

    ''' <summary>
    ''' Break a PetroleumProductInfo response into pc.csv file
    ''' </summary>
    ''' <param name="oTxInfo"></param>
    ''' <param name="strPacket"></param>
    ''' <returns></returns>
    Public Function BreakOutPetrolProductInfoResponse(ByVal oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer
        ' Sized to one element as a starting buffer; BreakOutFields fills it with the packet's
        ' fields and reports how many in lCount.
        Dim strFields(0) As String
        Dim lCount As Short = 0
        Dim lRes As Integer

        Try
            lRes = PR_OK

            Dim csvMgr As New CSVRecord
            'break out fields and find out how many there are
            lRes = csvMgr.BreakOutFields(strFields, lCount, strPacket)
            If lRes <> PR_OK Then
                m_strErrorMessage = "Error breaking out Petrol Product Info response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTPETROLPRODUCTINFOKT
                Return PR_FAIL
            End If
            ' Five fields are required: terminal types, product codes, descriptions, unit prices
            ' and currencies, each a colon-separated list. Extra fields are ignored.
            If lCount < 5 Then
                m_strErrorMessage = "Too few fields in Petrol Product Info response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_PETROLPRODUCTINFOKTTOOFEWFIELDS

                Return PR_FAIL
            End If

            ' The five lists are parallel and are indexed by position within the terminal-type
            ' list. If any other list has fewer entries, the indexing below throws and the Catch
            ' returns PR_FAIL before the file is written. Extra entries in the other lists are
            ' simply ignored.
            Dim arrTerminalTypes As Object = strFields(0).Split({":"c})
            Dim arrProductCodes As Object = strFields(1).Split({":"c})
            Dim arrDescriptions As Object = strFields(2).Split({":"c})
            Dim arrUnitPrices As Object = strFields(3).Split({":"c})
            Dim arrCurrencies As Object = strFields(4).Split({":"c})

            Dim items As New List(Of String)

            If arrTerminalTypes IsNot Nothing Then

                ' The file starts with an "@H" header line and a "*3.0.0" line and ends with "@T",
                ' so it always has at least three lines, even for a single empty terminal type.
                items.Add("@H")
                items.Add("*3.0.0")
                Dim index As Integer = 0
                For Each terminalType As String In arrTerminalTypes
                    ' Each product becomes one line with empty fourth and sixth columns. For
                    ' example, fields "T1:T2", "10:20", "Unleaded:Diesel", "1.45:1.52" and
                    ' "GBP:GBP" give the lines "T1,10,Unleaded,,1.45,,GBP" and
                    ' "T2,20,Diesel,,1.52,,GBP".
                    Dim productInfo As String = String.Format("{0},{1},{2},,{3},,{4}", terminalType, arrProductCodes(index), arrDescriptions(index), arrUnitPrices(index), arrCurrencies(index))
                    items.Add(productInfo)
                    index += 1
                Next

                items.Add("@T")


            End If


            If items.Any() Then

                Dim filePath As String = String.Empty
                Dim fileName As String = "pc.csv"

                If _session IsNot Nothing Then
                    ' The configured location goes through ParsePath in its Windows form before
                    ' being combined with the file name.
                    filePath = PR_CommonFS.ParsePath(_session.Parameters.strConfigFileLocation, PR_CommonFS.OS.Windows)
                Else
                    ' use current directory
                    filePath = Directory.GetCurrentDirectory()
                End If


                fileName = Path.Combine(filePath, fileName)

                ' WriteAllLines creates the file or replaces it completely, so each response
                ' overwrites the previous product list rather than appending to it; IO errors
                ' reach the Catch below.
                File.WriteAllLines(fileName, items)
            End If


            Return PR_OK

        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPetrolProductInfoResponse() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return PR_FAIL
        End Try
    End Function

    ''' <summary>
    ''' Breaks out packet data into transaction info
    ''' </summary>
    ''' <param name="lPacketType">type of packet being broken out</param>
    ''' <param name="oTxInfo">TX question info</param>
    ''' <param name="oExtraInfo">new extra info structure</param>
    ''' <param name="strPacket">string containing bank reply packet</param>
    ''' <returns>0 if successful, 1 if failed - sets error flag</returns>
    ''' <remarks></remarks>
    Public Function BreakOutPacket(ByVal lPacketType As PRPAYLOADPACKET_PACKETTYPE, ByRef oTxInfo As PRClientTransInfo, ByVal strPacket As String, Optional ByRef oExtraInfo As TPRExtraPacketData = Nothing) As Integer
        Try
            ' Preset to PR_FAIL so an unknown type returns failure from the Case Else branch.
            Dim lRes As Integer = PR_FAIL

            Select Case lPacketType
                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_AUTHRESPONSE
                        lRes = BreakOutPrAuthResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_SAVERESPONSE
                        lRes = BreakOutPrSaveResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_CANCELRESPONSE
                        lRes = BreakOutPrCancelResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_RECEIPTINFORESPONSE
                        lRes = BreakOutPrReceiptInfoResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PAYROUTERCSV
                        ' The CSV parser is the only parser given the extra-info structure in this
                        ' position. The EMV add-amount, pre-online, close-card and fallback
                        ' parsers receive it too, in their own argument order.
                        lRes = BreakOutPrCsvPacket(oTxInfo, strPacket, oExtraInfo)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVOPENCARDRESPONSE
                        lRes = BreakOutSmOpenCardResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVADDAMOUNTRESPONSE
                        lRes = BreakOutSmAddAmountResponse(oTxInfo, oExtraInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVPREONLINERESPONSE
                        lRes = BreakOutSmPreOnlineResponse(oTxInfo, strPacket, oExtraInfo)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCLOSECARDRESPONSE
                        lRes = BreakOutSmCloseCardResponse(oTxInfo, strPacket, oExtraInfo)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLAUTHRESPONSE
                        lRes = BreakOutPrPetrolAuthResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVFALLBACKRESPONSE
                        lRes = BreakOutSmFallbackResponse(strPacket, oExtraInfo)

                ' Notify-confirm responses carry nothing to parse; they are accepted as successful
                ' without reading the packet.
                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVNOTIFYCOFIRMRESPONSE
                        lRes = PR_OK

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_EMVCONTACTESSINFO
                        lRes = BreakOutSmContactlessInfoResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_PETROLPRODUCTINFO
                        ' Unlike the other cases, this parser writes pc.csv instead of updating
                        ' the transaction info.
                        lRes = BreakOutPetrolProductInfoResponse(oTxInfo, strPacket)

                Case PRPAYLOADPACKET_PACKETTYPE.PRPAYLOADPACKET_PT_TERMINALINSTRUCTION
                        lRes = BreakOutTerminalInstructionResponse(oTxInfo, strPacket)

                Case Else
                    m_strErrorMessage = "Unknown transaction type"
                    m_lErrorCode = ERRNO_PRPAYLOADPACKET_UNKNOWNTRANSTYPE
                End Select
            Return lRes

        Catch ex As Exception
            ' Exceptions from any parser are reported under this method's name, with the inner
            ' message appended.
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPacket() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return PR_FAIL
        End Try
    End Function

    ''' <summary>
    ''' Breaks out packet data into transaction info
    ''' </summary>
    ''' <param name="oTxInfo"></param>
    ''' <param name="strPacket"></param>
    ''' <returns></returns>
    Private Function BreakOutTerminalInstructionResponse(ByVal oTxInfo As PRClientTransInfo, ByVal strPacket As String) As Integer
        ' Requires at least two CSV fields: the first is stored as the instruction type and the
        ' second as its details. Any later fields are ignored, and oTxInfo is changed only after
        ' both checks pass.
        Try
            Dim strFields(0) As String
            Dim lCount As Short = 0
            Dim lRes As Integer

            lRes = PR_OK

            Dim csvMgr As New CSVRecord
            'break out fields and find out how many there are
            lRes = csvMgr.BreakOutFields(strFields, lCount, strPacket)
            If lRes <> PR_OK Then
                m_strErrorMessage = "Error breaking out Terminal Instruction response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTTERMINALINSTRUCTIONKT
                Return PR_FAIL
            End If

            ' A one-field packet fails here before oTxInfo is touched, so a failed parse leaves
            ' any earlier instruction values in place.
            If lCount < 2 Then
                m_strErrorMessage = "Too few fields in Terminal Instruction response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_TERMINALINSTRUCTIONKTTOOFEWFIELDS
                Return PR_FAIL
            End If

            oTxInfo.TerminalInstructionType = strFields(0)
            'second field is the description of the terminal instruction
            oTxInfo.TerminalInstructionDetails = strFields(1)

            Return PR_OK

        Catch ex As Exception
            ' Also covers a Nothing oTxInfo, which throws on the property assignment and is
            ' reported as a trapped error.
            m_strErrorMessage = "TPRPayloadPacket.BreakOutTerminalInstructionResponse() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return PR_FAIL
        End Try
    End Function

End Class
