''' <summary>
''' Contract for running a ZontalkProfile to an Integer result while reporting file progress, status
''' and error details, with settable cancellation.
''' </summary>
Interface IRunProfile
    Function RunProfile(ByRef profile As ZontalkProfile) As Integer
    ReadOnly Property CurrentFile() As String
    ReadOnly Property CurrentFileSize() As Long
    ReadOnly Property CurrentFilePosition() As Long
    ReadOnly Property StatusMessage() As String
    ReadOnly Property ErrorInformation() As Zenvito.Library.Common.ErrorInfo
    Property Cancel() As Boolean
End Interface
