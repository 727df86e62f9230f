Imports Zenvito.Library.Common

Class TPRVerifyConfirmFile
    ''' <summary>
    ''' Per transaction reference number, keeps the latest line whose confirm type is 3 in
    ''' strHRecord and the latest line of any other type in strNotHRecord. Either one may stay
    ''' empty.
    ''' </summary>
    Private Structure CONFIRM_RECORDS
        Dim strHRecord As String
        Dim strNotHRecord As String
        Dim lRefNo As Integer
    End Structure
    Private m_strErrorMessage As String
    Private m_lRecordCount As Integer
    ''' <summary>
    ''' Grown by one slot for each new reference number in AddRecordToArray. Only indexes below
    ''' m_lRecordCount hold entries, in the order their reference numbers first appear.
    ''' </summary>
    Private m_stRecords() As CONFIRM_RECORDS
    ''' <summary>
    ''' Path of the copy FixConfirmFile takes before rewriting. VerifyFile copies it back over the
    ''' confirm file when the rewrite fails.
    ''' </summary>
    Private m_strBackupFile As String
    Enum VERIFYFILE_RETURNCODE
        VERIFYFILE_RC_ERROR = 0
        VERIFYFILE_RC_FILEDOESNOTEXIST = 1
        VERIFYFILE_RC_FILEISEMPTY = 2
        VERIFYFILE_RC_FILENOTCORRUPT = 3
        VERIFYFILE_RC_FAILEDFIXINGFILE = 4
        VERIFYFILE_RC_SUCCESSFULLYFIXEDFILE = 5
    End Enum
    Private _session As PRClientSession
    ''' <summary>
    ''' When session is Nothing, the event is logged and _session stays unset. The error message and
    ''' backup path start empty either way.
    ''' </summary>
    Sub New(ByRef session As PRClientSession)
        m_strErrorMessage = ""
        m_strBackupFile = ""

        If session Is Nothing Then
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.CriticalError, "Null value(s) passed", 0, New ErrorInfo, -1)
            Exit Sub
        Else
            Me._session = session
        End If
    End Sub

    Function VerifyFile(strLocation As String, strFile As String) As VERIFYFILE_RETURNCODE
        Dim oFile As FileSystem
        Dim lFileHandle As Int32

        Try

            ' Default result, so the early exit after a failed open returns VERIFYFILE_RC_ERROR
            ' with only the message set.
            VerifyFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_ERROR
            oFile = New FileSystem()

            strLocation = FileSystem.ParsePath(strLocation, FileSystem.OS.Windows)
            If oFile.DoesFileExist(strLocation & strFile) = False Then
                VerifyFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FILEDOESNOTEXIST
                Exit Function
            End If

            lFileHandle = oFile.OpenFile(strLocation & strFile, FileSystem.OpenFileMode.OpenForRead)
            If lFileHandle <= 0 Then
                m_strErrorMessage = "Failed opening confirm file [" & strLocation & strFile & "]"
                Exit Function
            End If

            ' A file with no lines gets a fresh header and trailer, both at zero, instead of a
            ' rewrite. The handle is closed first so CreateNewConfirmFile can reopen the file for
            ' append.
            If oFile.CountLinesInFile(lFileHandle) = 0 Then
                oFile.CloseFile(lFileHandle)
                CreateNewConfirmFile(oFile, strLocation, strFile)
                VerifyFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FILEISEMPTY
                Exit Function
            End If

            ' The read handle must be closed before FixConfirmFile copies, deletes and recreates
            ' the same file.
            oFile.CloseFile(lFileHandle)
            VerifyFile = FixConfirmFile(oFile, strLocation, strFile)
            ' The restore reports no result of its own, so the caller still sees
            ' VERIFYFILE_RC_FAILEDFIXINGFILE.
            If VerifyFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FAILEDFIXINGFILE Then
                oFile.CopyFile(m_strBackupFile, FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strFile, 5)
                Exit Function
            End If
        Catch ex As Exception
            m_strErrorMessage = "TPRVerifyConfirmFile.VerifyFile() Failed - " & ex.Message
            VerifyFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_ERROR
        End Try
    End Function
    Private Function FixConfirmFile(ByRef oFile As FileSystem, strLocation As String, strFile As String) As VERIFYFILE_RETURNCODE
        Dim lFileHandle As Int32
        Dim strCurrentRecord As String
        Dim strBackupFileName As String

        Try

            FixConfirmFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FAILEDFIXINGFILE
            ' Clearing the count and the array lets one instance verify more than one file without
            ' carrying over earlier entries.
            m_lRecordCount = 0
            Erase m_stRecords

            Dim dtNow As Date = DateTime.Now
            ' The backup name is the current date as yyyyMMdd, an underscore, the time as HHmmss
            ' and "_PRCLIENTCONFIRM.csv". It sits in the same folder as the confirm file.
            strBackupFileName = VB6Wrapper.Format(dtNow, "yyyyMMdd") & "_" & VB6Wrapper.Format(dtNow, "HHmmss") & "_PRCLIENTCONFIRM.csv"
            m_strBackupFile = FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strBackupFileName
            ' The copy is taken before the original is deleted, so VerifyFile has a file to
            ' restore from.
            oFile.CopyFile(FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strFile, FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strBackupFileName, 5)
            lFileHandle = oFile.OpenFile(FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strFile, FileSystem.OpenFileMode.OpenForRead)
            If lFileHandle <= 0 Then
                m_strErrorMessage = "Failed opening confirm file [" & FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strFile & "] - " & oFile.ErrorInformation.ErrorMessage
                Exit Function
            End If

            Do Until oFile.IsEndOfFile(lFileHandle)
                strCurrentRecord = ""
                oFile.ReadLineFromFile(lFileHandle, strCurrentRecord)

                ' Any line beginning with H or T is dropped as an old header or trailer. The
                ' rewrite writes new ones from the record count.
                If VB6Wrapper.Left(strCurrentRecord, 1) <> "H" And VB6Wrapper.Left(strCurrentRecord, 1) <> "T" Then
                    AddRecordToArray(strCurrentRecord)
                End If
            Loop
            oFile.CloseFile(lFileHandle)


            ' Once the records are held in memory, the file is deleted and reopened for append, so
            ' the rewrite starts from an empty file.
            oFile.DeleteFile(FileSystem.ParsePath(strLocation & strFile, FileSystem.OS.Windows))
            lFileHandle = oFile.OpenFile(FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strFile, FileSystem.OpenFileMode.OpenForAppend)
            If lFileHandle <= 0 Then
                Exit Function
            End If

            ' Header and trailer both carry the count of distinct reference numbers. For example,
            ' lines for ref 7 with types 3 and 1, plus one line for ref 9, give "H,2", two data
            ' lines and "T,2".
            oFile.WriteLineToFile(lFileHandle, "H," & CStr(m_lRecordCount))
            For lCt = 0 To m_lRecordCount - 1
                If m_stRecords(lCt).strNotHRecord = "" Then
                    oFile.WriteLineToFile(lFileHandle, m_stRecords(lCt).strHRecord)
                ElseIf m_stRecords(lCt).strHRecord = "" Then
                    oFile.WriteLineToFile(lFileHandle, m_stRecords(lCt).strNotHRecord)
                Else
                    ' When a reference has both kinds of line, only one is written: the first
                    ' character of the type-3 line, followed by what Mid returns from the
                    ' non-type-3 line starting at its second character.
                    m_stRecords(lCt).strNotHRecord = VB6Wrapper.Left(m_stRecords(lCt).strHRecord, 1) & VB6Wrapper.Mid(m_stRecords(lCt).strNotHRecord, 2, -1)
                    oFile.WriteLineToFile(lFileHandle, m_stRecords(lCt).strNotHRecord)
                End If
            Next
            oFile.WriteLineToFile(lFileHandle, "T," & CStr(m_lRecordCount))

            oFile.CloseFile(lFileHandle)

            FixConfirmFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_SUCCESSFULLYFIXEDFILE
        Catch ex As Exception
            m_strErrorMessage = "TPRverifyCONfirmFile.FixConfirmFile() Failed - " & ex.Message
            FixConfirmFile = VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FAILEDFIXINGFILE
        End Try
    End Function
    Private Sub AddRecordToArray(strRecord As String)
        Dim strData(0) As String
        Dim iNoFields As Int16
        Dim oCSVData As CSVRecord
        Dim oConfirmPacket As TPrConfirmPacket

        ' Any exception in parsing or storing is swallowed, so that line is left out of the
        ' rewrite with no error message.
        Try

            oCSVData = New CSVRecord

            oConfirmPacket = New TPrConfirmPacket(_session)
            ' BreakOutFields resizes strData. Index 3 is the fourth comma field, which holds the
            ' confirm packet parsed below.
            oCSVData.BreakOutFields(strData, iNoFields, strRecord)
            ' Lines with fewer than four fields, or a blank fourth field, are not stored, so they
            ' disappear from the rewritten file.
            If iNoFields >= 4 Then
                If VB6Wrapper.Len(VB6Wrapper.Trim(strData(3))) > 0 Then
                    oConfirmPacket.BreakOutRequestPacket(strData(3))
                    Dim lCt As Integer
                    Dim bFound As Boolean
                    lCt = 0
                    bFound = False
                    ' Checks every stored entry for the same reference number. A repeat of the
                    ' same type replaces the earlier line, so the last one read wins.
                    Do While lCt < m_lRecordCount
                        If m_stRecords(lCt).lRefNo = oConfirmPacket.lTransRefNo Then
                            If oConfirmPacket.lConfirmType = 3 Then
                                m_stRecords(lCt).strHRecord = strRecord
                            Else
                                m_stRecords(lCt).strNotHRecord = strRecord
                            End If
                            bFound = True
                        End If
                        lCt += 1
                    Loop
                    ' After the loop lCt equals m_lRecordCount, so the lines below fill the slot
                    ' that ReDim Preserve has just added.
                    If bFound = False Then
                        ReDim Preserve m_stRecords(m_lRecordCount)
                        m_stRecords(m_lRecordCount).lRefNo = oConfirmPacket.lTransRefNo
                        If oConfirmPacket.lConfirmType = 3 Then
                            m_stRecords(lCt).strHRecord = strRecord
                        Else
                            m_stRecords(lCt).strNotHRecord = strRecord
                        End If
                        m_lRecordCount += 1
                    End If
                End If
            End If
            oConfirmPacket = Nothing
        Catch ex As Exception
        End Try

    End Sub
    Private Sub CreateNewConfirmFile(ByRef oFile As FileSystem, strLocation As String, strFile As String)
        Dim lFileHandle As Int32
        Try
            ' Opens for append on a file that VerifyFile found to be empty. Nothing is written if
            ' the open fails, and exceptions are swallowed.
            lFileHandle = oFile.OpenFile(FileSystem.ParsePath(strLocation, FileSystem.OS.Windows) & strFile, FileSystem.OpenFileMode.OpenForAppend)
            If lFileHandle > 0 Then
                oFile.WriteLineToFile(lFileHandle, "H,0")
                oFile.WriteLineToFile(lFileHandle, "T,0")
                oFile.CloseFile(lFileHandle)
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Holds the text of the last failure. A later success does not clear it.
    ''' </summary>
    ReadOnly Property strErrorMessage As String
        Get
            Return m_strErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Stays empty until FixConfirmFile runs.
    ''' </summary>
    ReadOnly Property strBackupFile As String
        Get
            Return m_strBackupFile
        End Get
    End Property
End Class
