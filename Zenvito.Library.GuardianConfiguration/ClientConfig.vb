''' <summary>
''' Holds client settings in memory as plain fields behind get/set properties: network endpoint and
''' timeout values, log file paths, receipt printer connection and paper-cut options, print control
''' strings, pole display window size, position and background, tax-free logo paths, and button
''' styling. No setter validates or converts its input, so values are stored as given and returned
''' unchanged. The three colour getters are the exception: they replace a stored ARGB value of 0
''' with a default colour and write that default back into the field, so reading them can change
''' state. Nothing in the class loads or saves these values.
''' </summary>
Public Class ClientConfig

    ''' <summary>
    ''' Numeric settings start at 0 and string settings at an empty string rather than Nothing, so a
    ''' setting that is never assigned reads back as 0 or "". No range is enforced anywhere: a port
    ''' of 0, a negative timeout or a port above 65535 is kept exactly as set.
    ''' </summary>
    Dim _listenerPort As Integer = 0
    Dim _xsdLocation As String = String.Empty
    Dim _readPacketTimeout As Integer = 0
    Dim _serverIPAddress As String = String.Empty
    Dim _serverPort As Integer = 0
    Dim _logFileLocation As String = String.Empty
    Dim _logFileName As String = String.Empty
    Dim _printerType As Integer = 0
    Dim _windowsPrinterName As String = String.Empty
    Dim _windowsPrinterFontName As String = String.Empty
    Dim _windowsFontBold As Boolean = False
    Dim _windowsFontSize As Integer = 0

    Dim _oPOSPrinterDeviceName As String = String.Empty
    Dim _printerPort As String = String.Empty
    Dim _printerBaudRate As Integer = 0
    Dim _printerParity As String = String.Empty
    Dim _printerDatabits As Integer = 0
    Dim _printerStopBit As String = String.Empty
    ''' <summary>
    ''' This field has no initializer, so until it is set it holds the enum's zero value, whichever
    ''' member, if any, has underlying value 0.
    ''' </summary>
    Dim _printerFlowControl As GuardianConfigConstants.CONNECTIONINFO_FLOWCONTROL
    ''' <summary>
    ''' The cut sequence is kept as an ordinary string and returned unchanged, so any encoding of
    ''' control bytes inside it depends on whoever sets and reads it.
    ''' </summary>
    Dim _printerCutPaperSequence As String = String.Empty
    Dim _rmsReceiptPrinterNo As Integer = 0
    ''' <summary>
    ''' These paper-handling options default to 0 and False. The class does not link them, so a
    ''' line-feed count is kept even when both cut flags are False.
    ''' </summary>
    Dim _lineFeedsBeforePaperCut As Integer = 0
    Dim _appendLineFeed As Boolean = False
    Dim _cutPaperAfterMerchantCopy As Boolean = False
    Dim _cutPaperAfterCustomerCopy As Boolean = False
    ' electronic journal
    Dim _printNormalControl As String = String.Empty
    ''' <summary>
    ''' Like the normal control string above it, the bold control string starts empty and is
    ''' returned unchanged, so an unset value reads as an empty string, not Nothing.
    ''' </summary>
    Dim _printBoldControl As String = String.Empty

    'Pole Display
    Dim _displayMode As Integer = 0
    ''' <summary>
    ''' Each add-in dimension is stored next to a separate type string. The class never checks that
    ''' a number and its type agree, so each pair must be set together.
    ''' </summary>
    Dim _addInWidth As Integer = 0
    Dim _addInWidthType As String = String.Empty
    Dim _addInHeight As Integer = 0
    Dim _addInHeightType As String = String.Empty
    Dim _startupPosition As Integer = 0
    ''' <summary>
    ''' The left and top offsets are only stored. Nothing here relates them to the start-up position
    ''' value or limits them to a range.
    ''' </summary>
    Dim _leftTwips As Integer = 0
    Dim _topTwips As Integer = 0
    Dim _alwaysOnTop As Boolean = False
    Dim _displaySagepayLogo As Boolean = False
    Dim _backgroundType As Integer = 0
    ''' <summary>
    ''' Starts as Color.Green.ToArgb(), which is -16744448 (0xFF008000). This is the same value the
    ''' getter puts back when the field holds 0.
    ''' </summary>
    Dim _startColor As Integer = Drawing.Color.Green.ToArgb()
    ''' <summary>
    ''' Starts as Color.White.ToArgb(), which is -1 (0xFFFFFFFF). This is also the getter's fallback
    ''' for 0.
    ''' </summary>
    Dim _endColor As Integer = Drawing.Color.White.ToArgb()
    Dim _imageLocation As String = String.Empty
    ''' <summary>
    ''' Shares the green default of the gradient start colour, so a solid background and an unset
    ''' gradient start look the same.
    ''' </summary>
    Dim _solidBackgroundColor As Integer = Drawing.Color.Green.ToArgb()
    Dim _taxfreeLogoFileNameField As String = String.Empty
    Dim _taxfreeLogoFileLocationField As String = String.Empty

    Dim _buttonColor As String = String.Empty
    Dim _buttonFont As String = String.Empty
    Dim _buttonFontSize As Integer = 0

    Public Property ListenerPort As Integer
        Get
            Return _listenerPort
        End Get
        Set
            _listenerPort = value
        End Set
    End Property

    Public Property XsdLocation As String
        Get
            Return _xsdLocation
        End Get
        Set
            _xsdLocation = value
        End Set
    End Property

    Public Property ReadPacketTimeout As Integer
        Get
            Return _readPacketTimeout
        End Get
        Set
            _readPacketTimeout = value
        End Set
    End Property

    Public Property ServerIPAddress As String
        Get
            Return _serverIPAddress
        End Get
        Set
            _serverIPAddress = value
        End Set
    End Property

    Public Property ServerPort As Integer
        Get
            Return _serverPort
        End Get
        Set
            _serverPort = value
        End Set
    End Property

    Public Property LogFileName As String
        Get
            Return _logFileName
        End Get
        Set
            _logFileName = value
        End Set
    End Property

    Public Property LogFileLocation As String
        Get
            Return _logFileLocation
        End Get
        Set
            _logFileLocation = value
        End Set
    End Property

    ''' <summary>
    ''' The printer type is a bare Integer, not an enum, so any number is accepted and its meaning
    ''' depends on the code that reads it.
    ''' </summary>
    Public Property PrinterType As Integer
        Get
            Return _printerType
        End Get
        Set
            _printerType = value
        End Set
    End Property

    Public Property WindowsPrinterName As String
        Get
            Return _windowsPrinterName
        End Get
        Set
            _windowsPrinterName = value
        End Set
    End Property

    Public Property WindowsPrinterFontName As String
        Get
            Return _windowsPrinterFontName
        End Get
        Set
            _windowsPrinterFontName = value
        End Set
    End Property

    Public Property WindowsFontBold As Boolean
        Get
            Return _windowsFontBold
        End Get
        Set
            _windowsFontBold = value
        End Set
    End Property

    Public Property WindowsFontSize As Integer
        Get
            Return _windowsFontSize
        End Get
        Set
            _windowsFontSize = value
        End Set
    End Property

    Public Property OPOSPrinterDeviceName As String
        Get
            Return _oPOSPrinterDeviceName
        End Get
        Set
            _oPOSPrinterDeviceName = value
        End Set
    End Property

    Public Property PrinterPort As String
        Get
            Return _printerPort
        End Get
        Set
            _printerPort = value
        End Set
    End Property

    Public Property PrinterBaudRate As Integer
        Get
            Return _printerBaudRate
        End Get
        Set
            _printerBaudRate = value
        End Set
    End Property
    Public Property PrinterParity As String
        Get
            Return _printerParity
        End Get
        Set
            _printerParity = value
        End Set
    End Property

    Public Property PrinterDatabits As Integer
        Get
            Return _printerDatabits
        End Get
        Set
            _printerDatabits = value
        End Set
    End Property

    Public Property PrinterStopBit As String
        Get
            Return _printerStopBit
        End Get
        Set
            _printerStopBit = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic does not check enum assignments, so an integer cast to this enum is stored even
    ''' if it matches no declared member.
    ''' </summary>
    Public Property PrinterFlowControl As GuardianConfigConstants.CONNECTIONINFO_FLOWCONTROL
        Get
            Return _printerFlowControl
        End Get
        Set
            _printerFlowControl = value
        End Set
    End Property

    Public Property PrinterCutPaperSequence As String
        Get
            Return _printerCutPaperSequence
        End Get
        Set
            _printerCutPaperSequence = value
        End Set
    End Property

    Public Property PrintNormalControl As String
        Get
            Return _printNormalControl
        End Get
        Set
            _printNormalControl = value
        End Set
    End Property

    Public Property PrintBoldControl As String
        Get
            Return _printBoldControl
        End Get
        Set
            _printBoldControl = value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from its backing field, so a search for the property name will not
    ''' find the field.
    ''' </summary>
    Public Property RMSReceiptPrinterNumber As Integer
        Get
            Return _rmsReceiptPrinterNo
        End Get
        Set
            _rmsReceiptPrinterNo = value
        End Set
    End Property

    Public Property LineFeedsBeforePaperCut As Integer
        Get
            Return _lineFeedsBeforePaperCut
        End Get
        Set
            _lineFeedsBeforePaperCut = value
        End Set
    End Property

    Public Property AppendLineFeed As Boolean
        Get
            Return _appendLineFeed
        End Get
        Set
            _appendLineFeed = value
        End Set
    End Property

    Public Property CutPaperAfterMerchantCopy As Boolean
        Get
            Return _cutPaperAfterMerchantCopy
        End Get
        Set
            _cutPaperAfterMerchantCopy = value
        End Set
    End Property

    Public Property CutPaperAfterCustomerCopy As Boolean
        Get
            Return _cutPaperAfterCustomerCopy
        End Get
        Set
            _cutPaperAfterCustomerCopy = value
        End Set
    End Property

    ''' <summary>
    ''' From here on the setters name their parameter Value explicitly. They behave the same as the
    ''' earlier setters that use the implicit value.
    ''' </summary>
    Public Property DisplayMode() As Integer
        Get
            Return _displayMode
        End Get
        Set(ByVal Value As Integer)
            _displayMode = Value
        End Set
    End Property

    Public Property AddInWidthType() As String
        Get
            Return _addInWidthType
        End Get
        Set(ByVal Value As String)
            _addInWidthType = Value
        End Set
    End Property

    Public Property AddInWidth() As Integer
        Get
            Return _addInWidth
        End Get
        Set(ByVal Value As Integer)
            _addInWidth = Value
        End Set
    End Property

    Public Property AddInHeightType() As String
        Get
            Return _addInHeightType
        End Get
        Set(ByVal Value As String)
            _addInHeightType = Value
        End Set
    End Property

    Public Property AddInHeight() As Integer
        Get
            Return _addInHeight
        End Get
        Set(ByVal Value As Integer)
            _addInHeight = Value
        End Set
    End Property

    Public Property StartUpPosition() As Integer
        Get
            Return _startupPosition
        End Get
        Set(ByVal Value As Integer)
            _startupPosition = Value
        End Set
    End Property

    Public Property LeftTwips() As Integer
        Get
            Return _leftTwips
        End Get
        Set(ByVal Value As Integer)
            _leftTwips = Value
        End Set
    End Property

    Public Property TopTwips() As Integer
        Get
            Return _topTwips
        End Get
        Set(ByVal Value As Integer)
            _topTwips = Value
        End Set
    End Property

    Public Property AlwaysOnTop() As Boolean
        Get
            Return _alwaysOnTop
        End Get
        Set(ByVal Value As Boolean)
            _alwaysOnTop = Value
        End Set
    End Property

    ''' <summary>
    ''' The property name differs from the Boolean field it wraps, which is declared with the other
    ''' pole display fields. Renaming either one does not rename the other.
    ''' </summary>
    Public Property DisplayNorsatoLogo() As Boolean
        Get
            Return _displaySagepayLogo
        End Get
        Set(ByVal Value As Boolean)
            _displaySagepayLogo = Value
        End Set
    End Property

    Public Property BackgroundType() As Integer
        Get
            Return _backgroundType
        End Get
        Set(ByVal Value As Integer)
            _backgroundType = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores any Integer as a packed ARGB colour. Only 0 is handled specially, on read.
    ''' </summary>
    Public Property StartColor() As Integer
        Get
            ' 0 is fully transparent black (ARGB 0x00000000), so it is treated as unset. Opaque
            ' black is -16777216, which is not 0, so it is kept.
            If _startColor = 0 Then
                ' The default is written into the field, not just returned. For example, after
                ' StartColor = 0, the first read returns -16744448, and later reads return the
                ' same value without taking this branch.
                _startColor = Drawing.Color.Green.ToArgb()
            End If

            Return _startColor
        End Get
        Set(ByVal Value As Integer)
            _startColor = Value
        End Set
    End Property

    Public Property EndColor() As Integer
        Get
            ' Same rule as the start colour but with a white fallback: after EndColor = 0, a read
            ' returns -1 and the field then holds -1.
            If (_endColor = 0) Then
                _endColor = Drawing.Color.White.ToArgb()
            End If

            Return _endColor
        End Get
        Set(ByVal Value As Integer)
            _endColor = Value
        End Set
    End Property

    Public Property ImageLocation() As String
        Get
            Return _imageLocation
        End Get
        Set(ByVal Value As String)
            _imageLocation = Value
        End Set
    End Property

    Public Property SolidBackgroundColor() As Integer
        Get
            ' After SolidBackgroundColor = 0, a read returns green (-16744448) and stores it.
            ' Colours with alpha 0 but other non-zero bits are returned as they are.
            If _solidBackgroundColor = 0 Then
                _solidBackgroundColor = Drawing.Color.Green.ToArgb()
            End If
            Return _solidBackgroundColor
        End Get
        Set(ByVal Value As Integer)
            _solidBackgroundColor = Value
        End Set
    End Property

    ''' <summary>
    ''' The logo file name and its location are kept as separate strings. Nothing here joins them
    ''' into a path or checks that the file exists.
    ''' </summary>
    Public Property TaxfreeLogoFileName() As String
        Get
            Return _taxfreeLogoFileNameField
        End Get
        Set(value As String)
            _taxfreeLogoFileNameField = value
        End Set
    End Property

    Public Property TaxfreeLogoFileLocation() As String
        Get
            Return _taxfreeLogoFileLocationField
        End Get
        Set(value As String)
            _taxfreeLogoFileLocationField = value
        End Set
    End Property

    ''' <summary>
    ''' The button colour is a String, unlike the Integer ARGB colours above, so it gets no zero
    ''' fallback and an unset value reads as an empty string.
    ''' </summary>
    Public Property ButtonColor() As String
        Get
            Return _buttonColor
        End Get
        Set(ByVal Value As String)
            _buttonColor = Value
        End Set
    End Property

    Public Property ButtonFont() As String
        Get
            Return _buttonFont
        End Get
        Set(ByVal Value As String)
            _buttonFont = Value
        End Set
    End Property

    ''' <summary>
    ''' The button font size defaults to 0 and has no fallback, so a caller that uses it directly
    ''' gets size 0 unless it has been set.
    ''' </summary>
    Public Property ButtonFontSize() As Integer
        Get
            Return _buttonFontSize
        End Get
        Set(ByVal Value As Integer)
            _buttonFontSize = Value
        End Set
    End Property

End Class
