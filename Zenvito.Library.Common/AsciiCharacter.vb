''' <summary>
''' Named characters and strings used when building text and receipts.
''' </summary>
Public Module AsciiCharacter
    Public Const LfCr As String = vbCrLf
    Public Const SPACE As String = " "
    Public Const EMPTY_STRING As String = ""
    Public Const OPEN_PARENTHESIS As String = "("
    Public Const CLOSE_PARENTHESIS As String = ")"
End Module
