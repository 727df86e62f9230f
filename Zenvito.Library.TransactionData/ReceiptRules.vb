' Holds flags choosing which card and transaction details appear on a receipt, plus digit-masking
' settings; every field defaults to off or zero.
Option Explicit On
Option Strict On

Public Class ReceiptRules
    Public PrintCardNumber As Boolean = False
    Public ObscureDigits As Boolean = False
    Public ObscureDigitsLeft As Boolean = False
    Public ObscureDigitCount As Integer = 0
    Public PrintExpiryDate As Boolean = False
    Public PrintStartDate As Boolean = False
    Public PrintIssueNumber As Boolean = False
    Public PrintSignatureLine As Boolean = False
    Public PrintGratuityLine As Boolean = False
    Public PrintAuthSource As Boolean = False
    Public PrintCvm As Boolean = False

    ''' <summary>
    ''' Shallow copy via MemberwiseClone; every field is a value type, so the copy is fully
    ''' independent of the original.
    ''' </summary>
    Public Function CopyObject() As ReceiptRules
        Return DirectCast(MemberwiseClone(), ReceiptRules)
    End Function
End Class
