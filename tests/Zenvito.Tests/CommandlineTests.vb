Imports System.IO
Imports Microsoft.Win32
Imports Xunit
Imports Zenvito.Library.Commandline
Imports Zenvito.Library.Database
Imports ParmType = Zenvito.Library.Commandline.CommandLineUtility.CommandLineParameterType

Public Class CommandlineTests

    ''' <summary>
    ''' Builds a utility with a single -value switch governed by the given rules, parses the command
    ''' line and returns the validation result. The cases below show 0 when every rule holds and 1
    ''' otherwise.
    ''' </summary>
    Private Shared Function Validate(type As ParmType, required As Boolean, minLength As Integer, maxLength As Integer, mustExist As Boolean,
                                     permitted() As String, permittedOnly As Boolean, commandLine As String) As Long
        Dim utility As New CommandLineUtility("Tool", "A tool", "1.0")
        ' The number of permitted values is passed as permitted.Length, so the array and its count
        ' always agree.
        utility.AddParameter("-value", type, required, "The value", minLength, maxLength, mustExist, False, permitted, permitted.Length, permittedOnly)
        utility.SetParameterValues(commandLine)
        Return utility.ValidateParameterValues()
    End Function

    <Fact>
    Public Sub SwitchesTakeTheFollowingWordAndBoolSwitchesArePresentOrAbsent()
        Dim utility As New CommandLineUtility("ZonCopyFiles", "Copies files", "1.0")
        utility.AddHelpParameter()
        utility.AddLoggingParameter()
        utility.AddParameter("-fromdir", ParmType.DIRECTORY_PATH, True, "From", 1, 512, False, False, New String() {}, 0, False)
        utility.AddParameter("-filetype", ParmType.NUMBER, True, "Type", 1, 2, False, False, New String() {}, 0, False)
        ' Switch names match regardless of case, since -FromDir fills -fromdir. A quoted value
        ' keeps its embedded space.
        utility.SetParameterValues("""/usr/bin/ZonCopyFiles.exe"" -FromDir ""/tmp/a b"" -filetype 12 -obscurenumerics -logfile")
        Assert.Equal("/tmp/a b", utility.GetParameterValue("-fromdir"))
        Assert.Equal("12", utility.GetParameterValue("-filetype"))
        ' -obscurenumerics is not added in this test, so it comes from one of the two helper
        ' calls. Being present, it reads "1". -logfile is last on the line with no word after it,
        ' so it reads as empty.
        Assert.Equal("1", utility.GetParameterValue("-obscurenumerics"))
        Assert.Equal("", utility.GetParameterValue("-logfile"))
        Assert.False(utility.IsHelpSpecified())
        ' Validation passes even though -filetype 12 uses its full two-character maximum.
        Assert.Equal(0, utility.ValidateParameterValues())
    End Sub

    <Fact>
    Public Sub ValidationChecksRequiredLengthNumbersPermittedValuesAndFolders()
        Dim none() As String = New String() {}
        Dim actions() As String = New String() {"Create", "Install"}
        ' A required switch that is absent gives 1. abcde exceeds the maximum length of 4 while
        ' abcd passes, and 12a is rejected as a number.
        Assert.Equal(1, Validate(ParmType.STRING, True, 0, 10, False, none, False, "tool -other x"))
        Assert.Equal(1, Validate(ParmType.STRING, False, 2, 4, False, none, False, "tool -value abcde"))
        Assert.Equal(0, Validate(ParmType.STRING, False, 2, 4, False, none, False, "tool -value abcd"))
        Assert.Equal(1, Validate(ParmType.NUMBER, False, 1, 4, False, none, False, "tool -value 12a"))
        ' With permittedOnly set, the match is case-sensitive: Install passes and install fails. A
        ' maximum length of 0 does not reject the seven-letter value.
        Assert.Equal(0, Validate(ParmType.STRING, True, 0, 0, False, actions, True, "tool -value Install"))
        Assert.Equal(1, Validate(ParmType.STRING, True, 0, 0, False, actions, True, "tool -value install"))
        ' With mustExist set, the existing temp folder passes, while a path under a fresh GUID
        ' that was never created fails.
        Assert.Equal(0, Validate(ParmType.DIRECTORY_PATH, True, 1, 512, True, none, False, "tool -value " & Path.GetTempPath()))
        Assert.Equal(1, Validate(ParmType.Path, True, 1, 512, True, none, False, "tool -value " & Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))))
    End Sub

    <Fact>
    Public Sub UsageTextListsTheUtilityAndItsSwitches()
        Dim utility As New CommandLineUtility("CertificateAction", "Certificate actions", "2.1")
        utility.AddHelpParameter()
        utility.AddParameter("-action", ParmType.STRING, True, "Certificate Action", 0, 0, False, False, New String() {"Create", "Install"}, 2, True)
        Dim output As New StringWriter()
        Dim original As TextWriter = Console.Out
        ' The usage text goes to Console.Out, so the test captures it by swapping the writer and
        ' restores the original in Finally.
        Console.SetOut(output)
        Try
            utility.DisplayCommandLineInfo()
        Finally
            Console.SetOut(original)
        End Try
        Dim text As String = output.ToString()
        ' The expected text indents each level by five more spaces (5, 10, then 15) and joins
        ' permitted values with OR.
        Assert.Contains("     CertificateAction", text)
        Assert.Contains("     v2.1", text)
        Assert.Contains("     -action", text)
        Assert.Contains("          <Certificate Action>", text)
        Assert.Contains("               <Options: Create OR Install>", text)
    End Sub

    <Fact>
    Public Sub DatabaseSwitchesBuildAConnectionInfoThatConnects()
        Dim utility As New CommandLineUtility("Tool", "A tool", "1.0")
        utility.AddDatabaseParameters(True)
        utility.SetParameterValues("tool -dbprovider odbc -datasource payrouter -dbuserid zenvito -dbpassword zenvito")
        Assert.Equal(0, utility.ValidateParameterValues())
        Dim db As New DatabaseAccessor(utility.GetDatabaseConnectionInfo(), False)
        ' The ODBC switches produce connection info that DatabaseAccessor can open directly.
        Assert.Equal(0, db.Connect())
        db.Disconnect()

        Dim service As New CommandLineUtility("Tool", "A tool", "1.0")
        service.AddDatabaseParameters(False)
        service.SetParameterValues("tool -dbprovider sqlservice -sqlserviceipaddress 127.0.0.1 -sqlserviceipportno 5000 -sqlservicesalt s -database prdb")
        Dim info As DatabaseConnectionInfo = service.GetDatabaseConnectionInfo()
        Assert.Equal(DatabaseAccessor.Provider.SqlService, info.DatabaseProvider)
        ' For the sqlservice provider, the connection string is built from the address, port and
        ' salt switches. A read timeout of 60000 appears even though no switch gave one.
        Assert.StartsWith("IPADDRESS=127.0.0.1;PORTNUMBER=5000;READTIMEOUT=60000;SALT=s;", info.ConnectionString)

        Dim unknown As New CommandLineUtility("Tool", "A tool", "1.0")
        unknown.AddDatabaseParameters(False)
        unknown.SetParameterValues("tool -dbprovider mysql")
        ' An unsupported provider fails validation and yields Nothing for the connection info.
        Assert.Equal(1, unknown.ValidateParameterValues())
        Assert.Null(unknown.GetDatabaseConnectionInfo())
    End Sub

    ' Each database's archive switch takes the service name given with that database's own switch.
    <Fact>
    Public Sub ArchiveRegistrySwitchesReadTheirOwnServiceName()
        Dim service As String = "zt" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' Creates a uniquely named service key holding the archive provider and connection string.
        ' The Finally block deletes the whole key tree, so the entry is removed even when an
        ' assertion fails.
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Services\" & service & "\Parameters")
            key.SetValue("archivedbprovider", "odbc")
            key.SetValue("archivedbconnectionstring", "DSN=payrouter")
        End Using
        Try
            Dim transaction As New CommandLineUtility("Tool", "A tool", "1.0")
            transaction.AddTransactionDatabaseParameters(True)
            transaction.SetParameterValues("tool -usetransactionpayrouterarchiveregistry -transactionpayrouterservicename " & service)
            ' The ?. operator keeps a Nothing result from throwing, so missing connection info
            ' shows up as a failed comparison instead of an exception.
            Assert.Equal("DSN=payrouter", transaction.GetTransactionDatabaseConnectionInfo()?.ConnectionString)

            Dim apm As New CommandLineUtility("Tool", "A tool", "1.0")
            apm.AddAPMDatabaseParameters(True)
            apm.SetParameterValues("tool -useapmpayrouterarchiveregistry -apmpayrouterservicename " & service)
            ' The APM switches must read the same service key through their own service-name
            ' switch, independently of the transaction switches.
            Assert.Equal("DSN=payrouter", apm.GetAPMDatabaseConnectionInfo()?.ConnectionString)
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SYSTEM\CurrentControlSet\Services\" & service)
        End Try
    End Sub

End Class
