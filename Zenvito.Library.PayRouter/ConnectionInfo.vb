' Holds the PayRouter connection settings as 55 strings in one array indexed by the
' ConnectionInfoFields enum, so every setting is stored and read back as text, whether it is
' numeric or boolean. Values reach the array in two ways: one at a time through SetFieldValue, or
' in bulk through SetFieldValuesFromConfigurationFile, which loads a PrClient.PRClientParms from a
' file and copies its members across. GetFieldValue reads the values back. Both writers share the
' same array, so whichever runs last decides a field's value. Bad arguments are logged through
' ApplicationLog, and the call then returns without changing the array.
Option Strict On
Option Explicit On

' --------------------------------------------------------------------------------------
'   Imports
' --------------------------------------------------------------------------------------

Imports Zenvito.Library.Common


Public Class ConnectionInfo
    ' --------------------------------------------------------------------------------------
    '   Constants
    ' --------------------------------------------------------------------------------------

    Private Const ConnectionInfoFieldCount As Integer = 55

    ' --------------------------------------------------------------------------------------
    '   File level variables
    ' --------------------------------------------------------------------------------------

    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' A VB array declaration gives the last index, so the bound ConnectionInfoFieldCount - 1
    ''' yields 55 slots, 0 to 54. Slots hold Nothing until they are assigned.
    ''' </summary>
    Private _connectionInfoValues(ConnectionInfoFieldCount - 1) As String
    

    ' --------------------------------------------------------------------------------------
    '   Enumeration constants for configuration fields
    ' --------------------------------------------------------------------------------------

    Public Enum ConnectionInfoFields
        ''' <summary>
        ''' Each enum value is the array index of its setting, so values must stay unique and
        ''' contiguous from 0 to ConnectionInfoFieldCount - 1. Renumbering a member changes which
        ''' slot every caller reads.
        ''' </summary>
        IPAddress1 = 0
        IPAddress2 = 1
        IPAddress3 = 2
        IPPortNo1 = 3
        IPPortNo2 = 4
        IPPortNo3 = 5
        ConnectTimeout = 6
        ConnectAttempts = 7
        PublicKeyTimeout = 8
        SessionKeyTimeout = 9
        LoginTimeout = 10
        LogoutTimeout = 11
        ChangePasswordTimeout = 12
        ArchiveTimeout = 13
        BatchTimeout = 14
        BatchEnquiryTimeout = 15
        CardEnquiryTimeout = 16
        DccEnquiryTimeout = 17
        FetchFileTimeout = 18
        GratuityTimeout = 19
        GenerateReportTimeout = 20
        GetReportRecordTimeout = 21
        AuthTransactionTimeout = 22
        SaveTransactionTimeout = 23
        CancelTransactionTimeout = 24
        PingTimeout = 25
        EndSessionTimeout = 26

        StartPayRouterTimeout = 27

        LogFileLocation = 28
        LogFileName = 29
        LogEnabled = 30
        ArchiveLogFile = 31

        EncryptionType = 32
        EncryptionFileLocation = 33

        ReceiptInfoTimeout = 34
        ConfirmationTimeout = 35
        CardTokenActionTimeout = 36
        FuelBalanceTimeout = 37
        ReportTimeout = 38
        ConfigurationFileLocation = 39
        LoggingBitmap = 40
        TaxfreeAuthTransaction = 41
        TaxfreeCancelTransaction = 42
        PayRouterProtocolVersion = 43
        FuelProcessingEnabled = 44
        FuelConfigFileLocation = 45
        IgnoreFuelChecks = 46
        GiftCardAdminTimeout = 47
        MerchantId = 48
        ClientId = 49
        PaymentTimeout = 50
        PromptOnTillBitmap = 51
        ProductEnquiry = 52
        UseAuthPacketForFuel = 53
        PrivacyPolicy = 54

    End Enum

    ' --------------------------------------------------------------------------------------
    '   SetFieldValue
    '
    '   Pass in the field value to be changed and the new field value
    ' --------------------------------------------------------------------------------------
    Public Sub SetFieldValue(ByVal field As ConnectionInfoFields, ByVal value As String)
        ' A null value is logged and the slot keeps its previous content. An empty string is
        ' accepted and stored like any other value.
        If value Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub
        End If

        ' The enum type does not stop callers from casting other integers, for example CType(60,
        ' ConnectionInfoFields). Any number outside 0..54 is logged with its value and dropped,
        ' which also keeps the array access below in range.
        If field < 0 Or field > 54 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severity_Error, TextUtils.Concatenate("Invalid field value (", CStr(field), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
            Exit Sub
        End If

        _connectionInfoValues(field) = value

    End Sub

    ' --------------------------------------------------------------------------------------
    '   Get Field Value
    '
    '   Pass in the field value and retrieve its value
    ' --------------------------------------------------------------------------------------
    Public Function GetFieldValue(ByVal field As ConnectionInfoFields) As String
        ' Starts as an empty string, so an out-of-range field returns "" once the error has been
        ' logged.
        Dim ReturnValue As String = ""

        If field < 0 Or field > 54 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severity_Error, TextUtils.Concatenate("Invalid field value (", CStr(field), ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else
            ReturnValue = _connectionInfoValues(field)
        End If

        ' A slot never written still holds Nothing at this point, so the result passes through
        ' TextUtils.ConvertNothingToString before it is returned.
        Return TextUtils.ConvertNothingToString(ReturnValue)

    End Function


    ' --------------------------------------------------------------------------------------
    '
    '   SetFieldValuesFromConfigurationFile
    '
    '   Pass in the full path name of the configuration file
    ' --------------------------------------------------------------------------------------
    Public Function SetFieldValuesFromConfigurationFile(ByVal configurationFile As String) As Integer
        ' Stays FAIL unless the whole load below completes, because only the last step sets PASS.
        ' Exceptions raised while loading the file are not caught here and reach the caller.
        Dim ReturnValue As Integer = FAIL

        Dim fs As New FileSystem
        ' A null path or a missing file is logged and leaves the result at FAIL without touching
        ' the array.
        If configurationFile Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severity_Error, "Null value(s) passed", 0, _errorInfo, -1)
        ElseIf (fs.DoesFileExist(configurationFile) = False) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Severity_Error, TextUtils.Concatenate("Configuration file does not exist (", configurationFile, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, _errorInfo, -1)
        Else

            ' PRClientParms does the parsing. The path is split under Windows rules into the
            ' directory (passed through ParsePath) and the bare file name, and
            ' SetSettingsFromConfigFile takes these as two separate arguments.
            Dim prdata As New PrClient.PRClientParms
            prdata.SetSettingsFromConfigFile(Zenvito.Library.Common.FileSystem.ParsePath(Zenvito.Library.Common.FileSystem.ExtractPathFromFile(configurationFile, Common.FileSystem.OS.Windows), Common.FileSystem.OS.Windows), Common.FileSystem.ExtractFilename(configurationFile, Common.FileSystem.OS.Windows))

            ' Only the slots assigned below are overwritten. ProductEnquiry, UseAuthPacketForFuel
            ' and PrivacyPolicy are not read from the file, so they keep whatever SetFieldValue
            ' stored earlier, or Nothing.
            Me._connectionInfoValues(ConnectionInfoFields.MerchantId) = prdata.strMerchantId
            Me._connectionInfoValues(ConnectionInfoFields.ClientId) = prdata.strClientId
            Me._connectionInfoValues(ConnectionInfoFields.IPAddress1) = prdata.strIPAddress1
            Me._connectionInfoValues(ConnectionInfoFields.IPAddress2) = prdata.strIPAddress2
            Me._connectionInfoValues(ConnectionInfoFields.IPAddress3) = prdata.strIPAddress3
            ' Numeric members are converted to decimal text with CStr, so a port of 8000 is stored
            ' as "8000", and callers must parse it back.
            Me._connectionInfoValues(ConnectionInfoFields.IPPortNo1) = CStr(prdata.lPort1)
            Me._connectionInfoValues(ConnectionInfoFields.IPPortNo2) = CStr(prdata.lPort2)
            Me._connectionInfoValues(ConnectionInfoFields.IPPortNo3) = CStr(prdata.lPort3)
            Me._connectionInfoValues(ConnectionInfoFields.ConnectTimeout) = CStr(prdata.lConnectTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.ConnectAttempts) = CStr(prdata.lConnectAttempts)
            Me._connectionInfoValues(ConnectionInfoFields.PublicKeyTimeout) = CStr(prdata.lPublicKeyTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.SessionKeyTimeout) = CStr(prdata.lSessionKeyTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.LoginTimeout) = CStr(prdata.lLoginTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.LogoutTimeout) = CStr(prdata.lLogoutTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.ChangePasswordTimeout) = CStr(prdata.lChangePasswordTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.ArchiveTimeout) = CStr(prdata.lArchiveTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.BatchTimeout) = CStr(prdata.lBatchTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.BatchEnquiryTimeout) = CStr(prdata.lBatchEnquiryTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.CardEnquiryTimeout) = CStr(prdata.lCardEnquiryTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.DccEnquiryTimeout) = CStr(prdata.lDccEnquiryTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.FetchFileTimeout) = CStr(prdata.lFetchFileTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.GratuityTimeout) = CStr(prdata.lGratuityTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.GenerateReportTimeout) = CStr(prdata.lGenerateReportTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.GetReportRecordTimeout) = CStr(prdata.lReportRecordTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.AuthTransactionTimeout) = CStr(prdata.lAuthTransactionTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.SaveTransactionTimeout) = CStr(prdata.lSaveTransactionTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.CancelTransactionTimeout) = CStr(prdata.lCancelTransactionTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.PingTimeout) = CStr(prdata.lPingTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.EndSessionTimeout) = CStr(prdata.lEndSessionTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.StartPayRouterTimeout) = CStr(prdata.lStartPayRouterTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.LogFileLocation) = prdata.strLogFilePath
            Me._connectionInfoValues(ConnectionInfoFields.LogFileName) = prdata.strLogFileName
            Me._connectionInfoValues(ConnectionInfoFields.LoggingBitmap) = CStr(prdata.lLoggingBitmap)
            Me._connectionInfoValues(ConnectionInfoFields.PaymentTimeout) = CStr(prdata.lPaymentTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.PromptOnTillBitmap) = CStr(prdata.lPromptOnTillBitmap)

            ' Booleans are stored as "1" or "0" so they fit the string array. The same encoding is
            ' used for ArchiveLogFile, FuelProcessingEnabled and IgnoreFuelChecks.
            If (prdata.bLoggingEnabled = True) Then
                Me._connectionInfoValues(ConnectionInfoFields.LogEnabled) = "1"
            Else
                Me._connectionInfoValues(ConnectionInfoFields.LogEnabled) = "0"
            End If

            If (prdata.bArchiveLogFile = True) Then
                Me._connectionInfoValues(ConnectionInfoFields.ArchiveLogFile) = "1"
            Else
                Me._connectionInfoValues(ConnectionInfoFields.ArchiveLogFile) = "0"
            End If

            ' bMakeSecure takes priority. When it is True the stored type is "3", whatever
            ' lEncryptionType holds; otherwise lEncryptionType is stored as text.
            If (prdata.bMakeSecure = True) Then
                Me._connectionInfoValues(ConnectionInfoFields.EncryptionType) = "3"
            Else
                Me._connectionInfoValues(ConnectionInfoFields.EncryptionType) = CStr(prdata.lEncryptionType)
            End If

            Me._connectionInfoValues(ConnectionInfoFields.EncryptionFileLocation) = prdata.strEncryptionKeyFileLocation

            Me._connectionInfoValues(ConnectionInfoFields.ReceiptInfoTimeout) = CStr(prdata.lReceiptInfoTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.ConfirmationTimeout) = CStr(prdata.lConfirmTransTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.CardTokenActionTimeout) = CStr(prdata.lCardTokenTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.FuelBalanceTimeout) = CStr(prdata.lGiftCardAdminTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.ReportTimeout) = CStr(prdata.lReportRecordTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.ConfigurationFileLocation) = prdata.strOfflineConfigFileLocation

            Me._connectionInfoValues(ConnectionInfoFields.LoggingBitmap) = CStr(prdata.lLoggingBitmap)

            ' Both tax-free entries take the single lTfsTimeout value.
            Me._connectionInfoValues(ConnectionInfoFields.TaxfreeAuthTransaction) = CStr(prdata.lTfsTimeout)
            Me._connectionInfoValues(ConnectionInfoFields.TaxfreeCancelTransaction) = CStr(prdata.lTfsTimeout)

            Me._connectionInfoValues(ConnectionInfoFields.PayRouterProtocolVersion) = prdata.lPrProtocolVersion.ToString

            If (prdata.bFuelProcessingEnabled = True) Then
                Me._connectionInfoValues(ConnectionInfoFields.FuelProcessingEnabled) = "1"
            Else
                Me._connectionInfoValues(ConnectionInfoFields.FuelProcessingEnabled) = "0"
            End If

            Me._connectionInfoValues(ConnectionInfoFields.FuelConfigFileLocation) = prdata.strFuelConfigFileLocation

            If (prdata.bIgnoreFuelChecks = True) Then
                Me._connectionInfoValues(ConnectionInfoFields.IgnoreFuelChecks) = "1"
            Else
                Me._connectionInfoValues(ConnectionInfoFields.IgnoreFuelChecks) = "0"
            End If

            Me._connectionInfoValues(ConnectionInfoFields.GiftCardAdminTimeout) = CStr(prdata.lGiftCardAdminTimeout)
            ' Reached only when the file existed and loading returned normally.
            ReturnValue = PASS

        End If

        Return ReturnValue

    End Function


    ' --------------------------------------------------------------------------------------
    '   Get ErrorInformation
    '
    '   Return the structure containing the error information
    ' --------------------------------------------------------------------------------------
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' Callers never receive Nothing. A new ErrorInfo is returned while none is stored;
            ' otherwise the result of GetCopy on the stored one is returned.
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property


End Class
