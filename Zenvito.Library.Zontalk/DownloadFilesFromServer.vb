Imports Zenvito.Library.Common

''' <summary>
''' Zontalk service client download: asks the service for the full or partial download of the
''' profile's application and receives the files into the working folder.
''' </summary>
Friend Class DownloadFilesFromServer
    Inherits ZontalkServiceClient

    Public Overrides Function RunProfile(ByRef profile As ZontalkProfile) As Integer
        Dim result As Integer = 1
        Dim request As String = ""
        Try
            If ConnectToService(profile) = 0 AndAlso
               _packet.BuildDownloadRequestPacket(profile.PlatformName, profile.ZontalkDownloadType = ZontalkProfile.DownloadType.FullDownload,
                                                  profile.ApplicationName, profile.TerminalId, profile.EpromId, profile.BlockSize, profile.PTID,
                                                  profile.MemorySize, profile.ConfigTitle, profile.ReleaseTitle, True, request) = 0 Then
                result = RequestAndDownload(profile, request)
            End If
        Finally
            DisconnectFromService()
        End Try
        If _cancel Then result = 2
        Return result
    End Function

End Class
