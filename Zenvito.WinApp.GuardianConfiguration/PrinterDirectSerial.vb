' Holds the serial-port settings for a printer that is driven directly and exposes them as
' properties for editing through the component model, such as in a property grid. Each property
' stores its value in a private field with no checks. The attributes group all seven properties
' under one category and take their display names and descriptions from resource keys. Most
' properties also name a TypeConverter that shapes how the value is offered for editing.
Imports System.ComponentModel

''' <summary>
''' The component model uses PrinterDirectConverter whenever it converts or displays a whole
''' instance, for example when the instance is nested inside another object's properties.
''' </summary>
<TypeConverter(GetType(PrinterDirectConverter))>
Public Class PrinterDirectSerial

    ''' <summary>
    ''' Until they are assigned, the fields hold an empty string or zero, and the getters return
    ''' those values. The constructor overwrites all seven.
    ''' </summary>
    Private _printerPort As String = ""
    Private _printerBaudRate As Integer = 0
    Private _printerParity As String = ""
    Private _printerDatabits As Integer = 0
    Private _printerStopBit As String = ""
    Private _printerFlowControl As String = ""
    Private _printerCutPaperSequence As String = ""

   
    ''' <summary>
    ''' Each argument goes through its public setter rather than straight into the field. Any logic
    ''' later added to a setter therefore also runs here, and empty strings or a zero baud rate are
    ''' stored as given.
    ''' </summary>
    Public Sub New(printerPort As String, baudRate As Integer, printerParity As String, dataBits As Integer,
                   stopBit As String, flowControl As String, cutPaperSequence As String)

        Me.PrinterPort = printerPort
        Me.BaudRate = baudRate
        Me.Parity = printerParity
        Me.Databit = dataBits
        Me.Stopbit = stopBit
        Me.FlowControl = flowControl
        Me.PaperCutSequence = cutPaperSequence

    End Sub

    ''' <summary>
    ''' ComPorts controls how the port text is converted and edited. ReadOnly(False) keeps the
    ''' property editable in the grid.
    ''' </summary>
    <TypeConverter(GetType(ComPorts))>
    <CategoryAttribute("Printer Direct Serial"),
        ResourceManagerClass.LocalizedDescription("DescDirectSerialPrinterPort"),
        ResourceManagerClass.LocalizedDisplayName("DirectSerialPrinterPort"),
        [ReadOnly](False)>
    Public Property PrinterPort() As String
        Set(value As String)
            _printerPort = value
        End Set
        Get
            Return _printerPort
        End Get
    End Property

    ''' <summary>
    ''' The setter accepts any integer, including zero or a negative value. Only the
    ''' PrinterDirectBaudRates converter shapes which values are offered while editing.
    ''' </summary>
    <TypeConverter(GetType(PrinterDirectBaudRates))>
    <CategoryAttribute("Printer Direct Serial"),
        ResourceManagerClass.LocalizedDescription("DescDirectSerialBaudRate"),
       ResourceManagerClass.LocalizedDisplayName("DirectSerialBaudRate"),
        [ReadOnly](False)>
    Public Property BaudRate() As Integer
        Set(value As Integer)
            _printerBaudRate = value
        End Set
        Get
            Return _printerBaudRate
        End Get
    End Property

    ''' <summary>
    ''' Parity is kept as text, so the exact string that comes through PrinterCommsParity or the
    ''' constructor is what gets stored.
    ''' </summary>
    <TypeConverter(GetType(PrinterCommsParity))>
    <CategoryAttribute("Printer Direct Serial"),
    ResourceManagerClass.LocalizedDescription("DescDirectSerialParity"),
    ResourceManagerClass.LocalizedDisplayName("DirectSerialParity"),
    [ReadOnly](False)>
    Public Property Parity() As String
        Set(value As String)
            _printerParity = value
        End Set
        Get
            Return _printerParity
        End Get
    End Property

    ''' <summary>
    ''' The data bit count is a plain integer that the setter does not check.
    ''' </summary>
    <TypeConverter(GetType(PrinterCommsDatabit))>
    <CategoryAttribute("Printer Direct Serial"),
        ResourceManagerClass.LocalizedDescription("DescDirectSerialDatabit"),
       ResourceManagerClass.LocalizedDisplayName("DirectSerialDatabit"),
        [ReadOnly](False)>
    Public Property Databit() As Integer
        Set(value As Integer)
            _printerDatabits = value
        End Set
        Get
            Return _printerDatabits
        End Get
    End Property

    ''' <summary>
    ''' Stop bits are stored as text, like parity, and not as a number.
    ''' </summary>
    <TypeConverter(GetType(PrinterCommsStopbit))>
    <CategoryAttribute("Printer Direct Serial"),
    ResourceManagerClass.LocalizedDescription("DescDirectSerialStopbit"),
    ResourceManagerClass.LocalizedDisplayName("DirectSerialStopbit"),
        [ReadOnly](False)>
    Public Property Stopbit() As String
        Set(value As String)
            _printerStopBit = value
        End Set
        Get
            Return _printerStopBit
        End Get
    End Property

    ''' <summary>
    ''' Flow control is text, shaped while editing by PrinterCommsFlowcontrol.
    ''' </summary>
    <TypeConverter(GetType(PrinterCommsFlowcontrol))>
    <CategoryAttribute("Printer Direct Serial"),
    ResourceManagerClass.LocalizedDescription("DescDirectSerialFlowControl"),
    ResourceManagerClass.LocalizedDisplayName("DirectSerialFlowControl"),
    [ReadOnly](False)>
    Public Property FlowControl() As String
        Set(value As String)
            _printerFlowControl = value
        End Set
        Get
            Return _printerFlowControl
        End Get
    End Property

    ''' <summary>
    ''' This is the only property with no TypeConverter, so it is edited as free text and the
    ''' sequence is stored exactly as entered.
    ''' </summary>
    <CategoryAttribute("Printer Direct Serial"),
       ResourceManagerClass.LocalizedDescription("DescDirectSerialPaperCutSequence"),
       ResourceManagerClass.LocalizedDisplayName("DirectSerialPaperCutSequence"),
        [ReadOnly](False)>
    Public Property PaperCutSequence() As String
        Set(value As String)
            _printerCutPaperSequence = value
        End Set
        Get
            Return _printerCutPaperSequence
        End Get
    End Property

End Class
