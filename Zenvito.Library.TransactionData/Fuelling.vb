Option Explicit On
Option Strict On

Imports Zenvito.Library.Localisation
Imports Zenvito.Library.Common

#Region "Namespace Zenvito.Library.TransactionData definitions"
''' <summary>
''' Class for transaction product items
''' </summary>
Public Class FuelProductInfo

    ''' <summary>
    ''' Selects the field that GetAllowedProductField returns.
    ''' </summary>
    Public Enum AllowedFuelProductFields
        ProductCode
        Description
        ProductDescription = Description
    End Enum

    ''' <summary>
    ''' Selects the field that GetTransactionProductField returns.
    ''' </summary>
    Public Enum FuelTransactionProductFields
        ProductCode
        Amount
        Litres
        Quantity
        ProductVolume = Litres
        volumeString = Litres
    End Enum

    ''' <summary>
    ''' One row of the site's product table. Only code and description are kept from each record.
    ''' </summary>
    Private Structure AllowedProduct
        Friend productCode As String
        Friend description As String
    End Structure

    ''' <summary>
    ''' Amount is in minor units and litres are digit text, both with two implied decimals. Litres
    ''' are empty when the product is sold by quantity. excludeProduct marks a code missing from the
    ''' allowed table, and such products are left out of the product string, the totals and the
    ''' receipts.
    ''' </summary>
    Private Structure TransactionProduct
        Friend productCode As String
        Friend amount As Integer
        Friend litres As String
        Friend quantity As Integer
        Friend excludeProduct As Boolean
    End Structure


    Private _errorInfo As ErrorInfo
    Private _allowedProducts() As AllowedProduct
    Private _transactionProducts() As TransactionProduct
    ''' <summary>
    ''' These counts give the entries in use, and the arrays behind them can be longer.
    ''' </summary>
    Private _allowedProductCount As Integer = 0
    Private _transactionProductCount As Integer = 0
    Private _merchantReceiptLines() As String
    Private _customerReceiptLines() As String
    ''' <summary>
    ''' The merchant and customer receipt arrays share this one count.
    ''' </summary>
    Private _receiptLineCount As Integer = 0
    Private _disallowedProducts As String = ""


    Private Const RECEIPT_HEADER As String = "CODE DESCRIPTION         LTR/QTY   VALUE"
    Private Const RECEIPT_DASHLINE As String = "----------------------------------------"


    ''' <summary>
    ''' Returns the position of the code in the allowed table, or -1 when the code is null or not
    ''' present.
    ''' </summary>
    Private Function GetAllowedProductIndex(ByVal productCode As String) As Integer

        'Search for the requested allowed product
        GetAllowedProductIndex = -1

        'Very first check
        If productCode Is vbNullString Then _
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) : Exit Function

        Dim productFound As Boolean = False
        Dim index As Integer = 0

        ' Only the first _allowedProductCount entries are searched, because the array can still
        ' hold entries from an earlier, longer load.
        While Not productFound And index < _allowedProductCount
            ' Both sides pass through TextUtils.ConvertToInt before comparing, so two spellings
            ' that convert to the same integer count as the same product. The first match in table
            ' order wins.
            If TextUtils.ConvertToInt(_allowedProducts(index).productCode) = TextUtils.ConvertToInt(productCode) Then
                productFound = True
                GetAllowedProductIndex = index
            Else
                index += 1
            End If
        End While

    End Function

    ''' <summary>
    ''' A decimal point is placed two digits from the right, with zeros padded in for short values.
    ''' For example, "7" gives "0.07", "45" gives "0.45" and "2599" gives "25.99". Amounts and
    ''' litres share this implied two-decimal form.
    ''' </summary>
    Private Function FormatAmountOrLitres(ByVal value As String) As String

        'This assumes that the value is stored without a decimal point eg 10000 = 100.00

        'Name         :-  FormatAmountOrLitres()
        'Description  :-  This function returns a decimal amount
        '                 string with decimal places
        'Return Value :-  Function Result
        '                 string   - Function Succeeded
        '                 Empty string          - Function Failed
        FormatAmountOrLitres = ""

        'First check
        If value Is vbNullString Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) : Exit Function

        'Seperate the value into decimal parts 
        Select Case value.Length
            Case 1
                FormatAmountOrLitres = TextUtils.Concatenate("0.0", value)
            Case 2
                FormatAmountOrLitres = TextUtils.Concatenate("0.", value)
            Case Else
                FormatAmountOrLitres = TextUtils.Concatenate(value.Substring(0, value.Length - 2), ".", _
                                                             value.Substring(value.Length - 2))
        End Select

    End Function

    Private Function InternalSetTransactionProducts(ByVal transactionProducts As String, _
                                                    ByVal fieldSeperator As Short, ByVal recordSeperator As Short) As Integer

        'Name         :-  InternalSetTransactionProducts()
        'Description  :-  Basic internal function that reads the transaction products
        '                 and stores then.
        'Return Value :-  Function Result
        '                 0     - Function Succeeded
        '                 1     - Function Failed

        InternalSetTransactionProducts = 1

        'First check
        If transactionProducts Is vbNullString Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", _
                                                                0, _errorInfo) : Exit Function

        If transactionProducts.Length = 0 Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", _
                                                                0, _errorInfo) : Exit Function


        'Ensure that we have enough valid data
        If transactionProducts.Length < 4 Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, _
                                                TextUtils.Concatenate("TransactionProducts length is less than 4 (", _
                                                                transactionProducts, ")"), _
                                                                0, _errorInfo) : Exit Function


        ' The loop ends only if each extraction moves currentChar past the separator it stops at.
        Dim currentChar As Integer = 0

        'Run through the passed data string and extract the 
        'transaction products from it
        While currentChar < transactionProducts.Length
            ' Counting continues from _transactionProductCount, so a second call appends to the
            ' products already held rather than replacing them. Call ClearAllProducts first to
            ' start a fresh sale.
            ReDim Preserve _transactionProducts(_transactionProductCount)
            _transactionProducts(_transactionProductCount).quantity = 0
            _transactionProducts(_transactionProductCount).excludeProduct = False

            'Collect the various fields from the passed data string
            _transactionProducts(_transactionProductCount).productCode = TextUtils.ExtractUpToSpecifiedCharacter(transactionProducts, _
                                                                                                currentChar, _
                                                                                                fieldSeperator)
            ' The amount is held as an integer in minor units, with two implied decimals.
            _transactionProducts(_transactionProductCount).amount = TextUtils.ConvertToInt(TextUtils.ExtractUpToSpecifiedCharacter(transactionProducts, _
                                                                                                        currentChar, _
                                                                                                        fieldSeperator))
            ' Litres stay as digit text with two implied decimals and are formatted only when
            ' printed.
            _transactionProducts(_transactionProductCount).litres = TextUtils.ExtractUpToSpecifiedCharacter(transactionProducts, _
                                                                                            currentChar, _
                                                                                            fieldSeperator)
            ' This skips everything after the third field up to the record separator, including
            ' the trailing "0" field written by BuildTransactionProductString. That lets a string
            ' built there be read back here.
            TextUtils.ExtractUpToSpecifiedCharacter(transactionProducts, _
                                                    currentChar, _
                                                    recordSeperator)

            'Increment the entries counter
            _transactionProductCount += 1
        End While


        'Return an nice OK!!
        InternalSetTransactionProducts = 0
    End Function

    ''' <summary>
    ''' Copies the member values of an initialised object into a new instance
    ''' of that object
    ''' </summary>
    ''' <returns>A copy of an initialised object
    ''' </returns>
    Public Function CopyObject() As FuelProductInfo

        ' MemberwiseClone makes a shallow copy, so the copy is given its own transaction products
        ' and the exclude flags set on one are not seen by the other.
        CopyObject = CType(MemberwiseClone(), FuelProductInfo)
        If _transactionProducts IsNot Nothing Then
            CopyObject._transactionProducts = CType(_transactionProducts.Clone(), TransactionProduct())
        End If

    End Function

    Public Function SetAllowedProducts(ByVal allowedProducts As String, Optional fromAuthoriseTransaction As Boolean = False) As Integer

        'Name         :-  SetAllowedProducts()
        'Description  :-  This function sets the maximum permissable
        '                 products for the current outlet.
        'Return Value :-  Function Result
        '                 0     - Function Succeeded
        '                 1     - Function Failed

        SetAllowedProducts = 1

        'First check
        If allowedProducts Is vbNullString Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) : Exit Function

        ' An empty string returns 1 without logging and leaves the current allowed table as it
        ' was.
        If allowedProducts.Length = 0 Then Exit Function

        ' There are two input layouts. The normal one carries five fields per product, the first
        ' four ended by character 28 and the last by character 30, and only code and description
        ' are kept. The authorise form is a list of codes separated by ':' (character 58), the
        ' same shape that GetAllowedProducts returns.
        If Not fromAuthoriseTransaction Then
            'Ensure that we have enough valid data
            If allowedProducts.Length < 5 Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error,
                                              TextUtils.Concatenate("allowedProducts length is less than 5 (",
                                              allowedProducts, ")"),
                                              0, _errorInfo) : Exit Function
            ' The count restarts at zero, so each load replaces the table rather than adding to
            ' it.
            Dim currentChar As Integer = 0

            'Start off with zero entries counter
            _allowedProductCount = 0

            'Run through the passed data string and extract the 
            'allowed products from it
            While currentChar < allowedProducts.Length
                ReDim Preserve _allowedProducts(_allowedProductCount)

                'Collect the various fields from the passed data string
                _allowedProducts(_allowedProductCount).productCode = TextUtils.ExtractUpToSpecifiedCharacter(allowedProducts,
                                                                                                    currentChar,
                                                                                                    28)
                _allowedProducts(_allowedProductCount).description = TextUtils.ExtractUpToSpecifiedCharacter(allowedProducts,
                                                                                                    currentChar,
                                                                                                    28)
                TextUtils.ExtractUpToSpecifiedCharacter(allowedProducts,
                                                        currentChar,
                                                        28)             'price
                TextUtils.ExtractUpToSpecifiedCharacter(allowedProducts,
                                                                     currentChar,
                                                                     28)  'group no
                TextUtils.ExtractUpToSpecifiedCharacter(allowedProducts,
                                                        currentChar,
                                                        30)             'extended text

                'Increment the entries counter
                _allowedProductCount += 1
            End While
        Else
            Dim currentChar As Integer = 0

            'Start off with zero entries counter
            _allowedProductCount = 0

            'Run through the passed data string and extract the 
            'allowed products from it
            While currentChar < allowedProducts.Length
                ' Only codes are stored in this form, so descriptions stay unset.
                ReDim Preserve _allowedProducts(_allowedProductCount)

                'Collect the various fields from the passed data string
                _allowedProducts(_allowedProductCount).productCode = TextUtils.ExtractUpToSpecifiedCharacter(allowedProducts,
                                                                                                             currentChar,
                                                                                                             58)
                'Increment the entries counter
                _allowedProductCount += 1
            End While
        End If

        'Return an nice OK!!
        SetAllowedProducts = 0

    End Function

    Public Function AddSingleTransactionProduct(ByVal productCode As String, ByVal amount As Integer, _
                                                ByVal litres As String, Optional ByVal quantity As Integer = 0) As Integer

        'Name         :-  AddSingleTransactionProduct()
        'Description  :-  This function allows an external party to build up the pump
        '                 data string . The function is called for each product.
        'Return Value :-  Function Result
        '                 1     - Always returned

        AddSingleTransactionProduct = 1

        'First check
        If (productCode Is vbNullString) Or (litres Is vbNullString) Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) : Exit Function

        'First check
        If productCode.Length = 0 Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Zero length value(s) passed", 0, _errorInfo) : Exit Function

        'First check
        If amount < 0 Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error,
                                              TextUtils.Concatenate("Invalid Product value, Product= ", productCode,
                                              " Amount=", CStr(amount),
                                              " Litres=", litres,
                                              " Quantity=", CStr(quantity)),
                                              0, _errorInfo) : Exit Function

        'We can add it to the array of pump products
        ReDim Preserve _transactionProducts(_transactionProductCount)
        ' Litres may be empty, which marks the product as sold by quantity. The receipt and the
        ' product string then use quantity instead.
        _transactionProducts(_transactionProductCount).productCode = productCode
        _transactionProducts(_transactionProductCount).amount = amount
        _transactionProducts(_transactionProductCount).litres = litres
        _transactionProducts(_transactionProductCount).quantity = quantity
        _transactionProducts(_transactionProductCount).excludeProduct = False

        'Increment the products counter
        _transactionProductCount += 1

        'Return an nice OK!!
        AddSingleTransactionProduct = 1

    End Function

    Public Function SetTransactionProducts(ByVal transactionProducts As String) As Integer

        'Name         :-  SetTransactionProducts()
        'Description  :-  This function sets the actual transaction products for the current transaction
        'Return Value :-  Function Result
        '                 0     - Function Succeeded
        '                 1     - Function Failed

        SetTransactionProducts = 1

        'First check
        If transactionProducts Is vbNullString Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) : Exit Function

        ' Character 28 separates fields and 30 separates records, the same separators that
        ' BuildTransactionProductString writes.
        SetTransactionProducts = InternalSetTransactionProducts(transactionProducts, 28, 30)

    End Function

    Public Function SetTransactionProducts(ByVal transactionProducts As String, _
                                           ByVal fieldSeperator As Short, ByVal recordSeperator As Short) As Integer

        'Name         :-  SetTransactionProducts()
        'Description  :-  This function sets the actual transaction products for the current transaction
        'Return Value :-  Function Result
        '                 0     - Function Succeeded
        '                 1     - Function Failed

        SetTransactionProducts = 1

        'First check
        If transactionProducts Is vbNullString Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo) : Exit Function

        SetTransactionProducts = InternalSetTransactionProducts(transactionProducts, _
                                                                fieldSeperator, recordSeperator)

    End Function

    ''' <summary>
    ''' Every transaction product whose code is not in the allowed table is marked excluded. This
    ''' method only ever sets the flag and never clears it, so a product excluded by an earlier
    ''' check stays excluded.
    ''' </summary>
    Public Function AreAllTransactionProductsAllowed(ByVal allowPartialFuelAuthorisation As Boolean) As Boolean

        ''Name         :-  AreAllTransactionProductsAllowed()
        ''Description  :-  This function interigates the transaction
        ''                 products to determine if they are all allowed
        ''                 in the current outlet. Where they are not
        ''                 the corresponding transaction product record
        ''                 has the 'excludeProduct' field set to 'true'
        ''Return Value :-  Function Result
        ''                 'true' - All products allowed
        ''                 'false - Not all products are allowed
        Dim index As Integer = 0

        AreAllTransactionProductsAllowed = False

        'Check that each transaction product appears in the conig-
        'ured product table
        Dim productsAllowed As Integer = 0
        index = 0

        While index < _transactionProductCount
            'Check that the product is allowed
            If GetAllowedProductIndex(_transactionProducts(index).productCode) = -1 Then
                'The product is not allowed
                _transactionProducts(index).excludeProduct = True
            Else
                'The product is allowed
                productsAllowed += 1
            End If
            index += 1
        End While

        'If any of the products are disallowed then
        'set the authorisation callback status to false
        If ((Not allowPartialFuelAuthorisation) And productsAllowed < _transactionProductCount) Or _
           (allowPartialFuelAuthorisation And productsAllowed = 0) Then
            ' Without partial authorisation every product must be allowed, and with it one allowed
            ' product is enough. For example, with 3 products of which 2 are allowed, the result
            ' is False without partial authorisation and True with it. With no products the result
            ' is True without partial authorisation and False with it.
            AreAllTransactionProductsAllowed = False
        Else
            AreAllTransactionProductsAllowed = True
        End If
    End Function

    Public Function GetAllowedProductField(ByVal productIndex As Integer, _
                                           ByVal field As AllowedFuelProductFields) As String

        'Name         :-  GetAllowedProductField()
        'Description  :-  This function returns the value of the requested product
        '                 field for the requested element in the allowed products
        '                 table.
        'Return Value :-  Function Result
        '                 Empty string (string length = 0)    - Function Request Invalid
        '                 Valid string   - Function Request Succeeded

        GetAllowedProductField = ""
        'First check
        If productIndex < 0 Or productIndex >= _allowedProductCount Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "productIndex is out of bounds (<-1 or >= _allowedProductCount", _
                                                                0, _errorInfo) : Exit Function

        'We have a valid productIndex
        Select Case field

            'Return the requested field
            Case AllowedFuelProductFields.ProductCode
                GetAllowedProductField = _allowedProducts(productIndex).productCode

            Case AllowedFuelProductFields.Description
                GetAllowedProductField = _allowedProducts(productIndex).description

        End Select

    End Function

    ''' <summary>
    ''' Only the counters are reset. The arrays keep their contents and _disallowedProducts is kept,
    ''' so GetDisallowedProducts still returns a list stored earlier until DisallowedProducts is set
    ''' to an empty string.
    ''' </summary>
    Public Sub ClearAllProducts()
        'Name         :-  ClearAllProducts()
        'Description  :-  This sub resets the product count and
        '                 the transaction table to start state.
        _allowedProductCount = 0
        _transactionProductCount = 0
        _receiptLineCount = 0
    End Sub

    Public Function GetTransactionProductField(ByVal productIndex As Integer, _
                                               ByVal field As FuelTransactionProductFields) As String

        'Name         :-  GetTransactionProductField()
        'Description  :-  This function returns the value of the requested product
        '                 field for the requested element in the transaction products
        '                 table. 
        'Return Value :-  Function Result
        '                 Empty string (string length = 0)    - Function Request Invalid
        '                 Valid string   - Function Request Succeeded

        GetTransactionProductField = ""

        'First check

        If productIndex < 0 Or productIndex >= _transactionProductCount Then _
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "productIndex is out of bounds (<-1 or >= _transactionProductCount", 0, _errorInfo) : Exit Function

        'We have a valid productIndex
        Select Case field

            'Return the requested field
            Case FuelTransactionProductFields.ProductCode
                GetTransactionProductField = _transactionProducts(productIndex).productCode

            Case FuelTransactionProductFields.Amount
                ' The amount is returned as plain integer text in minor units, such as 2599 rather
                ' than 25.99. Litres are returned as stored, without a decimal point.
                GetTransactionProductField = CStr(_transactionProducts(productIndex).amount)

            Case FuelTransactionProductFields.Litres
                GetTransactionProductField = _transactionProducts(productIndex).litres

            Case FuelTransactionProductFields.Quantity
                GetTransactionProductField = CStr(_transactionProducts(productIndex).quantity)

        End Select

    End Function

    Public Function BuildTransactionProductString() As String

        'The Carsales and Tanks Util tables expect to receive/store
        'a string that is delimited using two special characters:-
        'Chr(28) [Fs]
        'Chr(30) [Rs]
        'The format is:-  ProductCode:Amount:Litres/Quantity

        'Name         :-  BuildTransactionProductString()
        'Description  :-  This function builds up the field seperator
        '                 transaction products string and returns it.
        '                 The transaction table is searched for transaction
        '                 products that have the 'excludeProduct' field
        '                 set to false and converted into a string.
        'Return Value :-  Function Result

        'Initialise the buffers
        BuildTransactionProductString = ""
        Dim pulledProductString As New System.Text.StringBuilder("")

        'Run through the transaction product table and extract the 
        'transaction products from it
        Dim index As Integer = 0

        For index = 0 To _transactionProductCount - 1
            'Check whether the product is allowable
            If Not _transactionProducts(index).excludeProduct Then
                ' Each kept product becomes code, Fs, amount, Fs, litres or quantity, Fs, "0", Rs,
                ' with Rs after every record including the last. For example, code 1, amount 2599
                ' and litres 3120 give 1<Fs>2599<Fs>3120<Fs>0<Rs>. With no kept products the
                ' result is an empty string.
                pulledProductString.Append(_transactionProducts(index).productCode)
                pulledProductString.Append(Convert.ToChar(28S))
                pulledProductString.Append(_transactionProducts(index).amount)
                pulledProductString.Append(Convert.ToChar(28S))

                ' Litres take priority whenever they are present, and quantity is written only
                ' when litres are empty.
                If _transactionProducts(index).litres.Length > 0 Then
                    pulledProductString.Append(_transactionProducts(index).litres)
                Else
                    pulledProductString.Append(_transactionProducts(index).quantity)
                End If
                pulledProductString.Append(Convert.ToChar(28S))
                pulledProductString.Append("0")
                pulledProductString.Append(Convert.ToChar(30S))
            End If
        Next

        BuildTransactionProductString = pulledProductString.ToString

    End Function

    Public Function GetDisallowedProducts() As String

        'Name         :-  GetDisallowedProducts()
        'Description  :-  This function assembles a string of
        '                 transaction product codes that are 
        '                 disallowed in the current outlet and 
        '                 returns it.
        'Return Value :-  Function Result

        'Initialise the buffers
        GetDisallowedProducts = ""
        Dim pulledProductString As New System.Text.StringBuilder("")

        ' A list stored through DisallowedProducts or UpdateDisallowedOnlineFuelProducts takes
        ' precedence over the excludeProduct flags. The flags are read only when that list is
        ' empty.
        If _disallowedProducts IsNot Nothing AndAlso _disallowedProducts.Length > 0 Then
            pulledProductString.Append(_disallowedProducts)
        Else
            'Run through the transaction product table and extract the 
            'transaction product codes from that are not allowed
            Dim index As Integer = 0

            For index = 0 To _transactionProductCount - 1
                If _transactionProducts(index).excludeProduct Then
                    'For subsequent products, append a
                    'semicolon first
                    If pulledProductString.ToString.Length > 0 Then _
                    pulledProductString.Append(":")
                    'Now add the product code
                    pulledProductString.Append(_transactionProducts(index).productCode)
                End If
            Next
        End If

        GetDisallowedProducts = pulledProductString.ToString

    End Function

    Public Function GetTransactionProductValue() As Integer

        'Name         :-  GetTransactionProductValue()
        'Description  :-  This function totals the value of the
        '                 transaction product items held in the
        '                 transaction products table.  Items with
        '                 their 'excludeProduct' field set to true
        '                 are ignored
        'Return Value :-  Function Result
        '                 The function always succeeds

        Dim index As Integer = 0
        GetTransactionProductValue = 0

        For index = 0 To _transactionProductCount - 1
            If Not _transactionProducts(index).excludeProduct Then
                ' The sum is in minor units and skips excluded products. For example, amounts 2599
                ' and 1000 give 3599, which BuildReceiptLines prints as 35.99.
                GetTransactionProductValue += _transactionProducts(index).amount
            End If
        Next

    End Function

    ''' <summary>
    ''' Valid indexes run from 0 to ReceiptLineCount - 1, and only after BuildReceiptLines has run.
    ''' Past the count the result is "". Both arrays share one count, so one index gives the
    ''' matching merchant and customer lines.
    ''' </summary>
    Public Function GetReceiptLine(ByVal merchantReceipt As Boolean, _
                                   ByVal lineIndex As Integer) As String

        'Name         :-  GetReceiptLine()
        'Description  :-  This function returns the receipt line from the
        '                 requested index of the receipt lines array.
        'Parameters   :-  In 1 - True if a merchant receipt is required
        '                        False if a customer receipt is required
        '                 In 2 - The zero based index of the receipt lines array
        'Return Value :-  Function Result
        '                 The receipt line - Function Succeeded
        '                 Empty string     - Function Failed


        If lineIndex >= _receiptLineCount Then _
                GetReceiptLine = "" : Exit Function

        If merchantReceipt Then
            'Get the merchant receipt
            GetReceiptLine = _merchantReceiptLines(lineIndex)
        Else
            'Get the customer receipt
            GetReceiptLine = _customerReceiptLines(lineIndex)
        End If

    End Function

    ''' <summary>
    ''' The layout is three header lines, one line per product not excluded, a dash line and a TOTAL
    ''' line, so 2 kept products give 7 lines. With no transaction products nothing is built and the
    ''' count stays 0. This method always returns 0.
    ''' </summary>
    Public Function BuildReceiptLines(ByVal bunkerCard As Boolean, _
                                      ByVal printBunkerTotal As Boolean, _
                                      ByVal currencyCode As String) As Integer

        'Name         :-  BuildReceiptLines()
        'Description  :-  This function builds up the ReceiptLines array
        '                 which can be retrieved by the GetReceiptLine
        '                 function. Successive calls to this funtion will
        '                 rebuild the receipt lines array.
        'Return Value :-  Function Result

        Dim currentIndex As Integer = 0
        Dim tempPad As New PadExtract
        Dim amountString As String
        Dim bunkerField As String
        Dim isBunkerCard As Boolean = False
        Dim productString As New System.Text.StringBuilder("")

        'Reset the line count
        _receiptLineCount = 0
        isBunkerCard = False

        'Only print receipt lines if any products have been purchased
        If _transactionProductCount > 0 Then

            'Set number of receipt lines
            _receiptLineCount = 3

            'Allocate memory for the receipt lines (header lines)
            ReDim _merchantReceiptLines(2)
            ReDim _customerReceiptLines(2)

            'The first two receipt lines consist of 
            'the header
            _merchantReceiptLines(0) = RECEIPT_DASHLINE
            ' Product lines are padded to 5, 19, 8 and 8 characters, 40 in all, to sit under this
            ' 40-character header. The TOTAL line is 5 characters plus 35.
            _merchantReceiptLines(1) = RECEIPT_HEADER
            _merchantReceiptLines(2) = RECEIPT_DASHLINE
            _customerReceiptLines(0) = RECEIPT_DASHLINE
            _customerReceiptLines(1) = RECEIPT_HEADER
            _customerReceiptLines(2) = RECEIPT_DASHLINE

            'Run through the transaction table and add the transaction lines
            For currentIndex = 0 To _transactionProductCount - 1
                ' A new builder is needed for each product, otherwise the text of earlier products
                ' would carry into later lines.
                productString = New System.Text.StringBuilder("")

                'Check that the current line has not been disallowed
                If Not _transactionProducts(currentIndex).excludeProduct Then
                    'Format the product code line
                    productString.Append(tempPad.PadString(_transactionProducts(currentIndex).productCode,
                                                           PadExtract.PaddingType.padRight,
                                                           5))
                    ' The allowed table is indexed with the lookup result, so every product not
                    ' marked excluded must have its code in the allowed table. Run
                    ' AreAllTransactionProductsAllowed or UpdateDisallowedOnlineFuelProducts after
                    ' both lists are loaded, because a lookup result of -1 used as an index here
                    ' raises an index error.
                    productString.Append(tempPad.PadString(_allowedProducts(GetAllowedProductIndex(_transactionProducts(currentIndex).productCode)).description,
                                                           PadExtract.PaddingType.padRight,
                                                           19))


                    'Check if the product is sold by litres
                    'or quantity. Also, check if the merchant receipt is a watered down
                    'version of the customer receipt
                    If _transactionProducts(currentIndex).litres <> "" Then
                        'Litres
                        productString.Append(tempPad.PadString(FormatAmountOrLitres(_transactionProducts(currentIndex).litres),
                                           PadExtract.PaddingType.padLeft,
                                           8))
                    Else
                        'Quantity
                        productString.Append(tempPad.PadString(CStr(_transactionProducts(currentIndex).quantity),
                                           PadExtract.PaddingType.padLeft,
                                           8))
                    End If


                    ' Products sold by quantity always show their value on both receipts. Only a
                    ' litre product on a bunker card with printBunkerTotal off shows BUNKER in
                    ' place of the value, and only on the customer line. The merchant line always
                    ' carries the amount.
                    If _transactionProducts(currentIndex).litres = "" Then
                        amountString = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                         PadExtract.PaddingType.padLeft, 8)
                        bunkerField = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                         PadExtract.PaddingType.padLeft, 8)
                    Else
                        If bunkerCard Then
                            If printBunkerTotal Then
                                amountString = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                                 PadExtract.PaddingType.padLeft, 8)
                                bunkerField = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                                 PadExtract.PaddingType.padLeft, 8)
                            Else
                                amountString = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                                 PadExtract.PaddingType.padLeft, 8)
                                bunkerField = tempPad.PadString("BUNKER",
                                                                 PadExtract.PaddingType.padLeft, 8)
                                ' Once any line shows BUNKER, the customer TOTAL line also shows
                                ' the currency code followed by BUNKER instead of the sum.
                                isBunkerCard = True
                            End If
                        Else
                            amountString = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                             PadExtract.PaddingType.padLeft, 8)
                            bunkerField = tempPad.PadString(FormatAmountOrLitres(CStr(_transactionProducts(currentIndex).amount)),
                                                             PadExtract.PaddingType.padLeft,
                                            8)
                        End If
                    End If

                    ' Both arrays grow by one per product line, and _receiptLineCount is always
                    ' the next free index.
                    ReDim Preserve _merchantReceiptLines(_receiptLineCount)
                    ReDim Preserve _customerReceiptLines(_receiptLineCount)
                    _merchantReceiptLines(_receiptLineCount) = TextUtils.Concatenate(productString.ToString, amountString)
                    _customerReceiptLines(_receiptLineCount) = TextUtils.Concatenate(productString.ToString, bunkerField)

                    'Increment to the next line
                    _receiptLineCount += 1
                End If

            Next

            ReDim Preserve _merchantReceiptLines(_receiptLineCount)
            ReDim Preserve _customerReceiptLines(_receiptLineCount)
            _merchantReceiptLines(_receiptLineCount) = RECEIPT_DASHLINE
            _customerReceiptLines(_receiptLineCount) = RECEIPT_DASHLINE

            _receiptLineCount += 1
            ' The arrays are grown again here so that the index for the TOTAL line exists before
            ' it is written.
            ReDim Preserve _merchantReceiptLines(_receiptLineCount)
            ReDim Preserve _customerReceiptLines(_receiptLineCount)

            If isBunkerCard Then
                _customerReceiptLines(_receiptLineCount) = TextUtils.Concatenate("TOTAL",
                                                                                 tempPad.PadString(TextUtils.Concatenate(currencyCode, " ", "BUNKER"),
                                                                                                    PadExtract.PaddingType.padLeft, 35))

                ' The merchant total always shows the real sum, even when the customer total shows
                ' BUNKER.
                _merchantReceiptLines(_receiptLineCount) = TextUtils.Concatenate("TOTAL",
                                                                                 tempPad.PadString(TextUtils.Concatenate(currencyCode, " ", FormatAmountOrLitres(CStr(GetTransactionProductValue()))),
                                                                                                    PadExtract.PaddingType.padLeft, 35))
            Else
                _customerReceiptLines(_receiptLineCount) = TextUtils.Concatenate("TOTAL",
                                                                                 tempPad.PadString(TextUtils.Concatenate(currencyCode, " ", FormatAmountOrLitres(CStr(GetTransactionProductValue()))),
                                                                                                    PadExtract.PaddingType.padLeft, 35))

                _merchantReceiptLines(_receiptLineCount) = TextUtils.Concatenate("TOTAL",
                                                                                 tempPad.PadString(TextUtils.Concatenate(currencyCode, " ", FormatAmountOrLitres(CStr(GetTransactionProductValue()))),
                                                                                                    PadExtract.PaddingType.padLeft, 35))
            End If

            _receiptLineCount += 1

        End If

        BuildReceiptLines = 0

    End Function

    ''' <summary>
    ''' This runs the same allowed-table check as AreAllTransactionProductsAllowed, but it also
    ''' records the code of every product missing from the table, joined by ':'. It always returns
    ''' 0.
    ''' </summary>
    Public Function UpdateDisallowedOnlineFuelProducts() As Integer

        'Name         :-  UpdateDisallowedOnlineFuelProducts
        'Description  :-  This checks that all Transaction products are allowed
        'Return Value :-  Function Result
        '                 Zero       - Function Succeeded


        Dim index As Integer = 0
        Dim productsAllowed As Integer = 0
        Dim productString As New System.Text.StringBuilder("")

        'Check that each transaction product appears in the conig-
        'ured product table
        While index < _transactionProductCount
            If GetAllowedProductIndex(_transactionProducts(index).productCode) = -1 Then
                'The product is not allowed
                _transactionProducts(index).excludeProduct = True
                'For subsequent products, append a
                'semicolon first
                If productString.ToString.Length > 0 Then _
                productString.Append(":")

                'Now store the disallowed product string
                productString.Append(_transactionProducts(index).productCode)
            Else
                'The product is allowed
                productsAllowed += 1
            End If
            index += 1
        End While

        ' The stored list is replaced only when at least one code was disallowed, so a check where
        ' every code is allowed leaves any earlier list in place.
        If productString.ToString.Length > 0 Then
            _disallowedProducts = productString.ToString()
        End If

        UpdateDisallowedOnlineFuelProducts = 0

    End Function

    Public Function GetAllowedProducts() As String

        'Name         :-  GetAllowedProducts()
        'Description  :-  This function assembles a string of
        '                 product codes that are allowed
        '                 in the current outlet and returns it.
        'Return Value :-  Function Result

        'Initialise the buffers
        GetAllowedProducts = ""
        Dim pulledProductString As New System.Text.StringBuilder("")

        ' The list is bounded by the array length, not by _allowedProductCount. The array is
        ' Nothing until SetAllowedProducts has stored a product.
        If _allowedProducts IsNot Nothing AndAlso _allowedProducts.Length > 0 Then

            'Run through the allowed product table and extract the 
            'codes from it
            For Each product As FuelProductInfo.AllowedProduct In _allowedProducts
                'For subsequent products, append a
                'semicolon first
                If pulledProductString.ToString.Length > 0 Then _
                pulledProductString.Append(":")
                'Now add the product code
                pulledProductString.Append(product.productCode)
            Next

        End If

        GetAllowedProducts = pulledProductString.ToString

    End Function


    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            ' This never returns Nothing. A new ErrorInfo is returned when none is held, otherwise
            ' the result of GetCopy.
            If _errorInfo Is Nothing Then
                ErrorInformation = New ErrorInfo
            Else
                ErrorInformation = _errorInfo.GetCopy
            End If
        End Get
    End Property

    Public ReadOnly Property AllowedProductCount() As Integer
        Get
            'Simply return the total number of allowed products
            AllowedProductCount = _allowedProductCount
        End Get
    End Property

    Public Property TransactionProductCount() As Integer
        Get
            'Simply return the total number of transaction products
            TransactionProductCount = _transactionProductCount
        End Get
        Set(ByVal Value As Integer)
            ' Lowering the count hides later entries from every loop in this class without
            ' removing them. The value is not checked against the array size.
            _transactionProductCount = Value
        End Set
    End Property

    Public ReadOnly Property ReceiptLineCount() As Integer
        Get
            'Simply return the total number of receipt lines
            ReceiptLineCount = _receiptLineCount
        End Get
    End Property

    Public Property DisallowedProducts() As String
        Get
            DisallowedProducts = _disallowedProducts
        End Get
        Set(value As String)
            ' A non-empty value takes precedence over the excludeProduct flags in
            ' GetDisallowedProducts.
            _disallowedProducts = value
        End Set
    End Property
End Class

''' <summary>
''' Class for Bunker Card PAN
''' </summary>
''' <remarks></remarks>
Public Class PanInfo

    ''' <summary>
    ''' Every field starts as an empty string, and the properties store and return values as given,
    ''' with no validation or formatting.
    ''' </summary>
    Private _record As String = ""
    Private _token As String = ""
    Private _cardSchemeId As String = ""
    Private _pan As String = ""
    Private _expiryDate As String = ""

    Property Record() As String
        Get
            Return _record
        End Get
        Set(value As String)
            _record = value
        End Set
    End Property

    Property Token() As String
        Get
            Return _token
        End Get
        Set(value As String)
            _token = value
        End Set
    End Property

    Property CardSchemeId() As String
        Get
            Return _cardSchemeId
        End Get
        Set(value As String)
            _cardSchemeId = value
        End Set
    End Property

    Property PAN() As String
        Get
            Return _pan
        End Get
        Set(value As String)
            _pan = value
        End Set
    End Property

    Property ExpiryDate() As String
        Get
            Return _expiryDate
        End Get
        Set(value As String)
            _expiryDate = value
        End Set
    End Property

End Class
#End Region
