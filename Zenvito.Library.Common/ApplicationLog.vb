Imports System.Text

''' <summary>
''' The application log of every part. InitialiseLogging chooses the output (a file, the console
''' or an Android-style file) and the level mask; Log and LogException write an entry when its
''' severity is in the mask and fill the ErrorInfo they are handed. Logging never throws.
''' </summary>
Public Module ApplicationLog

    ''' <summary>
    ''' A bitmap: LogInfo=0x1, LogError=0x2, LogTraffic=0x4, LogWarning=0x8, LogException=0x10,
    ''' LogSql=0x20. The other members are the names callers use for the same six levels.
    ''' </summary>
    Public Enum LogFileSeverity
        None = 0
        LogInfo = &H1
        LogError = &H2
        LogTraffic = &H4
        LogWarning = &H8
        LogException = &H10
        LogSql = &H20
        All = &H3F
        ' The callers' other names for LogInfo.
        Debug = LogInfo
        DEBUGLOG = LogInfo
        DebugSeverity = LogInfo
        E_INFO = LogInfo
        Enm_Informational_Condition = LogInfo
        Enm_Normal_but_Significant_Condition = LogInfo
        Info = LogInfo
        INFO_LOG = LogInfo
        Information = LogInfo
        INT_LOGINFO = LogInfo
        LOG_DEBUG = LogInfo
        LOG_INFO = LogInfo
        LogFileSeverity_Debug1 = LogInfo
        LOGSEVERITY_INFO = LogInfo
        LSF_Information = LogInfo
        Normal = LogInfo
        RESULTS = LogInfo
        Severity_Info = LogInfo
        Trace = LogInfo
        TraceLevel = LogInfo
        Verbose = LogInfo
        ' The callers' other names for LogError.
        _error = LogError
        Alert = LogError
        ApplicationError = LogError
        ApplicationErrors = LogError
        Critical = LogError
        CriticalError = LogError
        E_ERROR = LogError
        ERR = LogError
        ERR_LOG_ALWAYS = LogError
        [Error] = LogError
        Error_ = LogError
        ERROR_MESSAGE = LogError
        ERRORCON = LogError
        ErrorLevel = LogError
        ERRORLOG = LogError
        Errors = LogError
        ErrorSev = LogError
        ErrorSeverity = LogError
        FAIL = LogError
        Failure = LogError
        Fatal = LogError
        Fault = LogError
        important = LogError
        LOG_ERROR = LogError
        LOGFILE_ERROR = LogError
        LogFileSeverity_Errors = LogError
        LOGSEVERITY_ERROR = LogError
        LSF_Error = LogError
        Security = LogError
        Severe = LogError
        Severe_Error = LogError
        Severity_Error = LogError
        SVRFAIL = LogError
        Unrecoverable = LogError
        ' The callers' other names for LogTraffic.
        FileTransfer = LogTraffic
        STATUS = LogTraffic
        ' The callers' other names for LogWarning.
        ApplicationWarning = LogWarning
        Enm_Warning_Condition = LogWarning
        Exclamation = LogWarning
        INT_LOGWARNING = LogWarning
        LogFileSeverity_Warning = LogWarning
        SerrWarning = LogWarning
        Warn = LogWarning
        Warning = LogWarning
        WARNING1 = LogWarning
        WARNING_ERROR = LogWarning
        WARNING_MESSAGES = LogWarning
        Warnings = LogWarning
        WarningSeverity = LogWarning
        ' The callers' other names for LogException.
        Exception = LogException
        EXCEPTIONLOG = LogException
        ' The callers' other names for LogSql.
        SQL = LogSql
    End Enum

    ''' <summary>
    ''' Where the entries go. Every file name callers use writes to a LogFile.
    ''' </summary>
    Public Enum LogOutputType
        File = 0
        ToConsole = 1
        AndroidFile = 2
        FlatFile = File
        LOG_FILETYPE_YYYYMM = File
        OP_LOG_FILE = File
        OUTPUT_FILE = File
        SimpleFile = File
        ToLogFile = File
        ToSpecificFile = File
    End Enum

    ''' <summary>
    ''' Passed as the error code of an entry by the parts that log on their own behalf.
    ''' </summary>
    Public Enum ApplicationId
        COMMON_LOGGING = 1
    End Enum

    ''' <summary>
    ''' One log: its output, level mask and switches.
    ''' </summary>
    Private Class LogSettings
        Public Output As ILog = Nothing
        Public SeverityMask As Integer = LogFileSeverity.All
        Public Enabled As Boolean = True
        Public ObscureNumerics As Boolean = False
    End Class

    Private ReadOnly _lock As New Object
    ''' <summary>The log of each assembly that called InitialiseLogging.</summary>
    Private ReadOnly _logs As New Dictionary(Of Reflection.Assembly, LogSettings)
    ''' <summary>The process log: that of the first assembly to call InitialiseLogging (the host).</summary>
    Private ReadOnly _processLog As New LogSettings

    ''' <summary>
    ''' Sets the output and the level mask of the calling assembly's own log, as if each assembly held
    ''' its own ApplicationLog; the first caller's log is also the process log. The applicationId,
    ''' showTimestamp, showSeverity and showThreadId arguments are taken as the callers pass them and not used.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Public Sub InitialiseLogging(outputType As LogOutputType, logFile As String,
                                 Optional archiveLogFile As Boolean = True,
                                 Optional severityMask As LogFileSeverity = LogFileSeverity.All,
                                 Optional applicationId As Integer = 0,
                                 Optional showTimestamp As Boolean = True,
                                 Optional obscureNumerics As Boolean = False,
                                 Optional showSeverity As Boolean = True,
                                 Optional maxLogFileSize As Integer = 0,
                                 Optional showThreadId As Boolean = False)
        SyncLock _lock
            Dim caller As Reflection.Assembly = New StackFrame(1).GetMethod().DeclaringType.Assembly
            Dim settings As LogSettings = Nothing
            If Not _logs.TryGetValue(caller, settings) Then
                settings = If(_logs.Count = 0, _processLog, New LogSettings)
                _logs.Add(caller, settings)
            End If
            Select Case outputType
                Case LogOutputType.ToConsole
                    settings.Output = New Console
                Case LogOutputType.AndroidFile
                    settings.Output = New LogAndroid(logFile, maxLogFileSize)
                Case Else
                    settings.Output = New LogFile(logFile, archiveLogFile, maxLogFileSize)
            End Select
            settings.SeverityMask = severityMask
            settings.ObscureNumerics = obscureNumerics
            settings.Enabled = True
        End SyncLock
    End Sub

    Public Sub EnableLogging()
        CallersLog().Enabled = True
    End Sub

    Public Sub DisableLogging()
        CallersLog().Enabled = False
    End Sub

    ''' <summary>
    ''' The log of the nearest caller on the stack whose assembly set up its own, else the process log.
    ''' </summary>
    Private Function CallersLog() As LogSettings
        SyncLock _lock
            If _logs.Count > 1 Then
                For Each frame As StackFrame In New StackTrace().GetFrames()
                    Dim method As Reflection.MethodBase = frame.GetMethod()
                    Dim settings As LogSettings = Nothing
                    If method IsNot Nothing AndAlso method.DeclaringType IsNot Nothing AndAlso _logs.TryGetValue(method.DeclaringType.Assembly, settings) Then
                        Return settings
                    End If
                Next
            End If
            Return _processLog
        End SyncLock
    End Function

    Public Sub Log(severity As LogFileSeverity, message As String, Optional errorCode As Integer = 0, Optional ByRef errorInfo As ErrorInfo = Nothing, Optional logFileIndex As Integer = -1)
        FillErrorInfo(errorInfo, message, errorCode)
        Try
            Dim settings As LogSettings = CallersLog()
            If IsLogged(settings, severity) Then
                If settings.ObscureNumerics AndAlso message IsNot Nothing Then
                    message = ObscureData.ObscureNumericStrings(message, 13, 6, 4)
                End If
                SyncLock _lock
                    settings.Output.Log(String.Concat(EntryHeader(severity), message))
                End SyncLock
            End If
        Catch ex As Exception
            'Logging never fails its caller
        End Try
    End Sub

    Public Sub Log(severity As LogFileSeverity, message As Byte(), Optional errorCode As Integer = 0, Optional ByRef errorInfo As ErrorInfo = Nothing, Optional logFileIndex As Integer = -1)
        FillErrorInfo(errorInfo, If(message Is Nothing, "", Encoding.UTF8.GetString(message)), errorCode)
        Try
            Dim settings As LogSettings = CallersLog()
            If IsLogged(settings, severity) AndAlso message IsNot Nothing Then
                If settings.ObscureNumerics Then
                    message = ObscureData.ObscureNumericStrings(message, 13, 6, 4)
                End If
                SyncLock _lock
                    settings.Output.Log(ByteArrayUtils.Concatenate(Encoding.UTF8.GetBytes(EntryHeader(severity)), message, Nothing))
                End SyncLock
            End If
        Catch ex As Exception
            'Logging never fails its caller
        End Try
    End Sub

    Public Sub LogException(ex As Exception, Optional errorCode As Integer = 0, Optional ByRef errorInfo As ErrorInfo = Nothing, Optional logFileIndex As Integer = -1)
        If ex Is Nothing Then
            Log(LogFileSeverity.LogError, "Null value(s) passed", errorCode, errorInfo, logFileIndex)
        Else
            Log(LogFileSeverity.LogException, ex.ToString, errorCode, errorInfo, logFileIndex)
            errorInfo.ErrorMessage = ex.Message
        End If
    End Sub

    Private Function IsLogged(settings As LogSettings, severity As LogFileSeverity) As Boolean
        Return settings.Enabled AndAlso settings.Output IsNot Nothing AndAlso (settings.SeverityMask And severity) <> 0
    End Function

    Private Function EntryHeader(severity As LogFileSeverity) As String
        Dim name As String
        Select Case severity
            Case LogFileSeverity.LogInfo : name = "INFO"
            Case LogFileSeverity.LogError : name = "ERROR"
            Case LogFileSeverity.LogTraffic : name = "TRAFFIC"
            Case LogFileSeverity.LogWarning : name = "WARNING"
            Case LogFileSeverity.LogException : name = "EXCEPTION"
            Case LogFileSeverity.LogSql : name = "SQL"
            Case Else : name = CInt(severity).ToString
        End Select
        Return String.Concat(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), " ", name, " ")
    End Function

    Private Sub FillErrorInfo(ByRef errorInfo As ErrorInfo, message As String, errorCode As Integer)
        Try
            If errorInfo Is Nothing Then
                errorInfo = New ErrorInfo
            End If
            errorInfo.ErrorMessage = If(message, "")
            errorInfo.ErrorNumber = errorCode
            errorInfo.ErrorSource = New StackFrame(2).GetMethod().Name
        Catch ex As Exception
        End Try
    End Sub

End Module
