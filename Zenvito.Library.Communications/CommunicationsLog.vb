Imports Zenvito.Library.Common

''' <summary>
''' Process log actions for connections.
''' </summary>
Public Class CommunicationsLog
    ''' <summary>
    ''' These defaults are always overwritten by the only constructor.
    ''' </summary>
    Private _logConnection As Boolean = False
    Private _logTraffic As Boolean = False
    Private _obscureLog As Boolean = False

    ''' <summary>
    ''' Flags are fixed for the life of the instance, since nothing here changes them afterwards.
    ''' Connection events are gated by logConnection, traffic by logTraffic, and obscureLog applies
    ''' to both.
    ''' </summary>
    Sub New(ByVal logConnection As Boolean, ByVal logTraffic As Boolean, ByVal obscureLog As Boolean)
        MyBase.New()
        _logConnection = logConnection
        _logTraffic = logTraffic
        _obscureLog = obscureLog
    End Sub

    ''' <summary>
    ''' Builds the prefix for traffic entries, for example identifier "7" gives "[7] --&gt; " when
    ''' sending and "[7] &lt;-- " when receiving.
    ''' </summary>
    Private Function BuildHeader(ByVal outgoingData As Boolean, ByVal connectionIdentifier As String) As String
        Dim header As String = ""

        ' On a null identifier a FAIL entry is written and an empty header is returned, so the
        ' caller would still log its data, just without a prefix.
        If connectionIdentifier Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.FAIL, "Null value(s) passed", 0, New ErrorInfo(), -1)
        Else
            If outgoingData Then
                header = TextUtils.Concatenate("[", connectionIdentifier, "] --> ")
            Else
                header = TextUtils.Concatenate("[", connectionIdentifier, "] <-- ")
            End If
        End If

        Return header
    End Function

    ''' <summary>
    ''' Logs the begin of a connection.
    ''' </summary>
    ''' <param name="connectionString">
    ''' Connection arguments of connection.
    ''' </param>
    Public Sub LogBeginConnection(ByVal connectionString As String)
        ' And evaluates both operands, but neither has side effects, so a null argument or a
        ' disabled flag only skips the entry and raises no error.
        If connectionString IsNot Nothing And _logConnection Then
            If _obscureLog Then
                ' Every masking call passes the same 13, 6, 4 arguments; keep them identical so
                ' connection and traffic entries are masked alike.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connecting... ", ObscureData.ObscureNumericStrings(connectionString, 13, 6, 4)), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connecting... ", connectionString), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs the waiting for a connection.
    ''' </summary>
    ''' <param name="connectionString">
    ''' Connection arguments of connection.
    ''' </param>
    Public Sub LogWaitBeginConnection(ByVal connectionString As String)
        If connectionString IsNot Nothing And _logConnection Then
            If _obscureLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Waiting Connection... ", ObscureData.ObscureNumericStrings(connectionString, 13, 6, 4)), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Waiting Connection... ", connectionString), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs the connection established.
    ''' </summary>
    ''' <param name="connectionString">
    ''' Connection arguments of connection.
    ''' </param>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of new connection.
    ''' </param>
    Public Sub LogConnected(ByVal connectionString As String, ByVal connectionIdentifier As String)
        ' Both strings must be non-null; a null identifier suppresses the whole entry rather than
        ' logging it blank.
        If connectionString IsNot Nothing And connectionIdentifier IsNot Nothing And _logConnection Then
            If _obscureLog Then
                ' Only the connection string is masked; the identifier is written as given.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connected.    ", ObscureData.ObscureNumericStrings(connectionString, 13, 6, 4), ", ConnectionId=", connectionIdentifier), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connected.    ", connectionString, ", ConnectionId=", connectionIdentifier), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs the connection to a peer established.
    ''' </summary>
    ''' <param name="connectionString">
    ''' Connection arguments of connection.
    ''' </param>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of new connection.
    ''' </param>
    Public Sub LogWaitConnected(ByVal connectionString As String, ByVal connectionIdentifier As String)
        If connectionString IsNot Nothing And connectionIdentifier IsNot Nothing And _logConnection Then
            If _obscureLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connected To.    ", ObscureData.ObscureNumericStrings(connectionString, 13, 6, 4), ", ConnectionId=", connectionIdentifier), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connected To.    ", connectionString, ", ConnectionId=", connectionIdentifier), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs a failed connection.
    ''' </summary>
    ''' <param name="connectionString">
    ''' Connection arguments of connection.
    ''' </param>
    Public Sub LogConnectionFailed(ByVal connectionString As String)
        If connectionString IsNot Nothing And _logConnection Then
            If _obscureLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connection failed. ", ObscureData.ObscureNumericStrings(connectionString, 13, 6, 4)), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Connection failed. ", connectionString), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs a closed connection.
    ''' </summary>
    ''' <param name="connectionString">
    ''' Connection arguments of connection.
    ''' </param>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of connection.
    ''' </param>
    Public Sub LogConnectionClosed(ByVal connectionString As String, ByVal connectionIdentifier As String)
        If connectionString IsNot Nothing And connectionIdentifier IsNot Nothing And _logConnection Then
            If _obscureLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Disconnected. ", ObscureData.ObscureNumericStrings(connectionString, 13, 6, 4), ", ConnectionId=", connectionIdentifier), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.DEBUG, TextUtils.Concatenate("Disconnected. ", connectionString, ", ConnectionId=", connectionIdentifier), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs data send via connection.
    ''' </summary>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of connection.
    ''' </param>
    ''' <param name="data">
    ''' Data send via connection.
    ''' </param>
    Public Sub LogSentData(ByVal connectionIdentifier As String, ByVal data As String)
        ' Traffic entries use STATUS severity while connection events use DEBUG, so the two kinds
        ' carry different severities in the log.
        If connectionIdentifier IsNot Nothing And data IsNot Nothing And _logTraffic Then
            If _obscureLog Then
                ' The header is built apart from the data and never passed through ObscureData, so
                ' the identifier in it stays readable when masking is on.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, TextUtils.Concatenate(BuildHeader(True, connectionIdentifier), ObscureData.ObscureNumericStrings(data, 13, 6, 4)), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, TextUtils.Concatenate(BuildHeader(True, connectionIdentifier), data), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs data send via connection.
    ''' </summary>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of connection.
    ''' </param>
    ''' <param name="data">
    ''' Data send via connection.
    ''' </param>
    Public Sub LogSentData(ByVal connectionIdentifier As String, ByVal data() As Byte)
        If connectionIdentifier IsNot Nothing And data IsNot Nothing And _logTraffic Then
            If _obscureLog Then
                ' For byte data the header is encoded as UTF-8 and placed ahead of the payload
                ' bytes, so masking runs on the raw bytes rather than on a decoded string.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, Common.ByteArrayUtils.Concatenate(Common.TextUtils.GetUtf8ByteArray(BuildHeader(True, connectionIdentifier)), ObscureData.ObscureNumericStrings(data, 13, 6, 4), Nothing), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, Common.ByteArrayUtils.Concatenate(Common.TextUtils.GetUtf8ByteArray(BuildHeader(True, connectionIdentifier)), data, Nothing), 0, Nothing, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Logs data received via connection.
    ''' </summary>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of connection.
    ''' </param>
    ''' <param name="data">
    ''' Data received by connection.
    ''' </param>
    Public Sub LogReadData(ByVal connectionIdentifier As String, ByVal data As String)
        ' Same rules as LogSentData, with the incoming arrow in the header.
        If connectionIdentifier IsNot Nothing And data IsNot Nothing And _logTraffic Then
            If _obscureLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, TextUtils.Concatenate(BuildHeader(False, connectionIdentifier), ObscureData.ObscureNumericStrings(data, 13, 6, 4)), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, TextUtils.Concatenate(BuildHeader(False, connectionIdentifier), data), 0, Nothing, -1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Logs data received via connection.
    ''' </summary>
    ''' <param name="connectionIdentifier">
    ''' Connection identifier of connection.
    ''' </param>
    ''' <param name="data">
    ''' Data received by connection.
    ''' </param>
    Public Sub LogReadData(ByVal connectionIdentifier As String, ByVal data() As Byte)
        If connectionIdentifier IsNot Nothing And data IsNot Nothing And _logTraffic Then
            If _obscureLog Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, Common.ByteArrayUtils.Concatenate(Common.TextUtils.GetUtf8ByteArray(BuildHeader(False, connectionIdentifier)), ObscureData.ObscureNumericStrings(data, 13, 6, 4), Nothing), 0, Nothing, -1)
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.STATUS, Common.ByteArrayUtils.Concatenate(Common.TextUtils.GetUtf8ByteArray(BuildHeader(False, connectionIdentifier)), data, Nothing), 0, Nothing, -1)
            End If
        End If
    End Sub

End Class
