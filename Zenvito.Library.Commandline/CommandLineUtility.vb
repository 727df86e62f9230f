' Builds a table of named command-line switches, fills their values from a raw command line,
' checks them, prints help, logs them, and turns groups of them into database-connection and mail
' objects. Callers first register switches, either one at a time through AddParameter or in canned
' groups through the Add...Parameters methods; each of these appends to the shared _parameters
' array, and the canned groups also set a group flag. SetParameterValues then copies each
' registered switch's value out of the command line. After that, ValidateParameterValues,
' IsHelpSpecified, LogUtilityStart and the Get... methods read those values by name.
' DisplayCommandLineInfo uses the group flags and the order of registration to lay out its help
' sections, so it expects the canned groups to be registered before any utility-specific switches.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.SystemRegistry

''' <summary>
''' One instance holds the switch table for one utility run. Values live in instance fields, and a
''' switch missing from a later command line keeps its earlier value, so each run is expected to use
''' a fresh instance.
''' </summary>
Public Class CommandLineUtility
#Region " Declarations "

    '-----------------------------------------------------------------------------
    ' ENUMS
    '-----------------------------------------------------------------------------
    Public Enum CommandLineParameterType
        ''' <summary>
        ''' Bool, Numeric, Text, Folder and File take the implicit values 0 to 4. Each alias below
        ''' is assigned an existing member: DIRECTORY_PATH and Path equal Folder (3), NUMBER equals
        ''' Numeric (1) and STRING equals Text (2). A Select Case on a parameter's Type therefore
        ''' sends an alias down the same branch as the member it names.
        ''' </summary>
        Bool
        Numeric
        Text
        Folder
        File
        ' Aliases for the utilities' spellings
        DIRECTORY_PATH = Folder
        Path = Folder
        NUMBER = Numeric
        [STRING] = Text
    End Enum

    ''' <summary>
    ''' Picks one field of a database switch group. Which group (default, transaction or APM) is
    ''' decided by whichever Get...DatabaseParameterValue method receives it. All fourteen members
    ''' are mapped in each of those three getters. The salt switch has no member here, so it can be
    ''' read only through GetParameterValue with its literal name "-sqlservicesalt".
    ''' </summary>
    Public Enum CommandLineDatabaseParameter
        DatabaseProvider
        Datasource
        Database
        DbUserId
        DbPassword
        Trusted
        DbSchema
        ConnectionString
        SqlServiceIPAddress
        SqlSerivcePortNumber
        UsePayRouterReg
        UsePayRouterArchiveReg
        PayRouterServiceName
        IgnoreDatabaseVersion
    End Enum

    ''' <summary>
    ''' Picks one SMTP switch for GetEmailParameterValue; each of the ten members maps to exactly
    ''' one switch name.
    ''' </summary>
    Public Enum CommandLineSmtpParameter
        SmtpIpAddress
        SmtpPortNumber
        SmtpUserid
        SmtpPassword
        SmtpDomain
        SmtpSslEncryption
        SmtpToAddress
        SmtpFromAddress
        SmtpCcAddress
        SmtpBccAddress
    End Enum

    '-----------------------------------------------------------------------------
    ' FIELDS
    '-----------------------------------------------------------------------------
    Private _utilityName As String = ""
    ''' <summary>
    ''' Name, description and version are set only by the constructor. They serve purely as display
    ''' text in the help banner and in the STARTING and ENDING log lines.
    ''' </summary>
    Private _utilityDescription As String = ""
    Private _utilityVersion As String = ""
    ''' <summary>
    ''' Grown by one slot per successful AddParameter through ReDim Preserve, so it stays Nothing
    ''' until the first registration. Its order is the order of registration, which
    ''' DisplayCommandLineInfo relies on to find utility-specific switches.
    ''' </summary>
    Private _parameters() As CommandLineParmInfo
    ''' <summary>
    ''' Number of registered switches. After each successful AddParameter it equals
    ''' _parameters.Length, and every index guard in this class compares against it.
    ''' </summary>
    Private _parameterCount As Integer = 0
    ''' <summary>
    ''' Handed to every ApplicationLog.Log call made here and exposed through ErrorInformation. No
    ''' statement in this class assigns it; ErrorInformation substitutes a fresh ErrorInfo while it
    ''' is Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo

    ''' <summary>
    ''' Each flag records that a canned Add... group ran. DisplayCommandLineInfo reads them to
    ''' decide which help sections to print and how many leading entries of _parameters belong to
    ''' canned groups.
    ''' </summary>
    Private _haveDatabaseParameters As Boolean = False
    Private _haveSourceDatabaseParameters As Boolean = False
    Private _haveLogfileParameter As Boolean = False
    Private _havePayRouterRegistryParameter As Boolean = False
    Private _haveHelpParameter As Boolean = False
    Private _haveChangeProcessOwnerParameter As Boolean = False
    Private _haveEmailParameters As Boolean = False

    ''' <summary>
    ''' When non-empty, LogUtilityStart writes a line reporting that the process owner was changed
    ''' to this user.
    ''' </summary>
    Private _runProcessAsUser As String = ""
    Private _logFile As String = ""
    ''' <summary>
    ''' Default severity bitmap handed to SetLogging. By the -loglevel description, 31 is 0x1F = 0x1
    ''' + 0x2 + 0x4 + 0x8 + 0x10, so info, error, traffic, warning and exception entries are on and
    ''' LogSql (0x20) is off. LogUtilityStart replaces it only when -loglevel converts to a value
    ''' above zero.
    ''' </summary>
    Private _logFileSeverity As Integer = 31
    ''' <summary>
    ''' Set to True by LogUtilityStart when -obscurenumerics was given, then forwarded to
    ''' ApplicationLog.InitialiseLogging by SetLogging.
    ''' </summary>
    Private _obscureNumerics As Boolean = False

    ''' <summary>
    ''' Set by AddTransactionDatabaseParameters and AddAPMDatabaseParameters. The two transaction
    ''' flags also add 11 and 3 to DisplayCommandLineInfo's count of canned entries.
    ''' </summary>
    Private _haveTransactionDatabaseParameters As Boolean = False
    Private _haveAPMDatabaseParameters As Boolean = False
    Private _haveTransactionPayRouterRegistryParameter As Boolean = False
    Private _haveAPMPayRouterRegistryParameter As Boolean = False

    '-----------------------------------------------------------------------------
    ' CONSTANTS
    '-----------------------------------------------------------------------------
    Private Const DatabaseProvider As String = "-dbprovider"
    ''' <summary>
    ''' Switch names start with a dash. They are what SetParameterValues asks the parser for and
    ''' what GetParameterIndex matches exactly. The default, transaction, APM and source groups
    ''' reuse the same eleven suffixes under the prefixes none, transaction, apm and src.
    ''' </summary>
    Private Const Datasource As String = "-datasource"
    Private Const SqlServiceIp As String = "-sqlserviceipaddress"
    Private Const SqlServicePort As String = "-sqlserviceipportno"
    Private Const SqlServiceSalt As String = "-sqlservicesalt"
    Private Const Database As String = "-database"
    Private Const DbUserid As String = "-dbuserid"
    Private Const DbPassword As String = "-dbpassword"
    Private Const DbSchema As String = "-dbschema"
    Private Const Trusted As String = "-trusted"
    Private Const ConnectionString As String = "-dbconnectionstring"
    Private Const TransactionDatabaseProvider As String = "-transactiondbprovider"
    Private Const TransactionDatasource As String = "-transactiondatasource"
    Private Const TransactionSqlServiceIp As String = "-transactionsqlserviceipaddress"
    Private Const TransactionSqlServicePort As String = "-transactionsqlserviceipportno"
    Private Const TransactionSqlServiceSalt As String = "-transactionsqlservicesalt"
    Private Const TransactionDatabase As String = "-transactiondatabase"
    Private Const TransactionDbUserid As String = "-transactiondbuserid"
    Private Const TransactionDbPassword As String = "-transactiondbpassword"
    Private Const TransactionDbSchema As String = "-transactiondbschema"
    Private Const TransactionTrusted As String = "-transactiontrusted"
    Private Const TransactionConnectionString As String = "-transactiondbconnectionstring"
    Private Const APMDatabaseProvider As String = "-apmdbprovider"
    Private Const APMDatasource As String = "-apmdatasource"
    Private Const APMSqlServiceIp As String = "-apmsqlserviceipaddress"
    Private Const APMSqlServicePort As String = "-apmsqlserviceipportno"
    Private Const APMSqlServiceSalt As String = "-apmsqlservicesalt"
    Private Const APMDatabase As String = "-apmdatabase"
    Private Const APMDbUserid As String = "-apmdbuserid"
    Private Const APMDbPassword As String = "-apmdbpassword"
    Private Const APMDbSchema As String = "-apmdbschema"
    Private Const APMTrusted As String = "-apmtrusted"
    Private Const APMConnectionString As String = "-apmdbconnectionstring"
    Private Const SourceDatabaseProvider As String = "-srcdbprovider"
    Private Const SourceDatasource As String = "-srcdatasource"
    Private Const SourceSqlServiceIp As String = "-srcsqlserviceipaddress"
    Private Const SourceSqlServicePort As String = "-srcsqlserviceipportno"
    Private Const SourceSqlServiceSalt As String = "-srcsqlservicesalt"
    Private Const SourceDatabase As String = "-srcdatabase"
    Private Const SourceDbUserid As String = "-srcdbuserid"
    Private Const SourceDbPassword As String = "-srcdbpassword"
    Private Const SourceDbSchema As String = "-srcdbschema"
    Private Const SourceTrusted As String = "-srctrusted"
    Private Const SourceConnectionString As String = "-srcdbconnectionstring"
    Private Const UsePayRouterRegistry As String = "-usepayrouterregistry"
    Private Const LogFile As String = "-logfile"
    Private Const ObscureNumerics As String = "-obscurenumerics"
    Private Const LogLevel As String = "-loglevel"
    Private Const ChangeProcessOwner As String = "-changeprocessowner"
    Private Const Help As String = "-help"
    ''' <summary>
    ''' The four provider strings carry no dash because they are values of the provider switches,
    ''' not switch names. They serve both as the permitted-values list and as the Select Case labels
    ''' that map text to DatabaseAccessor.Provider, so a typed value must match these spellings,
    ''' including 'oleDb', under the = comparison used.
    ''' </summary>
    Private Const SqlServerProvider As String = "sqlserver"
    Private Const OdbcProvider As String = "odbc"
    Private Const OleDbProvider As String = "oleDb"
    Private Const SqlServiceProvider As String = "sqlservice"
    ''' <summary>
    ''' The archive-registry and service-name switches of the default group are registered only when
    ''' AddDatabaseParameters is called with allowPayRouterRegistry True.
    ''' </summary>
    Private Const UsePayRouterArchiveRegistry As String = "-usepayrouterarchiveregistry"
    Private Const PayRouterServiceName As String = "-payrouterservicename"
    ''' <summary>
    ''' SMTP switch names, registered by AddEmailParameters and read back by GetEmailParameterValue
    ''' and GetEmailObject.
    ''' </summary>
    Private Const SmtpIpAddress As String = "-smtpipaddress"
    Private Const SmtpPortNumber As String = "-smtpportnumber"
    Private Const SmtpUserId As String = "-smtpuserid"
    Private Const SmtpPassword As String = "-smtppassword"
    Private Const SmtpDomain As String = "-smtpdomain"
    Private Const SmtpSslEncryption As String = "-smtpsslencryption"
    Private Const SmtpFromAddress As String = "-smtpfromaddress"
    Private Const SmtpToAddress As String = "-smtptoaddress"
    Private Const smtpCcAddress As String = "-smtpccaddress"
    Private Const smtpBccAddress As String = "-smtpbccaddress"
    ''' <summary>
    ''' Registry switches of the transaction and APM groups, registered only when their Add...
    ''' method receives allowPayRouterRegistry True.
    ''' </summary>
    Private Const UseTransactionPayRouterRegistry As String = "-usetransactionpayrouterregistry"
    Private Const UseTransactionPayRouterArchiveRegistry As String = "-usetransactionpayrouterarchiveregistry"
    Private Const TransactionPayRouterServiceName As String = "-transactionpayrouterservicename"
    Private Const UseAPMPayRouterRegistry As String = "-useapmpayrouterregistry"
    Private Const UseAPMPayRouterArchiveRegistry As String = "-useapmpayrouterarchiveregistry"
    Private Const APMPayRouterServiceName As String = "-apmpayrouterservicename"
    ''' <summary>
    ''' All three database getters look up this name, but none of the Add... methods registers it.
    ''' It therefore reads as an empty string unless a utility registers a switch of exactly this
    ''' name through AddParameter.
    ''' </summary>
    Private Const IgnoreDatabaseVersion As String = "-ignoredatabaseversion"

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Only stores the three display strings and registers no switch. A new instance has
    ''' _parameters Nothing and _parameterCount 0 until an Add... method runs.
    ''' </summary>
    Public Sub New(ByVal utilityName As String, ByVal utilityDesc As String, ByVal utilityVersion As String)
        MyBase.New()
        _utilityName = utilityName
        _utilityDescription = utilityDesc
        _utilityVersion = utilityVersion
    End Sub

#End Region

#Region " Private Functions "

    '-----------------------------------------------------------------------------
    ' GetParameterIndex
    '-----------------------------------------------------------------------------
    'Description:   This function returns the index in the '_parameters' item
    '               given a parameter name.
    'Parameters:    parameter[Input]: the parameter whose index we need to find.
    '               The function returns that index (or -1 if the parameter cannot
    '               be found in the list).
    'Returns:       Integer
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function GetParameterIndex(ByVal parameter As String) As Integer
        ' Linear search by exact name that returns the first match, so if two switches share a
        ' name, every lookup resolves to the earlier one. The loop reads _parameters.Length, so it
        ' expects at least one switch to have been registered.
        Dim returnValue As Integer = -1
        Dim i As Integer = 0

        ' A Nothing or empty name is logged and reported as -1, the same result as an unknown
        ' name, so callers cannot tell these cases apart from the return value.
        If parameter Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Null value(s) passed", 0, _errorInfo)
            Return -1
        End If
        If parameter.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Zero length value(s) passed", 0, _errorInfo)
            Return -1
        End If

        ' Bounded by the array length rather than _parameterCount. The two agree because
        ' AddParameter grows the array by exactly one slot before incrementing the count.
        For i = 0 To _parameters.Length - 1
            If _parameters(i).Name = parameter Then
                returnValue = i
                Exit For
            End If
        Next i

        Return returnValue
    End Function

    '-----------------------------------------------------------------------------
    ' GetFieldRequirements
    '-----------------------------------------------------------------------------
    'Description:   This function returns the requirements for the specified field
    '               given an index into the _parameters array
    'Parameters:    index[Input]: the index in the array of the field to get requirements for
    'Returns:       String
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function GetFieldRequirements(ByVal index As Integer) As String
        ' Builds the human-readable rule text that ValidateParameterValues appends to each failure
        ' message, wrapped in angle brackets. Example: the provider switch (Text, four permitted
        ' values, permitted-only) gives "<Must be one of 'sqlserver' 'oleDb' 'odbc' 'sqlservice'
        ' >". The user-id switch (Text, 0 to 256, no permitted values) gives "<MinLength=0,
        ' MaxLength=256>".
        Dim requirements As String = ""

        ' An index at or past _parameterCount is logged and returns an empty string without the
        ' brackets.
        If index >= _parameterCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("Passed Index value (", index, ") is greater than current number of parameters (", _parameterCount & ")"), 0, _errorInfo)
            Return ""
        End If

        ' Bool has no branch here, so a Bool switch's requirement text comes out as just "<>".
        Select Case _parameters(index).Type
            Case CommandLineParameterType.File
                ' FileOrFolderMustExist chooses which of the two wording variants is reported for
                ' a File switch.
                If _parameters(index).FileOrFolderMustExist Then
                    requirements = "Must point to a file exists"
                Else
                    requirements = "Must point to a folder that must exist and a file name that does not have to exist"
                End If
            Case CommandLineParameterType.Folder
                If _parameters(index).FileOrFolderMustExist Then
                    requirements = "Must point to a folder that exists"
                Else
                    requirements = "Must point to a folder that does not have to exist"
                End If
            Case CommandLineParameterType.Numeric
                ' For Numeric, and likewise Text, the wording has three shapes. It shows length
                ' limits only when there are no permitted values, the permitted list only when
                ' PermittedValuesOnly is True, and both when permitted values are offered in
                ' addition to the length rule. These mirror the three branches
                ' ValidateParameterValues takes.
                If _parameters(index).PermittedValueCount = 0 Then
                    requirements = Concatenate("Numeric, MinLength=", (_parameters(index).MinLength), ", MaxLength=", (_parameters(index).MaxLength))
                Else
                    If _parameters(index).PermittedValuesOnly Then
                        requirements = Concatenate("Must be one of ", GetPermittedValuesList(index))
                    Else
                        requirements = Concatenate("Numeric, MinLength=", (_parameters(index).MinLength), ", MaxLength=", (_parameters(index).MaxLength), ", or one of " + GetPermittedValuesList(index))
                    End If
                End If
            ' Text follows the same three shapes without the leading "Numeric," label. Among the
            ' canned groups, only the provider switches use the permitted-only shape; all other
            ' Text switches use the length-only one.
            Case CommandLineParameterType.Text
                If _parameters(index).PermittedValueCount = 0 Then
                    requirements = Concatenate("MinLength=", (_parameters(index).MinLength), ", MaxLength=", (_parameters(index).MaxLength))
                Else
                    If _parameters(index).PermittedValuesOnly Then
                        requirements = Concatenate("Must be one of ", GetPermittedValuesList(index))
                    Else
                        requirements = Concatenate("MinLength=", (_parameters(index).MinLength), ", MaxLength=", (_parameters(index).MaxLength), ", or one of ", GetPermittedValuesList(index))
                    End If
                End If
        End Select

        requirements = Concatenate("<", requirements, ">")
        Return requirements
    End Function

    '-----------------------------------------------------------------------------
    ' GetMaximumParameterNameLength
    '-----------------------------------------------------------------------------
    'Description:   This function returns the length of the longest command line
    '               parameter name
    'Parameters:    None
    'Returns:       Integer
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function GetMaximumParameterNameLength() As Integer
        ' LogUtilityStart uses this to pad every name to the same width so that the '=' signs in
        ' the start-up log line up; with no switches registered it returns 0. Example: with
        ' -dbprovider (11 characters) and -dbconnectionstring (19) registered, it returns 19.
        Dim maximumNameLength As Integer = 0
        Dim i As Integer = 0

        For i = 0 To _parameterCount - 1
            If _parameters(i).Name.Length > maximumNameLength Then
                maximumNameLength = _parameters(i).Name.Length
            End If
        Next i

        Return maximumNameLength
    End Function

    '-----------------------------------------------------------------------------
    ' GetPermittedValuesList
    '-----------------------------------------------------------------------------
    'Description:   This function returns a comma delimited list of the permitted
    '               values for the specified parameter
    'Parameters:    index[Input]: the index in the _parameters array of the parameter
    '               permitted values to be obatined for
    'Returns:       String
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function GetPermittedValuesList(ByVal index As Integer) As String
        ' Each permitted value is quoted in single quotes and followed by one space, so the result
        ' ends in a trailing space and is empty for a switch with no permitted values. Example:
        ' values sqlserver and odbc give "'sqlserver' 'odbc' ".
        Dim i As Integer = 0
        Dim permittedList As String = ""

        ' Same guard as the other index-based helpers: an index at or past _parameterCount is
        ' logged and yields an empty string.
        If index >= _parameterCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("Passed Index value (", index, ") is greater than current number of parameters (", _parameterCount & ")"), 0, _errorInfo)
            Return ""
        End If

        For i = 0 To _parameters(index).PermittedValueCount - 1
            permittedList = Concatenate(permittedList, "'", _parameters(index).PermittedValues(i), "' ")
        Next i

        Return permittedList
    End Function

    '-----------------------------------------------------------------------------
    ' GetValue
    '-----------------------------------------------------------------------------
    'Description:   This function returns the value of the parameter specified. If
    '               the param is sensative then only the text '<SENSITIVE DATA>' is
    '               returned
    'Parameters:    index[Input]: the index into the _parameters collection that
    '               is used to obtain the parameter and its value.
    '               function returns string. This is the calues of the parameter or
    '               (if sensative then the value is not returned).
    'Returns:       String
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function GetValue(ByVal index As Integer) As String
        ' Used by ValidateParameterValues to fill the Value part of its messages, so switches
        ' registered as sensitive, such as the password switches, appear there as a placeholder.
        ' Non-sensitive values are returned as stored, including an empty string.
        Dim value As String = ""

        If index >= _parameterCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("Passed Index value (", index, ") is greater than current number of parameters (", _parameterCount & ")"), 0, _errorInfo)
            Return ""
        End If

        ' The placeholder replaces even an empty sensitive value. LogUtilityStart differs here: it
        ' masks only non-empty ones.
        If _parameters(index).Sensitive Then
            value = "<SENSITIVE DATA>"
        Else
            value = _parameters(index).Value
        End If

        Return value
    End Function

    '-----------------------------------------------------------------------------
    ' IsAPermittedValue
    '-----------------------------------------------------------------------------
    'Description:   Returns true if the specified parameter has a permitted value.
    'Parameters:    index[Input]: the index in the _parameters item
    '               specifying the parameter to check
    'Returns:       Boolean
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function IsAPermittedValue(ByVal index As Integer) As Boolean
        ' Exact string comparison of the stored value against the first PermittedValueCount
        ' entries. A switch with no permitted values yields False, which the permitted-plus-rule
        ' branches of ValidateParameterValues treat as "fall back to the length rule".
        Dim i As Integer = 0
        Dim found As Boolean = False

        If index >= _parameterCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("Passed Index value (", index, ") is greater than current number of parameters (", _parameterCount & ")"), 0, _errorInfo)
            Return False
        End If

        For i = 0 To _parameters(index).PermittedValueCount - 1
            ' The extra trailing slot created by AddParameter's ReDim is not reached, because the
            ' loop stops at PermittedValueCount - 1.
            If _parameters(index).Value = _parameters(index).PermittedValues(i) Then
                found = True
                Exit For
            End If
        Next i

        Return found
    End Function

    '-----------------------------------------------------------------------------
    ' WriteDescriptionInfo
    '-----------------------------------------------------------------------------
    'Description:   This function writes descriptive info to the console
    'Parameters:    description[Input]: the description to display
    '               indentCharacterCount[Input]: the number of characters to indent
    'Returns:       Nothing
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Sub WriteDescriptionInfo(ByVal description As String, ByVal indentCharacterCount As Integer)
        ' Prints one switch's description under its name in the help listing. The text is
        ' bracketed, cut into 60-character pieces by PadOutputLine, and each piece is written on
        ' its own console line. A Nothing description or an indent below 1 prints nothing and is
        ' logged instead.
        Dim padRoutine As PadExtract
        Dim padChars As String = ""
        Dim lineInfo() As String = Nothing
        Dim i As Integer = 0

        If description Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Null value(s) passed", 0, _errorInfo)
            Return
        End If

        If indentCharacterCount < 1 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "indentCharacaterCount less then 1", 0, _errorInfo)
            Return
        End If

        padRoutine = New PadExtract
        padChars = padRoutine.PadString(" ", PadExtract.PaddingType.LeftJustifiedSpacePadded, indentCharacterCount)

        ' Brackets are added before splitting, so they count toward the 60-character pieces.
        ' Example: a 119-character description becomes 121 characters and prints as two full lines
        ' plus a last line holding only ">".
        lineInfo = PadOutputLine("<" & description & ">")
        ' PadOutputLine returns Nothing for empty input, which is why this check exists. With the
        ' two brackets added, the input passed from here is at least two characters long.
        If Not lineInfo Is Nothing Then
            For i = 0 To (lineInfo.Length - 1)
                System.Console.WriteLine(lineInfo(i))
            Next i
        End If
    End Sub

    '-----------------------------------------------------------------------------
    'PadOutputLine
    '-----------------------------------------------------------------------------
    'Description:   This function returns an array of padded output data
    'Parameters:    OutputText[Input]: the output text to be padded
    'Returns:       String() - the padded output
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Function PadOutputLine(ByVal outputText As String) As String()
        ' Splits text into consecutive 60-character slices, each prefixed by a 10-wide pad from
        ' PadExtract, and returns them in order. Example: 130 characters give itemCount 2 and
        ' itemLeftOver 10, so the slices are characters 0-59, 60-119 and 120-129. Nothing comes
        ' back for Nothing input (logged) and for empty input (not logged).
        Dim returnValue() As String = Nothing
        Dim padText As String
        Dim itemCount As Integer
        Dim itemLeftOver As Integer
        Dim i As Integer = 0
        Dim padRoutine As PadExtract

        If outputText Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Null value(s) passed", 0, _errorInfo)
            Return Nothing
        End If

        If outputText.Length <= 0 Then
            Return (Nothing)
        End If

        padRoutine = New PadExtract
        padText = padRoutine.PadString(" ", PadExtract.PaddingType.LeftJustifiedSpacePadded, 10)

        ' Integer division and Mod split the length into whole 60-character pieces and a
        ' remainder. An exact multiple such as 120 gives two pieces and no remainder line.
        itemCount = outputText.Length \ 60
        itemLeftOver = outputText.Length Mod 60
        ' ReDim Preserve grows the result by one slot per piece. For text under 60 characters the
        ' loop does not run, and the array is first created by the remainder step below.
        For i = 0 To (itemCount - 1)
            ReDim Preserve returnValue(i)
            returnValue(i) = (padText & outputText.Substring(i * 60, 60))
        Next i

        ' When the For loop finishes, VB leaves i one past the last value, which equals itemCount.
        ' The remainder therefore lands in the next free slot, and Substring takes everything from
        ' i * 60 to the end.
        If itemLeftOver > 0 Then
            ReDim Preserve returnValue(i)
            returnValue(i) = (padText & outputText.Substring(i * 60))
        End If

        Return returnValue
    End Function

    '-----------------------------------------------------------------------------
    'WriteOptionInfo
    '-----------------------------------------------------------------------------
    'Description:   This procedure displays the options that are permitted for the
    '               specified parameter
    'Parameters:    parameter[Input]: the index that specifys the parameter permitted
    '               values to display
    '               indentCharacaterCount[Input]: the number of characters to indent
    'Returns:       Nothing
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Private Sub WriteOptionInfo(ByVal parameterIndex As Integer, ByVal indentCharacterCount As Integer)
        ' Prints the permitted values of one switch on a single line as "<Options: a OR b OR c>",
        ' after the pad built from indentCharacterCount. DisplayCommandLineInfo calls it only when
        ' PermittedValueCount is above 0. Example: the four provider values print as "<Options:
        ' sqlserver OR oleDb OR odbc OR sqlservice>".
        Dim padRoutine As PadExtract
        Dim padChars As String = ""
        Dim tempString As String
        Dim optionString As System.Text.StringBuilder
        Dim i As Integer = 0

        ' An index at or past _parameterCount, or an indent below 1, is logged and prints nothing.
        If parameterIndex >= _parameterCount Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("Passed Index value (", parameterIndex, ") is greater than current number of parameters (", _parameterCount & ")"), 0, _errorInfo)
            Return
        End If

        If indentCharacterCount < 1 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "indentCharacaterCount less then 1", 0, _errorInfo)
            Return
        End If

        padRoutine = New PadExtract
        padChars = padRoutine.PadString(" ", PadExtract.PaddingType.LeftJustifiedSpacePadded, indentCharacterCount)
        optionString = New System.Text.StringBuilder("")
        optionString.Append("Options: ")
        For i = 0 To _parameters(parameterIndex).PermittedValueCount - 1
            optionString.Append(_parameters(parameterIndex).PermittedValues(i))
            ' " OR " goes between values but not after the last one, because the test compares i
            ' with PermittedValueCount - 1.
            If i < (_parameters(parameterIndex).PermittedValueCount - 1) Then
                optionString.Append(" OR ")
            End If
        Next i

        tempString = optionString.ToString()
        ' The builder is recreated so the angle brackets enclose the finished text, matching the
        ' bracketed description lines printed just before.
        optionString = New System.Text.StringBuilder("<") ' enclose in angle brackets
        optionString.Append(tempString)
        optionString.Append(">")
        System.Console.WriteLine(padChars + optionString.ToString())
    End Sub

#End Region

#Region " Public Functions "

    '-----------------------------------------------------------------------------
    ' AddParameter
    '-----------------------------------------------------------------------------
    'Description:   This subroutine adds a parameters to the utility
    'Parameters:    parameterName[Input]: the name of the parameter
    '               parameterType[Input]: the type of the parameter
    '               parameterRequired[Input]: specifies if the parameter needs to be specified
    '               description[Input]: the description of the parameter
    '               minimumLength[Input]: the minimum length for the parameter (if applicable)
    '               maximumLength[Input]: the maximum length for the parameter (if applicable)
    '               fileOrFolderMustExist[Input]: if parameter is a file or a folder
    '               sensitive[Input]: specifies if the parameter is sensitive
    '               permittedValues[Input]: a string array holding a list of permitted values
    '               permittedValueCount[Input]: the number of items in permittedValues
    '               permittedValuesOnly[Input]: true if only the permitted values are 'legal'
    '                                              false if the permitted values are in addition
    '                                              to min and max lengths
    'Returns:       Nothing
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Sub AddParameter(ByVal parameterName As String, ByVal parameterType As CommandLineParameterType, ByVal parameterRequired As Boolean, ByVal description As String, ByVal minimumLength As Integer, ByVal maximumLength As Integer, ByVal fileOrFolderMustExist As Boolean, ByVal sensitive As Boolean, ByVal permittedValues() As String, ByVal permittedValueCount As Integer, ByVal permittedValuesOnly As Boolean)
        ' Appends one switch definition with an empty value. It is the single place where
        ' _parameters grows, and every canned Add... group calls it. Minimum and maximum length
        ' are stored as given. permittedValueCount must not exceed permittedValues.Length, because
        ' the copy loop indexes the source array up to that count. Duplicate names are accepted as
        ' separate entries.
        Dim i As Integer = 0

        ' permittedValues must be a real array even when permittedValueCount is 0, which is why
        ' the canned groups pass an empty array rather than Nothing. A failure here logs and adds
        ' nothing, so later lookups of that name return -1 and an empty value.
        If parameterName Is Nothing Or description Is Nothing Or permittedValues Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Null value(s) passed", 0, _errorInfo)
            Return
        End If

        ' Or evaluates both Length calls, which cannot fail here because the previous check has
        ' already returned on any Nothing.
        If parameterName.Length = 0 Or description.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Zero length value(s) passed", 0, _errorInfo)
            Return
        End If

        'we've got enough info to go ahead and add this to the list of fields
        ReDim Preserve _parameters(_parameterCount)
        ' The new CommandLineParmInfo goes into the slot that ReDim Preserve just added, at
        ' position _parameterCount; the count is incremented only after every field is set.
        _parameters(_parameterCount) = New CommandLineParmInfo()
        _parameters(_parameterCount).Name = parameterName
        _parameters(_parameterCount).Type = parameterType
        _parameters(_parameterCount).MinLength = minimumLength
        _parameters(_parameterCount).MaxLength = maximumLength
        _parameters(_parameterCount).FileOrFolderMustExist = fileOrFolderMustExist
        _parameters(_parameterCount).Sensitive = sensitive
        _parameters(_parameterCount).Description = description
        _parameters(_parameterCount).PermittedValueCount = permittedValueCount
        _parameters(_parameterCount).Required = parameterRequired
        ' Permitted values are copied only when the count is positive. Every reader loops up to
        ' PermittedValueCount - 1, so with a count of 0 PermittedValues is not read.
        If (permittedValueCount > 0) Then
            ' ReDim with upper bound permittedValueCount creates one more slot than is filled, and
            ' that last slot stays Nothing. Only the first permittedValueCount source entries are
            ' copied, so a longer source array is cut short.
            ReDim _parameters(_parameterCount).PermittedValues(permittedValueCount)
            i = 0
            For i = 0 To permittedValueCount - 1
                _parameters(_parameterCount).PermittedValues(i) = permittedValues(i)
            Next i
        End If
        _parameters(_parameterCount).PermittedValuesOnly = permittedValuesOnly
        ' Starting every value as an empty string has three effects. Validation can treat "" as
        ' "not given", Bool checks can compare with "1", and GetParameterValue returns "" for
        ' switches absent from the command line.
        _parameters(_parameterCount).Value = ""

        'Increment number of parameters
        _parameterCount += 1

    End Sub

    '-----------------------------------------------------------------------------
    ' AddDatabaseParameters
    '-----------------------------------------------------------------------------
    'Description:   This function adds all of the database parameters to the utility
    Public Sub AddDatabaseParameters(ByVal allowPayRouterRegistry As Boolean)
        ' Registers the eleven default-database switches in a fixed order, plus three registry
        ' switches when allowPayRouterRegistry is True. DisplayCommandLineInfo adds these same
        ' counts, 11 and 3, when it works out where utility-specific switches begin. Only the
        ' provider switch gets permitted values; the rest receive the same array with a count of
        ' 0, so nothing is copied for them.
        Dim permittedDbProviders() As String = New String() {}

        'Add all the parameter info
        'Ok allocate the permitted db provider values
        ReDim permittedDbProviders(3)
        ' The array is filled in the order sqlserver, oleDb, odbc, sqlservice, which is the order
        ' used by both the options line and the requirement text.
        permittedDbProviders(0) = SqlServerProvider
        permittedDbProviders((1)) = OleDbProvider
        permittedDbProviders((2)) = OdbcProvider
        permittedDbProviders((3)) = SqlServiceProvider

        ' Provider switch: Text, at most 10 characters, permitted values only. Validation rejects
        ' anything but the four provider strings; for example, 'mysql' fails while 'odbc' passes.
        AddParameter(DatabaseProvider, CommandLineParameterType.Text, False, "Database provider", 0, 10, False, False, permittedDbProviders, 4, True)
        AddParameter(Datasource, CommandLineParameterType.Text, False, "DSN (if odbc/oledb), Sqlserver instance (if sqlserver)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SqlServiceIp, CommandLineParameterType.Text, False, "Sql service IP addresss (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        ' The port switch is Numeric, so validation requires it to pass TextUtils.IsNumeric and be
        ' 0 to 256 characters long. GetDatabaseConnectionInfo converts it with ConvertToInt.
        AddParameter(SqlServicePort, CommandLineParameterType.Numeric, False, "Sql service IP port number (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SqlServiceSalt, CommandLineParameterType.Text, False, "Sql service salt (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(Database, CommandLineParameterType.Text, False, "database name (if oledb/sqlserver provider", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(DbUserid, CommandLineParameterType.Text, False, "database user id", 0, 256, False, False, permittedDbProviders, 0, False)
        ' The password is the only switch in this group marked sensitive. That masks it in
        ' validation messages and, when non-empty, in the start-up log.
        AddParameter(DbPassword, CommandLineParameterType.Text, False, "database user password", 0, 256, False, True, permittedDbProviders, 0, False)
        AddParameter(DbSchema, CommandLineParameterType.Text, False, "database schema", 0, 256, False, False, permittedDbProviders, 0, False)
        ' Trusted is Bool, so its presence stores "1". Its length arguments have no effect,
        ' because Bool validation only compares with "1".
        AddParameter(Trusted, CommandLineParameterType.Bool, False, "trusted connection", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(ConnectionString, CommandLineParameterType.Text, False, "database connection string", 0, 256, False, False, permittedDbProviders, 0, False)
        ' The registry switches are optional. When they are skipped, the three registry fields
        ' read as "" and GetDatabaseConnectionInfo goes straight to the provider switch.
        If (allowPayRouterRegistry = True) Then
            AddParameter(UsePayRouterRegistry, CommandLineParameterType.Bool, False, "Use PayRouter database connection info from registry", 0, 0, False, False, permittedDbProviders, 0, False)
            ' The description states the precedence GetDatabaseConnectionInfo enforces: the plain
            ' registry switch is tested first and returns before the archive switch is examined.
            AddParameter(UsePayRouterArchiveRegistry, CommandLineParameterType.Bool, False, Concatenate("Use archive PayRouter database connection info from registry. If ", UsePayRouterRegistry, " is specified then this parameter is ignored"), 0, 0, False, False, permittedDbProviders, 0, False)
            ' The service name is passed unchanged, possibly empty, to
            ' GetArchiveDatabaseConnectionInfo. This class does not itself substitute the default
            ' value named in the description text.
            AddParameter(PayRouterServiceName, CommandLineParameterType.Text, False, Concatenate("PayRouter service name in registry. Default value='payrouter1' if not specified. This parameter is used in conjunction with ", UsePayRouterArchiveRegistry, " to locate archive PayRouter database connection information"), 0, 20, False, False, permittedDbProviders, 0, False)
            _havePayRouterRegistryParameter = True
        End If
        ' Turns on the Database section of the help page and contributes 11 to its count of canned
        ' entries.
        _haveDatabaseParameters = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddAPMDatabaseParameters
    '-----------------------------------------------------------------------------
    'Description:   This function adds all of the APM database parameters to the utility
    Public Sub AddAPMDatabaseParameters(ByVal allowPayRouterRegistry As Boolean)
        ' Same eleven-plus-three layout as AddDatabaseParameters, under the -apm prefix. The
        ' values are read back through GetAPMDatabaseParameterValue and
        ' GetAPMDatabaseConnectionInfo. DisplayCommandLineInfo has no section of its own for these
        ' switches.
        Dim permittedDbProviders() As String = New String() {}

        'Add all the parameter info
        'Ok allocate the permitted db provider values
        ReDim permittedDbProviders(3)
        permittedDbProviders(0) = SqlServerProvider
        permittedDbProviders((1)) = OleDbProvider
        permittedDbProviders((2)) = OdbcProvider
        permittedDbProviders((3)) = SqlServiceProvider

        ' As in the default group, the APM provider accepts only the four provider strings.
        AddParameter(APMDatabaseProvider, CommandLineParameterType.Text, False, "APM Database provider", 0, 10, False, False, permittedDbProviders, 4, True)
        AddParameter(APMDatasource, CommandLineParameterType.Text, False, "APM DSN (if odbc/oledb), Sqlserver instance (if sqlserver)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMSqlServiceIp, CommandLineParameterType.Text, False, "APM Sql service IP addresss (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMSqlServicePort, CommandLineParameterType.Numeric, False, "APM Sql service IP port number (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMSqlServiceSalt, CommandLineParameterType.Text, False, "APM Sql service salt (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMDatabase, CommandLineParameterType.Text, False, "APM database name (if oledb/sqlserver provider", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMDbUserid, CommandLineParameterType.Text, False, "APM database user id", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMDbPassword, CommandLineParameterType.Text, False, "APM database user password", 0, 256, False, True, permittedDbProviders, 0, False)
        AddParameter(APMDbSchema, CommandLineParameterType.Text, False, "APM database schema", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMTrusted, CommandLineParameterType.Bool, False, "APM trusted connection", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(APMConnectionString, CommandLineParameterType.Text, False, "APM database connection string", 0, 256, False, False, permittedDbProviders, 0, False)
        ' Registry switches for the APM group, consulted first by GetAPMDatabaseConnectionInfo
        ' when present.
        If (allowPayRouterRegistry = True) Then
            AddParameter(UseAPMPayRouterRegistry, CommandLineParameterType.Bool, False, "Use APM PayRouter database connection info from registry", 0, 0, False, False, permittedDbProviders, 0, False)
            AddParameter(UseAPMPayRouterArchiveRegistry, CommandLineParameterType.Bool, False, Concatenate("Use APM archive PayRouter database connection info from registry. If ", UsePayRouterRegistry, " is specified then this parameter is ignored"), 0, 0, False, False, permittedDbProviders, 0, False)
            AddParameter(APMPayRouterServiceName, CommandLineParameterType.Text, False, Concatenate("APM PayRouter service name in registry. Default value='payrouter1' if not specified. This parameter is used in conjunction with ", UsePayRouterArchiveRegistry, " to locate archive PayRouter database connection information"), 0, 20, False, False, permittedDbProviders, 0, False)
            _haveAPMPayRouterRegistryParameter = True
        End If
        ' Records that the APM group was registered.
        _haveAPMDatabaseParameters = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddTransactionDatabaseParameters
    '-----------------------------------------------------------------------------
    'Description:   This function adds all of the transaction database parameters to the utility
    Public Sub AddTransactionDatabaseParameters(ByVal allowPayRouterRegistry As Boolean)
        ' Registers the same layout under the -transaction prefix. Its two flags each add to
        ' DisplayCommandLineInfo's count of canned entries: 11, and 3 more when the registry
        ' switches are included.
        Dim permittedDbProviders() As String = New String() {}

        'Add all the parameter info
        'Ok allocate the permitted db provider values
        ReDim permittedDbProviders(3)
        permittedDbProviders(0) = SqlServerProvider
        permittedDbProviders((1)) = OleDbProvider
        permittedDbProviders((2)) = OdbcProvider
        permittedDbProviders((3)) = SqlServiceProvider

        ' The transaction provider accepts only the four provider strings.
        AddParameter(TransactionDatabaseProvider, CommandLineParameterType.Text, False, "Transaction Database provider", 0, 10, False, False, permittedDbProviders, 4, True)
        AddParameter(TransactionDatasource, CommandLineParameterType.Text, False, "Transaction DSN (if odbc/oledb), Sqlserver instance (if sqlserver)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionSqlServiceIp, CommandLineParameterType.Text, False, "Tranaction Sql service IP addresss (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionSqlServicePort, CommandLineParameterType.Numeric, False, "Transaction Sql service IP port number (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionSqlServiceSalt, CommandLineParameterType.Text, False, "Transaction Sql service salt (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionDatabase, CommandLineParameterType.Text, False, "Transaction database name (if oledb/sqlserver provider", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionDbUserid, CommandLineParameterType.Text, False, "Transaction database user id", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionDbPassword, CommandLineParameterType.Text, False, "Transaction database user password", 0, 256, False, True, permittedDbProviders, 0, False)
        AddParameter(TransactionDbSchema, CommandLineParameterType.Text, False, "Transaction database schema", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionTrusted, CommandLineParameterType.Bool, False, "Transaction trusted connection", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(TransactionConnectionString, CommandLineParameterType.Text, False, "Transaction database connection string", 0, 256, False, False, permittedDbProviders, 0, False)
        ' Registry switches for the transaction group; GetTransactionDatabaseConnectionInfo checks
        ' them before any provider field.
        If (allowPayRouterRegistry = True) Then
            AddParameter(UseTransactionPayRouterRegistry, CommandLineParameterType.Bool, False, "Use Transaction PayRouter database connection info from registry", 0, 0, False, False, permittedDbProviders, 0, False)
            AddParameter(UseTransactionPayRouterArchiveRegistry, CommandLineParameterType.Bool, False, Concatenate("Use Transaction archive PayRouter database connection info from registry. If ", UsePayRouterRegistry, " is specified then this parameter is ignored"), 0, 0, False, False, permittedDbProviders, 0, False)
            AddParameter(TransactionPayRouterServiceName, CommandLineParameterType.Text, False, Concatenate("Transaction PayRouter service name in registry. Default value='payrouter1' if not specified. This parameter is used in conjunction with ", UsePayRouterArchiveRegistry, " to locate archive PayRouter database connection information"), 0, 20, False, False, permittedDbProviders, 0, False)
            _haveTransactionPayRouterRegistryParameter = True
        End If
        ' Records that the transaction group was registered.
        _haveTransactionDatabaseParameters = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddSourceDatabaseParameters
    '-----------------------------------------------------------------------------
    'Description:   This function adds all of the source database parameters to the utility
    Public Sub AddSourceDatabaseParameters()
        ' Registers eleven -src switches with no registry option. GetSourceDatabaseConnectionInfo
        ' reads them and, unlike the other three connection builders, has no registry shortcut.
        Dim permittedDbProviders() As String = New String() {}

        'Add all the parameter info
        'Ok allocate the permitted db provider values
        ReDim permittedDbProviders(3)
        permittedDbProviders(0) = SqlServerProvider
        permittedDbProviders((1)) = OleDbProvider
        permittedDbProviders((2)) = OdbcProvider
        permittedDbProviders((3)) = SqlServiceProvider

        ' The source provider accepts only the four provider strings.
        AddParameter(SourceDatabaseProvider, CommandLineParameterType.Text, False, "Source database provider", 0, 10, False, False, permittedDbProviders, 4, True)
        AddParameter(SourceDatasource, CommandLineParameterType.Text, False, "Source DSN (if odbc/oledb), Sqlserver instance (if sqlserver)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceSqlServiceIp, CommandLineParameterType.Text, False, "Source Sql service IP addresss (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceSqlServicePort, CommandLineParameterType.Numeric, False, "Source Sql service IP port number (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceSqlServiceSalt, CommandLineParameterType.Text, False, "Source Sql service salt (if sqlservice provider)", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceDatabase, CommandLineParameterType.Text, False, "Source database name (if oledb/sqlserver provider", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceDbUserid, CommandLineParameterType.Text, False, "Source database user id", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceDbPassword, CommandLineParameterType.Text, False, "Source database user password", 0, 256, False, True, permittedDbProviders, 0, False)
        AddParameter(SourceDbSchema, CommandLineParameterType.Text, False, "Source database schema", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceTrusted, CommandLineParameterType.Bool, False, "Source trusted connection", 0, 256, False, False, permittedDbProviders, 0, False)
        AddParameter(SourceConnectionString, CommandLineParameterType.Text, False, "Source database connection string", 0, 256, False, False, permittedDbProviders, 0, False)
        ' Also turns on the shared Database heading in DisplayCommandLineInfo, even when the
        ' default group was not added, and adds 11 to its count of canned entries.
        _haveSourceDatabaseParameters = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddLoggingParameter
    '-----------------------------------------------------------------------------
    'Description:   This function adds all of the logging parameters to the utility
    Public Sub AddLoggingParameter()
        ' Registers the three switches LogUtilityStart reads back: the log file path, the
        ' numeric-obscuring flag and the severity bitmap. The count of three matches what
        ' DisplayCommandLineInfo adds for this group.
        Dim noPermittedValues() As String = New String() {}

        'Add all the parameter info
        AddParameter(LogFile, CommandLineParameterType.Text, False, "Log path and file name", 0, 512, False, False, noPermittedValues, 0, False)
        ' Bool switch: its presence stores "1", which LogUtilityStart turns into _obscureNumerics
        ' = True.
        AddParameter(ObscureNumerics, CommandLineParameterType.Bool, False, "Obscure numeric strings", 0, 0, False, False, noPermittedValues, 0, False)
        ' Numeric, at most 10 characters. LogUtilityStart passes it through ConvertToInt and uses
        ' the result only when it is above zero; by this description, '-loglevel 3' enables only
        ' info and error entries (0x1 + 0x2).
        AddParameter(LogLevel, CommandLineParameterType.Numeric, False, "Logging level bitmap. LogInfo=0x1,LogError=0x2,LogTraffic=0x4,LogWarning=0x8,LogException=0x10,LogSql=0x20", 0, 10, False, False, noPermittedValues, 0, False)
        ' Turns on the Logging section of the help page and contributes 3 to its count of canned
        ' entries.
        _haveLogfileParameter = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddEmailParameters
    '-----------------------------------------------------------------------------
    'Description:   This function adds all of the smtp email parameters to the utility
    Public Sub AddEmailParameters()
        ' Registers the ten SMTP switches in the order DisplayCommandLineInfo lists them.
        ' GetEmailObject builds a SendMail only when both the address and port are non-empty, and
        ' the password is the one sensitive switch here.
        Dim noPermittedValues() As String = New String() {}

        'Add all the parameter info
        AddParameter(SmtpIpAddress, CommandLineParameterType.Text, False, "SMTP email server IP address", 0, 512, False, False, noPermittedValues, 0, False)
        ' Port is Numeric with at most 10 characters, so validation requires digits before
        ' GetEmailObject converts it with ConvertToInt.
        AddParameter(SmtpPortNumber, CommandLineParameterType.Numeric, False, "SMTP email server port number", 0, 10, False, False, noPermittedValues, 0, False)
        AddParameter(SmtpUserId, CommandLineParameterType.Text, False, "SMTP email user id", 0, 512, False, False, noPermittedValues, 0, False)
        AddParameter(SmtpPassword, CommandLineParameterType.Text, False, "SMTP email password", 0, 512, False, True, noPermittedValues, 0, False)
        AddParameter(SmtpDomain, CommandLineParameterType.Text, False, "SMTP email domain", 0, 512, False, False, noPermittedValues, 0, False)
        AddParameter(SmtpSslEncryption, CommandLineParameterType.Bool, False, "SMTP email encryption", 0, 0, False, False, noPermittedValues, 0, False)
        AddParameter(SmtpFromAddress, CommandLineParameterType.Text, False, "SMTP 'from' email address", 0, 512, False, False, noPermittedValues, 0, False)
        ' The to, cc and bcc lists are each a single Text value of up to 512 characters. This
        ' class passes them whole to AddEmailAddresses without splitting on the semicolons.
        AddParameter(SmtpToAddress, CommandLineParameterType.Text, False, "SMTP 'to' email address list (semi-colon delimited)", 0, 512, False, False, noPermittedValues, 0, False)
        AddParameter(smtpCcAddress, CommandLineParameterType.Text, False, "SMTP 'cc' email address list (semi-colon delimited)", 0, 512, False, False, noPermittedValues, 0, False)
        AddParameter(smtpBccAddress, CommandLineParameterType.Text, False, "SMTP 'bcc' email address list (semi-colon delimited)", 0, 512, False, False, noPermittedValues, 0, False)
        ' Turns on the SMTP Email section of the help page and contributes 10 to its count of
        ' canned entries.
        _haveEmailParameters = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddChangeProcessOwner
    '-----------------------------------------------------------------------------
    'Description:   This function adds change process owner parameter to the utility
    Public Sub AddChangeProcessOwnerParameter()
        ' Registers one Bool switch. GetChangeProcessOwnerParameterValue returns "1" when it is
        ' present and "" otherwise; ChangeProcessOwnerIfRequired does not read it.
        Dim noPermittedValues() As String = New String() {}

        AddParameter(ChangeProcessOwner, CommandLineParameterType.Bool, False, "Run utility as user specified in the registry", 0, 0, False, False, noPermittedValues, 0, False)
        _haveChangeProcessOwnerParameter = True

    End Sub

    '-----------------------------------------------------------------------------
    ' AddHelpParameter
    '-----------------------------------------------------------------------------
    'Description:   This function adds the utility help parameter
    Public Sub AddHelpParameter()

        ' Registers -help as a Bool, so IsHelpSpecified sees "1" whenever the parser finds the
        ' switch, regardless of what follows it.
        Dim noPermittedValues() As String = New String() {}

        'Add all the parameter info
        AddParameter(Help, CommandLineParameterType.Bool, False, "Provide info on command line options", 0, 0, False, False, noPermittedValues, 0, False)
        _haveHelpParameter = True

    End Sub

    '-----------------------------------------------------------------------------
    ' GetEmailParameterValue
    '-----------------------------------------------------------------------------
    'Description:   Returns the value of the passed email parameter
    Public Function GetEmailParameterValue(ByVal field As CommandLineSmtpParameter) As String
        ' Maps each SMTP enum member to its switch name and reads it through GetParameterValue. An
        ' unregistered switch, or a value matching no member, yields "".
        Dim value As String = ""

        Select Case field
            Case CommandLineSmtpParameter.SmtpIpAddress
                value = GetParameterValue(SmtpIpAddress)
            Case CommandLineSmtpParameter.SmtpPortNumber
                value = GetParameterValue(SmtpPortNumber)
            Case CommandLineSmtpParameter.SmtpUserid
                value = GetParameterValue(SmtpUserId)
            Case CommandLineSmtpParameter.SmtpPassword
                value = GetParameterValue(SmtpPassword)
            Case CommandLineSmtpParameter.SmtpDomain
                value = GetParameterValue(SmtpDomain)
            Case CommandLineSmtpParameter.SmtpSslEncryption
                value = GetParameterValue(SmtpSslEncryption)
            Case CommandLineSmtpParameter.SmtpToAddress
                value = GetParameterValue(SmtpToAddress)
            Case CommandLineSmtpParameter.SmtpFromAddress
                value = GetParameterValue(SmtpFromAddress)
            Case CommandLineSmtpParameter.SmtpCcAddress
                value = GetParameterValue(smtpCcAddress)
            Case CommandLineSmtpParameter.SmtpBccAddress
                value = GetParameterValue(smtpBccAddress)
        End Select

        Return value
    End Function

    '-----------------------------------------------------------------------------
    ' GetDatabaseParameterValue
    '-----------------------------------------------------------------------------
    'Description:   Returns the value of the passed database parameter
    Public Function GetDatabaseParameterValue(ByVal field As CommandLineDatabaseParameter) As String
        ' Translates an enum field into the default group's switch name and returns the raw stored
        ' text. Bool fields read "1" or "", and the password comes back in clear, without the
        ' masking GetValue applies.
        Dim value As String = ""

        Select Case field
            Case CommandLineDatabaseParameter.ConnectionString
                value = GetParameterValue(ConnectionString)
            Case CommandLineDatabaseParameter.Database
                value = GetParameterValue(Database)
            Case CommandLineDatabaseParameter.DatabaseProvider
                value = GetParameterValue(DatabaseProvider)
            Case CommandLineDatabaseParameter.Datasource
                value = GetParameterValue(Datasource)
            Case CommandLineDatabaseParameter.DbPassword
                value = GetParameterValue(DbPassword)
            Case CommandLineDatabaseParameter.DbSchema
                value = GetParameterValue(DbSchema)
            Case CommandLineDatabaseParameter.DbUserId
                value = GetParameterValue(DbUserid)
            Case CommandLineDatabaseParameter.SqlSerivcePortNumber
                value = GetParameterValue(SqlServicePort)
            Case CommandLineDatabaseParameter.SqlServiceIPAddress
                value = GetParameterValue(SqlServiceIp)
            Case CommandLineDatabaseParameter.Trusted
                value = GetParameterValue(Trusted)
            Case CommandLineDatabaseParameter.UsePayRouterReg
                value = GetParameterValue(UsePayRouterRegistry)
            Case CommandLineDatabaseParameter.UsePayRouterArchiveReg
                value = GetParameterValue(UsePayRouterArchiveRegistry)
            Case CommandLineDatabaseParameter.PayRouterServiceName
                value = GetParameterValue(PayRouterServiceName)
            ' IgnoreDatabaseVersion maps to one shared, unprefixed name in all three database
            ' getters.
            Case CommandLineDatabaseParameter.IgnoreDatabaseVersion
                value = GetParameterValue(IgnoreDatabaseVersion)
        End Select

        Return value
    End Function

    '-----------------------------------------------------------------------------
    ' GetTransactionDatabaseParameterValue
    '-----------------------------------------------------------------------------
    'Description:   Returns the value of the passed transaction database parameter
    Public Function GetTransactionDatabaseParameterValue(ByVal field As CommandLineDatabaseParameter) As String
        ' Same mapping as GetDatabaseParameterValue, but to the -transaction switches; only
        ' IgnoreDatabaseVersion resolves to the shared name.
        Dim value As String = ""

        Select Case field
            Case CommandLineDatabaseParameter.ConnectionString
                value = GetParameterValue(TransactionConnectionString)
            Case CommandLineDatabaseParameter.Database
                value = GetParameterValue(TransactionDatabase)
            Case CommandLineDatabaseParameter.DatabaseProvider
                value = GetParameterValue(TransactionDatabaseProvider)
            Case CommandLineDatabaseParameter.Datasource
                value = GetParameterValue(TransactionDatasource)
            Case CommandLineDatabaseParameter.DbPassword
                value = GetParameterValue(TransactionDbPassword)
            Case CommandLineDatabaseParameter.DbSchema
                value = GetParameterValue(TransactionDbSchema)
            Case CommandLineDatabaseParameter.DbUserId
                value = GetParameterValue(TransactionDbUserid)
            Case CommandLineDatabaseParameter.SqlSerivcePortNumber
                value = GetParameterValue(TransactionSqlServicePort)
            Case CommandLineDatabaseParameter.SqlServiceIPAddress
                value = GetParameterValue(TransactionSqlServiceIp)
            Case CommandLineDatabaseParameter.Trusted
                value = GetParameterValue(TransactionTrusted)
            Case CommandLineDatabaseParameter.UsePayRouterReg
                value = GetParameterValue(UseTransactionPayRouterRegistry)
            Case CommandLineDatabaseParameter.UsePayRouterArchiveReg
                value = GetParameterValue(UseTransactionPayRouterArchiveRegistry)
            Case CommandLineDatabaseParameter.PayRouterServiceName
                value = GetParameterValue(TransactionPayRouterServiceName)
            Case CommandLineDatabaseParameter.IgnoreDatabaseVersion
                value = GetParameterValue(IgnoreDatabaseVersion)
        End Select

        Return value
    End Function

    '-----------------------------------------------------------------------------
    ' GetAPMDatabaseParameterValue
    '-----------------------------------------------------------------------------
    'Description:   Returns the value of the passed APM database parameter
    Public Function GetAPMDatabaseParameterValue(ByVal field As CommandLineDatabaseParameter) As String
        ' Same mapping as GetDatabaseParameterValue, but to the -apm switches; only
        ' IgnoreDatabaseVersion resolves to the shared name.
        Dim value As String = ""

        Select Case field
            Case CommandLineDatabaseParameter.ConnectionString
                value = GetParameterValue(APMConnectionString)
            Case CommandLineDatabaseParameter.Database
                value = GetParameterValue(APMDatabase)
            Case CommandLineDatabaseParameter.DatabaseProvider
                value = GetParameterValue(APMDatabaseProvider)
            Case CommandLineDatabaseParameter.Datasource
                value = GetParameterValue(APMDatasource)
            Case CommandLineDatabaseParameter.DbPassword
                value = GetParameterValue(APMDbPassword)
            Case CommandLineDatabaseParameter.DbSchema
                value = GetParameterValue(APMDbSchema)
            Case CommandLineDatabaseParameter.DbUserId
                value = GetParameterValue(APMDbUserid)
            Case CommandLineDatabaseParameter.SqlSerivcePortNumber
                value = GetParameterValue(APMSqlServicePort)
            Case CommandLineDatabaseParameter.SqlServiceIPAddress
                value = GetParameterValue(APMSqlServiceIp)
            Case CommandLineDatabaseParameter.Trusted
                value = GetParameterValue(APMTrusted)
            Case CommandLineDatabaseParameter.UsePayRouterReg
                value = GetParameterValue(UseAPMPayRouterRegistry)
            Case CommandLineDatabaseParameter.UsePayRouterArchiveReg
                value = GetParameterValue(UseAPMPayRouterArchiveRegistry)
            Case CommandLineDatabaseParameter.PayRouterServiceName
                value = GetParameterValue(APMPayRouterServiceName)
            Case CommandLineDatabaseParameter.IgnoreDatabaseVersion
                value = GetParameterValue(IgnoreDatabaseVersion)
        End Select

        Return value
    End Function

    '-----------------------------------------------------------------------------
    ' GetLoggingParameterValue
    '-----------------------------------------------------------------------------
    'Description:   Returns the value of the logging parameter
    Public Function GetLoggingParameterValue() As String
        ' Returns the -logfile path. An empty result, whether because the switch was absent or the
        ' logging group was never added, makes SetLogging log to the console.
        Return GetParameterValue(LogFile)
    End Function

    ''' <summary>
    ''' Returns "1" when -changeprocessowner was given and "" otherwise.
    ''' </summary>
    Public Function GetChangeProcessOwnerParameterValue() As String
        Return GetParameterValue(ChangeProcessOwner)
    End Function

    '-----------------------------------------------------------------------------
    'Name: IsHelpSpecified
    '-----------------------------------------------------------------------------
    'Description: Returns true if the commanline is requesting help
    '-----------------------------------------------------------------------------
    'Parameters:
    'IN:
    'OUT:
    'Return:     Boolean        - True = help specified, False = help not specified
    'Throws:     No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function IsHelpSpecified() As Boolean
        ' True only when SetParameterValues stored "1" for -help. Before SetParameterValues has
        ' run, the stored value is "" and the result is False.
        Dim returnValue As Boolean = False

        If GetParameterValue(Help) = "1" Then returnValue = True Else returnValue = False

        Return returnValue
    End Function

    '-----------------------------------------------------------------------------
    'Name: ChangeProcessOwnerIfRequired
    '-----------------------------------------------------------------------------
    Public Function ChangeProcessOwnerIfRequired() As Boolean
        ' Returns True without reading any switch.
        Return True

    End Function

    '-----------------------------------------------------------------------------
    ' GetDatabaseConnectionInfo
    '-----------------------------------------------------------------------------
    'Description:   This function creates and returns a database connection info
    '               object populated with valued from the command line. If the null
    '               value is returned then no database provider was specified.
    'Parameters:    None
    'Returns:       DatabaseConnectionInfo
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function GetDatabaseConnectionInfo() As DatabaseConnectionInfo
        ' Resolves connection settings for the default group in strict precedence: registry
        ' switch, archive-registry switch, connection string with a recognised provider,
        ' sqlservice fields, then the datasource/database/user fields. Returns Nothing when no
        ' registry switch is set and -dbprovider is empty or not one of the four provider strings,
        ' even if a connection string was given.
        Dim dbConnectionInfo As DatabaseConnectionInfo = Nothing
        ' NotSet stands for "no recognised provider"; it stays NotSet when the Select Case below
        ' matches nothing.
        Dim dbProv As DatabaseAccessor.Provider = DatabaseAccessor.Provider.NotSet

        'if we are to use payrouter registry for db info, let's do it now
        If GetDatabaseParameterValue(CommandLineDatabaseParameter.UsePayRouterReg) = "1" Then
            ' Registry lookups return at once, so every other database switch, -dbprovider
            ' included, is ignored when -usepayrouterregistry is present.
            dbConnectionInfo = (New PayRouterDbConnectionInfo).GetDatabaseConnectionInfo()
            Return dbConnectionInfo
        End If

        'if we are to use payrouter archive registry for db info, let's do it now
        If (GetDatabaseParameterValue(CommandLineDatabaseParameter.UsePayRouterArchiveReg) = "1") Then
            ' Reached only without the plain registry switch; the service name goes through as
            ' typed, even when empty.
            dbConnectionInfo = (New PayRouterDbConnectionInfo).GetArchiveDatabaseConnectionInfo(GetDatabaseParameterValue(CommandLineDatabaseParameter.PayRouterServiceName))
            Return dbConnectionInfo
        End If

        'Determine db provider
        Select Case GetParameterValue(DatabaseProvider)
            ' The Case labels are the same constants offered as permitted values, so a provider
            ' value that passed validation maps to a provider here.
            Case CommandLineUtility.SqlServerProvider
                dbProv = DatabaseAccessor.Provider.SqlServer
            Case CommandLineUtility.OdbcProvider
                dbProv = DatabaseAccessor.Provider.ODBC
            Case CommandLineUtility.OleDbProvider
                dbProv = DatabaseAccessor.Provider.OleDb
            Case CommandLineUtility.SqlServiceProvider
                dbProv = DatabaseAccessor.Provider.SqlService
        End Select

        'Create db connecton info (if a connection string was not specified)
        If (GetParameterValue(ConnectionString).Length > 0 And dbProv <> DatabaseAccessor.Provider.NotSet) Then
            ' A connection string wins over the individual fields, but only with a recognised
            ' provider. Example: '-dbprovider odbc -dbconnectionstring X' uses X with the schema,
            ' whereas '-dbconnectionstring X' alone falls through every branch and returns
            ' Nothing.
            dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(ConnectionString), GetParameterValue(DbSchema), dbProv)
        Else
            If dbProv = DatabaseAccessor.Provider.SqlService Then
                ' The sqlservice provider ignores datasource, user id, password and trusted. It
                ' takes the IP address, the port converted by ConvertToInt, the salt, the schema
                ' and the database, together with the fixed 60000 and False arguments.
                dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(SqlServiceIp), ConvertToInt(GetParameterValue(SqlServicePort)), 60000, GetParameterValue(SqlServiceSalt), GetParameterValue(DbSchema), GetParameterValue(Database), False)
            Else
                If dbProv <> DatabaseAccessor.Provider.NotSet Then
                    ' Trusted is a Bool switch, so only its presence (stored "1") turns it on; the
                    ' user id and password are passed along whether or not it is set.
                    Dim trustedConnection As Boolean = False

                    'Determine is trusted connection was specifed
                    If GetParameterValue(Trusted) = "1" Then
                        trustedConnection = True
                    End If

                    'Create connection info
                    dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(Datasource), GetParameterValue(Database), GetParameterValue(DbUserid), GetParameterValue(DbPassword), GetParameterValue(DbSchema), trustedConnection, False, dbProv)
                End If
            End If
        End If

        'Return info
        Return dbConnectionInfo
    End Function

    '-----------------------------------------------------------------------------
    ' GetTransactionDatabaseConnectionInfo
    '-----------------------------------------------------------------------------
    'Description:   This function creates and returns a database connection info
    '               object populated with valued from the command line. If the null
    '               value is returned then no database provider was specified.
    'Parameters:    None
    'Returns:       DatabaseConnectionInfo
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function GetTransactionDatabaseConnectionInfo() As DatabaseConnectionInfo
        ' Same precedence as GetDatabaseConnectionInfo over the -transaction switches. The plain
        ' registry shortcut calls the registry class's GetTransactionDatabaseConnectionInfo; the
        ' archive shortcut uses the shared archive lookup.
        Dim dbConnectionInfo As DatabaseConnectionInfo = Nothing
        Dim dbProv As DatabaseAccessor.Provider = DatabaseAccessor.Provider.NotSet

        'if we are to use payrouter registry for db info, let's do it now
        If GetTransactionDatabaseParameterValue(CommandLineDatabaseParameter.UsePayRouterReg) = "1" Then
            dbConnectionInfo = (New PayRouterDbConnectionInfo).GetTransactionDatabaseConnectionInfo()
            Return dbConnectionInfo
        End If
        'if we are to use payrouter archive registry for db info, let's do it now
        If GetTransactionDatabaseParameterValue(CommandLineDatabaseParameter.UsePayRouterArchiveReg) = "1" Then
            ' Uses the same archive lookup as the default group, keyed by the transaction
            ' service-name switch as typed.
            dbConnectionInfo = (New PayRouterDbConnectionInfo).GetArchiveDatabaseConnectionInfo(GetTransactionDatabaseParameterValue(CommandLineDatabaseParameter.PayRouterServiceName))
            Return dbConnectionInfo
        End If

        'Determine db provider
        Select Case GetParameterValue(TransactionDatabaseProvider)
            Case CommandLineUtility.SqlServerProvider
                dbProv = DatabaseAccessor.Provider.SqlServer
            Case CommandLineUtility.OdbcProvider
                dbProv = DatabaseAccessor.Provider.ODBC
            Case CommandLineUtility.OleDbProvider
                dbProv = DatabaseAccessor.Provider.OleDb
            Case CommandLineUtility.SqlServiceProvider
                dbProv = DatabaseAccessor.Provider.SqlService
        End Select

        'Create db connecton info (if a connection string was not specified)
        If (GetParameterValue(TransactionConnectionString).Length > 0 And dbProv <> DatabaseAccessor.Provider.NotSet) Then
            ' Connection string plus recognised transaction provider; the schema comes from the
            ' transaction schema switch.
            dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(TransactionConnectionString), GetParameterValue(TransactionDbSchema), dbProv)
        Else
            If dbProv = DatabaseAccessor.Provider.SqlService Then
                ' sqlservice path for the transaction group, built from its IP, converted port,
                ' salt, schema and database switches.
                dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(TransactionSqlServiceIp), ConvertToInt(GetParameterValue(TransactionSqlServicePort)), 60000, GetParameterValue(TransactionSqlServiceSalt), GetParameterValue(TransactionDbSchema), GetParameterValue(TransactionDatabase), False)
            Else
                If dbProv <> DatabaseAccessor.Provider.NotSet Then
                    Dim trustedConnection As Boolean = False

                    'Determine is trusted connection was specifed
                    If GetParameterValue(TransactionTrusted) = "1" Then
                        trustedConnection = True
                    End If

                    'Create connection info
                    dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(TransactionDatasource), GetParameterValue(TransactionDatabase), GetParameterValue(TransactionDbUserid), GetParameterValue(TransactionDbPassword), GetParameterValue(TransactionDbSchema), trustedConnection, False, dbProv)
                End If
            End If
        End If

        'Return info
        Return dbConnectionInfo
    End Function

    '-----------------------------------------------------------------------------
    ' GetAPMDatabaseConnectionInfo
    '-----------------------------------------------------------------------------
    'Description:   This function creates and returns a database connection info
    '               object populated with valued from the command line. If the null
    '               value is returned then no database provider was specified.
    'Parameters:    None
    'Returns:       DatabaseConnectionInfo
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function GetAPMDatabaseConnectionInfo() As DatabaseConnectionInfo
        ' Same precedence as GetDatabaseConnectionInfo over the -apm switches, with the plain
        ' registry shortcut going to the registry class's GetAPMDatabaseConnectionInfo.
        Dim dbConnectionInfo As DatabaseConnectionInfo = Nothing
        Dim dbProv As DatabaseAccessor.Provider = DatabaseAccessor.Provider.NotSet

        'if we are to use payrouter registry for db info, let's do it now
        If GetAPMDatabaseParameterValue(CommandLineDatabaseParameter.UsePayRouterReg) = "1" Then
            dbConnectionInfo = (New PayRouterDbConnectionInfo).GetAPMDatabaseConnectionInfo()
            Return dbConnectionInfo
        End If

        'if we are to use payrouter archive registry for db info, let's do it now
        If GetAPMDatabaseParameterValue(CommandLineDatabaseParameter.UsePayRouterArchiveReg) = "1" Then
            ' Archive lookup keyed by the APM service-name switch as typed.
            dbConnectionInfo = (New PayRouterDbConnectionInfo).GetArchiveDatabaseConnectionInfo(GetAPMDatabaseParameterValue(CommandLineDatabaseParameter.PayRouterServiceName))
            Return dbConnectionInfo
        End If

        'Determine db provider
        Select Case GetParameterValue(APMDatabaseProvider)
            Case CommandLineUtility.SqlServerProvider
                dbProv = DatabaseAccessor.Provider.SqlServer
            Case CommandLineUtility.OdbcProvider
                dbProv = DatabaseAccessor.Provider.ODBC
            Case CommandLineUtility.OleDbProvider
                dbProv = DatabaseAccessor.Provider.OleDb
            Case CommandLineUtility.SqlServiceProvider
                dbProv = DatabaseAccessor.Provider.SqlService
        End Select

        'Create db connecton info (if a connection string was not specified)
        If (GetParameterValue(APMConnectionString).Length > 0 And dbProv <> DatabaseAccessor.Provider.NotSet) Then
            dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(APMConnectionString), GetParameterValue(APMDbSchema), dbProv)
        Else
            If dbProv = DatabaseAccessor.Provider.SqlService Then
                ' sqlservice path for the APM group, taking its fields from the -apm switches
                ' only.
                dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(APMSqlServiceIp), ConvertToInt(GetParameterValue(APMSqlServicePort)), 60000, GetParameterValue(APMSqlServiceSalt), GetParameterValue(APMDbSchema), GetParameterValue(APMDatabase), False)
            Else
                If dbProv <> DatabaseAccessor.Provider.NotSet Then
                    Dim trustedConnection As Boolean = False

                    'Determine is trusted connection was specifed
                    If GetParameterValue(APMTrusted) = "1" Then
                        trustedConnection = True
                    End If

                    'Create connection info
                    dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(APMDatasource), GetParameterValue(APMDatabase), GetParameterValue(APMDbUserid), GetParameterValue(APMDbPassword), GetParameterValue(APMDbSchema), trustedConnection, False, dbProv)
                End If
            End If
        End If

        'Return info
        Return dbConnectionInfo
    End Function

    '-----------------------------------------------------------------------------
    ' GetSourceDatabaseConnectionInfo
    '-----------------------------------------------------------------------------
    'Description:   This function creates and returns a database connection info
    '               object populated with valued from the command line. If the null
    '               value is returned then no database provider was specified.
    'Parameters:    None
    'Returns:       DatabaseConnectionInfo
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function GetSourceDatabaseConnectionInfo() As DatabaseConnectionInfo
        ' Same provider-driven logic as the other builders but with no registry step, so the
        ' result depends only on -srcdbprovider and the other -src switches. Returns Nothing when
        ' the provider is empty or unrecognised.
        Dim dbConnectionInfo As DatabaseConnectionInfo = Nothing
        Dim dbProv As DatabaseAccessor.Provider = DatabaseAccessor.Provider.NotSet

        'Determine db provider
        Select Case GetParameterValue(SourceDatabaseProvider)
            Case CommandLineUtility.SqlServerProvider
                dbProv = DatabaseAccessor.Provider.SqlServer
            Case CommandLineUtility.OdbcProvider
                dbProv = DatabaseAccessor.Provider.ODBC
            Case CommandLineUtility.OleDbProvider
                dbProv = DatabaseAccessor.Provider.OleDb
            Case CommandLineUtility.SqlServiceProvider
                dbProv = DatabaseAccessor.Provider.SqlService
        End Select

        'Create db connecton info (if a connection string was not specified)
        If (GetParameterValue(SourceConnectionString).Length > 0 And dbProv <> DatabaseAccessor.Provider.NotSet) Then
            ' A source connection string is used only together with a recognised source provider.
            dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(SourceConnectionString), GetParameterValue(SourceDbSchema), dbProv)
        Else
            If dbProv = DatabaseAccessor.Provider.SqlService Then
                dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(SourceSqlServiceIp), ConvertToInt(GetParameterValue(SourceSqlServicePort)), 60000, GetParameterValue(SourceSqlServiceSalt), GetParameterValue(SourceDbSchema), GetParameterValue(SourceDatabase), False)
            Else
                ' The classic path needs a provider other than sqlservice; trusted, user id and
                ' password come from the -src switches.
                If dbProv <> DatabaseAccessor.Provider.NotSet Then
                    Dim trustedConnection As Boolean = False

                    'Determine is trusted connection was specifed
                    If GetParameterValue(SourceTrusted) = "1" Then
                        trustedConnection = True
                    End If

                    'Create connection info
                    dbConnectionInfo = New DatabaseConnectionInfo(GetParameterValue(SourceDatasource), GetParameterValue(SourceDatabase), GetParameterValue(SourceDbUserid), GetParameterValue(SourceDbPassword), GetParameterValue(SourceDbSchema), trustedConnection, False, dbProv)
                End If
            End If
        End If

        'Return info
        Return dbConnectionInfo
    End Function

    '-----------------------------------------------------------------------------
    'Public Sub GetEmailObject
    '-----------------------------------------------------------------------------
    'Description:   This function creates a email object used for sending E-Mails
    'Parameters:    None
    'Returns:       Email Object
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function GetEmailObject() As SendMail
        ' Returns a configured SendMail only when both -smtpipaddress and -smtpportnumber are
        ' non-empty; otherwise it returns Nothing, and callers must check for that before sending.
        ' User id, password and domain may be empty and are passed as they are.
        Dim sender As SendMail = Nothing
        Dim SmtpSslEncrypt As Boolean = False

        If GetParameterValue(SmtpIpAddress).Length > 0 AndAlso GetParameterValue(SmtpPortNumber).Length > 0 Then
            ' -smtpsslencryption is Bool, so its presence alone turns encryption on.
            If GetParameterValue(SmtpSslEncryption) = "1" Then
                SmtpSslEncrypt = True
            End If

            ' The port text is converted with ConvertToInt; ValidateParameterValues is where it is
            ' checked to be numeric.
            sender = New SendMail(GetParameterValue(SmtpIpAddress), ConvertToInt(GetParameterValue(SmtpPortNumber)), GetParameterValue(SmtpUserId), GetParameterValue(SmtpPassword), GetParameterValue(SmtpDomain), SmtpSslEncrypt)
            ' Addresses are attached after construction, in the order from, to, cc, bcc.
            sender.AddEmailAddresses(GetParameterValue(SmtpFromAddress), GetParameterValue(SmtpToAddress), GetParameterValue(smtpCcAddress), GetParameterValue(smtpBccAddress))
        End If
        Return sender
    End Function

    '-----------------------------------------------------------------------------
    ' SetParameterValue
    '-----------------------------------------------------------------------------
    'Description:   This function sets the passed parameters with values from the 
    '               specified command line.
    'Parameters:    commandLine[Input]: the command line
    'Returns:       Nothing
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Sub SetParameterValues(ByVal commandLine As String)
        ' Fills each registered switch from the raw command line by asking CommandLineParser for
        ' it by name. Switches must be registered before this runs, and command-line text that
        ' matches no registered name is not examined. Switches not found keep whatever value they
        ' already held, initially "".
        Dim commandLineParser As New CommandLineParser
        Dim fieldFound As Integer = 0
        Dim value As String = ""
        Dim i As Integer = 0

        'Just do a sanity check on argument
        If commandLine Is Nothing Then
            ' A Nothing or empty command line is logged and leaves every value untouched. All
            ' switches then read as "", and only Required ones fail validation.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Null value(s) passed", 0, _errorInfo)
            Return
        End If

        If commandLine.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Sero length value(s) passed", 0, _errorInfo)
            Return
        End If

        ' Walks only the first _parameterCount entries, in registration order, so each switch is
        ' queried once per call.
        For i = 0 To (_parameterCount - 1)
            ' A return of 0 is treated as "found"; the returned text in value is read only in that
            ' case.
            fieldFound = commandLineParser.GetValueForParameter(commandLine, _parameters(i).Name, value)
            If (fieldFound = 0) Then
                ' A Bool switch stores "1" on presence, whatever text the parser returned with it,
                ' which is the only value Bool validation accepts.
                If (_parameters(i).Type = CommandLineParameterType.Bool) Then
                    _parameters(i).Value = "1"
                Else
                    ' Other types store the parser's text unchanged; checking it is left to
                    ' ValidateParameterValues.
                    _parameters(i).Value = value
                End If
            End If

        Next i
    End Sub

    '-----------------------------------------------------------------------------
    ' DisplayCommandLineInfo
    '-----------------------------------------------------------------------------
    'Description:   This procedure writes out help info to the console
    'Parameters:    
    'Returns:       Nothing
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Sub DisplayCommandLineInfo()
        ' Writes a help page to the console: utility name, version and description, then fixed
        ' sections for the canned groups that were added, in a set order, then every
        ' later-registered switch as utility specific. Each switch prints as its name, its wrapped
        ' description and, when it has permitted values, an options line. Any exception is
        ' swallowed, so output can stop part-way without a message.
        Dim i As Integer = 0
        Dim padRoutine As PadExtract
        Dim padChars As String = ""
        Dim index As Integer = 0
        ' descIndent 15 is passed to the description and option writers, while the names
        ' themselves are indented by the 5-wide padChars built below.
        Dim descIndent As Integer = 15

        Try
            'build up strings we are going to need
            padRoutine = New PadExtract
            padChars = padRoutine.PadString(" ", PadExtract.PaddingType.LeftJustifiedSpacePadded, 5)

            System.Console.WriteLine("Utility Name:")
            System.Console.WriteLine(padChars + _utilityName)
            System.Console.WriteLine("")
            System.Console.WriteLine("Utility Version:")
            System.Console.WriteLine(Concatenate(padChars, "v", _utilityVersion))
            System.Console.WriteLine("")
            System.Console.WriteLine("Utility Description:")
            System.Console.WriteLine(padChars + _utilityDescription)

            If _haveChangeProcessOwnerParameter Then
                System.Console.WriteLine("")
                System.Console.WriteLine("Command Line Parameters (Process owner):")
                System.Console.WriteLine("")

                ' Each lookup by name is guarded with index > -1, so a section prints only the
                ' switches that were actually registered.
                index = GetParameterIndex(ChangeProcessOwner)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

            End If

            ' One heading serves both the default and the source database groups.
            If _haveDatabaseParameters Or _haveSourceDatabaseParameters Then
                System.Console.WriteLine("")
                System.Console.WriteLine("Command Line Parameters (Database):")
                System.Console.WriteLine("")
            End If

            If _haveDatabaseParameters Then
                ' The registry switches come first in the help page although they were registered
                ' after the connection-string switch: the help order is fixed here and does not
                ' follow registration order.
                index = GetParameterIndex(UsePayRouterRegistry)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                ' The service-name entry is nested inside the archive-switch check, so it prints
                ' only when the archive switch exists; AddDatabaseParameters registers both
                ' together.
                index = GetParameterIndex(UsePayRouterArchiveRegistry)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                    index = GetParameterIndex(PayRouterServiceName)
                    If index > -1 Then
                        System.Console.WriteLine(padChars + _parameters(index).Name)
                        WriteDescriptionInfo(_parameters(index).Description, descIndent)
                        If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                    End If
                End If

                ' Provider entry; the options line lists the four provider strings because this
                ' switch has permitted values.
                index = GetParameterIndex(DatabaseProvider)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(ConnectionString)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SqlServiceIp)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SqlServicePort)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SqlServiceSalt)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(Datasource)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(Database)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(DbUserid)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(DbPassword)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(DbSchema)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(Trusted)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If
            End If

            ' Source group, listed under the shared Database heading in its own fixed order.
            If _haveSourceDatabaseParameters Then
                index = GetParameterIndex(SourceDatabaseProvider)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceConnectionString)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceSqlServiceIp)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceSqlServicePort)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceSqlServiceSalt)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceDatasource)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceDatabase)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceDbUserid)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceDbPassword)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceDbSchema)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SourceTrusted)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If
            End If

            ' Logging section, shown only when AddLoggingParameter ran.
            If _haveLogfileParameter Then
                System.Console.WriteLine("")
                System.Console.WriteLine("Command Line Parameters (Logging):")
                System.Console.WriteLine("")

                index = GetParameterIndex(LogFile)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(ObscureNumerics)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(LogLevel)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If
            End If


            ' SMTP section, shown only when AddEmailParameters ran, in the order the switches were
            ' registered.
            If _haveEmailParameters Then
                System.Console.WriteLine("")
                System.Console.WriteLine("Command Line Parameters (SMTP Email):")
                System.Console.WriteLine("")

                index = GetParameterIndex(SmtpIpAddress)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpPortNumber)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpUserId)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpPassword)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpDomain)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpSslEncryption)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpFromAddress)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(SmtpToAddress)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(smtpCcAddress)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If

                index = GetParameterIndex(smtpBccAddress)
                If index > -1 Then
                    System.Console.WriteLine(padChars + _parameters(index).Name)
                    WriteDescriptionInfo(_parameters(index).Description, descIndent)
                    If _parameters(index).PermittedValueCount > 0 Then WriteOptionInfo(index, descIndent)
                End If
            End If

            ' Sums the canned-group sizes to find where utility-specific switches start in
            ' _parameters. Example: database with registry switches, logging and help give 11 + 3
            ' + 3 + 1 = 18, so entries from index 18 to _parameterCount - 1 are listed. This
            ' relies on the canned groups being registered before the utility's own AddParameter
            ' calls.
            index = 0
            If _haveDatabaseParameters Then index += 11
            If _haveTransactionDatabaseParameters Then index += 11
            If _haveSourceDatabaseParameters Then index += 11
            If _haveLogfileParameter Then index += 3
            If _havePayRouterRegistryParameter Then index += 3
            If _haveTransactionPayRouterRegistryParameter Then index += 3
            If _haveHelpParameter Then index += 1
            If _haveChangeProcessOwnerParameter Then index += 1
            If _haveEmailParameters Then index += 10
            ' When nothing follows the counted canned entries, the utility-specific heading is
            ' left out.
            If (index < _parameterCount) Then
                System.Console.WriteLine("")
                System.Console.WriteLine("Command Line Parameters (Utility specific):")
                System.Console.WriteLine("")
                For i = index To (_parameterCount - 1)
                    System.Console.WriteLine(padChars + _parameters(i).Name)
                    WriteDescriptionInfo(_parameters(i).Description, descIndent)
                    If _parameters(i).PermittedValueCount > 0 Then WriteOptionInfo(i, descIndent)
                Next i
            End If

            ' Closing blank line, written only when nothing above threw.
            System.Console.WriteLine("")
        Catch ex As Exception
        End Try
    End Sub

    '-----------------------------------------------------------------------------
    ' GetParameterValue
    '-----------------------------------------------------------------------------
    'Description:   This function returns the value of the parameter specified.
    'Parameters:    parameter[Input]: the name of the parameter whose value is
    '               to be returned.
    'Returns:       String
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function GetParameterValue(ByVal parameter As String) As String
        ' Public lookup by exact switch name that returns the stored text in clear, sensitive or
        ' not. A Nothing, empty or unregistered name gives "", the same as a registered switch
        ' that was not on the command line.
        Dim parameterValue As String = ""
        Dim index As Integer = 0

        If parameter Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Null value(s) passed", 0, _errorInfo)
            Return ""
        End If

        If parameter.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Zero length value(s) passed", 0, _errorInfo)
            Return ""
        End If

        ' Goes through GetParameterIndex, so with duplicate names the first registration's value
        ' is returned.
        index = GetParameterIndex(parameter)
        If index > -1 Then
            parameterValue = _parameters((index)).Value
        End If

        Return parameterValue
    End Function

    '-----------------------------------------------------------------------------
    ' SetLogging
    '-----------------------------------------------------------------------------
    Public Sub SetLogging()

        ' Chooses the destination from _logFile: a non-empty path selects ToSpecificFile,
        ' otherwise output goes to the console. Severity and the obscure-numerics flag come from
        ' fields that LogUtilityStart sets, so calling this on its own uses the defaults: console,
        ' 31 and False.
        If _logFile.Length > 0 Then
            ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.ToSpecificFile, _logFile, True, _logFileSeverity, 26, True, _obscureNumerics, True, 0, True)
        Else
            ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.ToConsole, _logFile, True, _logFileSeverity, 0, True, _obscureNumerics, False, 0, False)
        End If

    End Sub

    '-----------------------------------------------------------------------------
    ' LogUtilityStart
    '-----------------------------------------------------------------------------
    Public Sub LogUtilityStart()
        ' Configures logging from the logging switches, then records the start of the run: one
        ' banner line, an optional process-owner line, and one 'name=value' line per registered
        ' switch in registration order. It must run after SetParameterValues, because it reads the
        ' stored values. Any exception is swallowed, which can leave logging partly set up without
        ' notice.
        Dim i As Integer = 0
        Dim padRoutine As PadExtract
        Dim maxParameterWidth As Integer = 0
        Dim logSeverity As Integer
        Try
            padRoutine = New PadExtract
            maxParameterWidth = GetMaximumParameterNameLength()
            ' A ConvertToInt result of 0 or below keeps the default 31. Example: '-loglevel 18'
            ' (0x2 + 0x10) keeps only error and exception entries.
            logSeverity = ConvertToInt(GetParameterValue(LogLevel))
            ' _logFile is overwritten on every call, so an absent -logfile sends SetLogging to the
            ' console even if an earlier call used a file.
            _logFile = GetLoggingParameterValue()
            If (logSeverity > 0) Then
                _logFileSeverity = logSeverity
            End If
            If (GetParameterValue(ObscureNumerics) = "1") Then _obscureNumerics = True
            ' Logging is initialised before the banner, so the STARTING line already goes to the
            ' chosen file or console.
            SetLogging()
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate("STARTING Utility=", _utilityName, ", Version=", _utilityVersion))
            If (_runProcessAsUser.Length > 0) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate("Successfully changed process owner to '", _runProcessAsUser, "'"))
            End If

            For i = 0 To _parameterCount - 1
                ' Bool switches show a fixed placeholder instead of "1" when present, and an empty
                ' right-hand side when absent.
                If _parameters(i).Type = CommandLineParameterType.Bool Then
                    If _parameters(i).Value = "1" Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate(padRoutine.PadString(_parameters(i).Name, PadExtract.PaddingType.LeftJustifiedSpacePadded, maxParameterWidth), "=", "<COMMAND LINE PARAMETER SPECIFIED>"))
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate(padRoutine.PadString(_parameters(i).Name, PadExtract.PaddingType.LeftJustifiedSpacePadded, maxParameterWidth), "="))
                    End If
                Else
                    ' Sensitive values are masked only when non-empty, so an absent password logs
                    ' as 'name=' and shows that none was supplied. Names are padded to
                    ' GetMaximumParameterNameLength so the '=' signs align.
                    If _parameters(i).Sensitive And _parameters(i).Value.Length > 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate(padRoutine.PadString(_parameters(i).Name, PadExtract.PaddingType.LeftJustifiedSpacePadded, maxParameterWidth), "=", "<SENSITIVE DATA>"))
                    Else
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate(padRoutine.PadString(_parameters(i).Name, PadExtract.PaddingType.LeftJustifiedSpacePadded, maxParameterWidth), "=", _parameters(i).Value))
                    End If
                End If
            Next i
        Catch ex As Exception
        End Try

    End Sub

    '-----------------------------------------------------------------------------
    ' LogUtilityEnd
    '-----------------------------------------------------------------------------
    Public Sub LogUtilityEnd()
        ' Writes the closing banner; 'ENDING' is followed by three spaces so it lines up with
        ' 'STARTING ' in the log. It uses whatever logging setup is in force, so it belongs after
        ' LogUtilityStart.
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, Concatenate("ENDING   Utility=", _utilityName, ", Version=", _utilityVersion))
    End Sub

    '-----------------------------------------------------------------------------
    ' ValidateParameterValues
    '-----------------------------------------------------------------------------
    'Description:   This function validates that the passed parameters ahve values
    '               that comply with the requirements.
    'Parameters:    None
    'Returns:       Long (0 = valid, 1 = not valid)
    'Throws:        No exceptions thrown
    '-----------------------------------------------------------------------------
    Public Function ValidateParameterValues() As Long
        ' Checks every registered switch and logs one exception entry per failure, carrying on
        ' past failures so a single run reports all of them. Returns 0 only when nothing failed,
        ' and 1 otherwise, including when an exception escapes the loop. Empty values are checked
        ' only against Required; a non-empty value is checked according to its type.
        Dim index As Integer = 0
        Dim SourceFileSystem As Zenvito.Library.Common.FileSystem
        Dim failedValidation As Boolean = False
        Dim returnValue As Long = 1

        Try
            SourceFileSystem = New Zenvito.Library.Common.FileSystem
            index = 0
            failedValidation = False
            returnValue = 1
            ' Visits each of the first _parameterCount entries exactly once, in registration
            ' order.
            Do Until index >= _parameterCount
                'ok let's just do a sanity check on the sensative stuff
                If _parameters(index).Required And _parameters(index).Value = "" Then
                    ' A Required switch with an empty value fails here. GetValue supplies the
                    ' message value, so it shows empty or the sensitive placeholder.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=" & GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Parameter must be specified."), 0, _errorInfo)
                    failedValidation = True
                Else
                    ' Optional switches left empty skip every type check, so a minimum length
                    ' above 0 is enforced only when a value is given.
                    If _parameters(index).Value <> "" Then
                        Select Case _parameters(index).Type
                            Case CommandLineParameterType.Bool
                                ' Bool passes only for "1", the value SetParameterValues stores
                                ' when the switch is present.
                                If _parameters(index).Value = "1" Then
                                Else
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Parameter value not valid."), 0, _errorInfo)
                                    failedValidation = True
                                End If
                            Case CommandLineParameterType.File
                                ' OrElse skips the file-system probe when existence is not
                                ' required, so with the flag False any non-empty path passes.
                                If Not _parameters(index).FileOrFolderMustExist OrElse SourceFileSystem.DoesFileExist(_parameters(index).Value) Then
                                Else
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] File does not exist."), 0, _errorInfo)
                                    failedValidation = True
                                End If
                            Case CommandLineParameterType.Folder
                                ' Folder follows the same rule as File, probing with
                                ' DoesFolderExist only when FileOrFolderMustExist is set.
                                If Not _parameters(index).FileOrFolderMustExist OrElse SourceFileSystem.DoesFolderExist(_parameters(index).Value) Then
                                Else
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Folder does not exist."), 0, _errorInfo)
                                    failedValidation = True
                                End If
                            Case CommandLineParameterType.Numeric
                                ' Numeric has three paths: permitted-only, where an exact match is
                                ' required; permitted-plus-rule, where a match passes at once and
                                ' anything else is checked for length, then IsNumeric; and
                                ' rule-only, which checks length, then IsNumeric. Example:
                                ' '-sqlserviceipportno 14a3' has length 4, inside 0 to 256, but
                                ' fails IsNumeric.
                                If _parameters(index).PermittedValueCount > 0 Then
                                    If _parameters(index).PermittedValuesOnly Then
                                        'ok permitted values only
                                        If Not IsAPermittedValue(index) Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", _parameters(index).Value, ", Requirements=", GetFieldRequirements(index), "] Value is not one of the permitted values."), 0, _errorInfo)
                                            failedValidation = True
                                        End If
                                    Else
                                        'not only the permitted, if its not one of the permitted values, then we need to
                                        'verify min and max length requirements anyway
                                        If Not IsAPermittedValue(index) Then
                                            'if its not a permitted value then just need to verify the length
                                            If _parameters(index).Value.Length < _parameters(index).MinLength Or _parameters(index).Value.Length > _parameters(index).MaxLength Then
                                                ' The length test runs first, so a value that is
                                                ' both too long and non-numeric reports only the
                                                ' length failure.
                                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=" + GetFieldRequirements(index), "] Length of value is not within min and max lengths."), 0, _errorInfo)
                                                failedValidation = True
                                            Else
                                                'ok the length is ok, so lets verify that its numeric only
                                                If Not TextUtils.IsNumeric(_parameters(index).Value) Then
                                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Value is not numeric."), 0, _errorInfo)
                                                    failedValidation = True
                                                End If
                                            End If
                                        End If
                                    End If
                                Else
                                    'no permitted values, so verify the length
                                    If _parameters(index).Value.Length < _parameters(index).MinLength Or _parameters(index).Value.Length > _parameters(index).MaxLength Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Length of value is not within min and max lengths."), 0, _errorInfo)
                                        failedValidation = True
                                    Else
                                        'ok the length is ok, so lets verify that its numeric only
                                        If Not TextUtils.IsNumeric(_parameters(index).Value) Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Value is not numeric."), 0, _errorInfo)
                                            failedValidation = True
                                        End If
                                    End If
                                End If
                            ' Text uses the same permitted-value logic as Numeric, without the
                            ' numeric test. Example: '-dbprovider mysql' matches none of the four
                            ' permitted strings and fails with the permitted-values message, whose
                            ' requirement text lists them.
                            Case CommandLineParameterType.Text
                                If _parameters(index).PermittedValueCount > 0 Then
                                    If _parameters(index).PermittedValuesOnly Then
                                        'ok permitted values only
                                        If Not IsAPermittedValue(index) Then
                                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Value is not one of the permitted values."), 0, _errorInfo)
                                            failedValidation = True
                                        End If
                                    Else
                                        'not only the permitted, if its not one of the permitted values, then we need to
                                        'verify min and max length requirements anyway
                                        If Not IsAPermittedValue(index) Then
                                            ' A value that matches a permitted entry skips the
                                            ' length limits entirely.
                                            If _parameters(index).Value.Length < _parameters(index).MinLength Or _parameters(index).Value.Length > _parameters(index).MaxLength Then
                                                'if its not a permitted value then just need to verify the length
                                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Length of value is not within min and max lengths."), 0, _errorInfo)
                                                failedValidation = True
                                            End If
                                        End If
                                    End If
                                Else
                                    'no permitted values, so just need to verify the length
                                    If _parameters(index).Value.Length < _parameters(index).MinLength Or _parameters(index).Value.Length > _parameters(index).MaxLength Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, Concatenate("[Parameter=", _parameters(index).Name, ", Value=", GetValue(index), ", Requirements=", GetFieldRequirements(index), "] Length of value is not within min and max lengths."), 0, _errorInfo)
                                        failedValidation = True
                                    End If
                                End If
                        End Select
                    End If
                End If

                'increment counter
                index += 1
            Loop

            ' returnValue stays 1 unless every switch passed, which gives the 0/1 result stated in
            ' the header.
            If Not failedValidation Then
                'ok the command line validated successfully, so do what we came here for.
                returnValue = 0
            End If

        Catch ex As Exception
            'ok, dont do anything, just exit with a status of 1
            ApplicationLog.LogException(ex, 0, _errorInfo)
            ' An exception anywhere in the loop is logged through LogException and reported as
            ' invalid; checks not yet made are skipped.
            returnValue = 1
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' While _errorInfo is Nothing, a new ErrorInfo is returned; otherwise the result of
    ''' _errorInfo.GetCopy() is returned, so callers do not receive the field itself.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return (New ErrorInfo)
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

#End Region

End Class
