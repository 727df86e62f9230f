Imports System.Configuration
Imports System.ServiceProcess
Imports Zenvito.Library
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' The Guardian service. It loads GuardianConfig.xml from the drive named by the app.config
''' setting defaultdrive and serves the tills: IFSF over TCP through GuardianServer, or, when
''' CommonConfig.IntegrationType is OracleOPI, Oracle OPI over HTTP.
''' </summary>
Public Class GuardianService
    Inherits ServiceBase

    Private _guardianServer As GuardianServer.GuardianServer
    Private _opiProcessor As OracleOPI.OracleOPITransactionProcessor

    Public Sub New()
        ServiceName = "GuardianService"
    End Sub

    <MTAThread()>
    Public Shared Sub Main()
        ServiceBase.Run(New GuardianService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim guardianConfig As GuardianConfig = Nothing
        Dim drive As String = ConfigurationManager.AppSettings("defaultdrive")

        If GuardianConfigConstants.LoadGuardianConfig(guardianConfig, drive) <> 0 Then
            Throw New ApplicationException("GuardianConfig.xml could not be loaded from drive " & drive)
        End If
        ' GuardianServer reloads the configuration from this drive when it starts.
        guardianConfig.AdminConfig.DefaultDrive = drive

        If guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.OracleOPI Then
            _opiProcessor = New OracleOPI.OracleOPITransactionProcessor(guardianConfig)
            _opiProcessor.StartServer()
        Else
            _guardianServer = New GuardianServer.GuardianServer(guardianConfig)
            _guardianServer.StartTCPListener()
        End If
    End Sub

    Protected Overrides Sub OnStop()
        If _guardianServer IsNot Nothing Then _guardianServer.StopTCPListener()
        If _opiProcessor IsNot Nothing Then _opiProcessor.StopServer()
    End Sub

End Class
