Imports System.Xml.Serialization

''' <summary>
''' Root of a service request (login, logoff, reports) in the IXRetail namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace"),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace", IsNullable:=False)>
Public Class ServiceRequest

    ''' <summary>
    ''' Written as a child element named POSdata. When it is Nothing, the element is left out of the
    ''' XML.
    ''' </summary>
    Private pOSdataField As ServiceRequestPOSdata

    ''' <summary>
    ''' Serialised as an attribute. Because an enum is a value type, it is always written, so an
    ''' unset field goes out as the enum's default value.
    ''' </summary>
    Private requestTypeField As ServiceRequestType

    ''' <summary>
    ''' This string and the two below become attributes. Each is omitted when Nothing, and an empty
    ''' string gives an empty attribute.
    ''' </summary>
    Private applicationSenderField As String

    Private workstationIDField As String

    Private requestIDField As String

    Public Property POSdata() As ServiceRequestPOSdata
        Get
            Return Me.pOSdataField
        End Get
        Set(value As ServiceRequestPOSdata)
            Me.pOSdataField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlAttributeAttribute makes this an attribute of the ServiceRequest element rather than a
    ''' child element. Attributes are written without a namespace prefix.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RequestType() As ServiceRequestType
        Get
            Return Me.requestTypeField
        End Get
        Set(value As ServiceRequestType)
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
    Public Property RequestID() As String
        Get
            Return Me.requestIDField
        End Get
        Set(value As String)
            Me.requestIDField = value
        End Set
    End Property
End Class

''' <summary>
''' Has no root attribute, so it is serialised only as the POSdata element inside a ServiceRequest.
''' AnonymousType keeps its class name out of the schema.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class ServiceRequestPOSdata

    ''' <summary>
    ''' A Date is a value type with no Specified flag, so POSTimeStamp is always written. When never
    ''' set, it carries Date.MinValue.
    ''' </summary>
    Private pOSTimeStampField As Date

    ''' <summary>
    ''' ClerkID is a child element, not an attribute, and is omitted when Nothing.
    ''' </summary>
    Private clerkIDField As String

    Public Property POSTimeStamp() As Date
        Get
            Return Me.pOSTimeStampField
        End Get
        Set(value As Date)
            Me.pOSTimeStampField = value
        End Set
    End Property

    Public Property ClerkID() As String
        Get
            Return Me.clerkIDField
        End Get
        Set(value As String)
            Me.clerkIDField = value
        End Set
    End Property
End Class
