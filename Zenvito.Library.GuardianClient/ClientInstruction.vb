''' <summary>
''' Holds one instruction for the client side: the kind of interaction, the value type expected, up
''' to four message lines, print data, the value entered and the answer to a question. Each property
''' only stores and returns its backing field, with no checks or side effects, and every field
''' starts at a fixed default.
''' </summary>
Public Class ClientInstruction

    ''' <summary>
    ''' The five named members take 0 to 4 in order, and the five CLIENTINSTRUCTION_ names are
    ''' aliases with the same values. Comparing with either name gives the same result, and ToString
    ''' may return either name.
    ''' </summary>
    Public Enum InstructionType
        DisplayMessage
        AskQuestion
        GetValue
        PrintData
        DisplayMessageWithOkButton
        ' Aliases of 002 (IFSF tester): labels only, Yes/No, a typed value, a message the
        ' operator must OK, a receipt
        CLIENTINSTRUCTION_INSTRUCTIONTYPE_DISPLAYONLY = DisplayMessage
        CLIENTINSTRUCTION_INSTRUCTIONTYPE_ASKQUESTION = AskQuestion
        CLIENTINSTRUCTION_INSTRUCTIONTYPE_ENTERVALUE = GetValue
        CLIENTINSTRUCTION_INSTRUCTIONTYPE_DISPLAYMESSAGE = DisplayMessageWithOkButton
        CLIENTINSTRUCTION_INSTRUCTIONTYPE_DISPLAYRECEIPT = PrintData
    End Enum

    Public Enum GetValueType
        Numeric
        AlphaNumeric
        Currency
    End Enum

    ''' <summary>
    ''' A new instruction is a plain DisplayMessage expecting a Numeric value, with empty strings,
    ''' zero lengths and False flags.
    ''' </summary>
    Private _instructionType As InstructionType = ClientInstruction.InstructionType.DisplayMessage

    Private _valueType As GetValueType = GetValueType.Numeric
    Private _dataEntryType As String = ""
    Private _questionType As String = ""
    Private _receiptType As String = ""
    Private _message1 As String = ""
    Private _message2 As String = ""
    Private _message3 As String = ""
    Private _message4 As String = ""
    Private _printData As String = ""
    Private _enteredValue As String = ""
    ''' <summary>
    ''' MinValueLength and MaxValueLength are stored as given; nothing here checks that they are
    ''' non-negative or that the minimum is not above the maximum.
    ''' </summary>
    Private _minValueLength As Integer = 0
    Private _maxValueLength As Integer = 0
    Private _questionResponse As Boolean = False
    Private _customerReceiptData As Boolean = False

    Public Property Instruction() As InstructionType
        Get
            Return _instructionType
        End Get
        Set(value As InstructionType)
            _instructionType = value
        End Set
    End Property

    Public Property ValueType() As GetValueType
        Get
            Return _valueType
        End Get
        Set(value As GetValueType)
            _valueType = value
        End Set
    End Property

    Public Property Message1() As String
        Get
            Return _message1
        End Get
        Set(value As String)
            _message1 = value
        End Set
    End Property
    Public Property Message2() As String
        Get
            Return _message2
        End Get
        Set(value As String)
            _message2 = value
        End Set
    End Property
    Public Property Message3() As String
        Get
            Return _message3
        End Get
        Set(value As String)
            _message3 = value
        End Set
    End Property
    Public Property Message4() As String
        Get
            Return _message4
        End Get
        Set(value As String)
            _message4 = value
        End Set
    End Property
    Public Property EnterdValue() As String
        Get
            Return _enteredValue
        End Get
        Set(value As String)
            _enteredValue = value
        End Set
    End Property
    Public Property MinValueLength() As Integer
        Get
            Return _minValueLength
        End Get
        Set(value As Integer)
            _minValueLength = value
        End Set
    End Property
    Public Property MaxValueLength() As Integer
        Get
            Return _maxValueLength
        End Get
        Set(value As Integer)
            _maxValueLength = value
        End Set
    End Property
    Public Property PrintData() As String
        Get
            Return _printData
        End Get
        Set(value As String)
            _printData = value
        End Set
    End Property
    Public Property CustomerReceiptData() As Boolean
        Get
            Return _customerReceiptData
        End Get
        Set(value As Boolean)
            _customerReceiptData = value
        End Set
    End Property

    Public Property QuestionResponse() As Boolean
        Get
            Return _questionResponse
        End Get
        Set(value As Boolean)
            _questionResponse = value
        End Set
    End Property

    Public Property DataEntryType() As String
        Get
            Return _dataEntryType
        End Get
        Set(value As String)
            _dataEntryType = value
        End Set
    End Property

    Public Property QuestionType() As String
        Get
            Return _questionType
        End Get
        Set(value As String)
            _questionType = value
        End Set
    End Property

    Public Property ReceiptType() As String
        Get
            Return _receiptType
        End Get
        Set(value As String)
            _receiptType = value
        End Set
    End Property

End Class
