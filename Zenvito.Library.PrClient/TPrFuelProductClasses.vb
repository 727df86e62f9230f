' Splits a fuel product list string into per-product records, lets callers replace product codes,
' and reassembles the string in the same layout: four fields per product, with char 28 after each
' of the first three and char 30 after the fourth. Callers run BreakoutProductInfo first, since
' every other member of TPrFuelProductInfo works on the array and count it fills, and then
' BuildProductInfo to refresh strProductInfo. TPrFuelProductMap loads pairs of product codes from
' an XML file and looks them up in either direction. Both classes report failure by returning 1
' and setting the error message and code properties rather than throwing.
Imports System.Xml

Friend Class TPrFuelProductInfo

    ''' <summary>
    ''' One product's four fields, held as raw text in the order they appear; strDiscount receives
    ''' the fourth field of each product.
    ''' </summary>
    Private Structure PRODUCTINFO
        Dim strProductCode As String
        Dim strValue As String
        Dim strQuantity As String
        Dim strDiscount As String
    End Structure

    ''' <summary>
    ''' Only failures set these; a later success does not clear them, so read them only after a
    ''' nonzero return.
    ''' </summary>
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Long
    ''' <summary>
    ''' Sized by ReDim Preserve during parsing; entries 0 to m_lProductCount - 1 are the complete
    ''' products.
    ''' </summary>
    Private m_stProducts() As PRODUCTINFO
    Private m_lProductCount As Long
    ''' <summary>
    ''' Set only by BuildProductInfo; parsing does not fill it.
    ''' </summary>
    Private m_strProductInfo As String = ""

    ''' <summary>
    ''' Extract all the fields from the product information string.
    ''' </summary>
    ''' <param name="strProductInfo">Format: &lt;Code&gt;28&lt;Value&gt;28&lt;Quantity&gt;28&lt;NetValue&gt;30&lt;Code&gt;28&lt;Value&gt;28&lt;Quantity&gt;28&lt;NetValue&gt;30</param>
    ''' <returns>0 = Success</returns>
    Public Function BreakoutProductInfo(ByVal strProductInfo As String) As Long

        Dim lReturn As Long
        Dim lLength As Long
        Dim lIndex As Long
        Const PRODUCT_TERMINATOR As Long = 30
        Const FIELD_TERMINATOR As Long = 28
        Dim strField As String = ""
        Dim bEndProcess As Boolean

        Try

            lReturn = 1

            lLength = Len(strProductInfo)

            'basic length test
            If lLength < 4 Then
                ' The shortest valid product is four empty fields, three char 28 and one char 30,
                ' which is exactly four characters.
                m_strErrorMessage = "Product list length is invalid"
                m_lErrorCode = ERRNO_PETROLPRODINFO_INVALIDLISTLEN
                Return 1
            End If

            ' Mid uses 1-based positions, and ExtractProductField advances lIndex past each
            ' terminator it consumes.
            lIndex = 1
            m_lProductCount = 0
            bEndProcess = False

            ' Example: "A",28,"100",28,"2",28,"0",30 is 10 characters; the four calls leave lIndex
            ' at 3, 7, 9 and 11, so the loop ends with one product and returns 0.
            Do While (lIndex <= lLength) And bEndProcess = False

                ' Grows the array to hold the current slot; if parsing stops partway, the partly
                ' filled slot stays but is not counted.
                ReDim Preserve m_stProducts(m_lProductCount)

                'code
                If ExtractProductField(strProductInfo, lIndex, FIELD_TERMINATOR, strField) = 1 Then
                    bEndProcess = True
                Else
                    m_stProducts(m_lProductCount).strProductCode = strField

                    'value
                    If ExtractProductField(strProductInfo, lIndex, FIELD_TERMINATOR, strField) = 1 Then
                        bEndProcess = True
                    Else
                        m_stProducts(m_lProductCount).strValue = strField

                        'quantity
                        If ExtractProductField(strProductInfo, lIndex, FIELD_TERMINATOR, strField) = 1 Then
                            bEndProcess = True
                        Else
                            m_stProducts(m_lProductCount).strQuantity = strField

                            ' discount
                            If ExtractProductField(strProductInfo, lIndex, PRODUCT_TERMINATOR, strField) = 1 Then
                                bEndProcess = True
                            Else
                                m_stProducts(m_lProductCount).strDiscount = strField
                            End If
                        End If
                    End If
                End If

                ' The count advances only when all four fields were read.
                If bEndProcess = False Then
                    m_lProductCount = m_lProductCount + 1
                End If
            Loop

            ' A stop means the string ended before some terminator, so a last product without its
            ' closing char 30 fails the whole call.
            If bEndProcess Then
                m_strErrorMessage = "Product information string value is invalid"
                m_lErrorCode = ERRNO_FUEL_PRODUCTINFO
            Else
                lReturn = 0
            End If

        Catch ex As Exception
            m_strErrorMessage = "PRClientPetrolProductInfo.BreakOutProducts() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1
        End Try

        Return lReturn

    End Function


    ''' <summary>
    ''' Extract a single product field from the product information string.
    ''' </summary>
    ''' <param name="strProductList">Format: &lt;Code&gt;lTerminateChar&lt;Value&gt;lTerminateChar&lt;Quantity&gt;lTerminateChar&lt;NetValue&gt;lTerminateChar</param>
    ''' <param name="lStartPosition">The start position of the field is passed and the start of the netxt field is returned</param>
    ''' <param name="lTerminateChar">Termination character</param>
    ''' <returns>0 = Success</returns>
    Private Function ExtractProductField(ByVal strProductList As String, ByRef lStartPosition As Long,
                                         ByVal lTerminateChar As Long, ByRef strField As String) As Long
        ' Stays 1 unless the terminator is found.
        Dim lReturn As Long = 1

        Try
            Dim lLength As Long
            Dim bEndProcess As Boolean

            lLength = Len(strProductList)
            bEndProcess = False
            strField = ""
            ' Collects characters one at a time until the terminator or the end of the string.
            Do While (lStartPosition <= lLength) And bEndProcess = False

                ' Only the requested terminator ends the field; any other character, including the
                ' other terminator, is copied into the field.
                If Mid(strProductList, lStartPosition, 1) <> Chr(CShort(lTerminateChar)) Then
                    strField = strField + Mid(strProductList, lStartPosition, 1)
                Else
                    bEndProcess = True
                End If

                ' Advanced on the terminator too, so the caller's next call starts just after it.
                lStartPosition = lStartPosition + 1

            Loop

            ' Reaching the end without a terminator returns 1, even though strField keeps whatever
            ' characters were collected.
            If bEndProcess Then
                lReturn = 0
            End If
        Catch ex As Exception

        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Replaces the code in every stored product whose code equals strFindCode; exceptions are
    ''' swallowed, and replacements already made stay.
    ''' </summary>
    Public Sub SubstituteProductCode(ByVal strFindCode As String, ByVal strNewCode As String)
        Try
            For lIndex As Long = 0 To m_lProductCount
                If m_stProducts(lIndex).strProductCode = strFindCode Then
                    m_stProducts(lIndex).strProductCode = strNewCode
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Unlike the overload above, a bad index is logged through Common.ApplicationLog rather than
    ''' silently ignored.
    ''' </summary>
    Public Sub SubstituteProductCode(ByVal productInfoIndex As Long, ByVal strNewCode As String)

        Try

            m_stProducts(productInfoIndex).strProductCode = strNewCode

        Catch ex As Exception
            Common.ApplicationLog.LogException(ex, 0, New Common.ErrorInfo(), -1)
        End Try

    End Sub

    ''' <summary>
    ''' An invalid index raises an exception inside, which is caught, so "" comes back.
    ''' </summary>
    Public Function GetProductCode(ByVal lIndex As Long) As String

        Dim strReturnCode As String = ""

        Try
            strReturnCode = m_stProducts(lIndex).strProductCode
        Catch ex As Exception

        End Try

        Return strReturnCode

    End Function

    ''' <summary>
    ''' Writes the same layout that BreakoutProductInfo reads, so parsing, substituting codes, then
    ''' building gives the list with only the codes changed; with zero products the result is "" and
    ''' still returns 0.
    ''' </summary>
    Public Function BuildProductInfo() As Long

        Dim lReturn As Long
        Dim lProductIndex As Long = 0

        Try
            lReturn = 1
            m_strProductInfo = ""

            For lProductIndex = 0 To m_lProductCount - 1
                m_strProductInfo = m_strProductInfo & m_stProducts(lProductIndex).strProductCode & Chr(28) & m_stProducts(lProductIndex).strValue & Chr(28) &
                                    m_stProducts(lProductIndex).strQuantity & Chr(28) & m_stProducts(lProductIndex).strDiscount & Chr(30)
            Next

            lReturn = 0
        Catch ex As Exception
            m_strErrorMessage = "PRClientPetrolProductInfo.BuildProductInfo() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1
        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Sums the value fields through Common.TextUtils.ConvertToInt; lReturn is assigned only after
    ''' the loop, so any exception gives 0 rather than a partial sum.
    ''' </summary>
    Public Function GetTotalValue() As Long

        Dim lReturn As Long

        Try
            lReturn = 0
            Dim lTotalValue As Long = 0

            For lIndex As Long = 0 To m_lProductCount - 1
                lTotalValue = lTotalValue + Common.TextUtils.ConvertToInt(m_stProducts(lIndex).strValue)
            Next

            lReturn = lTotalValue
        Catch ex As Exception

        End Try

        Return lReturn

    End Function


    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Long
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property lProductCount() As Long
        Get
            lProductCount = m_lProductCount
        End Get
    End Property

    Public ReadOnly Property strProductInfo() As String
        Get
            strProductInfo = m_strProductInfo
        End Get
    End Property

End Class

''' <summary>
''' Maps Zenvito product codes to third-party codes, loaded from FuelProductMap.xml.
''' </summary>
Friend Class TPrFuelProductMap

    ''' <summary>
    ''' One pair from a record: field 0 is the Zenvito code and field 1 is the third-party code.
    ''' </summary>
    Private Structure PRODUCT_MAPPING
        Dim strZenvitoCode As String
        Dim strThirdPartyCode As String
    End Structure

    Private m_strErrorMessage As String
    Private m_lErrorCode As Long
    Private m_stMapping() As PRODUCT_MAPPING
    ''' <summary>
    ''' Number of loaded pairs; m_stMapping holds exactly this many entries.
    ''' </summary>
    Private m_lMappingCount As Long

    Private Const FILENAME_PRODUCTMAP As String = "FuelProductMap.xml"
    Private Const SECTION_MAP As String = "MAPPING"

    ''' <summary>
    ''' Returns 0 when the file is absent, leaving any previously loaded mappings and count
    ''' untouched.
    ''' </summary>
    Public Function ReadConfiguration(ByVal strConfigFileLocation As String) As Long

        Dim lReturn As Long
        Dim configReader As XmlReader = Nothing
        Dim configReaderSettings As New XmlReaderSettings
        Dim inputData As String
        Dim csvRecord As Common.CSVRecord
        Dim fields() As String = {""}
        Dim numFields As Short

        Try
            lReturn = 1

            strConfigFileLocation = Common.FileSystem.ParsePath(strConfigFileLocation)

            If New Common.FileSystem().DoesFileExist(strConfigFileLocation & FILENAME_PRODUCTMAP) Then
                configReaderSettings.IgnoreWhitespace = True
                configReader = XmlReader.Create(strConfigFileLocation & FILENAME_PRODUCTMAP, configReaderSettings)
                ' Read moves to the first node, then ReadStartElement requires the root element to
                ' be MAPPING; any other root throws and the call returns 1.
                configReader.Read()
                configReader.ReadStartElement(SECTION_MAP)

                ' Restarted from zero on each load; ReDim Preserve below resizes the array to the
                ' new count.
                m_lMappingCount = 0
                csvRecord = New Common.CSVRecord

                Do
                    ' ReadElementString throws when the reader is not on a start tag, such as at
                    ' the closing MAPPING tag, and that exception is what ends the loop; a
                    ' malformed child ends it the same way, keeping the mappings read so far.
                    Try
                        'read the next mapping
                        inputData = configReader.ReadElementString()

                        ' Records that fail to parse or have fewer than two fields are skipped
                        ' without any error. Field 0 is the Zenvito code and field 1 is the
                        ' third-party code.
                        If (csvRecord.BreakOutFields(fields, numFields, inputData) = 0) And (numFields >= 2) Then
                            'mapping read OK
                            ReDim Preserve m_stMapping(m_lMappingCount)
                            m_stMapping(m_lMappingCount).strZenvitoCode = fields(0)
                            m_stMapping(m_lMappingCount).strThirdPartyCode = fields(1)
                            m_lMappingCount += 1
                        End If
                    Catch ex As Exception
                        Exit Do
                    End Try
                Loop

                ' Set to Nothing after closing so the Finally block does not close it again; the
                ' Finally block still closes the reader when an exception skips this.
                configReader.Close()
                configReader = Nothing
            End If

            lReturn = 0
        Catch ex As Exception
            m_strErrorMessage = "TPrFuelProductMap.ReadConfiguration() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            lReturn = 1
        Finally
            If configReader IsNot Nothing Then configReader.Close()
        End Try

        Return lReturn

    End Function

    ''' <summary>
    ''' Reverse lookup from a third-party code to a Zenvito code; both sides pass through
    ''' ConvertToInt, so codes are matched as converted integers, not as text. The first match wins,
    ''' and no match or no loaded data gives "".
    ''' </summary>
    Public Function GetMapping(ByVal strThirdPartyCode As String) As String

        Dim strMap As String

        Try
            strMap = ""

            For mapIndex As Long = 0 To m_lMappingCount - 1
                If Common.TextUtils.ConvertToInt(m_stMapping(mapIndex).strThirdPartyCode) = Common.TextUtils.ConvertToInt(strThirdPartyCode) Then
                    strMap = m_stMapping(mapIndex).strZenvitoCode
                    Exit For
                End If
            Next
        Catch ex As Exception
            strMap = ""
        End Try

        Return strMap

    End Function

    ''' <summary>
    ''' Exact string comparison, unlike GetMapping; the first matching pair wins, and "" means no
    ''' match or nothing loaded.
    ''' </summary>
    Public Function GetThirdPartyProductCode(ByVal strZenvitoCode As String) As String

        Dim strMap As String

        Try
            strMap = ""

            For mapIndex As Long = 0 To m_lMappingCount - 1
                If m_stMapping(mapIndex).strZenvitoCode = strZenvitoCode Then
                    strMap = m_stMapping(mapIndex).strThirdPartyCode
                    Exit For
                End If
            Next
        Catch ex As Exception
            strMap = ""
        End Try

        Return strMap

    End Function

    Public ReadOnly Property strErrorMessage() As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode() As Long
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property lMappingCount() As Long
        Get
            lMappingCount = m_lMappingCount
        End Get
    End Property

End Class
