' Declares the operations a Guardian processor offers: sale, void, duplicate receipt, fuel balance
' enquiry and report generation, each returning an Integer and taking transaction or balance data
' by reference so callers see updated values.
Imports Zenvito.Library.TransactionData

Friend Interface IGuardianProcessor
    Function ProcessTransaction(ByRef transactionInfo As TransactionData.TransactionInfo, ByVal customerReceiptDisabled As Boolean) As Integer
    Function VoidTransaction(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer
    Function DuplicateReceipt(ByRef transactionInfo As TransactionData.TransactionInfo) As Integer
    Function FuelBalanceEnquiry(ByRef balanceInfo As FuelBalanceInfo, ByRef transactionInfo As TransactionData.TransactionInfo) As Integer
    Function GenerateReport(ByVal reportType As ReportHook.REPORTHOOK_REPORTTYPE, ByRef reportAsString As String) As Integer
End Interface
