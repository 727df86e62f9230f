Imports Zenvito.Library.Common

''' <summary>
''' The log object handed to the serial, socket and ISO protocol helpers. It writes through
''' ApplicationLog: messages as information or errors, packets as traffic.
''' </summary>
Public Class TPRClientLog

    Public Sub Logit(message As String, Optional logError As Boolean = False)
        ApplicationLog.Log(If(logError, ApplicationLog.LogFileSeverity.LogError, ApplicationLog.LogFileSeverity.LogInfo), message)
    End Sub

    ''' <summary>
    ''' controlPacket marks single control characters (ENQ, ACK, NAK), sent the direction, server
    ''' which end of the link this helper serves.
    ''' </summary>
    Public Sub LogPacket(controlPacket As Boolean, sent As Boolean, packet As String, server As Boolean)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogTraffic, String.Concat(If(server, "SERVER ", "CLIENT "), If(sent, "OUT", "IN "), If(controlPacket, " CTRL : ", " : "), packet))
    End Sub

    Public Sub LogErrorCodeAndMsg(errorCode As Integer, message As String)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.LogError, String.Concat("[", errorCode, "] ", message), errorCode)
    End Sub

End Class
