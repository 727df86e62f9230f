''' <summary>
''' Parses and rebuilds a compact text spec of per-field flags for a merchant receipt and a customer
''' receipt, and exposes every setting as a read/write property. BreakOutReceiptInfo splits the spec
''' at the first = and hands each part present to its own Process routine. That routine pulls
''' colon-delimited fields off the part through ExtractField and sets that receipt's flags.
''' BuildReceiptInfo writes the same flags back out, so values changed through the properties can be
''' serialised again. Errors in parsing or building are caught and dropped, keeping whatever state
''' or partial string was reached.
''' </summary>
Friend Class TPRClientReceiptInfo
    ''' <summary>
    ''' Set by BreakOutReceiptInfo whenever the spec is non-empty, even if the merchant part itself
    ''' turns out empty.
    ''' </summary>
    Private m_bMerchantReceipt As Boolean
    Private m_bMerchPan As Boolean
    ''' <summary>
    ''' 0 after a reset, -1 when the P field carried no length (P alone or a two-character field
    ''' such as PL), otherwise the number read from the third character on, e.g. 16 from PL16.
    ''' </summary>
    Private m_lMerchPanLength As Integer
    ''' <summary>
    ''' Meaningful only when the PAN length is 0 or more; BuildReceiptInfo does not write it
    ''' otherwise.
    ''' </summary>
    Private m_bMerchPanLeft As Boolean
    Private m_bMerchIssueNo As Boolean
    Private m_bMerchExpiryDate As Boolean
    Private m_bMerchStartDate As Boolean
    Private m_bMerchGratuity As Boolean
    Private m_bMerchSignature As Boolean
    Private m_bMerchCustName As Boolean
    Private m_bMerchAuthSource As Boolean

    ''' <summary>
    ''' Set only when the spec contains =; it alone gates whether BuildReceiptInfo writes any
    ''' customer fields at all.
    ''' </summary>
    Private m_bCustomerReceipt As Boolean
    Private m_bCustPan As Boolean
    ''' <summary>
    ''' Same 0 / -1 / parsed-number convention as m_lMerchPanLength.
    ''' </summary>
    Private m_lCustPanLength As Integer
    Private m_bCustPanLeft As Boolean
    Private m_bCustIssueNo As Boolean
    Private m_bCustExpiryDate As Boolean
    Private m_bCustStartDate As Boolean
    Private m_bCustGratuity As Boolean
    Private m_bCustSignature As Boolean
    Private m_bCustCustName As Boolean
    Private m_bCustAuthSource As Boolean

    ''' <summary>
    ''' = divides the merchant part from the customer part; : divides fields within a part.
    ''' </summary>
    Const RECEIPT_SEPARATOR As String = "="
    Const FIELD_SEPARATOR As String = ":"

    ''' <summary>
    ''' Codes are matched on the upper-cased first character of each field, so pl16 reads the same
    ''' as PL16; a field whose first letter matches none of these is ignored.
    ''' </summary>
    Const ID_PAN As String = "P"
    Const ID_PANLEFT As String = "L"
    Const ID_PANRIGHT As String = "R"
    Const ID_ISSUENO As String = "I"
    Const ID_STARTDATE As String = "V"
    Const ID_EXPDATE As String = "E"
    Const ID_GRATUITY As String = "G"
    Const ID_SIGNATURE As String = "S"
    Const ID_CUSTNAME As String = "N"
    Const ID_AUTHSOURCE As String = "A"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An empty string clears only the two receipt switches; the per-field flags keep their
    ''' previous values until a part is parsed again.
    ''' </summary>
    Public Sub BreakOutReceiptInfo(ByVal strReceiptInfo As String)
        'Break string (or null) into a part or both parts pre/post receipt
        'seperator. Then Call functions to break out those components.
        'One part implies that other art not requested. If merchant part not
        'requested then expect merchant to be default to hidden in config
        Dim iSepPos As Short
        Dim strMerchInfo As String
        Dim strCustInfo As String

        strMerchInfo = ""
        strCustInfo = ""
        Try
            'first step is to determine if has any components
            'A zero length string implies no receipts are requested
            'a no receipt sep implies only merchant
            'else would expect merchant sep customer (unline that bit harsh)
            If VB6Wrapper.Len(strReceiptInfo) = 0 Then
                m_bMerchantReceipt = False
                m_bCustomerReceipt = False
            Else
                ' Only the first = splits; a later = stays inside the customer part, so in P=I=G
                ' the customer part is I=G, read as one field starting with I. A result of 0 means
                ' no separator.
                iSepPos = VB6Wrapper.Instr(strReceiptInfo, RECEIPT_SEPARATOR)
                If iSepPos = 0 Then
                    m_bMerchantReceipt = True
                    m_bCustomerReceipt = False
                    strMerchInfo = strReceiptInfo
                Else
                    m_bMerchantReceipt = True
                    m_bCustomerReceipt = True
                    ' For P:I=E the separator is at 4, so the merchant part is P:I (characters 1
                    ' to 3) and the customer part is E; =E gives an empty merchant part, which
                    ' still turns the merchant receipt on with all its flags false.
                    strMerchInfo = VB6Wrapper.Mid(strReceiptInfo, 1, iSepPos - 1)
                    strCustInfo = VB6Wrapper.Mid(strReceiptInfo, iSepPos + 1, -1)
                End If
                ' Each Process routine resets its own flags first, so only the parts present are
                ' refreshed; with no = the customer flags keep their earlier values.
                If m_bMerchantReceipt Then Call ProcessMerchantInfo(strMerchInfo)
                If m_bCustomerReceipt Then Call ProcessCustomerInfo(strCustInfo)
            End If
        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Pulls fields off its own copy of the part until ExtractField returns an empty string. A
    ''' repeated code just sets its flag again, and for P the last P field decides the length.
    ''' </summary>
    Private Sub ProcessMerchantInfo(ByVal strMerchInfo As String)
        Dim strField As String
        Dim bFinished As Boolean

        strField = ""
        Try
            ' Reset before parsing so codes missing from this part read as False and the PAN
            ' length as 0, not as leftovers from an earlier call.
            m_bMerchPan = False
            m_lMerchPanLength = 0
            m_bMerchPanLeft = False
            m_bMerchIssueNo = False
            m_bMerchExpiryDate = False
            m_bMerchStartDate = False
            m_bMerchGratuity = False
            m_bMerchSignature = False
            m_bMerchCustName = False
            m_bMerchAuthSource = False

            bFinished = False
            Do While Not bFinished
                strField = ExtractField(strMerchInfo)
                If VB6Wrapper.Len(strField) = 0 Then
                    bFinished = True
                Else
                    Select Case VB6Wrapper.UCase(VB6Wrapper.Mid(strField, 1, 1))
                        Case ID_PAN
                            'P, PL, PR, PL16, PR16
                            m_bMerchPan = True
                            'Find length an if is left or right pan
                            If VB6Wrapper.Len(strField) > 2 Then
                                ' PL16 is left and PR16 right; any second character other than L,
                                ' such as X in PX16, also counts as right.
                                If VB6Wrapper.UCase(VB6Wrapper.Mid(strField, 2, 1)) = ID_PANLEFT Then
                                    m_bMerchPanLeft = True
                                Else
                                    m_bMerchPanLeft = False
                                End If
                                ' Assigned from text, so PL16 gives 16; text that is not a number
                                ' raises an error that the Catch absorbs, ending the parse with
                                ' the flags set so far.
                                m_lMerchPanLength = VB6Wrapper.Mid(strField, 3, -1)
                            Else
                                ' P, PL or PR alone record -1, meaning no length; the left/right
                                ' flag is not touched, so it stays False from the reset or keeps
                                ' what an earlier P field in this part set.
                                m_lMerchPanLength = -1
                            End If
                        Case ID_ISSUENO
                            m_bMerchIssueNo = True
                        Case ID_STARTDATE
                            m_bMerchStartDate = True
                        Case ID_EXPDATE
                            m_bMerchExpiryDate = True
                        Case ID_GRATUITY
                            m_bMerchGratuity = True
                        Case ID_SIGNATURE
                            m_bMerchSignature = True
                        Case ID_CUSTNAME
                            m_bMerchCustName = True
                        Case ID_AUTHSOURCE
                            m_bMerchAuthSource = True
                    End Select
                End If
            Loop


        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors ProcessMerchantInfo for the customer flags; keep the two in step when codes change.
    ''' </summary>
    Private Sub ProcessCustomerInfo(ByVal strCustInfo As String)
        Dim strField As String
        Dim bFinished As Boolean

        strField = ""
        Try
            ' Same reset as the merchant part, applied only when the spec contains =.
            m_bCustPan = False
            m_lCustPanLength = 0
            m_bCustPanLeft = False
            m_bCustIssueNo = False
            m_bCustExpiryDate = False
            m_bCustStartDate = False
            m_bCustGratuity = False
            m_bCustSignature = False
            m_bCustCustName = False
            m_bCustAuthSource = False

            bFinished = False
            Do While Not bFinished
                strField = ExtractField(strCustInfo)
                If VB6Wrapper.Len(strField) = 0 Then
                    bFinished = True
                Else
                    Select Case VB6Wrapper.UCase(VB6Wrapper.Mid(strField, 1, 1))
                        Case ID_PAN
                            'P, PL, PR, PL16, PR16
                            m_bCustPan = True
                            'Find length an if is left or right pan
                            If VB6Wrapper.Len(strField) > 2 Then
                                If VB6Wrapper.UCase(VB6Wrapper.Mid(strField, 2, 1)) = ID_PANLEFT Then
                                    m_bCustPanLeft = True
                                Else
                                    m_bCustPanLeft = False
                                End If
                                ' As with the merchant part, PR4 gives a right-hand PAN of length
                                ' 4.
                                m_lCustPanLength = VB6Wrapper.Mid(strField, 3, -1)
                            Else
                                m_lCustPanLength = -1
                            End If
                        Case ID_ISSUENO
                            m_bCustIssueNo = True
                        Case ID_STARTDATE
                            m_bCustStartDate = True
                        Case ID_EXPDATE
                            m_bCustExpiryDate = True
                        Case ID_GRATUITY
                            m_bCustGratuity = True
                        Case ID_SIGNATURE
                            m_bCustSignature = True
                        Case ID_CUSTNAME
                            m_bCustCustName = True
                        Case ID_AUTHSOURCE
                            m_bCustAuthSource = True
                    End Select
                End If
            Loop

        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Consumes strRecord in place: returns the text before the first colon and leaves what follows
    ''' it, or returns the whole record and empties it when there is no colon. Callers loop until it
    ''' returns an empty string, which happens both at the end of the record and on an empty field.
    ''' </summary>
    Private Function ExtractField(ByRef strRecord As String) As String
        Dim iSepPos As Short
        Try
            ExtractField = ""

            ' An empty record returns an empty field at once, which is what ends the callers'
            ' loops.
            If VB6Wrapper.Len(strRecord) > 0 Then
                iSepPos = VB6Wrapper.Instr(strRecord, FIELD_SEPARATOR)
                If iSepPos > 0 Then
                    ExtractField = VB6Wrapper.Mid(strRecord, 1, iSepPos - 1)
                    strRecord = VB6Wrapper.Mid(strRecord, iSepPos + 1, -1)
                Else
                    ' Last field of the part: return it whole and empty the record so the next
                    ' call returns an empty string.
                    ExtractField = strRecord
                    strRecord = ""
                End If
            End If
        Catch ex As System.Exception
            ' On any error the field is empty, which callers treat as the end of the record.
            ExtractField = ""
        End Try
    End Function

    ''' <summary>
    ''' Fields are written in a fixed order (P, I, E, V, G, S, N, A), whatever order they were parsed
    ''' in. Any exception leaves a partial string in strReceiptInfo.
    ''' </summary>
    Public Sub BuildReceiptInfo(ByRef strReceiptInfo As String)
        Dim bBuiltItem As Boolean
        Try
            bBuiltItem = False
            ' The output always starts empty; a false merchant switch writes nothing for that
            ' part, and a false customer switch omits both the = and all customer fields.
            strReceiptInfo = ""
            If m_bMerchantReceipt Then
                If m_bMerchPan Then
                    strReceiptInfo = ID_PAN
                    ' A length of -1 or below writes P alone; 0 or more adds L or R and the
                    ' number, so left length 16 writes PL16 and a length left at 0 writes PR0,
                    ' which parses back as length 0.
                    If m_lMerchPanLength > -1 Then
                        strReceiptInfo = strReceiptInfo & VB6Wrapper.Iif(m_bMerchPanLeft, ID_PANLEFT, ID_PANRIGHT)
                        strReceiptInfo = strReceiptInfo & m_lMerchPanLength
                    End If
                    bBuiltItem = True
                End If
                If m_bMerchIssueNo Then
                    ' bBuiltItem puts a colon only between items, never before the first, so PAN
                    ' plus expiry gives P:E.
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_ISSUENO
                    bBuiltItem = True
                End If
                If m_bMerchExpiryDate Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_EXPDATE
                    bBuiltItem = True
                End If
                If m_bMerchStartDate Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_STARTDATE
                    bBuiltItem = True
                End If
                If m_bMerchGratuity Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_GRATUITY
                    bBuiltItem = True
                End If
                If m_bMerchSignature Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_SIGNATURE
                    bBuiltItem = True
                End If
                If m_bMerchCustName Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_CUSTNAME
                    bBuiltItem = True
                End If
                If m_bMerchAuthSource Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_AUTHSOURCE
                    bBuiltItem = True
                End If
                ' Marks the merchant part as written even when none of its flags were set, so the
                ' customer section writes a single = after it.
                bBuiltItem = True
            End If

            If m_bCustomerReceipt Then
                strReceiptInfo = strReceiptInfo & RECEIPT_SEPARATOR
                ' With the merchant receipt off, bBuiltItem is still False here, so a second = is
                ' added: merchant off with customer PR4 gives ==PR4, while merchant on with no
                ' fields gives =PR4.
                If Not bBuiltItem Then strReceiptInfo = strReceiptInfo & RECEIPT_SEPARATOR
                ' Reset so the first customer item gets no leading colon.
                bBuiltItem = False
                If m_bCustPan Then
                    strReceiptInfo = strReceiptInfo & ID_PAN
                    If m_lCustPanLength > -1 Then
                        strReceiptInfo = strReceiptInfo & VB6Wrapper.Iif(m_bCustPanLeft, ID_PANLEFT, ID_PANRIGHT)
                        strReceiptInfo = strReceiptInfo & m_lCustPanLength
                    End If
                    bBuiltItem = True
                End If
                If m_bCustIssueNo Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_ISSUENO
                    bBuiltItem = True
                End If
                If m_bCustExpiryDate Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_EXPDATE
                    bBuiltItem = True
                End If
                If m_bCustStartDate Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_STARTDATE
                    bBuiltItem = True
                End If
                If m_bCustGratuity Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_GRATUITY
                    bBuiltItem = True
                End If
                If m_bCustSignature Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_SIGNATURE
                    bBuiltItem = True
                End If
                If m_bCustCustName Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_CUSTNAME
                    bBuiltItem = True
                End If
                ' Last item of the part, so bBuiltItem needs no update after it.
                If m_bCustAuthSource Then
                    If bBuiltItem Then strReceiptInfo = strReceiptInfo & FIELD_SEPARATOR
                    strReceiptInfo = strReceiptInfo & ID_AUTHSOURCE
                End If
            End If

        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Setting this only changes what BuildReceiptInfo writes; the next BreakOutReceiptInfo
    ''' overwrites it.
    ''' </summary>
    Public Property bMerchantReceipt() As Boolean
        Get
            bMerchantReceipt = m_bMerchantReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchantReceipt = Value
        End Set
    End Property

    Public Property bMerchPan() As Boolean
        Get
            bMerchPan = m_bMerchPan
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchPan = Value
        End Set
    End Property

    ''' <summary>
    ''' -1 or below makes BuildReceiptInfo write P with no length; 0 and above are written after L
    ''' or R.
    ''' </summary>
    Public Property lMerchPanLength() As Integer
        Get
            lMerchPanLength = m_lMerchPanLength
        End Get
        Set(ByVal Value As Integer)
            m_lMerchPanLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Read by BuildReceiptInfo only when lMerchPanLength is 0 or more.
    ''' </summary>
    Public Property bMerchPanLeft() As Boolean
        Get
            bMerchPanLeft = m_bMerchPanLeft
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchPanLeft = Value
        End Set
    End Property

    Public Property bMerchIssueNo() As Boolean
        Get
            bMerchIssueNo = m_bMerchIssueNo
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchIssueNo = Value
        End Set
    End Property

    Public Property bMerchExpiryDate() As Boolean
        Get
            bMerchExpiryDate = m_bMerchExpiryDate
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchExpiryDate = Value
        End Set
    End Property

    Public Property bMerchStartDate() As Boolean
        Get
            bMerchStartDate = m_bMerchStartDate
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchStartDate = Value
        End Set
    End Property

    Public Property bMerchGratuity() As Boolean
        Get
            bMerchGratuity = m_bMerchGratuity
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchGratuity = Value
        End Set
    End Property

    Public Property bMerchSignature() As Boolean
        Get
            bMerchSignature = m_bMerchSignature
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchSignature = Value
        End Set
    End Property

    Public Property bMerchCustName() As Boolean
        Get
            bMerchCustName = m_bMerchCustName
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchCustName = Value
        End Set
    End Property

    ''' <summary>
    ''' When False, the customer flags below are kept but not written by BuildReceiptInfo.
    ''' </summary>
    Public Property bCustomerReceipt() As Boolean
        Get
            bCustomerReceipt = m_bCustomerReceipt
        End Get
        Set(ByVal Value As Boolean)
            m_bCustomerReceipt = Value
        End Set
    End Property

    Public Property bCustPan() As Boolean
        Get
            bCustPan = m_bCustPan
        End Get
        Set(ByVal Value As Boolean)
            m_bCustPan = Value
        End Set
    End Property

    ''' <summary>
    ''' Same -1 rule as lMerchPanLength.
    ''' </summary>
    Public Property lCustPanLength() As Integer
        Get
            lCustPanLength = m_lCustPanLength
        End Get
        Set(ByVal Value As Integer)
            m_lCustPanLength = Value
        End Set
    End Property

    ''' <summary>
    ''' Same L/R rule as bMerchPanLeft.
    ''' </summary>
    Public Property bCustPanLeft() As Boolean
        Get
            bCustPanLeft = m_bCustPanLeft
        End Get
        Set(ByVal Value As Boolean)
            m_bCustPanLeft = Value
        End Set
    End Property

    Public Property bCustIssueNo() As Boolean
        Get
            bCustIssueNo = m_bCustIssueNo
        End Get
        Set(ByVal Value As Boolean)
            m_bCustIssueNo = Value
        End Set
    End Property

    Public Property bCustExpiryDate() As Boolean
        Get
            bCustExpiryDate = m_bCustExpiryDate
        End Get
        Set(ByVal Value As Boolean)
            m_bCustExpiryDate = Value
        End Set
    End Property

    Public Property bCustStartDate() As Boolean
        Get
            bCustStartDate = m_bCustStartDate
        End Get
        Set(ByVal Value As Boolean)
            m_bCustStartDate = Value
        End Set
    End Property

    Public Property bCustGratuity() As Boolean
        Get
            bCustGratuity = m_bCustGratuity
        End Get
        Set(ByVal Value As Boolean)
            m_bCustGratuity = Value
        End Set
    End Property

    Public Property bCustSignature() As Boolean

        Get
            bCustSignature = m_bCustSignature
        End Get
        Set(ByVal Value As Boolean)
            m_bCustSignature = Value
        End Set
    End Property

    Public Property bCustCustName() As Boolean
        Get
            bCustCustName = m_bCustCustName
        End Get
        Set(ByVal Value As Boolean)
            m_bCustCustName = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as A, the last item of the merchant part.
    ''' </summary>
    Public Property bMerchAuthSource() As Boolean
        Get
            bMerchAuthSource = m_bMerchAuthSource
        End Get
        Set(ByVal Value As Boolean)
            m_bMerchAuthSource = Value
        End Set
    End Property

    ''' <summary>
    ''' Written as A, the last item of the customer part.
    ''' </summary>
    Public Property bCustAuthSource() As Boolean
        Get
            bCustAuthSource = m_bCustAuthSource
        End Get
        Set(ByVal Value As Boolean)
            m_bCustAuthSource = Value
        End Set
    End Property

End Class
