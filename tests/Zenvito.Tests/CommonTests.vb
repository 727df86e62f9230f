Imports System.IO
Imports Xunit
Imports Zenvito.Library.Common

Public Class CommonTests

    Private Shared Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zt-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    <Fact>
    Public Sub ApplicationLogWritesTheEntriesItsLevelMaskLetThrough()
        Dim logFile As String = Path.Combine(NewFolder(), "app.log")
        ' The mask admits only errors and exceptions, so the Information entry below is dropped;
        ' with these arguments the card number is written as given, unlike the masked log set up
        ' further down.
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, logFile, True, ApplicationLog.LogFileSeverity.LogError Or ApplicationLog.LogFileSeverity.LogException)
        ' info starts as Nothing and Log fills it through its argument, which the last two
        ' assertions read back as the message and the number 7.
        Dim info As ErrorInfo = Nothing
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "card 4111111111111111 refused", 7, info, -1)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Information, "not wanted")
        ApplicationLog.LogException(New InvalidOperationException("broken"))
        Dim text As String = File.ReadAllText(logFile)
        Assert.Contains("ERROR card 4111111111111111 refused", text)
        Assert.DoesNotContain("not wanted", text)
        Assert.Contains("EXCEPTION System.InvalidOperationException: broken", text)
        Assert.Equal("card 4111111111111111 refused", info.ErrorMessage)
        Assert.Equal(7, info.ErrorNumber)
    End Sub

    <Fact>
    Public Sub ApplicationLogKeepsTheHostsLogWhenALibrarySetsUpItsOwn()
        Dim folder As String = NewFolder()
        ' ApplicationLog holds shared state: the host log is set up first, then the processor is
        ' built with its own cloud.log, and a later Log call must still land only in host.log.
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, Path.Combine(folder, "host.log"))
        ' Written beside PrClientConfig.xml; its RequestTimeout of 7 showing up in cloud.log
        ' proves the processor wrote to its own file.
        File.WriteAllText(Path.Combine(folder, "CloudPayRouterConfiguration.json"), "{""RequestTimeout"": 7}")
        Dim cloud As New Zenvito.Library.CloudPayRouter.CloudPayRouterProcessor(Path.Combine(folder, "PrClientConfig.xml"), False, Nothing, False, False, False, False, Path.Combine(folder, "cloud.log"))
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "POS wants to abort transaction")
        Assert.Contains("POS wants to abort transaction", File.ReadAllText(Path.Combine(folder, "host.log")))
        Dim cloudLog As String = File.ReadAllText(Path.Combine(folder, "cloud.log"))
        Assert.Contains("RequestTimeout: 7", cloudLog)
        Assert.DoesNotContain("POS wants", cloudLog)
    End Sub

    <Fact>
    Public Sub ApplicationLogMasksNumbersAndArchivesPastItsSize()
        Dim folder As String = NewFolder()
        Dim logFile As String = Path.Combine(folder, "big.log")
        ' The size limit here is 262144 bytes (256 KiB), and with these arguments a card number is
        ' masked to its first 6 and last 4 digits.
        ApplicationLog.InitialiseLogging(ApplicationLog.LogOutputType.File, logFile, True, -1, 26, True, True, True, 262144, False)
        ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, "pan 4111111111111111")
        Assert.Contains("pan 411111******1111", File.ReadAllText(logFile))
        Dim line As New String("x"c, 1000)
        ' 300 lines of 1000 characters come to over 300000 bytes, past one limit but under two
        ' (524288), so exactly one archive lands in the old subfolder and the live file ends up
        ' below the limit.
        For i As Integer = 1 To 300
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Info, line)
        Next
        Dim archived() As String = Directory.GetFiles(Path.Combine(folder, "old"), "big-*.log")
        Assert.Single(archived)
        Assert.True(New FileInfo(logFile).Length < 262144)
    End Sub

    <Fact>
    Public Sub FileSystemPathHelpersUseThisMachinesSeparator()
        Dim sep As String = Path.DirectorySeparatorChar
        ' Backslashes become this machine's separator and a trailing separator is added; a path
        ' that already ends in one is not doubled, and an empty path stays empty.
        Assert.Equal("a" & sep & "b" & sep, FileSystem.ParsePath("a\b"))
        Assert.Equal("a" & sep & "b" & sep, FileSystem.ParsePath("a" & sep & "b" & sep))
        Assert.Equal("/data", FileSystem.ExtractPathFromFile("/data/a.txt", FileSystem.OS.Android))
        ' ExtractFilename splits on backslashes even where they are not the platform separator,
        ' and ExtractPathFromFile above returns the folder without its trailing slash.
        Assert.Equal("a.txt", FileSystem.ExtractFilename("x\y\a.txt"))
        Assert.Equal("", FileSystem.ParsePath(""))
    End Sub

    <Fact>
    Public Sub HexRefusesAPairThatIsNoHexWithoutHandingBackPartOfTheBytes()
        Dim bytes() As Byte = Nothing
        ' The second pair G1 is not hex, so the call returns 1 and leaves bytes as Nothing rather
        ' than an array holding only the byte for 0A.
        Assert.Equal(1, New Hex().ConvertHexStringToByteArray("0AG1", bytes))
        Assert.Null(bytes)
    End Sub

    <Fact>
    Public Sub IniFileReadsAKeyOnlyFromTheSectionAsked()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "tester.ini"), "[GENERAL]" & vbCrLf & "Port=1" & vbCrLf & "[OTHER]" & vbCrLf & "ReceiptNumber=9" & vbCrLf)
        ' ReceiptNumber exists only under OTHER, so asking GENERAL for it falls back to the
        ' default 0.
        Assert.Equal("0", New IniFileReadWrite().GetFieldValue(folder, "tester.ini", "GENERAL", "ReceiptNumber", "0"))
        Assert.Equal("9", New IniFileReadWrite().GetFieldValue(folder, "tester.ini", "OTHER", "ReceiptNumber", "0"))
    End Sub

    <Fact>
    Public Sub ObscureDataMasksCardNumbers()
        Assert.Equal("411111******1111", ObscureData.ObscureCardNumber("4111111111111111"))
        ' The 5-digit reference is left whole while the 16-digit run is masked to 6 digits shown,
        ' 6 stars and 4 shown, matching the 6 and 4 arguments.
        Assert.Equal("ref 12345 card 541333******0004", ObscureData.ObscureNumericStrings("ref 12345 card 5413330000000004", 13, 6, 4))
    End Sub

    <Fact>
    Public Sub ObscureDataMasksBothCardNumbersOfAFullSwipe()
        ' A full swipe holds the card number twice, in the part after %B and the part after the
        ' semicolon; both copies must be masked and the data after = kept.
        Dim masked As String = ObscureData.ObscureTrackData("%B4111111111111111^SMITH/JOHN^3012101?;4111111111111111=3012101?")
        Assert.DoesNotContain("4111111111111111", masked)
        Assert.Contains(";411111******1111=3012101?", masked)
    End Sub

    <Fact>
    Public Sub VB6WrapperLeftAndMidPastTheEndGiveWhatTheStringHolds()
        ' Unlike String.Substring, which throws past the end, Left returns the whole shorter
        ' string and Mid from beyond the end returns an empty string.
        Assert.Equal("ab", VB6Wrapper.Left("ab", 4))
        Assert.Equal("", VB6Wrapper.Mid("ab", 4, 1))
    End Sub

End Class
