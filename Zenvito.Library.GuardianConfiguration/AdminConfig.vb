''' <summary>
''' Administrator settings: PED language, log level (0 switches logging off), default drive, and
''' which payment back end is used (the simulator, the retail cloud or PayRouter).
''' </summary>
Public Class AdminConfig

    ''' <summary>
    ''' Both string settings start as empty strings, not Nothing, so a reader that never sets them
    ''' still gets a non-null value.
    ''' </summary>
    Dim _pedLanguage As String = String.Empty
    ''' <summary>
    ''' Starts at 0, so logging stays off until a level is set.
    ''' </summary>
    Dim _logLevel As Integer = 0
    Dim _defaultDrive As String = String.Empty
    ''' <summary>
    ''' Both back-end flags start False and are separate fields, so nothing here stops both being
    ''' True at once.
    ''' </summary>
    Dim _useRetailCloud As Boolean = False
    Dim _simulationMode As Boolean = False

    Public Property PedLanguage() As String
        Get
            Return _pedLanguage
        End Get
        Set(ByVal value As String)
            _pedLanguage = value
        End Set
    End Property

    Public Property LogLevel() As Integer
        Get
            Return _logLevel
        End Get
        Set(ByVal value As Integer)
            ' Any integer is stored without a check, negatives included.
            _logLevel = value
        End Set
    End Property

    Public Property DefaultDrive() As String
        Get
            Return _defaultDrive
        End Get
        Set(ByVal value As String)
            _defaultDrive = value
        End Set
    End Property

    Public Property UseRetailCloud() As Boolean
        Get
            Return _useRetailCloud
        End Get
        Set(ByVal value As Boolean)
            _useRetailCloud = value
        End Set
    End Property

    Public Property SimulationMode() As Boolean
        Get
            Return _simulationMode
        End Get
        Set(ByVal value As Boolean)
            ' Stored as given, with no check against UseRetailCloud.
            _simulationMode = value
        End Set
    End Property

End Class
