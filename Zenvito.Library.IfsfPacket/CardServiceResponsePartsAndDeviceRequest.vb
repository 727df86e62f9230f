' Plain data classes that XmlSerializer maps to and from the XML of a card-service response and of
' a device request. They hold no logic beyond getters and setters over private fields. A response
' is built as a tree: a tender holds an amount node and an authorization node, and a loyalty block
' holds card, amount and approval-code nodes. Terminal, sale-item and original-header nodes sit
' beside these. DeviceRequest is the only class here marked as an XML root, and it carries an
' array of DeviceRequestOutput nodes. Value-type members that may be absent are paired with an
' ignored ...Specified flag, so callers must set the flag along with the value for it to appear.
Imports System.Xml
Imports System.Xml.Serialization

''' <summary>
''' Serializable enables runtime binary serialization and is separate from the XML mapping.
''' DebuggerStepThrough makes the debugger step over these accessors. AnonymousType keeps the class
''' from being exposed as a named schema type, and the namespace given here qualifies the content it
''' maps.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseTerminal

    ''' <summary>
    ''' Terminal details are kept as text, so the class applies no length or format rule to any of
    ''' them.
    ''' </summary>
    Private terminalIDField As String

    Private terminalBatchField As String

    Private sTANField As String

    ''' <summary>
    ''' Each property in this class is written as an XML attribute named after the property itself,
    ''' so renaming a property changes the attribute name on the wire.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TerminalID() As String
        Get
            Return Me.terminalIDField
        End Get
        Set(value As String)
            Me.terminalIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TerminalBatch() As String
        Get
            Return Me.terminalBatchField
        End Get
        Set(value As String)
            Me.terminalBatchField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType integer declares the attribute as xs:integer, but the value is held as a String.
    ''' The class therefore imposes no numeric range, and keeping it numeric is up to the caller.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>
    Public Property STAN() As String
        Get
            Return Me.sTANField
        End Get
        Set(value As String)
            Me.sTANField = value
        End Set
    End Property
End Class

''' <summary>
''' Tender block of the response. The amount and authorization nodes are child elements,
''' RestrictionCodes repeats as sibling elements, and LanguageCode is an attribute gated by its
''' Specified flag.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseTender

    Private totalAmountField As CardServiceResponseTenderTotalAmount

    Private authorizationField As CardServiceResponseTenderAuthorization

    ''' <summary>
    ''' Held as strings although each entry is declared as integer-typed text, so entries of any
    ''' length pass through unchanged.
    ''' </summary>
    Private restrictionCodesField As String()

    ''' <summary>
    ''' LanguageCode is an enum and so can never be Nothing. Only languageCodeFieldSpecified decides
    ''' whether the attribute appears at all.
    ''' </summary>
    Private languageCodeField As LanguageCodeType

    Private languageCodeFieldSpecified As Boolean

    ''' <summary>
    ''' With no XmlAttribute marker, TotalAmount and Authorization are serialized as child elements,
    ''' and a Nothing reference writes no element.
    ''' </summary>
    Public Property TotalAmount() As CardServiceResponseTenderTotalAmount
        Get
            Return Me.totalAmountField
        End Get
        Set(value As CardServiceResponseTenderTotalAmount)
            Me.totalAmountField = value
        End Set
    End Property

    Public Property Authorization() As CardServiceResponseTenderAuthorization
        Get
            Return Me.authorizationField
        End Get
        Set(value As CardServiceResponseTenderAuthorization)
            Me.authorizationField = value
        End Set
    End Property

    ''' <summary>
    ''' A named XmlElement on an array writes one RestrictionCodes element per entry directly under
    ''' the tender, with no wrapping element. A Nothing array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("RestrictionCodes", DataType:="integer")>
    Public Property RestrictionCodes() As String()
        Get
            Return Me.restrictionCodesField
        End Get
        Set(value As String())
            Me.restrictionCodesField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LanguageCode() As LanguageCodeType
        Get
            Return Me.languageCodeField
        End Get
        Set(value As LanguageCodeType)
            Me.languageCodeField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps the flag itself out of the XML. The serializer finds it by its name, writes
    ''' LanguageCode only when the flag is True, and sets the flag to True when the attribute is
    ''' present while reading.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property LanguageCodeSpecified() As Boolean
        Get
            Return Me.languageCodeFieldSpecified
        End Get
        Set(value As Boolean)
            Me.languageCodeFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Amount node: Value is its text, and payment, cash-back and original amounts and currency are
''' attributes. Each optional attribute has its own flag. For example, PaymentAmount = 12.50 with
''' PaymentAmountSpecified left False gives an element with no PaymentAmount attribute.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseTenderTotalAmount

    Private paymentAmountField As Decimal

    Private paymentAmountFieldSpecified As Boolean

    ''' <summary>
    ''' Cash-back is held as text rather than as a Decimal like the other two amounts, so its number
    ''' format is whatever the caller stores. It still carries a Specified flag, which the
    ''' serializer consults as it does for the value-typed members.
    ''' </summary>
    Private cashBackAmountField As String

    Private cashBackAmountFieldSpecified As Boolean

    Private originalAmountField As Decimal

    Private originalAmountFieldSpecified As Boolean

    Private currencyField As CurrencyCode

    Private currencyFieldSpecified As Boolean

    ''' <summary>
    ''' Backing store for the element's character content; see Value.
    ''' </summary>
    Private valueField As String

    ''' <summary>
    ''' Decimal attributes are written through XmlConvert in invariant form. For example, 12.5 is
    ''' written as 12.5 on any machine culture, never with a comma.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PaymentAmount() As Decimal
        Get
            Return Me.paymentAmountField
        End Get
        Set(value As Decimal)
            Me.paymentAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property PaymentAmountSpecified() As Boolean
        Get
            Return Me.paymentAmountFieldSpecified
        End Get
        Set(value As Boolean)
            Me.paymentAmountFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CashBackAmount() As String
        Get
            Return Me.cashBackAmountField
        End Get
        Set(value As String)
            Me.cashBackAmountField = value
        End Set
    End Property

    ''' <summary>
    ''' On reading, a present CashBackAmount attribute sets this flag to True, and an absent one
    ''' leaves it False and the text Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CashBackAmountSpecified() As Boolean
        Get
            Return Me.cashBackAmountFieldSpecified
        End Get
        Set(value As Boolean)
            Me.cashBackAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' OriginalAmount follows the same pattern as PaymentAmount: the Decimal is written only while
    ''' OriginalAmountSpecified is True. On reading, the flag tells an absent attribute apart from a
    ''' real 0.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OriginalAmount() As Decimal
        Get
            Return Me.originalAmountField
        End Get
        Set(value As Decimal)
            Me.originalAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property OriginalAmountSpecified() As Boolean
        Get
            Return Me.originalAmountFieldSpecified
        End Get
        Set(value As Boolean)
            Me.originalAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' The enum member's name becomes the attribute text. CurrencySpecified must be True for it to
    ''' be written, because an unset enum otherwise reads as its default member.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Currency() As CurrencyCode
        Get
            Return Me.currencyField
        End Get
        Set(value As CurrencyCode)
            Me.currencyField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CurrencySpecified() As Boolean
        Get
            Return Me.currencyFieldSpecified
        End Get
        Set(value As Boolean)
            Me.currencyFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' XmlText places Value as the element's character content rather than as an attribute. A
    ''' Nothing value gives an element that carries only its attributes.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set(value As String)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' Authorization details returned for the tender, carried as attributes of a single element. String
''' members are left out when Nothing. Each Boolean pairs with a Specified flag. TimeStamp (Date)
''' and CardBalance (Integer) have no flag, so they are always written, using the type's default
''' when never set.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseTenderAuthorization

    Private acquirerIDField As String

    Private cardPANField As String

    ''' <summary>
    ''' A Date with no Specified partner, so it is never omitted on writing.
    ''' </summary>
    Private timeStampField As Date

    Private approvalCodeField As String

    Private acquirerBatchField As String

    Private cardCircuitField As String

    Private fiscalReceiptField As Boolean

    Private fiscalReceiptFieldSpecified As Boolean

    Private timeDisplayField As Boolean

    Private timeDisplayFieldSpecified As Boolean

    Private loyaltyAllowedField As Boolean

    Private loyaltyAllowedFieldSpecified As Boolean

    Private aidParameterField As String

    Private merchantField As String

    Private authorisationTypeField As String

    Private receiptNumberField As String

    Private captureReferenceField As String

    Private isFuelCardField As Boolean

    Private isFuelCardFieldSpecified As Boolean

    Private IsBunkeredField As Boolean

    Private IsBunkeredFieldSpecified As Boolean

    Private transactionRefNoField As String

    Private disallowedFuelProductsField As String

    Private methodOfPayField As String

    ''' <summary>
    ''' An Integer rather than text, unlike the other amount-like members here; see CardBalance for
    ''' what that means on reading.
    ''' </summary>
    Private cardBalanceField As Integer

    Private odometerReadingField As String

    Private carRegistrationField As String

    Private responseCodeField As String

    Private PanIINField As String

    Private trackingTokenField As String

    Private donationAmountField As String

    Private gratuityAmountField As String

    Private transRRNField As String

    ''' <summary>
    ''' Attribute order in XML carries no meaning, so members may be declared in any order here
    ''' without changing how a reader interprets the element.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AcquirerID() As String
        Get
            Return Me.acquirerIDField
        End Get
        Set(value As String)
            Me.acquirerIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ResponseCode() As String
        Get
            Return Me.responseCodeField
        End Get
        Set(value As String)
            Me.responseCodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property PanIIN() As String
        Get
            Return Me.PanIINField
        End Get
        Set(value As String)
            Me.PanIINField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CardPAN() As String
        Get
            Return Me.cardPANField
        End Get
        Set(value As String)
            Me.cardPANField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TransactionRefNo() As String
        Get
            Return Me.transactionRefNoField
        End Get
        Set(value As String)
            Me.transactionRefNoField = value
        End Set
    End Property

    ''' <summary>
    ''' The XML attribute is named DisallowedFueldProducts after the property, not after its backing
    ''' field. Other parties must use that exact spelling, and renaming the property would change
    ''' it.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DisallowedFueldProducts() As String
        Get
            Return Me.disallowedFuelProductsField
        End Get
        Set(value As String)
            Me.disallowedFuelProductsField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as xs:dateTime text. With no TimeStampSpecified member, an unset value goes out as
    ''' the minimum Date rather than being omitted.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TimeStamp() As Date
        Get
            Return Me.timeStampField
        End Get
        Set(value As Date)
            Me.timeStampField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ApprovalCode() As String
        Get
            Return Me.approvalCodeField
        End Get
        Set(value As String)
            Me.approvalCodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AcquirerBatch() As String
        Get
            Return Me.acquirerBatchField
        End Get
        Set(value As String)
            Me.acquirerBatchField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CardCircuit() As String
        Get
            Return Me.cardCircuitField
        End Get
        Set(value As String)
            Me.cardCircuitField = value
        End Set
    End Property

    ''' <summary>
    ''' FiscalReceipt and the other Boolean attributes below are written as true or false only when
    ''' their Specified partner is True. On reading, an absent attribute leaves both the value and
    ''' the flag False, so the flag is the only way to tell false from missing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property FiscalReceipt() As Boolean
        Get
            Return Me.fiscalReceiptField
        End Get
        Set(value As Boolean)
            Me.fiscalReceiptField = value
        End Set
    End Property

    ''' <summary>
    ''' Must be set to True together with FiscalReceipt when building a response, or the attribute
    ''' is dropped even when FiscalReceipt is True.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property FiscalReceiptSpecified() As Boolean
        Get
            Return Me.fiscalReceiptFieldSpecified
        End Get
        Set(value As Boolean)
            Me.fiscalReceiptFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TimeDisplay() As Boolean
        Get
            Return Me.timeDisplayField
        End Get
        Set(value As Boolean)
            Me.timeDisplayField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property TimeDisplaySpecified() As Boolean
        Get
            Return Me.timeDisplayFieldSpecified
        End Get
        Set(value As Boolean)
            Me.timeDisplayFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyAllowed() As Boolean
        Get
            Return Me.loyaltyAllowedField
        End Get
        Set(value As Boolean)
            Me.loyaltyAllowedField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property LoyaltyAllowedSpecified() As Boolean
        Get
            Return Me.loyaltyAllowedFieldSpecified
        End Get
        Set(value As Boolean)
            Me.loyaltyAllowedFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AIDParameter() As String
        Get
            Return Me.aidParameterField
        End Get
        Set(value As String)
            Me.aidParameterField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Merchant() As String
        Get
            Return Me.merchantField
        End Get
        Set(value As String)
            Me.merchantField = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as AuthorisationField but stored in authorisationTypeField. The attribute name in
    ''' the XML follows the property, so it reads AuthorisationField.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AuthorisationField() As String
        Get
            Return Me.authorisationTypeField
        End Get
        Set(value As String)
            Me.authorisationTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ReceiptNumber() As String
        Get
            Return Me.receiptNumberField
        End Get
        Set(value As String)
            Me.receiptNumberField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CaptureReference() As String
        Get
            Return Me.captureReferenceField
        End Get
        Set(value As String)
            Me.captureReferenceField = value
        End Set
    End Property

    ''' <summary>
    ''' IsFuelCard and IsBunkered below follow the same Boolean-plus-flag pattern as FiscalReceipt.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property IsFuelCard() As Boolean
        Get
            Return Me.isFuelCardField
        End Get
        Set(value As Boolean)
            Me.isFuelCardField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property IsFuelCardSpecified() As Boolean
        Get
            Return Me.isFuelCardFieldSpecified
        End Get
        Set(value As Boolean)
            Me.isFuelCardFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property IsBunkered() As Boolean
        Get
            Return Me.IsBunkeredField
        End Get
        Set(value As Boolean)
            Me.IsBunkeredField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property IsBunkeredSpecified() As Boolean
        Get
            Return Me.IsBunkeredFieldSpecified
        End Get
        Set(value As Boolean)
            Me.IsBunkeredFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property MethodOfPay() As String
        Get
            Return Me.methodOfPayField
        End Get
        Set(value As String)
            Me.methodOfPayField = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer attribute with no Specified partner, so 0 is written when no balance has been
    ''' set. On reading, attribute text that is not a whole number within Int32 range makes
    ''' deserialization fail rather than leaving the default.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CardBalance() As Integer
        Get
            Return Me.cardBalanceField
        End Get
        Set(value As Integer)
            Me.cardBalanceField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OdometerReading() As String
        Get
            Return Me.odometerReadingField
        End Get
        Set(value As String)
            Me.odometerReadingField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CarRegistration() As String
        Get
            Return Me.carRegistrationField
        End Get
        Set(value As String)
            Me.carRegistrationField = value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no format rule applied here; it is omitted when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TrackingToken() As String
        Get
            Return Me.trackingTokenField
        End Get
        Set(value As String)
            Me.trackingTokenField = value
        End Set
    End Property


    ''' <summary>
    ''' DonationAmount and GratuityAmount are text rather than Decimal, so their number format is
    ''' neither checked nor normalised by this class.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DonationAmount() As String
        Get
            Return Me.donationAmountField
        End Get
        Set(value As String)
            Me.donationAmountField = value
        End Set
    End Property
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property GratuityAmount() As String
        Get
            Return Me.gratuityAmountField
        End Get
        Set(value As String)
            Me.gratuityAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TransRRN() As String
        Get
            Return Me.transRRNField
        End Get
        Set(value As String)
            Me.transRRNField = value
        End Set
    End Property

    ''' <summary>
    ''' Error text travels as an attribute like every other authorization member, so a caller sees
    ''' it on the same element as ResponseCode.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ErrorMessage() As String
        Get
            Return Me.errorMessageField
        End Get
        Set(value As String)
            Me.errorMessageField = value
        End Set
    End Property
    ''' <summary>
    ''' Declared after the property that uses it. VB resolves fields by name regardless of position,
    ''' and being private the field is not serialized itself.
    ''' </summary>
    Private errorMessageField As String

End Class

''' <summary>
''' Loyalty outcome for the transaction. Card, amount and approval code appear as child elements,
''' and LoyaltyFlag and LoyaltyTimeStamp appear as attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseLoyalty

    Private loyaltyCardField As CardServiceResponseLoyaltyLoyaltyCard

    Private loyaltyAmountField As CardServiceResponseLoyaltyLoyaltyAmount

    Private loyaltyApprovalCodeField As CardServiceResponseLoyaltyLoyaltyApprovalCode

    ''' <summary>
    ''' A Boolean with no Specified partner, so the LoyaltyFlag attribute is written on every
    ''' loyalty element, as false when never set.
    ''' </summary>
    Private loyaltyFlagField As Boolean

    Private loyaltyTimeStampField As Date

    Private loyaltyTimeStampFieldSpecified As Boolean

    ''' <summary>
    ''' Each of the three node properties writes no element when Nothing, so a loyalty block may
    ''' carry any subset of them.
    ''' </summary>
    Public Property LoyaltyCard() As CardServiceResponseLoyaltyLoyaltyCard
        Get
            Return Me.loyaltyCardField
        End Get
        Set(value As CardServiceResponseLoyaltyLoyaltyCard)
            Me.loyaltyCardField = value
        End Set
    End Property

    Public Property LoyaltyAmount() As CardServiceResponseLoyaltyLoyaltyAmount
        Get
            Return Me.loyaltyAmountField
        End Get
        Set(value As CardServiceResponseLoyaltyLoyaltyAmount)
            Me.loyaltyAmountField = value
        End Set
    End Property

    Public Property LoyaltyApprovalCode() As CardServiceResponseLoyaltyLoyaltyApprovalCode
        Get
            Return Me.loyaltyApprovalCodeField
        End Get
        Set(value As CardServiceResponseLoyaltyLoyaltyApprovalCode)
            Me.loyaltyApprovalCodeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyFlag() As Boolean
        Get
            Return Me.loyaltyFlagField
        End Get
        Set(value As Boolean)
            Me.loyaltyFlagField = value
        End Set
    End Property

    ''' <summary>
    ''' Written only when LoyaltyTimeStampSpecified is True. The TimeStamp on the authorization has
    ''' no flag and is always written.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyTimeStamp() As Date
        Get
            Return Me.loyaltyTimeStampField
        End Get
        Set(value As Date)
            Me.loyaltyTimeStampField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property LoyaltyTimeStampSpecified() As Boolean
        Get
            Return Me.loyaltyTimeStampFieldSpecified
        End Get
        Set(value As Boolean)
            Me.loyaltyTimeStampFieldSpecified = value
        End Set
    End Property
End Class

''' <summary>
''' Extends CardTrack, so the serializer writes the public members inherited from that class
''' together with the LoyaltyPAN attribute added here.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseLoyaltyLoyaltyCard
    Inherits CardTrack

    Private loyaltyPANField As String

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyPAN() As String
        Get
            Return Me.loyaltyPANField
        End Get
        Set(value As String)
            Me.loyaltyPANField = value
        End Set
    End Property
End Class

''' <summary>
''' Loyalty amount node: the amount is the element text, and OriginalLoyaltyAmount is an optional
''' attribute. Both are Single, a binary floating-point type, so a decimal fraction may not be held
''' exactly.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseLoyaltyLoyaltyAmount

    Private originalLoyaltyAmountField As Single

    Private originalLoyaltyAmountFieldSpecified As Boolean

    Private valueField As Single

    ''' <summary>
    ''' Written only when OriginalLoyaltyAmountSpecified is True.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OriginalLoyaltyAmount() As Single
        Get
            Return Me.originalLoyaltyAmountField
        End Get
        Set(value As Single)
            Me.originalLoyaltyAmountField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property OriginalLoyaltyAmountSpecified() As Boolean
        Get
            Return Me.originalLoyaltyAmountFieldSpecified
        End Get
        Set(value As Boolean)
            Me.originalLoyaltyAmountFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' The element's text, with no Specified flag, so 0 is written when unset. Text that does not
    ''' parse as a number makes deserialization fail.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As Single
        Get
            Return Me.valueField
        End Get
        Set(value As Single)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' Approval code node: the code itself is the element text held in Value, and the loyalty acquirer
''' ID and batch are attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseLoyaltyLoyaltyApprovalCode

    Private loyaltyAcquirerIDField As String

    Private loyaltyAcquirerBatchField As String

    Private valueField As String

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyAcquirerID() As String
        Get
            Return Me.loyaltyAcquirerIDField
        End Get
        Set(value As String)
            Me.loyaltyAcquirerIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyAcquirerBatch() As String
        Get
            Return Me.loyaltyAcquirerBatchField
        End Get
        Set(value As String)
            Me.loyaltyAcquirerBatchField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As String
        Get
            Return Me.valueField
        End Get
        Set(value As String)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' Sale line carried in the response. ProductCode, Amount, UnitMeasure, UnitPrice, Quantity,
''' TaxCode and AdditionalProductCode have no XmlAttribute marker and become child elements. ItemID
''' and the remaining strings are attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseSaleItem

    Private productCodeField As String

    Private amountField As Decimal

    Private unitMeasureField As UnitOfMeasureCode

    Private unitMeasureFieldSpecified As Boolean

    Private unitPriceField As Decimal

    Private unitPriceFieldSpecified As Boolean

    Private quantityField As Single

    Private quantityFieldSpecified As Boolean

    Private taxCodeField As String

    Private additionalProductCodeField As String

    Private itemIDField As String

    Private additionalProductInfoField As String

    Private typeMovementField As String

    Private saleChannelField As String

    ''' <summary>
    ''' Written as an element of schema type integer while held as a String, so the class puts no
    ''' numeric range on it.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>
    Public Property ProductCode() As String
        Get
            Return Me.productCodeField
        End Get
        Set(value As String)
            Me.productCodeField = value
        End Set
    End Property

    ''' <summary>
    ''' Amount has no Specified partner and is always written, as 0 when unset. UnitMeasure,
    ''' UnitPrice and Quantity are written only when their flags are True.
    ''' </summary>
    Public Property Amount() As Decimal
        Get
            Return Me.amountField
        End Get
        Set(value As Decimal)
            Me.amountField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as a child element holding the enum member's name, not as an attribute.
    ''' </summary>
    Public Property UnitMeasure() As UnitOfMeasureCode
        Get
            Return Me.unitMeasureField
        End Get
        Set(value As UnitOfMeasureCode)
            Me.unitMeasureField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property UnitMeasureSpecified() As Boolean
        Get
            Return Me.unitMeasureFieldSpecified
        End Get
        Set(value As Boolean)
            Me.unitMeasureFieldSpecified = value
        End Set
    End Property

    Public Property UnitPrice() As Decimal
        Get
            Return Me.unitPriceField
        End Get
        Set(value As Decimal)
            Me.unitPriceField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property UnitPriceSpecified() As Boolean
        Get
            Return Me.unitPriceFieldSpecified
        End Get
        Set(value As Boolean)
            Me.unitPriceFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Quantity is a Single, so fractional quantities are allowed, and the value is written only
    ''' with QuantitySpecified True.
    ''' </summary>
    Public Property Quantity() As Single
        Get
            Return Me.quantityField
        End Get
        Set(value As Single)
            Me.quantityField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property QuantitySpecified() As Boolean
        Get
            Return Me.quantityFieldSpecified
        End Get
        Set(value As Boolean)
            Me.quantityFieldSpecified = value
        End Set
    End Property

    Public Property TaxCode() As String
        Get
            Return Me.taxCodeField
        End Get
        Set(value As String)
            Me.taxCodeField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType positiveInteger names the schema type of the text. The value is held as a String,
    ''' so the class itself enforces no lower bound.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>
    Public Property AdditionalProductCode() As String
        Get
            Return Me.additionalProductCodeField
        End Get
        Set(value As String)
            Me.additionalProductCodeField = value
        End Set
    End Property

    ''' <summary>
    ''' DataType ID declares ItemID as xs:ID, which in XML must be a name not starting with a digit
    ''' and unique within the document. Nothing in this class checks either rule.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")>
    Public Property ItemID() As String
        Get
            Return Me.itemIDField
        End Get
        Set(value As String)
            Me.itemIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AdditionalProductInfo() As String
        Get
            Return Me.additionalProductInfoField
        End Get
        Set(value As String)
            Me.additionalProductInfoField = value
        End Set
    End Property


    ''' <summary>
    ''' TypeMovement and SaleChannel are free-text attributes, omitted when Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TypeMovement() As String
        Get
            Return Me.typeMovementField
        End Get
        Set(value As String)
            Me.typeMovementField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property SaleChannel() As String
        Get
            Return Me.saleChannelField
        End Get
        Set(value As String)
            Me.saleChannelField = value
        End Set
    End Property

End Class

''' <summary>
''' Header of the request this response answers, echoed back as attributes. RequestType and
''' OverallResult are enums with no Specified partner, so each is always written, and an unset one
''' goes out as the enum's default member.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True,
                                           [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceResponseOriginalHeader

    Private requestTypeField As CardRequestType

    Private applicationSenderField As String

    Private workstationIDField As String

    Private pOPIDField As String

    ''' <summary>
    ''' Kept as text so the identifier is echoed back exactly as the request carried it.
    ''' </summary>
    Private requestIDField As String

    Private overallResultField As RequestResultType

    Private dispenserField As String

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RequestType() As CardRequestType
        Get
            Return Me.requestTypeField
        End Get
        Set(value As CardRequestType)
            Me.requestTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ApplicationSender() As String
        Get
            Return Me.applicationSenderField
        End Get
        Set(value As String)
            Me.applicationSenderField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property WorkstationID() As String
        Get
            Return Me.workstationIDField
        End Get
        Set(value As String)
            Me.workstationIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property POPID() As String
        Get
            Return Me.pOPIDField
        End Get
        Set(value As String)
            Me.pOPIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RequestID() As String
        Get
            Return Me.requestIDField
        End Get
        Set(value As String)
            Me.requestIDField = value
        End Set
    End Property

    ''' <summary>
    ''' Always present in the output, so a reader cannot tell an unset result from one explicitly
    ''' set to the enum's default member.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OverallResult() As RequestResultType
        Get
            Return Me.overallResultField
        End Get
        Set(value As RequestResultType)
            Me.overallResultField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Dispenser() As String
        Get
            Return Me.dispenserField
        End Get
        Set(value As String)
            Me.dispenserField = value
        End Set
    End Property
End Class

''' <summary>
''' Root element of a device request. XmlRoot with an empty Namespace puts DeviceRequest in no
''' namespace, unlike the IXRetail-qualified response classes. IsNullable False means a Nothing root
''' is not written as an xsi:nil element. Output, Input, Event and PrivateData are child elements,
''' and the rest are attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
Public Class DeviceRequest

    ''' <summary>
    ''' An array rather than a single node, so one request can address several output devices.
    ''' </summary>
    Private outputField() As DeviceRequestOutput

    Private inputField As DeviceRequestInput

    Private eventField As DeviceRequestEvent

    Private requestTypeField As DeviceRequestType

    Private privateDataField As DeviceRequestPrivateData

    Private applicationSenderField As String

    Private workstationIDField As String

    Private terminalIDField As String

    Private pOPIDField As String

    Private requestIDField As String

    Private sequenceIDField As String

    Private receiptTypeField As String

    Private questionTypeField As String

    Private dataEntryTypeField As String

    ''' <summary>
    ''' Each array entry is written as its own Output element directly under DeviceRequest, in array
    ''' order and with no wrapping element. Two entries give two sibling Output elements, and a
    ''' Nothing array writes none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("Output")>
    Public Property Output() As DeviceRequestOutput()
        Get
            Return Me.outputField
        End Get
        Set(value As DeviceRequestOutput())
            Me.outputField = value
        End Set
    End Property

    Public Property Input() As DeviceRequestInput
        Get
            Return Me.inputField
        End Get
        Set(value As DeviceRequestInput)
            Me.inputField = value
        End Set
    End Property

    ''' <summary>
    ''' Event is bracketed because it is a reserved word in VB. The element name in the XML is still
    ''' Event.
    ''' </summary>
    Public Property [Event]() As DeviceRequestEvent
        Get
            Return Me.eventField
        End Get
        Set(value As DeviceRequestEvent)
            Me.eventField = value
        End Set
    End Property

    ''' <summary>
    ''' No Specified partner, so an unset request carries the enum's default member as its
    ''' RequestType attribute.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RequestType() As DeviceRequestType
        Get
            Return Me.requestTypeField
        End Get
        Set(value As DeviceRequestType)
            Me.requestTypeField = value
        End Set
    End Property

    Public Property PrivateData() As DeviceRequestPrivateData
        Get
            Return Me.privateDataField
        End Get
        Set(value As DeviceRequestPrivateData)
            Me.privateDataField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ApplicationSender() As String
        Get
            Return Me.applicationSenderField
        End Get
        Set(value As String)
            Me.applicationSenderField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property WorkstationID() As String
        Get
            Return Me.workstationIDField
        End Get
        Set(value As String)
            Me.workstationIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TerminalID() As String
        Get
            Return Me.terminalIDField
        End Get
        Set(value As String)
            Me.terminalIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property POPID() As String
        Get
            Return Me.pOPIDField
        End Get
        Set(value As String)
            Me.pOPIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RequestID() As String
        Get
            Return Me.requestIDField
        End Get
        Set(value As String)
            Me.requestIDField = value
        End Set
    End Property

    ''' <summary>
    ''' Declared as xs:integer in the XML but held as a String, so the class applies no numeric
    ''' range.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>
    Public Property SequenceID() As String
        Get
            Return Me.sequenceIDField
        End Get
        Set(value As String)
            Me.sequenceIDField = value
        End Set
    End Property

    ''' <summary>
    ''' ReceiptType, QuestionType and DataEntryType are free-text attributes, omitted when Nothing
    ''' and not checked against any list here.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property ReceiptType() As String
        Get
            Return Me.receiptTypeField
        End Get
        Set(value As String)
            Me.receiptTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property QuestionType() As String
        Get
            Return Me.questionTypeField
        End Get
        Set(value As String)
            Me.questionTypeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property DataEntryType() As String
        Get
            Return Me.dataEntryTypeField
        End Get
        Set(value As String)
            Me.dataEntryTypeField = value
        End Set
    End Property
End Class

''' <summary>
''' One output instruction inside a DeviceRequest. TextLine entries and an optional Buzzer are child
''' elements, while the target device and the two optional Boolean switches are attributes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestOutput

    Private textLineField() As DeviceRequestOutputTextLine

    Private buzzerField As DeviceRequestOutputBuzzer

    ''' <summary>
    ''' An enum with no Specified flag, so a target is always present in the output.
    ''' </summary>
    Private outDeviceTargetField As DeviceType

    Private inputSynchronizeField As Boolean

    Private inputSynchronizeFieldSpecified As Boolean

    Private completeField As Boolean

    Private completeFieldSpecified As Boolean

    ''' <summary>
    ''' Repeats as sibling TextLine elements inside the Output, in array order, and Nothing writes
    ''' none.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TextLine")>
    Public Property TextLine() As DeviceRequestOutputTextLine()
        Get
            Return Me.textLineField
        End Get
        Set(value As DeviceRequestOutputTextLine())
            Me.textLineField = value
        End Set
    End Property

    Public Property Buzzer() As DeviceRequestOutputBuzzer
        Get
            Return Me.buzzerField
        End Get
        Set(value As DeviceRequestOutputBuzzer)
            Me.buzzerField = value
        End Set
    End Property

    ''' <summary>
    ''' Always written, naming the enum's default member when no target has been set.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OutDeviceTarget() As DeviceType
        Get
            Return Me.outDeviceTargetField
        End Get
        Set(value As DeviceType)
            Me.outDeviceTargetField = value
        End Set
    End Property

    ''' <summary>
    ''' InputSynchronize is written only when InputSynchronizeSpecified is True. On reading, an
    ''' absent attribute leaves both False, so the flag tells a missing switch from an explicit
    ''' false.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property InputSynchronize() As Boolean
        Get
            Return Me.inputSynchronizeField
        End Get
        Set(value As Boolean)
            Me.inputSynchronizeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property InputSynchronizeSpecified() As Boolean
        Get
            Return Me.inputSynchronizeFieldSpecified
        End Get
        Set(value As Boolean)
            Me.inputSynchronizeFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' Complete follows the same pattern: it is written only with CompleteSpecified True, and the
    ''' flag is what distinguishes an omitted attribute from complete="false".
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Complete() As Boolean
        Get
            Return Me.completeField
        End Get
        Set(value As Boolean)
            Me.completeField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property CompleteSpecified() As Boolean
        Get
            Return Me.completeFieldSpecified
        End Get
        Set(value As Boolean)
            Me.completeFieldSpecified = value
        End Set
    End Property
End Class
