''' <summary>
''' Holds the connection settings for a ClientIFSFHandler, each with a zero, empty or False default.
''' The handler's second constructor copies XSDLocation, ReadPacketTimeout and OPIImplementation
''' into the XmlProtocolParameters it builds; PortNumber and MyIpAddress are not read there.
''' </summary>
Public Class ClientIFSFParameters
    Private _readPacketTimeout As Integer = 0
    Private _portNumber As Integer = 0
    Private _xsdLocation As String = ""
    Private _myIpAddress As String = ""
    Private _opiImplementation As Boolean = False

    Public Property MyIpAddress() As String
        Get
            Return _myIpAddress
        End Get
        Set(value As String)
            _myIpAddress = value
        End Set
    End Property

    Public Property XSDLocation() As String
        Get
            Return _xsdLocation
        End Get
        Set(value As String)
            _xsdLocation = value
        End Set
    End Property

    Public Property PortNumber() As Integer
        Get
            Return _portNumber
        End Get
        Set(value As Integer)
            _portNumber = value
        End Set
    End Property


    ''' <summary>
    ''' Passed unchanged into XmlProtocolParameters.ReadPacketTimeout, with no range check here.
    ''' </summary>
    Public Property ReadPacketTimeout() As Integer
        Get
            Return _readPacketTimeout
        End Get
        Set(value As Integer)
            _readPacketTimeout = value
        End Set
    End Property

    Public Property OPIImplementation() As Boolean
        Get
            Return _opiImplementation
        End Get
        Set(value As Boolean)
            _opiImplementation = value
        End Set
    End Property
End Class
