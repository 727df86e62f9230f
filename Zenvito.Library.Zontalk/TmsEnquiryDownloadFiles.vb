Imports System.IO
Imports Zenvito.Library.Common

''' <summary>
''' Zontalk service client TMS enquiry: tells the service the components held (the component file,
''' one "name~version" a line; none held asks for all), downloads each component it answers with
''' into the components folder and records their versions in the component file.
''' </summary>
Friend Class TmsEnquiryDownloadFiles
    Inherits ZontalkServiceClient

    ''' <summary>
    ''' RunProfile returns 0 on success, 1 on failure and 2 when cancelled. Result starts at 1, so a
    ''' failed connection or a request packet that can't be built ends the run as 1 without any log
    ''' entry here.
    ''' </summary>
    Public Overrides Function RunProfile(ByRef profile As ZontalkProfile) As Integer
        Dim result As Integer = 1
        Dim request As String = ""
        Dim response As String = ""
        Dim workingFolder As String = profile.WorkingFolder
        ' When no components folder is set, the working folder serves as the components folder.
        Dim folder As String = If(String.IsNullOrEmpty(profile.ComponentsFolder), workingFolder, profile.ComponentsFolder)
        Dim listFile As String = ""
        Dim components As String() = Nothing

        If Not String.IsNullOrEmpty(profile.ComponentFileName) Then
            listFile = FileSystem.ParsePath(folder) & profile.ComponentFileName
            ' Blank lines are dropped. Components stays Nothing when no component file name is set
            ' or the file doesn't exist, and the request builder is given that Nothing.
            If File.Exists(listFile) Then components = File.ReadAllLines(listFile).Where(Function(x) x.Length > 0).ToArray()
        End If

        Try
            If ConnectToService(profile) = 0 AndAlso _packet.BuildTMSDownloadRequestPacket(profile, request, components) = 0 Then
                If _protocol.SendPacket(request) <> 0 OrElse _protocol.ReadPacket(response) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed TMS enquiry with server", 0, _errorInfo, -1)
                Else
                    ' Response code 2 means nothing new, 0 means the packet now lists components,
                    ' and any other value is logged as invalid and leaves result at 1.
                    Select Case _packet.BreakOutTMSEnquiryResponsePacket(response)
                        Case 2
                            ' The service has nothing new for this terminal.
                            result = 0
                        Case 0
                            ' During the downloads the profile's working folder is the components
                            ' folder. The Finally block puts the caller's folder back whatever
                            ' happens.
                            profile.WorkingFolder = folder
                            result = 0
                            For i As Integer = 0 To _packet.NoOfComponents - 1
                                ' The loop stops at the first component that fails, so later
                                ' components are neither requested nor recorded.
                                If result <> 0 Then Exit For
                                If _packet.BuildComponentDownloadRequestPacket(profile, _packet(i), request) = 0 Then
                                    result = RequestAndDownload(profile, request)
                                Else
                                    result = 1
                                End If
                            Next
                            ' The component file is rewritten only when every component downloaded
                            ' and a component file name was set (listFile stays empty otherwise).
                            If result = 0 AndAlso listFile.Length > 0 Then SaveComponentVersions(listFile, components)
                        Case Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Invalid TMS enquiry response from server", 0, _errorInfo, -1)
                    End Select
                End If
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
            result = 1
        Finally
            profile.WorkingFolder = workingFolder
            DisconnectFromService()
        End Try
        ' Cancellation overrides any other result.
        If _cancel Then result = 2
        Return result
    End Function

    ''' <summary>
    ''' Merges the held lines with the answered versions. Example: held {"A~1","B~2"} and an answer
    ''' of A at version 3 give {"B~2","A~3"}, so a replaced line moves to the end.
    ''' </summary>
    Private Sub SaveComponentVersions(listFile As String, held As String())
        Dim versions As New List(Of String)
        If held IsNot Nothing Then versions.AddRange(held)
        For i As Integer = 0 To _packet.NoOfComponents - 1
            Dim name As String = _packet(i)
            ' Matching on name & "~" keeps "AB~1" when the answered component is "A".
            versions.RemoveAll(Function(x) x.StartsWith(name & "~"))
            versions.Add(name & "~" & _packet.ComponentVersion(i))
        Next
        File.WriteAllLines(listFile, versions)
    End Sub

End Class
