' Builds a payment receipt by choosing a format-specific IReceipt builder at construction and then
' driving it through its header, card details, amount and trailer sections in that fixed order.
' Each section's text is appended to a StringBuilder that BuildReceipt resets on every call, so
' ReceiptString reflects only the latest build. GetReceiptLines instead asks the builder for its
' own line view. Section builders report success with 0, and BuildReceipt stops at the first
' nonzero result and returns 1.
Option Explicit On
Option Strict On

Imports Zenvito.Library.Common

Public Class ReceiptGenerator

    ' ------------------------------------------------------------------------------------------------
    ' WARNING: Application specific code should be moved to application classes, this object should
    ' only handle common receipt generation functions and services
    ' ------------------------------------------------------------------------------------------------

    Private _errorInfo As ErrorInfo

    ' This keeps track of the latest receipt as an object variable
    Private _receiptString As New Text.StringBuilder("")

    ''' <summary>
    ''' Chosen once in the constructor and reused for every BuildReceipt call; each constructor
    ''' shown assigns it on both branches.
    ''' </summary>
    Private _receiptBuilder As IReceipt

    ''' <summary>
    ''' Any format other than HtmlFormat, including the TextFormat aliases, falls through to the
    ''' plain text builder.
    ''' </summary>
    Public Sub New(ByVal receiptFormat As ReceiptFormat)

        If receiptFormat = ReceiptFormat.HtmlFormat Then

            _receiptBuilder = New HtmlReceipt()

        Else

            _receiptBuilder = New TextReceipt()
            
        End If
    End Sub

    ''' <summary>
    ''' For text output the receipt type picks the builder: CreditDebitFuel gets a default
    ''' TextReceipt, while Taxfree and GiftcardAdmin get a TaxfreeTextReceipt. For HTML,
    ''' receiptType, receiptDate and obscurePanMerchantCopy are not used.
    ''' </summary>
    Public Sub New(ByVal receiptFormat As ReceiptFormat, ByVal receiptType As ReceiptType, ByVal receiptDate As Date, ByVal obscurePanMerchantCopy As Boolean)

        If receiptFormat = ReceiptFormat.HtmlFormat Then

            _receiptBuilder = New HtmlReceipt()

        Else

            Select Case receiptType

                Case ReceiptType.CreditDebitFuel
                    _receiptBuilder = New TextReceipt()
                Case Else
                    _receiptBuilder = New TaxfreeTextReceipt(receiptDate, obscurePanMerchantCopy)
            End Select

        End If
    End Sub

    ''' <summary>
    ''' Only the text path passes the date, EMV dump settings, refund signature flag and PAN masking
    ''' flag on to TextReceipt; the HTML builder is created without them.
    ''' </summary>
    Public Sub New(ByVal receiptFormat As ReceiptFormat, ByVal receiptDate As Date, ByVal dumpEmvData As Boolean, ByVal emvDataBitmap As Integer, ByVal refundSignatureCustomerReceipt As Boolean, ByVal obscurePanMerchantCopy As Boolean)

        If receiptFormat = ReceiptFormat.HtmlFormat Then

            _receiptBuilder = New HtmlReceipt()

        Else
            _receiptBuilder = New TextReceipt(receiptDate, dumpEmvData, emvDataBitmap, refundSignatureCustomerReceipt, obscurePanMerchantCopy)

        End If

    End Sub

    ''' <summary>
    ''' Returns 0 when all four sections build, and 1 on a Nothing argument or the first failing
    ''' section. printWidth is handed to the builder before any section is built; it defaults to 0
    ''' when the caller gives none.
    ''' </summary>
    Public Function BuildReceipt(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByVal merchantCopy As Boolean, ByVal duplicateReceipt As Boolean, Optional ByVal printWidth As Integer = 0) As Integer

        Dim returnValue As Integer = 1
        Dim line As String

        If tillInformation Is Nothing Or transactionInfo Is Nothing Then

            ' *** Nothing value passed to function ***
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)

        Else

            line = ""
            ' Reset here so a rebuild does not append onto the previous receipt; if a later
            ' section fails, the string still holds the sections that succeeded before it.
            _receiptString = New Text.StringBuilder("")

            _receiptBuilder.SetPrintWidth(printWidth)

            'header section for merchant and customer
            If _receiptBuilder.BuildHeaderSection(tillInformation, transactionInfo, line, merchantCopy) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building receipt header section", 0, _errorInfo, -1)
                Return returnValue
            Else
                _receiptString.Append(line)
            End If

            'card holder section for merchant and customer
            line = ""
            ' line is cleared before each section, so a builder's output is appended only once,
            ' and only when that section returns 0.
            If _receiptBuilder.BuildCardDetailsSection(tillInformation, transactionInfo, line, merchantCopy) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building receipt card details section", 0, _errorInfo, -1)
                Return returnValue
            Else
                _receiptString.Append(line)
            End If

            'raw amount section for merchant and customer
            line = ""
            If _receiptBuilder.BuildAmountSection(tillInformation, transactionInfo, line, merchantCopy) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building receipt amount section", 0, _errorInfo, -1)
                Return returnValue
            Else
                _receiptString.Append(line)
            End If

            'trailor section for merchant and customer
            line = ""
            ' Only the trailer section receives duplicateReceipt.
            If _receiptBuilder.BuildTrailorSection(tillInformation, transactionInfo, line, merchantCopy, duplicateReceipt) <> 0 Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Failed building receipt trailor section", 0, _errorInfo, -1)
                Return returnValue
            Else
                _receiptString.Append(line)
            End If

            returnValue = 0
        End If

        Return returnValue
    End Function

    ''' <summary>
    ''' Delegates to the builder rather than splitting ReceiptString, so the lines come from
    ''' whatever the builder kept from its last build. Returns Nothing after logging if no builder
    ''' exists.
    ''' </summary>
    Public Function GetReceiptLines() As String()
        If _receiptBuilder Is Nothing Then
            'ReceiptBuilder object is nothing
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "ReceiptBuilder object is nothing", 0, _errorInfo, -1)
            Return Nothing
        End If
        Return _receiptBuilder.GetReceiptLines()
    End Function

    ''' <summary>
    ''' Callers get a copy, or a fresh ErrorInfo when none is held, so they cannot change the stored
    ''' error state.
    ''' </summary>
    ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return New ErrorInfo
            Else
                Return _errorInfo.GetCopy()
            End If
        End Get
    End Property

    ReadOnly Property ReceiptString() As String
        Get
            Return _receiptString.ToString()
        End Get
    End Property

    ''' <summary>
    ''' TextFormat is 1, and RECEIPTFORMAT_TEXT and StandardTillPrinter share that value, so all
    ''' three select the same text builder.
    ''' </summary>
    Public Enum ReceiptFormat
        HtmlFormat = 0
        TextFormat
        RECEIPTFORMAT_TEXT = TextFormat
        StandardTillPrinter = TextFormat
    End Enum

    ''' <summary>
    ''' TaxfreeReceipt equals Taxfree (1). GiftcardAdmin is 2 and is handled like Taxfree by the
    ''' type-aware constructor.
    ''' </summary>
    Public Enum ReceiptType
        CreditDebitFuel = 0
        Taxfree
        GiftcardAdmin
        TaxfreeReceipt = Taxfree
    End Enum
End Class
