' A COM-visible entry point for tax-free form operations. Callers first build the product list
' with InitialiseProductInfo and AddProductInfo, which all write into one TransactionInfo held for
' the object's lifetime. Process then fills in the amount, form number, mode, merchant currency
' and reference, runs the chosen operation through ProcessTaxfreeOperation, and converts the
' result into the caller's TaxfreeInfo. Configuration is either loaded from a drive or passed in
' by the constructor. Process never clears the products itself, so they carry over into the next
' call unless InitialiseProductInfo is called.
Imports Zenvito.Library.TransactionData
Imports Zenvito.Library.Common
Imports Zenvito.Library.Printer
Imports Zenvito.Library.GuardianConfiguration
Imports Zenvito.Library.Localisation

<System.Runtime.InteropServices.ComVisible(True)> _
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class TaxfreeHook

#Region " Private Members "

    Private _internalTransactionInfo As New TransactionData.TransactionInfo
    Private _drive As String = "c:\"
    ''' <summary>
    ''' Supplies MerchantsCurrency to Process. It stays Nothing when a constructor exits early on a
    ''' null argument; Process then throws at the currency lookup, logs the exception and returns
    ''' False.
    ''' </summary>
    Private _guardianConfiguration As GuardianConfig
#End Region

#Region " Public Enums "

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Enum TAXFREEHOOK_OPERATION

        ''' <summary>
        ''' Values are 0 to 3 in declaration order. Each alias below has the same value as its
        ''' counterpart, so either name selects the same case in Process.
        ''' </summary>
        INT_TT_ANYOPERATION
        INT_TF_ISSUENEWFORM
        INT_TT_VOIDFORM
        INT_TT_REPRINTFORM
        ' Aliases of 002 (tester forms)
        TAXFREEHOOK_OPERATION_ANY = INT_TT_ANYOPERATION
        TAXFREEHOOK_OPERATION_ISSUE = INT_TF_ISSUENEWFORM
        TAXFREEHOOK_OPERATION_VOID = INT_TT_VOIDFORM
        TAXFREEHOOK_OPERATION_REPRINT = INT_TT_REPRINTFORM

    End Enum

#End Region

#Region " Constructor "

    Public Sub New()
        GuardianConfigConstants.LoadGuardianConfig(_guardianConfiguration, _drive)
    End Sub

    Public Sub New(ByVal drive As String)

        ' A null drive exits before any configuration is loaded, leaving the default drive.
        If drive Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
            Exit Sub
        End If

        _drive = drive

        ' _drive cannot be Nothing here, so this check only catches blank or whitespace-only
        ' input.
        If _drive Is Nothing OrElse _drive.Trim = "" Then
            _drive = "C:\"
        End If

        GuardianConfigConstants.LoadGuardianConfig(_guardianConfiguration, _drive)

    End Sub

    Public Sub New(ByVal drive As String, ByVal config As GuardianConfig)
        ' If either argument is null, nothing is stored: the default drive stays and there is no
        ' configuration.
        If drive Is Nothing OrElse config Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")
            Exit Sub
        End If

        _drive = drive
        _guardianConfiguration = config
    End Sub

#End Region

#Region " Public Function "

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Function Process(ByVal taxfreeOperation As TAXFREEHOOK_OPERATION, ByVal transactionAmount As Integer, ByVal taxfreeFormNumber As String, ByVal transactionReference As Integer, ByRef tillInfo As TillInformation, ByRef taxfreeInfo As TaxfreeInfo, ByVal customerReceiptDisabled As Boolean) As Boolean

        ' The result stays False unless the selected operation returns 0.
        Process = False

        Try

            ' If Till Information or Taxfree Information is nothing then log the exception.
            If (tillInfo Is Nothing) Or (taxfreeInfo Is Nothing) Or (taxfreeFormNumber Is Nothing) Then

                ' Null input is only logged; taxfreeInfo is returned untouched.
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Warning, "Null value(s) passed")

            Else

                ' Create an instance of the internal Taxfree Operation Class for the specfied till information
                Dim processTaxfree As New ProcessTaxfreeOperation(tillInfo, _drive, customerReceiptDisabled)

                ' Populate the Transaction information
                _internalTransactionInfo.TransactionAmount = transactionAmount
                _internalTransactionInfo.TaxFreeFormNumber = taxfreeFormNumber
                ' These fields overwrite the values from any earlier Process call. The product
                ' list is left as it is.
                _internalTransactionInfo.TransMode = TransactionData.TransactionInfo.TransactionMode.TFOperationRequest
                _internalTransactionInfo.CurrencyCode = _guardianConfiguration.ServerConfig.MerchantsCurrency
                _internalTransactionInfo.TransactionReference = transactionReference

                ' Process the particular operation and populate the results
                Select Case taxfreeOperation
                    Case TAXFREEHOOK_OPERATION.INT_TF_ISSUENEWFORM
                        If processTaxfree.ProcessIssueForm(_internalTransactionInfo, customerReceiptDisabled) = 0 Then Process = True
                    Case TAXFREEHOOK_OPERATION.INT_TT_VOIDFORM
                        If processTaxfree.ProcessVoidForm(_internalTransactionInfo, customerReceiptDisabled) = 0 Then Process = True
                    Case TAXFREEHOOK_OPERATION.INT_TT_ANYOPERATION
                        If processTaxfree.ProcessAnyOperation(_internalTransactionInfo, customerReceiptDisabled) = 0 Then Process = True
                    ' Reprint is also run for any value outside 0 to 3, for example 7 passed in
                    ' over COM.
                    Case Else
                        If processTaxfree.ProcessReprintForm(_internalTransactionInfo, customerReceiptDisabled) = 0 Then Process = True
                End Select

                ' Populate the Taxfree information
                taxfreeInfo = GuardianClientUtils.GetExternalTaxfreeInfoObject(_internalTransactionInfo)

            End If

        Catch ex As Exception

            ApplicationLog.LogException(ex, 0)

        End Try

    End Function

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub InitialiseProductInfo()
        ' Clear the products before building a new list; otherwise items from a previous
        ' transaction are sent again.
        _internalTransactionInfo.TaxFreeProductInfo.ClearAllProducts()
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub AddProductInfo(ByVal productCode As String, ByVal amount As Integer, ByVal quantity As Integer)
        ' The callee takes quantity before amount, which is the reverse of this method's parameter
        ' order.
        _internalTransactionInfo.TaxFreeProductInfo.AddProductInfo(productCode, "", "", quantity, amount)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub AddProductInfo(ByVal productDescription As String, ByVal amount As Integer, ByVal quantity As Integer, ByVal vatRate As Integer)
        _internalTransactionInfo.TaxFreeProductInfo.AddProductInfo("", productDescription, vatRate, quantity, amount)
    End Sub

    <System.Runtime.InteropServices.ComVisible(True)> _
    Public Sub AddProductInfo(ByVal productCode As String, ByVal productDescription As String, ByVal amount As Integer, ByVal quantity As Integer, ByVal vatRate As Integer)
        _internalTransactionInfo.TaxFreeProductInfo.AddProductInfo(productCode, productDescription, vatRate, quantity, amount)
    End Sub

#End Region

End Class
