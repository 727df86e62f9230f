Imports System.Security.Cryptography.X509Certificates
Imports System.Text.RegularExpressions
Imports System.Xml

Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianClient

''' <summary>
''' Holds comparison and log-check results in the private fields below, so those results belong
''' to one instance.
''' </summary>
Public Class HandleXML

    ' Enumerations
    Public Enum PARSEFILETYPE
        ''' <summary>
        ''' Values are fixed explicitly, so reordering members does not change the numbers
        ''' callers test against; PARSE_OK is 0.
        ''' </summary>
        PARSE_OK = 0
        FILE_NOT_FOUND = 1
        DATA_NOT_INTEGER = 2
        NODE_MISSING = 3
        DIRECTORY_NOT_FOUND = 4
        [EXCEPTION] = 5
        EXCEPTION_FOUND = 6
        ERROR_FOUND = 7
        DATE_TIME_NOT_SET = 8
    End Enum
    ''' <summary>
    ''' No explicit values, so members number from 0 in declaration order (NODE_NOT_FOUND = 0 up
    ''' to KEYWORD_NOT_IN_META_DATA = 3). Inserting or reordering members changes the numbers.
    ''' </summary>
    Public Enum COMPARE_ERROR_TYPE
        NODE_NOT_FOUND
        PARSING_ERROR
        TEXT_ERROR
        KEYWORD_NOT_IN_META_DATA
    End Enum

    ' Inner Class
    Public Class CreateConfigFileItem
        ''' <summary>
        ''' One value for a configuration file, with the names of its node and up to four
        ''' ancestors, nearest first.
        ''' </summary>
        Private Property _dataValue As String
        Private Property _node As String
        Private Property _parentNode As String
        Private Property _grandParentNode As String
        Private Property _greatGrandParentNode As String
        Private Property _greatGreatGrandParentNode As String
        Public Sub New(dataValue As String, node As String, parentNode As String, grandParentNode As String, greatGrandParentNode As String, greatGreatGrandParentNode As String)
            _dataValue = dataValue
            _node = node
            _parentNode = parentNode
            _grandParentNode = grandParentNode
            _greatGrandParentNode = greatGrandParentNode
            _greatGreatGrandParentNode = greatGreatGrandParentNode
        End Sub
        Public Function DataValue() As String
            Return _dataValue
        End Function
        ''' <summary>
        ''' The only public member that changes a value after construction; the node names have
        ''' no setter.
        ''' </summary>
        Public Sub UpdateDataValue(dataValue As String)
            _dataValue = dataValue
        End Sub
        Public Function Node() As String
            Return _node
        End Function
        Public Function ParentNode() As String
            Return _parentNode
        End Function
        Public Function GrandParentNode() As String
            Return _grandParentNode
        End Function
        Public Function GreatGrandParentNode() As String
            Return _greatGrandParentNode
        End Function
        Public Function GreatGreatGrandParentNode() As String
            Return _greatGreatGrandParentNode
        End Function
    End Class


    ''' <summary>
    ''' Parameters of one meta-data keyword. Length is kept as text, while
    ''' ObtainMetaDataKeywordParameters hands back separate integer minimum and maximum lengths.
    ''' </summary>
    Private Class Keyword
        Private Property _name As String
        Private Property _parseFormat As String
        Private Property _regEx As String
        Private Property _length As String
        Private Property _compare As Boolean
        Private Property _read As Boolean
        Public Sub New(name As String, parseFormat As String, regEx As String, length As String, compare As Boolean, read As Boolean)
            _name = name
            _parseFormat = parseFormat
            _regEx = regEx
            _length = length
            _compare = compare
            _read = read
        End Sub
        Public Function Name() As String
            Return _name
        End Function
        Public Function ParseFormat() As String
            Return _parseFormat
        End Function
        Public Function RegEx() As String
            Return _regEx
        End Function
        Public Function Length() As String
            Return _length
        End Function
        Public Function Compare() As Boolean
            Return _compare
        End Function
        Public Function Read() As Boolean
            Return _read
        End Function
    End Class

    ''' <summary>
    ''' A keyword value with its node, parent and grandparent names. Only two ancestor levels
    ''' are kept here, against four in CreateConfigFileItem and XmlCompareErrorData.
    ''' </summary>
    Public Class ReadData
        Private Property _name As String
        Private Property _value As String
        Private Property _node As String
        Private Property _parentNode As String
        Private Property _grandParentNode As String
        Private Property _parseFormat As String
        Public Sub New(name As String, value As String, node As String, parentNode As String, grandParentNode As String, parseFormat As String)
            _name = name
            _value = value
            _node = node
            _parentNode = parentNode
            _grandParentNode = grandParentNode
            _parseFormat = parseFormat
        End Sub
        Public Function Name() As String
            Return _name
        End Function
        Public Function Value() As String
            Return _value
        End Function
        Public Function Node() As String
            Return _node
        End Function
        Public Function ParentNode() As String
            Return _parentNode
        End Function
        Public Function GrandParentNode() As String
            Return _grandParentNode
        End Function
        Public Function ParseFormat() As String
            Return _parseFormat
        End Function
    End Class

    ''' <summary>
    ''' One difference found by a compare: its type, both file values, the node path up to four
    ''' ancestors and the parse format. No member changes the fields after the constructor, so
    ''' an entry cannot be altered once recorded.
    ''' </summary>
    Public Class XmlCompareErrorData
        Private Property _errorType As COMPARE_ERROR_TYPE
        Private Property _file1Value As String
        Private Property _file2Value As String
        Private Property _node As String
        Private Property _parentNode As String
        Private Property _grandParentNode As String
        Private Property _greatGrandParentNode As String
        Private Property _greatGreatGrandParentNode As String
        Private Property _parseFormat As String

        Sub New(errorType As COMPARE_ERROR_TYPE, file1Value As String, file2Value As String, node As String, parentNode As String, grandParentNode As String, greatGrandParentNode As String, greatGreatGrandParentNode As String, parseFormat As String)
            _errorType = errorType
            _file1Value = file1Value
            _file2Value = file2Value
            _node = node
            _parentNode = parentNode
            _grandParentNode = grandParentNode
            _greatGrandParentNode = greatGrandParentNode
            _greatGreatGrandParentNode = greatGreatGrandParentNode
            _parseFormat = parseFormat
        End Sub

        Public Function ErrorType() As COMPARE_ERROR_TYPE
            Return _errorType
        End Function
        Public Function File1Value() As String
            Return _file1Value
        End Function
        Public Function File2Value() As String
            Return _file2Value
        End Function
        Public Function Node() As String
            Return _node
        End Function
        Public Function ParentNode() As String
            Return _parentNode
        End Function
        Public Function GrandParentNode() As String
            Return _grandParentNode
        End Function
        Public Function GreatGrandParentNode() As String
            Return _greatGrandParentNode
        End Function
        Public Function GreatGreatGrandParentNode() As String
            Return _greatGreatGrandParentNode
        End Function
        Public Function ParseFormat() As String
            Return _parseFormat
        End Function
    End Class

    ''' <summary>
    ''' Root element of the transaction log.
    ''' </summary>
    Private Const LOG_ROOT As String = "TransactionTest"

    ' Private variables.
    Private _firstXmlCompareErrorFound As String = ""
    Private _xmlCompareMatch As Boolean = True
    Private _metaKeywordsList As New List(Of Keyword)
    Private _readKeywordDataList As New List(Of ReadData)
    Private _allXmlCompareErrorsList As New List(Of HandleXML.XmlCompareErrorData)
    Private _outputXmlFileName As String = ""
    Private _simulatorTestCaseID As String = ""
    Private _guardianServerTestCaseID As String = ""
    Private _transactionInfo As TransactionInfo
    ''' <summary>
    ''' Long to match the millisecond Unix times returned by GetUnixDateTimeInMilliSeconds and
    ''' taken by CheckLogFile.
    ''' </summary>
    Private _testStartDateTime As Long = 0
    Private _checkLogFileErrorMessage As String = ""
    Private _checkLogFileExceptionMessage As String = ""
    ''' <summary>
    ''' An upper bound of -1 gives an empty array rather than Nothing. Length is 0, UBound is
    ''' -1, and a For loop to UBound runs zero times.
    ''' </summary>
    Private _fuelProductInfo(-1) As FuelProductInformation
    ''' <summary>
    ''' Results come back through the ByRef arguments, so the caller's variables are the
    ''' outputs.
    ''' </summary>
    Public Function ObtainMetaDataKeywordParameters(name As String, ByRef parseFormat As String, ByRef regEx As String, ByRef minLength As Integer, ByRef maxLength As Integer, ByRef compare As Boolean, ByRef read As Boolean) As Boolean
        ' False for a name that is no keyword of the meta data read last. Length is "min-max" or
        ' one number for both; an empty one allows any length.
        Dim keyword As Keyword = _metaKeywordsList.Find(Function(item) item.Name = name)
        If keyword Is Nothing Then Return False
        Dim lengths() As String = keyword.Length.Split("-"c)
        parseFormat = keyword.ParseFormat
        regEx = keyword.RegEx
        minLength = TextUtils.ConvertToInt(lengths(0))
        maxLength = If(keyword.Length = "", Integer.MaxValue, TextUtils.ConvertToInt(lengths(lengths.Length - 1)))
        compare = keyword.Compare
        read = keyword.Read
        Return True
    End Function

    ''' <summary>
    ''' The Guardian server configuration of the runs that follow: a GuardianConfig.xml whose
    ''' ServerConfig the server in simulation mode (and whose ClientConfig the client) takes for
    ''' each transaction, the request's GuardianConfigId naming it.
    ''' </summary>
    Public Function SetGuardianServerConfiguration(pathAndFileName As String) As PARSEFILETYPE
        Return SetTestCaseFile(pathAndFileName, "GuardianConfig", _guardianServerTestCaseID)
    End Function
    ''' <summary>
    ''' The simulator (015) test case of the runs that follow, a Simulator_config file, which the
    ''' server in simulation mode reads for each transaction, the request's TestCaseId naming it.
    ''' </summary>
    Public Function SetSimulatorConfiguration(pathAndFileName As String) As PARSEFILETYPE
        Return SetTestCaseFile(pathAndFileName, "Simulator_config", _simulatorTestCaseID)
    End Function
    Private Function SetTestCaseFile(pathAndFileName As String, rootName As String, ByRef testCaseID As String) As PARSEFILETYPE
        Dim nodes As XmlNodeList = Nothing
        Dim result As PARSEFILETYPE = ReadNodes(pathAndFileName, "/" & rootName, nodes)
        If result = PARSEFILETYPE.PARSE_OK Then testCaseID = IO.Path.GetFullPath(pathAndFileName)
        Return result
    End Function
    ''' <summary>
    ''' configFileItemList is ByRef, so the called code can replace the caller's list itself,
    ''' not only its items.
    ''' </summary>
    Public Function CreateSimulatorXmlFile(path As String, fileName As String, ByRef configFileItemList As List(Of CreateConfigFileItem)) As PARSEFILETYPE
        ' A new Simulator_config file in an existing folder, holding the items' values.
        If Not IO.Directory.Exists(path) Then Return PARSEFILETYPE.DIRECTORY_NOT_FOUND
        Dim pathAndFileName As String = IO.Path.Combine(path, fileName)
        Try
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            doc.AppendChild(doc.CreateElement("Simulator_config"))
            doc.Save(pathAndFileName)
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return PARSEFILETYPE.EXCEPTION
        End Try
        Return AddSimulatorNodes(pathAndFileName, configFileItemList)
    End Function
    Private Function FindAttribute(ByRef elementName As String, ByRef attributeName As String, ByRef attributevalue As String) As Boolean

    End Function
    Private Function AddSimulatorNodes(pathAndFileName As String, ByRef configFileItemList As List(Of CreateConfigFileItem)) As PARSEFILETYPE
        ' Each item's value goes into its node, found or made below the root along its ancestor
        ' names (furthest first; one naming the root itself is skipped).
        If Not IO.File.Exists(pathAndFileName) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        Try
            Dim doc As New XmlDocument
            doc.Load(pathAndFileName)
            For Each item As CreateConfigFileItem In configFileItemList
                Dim node As XmlNode = doc.DocumentElement
                Dim names() As String = {item.GreatGreatGrandParentNode, item.GreatGrandParentNode, item.GrandParentNode, item.ParentNode, item.Node}
                For Each name As String In names.Where(Function(n) Not String.IsNullOrEmpty(n)).SkipWhile(Function(n) n = doc.DocumentElement.Name)
                    node = If(node.SelectSingleNode(name), node.AppendChild(doc.CreateElement(name)))
                Next
                node.InnerText = item.DataValue
            Next
            doc.Save(pathAndFileName)
            Return PARSEFILETYPE.PARSE_OK
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return PARSEFILETYPE.EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Logs to the client's log file named in GuardianConfig.xml.
    ''' </summary>
    Public Sub InitialiseClientLog()
        Dim config As New Zenvito.Library.GuardianConfiguration.GuardianConfig
        Zenvito.Library.GuardianConfiguration.LoadGuardianConfig(config)
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, FileSystem.ParsePath(config.ClientConfig.LogFileLocation) & config.ClientConfig.LogFileName)
    End Sub

    ''' <summary>
    ''' Logs to the server's log file named in GuardianConfig.xml.
    ''' </summary>
    Public Sub InitialiseLog()
        Dim config As New Zenvito.Library.GuardianConfiguration.GuardianConfig
        Zenvito.Library.GuardianConfiguration.LoadGuardianConfig(config)
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, FileSystem.ParsePath(config.ServerConfig.LogFileLocation) & config.ServerConfig.LogFileName)
    End Sub

    Public Sub CreateTillInformationNode(ByRef tillInformation As TillInformation, ByRef writer As XmlTextWriter)
        WriteNode(writer, "TillInformation", tillInformation)
    End Sub

    ''' <summary>
    ''' The TillInformation node: the one under the root of a log the IFSF tester recorded, else
    ''' the first in the file.
    ''' </summary>
    Public Function ReadTillInfo(pathAndFileName As String, ByRef tillInformation As TillInformation, Optional isIfsfFile As Boolean = False) As PARSEFILETYPE
        Dim nodes As XmlNodeList = Nothing
        Dim result As PARSEFILETYPE = ReadNodes(pathAndFileName, If(isIfsfFile, "/*/", "//") & "TillInformation", nodes)
        If result = PARSEFILETYPE.PARSE_OK Then
            tillInformation = New TillInformation
            result = ReadProperties(nodes(0), tillInformation)
        End If
        Return result
    End Function
    ''' <summary>
    ''' The fuel products of the file, kept for AddFuelParameterNode(pathAndFile).
    ''' </summary>
    Public Function ReadFuelInformation(pathAndFileName As String) As PARSEFILETYPE
        Return ReadFuelInfo(pathAndFileName, _fuelProductInfo)
    End Function

    Public Function ReadFuelInfo(pathAndFileName As String, ByRef fuelProductInfo() As FuelProductInformation, Optional isIfsfFile As Boolean = False) As PARSEFILETYPE
        Dim nodes As XmlNodeList = Nothing
        Dim result As PARSEFILETYPE = ReadNodes(pathAndFileName, If(isIfsfFile, "/*/", "//") & "FuelProducts", nodes)
        If result = PARSEFILETYPE.PARSE_OK Then
            Dim products As New List(Of FuelProductInformation)
            For Each node As XmlNode In nodes(0).SelectNodes("FuelProduct")
                products.Add(New FuelProductInformation)
                result = ReadProperties(node, products(products.Count - 1))
                If result <> PARSEFILETYPE.PARSE_OK Then Return result
            Next
            fuelProductInfo = products.ToArray()
        End If
        Return result
    End Function

    ''' <summary>
    ''' The TransactionParameters node with its prompt-data and question-reply rows.
    ''' </summary>
    Public Function ReadTransactionParameters(pathAndFileName As String, ByRef transactionParameters As TransactionParameters) As PARSEFILETYPE
        Dim nodes As XmlNodeList = Nothing
        Dim result As PARSEFILETYPE = ReadNodes(pathAndFileName, "//TransactionParameters", nodes)
        If result = PARSEFILETYPE.PARSE_OK Then
            Dim parameters As New TransactionParameters
            result = ReadProperties(nodes(0), parameters)
            Dim index As Integer = 0
            For Each row As XmlNode In nodes(0).SelectNodes("PromptData")
                If index < 5 Then parameters.SetQuestionAndData(index, row.Attributes("Message").Value, row.Attributes("Data").Value)
                index += 1
            Next
            index = 0
            For Each row As XmlNode In nodes(0).SelectNodes("QuestionReply")
                If index < 5 Then parameters.SetQuestionAndReply(index, row.Attributes("Message").Value, row.Attributes("Reply").Value)
                index += 1
            Next
            transactionParameters = parameters
        End If
        Return result
    End Function

    ''' <summary>
    ''' The ExpectedError and IgnoredError elements under the root of an error check file.
    ''' </summary>
    Public Function ReadErrorCheckParameters(pathAndFileName As String, ByRef errorCheckingParameters As ErrorCheckingParameters) As PARSEFILETYPE
        Dim nodes As XmlNodeList = Nothing
        Dim result As PARSEFILETYPE = ReadNodes(pathAndFileName, "/*", nodes)
        If result = PARSEFILETYPE.PARSE_OK Then
            errorCheckingParameters = New ErrorCheckingParameters
            For Each node As XmlNode In nodes(0).SelectNodes("ExpectedError")
                errorCheckingParameters.ExpectedErrors.Add(node.InnerText)
            Next
            For Each node As XmlNode In nodes(0).SelectNodes("IgnoredError")
                errorCheckingParameters.IgnoredErrors.Add(node.InnerText)
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' The source error check file saved as the destination with the expected and ignored
    ''' errors given (e.g. by LogFileErrorsToList) in place of its own.
    ''' </summary>
    Public Function UpdateErrorCheckFile(sourcePathAndFileName As String, destinationPathAndFileName As String, ByRef errorCheckingParameters As ErrorCheckingParameters) As PARSEFILETYPE
        If Not IO.File.Exists(sourcePathAndFileName) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        Try
            Dim doc As New XmlDocument
            doc.Load(sourcePathAndFileName)
            For Each node As XmlNode In doc.DocumentElement.SelectNodes("ExpectedError|IgnoredError").Cast(Of XmlNode).ToList()
                doc.DocumentElement.RemoveChild(node)
            Next
            For Each expected As String In errorCheckingParameters.ExpectedErrors
                doc.DocumentElement.AppendChild(doc.CreateElement("ExpectedError")).InnerText = expected
            Next
            For Each ignored As String In errorCheckingParameters.IgnoredErrors
                doc.DocumentElement.AppendChild(doc.CreateElement("IgnoredError")).InnerText = ignored
            Next
            doc.Save(destinationPathAndFileName)
            Return PARSEFILETYPE.PARSE_OK
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return PARSEFILETYPE.EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' As ReadTransactionParameters, with the questions and value prompts that the IFSF tester
    ''' answered (its ClientInstruction nodes) put in the free rows, the first answer of each
    ''' message.
    ''' </summary>
    Public Function ReadTransactionParametersFromIfsfFile(pathAndFileName As String, ByRef transactionParameters As TransactionParameters) As PARSEFILETYPE
        Dim parameters As TransactionParameters = Nothing
        Dim result As PARSEFILETYPE = ReadTransactionParameters(pathAndFileName, parameters)
        If result <> PARSEFILETYPE.PARSE_OK Then Return result
        Dim nodes As XmlNodeList = Nothing
        Dim message As String = ""
        Dim answer As String = ""
        ReadNodes(pathAndFileName, "/*/ClientInstruction", nodes)
        For Each node As XmlNode In nodes
            Dim instruction As New ClientInstruction
            result = ReadProperties(node, instruction)
            If result <> PARSEFILETYPE.PARSE_OK Then Return result
            For index As Integer = 0 To 4
                If instruction.Instruction = ClientInstruction.InstructionType.AskQuestion Then
                    parameters.GetQuestionAndReply(index, message, answer)
                    If message = "" Then parameters.SetQuestionAndReply(index, instruction.Message1, CStr(instruction.QuestionResponse))
                ElseIf instruction.Instruction = ClientInstruction.InstructionType.GetValue Then
                    parameters.GetQuestionAndData(index, message)
                    If message = "" Then parameters.SetQuestionAndData(index, instruction.Message1, instruction.EnterdValue)
                Else
                    Exit For
                End If
                If message = "" OrElse message = instruction.Message1 Then Exit For
            Next
        Next
        transactionParameters = parameters
        Return PARSEFILETYPE.PARSE_OK
    End Function

    Public Function UpdateConfigFile(sourcePathAndFileName As String, destinationPathAndFileName As String, ByRef tillInformation As TillInformation, ByRef transactionParameters As TransactionParameters, ByRef fuelProductInfo() As FuelProductInformation) As PARSEFILETYPE
        ' The source saved as the destination with the values given: the till information's
        ' fields written into its TillInformation node (in a run's file, or in GuardianConfig.xml's
        ' CommonConfig), its FuelProducts and TransactionParameters nodes written anew. An
        ' argument that is Nothing leaves its node as it is.
        If Not IO.File.Exists(sourcePathAndFileName) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        Try
            Dim doc As New XmlDocument
            doc.Load(sourcePathAndFileName)
            If tillInformation IsNot Nothing Then
                Dim tillNode As XmlNode = If(doc.SelectSingleNode("//TillInformation"), doc.DocumentElement.AppendChild(doc.CreateElement("TillInformation")))
                For Each prop As Reflection.PropertyInfo In tillInformation.GetType().GetProperties().Where(Function(p) p.CanRead AndAlso p.GetIndexParameters().Length = 0)
                    Dim field As XmlNode = If(tillNode.SelectSingleNode(prop.Name), tillNode.AppendChild(doc.CreateElement(prop.Name)))
                    field.InnerText = Convert.ToString(prop.GetValue(tillInformation, Nothing))
                Next
            End If
            For Each node As XmlNode In doc.DocumentElement.SelectNodes("FuelProducts|TransactionParameters").Cast(Of XmlNode).ToList()
                If If(node.Name = "FuelProducts", fuelProductInfo, CObj(transactionParameters)) IsNot Nothing Then doc.DocumentElement.RemoveChild(node)
            Next
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(destinationPathAndFileName)))
            doc.Save(destinationPathAndFileName)
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return PARSEFILETYPE.EXCEPTION
        End Try
        If fuelProductInfo IsNot Nothing Then AddFuelParameterNode(destinationPathAndFileName, fuelProductInfo)
        If transactionParameters IsNot Nothing Then AddTransactionParameterNode(destinationPathAndFileName, transactionParameters)
        Return PARSEFILETYPE.PARSE_OK
    End Function
    ''' <summary>
    ''' The version of the Guardian client library the transactions run through.
    ''' </summary>
    Public Function ReadSoftwareVersion() As String
        Return GetType(TransactionHook).Assembly.GetName().Version.ToString()
    End Function

    ''' <summary>
    ''' The .NET Framework 4.5 or later release installed, from the Release value of its setup key;
    ''' "" when the key is missing.
    ''' </summary>
    Public Function GetDotNetFrameWorkVersion() As String
        Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full\")
            If key Is Nothing OrElse key.GetValue("Release") Is Nothing Then Return ""
            Return CheckFor45PlusVersion(CInt(key.GetValue("Release")))
        End Using
    End Function

    Private Function CheckFor45PlusVersion(ByVal releaseKey As Integer) As String
        Dim releases() As Integer = {528040, 461808, 461308, 460798, 394802, 394254, 393295, 379893, 378675, 378389}
        Dim versions() As String = {"4.8", "4.7.2", "4.7.1", "4.7", "4.6.2", "4.6.1", "4.6", "4.5.2", "4.5.1", "4.5"}
        For index As Integer = 0 To releases.Length - 1
            If releaseKey >= releases(index) Then Return versions(index)
        Next
        Return ""
    End Function

    ''' <summary>
    ''' The reply recorded for the question message1 (ReadTransactionParametersFromIfsfFile);
    ''' True, the default reply of TransactionParameters, when none is.
    ''' </summary>
    Public Function ReadQuestionResponse(pathAndFile As String, message1 As String) As Boolean
        Dim parameters As New TransactionParameters
        Dim message As String = ""
        Dim answer As String = ""
        ReadTransactionParametersFromIfsfFile(pathAndFile, parameters)
        For index As Integer = 0 To 4
            Dim reply As Boolean = parameters.GetQuestionAndReply(index, message, answer)
            If message = message1 Then Return reply
        Next
        Return True
    End Function

    ''' <summary>
    ''' The value recorded for the prompt message1 (ReadTransactionParametersFromIfsfFile); ""
    ''' when none is.
    ''' </summary>
    Public Function ReadTransactionPromptData(pathAndFile As String, message1 As String) As String
        Dim parameters As New TransactionParameters
        Dim message As String = ""
        ReadTransactionParametersFromIfsfFile(pathAndFile, parameters)
        For index As Integer = 0 To 4
            Dim data As String = parameters.GetQuestionAndData(index, message)
            If message = message1 Then Return data
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Loads the file and selects the nodes at xPath; NODE_MISSING when there is none.
    ''' </summary>
    Private Function ReadNodes(pathAndFileName As String, xPath As String, ByRef nodes As XmlNodeList) As PARSEFILETYPE
        Dim doc As New XmlDocument
        nodes = doc.ChildNodes
        If Not IO.File.Exists(pathAndFileName) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        Try
            doc.Load(pathAndFileName)
            nodes = doc.SelectNodes(xPath)
            Return If(nodes.Count = 0, PARSEFILETYPE.NODE_MISSING, PARSEFILETYPE.PARSE_OK)
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return PARSEFILETYPE.EXCEPTION
        End Try
    End Function

    ''' <summary>
    ''' Sets each property of item from the child element named after it, as WriteProperties
    ''' wrote it (enums as their numbers).
    ''' </summary>
    Private Shared Function ReadProperties(node As XmlNode, item As Object) As PARSEFILETYPE
        For Each prop As Reflection.PropertyInfo In item.GetType().GetProperties()
            Dim element As XmlElement = node(prop.Name)
            If element IsNot Nothing AndAlso prop.CanWrite AndAlso prop.GetIndexParameters().Length = 0 Then
                Try
                    If prop.PropertyType.IsEnum Then
                        prop.SetValue(item, [Enum].ToObject(prop.PropertyType, TextUtils.ConvertToInt(element.InnerText)), Nothing)
                    Else
                        prop.SetValue(item, Convert.ChangeType(element.InnerText, prop.PropertyType), Nothing)
                    End If
                Catch ex As FormatException
                    Return PARSEFILETYPE.DATA_NOT_INTEGER
                End Try
            End If
        Next
        Return PARSEFILETYPE.PARSE_OK
    End Function
    ''' <summary>
    ''' Starts a new log file (its folder is made if missing) whose root holds the till
    ''' information; the Add... members append the later nodes to that root.
    ''' </summary>
    Public Sub CreateXmlFileWithTillInformation(pathAndFileName As String, tillInformation As TillInformation)
        Try
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(pathAndFileName)))
            Using writer As New XmlTextWriter(pathAndFileName, System.Text.Encoding.UTF8)
                writer.Formatting = Formatting.Indented
                writer.WriteStartDocument()
                writer.WriteStartElement(LOG_ROOT)
                CreateTillInformationNode(tillInformation, writer)
                writer.WriteEndElement()
                writer.WriteEndDocument()
            End Using
        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
    End Sub
    ''' <summary>
    ''' One callback of the client with its id, the prompt and the answer given to it.
    ''' </summary>
    Public Sub AddClientInstructionNode(callbackID As Integer, pathAndFile As String, ByRef clientInstruction As ClientInstruction)
        Dim instruction As ClientInstruction = clientInstruction
        AppendToLog(pathAndFile, Sub(writer)
                                     writer.WriteStartElement("ClientInstruction")
                                     writer.WriteAttributeString("CallbackID", CStr(callbackID))
                                     WriteProperties(writer, instruction)
                                     writer.WriteEndElement()
                                 End Sub)
    End Sub
    ''' <summary>
    ''' The parameters with the five prompt-data rows and the five question-reply rows.
    ''' </summary>
    Public Sub AddTransactionParameterNode(pathAndFile As String, ByRef transactionParameters As TransactionParameters)
        Dim parameters As TransactionParameters = transactionParameters
        AppendToLog(pathAndFile, Sub(writer)
                                     Dim message As String = ""
                                     Dim answer As String = ""
                                     writer.WriteStartElement("TransactionParameters")
                                     WriteProperties(writer, parameters)
                                     For index As Integer = 0 To 4
                                         writer.WriteStartElement("PromptData")
                                         writer.WriteAttributeString("Data", parameters.GetQuestionAndData(index, message))
                                         writer.WriteAttributeString("Message", message)
                                         writer.WriteEndElement()
                                         parameters.GetQuestionAndReply(index, message, answer)
                                         writer.WriteStartElement("QuestionReply")
                                         writer.WriteAttributeString("Message", message)
                                         writer.WriteAttributeString("Reply", answer)
                                         writer.WriteEndElement()
                                     Next
                                     writer.WriteEndElement()
                                 End Sub)
    End Sub
    ''' <summary>
    ''' Overloaded with the version below. This one takes only the path and returns String; the
    ''' other takes a TransactionInfo and returns PARSEFILETYPE. Check which result type a call
    ''' expects.
    ''' </summary>
    Public Function AddTransactionInfoNode(pathAndFile As String) As String
        If _transactionInfo Is Nothing OrElse AddTransactionInfoNode(_transactionInfo, pathAndFile) <> PARSEFILETYPE.PARSE_OK Then Return ""
        Return _transactionInfo.ResponseCode.ToString
    End Function
    ''' <summary>
    ''' Overloaded with the next method. This one takes only the path; the other also takes a
    ''' fuel product array and an optional count that defaults to -1.
    ''' </summary>
    Public Function AddFuelParameterNode(pathAndFile As String) As PARSEFILETYPE
        Return AddFuelParameterNode(pathAndFile, _fuelProductInfo)
    End Function
    ''' <summary>
    ''' The first fuelProductInfoCount products (all of them for -1; none for an array that is
    ''' Nothing).
    ''' </summary>
    Public Function AddFuelParameterNode(pathAndFile As String, ByRef fuelProductInfo() As FuelProductInformation, Optional fuelProductInfoCount As Integer = -1) As PARSEFILETYPE
        Dim products() As FuelProductInformation = If(fuelProductInfo, New FuelProductInformation() {})
        If fuelProductInfoCount < 0 OrElse fuelProductInfoCount > products.Length Then fuelProductInfoCount = products.Length
        Return AppendToLog(pathAndFile, Sub(writer)
                                            writer.WriteStartElement("FuelProducts")
                                            For index As Integer = 0 To fuelProductInfoCount - 1
                                                WriteNode(writer, "FuelProduct", products(index))
                                            Next
                                            writer.WriteEndElement()
                                        End Sub)
    End Function
    Public Function AddTransactionInfoNode(ByRef transactionInfo As TransactionInfo, pathAndFile As String) As PARSEFILETYPE
        Dim info As TransactionInfo = transactionInfo
        _transactionInfo = transactionInfo
        Return AppendToLog(pathAndFile, Sub(writer) WriteNode(writer, "TransactionInfo", info))
    End Function
    Public Sub AddTestStartTimestamp(pathAndFile As String)
        AppendToLog(pathAndFile, Sub(writer) writer.WriteElementString("TestStarted", GetDateStamp()))
    End Sub
    ''' <summary>
    ''' The time the test finished, with its result (the tester passes the response code).
    ''' </summary>
    Public Sub AddTestFinished(pathAndFile As String, Result As String)
        AppendToLog(pathAndFile, Sub(writer)
                                     writer.WriteStartElement("TestFinished")
                                     writer.WriteAttributeString("Result", Result)
                                     writer.WriteString(GetDateStamp())
                                     writer.WriteEndElement()
                                 End Sub)
    End Sub
    Public Function GetDateStamp() As String
        Return DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function
    ''' <summary>
    ''' The highest CallbackID of the client instructions in the log; 0 when there is none or no
    ''' log.
    ''' </summary>
    Public Function ReadMaxCallBackID(pathAndFileName As String) As Integer
        Dim maxId As Integer = 0
        Dim doc As New XmlDocument
        If IO.File.Exists(pathAndFileName) Then
            doc.Load(pathAndFileName)
            For Each id As XmlNode In doc.SelectNodes("/*/ClientInstruction/@CallbackID")
                maxId = Math.Max(maxId, TextUtils.ConvertToInt(id.Value))
            Next
        End If
        Return maxId
    End Function

    ''' <summary>
    ''' Loads the log, lets write add nodes at the end of its root, and saves it.
    ''' </summary>
    Private Function AppendToLog(pathAndFile As String, write As Action(Of XmlWriter)) As PARSEFILETYPE
        Dim doc As New XmlDocument
        If Not IO.File.Exists(pathAndFile) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        Try
            doc.Load(pathAndFile)
            Using writer As XmlWriter = doc.DocumentElement.CreateNavigator().AppendChild()
                write(writer)
            End Using
            doc.Save(pathAndFile)
            Return PARSEFILETYPE.PARSE_OK
        Catch ex As Exception
            ApplicationLog.LogException(ex)
            Return PARSEFILETYPE.EXCEPTION
        End Try
    End Function

    Private Shared Sub WriteNode(writer As XmlWriter, name As String, item As Object)
        writer.WriteStartElement(name)
        WriteProperties(writer, item)
        writer.WriteEndElement()
    End Sub

    ''' <summary>
    ''' One element per readable property, named after it; enums as their numbers.
    ''' </summary>
    Private Shared Sub WriteProperties(writer As XmlWriter, item As Object)
        If item Is Nothing Then Return
        For Each prop As Reflection.PropertyInfo In item.GetType().GetProperties()
            If prop.CanRead AndAlso prop.GetIndexParameters().Length = 0 Then
                Dim value As Object = prop.GetValue(item, Nothing)
                If TypeOf value Is [Enum] Then value = Convert.ToInt32(value)
                writer.WriteElementString(prop.Name, Convert.ToString(value))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Starts a compare: the template's keywords are read from its MetaData node, which is taken
    ''' out, and each value "$NAME$" of the template is checked as the keyword NAME against the
    ''' test data's value at the same place and replaced by it. Returns the number of compare
    ''' errors found; the processed template is Nothing when a file cannot be read.
    ''' </summary>
    Public Function PreprocessTemplateFile(templatePathAndFileName As String, ByRef xmlProcessedTemplateDoc As XmlDocument, testDataPathAndFileName As String) As Integer
        Dim testDataDoc As New XmlDocument
        ClearCompareResults()
        Try
            xmlProcessedTemplateDoc = New XmlDocument
            xmlProcessedTemplateDoc.Load(templatePathAndFileName)
            testDataDoc.Load(testDataPathAndFileName)
        Catch ex As Exception
            xmlProcessedTemplateDoc = Nothing
            AddCompareError(COMPARE_ERROR_TYPE.PARSING_ERROR, Nothing, templatePathAndFileName, ex.Message, "")
            Return _allXmlCompareErrorsList.Count
        End Try
        ReadMetaDataFromTemplateFile(xmlProcessedTemplateDoc)
        For Each node As XmlNode In xmlProcessedTemplateDoc.SelectNodes("//text()|//@*").Cast(Of XmlNode).ToList()
            If Not Regex.IsMatch(node.Value, "^\$\w+\$$") Then Continue For
            Dim element As XmlNode = If(TypeOf node Is XmlAttribute, DirectCast(node, XmlAttribute).OwnerElement, node.ParentNode)
            Dim xpath As String = ""
            For Each ancestor As XmlNode In element.SelectNodes("ancestor-or-self::*")
                xpath &= "/" & ancestor.Name & "[" & (ancestor.SelectNodes("preceding-sibling::" & ancestor.Name).Count + 1) & "]"
            Next
            Dim testDataNode As XmlNode = testDataDoc.SelectSingleNode(xpath & If(TypeOf node Is XmlAttribute, "/@" & node.Name, ""))
            ' A value missing from the test data is left for the compare to report.
            If testDataNode IsNot Nothing Then
                VerifyDifference(If(TypeOf node Is XmlAttribute, node, element), testDataNode)
                node.Value = testDataNode.InnerText
            End If
        Next
        Return _allXmlCompareErrorsList.Count
    End Function

    ''' <summary>
    ''' The test data compared with the template after PreprocessTemplateFile; returns the
    ''' number of compare errors (0 when the test data matches).
    ''' </summary>
    Public Function CompareXmlFiles(templatePathAndFileName As String, testDataPathAndFileName As String) As Integer
        Dim xmlProcessedTemplateDoc As XmlDocument = Nothing
        Dim errorCount As Integer = PreprocessTemplateFile(templatePathAndFileName, xmlProcessedTemplateDoc, testDataPathAndFileName)
        If xmlProcessedTemplateDoc Is Nothing Then Return errorCount
        Return errorCount + CompareXmlDocAndFile(xmlProcessedTemplateDoc, testDataPathAndFileName)
    End Function

    ''' <summary>
    ''' Adds the differences of the test data file from the template to the error list and
    ''' returns how many it added.
    ''' </summary>
    Public Function CompareXmlDocAndFile(ByRef xmlTemplateDoc As XmlDocument, testDataPathAndFileName As String) As Integer
        Dim testDataDoc As New XmlDocument
        Dim errorCount As Integer = _allXmlCompareErrorsList.Count
        Try
            testDataDoc.Load(testDataPathAndFileName)
        Catch ex As Exception
            AddCompareError(COMPARE_ERROR_TYPE.PARSING_ERROR, Nothing, testDataPathAndFileName, ex.Message, "")
            Return 1
        End Try
        If xmlTemplateDoc.DocumentElement.Name <> testDataDoc.DocumentElement.Name Then
            LogTemplateNodeNotFound(xmlTemplateDoc.DocumentElement)
        Else
            CompareNodes(xmlTemplateDoc.DocumentElement, testDataDoc.DocumentElement)
        End If
        Return _allXmlCompareErrorsList.Count - errorCount
    End Function

    ''' <summary>
    ''' Two results of a test compared, the first as the template, with the keywords of the
    ''' meta-data file (a MetaData node; none for ""): a node named after a keyword that is not
    ''' compared may differ when its value fits the keyword. Returns the number of compare errors.
    ''' </summary>
    Public Function CompareResultXmlFiles(testData1PathAndFileName As String, testData2PathAndFileName As String, metaDataPathAndFileName As String) As Integer
        Dim testData1Doc As New XmlDocument
        Dim metaDataDoc As New XmlDocument
        ClearCompareResults()
        Try
            testData1Doc.Load(testData1PathAndFileName)
            If metaDataPathAndFileName <> "" Then metaDataDoc.Load(metaDataPathAndFileName)
        Catch ex As Exception
            AddCompareError(COMPARE_ERROR_TYPE.PARSING_ERROR, Nothing, testData1PathAndFileName, ex.Message, "")
            Return 1
        End Try
        ReadMetaDataFromTemplateFile(metaDataDoc)
        Return CompareXmlDocAndFile(testData1Doc, testData2PathAndFileName)
    End Function

    ''' <summary>
    ''' Starts the time window of the log check now and clears the errors of the last check.
    ''' </summary>
    Public Sub SetTestStartDateTime()
        _testStartDateTime = GetUnixDateTimeInMilliSeconds(GetDateStamp())
        _checkLogFileErrorMessage = ""
        _checkLogFileExceptionMessage = ""
    End Sub

    ''' <summary>
    ''' Checks the log file from SetTestStartDateTime till now (CheckLogFile).
    ''' </summary>
    Public Function CheckForExceptionAndErrorInLogFiles(pathLogFileName As String, Optional pathErrorCheckFileName As String = "") As PARSEFILETYPE
        If _testStartDateTime = 0 Then Return PARSEFILETYPE.DATE_TIME_NOT_SET
        If Not IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(pathLogFileName))) Then Return PARSEFILETYPE.DIRECTORY_NOT_FOUND
        Return CheckLogFile(pathLogFileName, _testStartDateTime, GetUnixDateTimeInMilliSeconds(GetDateStamp()), pathErrorCheckFileName)
    End Function

    ''' <summary>
    ''' The name after the last \ or / of the path.
    ''' </summary>
    Public Function GetFileName(ByRef fileNameAndPath As String) As String
        Return fileNameAndPath.Substring(fileNameAndPath.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function


    ''' <summary>
    ''' Adds the message of each ERROR entry of the log file to the expected errors.
    ''' </summary>
    Public Function LogFileErrorsToList(fileLogPathName As String, errorCheckingParameters As ErrorCheckingParameters) As PARSEFILETYPE
        If Not IO.File.Exists(fileLogPathName) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        For Each line As String In IO.File.ReadAllLines(fileLogPathName)
            If GetUnixDateTimeInMilliSeconds(line) <> 0 AndAlso line.Substring(LOG_STAMP_LENGTH).StartsWith(" ERROR ") Then
                errorCheckingParameters.ExpectedErrors.Add(line.Substring(LOG_STAMP_LENGTH + 7))
            End If
        Next
        Return PARSEFILETYPE.PARSE_OK
    End Function
    ''' <summary>
    ''' startDateTime and endDateTime are Long, the same type GetUnixDateTimeInMilliSeconds
    ''' returns.
    ''' </summary>
    ''' <summary>
    ''' The EXCEPTION entries and the unexpected ERROR entries of the log between the two times,
    ''' and the expected errors of the error check file that are not there, go to the messages of
    ''' the getters; EXCEPTION_FOUND before ERROR_FOUND.
    ''' </summary>
    Public Function CheckLogFile(fileLogPathName As String, startDateTime As Long, endDateTime As Long, Optional errorCheckFile As String = "") As PARSEFILETYPE
        Dim errorCheckingParameters As New ErrorCheckingParameters
        Dim exceptionFound As Boolean = False
        Dim errorFound As Boolean = False
        Dim result As PARSEFILETYPE = PARSEFILETYPE.PARSE_OK
        If Not IO.File.Exists(fileLogPathName) Then Return PARSEFILETYPE.FILE_NOT_FOUND
        If errorCheckFile <> "" Then result = ReadErrorCheckParameters(errorCheckFile, errorCheckingParameters)
        If result <> PARSEFILETYPE.PARSE_OK Then Return result
        Dim expectedErrorFound(errorCheckingParameters.ExpectedErrors.Count - 1) As Boolean
        ' Lines without a timestamp continue the entry above them (an exception's stack trace).
        For Each line As String In IO.File.ReadAllLines(fileLogPathName)
            Dim lineTime As Long = GetUnixDateTimeInMilliSeconds(line)
            If lineTime = 0 OrElse lineTime < startDateTime OrElse lineTime > endDateTime Then Continue For
            If line.Substring(LOG_STAMP_LENGTH).StartsWith(" EXCEPTION ") Then
                exceptionFound = True
                _checkLogFileExceptionMessage &= line & vbCrLf
            ElseIf line.Substring(LOG_STAMP_LENGTH).StartsWith(" ERROR ") AndAlso UnexpectedError(line, errorCheckingParameters, expectedErrorFound) Then
                errorFound = True
                _checkLogFileErrorMessage &= line & vbCrLf
            End If
        Next
        For index As Integer = 0 To expectedErrorFound.Length - 1
            If Not expectedErrorFound(index) Then
                errorFound = True
                _checkLogFileErrorMessage &= "Expected error not found: " & errorCheckingParameters.ExpectedErrors(index) & vbCrLf
            End If
        Next
        If exceptionFound Then Return PARSEFILETYPE.EXCEPTION_FOUND
        Return If(errorFound, PARSEFILETYPE.ERROR_FOUND, PARSEFILETYPE.PARSE_OK)
    End Function
    ''' <summary>
    ''' False for an expected error (which is marked found) or an ignored one.
    ''' </summary>
    Private Function UnexpectedError(line As String, ByRef errorCheckingParameters As ErrorCheckingParameters, ByRef expectedErrorFound() As Boolean) As Boolean
        Dim unexpected As Boolean = True
        For index As Integer = 0 To expectedErrorFound.Length - 1
            If line.Contains(errorCheckingParameters.ExpectedErrors(index)) Then
                expectedErrorFound(index) = True
                unexpected = False
            End If
        Next
        For Each ignored As String In errorCheckingParameters.IgnoredErrors
            If line.Contains(ignored) Then unexpected = False
        Next
        Return unexpected
    End Function
    Public Function GetCheckLogFileErrorAndException() As String
        Return _checkLogFileErrorMessage & _checkLogFileExceptionMessage
    End Function

    Public Function GetCheckLogFileException() As String
        Return _checkLogFileExceptionMessage
    End Function

    ''' <summary>
    ''' Length of the timestamp that starts each entry of a log (ApplicationLog, GetDateStamp).
    ''' </summary>
    Private Const LOG_STAMP_LENGTH As Integer = 23

    ''' <summary>
    ''' The time of the timestamp that starts the line, in milliseconds since 1970 (UTC); 0 for a
    ''' line that starts with none.
    ''' </summary>
    Public Function GetUnixDateTimeInMilliSeconds(line As String) As Long
        Dim stamp As DateTime
        If line Is Nothing OrElse line.Length < LOG_STAMP_LENGTH OrElse Not DateTime.TryParseExact(line.Substring(0, LOG_STAMP_LENGTH), "yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AssumeLocal, stamp) Then Return 0
        Return New DateTimeOffset(stamp).ToUnixTimeMilliseconds()
    End Function

    Public Function ObtainRootNodeName(pathAndFileName As String, ByRef rootNodeName As String) As PARSEFILETYPE
        Dim nodes As XmlNodeList = Nothing
        Dim result As PARSEFILETYPE = ReadNodes(pathAndFileName, "/*", nodes)
        If result = PARSEFILETYPE.PARSE_OK Then rootNodeName = nodes(0).Name
        Return result
    End Function

    ''' <summary>
    ''' The keywords of the MetaData node, each a Keyword element with the attributes Name,
    ''' ParseFormat (a date and time format), RegEx, Length, Compare and Read ("true"/"false").
    ''' The node is taken out of the document; returns the number of keywords.
    ''' </summary>
    Private Function ReadMetaDataFromTemplateFile(ByRef xmlTemplateDoc As XmlDocument) As Integer
        Dim metaData As XmlNode = xmlTemplateDoc.SelectSingleNode("//MetaData")
        _metaKeywordsList.Clear()
        If metaData Is Nothing Then Return 0
        For Each keyword As XmlElement In metaData.SelectNodes("Keyword")
            _metaKeywordsList.Add(New Keyword(keyword.GetAttribute("Name"), keyword.GetAttribute("ParseFormat"), keyword.GetAttribute("RegEx"), keyword.GetAttribute("Length"),
                                              String.Equals(keyword.GetAttribute("Compare"), "true", StringComparison.OrdinalIgnoreCase), String.Equals(keyword.GetAttribute("Read"), "true", StringComparison.OrdinalIgnoreCase)))
        Next
        metaData.ParentNode.RemoveChild(metaData)
        Return _metaKeywordsList.Count
    End Function

    ''' <summary>
    ''' The ByRef outputs are the names of the node and up to four ancestors, the same path that
    ''' XmlCompareErrorData and CreateConfigFileItem store.
    ''' </summary>
    Public Sub ObtainNodeAndAncestorNames(node As XmlNode, ByRef nodeName As String, ByRef parentNodeName As String, ByRef grandParentNodeName As String, ByRef greatGrandParentNodeName As String, ByRef greatGreatGrandParentNodeName As String)
        ' An attribute's parent is its element; names above the root are "".
        Dim names(4) As String
        For index As Integer = 0 To 4
            names(index) = If(TypeOf node Is XmlElement OrElse TypeOf node Is XmlAttribute, node.Name, "")
            node = If(TypeOf node Is XmlAttribute, DirectCast(node, XmlAttribute).OwnerElement, node?.ParentNode)
        Next
        nodeName = names(0)
        parentNodeName = names(1)
        grandParentNodeName = names(2)
        greatGrandParentNodeName = names(3)
        greatGreatGrandParentNodeName = names(4)
    End Sub

    ''' <summary>
    ''' Empties the errors and read values of the last compare before a new one.
    ''' </summary>
    Private Sub ClearCompareResults()
        _allXmlCompareErrorsList.Clear()
        _readKeywordDataList.Clear()
        _firstXmlCompareErrorFound = ""
        _xmlCompareMatch = True
    End Sub

    Private Sub LogTemplateNodeNotFound(templateNode As XmlNode)
        AddCompareError(COMPARE_ERROR_TYPE.NODE_NOT_FOUND, templateNode, templateNode.InnerText, "", "")
    End Sub

    ''' <summary>
    ''' One difference in the error list, the first also kept as text, and logged.
    ''' </summary>
    Private Sub AddCompareError(errorType As COMPARE_ERROR_TYPE, node As XmlNode, file1Value As String, file2Value As String, parseFormat As String)
        Dim names(4) As String
        ObtainNodeAndAncestorNames(node, names(0), names(1), names(2), names(3), names(4))
        _allXmlCompareErrorsList.Add(New XmlCompareErrorData(errorType, file1Value, file2Value, names(0), names(1), names(2), names(3), names(4), parseFormat))
        Dim message As String = errorType.ToString & " " & String.Join("/", names.Reverse().Where(Function(name) name <> "")) & ": '" & file1Value & "' / '" & file2Value & "'"
        If _xmlCompareMatch Then _firstXmlCompareErrorFound = message
        _xmlCompareMatch = False
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogWarning, message)
    End Sub

    ''' <summary>
    ''' Every attribute and child element of the template node must be in the test data node,
    ''' children paired by name and position among their namesakes, and their values are
    ''' checked by VerifyDifference; what only the test data holds is no error. Returns the
    ''' number of compare errors added.
    ''' </summary>
    Public Function CompareNodes(templateNode As XmlNode, testDataNode As XmlNode) As Integer
        Dim errorCount As Integer = _allXmlCompareErrorsList.Count
        For Each attribute As XmlAttribute In templateNode.Attributes
            Dim testDataAttribute As XmlAttribute = testDataNode.Attributes(attribute.Name)
            If testDataAttribute Is Nothing Then LogTemplateNodeNotFound(attribute) Else VerifyDifference(attribute, testDataAttribute)
        Next
        Dim children As XmlNodeList = templateNode.SelectNodes("*")
        If children.Count = 0 Then VerifyDifference(templateNode, testDataNode)
        For Each child As XmlNode In children
            Dim testDataChild As XmlNode = testDataNode.SelectNodes(child.Name)(child.SelectNodes("preceding-sibling::" & child.Name).Count)
            If testDataChild Is Nothing Then LogTemplateNodeNotFound(child) Else CompareNodes(child, testDataChild)
        Next
        Return _allXmlCompareErrorsList.Count - errorCount
    End Function

    Public Function GetFirstCompareError() As String
        Return _firstXmlCompareErrorFound
    End Function

    ''' <summary>
    ''' The values of the keywords marked Read, found by the last compare.
    ''' </summary>
    Public Function GetReadKeywordDataList() As List(Of ReadData)
        Return _readKeywordDataList
    End Function

    Public Function GetAllXmlCompareErrorFoundList() As List(Of XmlCompareErrorData)
        Return _allXmlCompareErrorsList
    End Function

    ''' <summary>
    ''' The template's value "$NAME$" stands for the keyword NAME (KEYWORD_NOT_IN_META_DATA when
    ''' there is none); a node named after a keyword that is not compared may differ. Such a
    ''' keyword's test value must fit its RegEx, Length and ParseFormat (PARSING_ERROR), and is
    ''' kept in the read list when the keyword is marked Read. Other differences are TEXT_ERRORs.
    ''' </summary>
    Private Sub VerifyDifference(currentTemplateNode As XmlNode, currentTestDataNode As XmlNode)
        Dim templateValue As String = currentTemplateNode.InnerText
        Dim testDataValue As String = currentTestDataNode.InnerText
        Dim isKeyword As Boolean = Regex.IsMatch(templateValue, "^\$\w+\$$")
        Dim name As String = If(isKeyword, templateValue.Trim("$"c), currentTemplateNode.Name)
        Dim parseFormat As String = "", pattern As String = "", minLength As Integer, maxLength As Integer, compare As Boolean, read As Boolean
        If Not ObtainMetaDataKeywordParameters(name, parseFormat, pattern, minLength, maxLength, compare, read) Then
            If isKeyword Then
                AddCompareError(COMPARE_ERROR_TYPE.KEYWORD_NOT_IN_META_DATA, currentTemplateNode, templateValue, testDataValue, "")
            ElseIf templateValue <> testDataValue Then
                AddCompareError(COMPARE_ERROR_TYPE.TEXT_ERROR, currentTemplateNode, templateValue, testDataValue, "")
            End If
            Return
        End If
        If compare AndAlso Not isKeyword AndAlso templateValue <> testDataValue Then
            AddCompareError(COMPARE_ERROR_TYPE.TEXT_ERROR, currentTemplateNode, templateValue, testDataValue, parseFormat)
        ElseIf Not Regex.IsMatch(testDataValue, pattern) OrElse testDataValue.Length < minLength OrElse testDataValue.Length > maxLength OrElse
                (parseFormat <> "" AndAlso Not DateTime.TryParseExact(testDataValue, parseFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, Nothing)) Then
            AddCompareError(COMPARE_ERROR_TYPE.PARSING_ERROR, currentTemplateNode, templateValue, testDataValue, parseFormat)
        End If
        If read Then
            Dim nodeName As String = "", parentNodeName As String = "", grandParentNodeName As String = ""
            ObtainNodeAndAncestorNames(currentTestDataNode, nodeName, parentNodeName, grandParentNodeName, "", "")
            _readKeywordDataList.Add(New ReadData(name, testDataValue, nodeName, parentNodeName, grandParentNodeName, parseFormat))
        End If
    End Sub

    ''' <summary>
    ''' The date and time written in fromFormat, written again in toFormat; unchanged when it does
    ''' not fit fromFormat.
    ''' </summary>
    Public Function ConvertDateTimeStampFormat(inputDateString As String, fromFormat As String, toFormat As String) As String
        Dim stamp As DateTime
        If Not DateTime.TryParseExact(inputDateString, fromFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, stamp) Then Return inputDateString
        Return stamp.ToString(toFormat, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' TokenProcess takes a transaction mode, token and expiry date, while Process takes
    ''' customerPresent instead. Both sets match the fields of TransactionParameters.
    ''' </summary>
    Public Function TokenProcess(transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, transactionMode As TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE, transactionAmount As Integer, token As String, expiryDate As String, referenceText As String,
                        ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, outputXmlFileName As String) As Boolean
        Dim hook As New TokenTransactionHook("", _simulatorTestCaseID, _guardianServerTestCaseID)
        StartRecording(outputXmlFileName, tillInformation, New TransactionParameters With {.TransactionType = transactionType, .TransactionMode = transactionMode,
                       .Amount = transactionAmount, .Token = token, .ExpiryDate = expiryDate, .Reference = referenceText})
        TokenProcess = hook.Process(transactionType, transactionMode, transactionAmount, token, expiryDate, referenceText, tillInformation, transactionInfo, AddressOf ProcessRequest, _guardianServerTestCaseID)
        FinishRecording(transactionInfo)
    End Function

    ''' <summary>
    ''' Runs the transaction through 004's TransactionHook, with the fuel products read by
    ''' ReadFuelInformation and the simulator test case and server configuration set for the
    ''' runs, its prompts answered by ProcessRequest. The run is recorded in outputXmlFileName:
    ''' a file that does not exist yet starts with the till information, the fuel products and
    ''' the parameters; one that does (made with the writers or UpdateConfigFile) holds the
    ''' replies and prompt data that answer the prompts.
    ''' </summary>
    Public Function Process(transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, transactionAmount As Integer, customerPresent As Boolean, referenceText As String, ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, outputXmlFileName As String) As Boolean
        Dim hook As New TransactionHook("", _simulatorTestCaseID, _guardianServerTestCaseID)
        hook.InitialiseProductInfo()
        For Each product As FuelProductInformation In _fuelProductInfo.Where(Function(item) Not item.Deleted)
            hook.AddProductInfo(product.ProductCode, product.Amount, product.Litres, TextUtils.ConvertToInt(product.Quantity))
        Next
        StartRecording(outputXmlFileName, tillInformation, New TransactionParameters With {.TransactionType = transactionType, .Amount = transactionAmount,
                       .CustomerPresent = customerPresent, .Reference = referenceText})
        Process = hook.Process(transactionType, transactionAmount, customerPresent, referenceText, tillInformation, transactionInfo, AddressOf ProcessRequest, _guardianServerTestCaseID, "")
        FinishRecording(transactionInfo)
    End Function

    Private Sub StartRecording(outputXmlFileName As String, tillInformation As TillInformation, transactionParameters As TransactionParameters)
        Dim isNewFile As Boolean = Not IO.File.Exists(outputXmlFileName)
        _outputXmlFileName = outputXmlFileName
        If isNewFile Then CreateXmlFileWithTillInformation(outputXmlFileName, tillInformation)
        AddTestStartTimestamp(outputXmlFileName)
        If isNewFile Then
            AddFuelParameterNode(outputXmlFileName, _fuelProductInfo)
            AddTransactionParameterNode(outputXmlFileName, transactionParameters)
        End If
    End Sub

    Private Sub FinishRecording(transactionInfo As TransactionInfo)
        If transactionInfo Is Nothing Then Return
        AddTestFinished(_outputXmlFileName, transactionInfo.ResponseCode.ToString)
        AddTransactionInfoNode(transactionInfo, _outputXmlFileName)
    End Sub

    ''' <summary>
    ''' The prompt callback of Process and TokenProcess: a question is answered with the reply,
    ''' a value with the prompt data, that the run's file holds for the prompt's first message;
    ''' each instruction is then recorded there with the next callback id.
    ''' </summary>
    Public Sub ProcessRequest(ByRef clientInstruction As ClientInstruction)
        Select Case clientInstruction.Instruction
            Case ClientInstruction.InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_ASKQUESTION
                clientInstruction.QuestionResponse = ReadQuestionResponse(_outputXmlFileName, clientInstruction.Message1)
            Case ClientInstruction.InstructionType.CLIENTINSTRUCTION_INSTRUCTIONTYPE_ENTERVALUE
                clientInstruction.EnterdValue = ReadTransactionPromptData(_outputXmlFileName, clientInstruction.Message1)
        End Select
        AddClientInstructionNode(ReadMaxCallBackID(_outputXmlFileName) + 1, _outputXmlFileName, clientInstruction)
    End Sub
End Class
