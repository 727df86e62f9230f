Imports System.Xml.Serialization

''' <summary>
''' The answer to a DeviceRequest. Like DeviceRequest, its root element has no namespace.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True),
 System.Xml.Serialization.XmlRootAttribute([Namespace]:="", IsNullable:=False)>
Public Class DeviceResponse

    ''' <summary>
    ''' Marked with XmlElement rather than XmlArray, so each item is written as a sibling Output
    ''' element directly under DeviceResponse, with no wrapper. Nothing or an empty array writes no
    ''' Output element. Reading builds the array from every Output element found.
    ''' </summary>
    Private outputField As DeviceResponseOutput()

    ''' <summary>
    ''' A single optional child element; left as Nothing, no Input element is written.
    ''' </summary>
    Private inputField As DeviceResponseInput

    ''' <summary>
    ''' Written as an attribute on the root element, alongside the three string attributes and
    ''' OverallResult below.
    ''' </summary>
    Private requestTypeField As DeviceRequestType

    ''' <summary>
    ''' ApplicationSender, WorkstationID and RequestID are plain strings with no checks here. Each
    ''' is omitted from the root element while it is Nothing, and after a read it is Nothing if the
    ''' attribute was absent.
    ''' </summary>
    Private applicationSenderField As String

    Private workstationIDField As String

    Private requestIDField As String

    ''' <summary>
    ''' The overall result sits on the root element. Each Output item and the Input element carry
    ''' their own result in the same type, and nothing here keeps them consistent with this value.
    ''' </summary>
    Private overallResultField As RequestResultType1

    <System.Xml.Serialization.XmlElementAttribute("Output")>
    Public Property Output() As DeviceResponseOutput()
        Get
            Return Me.outputField
        End Get
        Set(value As DeviceResponseOutput())
            Me.outputField = value
        End Set
    End Property

    Public Property Input() As DeviceResponseInput
        Get
            Return Me.inputField
        End Get
        Set(value As DeviceResponseInput)
            Me.inputField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property RequestType() As DeviceRequestType
        Get
            Return Me.requestTypeField
        End Get
        Set(value As DeviceRequestType)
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
    Public Property OverallResult() As RequestResultType1
        Get
            Return Me.overallResultField
        End Get
        Set(value As RequestResultType1)
            Me.overallResultField = value
        End Set
    End Property
End Class

''' <summary>
''' One entry per output device. It carries only two attributes, so every Output element it produces
''' has no children or text.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceResponseOutput

    ''' <summary>
    ''' Names the device this entry reports on. Several entries in DeviceResponse.Output may exist,
    ''' one per device.
    ''' </summary>
    Private outDeviceTargetField As DeviceType

    ''' <summary>
    ''' Result for this device alone, separate from DeviceResponse.OverallResult.
    ''' </summary>
    Private outResultField As RequestResultType1

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OutDeviceTarget() As DeviceType
        Get
            Return Me.outDeviceTargetField
        End Get
        Set(value As DeviceType)
            Me.outDeviceTargetField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property OutResult() As RequestResultType1
        Get
            Return Me.outResultField
        End Get
        Set(value As RequestResultType1)
            Me.outResultField = value
        End Set
    End Property
End Class

''' <summary>
''' Combines a child InputValue element with two attributes that say which device was read and how
''' the read ended.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceResponseInput

    ''' <summary>
    ''' Holds what the user entered. Left as Nothing, no InputValue element is written, for example
    ''' when the read produced no value.
    ''' </summary>
    Private inputValueField As InputValueType

    Private inDeviceTargetField As DeviceType

    ''' <summary>
    ''' Result of the input step, kept apart from DeviceResponse.OverallResult and from any Output
    ''' result.
    ''' </summary>
    Private inResultField As RequestResultType1

    Public Property InputValue() As InputValueType
        Get
            Return Me.inputValueField
        End Get
        Set(value As InputValueType)
            Me.inputValueField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property InDeviceTarget() As DeviceType
        Get
            Return Me.inDeviceTargetField
        End Get
        Set(value As DeviceType)
            Me.inDeviceTargetField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property InResult() As RequestResultType1
        Get
            Return Me.inResultField
        End Get
        Set(value As RequestResultType1)
            Me.inResultField = value
        End Set
    End Property
End Class

''' <summary>
''' The value entered on the device: text, a number (written only while InNumberSpecified is
''' True) or a yes/no answer.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class InputValueType

    ''' <summary>
    ''' Written as an InString child element. Nothing leaves the element out, and after a read it
    ''' stays Nothing if none was sent.
    ''' </summary>
    Private inStringField As String

    ''' <summary>
    ''' Defaults to 0. Setting InNumber to 5 while InNumberSpecified is False writes no InNumber
    ''' element, so the 5 is lost on output.
    ''' </summary>
    Private inNumberField As Decimal

    Private inNumberSpecifiedField As Boolean

    ''' <summary>
    ''' Unlike InNumber, it has no Specified flag. An InBoolean element is written every time, as
    ''' false when never set, even when the entry is really text or a number.
    ''' </summary>
    Private inBooleanField As Boolean

    Public Property InString() As String
        Get
            Return Me.inStringField
        End Get
        Set(value As String)
            Me.inStringField = value
        End Set
    End Property

    Public Property InNumber() As Decimal
        Get
            Return Me.inNumberField
        End Get
        Set(value As Decimal)
            Me.inNumberField = value
        End Set
    End Property

    ''' <summary>
    ''' Read as the Specified partner of InNumber. The serializer sets it True only when an InNumber
    ''' element was present, so a received 0 can be told apart from no number.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnoreAttribute()>
    Public Property InNumberSpecified() As Boolean
        Get
            Return Me.inNumberSpecifiedField
        End Get
        Set(value As Boolean)
            Me.inNumberSpecifiedField = value
        End Set
    End Property

    Public Property InBoolean() As Boolean
        Get
            Return Me.inBooleanField
        End Get
        Set(value As Boolean)
            Me.inBooleanField = value
        End Set
    End Property
End Class
