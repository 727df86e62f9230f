Option Strict On
Option Explicit On
Option Compare Binary

'----------------------------------------------------------------------------------------------------
' Member of Zenvito.Library.Common
'-----------------------------------------------------------------------------------------------------
''' <summary>
''' Converts between yyyyMMdd and yyyyMMddHHmmss text, HHmmss times, DateTime values and seconds
''' since 1970-01-01. A failure is logged and returns a default (0, "", False or
''' DateTime.MinValue) instead of throwing, except where noted below.
''' </summary>
Public Class DateTimeUtils

    ''' <summary>
    ''' Accepts a datetime variable and returns it in yyyyMMdd format
    ''' </summary>
    ''' <param name="inputDate">Date to be converted</param>
    ''' <returns>Function Value - Date in yyyyMMdd format</returns>
    Public Shared Function DateToYYYYMMDD(ByVal inputDate As DateTime) As String

        Dim formattedString As String = ""

        ' DateTime.MinValue stands for "no date" and gives an empty string. A caller that
        ' appends a time to it gets a string too short to parse.
        If inputDate = DateTime.MinValue Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        Else
            formattedString = inputDate.ToString("yyyyMMdd")
        End If

        Return formattedString

    End Function

    ''' <summary>
    ''' This function converts an input time in hhmmss format to the corresponding number of seconds
    ''' </summary>
    ''' <param name="inputTime">Input time in HHmmss format</param>
    ''' <returns>Integer - Number of seconds</returns>
    Public Shared Function HHmmssToSeconds(ByVal inputTime As String) As Integer

        Dim seconds As Integer = 0

        If inputTime Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        If inputTime.Length = 6 Then
            If TextUtils.IsNumeric(inputTime) Then
                ' The fields are not range-checked: "013005" gives 5405 and "996060" gives
                ' 360060. Invalid input also returns 0, the same result as "000000".
                seconds = CInt(inputTime.Substring(0, 2)) * 3600 + CInt(inputTime.Substring(2, 2)) * 60 + CInt(inputTime.Substring(4, 2))
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid inputy time value (", inputTime, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            End If
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid inputy time value (", inputTime, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        End If

        Return seconds

    End Function

    ''' <summary>
    ''' This function converts an input .NET date to the corresponding number of seconds since 1970/01/01
    ''' </summary>
    ''' <param name="inputDate">.NET date to be converted</param>
    ''' <returns>Long - Number of seconds since 1970/01/01</returns>
    Public Shared Function DateToUtc(ByVal inputDate As DateTime) As Long

        Dim utcTime As Long = 0

        ' MinValue returns 0, the same value as the epoch itself.
        If inputDate = DateTime.MinValue Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        Else
            ' If the date falls inside daylight saving time in the machine's local time zone,
            ' it is moved back one hour before counting. UtcToDate adds that hour back.
            If inputDate.IsDaylightSavingTime Then 'what about countries that put the clock forward an hour
                inputDate = inputDate.AddSeconds(-3600)
            End If
            ' The subtraction ignores the Kind of inputDate. Outside daylight saving,
            ' 1970-01-02 00:00 gives 86400. CLng rounds fractional seconds to the nearest
            ' whole second.
            Dim span As TimeSpan = inputDate - New DateTime(1970, 1, 1)
            utcTime = CLng(span.TotalSeconds)
        End If

        Return utcTime

    End Function

    ''' <summary>
    ''' This function converts an input .NET date to the corresponding number of milliseconds since 1970/01/01
    ''' </summary>
    ''' <param name="inputDate">.NET date to be converted</param>
    ''' <returns>Long - Number of milliseconds since 1970/01/01</returns>
    Public Shared Function DateToUtcWithMs(ByVal inputDate As DateTime) As Long

        ' Same rules as DateToUtc but counted in milliseconds, so 1970-01-01 00:00:01.5 gives
        ' 1500.
        Dim utcTime As Long = 0

        If inputDate = DateTime.MinValue Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        Else
            If inputDate.IsDaylightSavingTime Then 'what about countries that put the clock forward an hour
                inputDate = inputDate.AddSeconds(-3600)
            End If
            Dim span As TimeSpan = inputDate - New DateTime(1970, 1, 1)
            utcTime = CLng(span.TotalMilliseconds)
        End If

        Return utcTime

    End Function

    ''' <summary>
    ''' This function converts an input date in yyyymmddhhmmss format to the corresponding UTC
    ''' </summary>
    ''' <param name="inputDate">Input date in YYYYMMDDhhmmss format</param>
    ''' <param name="dontLogInvalidLengthDateError">Suppresses logging of an invalid date value</param>
    ''' <returns>Integer - The corresponding UTC (seconds from 1970/01/01</returns>
    Public Shared Function YYYYMMDDhhmmsstoUTC(ByVal inputDate As String, Optional ByVal dontLogInvalidLengthDateError As Boolean = False) As Integer

        Dim utcTime As Integer = 0

        If inputDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' Only exactly 14 characters are parsed. The flag silences both the length and the
        ' non-numeric log entries, but not the Nothing one.
        If inputDate.Length = 14 Then
            If TextUtils.IsNumeric(inputDate) Then
                ' Unlike IsYYYYMMDDhhmmssValid, there is no Try here. An impossible field such
                ' as month 13 or hour 24 throws ArgumentOutOfRangeException to the caller.
                Dim dateFromString As New DateTime(CInt(inputDate.Substring(0, 4)), CInt(inputDate.Substring(4, 2)), CInt(inputDate.Substring(6, 2)), CInt(inputDate.Substring(8, 2)), CInt(inputDate.Substring(10, 2)), CInt(inputDate.Substring(12, 2)))
                If dateFromString.IsDaylightSavingTime Then 'what about countries that put the clock forward an hour
                    dateFromString = dateFromString.AddSeconds(-3600)
                End If
                Dim span As TimeSpan = dateFromString - New DateTime(1970, 1, 1)
                ' The result is an Integer, so totals above Integer.MaxValue seconds (about 68
                ' years after 1970) make CInt throw OverflowException.
                utcTime = CInt(span.TotalSeconds)
            Else
                If Not dontLogInvalidLengthDateError Then
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid date value (", inputDate, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                End If
            End If
        Else
            If Not dontLogInvalidLengthDateError Then 'these is no need to log this upstream if the lower layer has already done so. this code has too many parameters!!!
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid date value (", inputDate, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            End If
        End If

        Return utcTime

    End Function
    ''' <summary>
    ''' Checks whether an input string in yyyymmddhhmmss format holds a valid date and time
    ''' </summary>
    ''' <param name="inputDate">Input date in YYYYMMDDhhmmss format</param>
    ''' <returns>Boolean - Date is valid (True) or not (False)</returns>
    Public Shared Function IsYYYYMMDDhhmmssValid(ByVal inputDate As String) As Boolean

        Dim returnValue As Boolean = False
        Dim dateFromString As DateTime
        Dim span As TimeSpan

        If inputDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        If inputDate.Length = 14 Then
            If TextUtils.IsNumeric(inputDate) Then
                ' Any exception while building the date, such as from day 00 or month 13, is
                ' logged and gives False.
                Try
                    dateFromString = New DateTime(CInt(inputDate.Substring(0, 4)), CInt(inputDate.Substring(4, 2)), CInt(inputDate.Substring(6, 2)), CInt(inputDate.Substring(8, 2)), CInt(inputDate.Substring(10, 2)), CInt(inputDate.Substring(12, 2)))
                    If dateFromString.IsDaylightSavingTime Then 'what about countries that put the clock forward an hour
                        dateFromString = dateFromString.AddSeconds(-3600)
                    End If
                    span = dateFromString - New DateTime(1970, 1, 1)
                    ' True does not mean YYYYMMDDhhmmsstoUTC will succeed. Years far enough
                    ' past 1970 pass this check but overflow that function's Integer result.
                    returnValue = True

                Catch ex As Exception
                    ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Date is not a valid date [", inputDate, "]", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                End Try
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid date value (", inputDate, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            End If
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid date value (", inputDate, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' This function converts an input date/time in yyyymmddhhmmss or rrrrrrrrhhmmss format
    ''' to the corresponding UTC. rrrrrrrrhhmmss represents a relative date
    ''' </summary>
    ''' <param name="inputDate">Input date in YYYYMMDDhhmmss or rrrrrrrrhhmmss format</param>
    ''' <returns>Integer - Corresponding UTC</returns>
    Public Shared Function RelativeYYYYMMDDhhmmsstoUTC(ByVal inputDate As String) As Integer

        Dim utcTime As Integer = 0

        If inputDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' The layout is an 8-character day part followed by HHmmss, and the time part must be
        ' numeric in every case.
        If inputDate.Length = 14 Then
            If TextUtils.IsNumeric(inputDate.Substring(8, 6)) Then
                ' An all-numeric input is treated as an absolute date and is handled by
                ' YYYYMMDDhhmmsstoUTC, with logging on.
                If TextUtils.IsNumeric(inputDate) Then
                    utcTime = YYYYMMDDhhmmsstoUTC(inputDate)
                Else
                    ' Relative dates start from today's local date with the given time of day.
                    ' An hour above 23, or a minute or second above 59, makes the constructor
                    ' throw. IsRelativeDateTimeValid checks those ranges beforehand.
                    Dim currentDate As DateTime = DateTime.Today
                    Dim dateFromString As New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, TextUtils.ConvertToInt(inputDate.Substring(8, 2)), TextUtils.ConvertToInt(inputDate.Substring(10, 2)), TextUtils.ConvertToInt(inputDate.Substring(12, 2)))
                    ' The prefix comparison ignores case. YYYYYYYY goes back one day and
                    ' TTTTTTTT keeps today. Any other prefix goes back by the value
                    ' ConvertToInt gives for GetNumericsAtEndOfString of that prefix.
                    If inputDate.Substring(0, 8).ToUpper = "YYYYYYYY" Then
                        dateFromString = dateFromString.AddDays(-1)
                    ElseIf inputDate.Substring(0, 8).ToUpper <> "TTTTTTTT" Then
                        Dim decrement As Integer = TextUtils.ConvertToInt(TextUtils.GetNumericsAtEndOfString(inputDate.Substring(0, 8)))
                        dateFromString = dateFromString.AddDays(CDbl(decrement * -1))
                    End If
                    If dateFromString.IsDaylightSavingTime Then 'what about countries that put the clock forward an hour
                        dateFromString = dateFromString.AddSeconds(-3600)
                    End If
                    Dim span As TimeSpan = dateFromString - New DateTime(1970, 1, 1)
                    utcTime = CInt(span.TotalSeconds)
                End If
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid date value (", inputDate, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            End If
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Invalid date value (", inputDate, ")", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        End If

        Return utcTime

    End Function
    ''' <summary>
    ''' This function converts a numeric date in yyymmdd format to a corresponding date value
    ''' </summary>
    ''' <param name="inputDate">Numeric date in YYYYMMDD format</param>
    ''' <returns>Date - The corresponding data value</returns>
    Public Shared Function YYYYMMDDtoDate(ByVal inputDate As String) As DateTime

        Dim convertedDate As DateTime = DateTime.MinValue

        If inputDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values() passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' Any failure returns MinValue, which DateToYYYYMMDD and DateToUtc treat as "no date".
        ' A day past the end of its month throws ArgumentOutOfRangeException instead.
        If inputDate.Length = 8 Then
            If TextUtils.IsNumeric(inputDate) Then
                convertedDate = New DateTime(CInt(inputDate.Substring(0, 4)), CInt(inputDate.Substring(4, 2)), CInt(inputDate.Substring(6, 2)))
            Else
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Input date value (", inputDate, ") is invalid", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            End If
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Input date value (", inputDate, ") is invalid", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        End If

        Return convertedDate

    End Function

    ''' <summary>
    ''' This function converts UTC into date
    ''' </summary>
    ''' <param name="inputUtc">Input UTC</param>
    ''' <returns>Date - Corresponding date</returns>
    Public Shared Function UtcToDate(ByVal inputUtc As Long) As DateTime

        ' 0 gives 1970-01-01 00:00:00 with Kind Unspecified, and negative values give dates
        ' before 1970. A value beyond the DateTime range makes AddSeconds throw
        ' ArgumentOutOfRangeException.
        Dim utcDateTime As DateTime = DateTime.MinValue

        utcDateTime = New Date(1970, 1, 1)
        utcDateTime = utcDateTime.AddSeconds(inputUtc)

        'BUG 24/11/2006 the daylight savings adjust needs to take place before we create the final date time
        'not add one hour after!!!!
        If utcDateTime.IsDaylightSavingTime Then 'what about countries that put the clock forward an hour
            ' Adds back the hour that DateToUtc subtracts for daylight saving dates.
            inputUtc += 3600
        End If

        utcDateTime = New Date(1970, 1, 1)
        utcDateTime = utcDateTime.AddSeconds(inputUtc)

        Return utcDateTime

    End Function

    ''' <summary>
    ''' Applies the same daylight saving adjustment as UtcToDate before formatting.
    ''' </summary>
    Public Shared Function UtcToDateString(ByVal inputUtc As Long, Optional ByVal includeMilliSeconds As Boolean = False) As String

        Dim utcDateTime As DateTime

        utcDateTime = New Date(1970, 1, 1)
        utcDateTime = utcDateTime.AddSeconds(inputUtc)

        If utcDateTime.IsDaylightSavingTime Then
            inputUtc += 3600 'what about countries that put the clock forward an hour
        End If

        ' The "O" format of an Unspecified-kind date has no offset suffix. Only whole seconds
        ' are added, so the fraction is always zeros, as in 1970-01-01T00:00:00.0000000.
        If includeMilliSeconds Then
            utcDateTime = New DateTime(1970, 1, 1)
            utcDateTime = utcDateTime.AddSeconds(inputUtc)
            Return utcDateTime.ToString("O")
        Else
            utcDateTime = New DateTime(1970, 1, 1)
            utcDateTime = utcDateTime.AddSeconds(inputUtc)
            Return utcDateTime.ToString("yyyy-MM-dd HH:mm:ss")
        End If

    End Function

    ''' <summary>
    ''' This function converts a local .NET date to GMT.NET date
    ''' </summary>
    ''' <param name="inputDate">Local .NET date</param>
    ''' <returns>Date - GMT (UTC) DateTime</returns>
    Public Shared Function DateToGmtDate(ByVal inputDate As DateTime) As DateTime

        Dim utcInteger As Long = 0
        Dim utcDateTime As DateTime

        ' A MinValue input comes back as 1970-01-01 because DateToUtc returns 0. The only
        ' shift applied is the daylight saving hour that DateToUtc removes.
        utcInteger = DateToUtc(inputDate)
        utcDateTime = New DateTime(1970, 1, 1)
        utcDateTime = utcDateTime.AddSeconds(utcInteger)

        Return utcDateTime

    End Function

    ''' <summary>
    ''' This function tests whether the input string contains a valid
    ''' hh (hours), mm (minutes) and ss (seconds) in HHmmss format
    ''' </summary>
    ''' <param name="inputTime">String to be validated</param>
    ''' <returns>Boolean - Input string is Ok (True) or not (False)</returns>
    Public Shared Function IsValidhhmmss(ByVal inputTime As String) As Boolean

        Dim returnValue As Boolean = False

        ' inputTime must not be Nothing, because there is no null check and .Length throws
        ' NullReferenceException. The accepted ranges are 00-23, 00-59 and 00-59, so a leap
        ' second of 60 is rejected.
        If inputTime.Length = 6 Then
            If TextUtils.IsNumeric(inputTime, False, False) Then
                If TextUtils.ConvertToInt(inputTime.Substring(0, 2)) <= 23 Then
                    If TextUtils.ConvertToInt(inputTime.Substring(2, 2)) <= 59 Then
                        If TextUtils.ConvertToInt(inputTime.Substring(4, 2)) <= 59 Then
                            returnValue = True
                        End If
                    End If
                End If
            End If
        End If

        Return returnValue

    End Function

    Public Shared Function YYYYMMDDtoDDdashMMdashYYYY(ByVal yyyymmdd As String) As String

        Dim returnValue As String = ""

        If yyyymmdd Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf (yyyymmdd.Length <> 8) Or (Not TextUtils.IsNumeric(yyyymmdd)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Passed date is not in a valid yyyyMMdd format. " _
                                                                                    & "Value=", yyyymmdd, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        Else
            ' Only length and digits are checked, not the calendar: "12345678" gives
            ' "78-56-1234".
            returnValue = TextUtils.Concatenate(yyyymmdd.Substring(6, 2), "-", _
                                        yyyymmdd.Substring(4, 2), "-", _
                                        yyyymmdd.Substring(0, 4), "", "", "", "", "", "", "", "", "", "")
        End If

        Return returnValue

    End Function

    Public Shared Function IsRelativeDateTimeValid(ByVal rrrrrrrrhhmmss As String) As Boolean

        Dim returnValue As Boolean = False

        If rrrrrrrrhhmmss Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        If rrrrrrrrhhmmss.Length <> 14 Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Relative date parameter should by 14 chars in length. Value=", rrrrrrrrhhmmss, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
            Exit Function
        Else
            ' Or and And do not short-circuit here, so every test runs. An all-digit prefix is
            ' accepted without checking that it forms a real date, yet
            ' RelativeYYYYMMDDhhmmsstoUTC parses such input as an absolute date.
            If (rrrrrrrrhhmmss.Substring(0, 8).ToUpper = "YYYYYYYY" _
                Or rrrrrrrrhhmmss.Substring(0, 8).ToUpper = "TTTTTTTT" _
                Or TextUtils.IsNumeric(rrrrrrrrhhmmss.Substring(0, 8)) _
                Or TextUtils.GetNumericsAtEndOfString(rrrrrrrrhhmmss.Substring(0, 8)).Length > 0) _
                And IsValidhhmmss(rrrrrrrrhhmmss.Substring(8)) Then
                returnValue = True
            End If
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' This function converts from hhmmss to hh:mm:ss
    ''' </summary>
    ''' <param name="hhmmss"> a numeric timein hhmmss format</param>
    ''' <returns>time required</returns>
    Public Shared Function HHMMSStoHHcolonMMcolonSS(ByVal hhmmss As String) As String

        Dim returnValue As String = ""

        If hhmmss Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, New ErrorInfo, -1)
        ElseIf (hhmmss.Length <> 6) Or (Not TextUtils.IsNumeric(hhmmss)) Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Passed date is not in a valid hhmmss format. " _
                                                                                    & "Value=", hhmmss, "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        Else
            ' There is no range check: "996099" gives "99:60:99".
            returnValue = TextUtils.Concatenate(hhmmss.Substring(0, 2), ":", _
                                        hhmmss.Substring(2, 2), ":", _
                                        hhmmss.Substring(4, 2), "", "", "", "", "", "", "", "", "", "")
        End If

        Return returnValue

    End Function

    ''' <summary>
    ''' Checks that an input string actually conforms to a datetime format
    ''' </summary>
    ''' <param name="dateTimeString">String - Datetime to be checked</param>
    ''' <returns>Boolean - String is a datetime (True) or not (False)</returns>
    Public Shared Function IsDateTimeStringValid(ByVal dateTimeString As String) As Boolean

        Dim parsed As DateTime

        Try
            ' CDate parses with the current culture. Whether a day-first or month-first string
            ' passes therefore depends on the machine's settings.
            parsed = CDate(dateTimeString)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the number of seconds in the specified number of hours
    ''' </summary>
    ''' <param name="hours">Integer - Number of hours</param>
    ''' <returns>Integer - Number of seconds in the specified number of hours</returns>
    Public Shared Function GetSecondsFromHours(ByVal hours As Integer) As Integer
        ' With overflow checking on, hours above 596523 throw OverflowException, since 596523
        ' * 3600 = 2147482800.
        Return hours * 60 * 60
    End Function

    ''' <summary>
    ''' Converts an input date to a UTC value in a specific time
    ''' </summary>
    ''' <param name="inputDate"> .NET Datetime to be converted</param>
    ''' <param name="hhmmss">String - Specified time in hhmmss format</param>
    ''' <returns>Date - Date corresponding to the UTC</returns>
    Public Shared Function DateTimeToUTCDate(ByVal inputDate As DateTime, ByVal hhmmss As String) As DateTime

        Dim utc As Integer = 0

        ' An empty date string or a bad time leaves a string that is not 14 digits. The result
        ' is then 0, which is 1970-01-01 00:00:00. An hhmmss of Nothing adds no characters.
        utc = YYYYMMDDhhmmsstoUTC(DateToYYYYMMDD(inputDate) + hhmmss)

        Return UtcToDate(utc)

    End Function

    ''' <summary>
    ''' Converts an input date to a UTC value in a specific time
    ''' </summary>
    ''' <param name="inputDate"> .NET Datetime to be converted</param>
    ''' <param name="hhmmss">String - Specified time in hhmmss format</param>
    ''' <returns>Integer - UTC </returns>
    Public Shared Function DateTimeToUTC(ByVal inputDate As DateTime, ByVal hhmmss As String) As Integer

        ' Same rules as DateTimeToUTCDate, so a failed conversion returns 0.
        Return YYYYMMDDhhmmsstoUTC(DateToYYYYMMDD(inputDate) + hhmmss)

    End Function

    Public Shared Function SecondsToTime(ByVal seconds As Integer) As String

        Dim returnValue As String = ""
        Dim hh As Integer = 0       ' Hours
        Dim min As Integer = 0      ' Minutes

        ' For example, 3725 gives "01:02:05". Hours are not wrapped, so 90000 gives
        ' "25:00:00".
        hh = seconds \ 3600
        min = seconds \ 60 - hh * 60
        seconds = seconds Mod 60

        If seconds = 60 Then
            min = min + 1
            seconds = 0
        End If

        If min = 60 Then
            min = 0
            hh = hh + 1
        End If

        'this is at best goibg to give poroblems with hours over 23
        returnValue = Format(hh, "00") + ":" + Format(min, "00") + ":" + Format(seconds, "00")

        Return returnValue

    End Function

    Public Shared Function DDMMYYYYhhmmsstoDate(ByVal inputDate As String) As DateTime

        Dim convertedDate As DateTime = DateTime.MinValue

        If inputDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values() passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' There is no length check. Fewer than 14 characters makes Substring throw
        ' ArgumentOutOfRangeException, and characters past 14 are ignored. Fields are read in
        ' dd MM yyyy HH mm ss order.
        If TextUtils.IsNumeric(inputDate) Then
            convertedDate = New DateTime( _
                CInt(inputDate.Substring(4, 4)), _
                CInt(inputDate.Substring(2, 2)), _
                CInt(inputDate.Substring(0, 2)), _
                CInt(inputDate.Substring(8, 2)), _
                CInt(inputDate.Substring(10, 2)), _
                CInt(inputDate.Substring(12, 2)))
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Input date value (", inputDate, ") is invalid", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        End If

        Return convertedDate

    End Function

    ''' <summary>
    ''' This function converts a numeric date in yyymmddhhmmss format to a corresponding date value
    ''' </summary>
    ''' <param name="inputDate">Numeric date in YYYYMMDDhhmmss format</param>
    ''' <returns>Date - The corresponding data value</returns>
    Public Shared Function YYYYMMDDhhmmsstoDate(ByVal inputDate As String) As DateTime

        Dim convertedDate As DateTime = DateTime.MinValue

        If inputDate Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, "Null values() passed", 0, New ErrorInfo, -1)
            Exit Function
        End If

        ' Same length rule as DDMMYYYYhhmmsstoDate, with fields in yyyy MM dd HH mm ss order.
        ' An impossible date throws ArgumentOutOfRangeException.
        If TextUtils.IsNumeric(inputDate) Then
            convertedDate = New DateTime( _
                CInt(inputDate.Substring(0, 4)), _
                CInt(inputDate.Substring(4, 2)), _
                CInt(inputDate.Substring(6, 2)), _
                CInt(inputDate.Substring(8, 2)), _
                CInt(inputDate.Substring(10, 2)), _
                CInt(inputDate.Substring(12, 2)))
        Else
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Error, TextUtils.Concatenate("Input date value (", inputDate, ") is invalid", "", "", "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
        End If

        Return convertedDate

    End Function


End Class
