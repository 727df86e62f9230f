' Holds a client's settings as plain fields behind properties that a PropertyGrid shows, with
' attributes supplying categories, localized names and descriptions, value converters and file or
' folder pickers. Some selector properties lock or unlock the properties that depend on them by
' flipping the ReadOnly flag, and in one case the Browsable flag. RefreshProperties.All on those
' selectors makes the grid reread the flags after each edit. The flags are changed by reflection
' on the attribute objects that TypeDescriptor returns for the class type, so what the grid shows
' depends on the order the setters run, not only on the final values. IntegrationTypes restricts a
' string property to a fixed list of integration type names.
Imports System.Drawing
Imports Zenvito.Library.GuardianConfiguration
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

''' <summary>
''' Each selector setter compares its value with exact literal strings. A value that differs in case
''' or spacing matches no branch and leaves the dependent flags as they were, so any literal changed
''' here must be kept identical to the values the property actually receives.
''' </summary>
Public Class CustomClientConfig

    ''' <summary>
    ''' These fields are only stored and returned, with no checks, so any limit on ports, twips or
    ''' line-feed counts has to be enforced by the code that reads them.
    ''' </summary>
    Private _listenerPort As Integer = 0
    Private _xsdLocation As String = ""
    Private _readPacketTimeout As Integer = 0
    Private _serverIPAddress As String = ""
    Private _serverPort As Integer = 0
    Private _logFileLocation As String = ""
    Private _logFileName As String = ""
    Private _printerType As String = ""
    ''' <summary>
    ''' The printer objects start as Nothing until assigned, so readers must allow for an unset
    ''' value.
    ''' </summary>
    Private _windowsPrinter As WindowsPrinter
    Private _oPOSPrinterDeviceName As String = ""
    Private _directPrinter As PrinterDirectSerial
    Private _rmsReceiptPrinterNo As String = ""
    Private _lineFeedsBeforePaperCut As Integer = 0
    Private _appendLineFeed As Boolean = False
    Private _cutPaperAfterMerchantCopy As Boolean = False
    Private _cutPaperAfterCustomerCopy As Boolean = False
    Private _printNormalControl As String = ""
    Private _printBoldControl As String = ""
    Private _displayMode As String = ""
    Private _addInWidthType As String = ""
    Private _addInWidth As Integer = 0
    Private _addInHeightType As String = ""
    Private _addInHeight As Integer = 0
    Private _startupPosition As String = ""
    Private _leftTwips As Integer = 0
    Private _topTwips As Integer = 0
    Private _alwaysOnTop As Boolean = False
    Private _displaySagepayLogo As Boolean = False
    ''' <summary>
    ''' Default colours: the gradient runs from green to white and the solid fill is green, until
    ''' other values are set.
    ''' </summary>
    Private _startColor As Color = Color.Green
    Private _endColor As Color = Color.White
    Private _imageLocation As String = ""
    Private _backgroundType As String = ""
    Private _solidBackgroundColor As Color = Color.Green

    ''' <summary>
    ''' Nothing in this class reads this reference. Browsable(False) keeps it out of the grid, so it
    ''' can only be set from code.
    ''' </summary>
    Private _guardianConfig As GuardianConfig

    <Browsable(False)> _
    Property GuardianConfig() As GuardianConfig
        Get
            Return _guardianConfig
        End Get
        Set(ByVal value As GuardianConfig)
            _guardianConfig = value
        End Set
    End Property

    ''' <summary>
    ''' The False default alone does not lock anything. The connection properties keep their
    ''' declared ReadOnly(False) until the IFSFEnabled setter actually runs.
    ''' </summary>
    Private _ifsfEnabled As Boolean = False
    Private _taxfreeLogoFileNameField As String = ""
    Private _taxfreeLogoFileLocationField As String = ""

    ''' <summary>
    ''' Hidden from the grid, so only code sets it. True makes ListenerPort, XSDLocation,
    ''' ServerIPAddress and ServerPortNumber editable. False locks all four and also hides
    ''' XSDLocation. The strings passed must match those property names exactly.
    ''' </summary>
    <Browsable(False)> _
    <RefreshProperties(RefreshProperties.All)> _
    Public Property IFSFEnabled() As Boolean
        Get
            Return _ifsfEnabled
        End Get
        Set(ByVal value As Boolean)
            _ifsfEnabled = value

            ' Reads back the field assigned on the line above, so the branch follows the new
            ' value.
            If Me.IFSFEnabled Then
                Me.SetIsReadOnlyProperty("ListenerPort", False)
                Me.SetIsReadOnlyProperty("XSDLocation", False)
                Me.SetIsReadOnlyProperty("ServerIPAddress", False)
                Me.SetIsReadOnlyProperty("ServerPortNumber", False)
            Else

                Me.SetIsReadOnlyProperty("ListenerPort", True)
                Me.SetIsReadOnlyProperty("XSDLocation", True)
                Me.SetIsReadOnlyProperty("ServerIPAddress", True)
                Me.SetIsReadOnlyProperty("ServerPortNumber", True)
                ' This goes through the Browsable flag rather than ReadOnly, so XSDLocation is
                ' removed from the grid instead of being shown locked.
                Me.MakeFieldBrowsable("XSDLocation", False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Its editable state is driven by the last IFSFEnabled assignment. The value is taken as
    ''' given, with no port-range check.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescClientListenerPort"), _
    ResourceManagerClass.LocalizedDisplayName("ClientListenerPort"), _
    [ReadOnly](False)> _
    Public Property ListenerPort() As Integer
        Get
            Return _listenerPort
        End Get
        Set(ByVal value As Integer)
            _listenerPort = value
        End Set
    End Property

    ''' <summary>
    ''' The explicit Browsable(True) gives this property its own BrowsableAttribute for
    ''' MakeFieldBrowsable to change. Without it, the attribute lookup would return the library's
    ''' shared default instance. FolderNameEditor opens a folder picker, so the stored text is a
    ''' folder path.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescClientXSDLocation"), _
    ResourceManagerClass.LocalizedDisplayName("ClientXSDLocation"), _
    [ReadOnly](False), _
    Browsable(True), _
    Editor(GetType(FolderNameEditor), GetType(UITypeEditor))> _
    Public Property XSDLocation() As String
        Get
            Return _xsdLocation
        End Get
        Set(ByVal value As String)
            _xsdLocation = value
        End Set
    End Property

    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescServerIPAddress"), _
    ResourceManagerClass.LocalizedDisplayName("ServerIPAddress"), _
    [ReadOnly](False)> _
    Public Property ServerIPAddress() As String
        Get
            Return _serverIPAddress
        End Get
        Set(ByVal value As String)
            _serverIPAddress = value
        End Set
    End Property

    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescServerPortNumber"), _
    ResourceManagerClass.LocalizedDisplayName("ServerPortNumber"), _
    [ReadOnly](False)> _
    Public Property ServerPortNumber() As Integer
        Get
            Return _serverPort
        End Get
        Set(ByVal value As Integer)
            _serverPort = value
        End Set
    End Property

    ''' <summary>
    ''' Declared ReadOnly(True), and no setter here switches it, so the grid shows it locked. Code
    ''' can still assign it through the setter.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescClientLogfileLocation"), _
    ResourceManagerClass.LocalizedDisplayName("ClientLogfileLocation"), _
    [ReadOnly](True)> _
    Public Property LogfileLocation() As String
        Get
            Return _logFileLocation
        End Get
        Set(ByVal value As String)
            _logFileLocation = value
        End Set
    End Property

    ''' <summary>
    ''' FileNameEditor opens a file dialog and stores the chosen path. No selector changes this
    ''' property's ReadOnly flag.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescClientLogfileName"), _
    ResourceManagerClass.LocalizedDisplayName("ClientLogfileName"), _
    [ReadOnly](False), _
    Editor(GetType(FileNameEditor), GetType(UITypeEditor))> _
    Public Property LogfileName() As String
        Get
            Return _logFileName
        End Get
        Set(ByVal value As String)
            _logFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Makes exactly one of three printer settings editable. "Windows Printer" unlocks
    ''' WindowsPrinter, "Print Direct Serial" unlocks DirectPrinter and "OPOS Printer" unlocks
    ''' OPOSPrinterName, each locking the other two. Any other string changes nothing, so before the
    ''' first matching value all three stay editable.
    ''' </summary>
    <Category("General"), _
     ResourceManagerClass.LocalizedDescription("DescPrinterType"), _
     ResourceManagerClass.LocalizedDisplayName("PrinterType"), _
     [ReadOnly](False), _
     TypeConverter(GetType(PrinterType)), _
     RefreshProperties(RefreshProperties.All)> _
    Public Property PrinterType() As String
        Get
            Return _printerType
        End Get
        Set(ByVal value As String)
            _printerType = value
            ' Example: switching from "OPOS Printer" to "Windows Printer" locks OPOSPrinterName
            ' and unlocks WindowsPrinter. The stored OPOS device name is kept, not cleared.
            Select Case _printerType
                Case "Windows Printer"
                    Me.SetIsReadOnlyProperty("WindowsPrinter", False)
                    Me.SetIsReadOnlyProperty("OPOSPrinterName", True)
                    Me.SetIsReadOnlyProperty("DirectPrinter", True)
                Case "Print Direct Serial"
                    Me.SetIsReadOnlyProperty("WindowsPrinter", True)
                    Me.SetIsReadOnlyProperty("OPOSPrinterName", True)
                    Me.SetIsReadOnlyProperty("DirectPrinter", False)
                Case "OPOS Printer"
                    Me.SetIsReadOnlyProperty("WindowsPrinter", True)
                    Me.SetIsReadOnlyProperty("OPOSPrinterName", False)
                    Me.SetIsReadOnlyProperty("DirectPrinter", True)
            End Select
        End Set
    End Property


    ''' <summary>
    ''' Uses a plain Description instead of the localized attributes, so its text is not translated.
    ''' It is locked whenever PrinterType is set to either of the other two printer choices.
    ''' </summary>
    <Category("General"), _
    Description("Windows Printer"), _
    [ReadOnly](False)> _
    Public Property WindowsPrinter() As WindowsPrinter
        Get
            Return _windowsPrinter
        End Get
        Set(ByVal value As WindowsPrinter)
            _windowsPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' PrinterType passes this property name, not the backing field name, to SetIsReadOnlyProperty.
    ''' Renaming the property requires changing that string too.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescOPOSPrinterName"), _
    ResourceManagerClass.LocalizedDisplayName("OPOSPrinterName"), _
    [ReadOnly](False)> _
    Public Property OPOSPrinterName() As String
        Get
            Return _oPOSPrinterDeviceName
        End Get
        Set(ByVal value As String)
            _oPOSPrinterDeviceName = value
        End Set
    End Property

    ''' <summary>
    ''' Like WindowsPrinter, it has an untranslated Description, and PrinterType refers to it by
    ''' this exact property name.
    ''' </summary>
    <Category("General"), _
    Description("Print Direct Serial"), _
    [ReadOnly](False)> _
    Public Property DirectPrinter() As PrinterDirectSerial
        Get
            Return _directPrinter
        End Get
        Set(ByVal value As PrinterDirectSerial)
            _directPrinter = value
        End Set
    End Property

    ''' <summary>
    ''' The control strings for normal and bold printing are stored exactly as entered, with no
    ''' parsing or validation here.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescPrintNormalControl"), _
    ResourceManagerClass.LocalizedDisplayName("PrintNormalControl"), _
    [ReadOnly](False)> _
    Public Property PrintNormalControl() As String
        Get
            Return _printNormalControl
        End Get
        Set(ByVal value As String)
            _printNormalControl = value
        End Set
    End Property

    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescPrintBoldControl"), _
    ResourceManagerClass.LocalizedDisplayName("PrintBoldControl"), _
    [ReadOnly](False)> _
    Public Property PrintBoldControl() As String
        Get
            Return _printBoldControl
        End Get
        Set(ByVal value As String)
            _printBoldControl = value
        End Set
    End Property

    ''' <summary>
    ''' The value the grid offers comes through the RMSPrinterNumber converter. The setter stores
    ''' whatever string arrives.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescRMSReceiptPrinterType"), _
    ResourceManagerClass.LocalizedDisplayName("RMSReceiptPrinterType"), _
    [ReadOnly](False), _
    TypeConverter(GetType(RMSPrinterNumber))> _
    Public Property RMSReceiptPrinterType() As String
        Get
            Return _rmsReceiptPrinterNo
        End Get
        Set(ByVal value As String)
            _rmsReceiptPrinterNo = value
        End Set
    End Property

    ''' <summary>
    ''' The choices come through the Linefeeds converter, but the setter itself accepts any Integer,
    ''' including negatives.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescLineFeedsBeforePapercut"), _
    ResourceManagerClass.LocalizedDisplayName("LineFeedsBeforePapercut"), _
    [ReadOnly](False), _
    TypeConverter(GetType(Linefeeds))> _
    Public Property LineFeedsBeforePapercut() As Integer
        Get
            Return _lineFeedsBeforePaperCut
        End Get
        Set(ByVal value As Integer)
            _lineFeedsBeforePaperCut = value
        End Set
    End Property

    ''' <summary>
    ''' The merchant and customer cut flags are independent of each other and of the line-feed
    ''' count. Nothing here ties them together.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescCutPaperAfterMerchantReceipt"), _
    ResourceManagerClass.LocalizedDisplayName("CutPaperAfterMerchantReceipt"), _
    [ReadOnly](False)> _
    Public Property CutPaperAfterMerchantReceipt() As Boolean
        Get
            Return _cutPaperAfterMerchantCopy
        End Get
        Set(ByVal value As Boolean)
            _cutPaperAfterMerchantCopy = value
        End Set
    End Property

    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescCutPaperAfterCustomerReceipt"), _
    ResourceManagerClass.LocalizedDisplayName("CutPaperAfterCustomerReceipt"), _
    [ReadOnly](False)> _
    Public Property CutPaperAfterCustomerReceipt() As Boolean
        Get
            Return _cutPaperAfterCustomerCopy
        End Get
        Set(ByVal value As Boolean)
            _cutPaperAfterCustomerCopy = value
        End Set
    End Property

    ''' <summary>
    ''' A simple flag with no dependent properties.
    ''' </summary>
    <Category("General"), _
    ResourceManagerClass.LocalizedDescription("DescAppendLineFeed"), _
    ResourceManagerClass.LocalizedDisplayName("AppendLineFeed"), _
    [ReadOnly](False)> _
    Public Property AppendLineFeed() As Boolean
        Get
            Return _appendLineFeed
        End Get
        Set(ByVal value As Boolean)
            _appendLineFeed = value
        End Set
    End Property

    ''' <summary>
    ''' Only "Specify width and height twip values" unlocks WidthType and HeightType. It leaves
    ''' Width and Height to those two selectors. Any other value locks all four.
    ''' </summary>
    <Category("Size"), _
    TypeConverter(GetType(DisplayModes)), _
    ResourceManagerClass.LocalizedDescription("DescClientDisplaySize"), _
    ResourceManagerClass.LocalizedDisplayName("ClientDisplaySize"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property DisplaySize() As String
        Get
            Return _displayMode
        End Get
        Set(ByVal value As String)
            _displayMode = value
            ' Example: DisplaySize set to the specify value, then WidthType set to "Enter width",
            ' makes Width editable. Changing DisplaySize afterwards to any other value locks Width
            ' again, even though WidthType still holds "Enter width".
            If _displayMode = "Specify width and height twip values" Then
                Me.SetIsReadOnlyProperty("WidthType", False)
                Me.SetIsReadOnlyProperty("HeightType", False)
            Else
                Me.SetIsReadOnlyProperty("WidthType", True)
                Me.SetIsReadOnlyProperty("HeightType", True)
                Me.SetIsReadOnlyProperty("Width", True)
                Me.SetIsReadOnlyProperty("Height", True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Second level of the size choice: "Enter width" unlocks Width and anything else locks it. It
    ''' does not look at DisplaySize, so assigning it from code can unlock Width while WidthType
    ''' itself is locked.
    ''' </summary>
    <Category("Size"), _
    TypeConverter(GetType(ScreenWidth)), _
    ResourceManagerClass.LocalizedDescription("DescClientWidthType"), _
    ResourceManagerClass.LocalizedDisplayName("ClientWidthType"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property WidthType() As String
        Get
            Return _addInWidthType
        End Get
        Set(ByVal value As String)
            _addInWidthType = value
            ' The comparison is exact, so only this literal unlocks Width.
            If _addInWidthType = "Enter width" Then
                Me.SetIsReadOnlyProperty("Width", False)
            Else
                Me.SetIsReadOnlyProperty("Width", True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored unchecked. No unit conversion happens here, whatever the display text says about
    ''' twips.
    ''' </summary>
    <Category("Size"), _
    ResourceManagerClass.LocalizedDescription("DescClientScreenWidth"), _
    ResourceManagerClass.LocalizedDisplayName("ClientScreenWidth"), _
    [ReadOnly](False)> _
    Public Property Width() As Integer
        Get
            Return _addInWidth
        End Get
        Set(ByVal value As Integer)
            _addInWidth = value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors WidthType for height: "Enter height" unlocks Height and any other value locks it,
    ''' without checking DisplaySize.
    ''' </summary>
    <Category("Size"), _
    TypeConverter(GetType(ScreenHeight)), _
    ResourceManagerClass.LocalizedDescription("DescClientHeightType"), _
    ResourceManagerClass.LocalizedDisplayName("ClientHeightType"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property HeightType() As String
        Get
            Return _addInHeightType
        End Get
        Set(ByVal value As String)
            _addInHeightType = value
            If _addInHeightType = "Enter height" Then
                Me.SetIsReadOnlyProperty("Height", False)
            Else
                Me.SetIsReadOnlyProperty("Height", True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored unchecked, like Width.
    ''' </summary>
    <Category("Size"), _
    ResourceManagerClass.LocalizedDescription("DescClientScreenHeight"), _
    ResourceManagerClass.LocalizedDisplayName("ClientScreenHeight"), _
    [ReadOnly](False)> _
    Public Property Height() As Integer
        Get
            Return _addInHeight
        End Get
        Set(ByVal value As Integer)
            _addInHeight = value
        End Set
    End Property

    ''' <summary>
    ''' Only "Enter left and top twip values" unlocks LeftTwips and TopTwips, and every other value
    ''' locks both. The stored coordinates are kept when they are locked.
    ''' </summary>
    <Category("Position"), _
    TypeConverter(GetType(StartUpPositions)), _
    ResourceManagerClass.LocalizedDescription("DescClientStartupPosition"), _
    ResourceManagerClass.LocalizedDisplayName("ClientStartupPosition"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property StartupPosition() As String
        Get
            Return _startupPosition
        End Get
        Set(ByVal value As String)
            _startupPosition = value
            If _startupPosition = "Enter left and top twip values" Then
                Me.SetIsReadOnlyProperty("LeftTwips", False)
                Me.SetIsReadOnlyProperty("TopTwips", False)
            Else
                Me.SetIsReadOnlyProperty("LeftTwips", True)
                Me.SetIsReadOnlyProperty("TopTwips", True)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Any Integer is accepted, including negative or very large values. The same holds for
    ''' TopTwips.
    ''' </summary>
    <Category("Position"), _
    ResourceManagerClass.LocalizedDescription("DescClientLeftTwips"), _
    ResourceManagerClass.LocalizedDisplayName("ClientLeftTwips"), _
    [ReadOnly](False)> _
    Public Property LeftTwips() As Integer
        Get
            Return _leftTwips
        End Get
        Set(ByVal value As Integer)
            _leftTwips = value
        End Set
    End Property

    <Category("Position"), _
    ResourceManagerClass.LocalizedDescription("DescClientTopTwips"), _
    ResourceManagerClass.LocalizedDisplayName("ClientTopTwips"), _
    [ReadOnly](False)> _
    Public Property TopTwips() As Integer
        Get
            Return _topTwips
        End Get
        Set(ByVal value As Integer)
            _topTwips = value
        End Set
    End Property

    ''' <summary>
    ''' A simple flag with no dependent properties.
    ''' </summary>
    <Category("Position"), _
    ResourceManagerClass.LocalizedDescription("DescClientAlwaysOnTop"), _
    ResourceManagerClass.LocalizedDisplayName("ClientAlwaysOnTop"), _
    [ReadOnly](False)> _
    Public Property AlwaysOnTop() As Boolean
        Get
            Return _alwaysOnTop
        End Get
        Set(ByVal value As Boolean)
            _alwaysOnTop = value
        End Set
    End Property

    ''' <summary>
    ''' A simple flag. Its backing field has a different name from the property.
    ''' </summary>
    <Category("Logo"), _
    ResourceManagerClass.LocalizedDescription("DescClientDisplayLogo"), _
    ResourceManagerClass.LocalizedDisplayName("ClientDisplayLogo"), _
    [ReadOnly](False)> _
    Public Property DisplayLogo() As Boolean
        Get
            Return _displaySagepayLogo
        End Get
        Set(ByVal value As Boolean)
            _displaySagepayLogo = value
        End Set
    End Property


    ''' <summary>
    ''' Each background mode unlocks only its own inputs: the image mode unlocks BackgroundImage,
    ''' the gradient mode unlocks StartColour and EndColour, and the solid mode unlocks SolidColour.
    ''' All other inputs are locked.
    ''' </summary>
    <Category("Colours"), _
    TypeConverter(GetType(BackgroundTypes)), _
    ResourceManagerClass.LocalizedDescription("DescClientBackgroundType"), _
    ResourceManagerClass.LocalizedDisplayName("ClientBackgroundType"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property BackgroundType() As String
        Get
            Return _backgroundType
        End Get
        Set(ByVal value As String)
            _backgroundType = value
            ' Example: "Linear GradientBrush background" leaves BackgroundImage and SolidColour
            ' locked while both gradient colours become editable. A value matching no case leaves
            ' all four flags unchanged.
            Select Case _backgroundType
                Case "Image as background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", False)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Linear GradientBrush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", False)
                    Me.SetIsReadOnlyProperty("EndColour", False)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Solid Brush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", False)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Re-runs BackgroundType's switch using the stored _backgroundType, so after a colour edit the
    ''' four flags are set again to match this object's background type. The same block appears in
    ''' EndColour, SolidColour and BackgroundImage, and all copies must be changed together with
    ''' BackgroundType's.
    ''' </summary>
    <Category("Colours"), _
    ResourceManagerClass.LocalizedDescription("DescClientStartColour"), _
    ResourceManagerClass.LocalizedDisplayName("ClientStartColour"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property StartColour() As Color
        Get
            Return _startColor
        End Get
        Set(ByVal value As Color)
            _startColor = value
            ' Example: with _backgroundType set to "Solid Brush background", setting StartColour
            ' locks StartColour itself right after the new colour is stored.
            Select Case _backgroundType
                Case "Image as background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", False)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Linear GradientBrush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", False)
                    Me.SetIsReadOnlyProperty("EndColour", False)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Solid Brush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", False)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Applies the same flag reassertion as StartColour after storing the end colour.
    ''' </summary>
    <Category("Colours"), _
    ResourceManagerClass.LocalizedDescription("DescClientEndColour"), _
    ResourceManagerClass.LocalizedDisplayName("ClientEndColour"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property EndColour() As Color
        Get
            Return _endColor
        End Get
        Set(ByVal value As Color)
            _endColor = value
            Select Case _backgroundType
                Case "Image as background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", False)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Linear GradientBrush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", False)
                    Me.SetIsReadOnlyProperty("EndColour", False)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Solid Brush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", False)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Applies the same flag reassertion after storing the solid colour. Because it keys on
    ''' _backgroundType, it does not depend on which property was edited.
    ''' </summary>
    <Category("Colours"), _
    ResourceManagerClass.LocalizedDescription("DescClientSolidColour"), _
    ResourceManagerClass.LocalizedDisplayName("ClientSolidColour"), _
    [ReadOnly](False), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property SolidColour() As Color
        Get
            Return _solidBackgroundColor
        End Get
        Set(ByVal value As Color)
            _solidBackgroundColor = value
            Select Case _backgroundType
                Case "Image as background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", False)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Linear GradientBrush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", False)
                    Me.SetIsReadOnlyProperty("EndColour", False)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Solid Brush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", False)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' FileNameEditor stores the chosen file path. The setter then reasserts the background flags,
    ''' like the colour setters do.
    ''' </summary>
    <Category("Colours"), _
    ResourceManagerClass.LocalizedDescription("DescClientBackgroundImage"), _
    ResourceManagerClass.LocalizedDisplayName("ClientBackgroundImage"), _
    [ReadOnly](False), _
    Editor(GetType(FileNameEditor), GetType(UITypeEditor)), _
    RefreshProperties(RefreshProperties.All)> _
    Public Property BackgroundImage() As String
        Get
            Return _imageLocation
        End Get
        Set(ByVal value As String)
            _imageLocation = value
            Select Case _backgroundType
                Case "Image as background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", False)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Linear GradientBrush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", False)
                    Me.SetIsReadOnlyProperty("EndColour", False)
                    Me.SetIsReadOnlyProperty("SolidColour", True)
                Case "Solid Brush background"
                    Me.SetIsReadOnlyProperty("BackgroundImage", True)
                    Me.SetIsReadOnlyProperty("StartColour", True)
                    Me.SetIsReadOnlyProperty("EndColour", True)
                    Me.SetIsReadOnlyProperty("SolidColour", False)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Stored text with no dependent flags. The name is typed in, while the location below uses a
    ''' file picker.
    ''' </summary>
    <Category("Taxfree Settings"), _
     ResourceManagerClass.LocalizedDescription("DescTaxFreeLogoName"), _
     ResourceManagerClass.LocalizedDisplayName("TaxfreeLogoName"), _
     [ReadOnly](False)> _
    Public Property TaxfreeLogoFileName() As String
        Get
            Return _taxfreeLogoFileNameField
        End Get
        Set(ByVal value As String)
            _taxfreeLogoFileNameField = value
        End Set
    End Property

    ''' <summary>
    ''' FileNameEditor opens a file dialog and stores the chosen path.
    ''' </summary>
    <Category("Taxfree Settings"), _
     ResourceManagerClass.LocalizedDescription("DescTaxFreeFileLocation"), _
     ResourceManagerClass.LocalizedDisplayName("TaxfreeLogoLocation"), _
     [ReadOnly](False), _
     Editor(GetType(FileNameEditor), GetType(UITypeEditor))> _
    Public Property TaxfreeLogoFileLocation() As String
        Get
            Return _taxfreeLogoFileLocationField
        End Get
        Set(ByVal value As String)
            _taxfreeLogoFileLocationField = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the named property's descriptor from the class type, takes its ReadOnlyAttribute and
    ''' overwrites the private flag inside it. Because the descriptor comes from the type rather
    ''' than this instance, the change can show for every CustomClientConfig the grid displays.
    ''' fieldName must be an exact property name carrying its own ReadOnly attribute. An unknown
    ''' name returns Nothing and the call fails.
    ''' </summary>
    Private Sub SetIsReadOnlyProperty(ByVal fieldName As String, ByVal isReadOnly As Boolean)
        Dim isReadOnlyAttribute As ReadOnlyAttribute = TypeDescriptor.GetProperties(Me.GetType)(fieldName).Attributes(GetType(ReadOnlyAttribute))
        ' "isReadOnly" is a non-public field of ReadOnlyAttribute, found by reflection; Mono
        ' names it "<IsReadOnly>k__BackingField".
        Dim fieldInfo As FieldInfo = If(isReadOnlyAttribute.GetType.GetField("isReadOnly", BindingFlags.NonPublic Or BindingFlags.Instance), isReadOnlyAttribute.GetType.GetField("<IsReadOnly>k__BackingField", BindingFlags.NonPublic Or BindingFlags.Instance))
        ' If neither field name exists on the runtime in use, fieldInfo is Nothing, this line
        ' throws, and the flag is left unchanged.
        fieldInfo.SetValue(isReadOnlyAttribute, isReadOnly)
    End Sub

    ''' <summary>
    ''' Shows or hides one property in the grid the same way: the flag inside its
    ''' BrowsableAttribute ("browsable"; on Mono "<Browsable>k__BackingField") is set.
    ''' </summary>
    Private Sub MakeFieldBrowsable(ByVal fieldname As String, ByVal browsable As Boolean)
        ' Uses the same type-level lookup as SetIsReadOnlyProperty, with the same rules: the name
        ' must exist and carry its own Browsable attribute.
        Dim browsableAttribute As BrowsableAttribute = TypeDescriptor.GetProperties(Me.GetType)(fieldname).Attributes(GetType(BrowsableAttribute))
        Dim fieldInfo As FieldInfo = If(browsableAttribute.GetType.GetField("browsable", BindingFlags.NonPublic Or BindingFlags.Instance), browsableAttribute.GetType.GetField("<Browsable>k__BackingField", BindingFlags.NonPublic Or BindingFlags.Instance))
        ' Throws if neither private field name is found, leaving visibility unchanged.
        fieldInfo.SetValue(browsableAttribute, browsable)
    End Sub

End Class

''' <summary>
''' A string converter that offers only the integration type names defined in
''' GuardianConfigConstants.
''' </summary>
Public Class IntegrationTypes
    Inherits StringConverter
    ''' <summary>
    ''' Read once when the converter instance is created.
    ''' </summary>
    Dim _integrationTypes() As String = GuardianConfigConstants.AvailableIntegrationTypes

    ''' <summary>
    ''' Ignores context, so every property using this converter sees the same list.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Return New StandardValuesCollection(_integrationTypes)
    End Function

    ''' <summary>
    ''' True makes the grid accept only listed values, shown as a drop-down list instead of free
    ''' text.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returning True is what makes the grid ask for the standard values at all.
    ''' </summary>
    Public Overloads Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

End Class
