' Reads the language list from MerchantLanguages.xml in a given folder. LoadLanguageCodes
' deserializes the file into a LanguageList, and GetLanguageCodes reduces that list to an array of
' language codes.
Imports System.IO
Imports System.Xml.Serialization

Public Class LocalisationUtils

    Private Const LanguagesConfigName As String = "MerchantLanguages.xml"

    Public Shared Function GetLanguageCodes(path As String) As String()
        Dim languageCodes As String() = {}

        Dim count As Integer = 0

        Dim parsedPath As String = ""

        ' Any exception, such as a missing file or malformed XML, is swallowed, so callers get the
        ' codes collected so far or an empty array, never an error.
        Try

            parsedPath = FileSystem.ParsePath(path, FileSystem.OS.WindowsDesktop)

            Dim ll As LanguageList = LoadLanguageCodes(parsedPath)

            For Each lang As Language In ll.Languages

                ReDim Preserve languageCodes(count)
                languageCodes(count) = lang.LanguageCode
                count += 1
            Next

        Catch ex As Exception

        End Try

        Return languageCodes
    End Function
    Public Shared Function LoadLanguageCodes(path As String) As LanguageList
        Dim sr As StreamReader
        Dim ser As XmlSerializer
        Dim o As Object

        Dim languagesFile As String = ""
        ' The parsed folder is joined to the fixed file name with no separator added. The stream
        ' is closed in Finally, but exceptions still reach the caller.
        languagesFile = TextUtils.Concatenate(FileSystem.ParsePath(path, FileSystem.OS.WindowsDesktop), LanguagesConfigName)

        sr = New StreamReader(languagesFile)
        Try
            ser = New XmlSerializer(GetType(LanguageList))
            o = ser.Deserialize(sr)
        Finally
            sr.Close()
        End Try

        Return DirectCast(o, LanguageList)
    End Function
End Class
