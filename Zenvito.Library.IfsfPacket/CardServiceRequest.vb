' Defines the object graph that XmlSerializer turns into, and rebuilds from, a card service
' request document. The root request carries header attributes and nests point-of-sale data,
' loyalty, original transaction, totals, private data and repeated sale items, all in one shared
' XML namespace. Callers fill the objects and serialize the root; deserializing a received
' document produces the same graph. Properties marked XmlAttribute become attributes, unmarked
' public properties become child elements, and XmlIgnore properties live only in memory. Optional
' value types are written only while their paired Specified flag is True, so the caller must set
' both.
Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.nrf-arts.org/IXRetail/namespace", IsNullable:=false)>  _
Public Class CardServiceRequest
    
    ''' <summary>
    ''' Written as the POSdata child element; when this is Nothing, XmlSerializer leaves the element
    ''' out entirely.
    ''' </summary>
    Private pOSdataField As CardServiceRequestPOSdata
    
    Private loyaltyField As CardServiceRequestLoyalty
    
    Private cardCircuitCollectionField() As CardCircuitCollection
    
    Private privateDataField As CardServiceRequestPrivateData
    
    Private originalTransactionField As CardServiceRequestOriginalTransaction
    
    Private totalAmountField As CardServiceRequestTotalAmount
    
    ''' <summary>
    ''' Backing array for the repeated SaleItem elements; a Nothing array writes no SaleItem element
    ''' at all.
    ''' </summary>
    Private saleItemField() As CardServiceRequestSaleItem
    
    ''' <summary>
    ''' Written as the RequestType attribute, using the XML name of the enum member; a value outside
    ''' the enum makes serialization throw.
    ''' </summary>
    Private requestTypeField As CardRequestType
    
    ''' <summary>
    ''' String attributes like this one are left out when Nothing, and are written as an empty
    ''' attribute when set to an empty string.
    ''' </summary>
    Private applicationSenderField As String
    
    Private workstationIDField As String
    
    Private pOPIDField As String
    
    Private requestIDField As String
    
    Private referenceNumberField As String
    
    '''<remarks/>
    Public Property POSdata() As CardServiceRequestPOSdata
        Get
            ' In practice, child elements follow the order in which the properties are declared:
            ' POSdata, Loyalty, OriginalTransaction, TotalAmount, PrivateData, then SaleItem,
            ' whatever the field order. Moving a property changes the element sequence that a
            ' receiver may check. The getter returns the stored instance itself, so edits through
            ' it change this request.
            Return Me.pOSdataField
        End Get
        Set
            Me.pOSdataField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Loyalty() As CardServiceRequestLoyalty
        Get
            Return Me.loyaltyField
        End Get
        Set
            Me.loyaltyField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property OriginalTransaction() As CardServiceRequestOriginalTransaction
        Get
            Return Me.originalTransactionField
        End Get
        Set
            Me.originalTransactionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property TotalAmount() As CardServiceRequestTotalAmount
        Get
            ' Returns the same object that was assigned, so any nested amount set on it afterwards
            ' is still picked up when the request is serialized.
            Return Me.totalAmountField
        End Get
        Set
            Me.totalAmountField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property PrivateData() As CardServiceRequestPrivateData
        Get
            Return Me.privateDataField
        End Get
        Set
            Me.privateDataField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("SaleItem")>  _
    Public Property SaleItem() As CardServiceRequestSaleItem()
        Get
            ' Returns the array itself rather than a copy. Replacing an element changes what is
            ' serialized, but adding an item requires assigning a new, larger array.
            Return Me.saleItemField
        End Get
        Set
            Me.saleItemField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property RequestType() As CardRequestType
        Get
            ' CardRequestType is a value type, so if it is never assigned, the request is written
            ' with the enum's zero value.
            Return Me.requestTypeField
        End Get
        Set
            Me.requestTypeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ApplicationSender() As String
        Get
            Return Me.applicationSenderField
        End Get
        Set
            Me.applicationSenderField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property WorkstationID() As String
        Get
            Return Me.workstationIDField
        End Get
        Set
            Me.workstationIDField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property POPID() As String
        Get
            Return Me.pOPIDField
        End Get
        Set
            Me.pOPIDField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property RequestID() As String
        Get
            Return Me.requestIDField
        End Get
        Set
            Me.requestIDField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property ReferenceNumber() As String
        Get
            ' No property here checks its text, so whatever is assigned is written to its
            ' attribute unchanged.
            Return Me.referenceNumberField
        End Get
        Set
            Me.referenceNumberField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Class CardServiceRequestPOSdata
    
    ''' <summary>
    ''' A Date element is always written. If it is never assigned, it carries the minimum DateTime
    ''' value in xs:dateTime form.
    ''' </summary>
    Private pOSTimeStampField As Date
    
    ''' <summary>
    ''' This enum element is sent only while ServiceLevelSpecified is True; otherwise the value
    ''' stays local.
    ''' </summary>
    Private serviceLevelField As CardServiceRequestPOSdataServiceLevel
    
    ''' <summary>
    ''' Paired with ServiceLevel by naming convention. XmlSerializer reads this flag to decide
    ''' whether to write ServiceLevel, and sets it to True when the element appears in input.
    ''' </summary>
    Private serviceLevelFieldSpecified As Boolean
    
    ''' <summary>
    ''' Held as text but mapped to the schema integer type, as are ClerkID and OutdoorPosition, so
    ''' this class does no numeric conversion or range check.
    ''' </summary>
    Private shiftNumberField As String
    
    Private clerkIDField As String
    
    Private outdoorPositionField As String
    
    Private choicePayKindField As Boolean
    
    ''' <summary>
    ''' ChoicePayKind follows the same pattern: setting ChoicePayKind to True alone sends nothing
    ''' unless ChoicePayKindSpecified is also True.
    ''' </summary>
    Private choicePayKindFieldSpecified As Boolean
    
    Private languageCodeField As String
    
    ''' <summary>
    ''' The fields behind XmlIgnore properties (card presence, clerk permission, tight control,
    ''' split payment, manual PAN, voice referral and transaction number) never reach the XML. A
    ''' deserialized instance always holds their initial values. Because the class is marked
    ''' Serializable, runtime binary serialization still carries them, since it works on fields.
    ''' </summary>
    Private cardHolderPresentField As Boolean = False
    
    Private cardPresentField As Boolean = False
    
    ''' <summary>
    ''' Every new instance starts with the text 5. The property is XmlIgnore, so this value matters
    ''' only to in-process code that reads ClerkPermission.
    ''' </summary>
    Private clerkPermissionField As String = "5"
    
    Private transactionNumberField As String
    Private splitPaymentField As Boolean = False
    Private manualPanField As Boolean
    Private tightControlField As String
    Private voiceReferralField As Boolean
    
    '''<remarks/>
    Public Sub New ()
        ManualPan = False
        Me.languageCodeField = "en"         'Needed by the card host, otherwise lack of this data causes CP transactions to fail midway
    End Sub


    '''<remarks/>
    Public Property POSTimeStamp() As Date
        Get
            Return Me.pOSTimeStampField
        End Get
        Set
            Me.pOSTimeStampField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ServiceLevel() As CardServiceRequestPOSdataServiceLevel
        Get
            ' Holds the enum's zero value until assigned, even while ServiceLevelSpecified is
            ' False.
            Return Me.serviceLevelField
        End Get
        Set
            Me.serviceLevelField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ServiceLevelSpecified() As Boolean
        Get
            Return Me.serviceLevelFieldSpecified
        End Get
        Set
            Me.serviceLevelFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property ShiftNumber() As String
        Get
            Return Me.shiftNumberField
        End Get
        Set
            Me.shiftNumberField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property ClerkID() As String
        Get
            Return Me.clerkIDField
        End Get
        Set
            Me.clerkIDField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>  _
    Public Property OutdoorPosition() As String
        Get
            Return Me.outdoorPositionField
        End Get
        Set
            Me.outdoorPositionField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property ChoicePayKind() As Boolean
        Get
            Return Me.choicePayKindField
        End Get
        Set
            Me.choicePayKindField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ChoicePayKindSpecified() As Boolean
        Get
            Return Me.choicePayKindFieldSpecified
        End Get
        Set
            Me.choicePayKindFieldSpecified = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property LanguageCode() As String
        Get
            ' A new instance returns en because of the constructor. Setting Nothing drops the
            ' LanguageCode attribute from the output. A received document without the attribute
            ' still leaves en here, because deserialization runs the constructor first.
            Return Me.languageCodeField
        End Get
        Set
            Me.languageCodeField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property CardHolderPresent() As Boolean
        Get
            Return Me.cardHolderPresentField
        End Get
        Set
            Me.cardHolderPresentField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property CardPresent() As Boolean
        Get
            Return Me.cardPresentField
        End Get
        Set
            Me.cardPresentField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ClerkPermission() As String
        Get
            Return Me.clerkPermissionField
        End Get
        Set
            Me.clerkPermissionField = value
        End Set
    End Property
    ''' <summary>
    ''' Has no initializer, so it is Nothing until assigned.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TightControl() As String
        Get
            Return Me.tightControlField
        End Get
        Set
            Me.tightControlField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property SplitPayment() As Boolean
        Get
            Return Me.splitPaymentField
        End Get
        Set
            Me.splitPaymentField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property ManualPan() As Boolean
        Get
            Return Me.manualPanField
        End Get
        Set
            Me.manualPanField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property VoiceReferral() As Boolean
        Get
            Return Me.voiceReferralField
        End Get
        Set
            Me.voiceReferralField = value
        End Set
    End Property


    ''' <summary>
    ''' Memory-only, like the flags above. A value set here is lost when the object is sent as XML
    ''' and rebuilt on the other side.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>  _
    Public Property TransactionNumber() As String
        Get
            Return Me.transactionNumberField
        End Get
        Set
            Me.transactionNumberField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Class CardServiceRequestPrivateData

    ''' <summary>
    ''' Every string here starts as an empty string rather than Nothing, so XmlSerializer writes an
    ''' empty element for each one even when it is unset. For example, a fresh instance produces an
    ''' empty TokenID element instead of leaving it out.
    ''' </summary>
    Private tokenIDField As String = ""
    Private expiryDateField As String = ""
    Private transactionModeField As String = ""
    Private tranactionRefNoField As String = ""
    Private testCaseIdField As String = ""
    Private guardianConfigIdField As String = ""
    Private posReferenceField As String = ""
    Private transactionRRNField As String = ""
    ''' <summary>
    ''' Booleans without a Specified partner are always written, so a fresh instance sends false for
    ''' both CanCancelTransaction and CancelTransaction.
    ''' </summary>
    Private canCancelTransactionField As Boolean = False
    Private cancelTransactionField As Boolean = False
    ''' <summary>
    ''' A Decimal element written as 0 when unset. With no Specified flag, CashbackAmount cannot be
    ''' left out of the XML.
    ''' </summary>
    Private cashbackAmountField As Decimal = 0D

	
    '''<remarks/>
    Public Property TokenID() As String
        Get
            ' Child elements of PrivateData follow property order: TokenID, ExpiryDate,
            ' TransactionMode, TransactionRefNo, TestCaseId, GuardianConfigId, PosReference,
            ' CanCancelTransaction, CancelTransaction, TransactionRRN, VoidAssociatedPreauths,
            ' CashbackAmount.
            Return Me.tokenIDField
        End Get
        Set
            Me.tokenIDField = value
        End Set
    End Property

    Public Property ExpiryDate() As String
        Get
            Return Me.expiryDateField
        End Get
        Set
            Me.expiryDateField = value
        End Set
    End Property


    '''<remarks/>
    Public Property TransactionMode() As String
        Get
            Return Me.transactionModeField
        End Get
        Set
            Me.transactionModeField = value
        End Set
    End Property

    '''<remarks/>
    Public Property TransactionRefNo() As String
        Get
            ' The XML element is named after the property, TransactionRefNo, not after this
            ' backing field.
            Return Me.tranactionRefNoField
        End Get
        Set
            Me.tranactionRefNoField = value
        End Set
    End Property

    '''<remarks/>
    Public Property TestCaseId() As String
        Get
            Return Me.testCaseIdField
        End Get
        Set
            Me.testCaseIdField = value
        End Set
    End Property

    '''<remarks/>
    Public Property GuardianConfigId() As String
        Get
            Return Me.guardianConfigIdField
        End Get
        Set
            Me.guardianConfigIdField = value
        End Set
    End Property

    '''<remarks/>
    Public Property PosReference() As String
        Get
            Return Me.posReferenceField
        End Get
        Set
            Me.posReferenceField = value
        End Set
    End Property

    '''<remarks/>
    Public Property CanCancelTransaction() As Boolean
        Get
            Return Me.canCancelTransactionField
        End Get
        Set
            Me.canCancelTransactionField = value
        End Set
    End Property

    Public Property CancelTransaction() As Boolean
        Get
            Return Me.cancelTransactionField
        End Get
        Set
            Me.cancelTransactionField = value
        End Set
    End Property

    Public Property TransactionRRN() As String
        Get
            Return Me.transactionRRNField
        End Get
        Set
            Me.transactionRRNField = value
        End Set
    End Property


    ''' <summary>
    ''' Has no initializer, so it starts False and, like the other Booleans here, is always written.
    ''' </summary>
    Private voidAssoicatedPreAuthsField As Boolean
    Public Property VoidAssociatedPreauths() As Boolean
        Get
            Return Me.voidAssoicatedPreAuthsField
        End Get
        Set
            Me.voidAssoicatedPreAuthsField = value
        End Set
    End Property


    Public Property CashbackAmount() As Decimal
        Get
            Return Me.cashbackAmountField
        End Get
        Set
            Me.cashbackAmountField = value
        End Set
    End Property
End Class


'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Class CardTrack

    ''' <summary>
    ''' Track data written under the element name Byte. A Nothing array writes no element.
    ''' </summary>
    Private byteField() As Byte
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("Byte")>  _
    Public Property [Byte]() As Byte()
        Get
            ' Returns the stored array reference, so changing its bytes changes the track data
            ' that gets serialized.
            Return Me.byteField
        End Get
        Set
            Me.byteField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceRequestLoyaltyLoyaltyCard
    Inherits CardTrack

    ''' <summary>
    ''' Because this type inherits CardTrack, a LoyaltyCard element carries the track bytes as a
    ''' child element and this PAN as an attribute on the same element.
    ''' </summary>
    Private loyaltyPANField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property LoyaltyPAN() As String
        Get
            Return Me.loyaltyPANField
        End Get
        Set(value As String)
            Me.loyaltyPANField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceRequestLoyalty
    '''<remarks/>
    Private loyaltyCardField As CardServiceRequestLoyaltyLoyaltyCard

    '''<remarks/>
    Private mOPruleField As CardServiceRequestLoyaltyMOPrule

    '''<remarks/>
    Private loyaltyAmountField As Single

    '''<remarks/>
    Private loyaltyAmountFieldSpecified As Boolean

    '''<remarks/>
    Private loyaltyFlagField As Boolean

    '''<remarks/>
    Public Property LoyaltyCard() As CardServiceRequestLoyaltyLoyaltyCard
        Get
            ' When Nothing, no LoyaltyCard element is written, and an input without one leaves
            ' this Nothing.
            Return Me.loyaltyCardField
        End Get
        Set(value As CardServiceRequestLoyaltyLoyaltyCard)
            Me.loyaltyCardField = value
        End Set
    End Property

    '''<remarks/>
    Public Property MOPrule() As CardServiceRequestLoyaltyMOPrule
        Get
            Return Me.mOPruleField
        End Get
        Set
            Me.mOPruleField = value
        End Set
    End Property

    '''<remarks/>
    Public Property LoyaltyAmount() As Single
        Get
            ' Single keeps about seven significant digits, so a value such as 1234567.89 is stored
            ' as 1234567.875. It is written only while LoyaltyAmountSpecified is True.
            Return Me.loyaltyAmountField
        End Get
        Set
            Me.loyaltyAmountField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property LoyaltyAmountSpecified() As Boolean
        Get
            Return Me.loyaltyAmountFieldSpecified
        End Get
        Set
            Me.loyaltyAmountFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property LoyaltyFlag() As Boolean
        Get
            ' A Boolean attribute with no Specified partner, so LoyaltyFlag always appears, as
            ' false when unset.
            Return Me.loyaltyFlagField
        End Get
        Set
            Me.loyaltyFlagField = value
        End Set
    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceRequestLoyaltyMOPrule

    '''<remarks/>
    Private cardPANField As String

    '''<remarks/>
    Private cardCircuitField As CardCircuitType

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CardPAN() As String
        Get
            Return Me.cardPANField
        End Get
        Set
            Me.cardPANField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property CardCircuit() As CardCircuitType
        Get
            ' An enum attribute with no Specified flag, so it is always written, using the enum's
            ' zero value when unset.
            Return Me.cardCircuitField
        End Get
        Set
            Me.cardCircuitField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardCircuitCollection

    ''' <summary>
    ''' Each string becomes its own CardCircuitState element with no wrapper; an array of three
    ''' strings gives three sibling elements.
    ''' </summary>
    Private cardCircuitStateField() As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute()>
    Public Property CardCircuitState() As String()
        Get
            Return Me.cardCircuitStateField
        End Get
        Set
            Me.cardCircuitStateField = value
        End Set
    End Property

End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceRequestOriginalTransaction

    '''<remarks/>
    Private terminalIDField As String

    '''<remarks/>
    Private terminalBatchField As String

    '''<remarks/>
    Private sTANField As String

    '''<remarks/>
    Private timeStampField As Date

    '''<remarks/>
    Private applicationIDField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TerminalID() As String
        Get
            Return Me.terminalIDField
        End Get
        Set
            Me.terminalIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TerminalBatch() As String
        Get
            Return Me.terminalBatchField
        End Get
        Set
            Me.terminalBatchField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>
    Public Property STAN() As String
        Get
            ' STAN and ApplicationID are text mapped to the schema integer type and written as
            ' attributes, not elements.
            Return Me.sTANField
        End Get
        Set
            Me.sTANField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TimeStamp() As Date
        Get
            ' A DateTime attribute that is always written, carrying the minimum date if never
            ' assigned.
            Return Me.timeStampField
        End Get
        Set
            Me.timeStampField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")>
    Public Property ApplicationID() As String
        Get
            Return Me.applicationIDField
        End Get
        Set
            Me.applicationIDField = value
        End Set
    End Property
End Class

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceRequestSaleItem
    '''<remarks/>
    Private productCodeField As String

    '''<remarks/>
    Private amountField As Decimal

    '''<remarks/>
    Private unitMeasureField As UnitOfMeasureCode

    '''<remarks/>
    Private unitMeasureFieldSpecified As Boolean

    '''<remarks/>
    Private unitPriceField As Decimal

    '''<remarks/>
    Private unitPriceFieldSpecified As Boolean

    '''<remarks/>
    Private quantityField As Decimal

    '''<remarks/>
    Private quantityFieldSpecified As Boolean

    '''<remarks/>
    Private taxCodeField As String

    '''<remarks/>
    Private additionalProductCodeField As String

    '''<remarks/>
    Private itemIDField As String

    '''<remarks/>
    Private additionalProductInfoField As String

    '''<remarks/>
    Private typeMovementField As String

    '''<remarks/>
    Private saleChannelField As String

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="integer")>
    Public Property ProductCode() As String
        Get
            ' Text mapped to the schema integer type; a Nothing value leaves the ProductCode
            ' element out.
            Return Me.productCodeField
        End Get
        Set
            Me.productCodeField = value
        End Set
    End Property

    '''<remarks/>
    Public Property Amount() As Decimal
        Get
            ' Amount has no Specified flag, so it is always written, as 0 when unset.
            Return Me.amountField
        End Get
        Set
            Me.amountField = value
        End Set
    End Property

    '''<remarks/>
    Public Property UnitMeasure() As UnitOfMeasureCode
        Get
            ' UnitMeasure, UnitPrice and Quantity each pair with a Specified flag. For example,
            ' Quantity of 2.5 with QuantitySpecified left False sends no Quantity element, while
            ' setting both sends a Quantity element holding 2.5.
            Return Me.unitMeasureField
        End Get
        Set
            Me.unitMeasureField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property UnitMeasureSpecified() As Boolean
        Get
            Return Me.unitMeasureFieldSpecified
        End Get
        Set
            Me.unitMeasureFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property UnitPrice() As Decimal
        Get
            Return Me.unitPriceField
        End Get
        Set
            Me.unitPriceField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property UnitPriceSpecified() As Boolean
        Get
            Return Me.unitPriceFieldSpecified
        End Get
        Set
            Me.unitPriceFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property Quantity() As Decimal
        Get
            Return Me.quantityField
        End Get
        Set
            Me.quantityField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property QuantitySpecified() As Boolean
        Get
            Return Me.quantityFieldSpecified
        End Get
        Set
            Me.quantityFieldSpecified = value
        End Set
    End Property

    '''<remarks/>
    Public Property TaxCode() As String
        Get
            Return Me.taxCodeField
        End Get
        Set
            Me.taxCodeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute(DataType:="positiveInteger")>
    Public Property AdditionalProductCode() As String
        Get
            ' Mapped to the schema positiveInteger type while held as text, so zero or a negative
            ' number here breaks schema validity.
            Return Me.additionalProductCodeField
        End Get
        Set
            Me.additionalProductCodeField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="ID")>
    Public Property ItemID() As String
        Get
            ' Typed as schema ID, which requires a colon-free XML name that is unique within the
            ' document. Under validation, two sale items in one request cannot share an ItemID.
            Return Me.itemIDField
        End Get
        Set
            Me.itemIDField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AdditionalProductInfo() As String
        Get
            Return Me.additionalProductInfoField
        End Get
        Set
            Me.additionalProductInfoField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property TypeMovement() As String
        Get
            Return Me.typeMovementField
        End Get
        Set
            Me.typeMovementField = value
        End Set
    End Property

    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property SaleChannel() As String
        Get
            Return Me.saleChannelField
        End Get
        Set
            Me.saleChannelField = value
        End Set
    End Property
End Class
