Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Commandline

'//================================================================================================
Module UpdateGuardianConfiguration
'*****************************************************************************************
'/// <summary>
'/// The application receives the Guardian Configuration file which contains all the data
'/// to customise all PRClient config values that pertain to a customer.
'/// </summary>
'*****************************************************************************************

#Region "Member variables"
  'commandline parameters
  Private Const commandlineGuardianConfigFolder As String = "-guardianconfigfolder"

#End Region 'MEMBER Variables

#Region "Methods"

  Private _configClass As GuardianConfig

  Public Sub Main(ByVal args() As String)
    Dim CmdLine As New CommandLineUtility("UpdateGuardianConfiguration.exe",
      "Update all necessary config files based on the content of GuardianConfig file",
      System.Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString)
    Dim defaultArray(0) As String
    Dim errInfo As ErrorInfo = Nothing

    Try

      ' Set to 1 before anything else, so help output, a failed owner change, invalid parameters
      ' or an exception all leave the process exiting with 1.
      Environment.ExitCode = 1  'Error

      'Add basic defaults parameters
      CmdLine.AddLoggingParameter()
      CmdLine.AddHelpParameter()
      CmdLine.AddChangeProcessOwnerParameter()

      'Add specific command parameters
      CmdLine.AddParameter(commandlineGuardianConfigFolder, CommandLineUtility.CommandLineParameterType.Path, True, "Input folder for Guardian Configuration file", 1, 512, True, False, defaultArray, 0, False)

      ' Set the command line
      CmdLine.SetParameterValues(Environment.CommandLine)

      ' Parameters are parsed from Environment.CommandLine, but an empty args array still falls
      ' back to showing help.
      If CmdLine.IsHelpSpecified() Or args.Length = 0 Then
        CmdLine.DisplayCommandLineInfo()
      ElseIf CmdLine.ChangeProcessOwnerIfRequired() = True Then

        ' Log the start of the processing
        CmdLine.LogUtilityStart()

        ' Examine the standard parameters for validity
        If CmdLine.ValidateParameterValues() = 0 Then

          ' UpdateFiles logs its own failures and gives 0 only when the configuration loaded and
          ' the client file was written.
          Environment.ExitCode = UpdateFiles(CmdLine.GetParameterValue(commandlineGuardianConfigFolder))

          'Log end of processing
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, Concatenate("Utility ExitCode=", Environment.ExitCode), 0, Nothing)

          CmdLine.LogUtilityEnd()

        End If
      End If
    Catch e As Exception
      'Log exception
      ApplicationLog.LogException(e, 0, errInfo)

      ' Logging here may itself throw, and this inner Try keeps that from escaping Main.
      Try
        'Ensure ExitCode if not already set
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, Concatenate("Utility ExitCode=", Environment.ExitCode), 0, Nothing)

        'Log end of processing
        CmdLine.LogUtilityEnd()
      Catch ex As Exception
        'Nothing more that can be done
      End Try
    End Try

  End Sub

  Private Function UpdateFiles(ByVal configFileLocation As String) As Integer
    Dim configFiles As New GuardianConfigurationFiles
    Dim defaultDrive As String

    UpdateFiles = 1  'Error
    Try
      'Load configuration fields
      _configClass = New GuardianConfig
      defaultDrive = System.Configuration.ConfigurationManager.AppSettings("defaultdrive")

      If ((defaultDrive Is Nothing) OrElse (defaultDrive = "")) Then
        ' Used when the setting is missing or empty.
        defaultDrive = "C:\"
      End If

      ' A nonzero result skips every update; LoadGuardianConfig has logged why.
      If (LoadGuardianConfig(_configClass, defaultDrive) = 0) Then
        configFiles.UpdatePRClientConfigDependentFields(configFileLocation, _configClass, defaultDrive)

        'Write out the GuardianConfig.xml file so that all the XML node are updated.
        'If something is different in XML, it is updated automatically.
        ' It goes back where it was loaded from (the server config location under defaultDrive).
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Writing Configuration to " & Concatenate(_configClass.ServerConfig.ConfigFileLocation, "GuardianConfig.xml"), 0, Nothing)
        ' A nonzero result stops the Zontalk and TMS steps, so those only run after the client
        ' file was written.
        If (WriteConfigFile(defaultDrive, _configClass) <> 0) Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration and installation failed [" & ConfigErrorInfo.ErrorMessage & "]", 0, Nothing)
        ElseIf (configFiles.UpdatePrClientFile(_configClass, configFileLocation, defaultDrive) <> 0) Then
          ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Configuration failed [" & ConfigErrorInfo.ErrorMessage & "]", 0, Nothing)
        Else
          'write to Zontalk
          If _configClass.ServerConfig.ChipAndPinDevice = "Engage" Or _configClass.ServerConfig.ChipAndPinDevice = "VeriFone VX820" Then
            configFiles.UpdateZontalkClientConfiguration(configFileLocation, _configClass, defaultDrive)
          End If

          ' The old task is always deleted first and recreated only for scheduled daily calls, so
          ' no stale task is left when the daily call is turned off.
          If _configClass.ServerConfig.ConfigurationMode = "Fully Integrated" Then
            'Remove the current TMS scheduled task
            configFiles.DeleteTask()

            'In some cases tms is required to call Payrouter daily regardless of whether there is transaction.
            If _configClass.ServerConfig.TMSCallType = TmsCallType.SchedulesCall AndAlso
              _configClass.ServerConfig.DailyTMSCall = True Then

              'Create the daily tms task if required
              configFiles.CreateScheduledTMSTask(_configClass, configFileLocation)
            End If

            Dim eftposCardSwipe As Boolean = False
            ' Only this exact text means a till swipe; any other value, including an empty one,
            ' counts as a terminal swipe.
            If _configClass.ServerConfig.CardSwipeLocation = "Card is swiped on till" Then
              eftposCardSwipe = False
            Else
              eftposCardSwipe = True
            End If

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Updating TMS Script", 0, Nothing)
            Dim tms As TmsCall = New TmsCall
            ' The port value gets a "COM" prefix, so "3" becomes "COM3".
            tms.UpdateTmsScript(_configClass.ServerConfig.PayrouterMerchantID,
                                _configClass.ServerConfig.PayrouterClientID,
                                configFileLocation, _configClass.ServerConfig.MerchantsCurrency,
                                _configClass.ServerConfig.MerchantsAcquirer, configFiles.GetZontalkAppPrefix(configFileLocation, _configClass.ServerConfig.MerchantsFuelType),
                                Not eftposCardSwipe, "COM" + _configClass.ServerConfig.ChipandPinComPort, _configClass.ServerConfig.ChipAndPinDevice, _configClass.ServerConfig.P2PEped, _configClass.ServerConfig.OnlinePin)

            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Configuration and installation successful", 0, Nothing)
          Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "Configuration and installation successful", 0, Nothing)
          End If
          UpdateFiles = 0  'Successful
        End If
      End If
    Catch e As Exception
      ' Errors are logged and not rethrown; the caller sees them only as a result of 1.
      ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, e.Message, 0, Nothing)
    End Try
  End Function
#End Region 'Methods

End Module
'//================================================================================================
