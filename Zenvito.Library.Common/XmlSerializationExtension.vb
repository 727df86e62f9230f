Imports System.Xml
Imports System.Xml.Serialization
Imports System.IO
Imports System.Xml.Linq
Imports System.Runtime.CompilerServices

Public Module XmlSerializationExtension
    ''' <summary>
    ''' Serialize the passed object to an Xml string
    ''' </summary>
    ''' <typeparam name="T">Type of the object</typeparam>
    ''' <param name="toSerialize">Object to be serialized</param>
    ''' <param name="removeFormating">True to return the Xml without formatting</param>
    ''' <returns>Xml string of the serialized object</returns>
    Public Function SerializeObject(Of T)(ByVal toSerialize As T, Optional ByVal removeFormating As Boolean = True) As String
        Try
            ' The serializer is built from the runtime type rather than T, so a derived instance
            ' keeps its own members. Passing Nothing throws here.
            Dim xmlSerializer As XmlSerializer = New XmlSerializer(toSerialize.GetType())
            Using textWriter As StringWriter = New StringWriter()
                xmlSerializer.Serialize(textWriter, toSerialize)

                If removeFormating Then
                    ' Reparsing into an XElement strips indentation and also drops the XML
                    ' declaration that the serializer wrote.
                    Return XElement.Parse(textWriter.ToString()).ToString(SaveOptions.DisableFormatting)
                Else
                    Return textWriter.ToString()
                End If

            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Deserialise the Xml string to object
    ''' </summary>
    ''' <typeparam name="T">Type of the object</typeparam>
    ''' <param name="toDeserialize">Object that holds the deserialized values</param>
    ''' <param name="xmlData">Xml string to be deserialized</param>
    ''' <returns>Reference of the object having the deserialized values</returns>
    <Extension()>
    Public Function DeserializeObject(Of T)(ByVal toDeserialize As T, ByVal xmlData As String) As T
        Dim objectToDeserialize As Object
        If toDeserialize Is Nothing Then
            ' With no instance passed, T needs a public parameterless constructor. The instance
            ' only selects the type; the result is always a new object from the serializer.
            objectToDeserialize = Activator.CreateInstance(GetType(T))
        Else
            objectToDeserialize = toDeserialize
        End If
        Dim xmlSerializer As XmlSerializer = New XmlSerializer(objectToDeserialize.GetType())
        Using reader As StringReader = New StringReader(xmlData)
            Return CType(xmlSerializer.Deserialize(reader), T)
        End Using
    End Function

End Module
