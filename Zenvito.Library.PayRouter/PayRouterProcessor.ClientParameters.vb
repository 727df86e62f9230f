' Builds the PRClientParms object that the PayRouter client library is configured with, drawing on
' the class's _configurationFile path, a ConnectionInfo record, or both.
' GetPrClientParametersObject follows one of four routes. If neither source is present it logs an
' error and returns Nothing. With only a file it loads the settings from that file. With
' ConnectionInfo and a file, the file values serve as defaults and only non-blank ConnectionInfo
' fields replace them. With ConnectionInfo and no file, every field is copied across as it stands.
' _configurationFile and _errorInfo belong to the rest of the partial class, and callers must
' check for a Nothing result.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Database
Imports Zenvito.Library.PrClient
Imports Zenvito.Library.TransactionData

Partial Public Class PayRouterProcessor
    Implements ITransactionProcessor

#Region "Fields"

#End Region

    ''' <summary>Fill a PRClientParms object with the supplied data</summary>
    ''' <param name="connectionInfo">connection it containing the the config parameters values</param>
    ''' <returns>A <see cref="PRClientParms"></see>object containing everything required by the client library</returns>
    Private Function GetPrClientParametersObject(ByRef connectionInfo As ConnectionInfo) As _
        PRClientParms
        ' Starts as Nothing so that the early error return hands the caller Nothing rather than a
        ' half-filled object.
        Dim prparms As PRClientParms = Nothing

        ' Uses non-short-circuit And, so _configurationFile.Length is read even when
        ' connectionInfo is Nothing; _configurationFile must therefore be a string, never Nothing.
        ' Example: connectionInfo Nothing and _configurationFile "" gives True, so the error is
        ' logged.
        If connectionInfo Is Nothing And _configurationFile.Length = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.ErrorSeverity, _
                               "ConnectionInfo oject is nothing and configurationfile property is not set", _
                               0, _errorInfo, -1)
            ' Nothing is returned here, and callers must treat that as the failure signal because
            ' no exception is raised.
            Return prparms
        End If

        ' File-only route: no ConnectionInfo, but the earlier check guarantees a non-empty
        ' configuration path.
        If connectionInfo Is Nothing Then
            prparms = New PRClientParms
            ' The full path is split with Windows (NT) rules into a folder part and a file-name
            ' part, because SetSettingsFromConfigFile takes them as two arguments.
            prparms.SetSettingsFromConfigFile(FileSystem.ExtractPathFromFile(_configurationFile, _
                                                                             FileSystem.OS.NT), _
                                              FileSystem.ExtractFilename(_configurationFile,
                                                                         FileSystem.OS.NT))
            Return prparms
        End If

        ' From here on connectionInfo is known to be non-null; every GetFieldValue call below
        ' relies on it returning a string, since .Length and string comparison are applied to the
        ' result.
        prparms = New PRClientParms

        ' Overlay route: the file is loaded first so that each guarded assignment below replaces
        ' only the settings whose ConnectionInfo field is non-blank. Blank fields leave the file's
        ' value in place.
        If _configurationFile.Length > 0 Then
            prparms.SetSettingsFromConfigFile(FileSystem.ExtractPathFromFile(_configurationFile, _
                                                                             FileSystem.OS.NT), _
                                              FileSystem.ExtractFilename(_configurationFile,
                                                                         FileSystem.OS.NT))

            ' Each Length > 0 guard is what keeps a blank database field from wiping out a value
            ' that came from the file.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress1).Length > 0 Then
                prparms.strIPAddress1 = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress1)
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress2).Length > 0 Then
                prparms.strIPAddress2 = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress2)
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress3).Length > 0 Then
                prparms.strIPAddress3 = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress3)
            End If

            ' Port and timeout text is converted with TextUtils.ConvertToInt. What happens with
            ' non-numeric text depends on that helper, not on this method.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo1).Length > 0 Then
                prparms.lPort1 = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo1))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo2).Length > 0 Then
                prparms.lPort2 = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo2))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo3).Length > 0 Then
                prparms.lPort3 = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo3))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConnectTimeout).Length > 0 Then
                prparms.lConnectTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConnectTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConnectAttempts).Length > 0 Then
                prparms.lConnectAttempts = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConnectAttempts))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PublicKeyTimeout).Length > 0 Then
                prparms.lPublicKeyTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PublicKeyTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.SessionKeyTimeout).Length > 0 Then
                prparms.lSessionKeyTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.SessionKeyTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LoginTimeout).Length > 0 Then
                prparms.lLoginTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LoginTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogoutTimeout).Length > 0 Then
                prparms.lLogoutTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogoutTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ChangePasswordTimeout).Length > 0 Then
                prparms.lChangePasswordTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ChangePasswordTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ArchiveTimeout).Length > 0 Then
                prparms.lArchiveTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ArchiveTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.BatchTimeout).Length > 0 Then
                prparms.lBatchTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.BatchTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.BatchEnquiryTimeout).Length > 0 Then
                prparms.lBatchEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.BatchEnquiryTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CardEnquiryTimeout).Length > 0 Then
                prparms.lCardEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CardEnquiryTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.DccEnquiryTimeout).Length > 0 Then
                prparms.lDccEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.DccEnquiryTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FetchFileTimeout).Length > 0 Then
                prparms.lFetchFileTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FetchFileTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GratuityTimeout).Length > 0 Then
                prparms.lGratuityTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GratuityTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GenerateReportTimeout).Length > 0 Then
                prparms.lGenerateReportTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GenerateReportTimeout))
            End If
            ' The GetReportRecordTimeout field feeds lReportRecordTimeout here, but a non-blank
            ' ReportTimeout further down overwrites it.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GetReportRecordTimeout).Length > 0 Then
                prparms.lReportRecordTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GetReportRecordTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.AuthTransactionTimeout).Length > 0 Then
                prparms.lAuthTransactionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.AuthTransactionTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConfirmationTimeout).Length > 0 Then
                prparms.lConfirmTransTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConfirmationTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.SaveTransactionTimeout).Length > 0 Then
                prparms.lSaveTransactionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.SaveTransactionTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CancelTransactionTimeout).Length > 0 Then
                prparms.lCancelTransactionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CancelTransactionTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PingTimeout).Length > 0 Then
                prparms.lPingTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PingTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EndSessionTimeout).Length > 0 Then
                prparms.lEndSessionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EndSessionTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.StartPayRouterTimeout).Length > 0 Then
                prparms.lStartPayRouterTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.StartPayRouterTimeout))
            End If
            ' TaxfreeAuthTransaction takes priority over TaxfreeCancelTransaction for the single
            ' lTfsTimeout. Example: auth "30" with cancel "45" gives 30; auth blank with cancel
            ' "45" gives 45; both blank keeps the file value.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.TaxfreeAuthTransaction).Length > 0 Then
                prparms.lTfsTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.TaxfreeAuthTransaction))
            ElseIf connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.TaxfreeCancelTransaction).Length > 0 Then
                prparms.lTfsTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.TaxfreeCancelTransaction))
            End If
            ' FuelBalanceTimeout is written into lGiftCardAdminTimeout. The GiftCardAdminTimeout
            ' field is applied later and wins when both are set. Example: fuel balance "20" with
            ' gift card admin "40" ends at 40.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelBalanceTimeout).Length > 0 Then
                prparms.lGiftCardAdminTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelBalanceTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PaymentTimeout).Length > 0 Then
                prparms.lPaymentTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PaymentTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PromptOnTillBitmap).Length > 0 Then
                prparms.lPromptOnTillBitmap = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PromptOnTillBitmap))
            End If

            ' The log path and name set here can be reassigned below when LogEnabled is "1".
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileLocation).Length > 0 Then
                prparms.strLogFilePath = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileLocation)
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileName).Length > 0 Then
                prparms.strLogFileName = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileName)
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReceiptInfoTimeout).Length > 0 Then
                prparms.lReceiptInfoTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReceiptInfoTimeout))
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CardTokenActionTimeout).Length > 0 Then
                prparms.lCardTokenTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CardTokenActionTimeout))
            End If

            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConfigurationFileLocation).Length > 0 Then
                prparms.strConfigFileLocation = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConfigurationFileLocation)
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LoggingBitmap).Length > 0 Then
                prparms.lLoggingBitmap = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LoggingBitmap))
            End If
            ' Only the exact text "1" turns archiving on. Any other non-blank value, such as "0"
            ' or "true", turns it off, and a blank value keeps the file setting.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ArchiveLogFile).Length > 0 Then
                If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ArchiveLogFile) = "1" Then
                    prparms.bArchiveLogFile = True
                Else
                    prparms.bArchiveLogFile = False
                End If
            End If

            ' Because it runs after the per-report timeouts, ReportTimeout overrides both of them.
            ' Example: GenerateReportTimeout "60" and ReportTimeout "90" leave both
            ' lGenerateReportTimeout and lReportRecordTimeout at 90.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReportTimeout).Length > 0 Then
                prparms.lGenerateReportTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReportTimeout))
                prparms.lReportRecordTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReportTimeout))
            End If
            ' When LogEnabled is "1", processing-packet and control-packet logging are switched on
            ' too. The log path and name are then reassigned without a blank check, so blank
            ' location or name fields replace the file's values with empty strings. Any other
            ' non-blank value clears only bLoggingEnabled and leaves the packet flags and paths as
            ' they were.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogEnabled).Length > 0 Then
                If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogEnabled) = "1" Then
                    prparms.bLoggingEnabled = True
                    prparms.bLogProcessingPackets = True
                    prparms.bLogControlPackets = True
                    prparms.strLogFilePath = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileLocation)
                    prparms.strLogFileName = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileName)
                Else
                    prparms.bLoggingEnabled = False
                End If
            End If
            ' The converted integer is cast straight to the PRPARMS_ENCRYPTION enum. A VB enum
            ' cast does not check the value, so any number is stored as it is.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EncryptionType).Length > 0 Then
                prparms.lEncryptionType = CType(TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EncryptionType)), PRClientParms.PRPARMS_ENCRYPTION)
            End If
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EncryptionFileLocation).Length > 0 Then
                prparms.strEncryptionKeyFileLocation = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EncryptionFileLocation)
            End If
            ' The version text goes through SetVersion on the existing lPrProtocolVersion member,
            ' so that member must already exist once the file settings are loaded.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PayRouterProtocolVersion).Length > 0 Then
                prparms.lPrProtocolVersion.SetVersion(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PayRouterProtocolVersion))
            End If
            ' With "1", fuel processing is enabled and the fuel config location is copied even if
            ' it is blank. IgnoreFuelChecks is on only for exactly "1". This route does not read
            ' UseAuthPacketForFuel, which keeps whatever the file gave it.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelProcessingEnabled).Length > 0 Then
                If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelProcessingEnabled) = "1" Then
                    prparms.bFuelProcessingEnabled = True
                    prparms.strFuelConfigFileLocation = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelConfigFileLocation)

                    If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IgnoreFuelChecks) = "1" Then
                        prparms.bIgnoreFuelChecks = True
                    Else
                        prparms.bIgnoreFuelChecks = False
                    End If
                Else
                    prparms.bFuelProcessingEnabled = False
                End If
            End If
            ' Applied after the FuelBalanceTimeout assignment, so a non-blank GiftCardAdminTimeout
            ' decides the final lGiftCardAdminTimeout.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GiftCardAdminTimeout).Length > 0 Then
                prparms.lGiftCardAdminTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GiftCardAdminTimeout))
            End If

        Else

            ' Direct route with no configuration file: every field is assigned without a blank
            ' check, so a blank field replaces the PRClientParms default with an empty string or
            ' with whatever ConvertToInt returns for empty text.
            prparms.strIPAddress1 = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress1)
            prparms.strIPAddress2 = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress2)
            prparms.strIPAddress3 = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPAddress3)
            prparms.lPort1 = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo1))
            prparms.lPort2 = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo2))
            prparms.lPort3 = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IPPortNo3))
            prparms.lConnectTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConnectTimeout))
            prparms.lConnectAttempts = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConnectAttempts))
            prparms.lPublicKeyTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PublicKeyTimeout))
            prparms.lSessionKeyTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.SessionKeyTimeout))
            prparms.lLoginTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LoginTimeout))
            prparms.lLogoutTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogoutTimeout))
            prparms.lChangePasswordTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ChangePasswordTimeout))
            prparms.lArchiveTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ArchiveTimeout))
            prparms.lBatchTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.BatchTimeout))
            prparms.lBatchEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.BatchEnquiryTimeout))
            prparms.lCardEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CardEnquiryTimeout))
            prparms.lDccEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.DccEnquiryTimeout))
            prparms.lFetchFileTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FetchFileTimeout))
            prparms.lGratuityTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GratuityTimeout))
            prparms.lGenerateReportTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GenerateReportTimeout))
            ' As in the overlay route, GetReportRecordTimeout is the source here, but a non-blank
            ' ReportTimeout below takes precedence.
            prparms.lReportRecordTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.GetReportRecordTimeout))
            prparms.lReceiptInfoTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReceiptInfoTimeout))
            prparms.lAuthTransactionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.AuthTransactionTimeout))
            prparms.lConfirmTransTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConfirmationTimeout))
            prparms.lSaveTransactionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.SaveTransactionTimeout))
            prparms.lCancelTransactionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CancelTransactionTimeout))
            prparms.lPingTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PingTimeout))
            prparms.lEndSessionTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EndSessionTimeout))
            prparms.lStartPayRouterTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.StartPayRouterTimeout))
            prparms.strLogFilePath = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileLocation)
            prparms.strLogFileName = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileName)

            ' Reassigns lReceiptInfoTimeout from the same field already read above, so the result
            ' does not change.
            prparms.lReceiptInfoTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReceiptInfoTimeout))
            prparms.lCardTokenTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.CardTokenActionTimeout))
            ' Only TaxfreeAuthTransaction feeds lTfsTimeout on this route;
            ' TaxfreeCancelTransaction is not consulted.
            prparms.lTfsTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.TaxfreeAuthTransaction))
            ' lGiftCardAdminTimeout comes only from FuelBalanceTimeout on this route, because the
            ' GiftCardAdminTimeout field is not read here.
            prparms.lGiftCardAdminTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelBalanceTimeout))
            prparms.lPaymentTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PaymentTimeout))
            prparms.strConfigFileLocation = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ConfigurationFileLocation)
            prparms.lLoggingBitmap = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LoggingBitmap))
            prparms.lPromptOnTillBitmap = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PromptOnTillBitmap))
            ' lPetrolProductEnquiryTimeout is filled only on this direct route; the overlay route
            ' leaves it at the file or default value.
            prparms.lPetrolProductEnquiryTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ProductEnquiry))

            ' Server-side fuel processing is forced on for every direct-route object, whatever the
            ' ConnectionInfo fields say; the overlay route never touches this flag.
            prparms.bServerSideFuelProcessingEnabled = True
            ' A non-blank ReportTimeout overrides the two report timeouts assigned above, the same
            ' way the overlay route does.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReportTimeout).Length > 0 Then
                prparms.lGenerateReportTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReportTimeout))
                prparms.lReportRecordTimeout = TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ReportTimeout))
            End If
            ' Only the exact text "1" enables logging. The archive flag is decided only inside
            ' this branch, so with logging disabled bArchiveLogFile keeps the PRClientParms
            ' default. The path and name reassignments repeat the values already set above.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogEnabled) = "1" Then
                prparms.bLoggingEnabled = True
                prparms.bLogProcessingPackets = True
                prparms.bLogControlPackets = True
                prparms.strLogFilePath = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileLocation)
                prparms.strLogFileName = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.LogFileName)
                If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.ArchiveLogFile) = "1" Then
                    prparms.bArchiveLogFile = True
                Else
                    prparms.bArchiveLogFile = False
                End If
            Else
                prparms.bLoggingEnabled = False
            End If
            ' The encryption type, key file location and protocol version are applied without
            ' blank checks. A blank encryption type becomes whatever ConvertToInt yields for empty
            ' text, cast to the enum.
            prparms.lEncryptionType = CType(TextUtils.ConvertToInt(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EncryptionType)), PRClientParms.PRPARMS_ENCRYPTION)
            prparms.strEncryptionKeyFileLocation = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.EncryptionFileLocation)
            prparms.lPrProtocolVersion.SetVersion(connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.PayRouterProtocolVersion))

            ' when using local Postgres Datawin parameter is not set so we need a default, This tells the
            ' Postgres DLLs to use internal API calls rather than producting messages 3814 and 3815.
            prparms.bInternalSmartManagerComms = False
            ' Fuel settings hang off FuelProcessingEnabled being exactly "1". The ignore-checks
            ' and auth-packet flags are each true only for exactly "1". Fuel config location is
            ' copied even when blank.
            If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelProcessingEnabled) = "1" Then
                prparms.bFuelProcessingEnabled = True
                prparms.strFuelConfigFileLocation = connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.FuelConfigFileLocation)
                If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.IgnoreFuelChecks) = "1" Then
                    prparms.bIgnoreFuelChecks = True
                Else
                    prparms.bIgnoreFuelChecks = False
                End If
                If connectionInfo.GetFieldValue(ConnectionInfo.ConnectionInfoFields.UseAuthPacketForFuel) = "1" Then
                    prparms.bUseAuthPacketForFuel = True
                Else
                    prparms.bUseAuthPacketForFuel = False
                End If
            Else
                ' With any value other than "1", including blank, fuel processing is disabled, and
                ' the ignore-checks and auth-packet flags keep their defaults.
                prparms.bFuelProcessingEnabled = False
            End If

        End If

        ' Returns the filled object. On the overlay route it mixes file values with every
        ' non-blank ConnectionInfo field; on the direct route it reflects ConnectionInfo alone.
        Return prparms
    End Function

End Class
