' Runs one background task against the payment processor, using a stored configuration. The
' constructor keeps the configuration, and Run picks the work by task type. That work is a TMS
' call, a login/logout for offline transactions, or a batch close followed by an end-of-day TMS
' call. Results are only logged; Run returns nothing to the caller.
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.ErrorHandling
Imports Zenvito.Library.Common.FileSystem
Imports Zenvito.Library.Common.MethodReturnCodes
Imports Zenvito.Library.Common.TextUtils


Public Class RunTask
#Region "Public Enums and Types"

#Region "Enumerations"
	''' <summary>
	''' No values are given, so they are 0, 1 and 2 in declaration order.
	''' </summary>
	Public Enum GUARDIAN_TASKTYPE
		TASK_UPLOADOFFLINETRANSACTIONS
		TASK_DOTIMSCALL
		TASK_CLOSEBATCH
	End Enum
#End Region

#End Region

#Region "Private Members"
	Private _errorInfo As Common.ErrorInfo
	Private _configuration As GuardianConfiguration.GuardianConfig
#End Region

#Region "Public Methods"
	''' <summary>
	''' Given Nothing, the error is logged and _configuration stays Nothing.
	''' </summary>
	Public Sub New(ByRef configuration As GuardianConfiguration.GuardianConfig)
		If configuration Is Nothing Then
			Log(LogFileSeverity.LOGSEVERITY_ERROR, "Null value(s) passed", 0, _errorInfo, -1)
		Else
			_configuration = configuration
		End If
	End Sub

	Public Sub Run(taskType As GUARDIAN_TASKTYPE)
		Select Case taskType
			Case GUARDIAN_TASKTYPE.TASK_DOTIMSCALL
				Dim tmsCall As New GuardianConfiguration.TmsCall()
				' Passes the config folder and the fixed string "0" to the TMS call.
				tmsCall.DoTmsCall(_configuration.ServerConfig.ConfigFileLocation, "0")

			Case GUARDIAN_TASKTYPE.TASK_UPLOADOFFLINETRANSACTIONS
				' Here the processor is built with True as its first argument. The batch-close
				' case and the other classes pass False.
				Dim prProcessor As PayRouter.PayRouterProcessor = New PayRouter.PayRouterProcessor(True, Concatenate(ParsePath(_configuration.ServerConfig.ConfigFileLocation, Common.FileSystem.OS.OS_Windows), _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))
				Dim conInfo As PayRouter.ConnectionInfo = New PayRouter.ConnectionInfo

				prProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

				' This task only logs in and, on success, logs out. Only a failed login is logged.
				If prProcessor.LoginClient(_configuration.ServerConfig.PayrouterMerchantID, _configuration.ServerConfig.PayrouterClientID, _configuration.ServerConfig.PayrouterPassword, conInfo, False) <> METHODRETURNCODE_SUCCESS Then
					Log(LogFileSeverity.LOGSEVERITY_ERROR, "Upload offline transactions failed", 0, _errorInfo, -1)
				Else
					prProcessor.LogoutClient(False)
				End If
			' The end-of-day TMS call after the If block still belongs to this Case, because
			' statements run up to End Select. It fires after every batch close attempt, whether
			' the close succeeded or failed, and never for the other tasks.
			Case GUARDIAN_TASKTYPE.TASK_CLOSEBATCH

				Dim prProcessor As PayRouter.PayRouterProcessor
				Dim credits As Integer = 0
				Dim debits As Integer = 0
				Dim creditValue As Integer = 0
				Dim debitValue As Integer = 0
				Dim conInfo As PayRouter.ConnectionInfo = New PayRouter.ConnectionInfo

				prProcessor = New PayRouter.PayRouterProcessor(False, Concatenate(ParsePath(_configuration.ServerConfig.ConfigFileLocation, Common.FileSystem.OS.OS_Windows), _configuration.ServerConfig.ConfigFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""))
				prProcessor.SetLocale(_configuration.ServerConfig.MerchantLanguageCode, _configuration.ServerConfig.PrLocaleId)

				If prProcessor.CloseTransactionBatch(_configuration.ServerConfig.PayrouterMerchantID,
																					   _configuration.ServerConfig.PayrouterClientID,
																					   _configuration.ServerConfig.PayrouterPassword,
																						 New PayRouter.ConnectionInfo,
																						 False,
																						 credits,
																						 debits,
																						 creditValue,
																						 debitValue) <> METHODRETURNCODE_SUCCESS Then
					Log(LogFileSeverity.LOGSEVERITY_ERROR, "Failed closing batch", 0, _errorInfo, -1)
				Else
					' The counts and values come back through the ByRef arguments of
					' CloseTransactionBatch. Each starts at 0 in case the call leaves them unset.
					Log(LogFileSeverity.LOGSEVERITY_INFO, Concatenate("Close Batch Successful. CreditCount/CreditValue/DebitCount/DebitValue=", CStr(credits), "/", CStr(creditValue), "/", CStr(debits), "/", CStr(debitValue), "", "", "", "", "", "", ""), 0, Nothing, -1)
				End If

			'tms call at end of day
			CallTmsService(Nothing, _configuration, GuardianServerUtils.TMSType.TMS_EndOfDay)

		End Select

	End Sub
#End Region

#Region "Properties"

	''' <summary>
	''' Gets the error info related to the last error raised
	''' </summary>
	Public ReadOnly Property ErrorInformation() As Common.ErrorInfo
		Get
			' Gives back either a copy of the last error or a new empty ErrorInfo.
			If _errorInfo Is Nothing Then
				Return New Common.ErrorInfo
			End If
			Return _errorInfo.GetCopy()
		End Get
	End Property

#End Region

End Class
