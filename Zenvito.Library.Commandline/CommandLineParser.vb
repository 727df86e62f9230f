''' <summary>
''' Reads switches of the form "-name value" from a whole command line. Words are separated by
''' blanks; double quotes keep blanks inside one word and are removed.
''' </summary>
Friend Class CommandLineParser

    ''' <summary>
    ''' Returns 0 when the switch is on the command line (names match in any letter case) and 1
    ''' when not. value is the word after the switch, or "" when the switch is last or followed by
    ''' another switch.
    ''' </summary>
    Public Function GetValueForParameter(ByVal commandLine As String, ByVal parameterName As String, ByRef value As String) As Integer
        Dim words As List(Of String) = SplitCommandLine(commandLine)
        Dim i As Integer

        value = ""
        For i = 0 To words.Count - 1
            If String.Equals(words(i), parameterName, StringComparison.OrdinalIgnoreCase) Then
                If i + 1 < words.Count AndAlso Not words(i + 1).StartsWith("-") Then value = words(i + 1)
                Return 0
            End If
        Next i

        Return 1
    End Function

    Private Function SplitCommandLine(ByVal commandLine As String) As List(Of String)
        Dim words As New List(Of String)
        Dim word As New System.Text.StringBuilder()
        Dim inQuotes As Boolean = False
        Dim haveWord As Boolean = False

        For Each c As Char In commandLine
            If c = """"c Then
                inQuotes = Not inQuotes
                haveWord = True
            ElseIf Char.IsWhiteSpace(c) AndAlso Not inQuotes Then
                If haveWord Then words.Add(word.ToString())
                word.Length = 0
                haveWord = False
            Else
                word.Append(c)
                haveWord = True
            End If
        Next
        If haveWord Then words.Add(word.ToString())

        Return words
    End Function

End Class
