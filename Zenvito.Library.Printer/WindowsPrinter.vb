' Prints receipt text through the Windows print system. Print stores the text in a field, builds a
' PrintDocument aimed at the configured printer and starts it. The PrintPage handler then draws
' that stored text as one page in the configured font. Open, Close, Cutpaper and the newline
' methods send nothing to the printer and report 0. The newline text comes from the parameters
' object.
Option Strict On
Option Explicit On

Imports System.Drawing.Printing
Imports Zenvito.Library.Common

Public Class WindowsPrinter
    Implements IPrinter

#Region " Member Variables "
    ''' <summary>
    ''' ErrorInformation returns a new empty ErrorInfo while this is Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo
    ''' <summary>
    ''' Hands the text from Print to PrintPageHandler, so it must be set before PrintDocument.Print
    ''' raises PrintPage.
    ''' </summary>
    Private _dataToPrint As String = ""
    ''' <summary>
    ''' Stays Nothing when the constructor receives Nothing; Print then fails inside its Try and
    ''' returns 1.
    ''' </summary>
    Private _parameters As WindowsPrinterParameters
#End Region

    Public Sub New(ByRef parameters As WindowsPrinterParameters)
        Const FUNCTION_RETURN_FAILURE = 0

        If parameters Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error_, _
                               "Null value(s) passed", FUNCTION_RETURN_FAILURE, _errorInfo)

            Exit Sub
        End If

        _parameters = parameters

    End Sub

    ''' <summary>
    ''' Draws all the stored text in black at offset (3, 3), bold or regular according to FontBold.
    ''' HasMorePages is never set, so exactly one page is produced.
    ''' </summary>
    Private Sub PrintPageHandler(ByVal sender As Object, ByVal args As PrintPageEventArgs)
        'Print the string to the graphics stream
        If _parameters.FontBold Then
            args.Graphics.DrawString(_dataToPrint, _
                                     New Font(_parameters.FontName, _parameters.FontSize, FontStyle.Bold), _
                                    Brushes.Black, 3, 3)

        Else
            args.Graphics.DrawString(_dataToPrint, _
                                     New Font(_parameters.FontName, _parameters.FontSize, FontStyle.Regular), _
                                    Brushes.Black, 3, 3)
        End If

        'Release the graphics variable
        Try
            ' A failure here is only logged, with code 0; it does not stop the print job.
            args.Graphics.Dispose()

        Catch ex As Exception
            Dim FUNCTION_RETURN_FAILURE As Integer = 0

            Dim errorInformation As New ErrorInfo
            ApplicationLog.LogException(ex, FUNCTION_RETURN_FAILURE, errorInformation)

        End Try
    End Sub

#Region " Member Methods "

#Region "  Interface Methods "
    ''' <summary>
    ''' Returns 0 once the page is printed, or 1 when a failure to print was logged.
    ''' </summary>
    Function Print(ByVal dataToPrint As String) As Integer Implements IPrinter.Print

        Try
            Dim myPD As New PrintDocument
            _dataToPrint = dataToPrint

            Dim printerName As String
            printerName = Me._parameters.PrinterName
            ' Selects the target printer by the name held in the parameters.
            myPD.PrinterSettings.PrinterName = printerName

            myPD.PrinterSettings.Copies = 1

            ' The handler is attached before Print() because PrintDocument.Print raises PrintPage
            ' during that call.
            AddHandler myPD.PrintPage, AddressOf PrintPageHandler

            myPD.Print()

            'Release the print document variable
            Try
                ' A dispose failure is logged, but Print still returns 0 because the page was
                ' already sent.
                myPD.Dispose()

            Catch ex As Exception
                Dim FUNCTION_RETURN_FAILURE As Integer = 0

                Dim errorInformation As New ErrorInfo
                ApplicationLog.LogException(ex, FUNCTION_RETURN_FAILURE, errorInformation)

            End Try
            Return 0

        Catch ex As Exception
            ' Any failure while building or sending the job is logged with code 1 and returned to
            ' the caller.
            Dim FUNCTION_RETURN_FAILURE As Integer = 1

            Dim errorInformation As New ErrorInfo
            ApplicationLog.LogException(ex, FUNCTION_RETURN_FAILURE, errorInformation)
            Return FUNCTION_RETURN_FAILURE
        End Try
    End Function

    ''' <summary>
    ''' Lines are joined with no separator; callers supply newlines. Returns 1 when the joined text
    ''' is empty, else Print's result.
    ''' </summary>
    Function Print(ByVal dataToPrint() As String) As Integer Implements IPrinter.Print
        Const FUNCTION_RETURN_FAILURE As Integer = 1

        Dim result As Integer = FUNCTION_RETURN_FAILURE

        Dim fullData As New System.Text.StringBuilder("")
        For counter As Integer = 0 To dataToPrint.Length - 1
            fullData.Append(dataToPrint(counter))
        Next

        ' With no lines, or with only empty strings, nothing is printed and 1 is returned.
        If fullData.ToString <> "" Then
            result = Print(fullData.ToString)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Like PrintNewLine, Close, Cutpaper and Open below, this sends no output and returns 0.
    ''' </summary>
    Function PrintNewLinesBeforePaperCut() As Integer Implements IPrinter.PrintNewLinesBeforePaperCut
        Const FUNCTION_RETURN_SUCCESS As Integer = 0

        Return FUNCTION_RETURN_SUCCESS
    End Function

    Function PrintNewLine() As Integer Implements IPrinter.PrintNewLine

        Const FUNCTION_RETURN_SUCCESS As Integer = 0

        Return FUNCTION_RETURN_SUCCESS
    End Function

    Function Close() As Integer Implements IPrinter.Close

        Const FUNCTION_RETURN_SUCCESS As Integer = 0

        Return FUNCTION_RETURN_SUCCESS

    End Function

    Function Cutpaper() As Integer Implements IPrinter.Cutpaper

        Const FUNCTION_RETURN_SUCCESS As Integer = 0

        Return FUNCTION_RETURN_SUCCESS

    End Function

    Function Open() As Integer Implements IPrinter.Open
        Const FUNCTION_RETURN_SUCCESS As Integer = 0

        Return FUNCTION_RETURN_SUCCESS
    End Function

    ''' <summary>
    ''' Delegates to the parameters, so it needs a non-Nothing parameters object.
    ''' </summary>
    Public Function GetNewLineString() As String Implements IPrinter.GetNewLineString
        Return _parameters.GetNewlineString
    End Function

#End Region

#End Region

#Region " Properties "
    ''' <summary>
    ''' Returns the result of GetCopy on the stored ErrorInfo when one exists.
    ''' </summary>
    ReadOnly Property ErrorInformation() As ErrorInfo Implements IPrinter.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            End If

            Return _errorInfo.GetCopy
        End Get
    End Property
#End Region

End Class
