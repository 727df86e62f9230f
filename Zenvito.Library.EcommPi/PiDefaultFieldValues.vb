' Holds default customer name and address strings read from the JSON file piecommdefaults.json in
' a configuration folder. LoadEcommPiDefaults reads and deserializes that file into a new
' instance. On any failure it logs the problem and returns an instance whose fields are all empty.
' The property names serve as the JSON keys, which JsonConvert matches without regard to case.
Imports Zenvito.Library.Common
Imports Newtonsoft.Json

Public Class PiDefaultFieldValues
    Private _customerFirstname As String = ""
    Private _customerLastname As String = ""
    Private _address1 As String = ""
    Private _address2 As String = ""
    Private _address3 As String = ""
    Private _city As String = ""
    Private _postalCode As String = ""
    Private _country As String = ""
    Private _state As String = ""

    ''' <summary>
    ''' Public so other code can locate the same file; renaming it changes which file
    ''' LoadEcommPiDefaults reads.
    ''' </summary>
    Public Const EcommDefaultsConfigFile As String = "piecommdefaults.json"

    Public Property CustomerFirstName() As String
        Get
            Return _customerFirstname
        End Get
        Set(ByVal Value As String)
            _customerFirstname = Value
        End Set
    End Property

    Public Property CustomerLastName() As String
        Get
            Return _customerLastname
        End Get
        Set(ByVal Value As String)
            _customerLastname = Value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return _address1
        End Get
        Set(ByVal Value As String)
            _address1 = Value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return _address2
        End Get
        Set(ByVal Value As String)
            _address2 = Value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return _address3
        End Get
        Set(ByVal Value As String)
            _address3 = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return _city
        End Get
        Set(ByVal Value As String)
            _city = Value
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal Value As String)
            _postalCode = Value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return _country
        End Get
        Set(ByVal Value As String)
            _country = Value
        End Set
    End Property

    Public Property State() As String
        Get
            Return _state
        End Get
        Set(ByVal Value As String)
            _state = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a new instance and never changes Me, so the caller must use the returned value. The
    ''' file name is appended directly to what ParsePath returns. A missing file, unreadable text or
    ''' invalid JSON is logged, and the blank-default instance is returned. A file containing only
    ''' null yields Nothing.
    ''' </summary>
    Public Function LoadEcommPiDefaults(ConfigFolder As String) As PiDefaultFieldValues
        Dim defaults As New PiDefaultFieldValues

        Try
            defaults = JsonConvert.DeserializeObject(Of PiDefaultFieldValues)(System.IO.File.ReadAllText(TextUtils.Concatenate(
                                                                              FileSystem.ParsePath(ConfigFolder, FileSystem.OS.NATIVE), EcommDefaultsConfigFile)))
        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo)
        End Try

        Return defaults
    End Function

End Class
