''' <summary>
''' Wraps a list of TaxFreeProvider objects. The list field starts as Nothing, so Providers must be
''' assigned before items are added.
''' </summary>
Public Class TaxfreeProviders

    Dim _taxfreeProviders As Collections.Generic.List(Of TaxFreeProvider)

    Public Property Providers() As Collections.Generic.List(Of TaxFreeProvider)
        Get
            Return _taxfreeProviders
        End Get
        Set(ByVal value As Collections.Generic.List(Of TaxFreeProvider))
            _taxfreeProviders = value
        End Set
    End Property

End Class
