Imports Zenvito.Library.Communications

''' <summary>
''' The choices of the profile screens, read from the lookups XML named by the program's settings.
''' Each Key is the value stored in the profile, each Value the text shown.
''' </summary>
<Serializable()>
Public Class ZontalkClientProfileLookups

    Public Property OperatingModes As New List(Of LookupValuePair(Of ZontalkProfile.Modes, String))
    Public Property PassthroughTypes As New List(Of LookupValuePair(Of ZontalkProfile.PassThruType, String))
    Public Property DownloadTypes As New List(Of LookupValuePair(Of ZontalkProfile.DownloadType, String))
    Public Property PlatformTypes As New List(Of LookupValuePair(Of ZontalkProfile.PlatformType, String))
    Public Property Ports As New List(Of LookupValuePair(Of String, String))
    Public Property BaudRates As New List(Of LookupValuePair(Of String, String))
    Public Property Parity As New List(Of LookupValuePair(Of SerialDeviceParameters.SerialParity, String))
    Public Property DataBits As New List(Of LookupValuePair(Of SerialDeviceParameters.SerialDataBits, String))
    Public Property StopBits As New List(Of LookupValuePair(Of SerialDeviceParameters.SerialStopBit, String))
    Public Property SerialFlowControls As New List(Of LookupValuePair(Of SerialDeviceParameters.SerialFlowControl, String))
    Public Property PlatformInfos As New List(Of PlatformInfo)

End Class
