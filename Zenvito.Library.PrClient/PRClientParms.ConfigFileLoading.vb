' Overlays settings from an XML configuration file onto the fields of this PRClientParms instance.
' SetSettingsFromConfigFile loads the file with DTDs prohibited, then reads known sections in a
' fixed order, using only the first element of each section tag and matching its direct children
' by upper-cased, trimmed name. Values become booleans, integers, enums, strings or
' ProtocolVersion objects, and settings absent from the file keep their current values.
' Cross-field rules then run in order: TCP/IP mode forces encryption, protocol versions get
' defaults, and the status path, update window and last update time are normalized. Exceptions are
' logged and swallowed, keeping whatever was assigned before the failure.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml

Partial Public Class PRClientParms

#Region "Public Methods"

    ' Description: The settings with Payrouter Support are loaded here from config file, which are later read from PRClientParms class with the help of getPrClientParms function
    ' Parameters: All the required parameters to read the PRConfig.xml are passed to this method
    ' Return: None
    Public Sub SetSettingsFromConfigFile(ByVal strConfigFilePath As String, ByVal strConfigFileName As String)
        ' With XmlResolver set to Nothing the document itself resolves no external resources,
        ' matching the resolver setting on the reader used for the load below.
        Dim xmlDocPrClient As New XmlDocument
        xmlDocPrClient.XmlResolver = Nothing
        ' Reused for every section: each GetElementsByTagName call replaces the previous list, so
        ' nothing from one section leaks into the next.
        Dim xmlNodeList As XmlNodeList
        ' Declared Long, so every use as a ChildNodes index is wrapped in CInt. Each loop runs to
        ' ChildNodes.Count - 1, so a section element with no children runs zero times and changes
        ' nothing.
        Dim itemCount As Long

        ' These reader settings govern the actual load. With DtdProcessing.Prohibit, a file
        ' containing a DOCTYPE makes XmlReader throw, and that lands in the Catch below before any
        ' setting is read.
        Dim settings = New XmlReaderSettings
        settings.DtdProcessing = DtdProcessing.Prohibit
        ' The reader also has no resolver, so parsing fetches no external entity or schema.
        settings.XmlResolver = Nothing
        Try
            ' =======================================================
            ' Read in the PRConfig.xml file to retrieve all parameters.
            ' =======================================================
            strConfigFilePath = FileSystem.ParsePath(strConfigFilePath)

            ' The parsed folder is stored before the load, so it is updated even when the file
            ' then fails to open or parse.
            m_strConfigFileLocation = strConfigFilePath

            ' The file name is appended directly and no separator is inserted here, so any
            ' separator that is needed must already end the value returned by ParsePath. A missing
            ' file throws and ends the whole method through the Catch.
            Using objReader As XmlReader = XmlReader.Create(m_strConfigFileLocation & strConfigFileName, settings)
                ' Load runs to completion before any field is touched, so malformed XML leaves
                ' every setting except m_strConfigFileLocation as it was.
                xmlDocPrClient.Load(objReader)
            End Using

            ' Operating Mode
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_OPERATINGMODE)
            ' GetElementsByTagName searches the whole document at any depth and matches the tag
            ' name case-sensitively, unlike the child names below. Only the first match,
            ' xmlNodeList(0), is read, and later elements with the same tag are ignored. With no
            ' match the operating mode keeps its previous value, which matters for the Encryption
            ' override further down.
            If xmlNodeList.Count > 0 Then
                ' Comment children appear in ChildNodes under the name #comment and match no item,
                ' so they fall through. When the mode element occurs more than once, the last one
                ' decides.
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    If Trim(UCase(xmlNodeList(0).ChildNodes.Item(CInt(itemCount)).Name)) = UCase(ITEM_OPERATINGMODE) Then
                        ' Mode text is trimmed but compared as exact digits: "1" selects serial,
                        ' "2" IP-to-serial, and anything else, including "0", "3", empty text or
                        ' words, falls to TCP/IP below.
                        If Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText) = "1" Then
                            m_lOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_SERIALCOMMS
                        ElseIf Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText) = "2" Then
                            m_lOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS
                        Else
                            ' "3" lands here as TCP/IP, whereas the SmartManager operating mode
                            ' parsed later maps "3" to the TLS TCP/IP member; the two fields use
                            ' different tables.
                            m_lOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS
                        End If
                    End If
                Next
            End If

            ' Client
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_CLIENT)
            ' In the Client section each child's trimmed, upper-cased name is compared with the
            ' upper-cased ITEM_ constant, so element names match whatever their case in the file.
            ' Unknown children are skipped, and a repeated child overwrites the earlier one.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1

                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_CLIENTID)
                            ' String settings are trimmed of surrounding spaces but otherwise
                            ' stored as written. An empty element stores an empty string rather
                            ' than keeping the old value.
                            m_strClientID = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_MERCHANTID)
                            m_strMerchantID = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_STANDINCHECK)
                            ' Iif returns an Object, which Option Strict Off lets convert to
                            ' Boolean. Only text equal to TRUE in any case after trimming gives
                            ' True. "1", "yes" or an empty element give False, so a flag that is
                            ' present but empty switches the setting off.
                            m_bStandInCheck = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_AUTODCC)
                            m_bAutomaticDcc = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_CONTACTLESSREFUNDS)
                            m_bContactlessRefunds = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_PROMPTONTILLBITMAP)
                            ' Numeric text goes through TextUtils.ConvertToInt. What non-numeric
                            ' or empty text becomes is decided inside that helper, not here.
                            m_lPromptOnTillBitmap = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_USEAUTHPACKETFORFUEL)
                            m_bUseAuthPacketForFuel = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_CHIPSWIPEMODE)
                            m_lChipSwipeMode = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))
                            ' Chip/swipe mode is limited to 1 through 3 after conversion, and
                            ' out-of-range values fall back to 1. For example 0 or 4 become 1,
                            ' while 2 stays 2. Whatever ConvertToInt returns for unusable text is
                            ' treated the same way when it lies outside the range.
                            If m_lChipSwipeMode < 1 Or m_lChipSwipeMode > 3 Then
                                m_lChipSwipeMode = 1
                            End If

                        Case UCase(ITEM_INCLUDETWOBYTEHEADER)
                            m_bIncludeTwoByteHeader = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_REMOVECARDTRANSERRORMESSAGE)
                            m_strRemoveCardTransErrorMessage = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PEDBEEP)
                            m_bPedBeep = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_CONTACTLESSPREAUTHALLOWED)
                            m_bContactlessPreAuthAllowed = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_DONATIONPROMPTTIMEOUT)
                            ' The donation prompt timeout is read from the Client section, not
                            ' from the Timeouts section further down, so moving the element there
                            ' would leave it unread.
                            _donationPromptTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                    End Select
                Next
            End If

            ' TCP/IP Communications
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_TCPIPCOMMS)
            ' The TCP/IP section holds up to ten address and port pairs, each read from its own
            ' numbered item.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_IPADDR1)
                            ' Addresses are stored without Trim, unlike most string settings, so
                            ' spaces or line breaks around the text inside the element stay part
                            ' of the value.
                            m_strIPAddress1 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR2)
                            m_strIPAddress2 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR3)
                            m_strIPAddress3 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR4)
                            m_strIPAddress4 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR5)
                            m_strIPAddress5 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR6)
                            m_strIPAddress6 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR7)
                            m_strIPAddress7 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR8)
                            m_strIPAddress8 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR9)
                            m_strIPAddress9 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_IPADDR10)
                            m_strIPAddress10 = xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText

                        Case UCase(ITEM_PORT1)
                            ' Port text is also passed to ConvertToInt untrimmed. The address and
                            ' the port with the same number are read independently, so one may be
                            ' set from the file while the other keeps its old value.
                            m_lPort1 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT2)
                            m_lPort2 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT3)
                            m_lPort3 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT4)
                            m_lPort4 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT5)
                            m_lPort5 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT6)
                            m_lPort6 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT7)
                            m_lPort7 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT8)
                            m_lPort8 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT9)
                            m_lPort9 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PORT10)
                            m_lPort10 = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_BLOCKEDSOCKET)
                            ' This comparison upper-cases but does not trim, so " true " with
                            ' surrounding spaces yields False here, while the same text yields
                            ' True for most other flags.
                            If UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText) = "TRUE" Then
                                m_bBlockedSocket = True
                            Else
                                m_bBlockedSocket = False
                            End If

                    End Select
                Next
            End If

            ' Serial Communications
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_SERIALCOMMS)
            ' The serial section is read whatever operating mode was chosen above, so serial
            ' values are loaded even when TCP/IP is selected.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_COMPORT)
                            ' CShort throws OverflowException for values outside -32768 to 32767,
                            ' for example 40000. That exception goes to the Catch and stops every
                            ' section after this one from being read.
                            m_iComPort = CShort(TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_BAUDRATE)
                            m_lBaudRate = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_PARITY)
                            m_strParity = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_DATABITS)
                            m_iDatabits = CShort(TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_STOPBIT)
                            ' Stop bits use ConvertToDouble, so a fractional value such as 1.5 can
                            ' be held.
                            m_dStopBit = TextUtils.ConvertToDouble(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_FLOWCONTROL)
                            m_iFlowControl = CShort(TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PACKETATTEMPTS)
                            ' Unlike chip/swipe mode, packet attempts and the ACK timeout get no
                            ' range check here; zero or negative values are stored as converted.
                            m_lSerialPacketAttempts = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_ACKTIMEOUT)
                            m_lSerialACKTimeout = TextUtils.ConvertToInt(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_EXPECTDELAYPACKET)
                            If Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE" Then
                                m_bSerialExpectDelayPackets = True
                            Else
                                m_bSerialExpectDelayPackets = False
                            End If

                    End Select
                Next
            End If

            ' Timeouts
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_TIMEOUTS)
            ' In the Timeouts section every item is trimmed before ConvertToInt and stored without
            ' range checks, so zero or negative values pass through unchanged.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_CONNECTTIME)
                            m_lConnectTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CONNATTEMPTS)
                            ' Connect attempts is a count rather than a time, although it is read
                            ' from the Timeouts section.
                            m_lConnectAttempts = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PUBLICKEYTIME)
                            m_lPublicKeyTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SESSIONKEYTIME)
                            m_lSessionKeyTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_LOGINTIME)
                            m_lLoginTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_LOGOUTTIME)
                            m_lLogoutTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CHANGEPASSWORDTIME)
                            m_lChangePasswordTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_ARCHIVETIME)
                            m_lArchiveTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_BATCHTIME)
                            m_lBatchTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_BATCHENQUIRYTIME)
                            m_lBatchEnquiryTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CARDENQUIRYTIME)
                            m_lCardEnquiryTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_DCCENQUIRYTIME)
                            m_lDccEnquiryTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_GRATUITYTIME)
                            m_lGratuityTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_GENREPORTTIME)
                            m_lGenerateReportTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_GETREPORTRECORDTIME)
                            m_lReportRecordTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_AUTHTRANSTIME)
                            m_lAuthTransactionTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SAVETRANSTIME)
                            m_lSaveTransactionTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CANCELTRANSTIME)
                            m_lCancelTransactionTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PINGTIME)
                            m_lPingTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_FETCHFILETIME)
                            m_lFetchFileTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_ENDSESSIONTIME)
                            m_lEndSessionTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_STARTPAYROUTERTIME)
                            m_lStartPayRouterTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PREAUTHINFOTIME)
                            m_lPreAuthInfoTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_RECEIPTINFOTIME)
                            m_lReceiptInfoTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PETROLPRODENQTIME)
                            m_lPetrolProductEnquiryTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PETROLPROCELOOKUPTIME)
                            m_lPetrolPriceLookupTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_LIMITSENQUIRYTIME)
                            m_lLimitsEnquiryTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CARDREADERSTATUSTIME)
                            m_lCardReaderStatusTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CONFIRMTRANSTIME)
                            m_lConfirmTransTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_TERMINATESERVERTIME)
                            m_lTerminateServerTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_GIFTCARDADMINTIME)
                            m_lGiftCardAdminTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_TOPUPENQUIRYTIME)
                            m_lTopupEnquiryTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_TOPUPAUTHTIME)
                            m_lTopupAuthTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_TFSTIMEOUT)
                            m_lTfsTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_CARDTOKENTIMEOUT)
                            m_lCardTokenTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_MAXREADTIMEOUT)
                            m_lMaxReadTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_PAYMENTTIMEOUT)
                            m_lPaymentTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_BARCODEINTERVAL)
                            m_lBarcodeInterval = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_TERMINALINSTRUCTIONTIMEOUT)
                            m_terminalInstructionTimeOut = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                    End Select
                Next
            End If

            ' Automatic Client Responses
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_AUTOCLIENTRESP)
            ' Automatic client responses are four flags, and each one is set explicitly to True or
            ' False whenever its element is present.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_ACRLOGIN)
                            If UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE" Then
                                m_bAutoResponseLogin = True
                            Else
                                m_bAutoResponseLogin = False
                            End If

                        Case UCase(ITEM_ACRLOGOUT)
                            If UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE" Then
                                m_bAutoResponseLogout = True
                            Else
                                m_bAutoResponseLogout = False
                            End If

                        Case UCase(ITEM_ACRCHANGEPASS)
                            If UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE" Then
                                m_bAutoResponseChangePassword = True
                            Else
                                m_bAutoResponseChangePassword = False
                            End If

                        ' This case matches the literal name EndSession instead of an ITEM_
                        ' constant. The Local Privileges section below matches the same name, but
                        ' each loop only looks at children of its own section element, so the two
                        ' never collide.
                        Case UCase("EndSession") 'ITEM_ACRENDSESSION
                            If UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE" Then
                                m_bAutoResponseEndSession = True
                            Else
                                m_bAutoResponseEndSession = False
                            End If

                    End Select
                Next
            End If

            ' Local Privileges
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_LOCALPRIVILEGES)
            ' Local privileges hold ten Boolean items followed by seven three-level items.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_LPMAILORDER)
                            m_bLocalPrivMailOrder = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPCUSTPRESENT)
                            m_bLocalPrivCustomerPresent = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPECOMMERCE)
                            m_bLocalPrivECommerce = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPCONTORDER)
                            m_bLocalPrivContinuousOrder = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPKEYENTRY)
                            m_bLocalPrivKeyEntry = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPSWIPEENTRY)
                            m_bLocalPrivSwipeEntry = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPDIPENTRY)
                            m_bLocalPrivDipEntry = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPCONFIGURATION)
                            m_bLocalPrivConfiguration = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPARCHIVE)
                            m_bLocalPrivArchive = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPBATCH)
                            m_bLocalPrivBatch = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LPGRATUITY)
                            ' Three-level privileges read trimmed digits: "1" maps to SELF, "2" to
                            ' ALL, and any other text, including empty, to NONE. No upper-casing
                            ' is needed because only digits are matched.
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivGratuity = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivGratuity = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivGratuity = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select

                        Case UCase(ITEM_LPREPORT)
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivReport = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivReport = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivReport = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select

                        Case UCase(ITEM_LPBATCHENQUIRY)
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivBatchEnquiry = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivBatchEnquiry = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivBatchEnquiry = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select

                        Case UCase(ITEM_LPSEARCHTRANS)
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivSearchTransaction = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivSearchTransaction = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivSearchTransaction = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select

                        Case UCase(ITEM_LPCANCELTRANS)
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivCancelTransaction = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivCancelTransaction = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivCancelTransaction = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select

                        ' This uses the same literal EndSession name as the automatic responses
                        ' section, read here as a three-level privilege.
                        Case UCase("EndSession")
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivEndSession = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivEndSession = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivEndSession = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select

                        Case UCase(ITEM_LPRCPTINFOLOOKUP)
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lLocalPrivReceiptInfoLookup = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_SELF
                                Case "2"
                                    m_lLocalPrivReceiptInfoLookup = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_ALL
                                Case Else
                                    m_lLocalPrivReceiptInfoLookup = PRPARMS_LOCALPRIVILEGE.PRPARMS_LP_NONE
                            End Select
                    End Select
                Next
            End If

            ' Log
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_LOG)
            ' The log path is stored trimmed but, unlike the status file location, it is not
            ' passed through FileSystem.ParsePath here.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_LOGPATH)
                            m_strLogFilePath = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_LOGFILENAME)
                            m_strLogFileName = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_LOGENABLED)
                            m_bLoggingEnabled = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LOGCONTROLPKTS)
                            m_bLogControlPackets = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LOGPROCESSPKTS)
                            m_bLogProcessingPackets = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LOGCRSPACKETS)
                            m_bLogCardReaderStatusPackets = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LOGARCHIVEFILE)
                            m_bArchiveLogFile = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_LOGBITMAP)
                            ' The logging bitmap is read as a single integer, and no individual
                            ' bits are interpreted at this point.
                            m_lLoggingBitmap = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))
                    End Select
                Next
            End If

            ' Filter Errors
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_FILTERERR)
            ' Filter errors hold one flag and two strings kept as trimmed text.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_FILTERERROR)
                            m_bFilterErrors = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_FILTERERRPATH)
                            m_strFilterErrorFilePath = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_RECEIPTINFOERRORCODES)
                            m_strReceiptInfoErrorCodes = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                    End Select
                Next
            End If

            ' Encryption
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_ENCRYPTION)
            ' Encryption values read in this loop may be replaced right after it by the
            ' operating-mode rule.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_MAKESECURE)
                            m_bMakeSecure = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_KEYFILE)
                            ' The key file location is stored as trimmed text; nothing here checks
                            ' that the file exists.
                            m_strEncryptionKeyFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_ENCRYPTTYPE)
                            ' Encryption type "1" to "3" selects levels 1 to 3. Anything else,
                            ' including empty text, selects no encryption.
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "1"
                                    m_lEncryptionType = PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL1
                                Case "2"
                                    m_lEncryptionType = PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL2
                                Case "3"
                                    m_lEncryptionType = PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3
                                Case Else
                                    m_lEncryptionType = PRPARMS_ENCRYPTION.PRPARMS_EC_NONE
                            End Select

                        Case UCase(ITEM_DEFRSAKEYSIZE)
                            m_lDefaultRsaKeySize = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))
                    End Select
                Next

                ' Whenever the resolved operating mode is TCP/IP, the file's MakeSecure and
                ' encryption type are replaced by secure level 3. The rule sits inside the section
                ' check, so it runs only when an Encryption section exists. It depends on
                ' Operating Mode having been read above, and moving that section after this block
                ' would test a stale mode.
                If m_lOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS Then
                    m_bMakeSecure = True
                    m_lEncryptionType = PRPARMS_ENCRYPTION.PRPARMS_EC_LEVEL3
                End If

            End If

            ' Report
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_REPORTS)
            ' The Reports section holds only two flags.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_CONVERTRPTDATE)
                            m_bConvertReportDates = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_CONVERTRPTTOVERBOSE)
                            m_bConvertReportFieldsToVerbose = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                    End Select
                Next
            End If

            ' SmartManager
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_SMARTMANAGER)
            ' The SmartManager section holds connection settings, offline-mode options, serial
            ' line settings and gratuity prompt text.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_SMINTERNALCOMMS)
                            m_bInternalSmartManagerComms = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SMIPADDRESS)
                            m_strSmartManagerIPAddress = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_SMPORTNO)
                            ' The SmartManager port is trimmed before conversion, unlike the ten
                            ' TCP/IP ports above.
                            m_lSmartManagerPortNo = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMGENERALTIMEOUT)
                            m_lSmartManagerGeneralTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMCONNATTEMPTS)
                            m_lSmartManagerConnectionAttempts = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMCONNTIMEOUT)
                            m_lSmartManagerConnectionTimeout = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMCONNECTIONMODE)
                            ' Connection mode is converted to an integer before matching. 0 maps
                            ' to DISCONNECTAFTERRESPONSE, 1 to DISCONNECTAFTERCARDENQORAUTH and 2
                            ' to MAINTAINCONNECTION. Any other number also falls back to
                            ' DISCONNECTAFTERRESPONSE.
                            Select Case TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))
                                Case 0
                                    lSmartManagerConnectionMode = PRPARMS_SMCONNECTIONMODE.PRPARMS_CM_DISCONNECTAFTERRESPONSE
                                Case 1
                                    lSmartManagerConnectionMode = PRPARMS_SMCONNECTIONMODE.PRPARMS_CM_DISCONNECTAFTERCARDENQORAUTH
                                Case 2
                                    lSmartManagerConnectionMode = PRPARMS_SMCONNECTIONMODE.PRPARMS_CM_MAINTAINCONNECTION
                                Case Else
                                    lSmartManagerConnectionMode = PRPARMS_SMCONNECTIONMODE.PRPARMS_CM_DISCONNECTAFTERRESPONSE
                            End Select

                        Case UCase(ITEM_SMOFFLINEMODEENABLED)
                            m_bOfflineModeEnabled = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SMOFFLINECONFIGFILELOC)
                            m_strOfflineConfigFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_SMOFFLINETRANSFILELOC)
                            m_strOfflineTransFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_SMOFFLINEBACKUPTRANSFILELOC)
                            m_strOfflineBackupTransFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_SMOFFLINEENCRYPTTRANSFILE)
                            m_bOfflineEncryptTransFile = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SMOFFLINEAUTOASKFORCHIP)
                            m_bOfflineAutoAskForChip = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SMOFFLINECONFIGFILEPERCLIENT)
                            m_bOfflineConfigFilePerClient = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SMREADERINDEX)
                            m_lSmartManagerReaderIndex = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMCONFIRMTRANS)
                            m_bOfflineConfirmTransaction = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SMOPERATINGMODE)
                            ' Unlike the main operating mode, this table has four entries and no
                            ' Case Else. "0" or empty text selects TCP/IP, "1" serial, "2"
                            ' IP-to-serial and "3" TLS TCP/IP, while any other text leaves the
                            ' previous value in place.
                            Select Case Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)
                                Case "0", ""
                                    m_lSmartManagerOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_TCPIPCOMMS
                                Case "1"
                                    m_lSmartManagerOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_SERIALCOMMS
                                Case "2"
                                    m_lSmartManagerOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_IPTOSERIALCOMMS
                                Case "3"
                                    m_lSmartManagerOperatingMode = PRPARMS_OPERATINGMODE.PRPARMS_OM_TLSTCPIPCOMMS

                            End Select

                        Case UCase(ITEM_SMCOMPORT)
                            ' This uses the same Short conversion as the main serial settings, so
                            ' a value outside the Short range throws and ends the load through the
                            ' Catch.
                            m_iSmartManagerComPort = CShort(TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)))

                        Case UCase(ITEM_SMBAUDRATE)
                            m_lSmartManagerBaudRate = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMPARITY)
                            m_strSmartManagerParity = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_SMDATABITS)
                            m_iSmartManagerDatabits = CShort(TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)))

                        Case UCase(ITEM_SMSTOPBIT)
                            m_dSmartManagerStopBit = TextUtils.ConvertToDouble(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMFLOWCONTROL)
                            m_iSmartManagerFlowControl = CShort(TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)))

                        Case UCase(ITEM_SMSWIPEEXTERNAL)
                            m_bExternalSwipe = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SME2EEMODE)
                            ' CType from Integer to an enum does not validate, so a number that
                            ' matches no PRPARMS_E2EEMODE member is stored as it is.
                            m_lE2EEMode = CType(TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)), PRPARMS_E2EEMODE)

                        Case UCase(ITEM_SMSTORETXNSONPED)
                            m_bStoreOfflineTxsOnPed = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_GRATUITYPROMPTTYPEOPTION)
                            ' The gratuity prompt items, including the maximum amount, are kept as
                            ' trimmed strings, and no numeric parsing happens here.
                            m_strGratuityPromptTypeOption = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_GRATUITYPROMPTTYPEPERCENTVALUES)
                            m_strGratuityPromptTypePercentValues = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_GRATUITYPROMPTADDITIONALTEXT)
                            m_strGratuityPromptTypeAdditionalText = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_GRATUITYPROMPTMAXAMOUNT)
                            m_strGratuityMaxAmount = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                    End Select
                Next
            End If

            ' Status File
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_STATUSFILE)
            ' The status file section holds a location and a write flag.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_STATUSFILELOC)
                            m_strStatusFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_WRITETOSTATUSFILE)
                            m_bWriteToStatusFile = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                    End Select
                Next
            End If

            ' This runs whether or not the section was present, so a location already held from
            ' before is passed through ParsePath again. An empty location is left empty.
            If Len(m_strStatusFileLocation) > 0 Then
                m_strStatusFileLocation = FileSystem.ParsePath(m_strStatusFileLocation)
            End If

            ' Transaction Confirmation 
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_TXNCONFIRMATION)
            ' Transaction confirmation holds seven items: two file locations and five flags.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_CONFIRMENABLED)
                            m_bLocalConfirmEnabled = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_CONFIRMFILELOC)
                            m_strConfirmFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_BACKUPCONFIRMFILELOC)
                            m_strBackupConfirmFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_SAVECONFIRMDECLINES)
                            m_bSaveConfirmsForDeclines = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SAVECONFIRMREFERRALS)
                            m_bSaveConfirmsForReferrals = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SETTLENOTBYPR)
                            m_bSettlementNotByPayRouter = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_NOTIFYCONFIRM)
                            m_bNotifyConfirm = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                    End Select
                Next
            End If

            ' Fuel Processing
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_FUELPROCESSING)
            ' Fuel processing holds three flags and the location of a separate fuel configuration
            ' file, stored as trimmed text.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_FUELENABLED)
                            m_bFuelProcessingEnabled = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_FUELCONFIGFILELOC)
                            m_strFuelConfigFileLocation = Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)

                        Case UCase(ITEM_IGNOREFUELCHECKS)
                            m_bIgnoreFuelChecks = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)

                        Case UCase(ITEM_SERVERSIDEFUELPROCESSING)
                            m_bServerSideFuelProcessing = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)
                    End Select
                Next
            End If

            ' PayRouter Protocol Version
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_PROTOCOLVERSION)
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_PRPROTOCOLVERSION)
                            ' Protocol versions are built from trimmed text by the ProtocolVersion
                            ' constructor. An exception from it reaches the Catch and skips the
                            ' defaulting rules and the certification section below.
                            m_lPrProtocolVersion = New ProtocolVersion(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_SMPROTOCOLVERSION)
                            m_lSmProtocolVersion = New ProtocolVersion(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_USECONFIGUREDPRPROTOCOLVERSION)
                            m_bUseConfiguredPRProtocolVersion = Iif(UCase(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText)) = "TRUE", True, False)
                    End Select
                Next
            End If
            ' If the above info does not exist in config then the below condition will set default values
            If m_bUseConfiguredPRProtocolVersion Then
                ' When configured versions are in use, a version still Nothing after the file was
                ' read defaults to v3_6. A version already set, from this file or from before, is
                ' kept.
                If m_lPrProtocolVersion Is Nothing Then
                    m_lPrProtocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.v3_6)
                End If
                If m_lSmProtocolVersion Is Nothing Then
                    m_lSmProtocolVersion = New ProtocolVersion(ProtocolVersion.SupportedVersions.v3_6)
                End If
            Else
                ' Fetch the latest supported protocol version from the enum
                Dim lLatestVersion = [Enum].GetValues(GetType(ProtocolVersion.SupportedVersions)) _
                                           .Cast(Of ProtocolVersion.SupportedVersions)() _
                                           .Max()
                ' Max over the enum values picks the member with the highest underlying number, so
                ' adding a larger member to SupportedVersions changes this default. It overwrites
                ' any PR version just read from the file, while the SmartManager version stays as
                ' read or as it was.
                m_lPrProtocolVersion = New ProtocolVersion(lLatestVersion)
            End If

            ' Certification
            xmlNodeList = xmlDocPrClient.GetElementsByTagName(SECTION_CERTIFICATION)
            ' The certification section holds two integers read with ConvertToInt.
            If xmlNodeList.Count > 0 Then
                For itemCount = 0 To xmlNodeList(0).ChildNodes.Count - 1
                    Select Case Trim(UCase(xmlNodeList(0).ChildNodes(CInt(itemCount)).Name))
                        Case UCase(ITEM_UPDATEWINDOW)
                            m_lUpdateWindow = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))

                        Case UCase(ITEM_LASTUPDATETIME)
                            m_lLastUpdateTime = TextUtils.ConvertToInt(Trim(xmlNodeList(0).ChildNodes(CInt(itemCount)).InnerText))
                    End Select
                Next
            End If

            ' A zero update window, whether read as 0 or still 0 from before, becomes 1. Negative
            ' values are not changed.
            If m_lUpdateWindow = 0 Then
                m_lUpdateWindow = 1
            End If

            If m_lLastUpdateTime = 0 Then
                ' A zero last update time is replaced by the current local time passed through
                ' DateTimeUtils.DateToUtc, so each load without a stored time records the moment
                ' of loading.
                m_lLastUpdateTime = DateTimeUtils.DateToUtc(DateTime.Now)

            End If

        Catch ex As Exception
            ' The exception is logged through ApplicationLog and not rethrown, so the caller gets
            ' no sign that loading failed. Settings assigned before the failure stay, later
            ' sections keep their previous values, and the defaulting rules above are skipped.
            Dim objErrInfo As New ErrorInfo
            ApplicationLog.LogException(ex, 0, objErrInfo, -1)
        End Try
    End Sub
#End Region

End Class
