' Provides a COM-visible hook that voids a transaction identified by either an integer reference
' or a merchant reference number. Overloads without a client instruction build a
' ProcessTransaction from the till information and the drive given at construction, and count a
' zero result as success. Overloads that take a ProcessClientInstruction go through
' ProcessVoidRequest instead. It loads the Guardian configuration for the drive, voids through
' IfsfGuardianProcessor, and succeeds only when the transaction ends committed to host. Exceptions
' raised inside the void work are logged and turned into False instead of propagating to the COM
' caller.
Imports System.Runtime.InteropServices
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common
<ComClass(VoidTransactionHook.ClassId, VoidTransactionHook.InterfaceId, VoidTransactionHook.EventsId)> _
Public Class VoidTransactionHook

    ''' <summary>
    ''' These GUIDs feed the ComClass attribute as the class, interface and events identities;
    ''' changing them breaks COM clients registered against the current values.
    ''' </summary>
    Public Const ClassId As String = "1E2D07DC-2799-4CAB-9D91-9C70878B485B"
    Public Const InterfaceId As String = "3C27C134-3456-48D8-9D36-966598919785"
    Public Const EventsId As String = "9604A704-1E0C-47F3-A348-A5358ECB884B"

    ''' <summary>
    ''' Stays empty when the parameterless constructor is used or when a null drive is passed. It is
    ''' handed to ProcessTransaction and to configuration loading on every void.
    ''' </summary>
    Private _drive As String = ""

#Region "Constructor"
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Required for por client hook
    ''' </summary>
    ''' <param name="drive">Drive e.g. C:</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal drive As String)
        ' A null drive is logged and ignored, so _drive keeps its empty-string default rather than
        ' becoming Nothing.
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed")
            Return
        End If
        _drive = drive

    End Sub
#End Region

#Region " Interface method(s) "

    <ComVisible(True)> _
    Public Function Process(ByRef tillInformation As TillInformation, _
                            ByVal transactionReference As Integer) As Boolean

        ' False is the default result; only a zero return from the void call below changes it to
        ' True.
        Process = False

        Try

            If tillInformation Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed")
                Return False
            End If

            Dim processTrans As ProcessTransaction = New ProcessTransaction(tillInformation, _drive)

            Dim transactionInfo As TransactionData.TransactionInfo = New TransactionData.TransactionInfo()
            transactionInfo.TransactionReference = transactionReference

            ' Zero from ProcessVoidTransaction means success; any other code, or an exception,
            ' leaves the result False.
            If processTrans.ProcessVoidTransaction(transactionReference) = 0 Then
                Process = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try


    End Function

    <ComVisible(True)> _
    Public Function Process(ByRef tillInformation As TillInformation, _
                            ByVal transactionReference As Integer, _
                            ByVal transactionRRN As String, _
                            ByVal clientTransactionReference As String) As Boolean

        ' Same pattern as the integer-only overload, but it also forwards the RRN and client
        ' reference string to ProcessVoidTransaction.
        Process = False

        Try

            If tillInformation Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed")
                Return False
            End If

            Dim processTrans As ProcessTransaction = New ProcessTransaction(tillInformation, _drive)
            Dim transactionInfo As TransactionData.TransactionInfo = New TransactionData.TransactionInfo()
            transactionInfo.TransactionReference = transactionReference
            transactionInfo.MerchantReferenceNumber = transactionRRN
            transactionInfo.CloudClientTransactionReferenceGuid = clientTransactionReference

            If processTrans.ProcessVoidTransaction(transactionReference, transactionRRN, clientTransactionReference) = 0 Then
                Process = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try


    End Function

    <ComVisible(True)> _
    Public Function Process(ByRef tillInformation As TillInformation, _
             ByVal transactionReference As Integer, _
             ByVal processClientInstruction As GuardianClientUtils.ProcessClientInstruction) As Boolean

        ' Only the integer reference is set here. Success is decided by ProcessVoidRequest from
        ' the state the info object ends in.
        Dim voidTransactionInfo As TransactionData.TransactionInfo = New TransactionData.TransactionInfo()
        voidTransactionInfo.TransactionReference = transactionReference

        Return ProcessVoidRequest(voidTransactionInfo, processClientInstruction)

    End Function

    <ComVisible(True)> _
    Public Function Process(ByRef tillInformation As TillInformation, _
            ByVal transactionRRN As String, _
            ByVal processClientInstruction As GuardianClientUtils.ProcessClientInstruction, _
            ByVal voidAssociatedPreauths As Boolean) As Boolean
        Dim voidTransactionInfo As TransactionData.TransactionInfo = New TransactionData.TransactionInfo()
        ' The transaction is identified by merchant reference number instead of integer reference.
        ' The preauth flag travels on the info object for the IFSF processor to read.
        voidTransactionInfo.MerchantReferenceNumber = transactionRRN
        voidTransactionInfo.VoidAssociatedPreauths = voidAssociatedPreauths

        Return ProcessVoidRequest(voidTransactionInfo, processClientInstruction)

    End Function

    <ComVisible(True)> _
    Public Function Process(ByRef tillInformation As TillInformation, _
                                ByVal transactionRRN As String, _
                                ByVal voidAssociatedPreauths As Boolean) As Boolean

        Process = False

        Try

            If tillInformation Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR_, "Null value(s) passed")
                Return False
            End If

            Dim processTrans As ProcessTransaction = New ProcessTransaction(tillInformation, _drive)
            Dim transactionInfo As TransactionData.TransactionInfo = New TransactionData.TransactionInfo()
            transactionInfo.MerchantReferenceNumber = transactionRRN

            ' This overload passes voidAssociatedPreauths straight to ProcessTransaction rather
            ' than through a TransactionInfo.
            If processTrans.ProcessVoidTransaction(transactionRRN, voidAssociatedPreauths) = 0 Then
                Process = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns False by default, and also if configuration loading, processor creation or the void
    ''' throws. The ByRef argument to VoidTransaction updates this parameter, so its state is read
    ''' afterward.
    ''' </summary>
    Private Function ProcessVoidRequest(ByVal internalTransactionInfo As TransactionData.TransactionInfo, ByVal processClientInstruction As GuardianClientUtils.ProcessClientInstruction) As Boolean
        ProcessVoidRequest = False
        Try

            Dim guardianConfigInfo As Zenvito.Library.GuardianConfiguration.GuardianConfig = New Zenvito.Library.GuardianConfiguration.GuardianConfig()

            ' The configuration must be filled in from the drive before the processor is built,
            ' because the processor receives it at construction.
            Zenvito.Library.GuardianConfiguration.GuardianConfigConstants.LoadGuardianConfig(guardianConfigInfo, _drive)
            'Initialise 
            Dim ifsfProcessor As IfsfGuardianProcessor = New IfsfGuardianProcessor(processClientInstruction, guardianConfigInfo)

            ' The Integer returned here is not inspected; the outcome is judged only by
            ' CurrentTransactionState afterward.
            ifsfProcessor.VoidTransaction(internalTransactionInfo)


            ' Only CommittedToHostStatus counts as success; any other state falls through to the
            ' False set at the top.
            If internalTransactionInfo.CurrentTransactionState = TransactionData.TransactionInfo.TransactionState.CommittedToHostStatus Then
                Return True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex)
        End Try
    End Function

#End Region

End Class
