' Chooses which force-online reason applies to an EMV transaction from three 10-character hex
' strings: the TVR and the online TAC and IAC. GetResultantTVR parses each string into five bytes
' with Conv2DigitHexToInteger and ConvertHexDigitToInt. It keeps only the TVR bits that either
' action code also sets. GetForceOnlineType then maps specific resultant bits to reasons, clears
' each bit it handles, and treats any bit left over as a CAD case. Every candidate reason goes
' through AdjustForceOnline, which keeps the current reason unless the new one ranks above it, so
' the highest-ranked reason wins.
Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

Public Class PRClientEmvForceOnline
    Private Const SUCCESS As Integer = 0
    Private Const gintNO_ERROR As Integer = 0
    Private Const FAILURE As Integer = 1

    ''' <summary>
    ''' Returns PRDECIDE when any input is not exactly 10 characters, because the parse then fails
    ''' and lHighestForceOnlineType is never adjusted. The FO_CAD default set first is returned only
    ''' if an exception is caught after it.
    ''' </summary>
    Public Function GetForceOnlineType(ByVal strTacOnline As String, ByVal strIacOnline As String, ByVal strTvr As String) As PRClientTransInfo.PRTRANSINFO_FORCEONLINE
        Dim iResultantTvr(4) As Short

        Try
            GetForceOnlineType = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD    'initial default

            ' No Case in AdjustForceOnline names PRDECIDE, so the first adjustment falls to Case
            ' Else and takes the new reason as is.
            Dim lHighestForceOnlineType As PRClientTransInfo.PRTRANSINFO_FORCEONLINE = PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PRDECIDE

            If GetResultantTVR(strTacOnline, strIacOnline, strTvr, iResultantTvr) = gintNO_ERROR Then
                ' An all-zero resultant means neither action code enables any bit set in the TVR;
                ' the result is then ICC.
                If NoBitsSetInTvr(iResultantTvr) Then 'we're online & PR doesn't need to DIY
                    AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC)
                Else
                    ' Byte index 1 is characters 3-4 of the string. Each known bit is mapped to a
                    ' reason and then cleared, so the final check sees only bits that no branch
                    ' handled.
                    If (iResultantTvr(1) And &H40) <> 0 Then
                        AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED)
                        iResultantTvr(1) = iResultantTvr(1) And Not &H40S
                    End If
                    If (iResultantTvr(1) And &H20) <> 0 Then
                        AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD)
                        iResultantTvr(1) = iResultantTvr(1) And Not &H20S
                    End If
                    If (iResultantTvr(1) And &H8) <> 0 Then
                        AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD)
                        iResultantTvr(1) = iResultantTvr(1) And Not &H8S
                    End If
                    ' Worked example: resultant byte 3 = &H90 first gives OVERFLOORLIMIT, and
                    ' CADRANDOM then replaces it because AdjustForceOnline ranks CADRANDOM higher.
                    ' If byte 1 were also &H40, CARDEXPIRED would already be set and neither of
                    ' these would replace it.
                    If (iResultantTvr(3) And &H80) <> 0 Then
                        AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_OVERFLOORLIMIT)
                        iResultantTvr(3) = iResultantTvr(3) And Not &H80S
                    End If
                    If (iResultantTvr(3) And &H10) <> 0 Then
                        AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CADRANDOM)
                        iResultantTvr(3) = iResultantTvr(3) And Not &H10S
                    End If

                    ' Any bit still set, in any of the five bytes, pushes the result to CAD, which
                    ' outranks every bit-mapped reason. For example, byte 0 = &H80 together with
                    ' byte 1 = &H40 gives CAD, not CARDEXPIRED.
                    If Not NoBitsSetInTvr(iResultantTvr) Then
                        AdjustForceOnline(lHighestForceOnlineType, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD) 'we go online
                    End If
                End If
            End If

            GetForceOnlineType = lHighestForceOnlineType
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' iResultantTvr needs at least five elements (indexes 0-4). It is written only when all three
    ''' strings are 10 characters long; otherwise the function returns FAILURE and the array is left
    ''' untouched.
    ''' </summary>
    Private Function GetResultantTVR(ByVal strTacOnline As String, ByVal strIacOnline As String, ByVal strTvr As String, ByRef iResultantTvr() As Short) As Integer
        Dim iTacOnline(4) As Short
        Dim iIacOnline(4) As Short
        Dim iTvr(4) As Short

        Try
            GetResultantTVR = FAILURE

            If Len(strTvr) = 10 And Len(strTacOnline) = 10 And Len(strIacOnline) = 10 Then
                iTvr(0) = Conv2DigitHexToInteger(Mid$(strTvr, 1, 2))
                iTvr(1) = Conv2DigitHexToInteger(Mid$(strTvr, 3, 2))
                iTvr(2) = Conv2DigitHexToInteger(Mid$(strTvr, 5, 2))
                iTvr(3) = Conv2DigitHexToInteger(Mid$(strTvr, 7, 2))
                iTvr(4) = Conv2DigitHexToInteger(Mid$(strTvr, 9, 2))

                iTacOnline(0) = Conv2DigitHexToInteger(Mid$(strTacOnline, 1, 2))
                iTacOnline(1) = Conv2DigitHexToInteger(Mid$(strTacOnline, 3, 2))
                iTacOnline(2) = Conv2DigitHexToInteger(Mid$(strTacOnline, 5, 2))
                iTacOnline(3) = Conv2DigitHexToInteger(Mid$(strTacOnline, 7, 2))
                iTacOnline(4) = Conv2DigitHexToInteger(Mid$(strTacOnline, 9, 2))

                iIacOnline(0) = Conv2DigitHexToInteger(Mid$(strIacOnline, 1, 2))
                iIacOnline(1) = Conv2DigitHexToInteger(Mid$(strIacOnline, 3, 2))
                iIacOnline(2) = Conv2DigitHexToInteger(Mid$(strIacOnline, 5, 2))
                iIacOnline(3) = Conv2DigitHexToInteger(Mid$(strIacOnline, 7, 2))
                iIacOnline(4) = Conv2DigitHexToInteger(Mid$(strIacOnline, 9, 2))

                ' A TVR bit survives only if the TAC or the IAC also sets it. For example, TVR
                ' &H48, TAC &H08 and IAC &H00 give &H08.
                iResultantTvr(0) = iTvr(0) And (iTacOnline(0) Or iIacOnline(0))
                iResultantTvr(1) = iTvr(1) And (iTacOnline(1) Or iIacOnline(1))
                iResultantTvr(2) = iTvr(2) And (iTacOnline(2) Or iIacOnline(2))
                iResultantTvr(3) = iTvr(3) And (iTacOnline(3) Or iIacOnline(3))
                iResultantTvr(4) = iTvr(4) And (iTacOnline(4) Or iIacOnline(4))

                GetResultantTVR = SUCCESS
            End If
        Catch ex As Exception
            'do nothing
        End Try
    End Function

    ''' <summary>
    ''' Two characters are read as high then low nibble, so "4A" gives 4*16 + 10 = 74. A
    ''' one-character string gives the value of that single digit, and any other length gives 0.
    ''' </summary>
    Private Function Conv2DigitHexToInteger(ByVal strHex As String) As Short
        Dim iPos As Short

        Try
            iPos = 0

            Select Case Len(strHex)
                Case 1
                    iPos = iPos + ConvertHexDigitToInt(Mid$(strHex, 1, 1))
                Case 2
                    iPos = ConvertHexDigitToInt(Mid$(strHex, 1, 1)) * 16
                    iPos = iPos + ConvertHexDigitToInt(Mid$(strHex, 2, 1))
            End Select

            Conv2DigitHexToInteger = iPos
        Catch ex As Exception
            'do nothing
        End Try

    End Function

    ''' <summary>
    ''' Only digits and upper-case A-F match a Case. Any other character, including lower-case a-f,
    ''' falls through and returns the default 0, so "4a" converts to 64.
    ''' </summary>
    Private Function ConvertHexDigitToInt(ByVal strHexDigit As String) As Short

        Select Case strHexDigit
            Case "1", "2", "3", "4", "5", "6", "7", "8", "9", "0"
                ConvertHexDigitToInt = TextUtils.ConvertToInt(strHexDigit)
            Case "A"
                ConvertHexDigitToInt = 10
            Case "B"
                ConvertHexDigitToInt = 11
            Case "C"
                ConvertHexDigitToInt = 12
            Case "D"
                ConvertHexDigitToInt = 13
            Case "E"
                ConvertHexDigitToInt = 14
            Case "F"
                ConvertHexDigitToInt = 15
        End Select

    End Function

    ''' <summary>
    ''' True only when all five bytes are zero; the array is not changed even though it is passed
    ''' ByRef.
    ''' </summary>
    Private Function NoBitsSetInTvr(ByRef iTvr() As Short) As Boolean
        If iTvr(0) = 0 And iTvr(1) = 0 And iTvr(2) = 0 And iTvr(3) = 0 And iTvr(4) = 0 Then
            NoBitsSetInTvr = True
        Else
            NoBitsSetInTvr = False
        End If
    End Function

    ''' <summary>
    ''' Replaces lCurrentValue with lNewValue only when the new value is listed under the current
    ''' one. This gives a ranking from weakest to strongest: OVERFLOORLIMIT, CADRANDOM, FORCE, then
    ''' CARDEXPIRED and NEWCARD (neither replaces the other), PREVALIDCARD, ICC, CAD, and last
    ''' FORCEREFERRAL and FORCEDECLINE. A current value outside these cases, such as PRDECIDE, is
    ''' overwritten without any check.
    ''' </summary>
    Private Sub AdjustForceOnline(ByRef lCurrentValue As PRClientTransInfo.PRTRANSINFO_FORCEONLINE, ByVal lNewValue As PRClientTransInfo.PRTRANSINFO_FORCEONLINE)
        Select Case lCurrentValue
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE
                        lCurrentValue = lNewValue
                End Select
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD
                        lCurrentValue = lNewValue
                End Select
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD
                        lCurrentValue = lNewValue
                End Select
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED, PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD
                        lCurrentValue = lNewValue
                End Select
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD
                        lCurrentValue = lNewValue
                End Select
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CADRANDOM
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD
                        lCurrentValue = lNewValue
                End Select
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_OVERFLOORLIMIT
                Select Case lNewValue
                    Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_ICC,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CAD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CARDEXPIRED,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_PREVALIDCARD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_NEWCARD,
                    PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_CADRANDOM
                        lCurrentValue = lNewValue
                End Select
            ' Referral and decline are final: once either is set, no new value changes it.
            Case PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEREFERRAL,
            PRClientTransInfo.PRTRANSINFO_FORCEONLINE.PRTRANSINFO_FO_FORCEDECLINE
            Case Else
                lCurrentValue = lNewValue
        End Select
    End Sub

End Class
