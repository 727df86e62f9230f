' Defines the object graph that XmlSerializer rebuilds from a card service response document, in
' the same namespace as the request. Header values (request type, sender, workstation, POP,
' request ID and overall result) come from attributes on the root element. Terminal, tender,
' loyalty, sale item and original header data come from child elements. The class only stores
' values; any check that a response matches a sent request happens outside it.
Imports System.Xml.Serialization

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace"),  _
 System.Xml.Serialization.XmlRootAttribute(Namespace:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Public Class CardServiceResponse
    
    ''' <summary>
    ''' Each child-element property is Nothing after deserialization when the response lacks that
    ''' element.
    ''' </summary>
    Private terminalField As CardServiceResponseTerminal
    
    Private tenderField As CardServiceResponseTender
    
    Private loyaltyField As CardServiceResponseLoyalty
    
    ''' <summary>
    ''' Filled from repeated SaleItem elements with no wrapper. When the response has none, the
    ''' array may be Nothing, so check before indexing.
    ''' </summary>
    Private saleItemField() As CardServiceResponseSaleItem
    
    Private originalHeaderField As CardServiceResponseOriginalHeader
    
    ''' <summary>
    ''' An enum attribute with no Specified flag; if the attribute is missing, it keeps the enum's
    ''' zero value.
    ''' </summary>
    Private requestTypeField As CardRequestType
    
    Private applicationSenderField As String
    
    Private workstationIDField As String
    
    Private pOPIDField As String
    
    Private requestIDField As String
    
    ''' <summary>
    ''' If the root lacks OverallResult, this keeps the enum's zero value, which is
    ''' indistinguishable from a response that actually sent that member.
    ''' </summary>
    Private overallResultField As RequestResultType
    
    '''<remarks/>
    Public Property Terminal() As CardServiceResponseTerminal
        Get
            Return Me.terminalField
        End Get
        Set
            Me.terminalField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Tender() As CardServiceResponseTender
        Get
            Return Me.tenderField
        End Get
        Set
            Me.tenderField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property Loyalty() As CardServiceResponseLoyalty
        Get
            Return Me.loyaltyField
        End Get
        Set
            Me.loyaltyField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlElementAttribute("SaleItem")>  _
    Public Property SaleItem() As CardServiceResponseSaleItem()
        Get
            Return Me.saleItemField
        End Get
        Set
            Me.saleItemField = value
        End Set
    End Property
    
    '''<remarks/>
    Public Property OriginalHeader() As CardServiceResponseOriginalHeader
        Get
            Return Me.originalHeaderField
        End Get
        Set
            Me.originalHeaderField = value
        End Set
    End Property
    
    '''<remarks/>
    <System.Xml.Serialization.XmlAttributeAttribute()>  _
    Public Property RequestType() As CardRequestType
        Get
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
    Public Property OverallResult() As RequestResultType
        Get
            Return Me.overallResultField
        End Get
        Set
            Me.overallResultField = value
        End Set
    End Property
End Class
