' Helpers for the communications layer: resolving a host name to one IP address string, splitting
' a comma-separated packet header from its payload, and checking XML messages against XSD files.
' ExtractSchemaName maps a message's root element to a schema base name, which ValidateXML joins
' with a folder path and ".xsd" to load the schema. Both validators send schema events to
' SchemaValidationHandler for logging, while a local flag records whether any error occurred.
' Results use the shared PASS and FAIL codes, and most failures are logged through ApplicationLog
' rather than thrown.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports System.Xml.Schema
Imports Zenvito.Library.Common

Public Class CommunicationUtils
#Region "Utility methods"

    ''' <summary>
    ''' Returns the last entry of the resolved address list as text, or an empty string when the
    ''' list is empty; with two addresses, the second is returned. Exceptions from Dns.GetHostEntry
    ''' are not caught here and reach the caller.
    ''' </summary>
    Public Shared Function GetIpAddress(hostName As String) As String
        Dim retVal As String = ""

        Dim ipAddresses() As IPAddress = Dns.GetHostEntry(hostName).AddressList
        If ipAddresses.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, TextUtils.Concatenate("Unable to resolve host name [", hostName, "]"), 0, New ErrorInfo)
        Else
            retVal = ipAddresses(ipAddresses.Length - 1).ToString()
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Parses a packet whose header is the text up to and including the eighth comma. On success,
    ''' header holds that text and payloadOffset is the index of the first payload character.
    ''' payloadLength is the second CSV field converted to an integer, and isEncryptedPacket is True
    ''' only when the third field is exactly "Y". The outputs are reset before parsing, so a packet
    ''' without the required comma count returns FAIL with -1, -1, an empty header and False. A
    ''' Nothing packet returns FAIL with the outputs untouched.
    ''' </summary>
    Public Shared Function ReadHeader(packet As String, ByRef payloadLength As Integer, ByRef payloadOffset As Integer, ByRef header As String, ByRef isEncryptedPacket As Boolean) As Integer
        Dim retVal As Integer = FAIL

        If (packet Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "Null value(s) passed", 0, New ErrorInfo)
        Else
            payloadLength = -1
            payloadOffset = -1
            header = ""
            isEncryptedPacket = False
            ' payloadOffset is passed ByRef and is used below as the position of the last header
            ' character. For example, if it comes back as 20, header is characters 0 to 20 (21
            ' characters), and after the increment the payload starts at 21.
            If (TextUtils.GetCharacterCount(packet, Asc(","), payloadOffset, 8) = 8) Then
                Dim csvLine As New CSVRecord
                Dim fields(-1) As String
                Dim returnedFieldCount As Integer = 0

                ' fields is filled from the whole packet, but only indexes 1 and 2 are read, so
                ' only the leading header fields affect the result.
                csvLine.BreakOutFields(fields, returnedFieldCount, packet)

                payloadLength = TextUtils.ConvertToInt(fields(1))
                header = packet.Substring(0, payloadOffset + 1)
                If (fields(2) = "Y") Then
                    isEncryptedPacket = True
                End If
                payloadOffset += 1
                retVal = PASS
            End If
        End If
        Return retVal
    End Function


    ''' <summary>
    ''' Returns PASS when the whole buffer reads without an exception and without a schema error.
    ''' Because a handler is attached, schema errors go to SchemaValidationHandler instead of
    ''' throwing; they are also noted, so malformed XML and a schema error both give FAIL.
    ''' </summary>
    Public Shared Function ValidateXML_old(buffer As String, schemaLocation As String, schemaName As String) As Integer
        Dim retVal As Integer = FAIL

        Dim settings As New XmlReaderSettings()

        settings.ValidationType = ValidationType.Schema
        settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ProcessSchemaLocation
        settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings
        ' The schema path is built by plain concatenation, so schemaLocation must already end with
        ' a folder separator. For example, "C:\Schemas\" and "CardRequest" give
        ' "C:\Schemas\CardRequest.xsd".
        settings.Schemas.Add(Nothing, schemaLocation & schemaName & ".xsd")
        AddHandler settings.ValidationEventHandler, AddressOf SchemaValidationHandler
        Dim schemaError As Boolean = False
        ' Warnings leave this flag False, so a buffer that raises only warnings can still pass.
        AddHandler settings.ValidationEventHandler, Sub(sender, e) schemaError = schemaError OrElse e.Severity = XmlSeverityType.Error

        Dim bufferReader As New StringReader(buffer.ToString)
        Dim validator As XmlReader = XmlReader.Create(New StringReader(buffer), settings)

        Try
            While validator.Read()
            End While
            If Not schemaError Then retVal = PASS
        Catch e As Exception
            ApplicationLog.LogException(e, 0, New ErrorInfo)
        End Try

        Return retVal
    End Function

    ''' <summary>
    ''' Uses the same reading loop as ValidateXML_old, but first checks that the XSD file exists and
    ''' returns FAIL with a log entry if it does not. The buffer is parsed with a parser context
    ''' that fixes the default namespace, so unprefixed elements without their own xmlns declaration
    ''' fall into that namespace and can match schema declarations in it.
    ''' </summary>
    Public Shared Function ValidateXML(buffer As String, schemaLocation As String, schemaName As String) As Integer
        Dim retVal As Integer = FAIL
        Dim fs As New Common.FileSystem()

        Dim settings As New XmlReaderSettings()

        If (Not fs.DoesFileExist(schemaLocation & schemaName & ".xsd")) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, "XSD [" & schemaName & ".xsd] does not exist in folder [" & schemaLocation & "]")
        Else
            ' One name table is shared by the reader settings and the parser context, so both
            ' resolve names from the same table.
            settings.NameTable = New NameTable()

            Dim namespaceManager As New XmlNamespaceManager(settings.NameTable)
            ' An empty prefix sets the default namespace used for the parsed buffer.
            namespaceManager.AddNamespace("", "http://www.nrf-arts.org/IXRetail/namespace")

            ' Create the XmlParserContext.
            Dim xmlContext As New XmlParserContext(settings.NameTable, namespaceManager, "", XmlSpace.Default)

            settings.Schemas.Add(Nothing, schemaLocation & schemaName & ".xsd")
            settings.ValidationType = ValidationType.Schema
            settings.ValidationFlags = settings.ValidationFlags Or XmlSchemaValidationFlags.ReportValidationWarnings Or XmlSchemaValidationFlags.ProcessSchemaLocation
            AddHandler settings.ValidationEventHandler, AddressOf SchemaValidationHandler
            Dim schemaError As Boolean = False
            ' The named handler only logs; this second handler decides the result, turning True on
            ' the first error and staying True.
            AddHandler settings.ValidationEventHandler, Sub(sender, e) schemaError = schemaError OrElse e.Severity = XmlSeverityType.Error

            Dim bufferReader As New StringReader(buffer.ToString)
            Dim validator As XmlReader = XmlReader.Create(New StringReader(buffer), settings, xmlContext)

            Try
                While validator.Read()
                End While
                ' PASS means the reader reached the end without an exception and without a schema
                ' error (the handler logs each one; warnings do not fail).
                If Not schemaError Then retVal = PASS
            Catch e As Exception
                ApplicationLog.LogException(e, 0, New ErrorInfo)
            End Try

            Dim schemaReader As XmlReader = XmlReader.Create(schemaLocation & schemaName & ".xsd")
        End If

        Return retVal
    End Function

    ''' <summary>
    ''' Writes both errors and warnings to the console and logs them at Information severity,
    ''' leaving the pass or fail decision to each caller's own flag. Other severities are ignored.
    ''' </summary>
    Public Shared Sub SchemaValidationHandler(sender As Object, e As ValidationEventArgs)
        Select Case e.Severity
            Case XmlSeverityType.Error
                Console.WriteLine("Schema Validation Error: {0}", e.Message)
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Schema Validation Error: " & e.Message)
                Exit Select
            Case XmlSeverityType.Warning
                Console.WriteLine("Schema Validation Warning: {0}", e.Message)
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Schema Validation Warning: " & e.Message)
        End Select
    End Sub

    ''' <summary>
    ''' Loads the buffer into a DOM with DTDs prohibited and no resolver, so no external resources
    ''' are fetched while parsing. Returns PASS for any well-formed document; a root name outside
    ''' the six known ones leaves schemaName as the caller passed it. Malformed XML or any other
    ''' exception is logged, clears schemaName and gives FAIL.
    ''' </summary>
    Public Shared Function ExtractSchemaName(buffer As String, ByRef schemaName As String) As Integer
        Dim retVal As Integer = FAIL
        Dim dom As New XmlDocument()
        dom.XmlResolver = Nothing
        Dim rootElementName As String = ""

        Dim settings As New XmlReaderSettings()
        settings.DtdProcessing = DtdProcessing.Prohibit
        settings.XmlResolver = Nothing

        Try
            Using reader As XmlReader = XmlReader.Create(New StringReader(buffer), settings)
                dom.Load(reader)
            End Using
            rootElementName = dom.DocumentElement.[Name]
            If (rootElementName.Trim.ToUpper <> "") Then
                ' Matching uses the trimmed upper-case root name, so "cardServiceRequest" becomes
                ' "CARDSERVICEREQUEST" and yields "CardRequest", the base name ValidateXML turns
                ' into a file name.
                Select Case (rootElementName.Trim.ToUpper)
                    Case "CARDSERVICEREQUEST"
                        schemaName = "CardRequest"
                    Case "CARDSERVICERESPONSE"
                        schemaName = "CardResponse"
                    Case "DEVICEREQUEST"
                        schemaName = "DeviceRequest"
                    Case "DEVICERESPONSE"
                        schemaName = "DeviceResponse"
                    Case "SERVICEREQUEST"
                        schemaName = "ServiceRequest"
                    Case "SERVICERESPONSE"
                        schemaName = "ServiceResponse"
                End Select
            End If

            retVal = PASS
        Catch xmlEx As XmlException
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Failure, xmlEx.Message, 0, New ErrorInfo)
            schemaName = ""
            retVal = FAIL
        Catch e As Exception
            ApplicationLog.LogException(e, 0, New ErrorInfo)
            schemaName = ""
            retVal = FAIL
        End Try

        Return retVal
    End Function

#End Region
End Class
