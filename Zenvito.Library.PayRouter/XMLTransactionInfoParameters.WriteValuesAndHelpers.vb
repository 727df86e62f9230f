' Part of XMLTransactionInfoParameters that copies bit-flag integers into a TransactionInfo,
' points the class at a simulator configuration file, and reads single XML nodes.
' SetSimulatorConfig stores the file path in _configPathAndFileName, and UpdateSectorParameters
' later reads processor parameters from that stored path, so the path must be set first. The flag
' writers loop over every member of an enum and test each one against the integer with a bitwise
' And. The private NodeFound helpers select a node by XPath relative to a parent and report
' through a Boolean whether it was found.
Imports System.Xml
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports System.IO
Imports System.Text

Partial Public Class XMLTransactionInfoParameters
    ''' <summary>
    ''' Builds a local-time stamp of the form day, abbreviated month name from the current culture,
    ''' four-digit year, then 24-hour time with a dot before the milliseconds.
    ''' </summary>
    Public Function GetDateStamp() As String
        Dim rightNow As DateTime = DateTime.Now
        Dim sb As New StringBuilder("")
        Dim padExtract As New PadExtract

        sb.Append(rightNow.ToString("dd MMM yyyy"))
        sb.Append(" ")
        sb.Append(rightNow.ToString("HH:mm:ss."))
        ' Millisecond runs from 0 to 999, and the padding call asks for three characters with left
        ' zero padding, so a value of 7 is meant to appear as 007.
        sb.Append(padExtract.PadString(rightNow.Millisecond.ToString, PadExtract.PaddingType.LEFT_ZERO_PADDING, 3))
        Return sb.ToString
    End Function
    ''' <summary>
    ''' Each transaction type is first removed and then added back only when all of its bits are set
    ''' in the integer, so the result mirrors the flags instead of adding to earlier contents. For
    ''' example, a member worth 4 is kept for an input of 5 (5 And 4 = 4) and dropped for 3; a
    ''' member worth 0 always passes the test.
    ''' </summary>
    Public Sub WriteAllowedTransactionTypesValue(ByVal allowedTransactionTypes As Integer, _
                                                 ByRef transactionInfo As TransactionInfo)
        Dim strname As String = ""
        Dim tt As TransactionInfo.TransactionType
        Dim ttFromString() As String = [Enum].GetNames(GetType(TransactionInfo.TransactionType))

        For Each strname In ttFromString
            tt = [Enum].Parse(GetType(TransactionInfo.TransactionType), strname)
            transactionInfo.RemoveTransactionType(tt)
            If (allowedTransactionTypes And tt) = tt Then
                transactionInfo.AddTransactionType(tt)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same remove-then-add pattern as the transaction types, applied to the start data entry
    ''' types.
    ''' </summary>
    Public Sub WriteStartTransactionDataEntryTypes(ByVal startTransactionDataEntryTypes As Integer, _
                                                          ByRef transactionInfo As TransactionInfo)
        Dim strname As String = ""
        Dim entryType As TransactionInfo.DataEntryType
        Dim str() As String = [Enum].GetNames(GetType(TransactionInfo.DataEntryType))

        For Each strname In str
            entryType = [Enum].Parse(GetType(TransactionInfo.DataEntryType), strname)
            transactionInfo.RemoveStartTransactionDataEntryType(entryType)
            If (startTransactionDataEntryTypes And entryType) = entryType Then
                transactionInfo.AddStartTransactionDataEntryType(entryType)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Unlike the two writers above, nothing is removed first, so features already on the
    ''' TransactionInfo stay set and matching flags are only added.
    ''' </summary>
    Public Sub WriteTransactionFeatures(ByVal transactionFeatures As Integer, _
                                                  ByRef transactionInfo As TransactionInfo)
        Dim strname As String = ""
        Dim feature As TransactionInfo.TransactionFeatures
        Dim str() As String = [Enum].GetNames(GetType(TransactionInfo.TransactionFeatures))

        For Each strname In str
            feature = [Enum].Parse(GetType(TransactionInfo.TransactionFeatures), strname)
            If (transactionFeatures And feature) = feature Then
                transactionInfo.AddTransactionFeatures(feature)
            End If
        Next
    End Sub
    Public Sub WriteTransactionSetting(ByVal transactionSetting As Integer, _
                                                  ByRef transactionInfo As TransactionInfo)
        Dim strname As String = ""

        ' The settings are cleared in one call before the loop, so only the flags present in the
        ' integer remain afterwards.
        transactionInfo.ResetTransactionSettings()

        Dim setting As TransactionInfo.TransactionSetting
        Dim str() As String = [Enum].GetNames(GetType(TransactionInfo.TransactionSetting))

        For Each strname In str
            setting = [Enum].Parse(GetType(TransactionInfo.TransactionSetting), strname)
            If (transactionSetting And setting) = setting Then
                transactionInfo.AddTransactionSettings(setting)
            End If
        Next
    End Sub
    ''' <summary>
    ''' For each DataFields member, the requirement read from the configuration instance is passed
    ''' to AddDataFieldRequirement on the target instance.
    ''' </summary>
    Public Sub CopyDataFieldRequirements(ByRef transactionInfoConfig As TransactionInfo, _
                                         ByRef transactionInfo As TransactionInfo)
        Dim strname As String = ""
        Dim dataField As TransactionInfo.DataFields
        Dim dfr As TransactionInfo.DataFieldRequirement = 0
        Dim str() As String = [Enum].GetNames(GetType(TransactionInfo.DataFields))

        For Each strname In str
            dataField = [Enum].Parse(GetType(TransactionInfo.DataFields), strname)
            dfr = transactionInfoConfig.GetDataFieldRequirement(dataField)
            transactionInfo.AddDataFieldRequirement(dataField, dfr)
        Next

    End Sub
    ''' <summary>
    ''' Returns FILE_NOT_FOUND and leaves the stored path unchanged when the file is absent. When
    ''' the file exists, the path is stored even if the root node turns out to be missing, but the
    ''' root name is stored only on success. XmlDocument.Load throws on malformed XML.
    ''' </summary>
    Public Function SetSimulatorConfig(ByVal configPathAndFileName As String, _
                                       Optional ByVal rootNodeName As String = "Simulator_config") As PARSEFILETYPE
        Dim retval As PARSEFILETYPE = PARSEFILETYPE.FILE_NOT_FOUND
        Dim xmlDoc As New XmlDocument

        If File.Exists(configPathAndFileName) Then
            _configPathAndFileName = configPathAndFileName
            xmlDoc.Load(_configPathAndFileName)
            If IsNothing(xmlDoc.SelectSingleNode("/" & rootNodeName)) Then
                _xmlErrorFound = "Root Node '" & rootNodeName & "' not found in XML file"
                retval = PARSEFILETYPE.NODE_MISSING
            Else
                _rootNodeName = rootNodeName
                retval = PARSEFILETYPE.PARSE_OK
            End If
        End If
        Return retval
    End Function
    ''' <summary>
    ''' The TransactionInfo section is updated first, and processor parameters are read only if that
    ''' returned PARSE_OK or no TransactionInfo was passed. If both arguments are Nothing, the
    ''' initial FILE_NOT_FOUND is returned and logged.
    ''' </summary>
    Public Function UpdateSectorParameters(ByRef transactionInfo As TransactionInfo _
                                           , ByRef processorParameters As ProcessorParameters _
                                           , ByVal section As String _
                                           , Optional ByVal rootNodeName As String = "Simulator_config" _
                                           , Optional ByVal childNodeIndex As Integer = -1) As PARSEFILETYPE
        Dim retval As PARSEFILETYPE = PARSEFILETYPE.FILE_NOT_FOUND

        If Not IsNothing(transactionInfo) Then
            retval = UpdateTransactionInfoSection(section, transactionInfo)
        End If

        If (retval = PARSEFILETYPE.PARSE_OK _
            Or IsNothing(transactionInfo)) _
                AndAlso Not IsNothing(processorParameters) Then
            ' Uses the path stored by SetSimulatorConfig, not a parameter.
            retval = ReadProcessorParametersSection(_configPathAndFileName _
                                                        , rootNodeName _
                                                        , section _
                                                        , processorParameters _
                                                        , childNodeIndex)
        End If

        ' Any status whose value is not zero is logged, plus an extra line naming the path when
        ' the status is FILE_NOT_FOUND.
        If Not retval = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error _
                  , "ReadTransactionInfoSection returnsStatus = " & retval.ToString)
            If retval = PARSEFILETYPE.FILE_NOT_FOUND Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error _
                , "ConfigPathAndFileName '" & _configPathAndFileName & "' not found")
            End If
        End If
        Return retval
    End Function
    ''' <summary>
    ''' Accepts only the text TRUE or FALSE in any letter case after trimming, converted implicitly
    ''' on assignment. Any other text, or a missing node, returns False and leaves readvalue
    ''' unchanged.
    ''' </summary>
    Private Function NodeFoundReadContent(ByRef parentNode As XmlNode, ByVal selectedNodeName As String, ByRef readvalue As Boolean) As Boolean
        Dim retvalFound As Boolean = False
        Dim node As XmlNode = Nothing
        Dim value As String = ""

        node = parentNode.SelectSingleNode(selectedNodeName)
        If Not IsNothing(node) Then
            value = Trim(node.InnerText)
            If value.ToUpper = "TRUE" Or value.ToUpper = "FALSE" Then
                readvalue = value
                retvalFound = True
            End If
        End If
        Return retvalFound
    End Function
    ''' <summary>
    ''' Returns the node's InnerText untrimmed, including an empty string, and leaves readvalue
    ''' unchanged when the node is missing.
    ''' </summary>
    Private Function NodeFoundReadContent(ByRef parentNode As XmlNode, ByVal selectedNodeName As String, ByRef readvalue As String) As Boolean
        Dim retvalFound As Boolean = False
        Dim node As XmlNode = Nothing

        node = parentNode.SelectSingleNode(selectedNodeName)
        If Not IsNothing(node) Then
            readvalue = node.InnerText
            retvalFound = True
        End If
        Return retvalFound
    End Function
    ''' <summary>
    ''' Hands back the found node itself so callers can read its children. readNode is left
    ''' untouched when nothing matches.
    ''' </summary>
    Private Function NodeFoundGetit(ByRef parentNode As XmlNode, ByVal selectedNodeName As String, ByRef readNode As XmlNode) As Boolean
        Dim retvalFound As Boolean = False
        Dim node As XmlNode = Nothing

        node = parentNode.SelectSingleNode(selectedNodeName)
        If Not IsNothing(node) Then
            readNode = node
            retvalFound = True
        End If
        Return retvalFound
    End Function


End Class
