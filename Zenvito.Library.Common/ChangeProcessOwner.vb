''' <summary>
''' Calls the native RunCurrentProcessAs routine with a domain, user name and password, and reduces
''' its result to a small code set. RunProcessAs adds a terminator to each string and logs null
''' input and exceptions against the shared error field. ErrorInformation reads that field.
''' </summary>
Public Class ChangeProcessOwner
    Private _errorInfo As ErrorInfo
    Private Declare Function RunCurrentProcessAs Lib "intvbrtl.dll" Alias "RunCurrentProcessAs" (ByVal domain As String, _
      ByVal username As String, ByVal password As String) As Integer

    Public Sub New()
    End Sub
    
    Public Function RunProcessAs(ByVal domain As String, _
      ByVal userName As String, ByVal password As String) As Integer
        ' Stays 1 when an argument is Nothing or an exception is caught, so callers can see 1, 0
        ' or -1.
        Dim retVal As Integer = 1
        Try
            If (domain Is Nothing Or userName Is Nothing Or password Is Nothing) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Else
                ' Each value gets a trailing character with code 0 before being passed to the
                ' native routine.
                domain = domain & Convert.ToChar(CShort(0))
                userName = userName & Convert.ToChar(CShort(0))
                password = password & Convert.ToChar(CShort(0))

                retVal = RunCurrentProcessAs(domain, userName, password)

                ' modify return value, to be consistent with internal library
                If (retVal <> -1) Then
                    ' Any native result other than -1, for example 5, becomes 0, while -1 is
                    ' returned unchanged.
                    retVal = 0 'success
                End If
            End If
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, _errorInfo, -1)
        End Try
        Return retVal
    End Function
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If (_errorInfo Is Nothing) Then
                ' With no error details held, callers get a new empty ErrorInfo instead of
                ' Nothing.
                Return New ErrorInfo
            End If
            Return _errorInfo.GetCopy
        End Get
    End Property
End Class
