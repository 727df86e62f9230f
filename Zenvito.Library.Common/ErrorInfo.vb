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

    ''' <summary>Integer results of the protocol and listener methods: 0 for success, 1 for failure.</summary>
    Public Const NoError As Integer = 0
    Public Const PaymentsError As Integer = 1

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

    ''' <summary>
    ''' Return codes shared by the libraries; each caller's spelling is an alias of the same value.
    ''' </summary>
    Public Enum ErrorCodes
        NO_ERROR = 0
        OK = 0
        ERR_NONE = 0
        ERROR_SUCCESS = 0
        errorNONE = 0
        Success = 0
        GENERAL_ERROR_CODE = 1
        ERROR_GENERAL = 1
        ERR_GENERAL = 1
        errorFAIL = 1
        Failure = 1
        GenericError = 1
        CANCEL_ERROR_CODE = 2
        SQL_NO_MORE_DATA = 3
    End Enum

End Class
