' Offers a COM-visible entry point that runs a zero-amount card validation check through the
' server-side CustomerValidation class. Validate loads GuardianConfig from the working drive and
' sets up flat-file logging. It converts the caller's till and transaction objects to internal
' ones and back, and it creates a new processor on every call. AbortTransaction and StatusMessage
' act on the processor from the most recent Validate. Before the first call, one only logs an
' error and the other returns an empty string.
Imports Zenvito.Library
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.GuardianServer
Imports System.Runtime.InteropServices
Imports Zenvito.Library.GuardianConfiguration
Imports System.ComponentModel
''' <summary>
''' AutoDual gives COM clients a dual interface generated from the public members, so their order
''' and signatures are part of the COM contract.
''' </summary>
<ComVisible(True)>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class CustomerValidation
    Private _drive As String = ""
    Private _guardianLog As AddinLog
    Private _transactionProcessor As Zenvito.Library.GuardianServer.CustomerValidation
    ''' <summary>
    ''' Set the working path for the Guardian Client DLL
    ''' </summary>
    ''' <param name="drive"></param>
    ''' <remarks></remarks>
    Public Sub New()
        ' Without an argument, configuration is loaded from the root of the C drive.
        _drive = "c:\"
        _guardianLog = New AddinLog()
    End Sub
    ''' <summary>
    ''' A null drive is logged and leaves _drive empty and _guardianLog unset.
    ''' </summary>
    Public Sub New(drive As String)
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            _drive = drive
            _guardianLog = New AddinLog()
        End If
    End Sub

    ''' <summary>
    ''' Validate the customer (either by prompting for the CVV number, and/or the post code)
    ''' </summary>
    ''' <param name="transactionInfo">Example of new transactioninfo:
    ''' Dim trans As New TransactionInfo
    ''' trans.AmountNet = 4000
    ''' </param>
    ''' <param name="tillInformation"></param>
    ''' <param name="promptForCvv"></param>
    ''' <param name="customerPresent"></param>
    ''' <param name="postCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Validate(ByRef transactionInfo As TransactionInfo, ByRef tillInformation As TillInformation, customerPresent As Boolean, postCode As String, promptForCvv As Boolean) As Boolean
        ' True only when the processor reports OK and the transaction ends in the Completed state;
        ' null input, a non-OK result or any other state give False.
        Dim isOk As Boolean = False
        ' Or evaluates all three checks; any null argument skips validation and leaves
        ' transactionInfo untouched.
        If (transactionInfo Is Nothing Or tillInformation Is Nothing Or postCode Is Nothing) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else

            Dim smallerTransaction As New Zenvito.Library.TransactionData.TransactionInfo
            Dim smallerTill As New Zenvito.Library.TransactionData.TillInformation
            Dim config As New GuardianConfig
            Dim loglevel As Integer = 0
            GuardianConfigConstants.LoadGuardianConfig(config, _drive)

            smallerTill = GuardianClientUtils.GetInternalTillInformationObject(tillInformation)

            _transactionProcessor = New Zenvito.Library.GuardianServer.CustomerValidation(config, smallerTill)

            ' A configured level of None is passed to InitialiseLogging as -1; any other level is
            ' passed as its numeric value.
            If config.AdminConfig.LogLevel = ApplicationLog.LogFileSeverity.None Then
                loglevel = -1
            Else
                loglevel = config.AdminConfig.LogLevel
            End If
            ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.FlatFile, TextUtils.Concatenate(FileSystem.ParsePath(config.ServerConfig.LogFileLocation, FileSystem.OS.Windows), config.ServerConfig.LogFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), True, loglevel, 18, True, True, True, 1048576, False)
            ' The check carries no money: amount "0", the CardValidationCheck type and the
            ' merchant's currency from config.
            smallerTransaction.TransactionAmount = "0"
            smallerTransaction.TransType = TransactionData.TransactionInfo.TransactionType.CardValidationCheck
            smallerTransaction.CurrencyCode = config.ServerConfig.MerchantsCurrency

            ' With the customer present, CVV prompting is forced off and the postcode is not used;
            ' otherwise the postcode goes on the transaction and promptForCvv is passed through as
            ' given.
            If customerPresent Then
                smallerTransaction.TransMode = TransactionData.TransactionInfo.TransactionMode.CustomerPresent
                promptForCvv = False
            Else
                smallerTransaction.TransMode = TransactionData.TransactionInfo.TransactionMode.CustomerNotPresent
                smallerTransaction.PostalCode = postCode
            End If

            _guardianLog.LogStartTransaction(smallerTransaction, True, False, 0, False)

            If _transactionProcessor.Validate(smallerTransaction, promptForCvv) <> ErrorCodes.OK Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Customer Validation failed", 0, New ErrorInfo, -1)
            Else
                If smallerTransaction.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.Completed Then
                    isOk = True
                Else
                    isOk = False
                End If
                ' The caller's transactionInfo is replaced by the converted object only on an OK
                ' result, whatever state was reached; on failure it keeps the caller's object.
                transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(smallerTransaction)
            End If
        End If
        Return isOk
    End Function

    ''' <summary>
    ''' Abort the current processing
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub AbortTransaction()
        If _transactionProcessor Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            _transactionProcessor.AbortTransaction()
        End If
    End Sub

    ''' <summary>
    ''' Returns the current status message on route to the customer
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property StatusMessage() As String
        Get
            If _transactionProcessor IsNot Nothing Then
                Return _transactionProcessor.GetStatusMessage
            End If
            Return ""
        End Get
    End Property
End Class
