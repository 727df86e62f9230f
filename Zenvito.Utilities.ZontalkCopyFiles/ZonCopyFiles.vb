' Copies downloaded files of one type from a source folder to a target folder, driven by three
' command-line switches. Main registers and validates the switches, chooses a search pattern from
' the file type, lists the matching files and copies each one, logging every success or failure.
' For file type 3 the target name comes from GetOfflineConfigFileName instead of the source name.
' The exit code starts at 1 and becomes 0 only when the copy pass runs to the end or finds no
' files, even if single copies failed.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Commandline

Module ZonCopyFiles
    ''' <summary>
    ''' These switch names are used both when registering parameters and when reading their values
    ''' back, so they must stay in step.
    ''' </summary>
    Private Const commandlineFromDir As String = "-fromdir"
    Private Const commandLineToDir As String = "-todir"
    Private Const commandLineFileType As String = "-filetype"

    ''' <summary>
    ''' Get filename for the corresponding offline config file
    ''' </summary>
    ''' <param name="inputFileName">
    ''' Filename of config file on server
    ''' </param>
    ''' <returns>
    ''' Offline config file name
    ''' </returns>
    Private Function GetOfflineConfigFileName(ByVal inputFileName As String) As String
        ' Null input is logged and gets this empty string back instead of a name.
        Dim offlineFileName As String = ""

        ' Validate parameters
        If inputFileName Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, "Null value(s) passed", 0, New ErrorInfo, -1)
            Return (offlineFileName)
        End If


        Dim counter As Integer = 0
        ' -1 means no hyphen has been seen yet; the loop overwrites it at each hyphen, so it ends
        ' at the last one.
        Dim positionOfLastHyphen As Integer = -1

        offlineFileName = inputFileName

        For counter = 0 To inputFileName.Length - 1
            If inputFileName.Substring(counter, 1) = "-" Then
                positionOfLastHyphen = counter
            End If
        Next

        ' Only a hyphen after index 0 triggers a rename; e.g. "settings-07.dat" has its last
        ' hyphen at 8, giving "settings.xml". Names with no hyphen, or only a leading one, are
        ' returned unchanged.
        If positionOfLastHyphen > 0 Then
            offlineFileName = TextUtils.Concatenate(inputFileName.Substring(0, positionOfLastHyphen), ".xml", "", "", "", "", "", "", "", "", "", "", "", "", "")
        End If
        Return offlineFileName
    End Function


    Public Sub Main(ByVal args As String())
        Dim clu As New CommandLineUtility("ZonCopyFile.exe", _
                                          "Copy Zontalk downloaded files to their target folder", System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString)
        ' Resized below to hold "1", "2" and "3", and passed to all three AddParameter calls.
        Dim validTargetLocations(0) As String
        Dim ei As New ErrorInfo
        Dim folderFrom As String = ""
        Dim folderTo As String = ""
        ' Starts at 1 (the csv case) until the switch value is read.
        Dim fileType As Integer = 1
        Dim searchPattern As String = ""
        Dim fs As New FileSystem
        ' Starts empty; GetFilesInFolder fills it together with fileCount.
        Dim fullFileNames(-1) As String
        Dim fileCount As Integer = 0
        Dim i As Integer = 0
        Dim targetFileName As String = ""

        Try
            ' Failure by default: any early return or exception leaves 1 as the process result.
            Environment.ExitCode = 1

            ' Add command line switches
            clu.AddLoggingParameter()
            clu.AddHelpParameter()
            ReDim validTargetLocations(2)
            validTargetLocations(0) = "1"
            validTargetLocations(1) = "2"
            validTargetLocations(2) = "3"

            clu.AddParameter(commandlineFromDir, CommandLineUtility.CommandLineParameterType.DIRECTORY_PATH, True, _
                             "Location of downloaed zontalk files", 1, 512, True, _
                             False, validTargetLocations, Nothing, False)

            clu.AddParameter(commandLineToDir, CommandLineUtility.CommandLineParameterType.DIRECTORY_PATH, True, _
                             "Target location for zontalk downloed files", 1, 512, True, _
                             False, validTargetLocations, Nothing, False)

            clu.AddParameter(commandLineFileType, CommandLineUtility.CommandLineParameterType.NUMBER, True, "Zontalk file type", 1, _
                             1, False, False, validTargetLocations, 3, True)

            ' Set values of parameters based on what was passed in
            clu.SetParameterValues(Environment.CommandLine)

            ' Check that all required switches were specified
            If clu.IsHelpSpecified() Or args.Length = 0 Then
                ' Display help
                clu.DisplayCommandLineInfo()
            Else
                ' When this returns False nothing is validated or copied, and the exit code stays
                ' 1.
                If clu.ChangeProcessOwnerIfRequired Then
                    ' Perform logging at start of utility
                    clu.LogUtilityStart()

                    ' A result of 0 means all switches passed validation.
                    If clu.ValidateParameterValues = 0 Then
                        folderFrom = FileSystem.ParsePath(clu.GetParameterValue(commandlineFromDir), FileSystem.OS.Windows)
                        ' folderTo is later joined to file names by plain concatenation, so the
                        ' form ParsePath returns decides the target path.
                        folderTo = FileSystem.ParsePath(clu.GetParameterValue(commandLineToDir), FileSystem.OS.Windows)
                        fileType = TextUtils.ConvertToInt(clu.GetParameterValue(commandLineFileType))
                    Else
                        ' Invalid switches are refused: nothing is copied and the exit code stays 1.
                        clu.LogUtilityEnd()
                        Return
                    End If
                    ' Type 1 selects csv files; types 2 and 3 both select xml files.
                    If fileType = 1 Then
                        searchPattern = "*.csv"
                    Else
                        searchPattern = "*.xml"
                    End If
                    fs.GetFilesInFolder(folderFrom, searchPattern, fullFileNames, fileCount)
                    ' An empty source folder counts as success, not an error.
                    If fileCount = 0 Then
                        ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, _
                                           "No files found in input folder", 0, Nothing, -1)
                        Environment.ExitCode = 0
                    Else
                        For i = 0 To fileCount - 1
                            ' Only type 3 renames files; other types keep the source file name.
                            If fileType = 3 Then
                                targetFileName = GetOfflineConfigFileName(FileSystem.ExtractFilename(fullFileNames(i), FileSystem.OS.Windows))
                            Else
                                targetFileName = FileSystem.ExtractFilename(fullFileNames(i), FileSystem.OS.Windows)
                            End If
                            ' A non-zero result from CopyFile is treated as failure; it is logged
                            ' and the loop carries on with the next file.
                            If fs.CopyFile(fullFileNames(i), TextUtils.Concatenate(folderTo, targetFileName, "", "", "", "", "", "", "", "", "", "", "", "", "")) <> 0 Then
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERROR, _
                                                   TextUtils.Concatenate("Failed copying file [", fullFileNames(i), _
                                                   "] to [", TextUtils.Concatenate(folderTo, targetFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), "]", _
                                                   "", "", "", "", "", "", "", "", "", ""), 0, New ErrorInfo, -1)
                            Else
                                ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, _
                                                   TextUtils.Concatenate("Copied file [", fullFileNames(i), _
                                                   "] to [", TextUtils.Concatenate(folderTo, targetFileName, "", "", "", "", "", "", "", "", "", "", "", "", ""), "]", _
                                                   "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
                            End If
                        Next
                        ' Set after the loop whatever the single copy results were, so failed
                        ' copies show only in the log.
                        Environment.ExitCode = 0
                    End If
                End If

            End If

            ' Reached on every path without an exception, including the help display, so the final
            ' exit code is always logged.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, _
                               TextUtils.Concatenate("Utility ExitCode=", CStr(Environment.ExitCode), "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
            ' Perform logging at end of utility
            clu.LogUtilityEnd()
        Catch ex As Exception
            ' The exit code is left as it stood when the exception was thrown, normally 1.
            ApplicationLog.LogException(ex, 0, ei, -1)
            ' Nested so that a failure while logging the end of the run cannot escape Main.
            Try
                ApplicationLog.Log(ApplicationLog.LogFileSeverity.INFO, _
                                   TextUtils.Concatenate("Utility ExitCode=", CStr(Environment.ExitCode), "", "", "", "", "", "", "", "", "", "", "", "", ""), 0, Nothing, -1)
                ' Perform logging at end of utility
                clu.LogUtilityEnd()
            Catch exLog As Exception
                ' Do nothing
            End Try
        End Try
    End Sub

End Module
