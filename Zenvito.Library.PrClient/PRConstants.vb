' Holds the shared numeric bit-flag masks and single-character string codes for card checks,
' authorised and requested transaction types, data-entry fields, entry modes, forecourt prompts,
' print formatting and receipt options. Each bitmap group gives one bit per option, so callers
' build a mask with Or and test a single option with And. The TT_, DE_, CT_ and OI_ groups are
' plain codes compared by equality and cannot be combined. A group is marked only by its name
' prefix, and values in different groups overlap, so masks from different groups must not be
' mixed.
Option Strict On
Option Explicit On

''' <summary>
''' A Module with no access modifier is Friend, so these Public constants can be used unqualified by
''' any code in the same assembly but not from other assemblies.
''' </summary>
Module PRConstants

    Public Const FLD_ALL As String = "*"

    'credit card bitmap constants
    Public Const CC_BM_LUHN As Short = 1
    Public Const CC_BM_EXPIRY As Short = 2
    Public Const CC_BM_ISSUENUM As Short = 4
    Public Const CC_BM_FRAUD As Short = 8
    Public Const CC_BM_STARTDATE As Short = 16
    Public Const CC_BM_SVCCODE As Short = 32
    Public Const CC_BM_DIGIT14 As Short = 64
    Public Const CC_BM_HOTCARD As Short = 128
    Public Const CC_BM_CONSECUTIVE As Short = 256
    Public Const CC_BM_MULTIPLE As Short = 512

    'Authorised transaction type constants
    Public Const AT_BM_SALE As Short = 1
    Public Const AT_BM_SALEWCASH As Short = 2
    Public Const AT_BM_CASHADV As Short = 4
    Public Const AT_BM_PREAUTHSALE As Short = 8
    Public Const AT_BM_FINALSALE As Short = 16
    Public Const AT_BM_REFUND As Short = 32
    Public Const AT_BM_PREAUTHREFUND As Short = 64
    Public Const AT_BM_FINALREFUND As Short = 128
    Public Const AT_BM_CHEQUEAUTH As Short = 256
    ''' <summary>
    ''' Values from 65536 up exceed the Short limit of 32767, so they are Integer. Or-ing a Short
    ''' flag with one of these widens the result to Integer, and under Option Strict On, storing it
    ''' back in a Short needs an explicit CShort.
    ''' </summary>
    Public Const AT_BM_PAYMENT As Integer = 65536
    Public Const AT_BM_ACCOUNTVERIFICATION As Integer = 262144
    Public Const AT_BM_BALANCEENQUIRY As Integer = 1048576
    ''' <summary>
    ''' &amp;H10000000 is 2^28 and &amp;H20000000 is 2^29, the highest bits in this group.
    ''' </summary>
    Public Const AT_BM_PREAUTHPARTIAL As Integer = &H10000000 '268435456
    Public Const AT_BM_FINALSALEADVISE As Integer = &H20000000 '536870912

    'date field bitmap constants
    Public Const DF_BM_EXPIRYDATEOPT As Short = 1
    Public Const DF_BM_EXPIRYDATEMAND As Short = 2
    Public Const DF_BM_STARTDATEOPT As Short = 4
    Public Const DF_BM_STARTDATEMAND As Short = 8
    Public Const DF_BM_ISSUENOOPT As Short = 16
    Public Const DF_BM_ISSUENOMAND As Short = 32
    Public Const DF_BM_ISSUENUMBERLEN1 As Short = 64
    Public Const DF_BM_ISSUENUMBERLEN2 As Short = 128
    Public Const DF_BM_CVVOPT As Short = 256
    Public Const DF_BM_CVVMAND As Short = 512
    Public Const DF_BM_CVVLEN3 As Short = 1024
    Public Const DF_BM_CVVLEN4 As Short = 2048
    Public Const DF_BM_CVVLEN5 As Short = 4096
    Public Const DF_BM_CVVLEN6 As Short = 8192
    Public Const DF_BM_POSTCODEOPT As Short = 16384
    ''' <summary>
    ''' DF_BM_POSTCODEMAN is 32768, one past the Short range, so it and every later DF_BM_ value is
    ''' Integer; the group reaches 536870912, which is bit 29.
    ''' </summary>
    Public Const DF_BM_POSTCODEMAN As Integer = 32768
    Public Const DF_BM_ADDRNUMBEROPT As Integer = 65536
    Public Const DF_BM_ADDRNUMBERMAN As Integer = 131072
    Public Const DF_BM_REFTEXT1OPT As Integer = 262144
    Public Const DF_BM_REFTEXT1MAN As Integer = 524288
    Public Const DF_BM_REFTEXT1NUMERIC As Integer = 1048576
    Public Const DF_BM_REFTEXT2OPT As Integer = 2097152
    Public Const DF_BM_REFTEXT2MAN As Integer = 4194304
    Public Const DF_BM_REFTEXT2NUMERIC As Integer = 8388608
    Public Const DF_BM_REFTEXT3OPT As Integer = 16777216
    Public Const DF_BM_REFTEXT3MAN As Integer = 33554432
    Public Const DF_BM_REFTEXT3NUMERIC As Integer = 67108864
    Public Const DF_BM_REFTEXT4OPT As Integer = 134217728
    Public Const DF_BM_REFTEXT4MAN As Integer = 268435456
    Public Const DF_BM_REFTEXT4NUMERIC As Integer = 536870912

    ''' <summary>
    ''' EF_BM_ names similar fields to DF_BM_ but at different bit positions. For instance, CV2
    ''' mandatory is 2 here while DF_BM_CVVMAND is 512, so a mask built from one group cannot be
    ''' tested with the other.
    ''' </summary>
    Public Const EF_BM_CV2_OPTIONAL As Short = 1
    Public Const EF_BM_CV2_MANDATORY As Short = 2
    Public Const EF_BM_CV2_LEN3 As Short = 4
    Public Const EF_BM_CV2_LEN4 As Short = 8
    Public Const EF_BM_CV2_LEN5 As Short = 16
    Public Const EF_BM_CV2_LEN6 As Short = 32
    Public Const EF_BM_REPORTPOSTCODE_OPTIONAL As Short = 64
    Public Const EF_BM_REPORTPOSTCODE_MANDATORY As Short = 128
    Public Const EF_BM_AVSPOSTCODE_OPTIONAL As Short = 256
    Public Const EF_BM_AVSPOSTCODE_MANDATORY As Short = 512
    Public Const EF_BM_ADDRESSNUMBER_OPTIONAL As Short = 1024
    Public Const EF_BM_ADDRESSNUMBER_MANDATORY As Short = 2048
    Public Const EF_BM_REFTEXT1_OPTIONAL As Short = 4096
    Public Const EF_BM_REFTEXT1_MANDATORY As Short = 8192
    Public Const EF_BM_REFTEXT1_NUMERIC As Short = 16384
    Public Const EF_BM_REFTEXT2_OPTIONAL As Integer = 32768
    Public Const EF_BM_REFTEXT2_MANDATORY As Integer = 65536
    Public Const EF_BM_REFTEXT2_NUMERIC As Integer = 131072
    Public Const EF_BM_REFTEXT3_OPTIONAL As Integer = 262144
    Public Const EF_BM_REFTEXT3_MANDATORY As Integer = 524288
    Public Const EF_BM_REFTEXT3_NUMERIC As Integer = 1048576
    ''' <summary>
    ''' The REFTEXT4 flags start at 4194304 (bit 22); bit 21, which is 2097152, has no constant in
    ''' this group.
    ''' </summary>
    Public Const EF_BM_REFTEXT4_OPTIONAL As Integer = 4194304
    Public Const EF_BM_REFTEXT4_MANDATORY As Integer = 8388608
    Public Const EF_BM_REFTEXT4_NUMERIC As Integer = 16777216


    'Data entry mode bit flags
    Public Const DE_BM_KEYED As Short = 1
    Public Const DE_BM_SWIPED As Short = 2
    Public Const DE_BM_DIPPED As Short = 4
    Public Const DE_BM_NONE As Short = 8
    Public Const DE_BM_TAPPED As Short = 16

    'transaction modifier constants
    Public Const TM_BM_CUSTPRESENT As Short = 1
    Public Const TM_BM_MAILORDER As Short = 2
    Public Const TM_BM_ECOMMERCE As Short = 4
    Public Const TM_BM_CONTINUOUSAUTH As Short = 8

    'transaction type bit flags
    Public Const TT_BM_SALE As Short = 1
    Public Const TT_BM_SALEWCASH As Short = 2
    Public Const TT_BM_CASHADV As Short = 4
    Public Const TT_BM_PREAUTHSALE As Short = 8
    Public Const TT_BM_FINALSALE As Short = 16
    Public Const TT_BM_REFUND As Short = 32
    Public Const TT_BM_PREAUTHREFUND As Short = 64
    Public Const TT_BM_FINALREFUND As Short = 128
    Public Const TT_BM_CHEQUEAUTH As Short = 256
    Public Const TT_BM_XEDSALE As Short = 512
    Public Const TT_BM_XEDSALEWCASH As Short = 1024
    Public Const TT_BM_XEDCASHADV As Short = 2048
    Public Const TT_BM_XEDPREAUTHSALE As Short = 4096
    Public Const TT_BM_XEDREFUND As Short = 8192
    Public Const TT_BM_XEDPREAUTHREFUND As Short = 16384
    Public Const TT_BM_XEDCHEQUEAUTH As Integer = 32768
    Public Const TT_BM_PAYMENT As Integer = 65536
    Public Const TT_BM_XEDPAYMENT As Integer = 131072

    'price presentation bit flags
    Public Const PP_DF_LITRES As Short = 1
    Public Const PP_DF_QUANTITY As Short = 2
    Public Const PP_DF_VALUE As Short = 4

    'for the moment, I will retain the legacy string codes for the transaction type
    Public Const TT_SALE As String = "A"
    Public Const TT_SWC As String = "B"
    Public Const TT_CASHADV As String = "C"
    Public Const TT_PREAUTH As String = "D"
    Public Const TT_FINALSALE As String = "E"
    Public Const TT_REFUND As String = "F"
    Public Const TT_CHEQUEAUTH As String = "G"
    Public Const TT_PREAUTHREFUND As String = "N"
    Public Const TT_FINALREFUND As String = "O"
    Public Const TT_GRATUITY As String = "Q"
    Public Const TT_CANCELSALE As String = "H"
    Public Const TT_CANCELSALEWCASH As String = "I"
    Public Const TT_CANCELCASHADV As String = "J"
    Public Const TT_CANCELCHEQUEAUTH As String = "K"
    Public Const TT_CANCELREFUND As String = "L"
    Public Const TT_CANCELPREAUTHSALE As String = "M"
    Public Const TT_CANCELPREAUTHREFUND As String = "P"
    Public Const TT_PAYMENT As String = "Y"
    Public Const TT_CANCELPAYMENT As String = "Z"
    Public Const TT_PREAUTHPARTIAL As String = "!"
    Public Const TT_FINALSALEADVISE As String = "$"
    ''' <summary>
    ''' TT_CANCELPREAUTHPARTIAL uses the same letter M as TT_CANCELPREAUTHSALE, and
    ''' TT_CANCELFINALSALEADVISE the same H as TT_CANCELSALE. A received code therefore maps back to
    ''' either name, and a Select Case listing both only ever reaches the first matching branch.
    ''' </summary>
    Public Const TT_CANCELPREAUTHPARTIAL As String = "M"
    Public Const TT_CANCELFINALSALEADVISE As String = "H"
    Public Const TT_ACCOUNTVERIFICATION As String = "V"

    'this will change as parameters
    Public Const DE_KEYED As String = "K"
    Public Const DE_SWIPED As String = "S"
    Public Const DE_DIPPED As String = "D"
    Public Const DE_TAPPED As String = "C"
    Public Const DE_NONE As String = "N"

    ''' <summary>
    ''' CT_ values 0 to 3 are sequential codes, not bit flags. CT_AUTHORISE is 0, so testing it with
    ''' And always gives 0; compare with = instead.
    ''' </summary>
    Public Const CT_ONHOLD As Short = 3
    Public Const CT_AUTHORISE As Short = 0
    Public Const CT_DECLINE As Short = 1
    Public Const CT_CANCEL As Short = 2


    ''' <summary>
    ''' OI_ is a two-valued code, 0 or 1, compared by equality.
    ''' </summary>
    Public Const OI_LOCAL As Short = 0
    Public Const OI_ONLINE As Short = 1

    'Forecourt
    '---------
    'Date field bitmap constants
    Public Const PDF_BM_EXPIRYDATEOPT As Long = 1
    Public Const PDF_BM_EXPIRYDATEMAND As Long = 2
    Public Const PDF_BM_STARTDATEOPT As Long = 4
    Public Const PDF_BM_STARTDATEMAND As Long = 8
    Public Const PDF_BM_REGCHECKOPT As Long = 16
    Public Const PDF_BM_REGCHECKMAND As Long = 32
    Public Const PDF_BM_ODOMETERREADINGOPT As Long = 64
    Public Const PDF_BM_ODOMETERREADINGMAND As Long = 128
    Public Const PDF_BM_ODOMETERMILES As Long = 256
    Public Const PDF_BM_ODOMETERKILOMETERS As Long = 512
    Public Const PDF_BM_PINOPT As Long = 1024
    Public Const PDF_BM_PINMAND As Long = 2048
    Public Const PDF_BM_PRODUCTRESTRICTOPT As Long = 4096
    Public Const PDF_BM_PRODUCTRESTRICTMAND As Long = 8192
    Public Const PDF_BM_DRIVERCODEOPT As Long = 16384
    Public Const PDF_BM_INTERCARDMAND As Long = 32768
    Public Const PDF_BM_VEHICLECODEOPT As Long = 65536
    Public Const PDF_BM_IDCARDVALIDMAND As Long = 131072
    Public Const PDF_BM_IDCARDTEXTOPT As Long = 262144
    Public Const PDF_BM_IDCARDTEXTMAND As Long = 524288
    Public Const PDF_BM_REFTEXT1OPT As Long = 1048576
    Public Const PDF_BM_REFTEXT1MAND As Long = 2097152
    Public Const PDF_BM_REFTEXT1NUMERIC As Long = 4194304
    Public Const PDF_BM_VEHICLECODEMAND As Long = 8388608
    Public Const PDF_BM_DRIVERCODEMAND As Long = 16777216
    Public Const PDF_BM_UNENCRYPTEDIDMAND As Long = 33554432
    Public Const PDF_BM_HOURSRUNOPT As Long = 67108864
    Public Const PDF_BM_HOURSRUNMAND As Long = 134217728
    Public Const PDF_BM_PRODUCTVALIDATIONOPT As Long = 268435456
    Public Const PDF_BM_PRODUCTVALIDATIONMAND As Long = 536870912
    ''' <summary>
    ''' PDF_BM_SUPPLEMENTARYIDOPT is 2^30 and the next flag is 2^32, so bit 31 (2147483648) has no
    ''' constant in this group.
    ''' </summary>
    Public Const PDF_BM_SUPPLEMENTARYIDOPT As Long = 1073741824
    Public Const PDF_BM_SUPPLEMENTARYIDMAND As Long = 4294967296
    Public Const PDF_BM_CLIENTREFERENCEMAND As Long = 8589934592
    Public Const PDF_BM_ADDITIONALINFOMAND As Long = 17179869184
    Public Const PDF_BM_DELIVERYNOTEMAND As Long = 34359738368
    Public Const PDF_BM_WORKORDERMAND As Long = 68719476736
    Public Const PDF_BM_DRIVERCODELONGFORMATMAND As Long = 137438953472
    Public Const PDF_BM_VEHICLECODELONGFORMATMAND As Long = 274877906944


    'Print formatting bitmaps
    Public Const FP_BM_REGISTRATION As Integer = 1
    Public Const FP_BM_MILEAGE As Integer = 2
    Public Const FP_BM_IDENTITY As Integer = 4
    Public Const FP_BM_BUNKERCARD As Integer = 8
    Public Const FP_BM_PRINTBUNKERTOTAL As Integer = 64
    Public Const FP_BM_LOCALACCOUNT As Integer = 128
    Public Const FP_BM_INTERCHANGEDDESIGNATOR As Integer = 256

    Public Const FP_BM_VEHICLECODE As Integer = 2048
    Public Const FP_BM_DRIVERCODE As Integer = 4096
    Public Const FP_BM_DRIVERCODEOPT As Integer = 8192

    Public Const FP_BM_CLIENTREFERENCE As Integer = 32768
    Public Const FP_BM_ADDITIONALINFO As Integer = 65536
    Public Const FP_BM_DELIVERYNOTE As Integer = 131072

    ''' <summary>
    ''' RD_BM_ flags use bits 0 to 2 and combine with Or; for example, excluding both headers gives
    ''' 3.
    ''' </summary>
    Public Const RD_BM_EXCLUDEMERCHANTHEADER As Integer = 1
    Public Const RD_BM_EXCLUDECUSTOMERHEADER As Integer = 2
    Public Const RD_BM_DUPLICATERECEIPT As Integer = 4
End Module
