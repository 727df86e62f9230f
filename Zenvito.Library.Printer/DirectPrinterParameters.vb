''' <summary>
''' Adds the serial port settings, which Open passes to the Communications.Device it creates, on top
''' of the general printer parameters.
''' </summary>
Public Class DirectPrinterParameters
    Inherits PrinterParameters

    Private _serialDeviceParameters As Communications.SerialDeviceParameters

    Public Property SerialDeviceParameters() As Communications.SerialDeviceParameters
        Get
            Return Me._serialDeviceParameters

        End Get
        Set(ByVal value As Communications.SerialDeviceParameters)
            Me._serialDeviceParameters = value

        End Set

    End Property

End Class
