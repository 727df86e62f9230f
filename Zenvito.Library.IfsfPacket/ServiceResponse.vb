Imports System.Xml.Serialization

''' <summary>
''' Root of the answer to a ServiceRequest in the IXRetail namespace. A report answer carries
''' the terminal, the reconciliation totals and the authorisation time.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace"),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.nrf-arts.org/IXRetail/namespace", IsNullable:=False)>
Public Class ServiceResponse

    ''' <summary>
    ''' Each of the four object fields here becomes a child element named after its property. Each
    ''' is left out of the XML when Nothing, so a response can carry any subset of them.
    ''' </summary>
    Private terminalField As ServiceResponseTerminal

    Private reconciliationField As ServiceResponseReconciliation

    Private authorisationField As ServiceResponseAuthorisation

    Private originalHeaderField As ServiceResponseOriginalHeader

    ''' <summary>
    ''' Uses the same ServiceRequestType enum as ServiceRequest. As a value-type attribute, it is
    ''' always written, even when never set.
    ''' </summary>
    Private requestTypeField As ServiceRequestType

    Private applicationSenderField As String

    Private workstationIDField As String

    ''' <summary>
    ''' RequestID, WorkstationID and ApplicationSender carry the same attribute names as the
    ''' request's. Each is omitted when Nothing.
    ''' </summary>
    Private requestIDField As String

    ''' <summary>
    ''' RequestResultType is an enum, so OverallResult is always written as an attribute. An unset
    ''' value goes out as the enum's default.
    ''' </summary>
    Private overallResultField As RequestResultType

    Public Property Terminal() As ServiceResponseTerminal
        Get
            Return Me.terminalField
        End Get
        Set(value As ServiceResponseTerminal)
            Me.terminalField = value
        End Set
    End Property

    Public Property Reconciliation() As ServiceResponseReconciliation
        Get
            Return Me.reconciliationField
        End Get
        Set(value As ServiceResponseReconciliation)
            Me.reconciliationField = value
        End Set
    End Property

    Public Property Authorisation() As ServiceResponseAuthorisation
        Get
            Return Me.authorisationField
        End Get
        Set(value As ServiceResponseAuthorisation)
            Me.authorisationField = value
        End Set
    End Property

    Public Property OriginalHeader() As ServiceResponseOriginalHeader
        Get
            Return Me.originalHeaderField
        End Get
        Set(value As ServiceResponseOriginalHeader)
            Me.originalHeaderField = value
        End Set
    End Property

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

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OverallResult() As RequestResultType
        Get
            Return Me.overallResultField
        End Get
        Set(value As RequestResultType)
            Me.overallResultField = value
        End Set
    End Property
End Class

''' <summary>
''' Holds only attributes, so it serialises as an empty Terminal element with TerminalID,
''' TerminalBatch and STAN as its attributes. A Nothing string drops its attribute.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class ServiceResponseTerminal

    Private terminalIDField As String

    Private terminalBatchField As String

    Private sTANField As String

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
    ''' Kept as a string, so the value is written exactly as stored, leading zeros included.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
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
''' Serialised only as the Reconciliation child of a ServiceResponse. Its content is the list of
''' totals.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class ServiceResponseReconciliation

    ''' <summary>
    ''' Each array entry is written as its own TotalAmount element directly under Reconciliation,
    ''' with no wrapper element. When the array is Nothing, no TotalAmount elements are written.
    ''' </summary>
    Private totalAmountField As ServiceResponseReconciliationTotalAmount()

    ''' <summary>
    ''' Naming the element TotalAmount here is what flattens the array. Without this attribute,
    ''' XmlSerializer would nest the items inside a TotalAmount wrapper, each item named after its
    ''' type.
    ''' </summary>
    <System.Xml.Serialization.XmlElementAttribute("TotalAmount")>
    Public Property TotalAmount() As ServiceResponseReconciliationTotalAmount()
        Get
            Return Me.totalAmountField
        End Get
        Set(value As ServiceResponseReconciliationTotalAmount())
            Me.totalAmountField = value
        End Set
    End Property
End Class

''' <summary>
''' Only attributes, AcquirerID and TimeStamp, so the Authorisation element itself has no content.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True, [Namespace]:="http://www.nrf-arts.org/IXRetail/namespace")>
Public Class ServiceResponseAuthorisation

    Private acquirerIDField As String

    ''' <summary>
    ''' A Date value type is always written. When never set, it carries Date.MinValue.
    ''' </summary>
    Private timeStampField As Date

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property AcquirerID() As String
        Get
            Return Me.acquirerIDField
        End Get
        Set(value As String)
            Me.acquirerIDField = value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer writes a Date attribute as an xs:dateTime string and parses that form back
    ''' when reading.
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
End Class
