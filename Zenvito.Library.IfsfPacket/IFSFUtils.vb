' Converts IFSF messages between XML text and the packet classes. BreakoutPacket reads the schema
' name from a buffer, maps it through GetRequestType to a RequestType, and deserializes the buffer
' into the matching class, exposing the object in DeserializedObject and the kind in
' TypeofRequest. CreateXMLFromObject goes the other way and leaves the serialized text in
' ResponseXML. Both methods return 0 on success and 1 otherwise, logging any exception they catch
' instead of throwing it. The kind, object and XML live in instance fields that later calls
' overwrite, so read them before the next call on the same instance.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports System.Reflection

Public Class IFSFUtils

    Dim _deviceRequest As DeviceRequest
    Dim _deviceResponse As DeviceResponse
    Dim _cardServiceRequest As CardServiceRequest
    Dim _cardServiceResponse As CardServiceResponse
    Dim _serviceRequest As ServiceRequest
    Dim _serviceResponse As ServiceResponse

    Dim _deserializedObject As Object = Nothing
    ''' <summary>
    ''' Holds 0 until a method runs, and 0 is no RequestType member, so a fresh instance reports
    ''' neither a message kind nor none (7).
    ''' </summary>
    Private _typeOfRequest As IFSFConstants.RequestType
    Private _responseXMLString As String = ""

    Public Property DeserializedObject() As Object
        Get
            Return _deserializedObject
        End Get
        Set(ByVal value As Object)
            _deserializedObject = value
        End Set
    End Property

    Public ReadOnly Property TypeofRequest() As IFSFConstants.RequestType
        Get
            Return _typeOfRequest
        End Get
    End Property

    Public ReadOnly Property ResponseXML() As String
        Get
            Return _responseXMLString
        End Get
    End Property


    ''' <summary>
    ''' Returns 0 only when Deserialize produced an object. An unknown name gives Nothing and 1. A
    ''' parse error is logged and gives 1, but DeserializedObject still holds the empty instance
    ''' created just before the failed Deserialize, so callers must test the return value rather
    ''' than the object.
    ''' </summary>
    Public Function BreakoutPacket( _
      ByVal buffer As String, _
      Optional ByRef packet As String = "" _
    ) As Integer

        Dim schemaName As String = ""
        Dim mySerializer As XmlSerializer
        Dim settings As XmlReaderSettings = New XmlReaderSettings()
        Dim nt As New NameTable()
        Dim ns As New XmlNamespaceManager(nt)

        ' This call sits outside the Try, so an exception from name extraction or from
        ' XmlReader.Create reaches the caller unlogged. The kind is needed before the reader is
        ' built because it decides the default namespace.
        Call CommunicationUtils.ExtractSchemaName(buffer, schemaName)
        _typeOfRequest = GetRequestType(schemaName)

        ' Fragment conformance lets the buffer hold a fragment, such as several top-level
        ' elements, instead of exactly one document.
        settings.ConformanceLevel = ConformanceLevel.Fragment
        settings.IgnoreWhitespace = True
        settings.IgnoreComments = True
        ' Card and service messages get IXRetail as the default namespace, so unprefixed element
        ' names resolve into it; device messages are read with no default namespace. The none kind
        ' also gets the namespace, though it is never deserialized.
        If _typeOfRequest <> IFSFConstants.RequestType.deviceRequest And _typeOfRequest <> IFSFConstants.RequestType.deviceResponse Then
            ns.AddNamespace("", "http://www.nrf-arts.org/IXRetail/namespace")
        End If
        Dim context As XmlParserContext = New XmlParserContext(Nothing, ns, Nothing, XmlSpace.None)
        Dim xmlreader As XmlReader = XmlReader.Create(New StringReader(buffer), settings, context)
        Dim xmlRdr As XmlTextReader = New System.Xml.XmlTextReader(New System.IO.StringReader(buffer))

        Try
            Call CommunicationUtils.ExtractSchemaName(buffer, schemaName)
            _typeOfRequest = GetRequestType(schemaName)
            ' Each case builds a serializer for one root type, so a buffer whose root element does
            ' not match that type makes Deserialize throw, and the Catch below logs it.
            Select Case _typeOfRequest

                Case IFSFConstants.RequestType.cardServiceRequest
                    _deserializedObject = New CardServiceRequest
                    mySerializer = New XmlSerializer(GetType(CardServiceRequest))
                    _deserializedObject = mySerializer.Deserialize(xmlreader)

                Case IFSFConstants.RequestType.serviceRequest
                    _deserializedObject = New ServiceRequest
                    mySerializer = New XmlSerializer(GetType(ServiceRequest))
                    _deserializedObject = mySerializer.Deserialize(xmlreader)

                Case IFSFConstants.RequestType.deviceRequest

                    _deserializedObject = New DeviceRequest
                    mySerializer = New XmlSerializer(GetType(DeviceRequest))
                    _deserializedObject = mySerializer.Deserialize(xmlreader)

                Case IFSFConstants.RequestType.deviceResponse

                    _deserializedObject = New DeviceResponse
                    mySerializer = New XmlSerializer(GetType(DeviceResponse))
                    _deserializedObject = mySerializer.Deserialize(xmlreader)

                Case IFSFConstants.RequestType.cardServiceResponse

                    _deserializedObject = New CardServiceResponse
                    mySerializer = New XmlSerializer(GetType(CardServiceResponse))
                    _deserializedObject = mySerializer.Deserialize(xmlreader)

                Case IFSFConstants.RequestType.serviceResponse

                    _deserializedObject = New ServiceResponse
                    mySerializer = New XmlSerializer(GetType(ServiceResponse))
                    _deserializedObject = mySerializer.Deserialize(xmlreader)

                Case Else
                    _deserializedObject = Nothing
            End Select
            
            If _deserializedObject IsNot Nothing Then Return 0
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return 1

    End Function

    ''' <summary>
    ''' Matching ignores case and surrounding spaces and uses the short names: " cardRequest " gives
    ''' cardServiceRequest, but "CardServiceRequest" gives none. Passing Nothing throws on ToUpper.
    ''' </summary>
    Public Function GetRequestType(ByVal schemaname As String) As IFSFConstants.RequestType

        Dim returnType As IFSFConstants.RequestType = IFSFConstants.RequestType.none

        Select Case schemaname.ToUpper.Trim
            Case "CARDREQUEST"

                returnType = IFSFConstants.RequestType.cardServiceRequest

            Case "CARDRESPONSE"

                returnType = IFSFConstants.RequestType.cardServiceResponse

            Case "SERVICEREQUEST"

                returnType = IFSFConstants.RequestType.serviceRequest

            Case "SERVICERESPONSE"

                returnType = IFSFConstants.RequestType.serviceResponse

            Case "DEVICEREQUEST"
                returnType = IFSFConstants.RequestType.deviceRequest
            Case "DEVICERESPONSE"
                returnType = IFSFConstants.RequestType.deviceResponse

            Case Else
                returnType = IFSFConstants.RequestType.none
        End Select

        Return returnType

    End Function

    ''' <summary>
    ''' schema is a message name, as for GetRequestType, not XML. responseObject must be of the
    ''' matching type; otherwise CType throws and the exception is logged. Output goes to
    ''' ResponseXML, and blank output leaves the previous value.
    ''' </summary>
    Public Function CreateXMLFromObject(ByVal responseObject As Object, ByVal schema As String) As Integer

        Dim mySerializer As XmlSerializer
        Dim xmlTextReader As System.Xml.XmlTextReader
        ' StringWriterUtf8 makes the XmlTextWriter declare encoding utf-8 in the XML declaration
        ' instead of the utf-16 a plain StringWriter reports; the result is still an in-memory
        ' string.
        Dim strOutput As New StringWriterUtf8()

        xmlTextReader = New System.Xml.XmlTextReader(New System.IO.StringReader(schema))

        Try
            ' The kind is stored before the cast, so when the cast fails TypeofRequest names the
            ' requested kind while the method returns 1.
            _typeOfRequest = GetRequestType(schema)

            Select Case _typeOfRequest

                Case IFSFConstants.RequestType.cardServiceRequest
                    Dim myService As CardServiceRequest = Nothing
                    myService = CType(responseObject, CardServiceRequest)
                    mySerializer = New XmlSerializer(GetType(CardServiceRequest))
                    mySerializer.Serialize(New System.Xml.XmlTextWriter(strOutput), myService)
                    If strOutput.ToString.Trim <> "" Then _responseXMLString = strOutput.ToString

                Case IFSFConstants.RequestType.cardServiceResponse

                    Dim myService As CardServiceResponse = Nothing

                    myService = CType(responseObject, CardServiceResponse)
                    mySerializer = New XmlSerializer(GetType(CardServiceResponse))
                    mySerializer.Serialize(New System.Xml.XmlTextWriter(strOutput), myService)
                    If strOutput.ToString.Trim <> "" Then _responseXMLString = strOutput.ToString

                Case IFSFConstants.RequestType.serviceRequest

                    Dim myService As ServiceRequest = Nothing

                    myService = CType(responseObject, ServiceRequest)
                    mySerializer = New XmlSerializer(GetType(ServiceRequest))
                    mySerializer.Serialize(New System.Xml.XmlTextWriter(strOutput), myService)
                    If strOutput.ToString.Trim <> "" Then _responseXMLString = strOutput.ToString

                Case IFSFConstants.RequestType.serviceResponse

                    Dim myService As ServiceResponse = Nothing

                    myService = CType(responseObject, ServiceResponse)
                    mySerializer = New XmlSerializer(GetType(ServiceResponse))
                    mySerializer.Serialize(New System.Xml.XmlTextWriter(strOutput), myService)
                    If strOutput.ToString.Trim <> "" Then _responseXMLString = strOutput.ToString

                Case IFSFConstants.RequestType.deviceRequest

                    Dim myService As DeviceRequest = Nothing
                    myService = CType(responseObject, DeviceRequest)
                    mySerializer = New XmlSerializer(GetType(DeviceRequest))
                    mySerializer.Serialize(New System.Xml.XmlTextWriter(strOutput), myService)
                    If strOutput.ToString.Trim <> "" Then _responseXMLString = strOutput.ToString


                Case IFSFConstants.RequestType.deviceResponse

                    Dim myService As DeviceResponse = Nothing
                    myService = CType(responseObject, DeviceResponse)
                    mySerializer = New XmlSerializer(GetType(DeviceResponse))
                    mySerializer.Serialize(New System.Xml.XmlTextWriter(strOutput), myService)
                    If strOutput.ToString.Trim <> "" Then _responseXMLString = strOutput.ToString

                Case Else

                    ' An unrecognised name discards any object left by BreakoutPacket and leaves
                    ' ResponseXML untouched.
                    _deserializedObject = Nothing
            End Select

            ' A recognised kind that got through its cast and Serialize returns 0 even if the
            ' output was blank.
            If _typeOfRequest <> IFSFConstants.RequestType.none Then Return 0

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo, -1)
        End Try

        Return 1

    End Function

    Public Class StringWriterUtf8
        Inherits StringWriter
        Public Overrides ReadOnly Property Encoding() As System.Text.Encoding
            Get
                Return System.Text.Encoding.UTF8
            End Get
        End Property
    End Class
End Class

Public Module IFSFConstants
    ''' <summary>
    ''' Numbering starts at 1, so 0 means unset. CardRequest equals cardServiceRequest (3), while
    ''' CardResponse and CardService both equal cardServiceResponse (4).
    ''' </summary>
    Public Enum RequestType
        deviceRequest = 1
        deviceResponse = 2
        cardServiceRequest = 3
        cardServiceResponse = 4
        serviceRequest = 5
        serviceResponse = 6
        none = 7
        ' Other spellings of the callers. HeartBeat names a keep-alive that no message maps to.
        CardRequest = cardServiceRequest
        CardResponse = cardServiceResponse
        CardService = cardServiceResponse
        HeartBeat = 8
    End Enum

End Module
