' Reads payment-router settings out of XML files into variables the caller passes by reference,
' and reports each outcome as a PARSEFILETYPE code. ReadReceiptLines works from the class's stored
' file path and root node name, while GetSectionsInFile and ReadProcessorParametersSection take
' both as arguments. Each reader checks in order that the file exists, that the root node is
' present and, where one is asked for, that the section node is present. When a node is missing, a
' description is left in _xmlErrorFound for the caller to read after a NODE_MISSING result.
' ReadProcessorParametersSection fills a ProcessorParameters object and records which of its
' values came from the file as bits in ProcessorParameterUsed.
Imports System.Xml
Imports System.IO
Imports Zenvito.Library.Common

Partial Public Class XMLTransactionInfoParameters


    ''' <summary>
    ''' Result codes shared by the readers below. The last two members are aliases, so PARSE_PASS
    ''' has the value 0 and PARSE_PASS = PARSE_OK is True, and PARSE_FILE_NOT_FOUND likewise equals
    ''' FILE_NOT_FOUND (1).
    ''' </summary>
    Public Enum PARSEFILETYPE
        PARSE_OK = 0
        FILE_NOT_FOUND = 1
        DATA_NOT_INTEGER = 2
        NODE_MISSING = 3
        DIRECTORY_NOT_FOUND = 4
        EXCEPTION = 5
        EXCEPTION_FOUND = 6
        ERROR_FOUND = 7
        DATE_TIME_NOT_SET = 8
        ' 015's spellings
        PARSE_PASS = PARSE_OK
        PARSE_FILE_NOT_FOUND = FILE_NOT_FOUND
    End Enum


    ''' <summary>
    ''' Fills two parallel arrays from the ReceiptLine entries under FuelProductInfo, using
    ''' _configPathAndFileName and _rootNodeName, which must be set before calling. receiptLineCount
    ''' and both arrays change only when a numeric ReceiptLineCount is found.
    ''' </summary>
    Public Function ReadReceiptLines(ByVal section As String, ByRef receiptLineCount As Integer, ByRef merchantReceiptLines() As String, ByRef customerReceiptLines() As String) As XMLTransactionInfoParameters.PARSEFILETYPE

        Dim xmlDoc As New XmlDocument
        Dim node As XmlNode = Nothing
        Dim fuelProductInfoNode As XmlNode = Nothing
        ' Stays PARSE_OK when FuelProductInfo or ReceiptLineCount is absent or the count is not
        ' numeric, so a PARSE_OK result alone does not prove the arrays were filled.
        Dim status As XMLTransactionInfoParameters.PARSEFILETYPE = XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK
        Dim lineCount As String = ""
        Dim idx As Integer = 0
        Dim receiptLineNode As XmlNode = Nothing
        Dim merchantReceiptLine As String = ""
        Dim customerReceiptLine As String = ""

        ' A missing file returns FILE_NOT_FOUND and malformed XML returns EXCEPTION.
        If File.Exists(_configPathAndFileName) Then
            Try
                xmlDoc.Load(_configPathAndFileName)
            Catch ex As Exception
                Return XMLTransactionInfoParameters.PARSEFILETYPE.EXCEPTION
            End Try
            ' Any XML that loads but has a different root element ends here, with the reason
            ' stored in _xmlErrorFound.
            If IsNothing(xmlDoc.SelectSingleNode("/" + _rootNodeName)) Then
                _xmlErrorFound = "Root Node '" + _rootNodeName + "' not found in XML file"
                status = XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING
            Else
                ' An empty section means the FuelProductInfo lookup starts at the root itself. A
                ' named section that is absent returns NODE_MISSING at once, skipping the parsing
                ' step.
                If section.Length > 0 Then
                    If IsNothing(xmlDoc.SelectSingleNode("/" + _rootNodeName + "/" + section)) Then
                        _xmlErrorFound = "Section node '" + section + "' not found within '" + _rootNodeName + "' root node"
                        Return XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING
                    End If
                End If
                Try
                    If section.Length > 0 Then
                        node = xmlDoc.SelectSingleNode("/" + _rootNodeName + "/" + section)
                    Else
                        node = xmlDoc.SelectSingleNode("/" + _rootNodeName)
                    End If


                    If NodeFoundGetit(node, "FuelProductInfo", fuelProductInfoNode) Then
                        If NodeFoundReadContent(fuelProductInfoNode, "ReceiptLineCount", lineCount) Then
                            If TextUtils.IsNumeric(lineCount) Then
                                ' The numeric text is converted implicitly from String to Integer
                                ' by the assignment.
                                receiptLineCount = lineCount
                                ' ReDim takes an upper bound, not a length, so a count of 3 gives
                                ' indices 0 to 3. The loop fills only 0 to 2, and the last slot
                                ' stays Nothing.
                                ReDim merchantReceiptLines(receiptLineCount)
                                ReDim customerReceiptLines(receiptLineCount)
                                For idx = 0 To receiptLineCount - 1
                                    ' Lines are matched by an Id attribute anywhere below
                                    ' FuelProductInfo, expected to run 0 to count-1. A missing Id
                                    ' leaves that slot Nothing without changing status.
                                    If NodeFoundGetit(fuelProductInfoNode, "descendant::ReceiptLine[@Id=""" + idx.ToString + """]", receiptLineNode) Then
                                        If NodeFoundReadContent(receiptLineNode, "MerchantReceiptLine", merchantReceiptLine) Then
                                            merchantReceiptLines(idx) = merchantReceiptLine
                                            ' The customer line is read only when the merchant
                                            ' line was found, so a ReceiptLine with just a
                                            ' CustomerReceiptLine contributes nothing.
                                            If NodeFoundReadContent(receiptLineNode, "CustomerReceiptLine", customerReceiptLine) Then
                                                customerReceiptLines(idx) = customerReceiptLine
                                            End If
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure during the walk, including a failed count conversion, is
                    ' reported as EXCEPTION. The ByRef outputs keep whatever had been written
                    ' before the failure.
                    status = XMLTransactionInfoParameters.PARSEFILETYPE.EXCEPTION
                End Try
            End If
        Else
            status = XMLTransactionInfoParameters.PARSEFILETYPE.FILE_NOT_FOUND
        End If
        Return status
    End Function


    ''' <summary>
    ''' Returns the names of every direct child of the root node, in document order. These are the
    ''' names that can be passed as a section to the other readers.
    ''' </summary>
    Public Function GetSectionsInFile(ByVal pathAndFileName As String, ByVal rootNodeName As String, ByRef sectionNodeNames() As String) As XMLTransactionInfoParameters.PARSEFILETYPE

        Dim xmlDoc As New XmlDocument
        Dim rootNode As XmlNode = Nothing
        Dim NumberOfNodes As Integer = 0
        Dim status As XMLTransactionInfoParameters.PARSEFILETYPE = XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK
        Dim idx As Integer = 0

        If File.Exists(pathAndFileName) Then
            ' Unlike the other two readers, this load is not inside a Try, so malformed XML raises
            ' an exception to the caller instead of returning EXCEPTION.
            xmlDoc.Load(pathAndFileName)
            If IsNothing(xmlDoc.SelectSingleNode("/" + rootNodeName)) Then
                _xmlErrorFound = "Root Node '" + rootNodeName + "' not found in XML file"
                status = XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING
            Else
                rootNode = xmlDoc.SelectSingleNode("/" + rootNodeName)
                NumberOfNodes = rootNode.ChildNodes.Count
                ' Upper bound is count-1, so three children give indices 0 to 2. A root with no
                ' children gives ReDim(-1), an empty array.
                ReDim sectionNodeNames(NumberOfNodes - 1)
                For idx = 0 To NumberOfNodes - 1
                    ' ChildNodes also holds comment and text nodes, which DOM names "#comment" and
                    ' "#text", so those names can appear in the result.
                    sectionNodeNames(idx) = rootNode.ChildNodes.Item(idx).Name
                Next
            End If
        Else
            status = XMLTransactionInfoParameters.PARSEFILETYPE.FILE_NOT_FOUND
        End If
        Return status
    End Function

    ''' <summary>
    ''' Copies any of six known values found under the chosen node into processorParameters. Each
    ''' value found is ORed into ProcessorParameterUsed, and existing bits are kept, so reusing one
    ''' object across calls accumulates flags. Values the file lacks keep their current contents.
    ''' </summary>
    Public Function ReadProcessorParametersSection(ByVal pathAndFileName As String, ByVal rootNodeName As String, ByVal section As String,
                                                    ByRef processorParameters As ProcessorParameters, Optional childNodeIndex As Integer = -1) As XMLTransactionInfoParameters.PARSEFILETYPE

        Dim xmlDoc As New XmlDocument
        Dim node As XmlNode = Nothing
        Dim valueNode As XmlNode = Nothing
        Dim currentCardReaderStatusValue As String = ""
        Dim methodReturnCodeValue As String = ""
        Dim errorNumberValue As String = ""
        Dim errorDetails As New ErrorInfo
        Dim status As XMLTransactionInfoParameters.PARSEFILETYPE = XMLTransactionInfoParameters.PARSEFILETYPE.PARSE_OK

        If File.Exists(pathAndFileName) Then
            Try
                xmlDoc.Load(pathAndFileName)
            Catch ex As Exception
                Return XMLTransactionInfoParameters.PARSEFILETYPE.EXCEPTION
            End Try
            If IsNothing(xmlDoc.SelectSingleNode("/" + rootNodeName)) Then
                _xmlErrorFound = "Root Node '" + rootNodeName + "' not found in XML file"
                status = XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING
            Else
                If section.Length > 0 Then
                    If IsNothing(xmlDoc.SelectSingleNode("/" + rootNodeName + "/" + section)) Then
                        _xmlErrorFound = "Section node '" + section + "' not found within '" + rootNodeName + "' root node"
                        Return XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING
                    End If
                End If
                Try
                    ' A non-negative childNodeIndex selects the root's child by position and
                    ' ignores section for the lookup. A non-empty section must still exist,
                    ' because it was checked above.
                    If childNodeIndex >= 0 Then
                        node = xmlDoc.SelectSingleNode("/" + rootNodeName).ChildNodes(childNodeIndex)
                    Else
                        If section.Length > 0 Then
                            node = xmlDoc.SelectSingleNode("/" + rootNodeName + "/" + section)
                        Else
                            node = xmlDoc.SelectSingleNode("/" + rootNodeName)
                        End If
                    End If

                    If NodeFoundGetit(node, "CurrentCardReaderStatus", valueNode) Then
                        If NodeFoundReadContent(valueNode, "CurrentCardReaderStatusValue", currentCardReaderStatusValue) Then
                            ' The flag is set before the numeric check. Text that is not numeric
                            ' still marks CurrentCardReaderStatus as used, leaves the property
                            ' unchanged and sets DATA_NOT_INTEGER. Later steps never reset that
                            ' status, and reading carries on.
                            processorParameters.ProcessorParameterUsed = processorParameters.ProcessorParameterUsed Or ProcessorParameters.ProcessorParameter.CurrentCardReaderStatus
                            If TextUtils.IsNumeric(currentCardReaderStatusValue) Then
                                processorParameters.CurrentCardReaderStatus = currentCardReaderStatusValue
                            Else
                                status = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                            End If
                        End If
                    End If
                    ' ErrorInfo counts only when ErrorSource, ErrorMessage and a numeric
                    ' ErrorNumber are all present. Only then are the details stored and bit 32
                    ' set, though the two text fields are written into errorDetails as they are
                    ' found.
                    If NodeFoundGetit(node, "ErrorInfo", valueNode) Then
                        If NodeFoundReadContent(valueNode, "ErrorSource", errorDetails.ErrorSource) Then
                            If NodeFoundReadContent(valueNode, "ErrorMessage", errorDetails.ErrorMessage) Then
                                If NodeFoundReadContent(valueNode, "ErrorNumber", errorNumberValue) Then
                                    If TextUtils.IsNumeric(errorNumberValue) Then
                                        errorDetails.ErrorNumber = errorNumberValue
                                        processorParameters.SetErrorInformation(errorDetails)
                                        processorParameters.ProcessorParameterUsed = processorParameters.ProcessorParameterUsed Or ProcessorParameters.ProcessorParameter.ErrorInfo
                                    Else
                                        status = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                                    End If
                                End If
                            End If
                        End If

                    End If
                    If NodeFoundGetit(node, "MethodReturnCode", valueNode) Then
                        If NodeFoundReadContent(valueNode, "MethodReturnCodeValue", methodReturnCodeValue) Then
                            ' As with the card reader status, the ReturnCode bit (4) is set even
                            ' when the value turns out not to be numeric.
                            processorParameters.ProcessorParameterUsed = processorParameters.ProcessorParameterUsed Or ProcessorParameters.ProcessorParameter.ReturnCode
                            If TextUtils.IsNumeric(methodReturnCodeValue) Then
                                processorParameters.ReturnCode = methodReturnCodeValue
                            Else
                                status = XMLTransactionInfoParameters.PARSEFILETYPE.DATA_NOT_INTEGER
                            End If
                        End If
                    End If
                    ' The properties are passed ByRef, so VB copies the value read back into the
                    ' property after the call. For example, finding LoggedInStatus and
                    ' ReturnString would add 2 Or 8 = 10 to ProcessorParameterUsed.
                    If NodeFoundReadContent(node, "LoggedInStatus", processorParameters.LoggedIn) Then
                        processorParameters.ProcessorParameterUsed = processorParameters.ProcessorParameterUsed Or ProcessorParameters.ProcessorParameter.LoggedIn
                    End If
                    If NodeFoundReadContent(node, "ReturnString", processorParameters.ReturnString) Then
                        processorParameters.ProcessorParameterUsed = processorParameters.ProcessorParameterUsed Or ProcessorParameters.ProcessorParameter.ReturnString
                    End If
                    If NodeFoundReadContent(node, "ReturnValue", processorParameters.ReturnValue) Then
                        processorParameters.ProcessorParameterUsed = processorParameters.ProcessorParameterUsed Or ProcessorParameters.ProcessorParameter.ReturnValue
                    End If
                Catch ex As Exception
                    ' Any exception in the walk, whatever its cause, is reported as NODE_MISSING
                    ' with a generic message. Values copied before it remain in
                    ' processorParameters.
                    _xmlErrorFound = "Node missing"
                    status = XMLTransactionInfoParameters.PARSEFILETYPE.NODE_MISSING
                End Try
            End If
            Return status
        Else
            status = XMLTransactionInfoParameters.PARSEFILETYPE.FILE_NOT_FOUND
            ' Only this reader logs a missing file. The others just return FILE_NOT_FOUND.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "ProcessorParameters file [" + pathAndFileName + "] not found", 0, Nothing, -1)
        End If
        Return status
    End Function

End Class

''' <summary>
''' Holds the values read by ReadProcessorParametersSection, together with a bitmask recording which
''' of them were actually supplied by the file.
''' </summary>
Public Class ProcessorParameters

    ''' <summary>
    ''' Each member is a distinct power of two, so any mix can be combined with Or in
    ''' ProcessorParameterUsed and tested with And, e.g. 1 Or 32 = 33 for card reader status plus
    ''' error info.
    ''' </summary>
    Enum ProcessorParameter
        CurrentCardReaderStatus = 1
        LoggedIn = 2
        ReturnCode = 4
        ReturnString = 8
        ReturnValue = 16
        ErrorInfo = 32
    End Enum
    ''' <summary>
    ''' Defaults used when the file does not supply a value: reader unavailable, not logged in,
    ''' Success, an empty string and ReturnValue True.
    ''' </summary>
    Private _currentCardReaderStatus As PayRouterProcessor.CurrentCardReaderStatus = PayRouterProcessor.CurrentCardReaderStatus.ReaderUnavailable
    Private _loggedIn As Boolean = False
    Private _returnCode As MethodReturnCodes.MethodReturnCode = MethodReturnCodes.MethodReturnCode.Success
    Private _returnString As String = ""
    Private _returnValue As Boolean = True
    Private _errorInformation As New ErrorInfo
    ''' <summary>
    ''' Bitmask of ProcessorParameter flags, zero until a reader sets bits.
    ''' </summary>
    Private _processorParameterUsed As Integer = 0

    Public Function GetErrorInformation() As ErrorInfo
        Return _errorInformation
    End Function

    ''' <summary>
    ''' Stores the given ErrorInfo as it is. The reader calls this only after all three error fields
    ''' are read and the number is numeric.
    ''' </summary>
    Public Sub SetErrorInformation(ByVal errorInformation As ErrorInfo)
        _errorInformation = errorInformation
    End Sub

    Public Property CurrentCardReaderStatus() As PayRouterProcessor.CurrentCardReaderStatus
        Get
            Return _currentCardReaderStatus
        End Get
        Set(ByVal value As PayRouterProcessor.CurrentCardReaderStatus)
            _currentCardReaderStatus = value

        End Set
    End Property

    Public Property ReturnCode As MethodReturnCodes.MethodReturnCode
        Get
            Return _returnCode
        End Get
        Set(ByVal value As MethodReturnCodes.MethodReturnCode)
            _returnCode = value
        End Set
    End Property

    Public Property ReturnValue() As Boolean
        Get
            Return _returnValue
        End Get
        Set(ByVal value As Boolean)
            _returnValue = value
        End Set
    End Property

    Public Property ReturnString() As String
        Get
            Return _returnString
        End Get
        Set(ByVal value As String)
            _returnString = value
        End Set
    End Property
    Public Property LoggedIn() As Boolean
        Get
            Return _loggedIn
        End Get
        Set(ByVal value As Boolean)
            _loggedIn = value
        End Set
    End Property

    ''' <summary>
    ''' Exposed as a plain Integer. Callers combine or test ProcessorParameter values against it
    ''' themselves, and setting it replaces every bit at once.
    ''' </summary>
    Public Property ProcessorParameterUsed() As Integer
        Get
            Return _processorParameterUsed
        End Get
        Set(ByVal value As Integer)
            _processorParameterUsed = value
        End Set
    End Property

End Class
