' Carries six values that XmlSerializer writes as attributes of one element of an unnamed type in
' the IXRetail namespace: a request type, four identifying strings and an overall result. Each
' property only stores and returns its backing field, with no checks.
Imports System.Xml.Serialization

<System.Serializable(),  _
 System.Diagnostics.DebuggerStepThrough(),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=true, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>  _
Partial Public Class ServiceResponseOriginalHeader

    Private requestTypeField As ServiceRequestType

    Private applicationSenderField As String

    Private workstationIDField As String

    Private pOPIDField As String

    Private requestIDField As String

    Private overallResultField As RequestResultType

    ''' <summary>
    ''' RequestType and OverallResult are value types with no Specified companion, so both are
    ''' written on every serialization even when never set; an unset OverallResult appears as
    ''' Success, the 0 member of RequestResultType.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property RequestType() As ServiceRequestType
        Get
            Return Me.requestTypeField
        End Get
        Set(ByVal value As ServiceRequestType)
            Me.requestTypeField = value
        End Set
    End Property

    ''' <summary>
    ''' A string attribute left as Nothing is omitted from the output rather than written empty, and
    ''' an absent attribute reads back as Nothing.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property ApplicationSender() As String
        Get
            Return Me.applicationSenderField
        End Get
        Set(ByVal value As String)
            Me.applicationSenderField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property WorkstationID() As String
        Get
            Return Me.workstationIDField
        End Get
        Set(ByVal value As String)
            Me.workstationIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property POPID() As String
        Get
            Return Me.pOPIDField
        End Get
        Set(ByVal value As String)
            Me.pOPIDField = value
        End Set
    End Property

    ''' <summary>
    ''' RequestID is kept as text, so leading zeros and non-digit ids pass through unchanged.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property RequestID() As String
        Get
            Return Me.requestIDField
        End Get
        Set(ByVal value As String)
            Me.requestIDField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()> _
    Public Property OverallResult() As RequestResultType
        Get
            Return Me.overallResultField
        End Get
        Set(ByVal value As RequestResultType)
            Me.overallResultField = value
        End Set
    End Property
End Class
