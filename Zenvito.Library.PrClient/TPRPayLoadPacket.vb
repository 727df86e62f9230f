Imports Zenvito.TDataItem.DataEntry
Imports Zenvito.TDataItem.EMV
Imports Zenvito.TDataItem.Security

Partial Friend Class TPRPayLoadPacket

#Region "members"

    Private m_lErrorCode As Integer


    Private _session As PRClientSession

#End Region

#Region "PrAuth"
    '.defined in the Data Driver as ADPRAUTHT.DAT
    ' ReqPkt.DD
    ' CUST ADDRDGT
    ' DECL USRREF1
    ' DECL USRREF2
    ' DECL USRREF3
    ' DECL USRREF4
    ' DECL AP30MsgNo
    ' DECL EMVAid
    ' DECL EMVPANSeqNo
    ' DECL EMVTransCrypto
    ' DECL EMVCryptoTranstype
    ' DECL EMVAIP
    ' DECL EMVATC
    ' DECL EMVUpredNo
    ' DECL EMVTVR
    ' DECL EMVIAD
    ' DECL EMVCID
    ' DECL EMVCVMR
    ' DECL EMVAppVersion
    ' DECL EMVTermType
    ' DECL ClientSeqNo
    ' DECL ChAuthValue
    ' DECL SecurityAttempt
    ' DECL SecurityResult
    ' DECL TransactionID
    ' DECL ECOMMInd
    ' DECL TFSStatus
    ' DECL IssuerKeyIndex
    ' DECL cardholdername
    ' DECL RegNumber
    ' DECL Driverld
    ' DECL ProductInfo
    ' DECL ExtraFuelInfo
    ' DECL PinInformation;
    ' DECL CardSchemeId;
    ' DECL EMVTerminalCapabilities;
    ' DECL AvailableSpend
    ' DECL EMVFormFactor
    ' DECL EMVFormFactor
    ' DECL CloudReference

    Const FLDCNT_REQ_PRAUTH As Short = 60 ' MAX fields database

    ' indices in the above request table
    Const FLDID_AUTHREQ_DATE As Short = 0
    ''' <summary>
    ''' Positions count from zero in the order the fields sit in the packet. Moving or inserting
    ''' a field shifts every later constant and the packet layout with it.
    ''' </summary>
    Const FLDID_AUTHREQ_TIME As Short = 1
    Const FLDID_AUTHREQ_TRANSTYPE As Short = 2
    Const FLDID_AUTHREQ_DATAENTRY As Short = 3
    ''' <summary>
    ''' Takes one of the letters from the Trans Mode region below. Other fields reuse those
    ''' letters with other meanings, so compare them only against this slot.
    ''' </summary>
    Const FLDID_AUTHREQ_TRANSMODE As Short = 4
    ''' <summary>
    ''' Takes one of the FO_ codes defined further down.
    ''' </summary>
    Const FLDID_AUTHREQ_FORCEONLINE As Short = 5
    Const FLDID_AUTHREQ_ISOCODE As Short = 6
    Const FLDID_AUTHREQ_DCCCURR As Short = 7
    Const FLDID_AUTHREQ_DCCRATE As Short = 8
    Const FLDID_AUTHREQ_SALEAMT As Short = 9
    Const FLDID_AUTHREQ_CASHBACK As Short = 10
    Const FLDID_AUTHREQ_GRATUITY As Short = 11
    Const FLDID_AUTHREQ_DCCAMT As Short = 12
    Const FLDID_AUTHREQ_DCCSTATUS As Short = 13
    Const FLDID_AUTHREQ_PAN As Short = 14
    Const FLDID_AUTHREQ_STARTDATE As Short = 15
    Const FLDID_AUTHREQ_EXPDATE As Short = 16
    Const FLDID_AUTHREQ_ISSUENO As Short = 17
    Const FLDID_AUTHREQ_TRACK2 As Short = 18
    ''' <summary>
    ''' Sent as a digit character from the CV2 status group, not as a number.
    ''' </summary>
    Const FLDID_AUTHREQ_CV2STATUS As Short = 19
    Const FLDID_AUTHREQ_CVV As Short = 20
    Const FLDID_AUTHREQ_POSTCODE As Short = 21
    Const FLDID_AUTHREQ_ADDRDIGIT As Short = 22
    Const FLDID_AUTHREQ_USERREF1 As Short = 23
    Const FLDID_AUTHREQ_USERREF2 As Short = 24
    Const FLDID_AUTHREQ_USERREF3 As Short = 25
    Const FLDID_AUTHREQ_USERREF4 As Short = 26
    Const FLDID_AUTHREQ_SCHEME As Short = 27
    Const FLDID_AUTHREQ_TERMINALID As Short = 28
    ''' <summary>
    ''' Slot 29 is where this layout parts from the save request, which holds the merchant id at
    ''' the same position.
    ''' </summary>
    Const FLDID_AUTHREQ_AP30MSGNO As Short = 29
    Const FLDID_AUTHREQ_EMVAID As Short = 30
    Const FLDID_AUTHREQ_EMVPANSEQNO As Short = 31
    Const FLDID_AUTHREQ_EMVTRANSCRYPTO As Short = 32
    Const FLDID_AUTHREQ_EMVCRYPTOTRANSTYPE As Short = 33
    Const FLDID_AUTHREQ_EMVAIP As Short = 34
    Const FLDID_AUTHREQ_EMVATC As Short = 35
    Const FLDID_AUTHREQ_EMVUPREDNO As Short = 36
    Const FLDID_AUTHREQ_EMVTVR As Short = 37
    Const FLDID_AUTHREQ_EMVIAD As Short = 38
    Const FLDID_AUTHREQ_EMVCID As Short = 39
    Const FLDID_AUTHREQ_EMVCVMR As Short = 40
    Const FLDID_AUTHREQ_EMVAPPVERSION As Short = 41
    Const FLDID_AUTHREQ_EMVTERMTYPE As Short = 42
    Const FLDID_AUTHREQ_CLIENTSEQNO As Short = 43
    Const FLDID_AUTHREQ_CHAUTHVALUE As Short = 44
    ''' <summary>
    ''' Values come from the Security Attempt group. A combined attempt uses two characters, so
    ''' this slot has to allow for that.
    ''' </summary>
    Const FLDID_AUTHREQ_SECURITYATTEMPT As Short = 45
    Const FLDID_AUTHREQ_SECURITYRESULT As Short = 46
    Const FLDID_AUTHREQ_TRANSID As Short = 47
    Const FLDID_AUTHREQ_ECOMMIND As Short = 48
    Const FLDID_AUTHREQ_TFSSTATUS As Short = 49
    Const FLDID_AUTHREQ_ISSUERKEYINDEX As Short = 50
    Const FLDID_AUTHREQ_CARDHOLDERNAME As Short = 51
    Const FLDID_AUTHREQ_REGNUMBER As Short = 52
    Const FLDID_AUTHREQ_DRIVERID As Short = 53
    Const FLDID_AUTHREQ_PRODUCTINFO As Short = 54
    Const FLDID_AUTHREQ_EXTRAFUELINFO As Short = 55
    Const FLDID_AUTHREQ_PININFORMATION As Short = 56
    Const FLDID_AUTHREQ_CARDSCHEMEID As Short = 57
    Const FLDID_AUTHREQ_EMVTERMCAPS As Short = 58
    Const FLDID_AUTHREQ_AVAILABLEOFFLINESPEND As Short = 59
    Const FLDID_AUTHREQ_DONOTSETTLE As Short = 60
    Const FLDID_AUTHREQ_EMVFORMFACTOR As Short = 61
    Const FLDID_AUTHREQ_EMVCUSTEXCLUSSIVEDATA As Short = 62
    Const FLDID_AUTHREQ_CLOUDREFERENCE As Short = 63
    Const FLDID_AUTHREQ_DCCEXTRADATA As Short = 64
    Const FLDID_AUTHREQ_CARDHOLDERTLV As Short = 65
    Const FLDID_AUTHREQ_PEDAUTHDATA As Short = 66
    Const FLDID_AUTHREQ_PESERIALNUMBER As Short = 67
    Const FLDID_AUTHREQ_PEDPTID As Short = 68
    Const FLDID_AUTHREQ_BANKNETREF As Short = 69
    Const FLDID_AUTHREQ_EMVDFNAME As Short = 70
    Const FLDID_AUTHREQ_TRANSFEATURES As Short = 71
    Const FLDID_AUTHREQ_BATCHNUMBER As Short = 72
    Const FLDID_AUTHREQ_EMVVISATTQ As Short = 73
    Const FLDID_AUTHREQ_CLIENTBATCHNUMBER As Short = 74
    Const FLDID_AUTHREQ_RECURRINTPAYMENT As Short = 75
    Const FLDID_AUTHREQ_DIGITALWALLET As Short = 76
    Const FLDID_AUTHREQ_CARDHOLDERVERIFY As Short = 77
    Const FLDID_AUTHREQ_3DSPROTOCOL As Short = 78
    Const FLDID_AUTHREQ_SCAEXEMPTIONINDICATOR As Short = 79
    Const FLDID_AUTHREQ_3DSTRANSACTIONID As Short = 80
    Const FLDID_AUTHREQ_CARDONFILETRANSINITIATEDBY As Short = 81
    ''' <summary>
    ''' Appended fields sit at different positions in the two request layouts. Donation amount
    ''' is 82 here and 90 in the save request.
    ''' </summary>
    Const FLDID_AUTHREQ_DONATIONAMOUNT As Short = 82
    Const FLDID_AUTHREQ_TOKENCRYPTOGRAM As Short = 83
    Const FLDID_AUTHREQ_EMVFUELCARDUSAGE As Short = 84
    ''' <summary>
    ''' Last defined position. Terminal data is also the last slot of the save request, at 92.
    ''' </summary>
    Const FLDID_AUTHREQ_TERMINALDATA As Short = 85


    'RspPkt.DD
    ' DECL Message Size 112
    ' DECL TimeoutReason Size 12
    ' DECL Recurringpayment Size 1
    ' DECL RecurringID Size 15 
    ' DECL RetailerID Size 23 
    ' decl AVSINPUT size 100
    ' decl AVSRESULT size 100
    ''' DECL CardLogic      size 12
    ' decl WalletIdentifier size 30
    '     decl WalletType       size 5
    ' decl TrxRiskAnalysisResult SIZE 4
    ' decl ReplacementExpiryDate  size 6

    Const FLDCNT_RSP_PRAUTH As Short = 43


    'Authorisation response packet (Skeleton Extract)
    ' field SIGDATA (Name="SIGDATA") size(100)
    ' field SIGREQUIRED (Name="SIGREQUIRED") size(1)
    Const FLDID_AUTHRESP_TRANSTYPE As Short = 0
    ''' <summary>
    ''' Response positions are numbered apart from the request. PAN is 4 here against 14 in the
    ''' auth request.
    ''' </summary>
    Const FLDID_AUTHRESP_TRANSREF As Short = 1
    Const FLDID_AUTHRESP_SALEAMT As Short = 2
    Const FLDID_AUTHRESP_CASHAMT As Short = 3
    Const FLDID_AUTHRESP_PAN As Short = 4
    Const FLDID_AUTHRESP_STARTDATE As Short = 5
    Const FLDID_AUTHRESP_EXPDATE As Short = 6
    Const FLDID_AUTHRESP_ISSUENO As Short = 7
    Const FLDID_AUTHRESP_AUTHCODE As Short = 8
    Const FLDID_AUTHRESP_MESSAGE As Short = 9
    ''' <summary>
    ''' Holds one of the authorisation source digits defined below.
    ''' </summary>
    Const FLDID_AUTHRESP_AUTHSRC As Short = 10
    ''' <summary>
    ''' Holds one of the response code letters defined below.
    ''' </summary>
    Const FLDID_AUTHRESP_RESPCODE As Short = 11
    Const FLDID_AUTHRESP_REFTELNO As Short = 12
    Const FLDID_AUTHRESP_MERCHNO As Short = 13
    Const FLDID_AUTHRESP_TERMINALID As Short = 14
    Const FLDID_AUTHRESP_SCHEME As Short = 15
    Const FLDID_AUTHRESP_PRINTINFO As Short = 16
    Const FLDID_AUTHRESP_CV2RESPCODE As Short = 17
    Const FLDID_AUTHRESP_AVSRESPCODE As Short = 18
    Const FLDID_AUTHRESP_CV2AVSRESPMSG As Short = 19
    Const FLDID_AUTHRESP_DATAENTRY As Short = 20
    Const FLDID_AUTHRESP_EMVAPPNAME As Short = 21
    Const FLDID_AUTHRESP_EMVPREFERAPPNAME As Short = 22
    Const FLDID_AUTHRESP_EMVAPPID As Short = 23
    Const FLDID_AUTHRESP_EMVTRANSCRYPTOGRAM As Short = 24
    Const FLDID_AUTHRESP_CARDHOLDERNAME As Short = 25
    Const FLDID_AUTHRESP_CUSTVERIFICATION As Short = 26
    Const FLDID_AUTHRESP_EMVPANSEQNO As Short = 27
    Const FLDID_AUTHRESP_EMVISSUERAUTHDATA As Short = 28
    Const FLDID_AUTHRESP_EMVISSUERSCRIPTDATA As Short = 29
    Const FLDID_AUTHRESP_EMVRESPONSECODE As Short = 30
    Const FLDID_AUTHRESP_EMVRSPADDDATA As Short = 31
    Const FLDID_AUTHRESP_EMVTVR As Short = 32
    Const FLDID_AUTHRESP_EMVCVMR As Short = 33
    Const FLDID_AUTHRESP_EMVTSI As Short = 34
    Const FLDID_AUTHRESP_RECEIPTCRYPTO As Short = 35
    Const FLDID_AUTHRESP_AP30MESSAGENO As Short = 36
    Const FLDID_AUTHRESP_PANHASH As Short = 37
    Const FLDID_AUTHRESP_CURRCODE As Short = 38
    Const FLDID_AUTHRESP_DCCSTATUS As Short = 39
    Const FLDID_AUTHRESP_TOKEN As Short = 40
    Const FLDID_AUTHRESP_BANKNETREF As Short = 41
    Const FLDID_AUTHRESP_OFFLINESPEND As Short = 42
    Const FLDID_AUTHRESP_RECEIPTDATA As Short = 44
    Const FLDID_AUTHRESP_INSTRUCTIONTRIGGER As Short = 45
    Const FLDID_AUTHRESP_COUNTRYCODE As Short = 46
    Const FLDID_AUTHRESP_MERCHANTREFERENCENUMBER As Short = 47
    Const FLDID_AUTHRESP_ALLOWEDFUELPRODUCTS As Short = 48
    Const FLDID_AUTHRESP_TRANSACTIONUNIQUEID As Short = 49
    Const FLDID_AUTHRESP_TRACKINGTOKEN As Short = 50
    Const FLDID_AUTHRESP_HOSTDATEANDTIME As Short = 51
    Const FLDID_AUTHRESP_EMVDFNAME As Short = 52
    Const FLDID_AUTHRESP_RESPONSEREASON As Short = 53

#End Region

#Region "PrSave"
    ' ReqPkt.DD
    ' CUST ADDRDGT
    ' DECL USRREF1
    ' DECL USRREF2
    ' DECL USRREF3
    ' DECL USRREF4
    ' DECL EMVAid
    ' DECL EMVPANSeqNo
    ' DECL EMVTransCrypto
    ' DECL EMVRespCode
    ' DECL EMVCryptoAmt
    ' DECL EMVCryptoTranstype
    ' DECL EMVTermTransDate
    ' DECL EMVAIP
    ' DECL EMVATC
    ' DECL EMVUpredNo
    ' DECL EMVTVR
    ' DECL EMVIAD
    ' DECL EMVAUC
    ' DECL EMVCID
    ' DECL EMVCVMR
    ' DECL EMVAppVersion
    ' DECL EMVTSI
    ' DECL EMVTermType
    ' DECL EMVTermCaps
    ' DECL EMVIACDenial
    ' DECL EMVIACOnline
    ' DECL EMVIACDefault
    ' DECL EMVDFName
    ' DECL ClientSeqNo
    ' DECL TFSStatus
    ' DECL IssuerKeyIndex
    ' DECL RegNumber
    ' DECL Driverld
    ' DECL ProductInfo
    ' Decl BankNetReference
    ' Decl AvailableSpend
    ' Decl CardHolderAuthValue
    ' Decl CardSchemeId
    ' Decl DoNotSettle
    ' Decl EMVFormFactor
    ' Decl CloudReference
    ' Decl AuthMessageNumber
    ' Decl DCCExtraInfo
    ' Decl CARDHOLDERTLV
    ' Decl PedSerialNumber
    ' Decl PedPtid
    '''' Decl EMVCustExclusiveData
    '''' Decl EMVIssuerScriptResults
    ' Decl BatchNumber
    '''' Decl EMVVisaTTQ
    '''' Decl ClientBatchNumber

    Const FLDCNT_REQ_PRSAVE As Short = 71 ' max number of fields in request packet

    'ReqPkt.DD
    ' FIELD CRPCSV Name="CRPCSV" KIND="V,120,DISP,END" KEY TYPE=128
    '''' Decl EmvCrPcsv        size 1

    'RspPkt.DD
    ' FIELD FULLPCSV Name="FULLPCSV" KIND="P,77" KEY TYPE=0
    ' decl AVSRESULT      size 100
    ' and
    '  field TxMsgReasonCode  Decimal Min(1) Max(999999999999999) Size(15)
    ' Field FinacleToken size 40
    ' field stortoken size 40
    ' Field CardHolderVerify Decimal Size(1) Min(1) Max(6)
    ' Field WalletIdentifier Size(30)
    ' Field WalletType       Size(5)
    ' FIELD ReplacementExpiryDate size(6)
    ' CHEMEXPIRATION
    ' EXPDATECARDEXPNEW
    ' LASTREFRESH_DATE
    ' LASTREFRESH_ERRORCODE
    Const FLDCNT_PRCSV As Short = 77

    Const FLDCNT_RSP_PRSAVE As Short = 2


    'SaverspPkt.DD
    Const FLDID_SAVEREQ_DATE As Short = 0
    ''' <summary>
    ''' Positions 0 to 28, date through terminal id, match the auth request one for one. Keep
    ''' that prefix aligned when either layout changes.
    ''' </summary>
    Const FLDID_SAVEREQ_TIME As Short = 1
    Const FLDID_SAVEREQ_TRANSTYPE As Short = 2
    Const FLDID_SAVEREQ_DATAENTRY As Short = 3
    Const FLDID_SAVEREQ_TRANSMODE As Short = 4
    Const FLDID_SAVEREQ_FORCEONLINE As Short = 5
    Const FLDID_SAVEREQ_ISOCODE As Short = 6
    Const FLDID_SAVEREQ_DCCCURR As Short = 7
    Const FLDID_SAVEREQ_DCCRATE As Short = 8
    Const FLDID_SAVEREQ_SALEAMT As Short = 9
    Const FLDID_SAVEREQ_CASHBACK As Short = 10
    Const FLDID_SAVEREQ_GRATUITY As Short = 11
    Const FLDID_SAVEREQ_DCCAMT As Short = 12
    Const FLDID_SAVEREQ_DCCSTATUS As Short = 13
    Const FLDID_SAVEREQ_PAN As Short = 14
    Const FLDID_SAVEREQ_STARTDATE As Short = 15
    Const FLDID_SAVEREQ_EXPDATE As Short = 16
    Const FLDID_SAVEREQ_ISSUENO As Short = 17
    Const FLDID_SAVEREQ_TRACK2 As Short = 18
    Const FLDID_SAVEREQ_CV2STATUS As Short = 19
    Const FLDID_SAVEREQ_CV2 As Short = 20
    Const FLDID_SAVEREQ_POSTCODE As Short = 21
    Const FLDID_SAVEREQ_ADDRDIGIT As Short = 22
    Const FLDID_SAVEREQ_USERREF1 As Short = 23
    Const FLDID_SAVEREQ_USERREF2 As Short = 24
    Const FLDID_SAVEREQ_USERREF3 As Short = 25
    Const FLDID_SAVEREQ_USERREF4 As Short = 26
    Const FLDID_SAVEREQ_SCHEME As Short = 27
    Const FLDID_SAVEREQ_TERMINALID As Short = 28
    Const FLDID_SAVEREQ_MERCHANTID As Short = 29
    ''' <summary>
    ''' Slots 30 to 33 carry the authorisation outcome in the save request: auth code, message,
    ''' source and response code.
    ''' </summary>
    Const FLDID_SAVEREQ_AUTHCODE As Short = 30
    Const FLDID_SAVEREQ_MESSAGE As Short = 31
    Const FLDID_SAVEREQ_AUTHSRC As Short = 32
    Const FLDID_SAVEREQ_RESPCODE As Short = 33
    Const FLDID_SAVEREQ_CRNAME As Short = 34
    Const FLDID_SAVEREQ_CVM As Short = 35
    Const FLDID_SAVEREQ_EMVAPPLABEL As Short = 36
    Const FLDID_SAVEREQ_EMVPREFAPPLABEL As Short = 37
    Const FLDID_SAVEREQ_EMVAID As Short = 38
    Const FLDID_SAVEREQ_EMVPANSEQNO As Short = 39
    Const FLDID_SAVEREQ_EMVTRANSCRYPTO As Short = 40
    Const FLDID_SAVEREQ_EMVRESPCODE As Short = 41
    Const FLDID_SAVEREQ_EMVCRYPTOAMT As Short = 42
    Const FLDID_SAVEREQ_EMVCRYPTOTRANSTYPE As Short = 43
    Const FLDID_SAVEREQ_EMVTERMTRANSDATE As Short = 44
    Const FLDID_SAVEREQ_EMVAIP As Short = 45
    Const FLDID_SAVEREQ_EMVATC As Short = 46
    Const FLDID_SAVEREQ_EMVUPREDNO As Short = 47
    Const FLDID_SAVEREQ_EMVTVR As Short = 48
    Const FLDID_SAVEREQ_EMVIAD As Short = 49
    Const FLDID_SAVEREQ_EMVAUC As Short = 50
    Const FLDID_SAVEREQ_EMVCID As Short = 51
    Const FLDID_SAVEREQ_EMVCVMR As Short = 52
    Const FLDID_SAVEREQ_EMVAPPVERSION As Short = 53
    Const FLDID_SAVEREQ_EMVTSI As Short = 54
    Const FLDID_SAVEREQ_EMVTERMTYPE As Short = 55
    Const FLDID_SAVEREQ_EMVTERMCAPS As Short = 56
    Const FLDID_SAVEREQ_EMVIACDENIAL As Short = 57
    Const FLDID_SAVEREQ_EMVIACONLINE As Short = 58
    Const FLDID_SAVEREQ_EMVIACDEFAULT As Short = 59
    Const FLDID_SAVEREQ_EMVDFNAME As Short = 60

    Const FLDID_SAVEREQ_CLIENTSEQNO As Short = 61
    Const FLDID_SAVEREQ_TFSSTATUS As Short = 62
    Const FLDID_SAVEREQ_ISSUERKEYINDEX As Short = 63
    Const FLDID_SAVEREQ_RESPADDDATA As Short = 64
    Const FLDID_SAVEREQ_SECURITYATTEMPT As Short = 65
    Const FLDID_SAVEREQ_SECURITYRESULT As Short = 66
    Const FLDID_SAVEREQ_REGNUMBER As Short = 67
    Const FLDID_SAVEREQ_DRIVERID As Short = 68
    Const FLDID_SAVEREQ_PRODUCTINFO As Short = 69
    Const FLDID_SAVEREQ_EXTRAFUELINFO As Short = 70
    Const FLDID_SAVEREQ_BANKNETREFERENCE As Short = 71
    Const FLDID_SAVEREQ_AVAILABLEOFFLINESPEND As Short = 72
    Const FLDID_SAVEREQ_CARDHOLDERAUTHVALUE As Short = 73
    Const FLDID_SAVEREQ_CARDSCHEMEID As Short = 74
    Const FLDID_SAVEREQ_DONOTSETTLE As Short = 75
    Const FLDID_SAVEREQ_EMVFORMFACTOR As Short = 76
    Const FLDID_SAVEREQ_CLOUDREFERENCE As Short = 77
    Const FLDID_SAVEREQ_AUTHMESSAGENUMBER As Short = 78
    Const FLDID_SAVEREQ_DCCEXTRAINFO As Short = 79
    Const FLDID_SAVEREQ_CARDHOLDERTLV As Short = 80
    Const FLDID_SAVEREQ_PEDSERIALNUMBER As Short = 81
    Const FLDID_SAVEREQ_PEDPTID As Short = 82
    Const FLDID_SAVEREQ_EMVCUSTEXCLUSIVEDATA As Short = 83
    Const FLDID_SAVEREQ_EMVISSUERSCRIPTRESULT As Short = 84
    Const FLDID_SAVEREQ_BATCHNUMBER As Short = 85
    Const FLDID_SAVEREQ_EMVVISATTQ As Short = 86
    Const FLDID_SAVEREQ_CLIENTBATCHNUMBER As Short = 87
    Const FLDID_SAVEREQ_COFINITIATOR As Short = 88
    Const FLDID_SAVEREQ_TRANSACTIONFEATURES As Short = 89
    Const FLDID_SAVEREQ_DONATIONAMOUNT As Short = 90
    Const FLDID_SAVEREQ_EMVFUELCARDUSAGE As Short = 91
    Const FLDID_SAVEREQ_TERMINALDATA As Short = 92


    'SaverspPkt.DD


    'Save response Packet (1300/1301 Skeleton Extract)

    'SIGDATA Size (100)
    Const FLDID_SAVERESP_TRANSREF As Short = 0
    ''' <summary>
    ''' Save response positions have their own numbering. The token is 5 here but 40 in the auth
    ''' response, so the two sets are not interchangeable.
    ''' </summary>
    Const FLDID_SAVERESP_PRINTINFO As Short = 1
    Const FLDID_SAVERESP_RECEIPTCRYPTO As Short = 2
    Const FLDID_SAVERESP_INSTRUCTIONTRIGGER As Short = 3
    Const FLDID_SAVERESP_MERCHANTREFERENCENUMBER As Short = 4
    Const FLDID_SAVERESP_TOKEN As Short = 5
    Const FLDID_SAVERESP_TRANSACTIONUNIQUEID As Integer = 6
    Const FLDID_SAVERESP_TRACKINGTOKEN As Integer = 7
    Const FLDID_SAVERESP_HOSTDATEANDTIME As Integer = 8

#End Region

#Region "cancel"

    ' ReqPkt.DD
    Const FLDCNT_REQ_PRCANCEL As Short = 1

    'request packet ID's
    'Assume all cancels are now pre-authorisations
    Const FLDID_CANCELREQ_TREFNO As Short = 0

    ' RspPkt.DD


    Const FLDCNT_RSP_PRCANCEL As Short = 3


    'response packet  (Cancel Skeleton Extract)
    'CRPCANCEL
    Const FLDID_CANCELRESP_ONLINE As Short = 0
    Const FLDID_CANCELRESP_PHONENO As Short = 1
    Const FLDID_CANCELRESP_MESSAGE As Short = 2


#End Region

#Region "Receipt Information Class"

    'RspPkt.DD
    '''''Message
    '''Size 112
    '''TimeoutReason
    ''''Size 12
    '''Recurringpayment
    ''''Size 1
    '''RecurringID
    ''''Size 15 
    '''Retailerid
    ''''Size 23 
    ''''decl AVSINPUT size 100
    ''''decl AVSRESULT      size 100
    ''''DECL CardLogic      size 12
    ''''decl WalletIdentifier size 30
    ''''decl WalletType       size 5
    ''''decl TrxRiskAnalysisResult SIZE 4
    ''''decl ReplacementExpiryDate  size 6
    Const FLDCNT_RSP_PRRECEIPTINFO As Short = 71


    'PRRCPTINFO (0998 Skeleton Extract)
    Const FLDID_RCPTINFORESP_DATE As Short = 0
    ''' <summary>
    ''' Slots 0 to 6 match the auth request. The exponent slots at 7 and 9 push later fields up
    ''' by two, so sale amount is 11 here against 9 there.
    ''' </summary>
    Const FLDID_RCPTINFORESP_TIME As Short = 1
    Const FLDID_RCPTINFORESP_TRANSTYPE As Short = 2
    Const FLDID_RCPTINFORESP_DATAENTRY As Short = 3
    Const FLDID_RCPTINFORESP_TRANSMODE As Short = 4
    Const FLDID_RCPTINFORESP_FORCEONLINE As Short = 5
    Const FLDID_RCPTINFORESP_ISOCODE As Short = 6
    ''' <summary>
    ''' Number of minor-unit digits for the amounts. With an exponent of 2, an amount of 1234
    ''' reads as 12.34.
    ''' </summary>
    Const FLDID_RCPTINFORESP_CURREXPONENT As Short = 7
    Const FLDID_RCPTINFORESP_DCCCURR As Short = 8
    ''' <summary>
    ''' The conversion currency carries its own exponent because it need not match the local
    ''' one. An exponent of 0 means amounts are in whole units.
    ''' </summary>
    Const FLDID_RCPTINFORESP_DCCCURREXPONENT As Short = 9
    Const FLDID_RCPTINFORESP_DCCRATE As Short = 10
    Const FLDID_RCPTINFORESP_SALEAMT As Short = 11
    Const FLDID_RCPTINFORESP_CASHBACK As Short = 12
    Const FLDID_RCPTINFORESP_GRATUITY As Short = 13
    Const FLDID_RCPTINFORESP_DCCAMT As Short = 14
    Const FLDID_RCPTINFORESP_DCCSTATUS As Short = 15
    Const FLDID_RCPTINFORESP_PAN As Short = 16
    Const FLDID_RCPTINFORESP_STARTDATE As Short = 17
    Const FLDID_RCPTINFORESP_EXPDATE As Short = 18
    Const FLDID_RCPTINFORESP_ISSUENO As Short = 19
    Const FLDID_RCPTINFORESP_ADDRDIGIT As Short = 20
    Const FLDID_RCPTINFORESP_USERREF1 As Short = 21
    Const FLDID_RCPTINFORESP_USERREF2 As Short = 22
    Const FLDID_RCPTINFORESP_USERREF3 As Short = 23
    Const FLDID_RCPTINFORESP_USERREF4 As Short = 24
    Const FLDID_RCPTINFORESP_SCHEME As Short = 25
    Const FLDID_RCPTINFORESP_TERMINALID As Short = 26
    Const FLDID_RCPTINFORESP_EMVAID As Short = 27
    Const FLDID_RCPTINFORESP_EMVTRANSCRYPTO As Short = 28
    Const FLDID_RCPTINFORESP_EMVTVR As Short = 29
    Const FLDID_RCPTINFORESP_AUTHCODE As Short = 30
    Const FLDID_RCPTINFORESP_MESSAGE As Short = 31
    Const FLDID_RCPTINFORESP_AUTHSRC As Short = 32
    Const FLDID_RCPTINFORESP_RESPCODE As Short = 33
    Const FLDID_RCPTINFORESP_REFTELNO As Short = 34
    Const FLDID_RCPTINFORESP_MERCHNO As Short = 35
    Const FLDID_RCPTINFORESP_PRINTINFO As Short = 36
    Const FLDID_RCPTINFORESP_CV2RESPCODE As Short = 37
    Const FLDID_RCPTINFORESP_AVSRESPCODE As Short = 38
    Const FLDID_RCPTINFORESP_CV2AVSRESPMSG As Short = 39
    Const FLDID_RCPTINFORESP_EMVAPPNAME As Short = 40
    Const FLDID_RCPTINFORESP_EMVPREFERAPPNAME As Short = 41
    Const FLDID_RCPTINFORESP_CARDHOLDERNAME As Short = 42
    Const FLDID_RCPTINFORESP_CUSTVERIFICATION As Short = 43
    Const FLDID_RCPTINFORESP_EMVPANSEQNO As Short = 44
    Const FLDID_RCPTINFORESP_TRANSREFNO As Short = 45
    Const FLDID_RCPTINFORESP_EMVTSI As Short = 46
    Const FLDID_RCPTINFORESP_EMVCVMR As Short = 47
    Const FLDID_RCPTINFORESP_EMVTC As Short = 48
    Const FLDID_RCPTINFORESP_EMVCID As Short = 49
    Const FLDID_RCPTINFORESP_EMVRESPCODE As Short = 50
    Const FLDID_RCPTINFORESP_EMVCRYPTOAMT As Short = 51
    Const FLDID_RCPTINFORESP_EMVTERMTRANSDATE As Short = 52
    Const FLDID_RCPTINFORESP_EMVAIP As Short = 53
    Const FLDID_RCPTINFORESP_ATC As Short = 54
    Const FLDID_RCPTINFORESP_EMVUNPREDNUM As Short = 55
    Const FLDID_RCPTINFORESP_EMVIAD As Short = 56
    Const FLDID_RCPTINFORESP_EMVAUC As Short = 57
    Const FLDID_RCPTINFORESP_EMVAPPVERSION As Short = 58
    Const FLDID_RCPTINFORESP_EMVTERMTYPE As Short = 59
    Const FLDID_RCPTINFORESP_EMVTERMCAPS As Short = 60
    Const FLDID_RCPTINFORESP_EMVIACDENIAL As Short = 61
    Const FLDID_RCPTINFORESP_EMVIACONLINE As Short = 62
    Const FLDID_RCPTINFORESP_EMVIACDEFAULT As Short = 63
    Const FLDID_RCPTINFORESP_DFNAME As Short = 64
    Const FLDID_RCPTINFORESP_CLIENTSEQNO As Short = 65
    Const FLDID_RCPTINFORESP_RECEIPTCRYPTO As Short = 66
    Const FLDID_RCPTINFORESP_DCCTRAILOR As Short = 67
    Const FLDID_RCPTINFORESP_AP30MESSAGENO As Short = 68
    Const FLDID_RCPTINFORESP_ISSSUERKEYINDEX As Short = 69
    Const FLDID_RCPTINFORESP_ISSUERAUTHDATA As Short = 70
    Const FLDID_RCPTINFORESP_AVAILABLEOFFLINESPEND As Short = 71
    Const FLDID_RCPTINFORESP_REGNUMBER As Short = 72
    Const FLDID_RCPTINFORESP_DRIVERID As Short = 73
    Const FLDID_RCPTINFORESP_PRODUCTINFO As Short = 74
    Const FLDID_RCPTINFORESP_EXTRAFUELINFO As Short = 75
    Const FLDID_RCPTINFORESP_BANKNETREF As Short = 76
    Const FLDID_RCPTINFORESP_MERCHANTREFERENCENUMBER As Short = 77
    Const FLDID_RCPTINFORESP_TOKEN As Short = 78
    Const FLDID_RCPTINFORESP_DECCEXTRADATA As Short = 79
    Const FLDID_RCPTINFORESP_TRANSPRN As Short = 80
    Const FLDID_RCPTINFORESP_TRANSACTIONFEATURES As Short = 81
    Const FLDID_RCPTINFORESP_DONATIONAMOUNT As Short = 82

#End Region


#Region "EmvOpenCard"
    ''        ' ReqPkt.DD
    ''        ' decl EMVRespOpenData
    ''        ' FIELD emvopencardreq (Name="EMVOPENCARDREQ") 
    ''        ' DECL ReaderIdx
    ''        ' DECL CurrCodeAlpha
    ''        ' DECL CurrCodeNumeric
    ''        ' DECL CurrExponent
    ''        '              // from other sources in live needs to be encrypted
    ''        ' DECL Amount


    ''        ' DECL RandomData2


    ' PAYACI MANUAL Name="EMVOPENCARDREQ" GUID="{1E8A8366-A065-416f-8EB5-8EDCCBF03E17}"
    '   // 1 byte
    ' PAYACI FIELD READERIDX Name="READERIDX" SIZE=1 DISP="DIRECT"
    '   // 1 Byte
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    '   // 1 byte
    ' PAYACI FIELD TRANSTYPE Name="TRANSTYPE" SIZE=1 DISP="DIRECT"
    '   // 3 bytes
    ' PAYACI FIELD CURRCODEALPHA Name="CURRCODEALPHA" SIZE=3 DISP="LEFT"
    '   // 3 bytes
    ' PAYACI FIELD CURRCODENUMERIC Name="CURRCODENUMERIC" SIZE=3 DISP="LEFT"
    ' PAYACI FIELD CURREXPONENT Name="CURREXPONENT" SIZE=1 DISP="DIRECT"
    '   // 12 bytes
    ' PAYACI FIELD AMOUNT Name="AMOUNT" SIZE=12 DISP="RIGHT"
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD RandomData2 Name="RandomData2" TYPE=SKB_RANDOM SIZE=8 PADCHAR=0
    Const FLDCNT_REQ_EMVOPENCARD As Short = 7  ' note FORCEONLINE is written raw

    ''' start of request packet field id's
    Const FLDID_EMVOPENCARDREQ_READERIDX As Short = 0
    Const FLDID_EMVOPENCARDREQ_DATAENTRY As Short = 1
    Const FLDID_EMVOPENCARDREQ_TRANSTYPE As Short = 2
    Const FLDID_EMVOPENCARDREQ_CURRCODEALPHA As Short = 3
    Const FLDID_EMVOPENCARDREQ_CURRCODENUMERIC As Short = 4
    ''' <summary>
    ''' One character holding the currency exponent. With 2, a sale of 12.34 goes in the amount
    ''' slot as 1234.
    ''' </summary>
    Const FLDID_EMVOPENCARDREQ_CURREXPONENT As Short = 5
    ''' <summary>
    ''' Twelve characters, right aligned, per the field list above.
    ''' </summary>
    Const FLDID_EMVOPENCARDREQ_AMOUNT As Short = 6
    Const FLDID_EMVOPENCARDREQ_FORCEONLINE As Integer = 7
    Const FLDID_EMVOPENCARDREQ_RANDOMDATA2 As Integer = 8


    ' RspPkt.DD

    ' Decl ATR      size 100
    ' decl EMVOPENCARDRSP

    ' PAYACI MANUAL Name="EMVOPENCARDRSP" GUID="{8E8C1DEE-AE9D-4359-82AE-422BB0BABDE7}"
    Const FLDCNT_RSP_EMVOPENCARD As Short = 7


    'emvopencardrspPkt.DD
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVOPENCARDRSP_DATAENTRY As Short = 0
    ' PAYACI FIELD PAN Name="PAN" SIZE=23 DISP="LEFT"
    Const FLDID_EMVOPENCARDRSP_PAN As Short = 1
    ' PAYACI FIELD SWIPEDATA Name="SWIPEDATA" SIZE=100 DISP="LEFT"
    Const FLDID_EMVOPENCARDRSP_SWIPEDATA As Short = 2
    ' PAYACI FIELD EMVAID Name="EMVAID" SIZE=32 DISP="LEFT"
    Const FLDID_EMVOPENCARDRSP_EMVAID As Short = 3
    ' PAYACI FIELD APPLABEL Name="APPLABEL" SIZE=16 DISP="LEFT"
    Const FLDID_EMVOPENCARDRSP_APPLABEL As Short = 4
    ' PAYACI FIELD PREFERAPPLABEL Name="PREFERAPPLABEL" SIZE=16 DISP="LEFT"
    Const FLDID_EMVOPENCARDRSP_PREFERAPPLABEL As Short = 5
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVOPENCARDRSP_FORCEONLINE As Short = 6
    ' PAYACI FIELD TLVDATA Name="TLVDATA" SIZE=160 DISP="LEFT"
    Const FLDID_EMVOPENCARDRSP_TLVDATA As Short = 7



#End Region

#Region "EmvadddAmt"
    '' Prclient EmvADDAmtReq Class

    ' ReqPkt.DD

    ' decl EMVResult           
    ' FIELD EMVADDAMTREQ Name="EMVADDAMTREQ" 
    ' DECL ReaderIdx
    ' DECL NumericCurrCode
    ' DECL Last2AmtChar
    ' DECL CurrExponent
    ' DECL DateTime
    ' DECL RandomData2

    ' PAYACI MANUAL Name="EMVADDAMTREQ" GUID="{589B8DDB-271E-4923-8A2B-1EC69B14414F}"
    ' PAYACI MANUAL_REQ_RSP Name="EMVADDAMTREQ,EMVADDAMTRSP"
    Const FLDCNT_REQ_EMVADDAMOUNT As Short = 11

    ' PAYACI FIELD READERIDX Name="READERIDX" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTREQ_READERIDX As Short = 0
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTREQ_DATAENTRY As Short = 1
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTREQ_FORCEONLINE As Short = 2
    ' PAYACI FIELD TRANSTYPE Name="TRANSTYPE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTREQ_TRANSTYPE As Short = 3
    ' PAYACI FIELD SALEAMT Name="SALEAMT" SIZE=12 DISP="RIGHT"
    Const FLDID_EMVADDAMTREQ_SALEAMT As Short = 4
    ' PAYACI FIELD CASHAMT Name="CASHAMT" SIZE=12 DISP="RIGHT"
    Const FLDID_EMVADDAMTREQ_CASHAMT As Short = 5
    ' PAYACI FIELD GRATAMT Name="GRATAMT" SIZE=12 DISP="RIGHT"
    Const FLDID_EMVADDAMTREQ_GRATAMT As Short = 6
    ' PAYACI FIELD CURRCODE Name="CURRCODE" SIZE=3 DISP="LEFT"
    Const FLDID_EMVADDAMTREQ_CURRCODE As Short = 7
    ' PAYACI FIELD NUMERICCURRCODE Name="NUMERICCURRCODE" SIZE=3 DISP="LEFT"
    Const FLDID_EMVADDAMTREQ_NUMERICCURRCODE As Short = 8
    ' PAYACI FIELD CURREXPONENT Name="CURREXPONENT" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTREQ_CURREXPONENT As Short = 9
    ' PAYACI FIELD DATETIME Name="DATETIME" SIZE=19 DISP="LEFT"
    Const FLDID_EMVADDAMTREQ_DATETIME As Short = 10
    ' PAYACI FIELD RANDOMDATA2 Name="RANDOMDATA2" TYPE=SKB_RANDOM SIZE=8 PADCHAR=0
    Const FLDID_EMVADDAMTREQ_RANDOMDATA2 As Short = 11
    ' PAYACI FIELD DONATIONAMOUNT Name="DONATIONAMOUNT" SIZE=12 DISP="RIGHT"
    Const FLDID_EMVADDAMTREQ_DONATIONAMOUNT As Short = 12

    ' RspPkt.DD
    ' DECL EMVAppAmtRsp  

    ' PAYACI MANUAL Name="EMVADDAMTRSP" GUID="{A1FCDE95-FC70-4d29-958B-B37BECAB4470}"
    Const FLDCNT_RSP_EMVADDAMOUNT As Short = 15

    ' emvadddmtrspPkt.DD

    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTRSP_DATAENTRY As Short = 0
    ' /*  Response from touch cards may update the entry mode         */
    ' /*   Use the difference between the true data entry mode and   */
    ' /*   the requested data entry to create the secondary          */
    ' /*   entry modes for reporting issues                          */
    ' PAYACI FIELD TRUEDATAENTRY Name="TRUEDATAENTRY" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTRSP_TRUEDATAENTRY As Short = 1
    ' PAYACI FIELD PAN Name="PAN" SIZE=23 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_PAN As Short = 2
    ' PAYACI FIELD SWIPEDATA Name="SWIPEDATA" SIZE=100 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_SWIPEDATA As Short = 3
    ' PAYACI FIELD EMVAID Name="EMVAID" SIZE=32 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_EMVAID As Short = 4
    ' PAYACI FIELD EMVAPPLABEL Name="EMVAPPLABEL" SIZE=16 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_EMVAPPLABEL As Short = 5
    ' PAYACI FIELD EMVPREFERLABEL Name="EMVPREFERLABEL" SIZE=16 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_EMVPREFERLABEL As Short = 6
    ' PAYACI FIELD CARDHOLDERNAME Name="CARDHOLDERNAME" SIZE=26 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_CARDHOLDERNAME As Short = 7
    ' PAYACI FIELD EMVPANSEQ Name="EMVPANSEQ" SIZE=2 DISP="DIRECT"
    Const FLDID_EMVADDAMTRSP_EMVPANSEQ As Short = 8
    ' PAYACI FIELD STARTDATE Name="STARTDATE" SIZE=4 DISP="LEFT"
    Const FLDID_EMVAPPAMTRSP_STARTDATE As Short = 9
    ' PAYACI FIELD EXPIRYDATE Name="EXPIRYDATE" SIZE=4 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_EXPDATE As Short = 10
    ' PAYACI FIELD AUTHSTATUS Name="AUTHSTATUS" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTRSP_AUTHSTATUS As Short = 11
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTRSP_FORCEONLINE As Short = 12
    ' PAYACI FIELD ISOCODENUMERIC Name="ISOCODENUMERIC" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVADDAMTRSP_ISOCODENUMERIC As Short = 13
    ' PAYACI FIELD APPVERSION Name="APPVERSION" SIZE=4 DISP="LEFT"
    Const FLDID_EMVAPPAMTRSP_APPVERSION As Short = 14
    ' PAYACI FIELD EMVISSUERKEY Name="EMVISSUERKEY" SIZE=3 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_EMVISSUERKEY As Short = 15
    ' PAYACI FIELD HARDWAREINFO Name="HARDWAREINFO" SIZE=5 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_HARDWAREINFO As Short = 16
    ' PAYACI FIELD TLVDATA Name="TLVDATA" SIZE=160 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_TLVDATA As Short = 17
    ' PAYACI FIELD COUNTRYCODE Name="COUNTRYCODE" SIZE=4 DISP="LEFT"
    Const FLDID_EMVADDAMTRSP_COUNTRYCODE As Short = 18

#End Region


#Region "EmvadddAmt version 22"


    ' PAYACI PREREQUISITE EMVADDAMTREQ
    '   // 11 bytes
    ' PAYACI REMARKS Name="EMVADDAMTREQ" GUID="{80226892-130A-4fe6-BB2E-FEEED4661FC2}" SINCE="22.0.0.0" PREREQUISITE="EMVADDAMTREQ"
    ' PAYACI FIELD READERIDX Name="READERIDX" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD TRANSTYPE Name="TRANSTYPE" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD SALEAMT Name="SALEAMT" SIZE=12 DISP="RIGHT"
    ' PAYACI FIELD CASHAMT Name="CASHAMT" SIZE=12 DISP="RIGHT"
    ' PAYACI FIELD GRATAMT Name="GRATAMT" SIZE=12 DISP="RIGHT"
    ' PAYACI FIELD CURRCODE Name="CURRCODE" SIZE=3 DISP="LEFT"
    ' PAYACI FIELD NUMERICCURRCODE Name="NUMERICCURRCODE" SIZE=3 DISP="LEFT"
    ' PAYACI FIELD CURREXPONENT Name="CURREXPONENT" SIZE=1 DISP="DIRECT"
    '   ' 30 bytes
    ' PAYACI PREREQUISITE EMVADDAMTRSP
    '   // 82 bytes
    ' PAYACI REMARKS Name="EMVADDAMTRSP" GUID="{05EA8EF3-69AA-4368-843D-DFB89CEFE3CD}" SINCE="22.0.0.0" PREREQUISITE="EMVADDAMTRSP"
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    '   // Response from touch cards may update the entry mode
    '   // Use the difference between the true data entry mode and
    '   // the requested data entry to create the secondary
    '   // entry modes for reporting issues
    ' PAYACI FIELD TRUEDATAENTRY Name="TRUEDATAENTRY" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD PAN Name="PAN" SIZE=23 DISP="LEFT"
    ' PAYACI FIELD SWIPEDATA Name="SWIPEDATA" SIZE=100 DISP="LEFT"
    ' PAYACI FIELD EMVAID Name="EMVAID" SIZE=32 DISP="LEFT"
    ' PAYACI FIELD EMVAPPLABEL Name="EMVAPPLABEL" SIZE=16 DISP="LEFT"
    ' PAYACI FIELD EMVPREFERLABEL Name="EMVPREFERLABEL" SIZE=16 DISP="LEFT"
    ' PAYACI FIELD CARDHOLDERNAME Name="CARDHOLDERNAME" SIZE=26 DISP="LEFT"
    ' PAYACI FIELD EMVPANSEQ Name="EMVPANSEQ" SIZE=2 DISP="DIRECT"
    ' PAYACI FIELD STARTDATE Name="STARTDATE" SIZE=4 DISP="LEFT"
    ' PAYACI FIELD EXPIRYDATE Name="EXPIRYDATE" SIZE=4 DISP="LEFT"
    ' PAYACI FIELD AUTHSTATUS Name="AUTHSTATUS" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD ISOCODENUMERIC Name="ISOCODENUMERIC" SIZE=1 DISP="DIRECT"


    Const FLDCNT_REQv22_EMVADDAMOUNT As Short = 10
    ''' <summary>
    ''' These ten positions equal the first ten of the full add-amount request. The full layout
    ''' only appends date-time, random data and donation amount after them.
    ''' </summary>
    Const FLDID_EMVADDAMTREQv22_READERIDX As Short = 0
    Const FLDID_EMVADDAMTREQv22_DATAENTRY As Short = 1
    Const FLDID_EMVADDAMTREQv22_FORCEONLINE As Short = 2
    Const FLDID_EMVADDAMTREQv22_TRANSTYPE As Short = 3
    Const FLDID_EMVADDAMTREQv22_SALEAMT As Short = 4
    Const FLDID_EMVADDAMTREQv22_CASHAMT As Short = 5
    Const FLDID_EMVADDAMTREQv22_GRATAMT As Short = 6
    Const FLDID_EMVADDAMTREQv22_CURRCODE As Short = 7
    Const FLDID_EMVADDAMTREQv22_NUMERICCURRCODE As Short = 8
    Const FLDID_EMVADDAMTREQv22_CURREXPONENT As Short = 9

    Const FLDCNT_RSPv22_EMVADDAMOUNT As Short = 13
    ''' <summary>
    ''' Positions 0 to 13 equal the same slots of the full add-amount response, which only
    ''' appends further fields.
    ''' </summary>
    Const FLDID_EMVADDAMTRSPv22_DATAENTRY As Short = 0
    Const FLDID_EMVADDAMTRSPv22_TRUEDATAENTRY As Short = 1
    Const FLDID_EMVADDAMTRSPv22_PAN As Short = 2
    Const FLDID_EMVADDAMTRSPv22_SWIPEDATA As Short = 3
    Const FLDID_EMVADDAMTRSPv22_EMVAID As Short = 4
    Const FLDID_EMVADDAMTRSPv22_EMVAPPLABEL As Short = 5
    Const FLDID_EMVADDAMTRSPv22_EMVPREFERLABEL As Short = 6
    Const FLDID_EMVADDAMTRSPv22_CARDHOLDERNAME As Short = 7
    Const FLDID_EMVADDAMTRSPv22_EMVPANSEQ As Short = 8
    Const FLDID_EMVADDAMTRSPv22_STARTDATE As Short = 9
    Const FLDID_EMVADDAMTRSPv22_EXPIRYDATE As Short = 10
    Const FLDID_EMVADDAMTRSPv22_AUTHSTATUS As Short = 11
    Const FLDID_EMVADDAMTRSPv22_FORCEONLINE As Short = 12
    Const FLDID_EMVADDAMTRSPv22_ISOCODENUMERIC As Short = 13

#End Region

#Region "EmvPreOnline - deprecated replaced by EMVRSPIDENTIFYCARD"

    ''' ReqPkt.DD

    ''' FIELD EMVPREONLINEREQ (Name="EMVPREONLINEREQ") 
    '''    DECL ReaderIdx
    '''    DECL UppperAmount
    '''    DECL PlainRandom

    Const FLDCNT_REQ_EMVPREONLINE As Short = 3 ' Can grow to plainrandomdata as well
    ''''''~~~~~~~~~~~~~~Request~~~~~~~~~~~~~~~~~~
    Const FLDID_EMVPREONLINEREQ_READERIDX As Short = 0
    Const FLDID_EMVPREONLINEREQ_UPPERAMOUNT As Short = 1
    Const FLDID_EMVPREONLINEREQ_FULLEMV As Short = 2


    '' RspPkt.DD
    '''    message(112)
    '''    timeoutreason(12)
    '''    recurringpayment
    '''     recurringid(15)
    ''''' RETAILERID
    '''' RETAILERID data size(23)

    Const FLDCNT_RSP_EMVPREONLINE As Short = 19 ' Can grow to tlvdata(130),random,encryptedpin
    '''' Response Packet Field Identifiers

    ' emvprenonlinerspPkt.DD
    ' PAYACI FIELD CVM Name="CVM" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVPREONLINERSP_CVM As Short = 0
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVPREONLINERSP_FORCEONLINE As Short = 1
    ' PAYACI FIELD RESPONSECODE Name="RESPONSECODE" SIZE=2 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_RESPONSECODE As Short = 2
    ' decl TLVDATA Name="TLVDATA" SIZE="130"
    '   // from CAD reader ( 2 spare bytes reserved )
    ' PAYACI FIELD TERMINALTYPE Name="TERMINALTYPE" SIZE=2 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_TERMINALTYPE As Short = 3
    ' PAYACI FIELD TC Name="TC" SIZE=10 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_TC As Short = 4
    ' PAYACI FIELD AIP Name="AIP" SIZE=6 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_AIP As Short = 5
    ' PAYACI FIELD ATC Name="ATC" SIZE=4 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_ATC As Short = 6
    ' PAYACI FIELD UNPREDNUM Name="UNPREDNUM" SIZE=8 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_UNPREDNUM As Short = 7
    ' PAYACI FIELD TVR Name="TVR" SIZE=10 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_TVR As Short = 8
    ' PAYACI FIELD CRYPTTYPE Name="CRYPTTYPE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVPREONLINERSP_CRYPTTYPE As Short = 9
    '   // from Issuer ( spare byte reserved )
    ' PAYACI FIELD ISSAPPDATA Name="ISSAPPDATA" SIZE=34 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_ISSAPPDATA As Short = 10
    ' PAYACI FIELD AID Name="AID" SIZE=32 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_AID As Short = 11
    ' PAYACI FIELD DNAME Name="DNAME" SIZE=32 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_DNAME As Short = 12
    ' PAYACI FIELD APPVER Name="APPVER" SIZE=4 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_APPVER As Short = 13
    ' PAYACI FIELD CRYPTINFODATA Name="CRYPTINFODATA" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVPREONLINERSP_CRYPTINFODATA As Short = 14
    ' PAYACI FIELD CVMRESULTS Name="CVMRESULTS" SIZE=6 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_CVMRESULTS As Short = 15
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_DATAENTRY As Short = 16
    ' PAYACI FIELD SWIPEDATA Name="SWIPEDATA" SIZE=100 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_SWIPEDATA As Short = 17
    '   /* offline spend entered as ISO amount ie 1000 = 10 curr units */
    ' PAYACI FIELD OFFLINESPEND Name="OFFLINESPEND" SIZE=4 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_OFFLINESPEND As Short = 18
    ' PAYACI FIELD EMVTERMINALCAPS Name="EMVTERMINALCAPS" SIZE=6 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_EMVTERMINALCAPS As Short = 19
    ' PAYACI FIELD EMVFORMFACTOR Name="EMVFORMFACTOR" SIZE=8 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_EMVFORMFACTOR As Short = 20
    ' PAYACI FIELD EMVCUSTEXCLUSIVEDATA Name="EMVCUSTEXCLUSIVEDATA" SIZE=18 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_EMVCUSTEXCLUSIVEDATA As Short = 21
    ' PAYACI FIELD TRANACTIONINFO Name="TRANACTIONINFO" SIZE=2 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_TRANACTIONINFO As Short = 22
    ' PAYACI FIELD TLVDATA Name="TLVDATA" SIZE=130 DISP="LEFT"
    Const FLDID_EMVPREONLINERSP_TLVDATA As Short = 23


#End Region

#Region "EmvClosecard"

    ''         Pay Router EMVCloseCardReq
    ''        ' ReqPkt.DD
    ''         '' issue with the escaped characters in auth msg?
    ''            FIELD EMVAUTHRSPREQ (Name="EMVCLOSECARD") 
    ''            size 211
    ''                 DECL ReaderIdx

    ''                 DECL AuthCode

    ''                     DECL EMVRespCode

    '' Prerequisite         ' PAYACI PREREQUISITE EMVFALLBACKREQ
    ''   // 5 bytes         ' PAYACI REMARKSEMVCLOSECARD= Name="EMVCLOSECARDREQ" GUID="{38EB840C-7574-4524-8F71-A15E7AF6C487}" PREREQUISITE="EMVCLOSECARDREQ" SINCE="1.0.7.112"

    ' PAYACI MANUAL Name="EMVCLOSECARDREQ" GUID="{A0444736-2EF9-49a1-A125-DDA418C60A93}" PREREQUISITE="EMVCLOSECARDREQ" SINCE="1.0.7.112"
    Const FLDCNT_REQ_EMVCLOSECARD As Short = 3

    ''   // 1 byte
    ' PAYACI FIELD READERIDX Name="READERIDX" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDREQ_READERIDX As Short = 0
    ''   // 1 byte
    '''' PayACI
    ' PAYACI FIELD RESPONSECODE Name="RESPONSECODE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDREQ_RESPONSECODE As Short = 1
    ''' END of PayACI

    '    (Skeleton Extract)
    '    ResponseCode


    ' field CARDHOLDERAUTHVALUE Name="CARDHOLDERAUTHVALUE" Size=18 Kind="DISP"
    ' field PANHASH  Name="PANHASH" size(18) Kind="DISP"
    ' field CURRCODE Name="CURRCODE" Size(3) Kind="DISP"
    ' field DCCSTATUS Name="DCCSTATUS" Size(1) KIND="DISP"

    ''    SIZE "211"


    ''' Decl AUTHSOURCE
    ''' DECL FUELVALIDATIONRESULTS
    ''''''~~~~~~~~~~~~~~Request~~~~~~~~~~~~~~~~~~
    ' PAYACI FIELD AUTHSOURCE Name="AUTHSOURCE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDREQ_AUTHSOURCE As Short = 2
    ' PAYACI FIELD FUELVALIDATIONRESULTS Name="FUELVALIDATIONRESULTS" SIZE=10 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDREQ_FUELVALIDATIONRESULTS As Short = 3
    ' PAYACI FIELD EMVISSUERAUTHDATA Name="EMVISSUERAUTHDATA" SIZE=48 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDREQ_EMVISSUERAUTHDATA As Short = 4
    ' PAYACI FIELD EMVISSUERSCRIPTDATA Name="EMVISSUERSCRIPTDATA" SIZE=100 DISP="LEFT"
    Const FLDID_EMVCLOSECARDREQ_EMVISSUERSCRIPTDATA As Short = 5
    ' PAYACI FIELD AUTHCODE Name="AUTHCODE" SIZE=6 DISP="LEFT"
    Const FLDID_EMVCLOSECARDREQ_AUTHCODE As Short = 6

    ' PAYACI FIELD EMVRESPONSECODE Name="EMVRESPONSECODE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDREQ_EMVRESPONSECODE As Short = 7
    ' PAYACI FIELD AUTHMESSAGE Name="AUTHMESSAGE" SIZE=99 DISP="LEFT"
    Const FLDID_EMVCLOSECARDREQ_AUTHMESSAGE As Short = 8
    ' PAYACI FIELD RESPONSEREASON Name="RESPONSEREASON" SIZE=6 DISP="LEFT
    Const FLDID_EMVCLOSECARDREQ_RESPONSEREASON As Short = 9

    ' RspPkt.DD
    Const FLDCNT_RSP_EMVCLOSECARD As Short = 26


    'emvclosecardrspPkt.DD
    ' emvclosecardrspPkt.DD
    '''' PayACI
    ' PAYACI FIELD RESPONSECODE Name="RESPONSECODE" SIZE=2 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_RESPONSECODE As Short = 0
    ' PAYACI FIELD EMVRESPONSECODE Name="EMVRESPONSECODE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDRSP_EMVRESPONSECODE As Short = 1
    ' PAYACI FIELD CRYPTOAMOUNT Name="CRYPTOAMOUNT" SIZE=12 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_CRYPTOAMOUNT As Short = 2
    ' PAYACI FIELD CRYPTOTRANSTYPE Name="CRYPTOTRANSTYPE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDRSP_CRYPTOTRANSTYPE As Short = 3
    ' PAYACI FIELD TERMTRANSDATE Name="TERMTRANSDATE" SIZE=12 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_TERMTRANSDATE As Short = 4
    ' PAYACI FIELD TC Name="TC" SIZE=10 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_TC As Short = 5
    ' PAYACI FIELD AIP Name="AIP" SIZE=6 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_AIP As Short = 6
    ' PAYACI FIELD ATC Name="ATC" SIZE=4 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_ATC As Short = 7
    ' PAYACI FIELD UNPREDNUM Name="UNPREDNUM" SIZE=8 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_UNPREDNUM As Short = 8
    ' PAYACI FIELD TVR Name="TVR" SIZE=10 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_TVR As Short = 9
    ' PAYACI FIELD ISSAPPDATA Name="ISSAPPDATA" SIZE=34 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_ISSAPPDATA As Short = 10
    ' PAYACI FIELD APPUSAGECTRL Name="APPUSAGECTRL" SIZE=4 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_APPUSAGECTRL As Short = 11
    ' PAYACI FIELD CRYPTOINFODATA Name="CRYPTOINFODATA" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDRSP_CRYPTOINFODATA As Short = 12
    ' PAYACI FIELD CVMR Name="CVMR" SIZE=6 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_CVMR As Short = 13
    ' PAYACI FIELD AID Name="AID" SIZE=32 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_AID As Short = 14
    ' PAYACI FIELD DFNAME Name="DFNAME" SIZE=32 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_DFNAME As Short = 15
    ' PAYACI FIELD APPVER Name="APPVER" SIZE=4 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_APPVER As Short = 16
    ' PAYACI FIELD TSI Name="TSI" SIZE=4 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_TSI As Short = 17
    ' PAYACI FIELD TERMTYPE Name="TERMTYPE" SIZE=2 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_TERMTYPE As Short = 18
    ' PAYACI FIELD TERMCAPS Name="TERMCAPS" SIZE=6 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_TERMCAPS As Short = 19
    ' PAYACI FIELD IACDENIAL Name="IACDENIAL" SIZE=10 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_IACDENIAL As Short = 20
    ' PAYACI FIELD IACONLINE Name="IACONLINE" SIZE=10 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_IACONLINE As Short = 21
    ' PAYACI FIELD IACDEFAULT Name="IACDEFAULT" SIZE=10 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_IACDEFAULT As Short = 22
    ' PAYACI FIELD FORCEONLINE Name="FORCEONLINE" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDRSP_FORCEONLINE As Short = 23
    ' PAYACI FIELD DATAENTRY Name="DATAENTRY" SIZE=1 DISP="DIRECT"
    Const FLDID_EMVCLOSECARDRSP_DATAENTRY As Short = 24
    ' PAYACI FIELD SWIPEDATA Name="SWIPEDATA" SIZE=100 DISP="LEFT"
    Const FLDID_EMVCLOSECARDRSP_SWIPEDATA As Short = 25


#End Region

#Region " EmvAuthRsp"
    'emvauthrspPkt.DD
    'Decl MESSAGE        size 112
    ' decl RANDOMDATA2
    ' FIELD EMVAUTHRSPREQ (Name="EMVAUTHRSPREQ") 

    ' PayACI
    ' remark EMVCLOSECARD= Name="EMVAUTHRSPREQ" GUID="{887F1196-B732-4d60-A480-3F842CD9D2AF}" PREREQUISITE="EMVCLOSECARDREQ" LAST=EMVCLOSECARDRSP

    ''   DECL ReaderIdx
    ' PAYACI FIELD READERIDX Name="READERIDX" SIZE=1 DISP="DIRECT"
    ' PAYACI FIELD ISSAUTHDATA Name="ISSAUTHDATA" SIZE=48 DISP="DIRECT"
    ' PAYACI FIELD ISSSCRIPTDATA Name="ISSSCRIPTDATA" SIZE=100 DISP="LEFT"
    ' PAYACI FIELD AUTHCODE Name="AUTHCODE" SIZE=6 DISP="LEFT"
    ' PAYACI FIELD EMVRESPCODE Name="EMVRESPCODE" SIZE=1 DISP="DIRECT"


    Const FLDCNT_REQ_EMVAUTHRSP As Short = 5

    ''' <summary>
    ''' Reader index sits at position 0 in every card-reader request here: open card, add
    ''' amount, pre-online, close card, auth response, fallback and contactless info.
    ''' </summary>
    Const FLDID_EMVAUTHRSPREQ_READERIDX As Short = 0
    ''' Issue authorisation response code
    Const FLDID_EMVAUTHRSPREQ_ISSAUTHDATA As Short = 1
    ''' Issue script reponse
    Const FLDID_EMVAUTHRSPREQ_ISSSCRIPTDATA As Short = 2
    ''' Authcode - required for reversal / hold auth. 
    Const FLDID_EMVAUTHRSPREQ_AUTHCODE As Short = 3
    ''' <summary>
    ''' One character, as given in the field list above.
    ''' </summary>
    Const FLDID_EMVAUTHRSPREQ_EMVRESPCODE As Short = 4
#End Region

#Region " Petrol Specific Fields"
    ''' <summary>
    ''' Each count is the last position plus one. The request runs 0 to 25 for 26, the response
    ''' 0 to 17 for 18, and the save 0 to 33 for 34.
    ''' </summary>
    Const FLDCNT_REQ_PETROLAUTH As Short = 26

    Const FLDCNT_RSP_PETROLAUTH As Short = 18

    Const FLDCNT_REQ_PETROLSAVE As Short = 34

    Const FLDID_PETROLAUTHREQ_DATE As Short = 0
    Const FLDID_PETROLAUTHREQ_TIME As Short = 1
    Const FLDID_PETROLAUTHREQ_TRANSTYPE As Short = 2
    Const FLDID_PETROLAUTHREQ_DATAENTRY As Short = 3
    Const FLDID_PETROLAUTHREQ_TRANSMODE As Short = 4
    Const FLDID_PETROLAUTHREQ_FORCEONLINE As Short = 5
    Const FLDID_PETROLAUTHREQ_ISOCODE As Short = 6
    Const FLDID_PETROLAUTHREQ_SALEAMT As Short = 7
    Const FLDID_PETROLAUTHREQ_PAN As Short = 8
    Const FLDID_PETROLAUTHREQ_STARTDATE As Short = 9
    Const FLDID_PETROLAUTHREQ_EXPDATE As Short = 10
    Const FLDID_PETROLAUTHREQ_TRACK2 As Short = 11
    Const FLDID_PETROLAUTHREQ_USERREF1 As Short = 12
    Const FLDID_PETROLAUTHREQ_USERREF2 As Short = 13
    Const FLDID_PETROLAUTHREQ_UNATTENDEDDEVICE As Short = 14
    Const FLDID_PETROLAUTHREQ_PINENCRYPTTYPE As Short = 15
    Const FLDID_PETROLAUTHREQ_PINVALIDATION As Short = 16
    Const FLDID_PETROLAUTHREQ_PRODREST As Short = 17
    Const FLDID_PETROLAUTHREQ_INTCARD As Short = 18
    Const FLDID_PETROLAUTHREQ_ODOMETERREAD As Short = 19
    Const FLDID_PETROLAUTHREQ_REGNUMBER As Short = 20
    Const FLDID_PETROLAUTHREQ_CARDIDENTITY As Short = 21
    Const FLDID_PETROLAUTHREQ_HOURSENGINERUN As Short = 22
    Const FLDID_PETROLAUTHREQ_PININFO As Short = 23
    Const FLDID_PETROLAUTHREQ_PRODUCTINFO As Short = 24
    Const FLDID_PETROLAUTHREQ_CARDSCHEME As Short = 25

    ''' <summary>
    ''' Fuel authorisation responses have no cash amount or issue number, so PAN is 3 here
    ''' against 4 in the card auth response. Do not mix the two index sets.
    ''' </summary>
    Const FLDID_PETROLAUTHRESP_TRANSTYPE As Short = 0
    Const FLDID_PETROLAUTHRESP_TRANSREF As Short = 1
    Const FLDID_PETROLAUTHRESP_SALEAMT As Short = 2
    Const FLDID_PETROLAUTHRESP_PAN As Short = 3
    Const FLDID_PETROLAUTHRESP_STARTDATE As Short = 4
    Const FLDID_PETROLAUTHRESP_EXPDATE As Short = 5
    Const FLDID_PETROLAUTHRESP_AUTHCODE As Short = 6
    Const FLDID_PETROLAUTHRESP_MESSAGE As Short = 7
    Const FLDID_PETROLAUTHRESP_AUTHSRC As Short = 8
    Const FLDID_PETROLAUTHRESP_RESPCODE As Short = 9
    Const FLDID_PETROLAUTHRESP_REFTELNO As Short = 10
    Const FLDID_PETROLAUTHRESP_MERCHNO As Short = 11
    Const FLDID_PETROLAUTHRESP_TERMINALID As Short = 12
    Const FLDID_PETROLAUTHRESP_SCHEME As Short = 13
    Const FLDID_PETROLAUTHRESP_PRINTINFO As Short = 14
    Const FLDID_PETROLAUTHRESP_DATAENTRY As Short = 15
    Const FLDID_PETROLAUTHRESP_CARDHOLDERNAME As Short = 16
    Const FLDID_PETROLAUTHRESP_CUSTVERIFICATION As Short = 17

    ''' <summary>
    ''' Positions 0 to 13 match the fuel auth request.
    ''' </summary>
    Const FLDID_PETROLSAVEREQ_DATE As Short = 0
    Const FLDID_PETROLSAVEREQ_TIME As Short = 1
    Const FLDID_PETROLSAVEREQ_TRANSTYPE As Short = 2
    Const FLDID_PETROLSAVEREQ_DATAENTRY As Short = 3
    Const FLDID_PETROLSAVEREQ_TRANSMODE As Short = 4
    Const FLDID_PETROLSAVEREQ_FORCEONLINE As Short = 5
    Const FLDID_PETROLSAVEREQ_ISOCODE As Short = 6
    Const FLDID_PETROLSAVEREQ_SALEAMT As Short = 7
    Const FLDID_PETROLSAVEREQ_PAN As Short = 8
    Const FLDID_PETROLSAVEREQ_STARTDATE As Short = 9
    Const FLDID_PETROLSAVEREQ_EXPDATE As Short = 10
    Const FLDID_PETROLSAVEREQ_TRACK2 As Short = 11
    Const FLDID_PETROLSAVEREQ_USERREF1 As Short = 12
    Const FLDID_PETROLSAVEREQ_USERREF2 As Short = 13
    Const FLDID_PETROLSAVEREQ_SCHEME As Short = 14
    Const FLDID_PETROLSAVEREQ_TERMINALID As Short = 15
    Const FLDID_PETROLSAVEREQ_MERCHANTID As Short = 16
    Const FLDID_PETROLSAVEREQ_AUTHCODE As Short = 17
    Const FLDID_PETROLSAVEREQ_MESSAGE As Short = 18
    Const FLDID_PETROLSAVEREQ_AUTHSRC As Short = 19
    Const FLDID_PETROLSAVEREQ_RESPCODE As Short = 20
    Const FLDID_PETROLSAVEREQ_CRNAME As Short = 21
    Const FLDID_PETROLSAVEREQ_CVM As Short = 22

    ''' <summary>
    ''' From here the fuel-only fields repeat those of the fuel auth request shifted up by nine:
    ''' odometer reading is 19 there and 28 here. The auth request's card scheme at 25 has no
    ''' counterpart here.
    ''' </summary>
    Const FLDID_PETROLSAVEREQ_UNATTENDEDDEVICE As Short = 23
    Const FLDID_PETROLSAVEREQ_PINENCRYPTTYPE As Short = 24
    Const FLDID_PETROLSAVEREQ_PINVALIDATION As Short = 25
    Const FLDID_PETROLSAVEREQ_PRODREST As Short = 26
    Const FLDID_PETROLSAVEREQ_INTCARD As Short = 27
    Const FLDID_PETROLSAVEREQ_ODOMETERREAD As Short = 28
    Const FLDID_PETROLSAVEREQ_REGNUMBER As Short = 29
    Const FLDID_PETROLSAVEREQ_CARDIDENTITY As Short = 30
    Const FLDID_PETROLSAVEREQ_HOURSENGINERUN As Short = 31
    Const FLDID_PETROLSAVEREQ_PININFO As Short = 32
    Const FLDID_PETROLSAVEREQ_PRODUCTINFO As Short = 33

#End Region

#Region "EMVNotifyConfirmreq"
    Const FLDID_EMVNOTIFYCONFIRMREQ_RESPONSECODE As Short = 0
    Const FLDID_EMVNOTIFYCONFIRMREQ_AUTHCODE As Short = 1
    Const FLDCNT_REQ_EMVNOTIFYCONFIRM As Short = 2

#End Region

#Region " EMV Fallback "
    Const FLDCNT_REQ_EMVFALLBACK As Short = 5

    Const FLDID_EMVFALLBACKREQ_READERIDX As Short = 0
    Const FLDID_EMVFALLBACKREQ_SALEAMOUNT As Short = 1
    Const FLDID_EMVFALLBACKREQ_TRANSTYPE As Short = 2
    Const FLDID_EMVFALLBACKREQ_SWIPEDDATA As Short = 3
    Const FLDID_EMVFALLBACKREQ_PACKETTYPE As Short = 4

    Const FLDCNT_RSP_EMVFALLBACK As Short = 1

    Const FLDID_EMVFALLBACKRSP_RESPONSECODE As Short = 1

    ' defines for additional fields in fallback request packet
    Const DEF_EMVFALLBACK_TRANSTYPE As String = "W" ' fallback
#End Region

#Region "Product and Restriction packets"
    Const FLDCNT_RSP_PETROLPRODUCTINFO As Short = 5
    Const FLDCNT_RSP_TERMINALINSTRUCTION As Short = 2

#End Region

#Region "EMV Fallback Response Packets"
    Const FLDID_EMVPINBYPASSRSP_RESPONSE As Short = 0

#End Region

#Region "Conatactless Card Information "
    'COntact less
    '' ReqPkt.DD
    '''''''Contactless Card Info Filed Size COntrol
    '''''DECL PlainData

    Const FLDCNT_REQ_SMCONTACTLESSINFO As Short = 2 ' Can grow to plain Random Data
    ''' <summary>
    ''' Two slots, 0 and 1, matching the request count of 2.
    ''' </summary>
    Const FLDID_SMCONTACTLESSINFOREQ_READERINDEX As Short = 0
    Const FLDID_SMCONTACTLESSINFOREQ_PEDAUTHDATA As Short = 1

    ' '' RspPkt.DD
    ''''''So Here we ahave the collection of fields 
    ''''''PAYACI MANUAL Name="MSGCHMSGBSTS,SMCONTACTLESSINFOREQ" GUID="{FAD456BA-4A5C-4c19-856C-D4C9C6BCFA13}"
    '' SIZE "333"
    '' SMEMVSTARTCONTACTLESSOTHER
    ''' SIZE "316"
    Const FLDCNT_RSP_SMCONTACTLESSINFO As Short = 36

    ' '' smcontactlessinforspPkt.DD
    Const FLDID_SMCONTACTLESSINFORSP_PAN As Short = 0
    Const FLDID_SMCONTACTLESSINFORSP_SWIPEDATA As Short = 1
    Const FLDID_SMCONTACTLESSINFORSP_EMVAID As Short = 2
    Const FLDID_SMCONTACTLESSINFORSP_EMVAPPLABEL As Short = 3
    Const FLDID_SMCONTACTLESSINFORSP_EMVPREFERREDAPPLABEL As Short = 4
    Const FLDID_SMCONTACTLESSINFORSP_FORCEONLINE As Short = 5
    Const FLDID_SMCONTACTLESSINFORSP_CARDHOLDERNAME As Short = 6
    Const FLDID_SMCONTACTLESSINFORSP_EMVPANSEQNO As Short = 7
    Const FLDID_SMCONTACTLESSINFORSP_STARTDATE As Short = 8
    Const FLDID_SMCONTACTLESSINFORSP_EXPDATE As Short = 9
    Const FLDID_SMCONTACTLESSINFORSP_NUMERICCURRENCYCODE As Short = 10
    Const FLDID_SMCONTACTLESSINFORSP_VERSIONINFO As Short = 11
    Const FLDID_SMCONTACTLESSINFORSP_HARDWAREINFO As Short = 12
    Const FLDID_SMCONTACTLESSINFORSP_NUMERICCOUNTRYCODE As Short = 13
    Const FLDID_SMCONTACTLESSINFORSP_CARDHOLDERVERIFICATION As Short = 14
    Const FLDID_SMCONTACTLESSINFORSP_RESPONSECODE As Short = 15
    Const FLDID_SMCONTACTLESSINFORSP_EMVTERMTYPE As Short = 16
    Const FLDID_SMCONTACTLESSINFORSP_EMVTRANSCRYPTOGRAM As Short = 17
    Const FLDID_SMCONTACTLESSINFORSP_EMVAIP As Short = 18
    Const FLDID_SMCONTACTLESSINFORSP_EMVATC As Short = 19
    Const FLDID_SMCONTACTLESSINFORSP_EMVUNPREDNUMBER As Short = 20
    Const FLDID_SMCONTACTLESSINFORSP_EMVTVR As Short = 21
    Const FLDID_SMCONTACTLESSINFORSP_EMVCRYPTOGRAMTYPE As Short = 22
    Const FLDID_SMCONTACTLESSINFORSP_EMVISSUERAPPDATA As Short = 23
    Const FLDID_SMCONTACTLESSINFORSP_DFNAME As Short = 24
    Const FLDID_SMCONTACTLESSINFORSP_EMVAPPVERSION As Short = 25
    Const FLDID_SMCONTACTLESSINFORSP_EMVEMVCRYPTOINFODATA As Short = 26
    Const FLDID_SMCONTACTLESSINFORSP_EMVCVMRESULTS As Short = 27
    Const FLDID_SMCONTACTLESSINFORSP_OFFLINESPEND As Short = 28
    Const FLDID_SMCONTACTLESSINFORSP_EMVTERMCAPS As Short = 29
    Const FLDID_SMCONTACTLESSINFORSP_EMVFORMFACTOR As Short = 30
    Const FLDID_SMCONTACTLESSINFORSP_EMVCUSTEXCLUSIVEDATA As Short = 31
    Const FLDID_SMCONTACTLESSINFORSP_TRANSACTIONINFO As Short = 32
    Const FLDID_SMCONTACTLESSINFORSP_EMVRESPONSECODE As Short = 33
    Const FLDID_SMCONTACTLESSINFORSP_CARDHOLDERTLV As Short = 34
    ''' <summary>
    ''' The last slot is 35, covered by the count of 36. A new field would take 36 and raise the
    ''' count.
    ''' </summary>
    Const FLDID_SMCONTACTLESSINFORSP_PINBLOCK As Short = 35
#End Region

#Region " Terminal Instruction fields"
    Private Const REQPKT_FLDID_TRACKDATA As Short = 3
    Private Const RSPPKT_FLDID_TRACKDATA As Short = 17

    ''' <summary>
    ''' These two slots make up the two fields in the terminal instruction response count.
    ''' </summary>
    Const FLDID_TERMINALINSTRUCTION_TYPE As Short = 0
    Const FLDID_TERMINALINSTRUCTION_DETAILS As Short = 1

#End Region


#Region " Trans Mode Field Defines"
    ''' <summary>
    ''' The letters P, C and E reappear among the force-online codes with other meanings. A
    ''' letter only has meaning together with the field it came from.
    ''' </summary>
    Private Const TM_MAILORDER As String = "M"
    Private Const TM_CUSTPRESENT As String = "P"
    Private Const TM_ELECTRONIC As String = "E"
    Private Const TM_CAUTHORITY As String = "C"

#End Region

#Region "Force Online Defines"
    ''' <summary>
    ''' The codes in this group are all distinct, so a lookup on the value cannot match two of
    ''' them.
    ''' </summary>
    Private Const FO_FORCEONLINE As String = "F"
    ' ""
    Private Const FO_PAYROUTERDECIDES As String = ""
    Private Const FO_FORCEOFFLINE As String = "N"
    Private Const FO_FORCEREFERRAL As String = "L"
    Private Const FO_FORCEDECLINE As String = "G"
    Private Const FO_FORCEAUTHORISE As String = "X"
    'Bin Based routing forced by PayRouter (C, I, E, B, P, O, T)
    ''    ' PAYACI ENUM Name="ENUM_OPTAGY" TYPE="CHAR"
    Private Const FO_FALLBACKTOMAGSTRIPE As String = "U"
    Private Const FO_ICC As String = "I"
    Private Const FO_CAD As String = "C"
    Private Const FO_CARDEXPIRED As String = "E"
    Private Const FO_PREVALIDCARD As String = "P"
    Private Const FO_NEWCARD As String = "B"
    Private Const FO_OVERFLOORLIMIT As String = "O"
    Private Const FO_CARDRANDOM As String = "T"
    Private Const FO_CONFIRMTRANSACTION As String = "3"

#End Region

#Region " CV2 STATUS Codes"
    ''' <summary>
    ''' Digits are sent as characters. Compare against these strings rather than parsing them to
    ''' a number.
    ''' </summary>
    Private Const CS_NOTREQUIRED As String = "0"
    Private Const CS_VALUEPROVIDED As String = "1"
    Private Const CS_ILLEGIBLECV2 As String = "2"
    Private Const CS_NOCV2IMPRINT As String = "3"
    Private Const CS_BYPASSCV2CHECK As String = "4"

#End Region

#Region " Response Code Definitions"
    ''' <summary>
    ''' "A" and "D" also appear in the recurring payment and cardholder verification groups.
    ''' These meanings hold only for the response code field.
    ''' </summary>
    Private Const RC_AUTHORISED As String = "A"
    Private Const RC_REFERRAL As String = "R"
    Private Const RC_DECLINED As String = "D"
    Private Const RC_RECEIPTINFOERROR As String = "E"
    Private Const RC_UNCONFIRMED As String = "U"
    Private Const RC_FALLFORWARD As String = "W"
#End Region

#Region " Authourisation Source Definitions"
    ''' <summary>
    ''' Sources are the digits 0 to 7 with no gaps. A new source needs a digit not already
    ''' listed here.
    ''' </summary>
    Private Const AS_PAYROUTERGENERATED As String = "0"
    Private Const AS_ONLINE As String = "1"
    Private Const AS_VOICE As String = "2"
    Private Const AS_STANDIN As String = "3"
    Private Const AS_USEDPREAUTH As String = "4"
    Private Const AS_UNKNOWN As String = "5"
    Private Const AS_OFFLINEDEVGEN As String = "6"
    Private Const AS_OFFLINEVOICE As String = "7"
#End Region

#Region " ReceiptMsg  responses"
    ''' <summary>
    ''' The field holds one letter, so both copies has its own code "B" rather than a
    ''' combination of "C" and "M".
    ''' </summary>
    Private Const RM_NORECEIPT As String = "N"
    Private Const RM_CUSTOMERONLY As String = "C"
    Private Const RM_MERCHANTONLY As String = "M"
    Private Const RM_MERCHCUST As String = "B"
    Private Const RM_GRATUITY As String = "G"
#End Region

#Region " Card Verification Results as obtained through CV2AVS  resp"
    Private Const CV2AVSRESP_MATCHED As String = "M"
    Private Const CV2AVSRESP_NOTMATCHED As String = "N"
    Private Const CV2AVSRESP_NOTCHECKED As String = "C"
    Private Const CV2AVSRESP_PARTIALMATCH As String = "P"
    Private Const CV2AVSRESP_NORESULT As String = ""
#End Region

#Region " Petrol Specific definitions "
    Private Const DEV_UNATTENDED As String = "U"

    'PAYACI ENUM Name="ENUM_OPTINTY" TYPE="CHAR"
    '		   VALUE name="BLANK" value=" " NAME_STRING="OPT_BLANK" DESCRIPTION="Blank character"
    '      '      VALUE name="NATIONAL" value="N" NAME_STRING="OPT_I" DESCRIPTION="National card"
    '		   VALUE name="INTERNATIONAL" value="I" NAME_STRING="OPT_N" DESCRIPTION="International card"
    '      '   END IF
    Private Const INTCARD_NATIONAL As String = "N"
    Private Const INTCARD_INTERNATIONAL As String = "I"

    'PAYACI ENUM Name="ENUM_OPT_PINVALID" TYPE="CHAR"
    '		  '  VALUE name="BLANK" value=" " NAME_STRING="OPT_BLANK" DESCRIPTION="Blank character"
    '		   VALUE name="BYTILL" value="T" NAME_STRING="OPT_T" DESCRIPTION="PIN by Till"
    '		   VALUE name="BYPASS" value="B" NAME_STRING="OPT_P"  DESCRIPTION="PIN Bypass"
    '      ' END IF
    Private Const PINVALID_BYTILL As String = "T"
    Private Const PINVALID_BYPASS As String = "B"
#End Region

#Region "Mercury Field Defines"

    'DEFINE printing modifiers
    Private Const PRINTSEP As String = "="
    Private Const PRINTPAN As String = "P"
    Private Const PRINTEXPDATE As String = "E"
    Private Const PRINTSTARTDATE As String = "S"
    Private Const PRINTISSUENO As String = "I"
    Private Const PRINTPANRJUSTIFY As String = "R"
    Private Const PRINTPANLJUSTIFY As String = "L"
    Private Const PRINTFLDSEP As String = ":"

    ' define printing requirements
    Private Const MAX_PANLENGTH As Short = 23

    ''' <summary>
    ''' These share "O" and "N" with the force-online codes for over floor limit and force
    ''' offline. Read them only from the field they belong to.
    ''' </summary>
    Private Const FO_CANCEL_YES As String = "O"
    Private Const FO_CANCEL_NO As String = "N"

    'Cardholder Verification values
    Private Const CV_NONE As String = ""
    ''' <summary>
    ''' Signature plus PIN is the single letter "B", not a pairing of "S" with "N" or "F".
    ''' </summary>
    Private Const CV_ONLINEPIN As String = "N"
    Private Const CV_OFFLINEPIN As String = "F"
    Private Const CV_SIGNATURE As String = "S"
    Private Const CV_SIGANDPIN As String = "B"
    Private Const CV_CARDHOLDERDEVICE As String = "D"
    Private Const CV_FUELPINBYPASS As String = "P"
    Private Const CV_NOVERIFICATION As String = "X"

    'DCCSTATUS
    Private Const DCCSTATUS_LOCALCARD As String = "0"
    Private Const DCCSTATUS_NODCCAVAILABLE As String = "1"
    Private Const DCCSTATUS_DCCREJECTED As String = "2"
    Private Const DCCSTATUS_DCCACCEPTED As String = "3"

    'Security Attempt
    Private Const SEC_NOSECURITY As String = ""
    ''' <summary>
    ''' Combined attempts join the SSL letter with the scheme letter: "S" &amp; "V" gives "SV"
    ''' and "S" &amp; "M" gives "SM". The field therefore needs room for two characters.
    ''' </summary>
    Private Const SEC_SSL As String = "S"
    Private Const SEC_VBV As String = "V"
    Private Const SEC_MCSECURECODE As String = "M"
    Private Const SEC_SSLVBV As String = "SV"
    Private Const SEC_SSLMCSECURECODE As String = "SM"
    Private Const SEC_SECURITYEXEMPTED As String = "E"

    'security results
    Private Const SECRES_NORESULT As String = ""
    ''' <summary>
    ''' "S" means successful here but SSL among the attempt codes, so read it by field.
    ''' </summary>
    Private Const SECRES_AUTHSUCCESSFUL As String = "S"
    Private Const SECRES_AUTHATTEMPTED As String = "A"
    Private Const SECRES_UNABLETOVERIFY As String = "U"

    'TFS Status
    Private Const TFS_NOTSUPPORTED As String = "0"
    ''' <summary>
    ''' "5" is the only accepted outcome. 1 to 4 are reasons it was not applied, and 0 means not
    ''' supported.
    ''' </summary>
    Private Const TFS_INELIGABLEAMOUNT As String = "1"
    Private Const TFS_INELIGABLECOUNTRY As String = "2"
    Private Const TFS_INELIGABLEBIN As String = "3"
    Private Const TFS_REJECTEDBYOPERATOR As String = "4"
    Private Const TFS_ACCEPTEDBYOPERATOR As String = "5"

    'RECURRING Payment Status
    ' RECURRING_FIRSTTIME_FUTURE_RECURRING,
    ' RECURRING_FIRSTTIME_FUTURE_ADHOC,
    ' RECURRING_RECURRINGPAYMENT,
    ' RECURRING_ADHOCPAYMENT,

    Private Const RECURRING_FIRSTTIME_FUTURE_RECURRING As String = "I"
    Private Const RECURRING_FIRSTTIME_FUTURE_ADHOC As String = "H"
    ''' <summary>
    ''' "I" and "H" mark a first payment, with later ones recurring or ad hoc. "R" and "A" mark
    ''' the later ones. "A" here is not the authorised response code.
    ''' </summary>
    Private Const RECURRING_RECURRINGPAYMENT As String = "R"
    Private Const RECURRING_ADHOCPAYMENT As String = "A"

    ''' <summary>
    ''' Not specified has its own letter "X" rather than being left empty.
    ''' </summary>
    Private Const CARD_ON_FILE_TRANS_INITIATED_BY_NOT_SPECIFIED As String = "X"
    Private Const CARD_ON_FILE_TRANS_INITIATED_BY_MERCHANT_INITIATED As String = "M"
    Private Const CARD_ON_FILE_TRANS_INITIATED_BY_CUSTOMER_INITIATED As String = "C"

#End Region


End Class
