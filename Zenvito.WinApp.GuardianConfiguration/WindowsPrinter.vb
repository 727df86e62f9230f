' Holds a Windows printer name and its font settings for editing in a property grid. Two string
' converters read the installed printers and fonts when they are created and offer them as fixed
' drop-down lists.
Imports System.ComponentModel

<TypeConverter(GetType(WindowsPrinterConverter))> _
Public Class WindowsPrinter
    Private _windowsPrinterName As String = ""
    Private _windowsPrinterFontName As String = ""
    Private _windowsFontBold As Boolean = False
    ''' <summary>
    ''' A size of 0 is only the field default; the constructor always replaces it with the given
    ''' size.
    ''' </summary>
    Private _windowsFontSize As Integer = 0

    ''' <summary>
    ''' Values go through the property setters, which store them unchanged with no checks, so empty
    ''' names or a zero size are kept as given.
    ''' </summary>
    Public Sub New(ByVal printerName As String, ByVal fontName As String, ByVal fontBold As Boolean, ByVal fontSize As Integer)

        MyClass.WindowsPrinterName = printerName
        WindowsFontName = fontName
        Me.FontBold = fontBold
        Me.FontSize = fontSize

    End Sub


    ''' <summary>
    ''' Binds this property to the printer-list converter below, so the grid shows installed
    ''' printers instead of a free text box.
    ''' </summary>
    <TypeConverter(GetType(WindowsPrinterName))> _
    <System.ComponentModel.Category("Windows Printer")> _
    <ResourceManagerClass.LocalizedDescriptionAttribute("DescWindowsPrinterName"), ResourceManagerClass.LocalizedDisplayNameAttribute("WindowsPrinterName")> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property WindowsPrinterName() As String
        Get
            Return _windowsPrinterName
        End Get
        Set(ByVal value As String)
            _windowsPrinterName = value
        End Set
    End Property

    ''' <summary>
    ''' Binds this property to the WindowsFonts converter, so the font name is chosen from the
    ''' installed fonts.
    ''' </summary>
    <TypeConverter(GetType(WindowsFonts))> _
    <System.ComponentModel.Category("Windows Printer")> _
    <ResourceManagerClass.LocalizedDescriptionAttribute("DescWindowsFontName"), ResourceManagerClass.LocalizedDisplayNameAttribute("WindowsFontName")> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property WindowsFontName() As String
        Get
            Return _windowsPrinterFontName
        End Get
        Set(ByVal value As String)
            _windowsPrinterFontName = value
        End Set
    End Property

    <System.ComponentModel.Category("Windows Printer")> _
    <ResourceManagerClass.LocalizedDescriptionAttribute("DescFontBold"), ResourceManagerClass.LocalizedDisplayNameAttribute("FontBold")> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property FontBold() As Boolean
        Get
            Return _windowsFontBold
        End Get
        Set(ByVal value As Boolean)
            _windowsFontBold = value
        End Set
    End Property

    <System.ComponentModel.Category("Windows Printer")> _
    <ResourceManagerClass.LocalizedDescriptionAttribute("DescWindowsFontSize"), ResourceManagerClass.LocalizedDisplayNameAttribute("WindowsFontSize")> _
    <System.ComponentModel.ReadOnly(False)> _
    Public Property FontSize() As Integer
        Get
            Return _windowsFontSize
        End Get
        Set(ByVal value As Integer)
            _windowsFontSize = value
        End Set
    End Property

End Class

''' <summary>
''' Reads the installed printers once, in its constructor, so a printer added later appears only
''' after a new converter instance is created.
''' </summary>
Public Class WindowsPrinterName
    Inherits StringConverter

    Dim _printerTypes() As String

    Public Sub New()

        _printerTypes = GuardianConfigurationLibrary.GetInstalledPrinters()

    End Sub

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection

        Return New StandardValuesCollection(_printerTypes)

    End Function

    ''' <summary>
    ''' Returning True makes the list exclusive, so the grid accepts only names from the printer
    ''' list and not typed-in text.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean

        Return True

    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean

        Return True

    End Function
End Class
