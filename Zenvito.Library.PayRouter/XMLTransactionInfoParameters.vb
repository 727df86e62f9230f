' Records a test run as an XML file and turns flag checks on a TransactionInfo into integer sums.
' In the file, each transaction step becomes one child of the root Test_results element.
' CreateXmlFileForTransactionInfoParameters has to run first to lay down the empty root, because
' every Add and Replace method returns FILE_NOT_FOUND when the file is missing and needs
' Test_results to work under. Add methods append a new step element named by the caller, with
' start and end timestamps around its payload. Replace methods find an earlier step by its
' position among the root's children, check its name, and swap one payload child in place. Add and
' Replace methods share one cached XmlDocument per path, save the whole document after each change
' they complete, and catch every exception, reporting the outcome as a PARSEFILETYPE value.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports Zenvito.Library.PayRouter.BaseBackOffice
Imports Zenvito.Library.Common.IntLibMethodReturnCodes
Imports Zenvito.Library.Common.PayRouterMethodReturnCodes
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.TransactionData

#Disable Warning BC42105 ' Function doesn't return a value on all code paths
Partial Public Class XMLTransactionInfoParameters

    Private Property _xmlErrorFound As String = ""
    Private Property _configPathAndFileName As String = ""

    Private Property _rootNodeName As String = "Simulator_config"

    ''' <summary>
    ''' Holds one parsed document per path string. It is filled on first use by any Add or
    ''' Replace method. Later calls edit and save this in-memory copy and reread the file only
    ''' after CreateXmlFileForTransactionInfoParameters has written it afresh or RemoveChildNodes
    ''' has saved it.
    ''' Changes made to the file by anything else after the first load are overwritten by the
    ''' next Save. Paths are compared as exact strings, so two spellings of the same file get
    ''' two separate documents.
    ''' </summary>
    Private Property _fileXmlDocumentDict As New Dictionary(Of String, XmlDocument)

    Public Function GetErrorFound() As String
        Return _xmlErrorFound
    End Function

    ''' <summary>
    ''' Writes a fresh results file: an XML declaration marked standalone="no" and an empty
    ''' Test_results root, indented three spaces. Any failure is logged through ApplicationLog and
    ''' the Sub returns normally, so the caller gets no result value and learns of a problem only
    ''' through later calls.
    ''' </summary>
    Public Sub CreateXmlFileForTransactionInfoParameters(ByVal pathAndFileName As String)
        Try

            ' Opening the path for writing replaces any existing file with a document holding
            ' only an empty Test_results root. A document already cached for this path is
            ' dropped once the file is written, so the next Add or Replace loads the new file.
            Dim simulatorConfigXml As New XmlTextWriter(pathAndFileName, System.Text.Encoding.UTF8)

            ' The False argument writes standalone="no" in the declaration. Formatting and
            ' Indentation are set before the first element, so the whole document uses three-space
            ' indents.
            simulatorConfigXml.WriteStartDocument(False)
            simulatorConfigXml.Formatting = Formatting.Indented
            simulatorConfigXml.Indentation = 3

            ' The root is closed straight away with no children, so the writer emits it as an
            ' empty element that later Add calls extend after loading.
            simulatorConfigXml.WriteStartElement("Test_results")

            '' Close text writer
            simulatorConfigXml.WriteEndElement()

            simulatorConfigXml.WriteEndDocument()
            simulatorConfigXml.Close()
            ' The cache entry is dropped only after Close succeeds. If writing throws, the catch
            ' skips this line and any document already cached for the path stays in use by later
            ' calls.
            _fileXmlDocumentDict.Remove(pathAndFileName)

        Catch ex As Exception
            ' Logs with arguments 0, a new ErrorInfo and -1, then swallows the exception.
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one integer by adding the numeric values of every TransactionType member the
    ''' TransactionInfo allows. With power-of-two member values this is a bit mask: if the allowed
    ''' members have values 1 and 4, the result is 1 + 4 = 5. A member whose value is 0 adds
    ''' nothing. Two names sharing one value are both visited, so that value is added twice. With
    ''' default integer overflow checks, an overflowing sum throws to the caller, since nothing here
    ''' catches it. transactionInfo is ByRef but never reassigned.
    ''' </summary>
    Public Function ReadAllowedTransactionTypesValue(ByRef transactionInfo As TransactionInfo) As Integer

        Dim enumItem As String = ""
        Dim transactionType As TransactionInfo.TransactionType
        Dim itemValue As Integer = 0

        ' GetNames yields every declared name, aliases included, and Enum.Parse turns each back
        ' into its value. Assigning the CInt result to the enum variable relies on Option Strict
        ' being off.
        For Each enumItem In [Enum].GetNames(GetType(TransactionInfo.TransactionType))

            transactionType = CInt([Enum].Parse(GetType(TransactionInfo.TransactionType), enumItem))

            If transactionInfo.IsTransactionTypeAllowed(transactionType) Then
                itemValue = itemValue + transactionType
            End If

        Next

        Return itemValue

    End Function

    ''' <summary>
    ''' Same summing pattern over DataEntryType, keeping the members
    ''' IsStartTransactionDataEntryTypeAllowed accepts. For example, allowed values 2 and 8 give 10,
    ''' and none allowed gives 0.
    ''' </summary>
    Public Function ReadStartTransactionDataEntryTypes(ByRef transactionInfo As TransactionInfo) As Integer

        Dim enumItem As String = ""
        Dim dataEntryType As TransactionInfo.DataEntryType
        Dim itemValue As Integer = 0

        For Each enumItem In [Enum].GetNames(GetType(TransactionInfo.DataEntryType))

            dataEntryType = CInt([Enum].Parse(GetType(TransactionInfo.DataEntryType), enumItem))
            If transactionInfo.IsStartTransactionDataEntryTypeAllowed(dataEntryType) Then
                itemValue = itemValue + dataEntryType
            End If

        Next

        Return itemValue

    End Function

    ''' <summary>
    ''' Same summing pattern over TransactionFeatures using IsTransactionFeaturesEnabled. The result
    ''' is 0 both when nothing is enabled and when only zero-valued members are enabled.
    ''' </summary>
    Public Function ReadTransactionFeatures(ByRef transactionInfo As TransactionInfo) As Integer

        Dim enumItem As String = ""
        Dim itemValue As Integer = 0
        Dim transactionFeatures As TransactionInfo.TransactionFeatures

        For Each enumItem In [Enum].GetNames(GetType(TransactionInfo.TransactionFeatures))

            transactionFeatures = CInt([Enum].Parse(GetType(TransactionInfo.TransactionFeatures), enumItem))
            If transactionInfo.IsTransactionFeaturesEnabled(transactionFeatures) Then
                itemValue = itemValue + transactionFeatures
            End If

        Next

        Return itemValue

    End Function

    ''' <summary>
    ''' Same summing pattern over TransactionSetting using IsTransactionSettingsEnabled. The sum can
    ''' be read back as a mask only if the setting values are distinct powers of two.
    ''' </summary>
    Public Function ReadTransactionSetting(ByRef transactionInfo As TransactionInfo) As Integer

        Dim enumItem As String = ""
        Dim itemValue As Integer = 0

        Dim transactionSetting As TransactionInfo.TransactionSetting
        For Each enumItem In [Enum].GetNames(GetType(TransactionInfo.TransactionSetting))

            transactionSetting = CInt([Enum].Parse(GetType(TransactionInfo.TransactionSetting), enumItem))
            If transactionInfo.IsTransactionSettingsEnabled(transactionSetting) Then
                itemValue = itemValue + transactionSetting
            End If

        Next

        Return itemValue

    End Function

    ''' <summary>
    ''' Appends a step element named transactionStepName holding TimestampStart, LoggedInStatus, a
    ''' MethodReturnCode group with the code's number and name, and TimestampEnd, then saves.
    ''' Returns EXCEPTION for any failure, such as malformed XML, a step name that is not a valid
    ''' XML element name, or a file without a Test_results root. loggedIn is ByRef but only read.
    ''' </summary>
    Public Function AddLoggedinStatusNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByRef loggedIn As Boolean, ByVal methodReturnCode As MethodReturnCode) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK

        Dim nowTime As String = ""

        Try
            ' The existence check comes before the cache lookup, so a deleted file yields
            ' FILE_NOT_FOUND even while its document is still cached.
            If File.Exists(pathAndFile) Then

                Dim testResultsNode As XmlNode
                Dim LoggedInStatusNode As XmlNode
                Dim childElement As XmlElement
                Dim mrcElement As XmlElement
                Dim xmlDoc As XmlDocument

                ' The first call for a path loads and caches the document. If Load throws, nothing
                ' is cached and the next call tries again. Later calls reuse the cached tree, so
                ' edits accumulate in memory.
                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                ' Evaluated from the document node, this finds the root element only if it is
                ' named Test_results. Otherwise it gives Nothing, and the later AppendChild
                ' throws, which is reported as EXCEPTION.
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                ' The step is appended after all existing children, so its position equals the
                ' number of children already under Test_results. That position is the
                ' childNodeIndex the Replace methods expect; after two earlier steps, for
                ' instance, the new one is index 2.
                LoggedInStatusNode = xmlDoc.CreateNode(XmlNodeType.Element, transactionStepName, "")

                ' The start time is read before the children are built and TimestampEnd is read
                ' again afterwards, so the two bracket the building of this element, not the work
                ' it records.
                childElement = xmlDoc.CreateElement("TimestampStart")
                childElement.InnerText = nowTime
                LoggedInStatusNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("LoggedInStatus")
                childElement.InnerText = loggedIn.ToString
                LoggedInStatusNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("MethodReturnCode")
                mrcElement = xmlDoc.CreateElement("MethodReturnCodeValue")
                ' Both the number and the enum name are stored. For a value with no named member,
                ' ToString gives the digits, so Value and Text then hold the same text, e.g. 999
                ' and 999.
                mrcElement.InnerText = CType(methodReturnCode, Integer).ToString()
                childElement.AppendChild(mrcElement)

                mrcElement = xmlDoc.CreateElement("MethodReturnCodeText")
                mrcElement.InnerText = methodReturnCode.ToString()
                childElement.AppendChild(mrcElement)

                LoggedInStatusNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("TimestampEnd")
                childElement.InnerText = GetDateStamp()
                LoggedInStatusNode.AppendChild(childElement)

                ' Attaching happens last, so a failure while building the children leaves both the
                ' cached tree and the file as they were.
                testResultsNode.AppendChild(LoggedInStatusNode)

                ' Save rewrites the whole file from the cached tree, every earlier step included.
                xmlDoc.Save(pathAndFile)

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Appends a step with TimestampStart, ReturnString and TimestampEnd, under the same lookup,
    ''' caching, position and error rules as AddLoggedinStatusNode. A Nothing returnString makes the
    ''' ToString call throw, so the method returns EXCEPTION and adds no step.
    ''' </summary>
    Public Function AddReturnStringNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal returnString As String) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK

        Dim nowTime As String = ""

        Try
            If File.Exists(pathAndFile) Then

                Dim testResultsNode As XmlNode
                Dim returnStringNode As XmlNode
                Dim childElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                returnStringNode = xmlDoc.CreateNode(XmlNodeType.Element, transactionStepName, "")

                childElement = xmlDoc.CreateElement("TimestampStart")
                childElement.InnerText = nowTime
                returnStringNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("ReturnString")
                ' InnerText escapes markup characters, so a string containing < or & is stored as
                ' text and reads back unchanged.
                childElement.InnerText = returnString.ToString
                returnStringNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("TimestampEnd")
                childElement.InnerText = GetDateStamp()
                returnStringNode.AppendChild(childElement)

                testResultsNode.AppendChild(returnStringNode)

                xmlDoc.Save(pathAndFile)

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Appends a step with TimestampStart, ReturnValue (True or False) and TimestampEnd. This is
    ''' the layout ReplaceReturnValueNode later edits by position.
    ''' </summary>
    Public Function AddReturnValueNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal returnValue As Boolean) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK

        Dim nowTime As String = ""

        Try
            If File.Exists(pathAndFile) Then

                Dim testResultsNode As XmlNode
                Dim returnValueNode As XmlNode
                Dim childElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                returnValueNode = xmlDoc.CreateNode(XmlNodeType.Element, transactionStepName, "")

                childElement = xmlDoc.CreateElement("TimestampStart")
                childElement.InnerText = nowTime
                returnValueNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("ReturnValue")
                childElement.InnerText = returnValue.ToString
                returnValueNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("TimestampEnd")
                childElement.InnerText = GetDateStamp()
                returnValueNode.AppendChild(childElement)

                testResultsNode.AppendChild(returnValueNode)

                xmlDoc.Save(pathAndFile)

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Appends a step holding only the MethodReturnCode group between the timestamps. Because such
    ''' a step has no LoggedInStatus child, ReplaceLoggedinStatusNode leaves it untouched, while
    ''' ReplaceMethodReturnCodeNode can edit it.
    ''' </summary>
    Public Function AddMethodReturnCodeNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal methodReturnCode As MethodReturnCode) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK

        Dim nowTime As String = ""

        Try
            If File.Exists(pathAndFile) Then

                Dim testResultsNode As XmlNode
                Dim methodReturnCodeNode As XmlNode
                Dim childElement As XmlElement
                Dim mrcElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                methodReturnCodeNode = xmlDoc.CreateNode(XmlNodeType.Element, transactionStepName, "")

                childElement = xmlDoc.CreateElement("TimestampStart")
                childElement.InnerText = nowTime
                methodReturnCodeNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("MethodReturnCode")
                mrcElement = xmlDoc.CreateElement("MethodReturnCodeValue")
                mrcElement.InnerText = CType(methodReturnCode, Integer).ToString()
                childElement.AppendChild(mrcElement)

                mrcElement = xmlDoc.CreateElement("MethodReturnCodeText")
                mrcElement.InnerText = methodReturnCode.ToString()
                childElement.AppendChild(mrcElement)

                methodReturnCodeNode.AppendChild(childElement)


                childElement = xmlDoc.CreateElement("TimestampEnd")
                childElement.InnerText = GetDateStamp()
                methodReturnCodeNode.AppendChild(childElement)

                testResultsNode.AppendChild(methodReturnCodeNode)

                xmlDoc.Save(pathAndFile)

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Appends a step with a CurrentCardReaderStatus group, storing the status as its Integer
    ''' conversion and its ToString text between the timestamps. The status is ByRef but only read.
    ''' </summary>
    Public Function AddCurrentCardReaderStatusNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByRef currentCardReaderStatus As PayRouterProcessor.CurrentCardReaderStatus) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK

        Dim nowTime As String = ""

        Try
            If File.Exists(pathAndFile) Then

                Dim testResultsNode As XmlNode
                Dim currentCardReaderStatusNode As XmlNode
                Dim childElement As XmlElement
                Dim mrcElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                currentCardReaderStatusNode = xmlDoc.CreateNode(XmlNodeType.Element, transactionStepName, "")

                childElement = xmlDoc.CreateElement("TimestampStart")
                childElement.InnerText = nowTime
                currentCardReaderStatusNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("CurrentCardReaderStatus")
                mrcElement = xmlDoc.CreateElement("CurrentCardReaderStatusValue")
                mrcElement.InnerText = CType(currentCardReaderStatus, Integer).ToString()
                childElement.AppendChild(mrcElement)

                mrcElement = xmlDoc.CreateElement("CurrentCardReaderStatusText")
                mrcElement.InnerText = currentCardReaderStatus.ToString()
                childElement.AppendChild(mrcElement)

                currentCardReaderStatusNode.AppendChild(childElement)

                childElement = xmlDoc.CreateElement("TimestampEnd")
                childElement.InnerText = GetDateStamp()
                currentCardReaderStatusNode.AppendChild(childElement)

                testResultsNode.AppendChild(currentCardReaderStatusNode)

                xmlDoc.Save(pathAndFile)

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Overwrites the LoggedInStatus and MethodReturnCode children of an existing step. The step is
    ''' found by childNodeIndex, a zero-based position among all children of Test_results, and is
    ''' used only if its name equals transactionStepName. TimestampStart and TimestampEnd keep their
    ''' old values. If the step has no LoggedInStatus child, nothing changes and PARSE_OK is still
    ''' returned.
    ''' </summary>
    Public Function ReplaceLoggedinStatusNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByRef loggedIn As Boolean, ByVal methodReturnCode As MethodReturnCode, ByVal childNodeIndex As Integer) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        Dim childNode As XmlNode = Nothing

        Try
            If File.Exists(pathAndFile) Then

                Dim nowTime As String = ""
                Dim testResultsNode As XmlNode
                Dim stepNode As XmlNode
                Dim returnValueNode As XmlNode
                Dim childElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                ' A negative index returns ERROR_FOUND without being passed to ChildNodes.
                If (childNodeIndex >= 0) Then
                    ' XmlNodeList gives Nothing for an index at or past Count instead of throwing.
                    ' With three steps, for example, index 3 ends in NODE_MISSING.
                    stepNode = testResultsNode.ChildNodes(childNodeIndex)
                    If (IsNothing(stepNode)) Then
                        ret = PARSEFILETYPE.NODE_MISSING
                    Else
                        ' The case-sensitive name check turns an index that points at a different
                        ' step into NODE_MISSING instead of editing the wrong element.
                        If (stepNode.Name <> transactionStepName) Then
                            ret = PARSEFILETYPE.NODE_MISSING
                        Else
                            ' childNode is the node ReplaceChild swaps out, so NodeFoundGetit must
                            ' leave the matching child in it whenever it returns True. The new
                            ' element takes the old one's position, which keeps the child order.
                            If NodeFoundGetit(stepNode, "LoggedInStatus", childNode) Then
                                returnValueNode = xmlDoc.CreateNode(XmlNodeType.Element, "LoggedInStatus", "")

                                returnValueNode.InnerText = loggedIn.ToString
                                ' This change lives in the cached tree but is saved only inside
                                ' the MethodReturnCode branch below. If the step lacks
                                ' MethodReturnCode, the new LoggedInStatus reaches disk only with
                                ' the next Save for this path.
                                stepNode.ReplaceChild(returnValueNode, childNode)

                                If NodeFoundGetit(stepNode, "MethodReturnCode", childNode) Then
                                    returnValueNode = xmlDoc.CreateNode(XmlNodeType.Element, "MethodReturnCode", "")

                                    childElement = xmlDoc.CreateElement("MethodReturnCodeValue")
                                    childElement.InnerText = CType(methodReturnCode, Integer).ToString()
                                    returnValueNode.AppendChild(childElement)

                                    childElement = xmlDoc.CreateElement("MethodReturnCodeText")
                                    childElement.InnerText = methodReturnCode.ToString()
                                    returnValueNode.AppendChild(childElement)

                                    stepNode.ReplaceChild(returnValueNode, childNode)
                                    xmlDoc.Save(pathAndFile)
                                End If
                            End If
                        End If
                    End If

                Else
                    ret = PARSEFILETYPE.ERROR_FOUND
                End If

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Overwrites the ReturnString child of the step at childNodeIndex, under the same index, name
    ''' and missing-child rules as ReplaceLoggedinStatusNode, and saves only when that child exists.
    ''' A Nothing returnString throws at ToString before ReplaceChild, giving EXCEPTION with the
    ''' step unchanged.
    ''' </summary>
    Public Function ReplaceReturnStringNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal returnString As String, ByVal childNodeIndex As Integer) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        Dim childNode As XmlNode = Nothing

        Try
            If File.Exists(pathAndFile) Then

                Dim nowTime As String = ""
                Dim testResultsNode As XmlNode
                Dim stepNode As XmlNode
                Dim returnValueNode As XmlNode
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                If (childNodeIndex >= 0) Then
                    stepNode = testResultsNode.ChildNodes(childNodeIndex)
                    If (IsNothing(stepNode)) Then
                        ret = PARSEFILETYPE.NODE_MISSING
                    Else
                        If (stepNode.Name <> transactionStepName) Then
                            ret = PARSEFILETYPE.NODE_MISSING
                        Else
                            If NodeFoundGetit(stepNode, "ReturnString", childNode) Then
                                returnValueNode = xmlDoc.CreateNode(XmlNodeType.Element, "ReturnString", "")

                                returnValueNode.InnerText = returnString.ToString
                                stepNode.ReplaceChild(returnValueNode, childNode)
                                xmlDoc.Save(pathAndFile)
                            End If
                        End If
                    End If

                Else
                    ret = PARSEFILETYPE.ERROR_FOUND
                End If

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Overwrites the ReturnValue child of the step at childNodeIndex with True or False. Example:
    ''' on a new file, AddLoggedinStatusNode, AddReturnValueNode and AddReturnStringNode run in
    ''' turn. Index 1 with the second step's name then targets the ReturnValue step, while index 0
    ''' with the first step's name finds no ReturnValue and returns PARSE_OK without saving.
    ''' </summary>
    Public Function ReplaceReturnValueNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal returnValue As Boolean, ByVal childNodeIndex As Integer) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        Dim childNode As XmlNode = Nothing

        Try
            If File.Exists(pathAndFile) Then

                Dim nowTime As String = ""
                Dim testResultsNode As XmlNode
                Dim stepNode As XmlNode
                Dim returnValueNode As XmlNode
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                If (childNodeIndex >= 0) Then
                    stepNode = testResultsNode.ChildNodes(childNodeIndex)
                    If (IsNothing(stepNode)) Then
                        ret = PARSEFILETYPE.NODE_MISSING
                    Else
                        If (stepNode.Name <> transactionStepName) Then
                            ret = PARSEFILETYPE.NODE_MISSING
                        Else
                            If NodeFoundGetit(stepNode, "ReturnValue", childNode) Then
                                returnValueNode = xmlDoc.CreateNode(XmlNodeType.Element, "ReturnValue", "")

                                returnValueNode.InnerText = returnValue.ToString
                                stepNode.ReplaceChild(returnValueNode, childNode)
                                xmlDoc.Save(pathAndFile)
                            End If
                        End If
                    End If

                Else
                    ret = PARSEFILETYPE.ERROR_FOUND
                End If

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function

    ''' <summary>
    ''' Overwrites the ErrorInfo child of the step at childNodeIndex with ErrorSource, ErrorMessage
    ''' and ErrorNumber children, under the same index, name and missing-child rules as the other
    ''' Replace methods. The step must already hold an ErrorInfo child, which none of the Add
    ''' methods above writes.
    ''' </summary>
    Public Function ReplaceErrorInfoNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal errorInfo As Common.ErrorInfo, ByVal childNodeIndex As Integer) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        Dim childNode As XmlNode = Nothing

        Try
            If File.Exists(pathAndFile) Then

                Dim nowTime As String = ""
                Dim testResultsNode As XmlNode
                Dim stepNode As XmlNode
                Dim returnValueNode As XmlNode
                Dim childElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                If (childNodeIndex >= 0) Then
                    stepNode = testResultsNode.ChildNodes(childNodeIndex)
                    If (IsNothing(stepNode)) Then
                        ret = PARSEFILETYPE.NODE_MISSING
                    Else
                        If (stepNode.Name <> transactionStepName) Then
                            ret = PARSEFILETYPE.NODE_MISSING
                        Else
                            If NodeFoundGetit(stepNode, "ErrorInfo", childNode) Then
                                returnValueNode = xmlDoc.CreateNode(XmlNodeType.Element, "ErrorInfo", "")

                                Dim errorSource As String = ""
                                Dim errorMessage As String = ""
                                Dim errorNumber As Integer = 0

                                ' A Nothing errorInfo writes an empty source, an empty message and
                                ' 0, so the new ErrorInfo element has the same three children
                                ' either way.
                                If Not IsNothing(errorInfo) Then
                                    errorSource = errorInfo.ErrorSource
                                    errorMessage = errorInfo.ErrorMessage
                                    errorNumber = errorInfo.ErrorNumber
                                End If

                                childElement = xmlDoc.CreateElement("ErrorSource")
                                childElement.InnerText = errorSource
                                returnValueNode.AppendChild(childElement)

                                childElement = xmlDoc.CreateElement("ErrorMessage")
                                childElement.InnerText = errorMessage
                                returnValueNode.AppendChild(childElement)

                                childElement = xmlDoc.CreateElement("ErrorNumber")
                                childElement.InnerText = errorNumber.ToString()
                                returnValueNode.AppendChild(childElement)

                                stepNode.ReplaceChild(returnValueNode, childNode)
                                xmlDoc.Save(pathAndFile)
                            End If
                        End If
                    End If

                Else
                    ret = PARSEFILETYPE.ERROR_FOUND
                End If

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function
    ''' <summary>
    ''' Overwrites the MethodReturnCode group of the step at childNodeIndex with the code's number
    ''' and name, under the same rules as the other Replace methods. It applies to steps from
    ''' AddLoggedinStatusNode and AddMethodReturnCodeNode, since both write that group.
    ''' </summary>
    Public Function ReplaceMethodReturnCodeNode(ByVal pathAndFile As String, ByVal transactionStepName As String, ByVal methodReturnCode As MethodReturnCode, ByVal childNodeIndex As Integer) As PARSEFILETYPE
        Dim ret As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        Dim childNode As XmlNode = Nothing

        Try
            If File.Exists(pathAndFile) Then

                Dim nowTime As String = ""
                Dim testResultsNode As XmlNode
                Dim stepNode As XmlNode
                Dim methodReturnCodeNode As XmlNode
                Dim childElement As XmlElement
                Dim xmlDoc As XmlDocument

                If (_fileXmlDocumentDict.ContainsKey(pathAndFile)) Then
                    xmlDoc = _fileXmlDocumentDict(pathAndFile)
                Else
                    xmlDoc = New XmlDocument()
                    xmlDoc.Load(pathAndFile)
                    _fileXmlDocumentDict.Add(pathAndFile, xmlDoc)
                End If

                nowTime = GetDateStamp()
                testResultsNode = xmlDoc.SelectSingleNode("Test_results")

                If (childNodeIndex >= 0) Then
                    stepNode = testResultsNode.ChildNodes(childNodeIndex)
                    If (IsNothing(stepNode)) Then
                        ret = PARSEFILETYPE.NODE_MISSING
                    Else
                        If (stepNode.Name <> transactionStepName) Then
                            ret = PARSEFILETYPE.NODE_MISSING
                        Else
                            If NodeFoundGetit(stepNode, "MethodReturnCode", childNode) Then
                                methodReturnCodeNode = xmlDoc.CreateNode(XmlNodeType.Element, "MethodReturnCode", "")

                                childElement = xmlDoc.CreateElement("MethodReturnCodeValue")
                                childElement.InnerText = CType(methodReturnCode, Integer).ToString()
                                methodReturnCodeNode.AppendChild(childElement)

                                childElement = xmlDoc.CreateElement("MethodReturnCodeText")
                                childElement.InnerText = methodReturnCode.ToString()
                                methodReturnCodeNode.AppendChild(childElement)

                                ' ReplaceChild keeps the group in its old slot before
                                ' TimestampEnd; appending it instead would place it after
                                ' TimestampEnd.
                                stepNode.ReplaceChild(methodReturnCodeNode, childNode)
                                xmlDoc.Save(pathAndFile)
                            End If
                        End If
                    End If

                Else
                    ret = PARSEFILETYPE.ERROR_FOUND
                End If

            Else
                ret = PARSEFILETYPE.FILE_NOT_FOUND
            End If

        Catch ex As Exception
            ret = PARSEFILETYPE.EXCEPTION
        End Try

        Return ret
    End Function
End Class
#Enable Warning BC42105 ' Function doesn't return a value on all code paths
