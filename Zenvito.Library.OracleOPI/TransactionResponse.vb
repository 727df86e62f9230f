Imports System.Xml.Serialization

''' <summary>
''' XML reply for card payments. Optional elements each have a Serialise flag. XmlSerializer calls
''' the matching ShouldSerialize method and leaves the element out while the flag is False, which is
''' its default. Fields with no flag are always written, as empty elements if unset.
''' </summary>
Public Class TransactionResponse
    ''' <summary>
    ''' Only the public properties below reach the XML. These private fields are not serialized
    ''' themselves and just hold the values behind them. Each string starts as "", which is why an
    ''' element with no flag comes out as an empty element rather than being left out when a caller
    ''' never fills it.
    ''' </summary>
    Private _sequenceNo As String = ""
    ''' <summary>
    ''' Held exactly as given. Nothing here checks it against the transaction codes, so the caller
    ''' must supply a valid code such as "01".
    ''' </summary>
    Private _transType As String = ""
    Private _transAmount As String = ""
    ''' <summary>
    ''' Each flag must be set to True explicitly. Assigning a value to the paired property does not
    ''' set it.
    ''' </summary>
    Private _serialiseTransAmount As Boolean = False
    ''' <summary>
    ''' The amount is kept in memory whatever _serialiseOtherAmount holds. The flag changes only
    ''' what is written, never the stored value.
    ''' </summary>
    Private _otherAmount As String = ""
    Private _serialiseOtherAmount As Boolean = False
    ''' <summary>
    ''' RespCode and RespText have no flag. A reply built without setting them still carries both,
    ''' as empty elements.
    ''' </summary>
    Private _respCode As String = ""
    Private _respText As String = ""
    Private _rrn As String = ""
    ''' <summary>
    ''' Stores whatever text the caller passes. When the caller fills it from
    ''' OracleUtils.GetOfflineModeString, an Unknown mode arrives here as "Y".
    ''' </summary>
    Private _offlineFlag As String = ""
    Private _transToken As String = ""
    Private _serialiseTransToken As Boolean = False
    Private _issuerId As String = ""
    Private _serialiseIssuerId As Boolean = False
    ''' <summary>
    ''' Holds the card number whether or not _serialisePan is set. Clearing the flag keeps it out of
    ''' the XML but does not clear this field.
    ''' </summary>
    Private _pan As String = ""
    Private _serialisePan As Boolean = False
    Private _expiryDate As String = ""
    Private _serialiseExpiryDate As Boolean = False
    Private _authCode As String = ""
    Private _serialiseAuthCode As Boolean = False
    ''' <summary>
    ''' When filled from OracleUtils.GetDataEntryString, an entry mode with no code for the version
    ''' arrives here as "09", never as "".
    ''' </summary>
    Private _entryMode As String = ""
    Private _serialiseEntryMode As Boolean = False
    Private _balance As String = ""
    Private _serialiseBalance As Boolean = False
    Private _merchantId As String = ""
    Private _terminalId As String = ""
    Private _printData As String = ""
    Private _serialisePrintData As Boolean = False
    ''' <summary>
    ''' The four currency-conversion fields below each have their own flag. Nothing links them, so a
    ''' caller that fills the rate, currency and amount must also turn on each matching flag.
    ''' </summary>
    Private _dccIndicator As String = ""
    Private _serialiseDccIndicator As Boolean = False
    Private _dccExchangeRate As String = ""
    Private _serialiseDccExchangeRate As Boolean = False
    Private _billingCurrency As String = ""
    Private _serialiseBillingCurrency As Boolean = False
    Private _billingAmount As String = ""
    Private _serialiseBillingAmount As Boolean = False
    'V21
    Private _cashbackAmount As String = ""
    Private _serialiseCashbackAmount As Boolean = False
    Private _tipAmount As String = ""
    Private _serialiseTipAmount As Boolean = False

    ''' <summary>
    ''' Like every flag in this class, _serialiseAlternateTransRef stays False until a caller sets
    ''' it, so the reference is absent from a reply built with defaults.
    ''' </summary>
    Private _alternateTransRef As String = ""
    Private _serialiseAlternateTransRef As Boolean = False


    ''' <summary>
    ''' Written on every reply because it has no ShouldSerialize method. Assigning Nothing instead
    ''' of "" makes XmlSerializer drop the element, because a null string is omitted unless the
    ''' element is marked nullable.
    ''' </summary>
    Public Property SequenceNo() As String
        Get
            Return _sequenceNo
        End Get
        Set(ByVal value As String)
            _sequenceNo = value
        End Set
    End Property

    ''' <summary>
    ''' Echoed as plain text. If the caller fills it from OracleUtils.GetTransactionTypeString,
    ''' ManualAuthorisation maps to "" and the reply then carries an empty TransType element.
    ''' </summary>
    Public Property TransType() As String
        Get
            Return _transType
        End Get
        Set(ByVal value As String)
            _transType = value
        End Set
    End Property

    ''' <summary>
    ''' Amounts are held and written as the strings given. No formatting or range check happens
    ''' here.
    ''' </summary>
    Public Property TransAmount() As String
        Get
            Return _transAmount
        End Get
        Set(ByVal value As String)
            _transAmount = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML, while ShouldSerializeTransAmount passes it
    ''' to the serializer.
    ''' </summary>
    <XmlIgnore()>
    Public Property SerialiseTransAmount() As Boolean
        Get
            Return _serialiseTransAmount
        End Get
        Set(ByVal value As Boolean)
            _serialiseTransAmount = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer finds this method by name. It must stay public and be ShouldSerialize plus the
    ''' exact property name, with the US spelling. If TransAmount is renamed without it, the element
    ''' is written every time.
    ''' </summary>
    Public Function ShouldSerializeTransAmount() As Boolean
        ' Returns only the flag and never looks at the value. With the flag True and the amount
        ' "", an empty TransAmount element is written. With the amount set to Nothing, the
        ' serializer leaves the element out even though the flag is True.
        Return _serialiseTransAmount
    End Function

    Public Property OtherAmount() As String
        Get
            Return _otherAmount
        End Get
        Set(ByVal value As String)
            _otherAmount = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore also means the flag is never read back. Deserialising a reply fills OtherAmount
    ''' but leaves this False, so serialising that same object again drops OtherAmount unless the
    ''' flag is set anew.
    ''' </summary>
    <XmlIgnore()>
    Public Property SerialiseOtherAmount() As Boolean
        Get
            Return _serialiseOtherAmount
        End Get
        Set(ByVal value As Boolean)
            _serialiseOtherAmount = value
        End Set
    End Property

    Public Function ShouldSerializeOtherAmount() As Boolean
        Return _serialiseOtherAmount
    End Function

    Public Property RespCode() As String
        Get
            Return _respCode
        End Get
        Set(ByVal value As String)
            _respCode = value
        End Set
    End Property

    ''' <summary>
    ''' Free text written as the element's content. XmlSerializer escapes characters such as &lt;
    ''' and &amp; on output, so callers pass raw text, not pre-escaped text.
    ''' </summary>
    Public Property RespText() As String
        Get
            Return _respText
        End Get
        Set(ByVal value As String)
            _respText = value
        End Set
    End Property

    ''' <summary>
    ''' RRN has no flag, so it is always written, even when empty.
    ''' </summary>
    Public Property RRN() As String
        Get
            Return _rrn
        End Get
        Set(ByVal value As String)
            _rrn = value
        End Set
    End Property

    ''' <summary>
    ''' OfflineFlag has no flag of its own and is always written.
    ''' </summary>
    Public Property OfflineFlag() As String
        Get
            Return _offlineFlag
        End Get
        Set(ByVal value As String)
            _offlineFlag = value
        End Set
    End Property

    ''' <summary>
    ''' A token value can sit here unused. It reaches the reply only once SerialiseTransToken is
    ''' made True.
    ''' </summary>
    Public Property TransToken() As String
        Get
            Return _transToken
        End Get
        Set(ByVal value As String)
            _transToken = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseTransToken() As Boolean
        Get
            Return _serialiseTransToken
        End Get
        Set(ByVal value As Boolean)
            _serialiseTransToken = value
        End Set
    End Property

    Public Function ShouldSerializeTransToken() As Boolean
        Return _serialiseTransToken
    End Function

    ''' <summary>
    ''' The getter hands back the stored string unchanged. No masking happens in this class, so any
    ''' code that reads PAN directly sees the full value.
    ''' </summary>
    Public Property PAN() As String
        Get
            Return _pan
        End Get
        Set(ByVal value As String)
            _pan = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to False, so the card number is only included when a caller turns this on.
    ''' </summary>
    <XmlIgnore()>
    Public Property SerialisePAN() As Boolean
        Get
            Return _serialisePan
        End Get
        Set(ByVal value As Boolean)
            _serialisePan = value
        End Set
    End Property

    ''' <summary>
    ''' The name must match the property PAN exactly. Otherwise the serializer ignores this method
    ''' and writes the PAN element on every response.
    ''' </summary>
    Public Function ShouldSerializePAN() As Boolean
        Return _serialisePan
    End Function

    ''' <summary>
    ''' Flagged apart from PAN, so a reply can carry the expiry date without the card number or the
    ''' other way round. Both flags are needed for both to appear.
    ''' </summary>
    Public Property ExpiryDate() As String
        Get
            Return _expiryDate
        End Get
        Set(ByVal value As String)
            _expiryDate = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseExpiryDate() As Boolean
        Get
            Return _serialiseExpiryDate
        End Get
        Set(ByVal value As Boolean)
            _serialiseExpiryDate = value
        End Set
    End Property

    Public Function ShouldSerializeExpiryDate() As Boolean
        Return _serialiseExpiryDate
    End Function

    ''' <summary>
    ''' Independent of the request's version. Whatever code the caller chose is written as is once
    ''' SerialiseEntryMode is True.
    ''' </summary>
    Public Property EntryMode() As String
        Get
            Return _entryMode
        End Get
        Set(ByVal value As String)
            _entryMode = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseEntryMode() As Boolean
        Get
            Return _serialiseEntryMode
        End Get
        Set(ByVal value As Boolean)
            _serialiseEntryMode = value
        End Set
    End Property

    Public Function ShouldSerializeEntryMode() As Boolean
        Return _serialiseEntryMode
    End Function

    ''' <summary>
    ''' The issuer element is absent by default. Only SerialiseIssuerId decides whether it appears,
    ''' not whether a value was assigned.
    ''' </summary>
    Public Property IssuerId() As String
        Get
            Return _issuerId
        End Get
        Set(ByVal value As String)
            _issuerId = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseIssuerId() As Boolean
        Get
            Return _serialiseIssuerId
        End Get
        Set(ByVal value As Boolean)
            _serialiseIssuerId = value
        End Set
    End Property

    Public Function ShouldSerializeIssuerId() As Boolean
        Return _serialiseIssuerId
    End Function

    ''' <summary>
    ''' Nothing ties this to RespCode. If its flag is set, a reply whose RespCode is "05" would
    ''' still carry the authorisation code.
    ''' </summary>
    Public Property AuthCode() As String
        Get
            Return _authCode
        End Get
        Set(ByVal value As String)
            _authCode = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseAuthCode() As Boolean
        Get
            Return _serialiseAuthCode
        End Get
        Set(ByVal value As Boolean)
            _serialiseAuthCode = value
        End Set
    End Property

    Public Function ShouldSerializeAuthCode() As Boolean
        Return _serialiseAuthCode
    End Function

    ''' <summary>
    ''' The balance is written as the caller's string. No currency or decimal formatting is applied
    ''' here.
    ''' </summary>
    Public Property Balance() As String
        Get
            Return _balance
        End Get
        Set(ByVal value As String)
            _balance = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseBalance() As Boolean
        Get
            Return _serialiseBalance
        End Get
        Set(ByVal value As Boolean)
            _serialiseBalance = value
        End Set
    End Property

    Public Function ShouldSerializeBalance() As Boolean
        Return _serialiseBalance
    End Function

    ''' <summary>
    ''' MerchantId and TerminalId have no flag and are always written.
    ''' </summary>
    Public Property MerchantId() As String
        Get
            Return _merchantId
        End Get
        Set(ByVal value As String)
            _merchantId = value
        End Set
    End Property

    Public Property TerminalId() As String
        Get
            Return _terminalId
        End Get
        Set(ByVal value As String)
            _terminalId = value
        End Set
    End Property

    ''' <summary>
    ''' Receipt text travels as one string inside a single element. It is included only when
    ''' SerialisePrintData is True.
    ''' </summary>
    Public Property PrintData() As String
        Get
            Return _printData
        End Get
        Set(ByVal value As String)
            _printData = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialisePrintData() As Boolean
        Get
            Return _serialisePrintData
        End Get
        Set(ByVal value As Boolean)
            _serialisePrintData = value
        End Set
    End Property

    ''' <summary>
    ''' With the flag False, a reply carries no PrintData element at all, not an empty one.
    ''' </summary>
    Public Function ShouldSerializePrintData() As Boolean
        Return _serialisePrintData
    End Function

    ''' <summary>
    ''' Cashback and tip are left out unless their flags are set, so a reply built without them
    ''' carries neither element.
    ''' </summary>
    Public Property CashbackAmount() As String
        Get
            Return _cashbackAmount
        End Get
        Set(value As String)
            _cashbackAmount = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseCashbackAmount() As Boolean
        Get
            Return _serialiseCashbackAmount
        End Get
        Set(value As Boolean)
            _serialiseCashbackAmount = value
        End Set
    End Property

    ''' <summary>
    ''' The cashback amount is written only while this returns True. The value held in
    ''' _cashbackAmount plays no part in the decision.
    ''' </summary>
    Public Function ShouldSerializeCashbackAmount() As Boolean
        Return _serialiseCashbackAmount
    End Function

    ''' <summary>
    ''' Carried as an opaque string. Nothing in this class creates or checks the reference.
    ''' </summary>
    Public Property AlternateTransRef() As String
        Get
            Return _alternateTransRef
        End Get
        Set(value As String)
            _alternateTransRef = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseAlternateTransRef() As Boolean
        Get
            Return _serialiseAlternateTransRef
        End Get
        Set(value As Boolean)
            _serialiseAlternateTransRef = value
        End Set
    End Property

    Public Function ShouldSerializeAlternateTransRef() As Boolean
        Return _serialiseAlternateTransRef
    End Function

    ''' <summary>
    ''' The Dcc and billing fields each have their own flag. Setting only SerialiseDccIndicator
    ''' sends the indicator without rate, currency or amount.
    ''' </summary>
    Public Property DccIndicator() As String
        Get
            Return _dccIndicator
        End Get
        Set(value As String)
            _dccIndicator = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseDccIndicator() As Boolean
        Get
            Return _serialiseDccIndicator
        End Get
        Set(value As Boolean)
            _serialiseDccIndicator = value
        End Set
    End Property

    Public Function ShouldSerializeDccIndicator() As Boolean
        Return _serialiseDccIndicator
    End Function

    ''' <summary>
    ''' The rate stays as a string, so its precision and decimal separator are whatever the caller
    ''' produced.
    ''' </summary>
    Public Property DccExchangeRate() As String
        Get
            Return _dccExchangeRate
        End Get
        Set(value As String)
            _dccExchangeRate = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseDccExchangeRate() As Boolean
        Get
            Return _serialiseDccExchangeRate
        End Get
        Set(value As Boolean)
            _serialiseDccExchangeRate = value
        End Set
    End Property

    Public Function ShouldSerializeDccExchangeRate() As Boolean
        Return _serialiseDccExchangeRate
    End Function

    ''' <summary>
    ''' Written only with its own flag. Setting SerialiseBillingAmount alone would send an amount
    ''' with no currency beside it.
    ''' </summary>
    Public Property BillingCurrency() As String
        Get
            Return _billingCurrency
        End Get
        Set(value As String)
            _billingCurrency = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseBillingCurrency() As Boolean
        Get
            Return _serialiseBillingCurrency
        End Get
        Set(value As Boolean)
            _serialiseBillingCurrency = value
        End Set
    End Property

    Public Function ShouldSerializeBillingCurrency() As Boolean
        Return _serialiseBillingCurrency
    End Function

    Public Property BillingAmount() As String
        Get
            Return _billingAmount
        End Get
        Set(value As String)
            _billingAmount = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseBillingAmount() As Boolean
        Get
            Return _serialiseBillingAmount
        End Get
        Set(value As Boolean)
            _serialiseBillingAmount = value
        End Set
    End Property

    Public Function ShouldSerializeBillingAmount() As Boolean
        Return _serialiseBillingAmount
    End Function

    ''' <summary>
    ''' The tip amount has the same pairing as cashback. Its value alone never causes it to be
    ''' written.
    ''' </summary>
    Public Property TipAmount() As String
        Get
            Return _tipAmount
        End Get
        Set(value As String)
            _tipAmount = value
        End Set
    End Property

    <XmlIgnore()>
    Public Property SerialiseTipAmount() As Boolean
        Get
            Return _serialiseTipAmount
        End Get
        Set(value As Boolean)
            _serialiseTipAmount = value
        End Set
    End Property

    ''' <summary>
    ''' This is the last of the ShouldSerialize methods. Any new optional element needs a property,
    ''' an XmlIgnore flag and a public method named ShouldSerialize plus the property name,
    ''' following the same pattern.
    ''' </summary>
    Public Function ShouldSerializeTipAmount() As Boolean
        Return _serialiseTipAmount
    End Function
End Class
