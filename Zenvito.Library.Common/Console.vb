''' <summary>
''' Writes text log entries to standard output for ILog and logs any write failure through
''' ApplicationLog; byte-array entries are ignored.
''' </summary>
Friend Class Console
    Implements ILog

#Region "Methods"

    Public Sub Log(ByVal logData As String) Implements ILog.Log
        Try
            System.Console.WriteLine(logData)
        Catch oException As Exception
            ApplicationLog.LogException(oException, _
                       0, New ErrorInfo, -1)
        End Try
    End Sub

    Public Sub Log(ByVal logData As Byte()) Implements ILog.Log

    End Sub

#End Region

End Class
