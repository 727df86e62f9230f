' Plain data classes read by XmlSerializer: a LanguageList holds the Language entries, each with a
' language code and a locale id string. Each class has a public parameterless constructor and
' read-write properties, as XmlSerializer requires.
Imports System.Xml.Serialization

Public Class LanguageList
    Private _languages As List(Of Language)
    Public Sub New()
    End Sub

    Public Property Languages() As List(Of Language)
        Get
            Return _languages
        End Get
        Set(ByVal value As List(Of Language))
            _languages = value
        End Set
    End Property

End Class

Public Class Language
    Private _languageCode As String
    Private _prLocaleid As String
    Public Sub New()


    End Sub

    Public Property LanguageCode() As String
        Get
            Return _languageCode
        End Get
        Set(ByVal value As String)
            _languageCode = value
        End Set
    End Property

    Public Property PrLocaleId() As String
        Get
            Return _prLocaleid
        End Get
        Set(ByVal value As String)
            _prLocaleid = value
        End Set
    End Property
End Class
