' Starts, stops and pauses Windows services on this or a named machine through ServiceController,
' reads service details and start modes through WMI, and force-kills service processes. Methods
' return 0 for success and 1 for failure, and most turn a 1 into 0 when DoesServiceExist finds no
' service whose name or display name contains the given text. Caught errors go to the log and to
' the ErrorMessage of the one ErrorInfo built in New, which the polling stop and start overloads
' read back. Those overloads call the simpler by-name methods, then poll GetServiceStatus while
' updating CurrentOperationTime; ReadServiceInformation fills a shared array that
' PopulateServiceInfo completes.
Imports System
Imports system.Runtime.InteropServices
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Data.Odbc
Imports System.Text.RegularExpressions
Imports system.Management
Imports System.ServiceProcess.ServiceController
Imports System.Threading


''' <summary>
''' Each instance keeps its own error record, timing counters and result arrays, so a caller that
''' wants ErrorInformation, CurrentOperationTime or SericesQueried must read them from the same
''' instance that ran the operation.
''' </summary>
Public Class WindowsServices
    ''' <summary>
    ''' Requested action for ChangeServiceStatus, VerifyServiceStatusChanged, ReadServiceInformation
    ''' and ChangeServiceStatusRemoteMachine. AnyStatus only has meaning in ReadServiceInformation,
    ''' where it drops the state test; VerifyStatus matches no Select Case in this class, so
    ''' ChangeServiceStatus returns 1 for it and ReadServiceInformation admits no service with it.
    ''' </summary>
    Public Enum ServiceStatus
        StartService = 1
        PauseService = 2
        StopService = 3
        AnyStatus = 4
        VerifyStatus = 5
    End Enum

    ''' <summary>
    ''' Chooses the display-name regex that ReadServiceInformation applies; VIEW_OTHER takes the
    ''' caller's servicePattern instead, and VIEW_ALL also admits services that its regex misses.
    ''' </summary>
    Public Enum ViewServices
        VIEW_ZENVITOONLY = 0
        VIEW_ZENVITOANDSQL = 1
        VIEW_ALL = 2
        VIEW_OTHER = 3
    End Enum
    ''' <summary>
    ''' One entry of the dictionaries passed to VerifyServiceStatusChanged and KillService; only
    ''' ServiceName and ProcessID are read in this class, the ID being the process that
    ''' ForceKillofService ends.
    ''' </summary>
    Public Structure ServiceInfo
        Dim ServiceName As String
        Dim ServiceConfigBitmap As Integer
        Dim ServiceDisplayName As String
        Dim ProcessID As Integer
    End Structure
    ''' <summary>
    ''' One row produced by ReadServiceInformation: ServiceController supplies the names and
    ''' dependent service names, and PopulateServiceInfo adds path, start mode and state from WMI.
    ''' strDependentServices stays Nothing for a service with no dependents, because the array is
    ''' only ReDimmed inside the dependents loop.
    ''' </summary>
    Public Structure INSTALLED_SERVICES
        Dim strName As String
        Dim strDisplayName As String
        Dim strDescription As String
        Dim strState As String
        Dim strStartMode As String
        Dim strPathName As String
        Dim strDependentServices() As String
    End Structure

    Private Structure QUERY_SERVICE_CONFIG
        Dim dwServiceType As Long
        Dim dwStartType As Long
        Dim dwErrorControl As Long
        Dim lpBinaryPathName As Long
        Dim lpLoadOrderGroup As Long
        Dim dwTagId As Long
        Dim lpDependencies As Long
        Dim lpServiceStartName As Long
        Dim lpDisplayName As Long
    End Structure

    Private Structure SERVICE_STATUS
        Dim dwServiceType As Long
        Dim dwCurrentState As Long
        Dim dwControlsAccepted As Long
        Dim dwWin32ExitCode As Long
        Dim dwServiceSpecificExitCode As Long
        Dim dwCheckPoint As Long
        Dim dwWaitHint As Long
    End Structure

    Private Structure SERVICE_STATUS_PROCESS
        Dim dwServiceType As Long
        Dim dwCurrentState As Long
        Dim dwControlsAccepted As Long
        Dim dwWin32ExitCode As Long
        Dim dwServiceSpecificExitCode As Long
        Dim dwCheckPoint As Long
        Dim dwWaitHint As Long
        Dim dwProcessId As Long
        Dim dwServiceFlags As Long
    End Structure
    Enum ReturnValue
        ServiceNotRunning = 1
        ServiceCantStart = 2
    End Enum
    ''' <summary>
    ''' Created once in New and passed to every log call; this class assigns its ErrorMessage only
    ''' in Catch blocks, and the polling StopServicebyName and StartServicebyName overloads read it
    ''' back into their failure messages.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Count of rows in _stServices that PopulateServiceInfo completed, and also the index the next
    ''' matched service is written to; reset to 0 at the start of each ReadServiceInformation call.
    ''' </summary>
    Private _lServiceCount As Integer
    ''' <summary>
    ''' Rows built by ReadServiceInformation; PopulateServiceInfo writes into it by index, so the
    ''' row must already exist when that method is called.
    ''' </summary>
    Private _stServices() As INSTALLED_SERVICES
    ''' <summary>
    ''' Seconds elapsed in the current wait of the four-argument stop or three-argument start,
    ''' exposed through CurrentOperationTime so a caller can show progress while DoEvents runs its
    ''' handlers.
    ''' </summary>
    Private _lCurrentOperationTime As Integer
    ''' <summary>
    ''' Upper limit of that wait in seconds; both polling overloads set it to 20 before they begin.
    ''' </summary>
    Private _lMaxOperationTime As Integer
    ''' <summary>
    ''' Service names that VerifyServiceStatusChanged checked and did not skip, in dictionary order;
    ''' it always keeps one slot, which holds Nothing when no name was checked.
    ''' </summary>
    Private _servicesUsed() As String


    ''' <summary>
    ''' Issues a stop request to the service whose ServiceName equals serviceName ignoring case, on
    ''' computerName or on the local machine when it is empty. 0 means the request was sent or the
    ''' service was already stopped or stopping; it does not wait for the Stopped state, which the
    ''' four-argument overload polls for. A blank name logs an error and goes straight to the
    ''' existence check.
    ''' </summary>
    Public Function StopServicebyName(ByVal serviceName As String, Optional ByVal computerName As String = "") As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController

        If serviceName Is Nothing OrElse serviceName.Trim = "" Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service Name has not been entered - cannot stop Service", 0, _errorInfo)
        Else
            Try

                ' An empty computerName selects the GetServices overload without a machine name,
                ' which lists local services.
                If computerName <> "" Then
                    serviceControllers = ServiceProcess.ServiceController.GetServices(computerName)
                Else
                    serviceControllers = ServiceProcess.ServiceController.GetServices()
                End If

                For Each service As ServiceProcess.ServiceController In serviceControllers

                    ' UCase on both sides makes the match ignore case, so "abc" finds a service
                    ' named "ABC".
                    If UCase(service.ServiceName) = UCase(serviceName) Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "StopServicebyName.  Service = " & service.ServiceName, 0, _errorInfo)
                        ' StopPending counts as done, so a service already winding down is not
                        ' sent a second Stop.
                        If service.Status = ServiceProcess.ServiceControllerStatus.Stopped OrElse _
                            service.Status = ServiceControllerStatus.StopPending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Service " & service.ServiceName & " has already Stopped", 0, _errorInfo)
                        Else
                            service.Stop()
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to stop Service " & service.ServiceName, 0, _errorInfo)
                            rtrn = 0
                        End If
                    End If
                Next
            Catch ex As ComponentModel.Win32Exception
                ' ErrorMessage gets the code, message and inner exception text so the
                ' four-argument overload can append it to its failure log line.
                ApplicationLog.logException(ex, ex.ErrorCode, _errorInfo)
                _errorInfo.ErrorMessage = "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException)
                _errorInfo.ErrorMessage = "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException)
            Catch ex As InvalidOperationException
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message
            Catch ex As System.Exception
                ApplicationLog.logException(ex, , _errorInfo)
                _errorInfo.ErrorMessage = ex.Message
            End Try
        End If
        ' A 1 here means no ServiceName matched exactly or an exception was caught.
        ' DoesServiceExist returns 1 only when no service's name or display name contains
        ' serviceName, and that case is reported as 0; a service that exists keeps 1. For example,
        ' a display name passed here matches no ServiceName, but DoesServiceExist finds it, so the
        ' result stays 1 and ChangeServiceStatus goes on to the display-name method.
        If rtrn = 1 Then
            If DoesServiceExist(serviceName, computerName) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' Stops a service and waits up to 20 seconds for it to reach Stopped, polling
    ''' GetServiceStatus. Unlike the two-argument overload, ComputerName comes first here, and
    ''' DisplayName and Reason are used only in log messages. Returns 0 when the service was already
    ''' stopped or stopped in time, and 1 when the request failed, the wait ran out, or the
    ''' start-mode change below failed.
    ''' </summary>
    Public Function StopServicebyName(ByVal ComputerName As String, ByVal serviceName As String, ByVal DisplayName As String, ByVal Reason As String) As Integer
        Dim rtrn As Integer = 1
        Dim Status As ServiceControllerStatus
        Dim MaxWait As Double
        _lMaxOperationTime = 20
        _lCurrentOperationTime = 0
        ' An already-stopped service returns here, before the start-mode change further down, so
        ' its start mode is left as it is.
        If GetServiceStatus(serviceName, ComputerName) = ServiceControllerStatus.Stopped Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Service " & DisplayName & " on machine " & _
                    ComputerName & " is already stopped.", 0, Nothing)
            Return 0
        End If

        ' This calls the two-argument overload with serviceName first; its 0 only means a stop
        ' request was sent or was not needed, so the loop below is what confirms the stop.
        If StopServicebyName(serviceName, ComputerName) = 0 Then
            'look for the Service to be stopped.
            ' Seconds from the ticks of the clock, which unlike Timer do not start again at midnight.
            MaxWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + _lMaxOperationTime
            ' Status starts at the enum's zero default, which is none of the named states, so the
            ' loop body runs at least once. There is no delay inside, so GetServiceStatus is
            ' called back to back until Stopped is seen or the 20 seconds pass.
            Do While (DateTime.Now.Ticks / TimeSpan.TicksPerSecond < MaxWait) And (Status <> ServiceControllerStatus.Stopped)
                Status = GetServiceStatus(serviceName, ComputerName)
                ' DoEvents lets the caller's pending window messages run during the wait, so a
                ' form can repaint and read CurrentOperationTime; those handlers run inside this
                ' call.
                Application.DoEvents()
                ' Elapsed seconds are the limit minus the rounded time left: with 7.4 seconds left
                ' CInt gives 7, so 20 - 7 = 13. CInt rounds halves to even, so 6.5 left gives 6
                ' and 14 elapsed.
                _lCurrentOperationTime = _lMaxOperationTime - CInt(MaxWait - DateTime.Now.Ticks / TimeSpan.TicksPerSecond)

            Loop
            ' Reached when the 20 seconds ran out first; Status then holds the last state read,
            ' and the method returns 1 without the start-mode step.
            If Status <> ServiceControllerStatus.Stopped Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Failed stopping service '" & DisplayName & "' on machine '" & ComputerName & "'.", 0, _errorInfo)
                Return rtrn
            End If

            'The Stopping of the Cryptor services requires special attention.  If a Cryptor Service is disabled using
            'the service controller then it does not execute implying that it is the Cryptor that is causeing the 
            'service to stop.  However if the cryptor service is stopped manually then the service does not stop.
            'What appears to be happening is that the service ctrl attempts to change the status of the service to 'STOPPED'
            'before the service has a chance to first stop the Cryptor process.   So the solution is to set the status of 
            'the Cryptor service to Disabled.
            If InStr(UCase(serviceName), "CRYPTOR") > 0 Then
                ' ChangeServiceStartMode also returns 0 when the mode is already Disabled. A
                ' nonzero result returns 1 here although the service has stopped, and the log text
                ' appends whatever ErrorMessage last held.
                If ChangeServiceStartMode(ComputerName, serviceName, "Disabled") <> 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Failed disabling service '" & DisplayName & "' on machine '" & ComputerName & "'." & _errorInfo.ErrorMessage & ".", 0, _errorInfo)
                    Return rtrn
                End If
                rtrn = 0
            Else
                rtrn = 0
            End If
        Else
            ' Reached when the two-argument call returned 1: an exception was caught, or some
            ' service contains the text but none has exactly that ServiceName. ErrorMessage is
            ' only rewritten when an exception is caught, so otherwise it carries text from an
            ' earlier call.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Failed stopping service '" & DisplayName & "' on machine '" & ComputerName & "'. " & _errorInfo.ErrorMessage & ".", 0, _errorInfo)
        End If
        If rtrn = 0 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Service '" & DisplayName & "' on machine '" & _
           ComputerName & "' successfully stopped. Stop Reason=[" & Reason & "]", 0, _errorInfo)

        End If
        Return rtrn
    End Function
    ''' <summary>
    ''' Same as the two-argument StopServicebyName but compares DisplayName, ignoring case, and
    ''' keeps scanning after a match, so every service with that display name is sent a stop.
    ''' </summary>
    Public Function StopServicebyDisplayName(ByVal displayName As String, Optional ByVal computerName As String = "") As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        Dim bServiceFound As Boolean = False

        If displayName Is Nothing OrElse displayName.Trim = "" Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service Display Name has not been entered - cannot stop Service", 0, _errorInfo)
        Else
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "StopServicebyDisplayName.  Service = " & displayName, 0, _errorInfo)
            Try

                If computerName <> "" Then
                    serviceControllers = ServiceProcess.ServiceController.GetServices(computerName)
                Else
                    serviceControllers = ServiceProcess.ServiceController.GetServices()
                End If

                For Each service As ServiceProcess.ServiceController In serviceControllers

                    If UCase(service.DisplayName) = UCase(displayName) Then
                        bServiceFound = True
                        If service.Status = ServiceProcess.ServiceControllerStatus.Stopped OrElse _
                            service.Status = ServiceControllerStatus.StopPending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot stop Service " & service.ServiceName & " because it's already stopped", 0, _errorInfo)
                        Else
                            service.Stop()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to stop Service " & service.DisplayName, 0, _errorInfo)

                        End If


                    End If
                Next
            Catch ex As ComponentModel.Win32Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)
                _errorInfo.ErrorMessage = "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException)
            Catch ex As InvalidOperationException
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message
            Catch ex As System.Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message
            End Try
        End If
        ' DoesServiceExist receives the display name and tests it as a substring of both names, so
        ' a display name found in no installed service turns the 1 into 0.
        If rtrn = 1 Then
            If DoesServiceExist(displayName, computerName) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' Sends a stop to each local service whose display name contains servicepattern,
    ''' case-sensitive, skipping those whose display name also contains a non-empty ignorepattern.
    ''' Requests are not waited on; 0 means at least one matching service was already stopped or was
    ''' sent a stop, or that no service contains the pattern.
    ''' </summary>
    Public Function stopRangeServices(ByVal servicepattern As String, ByVal ignorepattern As String) As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        Try
            serviceControllers = ServiceProcess.ServiceController.GetServices
            For Each service As ServiceProcess.ServiceController In serviceControllers
                ' Contains with an empty servicepattern is true for every name, so an empty
                ' pattern targets all services not excluded by ignorepattern.
                If service.DisplayName.Contains(servicepattern) Then
                    ' The ignore test only runs for a non-empty pattern, because Contains of an
                    ' empty string is true for every name and would skip them all.
                    If ignorepattern <> "" AndAlso service.DisplayName.Contains(ignorepattern) Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Skipping Service " & service.ServiceName, 0, _errorInfo)
                    Else
                        If service.Status.Equals(ServiceControllerStatus.Stopped) OrElse service.Status.Equals(ServiceControllerStatus.StopPending) Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot stop Service " & service.ServiceName & " because it's already stopped", 0, _errorInfo)
                        ElseIf service.CanStop Then
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempting to stop Service " & service.ServiceName, 0, _errorInfo)

                            service.Stop()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to stop Service " & service.ServiceName, 0, _errorInfo)
                        End If
                    End If
                End If
            Next
        Catch ex As ComponentModel.Win32Exception
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & "Message: " & ex.Message & vbNewLine & _
                                "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)
        Catch ex As InvalidOperationException
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & "" & ex.InnerException.Message, 0, _errorInfo)
        Catch ex As System.Exception
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)
        End Try
        ' When matching services existed but none was stopped or found already stopped,
        ' DoesServiceExist finds them and 1 stays; only when nothing contains the pattern does
        ' this become 0.
        If rtrn = 1 Then
            If DoesServiceExist(servicepattern, "") = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function

    ''' <summary>
    ''' Sends a start request to the first service whose ServiceName equals serviceName ignoring
    ''' case, then stops scanning. 0 means the request was sent or the service was running or
    ''' starting; Start returns before the service runs, so the three-argument overload does the
    ''' waiting.
    ''' </summary>
    Public Function StartServicebyName(ByVal serviceName As String, Optional ByVal computerName As String = "") As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        If serviceName Is Nothing OrElse serviceName.Trim = "" Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service Name has not been entered - cannot start Service", 0, _errorInfo)
        Else
            Try

                If computerName <> "" Then
                    serviceControllers = ServiceProcess.ServiceController.GetServices(computerName)
                Else
                    serviceControllers = ServiceProcess.ServiceController.GetServices()
                End If

                For Each service As ServiceProcess.ServiceController In serviceControllers

                    If UCase(service.ServiceName) = UCase(serviceName) Then

                        ' StartPending is treated as started so a service still coming up is not
                        ' sent a second Start.
                        If service.Status = ServiceProcess.ServiceControllerStatus.Running OrElse _
                            service.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot start Service " & service.ServiceName & " because it's already started", 0, _errorInfo)
                        Else
                            service.Start()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to start Service " & service.ServiceName, 0, _errorInfo)

                        End If
                        Exit For

                    End If
                Next
            Catch ex As ComponentModel.Win32Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)
                ' The three-argument overload searches this text for the already-running message,
                ' so the exception's message has to stay in it.
                _errorInfo.ErrorMessage = "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException)
            Catch ex As InvalidOperationException
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message
            Catch ex As System.Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message
            End Try
        End If
        If rtrn = 1 Then
            If DoesServiceExist(serviceName, computerName) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' Starts a service and confirms it stays up: names containing CRYPTOR are first set to start
    ''' automatically, the start goes through the two-argument overload, Running is polled for up to
    ''' 20 seconds, and then the state is watched for 3 more seconds. ComputerName comes first,
    ''' unlike the two-argument overload, and DisplayName is used only in log messages. Returns 0
    ''' when the service stayed running or was reported as already running.
    ''' </summary>
    Public Function StartServicebyName(ByVal ComputerName As String, ByVal serviceName As String, ByVal DisplayName As String) As Integer
        Dim Result As Integer = 1
        Dim MaxWait As Double
        Dim Status As ServiceControllerStatus
        Dim bServiceDisabled As Boolean = False
        _lMaxOperationTime = 20
        _lCurrentOperationTime = 0
        ' InStr returns 0 when the text is absent, so > 0 means the upper-cased name contains it
        ' anywhere. A failed start-mode change sets bServiceDisabled, so no start is attempted and
        ' the method returns 1.
        If InStr(UCase(serviceName), "CRYPTOR") > 0 Then
            If ChangeServiceStartMode(ComputerName, serviceName, "Automatic") <> 0 Then
                bServiceDisabled = True
            End If
        End If

        If bServiceDisabled = False Then

            ' This two-argument call passes serviceName first; its 0 means a start was sent or not
            ' needed, so the loops below decide the result.
            If StartServicebyName(serviceName, ComputerName) = 0 Then

                MaxWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + _lMaxOperationTime
                ' Status starts at zero, not Running, so at least one poll happens; like the stop
                ' overload, the loop has no delay and polls until Running or the limit.
                Do While (DateTime.Now.Ticks / TimeSpan.TicksPerSecond <= MaxWait) And Status <> ServiceControllerStatus.Running
                    Status = GetServiceStatus(serviceName, ComputerName)
                    Application.DoEvents()
                    ' Same progress arithmetic as the stop overload: the 20-second limit minus the
                    ' rounded seconds still left.
                    _lCurrentOperationTime = _lMaxOperationTime - CInt(MaxWait - DateTime.Now.Ticks / TimeSpan.TicksPerSecond)
                Loop
                If Status <> ServiceControllerStatus.Running Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Failed starting service '" & DisplayName & "' on machine '" & ComputerName & "'", 0, _errorInfo)
                Else
                    'this bit of code examines if the service started and then terminated because it could not get the
                    'necessary info to function correctly.

                    Status = ServiceControllerStatus.Running
                    ' The 3-second watch continues only while the state stays Running; any other
                    ' state read, such as StopPending or Stopped, ends it early and the start is
                    ' reported as failed.
                    MaxWait = DateTime.Now.Ticks / TimeSpan.TicksPerSecond + 3
                    Do While (DateTime.Now.Ticks / TimeSpan.TicksPerSecond < MaxWait) And Status = ServiceControllerStatus.Running
                        Status = GetServiceStatus(serviceName, ComputerName)
                        Application.DoEvents()
                    Loop
                    If Status <> ServiceControllerStatus.Running Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Service '" & DisplayName & "' on machine '" & ComputerName & "' started and then stopped.", 0, _errorInfo)
                    Else
                        Result = 0
               
                    End If
                End If
            Else
                ' ErrorMessage is whatever the last failing call on this instance wrote. The
                ' text is searched for the already-running message, ignoring case only, so any
                ' other wording goes to the failure branch.
                Dim strError As String = _errorInfo.ErrorMessage
                If InStr(UCase(strError), "AN INSTANCE OF THE SERVICE IS ALREADY RUNNING.") > 0 Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Service " & DisplayName & " on machine " & _
                                        ComputerName & " already started.", 0, _errorInfo)
                    Result = 0
                Else
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Failed starting service '" & DisplayName & "' on machine '" & ComputerName & "'. " & strError, 0, _errorInfo)

                End If

            End If

        End If
        Return Result


    End Function
    ''' <summary>
    ''' Display-name version of the two-argument start: every service whose DisplayName equals
    ''' displayName ignoring case is sent a start, without the Exit For used by the by-name method.
    ''' </summary>
    Public Function StartServicebyDisplayName(ByVal displayName As String, Optional ByVal computerName As String = "") As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        If displayName Is Nothing OrElse displayName.Trim = "" Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service Display Name has not been entered - cannot start Service", 0, _errorInfo)
        Else
            Try

                If computerName <> "" Then
                    serviceControllers = ServiceProcess.ServiceController.GetServices(computerName)
                Else
                    serviceControllers = ServiceProcess.ServiceController.GetServices()
                End If

                For Each service As ServiceProcess.ServiceController In serviceControllers

                    If UCase(service.DisplayName) = UCase(displayName) Then
                        If service.Status = ServiceProcess.ServiceControllerStatus.Running OrElse _
                            service.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot start Service " & service.DisplayName & " because it's already started", 0, _errorInfo)
                        Else
                            service.Start()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to start Service " & service.DisplayName, 0, _errorInfo)
                        End If


                    End If
                Next
            Catch ex As ComponentModel.Win32Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)
                _errorInfo.ErrorMessage = "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException)
            Catch ex As InvalidOperationException
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message
            Catch ex As System.Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)
                _errorInfo.ErrorMessage = ex.Message

            End Try
        End If
        ' As in the other single-service methods, a display name that no installed service's name
        ' or display name contains turns this 1 into 0.
        If rtrn = 1 Then
            If DoesServiceExist(displayName, computerName) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' Starts each local service whose display name contains servicepattern, one at a time, waiting
    ''' up to 10 seconds for each to reach Running. Services excluded by ignorepattern, and those
    ''' IsServiceDisabled reports as disabled, are skipped. When a start throws or times out, a
    ''' Yes/No box asks whether to go on; No ends the loop with 1, which the existence check keeps
    ''' because the failing service contains the pattern.
    ''' </summary>
    Public Function StartRangeServices(ByVal servicepattern As String, ByVal ignorepattern As String) As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        ' ans starts at No, but it is only read after a MsgBox call has set it.
        Dim ans As MsgBoxResult = MsgBoxResult.No
        Try
            serviceControllers = ServiceProcess.ServiceController.GetServices

            For Each service As ServiceProcess.ServiceController In serviceControllers
                If service.DisplayName.Contains(servicepattern) Then
                    If ignorepattern <> "" AndAlso service.DisplayName.Contains(ignorepattern) Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Skipping Service " & service.ServiceName, 0, _errorInfo)
                    ElseIf IsServiceDisabled(service.ServiceName) Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Skipping Service " & service.ServiceName & " because it is disabled", 0, _errorInfo)
                    Else
                        If service.Status.Equals(ServiceProcess.ServiceControllerStatus.Running) OrElse service.Status.Equals(ServiceProcess.ServiceControllerStatus.StartPending) Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot start Service " & service.ServiceName & " because it's already started", 0, _errorInfo)
                        Else
                            Try
                                service.Start()
                                ' WaitForStatus blocks this thread up to 10 seconds and throws
                                ' ServiceProcess.TimeoutException if Running is not reached, which
                                ' the second Catch turns into the Continue question; services are
                                ' therefore started strictly one after another.
                                service.WaitForStatus(ServiceControllerStatus.Running, (New TimeSpan(0, 0, 0, 10)))
                                rtrn = 0
                                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to start Service " & service.ServiceName, 0, _errorInfo)
                            Catch ex As InvalidOperationException
                                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, ex.Message & vbNewLine & "" & ex.InnerException.Message, 0, _errorInfo)
                                ' MsgBox blocks until the user answers, so this method needs a
                                ' user able to respond; the loop does not move on until then.
                                ans = MsgBox("Exception caught Starting " & service.ServiceName & "." & vbNewLine _
                                             & ex.Message & " " & ex.InnerException.Message & vbNewLine & vbNewLine _
                                             & "Continue?", MsgBoxStyle.YesNo)
                                If ans = MsgBoxResult.Yes Then
                                    rtrn = 0
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "User chose to continue processing", 0, Nothing)
                                Else
                                    rtrn = 1
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "User chose NOT to continue processing", 0, Nothing)
                                    Exit For
                                End If
                            Catch ex As ServiceProcess.TimeoutException
                                ans = MsgBox(service.ServiceName & " Failed to start in specified time ." & vbNewLine & "Continue?", MsgBoxStyle.YesNo)
                                If ans = MsgBoxResult.Yes Then
                                    rtrn = 0
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "User chose to continue processing", 0, Nothing)
                                Else
                                    rtrn = 1
                                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "User chose NOT to continue processing", 0, Nothing)
                                    Exit For
                                End If
                            End Try
                        End If
                    End If
                End If
            Next
        Catch ex As ComponentModel.Win32Exception
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & "Message: " & ex.Message & vbNewLine & _
                                "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)
        Catch ex As InvalidOperationException
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & "" & ex.InnerException.Message, 0, _errorInfo)
        Catch ex As System.Exception
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)
        End Try
        If rtrn = 1 Then
            If DoesServiceExist(servicepattern, "") = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn

    End Function
    ''' <summary>
    ''' Pauses a local service whose ServiceName equals serviceName ignoring case and whose
    ''' CanPauseAndContinue is True. A service that exists but cannot pause leaves 1, which the
    ''' existence check keeps because it finds the service; a name that nothing contains becomes 0.
    ''' Pause returns before the Paused state is reached.
    ''' </summary>
    Public Function PauseServicebyName(ByVal serviceName As String) As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController

        If serviceName Is Nothing OrElse serviceName.Trim = "" Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service Name has not been entered - cannot stop Service", 0, _errorInfo)
        Else
            Try

                serviceControllers = ServiceProcess.ServiceController.GetServices()

                For Each service As ServiceProcess.ServiceController In serviceControllers

                    ' CanPauseAndContinue is part of the match, so Pause is only called on
                    ' services that report they accept it.
                    If UCase(service.ServiceName) = UCase(serviceName) AndAlso service.CanPauseAndContinue = True Then

                        If service.Status = ServiceProcess.ServiceControllerStatus.Paused OrElse _
                            service.Status = ServiceProcess.ServiceControllerStatus.PausePending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot pause Service " & service.ServiceName & " because it's already paused", 0, _errorInfo)
                        Else
                            service.Pause()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to pause Service " & service.ServiceName, 0, _errorInfo)
                        End If

                    End If

                Next
            Catch ex As ComponentModel.Win32Exception

                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)

            Catch ex As InvalidOperationException

                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message, 0, _errorInfo)
            Catch ex As System.Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)

            End Try
        End If
        If rtrn = 1 Then
            If DoesServiceExist(serviceName) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' Display-name version of PauseServicebyName, with the same CanPauseAndContinue filter and the
    ''' same local-only scope.
    ''' </summary>
    Public Function PauseServicebyDisplayName(ByVal displayName As String) As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        If displayName Is Nothing OrElse displayName.Trim = "" Then
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service Display Name has not been entered - cannot stop Service", 0, _errorInfo)
        Else
            Try
                serviceControllers = ServiceProcess.ServiceController.GetServices()

                For Each service As ServiceProcess.ServiceController In serviceControllers

                    If UCase(service.DisplayName) = UCase(displayName) AndAlso service.CanPauseAndContinue = True Then

                        If service.Status = ServiceProcess.ServiceControllerStatus.Paused OrElse _
                            service.Status = ServiceProcess.ServiceControllerStatus.PausePending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot pause Service " & service.DisplayName & " because it's already paused", 0, _errorInfo)
                        Else
                            service.Pause()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to pause Service " & service.DisplayName, 0, _errorInfo)
                        End If

                    End If

                Next
            Catch ex As ComponentModel.Win32Exception

                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & _
                                    "Message: " & ex.Message & vbNewLine & _
                                    "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)

            Catch ex As InvalidOperationException

                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                    "" & ex.InnerException.Message, 0, _errorInfo)
            Catch ex As System.Exception
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)

            End Try
        End If
        If rtrn = 1 Then
            If DoesServiceExist(displayName) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' Pauses every local service whose display name contains servicepattern and not a non-empty
    ''' ignorepattern, when it reports CanPauseAndContinue; services that cannot pause are passed
    ''' over without a log line and without changing the result.
    ''' </summary>
    Public Function PauseRangeServices(ByVal servicepattern As String, ByVal ignorepattern As String) As Integer
        Dim rtrn As Integer = 1
        Dim serviceControllers() As ServiceProcess.ServiceController
        Try
            serviceControllers = ServiceProcess.ServiceController.GetServices

            For Each service As ServiceProcess.ServiceController In serviceControllers
                If service.DisplayName.Contains(servicepattern) Then
                    If ignorepattern <> "" AndAlso service.DisplayName.Contains(ignorepattern) Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Skipping Service " & service.ServiceName, 0, _errorInfo)
                    Else
                        If service.Status = ServiceProcess.ServiceControllerStatus.Paused OrElse service.Status = ServiceProcess.ServiceControllerStatus.PausePending Then
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Cannot pause Service " & service.ServiceName & " because it's already paused", 0, _errorInfo)
                        ElseIf service.CanPauseAndContinue = True Then
                            service.Pause()
                            rtrn = 0
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Attempted to pause Service " & service.ServiceName, 0, _errorInfo)
                        End If
                    End If
                End If
            Next
        Catch ex As ComponentModel.Win32Exception
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, "Error Code: " & ex.ErrorCode & vbNewLine & _
                                "Message: " & ex.Message & vbNewLine & _
                                "Exception: " & Convert.ToString(ex.InnerException), 0, _errorInfo)
        Catch ex As InvalidOperationException
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message & vbNewLine & _
                                "" & ex.InnerException.Message, 0, _errorInfo)
        Catch ex As System.Exception
            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogException, ex.Message, 0, _errorInfo)
        End Try
        If rtrn = 1 Then
            If DoesServiceExist(servicepattern) = 1 Then
                rtrn = 0
            End If
        End If
        serviceControllers = Nothing
        Return rtrn

    End Function


    ''' <summary>
    ''' Routes a request to the range method when changeAll is set, with serviceName as the
    ''' display-name pattern and excludeService as the ignore pattern, and otherwise to the by-name
    ''' method with a display-name fallback. Every call made here acts on the local machine.
    ''' AnyStatus and VerifyStatus match no Case and return 1.
    ''' </summary>
    Public Function ChangeServiceStatus(ByVal serviceName As String, ByVal status As ServiceStatus, ByVal changeAll As Boolean, ByVal excludeService As String) As Integer
        Dim rtrn As Integer = 1
        Select Case status
            Case ServiceStatus.StartService
                If changeAll Then
                    rtrn = StartRangeServices(serviceName, excludeService)

                Else
                    rtrn = StartServicebyName(serviceName)
                    ' The fallback runs only on 1. Because the by-name method returns 0 when no
                    ' installed name contains the text, the display-name method runs only for text
                    ' that exists somewhere but is not an exact ServiceName: passing a display
                    ' name gives 1 from the name search, so the display-name search follows.
                    If rtrn <> 0 Then
                        rtrn = StartServicebyDisplayName(serviceName)
                    End If
                End If

            Case ServiceStatus.PauseService
                If changeAll Then
                    rtrn = PauseRangeServices(serviceName, excludeService)
                Else
                    rtrn = PauseServicebyName(serviceName)
                    If rtrn <> 0 Then
                        rtrn = PauseServicebyDisplayName(serviceName)
                    End If
                End If
            Case ServiceStatus.StopService
                If changeAll Then
                    rtrn = stopRangeServices(serviceName, excludeService)
                Else
                    rtrn = StopServicebyName(serviceName)
                    If rtrn <> 0 Then
                        rtrn = StopServicebyDisplayName(serviceName)
                    End If
                End If
        End Select
        Return rtrn

    End Function
    ''' <summary>
    ''' Checks each servicesRequired entry that targets serviceName for the local state matching
    ''' status, optionally waiting and, for stops, killing its process. An entry is considered when
    ''' changeAll is set and its display name contains serviceName, or when its display name or
    ''' ServiceName equals serviceName ignoring case. Without changeAll, the first considered entry
    ''' not skipped by ignorePattern ends the loop, unless a force kill of it succeeds. Each retry
    ''' polls up to TimeInterval times one second apart, so Retries 2 and TimeInterval 30 wait at
    ''' most about 60 seconds.
    ''' </summary>
    Public Function VerifyServiceStatusChanged(ByVal serviceName As String, ByVal status As ServiceStatus, ByVal changeAll As Boolean, ByVal ignorePattern As String, ByVal servicesRequired As Dictionary(Of Integer, ServiceInfo), ByVal forceKill As Boolean, Optional ByVal TimeInterval As Integer = 30, Optional ByVal Retries As Integer = 0, Optional ByVal ErroronDisabledServices As Boolean = True) As Integer
        Dim rtrn As Integer = 1
        Dim objSrvs() As ServiceProcess.ServiceController
        Dim objService As ServiceController
        Dim ServiceNeeded As ServiceControllerStatus
        Dim ServiceFinal As ServiceControllerStatus
        Dim logentry As String = ""   'what to log
        Dim iRetryCount As Integer = 0
        Dim serviceInfoCount As Integer = 0
        Dim errSeverity As ApplicationLog.LogFileSeverity = ApplicationLog.LogFileSeverity.LogError
        Select Case status
            Case ServiceStatus.StartService
                ServiceNeeded = ServiceControllerStatus.Running
                ServiceFinal = ServiceControllerStatus.StartPending
                logentry = "Started"
            Case ServiceStatus.PauseService
                ServiceNeeded = ServiceControllerStatus.Paused
                ServiceFinal = ServiceControllerStatus.PausePending
                logentry = "Paused"
            Case ServiceStatus.StopService
                ServiceNeeded = ServiceControllerStatus.Stopped
                ServiceFinal = ServiceControllerStatus.StopPending
                logentry = "Stopped"
        End Select
        ' _servicesUsed is reset to a single empty slot on every call, so SericesQueried reflects
        ' only the latest verification.
        ReDim _servicesUsed(serviceInfoCount)
        'this function enumerates over the services and checks the status.  
        objSrvs = ServiceProcess.ServiceController.GetServices()
        For Each serviceEntry As KeyValuePair(Of Integer, ServiceInfo) In servicesRequired
            With serviceEntry
                ' A new local ServiceController is built for each entry; there is no Try in this
                ' method, so an exception from reading it, such as for a name with no installed
                ' service, reaches the caller.
                objService = New ServiceController(.Value.ServiceName)
                If (changeAll AndAlso objService.DisplayName.Contains(serviceName)) OrElse _
                    objService.DisplayName.ToUpper = serviceName.ToUpper OrElse _
                    objService.ServiceName.ToUpper = serviceName.ToUpper Then
                    ' Two tests are made: a plain substring of the display name, or
                    ' ignorePattern as a regex against the upper-cased display name. For
                    ' "Zenvito Backup", "backup" skips neither way. "Backup" skips by
                    ' substring, and "BACK.P" skips by regex.
                    If ignorePattern <> "" AndAlso (objService.DisplayName.Contains(ignorePattern) _
                        OrElse Regex.IsMatch(objService.DisplayName.ToUpper, ignorePattern)) Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Skipping Service " & objService.ServiceName, 0, _errorInfo)
                        rtrn = 0
                    Else
                        ' Index 0 already exists from the ReDim above, so the array only grows
                        ' from the second name on: after three names it has indexes 0 to 2.
                        If serviceInfoCount > 0 Then
                            ReDim Preserve _servicesUsed(serviceInfoCount)
                        End If
                        _servicesUsed(serviceInfoCount) = objService.ServiceName
                        serviceInfoCount = serviceInfoCount + 1
                        ' A disabled service is logged, as an error unless ErroronDisabledServices
                        ' is False, and does not change rtrn; no wait or kill is attempted for it.
                        If IsServiceDisabled(objService.ServiceName) Then
                            If Not ErroronDisabledServices Then
                                errSeverity = ApplicationLog.LogFileSeverity.LogInfo
                            Else
                                errSeverity = ApplicationLog.LogFileSeverity.LogError
                            End If
                            ApplicationLog.log(errSeverity, "Service " & objService.ServiceName & " is Disabled", 0, _errorInfo)
                            If Not changeAll Then
                                Exit For
                            End If
                        Else
                            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Verifying Service " & objService.ServiceName, 0, _errorInfo)
                            If objService.Status.Equals(ServiceNeeded) Then
                                rtrn = 0
                                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Verified that Service " & objService.ServiceName & " has been " & logentry, 0, _errorInfo)
                                If Not changeAll Then
                                    Exit For
                                End If
                            Else
                                iRetryCount = 0
                                ' The loop ends when the count reaches Retries or the state is
                                ' reached. With the default Retries of 0 it never runs, so no
                                ' waiting happens; a negative Retries never equals the count, so
                                ' the loop then runs until the state is reached.
                                While Not (iRetryCount = Retries OrElse objService.Status.Equals(ServiceNeeded))
                                    objService.Refresh()
                                    iRetryCount = iRetryCount + 1
                                    ' Refresh drops the controller's stored property values so the
                                    ' next Status read asks the service again; each pass sleeps
                                    ' one second, so one retry lasts at most TimeInterval seconds.
                                    For iCtr = 1 To TimeInterval
                                        objService.Refresh()
                                        If objService.Status.Equals(ServiceNeeded) Then
                                            Exit For
                                        End If
                                        System.Threading.Thread.Sleep(1000)
                                    Next
                                End While
                                If objService.Status.Equals(ServiceNeeded) Then
                                    rtrn = 0
                                    ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Verified that Service " & objService.ServiceName & " has been " & logentry, 0, _errorInfo)
                                    If Not changeAll Then
                                        Exit For
                                    End If
                                Else
                                    rtrn = 1
                                    ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Service " & objService.ServiceName & " has not " & logentry, 0, _errorInfo)
                                    'if the command is to stop the services then lets try to kill the service
                                    If forceKill AndAlso status = ServiceStatus.StopService Then
                                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogInfo, "Attempting to kill Service " & objService.ServiceName, 0, Nothing)
                                        If (ForceKillofService(.Value.ProcessID, .Value.ServiceName) = 0) Then
                                        Else
                                            rtrn = 1
                                            Exit For
                                        End If
                                    Else
                                        If changeAll AndAlso serviceInfoCount < servicesRequired.Count Then
                                            'do nothing for now as the code in the calling procedure will process for user to make a selection
                                        Else
                                            rtrn = 1
                                            Exit For
                                        End If


                                    End If
                                End If
                            End If
                        End If
                        iRetryCount = iRetryCount + 1
                    End If
                End If


            End With
        Next
        ' serviceName is tested as a substring of local service names, so a serviceName that no
        ' local service contains gives 0, including when no entry was considered.
        If rtrn = 1 Then
            If DoesServiceExist(serviceName) = 1 Then
                rtrn = 0
            End If
        End If
        objSrvs = Nothing
        Return rtrn
    End Function
    ''' <summary>
    ''' The test is a case-sensitive substring match against both names: "Back" is found in a
    ''' display name "Backup Agent" but "back" is not, and an empty string matches any service.
    ''' Exceptions from GetServices are not caught here.
    ''' </summary>
    Public Function DoesServiceExist(ByVal serviceName As String, Optional ByVal computerName As String = "") As Integer
        'this function checks if the service exists or not.  
        'if yes then return 0 else return 1
        Dim result As Integer = 1
        Dim objSrvs() As ServiceProcess.ServiceController

        If computerName <> "" Then
            objSrvs = ServiceProcess.ServiceController.GetServices(computerName)
        Else
            objSrvs = ServiceProcess.ServiceController.GetServices()
        End If

        For Each objService As ServiceController In objSrvs
            If objService.DisplayName.Contains(serviceName) _
                OrElse objService.ServiceName.Contains(serviceName) Then
                result = 0
                Exit For
            End If
        Next
        objSrvs = Nothing
        Return result
    End Function


    ''' <summary>
    ''' Fills servicesList with local or remote services that are in the state for status, or in
    ''' any state for AnyStatus. Except with VIEW_ALL, each must also have an upper-cased
    ''' display name matching the regex for tServiceControl. rtrn is set to 0 at the end of
    ''' every loop pass, so a failure before the first pass or a failed detail lookup returns 1.
    ''' </summary>
    Public Function ReadServiceInformation(ByVal tServiceControl As ViewServices, ByVal computerName As String, ByVal status As ServiceStatus, ByRef servicesList As INSTALLED_SERVICES(), Optional ByVal servicePattern As String = "") As Integer
        Dim rtrn As Integer = 1


        Dim iCtr As Integer = 0
        Dim iSrvcCtr As Integer = 0     'to track dependent services
        Dim eStatus As ServiceControllerStatus
        Dim lpDependentServiceList() As String
        Dim strServicePattern As String = ""
        Dim objSrvcCtlr() As ServiceProcess.ServiceController
        Dim bFoundValidService As Boolean = False
        Dim res As Integer = 1

        Try
            ' VerifyStatus and AnyStatus leave eStatus at its zero default, a value no service
            ' reports, so VerifyStatus lists nothing; AnyStatus is admitted by its own test below
            ' instead.
            Select Case status
                Case ServiceStatus.StartService
                    eStatus = ServiceControllerStatus.Running
                Case ServiceStatus.PauseService
                    eStatus = ServiceControllerStatus.Paused
                Case ServiceStatus.StopService
                    eStatus = ServiceControllerStatus.Stopped
            End Select

            ' Patterns are regexes matched anywhere in the upper-cased display name. The
            ' trailing space needs a word after it, so "ZENVITO SCHEDULER" matches "ZENVITO
            ' " but "ZENVITOSCHED" doesn't. A VIEW_OTHER pattern must be upper case to match
            ' letters, and an empty one matches every name.
            Select Case tServiceControl
                Case ViewServices.VIEW_ALL
                    strServicePattern = "SQLSERVER |SQL SERVER "
                Case ViewServices.VIEW_ZENVITOANDSQL
                    strServicePattern = "ZENVITO |SQLSERVER |SQL SERVER "
                Case ViewServices.VIEW_ZENVITOONLY
                    strServicePattern = "ZENVITO "
                Case ViewServices.VIEW_OTHER
                    strServicePattern = servicePattern
            End Select

            ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Getting services for computer : " & computerName)
            ' computerName goes straight to GetServices, and PopulateServiceInfo builds its WMI
            ' path from the same name, so both lookups target one machine.
            objSrvcCtlr = ServiceProcess.ServiceController.GetServices(computerName)

            ReDim Preserve lpDependentServiceList(iSrvcCtr)
            _lServiceCount = 0
            ' Both arrays start with one empty slot; the first match fills index 0 and later ones
            ' grow them with ReDim Preserve. If nothing matches, servicesList ends with that one
            ' blank row, not an empty array.
            ReDim _stServices(_lServiceCount)
            ReDim servicesList(_lServiceCount)

            For Each objService In objSrvcCtlr
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Service : " & objService.DisplayName)
                If (objService.Status.Equals(eStatus) OrElse _
                    status = ServiceStatus.AnyStatus) AndAlso _
                    System.Text.RegularExpressions.Regex.IsMatch(objService.DisplayName.ToUpper, strServicePattern) Then
                    bFoundValidService = True
                ElseIf ((status = ServiceStatus.StartService AndAlso objService.Status.Equals(eStatus)) OrElse status = ServiceStatus.AnyStatus) AndAlso tServiceControl = ViewServices.VIEW_ALL Then
                    bFoundValidService = True
                ElseIf objService.Status.Equals(eStatus) AndAlso tServiceControl = ViewServices.VIEW_ALL Then
                    bFoundValidService = True
                End If

                If bFoundValidService Then

                    If iSrvcCtr > 0 Then
                        ReDim Preserve lpDependentServiceList(iSrvcCtr)
                    End If
                    ' Both arrays are grown to _lServiceCount + 1 slots before writing, because
                    ' _lServiceCount is both the number of completed rows and the index of this
                    ' one.
                    If _lServiceCount > 0 Then
                        ReDim Preserve servicesList(_lServiceCount)
                        ReDim Preserve _stServices(_lServiceCount)
                    End If

                    lpDependentServiceList(iSrvcCtr) = objService.DisplayName

                    ' Name and display name are written before PopulateServiceInfo runs, so when
                    ' that call fails the row at this index stays half filled and is still handed
                    ' back in servicesList.
                    _stServices(_lServiceCount).strName = objService.ServiceName
                    _stServices(_lServiceCount).strDisplayName = objService.DisplayName

                    Dim iDepCtr As Integer = 0
                    ' DependentServices lists the services that depend on this one; each name is
                    ' appended by growing the row's own array one slot at a time.
                    For Each objServiceDependents In objService.DependentServices
                        ReDim Preserve _stServices(_lServiceCount).strDependentServices(iDepCtr)
                        _stServices(_lServiceCount).strDependentServices(iDepCtr) = _
                        objServiceDependents.ServiceName.ToString()
                        iDepCtr = iDepCtr + 1
                        iSrvcCtr = iSrvcCtr + 1
                    Next
                    ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Populating info for service : " & objService.DisplayName)
                    ' PopulateServiceInfo writes into _stServices at _lServiceCount, so the count
                    ' may only advance after it succeeds; advancing first would leave this row
                    ' without details and aim the write at the next one.
                    res = PopulateServiceInfo(computerName, objService.ServiceName, _lServiceCount)
                    If res <> 0 Then
                        rtrn = 1
                        Exit For
                    Else
                        iCtr = iCtr + 1

                        _lServiceCount += 1
                    End If

                End If
                ' Reset for the next pass, since the tests above only ever set it to True.
                bFoundValidService = False
                rtrn = 0

            Next
            ' The class array is assigned to the ByRef parameter, so the caller and _stServices
            ' refer to the same array until the next call rebuilds it.
            servicesList = _stServices
            objSrvcCtlr = Nothing
        Catch ex As Exception
            ApplicationLog.logException(ex, , _errorInfo)
        End Try
        Return rtrn
    End Function
    ''' <summary>
    ''' Reads PathName, StartMode and State of one service through a WMI scope on computerName and
    ''' stores them in the _stServices row at serviceIndex, which must already exist. Returns 0 on
    ''' success and 1 after logging any exception, in which case the row's fields are left as they
    ''' were.
    ''' </summary>
    Private Function PopulateServiceInfo(ByVal computerName As String, ByVal serviceName As String, ByVal serviceIndex As Integer) As Integer
        Dim rtrn As Integer = 1
        Dim strDescription As String = ""
        Dim strPathName As String = ""
        Dim strStartMode As String = ""
        Dim strState As String = ""
        Dim objWMIQuery As String

        Try
            Dim objOptions As New ConnectionOptions
            ' The scope is \\machine\root\CIMV2, the WMI namespace that holds the Win32_Service
            ' class.
            Dim objMS As New ManagementScope("\\" & computerName & "\root\CIMV2", objOptions)
            objMS.Connect()
            ' The object path keys Win32_Service by Name, which is the service's short name, not
            ' its display name.
            objWMIQuery = String.Format("Win32_Service.Name='{0}'", serviceName)
            Using objService As New ManagementObject(objMS, New ManagementPath(objWMIQuery), Nothing)
                strPathName = objService("PathName").ToString
                strStartMode = objService("StartMode").ToString
                strState = objService("State").ToString
            End Using
            _stServices(serviceIndex).strDescription = strDescription
            _stServices(serviceIndex).strPathName = strPathName
            _stServices(serviceIndex).strStartMode = strStartMode
            _stServices(serviceIndex).strState = strState
            rtrn = 0
        Catch ex As System.Exception
            ApplicationLog.logException(ex, , _errorInfo)
        End Try
        Return rtrn
    End Function
    ''' <summary>
    ''' Returns the instance's single ErrorInfo object itself, so a caller holding it also sees
    ''' later writes to its ErrorMessage.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            Return _errorInfo
        End Get
    End Property
    ''' <summary>
    ''' Updated only inside the polling loops, so an event handler run by DoEvents can show
    ''' progress; after a wait it keeps its last value until the next polling call resets it to 0.
    ''' </summary>
    Public ReadOnly Property CurrentOperationTime() As Integer
        Get
            Return _lCurrentOperationTime
        End Get
    End Property
    ''' <summary>
    ''' Zero until one of the two polling overloads first sets it to 20.
    ''' </summary>
    Public ReadOnly Property MaxOperationTime() As Integer
        Get
            Return _lMaxOperationTime
        End Get
    End Property

    ''' <summary>
    ''' Names recorded by the latest VerifyServiceStatusChanged call; Nothing before that method has
    ''' run on this instance.
    ''' </summary>
    Public ReadOnly Property SericesQueried() As String()
        Get
            Return _servicesUsed
        End Get
    End Property
    ''' <summary>
    ''' Opens a controller by serviceName, which ServiceController accepts as either the short or
    ''' the display name, and returns its status when either name equals the argument ignoring case.
    ''' Otherwise the result is the enum's zero default, which is no named state, so callers polling
    ''' for Stopped or Running keep waiting. No exception is caught here.
    ''' </summary>
    Public Function GetServiceStatus(ByVal serviceName As String, Optional ByVal computerName As String = "") As ServiceControllerStatus

        Dim objSrvcCtl As ServiceProcess.ServiceController
        ' An empty computerName chooses the one-argument constructor, which addresses the local
        ' machine.
        If computerName <> "" Then
            objSrvcCtl = New ServiceProcess.ServiceController(serviceName, computerName)
        Else
            objSrvcCtl = New ServiceProcess.ServiceController(serviceName)
        End If
        Dim serviceState As ServiceControllerStatus
        If objSrvcCtl.DisplayName.ToUpper = serviceName.ToUpper _
            OrElse objSrvcCtl.ServiceName.ToUpper = serviceName.ToUpper Then
            serviceState = objSrvcCtl.Status
        End If
        objSrvcCtl = Nothing
        Return serviceState
    End Function
    ''' <summary>
    ''' Changes the start mode through WMI ChangeStartMode, whose returnValue is 0 on success.
    ''' When the current mode already equals startMode no call is made and the result is 0.
    ''' </summary>
    Public Function ChangeServiceStartMode(ByVal computerName As String, ByVal serviceName As String, ByVal startMode As String) As Integer
        Dim rtrn As Integer = 1
        Dim objService As ManagementObject
        Dim objParams As ManagementBaseObject
        Dim objOutParams As ManagementBaseObject
        Dim iStatus As Integer
        Dim objectPath As String
        ' The path carries the machine, the namespace and the Win32_Service key in one string, so
        ' no separate ManagementScope is built here.
        objectPath = String.Format("\\{0}\root\CIMV2:Win32_Service.Name='{1}'", computerName, serviceName)

        Try
            objService = New ManagementObject(New ManagementPath(objectPath))
            ' The comparison is exact and case-sensitive against the string WMI reports, so a
            ' startMode spelled differently from that value always leads to a ChangeStartMode
            ' call, and that call's returnValue then decides the result.
            If objService("StartMode").ToString <> startMode Then
                objParams = objService.GetMethodParameters("ChangeStartMode")
                objParams("StartMode") = startMode
                objOutParams = objService.InvokeMethod("ChangeStartMode", objParams, Nothing)
                iStatus = Convert.ToInt32(objOutParams("returnValue"))
                If iStatus <> 0 Then
                    ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Failed enabling service " & serviceName & " on machine " & computerName, 0, _errorInfo)
                Else
                    rtrn = 0
                End If
            Else
                rtrn = 0
            End If

        Catch ex As System.Exception
            ApplicationLog.logException(ex, , _errorInfo)
        End Try
        Return rtrn
    End Function
    ''' <summary>
    ''' Starts, pauses or stops a service on computerName by invoking the matching Win32_Service
    ''' method through WMI. The call does not wait for the new state, and 0 means only that
    ''' InvokeMethod completed without an exception; the method's own returnValue is not read.
    ''' </summary>
    Public Function ChangeServiceStatusRemoteMachine(ByVal computerName As String, ByVal serviceName As String, ByVal status As ServiceStatus) As Integer
        Dim rtrn As Integer = 1
        Dim objWMIQuery As String
        Dim objReturn As ManagementBaseObject
        Dim strExecCommand As String = ""
        Dim objOptions As New ConnectionOptions
        Dim objMS As ManagementScope = Nothing

        Try

            Select Case status
                Case ServiceStatus.StartService
                    strExecCommand = "StartService"
                Case ServiceStatus.PauseService
                    strExecCommand = "PauseService"
                Case ServiceStatus.StopService
                    strExecCommand = "StopService"
            End Select

            ' The scope is connected explicitly so a connection failure is raised here and reaches
            ' the Catch before any method is invoked.
            objMS = New ManagementScope("\\" & computerName & "\root\CIMV2", objOptions)
            objMS.Connect()
            objWMIQuery = String.Format("Win32_Service.Name='{0}'", serviceName)
            Using objService As New ManagementObject(objMS, New ManagementPath(objWMIQuery), Nothing)

                ' Nothing is passed for the parameters because these three Win32_Service methods
                ' take no arguments.
                objReturn = objService.InvokeMethod(strExecCommand, Nothing, Nothing)
               
            End Using
            rtrn = 0
        Catch ex As System.Exception
            ApplicationLog.logException(ex, , _errorInfo)
        Finally
            objReturn = Nothing
            objMS = Nothing
        End Try
        Return rtrn
    End Function
    ''' <summary>
    ''' Reads the local service's StartMode through WMI and returns True only for Disabled, ignoring
    ''' case. Any failure, including a name with no such service, is logged and gives False, so
    ''' callers treat an unknown service as enabled.
    ''' </summary>
    Public Function IsServiceDisabled(ByVal serviceName As String) As Boolean
        Dim rtrn As Boolean = False
        Dim strStartMode As String = ""
        Dim objWMIQuery As String

        Try

            objWMIQuery = String.Format("Win32_Service.Name='{0}'", serviceName)
            Using objService As New ManagementObject(New ManagementPath(objWMIQuery))
                strStartMode = objService("StartMode").ToString
            End Using
            If strStartMode.ToUpper = "DISABLED" Then
                rtrn = True
            End If
        Catch ex As System.Exception
            ApplicationLog.logException(ex, , _errorInfo)
        End Try
        Return rtrn

    End Function
    ''' <summary>
    ''' Kills the process of every entry in servicesRequired through ForceKillofService. The result
    ''' is that of the last entry only, so entries that fail followed by one that succeeds return 0,
    ''' and an empty dictionary returns 1.
    ''' </summary>
    Public Function KillService(ByVal servicesRequired As Dictionary(Of Integer, ServiceInfo)) As Integer
        Dim rtrn As Integer = 1
        Try
            For Each serviceEntry As KeyValuePair(Of Integer, ServiceInfo) In servicesRequired
                With serviceEntry
                    rtrn = ForceKillofService(.Value.ProcessID, .Value.ServiceName)
                End With
            Next
        Catch ex As Exception
            ApplicationLog.logException(ex, , _errorInfo)
        End Try
        Return rtrn
    End Function
    ''' <summary>
    ''' Ends the process with processID unless IsServiceDisabled reports the service disabled, which
    ''' returns 0 at once. GetProcessById throws for an ID with no running process, which is caught
    ''' and gives 1. Kill does not wait for the process to end, so HasExited can still be False
    ''' straight after; one more Kill is tried before reporting failure.
    ''' </summary>
    Private Function ForceKillofService(ByVal processID As Integer, ByVal serviceName As String) As Integer
        'this function forcibly stops the service.  Itis useful when the Mobileprocessing program 
        'decides to go AWOL!
        Dim rtrn As Integer = 1
        Dim objProcess As Process = Nothing
        Try
            If IsServiceDisabled(serviceName) Then
                ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Kill Service " & serviceName & " not required - Service is disabled ", 0, _errorInfo)
                Return 0
            End If
            objProcess = Process.GetProcessById(processID)
            If objProcess IsNot Nothing Then
                objProcess.Kill()
                If objProcess.HasExited Then
                    ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Kill Service " & serviceName & " succeeded - process has indicated that it exited ", 0, _errorInfo)
                    rtrn = 0
                Else
                    objProcess.Kill()
                    If objProcess.HasExited Then
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogInfo, "Kill Service " & serviceName & " succeeded - process has indicated that it exited ", 0, _errorInfo)
                        rtrn = 0
                    Else
                        ApplicationLog.log(ApplicationLog.LogFileSeverity.LogError, "Kill Service " & serviceName & " failed - process has failed to exit", 0, _errorInfo)
                    End If
                End If
            End If
        Catch ex As System.Exception
            ApplicationLog.logException(ex, , _errorInfo)
        Finally
            ' Finally also runs on the early Return above, where objProcess is still Nothing,
            ' hence the check before Dispose.
            If objProcess IsNot Nothing Then objProcess.Dispose()
            objProcess = Nothing
        End Try
        Return rtrn
    End Function
    ''' <summary>
    ''' Looks up the local service by name through WMI and returns its ProcessID only when both Name
    ''' and DisplayName equal the arguments exactly, case-sensitive; a mismatch or any failure
    ''' returns 0.
    ''' </summary>
    Public Function GetProcessID(ByVal serviceName As String, ByVal ServiceDisplayName As String) As Integer
        Dim rtrn As Integer = 0
        Dim objWMIQuery As String
        Dim lProcessID As Integer = 0

        Try

            objWMIQuery = String.Format("Win32_Service.Name='{0}'", serviceName)
            Using objService As New ManagementObject(New ManagementPath(objWMIQuery))
                If (objService("Name").ToString = serviceName _
                    AndAlso objService("DisplayName").ToString = ServiceDisplayName) Then
                    ' The ID is read through its string form and CInt; it is the value that
                    ' ForceKillofService later expects in ServiceInfo.ProcessID.
                    lProcessID = CInt(objService("ProcessID").ToString)
                End If


            End Using
            rtrn = lProcessID
        Catch ex As System.Exception
            ApplicationLog.logException(ex, , _errorInfo)
        End Try
        Return rtrn
    End Function


    ''' <summary>
    ''' Builds the ErrorInfo that every method passes to the log and that ErrorInformation returns;
    ''' this is the only place _errorInfo is assigned, so that property is not Nothing once an
    ''' instance exists.
    ''' </summary>
    Public Sub New()
        Me._errorInfo = New ErrorInfo
        _errorInfo = New ErrorInfo

    End Sub

End Class
