' Adds a target printer name to the shared PrinterParameters settings. WindowsPrinter passes this
' name to PrintDocument.
Option Strict On
Option Explicit On

Public Class WindowsPrinterParameters
    Inherits PrinterParameters

#Region " Member Variables "
    ''' <summary>
    ''' Starts as an empty string until PrinterName is set.
    ''' </summary>
    Private _printerName As String = ""
#End Region

#Region " Constructor "
    Public Sub New()
        MyBase.New()
    End Sub
#End Region

#Region " Properties "
    Public Property PrinterName() As String
        Get
            Return Me._printerName
        End Get
        Set(ByVal value As String)
            Me._printerName = value
        End Set
    End Property

#End Region

End Class
