' Holds the serial settings SerialDevice reads when it configures and names its port: port name,
' baud rate, parity, data bits, stop bits, flow control and write timeout, on top of the inherited
' values. The enums give each setting several equal-valued spellings, so any alias selects the
' same case wherever a value is compared. ToString turns the stored settings into the text that
' SerialDevice returns as its connection string.
Imports System.Text
Imports System.IO.Ports
Imports Zenvito.Library.Common

''' <summary>
''' Serial connection information object
''' </summary>
<Serializable()>
Public Class SerialDeviceParameters : Inherits DeviceParameters

#Region " Enumerations "

    ''' <summary>
    ''' DataBits4 through DataBits8 take the values 0 to 4, and every later name reuses one of them.
    ''' For example, Eight, bit8 and DataBits_8 are all 4 and compare equal to DataBits8.
    ''' </summary>
    <Serializable()>
    Public Enum SerialDataBits
        DataBits4
        DataBits5
        DataBits6
        DataBits7
        DataBits8
        ' The spellings of the callers (029, 010, 004), with the same values.
        bit4 = DataBits4
        bit5 = DataBits5
        bit6 = DataBits6
        bit7 = DataBits7
        bit8 = DataBits8
        FourDataBits = DataBits4
        FiveDataBits = DataBits5
        SixDataBits = DataBits6
        SevenDataBits = DataBits7
        EightDataBits = DataBits8
        Five = DataBits5
        Six = DataBits6
        Seven = DataBits7
        Eight = DataBits8
        DataBits_5 = DataBits5
        DataBits_6 = DataBits6
        DataBits_7 = DataBits7
        DataBits_8 = DataBits8
    End Enum 'SerialDataBits

    <Serializable()>
    Public Enum SerialStopBit
        ''' <summary>
        ''' StopBit1, StopBit15 and StopBit2 are 0, 1 and 2; the other names are aliases of these
        ''' three.
        ''' </summary>
        StopBit1
        StopBit15
        StopBit2
        One = StopBit1
        OnePointFive = StopBit15
        Two = StopBit2
        StopBits_1 = StopBit1
        StopBits_1_5 = StopBit15
        StopBits_2 = StopBit2
    End Enum 'SerialStopBit

    <Serializable()>
    Public Enum SerialFlowControl
        ''' <summary>
        ''' None, RtsCts, DtrDsr and XonXoff are 0 to 3. FlowControl_RTS shares DtrDsr's value 2,
        ''' not RtsCts's value 1.
        ''' </summary>
        None
        RtsCts
        DtrDsr
        XonXoff
        FlowControl_None = None
        FlowControl_Hardware_RTS_CTS = RtsCts
        FlowControl_RTS = DtrDsr
        FlowControl_XON_XOFF = XonXoff
    End Enum 'SerialFlowControl

    <Serializable()>
    Public Enum SerialParity
        ''' <summary>
        ''' Even is 0, so a parity never set reads as Even. Odd is 1, None 2, Space 3 and Mark 4.
        ''' </summary>
        Even
        Odd
        None
        Space
        Mark
        Parity_Even = Even
        Parity_Odd = Odd
        Parity_None = None
        Parity_Space = Space
        Parity_Mark = Mark
    End Enum 'SerialParity

#End Region 'Enumerations

#Region " Published data "

    Private _comPort As String = ""
    Private _baudRate As Integer
    ''' <summary>
    ''' Enum fields left unset start at value 0: Even parity, DataBits4, StopBit1 and no flow
    ''' control.
    ''' </summary>
    Private _parity As SerialParity
    Private _dataBits As SerialDataBits
    Private _stopBit As SerialStopBit
    Private _flowControl As SerialFlowControl
    ''' <summary>
    ''' SerialDevice uses this as the port's write timeout and as the sleep between send checks,
    ''' both in milliseconds.
    ''' </summary>
    Private _maxWriteTimeout As Integer = DefaultWriteTimeout

#End Region 'Published data

#Region " Published defaults "

    ''' <summary>
    ''' 10000 milliseconds, which is ten seconds.
    ''' </summary>
    Private Const DefaultWriteTimeout As Integer = 10000

#End Region 'Published defaults

#Region " Properties "

    ''' <summary>
    ''' Overrides the base property and is backed by the field above, so serial devices start with
    ''' that default.
    ''' </summary>
    Public Overrides Property MaxWriteTimeout As Integer
        Get
            Return _maxWriteTimeout
        End Get
        Set(value As Integer)
            _maxWriteTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a comma-separated summary in a fixed order. A setting whose value matches no case
    ''' adds nothing, and flow control comes last with no trailing separator.
    ''' </summary>
    Public Overrides Function ToString() As String

        Dim sb As New StringBuilder("")
        sb.Append(TextUtils.Concatenate("Port=", _comPort, ", ", "", "", "", "", "", "", "", "", "", "", "", ""))
        sb.Append(TextUtils.Concatenate("Baudrate=", _baudRate, ", ", "", "", "", "", "", "", "", "", "", "", "", ""))

        ' Because aliases share values, Parity_None produces the same "Parity=None" text as None.
        Select Case _parity
            Case SerialDeviceParameters.SerialParity.Even
                sb.Append("Parity=Even, ")
            Case SerialDeviceParameters.SerialParity.Mark
                sb.Append("Parity=Mark, ")
            Case SerialDeviceParameters.SerialParity.None
                sb.Append("Parity=None, ")
            Case SerialDeviceParameters.SerialParity.Odd
                sb.Append("Parity=Odd, ")
            Case SerialDeviceParameters.SerialParity.Space
                sb.Append("Parity=Space, ")
        End Select

        Select Case _dataBits
            Case SerialDeviceParameters.SerialDataBits.DataBits4
                sb.Append("Databits=4, ")
            Case SerialDeviceParameters.SerialDataBits.DataBits5
                sb.Append("Databits=5, ")
            Case SerialDeviceParameters.SerialDataBits.DataBits6
                sb.Append("Databits=6, ")
            Case SerialDeviceParameters.SerialDataBits.DataBits7
                sb.Append("Databits=7, ")
            Case SerialDeviceParameters.SerialDataBits.DataBits8
                sb.Append("Databits=8, ")
        End Select

        Select Case _stopBit
            Case SerialDeviceParameters.SerialStopBit.StopBit1
                sb.Append("Stopbit=1, ")
            Case SerialDeviceParameters.SerialStopBit.StopBit15
                sb.Append("Stopbit=1.5, ")
            Case SerialDeviceParameters.SerialStopBit.StopBit2
                sb.Append("Stopbit=2, ")
        End Select

        ' FlowControl_RTS prints as "Flowcontrol=DtrDsr" because it has the same value.
        Select Case _flowControl
            Case SerialDeviceParameters.SerialFlowControl.DtrDsr
                sb.Append("Flowcontrol=DtrDsr")
            Case SerialDeviceParameters.SerialFlowControl.None
                sb.Append("Flowcontrol=None")
            Case SerialDeviceParameters.SerialFlowControl.RtsCts
                sb.Append("Flowcontrol=RtsCts")
            Case SerialDeviceParameters.SerialFlowControl.XonXoff
                sb.Append("Flowcontrol=XonXoff")
        End Select

        Return sb.ToString

    End Function

    ''' <summary>
    ''' Passed unchanged to the SerialPort constructor and returned as the connection identifier.
    ''' Nothing is checked here.
    ''' </summary>
    Public Property ComPort As String
        Get
            Return _comPort
        End Get
        Set(value As String)
            _comPort = value
        End Set
    End Property

    ''' <summary>
    ''' Copied to SerialPort.BaudRate in Configure, where a value the port rejects is caught and
    ''' logged.
    ''' </summary>
    Public Property BaudRate As Integer
        Get
            Return _baudRate
        End Get
        Set(value As Integer)
            _baudRate = value
        End Set
    End Property

    Public Property Parity As SerialParity
        Get
            Return _parity
        End Get
        Set(value As SerialParity)
            _parity = value
        End Set
    End Property


    Public Property Databits As SerialDataBits
        Get
            Return _dataBits
        End Get
        Set(value As SerialDataBits)
            _dataBits = value
        End Set
    End Property

    Public Property Stopbit As SerialStopBit
        Get
            Return _stopBit
        End Get
        Set(value As SerialStopBit)
            _stopBit = value
        End Set
    End Property

    Public Property FlowControl As SerialFlowControl
        Get
            Return _flowControl
        End Get
        Set(value As SerialFlowControl)
            _flowControl = value
        End Set
    End Property

#End Region 'Properties

End Class 'SerialDeviceParameters
