' Hands a ZontalkProfile to one IRunProfile implementation chosen by its mode and, in pass-through
' mode, its pass-through type. The chosen runner is kept in _runProfile, so the progress
' properties, CancelRunProfile and ErrorInformation can read or signal it during and after the
' run. Logging is set up from the profile's log path and file name before the runner is created.
' Until RunProfile has created a runner, cancelling does nothing and the progress properties
' report empty strings or zero.
Imports Zenvito.Library.Common

Public Class RunZontalkProfile

#Region "Member Declarations"

  Private _errorInfo As ErrorInfo
  ''' <summary>
  ''' Replaced only when a call matches a supported mode. A null profile or an unsupported mode
  ''' leaves any earlier runner in place, so its progress and error information stay visible.
  ''' </summary>
  Private _runProfile As IRunProfile

#End Region

#Region "Public Methods"

  Public Function RunProfile(ByRef profile As ZontalkProfile) As Integer
    Const FUNCTION_NAME As String = "RunZontalkProfile.RunProfile"
    Dim nReturnVal As Integer

    ' Starts at 1, the failure code, so a null profile or an unsupported mode returns 1 without
    ' running anything.
    nReturnVal = 1
    If profile Is Nothing Then
      Log(ApplicationLog.LogFileSeverity.ERR_LOG_ALWAYS, "Null value(s) passed", 0, _errorInfo, -1)
    Else

      ' The log destination is the profile's log directory joined with its log file name.
      InitialiseLogging(ApplicationLog.LogOutputType.OP_LOG_FILE, _
        Concatenate(ParsePath(profile.LogFilePath), profile.LogFileName), True, 63, 26, True, False, True, 1048576, True)

      '-----------------------------------------------------
      'Purpose : Runs the profile for all types supported.
      'Inputs  : Pointer to Profile Info
      'Outputs : Returns 0 if successful otherwise 1
      '-----------------------------------------------------

      Log(ApplicationLog.LogFileSeverity.INFO_LOG, Concatenate("About to run profile [", profile.ProfileName, "]"))

      ' Branches are tested in order and the first match wins. For example, pass-through with
      ' ForceFullTMSEnquiry picks DownloadTerminal, while pass-through with a type outside the
      ' four listed falls to the unsupported branch.
      If profile.ZontalkMode = ZontalkProfile.Modes.VerifoneToZontalkServiceClientDownloadFiles Then

        _runProfile = New DownloadFilesFromServer
        ' The runner's own result becomes this method's return value unchanged.
        nReturnVal = _runProfile.RunProfile(profile)

      ElseIf (profile.ZontalkMode = ZontalkProfile.Modes.VerifoneToZontalkServicePassThru And _
          profile.ZontalkPassThruType = ZontalkProfile.PassThruType.UploadFilesFromTerminal) Then

        _runProfile = New UploadFilesFromTerminal
        nReturnVal = _runProfile.RunProfile(profile)

      ElseIf (profile.ZontalkMode = ZontalkProfile.Modes.VerifoneToZontalkServicePassThru And _
         (profile.ZontalkPassThruType = ZontalkProfile.PassThruType.DownloadFilesToTerminal Or _
         profile.ZontalkPassThruType = ZontalkProfile.PassThruType.ForceFullDownloadToTerminal Or _
         profile.ZontalkPassThruType = ZontalkProfile.PassThruType.ForceFullTMSEnquiry)) Then

        _runProfile = New DownloadTerminal
        nReturnVal = _runProfile.RunProfile(profile)

      ElseIf profile.ZontalkMode = ZontalkProfile.Modes.ZontalkServiceClientUploadFiles Then

        _runProfile = New UploadFilesFromClient
        nReturnVal = _runProfile.RunProfile(profile)

      ElseIf profile.ZontalkMode = ZontalkProfile.Modes.ZontalkServiceClientTMSEnquiry Then

        _runProfile = New TmsEnquiryDownloadFiles
        nReturnVal = _runProfile.RunProfile(profile)

      Else
        Log(ApplicationLog.LogFileSeverity.ERR_LOG_ALWAYS, "Zontalk mode not currently supported", 0, _errorInfo, -1)

      End If
    End If

    Return (nReturnVal)
  End Function

  ''' <summary>
  ''' Only raises the runner's Cancel flag; stopping the run is left to the runner.
  ''' </summary>
  Public Sub CancelRunProfile()
    If _runProfile IsNot Nothing Then
      _runProfile.Cancel = True
    End If
  End Sub

#End Region

#Region "Public Properties"
  Public ReadOnly Property ErrorInformation() As ErrorInfo
    Get
      ' Never returns Nothing: the runner's error stands in when none is held here.
      If _errorInfo Is Nothing Then
        ErrorInformation = If(_runProfile Is Nothing, New ErrorInfo, _runProfile.ErrorInformation)
      Else
        ErrorInformation = _errorInfo.GetCopy()
      End If
    End Get
  End Property

  ''' <summary>
  ''' This and the following progress properties forward to the current runner and report "" or 0
  ''' until one exists.
  ''' </summary>
  Public ReadOnly Property CurrentFile As String
    Get
      If _runProfile IsNot Nothing Then
        Return (_runProfile.CurrentFile)
      Else
        Return ("")
      End If

    End Get
  End Property

  Public ReadOnly Property CurrentFileSize As Long
    Get
      If _runProfile IsNot Nothing Then
        Return (_runProfile.CurrentFileSize)
      Else
        Return (0)
      End If

    End Get
  End Property

  Public ReadOnly Property CurrentFilePosition As Long
    Get
      If _runProfile IsNot Nothing Then
        Return (_runProfile.CurrentFilePosition)
      Else
        Return (0)
      End If
    End Get
  End Property

  Public ReadOnly Property StatusMessage As String
    Get
      If _runProfile IsNot Nothing Then
        Return (_runProfile.StatusMessage)
      Else
        Return ("")
      End If
    End Get
  End Property
#End Region

End Class
