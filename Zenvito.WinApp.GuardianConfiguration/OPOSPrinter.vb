Imports System.ComponentModel

''' <summary>
''' OPOS Printer Configuration
''' Defines a class to config OPOS Printer profile
''' </summary>

Public Class OPOSPrinter
    Private _oPOSPrinterDeviceName As String = ""
    ''' <summary>
    ''' Defaults to 0 until set.
    ''' </summary>
    Private _oPosPrinterPort As Integer = 0

    ''' <summary>Port of OPOS Printer.</summary>
    <Category("General")> _
    <Description("OPOS Printer Port")> _
    <Browsable(True)> _
    <Bindable(False)> _
    Public Property OPOSPrinterPort() As Integer
        Get
            Return _oPosPrinterPort
        End Get
        Set(ByVal value As Integer)
            ' Any integer is accepted; no range check is made here.
            _oPosPrinterPort = value
        End Set
    End Property
End Class
