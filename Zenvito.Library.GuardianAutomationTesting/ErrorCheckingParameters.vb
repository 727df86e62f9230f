''' <summary>
''' The expected and ignored errors of a log-file check (read by ReadErrorCheckParameters from the
''' ExpectedError and IgnoredError elements under the root of an error check file, filled by
''' LogFileErrorsToList, used by CheckLogFile and UnexpectedError). An ERROR entry that holds
''' the text of either is not unexpected; an expected error must be in the log.
''' </summary>
Public Class ErrorCheckingParameters
    Public Property ExpectedErrors As New List(Of String)
    Public Property IgnoredErrors As New List(Of String)
End Class
