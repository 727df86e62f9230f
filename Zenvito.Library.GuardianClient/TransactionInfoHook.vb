' Looks up one stored transaction by reference and returns it in the COM-facing TransactionInfo
' form. Process loads the Guardian configuration from the drive given at construction and starts
' file logging. It then fills a reused internal record with three lookup keys, runs a
' TransactionLookup on it and, on success, converts the result for the caller.
Imports Zenvito.Library.GuardianConfiguration
Public Class TransactionInfoHook

    ''' <summary>
    ''' One internal record is created per hook and reused by every Process call. Only the three key
    ''' fields are assigned here; other values from an earlier call are not cleared.
    ''' </summary>
    Dim _internalTransactionInfo As New Zenvito.Library.TransactionData.TransactionInfo
    ''' <summary>
    ''' The drive of the Guardian configuration, as the other hooks take it; empty means C:\.
    ''' </summary>
    Private _drive As String = ""

    Public Sub New()
    End Sub

    Public Sub New(drive As String)
        _drive = drive
    End Sub

    Public Function Process(transactionReference As Integer, ByRef transactionInfo As TransactionInfo, transactionRRN As String, clientTransactionReference As String) As Boolean
        Dim returnValue As Boolean = False
        Try
            ' The output is replaced with a fresh empty object first, so after a failed lookup or
            ' an exception the caller gets empty data and False, never the object it passed in.
            transactionInfo = New TransactionInfo
            Dim configDir As String = _drive
            Dim config As New GuardianConfig
            GuardianConfigConstants.LoadGuardianConfig(config, configDir)
            ' Cloud-hosted setups log to the server log location and file name; every other
            ' integration type logs to the client's.
            If config.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.CloudHosted Then
                Zenvito.Library.Common.ApplicationLog.InitialiseLogging(Zenvito.Library.Common.ApplicationLog.LogOutputType.File, Zenvito.Library.Common.FileSystem.ParsePath(config.ServerConfig.LogFileLocation, Zenvito.Library.Common.FileSystem.OS.EntireSystem) & config.ServerConfig.LogFileName)
            Else
                Zenvito.Library.Common.ApplicationLog.InitialiseLogging(Zenvito.Library.Common.ApplicationLog.LogOutputType.File, Zenvito.Library.Common.FileSystem.ParsePath(config.ClientConfig.LogFileLocation, Zenvito.Library.Common.FileSystem.OS.EntireSystem) & config.ClientConfig.LogFileName)
            End If
            Dim tLookup As New Zenvito.Library.GuardianServer.TransactionLookup(config)
            _internalTransactionInfo.TransactionReference = transactionReference
            _internalTransactionInfo.MerchantReferenceNumber = transactionRRN
            _internalTransactionInfo.CloudClientTransactionReferenceGuid = clientTransactionReference
            If tLookup.ProcessRequest(_internalTransactionInfo) = Zenvito.Library.GuardianServer.RetCodes.RET_CODE_OK Then
                transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
                returnValue = True
            End If
        Catch ex As Exception
            ' Exceptions are logged and swallowed, so the caller sees only the False return.
            Zenvito.Library.Common.ApplicationLog.LogException(ex, 0, New Zenvito.Library.Common.ErrorInfo)
        End Try
        Return returnValue

    End Function

End Class
