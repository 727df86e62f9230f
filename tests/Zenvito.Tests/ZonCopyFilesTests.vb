Imports System.IO
Imports Xunit

' Part 001: ZonCopyFiles run as the TMS script runs it, a process with its switches.
Public Class ZonCopyFilesTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temp folder named with a fresh GUID, so runs never share
    ''' files, and Dispose deletes the whole folder afterwards.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "zoncopy-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _from As String = Path.Combine(_root, "from")
    Private ReadOnly _to As String = Path.Combine(_root, "to")

    Public Sub New()
        Directory.CreateDirectory(_from)
        Directory.CreateDirectory(_to)
        File.WriteAllText(Path.Combine(_from, "one.csv"), "1")
        File.WriteAllText(Path.Combine(_from, "abc-def-123.xml"), "<a/>")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_root, True)
    End Sub

    Private Function Run(arguments As String) As Integer
        ' Runs the built executable under mono from the test output folder; the path is quoted so
        ' a folder with spaces stays one argument.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Zenvito.Utilities.ZontalkCopyFiles.exe") & """ " & arguments) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        Using copy As Process = Process.Start(info)
            ' The redirected output is read to the end before WaitForExit, so a full pipe cannot
            ' leave the child blocked while the test waits on it.
            copy.StandardOutput.ReadToEnd()
            copy.WaitForExit()
            Return copy.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' The source folder holds one CSV and one XML file, and each file type leaves exactly one
    ''' named file in the destination: type 3 copies the XML file under the shorter name
    ''' abc-def.xml.
    ''' </summary>
    <Theory>
    <InlineData(1, "one.csv")>
    <InlineData(2, "abc-def-123.xml")>
    <InlineData(3, "abc-def.xml")>
    Public Sub FileTypeChoosesWhatIsCopiedAndHowItIsNamed(fileType As Integer, copied As String)
        Assert.Equal(0, Run(String.Format("-fromdir {0} -todir {1} -filetype {2}", _from, _to, fileType)))
        Assert.Equal({copied}, Directory.GetFiles(_to).Select(Function(f) Path.GetFileName(f)))
    End Sub

    <Fact>
    Public Sub MissingFromDirIsRefused()
        ' Without -fromdir the exit code is 1 and the destination stays empty.
        Assert.Equal(1, Run(String.Format("-todir {0} -filetype 1", _to)))
        Assert.Empty(Directory.GetFiles(_to))
    End Sub

End Class
