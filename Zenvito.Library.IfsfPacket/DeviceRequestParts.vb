Imports System.Xml.Serialization

''' <summary>
''' The Input element of a DeviceRequest: the device to read from and the command for it.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestInput

    ''' <summary>
    ''' Written as a child Command element whose attributes and text come from
    ''' DeviceRequestInputCommand. Left as Nothing, no Command element is written.
    ''' </summary>
    Private commandField As DeviceRequestInputCommand

    Private inDeviceTargetField As DeviceType

    Public Property Command() As DeviceRequestInputCommand
        Get
            Return Me.commandField
        End Get
        Set(value As DeviceRequestInputCommand)
            Me.commandField = value
        End Set
    End Property

    ''' <summary>
    ''' Written as an attribute on the Input element itself, not as a child element.
    ''' </summary>
    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property InDeviceTarget() As DeviceType
        Get
            Return Me.inDeviceTargetField
        End Get
        Set(value As DeviceType)
            Me.inDeviceTargetField = value
        End Set
    End Property
End Class

''' <summary>
''' Puts the command on a single element: the length limits become attributes, and the CommandType
''' value becomes the text between the tags.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestInputCommand

    ''' <summary>
    ''' Length, MinLength and MaxLength are kept as strings and passed to the XML as they are.
    ''' Nothing here parses them or compares MinLength with MaxLength, and a Nothing value drops
    ''' that attribute from the output.
    ''' </summary>
    Private lengthField As String

    Private minLengthField As String

    Private maxLengthField As String

    Private valueField As CommandType

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property Length() As String
        Get
            Return Me.lengthField
        End Get
        Set(value As String)
            Me.lengthField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property MinLength() As String
        Get
            Return Me.minLengthField
        End Get
        Set(value As String)
            Me.minLengthField = value
        End Set
    End Property

    <System.Xml.Serialization.XmlAttributeAttribute()>
    Public Property MaxLength() As String
        Get
            Return Me.maxLengthField
        End Get
        Set(value As String)
            Me.maxLengthField = value
        End Set
    End Property

    ''' <summary>
    ''' Becomes the text of the Command element, so it shares that element with the three length
    ''' attributes above.
    ''' </summary>
    <System.Xml.Serialization.XmlTextAttribute()>
    Public Property Value() As CommandType
        Get
            Return Me.valueField
        End Get
        Set(value As CommandType)
            Me.valueField = value
        End Set
    End Property
End Class

''' <summary>
''' Has no members, so the serializer writes it as an empty element. When reading, any child content
''' it finds has no matching member and is skipped.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestEvent

End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestPrivateData

    ''' <summary>
    ''' Has no Specified partner, so it is written on every serialization, as false when never set.
    ''' Reading an element without it leaves False, which cannot be told apart from an explicit
    ''' false.
    ''' </summary>
    Private cardPresentedField As Boolean

    Public Property CardPresented() As Boolean
        Get
            Return Me.cardPresentedField
        End Get
        Set(value As Boolean)
            Me.cardPresentedField = value
        End Set
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestOutputTextLine

    Private valueField As String

    ''' <summary>
    ''' The line's text is the element's whole content. A Nothing value still yields the element,
    ''' just with no text.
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
''' Has no members; only whether an instance is present decides whether an empty element is written.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("xsd", "2.0.50727.3038"),
 System.SerializableAttribute(),
 System.Diagnostics.DebuggerStepThroughAttribute(),
 System.ComponentModel.DesignerCategoryAttribute("code"),
 System.Xml.Serialization.XmlTypeAttribute(AnonymousType:=True)>
Public Class DeviceRequestOutputBuzzer

End Class
