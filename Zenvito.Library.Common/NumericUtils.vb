''' <summary>
''' Hands out pseudo-random integers from 1 to 99,999,999 inclusive, using one shared Random.
''' </summary>
Public Class NumericUtils
    Public Const MIN_VALUE As Integer = 1
    Public Const MAX_VALUE As Integer = 100000000
    Private Shared _random As System.Random = New Random()

    Public Shared Function GetRandomNumber() As Integer
        Return _random.Next(MIN_VALUE, MAX_VALUE)
    End Function

End Class
