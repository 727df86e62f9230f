' Holds receipt-printer formatting settings with defaults and derives some of the strings printers
' send. Most members are plain get/set pairs. PaperCutSequence stores hex digits and decodes them
' into characters on each read. GetNewlineString and GetNewlinesBeforePaperCut build line endings
' from AppendLinefeed and NewLinesBeforePaperCut. OposPrinter reads the newline, barcode and image
' key settings through its OposPrinterParameters subclass.
Imports System.Text
Imports Zenvito.Library.Common
Public Class PrinterParameters


    ''' <summary>
    ''' Selects between AsciiCharacter.LfCr and a bare carriage return in GetNewlineString.
    ''' </summary>
    Private _appendLinefeed As Boolean = True
    Private _maximumWidth As Integer = 42
    Private _paperCutSequence As String = "1B64040D0A1B690D0A" 'ESC d n1 - call number representation
    Private _normalControlSequence As String = "1B2100" 'ESC !0 is the sequence here
    Private _boldControlSequence As String = "1B2130" 'Emphasized mode is set to on
    ''' <summary>
    ''' How many newline strings GetNewlinesBeforePaperCut joins; the default 4 gives four line
    ''' endings.
    ''' </summary>
    Private _newLinesBeforePaperCut As Integer = 4
    Private _fontBold As Boolean = False
    Private _fontSize As Integer = 10
    Private _fontName As String = ""
    Private _logoID As String = ""
    ''' <summary>
    ''' With no initializer, this starts at the enum's zero value. OposPrinter compares it with
    ''' GlobalBlue to choose the barcode symbology argument.
    ''' </summary>
    Private _barCodeType As PrinterConstants.BarcodeType
    Private _barcodeWidth As Integer = 0
    Private _barcodeHeight As Integer = 0

    ''' <summary>
    ''' OposPrinter.PrintImage inserts these values into the image command, reading them through
    ''' ImageKeyCode1 and ImageKeyCode2.
    ''' </summary>
    Private _keyCode1 As Integer = 0
    Private _keyCode2 As Integer = 0

    Public Property AppendLinefeed() As Boolean
        Get
            Return _appendLinefeed
        End Get
        Set(ByVal Value As Boolean)
            _appendLinefeed = Value
        End Set
    End Property


    Public Property MaximumWidth() As Integer
        Get
            Return _maximumWidth
        End Get
        Set(ByVal Value As Integer)
            _maximumWidth = Value
        End Set
    End Property


    Public Property PaperCutSequence() As String
        Get
            Dim hexConverter As Hex = New Hex()
            Dim byteArray() As Byte = {}
            Dim returnString As StringBuilder = New StringBuilder("")
            Dim i As Integer = 0

            ' An empty stored value skips conversion and returns an empty string. Otherwise the
            ' converter fills byteArray, and each byte becomes one character with the same code.
            ' The conversion reruns on every read, so setting a new hex string takes effect
            ' immediately.
            If _paperCutSequence.Length > 0 Then
                'Convert the string hex sequence to a byte array
                hexConverter.ConvertHexStringToByteArray(_paperCutSequence, byteArray)

                For i = 0 To byteArray.Length - 1
                    returnString.Append(System.Convert.ToChar(byteArray(i)))
                Next
            End If
            Return returnString.ToString
        End Get
        Set(ByVal Value As String)
            _paperCutSequence = Value
        End Set
    End Property


    ''' <summary>
    ''' Unlike PaperCutSequence, this getter and BoldControlSequence's return the stored hex digits
    ''' unconverted.
    ''' </summary>
    Public Property NormalControlSequence() As String
        Get
            Return _normalControlSequence
        End Get
        Set(ByVal Value As String)
            _normalControlSequence = Value
        End Set
    End Property

    Public Property BoldControlSequence() As String
        Get
            Return _boldControlSequence
        End Get
        Set(ByVal Value As String)
            _boldControlSequence = Value
        End Set
    End Property


    Public Property NewLinesBeforePaperCut() As Integer
        Get
            Return _newLinesBeforePaperCut
        End Get
        Set(ByVal Value As Integer)
            _newLinesBeforePaperCut = Value
        End Set
    End Property

    Public Property FontBold() As Boolean
        Get
            Return _fontBold
        End Get
        Set(ByVal Value As Boolean)
            _fontBold = Value
        End Set
    End Property

    Public Property FontSize() As Integer
        Get
            Return _fontSize
        End Get
        Set(ByVal Value As Integer)
            _fontSize = Value
        End Set
    End Property


    Public Property FontName() As String
        Get
            Return _fontName
        End Get
        Set(ByVal Value As String)
            _fontName = Value
        End Set
    End Property


    Public ReadOnly Property GetNewlineString() As String
        Get
            ' True yields AsciiCharacter.LfCr. False yields only character 13, returned as a
            ' one-character string.
            If _appendLinefeed = True Then
                Return AsciiCharacter.LfCr
            Else
                Return Convert.ToChar(13)
            End If

        End Get
    End Property

    Public ReadOnly Property GetNewlinesBeforePaperCut() As String
        Get
            Dim i As Integer = 0
            Dim returnString As StringBuilder = New StringBuilder("")
            ' Appends the newline string NewLinesBeforePaperCut times. A count of zero or less
            ' runs no iterations and returns an empty string. Example: 3 with AppendLinefeed False
            ' gives three carriage returns.
            For i = 0 To _newLinesBeforePaperCut - 1
                returnString.Append(Me.GetNewlineString)

            Next
            Return returnString.ToString
        End Get
    End Property

    Public Property LogoID() As String
        Get
            Return _logoID
        End Get
        Set(ByVal Value As String)
            _logoID = Value
        End Set
    End Property

    Public Property BarcodeType() As PrinterConstants.BarcodeType
        Get
            Return _barCodeType
        End Get
        Set(ByVal Value As PrinterConstants.BarcodeType)
            _barCodeType = Value
        End Set
    End Property
    Public Property BarcodeWidth() As Integer
        Get
            Return _barcodeWidth
        End Get
        Set(ByVal Value As Integer)
            _barcodeWidth = Value
        End Set
    End Property
    Public Property BarcodeHeight() As Integer
        Get
            Return _barcodeHeight
        End Get
        Set(ByVal Value As Integer)
            _barcodeHeight = Value
        End Set
    End Property

    Public Property ImageKeyCode1() As Integer
        Get
            Return _keyCode1
        End Get
        Set(ByVal Value As Integer)
            _keyCode1 = Value
        End Set
    End Property

    Public Property ImageKeyCode2() As Integer
        Get
            Return _keyCode2
        End Get
        Set(ByVal Value As Integer)
            _keyCode2 = Value
        End Set
    End Property


End Class
