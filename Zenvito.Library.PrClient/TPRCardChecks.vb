Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Encryption
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.TransactionData

''' <summary>
''' Checks on the card details if the card is present w/t use of a PED,
''' includes a Luhn check on the card number.
''' </summary>
Class TPRCardChecks
    '======================
    ' Class member variables
    ' ----------------------
    Private m_strErrorMessage As String ' strErrorMessage;
    ''' <summary>
    ''' Both error fields hold the most recent failure. Codes: 2800 card number, 2900 expiry
    ''' date, 3100 start date, 4100 issue number, 3300/3500/3600 service code, 30000 an
    ''' exception inside a check. A successful call never clears them, so read them only after a
    ''' non-zero return.
    ''' </summary>
    Private m_lErrorCode As Integer ' lErrorCode;

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <remarks></remarks>

    Public Sub New()
        ' The error code is left at its default of 0 until some check fails.
        m_strErrorMessage = ""
    End Sub


    ''' <summary>
    ''' Performs a Luhn check on the card if configured to do so and expiry date/issue number
    ''' checks based on the bitmap in the configuration record for this card type.  The start
    ''' date and the service code are also checked if requested to do so in the configuration.
    ''' </summary>
    ''' <param name="bLuhnCheckOnly">Used after return from the PED, to ensure that the PAN is still
    ''' valid to within 11 digits.  If so at least, its the same so only perform Luhn check.
    ''' </param>
    ''' <returns>Non-zero if any check fails, 0 if ok</returns>
    ''' <remarks></remarks>

    Public Function CardChecks(ByVal bLuhnCheckOnly As Boolean, ByRef oTxInfo As PRClientTransInfo,
                               ByRef oCardConfig As TPRCardConfiguration, ByVal strServiceCode As String) As Integer
        ' The checks run in a fixed order: Luhn, expiry, start date, issue number, then
        ' service code. Each later check runs only while lRetVal is still 0, so the error
        ' fields always describe the first check that failed.
        Dim lRetVal As Integer
        Try

            CardChecks = 1
            ' Starting at 0 means a card type with no bits set in its checks bitmap passes
            ' every check.
            lRetVal = 0

            'Card Number
            If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE,
                    TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP, 0)) _
                    And TPRCardConfiguration.OFFLINECARDCONFIG_CHECKSBITMAP_ENUM.OCFG_CHECKSBITMAP_CARDNUMBER_CHECK) <> 0 Then
                ' This runs in both modes. If the card number bit is off, a Luhn-only call
                ' returns 0 without checking anything.
                lRetVal = Luhn(oTxInfo.strPan)
            End If

            ' A True bLuhnCheckOnly stops here, so the date, issue number and service code
            ' checks are skipped entirely.
            If bLuhnCheckOnly = False Then

                'Expiry date
                If lRetVal = 0 Then
                    ' Dipped entries skip the expiry check.
                    If oTxInfo.lDataEntry <> PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED Then
                        If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE,
                                TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP, 0)) _
                                And TPRCardConfiguration.OFFLINECARDCONFIG_CHECKSBITMAP_ENUM.OCFG_CHECKSBITMAP_EXPIRYDATE_CHECK) <> 0 Then
                            lRetVal = ExpiryDate(oTxInfo.strExpiryDate)
                        End If
                    End If
                End If

                'Start date
                If lRetVal = 0 Then
                    If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE,
                            TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP, 0)) _
                            And TPRCardConfiguration.OFFLINECARDCONFIG_CHECKSBITMAP_ENUM.OCFG_CHECKSBITMAP_STARTDATE_CHECK) <> 0 Then
                        lRetVal = StartDate(oTxInfo.strStartDate)
                    End If
                End If


                'Issue number
                If lRetVal = 0 Then
                    If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE,
                            TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP, 0)) _
                            And TPRCardConfiguration.OFFLINECARDCONFIG_CHECKSBITMAP_ENUM.OCFG_CHECKSBITMAP_ISSUENO_CHECK) <> 0 Then
                        ' The expected issue number length comes from the same card type
                        ' record as the bitmap.
                        lRetVal = IssueNumber(oTxInfo.strIssueNo,
                                TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE,
                                    TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOLENGTH, 0)))
                    End If
                End If


                ' Service Code
                If lRetVal = 0 And oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_SWIPED Then
                    ' This runs only for swiped entry and must stay last. ServiceCode can
                    ' change oTxInfo.lDataEntry and lForceOnline, and the earlier checks in
                    ' this call read lDataEntry. A card that sets lDataEntry to dipped here
                    ' will skip the expiry and service code checks on any later call with the
                    ' same oTxInfo.
                    If (TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE,
                            TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_CHECKSBITMAP, 0)) _
                            And TPRCardConfiguration.OFFLINECARDCONFIG_CHECKSBITMAP_ENUM.OCFG_CHECKSBITMAP_SERVICECODE_CHECK) <> 0 Then
                        lRetVal = ServiceCode(oTxInfo, strServiceCode)
                    End If
                End If

            End If

            CardChecks = lRetVal

        Catch ex As Exception

            ' Code 30000 marks a failure inside the check itself, kept apart from the
            ' card-data error codes.
            m_strErrorMessage = "TPRCardChecks.CardChecks() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            CardChecks = 1

        End Try
    End Function

    ''' <summary>
    ''' Check that the card number passes the LUHN test.
    ''' </summary>
    ''' <param name="strCardNumber">The card number as keyed</param>
    ''' <returns>Returns 0 for success, non-zero for failure.</returns>
    ''' <remarks></remarks>

    Private Function Luhn(ByVal strCardNumber As String) As Integer

        Dim lLength As Integer ' Length of card number
        Dim nFactor As Short
        Dim nAccumulator As Integer
        Dim i As Integer

        Dim nProduct(), nCheckDigit As Short

        Try
            ' This stays 1 on every path except the two matching branches below, so the
            ' non-numeric exit returns a failure.
            Luhn = 1

            If Not TextUtils.IsNumeric(strCardNumber) Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(114) & " '" & strCardNumber & "'"
                m_lErrorCode = 2800
                Exit Function
            Else

                ' Get the length of the card number
                lLength = VB6Wrapper.Len(strCardNumber)

                ' Since we don't use all of the elements of the array we
                ' waste a little bit of space - sorry
                ReDim nProduct(lLength)

                ' Get check digit from last digit of the card number
                nCheckDigit = CShort(VB6Wrapper.Mid(strCardNumber, lLength, 1))
                ' Starting at 1 means the first flip inside the loop gives 2. The digit next
                ' to the check digit is therefore doubled, and the weights then alternate 1,
                ' 2, 1, 2 towards the left.
                nFactor = CShort(1)
                nAccumulator = 0
                ' The loop covers digits lLength-1 down to 1 and leaves out the check digit. A
                ' one-digit number adds nothing to the sum, so it passes only when that digit
                ' is 0.
                For i = lLength - 1 To 1 Step -1
                    ' Start with second digit from right
                    ' LUHNMOD10 says we have to do something very strange
                    ' and weird. Multiply each successive digit in the 
                    ' Bank Identifier Number by the constant 2. Start with
                    ' the 2nd digit from the right and then alternate this
                    ' between 1 and 2. Then the fun starts.
                    ' If the result of any the multiplication is 2 digits
                    ' subtract 9 from the result. We (Microsoft) have a 
                    ' neat little function to do that for us. It's called
                    ' MOD, without will only get the remainder to accumulate
                    ' after adding one (since one of the digits is >= 10)

                    nFactor = CShort(3 - nFactor) '3 - is just a quick way of making sure teh value cycles between 1 and 2

                    ' Worked case 79927398713: from the right, the weighted digits reduce to
                    ' 2,7,7,9,6,7,4,9,9,7. Their sum is 67, and 10 - (67 Mod 10) = 3, which
                    ' equals the check digit, so the number passes.
                    nProduct(i - 1) = CShort(CShort(VB6Wrapper.Mid(strCardNumber, i, 1)) * nFactor)
                    If (nProduct(i - 1) > 9) Then
                        ' A doubled digit is at most 18, so 1 plus its last digit gives its
                        ' digit sum. For example 7*2 = 14 adds 1+4 = 5, and 9*2 = 18 adds 9.
                        nAccumulator = nAccumulator + 1 + nProduct(i - 1) Mod 10
                    Else
                        nAccumulator = nAccumulator + nProduct(i - 1)
                    End If
                Next i

                ' Compare check digit on the card to the one we calculated
                If nCheckDigit = 0 And (nAccumulator Mod 10) = 0 Then
                    ' When the sum ends in 0, the next branch would need a check digit of 10,
                    ' which is impossible. This branch covers that case instead, and it
                    ' accepts only a check digit of 0.
                    Luhn = 0
                ElseIf 10 - (nAccumulator Mod 10) = nCheckDigit Then
                    Luhn = 0
                Else
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(114) & " '" & strCardNumber & "'"
                    m_lErrorCode = 2800

                End If
            End If

        Catch ex As Exception
            m_strErrorMessage = "TPRCardChecks.Luhn() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            Luhn = 1

        End Try

    End Function


    ''' <summary>
    ''' Check the expiry date on the card is OK and in the future.
    ''' </summary>
    ''' <param name="strExpiryDate">The expiry date in the format YYMM.</param>
    ''' <returns>Returns 0 if the date is in the future, 1 on error.</returns>
    ''' <remarks>With the change to allow Bath Card and still to check the expiry date, the code
    ''' had to be updated to allow the reading of dates in the format YYMMDD as well as
    ''' YYMM.</remarks>

    Private Function ExpiryDate(ByVal strExpiryDate As String) As Integer

        Dim nMonth As Short 'integer for month
        Dim nYear As Short 'for year in 4 characters format
        Dim nDay As Short 'integer for day
        Dim dDateObject As Date ' date object for year, month, and day  set to particular day
        Const nEXPIRY_DATE_LENGTH As Short = CShort(6) 'length of expiry date
        Try
            ' The result stays 1 unless one of the two accepting branches below is reached.
            ExpiryDate = 1

            ' Check for really dud things before we muddy our hands with them

            'Bath Card code - Expiry date entered in YYMMDD, we never know the day of 
            'month but we need to ensure that the card is still in date. We allow the Expiry date to be 
            'either 4 or 6 digits

            'expiry date format validation. It can be YYMM or YYMMDD.
            If VB6Wrapper.Len(strExpiryDate) <> CInt(4) And VB6Wrapper.Len(strExpiryDate) <> CInt(6) Then
                ' We're definitely in trouble here, input data is neither 4 nor 6 digits long
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(113)
                ' Anything other than 4 (YYMM) or 6 (YYMMDD) characters is rejected before any
                ' parsing.
                m_lErrorCode = 2900

            Else

                ' Read the year from the first two numbers
                nYear = CShort(VB6Wrapper.Mid(strExpiryDate, CInt(1), CInt(2)))

                ' Read the month from the next two numbers
                nMonth = CShort(VB6Wrapper.Mid(strExpiryDate, CInt(3), CInt(2)))
                'Initialise Day 
                nDay = 1

                'Bath Card code - If the Expiry date entered is in YYMMDD format then get the Day
                'of expiry date
                If VB6Wrapper.Len(strExpiryDate) = nEXPIRY_DATE_LENGTH Then
                    ' Non-digit characters make a CShort conversion throw, which lands in the
                    ' Catch with code 30000 rather than 2900.
                    nDay = CShort(VB6Wrapper.Mid(strExpiryDate, 5, 2))
                End If

                ' Put in the twentieth/twenty-first centuries. YY > 60 = 20th cent, otherwise 21st
                'Make sure we test the year against 60 before adding the
                'offset to the YY value. We were adding the century offset and then testing against 60!

                If CInt(nYear) <= CInt(60) Then
                    ' The pivot makes YY 00-60 the 2000s and YY 61-99 the 1900s, so 60 becomes
                    ' 2060 and 61 becomes 1961. StartDate uses the same pivot, so keep the two
                    ' in step.
                    nYear = CShort(CInt(2000) + nYear)
                Else
                    nYear = CShort(CInt(1900) + nYear)
                End If

                ' Setting up date made up of nYear, nMonth and nDay
                dDateObject = VB6Wrapper.DateSerial(nYear, nMonth, nDay)

                ' The year and month tests apply to both formats. A 4-digit date passes them
                ' and reaches the final Else, so it stays valid until the end of its expiry
                ' month.
                If dDateObject.Month <> nMonth Or dDateObject.Day <> nDay Or VB6Wrapper.Year(dDateObject) < VB6Wrapper.Year(VB6Wrapper.Today()) Then
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(113)
                    m_lErrorCode = 2900
                ElseIf VB6Wrapper.Year(dDateObject) = VB6Wrapper.Year(VB6Wrapper.Today()) And VB6Wrapper.Month(dDateObject) < VB6Wrapper.Month(VB6Wrapper.Today()) Then
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(113)
                    m_lErrorCode = 2900
                    'Bath Card code - If the Expiry date is in YYMMDD format then use Date comparision
                    ' instead of only Year and Month comparision
                ElseIf VB6Wrapper.Len(strExpiryDate) = nEXPIRY_DATE_LENGTH Then

                    ' This is reached only when the year and month are not in the past. A
                    ' 6-digit date is then compared as a full date, so the day of expiry
                    ' counts.
                    If (dDateObject < VB6Wrapper.Today()) Then
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(113)
                        m_lErrorCode = 2900
                    Else
                        ExpiryDate = 0
                    End If
                    'Bath Card code - For all other formats, let the card go if it expires
                    'in the current month or later. 
                Else
                    ExpiryDate = 0
                End If

            End If


        Catch ex As Exception

            m_strErrorMessage = "TPRCardChecks.ExpiryDate() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ExpiryDate = 1

        End Try
    End Function


    ''' <summary>
    ''' Check the start date on the card (where applicable) and see if it is in the past.
    ''' </summary>
    ''' <param name="strStartDate">A string containing the card's start date in the format YYMM.</param>
    ''' <returns>Returns 0 if OK, non-zero on fialure.</returns>
    ''' <remarks></remarks>

    Private Function StartDate(ByVal strStartDate As String) As Integer

        Dim nMonth As Short 'integer for month
        Dim nYear As Short 'for year in 4 characters format
        Dim nDay As Short 'integer for day
        Dim dDateObject As Date ' date object for year, month, and day  set to particular day
        Const nYYMM_LENGTH As Short = CShort(4) 'length of normal dat format
        Const nYYMMDD_LENGTH As Short = CShort(6) 'length of date format with day
        Try
            StartDate = 1

            ' Check for really dud things before we muddy our hands with them
            'Bath Card code - Checking for YYMMDD format. We allow 4 and 6 digit date formats. 
            If VB6Wrapper.Len(strStartDate) <> nYYMM_LENGTH And VB6Wrapper.Len(strStartDate) <> nYYMMDD_LENGTH Then
                ' We're definitely in trouble here, input data is neither 4 nor 6 digits long
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(119)
                m_lErrorCode = 3100
            Else

                ' Read the year from the first two numbers
                nYear = CShort(VB6Wrapper.Mid(strStartDate, 1, 2))

                ' Read the month from the next two numbers
                nMonth = CShort(VB6Wrapper.Mid(strStartDate, 3, 2))

                'Initialise Day 
                nDay = 1

                'Bath Card code - If the start date is in YYMMDD format then get the Day
                'of start date
                If VB6Wrapper.Len(strStartDate) = nYYMMDD_LENGTH Then
                    ' Non-digit characters make a CShort conversion throw, which gives code
                    ' 30000 from the Catch rather than 3100.
                    nDay = CShort(VB6Wrapper.Mid(strStartDate, 5, 2))
                End If

                'Make sure we test the year against 60 before adding the
                ' offset to the YY value. We were adding the century offset and then testing against 60!'

                If CInt(nYear) <= 60 Then
                    ' This is the same 60 pivot as ExpiryDate: YY 00-60 maps to the 2000s and
                    ' 61-99 to the 1900s.
                    nYear = CShort(2000 + nYear)
                Else
                    nYear = CShort(1900 + nYear)
                End If

                ' Setting up date made up of nYear, nMonth and nDay
                dDateObject = VB6Wrapper.DateSerial(nYear, nMonth, nDay)

                ' A start date on or before today passes, if its month and day exist. A 4-digit
                ' start date uses day 1, so the card is accepted from the first day of its start
                ' month.
                If (dDateObject > VB6Wrapper.Today()) Or dDateObject.Month <> nMonth Or dDateObject.Day <> nDay Then
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(119)
                    m_lErrorCode = 3100
                Else
                    StartDate = 0
                End If
            End If

        Catch ex As Exception

            m_strErrorMessage = "TPRCardChecks.StartDate() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            StartDate = 1

        End Try
    End Function


    ''' <summary>
    ''' Check the issue number with the card based on whether or not it is required to conduct the
    ''' transaction.
    ''' </summary>
    ''' <param name="strIssueNo">A string containing the issue number</param>
    ''' <param name="lIssueNoLen">A long holding the length of the issue number</param>
    ''' <returns>0 if the issue number is present, numeric and of the right length, 1 otherwise</returns>
    ''' <remarks></remarks>

    Private Function IssueNumber(ByVal strIssueNo As String, ByVal lIssueNoLen As Integer) As Integer
        Try

            ' All three failures below share message 115 and code 4100. The caller cannot tell
            ' an empty, non-numeric or wrong-length issue number apart.
            IssueNumber = 1

            If VB6Wrapper.Len(strIssueNo) = 0 Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(115)
                m_lErrorCode = 4100
            Else
                If Not VB6Wrapper.IsNumeric(strIssueNo) Then
                    m_strErrorMessage = LocalisationLibrary.GetLocalisedString(115)
                    m_lErrorCode = 4100

                Else
                    ' The length must match exactly. With a configured length of 0, every
                    ' issue number fails, because an empty one is already rejected above.
                    If VB6Wrapper.Len(strIssueNo) <> lIssueNoLen Then
                        m_strErrorMessage = LocalisationLibrary.GetLocalisedString(115)
                        m_lErrorCode = 4100

                    Else
                        IssueNumber = 0
                    End If

                End If
            End If
        Catch ex As Exception

            m_strErrorMessage = "TPRCardChecks.IssueNumber() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            IssueNumber = 1

        End Try

    End Function


    ''' <summary>
    ''' Check the service code on the card.
    ''' </summary>
    ''' <param name="oTxInfo">Reference to transaction information object</param>
    ''' <param name="strServiceCode">3 digit string containing the service code</param>
    ''' <returns>Returns an integer containing 0 for success or nonzero for failure.</returns>
    ''' <remarks></remarks>

    Private Function ServiceCode(ByRef oTxInfo As PRClientTransInfo, ByVal strServiceCode As String) As Integer

        ' A 3-digit numeric code can fail only on its third digit. The first and second digits
        ' only change oTxInfo. Those changes stay on oTxInfo even when the third digit then
        ' rejects the card, because they are made first.
        Try
            'v3.5 Service Code Checking. This is a 3 digit string, each digit meaning something different.
            'for full information on how the Service Code is used in the Financial world, see Appendix C of
            'BS3211 or the ISDN database. This is the code that dictates how to handle the card used in the
            'transaction, for example the card can be modified (ie no longer swipeable/usable despite what is on the
            'magnetic stripe) if an invalid transaction is attempted. This application now will do the same thing.
            'v3.5 According to the ISDN database, the three digits mean the following :
            '1st digit: Interchange rules
            '0 No restrictions
            '1 International interchange, ICC system
            '2 International interchange
            '3 National interchange only (except for bilateral agreements)
            '5 No interchange restrictions, except those defined by bilateral agreements.
            '6 No interchange restrictions, except those defined by bilateral agreements.
            '7 No interchange restrictions, except those defined by bilateral agreements.
            '9 Test

            '2nd digit: Authorisation processing
            '0 Normal authorisation.
            '1 Normal authorisation
            '2 By issuer online (unless pre-arranged offline)
            '3 By issuer online (unless pre-arranged offline)
            '4 By issuer online (unless pre-arranged offline)
            '5 Normal authorisation
            '6 Normal authorisation
            '7 By issuer online (unless pre-arranged offline)
            '8 Online Force authorisation

            '9 Online Force authorisation

            '3rd digit: Service range/PIN requirements
            '0 No restrictions, PIN required-ATMs accept
            '1 No restrictions, PIN required
            '2 No restrictions
            '3 Goods and services only except by special agreement
            '4 ATM Only
            '5 Cash Only as per 4
            '6 Goods and services only except by other network special agreement
            '7 Goods and services only except by other network special agreement
            '8 ATM only
            '9 Cash only as per 4


            ServiceCode = 1

            ' An empty service code is treated as a pass, with no changes to oTxInfo.
            If VB6Wrapper.Len(strServiceCode) = 0 Then
                ServiceCode = 0

            ElseIf VB6Wrapper.Len(strServiceCode) <> 3 Then
                ' Any other length, or any non-numeric content, fails with 3300 before any
                ' digit is read. In that case oTxInfo is left unchanged.
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(116)
                m_lErrorCode = 3300
            ElseIf Not VB6Wrapper.IsNumeric(strServiceCode) Then
                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(116)
                m_lErrorCode = 3300
            Else
                '======================================================================================================================


                ' NOTE : The 1st digit in the service code allows the CASHIER to interact with the retailers EPOS system
                ' but has no affect on the host system.


                '================
                ' 1ST DIGIT
                ' ---------------

                'Flag to avoid displaying multiple errors for Swiped SC (201)
                Dim bMultipleError As Boolean = False
                ' Among the first-digit values, 2 and 6 mark the entry as dipped, 1 has no
                ' effect, and the rest force the transaction online.
                Select Case VB6Wrapper.Mid(strServiceCode, 1, 1)
                    Case "0"
                        'ALL ATM ATMs and POS terminals are to satisfy authorisation/verification 
                        '     using the authorisation systems online
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                    Case "1"
                        'International interchange, ICC system

                    Case "2"
                        'ALL ATM Magnetic Stripe Data not used
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED

                    Case "3"
                        'ALL ATM
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                    Case "4"
                        'ALL ATM
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                    Case "5"
                        'ALL ATM
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                    Case "6"
                        '?
                        oTxInfo.lDataEntry = PRClientTransInfo.PRTRANSINFO_DATAENTRY.PRTRANSINFO_DE_DIPPED

                    Case "7"
                        'ALL ATMs
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                    Case "8"
                        'ALL ATMs
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                    Case "9"
                        'ALL ATMs
                        oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE

                End Select

                '================
                ' 2ND DIGIT
                ' ---------------
                If Not bMultipleError Then
                    ' Every second-digit value except 0 forces the transaction online.
                    ' bMultipleError is set only in the third-digit block, so this block
                    ' always runs.
                    Select Case VB6Wrapper.Mid(strServiceCode, 2, 1)
                        Case "0"
                            'Normal authorisation
                        Case "1"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "2"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "3"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "4"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "5"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "6"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "7"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "8"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "9"
                            'POS terminals force online
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                    End Select
                End If
                '================
                ' 3RD DIGIT
                ' ---------------
                If Not bMultipleError Then
                    ' Third digit 0, 3 or 5 always fails with 3300. Digit 2 or 7 fails with
                    ' 3500 only for cash advance (CASHADV) or SWC. Digit 8 or 9 forces the
                    ' transaction online, and 1 or 6 has no effect. The function returns 1
                    ' exactly when bMultipleError has been set.
                    Select Case VB6Wrapper.Mid(strServiceCode, 3, 1)
                        Case "0"
                            'No restrictions. PIN required.
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(116)
                            m_lErrorCode = 3300

                            'Use this variable rather ServiceCode to denote error
                            bMultipleError = True
                        Case "1"
                            'No restrictions.

                        Case "2"
                            'v3.5 Cash Advance (Refund) and Card Credit transactions not allowed
                            If oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV _
                                    Or oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC Then

                                'v4.3 This is not in the spec, but the new check itunes only method
                                'v4.3 Was pointing at the wrong message
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(117)
                                m_lErrorCode = 3500

                                'Use this variable rather ServiceCode to denote error
                                bMultipleError = True

                            End If

                        Case "3"
                            'No restrictions Fallback not allowed
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(116)
                            m_lErrorCode = 3300

                            'Use this variable rather ServiceCode to denote error
                            bMultipleError = True

                        Case "4"
                            'Goods & services only
                            'v3.5 If not Card Purchase (Sale Completion) or Sale (AVS) return error
                            'that card cannot be used
                            If oTxInfo.lTransactionType <> PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_UNKNOWN _
                                    And oTxInfo.lTransactionType <> PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV Then
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(118)
                                m_lErrorCode = 3600

                                'Use this variable rather ServiceCode to denote error
                                bMultipleError = True

                            End If

                        Case "5"
                            'Card not accepted without PIN
                            m_strErrorMessage = LocalisationLibrary.GetLocalisedString(116)
                            m_lErrorCode = 3300

                            'Use this variable rather ServiceCode to denote error
                            bMultipleError = True

                        Case "6"
                            'No restrictions, except by other network special agreement

                        Case "7"
                            'goods and services only except by other
                            'v3.5 Cash Advance (Refund) and Card Credit transactions not allowed
                            If oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_CASHADV _
                                    Or oTxInfo.lTransactionType = PRClientTransInfo.PRTRANSINFO_TRANSTYPES.PRTRANSINFO_TT_SWC Then
                                'network system agreement
                                'v4.3 This is not in the spec, but the new check itunes only method
                                'v4.3 Was pointing at the wrong message
                                m_strErrorMessage = LocalisationLibrary.GetLocalisedString(117)
                                m_lErrorCode = 3500

                                'Use this variable rather ServiceCode to denote error
                                bMultipleError = True

                            End If
                        Case "8"
                            'ATM only, PIN Required
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                        Case "9"
                            'Cash only, PIN required.
                            oTxInfo.lForceOnline = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                    End Select
                End If

                '======================================================================================================================

                ServiceCode = CInt(VB6Wrapper.Iif(bMultipleError, 1, 0))
            End If
        Catch ex As Exception

            m_strErrorMessage = "TPRCardChecks.ServiceCode() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ServiceCode = 1

        End Try
    End Function


    ''' <summary>
    ''' This is the message from the latest failing check, or a "Failed -" text when an
    ''' exception occurred. It is not cleared by a later successful call.
    ''' </summary>
    Public ReadOnly Property strErrorMessage() As String
        Get

            strErrorMessage = m_strErrorMessage

        End Get
    End Property

    ''' <summary>
    ''' This is 0 until the first failure. After that it keeps the last failure's code, even
    ''' across later successful calls.
    ''' </summary>
    Public ReadOnly Property lErrorCode() As Integer

        Get

            lErrorCode = m_lErrorCode

        End Get
    End Property

End Class
