' Requests reports from PayRouter over a PRClientSession and retrieves them one record at a time.
' GenerateReport checks the session and has BuildReportPayload turn the filter properties and
' field bitmaps into a CSV payload sized by protocol version. It sends the payload and keeps the
' returned report ID, line count and expiry. GetReportRecord then fetches a line by report ID and
' number, strips surrounding quotes and, if session parameters ask, rewrites dates and coded
' fields in readable form; WriteReportToFile repeats it to build a file. Session must be set
' first, and methods return 0 on success or 1 with strErrorMessage and lErrorCode set.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' One instance carries a report's settings from GenerateReport through the GetReportRecord calls
''' that follow. lReportType and the field bitmaps are read again when each record is converted, so
''' changing them between those calls changes how later records are rewritten.
''' </summary>
Public Class PRClientReport

#Region "Enums"
    ' ReportRequestFieldCount: Number of fields in a report request packet
    ' for each PayRouter protocol version
    '
    Private Enum ReportRequestFieldCount
        ''' <summary>
        ''' Each count is the length of the CSV field array BuildReportPayload sends at that
        ''' protocol level; for example FieldCount_v70 = 30 gives slots 0 to 29, the last being the
        ''' additional-constraints slot. Raising a count without a matching assignment leaves the
        ''' new slot unassigned by this class.
        ''' </summary>
        FieldCount_v36 = 26
        FieldCount_v55 = 29
        FieldCount_v70 = 30
        FieldCount_v86 = 31
        FieldCount_v91 = 32
    End Enum

    ' PRREPORT_REPORTTYPE:  Generating summary or detail report
    '
    Public Enum PRREPORT_REPORTTYPE
        PRREPORT_RPT_SUMMARY = 0
        PRREPORT_RPT_DETAIL = 1
        PRREPORT_RPT_FASTSUMMARY = 2
        ' Aliases of 028
        PRREPORTTYPE_FMTDETAIL = PRREPORT_RPT_DETAIL
        ''' <summary>
        ''' Each alias holds the number of the member it names, so Select Case and comparisons in
        ''' this class treat it exactly as that member; HISTORY and PRREPORT_REPORTTYPE_TRANSACTION
        ''' both send the detail letter and get the detail header.
        ''' </summary>
        HISTORY = PRREPORT_RPT_DETAIL
        PRREPORT_REPORTTYPE_TRANSACTION = PRREPORT_RPT_DETAIL
    End Enum

    ' PRREPORT_SETTLEDTYPE:  Selecting all, only settled or only non-settled txns
    '
    Public Enum PRREPORT_SETTLEDTYPE
        ''' <summary>
        ''' BuildReportPayload turns this into slot 5: settled sends ST_SETTLED, not-settled sends
        ''' ST_NOTSETTLED, and every other value, the default 0 included, sends ST_ALLTYPES.
        ''' </summary>
        PRREPORT_ST_ALLTYPES = 0
        PRREPORT_ST_SETTLED = 1
        PRREPORT_ST_NOTSETTLED = 2
        ' Aliases of 028
        PRSETTLEDTYPE_SETTLED = PRREPORT_ST_SETTLED
        PRSETTLEDTYPE_UNSETTLED = PRREPORT_ST_NOTSETTLED
        PRSETTLEDTYPE_BOTH = PRREPORT_ST_ALLTYPES
        ''' <summary>
        ''' These aliases all equal PRREPORT_ST_ALLTYPES, so they ask for no settlement filter, the
        ''' same as leaving lSettledType at its default.
        ''' </summary>
        BOTH_SETTLED_AND_NON_SETTLED = PRREPORT_ST_ALLTYPES
        PRREPORT_SETTLEDTYPE_TOTALS = PRREPORT_ST_ALLTYPES
    End Enum

    ' PRREPORT_DATAENTRYTYPE:  Selecting all, or only given data entry type
    '
    Public Enum PRREPORT_DATAENTRYTYPE
        ''' <summary>
        ''' Mapped to one code in slot 13 (DE_KEYED, DE_SWIPED or DE_DIPPED); any value outside 1 to
        ''' 3 sends DE_ALLTYPES. This is a single choice, not a bitmap, so only one entry type can
        ''' be filtered per request.
        ''' </summary>
        PRREPORT_DE_ALLTYPES = 0
        PRREPORT_DE_KEYED = 1
        PRREPORT_DE_SWIPED = 2
        PRREPORT_DE_DIPPED = 3
    End Enum

    ' PRREPORT_RESPONSETYPE:  Selecting all, or only given response type
    '
    Public Enum PRREPORT_RESPONSETYPE
        ''' <summary>
        ''' Mapped to one code in slot 14: 1 to 5 pick RT_AUTHORISED through RT_UNCONFIRMED in that
        ''' order, and any other value sends RT_ALLTYPES.
        ''' </summary>
        PRREPORT_RT_ALLTYPES = 0
        PRREPORT_RT_AUTHORISED = 1
        PRREPORT_RT_REFERRED = 2
        PRREPORT_RT_DECLINED = 3
        PRREPORT_RT_ERROR = 4
        PRREPORT_RT_UNCONFIRMED = 5
        ' Aliases of 028
        ' the reports that name an output form select every response type
        PRRESPONSETYPE_FILE = PRREPORT_RT_ALLTYPES
        BINARYREPORT = PRREPORT_RT_ALLTYPES
        TVSUMMARY_ONLY = PRREPORT_RT_ALLTYPES
        PRREPORT_RESPONSETYPE_CONCISE = PRREPORT_RT_ALLTYPES
    End Enum

    ' PRREPORT_TRANSACTIONTYPES:  Selecting all, or only given transaction type
    '
    Public Enum PRREPORT_TRANSACTIONTYPES
        ''' <summary>
        ''' These numbers only select a case in AddTransactionType2Bitmap; it is the OR of the
        ''' matching CA_ bits, held in m_lTransactionType, that is sent in slot 12, so
        ''' PRREPORT_TT_CANCELLEDSALE (10) contributes 512, not 10.
        ''' </summary>
        PRREPORT_TT_NONE = 0
        PRREPORT_TT_SALE = 1
        PRREPORT_TT_SWC = 2
        PRREPORT_TT_CASHADV = 3
        PRREPORT_TT_PREAUTHSALE = 4
        PRREPORT_TT_FINALSALE = 5
        PRREPORT_TT_REFUND = 6
        PRREPORT_TT_PREAUTHREFUND = 7
        PRREPORT_TT_FINALREFUND = 8
        PRREPORT_TT_CHEQUEAUTH = 9
        PRREPORT_TT_CANCELLEDSALE = 10
        PRREPORT_TT_CANCELLEDSWC = 11
        PRREPORT_TT_CANCELLEDCASHADV = 12
        PRREPORT_TT_CANCELLEDPREAUTHSALE = 13
        PRREPORT_TT_CANCELLEDREFUND = 14
        PRREPORT_TT_CANCELLEDPREAUTHREFUND = 15
        PRREPORT_TT_CANCELLEDCHEQUEAUTH = 16
        ' Aliases of 028
        PRTRANSTYPE_DEBIT = PRREPORT_TT_SALE
        PRREPORT_TRANSACTIONTYPE_SALE = PRREPORT_TT_SALE
        PRTRANSTYPE_CREDIT = PRREPORT_TT_REFUND
        TRADERREFUND = PRREPORT_TT_REFUND
        PRREPORT_TRANSACTIONTYPE_REFUND = PRREPORT_TT_REFUND
        PRTRANSTYPE_FULLREVERSAL = PRREPORT_TT_CANCELLEDSALE
        ''' <summary>
        ''' VOID and CANCEL resolve to the cancelled-sale selector and so set CA_CANCELLEDSALE,
        ''' while TRADERREFUND and PRTRANSTYPE_CREDIT both set CA_REFUND.
        ''' </summary>
        VOID = PRREPORT_TT_CANCELLEDSALE
        CANCEL = PRREPORT_TT_CANCELLEDSALE
        PREAUTHORISATION = PRREPORT_TT_PREAUTHSALE
        PRREPORT_TRANSACTIONTYPE_PRECHECK = PRREPORT_TT_PREAUTHSALE
        PREAUTH_REVERSAL = PRREPORT_TT_CANCELLEDPREAUTHSALE
        PREAUTHCOMPLETION = PRREPORT_TT_FINALSALE
        SALEWITHCASHBACK = PRREPORT_TT_SWC
        PRREPORT_TRANSACTIONTYPE_CASH_OUT = PRREPORT_TT_CASHADV
        ' types this report has no code for: AddTransactionType2Bitmap leaves the bitmap as it is
        PRTRANSTYPE_CREDITVOUCHER = PRREPORT_TT_NONE
        PRTRANSTYPE_OCTDEBIT = PRREPORT_TT_NONE
        PRTRANSTYPE_ORIGCREDIT = PRREPORT_TT_NONE
        PRTRANSTYPE_ORIGDEBIT = PRREPORT_TT_NONE
        TORNADO = PRREPORT_TT_NONE
        PRREPORT_TRANSACTIONTYPE_E_TOPUP = PRREPORT_TT_NONE
        PRREPORT_TRANSACTIONTYPE_NO_DATA_ENTRY = PRREPORT_TT_NONE
    End Enum

    ' PRREPORT_REPORTFIELDS:  Fields that can be present in a
    '							detail report (see ReportRequest)
    '
    Public Enum PRREPORT_REPORTFIELDS
        ''' <summary>
        ''' Each member selects a case in AddReportFieldToBitmap: 0 to 31, except TRANSNAME, set a
        ''' bit in m_lReportFields, while TRANSNAME and 32 to 37 set a bit in m_lReportFields2. The
        ''' numbers here are not the bit values; the RPTFLD_ constants are.
        ''' </summary>
        PRREPORT_RF_TRANSDATETIME = 0
        PRREPORT_RF_SETTLEDATETIME = 1
        PRREPORT_RF_TRANSSETTLED = 2
        PRREPORT_RF_BATCHNO = 3
        PRREPORT_RF_TRANSTYPE = 4
        PRREPORT_RF_TRANSNAME = 5
        PRREPORT_RF_DATAENTRYTYPE = 6
        PRREPORT_RF_TRANSMODETYPE = 7
        PRREPORT_RF_CURRCODE = 8
        PRREPORT_RF_DCCCURRCODE = 9
        PRREPORT_RF_EXCHANGERATE = 10
        PRREPORT_RF_SALEAMOUNT = 11
        PRREPORT_RF_CASHAMOUNT = 12
        PRREPORT_RF_GRATUITYAMOUNT = 13
        PRREPORT_RF_DCCAMOUNT = 14
        PRREPORT_RF_CARDNUMBER = 15
        PRREPORT_RF_STARTDATE = 16
        PRREPORT_RF_EXPIRYDATE = 17
        PRREPORT_RF_ISSUENO = 18
        PRREPORT_RF_POSCODE = 19
        PRREPORT_RF_REFTEXT1 = 20
        PRREPORT_RF_REFTEXT2 = 21
        PRREPORT_RF_REFTEXT3 = 22
        PRREPORT_RF_REFTEXT4 = 23
        PRREPORT_RF_AUTHCODE = 24
        PRREPORT_RF_AUTHMESSAGE = 25
        PRREPORT_RF_AUTHSOURCETYPE = 26
        PRREPORT_RF_RESPONSETYPE = 27
        PRREPORT_RF_TRANSREFNUMBER = 28
        PRREPORT_RF_MERCHANTID = 29
        PRREPORT_RF_TERMINALID = 30
        PRREPORT_RF_CARDSCHEME = 31
        PRREPORT_RF_SHIFTNO = 32
        PRREPORT_RF_RRN = 33
        PRREPORT_RF_DCC_STATUS = 34
        PRREPORT_RF_PRN = 35
        PRREPORT_RF_TRANSUNIQUEID = 36
        PRREPORT_RF_DONATIONAMOUNT = 37
        ' Aliases of 028
        PRREPORTFIELD_CARDEXPIRYDATE = PRREPORT_RF_EXPIRYDATE
        PRREPORT_REPORTFIELD_CARDEXPIRY = PRREPORT_RF_EXPIRYDATE
        ''' <summary>
        ''' Aliases naming the same member set the same bit: PRREPORTFIELD_CARDTYPE, CARD_LABEL and
        ''' PRREPORT_REPORTFIELD_CARDNAME all add RPTFLD_SCHEME (268435456) to m_lReportFields, and
        ''' PRREPORT_REPORTFIELD_MERCHREF adds the RRN bit (16) to m_lReportFields2.
        ''' </summary>
        PRREPORTFIELD_CARDTYPE = PRREPORT_RF_CARDSCHEME
        CARD_LABEL = PRREPORT_RF_CARDSCHEME
        PRREPORT_REPORTFIELD_CARDNAME = PRREPORT_RF_CARDSCHEME
        PRREPORTFIELD_CASHBACKAMOUNT = PRREPORT_RF_CASHAMOUNT
        CASH_BACK_AMOUNT = PRREPORT_RF_CASHAMOUNT
        PRREPORT_REPORTFIELD_CASHBACK = PRREPORT_RF_CASHAMOUNT
        PRREPORTFIELD_ECOMODE = PRREPORT_RF_TRANSMODETYPE
        PRREPORTFIELD_ENTRYMODE = PRREPORT_RF_DATAENTRYTYPE
        PRREPORTFIELD_RESULTCODE = PRREPORT_RF_RESPONSETYPE
        TRANSACTION_STATUS = PRREPORT_RF_RESPONSETYPE
        PRREPORT_REPORTFIELD_TRANSACTIONSTATUS = PRREPORT_RF_RESPONSETYPE
        PRREPORTFIELD_RETRIEVALREF = PRREPORT_RF_RRN
        PRREPORT_REPORTFIELD_RRN = PRREPORT_RF_RRN
        PRREPORT_REPORTFIELD_MERCHREF = PRREPORT_RF_RRN
        MERCHANT_ID = PRREPORT_RF_MERCHANTID
        TRANSACTION_DATETIME_LOCAL = PRREPORT_RF_TRANSDATETIME
        DATE_TIME_ENTERED = PRREPORT_RF_TRANSDATETIME
        PRREPORT_REPORTFIELD_TXNDATETIME = PRREPORT_RF_TRANSDATETIME
        SETTLEMENT_DATE = PRREPORT_RF_SETTLEDATETIME
        DATE_TIME_SUBMITTED = PRREPORT_RF_SETTLEDATETIME
        AUTHORISATION_CODE = PRREPORT_RF_AUTHCODE
        PRREPORT_REPORTFIELD_AUTHNUMBER = PRREPORT_RF_AUTHCODE
        PREPAY_TRANSACTION_AMOUNT = PRREPORT_RF_SALEAMOUNT
        PRREPORT_REPORTFIELD_TRANSAMOUNT = PRREPORT_RF_SALEAMOUNT
        PRREPORT_REPORTFIELD_CARDNUMBER = PRREPORT_RF_CARDNUMBER
        PRREPORT_REPORTFIELD_CURRENCY = PRREPORT_RF_CURRCODE
        PRREPORT_REPORTFIELD_TXNCODE = PRREPORT_RF_TRANSTYPE
        PRREPORT_REPORTFIELD_TRANSACTIONKEY = PRREPORT_RF_TRANSREFNUMBER
        PRREPORT_REPORTFIELD_TERMINALID = PRREPORT_RF_TERMINALID
        ' fields this report does not carry: AddReportFieldToBitmap leaves the bitmap as it is
        PRREPORTFIELD_CARDREFERENCE = 38
        PRREPORTFIELD_CLIENTHOST = 38
        PRREPORTFIELD_CVCFLAG = 38
        PRREPORTFIELD_EMV = 38
        PRREPORTFIELD_OCTSENDERACCOUNTNUMBER = 38
        PRREPORTFIELD_ORIGCREDITPRESENTED = 38
        PRREPORTFIELD_PRODUCTCODE = 38
        PRREPORTFIELD_SCHEDULEDATE = 38
        ACQUIRER_RESPONSE_CODE = 38
        CV2_RESPONSE = 38
        AVS_RESPONSE = 38
        CLIENT_ID = 38
        HOLDER_NAME = 38
        TOKEN_RESPONSE_CODE = 38
        CARD_APPLICATION_TYPE = 38
        APPLICATION_NAME = 38
        HOST_RESPONSE_CODE = 38
        PRREPORT_REPORTFIELD_ACCOUNTTYPE = 38
        PRREPORT_REPORTFIELD_ACQUIRERID = 38
        PRREPORT_REPORTFIELD_CUSTOMERNAME = 38
        PRREPORT_REPORTFIELD_OPERATORID = 38
        PRREPORT_REPORTFIELD_PARENTKEY = 38
        PRREPORT_REPORTFIELD_CHIPTXN = 38
        PRREPORT_REPORTFIELD_STAN = 38
    End Enum

    ' PRREPORT_TRANSACTIONSOURCE:  Reporting on live, archived
    ' or both transaction types
    '
    Public Enum PRREPORT_TRANSACTIONSOURCE
        ''' <summary>
        ''' BuildReportPayload sends slot 24 as FLD_DB_LIVE for live and FLD_DB_ARCHIVE for archive;
        ''' both, and any other value, send FLD_DB_BOTH. The default of 0 asks for the live database
        ''' only.
        ''' </summary>
        PRREPORT_TS_LIVEDATABASE = 0
        PRREPORT_TS_ARCHIVEDATABASE = 1
        PRREPORT_TS_BOTH = 2
        ' Aliases of 028
        PRREPORT_TRANSACTIONSOURCE_BOTH = PRREPORT_TS_BOTH
    End Enum

    '''''  v70 MENU (REQUEST PACKET ONLY) REPORTING ENUMS
    ' 1.24 F178 27/03/03
    Public Enum PRREPORT_CARDCLASS
        ''' <summary>
        ''' Only PRREPORT_CC_FUELTRANSACTIONS changes the request, by putting FLD_CARDCLASS_PETROL
        ''' in slot 25; the default 0 leaves that slot unassigned.
        ''' </summary>
        PRREPORT_CC_CREDITDEBIT = 0
        PRREPORT_CC_FUELTRANSACTIONS = 1
    End Enum

#End Region

#Region "Constants"
    ' <1.25 25/02/03>

    '	CA_* == Constant Authorised
    '
    Private Const CA_SALE As Short = 1
    ''' <summary>
    ''' One bit per transaction type, CA_SALE being 1; AddTransactionType2Bitmap ORs them into
    ''' m_lTransactionType, so selecting sale and refund gives 1 Or 32 = 33, sent in slot 12 as the
    ''' text 33.
    ''' </summary>
    Private Const CA_SALEWCASH As Short = 2
    Private Const CA_CASHADV As Short = 4
    Private Const CA_PREAUTHSALE As Short = 8
    Private Const CA_FINALSALE As Short = 16
    Private Const CA_REFUND As Short = 32
    Private Const CA_PREAUTHREFUND As Short = 64
    Private Const CA_FINALREFUND As Short = 128

    '' 1.344 22/03/04 - added Cheque Auth
    Private Const CA_CHEQUEAUTH As Short = 256

    ' <1.25 25/02/03>
    '	CA_* == Constant Cancelled
    '
    Private Const CA_CANCELLEDSALE As Short = 512
    ''' <summary>
    ''' The cancelled types carry on the same doubling sequence from 512, so any mix of authorised
    ''' and cancelled selections gives a distinct sum; the last, cancelled cheque auth at 32768,
    ''' needs an Integer because a Short stops at 32767.
    ''' </summary>
    Private Const CA_CANCELLEDSALEWCASH As Short = 1024
    Private Const CA_CANCELLEDCASHADV As Short = 2048
    Private Const CA_CANCELLEDPREAUTHSALE As Short = 4096
    Private Const CA_CANCELLEDREFUND As Short = 8192
    Private Const CA_CANCELLEDPREAUTHREFUND As Short = 16384

    '' 1.344 22/03/04 - added Cheque Auth
    Private Const CA_CANCELLEDCHEQUEAUTH As Integer = 32768
    ' </1.25 25/02/03>


    Private Const RPTFLD_TRANSTIME As Short = 1
    ''' <summary>
    ''' These bits make up m_lReportFields (slot 22), starting with RPTFLD_TRANSTIME at 1; no
    ''' constant in this group uses 8. BuildReportHeader and FindConvertableFieldsInReportBitmap
    ''' test them in the same order, which is the column order both assume for a record, so a change
    ''' to one order must be made in the other.
    ''' </summary>
    Private Const RPTFLD_SETTLETIME As Short = 2
    Private Const RPTFLD_SETTLED As Short = 4
    Private Const RPTFLD_TRANSTYPE As Short = 16
    Private Const RPTFLD_DATAENTRY As Short = 32
    Private Const RPTFLD_TRANSMODE As Short = 64
    Private Const RPTFLD_CURRCODE As Short = 128
    Private Const RPTFLD_DCCCURR As Short = 256
    Private Const RPTFLD_RATE As Short = 512
    Private Const RPTFLD_SALEAMT As Short = 1024
    Private Const RPTFLD_CASHAMT As Short = 2048
    Private Const RPTFLD_GRATAMT As Short = 4096
    Private Const RPTFLD_DCCAMT As Short = 8192
    Private Const RPTFLD_PAN As Short = 16384
    ''' <summary>
    ''' From 32768 upward the values exceed the Short range, which is why the type changes to
    ''' Integer here.
    ''' </summary>
    Private Const RPTFLD_STARTDATE As Integer = 32768
    Private Const RPTFLD_EXPDATE As Integer = 65536
    Private Const RPTFLD_ISSUENO As Integer = 131072
    Private Const RPTFLD_POSTCODE As Integer = 262144
    Private Const RPTFLD_REFTEXT1 As Integer = 524288
    Private Const RPTFLD_REFTEXT2 As Integer = 1048576
    Private Const RPTFLD_AUTHCODE As Integer = 2097152
    Private Const RPTFLD_AUTHMSG As Integer = 4194304
    Private Const RPTFLD_AUTHSRC As Integer = 8388608
    Private Const RPTFLD_RESPCODE As Integer = 16777216
    Private Const RPTFLD_TRANSREF As Integer = 33554432
    Private Const RPTFLD_MERCHNO As Integer = 67108864
    Private Const RPTFLD_TID As Integer = 134217728
    Private Const RPTFLD_SCHEME As Integer = 268435456
    Private Const RPTFLD_BATCHNO As Integer = 536870912
    Private Const RPTFLD_REFTEXT3 As Integer = 1073741824
    ''' <summary>
    ''' The hex literal &amp;H80000000 is an Integer with only the sign bit set, so selecting
    ''' Reference Text 4 makes m_lReportFields negative and its slot-22 text starts with a minus
    ''' sign; the &lt;&gt; 0 bit tests still work.
    ''' </summary>
    Private Const RPTFLD_REFTEXT4 As Integer = &H80000000

    ''' <summary>
    ''' Bits for the second bitmap, m_lReportFields2, sent in slot 23. They reuse small values
    ''' (RPTFLD_SHIFTNO and RPTFLD_TRANSTIME are both 1), so they must only be tested against
    ''' m_lReportFields2. No constant here uses 4.
    ''' </summary>
    Private Const RPTFLD_SHIFTNO As Short = 1
    Private Const RPTFLD_TRANSNAME As Short = 2
    Private Const RPTFLD_DCC_Status As Short = 8
    Private Const RPTFLD_RRN As Short = 16
    Private Const RPTFLD_PRN As Short = 32
    Private Const RPTFLD_TRANSACTIONUNIQUEID As Short = 64
    Private Const RPTFLD_DONATIONAMOUNT As Short = 128

    '	Report Field Names
    '
    Private Const RPTFLD_NAME_MERCHANTID As String = "Merchant ID"
    ''' <summary>
    ''' Column titles for a detail header built from the bitmaps; BuildReportHeader always puts
    ''' RPTFLD_NAME_MERCHANTID and this one first, whatever bits are set.
    ''' </summary>
    Private Const RPTFLD_NAME_CLIENTID As String = "Client ID"
    Private Const RPTFLD_NAME_TRANSTIME As String = "Transaction Time"
    Private Const RPTFLD_NAME_SETTLETIME As String = "Settlement Time"
    Private Const RPTFLD_NAME_SETTLED As String = "Settled"
    Private Const RPTFLD_NAME_DELETED As String = "Deleted"
    Private Const RPTFLD_NAME_TRANSTYPE As String = "Transaction Type"
    Private Const RPTFLD_NAME_DATAENTRY As String = "Data Entry"
    Private Const RPTFLD_NAME_TRANSMODE As String = "Transaction Mode"
    Private Const RPTFLD_NAME_CURRCODE As String = "Currency Code"
    Private Const RPTFLD_NAME_DCCCURR As String = "DCC Currency Code"
    Private Const RPTFLD_NAME_RATE As String = "Exchange Rate"
    Private Const RPTFLD_NAME_SALEAMT As String = "Sale Amount"
    Private Const RPTFLD_NAME_CASHAMT As String = "Cash Amount"
    Private Const RPTFLD_NAME_GRATAMT As String = "Gratuity Amount"
    Private Const RPTFLD_NAME_DCCAMT As String = "DCC Amount"
    Private Const RPTFLD_NAME_PAN As String = "Card Number"
    Private Const RPTFLD_NAME_STARTDATE As String = "Start Date"
    Private Const RPTFLD_NAME_EXPDATE As String = "Expiry Date"
    Private Const RPTFLD_NAME_ISSUENO As String = "Issue Number"
    Private Const RPTFLD_NAME_POSTCODE As String = "Post Code"
    Private Const RPTFLD_NAME_REFTEXT1 As String = "Reference Text 1"
    Private Const RPTFLD_NAME_REFTEXT2 As String = "Reference Text 2"
    Private Const RPTFLD_NAME_AUTHCODE As String = "Auth Code"
    Private Const RPTFLD_NAME_AUTHMSG As String = "Auth Message"
    Private Const RPTFLD_NAME_AUTHSRC As String = "Auth Source"
    Private Const RPTFLD_NAME_RESPCODE As String = "Response Code"
    Private Const RPTFLD_NAME_TRANSREF As String = "Reference No"
    Private Const RPTFLD_NAME_MERCHNO As String = "Merchant No"
    Private Const RPTFLD_NAME_TID As String = "Terminal ID"
    Private Const RPTFLD_NAME_SCHEME As String = "Card Scheme"
    Private Const RPTFLD_NAME_BATCHNO As String = "Batch Number"
    Private Const RPTFLD_NAME_REFTEXT3 As String = "Reference Text 3"
    Private Const RPTFLD_NAME_REFTEXT4 As String = "Reference Text 4"

    Private Const RPTFLD_NAME_QUANTITY As String = "Quantity"
    Private Const RPTFLD_NAME_TOTALAMOUNT As String = "Total Amount"

    Private Const RPTFLD_NAME_SHIFTNO As String = "Shift Number"
    Private Const RPTFLD_NAME_DCC_STATUS As String = "DCC Status"
    Private Const RPTFLD_NAME_RRN As String = "RRN"
    Private Const RPTFLD_NAME_TRANSNAME As String = "Transaction Name"
    Private Const RPTFLD_NAME_PRN As String = "PRN"
    Private Const RPTFLD_NAME_TRANSUNIQUEID As String = "Transaction Unique Id"
    Private Const RPTFLD_NAME_DONATIONAMOUNT As String = "Donation Amount"

    '	Report header fields
    '
    Private Const RPT_SUMM_HEADER As String = "Merchant ID,Client ID,Currency Code,Card Scheme,Data Entry,Transaction Type,Quantity,Total Amount,Cash Amount,Gratuity Amount,DCC Amount"
    ''' <summary>
    ''' Counting from 0 this header puts Transaction Time at 2, Settlement Time 3, Transaction Type
    ''' 5, Data Entry 7, Transaction Mode 8, Auth Source 27 and Response Code 28, the positions
    ''' FindConvertableFieldsInReportBitmap hard-codes when m_lReportFields is 0. The summary header
    ''' above serves both summary and fast-summary reports.
    ''' </summary>
    Private Const RPT_DETAIL_HEADER As String = "Merchant ID,Client ID,Transaction Time,Settlement Time,Settled,Transaction Type,Transaction Name,Data Entry,Transaction Mode,Currency Code,DCC Currency Code,Exchange Rate,Sale Amount,Cash Amount,Gratuity Amount,DCC Amount,Card Number,Start Date,Expiry Date,Issue Number,Post Code,Reference Text 1,Reference Text 2,Reference Text 3,Reference Text 4,Auth Code,Auth Message,Auth Source,Response Code,Reference No,Merchant No,Terminal ID,Card Scheme,Batch Number,Shift Number"

    '	Packet field counts
    '
    Private Const REQPKT_RPT_FLDCNT As Short = 25
    Private Const RSPPKT_RPT_FLDCNT As Short = 3
    Private Const REQPKT_INFO_FLDCNT As Short = 2
    Private Const RSPPKT_INFO_FLDCNT As Short = 1

    '	Report request packet field ids
    '
    Private Const FLDID_REQRPT_REPORTTYPE As Short = 0
    ''' <summary>
    ''' Slot ids for the report request; BuildReportPayload writes its array with literal indices
    ''' equal to these values, so changing an id here does not move a field.
    ''' </summary>
    Private Const FLDID_REQRPT_TRANSSTARTDATE As Short = 1
    Private Const FLDID_REQRPT_TRANSENDDATE As Short = 2
    Private Const FLDID_REQRPT_SETTLESTARTDATE As Short = 3
    Private Const FLDID_REQRPT_SETTLEDENDDATE As Short = 4
    Private Const FLDID_REQRPT_SETTLED As Short = 5
    Private Const FLDID_REQRPT_BATCHNO As Short = 6
    Private Const FLDID_REQRPT_LOWERAMOUNT As Short = 7
    Private Const FLDID_REQRPT_UPPERAMOUNT As Short = 8
    Private Const FLDID_REQRPT_CLIENTID As Short = 9
    Private Const FLDID_REQRPT_CARDSCHEME As Short = 10
    Private Const FLDID_REQRPT_CURRENCYCODE As Short = 11
    Private Const FLDID_REQRPT_TRANSTYPE As Short = 12
    Private Const FLDID_REQRPT_DATAENTRY As Short = 13
    Private Const FLDID_REQRPT_RESPONSETYPE As Short = 14
    Private Const FLDID_REQRPT_CARDNUMBER As Short = 15
    Private Const FLDID_REQRPT_USERREFTXT1 As Short = 16
    Private Const FLDID_REQRPT_USERREFTXT2 As Short = 17
    Private Const FLDID_REQPKT_USERREFTXT3 As Short = 18
    Private Const FLDID_REQPKT_USERREFTXT4 As Short = 19
    Private Const FLDID_REQPKT_SHIFTNO As Short = 20
    Private Const FLDID_REQPKT_TRANSREFNO As Short = 21
    Private Const FLDID_REQRPT_REPORTFIELDS As Short = 22
    Private Const FLDID_REQPKT_REPORTFIELDS2 As Short = 23
    Private Const FLDID_REQPKT_TRANSSOURCE As Short = 24
    Private Const FLDID_REQPKT_CARDCLASS As Short = 25
    Private Const FLDID_REQPKT_CARDHOLDERTLVDATA As Short = 26
    Private Const FLDID_REQPKT_SERIALNUMBER As Short = 27
    Private Const FLDID_REQPKT_PTID As Short = 28
    Private Const FLDID_REQPKT_ADDITIONALCONSTRAINTS As Short = 29
    Private Const FLDID_REQPKT_TRANSACTIONIDENTIFIER As Short = 30

    '	Report response packet field ids
    '
    Private Const FLDID_RSPRPT_REPORTID As Short = 0
    ''' <summary>
    ''' BreakOutReportPayload reads the report ID, line count and expiry from these positions and
    ''' fails if fewer than RSPPKT_RPT_FLDCNT (3) fields arrive; any extra fields are ignored.
    ''' </summary>
    Private Const FLDID_RSPRPT_NORPTLINES As Short = 1
    Private Const FLDID_RSPRPT_RPTEXPIRYDATE As Short = 2

    '	Report information packet field ids
    '
    Private Const FLDID_REQINFO_REPORTID As Short = 0
    ''' <summary>
    ''' The record request carries the report ID at 0 and the line number at 1; the reply's first
    ''' field, FLDID_RSPINFO_RPTRECORD, is the record text.
    ''' </summary>
    Private Const FLDID_REQINFO_RPTLINENO As Short = 1
    Private Const FLDID_RSPINFO_RPTRECORD As Short = 0

    ''' <summary>
    ''' Letter sent in slot 0 for summary, detail and fast summary; BuildReportPayload sends
    ''' RPT_FASTSUMMARY for any report type other than the first two.
    ''' </summary>
    Private Const RPT_SUMMARY As String = "S"
    Private Const RPT_DETAIL As String = "F"
    Private Const RPT_FASTSUMMARY As String = "T"

    ''' <summary>
    ''' The ST_, DE_ and RT_ codes fill slots 5, 13 and 14; each ALLTYPES entry is an empty string,
    ''' so choosing all sends an empty field rather than a letter.
    ''' </summary>
    Private Const ST_ALLTYPES As String = ""
    Private Const ST_SETTLED As String = "S"
    Private Const ST_NOTSETTLED As String = "N"

    Private Const DE_ALLTYPES As String = ""
    Private Const DE_KEYED As String = "K"
    Private Const DE_SWIPED As String = "S"
    Private Const DE_DIPPED As String = "D"

    Private Const RT_ALLTYPES As String = ""
    Private Const RT_AUTHORISED As String = "A"
    Private Const RT_REFERRED As String = "R"
    Private Const RT_DECLINED As String = "D"
    Private Const RT_ERROR As String = "E"
    Private Const RT_UNCONFIRMED As String = "U"

    ''' <summary>
    ''' FLD_SUMM_ values are column numbers in a summary record, but FLD_DETAIL_ values are indices
    ''' into m_lConvertFieldPositions, which holds the column number of each convertible detail
    ''' field for the current bitmap.
    ''' </summary>
    Private Const FLD_SUMM_DATAENTRY As Short = 4
    Private Const FLD_SUMM_TRANSTYPE As Short = 5
    Private Const FLD_DETAIL_TRANSDATE As Short = 0
    Private Const FLD_DETAIL_SETTLEDATE As Short = 1
    Private Const FLD_DETAIL_TRANSTYPE As Short = 2
    Private Const FLD_DETAIL_DATAENTRY As Short = 3
    Private Const FLD_DETAIL_TRANSMODE As Short = 4
    Private Const FLD_DETAIL_AUTHSRC As Short = 5
    Private Const FLD_DETAIL_RESPCODE As Short = 6

    '	Transaction source database
    '
    Private Const FLD_DB_LIVE As String = "P"
    ''' <summary>
    ''' Slot-24 codes; BuildReportPayload sends FLD_DB_BOTH for any source value other than live or
    ''' archive.
    ''' </summary>
    Private Const FLD_DB_ARCHIVE As String = "A"
    Private Const FLD_DB_BOTH As String = "B"

    Private Const FLD_CARDCLASS_PETROL As String = "P"

#End Region

#Region "Class Variables"

    ''' <summary>
    ''' Read by BuildReportPayload, by BuildReportHeader through WriteReportToFile, and by
    ''' ConvertReportRecord for every fetched record, each time using its current value.
    ''' </summary>
    Private m_lReportType As PRREPORT_REPORTTYPE
    Private m_strTransactionStartDateTime As String = ""
    Private m_strTransactionEndDateTime As String = ""
    Private m_strSettlementStartDateTime As String = ""
    Private m_strSettlementEndDateTime As String = ""
    Private m_lSettledType As PRREPORT_SETTLEDTYPE
    ''' <summary>
    ''' Sent through CStr in slot 6 on every request, so the default 0 goes out as the text 0 rather
    ''' than an empty field.
    ''' </summary>
    Private m_lBatchNo As Integer
    Private m_strLowerAmount As String = ""
    Private m_strUpperAmount As String = ""
    Private m_strClientID As String = ""
    Private m_strScheme As String = ""
    Private m_strCurrencyCode As String = ""
    ' 1.25 F180 03/03/03
    Private m_lTransactionType As Integer
    Private m_lDataEntryType As PRREPORT_DATAENTRYTYPE
    Private m_lResponseType As PRREPORT_RESPONSETYPE
    Private m_strCardNumber As String = ""
    Private m_strUserRefText1 As String = ""
    Private m_strUserRefText2 As String = ""
    Private m_strUserRefText3 As String = ""
    Private m_strUserRefText4 As String = ""
    ''' <summary>
    ''' m_lShiftNo and m_lTransactionRefNo are sent as text in slots 20 and 21 the same way, 0
    ''' included.
    ''' </summary>
    Private m_lShiftNo As Integer
    Private m_lTransactionRefNo As Integer
    ''' <summary>
    ''' Bitmaps of RPTFLD_ bits for slots 22 and 23. A zero m_lReportFields makes BuildReportHeader
    ''' use the fixed detail header and FindConvertableFieldsInReportBitmap use fixed positions,
    ''' whatever m_lReportFields2 holds.
    ''' </summary>
    Private m_lReportFields As Integer
    Private m_lReportFields2 As Integer
    Private m_lTransactionSource As PRREPORT_TRANSACTIONSOURCE

    ' 1.24 27/02/03 F178
    Private m_lCardClass As PRREPORT_CARDCLASS

    'Report Identifier returned from Rep Req
    '
    Private m_strReportID As String
    Private m_lNoReportLines As Integer
    Private m_strReportExpiryDateTime As String
    ''' <summary>
    ''' Holds the last fetched line after quote stripping and any conversion; WriteReportToFile
    ''' writes it straight to the file.
    ''' </summary>
    Private m_strReportRecord As String
    ''' <summary>
    ''' The last failure; no method clears these on success, so they are meaningful only after a
    ''' call has returned 1.
    ''' </summary>
    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer

    ''' <summary>
    ''' Seven slots, indexed by the FLD_DETAIL_ constants 0 to 6, each holding the column number of
    ''' a field ConvertReportRecord may rewrite. Slots for fields absent from the bitmap keep
    ''' whatever value they had, and ConvertReportRecord does not read them because it checks the
    ''' same bits first.
    ''' </summary>
    Private m_lConvertFieldPositions(6) As Integer			' Array of fields that can be converted to verbose format
    ' from a report bitmap

    ' Add member variables for AdditionalConstraints
    Private _additionalConstraints As String = ""

    ' Add member variables for TransactionIdentifier
    Private _transactionIdentifier As String = ""

    ''' <summary>
    ''' The session supplies connection state, client and merchant IDs, protocol version and the
    ''' conversion flags; it is set through the Session property before any request.
    ''' </summary>
    Private _session As PRClientSession

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Sends one report request and stores the reply's report ID, line count and expiry time
    ''' through BreakOutReportPayload. Returns 0 only when the reply is a report packet that breaks
    ''' out cleanly and, if bWriteReportToFile is set, every line is then fetched and written;
    ''' otherwise it returns 1 with the error fields set. The path and file name are used only when
    ''' writing.
    ''' </summary>
    Public Function GenerateReport(ByVal bWriteReportToFile As Boolean,
       ByVal strReportFilePath As String,
       ByVal strReportFileName As String) As Integer
        ' The first function call to ask PayRouter to generate a particular report.
        ' Generate a Report populates the member variables: m_strReportID,
        ' m_lNoReportLines and m_strReportExpiryDateTime.
        '
        Dim lReturn As Integer = 1
        Dim strPacketHeader As String = ""
        Dim strPacketPayLoad As String = ""
        Dim strReturnPacketHeader As String = ""
        Dim strReturnPacketPayLoad As String = ""
        Dim objHeaderPkt As TPRHeaderPkt

        Try

            objHeaderPkt = New TPRHeaderPkt(_session)

            ' The checks run in a fixed order: missing session, not logged in, dropped connection,
            ' then offline mode; the first that fails sets the error and no packet is sent.
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            Else
                '			   	++++ STOP CONDITION: NOT LOGGED IN ++++
                If Not _session.IsClientLoggedIn() Then
                    m_strErrorMessage = "Client not currently logged into PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN
                    '       	    ++++ STOP CONDITION: DROPPED CONNECTION ++++

                ElseIf (_session.IsConnectionIntact("") <> 0) Then
                    ' IsConnectionIntact signals a problem with a non-zero result; the session's
                    ' own message and code are then copied so the caller sees the cause.
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                    '		    	++++ STOP CONDITION: OFFLINE - NOT SUPPORTED ++++
                    ' rep requests don't support offline mode
                ElseIf _session.InOfflineMode() Then
                    m_strErrorMessage = "Offline mode not supported for this request type"
                    m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED

                Else
                    ' BuildReportPayload sets the error fields itself on failure, so a non-zero
                    ' result simply falls through with lReturn still 1.
                    If BuildReportPayload(strPacketPayLoad) = 0 Then

                        objHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REPORT
                        ' The payload length goes into the header, so the payload must already be
                        ' final when the header is built.
                        objHeaderPkt.lPayLoadLength = Len(strPacketPayLoad)
                        objHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        objHeaderPkt.lAttempt = 1
                        objHeaderPkt.lPktErrorCode = 0
                        objHeaderPkt.strClientId = _session.GetCurrentClientID()
                        objHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                        ' 1.24 28/02/03 F178
                        '
                        If objHeaderPkt.BuildPacket(strPacketHeader, False) <> 0 Then
                            m_strErrorMessage = objHeaderPkt.strErrorMessage
                            m_lErrorCode = objHeaderPkt.lErrorCode
                        Else

                            ' 1.24 01/03/03 F178
                            '
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REPORT,
                                       TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GENERATEREPORT,
                                       strPacketHeader & strPacketPayLoad,
                                       strReturnPacketHeader,
                                       strReturnPacketPayLoad, False, Nothing) <> 0 Then
                                ' A send or receive failure keeps the session's message and code,
                                ' and the reply is not examined.
                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode

                            ElseIf objHeaderPkt.BreakOutPacket(strReturnPacketHeader) <> 0 Then
                                ' The reply header is broken out before the payload is read,
                                ' because its packet type decides which handler gets the payload.
                                m_strErrorMessage = objHeaderPkt.strErrorMessage
                                m_lErrorCode = objHeaderPkt.lErrorCode

                            Else
                                ' Four outcomes: an error packet, a terminate packet, the expected
                                ' report packet, or anything else, which is treated as unexpected.
                                Select Case objHeaderPkt.lPacketType

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        ' For an error packet the message comes from the payload
                                        ' and the code from the reply header's lPktErrorCode; if
                                        ' the payload cannot be read, the session's own message
                                        ' and code are used instead.
                                        If _session.BreakoutErrorMessage(strReturnPacketPayLoad, m_strErrorMessage) <> 0 Then
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            ' Either way the code and message are then handed to
                                            ' FilterPayRouterError as both its source and its
                                            ' target.
                                            m_lErrorCode = objHeaderPkt.lPktErrorCode
                                        End If

                                        ' 1.24 17/06/03 N1403 - filter DB error codes
                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_REPORT
                                        ' This is the only path that sets lReturn to 0. Every
                                        ' other branch of the request leaves it at 1.
                                        lReturn = BreakOutReportPayload(strReturnPacketPayLoad)

                                    Case Else
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT

                                End Select

                            End If 'SendAndReceive

                        End If 'objheaderpkt.BuildPacket

                    End If 'BuildReportPayload

                End If 'IsClientLoggedIn

            End If 'objcomms Is Nothing


            ' The file is written only after a successful request; its result replaces lReturn, so
            ' a write failure makes the whole call return 1 and is logged below.
            If lReturn = 0 And bWriteReportToFile Then
                ' Get and write all the report records, if necessary.
                '
                lReturn = WriteReportToFile(strReportFilePath, strReportFileName)
            End If

            ' Failures inside the Try all reach this log with the stored code and message; an
            ' exception skips it and is reported only through the error fields.
            If (lReturn = 1) Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.GenerateReport() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        GenerateReport = lReturn

    End Function

    ''' <summary>
    ''' Fetches one line of a generated report into m_strReportRecord. WriteReportToFile passes line
    ''' numbers from 0 up to the line count less one. The report ID need not be the one this object
    ''' last generated, though the conversion afterwards always uses this object's own report type
    ''' and field bitmaps.
    ''' </summary>
    Public Function GetReportRecord(ByVal strReportID As String, ByVal lReportLineNumber As Integer) As Integer
        ' The second function call to get each report record.
        ' Get Report Record populates the member variable: m_strReportRecord.
        '
        Dim lReturn As Integer = 1
        Dim strPacketHeader As String = ""
        Dim strPacketPayLoad As String = ""
        Dim strReturnPacketHeader As String = ""
        Dim strReturnPacketPayLoad As String = ""
        Dim objHeaderPkt As TPRHeaderPkt

        Try

            objHeaderPkt = New TPRHeaderPkt(_session)

            '	 	++++ STOP CONDITION: COMMS NOT CREATED ++++
            If _session Is Nothing Then
                m_strErrorMessage = "Communications object not created. Must start client"
                m_lErrorCode = ERRNO_GENERAL_COMMSOBJNOTCREATED
            Else

                '			   	++++ STOP CONDITION: NOT LOGGED IN ++++
                If Not _session.IsClientLoggedIn() Then
                    m_strErrorMessage = "Client not currently logged into PayRouter"
                    m_lErrorCode = ERRNO_GENERAL_CLIENTNOTLOGGEDIN

                    '	    	   	++++ STOP CONDITION: DROPPED CONNECTION ++++
                ElseIf (_session.IsConnectionIntact("") <> 0) Then
                    m_strErrorMessage = _session.strErrorMessage
                    m_lErrorCode = _session.lErrorCode

                    '		    	++++ STOP CONDITION: OFFLINE - NOT SUPPORTED ++++
                ElseIf _session.InOfflineMode() Then
                    m_strErrorMessage = "Offline mode not supported for this request type"
                    m_lErrorCode = ERRNO_GENERAL_OFFLINENOTSUPPORTED
                Else
                    ' Apart from the payload, packet type and timeout, the checks and exchange
                    ' below match GenerateReport step for step.
                    If BuildReportInfoPayload(strReportID, lReportLineNumber, strPacketPayLoad) = 0 Then

                        objHeaderPkt.lPacketType = TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_INFORMATION
                        objHeaderPkt.lPayLoadLength = Len(strPacketPayLoad)
                        objHeaderPkt.lPacketDirection = TPRHeaderPkt.PRHEADERPKT_PACKETDIRECTION.PRHDRPKT_PD_REQUEST
                        objHeaderPkt.lAttempt = 1
                        objHeaderPkt.lPktErrorCode = 0
                        objHeaderPkt.strClientId = _session.GetCurrentClientID()
                        objHeaderPkt.strMerchantId = _session.GetCurrentMerchantID()

                        ' 1.24 28/02/03 F178
                        '
                        If objHeaderPkt.BuildPacket(strPacketHeader, False) <> 0 Then
                            m_strErrorMessage = objHeaderPkt.strErrorMessage
                            m_lErrorCode = objHeaderPkt.lErrorCode

                        Else
                            ' 1.24 01/03/03 F178
                            '
                            If _session.SendAndReceive(TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_INFORMATION,
                                                  TPayRouterComms.PRCOMMS_TIMEOUT.PRCOMMS_TIMEOUT_GETREPORTRECORD,
                                                  strPacketHeader & strPacketPayLoad,
                                                  strReturnPacketHeader,
                                                  strReturnPacketPayLoad, False, Nothing) <> 0 Then

                                m_strErrorMessage = _session.strErrorMessage
                                m_lErrorCode = _session.lErrorCode

                            ElseIf objHeaderPkt.BreakOutPacket(strReturnPacketHeader) <> 0 Then
                                m_strErrorMessage = objHeaderPkt.strErrorMessage
                                m_lErrorCode = objHeaderPkt.lErrorCode
                            Else
                                Select Case objHeaderPkt.lPacketType

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_ERROR
                                        If _session.BreakoutErrorMessage(strReturnPacketPayLoad, m_strErrorMessage) <> 0 Then
                                            m_strErrorMessage = _session.strErrorMessage
                                            m_lErrorCode = _session.lErrorCode
                                        Else
                                            m_lErrorCode = objHeaderPkt.lPktErrorCode
                                        End If

                                        ' 1.24 17/06/03 N1403 - filter DB error codes
                                        _session.FilterPayRouterError(m_lErrorCode, m_strErrorMessage, m_lErrorCode, m_strErrorMessage)

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_TERMINATE
                                        m_strErrorMessage = "Connection to PayRouter closed"
                                        m_lErrorCode = ERRNO_GENERAL_TERMINATE

                                    Case TPRHeaderPkt.PRHEADERPKT_PACKETTYPE.PRHDRPKT_PT_INFORMATION
                                        ' An information packet is the success case here;
                                        ' BreakOutReportInfoPayload stores the record and supplies
                                        ' the return value.
                                        lReturn = BreakOutReportInfoPayload(strReturnPacketPayLoad)

                                    Case Else
                                        m_strErrorMessage = "Got unexpected packet from PayRouter"
                                        m_lErrorCode = ERRNO_GENERAL_GOTUNEXPECTEDPKT
                                End Select
                            End If 'SendAndReceive
                        End If 'objheaderpkt.BuildPacket
                    End If 'BuildReportInfoPayload
                End If 'IsClientLoggedIn

            End If 'objcomms Is Nothing

            ' Conversion runs only after a successful fetch. Positions are recomputed for every
            ' record from the current bitmaps, then ConvertReportRecord rewrites m_strReportRecord
            ' in place without affecting the return value.
            If (lReturn = 1) Then
                TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, m_strErrorMessage)
            Else
                ' The scheme field depends on the report fields requested and order
                ' of those fields in the report bitmap
                FindConvertableFieldsInReportBitmap()

                ' Attempt to convert the report record
                ConvertReportRecord(m_lReportType, m_strReportRecord)
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.GetReportRecord() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        GetReportRecord = lReturn

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes the report header and then each of m_lNoReportLines records, fetched one by one
    ''' through GetReportRecord, to the named file. Returns 0 only if every write and fetch
    ''' succeeds; a report with no lines gives a file holding the header only. GenerateReport must
    ''' have filled the report ID and line count first.
    ''' </summary>
    Private Function WriteReportToFile(ByVal strReportFilePath As String, ByVal strReportFileName As String) As Integer
        ' Writes all the lines of the report to report file.
        '	
        Dim objFileSystem As Zenvito.Library.Common.FileSystem
        Dim lCurReportLine As Integer
        Dim hOutputFileHandle As Integer
        Dim bOK As Boolean
        Dim lReturn As Integer = 1
        Dim strReportHeader As String = ""

        Try
            objFileSystem = New Zenvito.Library.Common.FileSystem

            ' add trailing "\" to report path.
            strReportFilePath = Zenvito.Library.Common.FileSystem.ParsePath(strReportFilePath)

            If BuildReportHeader(m_lReportType, strReportHeader) = 0 Then
                ' The file is opened for append, so the header and records go after any content
                ' already present; a handle of 0 or below counts as failure.
                hOutputFileHandle = objFileSystem.OpenFile(strReportFilePath & strReportFileName, Zenvito.Library.Common.FileSystem.OpenFileMode.FM_APPEND)
                If hOutputFileHandle <= 0 Then
                    m_strErrorMessage = "Error opening report file - " & strReportFilePath & strReportFileName
                    m_lErrorCode = ERRNO_PRREPORT_OPENREPORTFILE
                Else
                    ' bOK becomes True on any failure in the writing below, and a True value leads
                    ' to the file being deleted.
                    bOK = False
                    ' The header is written before any record is fetched; if that write fails, no
                    ' record is requested.
                    If objFileSystem.WriteLineToFile(hOutputFileHandle, strReportHeader) <> 0 Then
                        m_strErrorMessage = "Error writing record to report file"
                        m_lErrorCode = ERRNO_PRREPORT_WRITERPTRECORD
                        bOK = True
                    Else

                        ' Get each line of the report from PayRouter and write it to report
                        ' file.
                        '
                        For lCurReportLine = 0 To m_lNoReportLines - 1
                            ' A failed fetch keeps the error GetReportRecord set and stops the
                            ' loop with the remaining lines unwritten.
                            If GetReportRecord(m_strReportID, lCurReportLine) <> 0 Then
                                bOK = True
                                Exit For
                            Else
                                ' A write failure after a good fetch sets the write error itself
                                ' and ends the loop.
                                If objFileSystem.WriteLineToFile(hOutputFileHandle, m_strReportRecord) <> 0 Then
                                    bOK = True
                                    m_strErrorMessage = "Error writing record to report file"
                                    m_lErrorCode = ERRNO_PRREPORT_WRITERPTRECORD
                                    Exit For
                                End If 'WriteLineToFile(record)

                            End If 'GetReportRecord()

                        Next 'lCurReportLine

                    End If 'WriteLineToFile(report header)

                    ' All lines from report has been written to report file.
                    '
                    objFileSystem.CloseFile(hOutputFileHandle)

                    ' Clean-up if there was a problem.
                    '
                    If (bOK) Then
                        ' Because the file was opened for append, deleting it on failure also
                        ' removes whatever it held before this call.
                        objFileSystem.DeleteFile(strReportFilePath & strReportFileName)
                    Else
                        lReturn = 0

                    End If

                End If

            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.WriteReportToFile() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        WriteReportToFile = lReturn

    End Function

    ''' <summary>
    ''' Turns the request properties into the CSV payload for a report request. The number of slots
    ''' follows the session's protocol version, and version checks below skip slots the array lacks;
    ''' at v5_5, for example, the array has 29 slots, 0 to 28, and slots 29 and 30 are not written.
    ''' Needs a non-null session, which GenerateReport checks first.
    ''' </summary>
    Private Function BuildReportPayload(ByRef strPacket As String) As Integer
        ' Builds the payload part of the packet to send when requesting a report to be
        ' generated.
        '
        Dim objPayLoadPkt As CSVRecord
        Dim strFields() As String
        Dim fieldCount As Integer = 0	' 2.1.0 19/07/05 L19 - initialise field count
        Dim lReturn As Integer = 1

        Try
            objPayLoadPkt = New CSVRecord

            ' 1.24 27/02/03 F178
            '	N.B. The report payload is very variable in length.

            ' 2.1.0 19/07/05 L19 - introduced a constant rather than just hard-coding the check on version
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v9_1 Then
                fieldCount = ReportRequestFieldCount.FieldCount_v91
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_6 Then
                fieldCount = ReportRequestFieldCount.FieldCount_v86
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_0 Then
                fieldCount = ReportRequestFieldCount.FieldCount_v70
            ElseIf _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                fieldCount = ReportRequestFieldCount.FieldCount_v55
            Else
                fieldCount = ReportRequestFieldCount.FieldCount_v36
            End If

            ' ReDim to fieldCount - 1 gives exactly fieldCount elements, the count BuildPacket is
            ' told below.
            ReDim strFields(fieldCount - 1)

            ' 1.24 02/03/03 F178
            '
            Select Case m_lReportType
                ' Slot 0: summary sends RPT_SUMMARY, detail RPT_DETAIL, and every other value,
                ' fast summary included, RPT_FASTSUMMARY.
                Case PRREPORT_REPORTTYPE.PRREPORT_RPT_SUMMARY
                    strFields(0) = RPT_SUMMARY
                Case PRREPORT_REPORTTYPE.PRREPORT_RPT_DETAIL
                    strFields(0) = RPT_DETAIL
                Case Else		 ' PRREPORT_RPT_FASTSUMMARY
                    strFields(0) = RPT_FASTSUMMARY
            End Select

            ' Date and time limits pass through as given, without any check or reformatting here.
            strFields(1) = m_strTransactionStartDateTime
            strFields(2) = m_strTransactionEndDateTime
            strFields(3) = m_strSettlementStartDateTime
            strFields(4) = m_strSettlementEndDateTime

            Select Case m_lSettledType
                Case PRREPORT_SETTLEDTYPE.PRREPORT_ST_SETTLED
                    strFields(5) = ST_SETTLED
                Case PRREPORT_SETTLEDTYPE.PRREPORT_ST_NOTSETTLED
                    strFields(5) = ST_NOTSETTLED
                Case Else
                    strFields(5) = ST_ALLTYPES
            End Select

            ' Slots 6 to 11 copy the batch number, amount limits, client ID, scheme and currency
            ' unchanged; only the batch number is converted, by CStr.
            strFields(6) = CStr(m_lBatchNo)
            strFields(7) = m_strLowerAmount
            strFields(8) = m_strUpperAmount
            strFields(9) = m_strClientID
            strFields(10) = m_strScheme
            strFields(11) = m_strCurrencyCode

            ' 1.25 F180 20/02/03
            '
            strFields(12) = CStr(m_lTransactionType)

            ' 1.25 28/02/03 new data entry type bitmap
            '
            Select Case m_lDataEntryType
                Case PRREPORT_DATAENTRYTYPE.PRREPORT_DE_KEYED
                    strFields(13) = DE_KEYED
                Case PRREPORT_DATAENTRYTYPE.PRREPORT_DE_SWIPED
                    strFields(13) = DE_SWIPED
                Case PRREPORT_DATAENTRYTYPE.PRREPORT_DE_DIPPED
                    strFields(13) = DE_DIPPED
                Case Else
                    strFields(13) = DE_ALLTYPES
            End Select

            Select Case m_lResponseType
                Case PRREPORT_RESPONSETYPE.PRREPORT_RT_AUTHORISED
                    strFields(14) = RT_AUTHORISED
                Case PRREPORT_RESPONSETYPE.PRREPORT_RT_REFERRED
                    strFields(14) = RT_REFERRED
                Case PRREPORT_RESPONSETYPE.PRREPORT_RT_DECLINED
                    strFields(14) = RT_DECLINED
                Case PRREPORT_RESPONSETYPE.PRREPORT_RT_ERROR
                    strFields(14) = RT_ERROR
                Case PRREPORT_RESPONSETYPE.PRREPORT_RT_UNCONFIRMED
                    strFields(14) = RT_UNCONFIRMED
                Case Else
                    strFields(14) = RT_ALLTYPES
            End Select

            strFields(15) = m_strCardNumber
            strFields(16) = m_strUserRefText1
            strFields(17) = m_strUserRefText2
            strFields(18) = m_strUserRefText3
            strFields(19) = m_strUserRefText4

            ' 1.24 28/02/03 F178
            '
            strFields(20) = CStr(m_lShiftNo)

            ' 1.24 28/02/03 F178
            '
            strFields(21) = CStr(m_lTransactionRefNo)
            ' The two field bitmaps go out in slots 22 and 23 as decimal text; transaction time
            ' plus sale amount, for example, gives 1 Or 1024 = 1025.
            strFields(22) = CStr(m_lReportFields)

            ' 1.24 28/02/03 F178
            '
            strFields(23) = CStr(m_lReportFields2)

            ' 1.24 01/03/03 F178
            '
            Select Case m_lTransactionSource
                ' Live sends FLD_DB_LIVE and archive FLD_DB_ARCHIVE; the Case Else covers both and
                ' any other value.
                Case PRREPORT_TRANSACTIONSOURCE.PRREPORT_TS_ARCHIVEDATABASE
                    strFields(24) = FLD_DB_ARCHIVE
                Case PRREPORT_TRANSACTIONSOURCE.PRREPORT_TS_LIVEDATABASE
                    strFields(24) = FLD_DB_LIVE
                Case Else
                    strFields(24) = FLD_DB_BOTH
            End Select

            ' Card class: only fuel transactions are asked for by letter; credit/debit leaves
            ' this slot empty.
            If m_lCardClass = PRREPORT_CARDCLASS.PRREPORT_CC_FUELTRANSACTIONS Then
                strFields(25) = FLD_CARDCLASS_PETROL
            End If

            ' 2.1.0 02/08/05 L83 - Add SC-GUI Loyalty Data to Repeat Online/Offline Auth Request 
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v5_5 Then
                ' CardHolder TLV data
                strFields(26) = _session.GetCardHolderTlvData()
                ' Slots 26 to 28 are written only from v5_5, where the array has at least 29
                ' elements; below it the array ends at slot 25 and these session values are not
                ' read.
                strFields(27) = _session.GetpedSerialNumber()
                strFields(28) = _session.GetpedPtid()
            End If


            ' Set the value of AdditionalConstraints
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v7_0 Then
                ' Slot 29 is written only from v7_0, where fieldCount is at least 30.
                strFields(29) = _additionalConstraints
            End If

            ' Set the value of TransactionIdentifier
            If _session.Parameters.lPrProtocolVersion.Version >= ProtocolVersion.SupportedVersions.v8_6 Then
                ' Slot 30 is written only from v8_6, where fieldCount is at least 31; at v9_1 the
                ' array has 32 elements and slot 31 is not assigned here.
                strFields(30) = _transactionIdentifier
            End If

            ' BuildPacket is given fieldCount, the full array length for this version, including
            ' any slot not written above.
            If objPayLoadPkt.BuildPacket(strFields, fieldCount, strPacket) <> 0 Then
                m_strErrorMessage = "Error building PayRouter Report Payload Packet"
                m_lErrorCode = ERRNO_PRREPORT_BUILDPACKET
            Else
                lReturn = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.BuildReportPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        BuildReportPayload = lReturn

    End Function

    Private Function BuildReportInfoPayload(ByVal strReportID As String,
                                ByVal lRecordNumber As Integer,
                                ByRef strPacket As String) As Integer
        ' Builds the payload part of the packet to send when requesting a report line from
        ' a generated report.
        '
        Dim objPayLoadPkt As CSVRecord
        Dim strFields(2) As String
        Dim lReturn As Integer = 1

        Try
            objPayLoadPkt = New CSVRecord
            strFields(0) = strReportID
            strFields(1) = CStr(lRecordNumber)

            ' BuildPacket is passed 2, the two fields set above, while the array itself was
            ' declared with three elements.
            If objPayLoadPkt.BuildPacket(strFields, 2, strPacket) <> 0 Then
                m_strErrorMessage = "Error building PayRouter Report Information Payload Packet"
                m_lErrorCode = ERRNO_PRREPORT_BUILDINFOPACKET
            Else
                lReturn = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.BuildReportInfoPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        BuildReportInfoPayload = lReturn

    End Function

    ''' <summary>
    ''' Reads the reply to a report request into m_strReportID, m_lNoReportLines and
    ''' m_strReportExpiryDateTime, all three only on success, so a failed reply leaves the previous
    ''' report's values in place. The one-element array is handed to BreakOutFields, whose field
    ''' count comes back in lFieldsPresent.
    ''' </summary>
    Private Function BreakOutReportPayload(ByVal strPacket As String) As Integer
        ' Breaks out information from the payload part of packet received form PayRouter 
        ' when the generated report information is requested.
        '
        Dim objPayLoadPkt As CSVRecord
        Dim strFields(0) As String
        Dim lFieldsPresent As Short
        Dim lReturn As Integer = 1

        Try
            objPayLoadPkt = New CSVRecord

            If objPayLoadPkt.BreakOutFields(strFields, lFieldsPresent, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out PayRouter Report Payload Packet"
                m_lErrorCode = ERRNO_PRREPORT_BREAKREPORTPAYLOAD
            ElseIf lFieldsPresent < RSPPKT_RPT_FLDCNT Then
                ' Fewer than three fields fails even if the report ID is present, so no partial
                ' result is stored.
                m_strErrorMessage = "Invalid number of fields in PayRouter Report Payload Packet"
                m_lErrorCode = ERRNO_PRREPORT_REPORTTOOFEWFIELDS
            Else
                m_strReportID = strFields(FLDID_RSPRPT_REPORTID)
                m_lNoReportLines = TextUtils.ConvertToInt(strFields(FLDID_RSPRPT_NORPTLINES))
                m_strReportExpiryDateTime = strFields(FLDID_RSPRPT_RPTEXPIRYDATE)
                lReturn = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.BreakOutReportPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        BreakOutReportPayload = lReturn

    End Function

    ''' <summary>
    ''' Stores the first field of a record reply in m_strReportRecord; further fields are ignored,
    ''' and a reply with none fails.
    ''' </summary>
    Private Function BreakOutReportInfoPayload(ByVal strPacket As String) As Integer
        ' Breaks out information from the payload part of packet received form PayRouter 
        ' when the detailed report information is requested.
        '
        Dim objPayLoadPkt As CSVRecord
        Dim strFields(0) As String
        Dim lFieldsPresent As Short
        Dim lReturn As Integer = 1

        Try
            objPayLoadPkt = New CSVRecord

            If objPayLoadPkt.BreakOutFields(strFields, lFieldsPresent, strPacket) <> 0 Then
                m_strErrorMessage = "Error breaking out PauRouter Report information Payload Packet"
                m_lErrorCode = ERRNO_PRREPORT_BREAKREPORTINFOPAYLOAD
            ElseIf lFieldsPresent < 1 Then
                m_strErrorMessage = "Invalid number of fields in PayRouter Report Information Payload Packet"
                m_lErrorCode = ERRNO_PRREPORT_REPORTINFOTOOFEWFIELDS
            Else

                ' If the record is going to be written to text file, we don't wanted it stripped
                ' of quotes. Check if the record has quotes around it or not, strip if any.
                '
                m_strReportRecord = strFields(FLDID_RSPINFO_RPTRECORD)
                ' Quotes are stripped only from text of two or more characters, and the leading
                ' and trailing quote are checked separately: a quoted record loses both, a record
                ' with one quote at either end loses just that one, and a single character is kept
                ' as it is.
                If Len(m_strReportRecord) > 1 Then
                    If Mid(m_strReportRecord, 1, 1) = Chr(34) Then

                        ' The record has quotes, strip it.
                        '
                        m_strReportRecord = Mid(m_strReportRecord, 2)
                    End If
                    ' This check runs on the text left after the leading quote was removed, so a
                    ' record made of just two quotes ends up empty.
                    If Mid(m_strReportRecord, Len(m_strReportRecord), 1) = Chr(34) Then
                        m_strReportRecord = Mid(m_strReportRecord, 1, Len(m_strReportRecord) - 1)
                    End If
                End If
                ' An empty or one-character record is stored as received and still counts as
                ' success.
                lReturn = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.BreakOutReportInfoPayload() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        BreakOutReportInfoPayload = lReturn

    End Function

    ''' <summary>
    ''' ORs the CA_ bit for one transaction type into m_lTransactionType. Repeating a type leaves
    ''' the bitmap unchanged, no type clears a bit, and selections build up across requests until
    ''' lTransactionType is set again.
    ''' </summary>
    Public Sub AddTransactionType2Bitmap(ByVal lTransType As PRREPORT_TRANSACTIONTYPES)
        ' Adds the given transaction type to attribute transaction type bitmap.
        '
        Try

            Select Case lTransType
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_SALE
                    ' Adding sale twice leaves m_lTransactionType at 1, since OR with a bit
                    ' already set changes nothing.
                    m_lTransactionType = m_lTransactionType Or CA_SALE
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_SWC
                    m_lTransactionType = m_lTransactionType Or CA_SALEWCASH
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CASHADV
                    m_lTransactionType = m_lTransactionType Or CA_CASHADV
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_PREAUTHSALE
                    m_lTransactionType = m_lTransactionType Or CA_PREAUTHSALE
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_FINALSALE
                    m_lTransactionType = m_lTransactionType Or CA_FINALSALE
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_REFUND
                    m_lTransactionType = m_lTransactionType Or CA_REFUND
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_PREAUTHREFUND
                    m_lTransactionType = m_lTransactionType Or CA_PREAUTHREFUND
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_FINALREFUND
                    m_lTransactionType = m_lTransactionType Or CA_FINALREFUND
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CHEQUEAUTH
                    m_lTransactionType = m_lTransactionType Or CA_CHEQUEAUTH
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDSALE
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDSALE
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDSWC
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDSALEWCASH
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDCASHADV
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDCASHADV
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDPREAUTHSALE
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDPREAUTHSALE
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDREFUND
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDREFUND
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDPREAUTHREFUND
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDPREAUTHREFUND
                Case PRREPORT_TRANSACTIONTYPES.PRREPORT_TT_CANCELLEDCHEQUEAUTH
                    m_lTransactionType = m_lTransactionType Or CA_CANCELLEDCHEQUEAUTH
            End Select

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' ORs the bit for one report field into m_lReportFields or, for TRANSNAME and 32 to 37, into
    ''' m_lReportFields2. As with transaction types, bits only accumulate; setting lReportFields and
    ''' lReportFields2 to 0 starts again.
    ''' </summary>
    Public Sub AddReportFieldToBitmap(ByVal lRptField As PRREPORT_REPORTFIELDS)
        ' Adds the report field to report field bit map.
        '	

        Try

            Select Case lRptField
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSDATETIME
                    m_lReportFields = m_lReportFields Or RPTFLD_TRANSTIME
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_SETTLEDATETIME
                    m_lReportFields = m_lReportFields Or RPTFLD_SETTLETIME
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSSETTLED
                    m_lReportFields = m_lReportFields Or RPTFLD_SETTLED

                ' 1.42 11/12/03
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_BATCHNO
                    m_lReportFields = m_lReportFields Or RPTFLD_BATCHNO

                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSTYPE
                    m_lReportFields = m_lReportFields Or RPTFLD_TRANSTYPE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_DATAENTRYTYPE
                    m_lReportFields = m_lReportFields Or RPTFLD_DATAENTRY
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSMODETYPE
                    m_lReportFields = m_lReportFields Or RPTFLD_TRANSMODE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_CURRCODE
                    m_lReportFields = m_lReportFields Or RPTFLD_CURRCODE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_DCCCURRCODE
                    m_lReportFields = m_lReportFields Or RPTFLD_DCCCURR
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_EXCHANGERATE
                    m_lReportFields = m_lReportFields Or RPTFLD_RATE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_SALEAMOUNT
                    m_lReportFields = m_lReportFields Or RPTFLD_SALEAMT
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_CASHAMOUNT
                    m_lReportFields = m_lReportFields Or RPTFLD_CASHAMT
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_GRATUITYAMOUNT
                    m_lReportFields = m_lReportFields Or RPTFLD_GRATAMT
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_DCCAMOUNT
                    m_lReportFields = m_lReportFields Or RPTFLD_DCCAMT
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_CARDNUMBER
                    m_lReportFields = m_lReportFields Or RPTFLD_PAN
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_STARTDATE
                    m_lReportFields = m_lReportFields Or RPTFLD_STARTDATE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_EXPIRYDATE
                    m_lReportFields = m_lReportFields Or RPTFLD_EXPDATE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_ISSUENO
                    m_lReportFields = m_lReportFields Or RPTFLD_ISSUENO
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_POSCODE
                    m_lReportFields = m_lReportFields Or RPTFLD_POSTCODE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_REFTEXT1
                    m_lReportFields = m_lReportFields Or RPTFLD_REFTEXT1
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_REFTEXT2
                    m_lReportFields = m_lReportFields Or RPTFLD_REFTEXT2
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_AUTHCODE
                    m_lReportFields = m_lReportFields Or RPTFLD_AUTHCODE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_AUTHMESSAGE
                    m_lReportFields = m_lReportFields Or RPTFLD_AUTHMSG
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_AUTHSOURCETYPE
                    m_lReportFields = m_lReportFields Or RPTFLD_AUTHSRC
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_RESPONSETYPE
                    m_lReportFields = m_lReportFields Or RPTFLD_RESPCODE
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSREFNUMBER
                    m_lReportFields = m_lReportFields Or RPTFLD_TRANSREF
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_MERCHANTID
                    m_lReportFields = m_lReportFields Or RPTFLD_MERCHNO
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TERMINALID
                    m_lReportFields = m_lReportFields Or RPTFLD_TID
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_CARDSCHEME
                    m_lReportFields = m_lReportFields Or RPTFLD_SCHEME

                ' 1.42 11/12/03
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_REFTEXT3
                    m_lReportFields = m_lReportFields Or RPTFLD_REFTEXT3
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_REFTEXT4
                    m_lReportFields = m_lReportFields Or RPTFLD_REFTEXT4

                ' the following enums go in ReportFields2
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_SHIFTNO
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_SHIFTNO
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSNAME
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_TRANSNAME
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_DCC_STATUS
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_DCC_Status
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_RRN
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_RRN
                    ' 1.24 02/03/03 F178
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_PRN
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_PRN
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_TRANSUNIQUEID
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_TRANSACTIONUNIQUEID
                Case PRREPORT_REPORTFIELDS.PRREPORT_RF_DONATIONAMOUNT
                    m_lReportFields2 = m_lReportFields2 Or RPTFLD_DONATIONAMOUNT
            End Select

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns the column titles for the first line of a report file in strRptHeader. Any type but
    ''' detail gets RPT_SUMM_HEADER, detail with m_lReportFields = 0 gets RPT_DETAIL_HEADER, and
    ''' otherwise titles are collected from the set bits and joined by CSVRecord.BuildPacket. The
    ''' lReportType argument, not m_lReportType, picks the branch, while the bitmaps are always this
    ''' object's own.
    ''' </summary>
    Public Function BuildReportHeader(ByVal lReportType As PRREPORT_REPORTTYPE,
                                   ByRef strRptHeader As String) As Integer
        ' Build the header line of the report file.
        '
        Dim objCSVRecord As CSVRecord
        Dim strFields(0) As String
        Dim lReturn As Integer = 1

        Dim nHeaderFields As Short

        Try
            objCSVRecord = New CSVRecord
            nHeaderFields = 0
            strRptHeader = ""

            If lReportType = PRREPORT_REPORTTYPE.PRREPORT_RPT_DETAIL Then
                ' Only m_lReportFields decides this: when it is 0 the full fixed header is used
                ' even if m_lReportFields2 has bits set.
                If m_lReportFields = 0 Then
                    strRptHeader = RPT_DETAIL_HEADER
                    lReturn = 0
                Else
                    ' The array grows one element per set bit through ReDim Preserve,
                    ' nHeaderFields always being the next free index; m_lReportFields = 1025
                    ' (transaction time and sale amount) gives Merchant ID, Client ID, Transaction
                    ' Time, Sale Amount and nHeaderFields = 4.
                    ReDim strFields(1)

                    ' Always have merchant id and client id
                    '
                    nHeaderFields = 2
                    strFields(0) = RPTFLD_NAME_MERCHANTID
                    strFields(1) = RPTFLD_NAME_CLIENTID

                    ' By default append the fields.
                    '
                    If (m_lReportFields And RPTFLD_TRANSTIME) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TRANSTIME
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_SETTLETIME) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_SETTLETIME
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_SETTLED) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_SETTLED
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields And RPTFLD_TRANSTYPE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TRANSTYPE
                        nHeaderFields = nHeaderFields + 1
                    End If

                    ' Transaction Name is tested in m_lReportFields2 but placed between
                    ' Transaction Type and Data Entry, the same place
                    ' FindConvertableFieldsInReportBitmap skips a column for it.
                    If (m_lReportFields2 And RPTFLD_TRANSNAME) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TRANSNAME
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields And RPTFLD_DATAENTRY) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_DATAENTRY
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_TRANSMODE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TRANSMODE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_CURRCODE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_CURRCODE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_DCCCURR) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_DCCCURR
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_RATE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_RATE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_SALEAMT) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_SALEAMT
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_CASHAMT) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_CASHAMT
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_GRATAMT) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_GRATAMT
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_DCCAMT) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_DCCAMT
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_PAN) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_PAN
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_STARTDATE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_STARTDATE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_EXPDATE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_EXPDATE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_ISSUENO) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_ISSUENO
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_POSTCODE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_POSTCODE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_REFTEXT1) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_REFTEXT1
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_REFTEXT2) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_REFTEXT2
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_REFTEXT3) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_REFTEXT3
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_REFTEXT4) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_REFTEXT4
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_AUTHCODE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_AUTHCODE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_AUTHMSG) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_AUTHMSG
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_AUTHSRC) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_AUTHSRC
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_RESPCODE) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_RESPCODE
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_TRANSREF) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TRANSREF
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_MERCHNO) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_MERCHNO
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_TID) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TID
                        nHeaderFields = nHeaderFields + 1
                    End If
                    If (m_lReportFields And RPTFLD_SCHEME) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_SCHEME
                        nHeaderFields = nHeaderFields + 1

                    End If
                    ' Batch Number comes after Card Scheme although its bit is the second highest
                    ' in m_lReportFields; the order of these tests, not the bit values, sets the
                    ' column order.
                    If (m_lReportFields And RPTFLD_BATCHNO) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_BATCHNO
                        nHeaderFields = nHeaderFields + 1
                    End If

                    ' The remaining titles come from m_lReportFields2 and follow all first-bitmap
                    ' titles, in the order shift, RRN, DCC status, PRN, unique ID, donation, which
                    ' differs from their bit order of 1, 16, 8, 32, 64, 128.
                    If (m_lReportFields2 And RPTFLD_SHIFTNO) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_SHIFTNO
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields2 And RPTFLD_RRN) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_RRN
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields2 And RPTFLD_DCC_Status) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_DCC_STATUS
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields2 And RPTFLD_PRN) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_PRN
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields2 And RPTFLD_TRANSACTIONUNIQUEID) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_TRANSUNIQUEID
                        nHeaderFields = nHeaderFields + 1
                    End If

                    If (m_lReportFields2 And RPTFLD_DONATIONAMOUNT) <> 0 Then
                        ReDim Preserve strFields(nHeaderFields)
                        strFields(nHeaderFields) = RPTFLD_NAME_DONATIONAMOUNT
                        nHeaderFields = nHeaderFields + 1
                    End If

                    ' Need to resize the array by 1 for build packet
                    ReDim Preserve strFields(nHeaderFields + 1)

                    ' The count passed is nHeaderFields, the number of titles filled in, while the
                    ' array after the last ReDim is two elements longer.
                    If objCSVRecord.BuildPacket(strFields, nHeaderFields, strRptHeader) <> 0 Then
                        m_strErrorMessage = "Error building Report Header"
                        m_lErrorCode = ERRNO_PRREPORT_BUILDHEADER
                    Else
                        lReturn = 0
                    End If
                End If
            Else
                strRptHeader = RPT_SUMM_HEADER
                lReturn = 0
            End If
        Catch ex As Exception
            m_strErrorMessage = "PRClientReport.BuildReportHeader() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1

        End Try

        BuildReportHeader = lReturn

    End Function

    ''' <summary>
    ''' Rewrites one record in place when the session parameters ask for it: detail records may get
    ''' dates and coded fields converted, summary records coded fields only, and fast-summary
    ''' records are left alone. The record is split with CSVRecord, selected fields replaced and the
    ''' record rejoined; if any step fails or throws, strReportRecord keeps its original text.
    ''' </summary>
    Private Sub ConvertReportRecord(ByVal lReportType As PRREPORT_REPORTTYPE, ByRef strReportRecord As String)

        Dim objCSVRecord As CSVRecord
        Dim objPayLoadPkt As TPRPayLoadPacket
        ' strFields starts as a one-element array and is given to BreakOutFields to receive the
        ' split record.
        Dim strFields() As String = {""}
        Dim nFieldsAvailable As Short
        Dim strConvertedRecord As String = ""

        Try

            ' Detail records qualify if either date or verbose conversion is on; summary records
            ' only if verbose conversion is on, as the summary header has no date columns.
            If ((lReportType = PRREPORT_REPORTTYPE.PRREPORT_RPT_DETAIL And (_session.Parameters.bConvertReportDates Or
               _session.Parameters.bConvertReportFieldsToVerbose)) Or
               (lReportType = PRREPORT_REPORTTYPE.PRREPORT_RPT_SUMMARY And _session.Parameters.bConvertReportFieldsToVerbose)) Then


                objCSVRecord = New CSVRecord
                objPayLoadPkt = New TPRPayLoadPacket(_session)

                ' nFieldsAvailable, the count found when splitting, is the same count passed back
                ' to BuildPacket when the record is rejoined.
                If objCSVRecord.BreakOutFields(strFields, nFieldsAvailable, strReportRecord) = 0 Then
                    Select Case lReportType
                        ' Summary records use fixed columns, 4 for data entry and 5 for
                        ' transaction type, matching RPT_SUMM_HEADER.
                        Case PRREPORT_REPORTTYPE.PRREPORT_RPT_SUMMARY
                            strFields(FLD_SUMM_DATAENTRY) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_DATAENTRY, strFields(FLD_SUMM_DATAENTRY))
                            strFields(FLD_SUMM_TRANSTYPE) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_TRANSTYPE, strFields(FLD_SUMM_TRANSTYPE))

                        Case Else      ' detailed report

                            ' Detail positions come from m_lConvertFieldPositions, filled just
                            ' before by FindConvertableFieldsInReportBitmap; each field is
                            ' converted only when m_lReportFields is 0 or has that field's bit, so
                            ' slots for absent fields are not read.
                            If _session.Parameters.bConvertReportDates Then
                                ' If requested, then convert date fields.
                                '
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_TRANSTIME) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_TRANSDATE)) = ConvertyyyyMMddHHmmss(strFields(m_lConvertFieldPositions(FLD_DETAIL_TRANSDATE)))
                                End If
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_SETTLETIME) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_SETTLEDATE)) = ConvertyyyyMMddHHmmss(strFields(m_lConvertFieldPositions(FLD_DETAIL_SETTLEDATE)))
                                End If

                            End If

                            ' Verbose conversion covers five coded fields; each goes through
                            ' TPRPayLoadPacket.ConvertFieldIdToVerbose with the matching field
                            ' kind, and the result replaces the code at the same position.
                            If _session.Parameters.bConvertReportFieldsToVerbose Then
                                ' Convert transaction type, data entry, transaction mode, response type and auth 
                                ' source fields to verbose format, if requested.
                                '
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_TRANSTYPE) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_TRANSTYPE)) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_TRANSTYPE, strFields(m_lConvertFieldPositions(FLD_DETAIL_TRANSTYPE)))
                                End If
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_DATAENTRY) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_DATAENTRY)) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_DATAENTRY, strFields(m_lConvertFieldPositions(FLD_DETAIL_DATAENTRY)))
                                End If
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_TRANSMODE) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_TRANSMODE)) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_TRANSMODE, strFields(m_lConvertFieldPositions(FLD_DETAIL_TRANSMODE)))
                                End If
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_AUTHSRC) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_AUTHSRC)) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_AUTHSRC, strFields(m_lConvertFieldPositions(FLD_DETAIL_AUTHSRC)))
                                End If
                                If m_lReportFields = 0 Or (m_lReportFields And RPTFLD_RESPCODE) <> 0 Then
                                    strFields(m_lConvertFieldPositions(FLD_DETAIL_RESPCODE)) = objPayLoadPkt.ConvertFieldIdToVerbose(TPRPayLoadPacket.PRPAYLOADPACKET_FIELDIDTOVERBOSE.PRPAYLOADPACKET_FTV_RESPCODE, strFields(m_lConvertFieldPositions(FLD_DETAIL_RESPCODE)))
                                End If
                            End If
                    End Select
                    ' Only a successful rebuild replaces the record, so a failure here leaves the
                    ' unconverted text.
                    If (objCSVRecord.BuildPacket(strFields, nFieldsAvailable, strConvertedRecord) = 0) Then
                        strReportRecord = strConvertedRecord
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Turns a yyyyMMddHHmmss string into the date part as CStr renders a DateTime, then a space
    ''' and HH:mm:ss copied straight from the input. The time digits are not checked; only building
    ''' the date can fail, and then the input comes back unchanged.
    ''' </summary>
    Private Function ConvertyyyyMMddHHmmss(strDate As String) As String
        ' Converts a date from the format yyyyMMddHHmmss to a standard date format.

        Dim strConvert As String	' temporary string used to format the date string

        Try
            ' Year, month and day come from characters 1-4, 5-6 and 7-8; the day goes through
            ' CInt, which throws on an empty or non-numeric slice and sends control to the catch.
            Dim d As DateTime = DateSerial(
                                                       TextUtils.ConvertToInt(Mid(strDate, 1, 4)),
                                                       TextUtils.ConvertToInt(Mid(strDate, 5, 2)),
                                                       CInt(Mid(strDate, 7, 2)))
            ' CStr of a DateTime follows the current culture, so the date part of the result
            ' depends on the machine's settings.
            strConvert = CStr(d) & " " & Mid(strDate, 9, 2) & ":" & Mid(strDate, 11, 2) & ":" & Mid(strDate, 13, 2)
        Catch ex As Exception
            ' Date not in expected format or input string too short, return original date
            ConvertyyyyMMddHHmmss = strDate
            Exit Function
        End Try

        ConvertyyyyMMddHHmmss = strConvert
    End Function

    ''' <summary>
    ''' Works out, for the current bitmaps, which column of a detail record holds each of the seven
    ''' convertible fields, and stores it in m_lConvertFieldPositions. GetReportRecord runs it
    ''' before every ConvertReportRecord call.
    ''' </summary>
    Private Sub FindConvertableFieldsInReportBitmap()
        ' This function finds the positions of the fields that can be converted
        ' from a report bitmap.
        ' 
        ' Throughout this function nPos is incremented forward, and every field
        ' checked for inclusion in the bitmap, followed by an examination of the 
        ' m_lConvertFieldPositions array to see if that position is required 
        ' converting, and if so the position pointed to is updated with the
        ' value of nPos at this iteration.

        Dim nPos As Integer

        ' Always continue through every possible field

        If m_lReportFields = 0 Then
            'We know the bitmap if zero as this ptr only invoked if we
            'requested a bitmap of zeros.
            m_lConvertFieldPositions(0) = 2
            ' With m_lReportFields = 0 the record has every field, and these numbers are the
            ' columns of transaction time, settlement time, transaction type, data entry,
            ' transaction mode, auth source and response code in RPT_DETAIL_HEADER.
            m_lConvertFieldPositions(1) = 3		  ' dates
            m_lConvertFieldPositions(2) = 5
            m_lConvertFieldPositions(3) = 7			  ' bitfields
            m_lConvertFieldPositions(4) = 8
            ' Auth Source, Resp Code
            m_lConvertFieldPositions(5) = 27			  ' v22 bitfields
            m_lConvertFieldPositions(6) = 28
        Else

            ' Example: m_lReportFields = 1 Or 32 Or 16777216 (transaction time, data entry,
            ' response code) gives columns 2, 3 and 4 for those fields, since nPos moves only on a
            ' set bit.
            nPos = 2		  ' m_lReportFields is the second element of the report

            ' Each set bit claims the current nPos as its column and moves nPos on; the seven
            ' convertible fields also record that column.
            If (m_lReportFields And RPTFLD_TRANSTIME) <> 0 Then
                ' transaction time
                m_lConvertFieldPositions(0) = nPos
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_SETTLETIME) <> 0 Then
                ' settlement time
                m_lConvertFieldPositions(1) = nPos
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_SETTLED) <> 0 Then
                ' settled bool flag. Flag cannot be converted
                ' as in m_lReportFields
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_TRANSTYPE) <> 0 Then
                ' transaction type
                m_lConvertFieldPositions(2) = nPos
                nPos = nPos + 1
            End If
            ' Transaction Name sits between transaction type and data entry in the record, so its
            ' bit in m_lReportFields2 must move nPos here or every later position would be one
            ' short.
            If (m_lReportFields2 And RPTFLD_TRANSNAME) <> 0 Then
                ' This field cannot be converted and bitmap cannot be unwrapped.
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_DATAENTRY) <> 0 Then
                ' data entry
                m_lConvertFieldPositions(3) = nPos
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_TRANSMODE) <> 0 Then
                ' transaction mode
                m_lConvertFieldPositions(4) = nPos
                nPos = nPos + 1
            End If
            ' The fields from currency code to auth message are never converted, but each present
            ' one still takes a column, so nPos advances for them in header order.
            If (m_lReportFields And RPTFLD_CURRCODE) <> 0 Then
                ' curr code
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_DCCCURR) <> 0 Then
                ' dcc curr code
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_RATE) <> 0 Then
                ' exchange rate
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_SALEAMT) <> 0 Then
                ' sale amount
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_CASHAMT) <> 0 Then
                ' cash amount
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_GRATAMT) <> 0 Then
                ' gratuity amount
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_DCCAMT) <> 0 Then
                ' DCC amount
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_PAN) <> 0 Then
                ' PAN
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_STARTDATE) <> 0 Then
                ' start date
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_EXPDATE) <> 0 Then
                ' expiry date
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_ISSUENO) <> 0 Then
                ' issue number
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_POSTCODE) <> 0 Then
                ' postcode
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_REFTEXT1) <> 0 Then
                ' refernce text 1
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_REFTEXT2) <> 0 Then
                ' reference text 2
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_REFTEXT3) <> 0 Then
                ' reference text 3
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_REFTEXT4) <> 0 Then
                ' reference text 4
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_AUTHCODE) <> 0 Then
                ' auth code
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_AUTHMSG) <> 0 Then
                ' auth message
                nPos = nPos + 1
            End If
            ' Auth source and response code are the last convertible fields; later columns are not
            ' counted, as no position after them is needed.
            If (m_lReportFields And RPTFLD_AUTHSRC) <> 0 Then
                ' auth source
                m_lConvertFieldPositions(5) = nPos
                nPos = nPos + 1
            End If
            If (m_lReportFields And RPTFLD_RESPCODE) <> 0 Then
                ' response code
                m_lConvertFieldPositions(6) = nPos
                nPos = nPos + 1
            End If
        End If

    End Sub
#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Changing this after GenerateReport affects how later GetReportRecord calls convert records
    ''' and which header WriteReportToFile would write.
    ''' </summary>
    Public Property lReportType() As PRREPORT_REPORTTYPE
        Get
            lReportType = m_lReportType
        End Get
        Set(ByVal Value As PRREPORT_REPORTTYPE)
            m_lReportType = Value
        End Set

    End Property

    Public Property strTransactionStartDateTime() As String
        Get
            strTransactionStartDateTime = m_strTransactionStartDateTime
        End Get
        Set(ByVal Value As String)
            m_strTransactionStartDateTime = Value
        End Set

    End Property

    Public Property strTransactionEndDateTime() As String
        Get
            strTransactionEndDateTime = m_strTransactionEndDateTime
        End Get
        Set(ByVal Value As String)
            m_strTransactionEndDateTime = Value
        End Set

    End Property

    Public Property strSettlementStartDateTime() As String
        Get
            strSettlementStartDateTime = m_strSettlementStartDateTime
        End Get
        Set(ByVal Value As String)
            m_strSettlementStartDateTime = Value
        End Set

    End Property

    Public Property strSettlementEndDateTime() As String
        Get
            strSettlementEndDateTime = m_strSettlementEndDateTime
        End Get
        Set(ByVal Value As String)
            m_strSettlementEndDateTime = Value
        End Set

    End Property

    Public Property lSettledType() As PRREPORT_SETTLEDTYPE
        Get
            lSettledType = m_lSettledType
        End Get
        Set(ByVal Value As PRREPORT_SETTLEDTYPE)
            m_lSettledType = Value
        End Set

    End Property

    Public Property strLowerAmount() As String
        Get
            strLowerAmount = m_strLowerAmount
        End Get
        Set(ByVal Value As String)
            m_strLowerAmount = Value
        End Set

    End Property

    Public Property strUpperAmount() As String
        Get
            strUpperAmount = m_strUpperAmount
        End Get
        Set(ByVal Value As String)
            m_strUpperAmount = Value
        End Set

    End Property

    Public Property strClientID() As String
        Get
            strClientID = m_strClientID
        End Get
        Set(ByVal Value As String)
            m_strClientID = Value
        End Set

    End Property

    Public Property strScheme() As String
        Get
            strScheme = m_strScheme
        End Get
        Set(ByVal Value As String)
            m_strScheme = Value
        End Set

    End Property

    Public Property strCurrencyCode() As String
        Get
            strCurrencyCode = m_strCurrencyCode
        End Get
        Set(ByVal Value As String)
            m_strCurrencyCode = Value
        End Set

    End Property

    ''' <summary>
    ''' Replaces the whole transaction-type bitmap; set it to 0 to clear selections made through
    ''' AddTransactionType2Bitmap, or pass a ready OR of CA_ bit values.
    ''' </summary>
    Public Property lTransactionType() As Integer
        Get
            lTransactionType = m_lTransactionType
        End Get
        Set(value As Integer)
            m_lTransactionType = value
        End Set

    End Property

    Public Property lDataEntryType() As PRREPORT_DATAENTRYTYPE
        Get
            lDataEntryType = m_lDataEntryType
        End Get
        Set(ByVal Value As PRREPORT_DATAENTRYTYPE)
            m_lDataEntryType = Value
        End Set

    End Property

    Public Property lResponseType() As PRREPORT_RESPONSETYPE
        Get
            lResponseType = m_lResponseType
        End Get
        Set(ByVal Value As PRREPORT_RESPONSETYPE)
            m_lResponseType = Value
        End Set

    End Property

    Public Property strCardNumber() As String
        Get
            strCardNumber = m_strCardNumber
        End Get
        Set(ByVal Value As String)
            m_strCardNumber = Value
        End Set

    End Property

    Public Property strUserRefText1() As String
        Get
            strUserRefText1 = m_strUserRefText1
        End Get
        Set(ByVal Value As String)
            m_strUserRefText1 = Value
        End Set

    End Property

    Public Property strUserRefText2() As String
        Get
            strUserRefText2 = m_strUserRefText2
        End Get
        Set(ByVal Value As String)
            m_strUserRefText2 = Value
        End Set

    End Property

    ''' <summary>
    ''' Replaces the whole first field bitmap, which AddReportFieldToBitmap otherwise builds bit by
    ''' bit; 0 makes this class treat each record as carrying every field.
    ''' </summary>
    Public Property lReportFields() As Integer
        Get
            lReportFields = m_lReportFields
        End Get
        Set(ByVal Value As Integer)
            m_lReportFields = Value
        End Set

    End Property

    ''' <summary>
    ''' The read-only report values are set by GenerateReport and keep those of the last successful
    ''' request until another succeeds.
    ''' </summary>
    Public ReadOnly Property strReportID() As String
        Get
            strReportID = m_strReportID
        End Get

    End Property

    Public ReadOnly Property lNoReportLines() As Integer
        Get
            lNoReportLines = m_lNoReportLines
        End Get

    End Property

    Public ReadOnly Property strReportExpiryDateTime() As String
        Get
            strReportExpiryDateTime = m_strReportExpiryDateTime
        End Get

    End Property

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get

    End Property

    Public ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get

    End Property

    Public ReadOnly Property strReportRecord() As String
        Get
            strReportRecord = m_strReportRecord
        End Get

    End Property

    Public Property lBatchNo() As Integer
        Get
            lBatchNo = m_lBatchNo
        End Get
        Set(ByVal Value As Integer)
            m_lBatchNo = Value
        End Set

    End Property

    Public Property strUserRefText3() As String
        Get
            strUserRefText3 = m_strUserRefText3
        End Get
        Set(ByVal value As String)
            m_strUserRefText3 = value
        End Set

    End Property

    Public Property strUserRefText4() As String
        Get
            strUserRefText4 = m_strUserRefText4
        End Get
        Set(ByVal value As String)
            m_strUserRefText4 = value
        End Set

    End Property

    Public Property lShiftNo() As Integer
        Get
            lShiftNo = m_lShiftNo
        End Get
        Set(ByVal value As Integer)
            m_lShiftNo = value
        End Set

    End Property

    ''' <summary>
    ''' Replaces the second field bitmap; unlike the first, 0 here has no special meaning and just
    ''' leaves those fields out of a built header.
    ''' </summary>
    Public Property lReportFields2() As Integer
        Get
            lReportFields2 = m_lReportFields2
        End Get
        Set(ByVal value As Integer)
            m_lReportFields2 = value
        End Set

    End Property

    Public Property lTransactionRefNo() As Integer
        Get
            lTransactionRefNo = m_lTransactionRefNo
        End Get
        Set(ByVal value As Integer)
            m_lTransactionRefNo = value
        End Set

    End Property

    Public Property lTransactionSource() As PRREPORT_TRANSACTIONSOURCE
        Get
            lTransactionSource = m_lTransactionSource
        End Get
        Set(ByVal Value As PRREPORT_TRANSACTIONSOURCE)
            m_lTransactionSource = Value
        End Set

    End Property

    Public Property lCardClass() As PRREPORT_CARDCLASS
        Get
            lCardClass = m_lCardClass
        End Get
        Set(ByVal Value As PRREPORT_CARDCLASS)
            m_lCardClass = Value
        End Set

    End Property

    ' Property Wrapper for session
    Public Property Session() As PRClientSession
        Get
            ' GenerateReport and GetReportRecord refuse to send when this is Nothing;
            ' BuildReportPayload and ConvertReportRecord also read its Parameters for the protocol
            ' version and conversion flags.
            Return _session
        End Get
        Set(ByVal value As PRClientSession)
            _session = value
        End Set

    End Property

    ' Method for setting AdditionalConstraints
    Public Property AdditionalConstraints() As String
        Get
            ' Sent in request slot 29 only when the session's protocol version is v7_0 or above;
            ' below that the value is kept but not sent.
            Return _additionalConstraints
        End Get
        Set(ByVal value As String)
            _additionalConstraints = value
        End Set

    End Property

    ' Method for storing setting TransactionIdentifier
    Public Property TransactionIdentifier() As String
        Get
            ' Sent in slot 30 only from protocol v8_6; below that it is held but not sent.
            Return _transactionIdentifier
        End Get
        Set(ByVal value As String)
            _transactionIdentifier = value
        End Set

    End Property

#End Region

End Class
