Imports System.Xml
Imports System.Xml.Linq

''' <summary>
''' Keeps one config file path for GetValueForKey. The shared helpers take the path on every call.
''' </summary>
Public Class XMLUtils
    Private _configFile As String = ""

    ''' <summary>
    ''' Converts the contents of file into an xml document
    ''' </summary>
    ''' <param name="filename">Full Path name of file containing XML data</param>
    ''' <returns>xmlDocument object if the XML in the file was parsed, null if it was not.</returns>
    Public Shared Function GetXMLDocumentfromfile(ByVal filename As String) As XmlDocument

        Dim xmlConfigData As New XmlDocument
        Dim fileContents As XmlDocument = Nothing

        ' The resolver is cleared on the document and on the reader, and DTDs are prohibited, so
        ' loading cannot pull in external entities or documents. A file containing a DTD fails
        ' with an XmlException, which is logged below.
        xmlConfigData.XmlResolver = Nothing

        'Load config readerSetting with prohibit for securing xml
        Dim xmlReaderSetting As XmlReaderSettings = New XmlReaderSettings
        xmlReaderSetting.DtdProcessing = DtdProcessing.Prohibit
        xmlReaderSetting.XmlResolver = Nothing

        Try
            Using reader As XmlReader = XmlReader.Create(filename, xmlReaderSetting)
                xmlConfigData.Load(reader)
            End Using

            ' Assigned only after a full load, so every caught failure returns Nothing. Exceptions
            ' not listed below still propagate.
            fileContents = xmlConfigData


        Catch xmlEx As XmlException
            'There is a load or parse error in the XML file - .NET Framework XML.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "There is a load or parse error in the XML file - " & filename, 0, Nothing, -1)

        Catch argumentEx As ArgumentException
            'File argument is a zero-length string, contains only white space, or contains one or more invalid characters as defined by InvalidPathChars.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "File contains only white space or contains one or more invalid characters - " & filename, 0, Nothing, -1)

        Catch pathEx As IO.PathTooLongException
            'The specified path, file name, or both exceed the system-defined maximum length.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "The specified path, file name, or both exceed the system-defined maximum length - " & filename, 0, Nothing, -1)

        Catch ioEx As IO.IOException
            'An I/O error occurred while opening the file.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "An I/O error occurred while opening the file - " & filename, 0, Nothing, -1)

        Catch accessEx As UnauthorizedAccessException
            'File is read-only or The caller does not have the required permission.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "File is read-only or The caller does not have the required permission to access this file - " & filename, 0, Nothing, -1)

        Catch notSupportedEx As NotSupportedException
            'The XML file is in an invalid format.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "The XML file is in an invalid format - " & filename, 0, Nothing, -1)

        Catch securityEx As Security.SecurityException
            'The caller does not have the required permission to access the file.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING, "The caller does not have the required permission to access the file - " & filename, 0, Nothing, -1)
        End Try


        Return fileContents

    End Function

    ''' <summary>
    ''' Returns 0 when found and 1 when not; fieldValue is left untouched when not found. Only
    ''' direct children of the root are checked, case-insensitively, and the first match wins.
    ''' Namespaced elements never match a bare name, because their name string includes the
    ''' namespace. Load errors throw.
    ''' </summary>
    Public Shared Function GetValuefromConfig(ByVal configFile As String, ByVal fieldName As String, ByRef fieldValue As String) As Integer
        Dim errorOccured As Integer = 1
        Dim doc As XElement = XElement.Load(configFile)
        Dim elems As IEnumerable(Of XElement) = doc.Elements()
        Dim elem As XElement


        For Each elem In elems
            If elem.Name.ToString().ToUpper() = fieldName.ToUpper() Then
                fieldValue = elem.Value
                errorOccured = 0
                Exit For
            End If

        Next

        elems = Nothing
        doc = Nothing

        Return errorOccured
    End Function

    ''' <summary>
    ''' In the legacy layout the key is the first attribute and the value is the last attribute. For
    ''' example, &lt;add key="Port" value=" 80 "/&gt; yields "80". Every child element must carry at
    ''' least one attribute. With only one attribute, the value returned is the key itself.
    ''' </summary>
    Public Shared Function GetValuefromLegacyConfig(ByVal configFile As String, ByVal fieldName As String, ByRef fieldValue As String) As Integer
        Dim errorOccured As Integer = 1
        Dim doc As XElement = XElement.Load(configFile)
        Dim elems As IEnumerable(Of XElement) = doc.Elements()
        Dim elem As XElement


        For Each elem In elems
            If elem.FirstAttribute.Value.ToUpper() = fieldName.ToUpper() Then
                fieldValue = elem.LastAttribute.Value.Trim()
                errorOccured = 0
                Exit For
            End If

        Next

        elems = Nothing
        doc = Nothing

        Return errorOccured
    End Function

    ''' <summary>
    ''' The value is written untrimmed, and the whole file is rewritten only when a key matches.
    ''' Returns 0 on success and 1 when the key is absent.
    ''' </summary>
    Public Function SetValueInLegacyConfig(ByVal configFile As String, ByVal fieldName As String, ByVal fieldValue As String) As Integer

        Dim returnValue = 1
        Dim doc As XElement = XElement.Load(configFile)
        Dim elems As IEnumerable(Of XElement) = doc.Elements()
        Dim elem As XElement

        For Each elem In elems
            If elem.FirstAttribute.Value.ToUpper() = fieldName.ToUpper() Then
                elem.LastAttribute.Value = fieldValue
                doc.Save(configFile)
                returnValue = 0
                Exit For
            End If
        Next

        elems = Nothing
        doc = Nothing

        Return returnValue
    End Function

    ''' <summary>
    ''' Getvalue of the specific key in ConfigFile
    ''' </summary>
    ''' <param name="key">Key to look up</param>
    ''' <returns>Value of the key, or an empty string if it was not found</returns>
    Public Function GetValueForKey(ByVal key As String) As String

        Dim result As String = ""

        ' Reports problems in a message box instead of throwing, and returns an empty string.
        If _configFile Is Nothing OrElse _configFile = "" Then
            MsgBox("Config File has not been set")

        ElseIf key Is Nothing OrElse key = "" Then
            MsgBox("Key has not been set")
        Else
            ' The return code is ignored, so a missing key and an empty value both return "".
            XMLUtils.GetValuefromLegacyConfig(_configFile, key, result)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Gets or sets the config file
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    Public Property ConfigFile() As String
        Get
            Return _configFile
        End Get
        Set(ByVal value As String)
            _configFile = value
        End Set
    End Property

End Class
