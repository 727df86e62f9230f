Option Strict On
Option Explicit On
Option Compare Binary

''' <summary>
''' Holds one error's source, message and number. A new instance, as passed to every log call in
''' this library, carries two empty strings and 0.
''' </summary>
Public Class ErrorInfo

    Private _errorSource As String = ""
    Private _errorMessage As String = ""
    Private _errorNumber As Integer = 0

    ''' <summary>
    ''' Returns a copy of the object
    ''' </summary>
    Public Function GetCopy() As ErrorInfo

        ' The copy shares nothing with this instance except the immutable strings, so a later
        ' change to either one does not affect the other.
        Dim returnValue As New ErrorInfo

        returnValue.ErrorSource = Me._errorSource
        returnValue.ErrorMessage = Me._errorMessage
        returnValue.ErrorNumber = Me._errorNumber
        Return returnValue

    End Function

    Public Property ErrorMessage() As String
        Get
            Return _errorMessage
        End Get
        Set(ByVal value As String)
            _errorMessage = value
        End Set
    End Property

    Public Property ErrorSource() As String
        Get
            Return _errorSource
        End Get
        Set(ByVal value As String)
            _errorSource = value
        End Set
    End Property

    Public Property ErrorNumber() As Integer
        Get
            Return _errorNumber
        End Get
        Set(ByVal value As Integer)
            _errorNumber = value
        End Set
    End Property

End Class
