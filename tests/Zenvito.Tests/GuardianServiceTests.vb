Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit
Imports Zenvito.Library.IfsfPacket

' The Guardian service (011) as its users start it: mono-service runs the exe, whose app.config
' names this test's drive folder. The service's assemblies are this build's (MONO_PATH).
Public Class GuardianServiceTests
    Implements IDisposable

    Private ReadOnly _till As New GuardianTill()
    Private ReadOnly _lock As String = Path.Combine(_till.Drive, "service.lock")

    ''' <summary>
    ''' Copies the service exe into the till's drive folder, next to a config whose defaultdrive
    ''' setting names that folder. It then runs the exe under mono-service, with that folder as
    ''' working directory and the lock file path as an argument. The wait covers only the launcher
    ''' process, so whether the service accepts connections is checked afterwards with Listening.
    ''' </summary>
    Private Sub StartService()
        File.Copy(Path.Combine(GuardianTill.Bin, "ZenvitoServiceGuardian.exe"), Path.Combine(_till.Drive, "ZenvitoServiceGuardian.exe"), True)
        File.WriteAllText(Path.Combine(_till.Drive, "ZenvitoServiceGuardian.exe.config"),
            "<configuration><appSettings><add key=""defaultdrive"" value=""" & _till.Drive & """ /></appSettings></configuration>")
        Dim start As New ProcessStartInfo("mono-service", "-d:" & _till.Drive & " -l:" & _lock & " " & Path.Combine(_till.Drive, "ZenvitoServiceGuardian.exe")) With {.UseShellExecute = False}
        start.EnvironmentVariables("MONO_PATH") = GuardianTill.Bin
        Process.Start(start).WaitForExit()
    End Sub

    Private Sub StopService()
        ' With no lock file there is nothing to stop, so Dispose can call this safely after the
        ' test has already stopped the service.
        If File.Exists(_lock) Then
            ' The lock file holds the service's process id, which kill receives as its argument.
            Process.Start("kill", File.ReadAllText(_lock).Trim()).WaitForExit()
            Dim deadline As Date = Now.AddSeconds(20)
            ' Waits up to 20 seconds for the lock file to disappear, so a later StartService with
            ' the same lock path begins from a stopped service.
            While File.Exists(_lock) AndAlso Now < deadline
                Threading.Thread.Sleep(200)
            End While
        End If
    End Sub

    ''' <summary>Waits until the service answers connections on the port.</summary>
    Private Shared Function Listening(port As Integer) As Boolean
        ' Tries to connect every 300 ms for up to 30 seconds. A refused connection raises
        ' SocketException and is retried. The first connection that opens is closed at once by the
        ' Using block and gives True.
        Dim deadline As Date = Now.AddSeconds(30)
        While Now < deadline
            Try
                Using client As New TcpClient("127.0.0.1", port)
                    Return True
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(300)
            End Try
        End While
        Return False
    End Function

    ''' <summary>
    ''' Stops any service still running before the till is disposed, so a failing test leaves no
    ''' process behind.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopService()
        _till.Dispose()
    End Sub

    <Fact>
    Public Sub ServiceServesIfsfOrOpiByIntegrationTypeAndStops()
        StartService()
        Assert.True(Listening(_till.ServerPort))
        Dim response As CardServiceResponse = _till.Card(CardRequestType.Purchase, 12.5D)
        Assert.Equal(RequestResultType.Success, response.OverallResult)
        Assert.Equal("123456", response.Tender.Authorization.ApprovalCode)
        StopService()
        ' After the stop, the IFSF port must refuse new connections.
        Assert.Throws(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", _till.ServerPort).Close())

        ' For the second run, the integration type and an HTTP prefix on a free port are changed
        ' in the config, so the same exe serves the other protocol. The response must echo the
        ' request's sequence number.
        Dim opiPort As Integer = GuardianTill.FreePort()
        _till.SetConfig("CommonConfig/IntegrationType", "OracleOPI", "ServerConfig/Prefix", "http://127.0.0.1:" & opiPort & "/")
        StartService()
        Assert.True(Listening(opiPort))
        Using client As New WebClient()
            Assert.Contains("<SequenceNo>000001</SequenceNo>", client.UploadString("http://127.0.0.1:" & opiPort & "/",
                "<TransactionRequest><SequenceNo>000001</SequenceNo><TransType>01</TransType><TransAmount>100</TransAmount></TransactionRequest>"))
        End Using
    End Sub

End Class
