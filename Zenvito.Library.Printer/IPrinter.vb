' Defines the calls a receipt printer implementation offers: opening and closing it, printing one
' string or several, newlines, paper cutting and error details, each returning an integer code.
Option Strict On
Option Explicit On

Public Interface IPrinter
    Function Open() As Integer
    Function Close() As Integer
    Function Cutpaper() As Integer
    Function Print(ByVal dataToPrint As String) As Integer
    Function Print(ByVal dataToPrint As String()) As Integer
    Function PrintNewLinesBeforePaperCut() As Integer
    Function PrintNewLine() As Integer
    Function GetNewLineString() As String
    ReadOnly Property ErrorInformation() As Common.ErrorInfo

    Enum IPrinterReturnCode
        IPRINTER_SUCCESS = 0
    End Enum
End Interface
