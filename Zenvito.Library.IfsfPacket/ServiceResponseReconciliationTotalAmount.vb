' Models one reconciliation total for XmlSerializer in the IXRetail namespace: seven properties
' become attributes and the amount becomes the element's text. Currency and CardCircuit follow the
' serializer's Specified pattern and appear only when their flag is True; the other members have
' no such flag.
Imports System.Xml.Serialization

<System.Serializable(),  _
System.Diagnostics.DebuggerStepThrough(),  _
System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
System.ComponentModel.DesignerCategoryAttribute("code"),  _
System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Partial Public Class ServiceResponseReconciliationTotalAmount

    Private numberPaymentsField As String

    Private paymentTypeField As TransactionType

    Private currencyField As CurrencyCode

    Private currencyFieldSpecified As Boolean

    Private cardCircuitField As String

    Private cardCircuitFieldSpecified As Boolean

    Private acquirerField As String

    Private cashBackField As Decimal

    Private valueField As Decimal

    ''' <summary>
    ''' With XmlSerializer, DataType integer requires a String property, so the count is held as
    ''' text such as "12" and must be parsed before any arithmetic.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="integer")> _
    Public Property NumberPayments() As String
        Get
            Return Me.numberPaymentsField
        End Get
        Set(ByVal value As String)
            Me.numberPaymentsField = value
        End Set
    End Property

    ''' <summary>
    ''' PaymentType has no Specified flag, so it is written on every serialization, even when never
    ''' set.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property PaymentType() As TransactionType
        Get
            Return Me.paymentTypeField
        End Get
        Set(ByVal value As TransactionType)
            Me.paymentTypeField = value
        End Set
    End Property

    ''' <summary>
    ''' Setting Currency = EUR without CurrencySpecified = True writes no Currency attribute. On
    ''' reading, the flag is set only when the attribute is present; an absent one leaves Currency
    ''' at ADP, the 0 member.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property Currency() As CurrencyCode
        Get
            Return Me.currencyField
        End Get
        Set(ByVal value As CurrencyCode)
            Me.currencyField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property CurrencySpecified() As Boolean
        Get
            Return Me.currencyFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.currencyFieldSpecified = value
        End Set
    End Property

    ''' <summary>
    ''' CardCircuit is free text rather than CardCircuitType, yet it still needs
    ''' CardCircuitSpecified = True to be written, even when the string is not Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property CardCircuit() As String
        Get
            Return Me.cardCircuitField
        End Get
        Set(ByVal value As String)
            Me.cardCircuitField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlIgnoreAttribute()> _
    Public Property CardCircuitSpecified() As Boolean
        Get
            Return Me.cardCircuitFieldSpecified
        End Get
        Set(ByVal value As Boolean)
            Me.cardCircuitFieldSpecified = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property Acquirer() As String
        Get
            Return Me.acquirerField
        End Get
        Set(ByVal value As String)
            Me.acquirerField = value
        End Set
    End Property

    ''' <summary>
    ''' Cashback has no Specified flag, so a total with no cashback still writes Cashback as 0.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute(DataType:="decimal")> _
    Public Property Cashback() As Decimal
        Get
            Return Me.cashBackField
        End Get
        Set(ByVal value As Decimal)
            Me.cashBackField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlText places Value between the element's tags, so a Value of 12.50 serializes as the text
    ''' 12.50 after the attributes.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()> _
    Public Property Value() As Decimal
        Get
            Return Me.valueField
        End Get
        Set(ByVal value As Decimal)
            Me.valueField = value
        End Set
    End Property
End Class
