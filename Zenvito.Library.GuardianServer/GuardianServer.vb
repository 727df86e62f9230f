' Runs a TCP server for device connections. StartTCPListener reloads the GuardianConfig, sets up
' file logging and checks that the XSD folder exists and is not empty. It then creates a
' SocketListener whose callback is AcceptIncomingConnections. Each accepted Device gets a new
' IFSFHandler built from the configured port, XSD location, read timeout and integration type, and
' that handler starts reading. HandleDisconnect stops the listener and runs the whole start
' sequence again. The PortNumber, XSDLocation, LogFileLocation and ReadPacketTimeout properties
' only store values, because the start and accept paths read the configuration directly.
Imports System.Reflection
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.GuardianConfiguration

''' <summary>
''' Guardian Server class to start the Listener.
''' </summary>
Public Class GuardianServer

    ''' <summary>
    ''' Read and written only through PortNumber; the listener takes its port from the
    ''' configuration.
    ''' </summary>
    Private _portNumber As Integer = 0
    Private _socketListenerParams As SocketListenerParameters
    Private _socketListener As Communications.SocketListener
    Private _ifsfParameters As IFSFParameters
    ''' <summary>
    ''' Overwritten from the configuration by StartTCPListener, so a value set through XSDLocation
    ''' before starting is replaced.
    ''' </summary>
    Private _xsdLocation As String = ""
    Private _logFileLocation As String = ""
    Private _readPacketTimeout As Integer = 0
    ''' <summary>
    ''' Stays Nothing unless a handler is passed to the constructor; it is handed to each
    ''' IFSFHandler.
    ''' </summary>
    Private _deviceRequestHandler As GuardianServerUtils.HandleDeviceRequest = Nothing
    ''' <summary>
    ''' Copied into each new IFSFHandler when a connection is accepted, so changing it affects only
    ''' later connections.
    ''' </summary>
    Private _isIntegratedListener As Boolean = False
    Private _guardianConfig As GuardianConfig

    Public Sub New(ByVal guardianConfig As GuardianConfig,
                   Optional ByRef deviceHandler As GuardianServerUtils.HandleDeviceRequest = Nothing)


        If deviceHandler IsNot Nothing Then _deviceRequestHandler = deviceHandler
        _guardianConfig = guardianConfig

    End Sub

    ''' <summary>
    ''' Function to start the Listener as a server. Firstly loads the configuration file.
    ''' </summary>
    ''' <remarks>
    ''' The config file is loaded with the params passed.
    ''' </remarks>
    Public Sub StartTCPListener()

        Try

            ' Startup continues only when loading returns 0; otherwise no listener is created and
            ' nothing is logged here.
            If (GuardianConfigConstants.LoadGuardianConfig(_guardianConfig, _guardianConfig.AdminConfig.DefaultDrive) = 0) Then
                ' The folder and file name are joined with a plain +, so the configured folder
                ' needs its own trailing separator.
                ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, _guardianConfig.ServerConfig.LogFileLocation + _guardianConfig.ServerConfig.LogFileName, True, Severities.All, 26, True, False, True, 1048576, False)

                ' Card-number obscuring is forced on, whatever value the configuration loaded.
                _guardianConfig.ServerConfig.ObscureCardNumber = True

                Dim fileSys As New FileSystem

                _socketListenerParams = New SocketListenerParameters

                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Starting Guardian Server v" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString, 0)
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Listening on Port " & _guardianConfig.ServerConfig.ListenerPort, 0)

                _socketListenerParams.PortNumber = _guardianConfig.ServerConfig.ListenerPort
                _socketListenerParams.XSDLocation = _guardianConfig.ServerConfig.XsdLocation
                _xsdLocation = _guardianConfig.ServerConfig.XsdLocation

                ' Either XSD check exits before any listener is created, so _socketListener stays
                ' unset.
                If (Not fileSys.DoesFolderExist(_xsdLocation)) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Important, "XSD Folder does not exist [" & _guardianConfig.ServerConfig.XsdLocation & "]", 0, New ErrorInfo)
                    Exit Sub
                End If

                If (fileSys.IsFolderEmpty(_xsdLocation)) Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Important, "XSD Folder is empty [" & _guardianConfig.ServerConfig.XsdLocation & "]", 0, New ErrorInfo)
                    Exit Sub
                End If

                ' AcceptIncomingConnections is registered as the callback the listener invokes for
                ' each new connection.
                _socketListener = New Communications.SocketListener(_socketListenerParams, AddressOf AcceptIncomingConnections)
                _socketListener.StartServer()
            End If

        Catch ex As Exception
            ' Any startup exception is logged as unrecoverable and not rethrown, so the caller
            ' gets no signal of failure.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Unrecoverable, "Exception Occurred in StartTCPListener." & vbCrLf & ex.Message, 0)
        End Try


    End Sub


    ''' <summary>
    ''' Requires a listener created by a StartTCPListener call that reached StartServer.
    ''' </summary>
    Public Sub StopTCPListener()

        _socketListener.StopServer()

    End Sub

    ''' <summary>
    ''' Integer : TCP port to listen on
    ''' </summary>
    Public Property PortNumber() As Integer
        Set(ByVal Value As Integer)
            _portNumber = Value
        End Set
        Get
            PortNumber = _portNumber
        End Get
    End Property

    ''' <summary>
    ''' XSD Folder location
    ''' </summary>
    Public Property XSDLocation() As String
        Set(ByVal Value As String)
            _xsdLocation = Value
        End Set
        Get
            XSDLocation = _xsdLocation
        End Get
    End Property

    ''' <summary>
    ''' Location of the Log File
    ''' </summary>
    Public Property LogFileLocation() As String
        Set(ByVal Value As String)
            _logFileLocation = Value
        End Set
        Get
            LogFileLocation = _logFileLocation
        End Get
    End Property

    ''' <summary>
    ''' The listener read timeout value
    ''' </summary>
    Public Property ReadPacketTimeout() As Integer
        Set(ByVal Value As Integer)
            _readPacketTimeout = Value
        End Set
        Get
            ReadPacketTimeout = _readPacketTimeout
        End Get
    End Property

    ''' <summary>
    ''' If listener running as part of a GUI -> Thread Safety
    ''' </summary>
    Public Property IsIntegratedListener() As Boolean
        Set(ByVal Value As Boolean)
            _isIntegratedListener = Value
        End Set
        Get
            IsIntegratedListener = _isIntegratedListener
        End Get
    End Property

    ''' <summary>
    ''' Function in TCPListener called when a new connection is made.
    ''' </summary>
    ''' <remarks>
    ''' The following are added as part of a new Instance of IFSFHandler.
    ''' 1) XSDFolder Location
    ''' 2) Listener port.
    ''' 3) Timeout value to read next Device before it Timeouts.
    ''' </remarks>
    Private Function AcceptIncomingConnections(ByRef socket As Communications.Device) As Integer

        ' 1 signals failure; it becomes 0 only after the handler has started reading.
        Dim functionReturnValue As Integer = 1

        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Normal, "Incoming Connection Received", 0)

        Try
            ' A fresh parameter object is built for each connection from the current configuration
            ' values.
            _ifsfParameters = New IFSFParameters

            _ifsfParameters.PortNumber = _guardianConfig.ServerConfig.ListenerPort
            _ifsfParameters.XSDLocation = _guardianConfig.ServerConfig.XsdLocation
            _ifsfParameters.ReadPacketTimeout = _guardianConfig.ServerConfig.ReadPacketTimeout

            ' Only the OPI integration type sets the flag; every other type leaves it False.
            If _guardianConfig.CommonConfig.IntegrationType = GuardianConfigConstants.IntegrationType.OPI Then
                _ifsfParameters.OPIImplementation = True
            Else
                _ifsfParameters.OPIImplementation = False
            End If

            ' The handler receives the socket, the full configuration and the optional
            ' device-request handler.
            Dim ifsfHandler As New IFSFHandler(_ifsfParameters, socket, _guardianConfig, _deviceRequestHandler) With {.IsIntegratedListener = _isIntegratedListener}

            ifsfHandler.StartReading()
            functionReturnValue = 0

        Catch ex As Exception
            ' Exceptions while creating or starting the handler are logged and the method returns
            ' 1.
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try

        AcceptIncomingConnections = functionReturnValue

    End Function


    Public Delegate Function DisconnectSocket(ByRef socket As Communications.Device) As Integer

    ''' <summary>
    ''' Stops the listener and calls StartTCPListener, which reloads the configuration and creates a
    ''' new SocketListener. The method returns 1 whether or not the restart succeeds.
    ''' </summary>
    Public Function HandleDisconnect(ByRef device As Device) As Integer


        Dim functionReturnValue As Integer = 1

        Try
            ' Stopping first releases the port before StartTCPListener binds a new listener to it.
            _socketListener.StopServer()

            StartTCPListener()

        Catch ex As Exception

        End Try


        HandleDisconnect = functionReturnValue

    End Function

End Class
