' Carries one step of an exchange with a client device: the kind of step, up to four display
' lines, three authorisation lines, print text, and the type and limits of a value to be keyed in.
' It also has fields for the answer: EnterdValue and QuestionResponse. Each property reads and
' writes its backing field directly, with no checks and no links between properties. Which fields
' matter for a given Instruction is left to the code that fills and reads the object. A new
' instance is a DisplayMessage step with empty text, zero lengths, and each IFSF enum at its "Not
' a" value.
Imports Zenvito.Library.TransactionData


Public Class AndroidIFSFClientInstruction
    ''' <summary>
    ''' Defaults to DisplayMessage, so an instance given only message text is already a complete
    ''' display step.
    ''' </summary>
    Private _instructionType As InstructionType = InstructionType.DisplayMessage

    ''' <summary>
    ''' Kind of value requested. It sits beside DecimalPlaces, MinValueLength and MaxValueLength,
    ''' which describe the same entry.
    ''' </summary>
    Private _valueType As GetValueType = GetValueType.Numeric
    ''' <summary>
    ''' Members take implicit values 0 to 2 in declaration order, so inserting a member in the
    ''' middle changes the numbers of those after it; InstructionType below works the same way with
    ''' 0 to 4.
    ''' </summary>
    Public Enum GetValueType
        Numeric
        AlphaNumeric
        Currency
    End Enum

    Private _dataEntryType As IFSFDataEntryType = IFSFDataEntryType.NotaDataEntry
    ''' <summary>
    ''' Each member has an explicit number from 0 to 25, so a member's integer value does not depend
    ''' on its position in the list.
    ''' </summary>
    Public Enum IFSFDataEntryType
        NotaDataEntry = 0
        CashbackDecimal = 1
        CashbackCent = 2
        CashbackWholeAmount = 3
        VoiceAuthCode = 4
        ExpiryDate = 5
        Cv2 = 6
        AddressDigits = 7
        PostCode = 8
        IssueNo = 9
        StartDate = 10
        Odometer = 11
        ProductRestriction = 12
        Reftext1 = 13
        Reftext2 = 14
        Reftext3 = 15
        Reftext4 = 16
        Registration = 17
        SupplementaryId = 18
        DriverCode = 19
        VehicleCode = 20
        FuelClientReference = 21
        AdditionalInfo = 22
        UnEncryptedId = 23
        WorkOrder = 24
        Other = 25
    End Enum


    Private _questionType As IFSFQuestionType = IFSFQuestionType.NotaQuestion
    Public Enum IFSFQuestionType
        NotaQuestion = 0                    'Not A Question Field
        CheckSignature = 1                  'Check Manual Signature
        NoCheckSignature = 2                'No Check – Use as Swipe
        TappedAuthorisedReceipt = 3         'Tapped Authorised Receipt
        TappedDeclinedReceipt = 4           'Tapped Declined Receipt
        KeyEntryAllowed = 5                 'Key Entry
        CustomerPresent = 6                 'Customer Present Question
        DoesCustomerWantCashback = 7        'Does Customer Want Cashback
        Other = 8                           'Other Question
        ' AndroidIFSFProcessor's names: the signature checks are the accept/reject questions,
        ' and any other question is asked as free text.
        QuestionSaleAccept = CheckSignature
        ''' <summary>
        ''' These names are aliases, not new values: QuestionSaleAccept is 1 and
        ''' QuestionPreAuthAccept is 2. The six remaining names all equal Other (8), so a
        ''' QuestionType of 8 cannot tell which of those questions was meant, and turning such a
        ''' value back into a name may give any of them.
        ''' </summary>
        QuestionPreAuthAccept = NoCheckSignature
        QuestionVehicleReg = Other
        QuestionFleetNumber = Other
        QuestionDriverId = Other
        QuestionGarageReg = Other
        QuestionOdometerReading = Other
        QuestionCustomerReference = Other
    End Enum


    ''' <summary>
    ''' Defaults to NotaReceipt (0). ReceiptType and CustomerReceiptData are separate fields, and
    ''' nothing here keeps CustomerReceiptData in step with a CustomerReceipt value.
    ''' </summary>
    Private _receiptType As IFSFReceiptType = IFSFReceiptType.NotaReceipt
    Public Enum IFSFReceiptType
        NotaReceipt = 0                     'Not a Receipt
        MerchantReceiptNoCheckSignature = 1 'Merchant Receipt - No Check Signature
        MerchantReceiptCheckSignature = 2   'Merchant receipt – Check Signature
        CustomerReceipt = 3                 'Customer Receipt
        Other = 4                           'Other Reciept
    End Enum

    Public Enum InstructionType
        DisplayMessage
        AskQuestion
        GetValue
        PrintData
        DisplayMessageWithOkButton
    End Enum


    ''' <summary>
    ''' Text fields start as empty strings rather than Nothing, so readers can take Length or
    ''' concatenate them unless a caller assigns Nothing through a setter.
    ''' </summary>
    Private _message1 As String = ""
    Private _message2 As String = ""
    Private _message3 As String = ""
    Private _message4 As String = ""

    Private _authMessage1 As String = ""
    Private _authMessage2 As String = ""
    Private _authMessage3 As String = ""

    Private _printData As String = ""
    ''' <summary>
    ''' Answer to a GetValue step, exposed as EnterdValue. It stays text whatever ValueType says; a
    ''' Currency entry remains a string such as "12.50" until a reader converts it.
    ''' </summary>
    Private _enteredValue As String = ""

    ''' <summary>
    ''' Both limits default to 0, and the setters accept any integer, including a minimum above the
    ''' maximum. Nothing in this class compares them with EnterdValue.
    ''' </summary>
    Private _minValueLength As Integer = 0
    Private _maxValueLength As Integer = 0

    ''' <summary>
    ''' Answer to an AskQuestion step. False is both the default and a "no", so an unanswered
    ''' question reads the same as a declined one.
    ''' </summary>
    Private _questionResponse As Boolean = False
    Private _customerReceiptData As Boolean = False
    ''' <summary>
    ''' Starts at 0; nothing in this class applies it to EnterdValue.
    ''' </summary>
    Private _decimalPlaces As Integer = 0

    ''' <summary>
    ''' Does nothing beyond the field initialisers, so callers set up the instruction entirely
    ''' through the properties.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property Instruction() As InstructionType
        Get
            Return _instructionType
        End Get
        Set(ByVal Value As InstructionType)
            _instructionType = Value
        End Set
    End Property

    Public Property ValueType() As GetValueType
        Get
            Return _valueType
        End Get
        Set(ByVal Value As GetValueType)
            _valueType = Value
        End Set
    End Property


    Public Property IFSFEntryType() As IFSFDataEntryType
        Get
            Return _dataEntryType
        End Get
        Set(ByVal Value As IFSFDataEntryType)
            _dataEntryType = Value
        End Set
    End Property

    Public Property Message1() As String
        Get
            Return _message1
        End Get
        Set(ByVal Value As String)
            _message1 = Value
        End Set
    End Property

    Public Property Message2() As String
        Get
            Return _message2
        End Get
        Set(ByVal Value As String)
            _message2 = Value
        End Set
    End Property

    Public Property Message3() As String
        Get
            Return _message3
        End Get
        Set(ByVal Value As String)
            _message3 = Value
        End Set
    End Property

    Public Property AuthMessage1() As String
        Get
            Return _authMessage1
        End Get
        Set(ByVal Value As String)
            _authMessage1 = Value
        End Set
    End Property

    Public Property AuthMessage2() As String
        Get
            Return _authMessage2
        End Get
        Set(ByVal Value As String)
            _authMessage2 = Value
        End Set
    End Property

    Public Property AuthMessage3() As String
        Get
            Return _authMessage3
        End Get
        Set(ByVal Value As String)
            _authMessage3 = Value
        End Set
    End Property


    Public Property Message4() As String
        Get
            Return _message4
        End Get
        Set(ByVal Value As String)
            _message4 = Value
        End Set
    End Property

    Public Property EnterdValue() As String
        Get
            Return _enteredValue
        End Get
        Set(ByVal Value As String)
            _enteredValue = Value
        End Set
    End Property

    Public Property MinValueLength() As Integer
        Get
            Return _minValueLength
        End Get
        Set(ByVal Value As Integer)
            _minValueLength = Value
        End Set
    End Property

    Public Property MaxValueLength() As Integer
        Get
            Return _maxValueLength
        End Get
        Set(ByVal Value As Integer)
            _maxValueLength = Value
        End Set
    End Property

    Public Property PrintData() As String
        Get
            Return _printData
        End Get
        Set(ByVal Value As String)
            _printData = Value
        End Set
    End Property

    Public Property CustomerReceiptData() As Boolean
        Get
            Return _customerReceiptData
        End Get
        Set(ByVal Value As Boolean)
            _customerReceiptData = Value
        End Set
    End Property

    Public Property QuestionResponse() As Boolean
        Get
            Return _questionResponse
        End Get
        Set(ByVal Value As Boolean)
            _questionResponse = Value
        End Set
    End Property

    Public Property DecimalPlaces() As Integer
        Get
            Return _decimalPlaces
        End Get
        Set(ByVal Value As Integer)
            _decimalPlaces = Value
        End Set
    End Property

    Public Property QuestionType() As IFSFQuestionType
        Get
            Return _questionType
        End Get
        Set(ByVal Value As IFSFQuestionType)
            _questionType = Value
        End Set
    End Property

    Public Property ReceiptType() As IFSFReceiptType
        Get
            Return _receiptType
        End Get
        Set(ByVal Value As IFSFReceiptType)
            _receiptType = Value
        End Set
    End Property
End Class
