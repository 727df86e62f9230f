Imports System.IO
Imports System.Xml.Serialization

Public Module XmlSerializationExtension

    ''' <summary>
    ''' Serializes an object to an XMLString value.
    ''' </summary>
    Public Function SerializeObject(Of T)(toSerialize As T, Optional removeFormating As Boolean = True) As String
        Try
            ' Uses the runtime type, so Nothing throws here.
            Dim xmlSerial As New XmlSerializer(toSerialize.GetType())
            Using writer As New StringWriter()
                xmlSerial.Serialize(writer, toSerialize)
                If removeFormating Then
                    ' Reparsing drops the XML declaration and indentation, giving one line.
                    Return XElement.Parse(writer.ToString).ToString(SaveOptions.DisableFormatting)
                Else
                    Return writer.ToString()
                End If
            End Using
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Deserializes an XML string to a object of the desired type.
    ''' </summary>
    ''' <typeparam name="T">The type of the object to be returned, it no object
    ''' is found a new instance of the type is created and returned.</typeparam>
    ''' <param name="xmlData">A string representing a serialized object.</param>
    Public Function DeserializeObject(Of T)(toDeserialize As T, xmlData As String) As T
        ' This instance only supplies the runtime type. Its contents are never returned, and
        ' creating it needs a parameterless constructor.
        Dim toReturn As Object = If(toDeserialize Is Nothing,
                                    Activator.CreateInstance(GetType(T)),
                                    toDeserialize)
        ' A derived instance passed in makes the XML read as that derived type.
        Dim serializer As XmlSerializer = New XmlSerializer(toReturn.GetType())
        Using reader As New StringReader(xmlData)
            Return CType(serializer.Deserialize(reader), T)
        End Using
    End Function

End Module
