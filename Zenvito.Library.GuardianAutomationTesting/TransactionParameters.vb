' Holds the parameters of one test transaction, plus five rows of prompt data and five rows of
' question replies. Each prompt-data row is a message and its entered data, and each
' question-reply row is a message and its reply text. Rows are read and written by index, 0 to 4.
' All rows start with an empty message, and every reply defaults to "True". GetQuestionAndReply
' checks the index range; the other row accessors require a valid index.
Imports Zenvito.Library.GuardianClient

Public Class TransactionParameters
    Private _transactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE = 0
    Private _transactionMode As TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE = 0
    Private _token As String = ""
    Private _amount As Integer = 0
    Private _customerPresent As Boolean = False
    Private _expiryDate As String = ""
    Private _reference As String = ""
    ''' <summary>
    ''' Five rows by two columns: column 0 is the prompt message, column 1 the data entered for it.
    ''' </summary>
    Private _promptData(,) As String
    ''' <summary>
    ''' Five rows by two columns: column 0 is the question message, column 1 the reply kept as text.
    ''' </summary>
    Private _questionReply(,) As String

    Public Sub New()
        ' Initialise to blank.
        _promptData = {{"", ""}, {"", ""}, {"", ""}, {"", ""}, {"", ""}}
        ' With the default "True", a question row that was never set reads back as a yes reply
        ' from GetQuestionAndReply.
        _questionReply = {{"", "True"}, {"", "True"}, {"", "True"}, {"", "True"}, {"", "True"}}
    End Sub

    <Runtime.InteropServices.ComVisible(True)>
    Public Property TransactionType As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE
        Get
            Return _transactionType
        End Get
        Set(value As TransactionHook.TRANSACTIONHOOK_TRANSACTIONTYPE)
            _transactionType = value
        End Set
    End Property
    <Runtime.InteropServices.ComVisible(True)>
    Public Property TransactionMode As TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE
        Get
            Return _transactionMode
        End Get
        Set(value As TokenTransactionHook.TOKENTRANSACTIONHOOK_TRANSACTIONMODE)
            _transactionMode = value
        End Set
    End Property

    <Runtime.InteropServices.ComVisible(True)>
    Public Property Token As String
        Get
            Return _token
        End Get
        Set(value As String)
            _token = value
        End Set
    End Property
    <Runtime.InteropServices.ComVisible(True)>
    Public Property Amount As Integer
        Get
            Return _amount
        End Get
        Set(value As Integer)
            _amount = value
        End Set
    End Property

    Public Property CustomerPresent As Boolean
        Get
            Return _customerPresent
        End Get
        Set(value As Boolean)
            _customerPresent = value
        End Set
    End Property
    <Runtime.InteropServices.ComVisible(True)>
    Public Property ExpiryDate As String
        Get
            Return _expiryDate
        End Get
        Set(value As String)
            _expiryDate = value
        End Set
    End Property

    <Runtime.InteropServices.ComVisible(True)>
    Public Property Reference As String
        Get
            Return _reference
        End Get
        Set(value As String)
            _reference = value
        End Set
    End Property

    <Runtime.InteropServices.ComVisible(True)>
    Public Function GetQuestionAndData(index As Integer, ByRef promptMessage As String) As String
        ' An index outside 0 to 4 makes the array access throw; no range check is made here.
        promptMessage = _promptData(index, 0)
        Return _promptData(index, 1)
    End Function

    Public Sub SetQuestionAndData(index As Integer, promptMessage As String, promptData As String)
        _promptData(index, 0) = promptMessage
        _promptData(index, 1) = promptData
    End Sub

    Public Function GetQuestionAndReply(index As Integer, ByRef questionMessage As String, ByRef questionAnswer As String) As Boolean
        ' For an index such as -1 or 5, this returns False with both outputs set to "" instead of
        ' throwing.
        If (index >= 0 And index < _questionReply.GetLength(0)) Then
            questionMessage = _questionReply(index, 0)
            questionAnswer = _questionReply(index, 1)
            ' The match ignores case, so "true" and "TRUE" both give True; any other text,
            ' including "", gives False.
            Return (questionAnswer.ToUpper() = "TRUE")
        Else
            questionMessage = ""
            questionAnswer = ""
            Return False
        End If
    End Function

    Public Sub SetQuestionAndReply(index As Integer, questionMessage As String, questionReply As String)
        ' No range check is made, so the index must be 0 to 4.
        _questionReply(index, 0) = questionMessage
        _questionReply(index, 1) = questionReply
    End Sub
End Class
