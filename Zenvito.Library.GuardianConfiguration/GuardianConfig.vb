''' <summary>
''' The root of GuardianConfig.xml, read and written with XmlSerializer by LoadGuardianConfig and
''' WriteConfigFile. Each section is created here, so a file that lacks one still gives an object.
''' </summary>
Public Class GuardianConfig

    Dim _serverConfig As New ServerConfig
    Dim _clientConfig As New ClientConfig
    Dim _commonConfig As New CommonConfig
    Dim _adminConfig As New AdminConfig

    Public Property ServerConfig() As ServerConfig
        Get
            Return _serverConfig
        End Get
        Set(ByVal value As ServerConfig)
            _serverConfig = value
        End Set
    End Property

    Public Property ClientConfig() As ClientConfig
        Get
            Return _clientConfig
        End Get
        Set(ByVal value As ClientConfig)
            _clientConfig = value
        End Set
    End Property

    Public Property CommonConfig() As CommonConfig
        Get
            Return _commonConfig
        End Get
        Set(ByVal value As CommonConfig)
            _commonConfig = value
        End Set
    End Property

    Public Property AdminConfig() As AdminConfig
        Get
            Return _adminConfig
        End Get
        Set(ByVal value As AdminConfig)
            _adminConfig = value
        End Set
    End Property

End Class
