''' <summary>
''' Parses a fuel allowed-products list into an array, lets product codes be swapped, and rebuilds
''' the list. Results and errors are kept in fields rather than thrown.
''' </summary>
Friend Class TPrFuelAllowedProducts
    Private m_strErrorMessage As String = ""
    Private m_lErrorCode As Long
    Private m_lProductCount As Long
    Private m_stProducts() As PRODUCTINFO
    Private m_strProductInfo As String

    ''' <summary>
    ''' Each product is five fields. The first four end in Chr(28) and the fifth ends in Chr(30).
    ''' For example, "01",28,"Diesel",28,"0001",28,"7",28,"005",30 yields one product.
    ''' </summary>
    Public Function BreakoutProducts(ByVal strProductInfo As String) As Long
        'Purpose : Transfers an Allowed Products List into the product array
        '        : Terminals always return product code, description, price and EC data fields
        '        : EC percent tolerance - used by the EC transaction
        '        : Passed -> The "product info" from a transaction response
        '        : Returns -> 0 = OK  1 = Error    
        Dim lRetCode As Long
        Dim lLen As Long
        Dim lStartPos As Long
        Dim strField As String = ""

        Try
            lRetCode = 1

            lLen = Len(strProductInfo)

            ' One product needs five terminators even if every field is empty. On this path the
            ' previous products and count are left as they were.
            If lLen < 5 Then

                m_strErrorMessage = "Product list length is invalid"
                m_lErrorCode = ERRNO_PETROLPRODINFO_INVALIDLISTLEN

            Else

                lStartPos = 1

                m_lProductCount = 0

                Dim bEndOfList As Boolean
                bEndOfList = False

                Do While lStartPos <= lLen And Not bEndOfList
                    ' ReDim Preserve grows the array by one slot on each pass. A successful parse
                    ' ends with an upper bound of m_lProductCount - 1.
                    ReDim Preserve m_stProducts(m_lProductCount)
                    If ExtractProductField(strProductInfo, lStartPos, 28, strField) = 1 Then
                        bEndOfList = True

                    Else
                        m_stProducts(m_lProductCount).strProductCode = strField

                        If ExtractProductField(strProductInfo, lStartPos, 28, strField) = 1 Then
                            bEndOfList = True

                        Else
                            m_stProducts(m_lProductCount).strDescription = strField

                            If ExtractProductField(strProductInfo, lStartPos, 28, strField) = 1 Then
                                bEndOfList = True

                            Else
                                m_stProducts(m_lProductCount).strPriceLookup = strField

                                If ExtractProductField(strProductInfo, lStartPos, 28, strField) = 1 Then
                                    bEndOfList = True

                                Else
                                    m_stProducts(m_lProductCount).lDataFields = Zenvito.Library.Common.TextUtils.ConvertToInt(strField)


                                    ' Chr(30) ends the product record, not only the field.
                                    If ExtractProductField(strProductInfo, lStartPos, 30, strField) = 1 Then
                                        bEndOfList = True

                                    Else
                                        m_stProducts(m_lProductCount).strPercentTolerance = strField

                                    End If

                                End If
                            End If
                        End If
                    End If

                    ' The count rises only after all five fields are read, so lProductCount counts
                    ' complete products only.
                    If Not bEndOfList Then m_lProductCount = m_lProductCount + 1
                Loop

                ' A missing terminator anywhere, including text after the last Chr(30), fails the
                ' whole call. Products read before that point stay in the array.
                If bEndOfList Then

                    m_strErrorMessage = "Product information string value is invalid"
                    m_lErrorCode = ERRNO_FUEL_PRODUCTINFO

                Else
                    lRetCode = 0

                End If

            End If

        Catch ex As Exception

            ' Any exception returns 1 with code 30000.
            m_strErrorMessage = "TPrFuelAllowedProducts.BreakOutProducts() Failed - " & ex.Message

            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            lRetCode = 1

        End Try

        BreakoutProducts = lRetCode

    End Function

    Public Sub SubstituteProductCode(ByVal strFindCode As String, _
                                     ByVal strNewCode As String)
        'Purpose : Use the new code instead of m_stAllowedProducts(X).strProductCode
        '        : when creating the t_codes data list in Perms105
        '        :   "6% fuel discount"      -> m_stAllowedProducts(X).strProductCode = "FD"
        '        :   "5 PPG fuel discount"   -> m_stAllowedProducts(X).strProductCode = "DF"
        '        :   "Pay at Pump"           -> m_stAllowedProducts(X).strProductCode = "PP"

        Try
            Dim lLoop As Long

            For lLoop = 0 To m_lProductCount

                If m_stProducts(lLoop).strProductCode = strFindCode Then
                    ' bSubstituted stops a code from being replaced twice. Calling ("A","B") and
                    ' then ("B","C") leaves "B". Every matching product is changed, not only the
                    ' first.
                    If m_stProducts(lLoop).bSubstituted = False Then
                        m_stProducts(lLoop).strProductCode = strNewCode
                        m_stProducts(lLoop).bSubstituted = True
                    End If
                End If

            Next lLoop

        Catch ex As Exception

        End Try

    End Sub


    Public Function BuildProductInfo() As Long
        'Purpose : Consolidates the allowed products into their original home
        '        : m_strProductInfo. This is required after SubstituteProductCode() is called to replace
        '        : <EOT> characters within the .strProductCode data items
        Dim lRetCode As Long

        Try
            lRetCode = 1

            ' The string is reset so repeated builds do not append to the last result.
            m_strProductInfo = ""

            Dim lLoop As Long

            ' Only complete products are written, in the same separator layout BreakoutProducts
            ' reads. bSubstituted is not written, so it is lost on a round trip.
            For lLoop = 0 To m_lProductCount - 1

                m_strProductInfo = m_strProductInfo & m_stProducts(lLoop).strProductCode & Chr(28) & _
                                   m_stProducts(lLoop).strDescription & Chr(28) & _
                                   m_stProducts(lLoop).strPriceLookup & Chr(28) & _
                                   CStr(m_stProducts(lLoop).lDataFields) & Chr(28) & _
                                   m_stProducts(lLoop).strPercentTolerance & Chr(30)

            Next lLoop


            lRetCode = 0

        Catch ex As Exception

            m_strErrorMessage = "PRClientPetrolProductInfo.BuildProductInfo() Failed - " & ex.Message

            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            lRetCode = 1

        End Try

        BuildProductInfo = lRetCode

    End Function

    Public Function GetProductCode(lProductIndex As Long) As String
        'Purpose : Returns the product code referenced by the lProductIndex
        On Error GoTo L0

        ' If the index is out of range or nothing was parsed, the error jump leaves the result as
        ' Nothing.
        GetProductCode = m_stProducts(lProductIndex).strProductCode
L0:
    End Function

    ''' <summary>
    ''' lStartPosition is 1-based and ByRef. It ends just past the terminator, so consecutive calls
    ''' walk the list. For example, "A",28,"B" from position 1 gives "A" and leaves position 3.
    ''' </summary>
    Private Function ExtractProductField(ByVal strProductList As String, _
                                        ByRef lStartPosition As Long, _
                                        ByVal lTerminateChar As Long, _
                                        ByRef strField As String) As Long
        'Purpose : Extracts the next field, up to the terminating character, from the product list
        '        : Returns -> 0 = field found  1 = terminating character not found
        'Called By :    BreakoutProducts()
        Dim lRetCode As Long = 1

        Try
            Dim lLen As Long = Len(strProductList)
            Dim bFound As Boolean = False

            ' The field is cleared so a failed call does not return the previous field. On failure
            ' it holds the remaining text and the position is past the end.
            strField = ""

            Do While lStartPosition <= lLen And Not bFound

                If Mid(strProductList, lStartPosition, 1) <> Chr(lTerminateChar) Then

                    strField = strField & Mid(strProductList, lStartPosition, 1)

                Else

                    bFound = True

                End If

                lStartPosition = lStartPosition + 1
            Loop

            If bFound Then lRetCode = 0

        Catch ex As Exception

        End Try

        Return lRetCode

    End Function

    Public ReadOnly Property strErrorMessage As String
        Get
            strErrorMessage = m_strErrorMessage
        End Get
    End Property

    Public ReadOnly Property lErrorCode As Long
        Get
            lErrorCode = m_lErrorCode
        End Get
    End Property

    Public ReadOnly Property lProductCount As Long
        Get
            lProductCount = m_lProductCount
        End Get
    End Property

    Public ReadOnly Property strProductInfo As String
        Get
            strProductInfo = m_strProductInfo
        End Get
    End Property

    Private Structure PRODUCTINFO
        'Purpose : Defines the structure of the Allowed Products List
        Dim strProductCode As String                 'Product Code from the Allowed Products List
        Dim strDescription As String                 'Product Description from the Allowed Products List
        Dim strPriceLookup As String                 'Terminal Config. from the Allowed Products List (4 digit)
        Dim lDataFields As Long                      'These are the Data Fields that are Allowed for the Product
        Dim strPercentTolerance As String            'EC % Tolerance data (3 digit)
        ''' <summary>
        ''' New array slots start False, so every parsed product starts unsubstituted.
        ''' </summary>
        Dim bSubstituted As Boolean                  'TRUE = This product code has been substituted for PP/FD/DF
    End Structure

End Class
