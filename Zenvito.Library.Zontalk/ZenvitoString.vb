Imports Zenvito.Library.Common

''' <summary>
''' Each conversion returns 0 on any failure, such as empty, non-numeric or out-of-range text, so
''' a result of 0 cannot be told apart from the text "0". Parsing follows the current culture.
''' </summary>
Public Module ZenvitoString
  Public Function Str2Lng(ByVal strBuf As String) As Integer
    '-----------------------------------------------------
    'Purpose : Parses out the element from the string
    'Inputs  : Buffer
    'Outputs : 
    '-----------------------------------------------------
    Const FUNCTION_NAME As String = "Standard::Str2Lng"

    On Error GoTo ErrorHandler

    ' CInt rounds halves to even: "2.5" gives 2 and "3.5" gives 4.
    Str2Lng = CInt(strBuf)
    Exit Function

  ErrorHandler:
    Str2Lng = 0
    Exit Function
  End Function

  Public Function Str2Int(ByVal strBuf As String) As Short
    '-----------------------------------------------------
    'Purpose : Parses out the element from the string
    'Inputs  : Buffer
    'Outputs : 
    '-----------------------------------------------------
    Const FUNCTION_NAME As String = "Standard::Str2Int"

    On Error GoTo ErrorHandler

    ' Values outside -32768 to 32767, such as "40000", return 0.
    Str2Int = CShort(strBuf)
    Exit Function

  ErrorHandler:
    Str2Int = 0
    Exit Function
  End Function

  Public Function Str2Dbl(ByVal strBuf As String) As Double
    '-----------------------------------------------------
    'Purpose : Parses out the element from the string
    'Inputs  : Buffer
    'Outputs : 
    '-----------------------------------------------------
    Const FUNCTION_NAME As String = "Standard::Str2Dbl"

    On Error GoTo ErrorHandler

    Str2Dbl = CDbl(strBuf)
    Exit Function

  ErrorHandler:
    Str2Dbl = 0
    Exit Function
  End Function

End Module
