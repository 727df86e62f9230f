''' <summary>
''' Holds a set of values as private fields: merchant and client identifiers, a reader index, a
''' currency code, limits, bitmaps, record IDs, and fallback and card flags. Each value is exposed
''' through a read/write property that stores and returns it unchanged, with no validation and no
''' link between properties. Every string field starts as an empty string, so its getter returns ""
''' rather than Nothing until a setter assigns something else. Integer and Boolean fields start at 0
''' and False, and the two enum-typed fields start at their zero value. The class does no work of
''' its own, so callers may set and read the properties in any order.
''' </summary>
Friend Class TPRExtraPacketData
    Private m_strMerchantID As String = ""
    Private m_strClientID As String = ""
    Private m_lCardReaderIndex As Integer
    Private m_strIsoCurrCodeNumeric As String = ""
    Private m_lTrueDataEntry As PRClientTransInfo.PRTRANSINFO_DATAENTRY
    Private m_lFloorLimit As Integer
    Private m_lDataFieldsBitmap As Integer
    Private m_lAllowedTransactionsBitmap As Integer
    Private m_strAllowedCurrencies As String = ""
    Private m_lLimitRecID As Integer
    Private m_lAcquirerRecID As Integer
    Private m_bUnderFloorLimit As Boolean
    Private m_bAllowPinBypass As Boolean
    Private m_lStandInFloorLimit As Integer
    Private m_lCashFloorLimit As Integer
    Private m_lStandInCashFloorLimit As Integer
    Private m_lMaxTransactionAmount As Integer
    Private m_lMaxCashAmount As Integer
    Private m_strCardClass As String = ""
    Private m_bClearFallback As Boolean
    Private m_lFallbackResponse As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
    Private m_strPacketType As String = ""
    Private m_bNoUsingZenvitoReader As Boolean
    Private m_bWeltaNiaGiftCardTxn As Boolean
    Private m_bFuelTransaction As Boolean
    Private m_strE2eeClearTextCardNumber As String = ""
    Private m_bIgnoreTlvData As Boolean = False

    Public Property strMerchantID As String
        Get
            strMerchantID = m_strMerchantID
        End Get
        Set(ByVal Value As String)
            m_strMerchantID = Value
        End Set
    End Property


    Public Property strClientID As String
        Get
            strClientID = m_strClientID
        End Get
        Set(ByVal Value As String)
            m_strClientID = Value
        End Set
    End Property


    Public Property lCardReaderIndex As Integer
        Get
            lCardReaderIndex = m_lCardReaderIndex
        End Get
        Set(ByVal Value As Integer)
            m_lCardReaderIndex = Value
        End Set
    End Property


    Public Property strIsoCurrCodeNumeric As String
        Get
            strIsoCurrCodeNumeric = m_strIsoCurrCodeNumeric
        End Get
        Set(ByVal Value As String)
            m_strIsoCurrCodeNumeric = Value
        End Set
    End Property


    Public Property lTrueDataEntry As PRClientTransInfo.PRTRANSINFO_DATAENTRY
        Get
            lTrueDataEntry = m_lTrueDataEntry
        End Get
        Set(ByVal Value As PRClientTransInfo.PRTRANSINFO_DATAENTRY)
            m_lTrueDataEntry = Value
        End Set
    End Property


    Public Property lFloorLimit As Integer
        Get
            lFloorLimit = m_lFloorLimit
        End Get
        Set(ByVal Value As Integer)
            m_lFloorLimit = Value
        End Set
    End Property


    Public Property lDataFieldsBitmap As Integer
        Get
            lDataFieldsBitmap = m_lDataFieldsBitmap
        End Get
        Set(ByVal Value As Integer)
            m_lDataFieldsBitmap = Value
        End Set
    End Property


    Public Property lAllowedTransactionsBitmap As Integer
        Get
            lAllowedTransactionsBitmap = m_lAllowedTransactionsBitmap
        End Get
        Set(ByVal Value As Integer)
            m_lAllowedTransactionsBitmap = Value
        End Set
    End Property


    Public Property strAllowedCurrencies As String
        Get
            strAllowedCurrencies = m_strAllowedCurrencies
        End Get
        Set(ByVal Value As String)
            m_strAllowedCurrencies = Value
        End Set
    End Property


    Public Property lLimitRecID As Integer
        Get
            lLimitRecID = m_lLimitRecID
        End Get
        Set(ByVal Value As Integer)
            m_lLimitRecID = Value
        End Set
    End Property


    Public Property lAcquirerRecID As Integer
        Get
            lAcquirerRecID = m_lAcquirerRecID
        End Get
        Set(ByVal Value As Integer)
            m_lAcquirerRecID = Value
        End Set
    End Property


    Public Property bUnderFloorLimit As Boolean
        Get
            bUnderFloorLimit = m_bUnderFloorLimit
        End Get
        Set(ByVal Value As Boolean)
            m_bUnderFloorLimit = Value
        End Set
    End Property


    Public Property bAllowPinBypass As Boolean
        Get
            bAllowPinBypass = m_bAllowPinBypass
        End Get
        Set(ByVal Value As Boolean)
            m_bAllowPinBypass = Value
        End Set
    End Property


    Public Property lStandInFloorLimit As Integer
        Get
            lStandInFloorLimit = m_lStandInFloorLimit
        End Get
        Set(ByVal Value As Integer)
            m_lStandInFloorLimit = Value
        End Set
    End Property


    Public Property lCashFloorLimit As Integer
        Get
            lCashFloorLimit = m_lCashFloorLimit
        End Get
        Set(ByVal Value As Integer)
            m_lCashFloorLimit = Value
        End Set
    End Property


    Public Property lStandInCashFloorLimit As Integer
        Get
            lStandInCashFloorLimit = m_lStandInCashFloorLimit
        End Get
        Set(ByVal Value As Integer)
            m_lStandInCashFloorLimit = Value
        End Set
    End Property


    Public Property lMaxTransactionAmount As Integer
        Get
            lMaxTransactionAmount = m_lMaxTransactionAmount
        End Get
        Set(ByVal Value As Integer)
            m_lMaxTransactionAmount = Value
        End Set
    End Property


    Public Property lMaxCashAmount As Integer
        Get
            lMaxCashAmount = m_lMaxCashAmount
        End Get
        Set(ByVal Value As Integer)
            m_lMaxCashAmount = Value
        End Set
    End Property


    Public Property strCardClass As String
        Get
            strCardClass = m_strCardClass
        End Get
        Set(ByVal Value As String)
            m_strCardClass = Value
        End Set
    End Property


    Public Property bClearFallback As Boolean
        Get
            bClearFallback = m_bClearFallback
        End Get
        Set(ByVal Value As Boolean)
            m_bClearFallback = Value
        End Set
    End Property

    Public Property lFallbackResponse As PRClientTransInfo.PRTRANSINFO_RESPONSECODE
        Get
            lFallbackResponse = m_lFallbackResponse
        End Get
        Set(ByVal value As PRClientTransInfo.PRTRANSINFO_RESPONSECODE)
            m_lFallbackResponse = value
        End Set
    End Property

    Public Property strPacketType As String
        Get
            strPacketType = m_strPacketType
        End Get
        Set(ByVal Value As String)
            m_strPacketType = Value
        End Set
    End Property

    Public Property bNoUsingZenvitoReader As Boolean
        Get
            bNoUsingZenvitoReader = m_bNoUsingZenvitoReader
        End Get
        Set(ByVal Value As Boolean)
            m_bNoUsingZenvitoReader = Value
        End Set
    End Property


    Public Property bWeltaNiaGiftCardTxn As Boolean
        Get
            bWeltaNiaGiftCardTxn = m_bWeltaNiaGiftCardTxn
        End Get
        Set(ByVal Value As Boolean)
            m_bWeltaNiaGiftCardTxn = Value
        End Set
    End Property

    Public Property bFuelTransaction As Boolean
        Get
            bFuelTransaction = m_bFuelTransaction
        End Get
        Set(ByVal value As Boolean)
            m_bFuelTransaction = value
        End Set
    End Property

    Public Property strE2eeClearTextCardNumber As String
        Get
            Return m_strE2eeClearTextCardNumber
        End Get
        Set(ByVal value As String)
            m_strE2eeClearTextCardNumber = value
        End Set
    End Property

    Public Property bIgnoreTlvData() As Boolean
        Get
            Return m_bIgnoreTlvData
        End Get
        Set(ByVal value As Boolean)
            m_bIgnoreTlvData = value
        End Set
    End Property

End Class
