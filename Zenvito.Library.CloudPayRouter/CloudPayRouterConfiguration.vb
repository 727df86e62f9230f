''' <summary>
''' The settings read from CloudPayRouterConfiguration.json, which lies beside the configuration
''' file handed to CloudPayRouterProcessor. Password is replaced by the RetailCloudPassword of
''' GuardianConfig.xml once the file is read.
''' </summary>
Public Class CloudPayRouterConfiguration
    ''' <summary>The URL that every request is posted to.</summary>
    Public Property CloudEndPoint As String = String.Empty
    Public Property UserName As String = String.Empty
    Public Property Password As String = String.Empty
    ''' <summary>Sent as the PosID of each request header.</summary>
    Public Property TerminalName As String = String.Empty
    Public Property CloudProtocolVersion As Double = 1
    ''' <summary>Seconds allowed for each attempt.</summary>
    Public Property RequestTimeout As Integer = 90
    ''' <summary>Attempts made in all when the endpoint answers 502, 503 or 504 or can't be reached.</summary>
    Public Property RetryCount As Integer = 3
    Public Property IsReceiptDataCompressed As Boolean = False
End Class
