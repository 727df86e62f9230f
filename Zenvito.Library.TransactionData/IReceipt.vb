' Declares what a receipt builder offers other components: functions that each write one receipt
' part into a ByRef section string from till and transaction details, with a flag for the merchant
' copy, plus setters for date and print width, access to the built lines, and error details.
Option Strict On
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' Receipt interface
''' </summary>
''' <remarks>
''' Defines the methods that are available to other components
''' </remarks>
Friend Interface IReceipt

    ' Build the receipt sections
    Function BuildHeaderSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer
    Function BuildCardDetailsSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer
    Function BuildAmountSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer
    ''' <summary>
    ''' Only this section builder also takes a duplicate-receipt flag.
    ''' </summary>
    Function BuildTrailorSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean, ByVal duplicateReceipt As Boolean) As Integer
    ''' <summary>
    ''' Works from the given DCC trailer text and a caller-set maximum width rather than from till
    ''' or transaction data.
    ''' </summary>
    Function FormatDccTrailor(ByVal dccReceiptTrailor As String, ByVal maximumWidth As Integer, ByRef section As String) As Integer
    Function GetReceiptLines() As String()

    ' Misc
    Sub SetReceiptDate(ByVal receiptDate As Date)
    Sub SetPrintWidth(ByVal printWidth As Integer)

    ' Error handling
    ReadOnly Property ErrorInformation() As ErrorInfo

End Interface
