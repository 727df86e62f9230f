' Implements IGuardianProcessor by building a new GuardianServer worker object for each request (a
' ServerTransaction, VoidTransaction, DuplicateReceipt, FullyIntegratedTransaction or
' ProcessReport) and running it. Each worker is handed the device handler, receipt handler,
' configuration and till information that the constructor stored. Every operation returns 0 on
' success and 1 on failure. A failure is either a rejected null argument or a nonzero result from
' the worker, and it is logged. The constructor must get non-null arguments, or the fields stay
' Nothing and every later request passes Nothing to its worker.
Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianServer
Imports Zenvito.Library.GuardianServer.GuardianServerUtils
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.IfsfPacket
Imports Zenvito.Library.Communications
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.Printer

Public Class DirectGuardianProcessor

    Implements IGuardianProcessor

    Public Sub New(ByRef deviceRequestHandler As HandleDeviceRequest, ByRef receiptDataHandler As HandleReceiptData, ByRef configuration As GuardianConfig, ByRef tillInformation As TransactionData.TillInformation)
        ' Or is not short-circuiting, so all three checks are evaluated. receiptDataHandler is not
        ' checked and may be stored as Nothing. On rejection Exit Sub leaves every field Nothing,
        ' but the object is still created.
        If deviceRequestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
            Exit Sub
        End If

        _deviceRequestHandler = deviceRequestHandler
        _receiptDataHandler = receiptDataHandler
        _tillInformation = tillInformation
        _configuration = configuration
    End Sub

    Public Function ProcessTransaction(ByRef transactionInfo As TransactionData.TransactionInfo, ByVal customerReceiptDisabled As Boolean) As Integer Implements IGuardianProcessor.ProcessTransaction
        Dim Result As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo)
            Return Result
        End If

        Dim transactionObj As ServerTransaction
        ' A fresh ServerTransaction per call means no transaction state is held in this object
        ' between calls.
        transactionObj = New ServerTransaction(_deviceRequestHandler, _receiptDataHandler, _configuration, _tillInformation)

        ' Any nonzero worker result collapses to 1. For example, a worker result of 2 is logged
        ' and reported as 1, so the specific code is lost to the caller.
        If Not transactionObj.ProcessTransaction(transactionInfo, customerReceiptDisabled) = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed processing transaction", 0, _errorInfo)
            Return Result
        End If

        Return 0
    End Function

    Public Function VoidTransaction(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer Implements IGuardianProcessor.VoidTransaction
        Dim Result As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo)
            Return Result
        End If

        ' The constructor argument order differs from the other workers: the receipt handler comes
        ' last here.
        Dim voidRequest As New GuardianServer.VoidTransaction(_deviceRequestHandler, _configuration, _tillInformation, _receiptDataHandler)
        ' Both extra ProcessRequest flags are passed as False for every void made through this
        ' class.
        If Not voidRequest.ProcessRequest(transactionInfo, False, False) = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed voiding transaction", 0, _errorInfo)
            Return Result
        End If

        Return 0
    End Function

    Public Function DuplicateReceipt(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer Implements IGuardianProcessor.DuplicateReceipt
        Dim Result As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo)
            Return Result
        End If

        Dim duplicateRequest As New GuardianServer.DuplicateReceipt(_deviceRequestHandler, _receiptDataHandler, _configuration, _tillInformation)

        If Not duplicateRequest.ProcessRequest(transactionInfo) = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed printing duplicate receipt", 0, _errorInfo)
            Return Result
        End If

        Return 0
    End Function

    Public Function FuelBalanceEnquiry(ByRef balanceInfo As FuelBalanceInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Integer Implements IGuardianProcessor.FuelBalanceEnquiry
        Dim Result As Integer = 1

        ' Only balanceInfo is checked; a Nothing transactionInfo is passed on to the worker
        ' unchanged.
        If balanceInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, _errorInfo)
            Return Result
        End If

        ' Both trailing constructor flags are fixed at False for balance enquiries.
        Dim ftTransaction As New FullyIntegratedTransaction(_deviceRequestHandler, _receiptDataHandler, _configuration, _tillInformation, False, False)

        If Not ftTransaction.ProcessFuelBalanceEnquiry(transactionInfo, balanceInfo) = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed performing fuel balance", 0, _errorInfo)
            Return Result
        End If

        Return 0
    End Function

    Public Function GenerateReport(ByVal reportType As ReportHook.REPORTHOOK_REPORTTYPE, ByRef reportAsString As String) As Integer Implements IGuardianProcessor.GenerateReport
        Dim Result As Integer = 1

        ' Unlike the other operations, no null check guards this path, and the receipt handler is
        ' not passed to the worker.
        Dim reportObj As New ProcessReport(_deviceRequestHandler, _configuration, _tillInformation)
        If Not reportObj.GenerateReport(reportType) = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Failed generating", 0, _errorInfo)
            Return Result
        End If

        ' reportAsString is written only after a successful report, so on failure the caller's
        ' string keeps its previous value.
        reportAsString = reportObj.ReportAsString

        Return 0
    End Function


    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' When _errorInfo is Nothing, callers get a new empty ErrorInfo rather than Nothing.
            ' Otherwise they get the result of GetCopy instead of the field itself.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Private _errorInfo As ErrorInfo
    Private _deviceRequestHandler As HandleDeviceRequest
    Private _receiptDataHandler As HandleReceiptData
    Private _configuration As GuardianConfig
    Private _tillInformation As TransactionData.TillInformation
End Class
