' STAND-IN: the OPOS receipt printer control (COM, namespace POS.Devices) is a Windows device
' driver that can't be had here. This plain class has only the members 008 OposPrinter calls and
' appends what it is asked to print to <OutputFolder>/<device name>.txt, so a run can be read.
Imports System.IO

Namespace POS.Devices

    Public Class OPOSPOSPrinter

        ' OPOS result codes.
        Private Const OPOS_SUCCESS As Integer = 0
        Private Const OPOS_E_CLOSED As Integer = 101
        Private Const OPOS_E_NOTCLAIMED As Integer = 103
        Private Const OPOS_E_DISABLED As Integer = 105

        ''' <summary>Folder of the output files: OPOS_PRINTER_FOLDER, else the temp folder.</summary>
        Public Shared Property OutputFolder As String = If(Environment.GetEnvironmentVariable("OPOS_PRINTER_FOLDER"), Path.GetTempPath())

        Private _outputFile As String
        Private _claimed As Boolean
        Private _enabled As Boolean

        Public ReadOnly Property OutputFile As String
            Get
                Return _outputFile
            End Get
        End Property

        ''' <summary>
        ''' Open always succeeds in this stub, whatever the name, while the OPOS control fails it
        ''' when the device name is not configured.
        ''' </summary>
        Public Function Open(ByVal deviceName As String) As Integer
            _outputFile = Path.Combine(OutputFolder, If(String.IsNullOrEmpty(deviceName), "POSPrinter", deviceName) & ".txt")
            Return OPOS_SUCCESS
        End Function

        ''' <summary>
        ''' The timeout is ignored here, and claiming never fails once the device is open.
        ''' </summary>
        Public Function ClaimDevice(ByVal timeout As Integer) As Integer
            If _outputFile Is Nothing Then Return OPOS_E_CLOSED
            _claimed = True
            Return OPOS_SUCCESS
        End Function

        Public ReadOnly Property Claimed As Boolean
            Get
                Return _claimed
            End Get
        End Property

        Public Property DeviceEnabled As Boolean
            Get
                Return _enabled
            End Get
            Set(ByVal value As Boolean)
                _enabled = value AndAlso _claimed
            End Set
        End Property

        Public Function PrintNormal(ByVal station As Integer, ByVal data As String) As Integer
            Return Write(data)
        End Function

        ''' <summary>
        ''' The barcode is written as a text line, and station, alignment and text position are
        ''' ignored.
        ''' </summary>
        Public Function PrintBarCode(ByVal station As Integer, ByVal data As String, ByVal symbology As Integer, ByVal height As Integer, ByVal width As Integer, ByVal alignment As Integer, ByVal textPosition As Integer) As Integer
            Return Write(String.Format("[BARCODE {0} {1}x{2}] {3}{4}", symbology, width, height, data, vbLf))
        End Function

        Public Function CutPaper(ByVal percentage As Integer) As Integer
            Return Write(String.Format("[CUT {0}%]{1}", percentage, vbLf))
        End Function

        Public Function ReleaseDevice() As Integer
            _enabled = False
            _claimed = False
            Return OPOS_SUCCESS
        End Function

        Public Function Close() As Integer
            ReleaseDevice()
            _outputFile = Nothing
            Return OPOS_SUCCESS
        End Function

        Private Function Write(ByVal text As String) As Integer
            If _outputFile Is Nothing Then Return OPOS_E_CLOSED
            If Not _claimed Then Return OPOS_E_NOTCLAIMED
            If Not _enabled Then Return OPOS_E_DISABLED
            File.AppendAllText(_outputFile, text)
            Return OPOS_SUCCESS
        End Function

    End Class

End Namespace
