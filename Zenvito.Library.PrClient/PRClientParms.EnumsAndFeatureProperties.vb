' Defines the enumerations that give the client parameter settings their numeric meanings, and
' exposes each setting as a property over a private field, so callers configure the object by
' assignment and other code reads the same values back. Almost every accessor passes the value
' straight through, with no validation, range check or Nothing check. The exceptions are the
' Long-typed setters, which narrow through CInt and so reject values outside the Int32 range,
' lMaxSmProtocolVersion, which creates a default on first read, and GratuityPromptType, which
' derives a numeric code from the text held by GratuityPromptTypeOption. Those two gratuity
' properties share one field, so the option text must be assigned before the code is read.
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.TransactionData

Partial Public Class PRClientParms
#Region "Enums"

    ''' <summary>
    ''' The values are explicit and not contiguous (0, 1, 3, 5), so code must compare against the
    ''' members rather than assume a sequence. GratuityPromptType returns these numbers as decimal
    ''' text, for example "3" for PREAUTH_GRATUITY_WITH_PERCENT. The last member's spelling is used
    ''' as it stands.
    ''' </summary>
    Public Enum GRATUITY_PROMPT_TYPE_OPTION
        PREAUTH_NO_GRATUITY = 0
        PREAUTH_GRATUITY = 1
        PREAUTH_GRATUITY_WITH_PERCENT = 3
        PREAUTH_GARTUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT = 5
    End Enum

    ''' <summary>
    ''' The explicit values 0 to 2 keep their meaning even if the members are reordered. lE2EEMode
    ''' stores one of them, and its setter accepts any integer cast to this type without checking it
    ''' against the list.
    ''' </summary>
    Public Enum PRPARMS_E2EEMODE
        PRPARMS_E2EE_DISABLED = 0
        PRPARMS_E2EE_PRINTPANINOFFLINEMODE = 1
        PRPARMS_E2EE_DONTPRINTPANINOFFLINEMODE = 2
    End Enum

    ''' <summary>
    ''' No values are given, so the members take 0 to 3 in declaration order; inserting a member in
    ''' the middle would shift the numbers of the members after it.
    ''' </summary>
    Public Enum PRPARMS_ENCRYPTION
        PRPARMS_EC_NONE
        PRPARMS_EC_LEVEL1
        PRPARMS_EC_LEVEL2
        PRPARMS_EC_LEVEL3
    End Enum

    ''' <summary>
    ''' The members take the implicit values 0, 1 and 2 in declaration order, so their order must
    ''' not change if these numbers are stored or exchanged anywhere.
    ''' </summary>
    Public Enum PRPARMS_SMCONNECTIONMODE
        PRPARMS_CM_DISCONNECTAFTERRESPONSE
        PRPARMS_CM_DISCONNECTAFTERCARDENQORAUTH
        PRPARMS_CM_MAINTAINCONNECTION
    End Enum

    ''' <summary>
    ''' The values are explicit and 2 is skipped, so the defined set is 0, 1, 3 and 4.
    ''' lSmartManagerOperatingMode will still store CType(2, PRPARMS_OPERATINGMODE), which then
    ''' matches no named member.
    ''' </summary>
    Public Enum PRPARMS_OPERATINGMODE
        PRPARMS_OM_TCPIPCOMMS = 0
        PRPARMS_OM_SERIALCOMMS = 1
        PRPARMS_OM_IPTOSERIALCOMMS = 3
        PRPARMS_OM_TLSTCPIPCOMMS = 4
    End Enum

    ''' <summary>
    ''' The members take the implicit values 0, 1 and 2. lLocalPrivReceiptInfoLookup holds one of
    ''' them.
    ''' </summary>
    Public Enum PRPARMS_LOCALPRIVILEGE
        PRPARMS_LP_NONE
        PRPARMS_LP_SELF
        PRPARMS_LP_ALL
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two, so several can be combined with Or into
    ''' lLoggingBitmap and tested with And. For example, PRPARMS_LB_TRANSINFO Or
    ''' PRPARMS_LB_CONNECTION gives 1 + 8 = 9, and 9 And PRPARMS_LB_TRAFFIC is 0, so traffic logging
    ''' is off.
    ''' </summary>
    Public Enum PRPARMS_LOGBITMAP
        PRPARMS_LB_TRANSINFO = 1
        PRPARMS_LB_SUCCESSFULLOGINLOGOUT = 2
        PRPARMS_LB_DLLVERSIONINFO = 4
        PRPARMS_LB_CONNECTION = 8
        PRPARMS_LB_TRAFFIC = 16
    End Enum

    ' -----------------------------------------------------------------------
    ' Enumerations for the PromptOnTill configurable items
    ' -----------------------------------------------------------------------
    ''' <summary>
    ''' Bitmap values for the options on the prompt-on-till form
    ''' </summary>
    Public Enum GETDATA_ENTRYPLACE
        ''' <summary>
        ''' Each member is a single bit, from 1 to 16384, covering bits 0 to 14. Any combination is
        ''' therefore at most 32767 and fits in the Int32 range that lPromptOnTillBitmap's setter
        ''' enforces. For example, POSTCODE plus CV2 is 1 + 32 = 33.
        ''' </summary>
        PROMPTONTILL_POSTCODE = 1
        PROMPTONTILL_ADDRESSDIGITS = 2
        PROMPTONTILL_MILEAGE = 4
        PROMPTONTILL_REGISTRATION = 8
        PROMPTONTILL_EXPIRYDATE = 16
        PROMPTONTILL_CV2 = 32
        PROMPTONTILL_ISSUENUMBER = 64
        PROMPTONTILL_STARTDATE = 128
        PROMPTONTILL_SUPPLEMENTARYID = 256
        PROMPTONTILL_VEHICLECODE = 512
        PROMPTONTILL_DRIVERCODE = 1024
        PROMPTONTILL_CLIENTREFERENCE = 2048
        PROMPTONTILL_ADDITIONALINFO = 4096
        PROMPTONTILL_UNENCRYPTEDID = 8192
        PROMPTONTILL_WORKORDER = 16384

    End Enum


#End Region

    ' private data for the properties

    ' path to status file
    ' indicate whether to write to status file or not

    ' Offline options

    ' Termination timeout

    ' Timeout for topups and giftcard admins

    ' confirmation file locations

    ' enable making confirms locally

    ' save confirms for declines

    ' make encrypted messages

    ' archive log file or not

    ' operating mode (SerialComms, Ethernet, IPToSerial)
    ' com port for SERIAL operation (1 = COM1 etc.)
    ' Baud Rate (300, 1200, 2400, 9600 etc.)
    ' Parity ("None", "Odd", "Even", "Mark", "Space")
    ' Data bits (7 or 8)
    ' Stop bit (1, 1.5 or 2)
    ' Flow control ("None", "XonXoff", "RTS/CTS", "DtrDsr")

    ' mobile phone topup stuff

    ' flag if solidus {/} used or not

    ' default RSA key size

    ' path to fuel config file

    ' variable to enable fuel processing

    ' sets error codes from MT90 transactions that check to be run against

    ' time to wait for card data

    ' ignore certain conditions applicable for a commercial site
    '  So it avoids unnecessary checks and unnecessary implementations which are not applicable to commercial outlets

    ' if true sets settlementNotByAuth flag in the settlement request

    ' time to wait for card data

    ' listener read timeout

    ' Flag for StandIn check at authtime

    ' flag to enable encryption of PAN from Pinpad



    ' Offline feature: Allow to store Confirm locally on PED

    ' Logging function enable

    ' Protocol version to use in Payment Server communication 
    ' Protocol version to use in SmartManager communication

    ' If True and a contactless card is presented do the refunds contactlessly

    ' Check if do the notifyconfirm or not

    ' Payment fuel protocol timeout

    ' Promt on till settings

    ' Store whether to use the auth packet or store packet for fuel

    ' Chip and Swipe mode

    ' Information for suspended sales and fuel

    ' Use server side fuel processing

    ' get manual cash refund to generate ped beep

    ' Use two byte header

    ' Highest protocol version used by Smartmanager xml message

    ' Timeout for terminal instruction 

    ' transaction error message that is displayed to the customer.

    ' Gratuity Prompt

    ' Gratuity Additional Text

    ' Gratuity prompt fee

    ' Gratuity Max Amount

    ' Gratuity Request status

    ' Contactless pre auth allowed

    ' Donation Request Status

    ' Donation Prompt timeout

    ' Donation Accepted or Not

    ' flag  to use the protocol version configured in back office option 

    Public Property lReceiptInfoTimeout() As Int32
        Get
            Return m_lReceiptInfoTimeout
        End Get
        Set(ByVal value As Int32)
            m_lReceiptInfoTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Stores a PRPARMS_LOCALPRIVILEGE value (NONE 0, SELF 1, ALL 2) exactly as assigned; an
    ''' undefined integer cast to the enum is kept as well.
    ''' </summary>
    Public Property lLocalPrivReceiptInfoLookup() As PRPARMS_LOCALPRIVILEGE
        Get
            Return m_lLocalPrivReceiptInfoLookup
        End Get
        Set(ByVal value As PRPARMS_LOCALPRIVILEGE)
            m_lLocalPrivReceiptInfoLookup = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other file-location properties, this stores the path text exactly as given. Nothing
    ''' here checks that the path exists, normalises it or rejects Nothing or an empty string, so
    ''' the code that later uses the path sees exactly what was assigned.
    ''' </summary>
    Public Property strStatusFileLocation() As String
        Get
            Return m_strStatusFileLocation
        End Get
        Set(ByVal value As String)
            m_strStatusFileLocation = value
        End Set
    End Property

    Public Property bWriteToStatusFile() As Boolean
        Get
            Return m_bWriteToStatusFile
        End Get
        Set(ByVal value As Boolean)
            m_bWriteToStatusFile = value
        End Set
    End Property

    Public Property bOfflineModeEnabled() As Boolean
        Get
            Return m_bOfflineModeEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bOfflineModeEnabled = value
        End Set
    End Property

    Public Property strOfflineConfigFileLocation() As String
        Get
            Return m_strOfflineConfigFileLocation
        End Get
        Set(ByVal value As String)
            m_strOfflineConfigFileLocation = value
        End Set
    End Property

    Public Property strOfflineTransFileLocation() As String
        Get
            Return m_strOfflineTransFileLocation
        End Get
        Set(ByVal value As String)
            m_strOfflineTransFileLocation = value
        End Set
    End Property

    Public Property strOfflineBackupTransFileLocation() As String
        Get
            Return m_strOfflineBackupTransFileLocation
        End Get
        Set(ByVal value As String)
            m_strOfflineBackupTransFileLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Only a flag is held here; the key location it would pair with is the separate
    ''' strEncryptionKeyFileLocation property.
    ''' </summary>
    Public Property bOfflineEncryptTransFile() As Boolean
        Get
            Return m_bOfflineEncryptTransFile
        End Get
        Set(ByVal value As Boolean)
            m_bOfflineEncryptTransFile = value
        End Set
    End Property

    Public Property lPetrolProductEnquiryTimeout() As Int32
        Get
            Return m_lPetrolProductEnquiryTimeout
        End Get
        Set(ByVal value As Int32)
            m_lPetrolProductEnquiryTimeout = value
        End Set
    End Property

    Public Property lPetrolPriceLookupTimeout() As Int32
        Get
            Return m_lPetrolPriceLookupTimeout
        End Get
        Set(ByVal value As Int32)
            m_lPetrolPriceLookupTimeout = value
        End Set
    End Property

    Public Property lSmartManagerReaderIndex() As Int32
        Get
            Return m_lSmartManagerReaderIndex
        End Get
        Set(ByVal value As Int32)
            m_lSmartManagerReaderIndex = value
        End Set
    End Property

    Public Property lLimitsEnquiryTimeout() As Int32
        Get
            Return m_lLimitsEnquiryTimeout
        End Get
        Set(ByVal value As Int32)
            m_lLimitsEnquiryTimeout = value
        End Set
    End Property

    Public Property lCardReaderStatusTimeout() As Int32
        Get
            Return m_lCardReaderStatusTimeout
        End Get
        Set(ByVal value As Int32)
            m_lCardReaderStatusTimeout = value
        End Set
    End Property

    Public Property bOfflineAutoAskForChip() As Boolean
        Get
            Return m_bOfflineAutoAskForChip
        End Get
        Set(ByVal value As Boolean)
            m_bOfflineAutoAskForChip = value
        End Set
    End Property

    Public Property bOfflineConfigFilePerClient() As Boolean
        Get
            Return m_bOfflineConfigFilePerClient
        End Get
        Set(ByVal value As Boolean)
            m_bOfflineConfigFilePerClient = value
        End Set
    End Property

    Public Property bOfflineCardEnquiry() As Boolean
        Get
            Return m_bOfflineCardEnquiry
        End Get
        Set(ByVal value As Boolean)
            m_bOfflineCardEnquiry = value
        End Set
    End Property

    Public Property lConfirmTransTimeout() As Int32
        Get
            Return m_lConfirmTransTimeout
        End Get
        Set(ByVal value As Int32)
            m_lConfirmTransTimeout = value
        End Set
    End Property

    Public Property bOfflineConfirmTransaction() As Boolean
        Get
            Return m_bOfflineConfirmTransaction
        End Get
        Set(ByVal value As Boolean)
            m_bOfflineConfirmTransaction = value
        End Set
    End Property

    Public Property bLogCardReaderStatusPackets() As Boolean
        Get
            Return m_bLogCardReaderStatusPackets
        End Get
        Set(ByVal value As Boolean)
            m_bLogCardReaderStatusPackets = value
        End Set
    End Property

    Public Property lTerminateServerTimeout() As Int32
        Get
            Return m_lTerminateServerTimeout
        End Get
        Set(ByVal value As Int32)
            m_lTerminateServerTimeout = value
        End Set
    End Property

    Public Property strConfigFileLocation() As String
        Get
            Return m_strConfigFileLocation
        End Get
        Set(ByVal value As String)
            m_strConfigFileLocation = value
        End Set
    End Property

    Public Property strConfigFileName() As String
        Get
            Return m_strConfigFileName
        End Get
        Set(ByVal value As String)
            m_strConfigFileName = value
        End Set
    End Property

    ''' <summary>
    ''' A plain flag with no side effect; assigning it does not touch any socket itself, it only
    ''' changes what later readers see.
    ''' </summary>
    Public Property bBlockedSocket() As Boolean
        Get
            Return m_bBlockedSocket
        End Get
        Set(ByVal value As Boolean)
            m_bBlockedSocket = value
        End Set
    End Property

    Public Property lGiftCardAdminTimeout() As Int32
        Get
            Return m_lGiftCardAdminTimeout
        End Get
        Set(ByVal value As Int32)
            m_lGiftCardAdminTimeout = value
        End Set
    End Property

    Public Property strConfirmFileLocation() As String
        Get
            Return m_strConfirmFileLocation
        End Get
        Set(ByVal value As String)
            m_strConfirmFileLocation = value
        End Set
    End Property

    Public Property strBackupConfirmFileLocation() As String
        Get
            Return m_strBackupConfirmFileLocation
        End Get
        Set(ByVal value As String)
            m_strBackupConfirmFileLocation = value
        End Set
    End Property

    Public Property bLocalConfirmEnabled() As Boolean
        Get
            Return m_bLocalConfirmEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bLocalConfirmEnabled = value
        End Set
    End Property

    Public Property bSaveConfirmsForDeclines() As Boolean
        Get
            Return m_bSaveConfirmsForDeclines
        End Get
        Set(ByVal value As Boolean)
            m_bSaveConfirmsForDeclines = value
        End Set
    End Property

    Public Property bMakeSecure() As Boolean
        Get
            Return m_bMakeSecure
        End Get
        Set(ByVal value As Boolean)
            m_bMakeSecure = value
        End Set
    End Property

    Public Property strEncryptionKeyFileLocation() As String
        Get
            Return m_strEncryptionKeyFileLocation
        End Get
        Set(ByVal value As String)
            m_strEncryptionKeyFileLocation = value
        End Set
    End Property

    Public Property bArchiveLogFile() As Boolean
        Get
            Return m_bArchiveLogFile
        End Get
        Set(ByVal value As Boolean)
            m_bArchiveLogFile = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a PRPARMS_OPERATINGMODE value that selects between the serial settings below and the
    ''' TCP/IP variants. The setter does not reject undefined numbers such as 2.
    ''' </summary>
    Public Property lSmartManagerOperatingMode() As PRPARMS_OPERATINGMODE
        Get
            Return m_lSmartManagerOperatingMode
        End Get
        Set(ByVal value As PRPARMS_OPERATINGMODE)
            m_lSmartManagerOperatingMode = value
        End Set
    End Property

    ''' <summary>
    ''' Int16 range applies, so a port number above 32767 cannot be assigned without an overflow at
    ''' the caller's conversion.
    ''' </summary>
    Public Property iSmartManagerComPort() As Int16
        Get
            Return m_iSmartManagerComPort
        End Get
        Set(ByVal value As Int16)
            m_iSmartManagerComPort = value
        End Set
    End Property

    Public Property lSmartManagerBaudRate() As Int32
        Get
            Return m_lSmartManagerBaudRate
        End Get
        Set(ByVal value As Int32)
            m_lSmartManagerBaudRate = value
        End Set
    End Property

    Public Property strSmartManagerParity() As String
        Get
            Return m_strSmartManagerParity
        End Get
        Set(ByVal value As String)
            m_strSmartManagerParity = value
        End Set
    End Property

    Public Property iSmartManagerDatabits() As Int16
        Get
            Return m_iSmartManagerDatabits
        End Get
        Set(ByVal value As Int16)
            m_iSmartManagerDatabits = value
        End Set
    End Property

    ''' <summary>
    ''' Held as Double so the fractional setting 1.5 can be represented; 1, 1.5 and 2 are all exact
    ''' in binary floating point, so equality tests against them behave exactly.
    ''' </summary>
    Public Property dSmartManagerStopbit() As Double
        Get
            Return m_dSmartManagerStopBit
        End Get
        Set(ByVal value As Double)
            m_dSmartManagerStopBit = value
        End Set
    End Property

    Public Property iSmartManagerFlowControl() As Int16
        Get
            Return m_iSmartManagerFlowControl
        End Get
        Set(ByVal value As Int16)
            m_iSmartManagerFlowControl = value
        End Set
    End Property

    Public Property lTopupEnquiryTimeout() As Int32
        Get
            Return m_lTopupEnquiryTimeout
        End Get
        Set(ByVal value As Int32)
            m_lTopupEnquiryTimeout = value
        End Set
    End Property

    Public Property lTopupAuthTimeout() As Int32
        Get
            Return m_lTopupAuthTimeout
        End Get
        Set(ByVal value As Int32)
            m_lTopupAuthTimeout = value
        End Set
    End Property

    Public Property bExternalSwipe() As Boolean
        Get
            Return m_bExternalSwipe
        End Get
        Set(ByVal value As Boolean)
            m_bExternalSwipe = value
        End Set
    End Property

    ''' <summary>
    ''' The key size is stored unchecked, so zero, a negative number or an unusual size is accepted
    ''' here and only matters to the code that generates keys.
    ''' </summary>
    Public Property lDefaultRsaKeySize() As Int32
        Get
            Return m_lDefaultRsaKeySize
        End Get
        Set(ByVal value As Int32)
            m_lDefaultRsaKeySize = value
        End Set
    End Property

    Public Property strFuelConfigFileLocation() As String
        Get
            Return m_strFuelConfigFileLocation
        End Get
        Set(ByVal value As String)
            m_strFuelConfigFileLocation = value
        End Set
    End Property

    Public Property bFuelProcessingEnabled() As Boolean
        Get
            Return m_bFuelProcessingEnabled
        End Get
        Set(ByVal value As Boolean)
            m_bFuelProcessingEnabled = value
        End Set
    End Property

    Public Property strReceiptInfoErrorCodes() As String
        Get
            Return m_strReceiptInfoErrorCodes
        End Get
        Set(ByVal value As String)
            m_strReceiptInfoErrorCodes = value
        End Set
    End Property

    ''' <summary>
    ''' This timeout and the other Int64 properties store the full 64-bit value without narrowing,
    ''' unlike the Long-typed properties further down whose setters pass through CInt.
    ''' </summary>
    Public Property lTfsTimeout() As Int64
        Get
            Return m_lTfsTimeout
        End Get
        Set(ByVal value As Int64)
            m_lTfsTimeout = value
        End Set
    End Property

    Public Property bIgnoreFuelChecks() As Boolean
        Get
            Return m_bIgnoreFuelChecks
        End Get
        Set(ByVal value As Boolean)
            m_bIgnoreFuelChecks = value
        End Set
    End Property

    Public Property bUseConfiguredPRProtocolVersion() As Boolean
        Get
            Return m_bUseConfiguredPRProtocolVersion
        End Get
        Set(ByVal value As Boolean)
            m_bUseConfiguredPRProtocolVersion = value
        End Set
    End Property

    Public Property bSettlementNotByPayRouter() As Boolean
        Get
            Return m_bSettlementNotByPayRouter
        End Get
        Set(ByVal value As Boolean)
            m_bSettlementNotByPayRouter = value
        End Set
    End Property

    Public Property lCardTokenTimeout() As Int64
        Get
            Return m_lCardTokenTimeout
        End Get
        Set(ByVal value As Int64)
            m_lCardTokenTimeout = value
        End Set
    End Property

    Public Property lMaxReadTimeout() As Int64
        Get
            Return m_lMaxReadTimeout
        End Get
        Set(ByVal value As Int64)
            m_lMaxReadTimeout = value
        End Set
    End Property

    Public Property bStandInCheck() As Boolean
        Get
            Return m_bStandInCheck
        End Get
        Set(ByVal value As Boolean)
            m_bStandInCheck = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a PRPARMS_E2EEMODE value, where 0 is disabled and 1 and 2 differ in whether the PAN is
    ''' printed in offline mode; any other integer cast to the enum is stored unchanged.
    ''' </summary>
    Public Property lE2EEMode() As PRPARMS_E2EEMODE
        Get
            Return m_lE2EEMode
        End Get
        Set(ByVal value As PRPARMS_E2EEMODE)
            m_lE2EEMode = value
        End Set
    End Property

    Public Property bStoreOfflineTxsOnPed() As Boolean
        Get
            Return m_bStoreOfflineTxsOnPed
        End Get
        Set(ByVal value As Boolean)
            m_bStoreOfflineTxsOnPed = value
        End Set
    End Property

    ''' <summary>
    ''' The getter widens to Long, but the setter narrows through CInt. A value above 2147483647,
    ''' such as 2147483648, throws OverflowException and leaves the previous bitmap in place.
    ''' Combine PRPARMS_LOGBITMAP flags with Or before assigning; all five together give 31.
    ''' </summary>
    Public Property lLoggingBitmap() As Long
        Get
            Return m_lLoggingBitmap
        End Get
        Set(ByVal value As Long)
            m_lLoggingBitmap = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Unlike lMaxSmProtocolVersion, this getter and the lSmProtocolVersion getter supply no
    ''' default, so each returns whatever was last assigned, including Nothing.
    ''' </summary>
    Public Property lPrProtocolVersion() As ProtocolVersion
        Get
            Return m_lPrProtocolVersion
        End Get
        Set(ByVal value As ProtocolVersion)
            m_lPrProtocolVersion = value
        End Set
    End Property

    Public Property lSmProtocolVersion() As ProtocolVersion
        Get
            Return m_lSmProtocolVersion
        End Get
        Set(ByVal value As ProtocolVersion)
            m_lSmProtocolVersion = value
        End Set
    End Property

    Public Property bSaveConfirmsForReferrals() As Boolean
        Get
            Return m_bSaveConfirmsForReferrals
        End Get
        Set(ByVal value As Boolean)
            m_bSaveConfirmsForReferrals = value
        End Set
    End Property

    Public Property bAutomaticDcc() As Boolean
        Get
            Return m_bAutomaticDcc
        End Get
        Set(ByVal value As Boolean)
            m_bAutomaticDcc = value
        End Set
    End Property

    Public Property bNotifyConfirm() As Boolean
        Get
            Return m_bNotifyConfirm
        End Get
        Set(ByVal value As Boolean)
            m_bNotifyConfirm = value
        End Set
    End Property

    Public Property bContactlessRefunds() As Boolean
        Get
            Return m_bContactlessRefunds
        End Get
        Set(ByVal value As Boolean)
            m_bContactlessRefunds = value
        End Set
    End Property

    ''' <summary>
    ''' Although the property is Long, CInt limits the stored value to the Int32 range, so
    ''' 3000000000 throws OverflowException instead of being stored. Callers that need a larger
    ''' timeout must use one of the Int64 properties instead.
    ''' </summary>
    Public Property lPaymentTimeout() As Long
        Get
            Return m_lPaymentTimeout
        End Get
        Set(ByVal value As Long)
            m_lPaymentTimeout = CInt(value)
        End Set
    End Property

    ''' <summary>
    ''' Holds an Or-combination of GETDATA_ENTRYPLACE flags; test a single field with And, for
    ''' example (lPromptOnTillBitmap And PROMPTONTILL_CV2) &lt;&gt; 0. All fifteen flags set gives
    ''' 32767, which passes CInt, but a value beyond the Int32 range throws OverflowException.
    ''' </summary>
    Public Property lPromptOnTillBitmap() As Long
        Get
            Return m_lPromptOnTillBitmap
        End Get
        Set(ByVal value As Long)
            m_lPromptOnTillBitmap = CInt(value)
        End Set
    End Property

    Public Property lChipSwipeMode() As Long
        Get
            Return m_lChipSwipeMode
        End Get
        Set(ByVal value As Long)
            ' CInt narrows the Long to the Int32 range; an out-of-range value throws
            ' OverflowException before the assignment happens, so the old mode is kept.
            m_lChipSwipeMode = CInt(value)
        End Set
    End Property

    Public Property bUseAuthPacketForFuel() As Boolean
        Get
            Return m_bUseAuthPacketForFuel
        End Get
        Set(ByVal value As Boolean)
            m_bUseAuthPacketForFuel = value
        End Set
    End Property

    Public Property lBarcodeInterval() As Long
        Get
            Return m_lBarcodeInterval
        End Get
        Set(ByVal value As Long)
            ' Same narrowing as the other Long setters: values outside the Int32 range throw
            ' OverflowException instead of being truncated.
            m_lBarcodeInterval = CInt(value)
        End Set
    End Property

    Public Property lUpdateWindow() As Long
        Get
            Return m_lUpdateWindow
        End Get
        Set(ByVal value As Long)
            ' CInt applies the Int32 range check here too, so a window of 2147483648 or more
            ' cannot be stored.
            m_lUpdateWindow = CInt(value)
        End Set
    End Property

    Public Property lLastupdateTime() As Long
        Get
            Return m_lLastupdateTime
        End Get
        Set(ByVal value As Long)
            ' The time value passes through CInt, so anything outside the Int32 range throws
            ' OverflowException; a caller holding a 64-bit time value must bring it into that
            ' range before assigning.
            m_lLastupdateTime = CInt(value)
        End Set
    End Property

    Public Property bServerSideFuelProcessingEnabled() As Boolean
        Get
            Return m_bServerSideFuelProcessing
        End Get
        Set(ByVal value As Boolean)
            m_bServerSideFuelProcessing = value
        End Set
    End Property

    Public Property bPedBeep() As Boolean
        Get
            Return m_bPedBeep
        End Get
        Set(ByVal value As Boolean)
            m_bPedBeep = value
        End Set
    End Property

    Public Property bIncludeTwoByteHeader() As Boolean
        Get
            Return m_bIncludeTwoByteHeader
        End Get
        Set(ByVal value As Boolean)
            m_bIncludeTwoByteHeader = value
        End Set
    End Property

    Public Property lMaxSmProtocolVersion() As ProtocolVersion
        Get
            ' The default is created lazily on the first read while the field is Nothing, then
            ' stored, so later reads return the same instance. Assigning Nothing through the
            ' setter makes the next read create a fresh "9.6" default again.
            If m_lMaxSmProtocolVersion Is Nothing Then
                m_lMaxSmProtocolVersion = New ProtocolVersion("9.6")
            End If
            Return m_lMaxSmProtocolVersion
        End Get
        Set(ByVal value As ProtocolVersion)
            m_lMaxSmProtocolVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Integer-typed, so the value is stored directly with no CInt narrowing. The property name is
    ''' used as it stands.
    ''' </summary>
    Public Property lTerminalInstrctionTimeOut() As Integer
        Get
            Return m_terminalInstructionTimeOut
        End Get
        Set(ByVal value As Integer)
            m_terminalInstructionTimeOut = value
        End Set
    End Property

    ''' <summary>
    ''' The message text is stored as given; an empty string or Nothing is accepted.
    ''' </summary>
    Public Property RemoveCardTransErrorMessage() As String
        Get
            Return m_strRemoveCardTransErrorMessage
        End Get
        Set(ByVal value As String)
            m_strRemoveCardTransErrorMessage = value
        End Set
    End Property

    ''' <summary>
    ''' The property is read-only and is derived on each read from the text last assigned to
    ''' GratuityPromptTypeOption. That text is matched against the class's option-text constants and
    ''' mapped to the matching GRATUITY_PROMPT_TYPE_OPTION number, rendered as a string.
    ''' </summary>
    Public ReadOnly Property GratuityPromptType() As String
        Get
            ' An empty option and any unrecognised text both fall to PREAUTH_NO_GRATUITY, so the
            ' result is "0" unless the text equals one of the three constants. For example, text
            ' equal to PREAUTH_GRATUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT yields "5", and text
            ' equal to STANDARD_PREAUTH_GRATUITY yields "1".
            Select Case m_strGratuityPromptTypeOption
                Case ""
                    Return Convert.ToInt32(GRATUITY_PROMPT_TYPE_OPTION.PREAUTH_NO_GRATUITY).ToString()
                Case STANDARD_PREAUTH_GRATUITY
                    Return Convert.ToInt32(GRATUITY_PROMPT_TYPE_OPTION.PREAUTH_GRATUITY).ToString()
                Case PREAUTH_GRATUITY_WITH_PERCENT
                    Return Convert.ToInt32(GRATUITY_PROMPT_TYPE_OPTION.PREAUTH_GRATUITY_WITH_PERCENT).ToString()
                Case PREAUTH_GRATUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT
                    Return Convert.ToInt32(GRATUITY_PROMPT_TYPE_OPTION.PREAUTH_GARTUITY_WITH_PERCENT_AND_ADDITIONAL_TEXT).ToString()
                Case Else
                    Return Convert.ToInt32(GRATUITY_PROMPT_TYPE_OPTION.PREAUTH_NO_GRATUITY).ToString()
            End Select
        End Get
    End Property

    ''' <summary>
    ''' This is the raw option text behind GratuityPromptType. It is not validated, so assigning
    ''' unknown text is accepted here and simply makes GratuityPromptType report "0".
    ''' </summary>
    Public Property GratuityPromptTypeOption() As String
        Get
            Return m_strGratuityPromptTypeOption
        End Get
        Set(ByVal value As String)
            m_strGratuityPromptTypeOption = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as free text with no parsing or range checking; any interpretation of the percentages
    ''' happens in the code that reads this property.
    ''' </summary>
    Public Property GratuityPromptTypePercentValues() As String
        Get
            Return m_strGratuityPromptTypePercentValues
        End Get
        Set(ByVal value As String)
            m_strGratuityPromptTypePercentValues = value
        End Set
    End Property

    Public Property GratuityPromptTypeAdditionalText() As String
        Get
            Return m_strGratuityPromptTypeAdditionalText
        End Get
        Set(ByVal value As String)
            m_strGratuityPromptTypeAdditionalText = value
        End Set
    End Property

    ''' <summary>
    ''' The amount is kept as a string, not a number, so no numeric conversion or rounding happens
    ''' on assignment; the same holds for GratuityMaxAmount.
    ''' </summary>
    Public Property GratuityAmount() As String
        Get
            Return m_strGratuityAmount
        End Get
        Set(ByVal value As String)
            m_strGratuityAmount = value
        End Set
    End Property

    Public Property GratuityMaxAmount() As String
        Get
            Return m_strGratuityMaxAmount
        End Get
        Set(ByVal value As String)
            m_strGratuityMaxAmount = value
        End Set
    End Property

    ''' <summary>
    ''' A plain state flag: the property only records what the caller assigns and never resets
    ''' itself, so the caller must clear it before reuse.
    ''' </summary>
    Public Property GratuityRequestSent() As Boolean
        Get
            Return m_bGratuityRequestSent
        End Get
        Set(ByVal value As Boolean)
            m_bGratuityRequestSent = value
        End Set
    End Property

    Public Property bContactlessPreAuthAllowed() As Boolean
        Get
            Return m_bContactlessPreAuthAllowed
        End Get
        Set(ByVal value As Boolean)
            m_bContactlessPreAuthAllowed = value
        End Set
    End Property

    ''' <summary>
    ''' The donation properties use underscore-prefixed fields but otherwise behave like the others:
    ''' the values are stored and returned unchanged, with no reset between transactions unless a
    ''' caller assigns one.
    ''' </summary>
    Public Property DonationRequestSent() As Boolean
        Get
            Return _donationRequestSent
        End Get
        Set(ByVal value As Boolean)
            _donationRequestSent = value
        End Set
    End Property

    ''' <summary>
    ''' The timeout is stored unchecked, so zero or a negative value is accepted here and its effect
    ''' depends entirely on the code that reads it.
    ''' </summary>
    Public Property DonationPromptTimeout() As Integer
        Get
            Return _donationPromptTimeout
        End Get
        Set(ByVal value As Integer)
            _donationPromptTimeout = value
        End Set
    End Property

    Public Property DonationAccepted() As Boolean
        Get
            Return _donationAccepted
        End Get
        Set(ByVal value As Boolean)
            _donationAccepted = value
        End Set
    End Property
End Class
