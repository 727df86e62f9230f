Imports System.Data.Odbc
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization
Imports Xunit
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Database
Imports Zenvito.Library.Zontalk

' Part 010: the profile runners against the terminal-download stand-in (stubs/ZontalkServer) on
' loopback, the profile file, the packet layer and the ZontalkPlus Downloads_T table.
Public Class ZontalkTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh temp root per test; the served folder is what the server offers, and the runs create
    ''' work and components folders beside it.
    ''' </summary>
    Private ReadOnly _root As String = Path.Combine(Path.GetTempPath(), "zontalk-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _served As String = Path.Combine(_root, "served")
    Private ReadOnly _server As ZontalkServer.ZontalkServer

    Public Sub New()
        ' Creating the LIB subfolder first is needed because WriteAllText does not create folders;
        ' lib.dat there is the component the enquiry tests fetch.
        Directory.CreateDirectory(Path.Combine(_served, "LIB"))
        ' The bytes i Mod 251 repeat every 251 bytes, which does not divide the 512-byte block
        ' size, so a block written at the wrong offset changes the compared bytes; 5000 = 9 × 512
        ' + 392, so the last block is partial.
        File.WriteAllBytes(Path.Combine(_served, "app.bin"), Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 251)).ToArray())
        File.WriteAllText(Path.Combine(_served, "cfg.csv"), "a,b")
        File.WriteAllText(Path.Combine(_served, "LIB", "lib.dat"), "component")
        _server = New ZontalkServer.ZontalkServer(_served)
        ' Start(0) listens on a port the system picks, and Profile reads it back through
        ' _server.Port.
        _server.Start(0)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before the folder it serves from is deleted.
        _server.Stop()
        Directory.Delete(_root, True)
    End Sub

    ''' <summary>
    ''' A port of 0 means the shared server; tests with their own ScriptedServer pass its port
    ''' instead, and the log and components folders sit under the test root.
    ''' </summary>
    Private Function Profile(mode As ZontalkProfile.Modes, Optional port As Integer = 0) As ZontalkProfile
        Return New ZontalkProfile With {.ProfileName = "test", .ZontalkMode = mode, .WorkingFolder = Path.Combine(_root, "work"),
            .ServerIPAddress = "127.0.0.1", .ServerPortNo = If(port = 0, _server.Port, port), .BlockSize = 512, .ReadPacketTimeout = 10,
            .LogFilePath = _root, .LogFileName = "zontalk.log", .ComponentsFolder = Path.Combine(_root, "components"), .ComponentFileName = "components.txt"}
    End Function

    <Fact>
    Public Sub FullDownloadReceivesEveryFileIntoTheWorkingFolder()
        Dim run As New RunZontalkProfile
        ' Only app.bin and cfg.csv sit at the top of the served folder, which is why the status
        ' reports 2 files; 0 is the success result.
        Assert.Equal(0, run.RunProfile(Profile(ZontalkProfile.Modes.ZontalkServiceClientDownloadFiles)))
        Assert.Equal(File.ReadAllBytes(Path.Combine(_served, "app.bin")), File.ReadAllBytes(Path.Combine(_root, "work", "app.bin")))
        Assert.Equal("a,b", File.ReadAllText(Path.Combine(_root, "work", "cfg.csv")))
        ' Position equal to size shows the last file was received to its end.
        Assert.Equal(run.CurrentFileSize, run.CurrentFilePosition)
        Assert.Equal("Sending 2 file(s)", run.StatusMessage)
    End Sub

    <Fact>
    Public Sub TmsEnquiryDownloadsNewComponentsOnceAndRecordsTheirVersions()
        Dim p As ZontalkProfile = Profile(ZontalkProfile.Modes.ZontalkServiceClientTMSEnquiry)
        Assert.Equal(0, New RunZontalkProfile().RunProfile(p))
        Assert.Equal("component", File.ReadAllText(Path.Combine(_root, "components", "lib.dat")))
        ' The components file gets a single line per component: its name, a tilde, then its
        ' version.
        Assert.StartsWith("LIB~", File.ReadAllLines(Path.Combine(_root, "components", "components.txt")).Single())
        File.Delete(Path.Combine(_root, "components", "lib.dat"))
        ' The service has nothing newer than the versions sent.
        Assert.Equal(0, New RunZontalkProfile().RunProfile(p))
        ' The deleted file is not fetched again, so the second run goes by the versions recorded
        ' in the components file, not by the files present.
        Assert.False(File.Exists(Path.Combine(_root, "components", "lib.dat")))
        ' The run leaves the profile's WorkingFolder as it was given.
        Assert.Equal(Path.Combine(_root, "work"), p.WorkingFolder)
    End Sub

    <Fact>
    Public Sub UploadSendsTheMatchingFilesOfTheUploadFolder()
        Dim p As ZontalkProfile = Profile(ZontalkProfile.Modes.ZontalkServiceClientUploadFiles)
        ' The upload folder is the served folder itself; "*.bin" matches app.bin only, and the
        ' server stores what it receives under served/uploads.
        p.UploadFolder = _served : p.UploadFileName = "*.bin"
        Assert.Equal(0, New RunZontalkProfile().RunProfile(p))
        Assert.Equal(File.ReadAllBytes(Path.Combine(_served, "app.bin")), File.ReadAllBytes(Path.Combine(_served, "uploads", "app.bin")))
        Assert.False(File.Exists(Path.Combine(_served, "uploads", "cfg.csv")))
    End Sub

    <Fact>
    Public Sub ProfileWithoutServerAddressFailsWithItsMessage()
        Dim p As ZontalkProfile = Profile(ZontalkProfile.Modes.ZontalkServiceClientDownloadFiles)
        ' An empty address fails the run with 1, and the message names the profile in brackets.
        p.ServerIPAddress = ""
        Dim run As New RunZontalkProfile
        Assert.Equal(1, run.RunProfile(p))
        Assert.Equal("No server address in profile [test]", run.ErrorInformation.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CancelEndsARunWaitingOnTheService()
        ' A ScriptedServer given no packets goes silent after its ACK, so the client waits for a
        ' packet that never comes.
        Using server As New ScriptedServer()
            Dim run As New RunZontalkProfile
            ' The timer fires once after 1000 ms on a pool thread and cancels while RunProfile
            ' blocks this thread; the Infinite period stops it repeating.
            Using timer As New Threading.Timer(Sub(state) run.CancelRunProfile(), Nothing, 1000, Threading.Timeout.Infinite)
                Dim started As DateTime = DateTime.Now
                ' 2 is the cancelled result, apart from 1 for a failure.
                Assert.Equal(2, run.RunProfile(Profile(ZontalkProfile.Modes.ZontalkServiceClientDownloadFiles, server.Port)))
                ' The 8-second bound, below the profile's ReadPacketTimeout of 10, shows the
                ' cancel ended the run and not the read timeout.
                Assert.True((DateTime.Now - started).TotalSeconds < 8)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FileNameOutsideTheWorkingFolderFailsTheDownload()
        Dim openPacket As String = ""
        ' Call is needed in VB to invoke a method on a New expression; the packet string comes
        ' back through the ByRef argument.
        Call New TZontalkPacket().BuildOpenFilePacket(openPacket, "../escaped.txt", False, 1)
        Using server As New ScriptedServer(openPacket, "Wx", "C", "S")
            ' The name climbs out of the working folder through "..", and the run fails with 1.
            Assert.Equal(1, New RunZontalkProfile().RunProfile(Profile(ZontalkProfile.Modes.ZontalkServiceClientDownloadFiles, server.Port)))
        End Using
        ' The escaped file would land in _root, the parent of the working folder.
        Assert.False(File.Exists(Path.Combine(_root, "escaped.txt")))
    End Sub

    ' An append packet adds to the file already in the working folder; an open packet replaces
    ' it, even when the old file is longer.
    <Theory>
    <InlineData("A", "abc", "def", "abcdef")>
    <InlineData("O", "old content", "new", "new")>
    Public Sub OpenAndAppendPacketsWriteTheFileInTheWorkingFolder(packetType As String, before As String, data As String, after As String)
        Directory.CreateDirectory(Path.Combine(_root, "work"))
        File.WriteAllText(Path.Combine(_root, "work", "part.bin"), before)
        Dim packet As New TZontalkPacket, openPacket As String = "", writePacket As String = ""
        ' The open packet declares the file's final length: 6 for the append case and 3 for the
        ' open case.
        packet.BuildOpenFilePacket(openPacket, "part.bin", False, after.Length)
        packet.BuildWriteDataToFilePacket(writePacket, data, data.Length)
        ' Swapping the first character of the built open packet for packetType makes it an append
        ' packet for "A" and keeps it an open packet for "O".
        Using server As New ScriptedServer(packetType & openPacket.Substring(1), writePacket, "C", "S")
            Assert.Equal(0, New RunZontalkProfile().RunProfile(Profile(ZontalkProfile.Modes.ZontalkServiceClientDownloadFiles, server.Port)))
        End Using
        Assert.Equal(after, File.ReadAllText(Path.Combine(_root, "work", "part.bin")))
    End Sub

    <Fact>
    Public Sub ProfilesAreAddedUpdatedAndSavedAsZontalkClientXml()
        Dim config As New ZontalkConfiguration
        ' _root holds no ZontalkClient.xml yet, so the first profile added becomes PROFILE_1.
        config.ReadConfiguration(_root)
        Dim section As String = ""
        ' An empty section adds a profile and the call sets the ByRef argument to the new section
        ' name; the next call passes "PROFILE_1" and so replaces that profile.
        config.UpdateProfileByProfileSection(section, New ZontalkProfile With {.ProfileName = "one"})
        config.UpdateProfileByProfileSection(section, New ZontalkProfile With {.ProfileName = "one again", .ServerIPAddress = "127.0.0.1", .ServerPortNo = 4545})
        Dim added As String = ""
        ' A fresh empty string adds again, giving PROFILE_2.
        config.UpdateProfileByProfileSection(added, New ZontalkProfile With {.ProfileName = "two", .ZontalkMode = ZontalkProfile.Modes.Kimono})
        Assert.Equal({"PROFILE_1", "PROFILE_2"}, {section, added})
        Assert.Equal(0, config.SaveConfiguration(_root))

        ' Read back the way 026 and 019 read the file.
        Using reader As New StreamReader(Path.Combine(_root, "ZontalkClient.xml"))
            ' The file is read back with XmlSerializer directly, without going through
            ' ZontalkConfiguration.
            Dim saved = DirectCast(New XmlSerializer(GetType(ZontalkClientProfiles)).Deserialize(reader), ZontalkClientProfiles)
            Assert.Equal({"one again", "two"}, saved.ZontalkProfiles.Select(Function(x) x.ProfileName))
            Assert.Equal(4545, saved.ZontalkProfiles(0).ServerPortNo)
            ' A profile given Kimono is saved and read back as VerifoneToZontalkServicePassThru,
            ' as both the deserialized value and the raw XML text show.
            Assert.Equal(ZontalkProfile.Modes.VerifoneToZontalkServicePassThru, saved.ZontalkProfiles(1).ZontalkMode)
        End Using
        Assert.Contains("<ZontalkMode>VerifoneToZontalkServicePassThru</ZontalkMode>", File.ReadAllText(Path.Combine(_root, "ZontalkClient.xml")))
    End Sub

    <Fact>
    Public Sub ProfileSettingsAreSavedBackAndCopiedWhole()
        Dim config As New ZontalkConfiguration
        config.ReadConfiguration(_root)
        ' The literal is passed for the ByRef section only to add; this first profile becomes
        ' PROFILE_1.
        config.UpdateProfileByProfileSection("", New ZontalkProfile With {.ProfileName = "one", .ServerComPort = "1", .ClientComPort = "2", .ServerParity = SerialDeviceParameters.SerialParity.Even})
        config.SaveConfiguration(_root)
        Dim settings As New TZontalkClientConfig
        ' Index 1 loads PROFILE_1 into the settings object.
        Assert.Equal(0, settings.GetConfiguration(_root, 1))
        settings.ForceApplicationSwap = True
        ' Only ForceApplicationSwap is changed, and re-reading the file shows it saved into
        ' PROFILE_1.
        Assert.Equal(0, settings.SaveConfiguration(_root, 1, False))
        Dim saved As New ZontalkConfiguration
        saved.ReadConfiguration(_root)
        Assert.True(saved.GetProfileSection("PROFILE_1").ForceApplicationSwap)
        Dim copies As New ZontalkClientProfiles
        ' CopyCofiguration copies the profile whole, including ServerParity, which was set through
        ' ZontalkConfiguration and never touched on the settings object.
        settings.CopyCofiguration(copies)
        Assert.Equal(SerialDeviceParameters.SerialParity.Even, copies.ZontalkProfiles.Single().ServerParity)
    End Sub

    <Fact>
    Public Sub PacketsAreBuiltAndBrokenOut()
        Dim packet As New TZontalkPacket
        Dim text As String = ""
        ' Passing True gives the code file type, which the breakout returns as ZONTALK_FT_CODE.
        packet.BuildOpenFilePacket(text, "file.bin", True, 1000)
        Assert.Equal(0, packet.BreakOutPacket(text))
        Assert.Equal(("file.bin", 1000, TZontalkPacket.ZONTALK_FILETYPE.ZONTALK_FT_CODE), (packet.strFilename, packet.lFileSize, packet.lFileType))
        Assert.Equal("XXXXXXXX", packet.strReserved)

        ' The breakout takes the data size from the data itself (3 for "abc") and the offset from
        ' the third argument; 70000 is past 65535, so the offset field holds more than 16 bits.
        packet.BuildWriteDataToFilePacket(text, "abc", 70000)
        Assert.Equal(0, packet.BreakOutPacket(text))
        Assert.Equal((3, 70000, "abc"), (packet.lDataSize, packet.lDataOffset, packet.strData))
        ' A one-character packet and an open packet too short for its fields are both refused with
        ' 1.
        Assert.Equal(1, packet.BreakOutPacket("X"))
        Assert.Equal(1, packet.BreakOutPacket("O too short"))
        ' The resume position comes from an "R" packet framed by STX (Chr(2)) and ETX (Chr(3)).
        Assert.Equal(512, packet.ExtractResumePosition(Chr(2) & "R1FF" & Chr(3)))

        ' The components follow the last comma, split on "$", each a name and a version joined by
        ' "~"; the default property and ComponentVersion index them from zero.
        Assert.Equal(0, packet.BreakOutTMSEnquiryResponsePacket("8.0,20,=,R,0,0,,,ok,APP~1.2$LIB~3.0"))
        Assert.Equal((2, "LIB", "3.0"), (packet.NoOfComponents, packet(1), packet.ComponentVersion(1)))
        ' An "E" response with no components returns 2 rather than 0.
        Assert.Equal(2, packet.BreakOutTMSEnquiryResponsePacket("8.0,10,E,R,0,0,,,No updates,"))
    End Sub

    <Fact>
    Public Sub ChecksumsAreCrc16Of8005AndTheLrc()
        Dim checksum As New TChecksum
        ' With MSB-first ordering the first character is the high byte, so crc(0) * 256 + crc(1)
        ' rebuilds the 16-bit value.
        Dim crc As String = checksum.GenerateCRC16("123456789", TChecksum.CHECKSUM_CRC16_BYTEORDERING.CRC16_BO_MSBLSB)
        Assert.Equal(&HFEE8, Asc(crc(0)) * 256 + Asc(crc(1)))
        ' The server's Crc16 gives the same value for the same bytes, so frames that
        ' ScriptedServer builds with it pass the client's check.
        Assert.Equal(ZontalkServer.ZontalkServer.Crc16(Text.Encoding.ASCII.GetBytes("123456789")), &HFEE8)
        ' Chr(3) matches the XOR of the bytes: &H41 Xor &H42 = &H03.
        Assert.Equal(Chr(3), checksum.GenerateLRC("AB"))
    End Sub

    <Fact>
    Public Sub DownloadsRowIsAddedThenUpdatedAndRead()
        ' Needs the "payrouter" ODBC data source with a Downloads_T table reachable from the test
        ' machine.
        Dim db As New DatabaseConnectionInfo("payrouter", "payrouter", "zenvito", "zenvito", "", False, False, DatabaseAccessor.Provider.ODBC)
        Dim errorInfo As New ErrorInfo
        ' Rows for ZT010 are cleared first, so rows left by an aborted run cannot break Single(),
        ' and again in Finally.
        DeleteDownloads()
        Try
            Dim row As New DownloadsT With {.DownloadType = "F", .TMSTerminalID = "ZT010", .AppName = "C41", .DownloadId = 7}
            ' The first call inserts the row and fills in its EntryId.
            Assert.Equal(0, ZontalkPlusEntitiesDBExtension.AddUpdateRecord(row, db, errorInfo))
            Dim entryId As Integer = row.EntryId
            row = New DownloadsT With {.DownloadType = "F", .TMSTerminalID = "ZT010", .AppName = "C41", .DownloadId = 8}
            ' The same terminal, download type and app name with a new DownloadId updates the
            ' existing row, which the Modified status shows.
            Assert.Equal(0, ZontalkPlusEntitiesDBExtension.AddUpdateRecord(row, db, errorInfo))
            Assert.Equal(ZontalkPlusDatabaseTables.RecordStatus.Modified, row.RecordStatus)

            Dim found As New List(Of DownloadsT)
            ' The query selects by terminal, download type and app name, bound in that order.
            Assert.Equal(0, ZontalkPlusEntitiesDBExtension.ReadDownloads(found, db, errorInfo,
                ZontalkPlusEntitiesExtension.GetSelectDownloadsRecordQueryForTerminalDownloadType(db), "ZT010", "F", "C41"))
            ' A single row remains, with the original EntryId and the latest DownloadId.
            Assert.Equal((entryId, 8), (found.Single().EntryId, found.Single().DownloadId))
        Finally
            DeleteDownloads()
        End Try
    End Sub

    ''' <summary>
    ''' These libc calls create a pseudo-terminal pair, so the test needs a Unix libc.
    ''' </summary>
    <DllImport("libc")> Private Shared Function posix_openpt(flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(fd As Integer) As IntPtr
    End Function
    <DllImport("libc")> Private Shared Function tcgetattr(fd As Integer, termios As Byte()) As Integer
    End Function
    <DllImport("libc")> Private Shared Function close(fd As Integer) As Integer
    End Function

    ' The terminal's stop bits reach the port: a pseudo-terminal stands in for the COM port and
    ' its c_cflag shows CSTOPB (&H40) for two stop bits. It takes the line settings, then the open
    ' stops at its missing modem lines, so Connect itself fails here.
    <Theory>
    <InlineData(TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_1STOPBIT, False)>
    <InlineData(TConnectionInfo.CONNECTIONINFO_STOPBIT.CONNECTIONINFO_SB_2STOPBITS, True)>
    Public Sub SerialLinkOpensThePortWithTheConfiguredStopBits(stopBits As TConnectionInfo.CONNECTIONINFO_STOPBIT, twoStopBits As Boolean)
        Dim master As Integer = posix_openpt(&H102) ' O_RDWR Or O_NOCTTY
        Try
            ' grantpt and unlockpt must succeed before the slave side can be opened, and ptsname
            ' gives the slave's device path used as the COM port.
            Assert.True(master >= 0 AndAlso grantpt(master) = 0 AndAlso unlockpt(master) = 0)
            Dim link As New TSerialComms
            ' One connection attempt with a timeout of 1 keeps the failing Connect short, and its
            ' result is not checked.
            link.Connect(New TConnectionInfo With {.strComPort = Marshal.PtrToStringAnsi(ptsname(master)), .lBaudRate = 9600, .lStopbit = stopBits,
                .lDatabits = TConnectionInfo.CONNECTIONINFO_DATABITS.CONNECTIONINFO_DB_8DATABITS, .lConnectionAttempts = 1, .lConnectTimeout = 1}, New TPRClientLog)
            ' The master reads the settings the slave was given; 64 bytes leaves room for the
            ' structure, and on Linux c_cflag follows the 4-byte c_iflag and c_oflag, at offset 8.
            Dim termios(63) As Byte
            Assert.Equal(0, tcgetattr(master, termios))
            Assert.Equal(twoStopBits, (BitConverter.ToUInt32(termios, 8) And &H40UI) <> 0)
        Finally
            ' Closing in Finally releases the pseudo-terminal even when an assert fails.
            close(master)
        End Try
    End Sub

    ''' <summary>
    ''' A port whose every write fails, as a closed or unplugged port's does.
    ''' </summary>
    Private NotInheritable Class FailingPort
        ''' <summary>
        ''' The message and code are checked after the send, to show the protocol copies the port's
        ''' error.
        ''' </summary>
        Public ReadOnly Property strErrorMessage As String = "Port is closed"
        Public ReadOnly Property lErrorCode As Integer = 5

        ''' <summary>
        ''' Every write returns the nonzero failure result 1.
        ''' </summary>
        Public Function WriteData(data As String) As Integer
            Return 1
        End Function
    End Class

    <Fact>
    Public Sub DataThatThePortFailsToWriteIsNotReportedSent()
        Dim iso As New TIsoProtocol
        Assert.Equal(0, iso.InitialiseObject(New FailingPort, New TPRClientLog, TIsoProtocol.ISO_CHECKSUMTYPE.ISO_CT_LRC, 10, 10, 1, 2, 1, 1, False, False))
        ' The send returns 1, taking the port's failure.
        Assert.Equal(1, iso.SendArbitraryData("data"))
        Assert.Equal(("Port is closed", 5), (iso.strErrorMessage, iso.lErrorCode))
    End Sub

    Private Shared Sub DeleteDownloads()
        ' ODBC binds "?" markers by position, so the parameter's name plays no part.
        Using connection As New OdbcConnection("DSN=payrouter;UID=zenvito;PWD=zenvito"), command As New OdbcCommand("DELETE FROM Downloads_T WHERE TMSTerminalID = ?", connection)
            command.Parameters.AddWithValue("p0", "ZT010")
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One session of the framing for what the stand-in never sends: ENQ, the request taken, then
    ''' the given packets (each waits for its ACK) and silence.
    ''' </summary>
    Private NotInheritable Class ScriptedServer
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the system pick a free port, which the Port property reads from
        ''' LocalEndpoint.
        ''' </summary>
        Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Set on the session thread and closed by Dispose.
        ''' </summary>
        Private _client As TcpClient

        Public Sub New(ParamArray packets As String())
            _listener.Start()
            ' A background thread does not keep the test process alive if the session is still
            ' blocked.
            Dim session As New Threading.Thread(
                Sub()
                    ' Exceptions are swallowed because Dispose stops the listener or closes the
                    ' client while a call on this thread blocks.
                    Try
                        _client = _listener.AcceptTcpClient()
                        Dim stream As NetworkStream = _client.GetStream()
                        ' The byte 5 is ENQ, which opens the session.
                        stream.WriteByte(5)
                        Dim header(1) As Byte
                        ' The 2-byte length comes high byte first; for a header of {0, 12},
                        ' request gets 12 bytes, indexes 0 to 11.
                        stream.Read(header, 0, 2)
                        Dim request(header(0) * 256 + header(1) - 1) As Byte
                        stream.Read(request, 0, request.Length)
                        ' The ACK (6) goes in the same length-prefixed form, length 1, with no CRC
                        ' after it.
                        stream.Write({0, 1, 6}, 0, 3)
                        For Each packet As String In packets
                            ' Code page 28591 maps characters 0 to 255 to the same byte values, so
                            ' binary packet characters reach the wire unchanged.
                            Dim payload As Byte() = Text.Encoding.GetEncoding(28591).GetBytes(packet)
                            Dim crc As Integer = ZontalkServer.ZontalkServer.Crc16(payload)
                            ' The length counts the payload plus the two CRC bytes; "C" goes out
                            ' as {0, 3, "C", CRC high, CRC low}.
                            Dim frame As Byte() = {CByte((payload.Length + 2) >> 8), CByte((payload.Length + 2) And 255)}
                            frame = frame.Concat(payload).Concat({CByte(crc >> 8), CByte(crc And 255)}).ToArray()
                            stream.Write(frame, 0, frame.Length)
                            ' Reads the client's 3-byte ACK frame before the next packet is sent.
                            stream.Read(New Byte(2) {}, 0, 3)
                        Next
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            session.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(_listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener and closing the client ends any call the session thread is
            ' blocked in.
            _listener.Stop()
            If _client IsNot Nothing Then _client.Close()
        End Sub
    End Class

End Class
