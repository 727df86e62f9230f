Imports System.Globalization
Imports System.Threading
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Localisation

Public Class LocalisationTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit disposes the class after each test, so the library language and the thread culture are
    ''' reset and never leak into the next test.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        LocalisationLibrary.IntialiseLibrary("en-IE")
        LocalisationLibrary.ResetCulture()
    End Sub

    <Fact>
    Public Sub EveryMessageHasATextAndNumbersFindTheirMessage()
        LocalisationLibrary.IntialiseLibrary("en-IE")
        ' Every enum member must have non-empty text; the member name is the assertion's message
        ' so a failure names the culprit.
        For Each message As LocalisationLibrary.MessageStrings In [Enum].GetValues(GetType(LocalisationLibrary.MessageStrings))
            Assert.False(String.IsNullOrEmpty(LocalisationLibrary.GetLocalisedString(message)), message.ToString())
        Next
        Assert.Equal("KEEP THIS COPY FOR YOUR RECORDS", LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.PRNMSG_KEEPCOPY))
        ' 029 passes the card-check messages by number
        Assert.Equal(LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.msgidExpiryDateInvalid), LocalisationLibrary.GetLocalisedString(113))
        ' A number with no message returns an empty string.
        Assert.Equal("", LocalisationLibrary.GetLocalisedString(98))
    End Sub

    <Fact>
    Public Sub AnUnknownOrMissingLanguageFallsBackToEnglish()
        ' An unknown code, an empty string and Nothing each fall back to en-IE.
        For Each code As String In {"xx-QQ", "", Nothing}
            LocalisationLibrary.IntialiseLibrary(code)
            Assert.Equal("en-IE", LocalisationLibrary.GetCultureInfo().Name)
            Assert.Equal("OK", LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.Ok))
        Next
        ' A known language without its own texts shows the English ones
        LocalisationLibrary.IntialiseLibrary("de-DE")
        Assert.Equal("Remove card", LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.RemoveCard))
    End Sub

    <Fact>
    Public Sub TheLanguageSetsTheCultureAndDecimalSeparatorUntilReset()
        ' IntialiseLibrary also sets the thread culture, so the starting culture is kept to
        ' compare after ResetCulture.
        Dim before As CultureInfo = Thread.CurrentThread.CurrentCulture
        LocalisationLibrary.IntialiseLibrary("fr-FR")
        Assert.Equal(",", LocalisationLibrary.GetDecimalSeparator())
        Assert.Equal("fr-FR", Thread.CurrentThread.CurrentCulture.Name)
        LocalisationLibrary.IntialiseLibrary("en-GB")
        Assert.Equal(".", LocalisationLibrary.GetDecimalSeparator())
        Assert.Equal("en-GB", LocalisationLibrary.GetCultureInfo().Name)
        LocalisationLibrary.ResetCulture()
        ' ResetCulture restores only the thread culture; the library's own culture stays en-GB.
        Assert.Equal(before.Name, Thread.CurrentThread.CurrentCulture.Name)
        Assert.Equal("en-GB", LocalisationLibrary.GetCultureInfo().Name)
    End Sub

    <Fact>
    Public Sub EveryShippedMerchantLanguageIsOneTheLibraryKnows()
        ' The codes come from the language files shipped in the output folder, and each must be
        ' set exactly, with no fallback.
        Dim codes As String() = LocalisationUtils.GetLanguageCodes(AppDomain.CurrentDomain.BaseDirectory)
        Assert.NotEmpty(codes)
        For Each code As String In codes
            LocalisationLibrary.IntialiseLibrary(code)
            Assert.Equal(code, LocalisationLibrary.GetCultureInfo().Name)
        Next
    End Sub

End Class
