''' <summary>
''' The expected and ignored errors of a log-file check (read by ReadErrorCheckParameters, used by
''' LogFileErrorsToList and UnexpectedError). Nothing reads its contents yet.
''' </summary>
Public Class ErrorCheckingParameters
End Class
