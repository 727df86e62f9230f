''' <summary>
''' Check outcome in which every field defaults to a not-done value, so a field never assigned reads
''' as "NotChecked" or "NotProvided" rather than as empty.
''' </summary>
Class PiAvsCvcCheck

    ''' <summary>
    ''' Only status starts as "NotChecked"; address, postalCode and securityCode each start as
    ''' "NotProvided".
    ''' </summary>
    Private _status As String = "NotChecked"
    Public Property status() As String
        Get
            Return _status
        End Get
        Set(ByVal Value As String)
            _status = Value
        End Set
    End Property

    Private _address As String = "NotProvided"
    Public Property address() As String
        Get
            Return _address
        End Get
        Set(ByVal Value As String)
            _address = Value
        End Set
    End Property

    Private _postalCode As String = "NotProvided"
    Public Property postalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal Value As String)
            _postalCode = Value
        End Set
    End Property

    Private _securityCode As String = "NotProvided"
    Public Property securityCode() As String
        Get
            Return _securityCode
        End Get
        Set(ByVal Value As String)
            _securityCode = Value
        End Set
    End Property

End Class
