Imports Zenvito.Library.Common

''' -----------------------------------------------------------------------------
''' Project	: Zenvito.Library.PrClient
''' Class	: PRClientPetrolProductInfo
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class provides the facilities to process the extraction off available 
''' petrol products.  The petrol products are broken out from the TrackData when
''' provided by a fuel swipe card. When entering a transaction with fuel products,
''' this class also provided the mechanism to extract the required product
''' details from the product information string.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public Class PRClientPetrolProductInfo
    Private Const RET_SUCCESS As Integer = 0
    Private Const RET_FAILURE As Integer = 1
#Region " PRIVATE CLASS VARIABLES "

    Private m_strErrorMessage As String
    Private m_lErrorCode As Integer

    Private m_strProductCode As String
    Private m_strDescription As String
    Private m_strPriceLookupValue As String
    Private m_strPercentTolerance As String
    Private m_lLitres As Integer
    Private m_lQuantity As Integer
    Private m_lAmount As Integer
    Private m_lProductCount As Integer
    Private m_strProductInfo As String

    ''' <summary>
    ''' Filled by BreakOutProducts and indexed from 0. The public methods take product indexes from
    ''' 1 to lProductCount.
    ''' </summary>
    Private m_stProducts() As PRPETROLPRODUCTINFO_PRODUCTINFO
    Private _session As PRClientSession


#End Region

#Region " CONSTRUCTOR "

    Public Sub New()
        m_strErrorMessage = ""

        m_strProductCode = ""
        m_strDescription = ""
        m_strPriceLookupValue = ""
        m_strPercentTolerance = ""
        m_lLitres = 0
        m_lAmount = 0

        m_strProductInfo = ""
    End Sub

#End Region

#Region " PRIVATE STRUCTURES "


    ''' <summary>
    ''' Product lists fill the code, description, price lookup, data fields and tolerance.
    ''' Sold-product lists fill only the code, amount and litres.
    ''' </summary>
    Private Structure PRPETROLPRODUCTINFO_PRODUCTINFO
        Dim strProductCode As String
        Dim strDescription As String
        Dim strPriceLookup As String
        Dim lDataFields As Integer
        Dim strPercentTolerance As String

        Dim lLitres As Integer
        Dim lAmount As Integer
    End Structure

#End Region

#Region " PUBLIC ENUMERATORS "


    ''' <summary>
    ''' These values select a field. They are not the bit values stored in lDataFields, which are 1,
    ''' 2 and 4.
    ''' </summary>
    Public Enum PRPETROLPRODUCTINFO_DATAFIELDS
        PRPETROLPRODUCTINFO_DF_LITRES = 0
        PRPETROLPRODUCTINFO_DF_QUANTITY = 1
        PRPETROLPRODUCTINFO_DF_VALUE = 2
    End Enum

#End Region

#Region " PUBLIC CLASS METHODS "

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Break out the product list information (from a swiped fuel card or product 
    ''' information from the motor trade PayRouter) and retrieve all the individual
    ''' fuel product details, loading them into an array.  For swiped fuel cards, the
    ''' product information is extracted from the track2 data. For other fuel transactions,
    ''' the product information is provided by consulting the motor trade PayRouter.
    ''' </summary>
    ''' <param name="strProductList"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function BreakOutProducts(ByVal strProductList As String, Optional ByVal bSoldProducts As Boolean = False) As Integer
        Dim lLength As Integer
        Dim lPosition As Integer

        Try

            BreakOutProducts = RET_FAILURE

            '' Get the product list length
            lLength = VB6Wrapper.Len(strProductList)

            ' the product list must be at least 5 characters long
            If lLength < 5 Then
                m_strErrorMessage = "Product list length is invalid"
                m_lErrorCode = ERRNO_PETROLPRODINFO_INVALIDLISTLEN
                Return RET_FAILURE
            End If


            ' Positions are 1-based for Mid. Every pass reads at least one character, so the loop
            ' always ends. A trailing RS adds no empty record, and a last record without an RS is
            ' still kept with whatever fields it has.
            lPosition = 1
            m_lProductCount = 0
            Do While (lPosition <= lLength)
                ReDim Preserve m_stProducts(0 To m_lProductCount)
                If Not bSoldProducts Then
                    ' In a product list each record holds four FS-terminated fields followed by a
                    ' tolerance ended by RS. For example, 005 FS Diesel FS 12 FS 5 FS 2 RS gives
                    ' code 005, description Diesel, price lookup 12, data fields 5 and tolerance
                    ' 2. A search for FS runs past an RS, so a record that is missing a separator
                    ' pulls fields from the next record.
                    m_stProducts(m_lProductCount).strProductCode = ExtractProductField(strProductList, lPosition, 28)            '' Retrieve the product code 
                    m_stProducts(m_lProductCount).strDescription = ExtractProductField(strProductList, lPosition, 28)           '' Retrieve the product description
                    m_stProducts(m_lProductCount).strPriceLookup = ExtractProductField(strProductList, lPosition, 28)          '' Retrieve the price lookup value
                    m_stProducts(m_lProductCount).lDataFields = TextUtils.ConvertToInt(ExtractProductField(strProductList, lPosition, 28))         '' Retrieve the data field requirements
                    m_stProducts(m_lProductCount).strPercentTolerance = ExtractProductField(strProductList, lPosition, 30)    '' Retrieve the percent tolerance 
                Else
                    ' The sold layout matches AddProductInfo: code, amount, litres or quantity,
                    ' then sign. The third field is stored as litres whatever it holds, and the
                    ' sign field is read and discarded.
                    m_stProducts(m_lProductCount).strProductCode = ExtractProductField(strProductList, lPosition, 28)   '' Retrieve the product code 
                    m_stProducts(m_lProductCount).lAmount = TextUtils.ConvertToInt(ExtractProductField(strProductList, lPosition, 28))         '' Retrieve the amount
                    m_stProducts(m_lProductCount).lLitres = TextUtils.ConvertToInt(ExtractProductField(strProductList, lPosition, 28))         '' Retrieve the number of litres
                    ExtractProductField(strProductList, lPosition, 30)
                End If
                m_lProductCount = m_lProductCount + 1
            Loop

            Return RET_SUCCESS

        Catch TheException As Exception

            m_strErrorMessage = "PRClientPetrolProductInfo.BreakOutProducts() Failed - " & TheException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return RET_FAILURE

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieve detailed information about a product in the product information array
    ''' </summary>
    ''' <param name="lProductIndex"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function GetProductInfo(ByVal lProductIndex As Integer) As Integer
        ' The index is 1-based, so index 1 reads m_stProducts(0).
        GetProductInfo = RET_FAILURE

        Try

            '' Verify the index is within the range of permitted products
            If (lProductIndex < 1) Or (lProductIndex > m_lProductCount) Then
                m_strErrorMessage = "Product index value is invalid"
                m_lErrorCode = ERRNO_PETROLPRODINFO_INVALIDPRODUCTINDEX
                Return RET_FAILURE
            End If

            '' Retrieve the product details for the selected product index
            m_strProductCode = m_stProducts(lProductIndex - 1).strProductCode
            m_strDescription = m_stProducts(lProductIndex - 1).strDescription
            m_strPriceLookupValue = m_stProducts(lProductIndex - 1).strPriceLookup
            m_strPercentTolerance = m_stProducts(lProductIndex - 1).strPercentTolerance
            m_lAmount = m_stProducts(lProductIndex - 1).lAmount
            m_lLitres = m_stProducts(lProductIndex - 1).lLitres

            Return RET_SUCCESS

        Catch TheException As Exception

            m_strErrorMessage = "PRClientPetrolProductInfo.GetProductInfo() Failed - " & TheException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Return RET_FAILURE

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Retrieve the requirement for the specified data field for the given product
    ''' </summary>
    ''' <param name="lDataField"></param>
    ''' <param name="lProductIndex"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Function DataFieldRequirement(ByVal lDataField As PRPETROLPRODUCTINFO_DATAFIELDS, ByVal lProductIndex As Integer) As Boolean
        ' lDataFields is a bit mask where 1 means litres, 2 quantity and 4 value. For example, 5
        ' requires litres and value but not quantity. An invalid index or any exception returns
        ' False.
        Try

            DataFieldRequirement = False

            '' Verify the index is within the range of permitted products
            If (lProductIndex < 1) Or (lProductIndex > m_lProductCount) Then
                m_strErrorMessage = "Product index value is invalid"
                m_lErrorCode = ERRNO_PETROLPRODINFO_INVALIDPRODUCTINDEX
                Return False
            End If

            '' Retrieve the data field content
            Select Case lDataField
                Case PRPETROLPRODUCTINFO_DATAFIELDS.PRPETROLPRODUCTINFO_DF_LITRES
                    DataFieldRequirement = ((m_stProducts(lProductIndex - 1).lDataFields And 1) <> 0)
                Case PRPETROLPRODUCTINFO_DATAFIELDS.PRPETROLPRODUCTINFO_DF_QUANTITY
                    DataFieldRequirement = ((m_stProducts(lProductIndex - 1).lDataFields And 2) <> 0)
                Case PRPETROLPRODUCTINFO_DATAFIELDS.PRPETROLPRODUCTINFO_DF_VALUE
                    DataFieldRequirement = ((m_stProducts(lProductIndex - 1).lDataFields And 4) <> 0)
                Case Else
                    DataFieldRequirement = False
            End Select

        Catch TheException As Exception

        End Try

    End Function

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Initialise the PayRouter formatted string 
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub InitProductInfo()
        ' This must be called before building a new list, because AddProductInfo only appends.
        m_strProductInfo = ""
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Add another entry to the PayRouter formatted string 
    ''' </summary>
    ''' <param name="strProductCode"></param>
    ''' <param name="strAmount"></param>
    ''' <param name="strLitres"></param>
    ''' <param name="lQuantity"></param>
    ''' <param name="bNegativeAmount"></param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub AddProductInfo(ByVal strProductCode As String, ByVal strAmount As String, ByVal strLitres As String, ByVal lQuantity As Integer, ByVal bNegativeAmount As Boolean)
        ''''''Add the product code
        m_strProductInfo = m_strProductInfo & strProductCode & VB6Wrapper.Chr(28)

        ''''''Add the the price 
        m_strProductInfo = m_strProductInfo & strAmount & VB6Wrapper.Chr(28)

        ''''''Add the litres if specified, otherwise add the quantity
        If VB6Wrapper.Len(strLitres) > 0 Then
            ' A non-empty litres string fills the third field; otherwise the quantity goes there.
            ' The sign is 1 for a negative amount and 0 otherwise. For example, code 005, amount
            ' 1500, no litres, quantity 2 and a negative amount append 005 FS 1500 FS 2 FS 1 RS.
            m_strProductInfo = m_strProductInfo & strLitres & VB6Wrapper.Chr(28)
        Else
            m_strProductInfo = m_strProductInfo & lQuantity & VB6Wrapper.Chr(28)
        End If

        ''''''Finally add the sign of the price
        m_strProductInfo = m_strProductInfo & VB6Wrapper.Iif(bNegativeAmount, "1", "0") & VB6Wrapper.Chr(30)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Extract a return field from the PayRouter received string.  The string 
    ''' contains a number of fields separated by ASCII 28 (Field separators).  
    ''' Repeating fields are terminated by ASCII 30.  The return value is built
    ''' until a terminator field is encountered.
    ''' </summary>
    ''' <param name="strProductList"></param>
    ''' <param name="lStartPosition"></param>
    ''' <param name="lTerminateChar"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Private Function ExtractProductField(ByVal strProductList As String, ByRef lStartPosition As Integer, ByVal lTerminateChar As Integer) As String
        ' Reads from lStartPosition up to the terminator and leaves lStartPosition just past it,
        ' so successive calls walk along the string. Only the given terminator ends the field, and
        ' other separators are copied into it. At the end of the string it returns whatever was
        ' gathered, which may be empty.
        Dim lLength As Integer
        Dim bSkipTerminator As Boolean
        Dim strField As String


        lLength = VB6Wrapper.Len(strProductList)
        bSkipTerminator = False
        strField = ""
        Do While lStartPosition <= lLength And bSkipTerminator = False
            If (VB6Wrapper.Mid(strProductList, lStartPosition, 1) = VB6Wrapper.Chr(CShort(lTerminateChar))) Then
                bSkipTerminator = True
            Else
                strField = strField & VB6Wrapper.Mid(strProductList, lStartPosition, 1)
            End If
            lStartPosition = lStartPosition + 1
        Loop

        ExtractProductField = strField

    End Function

#End Region

#Region " PUBLIC OBJECT PROPERTIES "

    ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    ReadOnly Property lErrorCode() As Integer
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    ReadOnly Property strProductCode() As String
        Get
            strProductCode = m_strProductCode
        End Get
    End Property

    ReadOnly Property strDescription() As String
        Get
            strDescription = m_strDescription
        End Get
    End Property

    ReadOnly Property strPriceLookupValue() As String
        Get
            strPriceLookupValue = m_strPriceLookupValue
        End Get
    End Property

    ReadOnly Property strPercentTolerance() As String
        Get
            strPercentTolerance = m_strPercentTolerance
        End Get
    End Property

    ''' <summary>
    ''' Returned as text through CStr.
    ''' </summary>
    ReadOnly Property lLitres() As String
        Get
            lLitres = CStr(m_lLitres)
        End Get
    End Property

    ReadOnly Property lQuantity() As Integer
        Get
            lQuantity = m_lQuantity
        End Get
    End Property

    ''' <summary>
    ''' Returned as text through CStr.
    ''' </summary>
    ReadOnly Property lAmount() As String
        Get
            lAmount = CStr(m_lAmount)
        End Get
    End Property

    ReadOnly Property lProductCount() As Integer
        Get
            lProductCount = m_lProductCount
        End Get
    End Property

    ReadOnly Property strProductInfo() As String
        Get
            strProductInfo = m_strProductInfo
        End Get
    End Property


#End Region

End Class
