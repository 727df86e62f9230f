''' <summary>
''' Holds the Dcc figures that a payment inquiry response carries; the exponent and exchange rate
''' are kept as text, not numbers.
''' </summary>
Public Class DccAcceptance
    Public Property DccAmount As Double = 0
    Public Property DccGratuityAmount As Double = 0
    Public Property DccCurrencyCode As String = String.Empty
    Public Property DccCurrencyExponent As String = String.Empty
    Public Property DccExchangeRate As String = String.Empty
End Class
