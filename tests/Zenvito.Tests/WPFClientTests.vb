Imports Xunit
Imports Zenvito.Library.WPFClient

' The amount entry of the WPF screens (030): WPFConstants runs without a window, so it runs here.
Public Class WPFClientTests
    Implements IDisposable

    Public Sub New()
        Zenvito.Library.Localisation.LocalisationLibrary.IntialiseLibrary("en-IE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Zenvito.Library.Localisation.LocalisationLibrary.ResetCulture()
    End Sub

    <Fact>
    Public Sub KeypadBuildsAnAmountInMinorUnitsAndDeleteTakesItBack()
        Dim amount As String = ""
        For Each key As String In {"Button1", "Button2", "Button0", "Button5"}
            WPFConstants.ProcessNumericKeyPress(key, 2, 0, amount, 0)
        Next
        Assert.Equal("12.05", amount)

        WPFConstants.ProcessDeleteKey(amount, 2, 0)
        Assert.Equal("1.20", amount)
        ' A field typed up to its limit of 10 can still be shortened.
        amount = "1234567.89"
        WPFConstants.ProcessDeleteKey(amount, 2, 0)
        Assert.Equal("123456.78", amount)
        ' Down to zero the field is blanked.
        amount = "0.05"
        WPFConstants.ProcessDeleteKey(amount, 2, 0)
        Assert.Equal("", amount)
    End Sub

    <Fact>
    Public Sub DeleteKeepsAnAmountBelowOneWhereTheDecimalSeparatorIsAComma()
        Zenvito.Library.Localisation.LocalisationLibrary.IntialiseLibrary("de-DE")
        Try
            Dim amount As String = "1,20"
            WPFConstants.ProcessDeleteKey(amount, 2, 0)
            Assert.Equal("0,12", amount)
        Finally
            Zenvito.Library.Localisation.LocalisationLibrary.IntialiseLibrary("en-IE")
        End Try
    End Sub

    <Fact>
    Public Sub WithoutDecimalsDigitsAreKeptAsTypedUpToTheMaximumLength()
        Dim number As String = ""
        For Each key As String In {"Button0", "Button7", "Button3", "Button9"}
            WPFConstants.ProcessNumericKeyPress(key, 0, 3, number, 0)
        Next
        Assert.Equal("073", number)
        WPFConstants.ProcessDeleteKey(number, 0, 0)
        Assert.Equal("07", number)
    End Sub

    <Fact>
    Public Sub ExpFormatUsesTheExponentAndTheMaximumLength()
        Assert.Equal("0.005", WPFConstants.ExpFormat(3, "", "5", 10, False, 0))
        Assert.Equal("12.345", WPFConstants.ExpFormat(3, "1.234", "5", 10, False, 0))
        ' A full field keeps its text and drops the key; text that is no amount clears the field.
        Assert.Equal("1234.56", WPFConstants.ExpFormat(2, "1234.56", "7", 7, False, 0))
        Assert.Equal("", WPFConstants.ExpFormat(2, "abc", "7", 10, False, 0))
        ' Backspace inside the number removes the digit at the cursor.
        Assert.Equal("1.35", WPFConstants.ExpFormat(2, "12.35", "BS", 10, False, 1))
        ' After the decimal separator too, also where the leading 0 is stripped.
        Assert.Equal("1.25", WPFConstants.ExpFormat(2, "12.35", "BS", 10, False, 3))
        Assert.Equal("0.05", WPFConstants.ExpFormat(2, "0.15", "BS", 10, False, 2))
    End Sub

End Class
