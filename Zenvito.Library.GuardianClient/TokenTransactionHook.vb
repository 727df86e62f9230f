' Runs a payment for a supplied token and expiry date through three Process overloads. Each maps
' the caller's type and mode onto an internal TransactionData.TransactionInfo, processes it and
' hands back an external TransactionInfo. Each returns True only when the response code is
' authorised. The two callback overloads fill the shared _internalTransactionInfo through
' SetInternalTransactionInfoObject, load Guardian configuration from _drive and run an
' IfsfGuardianProcessor; one can take ClientConfig from a server file. The COM-visible overload
' builds a fresh object for ProcessTransaction. Exceptions are logged and become False.
Imports System.Runtime.InteropServices
Imports Zenvito.Library.Common
Imports Zenvito.Library.TransactionData.TransactionInfo
Imports Zenvito.Library.GuardianClient.TransactionHook
''' <summary>
''' AutoDual gives COM clients a generated dual interface over the public members, so reordering or
''' changing public signatures changes what early-bound clients call.
''' </summary>
<ComVisible(True), ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class TokenTransactionHook
    ''' <summary>
    ''' This folder is used to load the Guardian configuration and is also handed to
    ''' ProcessTransaction by the COM overload. It stays empty after the parameterless constructor
    ''' or a Nothing drive.
    ''' </summary>
    Private _drive As String = ""
    ''' <summary>
    ''' One object is reused by both callback overloads. Each call overwrites its type, token,
    ''' amount, expiry, mode and ids, while any property not written carries over between calls on
    ''' the same instance.
    ''' </summary>
    Private _internalTransactionInfo As New TransactionData.TransactionInfo
    ''' <summary>
    ''' These values are copied into the internal object only by SetInternalTransactionInfoObject,
    ''' so the COM-visible overload never sends the test case or config ids.
    ''' </summary>
    Private _testCaseId As String = ""
    Private _guardianConfigId As String = ""
    ''' <summary>
    ''' The first four members number 0 to 3; the rest are aliases sharing those values, so code
    ''' cannot tell an alias from its base member.
    ''' </summary>
    Public Enum TOKENTRANSACTIONHOOK_TRANSACTIONMODE
        INT_TM_CUSTOMERPRESENT = 0
        INT_TM_CUSTOMERNOTPRESENT
        INT_TM_CONTINUOUSAUTHORITY
        INT_TM_ECOMMERCE
        ' Aliases of 002 (tester forms); a supplied token is charged without the card
        TOKENTRANSACTIONHOOK_TRANSACTIONMODE_CUSTOMERPRESENT = INT_TM_CUSTOMERPRESENT
        TOKENTRANSACTIONHOOK_TRANSACTIONMODE_MOTO = INT_TM_CUSTOMERNOTPRESENT
        TOKENTRANSACTIONHOOK_TRANSACTIONMODE_CONTINUOUSAUTHORITY = INT_TM_CONTINUOUSAUTHORITY
        TOKENTRANSACTIONHOOK_TRANSACTIONMODE_ECOMMERCE = INT_TM_ECOMMERCE
        ''' <summary>
        ''' USESUPPLIEDTOKEN has the value 1, the same as INT_TM_CUSTOMERNOTPRESENT and MOTO, so
        ''' both mode mappings treat it as TM_MOTO.
        ''' </summary>
        TOKENTRANSACTIONHOOK_TRANSACTIONMODE_USESUPPLIEDTOKEN = INT_TM_CUSTOMERNOTPRESENT
    End Enum
    ''' <summary>
    ''' Leaves _drive empty, so configuration is later loaded with an empty work directory.
    ''' </summary>
    Public Sub New()

    End Sub
    Public Sub New(ByVal drive As String)
        ' A Nothing drive is logged as a warning and otherwise ignored, keeping _drive as an empty
        ' string.
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.INT_LOGWARNING, "Null value(s) passed", 0, New ErrorInfo)
        Else
            _drive = drive
        End If
    End Sub
    Public Sub New(ByVal drive As String, ByVal testCaseId As String, ByVal guardianConfigId As String)
        ' Only testCaseId is checked. When it is Nothing, drive and guardianConfigId are dropped
        ' too and all three fields stay empty. When it is set, the other two are stored even if
        ' they are Nothing.
        If testCaseId Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.INT_LOGWARNING, "Null value(s) passed", 0, New ErrorInfo)
        Else
            _drive = drive
            _testCaseId = testCaseId
            _guardianConfigId = guardianConfigId

        End If
    End Sub

        ''' <summary>
        ''' Callback overload: maps the arguments into the shared object, loads configuration from
        ''' _drive and lets IfsfGuardianProcessor run the transaction with processClientInstruction.
        ''' If an exception occurs before the final assignment, transactionInfo keeps what the
        ''' caller passed and the result is False.
        ''' </summary>
        Public Function Process(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionMode As TOKENTRANSACTIONHOOK_TRANSACTIONMODE, ByVal transactionAmount As Integer, ByVal token As String, ByVal expiryDate As String,
        ByVal referenceText As String, ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByVal processClientInstruction As GuardianClientUtils.ProcessClientInstruction) As Boolean
            Dim returnValue As Boolean = False
        Try

            ' This must run before the processor call, because ProcessTransaction receives
            ' _internalTransactionInfo exactly as it is filled here.
            SetInternalTransactionInfoObject(transactionType, transactionAmount, token, expiryDate, transactionMode)

            Dim guardianConfig As GuardianConfiguration.GuardianConfig = New GuardianConfiguration.GuardianConfig
            Dim workDirectory As String = _drive
            ' Fills guardianConfig in place from the _drive folder; the processor is built with
            ' whatever this leaves in it.
            GuardianConfiguration.GuardianConfigConstants.LoadGuardianConfig(guardianConfig, workDirectory)

            Dim guardianChannelProcessor As IfsfGuardianProcessor
            guardianChannelProcessor = New IfsfGuardianProcessor(processClientInstruction, guardianConfig)

            guardianChannelProcessor.ProcessTransaction(_internalTransactionInfo)

            ' Reassigning the ByRef parameter makes the caller's variable refer to the converted
            ' object.
            transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
            If transactionInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                returnValue = True
            End If

        Catch ex As Exception
                ApplicationLog.LogException(ex, 0, New ErrorInfo)
            End Try
            Return returnValue
        End Function

    ''' <summary>
    ''' Same steps as the overload above, except that guardianServerConfigFile can replace the
    ''' ClientConfig section; every other section still comes from the _drive folder.
    ''' </summary>
    Public Function Process(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionMode As TOKENTRANSACTIONHOOK_TRANSACTIONMODE, ByVal transactionAmount As Integer, ByVal token As String, ByVal expiryDate As String,
        ByVal referenceText As String, ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByVal processClientInstruction As GuardianClientUtils.ProcessClientInstruction, ByVal guardianServerConfigFile As String) As Boolean
        Dim returnValue As Boolean = False
        Try

            SetInternalTransactionInfoObject(transactionType, transactionAmount, token, expiryDate, transactionMode)

            Dim guardianConfig As GuardianConfiguration.GuardianConfig = New GuardianConfiguration.GuardianConfig
            Dim serverGuardianConfig As GuardianConfiguration.GuardianConfig = New GuardianConfiguration.GuardianConfig
            Dim workDirectory As String = _drive
            ' The default is loaded first so that the server file's ClientConfig, when it loads,
            ' overwrites it rather than being overwritten by it.
            GuardianConfiguration.GuardianConfigConstants.LoadGuardianConfig(guardianConfig, workDirectory)
            ' A name of one character or none, such as "" or "x", skips the server file and keeps
            ' the default. A Nothing name throws on .Length, and the Catch turns that into a False
            ' return.
            If guardianServerConfigFile.Length > 1 Then
                ' A return of 0 counts as a successful load; any other value leaves guardianConfig
                ' untouched and only logs a warning.
                If GuardianConfiguration.GuardianConfigConstants.LoadGuardianServerTestConfig(serverGuardianConfig, guardianServerConfigFile) = 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.INT_LOGINFO, "Guardian Server configuration: """ & guardianServerConfigFile & """ ClientConfig section  has been loaded (in TokenTransactionHook)")
                    guardianConfig.ClientConfig = serverGuardianConfig.ClientConfig
                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.INT_LOGWARNING, "Guardian Server configuration: """ & guardianServerConfigFile & """ ClientConfig section load failed, using default Guardian Server configuration")
                End If
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.INT_LOGINFO, "Using default Guardian Server configuration")
            End If

            Dim guardianChannelProcessor As IfsfGuardianProcessor
            guardianChannelProcessor = New IfsfGuardianProcessor(processClientInstruction, guardianConfig)

            guardianChannelProcessor.ProcessTransaction(_internalTransactionInfo)

            transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(_internalTransactionInfo)
            If transactionInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                returnValue = True
            End If

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try
        Return returnValue
    End Function

    ''' <summary>
    ''' Writes the caller's values into the shared _internalTransactionInfo. A type or mode outside
    ''' the mapped cases leaves TransType or TransMode as they already were on the object. The
    ''' amount is sent as its ToString text, so 1250 becomes "1250".
    ''' </summary>
    Private Sub SetInternalTransactionInfoObject(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionAmount As Integer, ByVal token As String, ByVal expiryDate As String, ByVal transactionMode As TOKENTRANSACTIONHOOK_TRANSACTIONMODE)

        Select Case transactionType

            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE
                _internalTransactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALE
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTH
                _internalTransactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTH
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTHADVISE
                _internalTransactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTHADVISE
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTH
                _internalTransactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTH
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTHPARTIAL
                _internalTransactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTHPARTIAL
            Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_REFUND
                _internalTransactionInfo.TransType = TransactionData.TransactionInfo.TransactionType.TT_REFUND
        End Select
        _internalTransactionInfo.Token = token
        _internalTransactionInfo.TransactionAmount = transactionAmount.ToString
        _internalTransactionInfo.ExpiryDate = expiryDate
        Select Case transactionMode
            Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_CONTINUOUSAUTHORITY
                _internalTransactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_CONTINUOUSAUTHORITY
            Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_CUSTOMERNOTPRESENT
                _internalTransactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_MOTO
            Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_CUSTOMERPRESENT
                _internalTransactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_PRESENT
            Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_ECOMMERCE
                _internalTransactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_ECOMMERCE
        End Select

        ' The ids come from the three-argument constructor and stay empty after the other two
        ' constructors.
        _internalTransactionInfo.TestCaseId = _testCaseId
        _internalTransactionInfo.GuardianConfigId = _guardianConfigId
    End Sub

    ''' <summary>
    ''' COM entry point without a callback: if tillInformation or transactionInfo is Nothing, it
    ''' returns False after only a warning. Otherwise it builds a fresh internal object, so nothing
    ''' is shared with the other overloads, and hands it to ProcessTransaction along with
    ''' tillInformation and _drive.
    ''' </summary>
    <ComVisible(True)> _
    Public Function Process(ByVal transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE, ByVal transactionMode As TOKENTRANSACTIONHOOK_TRANSACTIONMODE, ByVal transactionAmount As Integer, ByVal token As String, ByVal expiryDate As String, _
        ByVal referenceText As String, ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo) As Boolean
        Dim returnValue As Boolean = False
        Try
            If tillInformation Is Nothing Or transactionInfo Is Nothing Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.INT_LOGWARNING, "Null value(s) passed", 0, New ErrorInfo)
            Else
                'following object of internal class will have all required values like message ID, terminal ID, verification address.......
                Dim transactionInformation As TransactionData.TransactionInfo = New TransactionData.TransactionInfo
                Dim transactionProcessor As ProcessTransaction = New ProcessTransaction(tillInformation, _drive)
                ' Same mapping as SetInternalTransactionInfoObject, except that an unmapped type
                ' leaves the fresh object's default TransType.
                Select Case transactionType
                    Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_SALE
                        transactionInformation.TransType = TransactionData.TransactionInfo.TransactionType.TT_SALE
                    Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTH
                        transactionInformation.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTH
                    Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_FINALAUTHADVISE
                        transactionInformation.TransType = TransactionData.TransactionInfo.TransactionType.TT_FINALAUTHADVISE
                    Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTH
                        transactionInformation.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTH
                    Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_PREAUTHPARTIAL
                        transactionInformation.TransType = TransactionData.TransactionInfo.TransactionType.TT_PREAUTHPARTIAL


                    Case TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE.INT_TT_REFUND
                        transactionInformation.TransType = TransactionData.TransactionInfo.TransactionType.TT_REFUND
                End Select
                transactionInformation.Token = token
                transactionInformation.TransactionAmount = transactionAmount.ToString
                transactionInformation.ExpiryDate = expiryDate

                Select Case transactionMode
                    Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_CONTINUOUSAUTHORITY
                        transactionInformation.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_CONTINUOUSAUTHORITY
                    Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_CUSTOMERNOTPRESENT
                        transactionInformation.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_MOTO
                    Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_CUSTOMERPRESENT
                        transactionInformation.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_PRESENT
                    Case TOKENTRANSACTIONHOOK_TRANSACTIONMODE.INT_TM_ECOMMERCE
                        transactionInformation.TransMode = TransactionData.TransactionInfo.TransactionMode.TM_ECOMMERCE
                End Select

                'Process transaction with this new internal object
                transactionProcessor.ProcessTransaction(transactionInformation, False)

                'now set the values back to the original object that was passed in.
                transactionInfo = GuardianClientUtils.GetExternalTransactionInfoObject(transactionInformation)
                ' As in the other overloads, only the authorised response code yields True; other
                ' codes still return the filled transactionInfo, but with False.
                If transactionInfo.ResponseCode = TransactionInfo.TRANSINFO_RESPONSECODE.TRANSINFO_RC_AUTHORISED Then
                    returnValue = True
                End If
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try
        Return returnValue
    End Function

End Class
