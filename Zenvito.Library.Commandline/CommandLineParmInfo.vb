''' <summary>
''' One switch a utility accepts, with its rules and the value read from the command line.
''' </summary>
Friend Class CommandLineParmInfo
    Public Name As String = ""
    Public Type As CommandLineUtility.CommandLineParameterType
    Public Required As Boolean
    Public Description As String = ""
    Public MinLength As Integer
    Public MaxLength As Integer
    Public FileOrFolderMustExist As Boolean
    Public Sensitive As Boolean
    Public PermittedValues() As String
    Public PermittedValueCount As Integer
    Public PermittedValuesOnly As Boolean
    Public Value As String = ""
End Class
