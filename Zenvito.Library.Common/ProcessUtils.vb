''' <summary>
''' Starts an external program, optionally with arguments, and returns without waiting for it to
''' finish. A null or empty program name is logged and skipped, and an informational entry can be
''' logged before the start. Any exception is logged through ApplicationLog.LogException instead of
''' reaching the caller.
''' </summary>
Public Class ProcessUtils

    Public Shared Sub ShellProcess(exe As String, logShelling As Boolean, Optional arguments As String = "")

        If exe Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If exe.Length = 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Warning_Condition, "cmdLine parameter value is a zero length string", 0, New ErrorInfo(), -1)
            Else
                Try
                    Using shellProc As New Process()
                    shellProc.StartInfo.FileName = exe

                    If arguments.Length > 0 Then
                        shellProc.StartInfo.Arguments = arguments
                    End If

                    If logShelling Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Enm_Informational_Condition, TextUtils.Concatenate("About to shell [Exe=", exe, ", Args=", arguments, "]", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
                    End If

                    ' Once Start returns, the Using block disposes only the Process object; the
                    ' started program keeps running.
                    shellProc.Start()
                    End Using
                Catch ex As Exception
                    ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
                End Try
            End If
        End If
    End Sub
End Class
