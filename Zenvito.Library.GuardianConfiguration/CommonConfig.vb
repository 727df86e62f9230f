''' <summary>
''' Settings shared by the server and the client: the till's own details, how the till is
''' integrated, and the tax-free provider that LoadGuardianConfig picks from TaxfreeProviders.xml.
''' </summary>
Public Class CommonConfig

    ''' <summary>
    ''' Created here because callers fill in its fields straight after New CommonConfig.
    ''' </summary>
    Dim _tillInformation As New Zenvito.Library.TransactionData.TillInformation
    Dim _integrationType As GuardianConfigConstants.IntegrationType = GuardianConfigConstants.IntegrationType.IFSF
    ''' <summary>
    ''' An empty provider (ID 0) stands while no provider is chosen (TaxfreeProvider 0).
    ''' </summary>
    Dim _taxFreeProviderDetails As New TaxFreeProvider

    Public Property TillInformation() As Zenvito.Library.TransactionData.TillInformation
        Get
            Return _tillInformation
        End Get
        Set(ByVal value As Zenvito.Library.TransactionData.TillInformation)
            _tillInformation = value
        End Set
    End Property

    Public Property IntegrationType() As GuardianConfigConstants.IntegrationType
        Get
            Return _integrationType
        End Get
        Set(ByVal value As GuardianConfigConstants.IntegrationType)
            _integrationType = value
        End Set
    End Property

    Public Property TaxFreeProviderDetails() As TaxFreeProvider
        Get
            Return _taxFreeProviderDetails
        End Get
        Set(ByVal value As TaxFreeProvider)
            _taxFreeProviderDetails = value
        End Set
    End Property

End Class
