' Command-line tool that creates, installs, uninstalls, binds or unbinds an SSL certificate, as
' chosen by the -action value. Main registers the options with CommandLineUtility, parses the raw
' process command line, validates it and dispatches to one private function per action. Each of
' those functions returns 0 on success and 1 otherwise. Lookups use the local machine personal
' store by subject name, creation runs an external script, and port binding runs httpcfg.exe or
' netsh.exe. The process exit code starts at 1 and only a successful action sets it to 0, so
' callers can test the exit code.
Imports Zenvito.Library.Commandline
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.TextUtils
Imports Zenvito.Library.Common.FileSystem
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Reflection
Module CertificateAction
    ''' <summary>
    ''' Option names as they appear on the command line; each action function gets its inputs
    ''' through GetParameterValue with these names.
    ''' </summary>
    Const commandlineCertificateAction As String = "-action"
    Const commandlineCertificateFolder As String = "-certificatefolder"
    Const commandlineCertificateFile As String = "-certificatefile"
    Const commandlineRootCertificateName As String = "-rootcertificatename"
    Const commandlineCertificateName As String = "-certificatename"
    Const commandlineScriptFolder As String = "-scriptfolder"
    Const commandlineScriptName As String = "-scriptname"
    Const commandlinePortNumber As String = "-port"
    Const commandlineOS As String = "-os"
    Const commandlinePfxPassword As String = "-pfxpassword"
    ''' <summary>
    ''' Accepted -action values, compared by Select Case in Main; a value matching none of them runs
    ''' no action and leaves the exit code at 1.
    ''' </summary>
    Const actionCreate As String = "Create"
    Const actionInstall As String = "Install"
    Const actionUninstall As String = "UnInstall"
    Const actionbind As String = "bind"
    Const actionUnbind As String = "Unbind"

    Public Sub Main(ByVal args() As String)
        Dim util As New CommandLineUtility("CertificateAction.exe", "Create and Install Self signed Certificate", Assembly.GetExecutingAssembly.GetName.Version.ToString)

        Dim actions(0) As String

        Dim unHandledError As New ErrorInfo
        Try
            ' 1 is the failure value in place if the run ends in the Catch below or the action
            ' fails. Each action's success branch sets it to 0.
            Environment.ExitCode = 1
            util.AddLoggingParameter()
            util.AddHelpParameter()

            ' Five action names, and this same array is passed to every AddParameter call below.
            ReDim actions(4)
            actions(0) = actionCreate
            actions(1) = actionInstall
            actions(2) = actionUninstall
            actions(3) = actionUnbind
            actions(4) = actionbind


            ' This is the only registration with True as its third argument; the other values are
            ' checked for emptiness inside the action function that uses them, which then returns
            ' 1.
            util.AddParameter(commandlineCertificateAction, CommandLineUtility.CommandLineParameterType.STRING, True, "Certificate Action", 0, 0, False, False, actions, 5, True)
            util.AddParameter(commandlineCertificateFolder, CommandLineUtility.CommandLineParameterType.FOLDER, False, "Folder to store certificates", 1, 512, True, False, actions, 0, False)
            util.AddParameter(commandlineCertificateFile, CommandLineUtility.CommandLineParameterType.STRING, False, "Certificate file", 1, 512, True, False, actions, 0, False)
            util.AddParameter(commandlineRootCertificateName, CommandLineUtility.CommandLineParameterType.STRING, False, "Root Certificate Common Name", 1, 512, False, False, actions, 0, False)
            util.AddParameter(commandlineCertificateName, CommandLineUtility.CommandLineParameterType.STRING, False, "Certificate Common Name", 1, 512, False, False, actions, 0, False)
            util.AddParameter(commandlinePortNumber, CommandLineUtility.CommandLineParameterType.STRING, False, "Http Listener Port", 1, 5, False, False, actions, 0, False)
            util.AddParameter(commandlineScriptFolder, CommandLineUtility.CommandLineParameterType.FOLDER, False, "Scripts Folder", 1, 512, True, False, actions, 0, False)
            util.AddParameter(commandlineScriptName, CommandLineUtility.CommandLineParameterType.STRING, False, "Scripts Name", 1, 512, False, False, actions, 0, False)
            util.AddParameter(commandlineOS, CommandLineUtility.CommandLineParameterType.STRING, False, "Operating System", 1, 6, False, False, actions, 0, False)
            util.AddParameter(commandlinePfxPassword, CommandLineUtility.CommandLineParameterType.STRING, False, "PFX Password", 1, 10, False, False, actions, 0, False)

            ' Values are parsed from Environment.CommandLine, the whole raw command line, not from
            ' args; args is used only to detect an empty invocation below.
            util.SetParameterValues(Environment.CommandLine)

            ' Or evaluates both sides; with no arguments at all, or with help requested, usage is
            ' shown, no action runs and the exit code stays 1.
            If util.IsHelpSpecified() Or args.Length = 0 Then
                util.DisplayCommandLineInfo()
            Else
                util.LogUtilityStart()


                ' When validation returns nonzero, no action runs and the exit code stays 1.
                If util.ValidateParameterValues() = 0 Then
                    Dim certificateAction As String = util.GetParameterValue(commandlineCertificateAction)

                    Select Case certificateAction
                        Case actionUninstall
                            If UnInstallCertificates(util.GetParameterValue(commandlineRootCertificateName), util.GetParameterValue(commandlineCertificateName)) = 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificates Uninstalled Successfully.")
                                Environment.ExitCode = 0
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Uninstallation of certificates failed.")
                            End If
                        Case actionCreate
                            ' The script path is script folder combined with script name, so
                            ' -scriptfolder C:\Scripts and -scriptname make.bat give
                            ' C:\Scripts\make.bat, which must exist or creation fails.
                            If CreateSelfSignedCertificate(System.IO.Path.Combine(util.GetParameterValue(commandlineScriptFolder), util.GetParameterValue(commandlineScriptName)), ParsePath(util.GetParameterValue(commandlineCertificateFolder), OS.Windows), util.GetParameterValue(commandlineCertificateName), util.GetParameterValue(commandlineOS), util.GetParameterValue(commandlinePfxPassword)) = 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificates created Successfully.")
                                Environment.ExitCode = 0
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Creation of certificates failed.")
                            End If
                        Case actionInstall
                            ' The file passed on is the parsed certificate folder joined with
                            ' -certificatefile through Concatenate rather than Path.Combine.
                            If InstallCertificates(util.GetParameterValue(commandlineCertificateName), Concatenate(ParsePath(util.GetParameterValue(commandlineCertificateFolder), OS.Windows), util.GetParameterValue(commandlineCertificateFile)), util.GetParameterValue(commandlinePfxPassword)) = 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificate installed Successfully.")
                                Environment.ExitCode = 0
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Installation of certificate failed.")
                            End If
                        Case actionUnbind
                            ' Unbinding reads only the port and OS; no certificate name is needed.
                            If UnbindCertificate(util.GetParameterValue(commandlinePortNumber), util.GetParameterValue(commandlineOS)) = 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificate Unbound from port Successfully.")
                                Environment.ExitCode = 0
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Unbinding of certificate from port failed.")
                            End If
                        Case actionbind
                            If BindCertificate(util.GetParameterValue(commandlineCertificateName), util.GetParameterValue(commandlinePortNumber), util.GetParameterValue(commandlineOS)) = 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificate bound to port Successfully.")
                                Environment.ExitCode = 0
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Binding of certificate to port failed.")
                            End If
                    End Select

                End If
            End If

            ' Logged on both the normal and the exception path, so every run records its final
            ' code.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, Concatenate("Utility ExitCode=", CStr(Environment.ExitCode)))
            util.LogUtilityEnd()

        Catch ex As Exception
            ' The exit code is not reset here: it is 1 unless an action had already succeeded and
            ' the exception came afterwards, during logging, in which case it stays 0.
            ApplicationLog.LogException(ex, 0, unHandledError)
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, Concatenate("Utility ExitCode=", CStr(Environment.ExitCode)))
            util.LogUtilityEnd()
        End Try
    End Sub

    ''' <summary>
    ''' Runs the external creation script with four positional arguments and returns 0 only if the
    ''' run reports 0; what the script writes and where is decided by the script, and nothing on
    ''' disk is checked afterwards.
    ''' </summary>
    Private Function CreateSelfSignedCertificate(ByVal scriptFile As String, ByVal certificateFolder As String, ByVal certificateName As String, ByVal os As String, ByVal pfxPassword As String) As Integer
        Dim returnValue As Integer = 1

        Dim fsHelper As New Zenvito.Library.Common.FileSystem

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, scriptFile)
        ' In VB a Nothing string compares equal to an empty string, so missing and empty values
        ' are both rejected; os is not checked and may be passed empty.
        If scriptFile = "" Or certificateFolder = "" Or certificateName = "" Or pfxPassword = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_ERROR, "Null value(s) passed", 0, New ErrorInfo)
            Return returnValue
        End If


        ' Checked before launching, so a wrong folder or name is reported as a missing script
        ' rather than as a failed run.
        If Not (fsHelper.DoesFileExist(scriptFile)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_ERROR, "Script File " & scriptFile & "does not exist ", 0, New ErrorInfo)
            Return returnValue
        End If

        Dim createUtility As New Zenvito.Library.Commandline.RunCommandLineUtility(scriptFile, True, False)

        ' The order of these AddParameter calls fixes the positions the script receives: name,
        ' password, folder, OS; reordering them would hand the script values in the wrong slots.
        createUtility.AddParameter(certificateName)
        createUtility.AddParameter(pfxPassword)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, certificateFolder)

        createUtility.AddParameter(certificateFolder)
        createUtility.AddParameter(os)

        If createUtility.RunUtility() = 0 Then
            returnValue = 0
        End If


        Return returnValue
    End Function

    ''' <summary>
    ''' Removes the first certificate in the local machine personal store whose subject name matches
    ''' certificateName, and returns 0 even when none matches, so repeated uninstalls succeed. Both
    ''' names must be non-empty to pass the input check.
    ''' </summary>
    Private Function UnInstallCertificates(ByVal rootCertificateName As String, ByVal certificateName As String) As Integer
        Dim returnValue As Integer = 1
        Dim certificate As X509Certificate2

        Dim certificateStore As X509Store
        Dim rootCertificateStore As X509Store

        certificateStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)
        rootCertificateStore = New X509Store(StoreName.Root, StoreLocation.LocalMachine)

        If rootCertificateName = "" Or certificateName = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_ERROR, "Null value(s) passed", 0, New ErrorInfo)
            Return returnValue
        End If


        Try

            'open certificate store for reading and writing
            certificateStore.Open(OpenFlags.ReadWrite)


            'find the certificate.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, "Locating certificate " & certificateName)


            ' FindBySubjectName matches when the name occurs anywhere within the subject, and
            ' validOnly False includes expired or untrusted certificates, so several can match;
            ' only the first is removed and the rest stay installed.
            If certificateStore.Certificates.Find(X509FindType.FindBySubjectName, certificateName, False).Count > 0 Then
                certificate = certificateStore.Certificates.Find(X509FindType.FindBySubjectName, certificateName, False).OfType(Of X509Certificate2)().FirstOrDefault()
                certificateStore.Remove(certificate)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, "Certificate " & certificateName & " Not found in Certificate Store ")
            End If


            'Though ideally this is where we will be if the certificate is installed.
            returnValue = 0
        Catch ex As Exception

            ' Errors such as opening the LocalMachine store for writing without administrator
            ' rights land here and leave the result at 1.
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        Finally
            'close certificate store
            certificateStore.Close()
            rootCertificateStore.Close()
        End Try


        Return returnValue
    End Function

    ''' <summary>
    ''' Imports a PFX file into the local machine personal store unless a certificate with a
    ''' matching subject name is already there; in that case the file is never opened and the result
    ''' is still 0.
    ''' </summary>
    Private Function InstallCertificates(ByVal certificateName As String, ByVal certificateFile As String, ByVal pfxPassword As String) As Integer
        Dim returnValue As Integer = 1
        Dim certificate As X509Certificate2
        Dim certificateStore As X509Store

        certificateStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)

        If certificateName = "" Or certificateFile = "" Or pfxPassword = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_ERROR, "Null value(s) passed", 0, New ErrorInfo)
            Return returnValue
        End If

        Try

            'open certificate store for reading and writing
            certificateStore.Open(OpenFlags.ReadWrite)

            ' Because the match is by subject-name substring, an existing certificate whose
            ' subject merely contains certificateName also counts as installed.
            If certificateStore.Certificates.Find(X509FindType.FindBySubjectName, certificateName, False).Count > 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificate " & certificateName & " already Installed ")
            Else

                ' MachineKeySet puts the private key in the machine key store to suit the
                ' LocalMachine store, PersistKeySet keeps it after this object is gone, and
                ' Exportable allows later export. A wrong password or unreadable file throws here
                ' and ends with result 1.
                certificate = New X509Certificate2(certificateFile, pfxPassword, X509KeyStorageFlags.Exportable Or X509KeyStorageFlags.MachineKeySet Or X509KeyStorageFlags.PersistKeySet)

                certificateStore.Add(certificate)
            End If

            ' Reached both after a fresh import and when the certificate was already present.
            returnValue = 0


        Catch ex As Exception

            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        Finally
            'close certificate store
            certificateStore.Close()
        End Try

        Return returnValue
    End Function

    ''' <summary>
    ''' Takes the thumbprint of the first certificate whose subject matches and registers it for SSL
    ''' on the given port for all IPv4 addresses using an external tool. Returns 0 only when the
    ''' certificate is found and the tool run returns 0; a missing certificate gives 1.
    ''' </summary>
    Private Function BindCertificate(ByVal certificateName As String, ByVal portNumber As String, ByVal os As String) As Integer
        Dim returnValue As Integer = 1
        Dim certificate As X509Certificate2
        Dim certificateStore As X509Store

        certificateStore = New X509Store(StoreName.My, StoreLocation.LocalMachine)
        Dim thumbprint As String = ""

        If certificateName = "" Or portNumber = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_ERROR, "Null value(s) passed", 0, New ErrorInfo)
            Return returnValue
        End If

        Try

            'open certificate store for reading and writing
            certificateStore.Open(OpenFlags.ReadWrite)


            If certificateStore.Certificates.Find(X509FindType.FindBySubjectName, certificateName, False).Count > 0 Then

                ' The first match is used even when several certificates match the name, so the
                ' bound certificate depends on store order.
                certificate = certificateStore.Certificates.Find(X509FindType.FindBySubjectName, certificateName, False).OfType(Of X509Certificate2)().FirstOrDefault()
                thumbprint = certificate.Thumbprint

                Dim bindUtility As RunCommandLineUtility


                ' Only the exact value XP selects httpcfg.exe; any other OS value, including
                ' empty, uses netsh.exe.
                If os = "XP" Then
                    bindUtility = New RunCommandLineUtility("httpcfg.exe", True, True)
                    bindUtility.AddParameter("set ssl -i")
                    bindUtility.AddParameter(Concatenate("0.0.0.0:", portNumber))
                    bindUtility.AddParameter(Concatenate("-h ", thumbprint))
                Else
                    bindUtility = New RunCommandLineUtility("netsh.exe", True, True)
                    bindUtility.AddParameter("http add sslcert")
                    bindUtility.AddParameter(Concatenate("ipport=0.0.0.0:", portNumber))
                    ' netsh requires an application GUID with each binding; this fixed one is
                    ' passed on every bind.
                    bindUtility.AddParameter("appid={924cbe6a-ebb1-428e-a307-4e0f63bde831}")
                    ' Thumbprint is the certificate's SHA-1 hash as a hex string, the form
                    ' certhash takes.
                    bindUtility.AddParameter(Concatenate("certhash=", thumbprint))
                End If

                ' The result follows only the status RunUtility returns for the tool run.
                If bindUtility.RunUtility() = 0 Then
                    returnValue = 0
                End If
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_INFO, " Certificate " & certificateName & " Not found ")
            End If


        Catch ex As Exception

            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        Finally
            'close certificate store
            certificateStore.Close()
        End Try


        Return returnValue
    End Function

    Private Function UnbindCertificate(ByVal portNumber As String, ByVal os As String) As Integer
        Dim returnValue As Integer = 1

        If portNumber = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.E_ERROR, "Null value(s) passed", 0, New ErrorInfo)
            Return returnValue
        End If

        Try
            Dim unbindUtility As RunCommandLineUtility


            ' Deletion is keyed only by address and port, so whatever certificate is bound there
            ' is released, whichever name it has.
            If os = "XP" Then
                unbindUtility = New RunCommandLineUtility("httpcfg.exe", True, True)
                unbindUtility.AddParameter("delete ssl -i")
                unbindUtility.AddParameter(Concatenate("0.0.0.0:", portNumber))
            Else
                unbindUtility = New RunCommandLineUtility("netsh.exe", True, True)
                unbindUtility.AddParameter("http delete sslcert")
                unbindUtility.AddParameter(Concatenate("ipport=0.0.0.0:", portNumber))
            End If

            If unbindUtility.RunUtility() = 0 Then
                returnValue = 0
            End If

        Catch ex As Exception

            ' Any exception from building or running the tool leaves the result at 1.
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try
        Return returnValue
    End Function

End Module
