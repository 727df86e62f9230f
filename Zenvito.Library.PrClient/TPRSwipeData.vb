' Parses magnetic-stripe track 2 data into card number, expiry date, start date, issue number and
' service code, and keeps each result in a field that a read-only property exposes. GetTrack2Data
' is the entry point for raw swipe text. When the text has an "=" separator, it calls
' ExtractTrack2Data to strip sentinels and then ExtractPanAndExpiryDate. Otherwise it splits the
' digits using a card-range length from a TPRCardConfiguration. GetTrack2Fields is a separate step
' that takes an already-loaded configuration and reads issue number, start date and service code
' at offsets counted from the "=". Each function except ConvertMMYY2Date returns 0 on success or 1
' on failure, and records the reason in the error fields.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Class TPRSwipeData

    ''' <summary>
    ''' The error message and code describe the most recent failure only. A later successful call
    ''' does not reset them, so callers should check the return value before reading them.
    ''' </summary>
    Dim m_strErrorMessage As String = ""
    Dim m_lErrorCode As Integer
    ''' <summary>
    ''' Each card field is overwritten only by the method that extracts it, so a parse path keeps
    ''' earlier values in the fields it does not touch. For example, the "=" path of GetTrack2Data
    ''' leaves start date, issue number and service code unchanged.
    ''' </summary>
    Dim m_strCardNumber As String = ""
    Dim m_strExpiryDate As String = ""
    Dim m_strStartDate As String = ""
    Dim m_strIssueNo As String = ""
    Dim m_strServiceCode As String = ""
    Dim m_strTrack2Data As String = ""

    ''' <summary>
    ''' Supplies the offline configuration file location and the merchant and client IDs. Only the
    ''' no-separator branch of GetTrack2Data uses it.
    ''' </summary>
    Private _session As PRClientSession

    ''' <summary>
    ''' A Nothing session is logged and _session stays Nothing. In that case the no-separator branch
    ''' of GetTrack2Data can only reach its exception handler and return 1.
    ''' </summary>
    Public Sub New(ByRef session As PRClientSession)
        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            _session = session
        End If
    End Sub

    ''' <summary>
    ''' Accepts either track text containing an "=" field separator, optionally wrapped in start and
    ''' end sentinels, or a bare digit string with no separator, optionally led by ";".
    ''' </summary>
    Public Function GetTrack2Data(ByVal strTrackData As String) As Integer

        Dim strTrack2Data As String = ""
        Dim lLen As Long
        Dim strCardNumber As String = ""

        Try

            GetTrack2Data = 1

            ' Without an "=" the card number length cannot be found from the data itself. The card
            ' configuration is therefore loaded and asked for the length of the range that matches
            ' the number.
            If VB6Wrapper.Instr(strTrackData, "=") = 0 Then

                Dim oCardConfig As TPRCardConfiguration

                oCardConfig = New TPRCardConfiguration(_session)
                oCardConfig.ReadConfiguration(_session.Parameters.strOfflineConfigFileLocation, False, _session.GetCurrentMerchantID, _session.GetCurrentClientID)
                ' Only a leading ";" start sentinel is removed on this path; end sentinels are not
                ' handled.
                If VB6Wrapper.Mid(strTrackData, 1, 1) = ";" Then
                    strCardNumber = VB6Wrapper.Mid(strTrackData, 2)
                Else
                    strCardNumber = strTrackData
                End If
                If oCardConfig.GetCardRangeLength(strCardNumber, lLen) <> 0 Then
                    Me.m_strErrorMessage = "Failed retrieving Pan ans Expiry date from swiped data"
                    Me.m_lErrorCode = 4200
                    Exit Function
                Else
                    ' With lLen 16 and input "1234567890123456" followed by "2512101", the PAN is
                    ' characters 1-16, the expiry is "2512" (17-20) and the service code is "101"
                    ' (21-23). Start date and issue number are cleared.
                    Me.m_strCardNumber = VB6Wrapper.Mid(strCardNumber, 1, lLen)
                    Me.m_strExpiryDate = VB6Wrapper.Mid(strCardNumber, 1 + lLen, 4)
                    Me.m_strStartDate = ""
                    Me.m_strIssueNo = ""
                    Me.m_strServiceCode = VB6Wrapper.Mid(strCardNumber, 1 + lLen + 4, 3)
                    ' Stores the input exactly as given, including any leading ";".
                    Me.m_strTrack2Data = strTrackData
                    GetTrack2Data = 0
                End If

            Else
                ' ExtractTrack2Data has already set the error fields on failure, so this path just
                ' keeps the return value of 1.
                If ExtractTrack2Data(strTrackData, strTrack2Data) <> 0 Then
                    Exit Function
                Else
                    'Extract Pan and Expiry date
                    GetTrack2Data = ExtractPanAndExpiryDate(strTrack2Data)
                End If

            End If

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.GetTrack2Data() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            GetTrack2Data = 1

        End Try

    End Function

    ''' <summary>
    ''' Expects strTrack2Data already stripped of sentinels and containing "=", as ExtractTrack2Data
    ''' produces, and oCardConfig already read. strExpiryDate is the YYMM expiry, used only when a
    ''' start date has to be derived from a validity period.
    ''' </summary>
    Public Function GetTrack2Fields(ByVal strTrack2Data As String, ByRef oCardConfig As TPRCardConfiguration, ByVal strExpiryDate As String) As Integer

        Try

            GetTrack2Fields = 1

            Me.m_strTrack2Data = strTrack2Data

            'Get Issue No
            If Me.GetIssueNumber(strTrack2Data, oCardConfig) <> 0 Then
                ' Each step stops the sequence on failure, so fields of later steps keep their
                ' previous values.
                Exit Function
            End If

            'Get Start Date
            If Me.GetStartDate(strTrack2Data, oCardConfig, strExpiryDate) <> 0 Then
                Exit Function
            End If

            'Get Service Code
            GetTrack2Fields = Me.GetServiceCode(strTrack2Data, oCardConfig)

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.GetTrack2Fields() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            GetTrack2Fields = 1

        End Try

    End Function

    ''' <summary>
    ''' strTrackData is an Object, and Option Strict Off lets it pass to the string helpers through
    ''' late binding.
    ''' </summary>
    Public Function ExtractTrack2Data(ByVal strTrackData As Object, ByRef strTrack2Data As String) As Integer

        Dim lStrPosition As Short

        Try

            ExtractTrack2Data = 1

            If VB6Wrapper.Len(strTrackData) = 0 Then
                Me.m_strErrorMessage = "Failed retrieving Pan ans Expiry date from swiped data"
                Me.m_lErrorCode = 4200
                Exit Function
            End If

            ' The start sentinel is ";" or, failing that, Chr(2). Everything up to and including
            ' it is dropped.
            lStrPosition = VB6Wrapper.Instr(strTrackData, ";")

            If lStrPosition = 0 Then
                lStrPosition = VB6Wrapper.Instr(strTrackData, VB6Wrapper.Chr(2))
            End If

            If lStrPosition > 0 Then
                strTrackData = VB6Wrapper.Mid(strTrackData, lStrPosition + 1)
            End If

            ' The end sentinel is searched in the already trimmed text. For ";1234=2512101?" the
            ' start strip gives "1234=2512101?", "?" is found at 13, and characters 1-12
            ' "1234=2512101" remain.
            lStrPosition = VB6Wrapper.Instr(strTrackData, "?")

            If lStrPosition = 0 Then
                lStrPosition = VB6Wrapper.Instr(strTrackData, VB6Wrapper.Chr(3))
            End If

            If lStrPosition > 0 Then
                strTrackData = VB6Wrapper.Mid(strTrackData, 1, lStrPosition - 1)
            End If

            'Get Card Number and Expiry Date
            strTrack2Data = strTrackData

            ' Text without a separator is rejected here, so ExtractPanAndExpiryDate can rely on
            ' finding "=".
            If VB6Wrapper.Instr(strTrack2Data, "=") = 0 Then
                Me.m_strErrorMessage = "Failed retrieving Pan ans Expiry date from swiped data"
                Me.m_lErrorCode = 4200
                Exit Function
            End If

            Me.m_strTrack2Data = strTrack2Data

            ExtractTrack2Data = 0

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.ExtractTrack2Data() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            ExtractTrack2Data = 1

        End Try

    End Function

    ''' <summary>
    ''' Splits at the first "=": "1234=2512101" gives card number "1234" and expiry "2512", the four
    ''' characters after the separator.
    ''' </summary>
    Private Function ExtractPanAndExpiryDate(ByVal strTrack2Data As String) As Integer

        Dim lStrPosition As Short

        Try

            ExtractPanAndExpiryDate = 1

            'Get Equal Sign position
            lStrPosition = VB6Wrapper.Instr(strTrack2Data, "=")

            'Get Card Number and Expiry date
            Me.m_strCardNumber = VB6Wrapper.Mid(strTrack2Data, 1, lStrPosition - 1)
            Me.m_strExpiryDate = VB6Wrapper.Mid(strTrack2Data, lStrPosition + 1, 4)

            ExtractPanAndExpiryDate = 0

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.ExtractPanAndExpiryDate() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            ExtractPanAndExpiryDate = 1

        End Try

    End Function

    Public Function GetIssueNumber(ByVal strTrack2Data As String, ByRef oCardConfig As TPRCardConfiguration) As Integer

        Dim lIssueNoPosition As Short
        Dim lIssueNoLength As Short

        Try

            GetIssueNumber = 1

            ' Issue number position and length come from row 0 of the card-type table, and the
            ' position is counted after the "=".
            lIssueNoPosition = CType(TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOPOSITION, 0)), Short)
            lIssueNoLength = CType(TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_ISSUENOLENGTH, 0)), Short)

            ' With "=" at 17 and position 5, length 2, the issue number is characters 22-23. If
            ' either setting is not positive, m_strIssueNo is left unchanged and the function
            ' still returns 0.
            If lIssueNoPosition > 0 And lIssueNoLength > 0 Then
                lIssueNoPosition = CType(VB6Wrapper.Instr(strTrack2Data, "=") + lIssueNoPosition, Short)
                Me.m_strIssueNo = VB6Wrapper.Mid(strTrack2Data, lIssueNoPosition, lIssueNoLength)
            End If

            GetIssueNumber = 0

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.GetIssueNumber() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            GetIssueNumber = 1

        End Try

    End Function

    Private Function GetServiceCode(ByVal strTrack2Data As String, ByRef oCardConfig As TPRCardConfiguration) As Integer

        Dim lSrvCodePos As Short

        Try

            GetServiceCode = 1

            ' Skips the "=" and the four expiry digits, so the three characters after the expiry
            ' are read. For example, "=" at 17 gives characters 22-24.
            lSrvCodePos = CType(VB6Wrapper.Instr(strTrack2Data, "=") + 5, Short)
            Me.m_strServiceCode = VB6Wrapper.Mid(strTrack2Data, lSrvCodePos, 3)

            ' For an AMEX card range (compared case-insensitively), a service code whose first
            ' digit is not 1, 2 or 6 is discarded.
            If VB6Wrapper.UCase(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDRANGE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_SCHEMENAME, 0)) = "AMEX" AndAlso Not VB6Wrapper.Mid(Me.m_strServiceCode, 1, 1) = "1" And Not VB6Wrapper.Mid(Me.m_strServiceCode, 1, 1) = "2" And Not VB6Wrapper.Mid(Me.m_strServiceCode, 1, 1) = "6" Then
                Me.m_strServiceCode = ""
            End If

            GetServiceCode = 0

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.GetServiceCode() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            GetServiceCode = 1

        End Try

    End Function

    Private Function GetStartDate(ByVal strTrack2Data As String, ByRef oCardConfig As TPRCardConfiguration, ByVal strExpiryDate As String) As Integer

        Dim lStartDatePosition As Integer
        Dim lValidPeriod As Integer
        Dim lExpiryDatePosition As Integer
        Dim lValidMonths As Integer
        Dim sValidYears As String
        Dim dtExpiryDate As Date
        Dim sStartMonth As String


        Try

            GetStartDate = 1
            ' Cleared first so that an unconfigured card type yields an empty start date rather
            ' than a stale one.
            Me.m_strStartDate = ""

            lStartDatePosition = CType(TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_STARTDATEPOSITION, 0)), Integer)
            lValidPeriod = CType(TextUtils.ConvertToInt(oCardConfig.GetFieldValue(TPRCardConfiguration.OFFLINECARDCONFIG_TABLES.OCFG_TBL_CARDTYPE, TPRCardConfiguration.OFFLINECARDCONFIG_FIELDS.OCFG_FLD_VALIDITYPERIOD, 0)), Integer)

            ' Start date position takes priority; the validity period is used only when no
            ' position is configured.
            If lStartDatePosition > 0 Or lValidPeriod > 0 Then

                lExpiryDatePosition = CType(VB6Wrapper.Instr(strTrack2Data, "="), Integer)

                If lStartDatePosition > 0 Then
                    lExpiryDatePosition = lExpiryDatePosition + lStartDatePosition
                    ' The four characters at the configured offset after "=" are taken directly as
                    ' the start date.
                    Me.m_strStartDate = VB6Wrapper.Mid(strTrack2Data, lExpiryDatePosition, 4)
                Else
                    ' The variable is reused here to hold the two-digit validity period in months,
                    ' read at the validity offset after "=".
                    lExpiryDatePosition = CType(VB6Wrapper.Mid(strTrack2Data, lExpiryDatePosition + lValidPeriod, 2), Integer)

                    'Convert Expiry date to date format
                    dtExpiryDate = ConvertMMYY2Date(VB6Wrapper.Mid(strExpiryDate, 3, 2) & VB6Wrapper.Mid(strExpiryDate, 1, 2))

                    'Find Total Months to get from start
                    lValidMonths = (VB6Wrapper.Year(dtExpiryDate) * 12) + VB6Wrapper.Month(dtExpiryDate) - lExpiryDatePosition + 1
                    ' Counts months as year*12+month and steps back validity-1 months. Expiry
                    ' "2712" (December 2027) with "36" gives 24301, whose remainder 1 yields start
                    ' month "01" and year 2025, hence "2501". That is 36 months inclusive.
                    If lValidMonths Mod 12 = 0 Then
                        sStartMonth = "12"
                        ' A remainder of 0 means December, and dividing by 12 lands one year too
                        ' high. Expiry December 2027 with "13" gives 24324, which becomes "12" and
                        ' 2027-1, hence "2612".
                        sValidYears = VB6Wrapper.Mid(CType((lValidMonths / 12) - 1, String), 3, 2)
                    Else
                        sStartMonth = CType(lValidMonths Mod 12, String)
                        If VB6Wrapper.Len(sStartMonth) = 1 Then
                            sStartMonth = "0" & sStartMonth
                        End If
                        sValidYears = CType((lValidMonths - CType(sStartMonth, Short)) / 12, String)
                        ' Keeps the last two digits of the four-digit year, so the result is in
                        ' YYMM order like the expiry.
                        sValidYears = VB6Wrapper.Mid(sValidYears, 3, 2)
                    End If
                    Me.m_strStartDate = sValidYears & sStartMonth

                End If

            End If

            GetStartDate = 0

        Catch ex As Exception

            Me.m_strErrorMessage = "TPRSwipeData.GetStartDate() Failed - " & ex.Message
            Me.m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

            GetStartDate = 1

        End Try

    End Function

    ''' <summary>
    ''' Two-digit years up to 60 map to 2000-2060 and higher ones to 1961-1999. For example, "27"
    ''' gives 2027 and "75" gives 1975.
    ''' </summary>
    Private Function ConvertMMYY2Date(ByVal strMMYY As String) As Date

        Dim iYear As Short
        Dim iMonth As Short


        iYear = CType(VB6Wrapper.Mid(strMMYY, 3, 2), Short)
        iMonth = CType(VB6Wrapper.Mid(strMMYY, 1, 2), Short)
        If iYear <= 60 Then
            iYear = CType(2000 + iYear, Short)
        Else
            iYear = CType(1900 + iYear, Short)
        End If

        ' Always the first day of the month, since only month arithmetic is done on the result.
        ConvertMMYY2Date = VB6Wrapper.DateSerial(iYear, iMonth, 1)

    End Function

    ''' <summary>
    ''' These properties return the state left by the most recent calls and are meaningful only
    ''' after a successful return.
    ''' </summary>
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

    ReadOnly Property strCardNumber() As String
        Get
            strCardNumber = m_strCardNumber
        End Get
    End Property

    ReadOnly Property strExpiryDate() As String
        Get
            strExpiryDate = m_strExpiryDate
        End Get
    End Property

    ReadOnly Property strStartDate() As String
        Get
            strStartDate = m_strStartDate
        End Get
    End Property

    ReadOnly Property strIssueNo() As String
        Get
            strIssueNo = m_strIssueNo
        End Get
    End Property

    ReadOnly Property strServiceCode() As String
        Get
            strServiceCode = m_strServiceCode
        End Get
    End Property

    ReadOnly Property strTrack2Data() As String
        Get
            strTrack2Data = m_strTrack2Data
        End Get
    End Property

End Class
