Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications

''' <summary>
''' The part the runners share that talk to the Zontalk service as its client over TCP/IP: the link
''' to the profile's server, the file receiver, progress and cancel.
''' </summary>
Friend MustInherit Class ZontalkServiceClient
    Implements IRunProfile

    Protected _errorInfo As ErrorInfo
    Protected _download As New DownloadComponent
    Protected _device As Device
    Protected _protocol As ZontalkProtocol
    Protected _packet As New TZontalkPacket
    Protected _cancel As Boolean

    Public MustOverride Function RunProfile(ByRef profile As ZontalkProfile) As Integer Implements IRunProfile.RunProfile

    ''' <summary>
    ''' Connects to the first server address of the profile and waits for the service's ENQ.
    ''' Returns 0, or 1 after logging why not.
    ''' </summary>
    Protected Function ConnectToService(profile As ZontalkProfile) As Integer
        If String.IsNullOrEmpty(profile.ServerIPAddress) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("No server address in profile [", profile.ProfileName, "]"), 0, _errorInfo, -1)
            Return 1
        End If
        Dim parameters As New ZontalkProtocolParameters
        profile.SetZontalkProtocolParameters(parameters)
        _device = New Device(profile.GetSocketDeviceParametersObjcet(True), Nothing)
        _protocol = New ZontalkProtocol(_device, parameters)
        _device.Configure()
        If _device.Connect() <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed connecting to server [", profile.ServerIPAddress, ":", CStr(profile.ServerPortNo), "]"), 0, _errorInfo, -1)
            Return 1
        End If
        If _protocol.StartProtocol() <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed reading ENQ character from server", 0, _errorInfo, -1)
            Return 1
        End If
        Return 0
    End Function

    Protected Sub DisconnectFromService()
        If _device IsNot Nothing AndAlso _device.Connected Then _device.Disconnect()
    End Sub

    ''' <summary>
    ''' Sends one request and receives the files the service sends for it into the working folder of
    ''' the profile, made when missing. Returns DownloadComponent's result: 0, 1 failed, 2 cancelled.
    ''' </summary>
    Protected Function RequestAndDownload(profile As ZontalkProfile, request As String) As Integer
        If _protocol.SendPacket(request) <> 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed sending request to server", 0, _errorInfo, -1)
            Return If(_cancel, 2, 1)
        End If
        If Not String.IsNullOrEmpty(profile.WorkingFolder) Then IO.Directory.CreateDirectory(FileSystem.ParsePath(profile.WorkingFolder))
        Dim result As Integer = _download.DownloadFile(profile, _packet, _protocol)
        If result = 0 Then _download.LogDownloadedFiles()
        Return result
    End Function

    Public Overridable ReadOnly Property CurrentFile As String Implements IRunProfile.CurrentFile
        Get
            Return _download.CurrentFile
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentFileSize As Long Implements IRunProfile.CurrentFileSize
        Get
            Return _download.CurrentFileSize
        End Get
    End Property

    Public Overridable ReadOnly Property CurrentFilePosition As Long Implements IRunProfile.CurrentFilePosition
        Get
            Return _download.CurrentFilePosition
        End Get
    End Property

    Public ReadOnly Property StatusMessage As String Implements IRunProfile.StatusMessage
        Get
            Return _download.StatusMessage
        End Get
    End Property

    ''' <summary>
    ''' The runner's own error, else the file receiver's.
    ''' </summary>
    Public ReadOnly Property ErrorInformation As ErrorInfo Implements IRunProfile.ErrorInformation
        Get
            If _errorInfo Is Nothing Then Return _download.ErrorInformation
            Return _errorInfo.GetCopy
        End Get
    End Property

    ''' <summary>
    ''' Also ends a read or send that is waiting on the service.
    ''' </summary>
    Public Property Cancel As Boolean Implements IRunProfile.Cancel
        Get
            Return _cancel
        End Get
        Set(value As Boolean)
            _cancel = value
            _download.Cancel = value
            If value AndAlso _protocol IsNot Nothing Then _protocol.Cancel()
        End Set
    End Property

End Class
