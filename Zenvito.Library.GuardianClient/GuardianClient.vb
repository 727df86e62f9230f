#If Not DLL4 Then
Option Strict On
Option Explicit On 
#End If

Imports System.Runtime.InteropServices

Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' Provides functionality to process a duplicate receipt request from the client application
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ReceiptHook

#Region " Attributes "
    Private _drive As String
#End Region

#Region " Construction "
    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New()
        ' COM creates the object through this parameterless constructor, so _drive stays empty
        ' unless a .NET caller uses the other constructor.
        _drive = ""
    End Sub

    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New(drive As String)
        ' _drive is cleared first so a Nothing argument leaves it empty instead of null, and
        ' the object can still be used.
        _drive = ""
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Null value(s) passed")
            Exit Sub
        End If
        _drive = drive
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Process a duplicate receipt request
    ''' </summary>
    ''' <returns>Success or failure</returns>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Process(ByRef tillInformation As GuardianClient.TillInformation, ByVal transactionReference As Integer) As Boolean
        ' Stays False unless ProcessDuplicateReceipt returns zero, so a null till, a nonzero
        ' result and any exception all report failure.
        Dim bRes As Boolean = False

        ' Exceptions are logged and never reach the COM caller; the Boolean is the only
        ' failure signal.
        Try

            'Intialisations
            If tillInformation Is Nothing Then
                ' A null till is logged and returns False without creating a
                ' ProcessTransaction.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Null value(s) passed")
                Exit Function
            End If

            'Create a 'ProcessTransaction' object
            Dim processTrans As New ProcessTransaction(tillInformation, _drive)

            'Attempt to print the duplicate receipt
            If processTrans.ProcessDuplicateReceipt(transactionReference) = 0 Then

                bRes = True

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Process a duplicate receipt request
    ''' </summary>
    ''' <returns>Success or failure</returns>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Process(ByRef tillInformation As GuardianClient.TillInformation, ByVal transactionReference As Integer, transactionRRN As String, cloudClientTransactionReference As String) As Boolean
        ' Same rules as the overload above; the RRN and cloud reference are only passed on to
        ' ProcessDuplicateReceipt.
        Dim bRes As Boolean = False

        Try

            'Intialisations
            If tillInformation Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Null value(s) passed")
                Exit Function
            End If

            'Create a 'ProcessTransaction' object
            Dim processTrans As New ProcessTransaction(tillInformation, _drive)

            'Attempt to print the duplicate receipt
            If processTrans.ProcessDuplicateReceipt(transactionReference, transactionRRN, cloudClientTransactionReference) = 0 Then

                bRes = True

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

        Return bRes
    End Function

#End Region

End Class

''' <summary>
''' Provides functionality for receipts
''' </summary>
Public Class ReceiptProvider

#Region " Types "

    ''' <summary>
    ''' Defines the type of a receipt
    ''' </summary>
    Public Enum ZENVITO_RECEIPTTYPE As Integer

        ''' <summary>
        ''' Unknown receipt type
        ''' </summary>
        RECEIPTTYPE_UNKNOWN

        ''' <summary>
        ''' Merchant authorised
        ''' </summary>
        RECEIPTTYPE_MERCHANTAUTHORISED

        ''' <summary>
        ''' Merchant declined
        ''' </summary>
        RECEIPTTYPE_MERCHANTDECLINED

        ''' <summary>
        ''' Merchant cancelled
        ''' </summary>
        RECEIPTTYPE_MERCHANTCANCELLED

        ''' <summary>
        ''' Customer authorised
        ''' </summary>
        RECEIPTTYPE_CUSTOMERAUTHORISED

        ''' <summary>
        ''' Customer declined
        ''' </summary>
        RECEIPTTYPE_CUSTOMERDECLINED

        ''' <summary>
        ''' Customer cancelled
        ''' </summary>
        RECEIPTTYPE_CUSTOMERCANCELLED
    End Enum

#End Region

#Region " Construction "

    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New()
        'Do nothing
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Intialises receipt content
    ''' </summary>
    Public Sub InitialiseReceipts()

        Try
            'Intialise receipt content 
            Call GuardianClientReceiptCommon.gInitialiseReceipts()
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Count the number of receipts
    ''' </summary>
    ''' <returns>Receipt count</returns>
    Public Function GetReceiptCount() As Integer

        ' Assigned before the Try so that an exception returns a count of 0 instead of
        ' propagating.
        GetReceiptCount = 0

        Try
            GetReceiptCount = GuardianClientReceiptCommon.gGetReceiptCount()
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

    End Function

    ''' <summary>
    ''' Determines is a signature is required for the specified receipt
    ''' </summary>
    ''' <param name="lReceiptIndex">Receipt index</param>
    ''' <returns>True if required, or False otherwise</returns>
    Public Function IsSignatureRequired(ByVal lReceiptIndex As Integer) As Boolean

        ' Assigned before the Try so that an exception reports no signature needed.
        IsSignatureRequired = False

        Try
            IsSignatureRequired = GuardianClientReceiptCommon.gIsSignatureRequiredOnReceipt(lReceiptIndex)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

    End Function

    ''' <summary>
    ''' Gets the receipt text
    ''' </summary>
    ''' <param name="lReceiptIndex">Receipt index</param>
    ''' <returns>Receipt text</returns>
    Public Function GetReceiptText(ByVal lReceiptIndex As Integer) As String

        ' Assigned before the Try so that an exception returns empty text rather than Nothing.
        GetReceiptText = ""

        Try
            GetReceiptText = GuardianClientReceiptCommon.gGetReceiptText(lReceiptIndex)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

    End Function

    ''' <summary>
    ''' Gets the receipt type
    ''' </summary>
    ''' <param name="lReceiptIndex">Receipt index</param>
    ''' <returns>Receipt type</returns>
    Public Function GetReceiptType(ByVal lReceiptIndex As Integer) As ZENVITO_RECEIPTTYPE

        ' Assigned before the Try so that an exception returns RECEIPTTYPE_UNKNOWN.
        GetReceiptType = ZENVITO_RECEIPTTYPE.RECEIPTTYPE_UNKNOWN

        Try
            GetReceiptType = GuardianClientReceiptCommon.gGetReceiptType(lReceiptIndex)
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

    End Function

#End Region

End Class

''' <summary>
''' Provides functionality to process a report request from the client application
''' </summary>
<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class ReportHook

#Region " Types "

    ''' <summary>
    ''' Defines the type of a report
    ''' </summary>
    Public Enum REPORTHOOK_REPORTTYPE As Integer

        ''' <summary>
        ''' Z report
        ''' </summary>
        REPORTHOOK_RT_ZREPORT

        ''' <summary>
        ''' X report
        ''' </summary>
        REPORTHOOK_RT_XREPORT
        ' Aliases of 002 (tester forms)
        REPORTHOOK_ZREPORT = REPORTHOOK_RT_ZREPORT
        REPORTHOOK_XREPORT = REPORTHOOK_RT_XREPORT
        REPORTHOOK_REPORTTYPE_ZREPORT = REPORTHOOK_RT_ZREPORT
        REPORTHOOK_REPORTTYPE_XREPORT = REPORTHOOK_RT_XREPORT
    End Enum

#End Region

#Region " Attributes "
    Private _drive As String
    Private _report As String
#End Region

#Region " Construction "
    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New()
        _drive = ""
        ' _report starts empty so Report returns an empty string on a fresh object.
        _report = ""
    End Sub
    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New(drive As String)
        ' Both fields are set before the null check so a Nothing drive still leaves no null
        ' field behind.
        _drive = ""
        _report = ""
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Null value(s) passed")
            Exit Sub
        End If
        _drive = drive

    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Process a report request
    ''' </summary>
    ''' <returns>Success or failure</returns>
    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Process(ByRef tillInformation As GuardianClient.TillInformation, ByVal reportType As GuardianClient.ReportHook.REPORTHOOK_REPORTTYPE) As Boolean
        ' Succeeds only when ProcessReport returns zero; a null till or an exception returns
        ' False.
        Dim bRes As Boolean = False

        Try

            'Intialisations
            If tillInformation Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Null value(s) passed")
                Exit Function
            End If

            'Create a 'ProcessTransaction' object
            Dim processTrans As New ProcessTransaction(tillInformation, _drive)

            'Attempt to process transaction
            If processTrans.ProcessReport(reportType, _report) = 0 Then

                bRes = True

            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

        Return bRes
    End Function

    ''' <summary>
    ''' Process a report request
    ''' </summary>
    ''' <returns>Success or failure</returns>
    Public Function Process(ByRef tillInformation As GuardianClient.TillInformation, ByVal reportType As GuardianClient.ReportHook.REPORTHOOK_REPORTTYPE, processClientInstruction As GuardianClientUtils.ProcessClientInstruction) As Boolean
        ' This overload never uses tillInformation and does not check it for Nothing. It
        ' builds the report from the configuration on _drive and the supplied client
        ' instruction.
        Dim bRes As Boolean = False

        Try
            'Load configurations
            Dim lGuardianConfig As GuardianConfig = New GuardianConfig()
            ' Configuration is loaded afresh on every call rather than held by the hook.
            GuardianConfigConstants.LoadGuardianConfig(lGuardianConfig, _drive)
            Dim lReportProcessor As IfsfGuardianProcessor = New IfsfGuardianProcessor(processClientInstruction, lGuardianConfig)
            'Attempt to process transaction
            If lReportProcessor.GenerateReport(reportType) = 0 Then
                bRes = True
            Else
                ' Only this overload logs a nonzero result; the other Process methods just
                ' return False.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Failed generating report")
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0)
        End Try

        Return bRes
    End Function

#End Region

#Region " Public Properties "

    ''' <summary>
    ''' Return the report
    ''' </summary>
    Public ReadOnly Property Report() As String
        Get

            ' Only the first Process overload passes _report on; the overload taking a
            ' ProcessClientInstruction never touches it.
            Return _report

        End Get
    End Property

#End Region

End Class

''' <summary>
''' Provides functionality to process a task request from the client application
''' </summary>
<ComClass(RunTaskHook.ClassId, RunTaskHook.InterfaceId, RunTaskHook.EventsId)> _
Public Class RunTaskHook

#Region " Types "

    ''' <summary>
    ''' Defines the type of a task
    ''' </summary>
    <ComVisible(True)> _
    Public Enum GUARDIAN_TASKTYPE
        ''' <summary>
        ''' Upload unposted transactions
        ''' </summary>
        TASK_UPLOADOFFLINETRANSACTIONS = 0
        ''' <summary>
        ''' Do the time call
        ''' </summary>
        TASK_DOTIMSCALL
        ''' <summary>
        ''' Close batch
        ''' </summary>
        TASK_CLOSEBATCH

    End Enum

#End Region

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs identify the class, its interface and its events to COM. ClassId must stay
    ''' equal to the Guid attribute on the class, and changing any of them stops clients
    ''' registered against the old values from creating or binding to the object.
    ''' </summary>
    Public Const ClassId As String = "D1FC28BF-F1B7-4918-9F3F-6C6855648026"
    Public Const InterfaceId As String = "6CEA69FC-A8CD-4A14-B8C5-8A2ED1FA6DF8"
    Public Const EventsId As String = "A1C3B184-3444-4132-8DB5-5FD6BD086BD8"
#End Region

#Region " Construction "
    Private _drive As String
    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New()
        ' COM creates the object through this parameterless constructor, so _drive stays empty
        ' unless a .NET caller uses the other constructor.
        _drive = ""
    End Sub

    ''' <summary>
    ''' Class Constructor
    ''' </summary>
    Public Sub New(drive As String)
        ' _drive is cleared first so a Nothing argument leaves it empty, as with the
        ' parameterless constructor, rather than null.
        _drive = ""
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.SVRFAIL, "Null value(s) passed")
            Exit Sub
        End If
        _drive = drive
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Process a task request
    ''' </summary>
    ''' <param name="task">Task request type</param>
    <ComVisible(True)> _
    Public Sub Run(ByVal task As GUARDIAN_TASKTYPE)

        Try
            'Create a 'ProcessTransaction' object
            Dim processTrans As New ProcessTransaction(New TillInformation, _drive)

            ' Runs with a new, empty TillInformation because Run takes no till from the
            ' caller. The result of ProcessRunTask is ignored and Run returns nothing, so a
            ' failed task shows only in the log.
            processTrans.ProcessRunTask(task)

        Catch ex As Exception
            ' Exceptions are logged here and never reach the COM caller.
            ApplicationLog.LogException(ex, 0)
        End Try

    End Sub

#End Region

End Class
