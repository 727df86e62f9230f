' Launches an external executable in a hidden window, builds its command line from ordered
' name/value pairs, and can wait for it to exit within a timeout. A constructor sets the
' executable, the wait flag, the timeout and the logging flag. AddParameter calls then queue
' parameters in order. RunUtility turns them into one argument string through
' BuildCommandLineParameters, starts the process and returns 0 or 1. Null arguments are logged
' through ApplicationLog and ignored rather than raised.
Option Strict On
Option Explicit On

Option Compare Binary

Imports System.Diagnostics
Imports System.Threading
Imports System.Windows.Forms
Imports Zenvito.Library.Common

Public Class RunCommandLineUtility

#Region ":: DATA TYPES & MEMBER VARIABLES"
    ''' <summary>
    ''' Passed to every error log call and read back through ErrorInformation.
    ''' </summary>
    Private _errorInfo As ErrorInfo

    Private _executable As String = ""
    Private _waitProcessTermination As Boolean = False
    ''' <summary>
    ''' Milliseconds, so the default of 180000 is three minutes. Constructors replace it only with a
    ''' positive value.
    ''' </summary>
    Private _maximumWaitTimeout As Integer = 180000

    Private Structure Parameters
        Dim parameterName As String
        Dim parameterValue As String
    End Structure

    ''' <summary>
    ''' Stays Nothing until the first AddParameter. Each add grows it by exactly one slot, so its
    ''' length always equals _parameterCount.
    ''' </summary>
    Private _parameters() As Parameters
    Private _parameterCount As Integer = 0

    Private _logActivity As Boolean = True

#End Region  ' DATA TYPES & MEMBER VARIABLES

#Region ":: CONSTRUCTORS"

    ''' <summary>
    ''' On a Nothing executable this logs and returns, so _executable stays "" and the flags keep
    ''' their defaults.
    ''' </summary>
    Public Sub New(ByVal executable As String, ByVal waitProcessTermination As Boolean)
        If executable Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return

        Else

            _executable = executable
            _waitProcessTermination = waitProcessTermination

        End If

    End Sub

    Public Sub New(ByVal executable As String, ByVal waitProcessTermination As Boolean, ByVal logActivity As Boolean)
        If executable Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return

        Else

            _executable = executable
            _logActivity = logActivity
            _waitProcessTermination = waitProcessTermination

        End If

    End Sub

    ''' <summary>
    ''' A zero or negative timeout keeps the default 180000 rather than making the wait end at once.
    ''' </summary>
    Public Sub New(ByVal executable As String, ByVal waitProcessTermination As Boolean, ByVal maximumWaitTimeout As Integer)
        If executable Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return

        Else

            _executable = executable
            _waitProcessTermination = waitProcessTermination
            If maximumWaitTimeout > 0 Then _maximumWaitTimeout = maximumWaitTimeout

        End If

    End Sub

    Public Sub New(ByVal executable As String, ByVal waitProcessTermination As Boolean, ByVal maximumWaitTimeout As Integer, ByVal logActivity As Boolean)
        If executable Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return

        Else

            _executable = executable
            _waitProcessTermination = waitProcessTermination
            _logActivity = logActivity
            If maximumWaitTimeout > 0 Then _maximumWaitTimeout = maximumWaitTimeout

        End If

    End Sub

#End Region  ' CONSTRUCTORS

#Region ":: PUBLIC METHODS"

    ''' <summary>
    ''' Example: ("/a","") and ("/b","x") give " /a /b x ", with a leading space and a space after
    ''' every entry. No parameters give "". Names and values are appended verbatim, without quoting.
    ''' </summary>
    Public Function BuildCommandLineParameters() As String
        Dim consolidatedParameters As New System.Text.StringBuilder("")

        With consolidatedParameters

            Dim counter As Integer = 0

            If _parameterCount > 0 Then
                .Append(" ")

                For counter = 0 To _parameterCount - 1
                    .Append(_parameters(counter).parameterName)

                    ' A value of "" is what the one-argument AddParameter stores, so a bare switch
                    ' gets no separator or value.
                    If _parameters(counter).parameterValue.Length > 0 Then
                        .Append(" ")
                        .Append(_parameters(counter).parameterValue)
                    End If

                    .Append(" ")
                Next counter
            End If

        End With

        Return consolidatedParameters.ToString()
    End Function

    Public Sub AddParameter(ByVal parameterName As String)
        If parameterName Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return

        Else

            ' The upper bound is the current count, which opens exactly one new slot at index
            ' _parameterCount while keeping earlier entries. The array is copied on every add.
            ReDim Preserve _parameters(_parameterCount)
            _parameters(_parameterCount).parameterName = parameterName
            _parameters(_parameterCount).parameterValue = ""
            _parameterCount += 1

        End If
    End Sub

    Public Sub AddParameter(ByVal parameterName As String, ByVal parameterValue As String)
        ' Or evaluates both sides, and either one being Nothing means nothing is added.
        If parameterName Is Nothing Or parameterValue Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
            Return

        Else

            ReDim Preserve _parameters(_parameterCount)
            _parameters(_parameterCount).parameterName = parameterName
            _parameters(_parameterCount).parameterValue = parameterValue
            _parameterCount += 1

        End If
    End Sub

    ''' <summary>
    ''' Returns 0 when the process started and no wait was asked, or when it exited before the
    ''' deadline. Returns 1 when Process.Start gave Nothing or the wait timed out. The exit code is
    ''' never read.
    ''' </summary>
    Public Function RunUtility() As Integer
        RunUtility = 1  ' default error return value

        Dim consolidatedParameters As String = BuildCommandLineParameters()
        Dim processStartInformation As New ProcessStartInfo(_executable, consolidatedParameters)
        processStartInformation.WindowStyle = ProcessWindowStyle.Hidden

        If _logActivity = True Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, TextUtils.Concatenate("About to shell [Executable=", _executable, ", CoammadLineParameters=", consolidatedParameters, "]", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)

        End If

        processStartInformation.UseShellExecute = False

        Dim runProcess As Process = Process.Start(processStartInformation)

        If runProcess Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Process object is nothing", 0, _errorInfo, -1)  ' log error and abort

        Else

            If _waitProcessTermination = True Then

                ' The deadline is fixed once from the wall clock. With 180000 and a start at
                ' 10:00:00, polling stops after 10:03:00.
                Dim waitUntilHowLong As Date = Date.Now.AddMilliseconds(_maximumWaitTimeout)

                ' Polls every 250 ms and pumps the Windows Forms message queue between polls, so a
                ' calling UI thread keeps processing messages. An exit is noticed up to about 250
                ' ms late.
                While Date.Now <= waitUntilHowLong And runProcess.HasExited = False
                    Thread.Sleep(250)
                    Application.DoEvents()
                End While

                If runProcess.HasExited = True Then

                    If _logActivity = True Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "External process has completed", 0, Nothing, -1)
                    End If

                    RunUtility = 0

                Else

                    ' This is logged even when _logActivity is False. The child process is left
                    ' running.
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "Timed out waiting for external process to complete", 0, Nothing, -1)

                End If

            Else
                RunUtility = 0

            End If

            ' Releases only this Process object's resources. It does not end a process that is
            ' still running after a timeout.
            runProcess.Dispose()
        End If

        Return RunUtility  ' return 1 for error

    End Function

#End Region  ' PUBLIC METHODS

#Region ":: PUBLIC PROPERTIES"

    ''' <summary>
    ''' Hands out a copy or a new empty ErrorInfo, so callers never get the internal instance.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo()  ' clean error info object

            Else
                Return _errorInfo.GetCopy  ' report error information

            End If
        End Get
    End Property

#End Region  ' PUBLIC PROPERTIES

End Class
