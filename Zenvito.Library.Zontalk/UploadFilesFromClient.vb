Imports System.IO
Imports Zenvito.Library.Common

''' <summary>
''' Zontalk service client upload: asks the service to take files and sends each file of the upload
''' folder that matches the upload file name (a pattern) as open, write and close packets, then ends
''' the session.
''' </summary>
Friend Class UploadFilesFromClient
    Inherits ZontalkServiceClient

    ''' <summary>
    ''' These three fields describe the file being sent and back the CurrentFile, CurrentFileSize
    ''' and CurrentFilePosition properties. Only SendFile sets them.
    ''' </summary>
    Private _currentFile As String = ""
    Private _currentFileSize As Long
    Private _currentFilePosition As Long

    Public Overrides Function RunProfile(ByRef profile As ZontalkProfile) As Integer
        Dim result As Integer = 1
        Dim request As String = ""
        ' With no upload file name, every file in the upload folder is sent.
        Dim pattern As String = If(String.IsNullOrEmpty(profile.UploadFileName), "*", profile.UploadFileName)
        ' The block size is written into two bytes of the write header, so it is capped at 65535.
        ' A block size of 0 or less gives 512, so a BlockSize of 100000 gives 65535.
        Dim blockSize As Integer = If(profile.BlockSize > 0, Math.Min(profile.BlockSize, 65535), 512)

        Try
            If ConnectToService(profile) = 0 AndAlso _packet.BuildUploadFilesRequestPacket(profile, request) = 0 Then
                If _protocol.SendPacket(request) <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed sending upload request to server", 0, _errorInfo, -1)
                Else
                    result = 0
                    ' Files go in the order Directory.GetFiles returns them, and the first failure
                    ' stops the rest.
                    For Each fileName As String In Directory.GetFiles(FileSystem.ParsePath(profile.UploadFolder), pattern)
                        If result <> 0 Then Exit For
                        result = SendFile(fileName, blockSize)
                    Next
                    ' The session-successful packet goes out only after every file was sent, and
                    ' its send result becomes the run's result.
                    If result = 0 Then
                        _packet.BuildSessionSuccessfulPacket(request)
                        result = _protocol.SendPacket(request)
                    End If
                End If
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo)
            result = 1
        Finally
            DisconnectFromService()
        End Try
        If _cancel Then result = 2
        Return result
    End Function

    Private Function SendFile(fileName As String, blockSize As Integer) As Integer
        ' The whole file is read into memory before its open packet is sent.
        Dim data As Byte() = File.ReadAllBytes(fileName)
        Dim packet As String = ""
        _currentFile = fileName
        _currentFileSize = data.Length
        _currentFilePosition = 0
        ' The open packet carries the name without its folder, and the full length.
        _packet.BuildOpenFilePacket(packet, Path.GetFileName(fileName), False, data.Length)
        If _protocol.SendPacket(packet) <> 0 Then Return Failed(fileName)
        While _currentFilePosition < data.Length
            ' Only the last block can be short. For example, 1300 bytes with 512-byte blocks go as
            ' 512, 512 and 276.
            Dim size As Integer = CInt(Math.Min(blockSize, data.Length - _currentFilePosition))
            ' Type, 2-byte size and 4-byte offset as BuildWriteDataToFilePacket lays them out,
            ' then the bytes as they are.
            Dim offset As Integer = CInt(_currentFilePosition)
            ' Seven header bytes follow: 'W', the size high byte first, then the offset high byte
            ' first. A size of 276 at offset 1024 gives 57 01 14 00 00 04 00.
            Dim write As Byte() = New Byte() {Asc("W"), CByte(size >> 8), CByte(size And 255),
                CByte((offset >> 24) And 255), CByte((offset >> 16) And 255), CByte((offset >> 8) And 255), CByte(offset And 255)}
            If _protocol.SendPacket(ByteArrayUtils.Concatenate(write, ByteArrayUtils.Extract(data, offset, offset + size - 1), Nothing)) <> 0 Then Return Failed(fileName)
            ' The position advances only after the block was sent, so CurrentFilePosition counts
            ' bytes handed to the protocol.
            _currentFilePosition += size
        End While
        _packet.BuildCloseFilePacket(packet)
        If _protocol.SendPacket(packet) <> 0 Then Return Failed(fileName)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, TextUtils.Concatenate("Successfully uploaded file [", fileName, "]"))
        Return 0
    End Function

    ''' <summary>
    ''' Logs the file and returns 1, so that each step of SendFile can return its result directly.
    ''' </summary>
    Private Function Failed(fileName As String) As Integer
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Failed uploading file [", fileName, "]"), 0, _errorInfo, -1)
        Return 1
    End Function

    ''' <summary>
    ''' Once a run ends, these keep the values of the last file started.
    ''' </summary>
    Public Overrides ReadOnly Property CurrentFile As String
        Get
            Return _currentFile
        End Get
    End Property

    Public Overrides ReadOnly Property CurrentFileSize As Long
        Get
            Return _currentFileSize
        End Get
    End Property

    Public Overrides ReadOnly Property CurrentFilePosition As Long
        Get
            Return _currentFilePosition
        End Get
    End Property

End Class
