''' <summary>
''' Plain settings holder; strings default to empty, numbers to zero, the flag to False.
''' </summary>
Public Class IFSFParameters

    Public Property MyIpAddress As String = ""
    Public Property XSDLocation As String = ""
    Public Property PortNumber As Integer = 0
    Public Property ReadPacketTimeout As Integer = 0
    Public Property OPIImplementation As Boolean = False

End Class
