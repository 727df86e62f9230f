' Keeps a table of tax-free products in TaxfreeProducts.xml beside the session's config file, and
' looks up a product's name and VAT rate by code. LoadTaxfreeProductFile deserializes the file
' into _taxfreeProducts, which ValidateProductCode then scans. Session must therefore be set, and
' a load must succeed, before validation. SplitTaxfreeLists builds a new table from two
' tilde-separated lists and overwrites the file through WriteProductsList; it does not refresh the
' table already held in memory.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation

Public Class PRClientTfsProductValidation
    Private Const FUNCTION_RETURN_SUCCESS As Integer = 0
    Private Const FUNCTION_RETURN_FAILURE As Integer = 1
    ''' <summary>
    ''' Only ValidateProductCode's not-found path writes this; other failures go only to the logs.
    ''' </summary>
    Private _errorInfo As New ErrorInfo
    Private _session As PRClientSession
    Private _productDescription As String = ""
    Private _vatRate As String = ""
    ''' <summary>
    ''' Nothing until LoadTaxfreeProductFile succeeds.
    ''' </summary>
    Private _taxfreeProducts As TaxfreeProducts

    Const _taxfreeProductFileName As String = "TaxfreeProducts.xml"

    ''' <summary>
    ''' Linear scan in which the first product whose Code equals productCode supplies the
    ''' description and VAT rate. On a miss or bad input, the earlier results stay in
    ''' ProductDescription and VatRate. Returns 0 when found, otherwise 1.
    ''' </summary>
    Public Function ValidateProductCode(productCode As String) As Integer
        Dim lRetVal As Integer = FUNCTION_RETURN_FAILURE
        Dim lIndex As Integer = 0
        Dim bFound As Boolean = False
        Dim strWork As String

        ' Null and empty input are logged with code 0 but leave _errorInfo untouched.
        If productCode Is Nothing Then
            'Param error
            strWork = "Null value(s) passed"
            TPRClientLog.LogErrorCodeAndMsg(0, strWork)
        ElseIf productCode.Length = 0 Then
            'Empty product code passed in
            strWork = "Product code is an empty string"
            TPRClientLog.LogErrorCodeAndMsg(0, strWork)
        Else
            For lIndex = 0 To _taxfreeProducts.Products.Count - 1
                If _taxfreeProducts.Products.Item(lIndex).Code = productCode Then
                    _productDescription = _taxfreeProducts.Products.Item(lIndex).Name
                    _vatRate = _taxfreeProducts.Products.Item(lIndex).VatRate
                    bFound = True
                    Exit For
                End If
            Next
            If Not bFound Then
                _errorInfo.ErrorMessage = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Err_InvalidProductCode)
                _errorInfo.ErrorNumber = ERRNO_TFSVALIDPRODUCT_INVALIDPRODUCTCODE
            Else
                lRetVal = FUNCTION_RETURN_SUCCESS
            End If
        End If

        Return lRetVal

    End Function

    ''' <summary>
    ''' Returns 0 only when the file exists and deserializes to a non-null table. A missing file is
    ''' logged and leaves any earlier table in place; exceptions are logged and return 1.
    ''' </summary>
    Public Function LoadTaxfreeProductFile() As Integer
        Dim lRetVal As Integer = FUNCTION_RETURN_FAILURE
        Dim objStreamReader As System.IO.StreamReader
        Dim objTaxfreeProducts As Object
        Dim strFileName = ""
        Dim fsFile As New Zenvito.Library.Common.FileSystem()

        Try
            ' The path is the directory part of the config file location plus the fixed file name;
            ' WriteProductsList builds the same path.
            strFileName = TextUtils.Concatenate(Zenvito.Library.Common.FileSystem.ParsePath(_session.Parameters.strConfigFileLocation), _taxfreeProductFileName)

            If Not fsFile.DoesFileExist(strFileName) Then
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Taxfree Products File [", strFileName, "] does not exist"))
            Else
                objStreamReader = New System.IO.StreamReader(strFileName)
                Dim objXmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(TaxfreeProducts))
                objTaxfreeProducts = objXmlSerializer.Deserialize(objStreamReader)
                objStreamReader.Close()

                _taxfreeProducts = New TaxfreeProducts
                _taxfreeProducts = CType(objTaxfreeProducts, TaxfreeProducts)

                If Not _taxfreeProducts Is Nothing Then
                    lRetVal = FUNCTION_RETURN_SUCCESS
                End If
            End If
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Exception in LoadTaxFreeProductFile " & ex.Message)
        Finally
            'Tidy up. Free any used memory
            objTaxfreeProducts = Nothing
            ' Closing here too means an exception during deserialization does not leave the file
            ' open.
            If objStreamReader IsNot Nothing Then objStreamReader.Close()
            objStreamReader = Nothing
            fsFile = Nothing
        End Try

        Return lRetVal
    End Function

    ''' <summary>
    ''' Example: products "Shoes~Bags" with VAT "20" give codes "1" and "2"; Bags keeps an empty VAT
    ''' rate, and VAT values beyond the product count are ignored. Both lists must be non-empty, or
    ''' nothing is written.
    ''' </summary>
    Public Function SplitTaxfreeLists(productList As String, vatList As String) As Integer
        Dim lRetVal As Integer = FUNCTION_RETURN_FAILURE
        Dim strProducts() As String = {}
        Dim strVatValues() As String = {}
        Dim lstProducts As List(Of TaxfreeProduct) = New List(Of TaxfreeProduct)
        Dim objTaxfreeProducts As New TaxfreeProducts

        If productList Is Nothing OrElse productList = "" OrElse vatList Is Nothing OrElse vatList = "" Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null Value(s) passed", 0, New ErrorInfo)
        Else
            strProducts = productList.Split("~"c)
            strVatValues = vatList.Split("~"c)

            For i = 0 To strProducts.Count - 1
                Dim objTaxfreeProduct As New TaxfreeProduct
                ' Codes are 1-based list positions, so ValidateProductCode later matches "1", "2"
                ' and so on.
                objTaxfreeProduct.Code = CStr(i + 1)
                objTaxfreeProduct.Name = strProducts(i)
                If strVatValues.Count > i Then
                    objTaxfreeProduct.VatRate = strVatValues(i)
                End If
                lstProducts.Add(objTaxfreeProduct)
            Next

            objTaxfreeProducts.Products = lstProducts
            If WriteProductsList(objTaxfreeProducts) = FUNCTION_RETURN_SUCCESS Then
                lRetVal = FUNCTION_RETURN_SUCCESS
            End If
        End If

        Return lRetVal
    End Function

    ''' <summary>
    ''' Serializes the table over any existing file at the shared path; returns 0 on success, or 1
    ''' with the exception logged.
    ''' </summary>
    Private Function WriteProductsList(products As TaxfreeProducts) As Integer
        Dim lRetVal As Integer = FUNCTION_RETURN_FAILURE
        Dim writer As System.IO.StreamWriter
        Dim strFileName = ""
        Dim fsFile As New Zenvito.Library.Common.FileSystem()

        Try
            strFileName = TextUtils.Concatenate(Zenvito.Library.Common.FileSystem.ParsePath(_session.Parameters.strConfigFileLocation), _taxfreeProductFileName)
            writer = New System.IO.StreamWriter(strFileName)
            Dim serializer As New System.Xml.Serialization.XmlSerializer(products.GetType())
            serializer.Serialize(writer, products)
            writer.Close()
            lRetVal = FUNCTION_RETURN_SUCCESS

        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Exception, "Exception in WriteProductsList " & ex.Message)
        Finally
            If writer IsNot Nothing Then writer.Close()
        End Try
        Return lRetVal
    End Function

    ''' <summary>
    ''' Never returns Nothing, falling back to a new ErrorInfo.
    ''' </summary>
    Public ReadOnly Property ErrorInformation() As ErrorInfo
        Get
            If _errorInfo Is Nothing Then
                Return (New ErrorInfo)
            Else
                Return _errorInfo.GetCopy
            End If
        End Get
    End Property

    Public Property Session() As PRClientSession
        Get
            Return _session
        End Get
        Set
            _session = Value
        End Set
    End Property

    Public ReadOnly Property ProductDescription() As String
        Get
            Return _productDescription
        End Get
    End Property

    Public ReadOnly Property VatRate() As String
        Get
            Return _vatRate
        End Get
    End Property
End Class

''' <summary>
''' Root object that the XmlSerializer reads and writes; Products is Nothing until it is set or
''' deserialized.
''' </summary>
Public Class TaxfreeProducts
    Private taxfreeProducts As List(Of TaxfreeProduct)

    Public Property Products() As List(Of TaxfreeProduct)
        Get
            Return taxfreeProducts
        End Get
        Set(ByVal value As List(Of TaxfreeProduct))
            taxfreeProducts = value
        End Set
    End Property
End Class

Public Class TaxfreeProduct
    ''' <summary>
    ''' Fields default to empty strings, so a product built without a VAT rate keeps "" there.
    ''' </summary>
    Private productCodeField As String = ""
    Private productNameField As String = ""
    Private productVatRateField As String = ""

    Public Property Code() As String
        Get
            Return productCodeField
        End Get
        Set(ByVal value As String)
            productCodeField = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return productNameField
        End Get
        Set(ByVal value As String)
            productNameField = value
        End Set
    End Property

    Public Property VatRate() As String
        Get
            Return productVatRateField
        End Get
        Set(ByVal value As String)
            productVatRateField = value
        End Set
    End Property

End Class
