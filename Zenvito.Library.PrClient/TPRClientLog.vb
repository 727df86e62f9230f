' Wraps the shared ApplicationLog with a process-wide on/off switch and two packet filters for
' PayRouter client diagnostics. InitialiseLogging sets up the underlying log file and the filters.
' It must run before SetCommsLink, because it resets the link back to PayRouter. Logit, LogPacket
' and LogErrorCodeAndMsg write nothing while the enabled flag is off, and LogPacket also picks a
' filter by whether the packet carries sensitive data. All state lives in shared fields, so every
' caller in the process sees the same settings.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Friend Class TPRClientLog

#Region "Declarations"
    Enum PRLOG_COMMSLINK As Integer
        PRLOG_CL_PAYROUTER = 0
        PRLOG_CL_SMARTMANAGER = 1
    End Enum

    ''' <summary>
    ''' These are shared, so there is one setting for the whole process. Packets that
    ''' ObscureSensitiveDataInPacket flags as sensitive are governed by _logControlPackets, and all
    ''' other packets by _logprocessingPackets.
    ''' </summary>
    Private Shared _logControlPackets As Boolean = True
    Private Shared _logprocessingPackets As Boolean = True
    Private Shared _commsLink As PRLOG_COMMSLINK = PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER
    ''' <summary>
    ''' Starts off, so nothing is written until InitialiseLogging or TurnOnLogging sets it.
    ''' </summary>
    Private Shared _loggingEnabled As Boolean = False

#End Region

#Region "Public Interface"

    Public Shared Sub InitialiseLogging(ByVal logFilePath As String, ByVal logFileName As String, ByVal loggingEnabled As Boolean, ByVal logControlPackets As Boolean, ByVal logProcessingPackets As Boolean, ByVal archiveLogFile As Boolean)

        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.LOG_FILETYPE_YYYYMM, TextUtils.Concatenate(logFilePath, logFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), archiveLogFile, -1, 18, True, True, True, 1048576, False)
        ' Only the local flag takes the argument here; ApplicationLog's own enable state is
        ' changed just by TurnOffLogging and TurnOnLogging.
        _loggingEnabled = loggingEnabled
        _logControlPackets = logControlPackets
        _logprocessingPackets = logProcessingPackets
        ' Overwrites any earlier SetCommsLink choice, so SetCommsLink has to be called after this.
        _commsLink = PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER
    End Sub

    Public Shared Sub TurnOffLogging()
        _loggingEnabled = False
        ApplicationLog.DisableLogging()
    End Sub

    Public Shared Sub TurnOnLogging()
        _loggingEnabled = True
        ApplicationLog.EnableLogging()
    End Sub

    ''' <summary>
    ''' Severity is error when logError is set and information otherwise; nothing is written while
    ''' the enabled flag is off.
    ''' </summary>
    Public Shared Sub Logit(ByVal logMessage As String, Optional ByVal logError As Boolean = False)
        If _loggingEnabled Then
            If logError Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Error, logMessage, 0, New ErrorInfo(), 6)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Information, logMessage, 0, New ErrorInfo(), 6)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs a packet only if its header parses, meaning BreakOutPacket returns 0; a packet that
    ''' fails to parse is dropped without any entry. The string logged is the one handed to
    ''' ObscureSensitiveDataInPacket. requestPacket picks the OUT or IN prefix, so a PayRouter
    ''' request is written as "PR OUT : " followed by the packet.
    ''' </summary>
    Public Shared Sub LogPacket(ByVal payrouterPacket As String, ByVal requestPacket As Boolean)
        If _loggingEnabled Then
            Dim strOutPacket As String = "", strInPacket As String = "", blnHasSensitiveData As Boolean = False

            If _commsLink = PRLOG_COMMSLINK.PRLOG_CL_PAYROUTER Then
                strOutPacket = "PR OUT : "
                strInPacket = "PR IN  : "
            Else
                strOutPacket = "SM OUT : "
                strInPacket = "SM IN  : "
            End If

            ' The new sessions here only let the header and payload helpers parse the packet;
            ' nothing is sent.
            Dim oHeader As New TPRHeaderPkt(New PRClientSession)
            If oHeader.BreakOutPacket(payrouterPacket) = 0 Then
                Dim oPayload As New TPRPayLoadPacket(New PRClientSession)
                oPayload.ObscureSensitiveDataInPacket(payrouterPacket, blnHasSensitiveData)
                If blnHasSensitiveData Then
                    If _logControlPackets Then
                        If requestPacket Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Information, TextUtils.Concatenate(strOutPacket, payrouterPacket, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), 6)
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Information, TextUtils.Concatenate(strInPacket, payrouterPacket, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), 6)
                        End If
                    End If
                Else
                    If _logprocessingPackets Then
                        If requestPacket Then
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Information, TextUtils.Concatenate(strOutPacket, payrouterPacket, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), 6)
                        Else
                            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Information, TextUtils.Concatenate(strInPacket, payrouterPacket, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo(), 6)
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes at error severity in the form "Error Code=&lt;code&gt;, Error Message=&lt;text&gt;".
    ''' For code 5 and text "x" the line is "Error Code=5, Error Message=x". The ByRef message is
    ''' only read.
    ''' </summary>
    Public Shared Sub LogErrorCodeAndMsg(ByVal errorCode As Integer, ByRef errorMessage As String)
        If _loggingEnabled Then
            Dim strText As String = ""

            strText = TextUtils.Concatenate("Error Code=", CStr(errorCode), ", Error Message=", errorMessage, "", "", "", "", "", "", "", "", "", "", "")
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.LSF_Error, strText, 0, New ErrorInfo(), 6)
        End If
    End Sub

    Public Shared Sub SetCommsLink(ByVal linkType As PRLOG_COMMSLINK)
        _commsLink = linkType
    End Sub

#End Region

End Class
