''' <summary>
''' Holds a test and a live server IP and port as plain strings for each of the VX820, Engage and
''' Engage2BH groups; the class has no logic, so nothing checks or parses these values.
''' </summary>
Public Class TmsConfig
    Public Property VX820TestServerIP As String
    Public Property VX820TestServerPort As String
    Public Property VX820LiveServerIP As String
    Public Property VX820LiveServerPort As String
    Public Property EngageTestServerIP As String
    Public Property EngageTestServerPort As String
    Public Property EngageLiveServerIP As String
    Public Property EngageLiveServerPort As String
    Public Property Engage2BHTestServerIP As String
    Public Property Engage2BHTestServerPort As String
    Public Property Engage2BHLiveServerIP As String
    Public Property Engage2BHLiveServerPort As String
End Class
