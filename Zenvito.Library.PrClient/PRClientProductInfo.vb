' Fetches the fuel product list from PayRouter at most once per staleness period and records in
' PrclientConfig.xml when that last succeeded. GetPetrolProductInfo first checks the session
' state. It then asks IsServerCallRequired whether the stored LastUpdateTime is older than today,
' and only in that case sends a petrol enquiry and parses the reply. A fully accepted reply writes
' the current UTC time back through UpdateProductInfoLastUpdateTime, so later checks see a fresh
' value. BreakOutPetrolProductInfoResponse turns a five-field reply into a framed CSV file beside
' the config. Both it and GetPetrolProductInfo return 0 for success and 1 for failure, leaving the
' reason in the shared error fields.
Option Explicit On
Option Strict Off


Imports Zenvito.Library.Communications
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog

Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Communications.TPayRouterComms

Imports System.Xml
Imports System.IO

Public Class PRClientProductInfo


	' Error handling
	Private m_strErrorMessage As String = ""
	''' <summary>
	''' Code of the last failure, set together with m_strErrorMessage on every failing path and read
	''' through lErrorCode. A successful call does not reset either field.
	''' </summary>
	Private m_lErrorCode As Integer
	''' <summary>
	''' Used for every server call and for locating the config directory. When it is Nothing, file
	''' lookups fall back to the process current directory and GetPetrolProductInfo fails before
	''' sending anything.
	''' </summary>
	Private _session As PRClientSession
	''' <summary>
	''' Resolved against the session's config directory. The file holds
	''' PRCLIENTCONFIGURATION/PRODUCTINFO/LastUpdateTime, which drives the staleness check.
	''' </summary>
	Private Const CONFIG_FILE As String = "PrclientConfig.xml"
	''' <summary>
	''' The session is stored as given and is not validated until GetPetrolProductInfo runs.
	''' </summary>
	Sub New(session As PRClientSession)
		Me.Session = session
	End Sub
	''' <summary>
	''' Returns 0 when product info is current or was refreshed, and 1 on any failure. The guards
	''' run in this order: session present, logged in, connection intact, not offline. After them,
	''' the server is contacted only if IsServerCallRequired says the stored time is stale.
	''' Otherwise the method succeeds with no network traffic at all.
	''' </summary>
	Public Function GetPetrolProductInfo() As Integer
		Dim nError As Integer
		Dim oPktHdr As TPRHeaderPkt
		Dim strHeader As String = ""
		Dim strBody As String = ""
		Dim strPayload As String = ""
		Dim strPacket As String = ""
		Dim oPayLoad As TPRPayLoadPacket
		' Local receiver for the parsed reply; only its response code, message and auth code are
		' examined here.
		Dim oTxInfo As New PRClientTransInfo

		Try
			' Assume failure; only the up-to-date path and a fully accepted enquiry reply set this
			' to 0.
			nError = 1
			oPktHdr = New TPRHeaderPkt(_session)
			oPayLoad = New TPRPayLoadPacket(_session)

			If _session Is Nothing Then
				m_strErrorMessage = "Communications object not created. Must start client"
				m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
			ElseIf Not _session.IsClientLoggedIn() Then
				m_strErrorMessage = "Client not currently logged into PayRouter"
				m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
			ElseIf _session.IsConnectionIntact("") <> 0 Then
				m_strErrorMessage = _session.strErrorMessage
				m_lErrorCode = _session.lErrorCode
			' Is PayRouter in offline mode ?
			ElseIf _session.InOfflineMode Then
				m_strErrorMessage = "Offline mode not supported for this request type"
				m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
			ElseIf IsServerCallRequired() Then
				' Send a product info message to Payrouter
				oPktHdr.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLENQUIRY
				' The enquiry carries no payload, so the length is zero and strPayload stays empty
				' when header and payload are joined for sending.
				oPktHdr.lPayLoadLength = 0
				oPktHdr.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
				oPktHdr.lAttempt = 1
				oPktHdr.lPktErrorCode = 0
				oPktHdr.strClientId = _session.GetCurrentClientID
				oPktHdr.strMerchantId = _session.GetCurrentMerchantID

				strPacket = ""
				oPktHdr.BuildPacket(strHeader, False)
				' A nonzero return is a transport failure and copies the session's error. On
				' success, strBody is parsed next as the reply header and strPacket as its
				' payload.
				If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLENQUIRY, TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_PETROLENQUIRY, strHeader & strPayload, strBody, strPacket) <> 0 Then
					m_strErrorMessage = _session.strErrorMessage
					m_lErrorCode = _session.lErrorCode
				' Break out the response packet
				ElseIf oPktHdr.BreakOutPacket(strBody) <> 0 Then
					m_strErrorMessage = oPktHdr.strErrorMessage
					m_lErrorCode = oPktHdr.lErrorCode
				Else
					' The reply header's packet type picks the branch: a server error packet, a
					' terminate notice, a matching petrol enquiry reply, or anything else, which
					' is treated as unexpected.
					Select Case oPktHdr.lPacketType
						Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
							' The error text is read from the payload. If that fails, the
							' session's own error replaces it; otherwise the header's packet error
							' code is kept. Either way the pair is then mapped through
							' FilterPayRouterError into this object's fields.
							If _session.BreakoutErrorMessage(strPacket, m_strErrorMessage) <> 0 Then
								m_strErrorMessage = _session.strErrorMessage
								m_lErrorCode = _session.lErrorCode
							Else
								m_lErrorCode = oPktHdr.lPktErrorCode
							End If
							_session.FilterPayRouterError(lErrorCode:=m_lErrorCode, strErrorMessage:=m_strErrorMessage, Me.m_lErrorCode, Me.m_strErrorMessage)

						Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
							m_strErrorMessage = "Connection to PayRouter closed"
							m_lErrorCode = ERRNO_GENERAL_TERMINATE

						Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_PETROLENQUIRY
							' The PPI payload type decodes strPacket into oTxInfo.
							If oPayLoad.BreakOutPacket(TPRPayLoadPacket.PRPAYLOADPACKET_PACKETTYPE.PRPAYLOAD_PT_PPI, oTxInfo, strPacket) <> 0 Then
								m_strErrorMessage = oPayLoad.strErrorMessage
								m_lErrorCode = oPayLoad.lErrorCode
							ElseIf oTxInfo.lResponseCode = PRClientTransInfo.PRTRANSINFO_RESPONSECODE.PRTRANSINFO_RC_RECEIPTINFOERROR Then
								Dim lPrErrorCode As Integer
								Dim strPrErrorMsg As String = oTxInfo.strMessage
								_session.FilterPayRouterError(TextUtils.ConvertToInt(oTxInfo.strAuthCode), oTxInfo.strMessage, lPrErrorCode, strPrErrorMsg)
								oTxInfo.strAuthCode = CStr(lPrErrorCode)
								m_lErrorCode = lPrErrorCode
								m_strErrorMessage = strPrErrorMsg
							Else
								' Only a fully accepted reply records the time, so a failed or
								' rejected enquiry leaves the old value and the next call tries
								' the server again.
								Call UpdateProductInfoLastUpdateTime(DateTimeUtils.DateToUtc(Date.Now))

								' We have received OK from PayRouter
								nError = 0
							End If

						Case Else

							' I do not understand the reply
							m_strErrorMessage = "Got unexpected packet from PayRouter"
							m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
					End Select
				End If
			Else
				' we have Success
				nError = 0
			End If

			' Log an error return
			If nError = 1 Then TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
		Catch ex As Exception
			' Any exception, including one while building the header or payload objects, becomes a
			' trapped-error failure.
			m_strErrorMessage = "PRClientReceiptInfo.ReceiptInfo() Failed - " & ex.Message
			m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
			nError = 1
		End Try

		Return nError
	End Function

    ''' <summary>
    ''' Returns LastUpdateTime as a Long, or -1 when the file is missing, the value is empty, or the
    ''' load, parse or conversion throws. If the node is absent under an existing
    ''' PRCLIENTCONFIGURATION root, it is created with a value from two days before now and saved.
    ''' The file therefore gains the node and the caller gets that seeded value.
    ''' </summary>
    Private Function GetProductInfoLastUpdateTime() As Long

        Dim lastUpdateDate As Long = -1

        Dim workingDirectory As String = String.Empty
        Dim lastUpdateTime As String = ""
        Dim oFS As New FileSystem
        Dim strAsmPath As String = ""

        ' DTDs are refused and no resolver is set on either the document or the reader, so loading
        ' fetches no external resources.
        Dim configXML As New Xml.XmlDocument With {.XmlResolver = Nothing}
        Dim settings As New Xml.XmlReaderSettings
        settings.DtdProcessing = DtdProcessing.Prohibit
        settings.XmlResolver = Nothing

        If Not _session Is Nothing Then
            ' The directory comes from the configured config-file location via ParsePath; without
            ' a session the process current directory is used instead.
            workingDirectory = FileSystem.ParsePath(Me._session.Parameters.strConfigFileLocation, 0)
        Else
            workingDirectory = System.IO.Directory.GetCurrentDirectory()
        End If

        strAsmPath = System.IO.Path.Combine(workingDirectory, CONFIG_FILE)

        If Not oFS.DoesFileExist(strAsmPath) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Warning, TextUtils.Concatenate("Configuration file does not exist [", strAsmPath, "]"), 0, New ErrorInfo)
        Else
            Try
                Using configReader As XmlReader = XmlReader.Create(strAsmPath, settings)
                    'Create a new document
                    configXML.Load(configReader)
                End Using

                'A (root) node always has to be defined...
                If CType(configXML.SelectSingleNode("PRCLIENTCONFIGURATION//PRODUCTINFO//LastUpdateTime"), XmlElement) IsNot Nothing Then
                    ' The // steps match LastUpdateTime at any depth below PRODUCTINFO, which is
                    ' itself at any depth below the root; the first match is used.
                    lastUpdateTime = configXML.SelectSingleNode("PRCLIENTCONFIGURATION//PRODUCTINFO//LastUpdateTime").InnerText
                Else
                    ' If the document root is not PRCLIENTCONFIGURATION, rootNode is Nothing and
                    ' AppendChild throws. The catch logs this and the method returns -1.
                    Dim rootNode As XmlElement = CType(configXML.SelectSingleNode("PRCLIENTCONFIGURATION", Nothing), XmlElement)
                    Dim prodInfoNode As XmlElement = CType(configXML.CreateNode(XmlNodeType.Element, "PRODUCTINFO", Nothing), XmlElement)
                    Dim lastUpdateDateTime As XmlElement = CType(configXML.CreateNode(XmlNodeType.Element, "LastUpdateTime", Nothing), XmlElement)
                    lastUpdateDateTime.InnerText = CStr(DateTimeUtils.DateToUtc(Date.Now.AddDays(-2)))
                    prodInfoNode.AppendChild(lastUpdateDateTime)
                    rootNode.AppendChild(prodInfoNode)
                    ' The whole file is rewritten with the new node before the seeded value is
                    ' returned.
                    configXML.Save(strAsmPath)
                    lastUpdateTime = lastUpdateDateTime.InnerText
                End If
                If Not String.IsNullOrEmpty(lastUpdateTime) Then
                    ' Convert.ToInt64 throws on non-numeric text, and the catch turns that into
                    ' the -1 result.
                    lastUpdateDate = Convert.ToInt64(lastUpdateTime)
                End If
            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, New ErrorInfo)
            End Try
        End If

        Return lastUpdateDate

    End Function

    ''' <summary>
    ''' Stores updatedTime as the LastUpdateTime text and saves the file, and a zero time is refused
    ''' with a warning. The node must already exist; if SelectSingleNode finds none, the assignment
    ''' throws, the exception is logged and nothing is saved. Within GetPetrolProductInfo, the read
    ''' in IsServerCallRequired always runs first and creates the node when the root exists.
    ''' </summary>
    Private Sub UpdateProductInfoLastUpdateTime(updatedTime As Long)
        If updatedTime = 0 Then
            Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Warning, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        End If

        Dim workingDirectory As String
        Dim oFS As New FileSystem
        Dim strAsmPath As String = ""

        Dim configXML As New Xml.XmlDocument With {.XmlResolver = Nothing}
        Dim settings As New Xml.XmlReaderSettings
        settings.DtdProcessing = DtdProcessing.Prohibit
        settings.XmlResolver = Nothing

        If Not _session Is Nothing Then
            workingDirectory = FileSystem.ParsePath(Me._session.Parameters.strConfigFileLocation, 0)
        Else
            workingDirectory = System.IO.Directory.GetCurrentDirectory()
        End If

        strAsmPath = System.IO.Path.Combine(workingDirectory, CONFIG_FILE)

        If Not oFS.DoesFileExist(strAsmPath) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Warning, TextUtils.Concatenate("Configuration file does not exist [", strAsmPath, "]"), 0, New ErrorInfo)

        Else
            Try
                Using configReader As XmlReader = XmlReader.Create(strAsmPath, settings)
                    'Create a new document
                    configXML.Load(configReader)
                End Using
                'LastUpdateTime node is always expected to be defined in Payrouter Client.config file
                configXML.SelectSingleNode("PRCLIENTCONFIGURATION//PRODUCTINFO//LastUpdateTime").InnerText = CStr(updatedTime)
                configXML.Save(strAsmPath)

            Catch ex As Exception
                ApplicationLog.LogException(ex, 0, New ErrorInfo)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when all of these hold: protocol is 7.6 or later, fuel processing is
    ''' enabled, and fuel checks are not ignored. The stored time must also be -1 or below the
    ''' DateToUtc value of today's midnight. For example, a missing config file yields -1 and forces
    ''' a call. Any exception, such as a Nothing session, yields False after two warnings.
    ''' </summary>
    Public Function IsServerCallRequired() As Boolean
        Dim bIsServerCallRequired As Boolean = False
        Try
            Dim LastUpdateTime As Long = 0
            ' And, not AndAlso, evaluates all three conditions, so Session.Parameters is read for
            ' each test even when an earlier one is False.
            If Session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_6 And Session.Parameters.bFuelProcessingEnabled And Not Session.Parameters.bIgnoreFuelChecks Then
                LastUpdateTime = GetProductInfoLastUpdateTime()
                If LastUpdateTime <> -1 Then
                    If LastUpdateTime < DateTimeUtils.DateToUtc(Date.Today) Then
                        bIsServerCallRequired = True
                    End If
                Else
                    bIsServerCallRequired = True
                End If
            End If
        Catch ex As Exception
            Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Warning, "Error occurred in PRClientProductInfo.IsServerCallRequired")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Warning, ex.ToString)
        End Try

        Return bIsServerCallRequired
    End Function
    Public Function BreakOutPetrolProductInfoResponse(oTxInfo As PRClientTransInfo, strPacket As String) As Integer
        Dim nError As Integer
        Dim nFldCnt As Short
        Dim oPPI As CSVRecord
        ' Filled by BreakOutFields along with nFldCnt.
        Dim strFields(0) As String
        ' Declared as Object; with Option Strict Off, the later indexed lookups bind late to the
        ' String arrays produced by Split.
        Dim fuelProductCodes As Object
        Dim fuelProductNames As Object
        Dim fuelProductTypes As Object
        Dim fuelProductReqInfos As Object
        Dim fuelProductStatuses As Object
        Dim i As Integer

        ' Fewer than five fields is an error; fields beyond the fifth are ignored.
        Const FLDCNT_V3_REQ As Short = 5

        Const FLDID_V3_REQ_FUELPRODUCTCODES As Short = 0
        Const FLDID_V3_REQ_FUELPRODUCTNAMES As Short = 1
        Const FLDID_V3_REQ_FUELPRODUCTTYPES As Short = 2
        Const FLDID_V3_REQ_FUELPRODUCTREQINFO As Short = 3
        Const FLDID_V3_REQ_FUELPRODUCTSTATUSES As Short = 4

        Try
            nError = 1
            oPPI = New CSVRecord
            Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, String.Format("TPRPayLoadPacket.BreakOutPetrolProductInfoResponse with strPacket : '{0}'", strPacket))
            If oPPI.BreakOutFields(strFields, nFldCnt, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out Petrol Product Info response packet"
                m_lErrorCode = ERRNO_PRPAYLOADPACKET_BREAKOUTPETROLPRODUCTINFOKT
            Else
                If nFldCnt < FLDCNT_V3_REQ Then
                    m_strErrorMessage = "Too few fields in Petrol Product Info response packet"
                    m_lErrorCode = ERRNO_PRPAYLOADPACKET_PETROLPRODUCTINFOKTTOOFEWFIELDS
                Else
                    fuelProductCodes = strFields(FLDID_V3_REQ_FUELPRODUCTCODES).Split(":"c)
                    ' The array is passed to String.Format as a single Object, so the log shows
                    ' its type name rather than its items.
                    Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, String.Format("fuelProductCodes:'{0}'", fuelProductCodes))
                    fuelProductNames = strFields(FLDID_V3_REQ_FUELPRODUCTNAMES).Split(":"c)
                    Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, String.Format("fuelProductNames:'{0}'", fuelProductNames))

                    fuelProductTypes = strFields(FLDID_V3_REQ_FUELPRODUCTTYPES).Split(":"c)
                    Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, String.Format("fuelProductTypes:'{0}'", fuelProductTypes))
                    fuelProductReqInfos = strFields(FLDID_V3_REQ_FUELPRODUCTREQINFO).Split(":"c)
                    Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, String.Format("fuelProductReqInfo:'{0}'", fuelProductReqInfos))
                    fuelProductStatuses = strFields(FLDID_V3_REQ_FUELPRODUCTSTATUSES).Split(":"c)
                    Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, String.Format("fuelProductReqInfo:'{0}'", fuelProductStatuses))

                    Dim insertLines As New List(Of String)

                    If fuelProductCodes IsNot Nothing Then
                        insertLines.Add("@H")
                        insertLines.Add("*3.0.0")
                        i = 0
                        For Each fuelProductCode As String In fuelProductCodes
                            ' Columns 4 and 6 are always empty. Example: codes A:B, names N1:N2,
                            ' types T1:T2, info R1:R2 and statuses S1:S2 give A,N1,T1,,R1,,S1 and
                            ' B,N2,T2,,R2,,S2. A list shorter than the codes list makes the index
                            ' throw, ending in the catch with no file written.
                            Dim line As String = String.Format("{0},{1},{2},,{3},,{4}", fuelProductCode, fuelProductNames(i), fuelProductTypes(i), fuelProductReqInfos(i), fuelProductStatuses(i))
                            insertLines.Add(line)
                            i += 1
                        Next
                        insertLines.Add("@T")
                    End If

                    If insertLines.Any() Then
                        Dim workingDirectory As String = String.Empty
                        Dim fileName As String = "newpc.csv"
                        If Not _session Is Nothing Then
                            workingDirectory = FileSystem.ParsePath(Me._session.Parameters.strConfigFileLocation, 0)
                        Else
                            workingDirectory = System.IO.Directory.GetCurrentDirectory()
                        End If
                        ' Same directory choice as the config file: ParsePath of the configured
                        ' location, or the current directory without a session.
                        fileName = System.IO.Path.Combine(workingDirectory, fileName)
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogFileSeverity_Debug1, fileName)
                        File.WriteAllLines(fileName, insertLines)
                    End If
                    nError = 0

                End If
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRPayloadPacket.BreakOutPetrolProductInfoResponse() Failed - " + ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            nError = 1
        End Try
        Return nError
    End Function

    ''' <summary>
    ''' The getter passes the stored message through ObscureData.ObscureNumericStrings before
    ''' returning it; the setter stores the text unchanged.
    ''' </summary>
    Public Property strErrorMessage() As String
        Get
            strErrorMessage = ObscureData.ObscureNumericStrings(m_strErrorMessage, 13, 6, 4)
        End Get
        Set(value As String)
            m_strErrorMessage = value
        End Set
    End Property

    Public Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
        Set(value As Integer)
            m_lErrorCode = value
        End Set
    End Property

    Public Property Session As PRClientSession
        Get
            Session = _session
        End Get
        Set(value As PRClientSession)
            _session = value
        End Set
    End Property
End Class
