' Runs one payment transaction by choosing a semi-integrated or fully-integrated processor from
' the configured mode, then prunes old receipt and report files. The constructors store the device
' request handler, an optional receipt handler, the configuration and the till information, and
' ProcessTransaction checks these before dispatching. The fully-integrated processor is kept in
' _process, so LogoutAndDisconnect and IFSFCancelTransaction can reach it after or during
' processing. The semi-integrated processor lives only for the call.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' This class processes a transaction
''' </summary>
''' <remarks></remarks>
Public Class ServerTransaction

    ' Results of ProcessTransaction, as IFSFHandler tests them.
    Public Const SUCCESS As Integer = 0
    Public Const FAILURE As Integer = 1

	''' <summary>
	''' Only read in this class. ErrorInformation returns a fresh ErrorInfo while this field is
	''' Nothing, and the log calls pass it as it stands.
	''' </summary>
	Private _errorInfo As ErrorInfo
	Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest = Nothing
	''' <summary>
	''' Set only by the four-argument constructor. The three-argument constructor leaves it Nothing,
	''' and that Nothing is passed on to FullyIntegratedTransaction.
	''' </summary>
	Private _receiptHandler As GuardianServerUtils.HandleReceiptData = Nothing
	Private _configuration As GuardianConfig = Nothing
	Private _tillInformation As TillInformation = Nothing
    ''' <summary>
    ''' Holds the most recent fully-integrated processor. It stays Nothing until the first
    ''' fully-integrated run, and a semi-integrated run does not replace it.
    ''' </summary>
    Private _process As FullyIntegratedTransaction
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ServerTransaction"/> class.
    ''' </summary>
    ''' <param name="requestHandler">The request handler.</param>
    ''' <param name="configuration">The configuration.</param>
    ''' <param name="tillInformation">The till information.</param>
    Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest, ByRef configuration As GuardianConfig, ByRef tillInformation As TillInformation)

		' On any Nothing argument the constructor logs and returns with every field left Nothing.
		' ProcessTransaction then returns 1 at its own checks.
		If requestHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, New ErrorInfo())
			Return
		End If

        _deviceRequestHandler = requestHandler
        _configuration = configuration
        _tillInformation = tillInformation

	End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ServerTransaction"/> class.
    ''' </summary>
    ''' <param name="requestHandler">The request handler.</param>
    ''' <param name="receiptHandler">The receipt handler.</param>
    ''' <param name="configuration">The configuration.</param>
    ''' <param name="tillInformation">The till information.</param>
    Public Sub New(ByRef requestHandler As GuardianServerUtils.HandleDeviceRequest, ByRef receiptHandler As GuardianServerUtils.HandleReceiptData, ByRef configuration As GuardianConfig, ByRef tillInformation As TillInformation)

        ' Follows the same rule as the other constructor, with receiptHandler also required.
        If requestHandler Is Nothing Or receiptHandler Is Nothing Or configuration Is Nothing Or tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, New ErrorInfo())
            Return
        End If

        _deviceRequestHandler = requestHandler
        _receiptHandler = receiptHandler
        _tillInformation = tillInformation
        _configuration = configuration

    End Sub

    ''' <summary>
    ''' Processes the fully integrated transaction.
    ''' </summary>
    ''' <param name="transactionInfo">The transaction info.</param>
    ''' <returns></returns>
    Private Function ProcessFullyIntegratedTransaction(ByRef transactionInfo As TransactionInfo, suppressCustomerReceiptPrinting As Boolean) As Integer

        ' Returns 0 only when FullyIntegratedTransaction.ProcessTransaction returns 0. Any other
        ' result, or a Nothing transaction, gives 1.
        Dim returnValue As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If

        ' A new processor is built on each call and replaces _process. It carries the flag that
        ' suppresses customer receipt printing.
        _process = New FullyIntegratedTransaction(_deviceRequestHandler, _receiptHandler, _configuration, _tillInformation, suppressCustomerReceiptPrinting)

        If _process.ProcessTransaction(transactionInfo, False) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Transaction processing failed", 0, _errorInfo)
        Else
            returnValue = 0
        End If

        Return returnValue

    End Function

	''' <summary>
	''' Processes the semi integrated transaction.
	''' </summary>
	''' <param name="transactionInfo">The transaction info.</param>
	''' <returns></returns>
	Private Function ProcessSemiIntegratedTransaction(ByRef transactionInfo As TransactionInfo) As Integer

		Dim returnValue As Integer = 1

		If transactionInfo Is Nothing Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, _errorInfo)
			Return returnValue
		End If

		' Semi-integrated processing takes no receipt handler and no suppress flag, so
		' suppressCustomerReceiptPrinting has no effect in these modes.
		Dim process As SemiIntegratedTransaction = New SemiIntegratedTransaction(_deviceRequestHandler, _configuration, _tillInformation)

		If process.ProcessTransaction(transactionInfo) <> 0 Then
			ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Transaction processing failed", 0, _errorInfo)

		Else
			returnValue = 0
		End If

		Return returnValue

	End Function

    ''' <summary>
    ''' Processes the transaction.
    ''' </summary>
    ''' <param name="transactionInfo">The transaction info.</param>
    ''' <returns></returns>
    Public Function ProcessTransaction(ByRef transactionInfo As TransactionInfo, Optional suppressCustomerReceiptPrinting As Boolean = False) As Integer

        Dim returnValue As Integer = 1

        If transactionInfo Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Null value(s) passed", 0, _errorInfo)
            Return returnValue
        End If

        If _configuration Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Configuration object is nothing", 0, _errorInfo)
            Return returnValue
        End If

        If _deviceRequestHandler Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Device request handler object is nothing", 0, _errorInfo)
            Return returnValue
        End If

        If _tillInformation Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Till information object is nothing", 0, _errorInfo)
            Return returnValue
        End If

        Dim fileSystem As FileSystem = New FileSystem()

        ' The mode must equal one of these two strings exactly. Any other value, including an
        ' empty one, takes the fully-integrated path.
        If _configuration.ServerConfig.ConfigurationMode = "Semi Integrated (Serial)" OrElse _configuration.ServerConfig.ConfigurationMode = "Semi Integrated (TCPIP)" Then
            returnValue = ProcessSemiIntegratedTransaction(transactionInfo)
        Else
            returnValue = ProcessFullyIntegratedTransaction(transactionInfo, suppressCustomerReceiptPrinting)
        End If

        ' Clean-up runs after every dispatched transaction, whatever its result. Its failures are
        ' logged without changing the return value. A zero or negative setting is replaced in the
        ' shared configuration, so a DeleteReceiptDays of 0 becomes 10 and later calls also see
        ' 10.
        If _configuration.ServerConfig.DeleteReceiptDays <= 0 Then
            _configuration.ServerConfig.DeleteReceiptDays = 10
        End If

        If _configuration.ServerConfig.DeleteReportDays <= 0 Then
            _configuration.ServerConfig.DeleteReportDays = 60
        End If

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, TextUtils.Concatenate("Deleting receipt files if older than ", CType(_configuration.ServerConfig.DeleteReceiptDays, String), " days ..."))

        ' Only *.rcpt files in the receipt folder and *.txt files in the report folder are
        ' candidates for deletion.
        If fileSystem.DeleteFilesOlderThanDays(_configuration.ServerConfig.ReceiptFileLocation, "*.rcpt", _configuration.ServerConfig.DeleteReceiptDays) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Failed deleting receipts files", 0, _errorInfo)
        End If

        If fileSystem.DeleteFilesOlderThanDays(_configuration.ServerConfig.ReportLocation, "*.txt", _configuration.ServerConfig.DeleteReportDays) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Critical, "Failed deleting report report files", 0, _errorInfo)
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Before any fully-integrated run, _process is Nothing. The resulting exception is caught and
    ''' logged rather than raised.
    ''' </summary>
    Public Sub LogoutAndDisconnect()
        Try
            _process.LogoutAndDisconnect()
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the cancel flag on the current fully-integrated processor, and does nothing when none
    ''' has been created yet.
    ''' </summary>
    Public Sub IFSFCancelTransaction()

        If _process IsNot Nothing Then
            _process.IFSFCancelTransaction = True
        End If

    End Sub

	''' <summary>
	''' Gets the error information.
	''' </summary>
	''' <value>
	''' The error information.
	''' </value>
	Public ReadOnly Property ErrorInformation As ErrorInfo
		Get
			' Callers always get either a copy or a new instance, never the stored object itself.
			If _errorInfo Is Nothing Then
				Return New ErrorInfo()
			Else
				Return _errorInfo.GetCopy()
			End If
		End Get
	End Property

End Class
