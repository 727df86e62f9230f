Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports Xunit

' CertificateAction.exe runs as users start it, its libraries from the test's folder. Create runs
' a script of the test's own that makes the certificate with openssl; Install and UnInstall use
' Mono's machine store (a certificate of a unique name, removed again).
Public Class CertificateTests

    ''' <summary>
    ''' Runs CertificateAction.exe under mono from the test's output folder and returns its exit
    ''' code. It waits up to a minute, so a run that hangs fails the test instead of blocking it.
    ''' </summary>
    Private Shared Function Run(arguments As String) As Integer
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CertificateAction.exe") & """ " & arguments) With {.UseShellExecute = False}
        Using program As Process = Process.Start(start)
            Assert.True(program.WaitForExit(60000))
            Return program.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' Searches the local machine's personal store by subject name. The final False lets
    ''' certificates that would not validate count as installed too.
    ''' </summary>
    Private Shared Function Installed(name As String) As Boolean
        Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
        store.Open(OpenFlags.ReadOnly)
        Try
            Return store.Certificates.Find(X509FindType.FindBySubjectName, name, False).Count > 0
        Finally
            store.Close()
        End Try
    End Function

    <Fact>
    Public Sub CreatesInstallsAndUninstallsACertificateWithExitCodeZeroOnlyOnSuccess()
        ' The folder and the certificate name each carry a fresh GUID, so repeated runs do not
        ' collide in the temp folder or the machine store. The trailing separator is needed
        ' because the paths below are built by plain concatenation.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zt014-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Dim name As String = "zt014" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim script As String = folder & "makecert.sh"
        ' The script receives the certificate name, the PFX password and the folder as $1, $2 and
        ' $3, and writes name.key, name.crt and name.pfx into that folder. The pkcs12 step names
        ' the older 3DES and SHA1 algorithms explicitly.
        File.WriteAllText(script, "#!/bin/sh" & vbLf &
            "openssl req -x509 -newkey rsa:2048 -nodes -keyout ""$3$1.key"" -out ""$3$1.crt"" -days 1 -subj ""/CN=$1"" 2>/dev/null &&" & vbLf &
            "openssl pkcs12 -export -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1 -out ""$3$1.pfx"" -inkey ""$3$1.key"" -in ""$3$1.crt"" -passout ""pass:$2""" & vbLf)
        ' WriteAllText creates the script without an execute bit, so chmod must run before
        ' CertificateAction can start it.
        Process.Start("chmod", "+x """ & script & """").WaitForExit()
        Dim log As String = " -logfile """ & folder & "certificate.log"""

        Assert.Equal(0, Run("-action Create -scriptname """ & script & """ -certificatename " & name & " -pfxpassword secret1 -certificatefolder """ & folder & """ -os Linux" & log))
        Assert.True(File.Exists(folder & name & ".pfx"))
        ' The script may also be named within its folder.
        Assert.Equal(0, Run("-action Create -scriptfolder """ & folder & """ -scriptname makecert.sh -certificatename " & name & " -pfxpassword secret1 -certificatefolder """ & folder & """ -os Linux" & log))

        ' A wrong PFX password must give exit code 1 and leave nothing in the store.
        Assert.Equal(1, Run("-action Install -certificatename " & name & " -certificatefile " & name & ".pfx -certificatefolder """ & folder & """ -pfxpassword wrong" & log))
        Assert.False(Installed(name))
        Assert.Equal(0, Run("-action Install -certificatename " & name & " -certificatefile " & name & ".pfx -certificatefolder """ & folder & """ -pfxpassword secret1" & log))
        Assert.True(Installed(name))

        ' UnInstall finds the certificate by name alone; no file or folder switch is passed.
        Assert.Equal(0, Run("-action UnInstall -certificatename " & name & " -rootcertificatename root" & log))
        Assert.False(Installed(name))
    End Sub

End Class
