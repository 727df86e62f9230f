Imports System.Xml.Serialization

''' <summary>
''' The TotalAmount element of a card request: the amount is the element text, the currency
''' an attribute written only while CurrencySpecified is True.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class CardServiceRequestTotalAmount

    ''' <summary>
    ''' Backing value for the Currency attribute; when a TotalAmount is read, the XmlSerializer
    ''' fills it only if the attribute is present.
    ''' </summary>
    Private currencyField As CurrencyCode

    ''' <summary>
    ''' Paired with Currency by the XmlSerializer's Specified naming rule. Reading sets it True only
    ''' when a Currency attribute was found, so False after a read means the sender gave no
    ''' currency.
    ''' </summary>
    Private currencySpecifiedField As Boolean

    Private valueField As Decimal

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
            Return Me.currencySpecifiedField
        End Get
        Set(value As Boolean)
            Me.currencySpecifiedField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as the element's own text, so an amount of 12.50 comes out as 12.50 between the
    ''' TotalAmount tags. Decimal keeps the scale it was given, and an unset amount is written as 0.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As Decimal
        Get
            Return Me.valueField
        End Get
        Set(value As Decimal)
            Me.valueField = value
        End Set
    End Property
End Class
