''' <summary>
''' Extends PrinterParameters with the OPOS connection settings OposPrinter reads. They cover the
''' device name passed to open on the non-RMS path, and whether and how long to wait when claiming,
''' with defaults of True and 5000. They also hold the late-bound object every device call goes
''' through, and the RmsPrinter flag that routes open, claim, enable, cut and release through that
''' object's RMS-specific members.
''' </summary>
Public Class OposPrinterParameters
    Inherits PrinterParameters

    Private _deviceName As String = ""
    Private _claimDevice As Boolean = True
    Private _claimDeviceTimeout As Integer = 5000
    Private _printerObject As Object
    Private _rmsPrinter As Boolean

    Public Property DeviceName() As String
        Get
            Return _deviceName
        End Get
        Set(ByVal Value As String)
            _deviceName = Value
        End Set
    End Property

    Public Property ClaimDevice() As Boolean
        Get
            Return _claimDevice
        End Get
        Set(ByVal Value As Boolean)
            _claimDevice = Value
        End Set
    End Property

    Public Property ClaimDeviceTimeout() As Integer
        Get
            Return _claimDeviceTimeout
        End Get
        Set(ByVal Value As Integer)
            _claimDeviceTimeout = Value
        End Set
    End Property


    Public Property PrinterObject() As Object
        Get
            Return _printerObject
        End Get
        Set(ByVal Value As Object)
            _printerObject = Value
        End Set
    End Property

    Public Property RmsPrinter() As Boolean
        Get
            Return _rmsPrinter
        End Get
        Set(ByVal Value As Boolean)
            _rmsPrinter = Value
        End Set
    End Property


End Class
