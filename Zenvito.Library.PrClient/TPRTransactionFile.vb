Imports Zenvito.Library.Common
Imports Zenvito.Library.Encryption

''' <summary>
''' Keeps an offline transaction file laid out as a header line "H,n", then n record lines, then a
''' trailer line "T,n". AddTransaction and DeleteRecords each build the next version in a temporary
''' file and copy it over the original. Methods return 0 on success and 1 on failure, leaving the
''' reason in strErrorMessage and lErrorCode.
''' </summary>
Class TPRTransactionFile
    ''' <summary>
    ''' Set by each failing path and exposed read-only through strErrorMessage; the constructor
    ''' starts it empty.
    ''' </summary>
    Private m_strErrorMessage As String
    Private m_lErrorCode As Int32
    ''' <summary>
    ''' m_oFile and m_lFileHandle hold the read session opened by OpenTransactionFile, used by
    ''' GetNextRecord and released by CloseTransactionFile. They are separate from the local
    ''' FileSystem objects that the rewrite methods create.
    ''' </summary>
    Private m_oFile As FileSystem
    Private m_lFileHandle As Int32

    Private Const FILENAME_TRANSACTION As String = "PrClientOfflineTrans.csv"
    ''' <summary>
    ''' Scratch file in the same folder as the transaction file. ValidateParameters deletes any
    ''' leftover copy so appends start from empty, and the rewrite methods delete it again when they
    ''' finish.
    ''' </summary>
    Private Const FILENAME_TEMPORARY As String = "PrClientOfflineTrans.tmp"

    ''' <summary>
    ''' Shared by AddTransaction's encryption and GetNextRecord's decryption. Changing AES_VECTOR or
    ''' AES_KEY means records already written encrypted can no longer be decrypted here.
    ''' </summary>
    Private Const AES_VECTOR As String = "AES_VECTOR_PLACEHOLDER"
    Private Const AES_KEY As String = "AES_KEY_PLACEHOLDER"

    Sub New()
        m_strErrorMessage = ""
    End Sub
    ''' <summary>
    ''' Appends one record by copying the existing records into the temporary file between a header
    ''' and trailer whose count is one higher. That file is then copied over the transaction file
    ''' and, if bBackupFile is set, to the backup folder. Returns 0 only when every copy that
    ''' applies succeeds.
    ''' </summary>
    Function AddTransaction(strFileLocation As String, bBackupFile As Boolean, strBackupFileLocation As String, bEncryptTransaction As Boolean, strTransactionRecord As String) As Integer
        Dim lReturnValue As Integer
        Dim oFile As FileSystem
        Dim oAes As Aes

        Dim lTransactionOpenFileHandle As Integer
        Dim lTemporaryOpenFileHandle As Integer

        Dim strNewHeaderRecord As String = ""
        Dim strNewTransactionCountRecord As String = ""
        Dim strRecord As String = ""
        Dim lTransactionCount As Int32

        Dim bError As Boolean
        Dim bTransactionFileExists As Boolean

        Try

            lReturnValue = 1
            oFile = New FileSystem
            oAes = New Aes

            bError = False
            ' ValidateParameters normalises strFileLocation and strBackupFileLocation in place
            ' through ByRef, so the plain concatenations with the file names below depend on it
            ' having run first.
            If ValidateParameters(strFileLocation, bBackupFile, strBackupFileLocation) <> 0 Then
                AddTransaction = lReturnValue
                Exit Function
            End If

            lTransactionOpenFileHandle = 0
            lTemporaryOpenFileHandle = 0
            ' If the file exists, its header gives the current count: for example "H,3" yields 3,
            ' so the new header becomes "H,4" and the trailer "T,4". A missing file starts at
            ' "H,1" and "T,1".
            bTransactionFileExists = oFile.DoesFileExist(strFileLocation & FILENAME_TRANSACTION)
            If bTransactionFileExists = True Then
                lTransactionOpenFileHandle = oFile.OpenFile(strFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.OpenForRead, 5)
                If lTransactionOpenFileHandle <= 0 Then
                    m_strErrorMessage = "Failed opening transaction file " & strFileLocation & "PrClientOfflineTrans.csv " & oFile.ErrorInformation.ErrorMessage
                    m_lErrorCode = ERRNO_TRANSFILE_FAILOPENFILE
                    bError = True
                Else
                    If oFile.ReadLineFromFile(lTransactionOpenFileHandle, strRecord) <> 0 Then
                        m_strErrorMessage = "Failed reading transaction file header record"
                        m_lErrorCode = ERRNO_TRANSFILE_FAILREADHEADER
                        bError = True
                    Else

                        lTransactionCount = GetTransactionCountFromHeader(strRecord)
                        strNewHeaderRecord = "H," & CStr(lTransactionCount + 1)
                        strNewTransactionCountRecord = "T," & CStr(lTransactionCount + 1)
                    End If
                End If
            Else
                strNewHeaderRecord = "H,1"
                strNewTransactionCountRecord = "T,1"
            End If

            If bError = False Then
                ' Opened for append, which starts from an empty file only because
                ' ValidateParameters removed any leftover temporary file.
                lTemporaryOpenFileHandle = oFile.OpenFile(strFileLocation & FILENAME_TEMPORARY, FileSystem.OpenFileMode.OpenForAppend, 5)
                If lTemporaryOpenFileHandle <= 0 Then
                    m_strErrorMessage = "Failed opening temporary transaction file"
                    m_lErrorCode = ERRNO_TRANSFILE_FAILOPENTMPFILE
                    bError = True
                Else
                    If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strNewHeaderRecord) <> 0 Then
                        m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strNewHeaderRecord
                        m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                        bError = True
                    Else

                        If bTransactionFileExists = True Then
                            strRecord = ""
                            ' Copies exactly the count taken from the header, so the old trailer
                            ' line ("T,3" in the example) is left behind and replaced by the new
                            ' one written after the record.
                            For lCt = 1 To lTransactionCount
                                If oFile.ReadLineFromFile(lTransactionOpenFileHandle, strRecord) <> 0 Then
                                    m_strErrorMessage = "Failed reading data from file " & strFileLocation & FILENAME_TRANSACTION
                                    m_lErrorCode = ERRNO_TRANSFILE_READDATAFILE
                                    bError = True
                                    Exit For
                                End If
                                If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strRecord) <> 0 Then
                                    m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strRecord
                                    m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                                    bError = True
                                    Exit For
                                End If
                            Next
                        End If

                        If bError = False Then
                            If bEncryptTransaction = True Then
                                strRecord = ""
                                ' With bEncryptTransaction set, the stored line is the output of
                                ' Aes.Encrypt in AesEncryptAsBase64String mode. GetNextRecord must
                                ' be called with bDecrypt set to read it back.
                                If oAes.Encrypt(Aes.AesEncrytionType.AesEncryptAsBase64String, AES_KEY, AES_VECTOR, strTransactionRecord, strRecord) <> 0 Then
                                    m_strErrorMessage = "Failed encrypting transaction record " & strTransactionRecord
                                    m_lErrorCode = ERRNO_TRANSFILE_ENCRYPTTRANS
                                    bError = True
                                End If
                            Else
                                strRecord = strTransactionRecord
                            End If

                            If bError = False Then
                                ' Order matters here: the new record goes after the copied records
                                ' and before the trailer, which keeps the trailer as the last
                                ' line.
                                If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strRecord) <> 0 Then
                                    m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strRecord
                                    m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                                    bError = True
                                Else
                                    If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strNewTransactionCountRecord) <> 0 Then
                                        m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strNewTransactionCountRecord
                                        m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                                        bError = True
                                    End If
                                End If
                            End If
                        End If

                    End If
                End If
            End If

            ' Both handles are closed before the copy, so neither file is held open while the
            ' temporary file is copied over the transaction file.
            If lTransactionOpenFileHandle > 0 Then
                oFile.CloseFile(lTransactionOpenFileHandle)
            End If
            If lTemporaryOpenFileHandle > 0 Then
                oFile.CloseFile(lTemporaryOpenFileHandle)
            End If

            If bError = False Then
                ' The backup is taken from the freshly replaced transaction file, and only after
                ' that replace succeeds. A failed backup copy still leaves the main file updated
                ' but returns 1.
                If oFile.CopyFile(strFileLocation & FILENAME_TEMPORARY, strFileLocation & FILENAME_TRANSACTION, 5) <> 0 Then
                    m_strErrorMessage = "Failed copying temporary file to transaction file : " & strFileLocation & "PrClientOfflineTrans.tmp -> " & strFileLocation & FILENAME_TRANSACTION
                    m_lErrorCode = ERRNO_TRANSFILE_COPYTMPTOTRANS
                Else
                    If bBackupFile = True Then
                        If oFile.CopyFile(strFileLocation & FILENAME_TRANSACTION, strBackupFileLocation & FILENAME_TRANSACTION, 5) <> 0 Then
                            m_strErrorMessage = "Failed copying transactiuon file to backup location : " & strFileLocation & "PrClientOfflineTrans.csv -> " & strBackupFileLocation & FILENAME_TRANSACTION
                            m_lErrorCode = ERRNO_TRANSFILE_COPYTRANSTOBACKUP
                        Else
                            lReturnValue = 0
                        End If
                    Else
                        lReturnValue = 0
                    End If
                End If
            End If

            ' Runs on success and failure alike, so no temporary file survives a normal return. An
            ' exception skips it, leaving the next ValidateParameters call to clean up.
            oFile.DeleteFile(strFileLocation & FILENAME_TEMPORARY, 5)

            oAes = Nothing
            oFile = Nothing

            AddTransaction = lReturnValue

        Catch oException As Exception
            m_strErrorMessage = "TPRTransactionFile.AddTransaction() Failed - " & oException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            AddTransaction = 1

        End Try
    End Function

    ''' <summary>
    ''' Removes the records whose 1-based positions are held in the first lNoTransactionsToDelete
    ''' entries of lTransactionLocIds, counting the first line after the header as 1. It rewrites
    ''' through the temporary file like AddTransaction. The positions must be ascending and within
    ''' the record count, because the scan moves through the array only on a match. The new header
    ''' and trailer count is simply the old count minus lNoTransactionsToDelete.
    ''' </summary>
    Function DeleteRecords(strFileLocation As String, bBackupFile As Boolean, strBackupFileLocation As String, ByRef lTransactionLocIds() As Integer, lNoTransactionsToDelete As Integer) As Integer
        Dim lReturnValue As Integer
        Dim oFile As FileSystem

        Dim lTransactionOpenFileHandle As Integer
        Dim lTemporaryOpenFileHandle As Integer

        Dim strNewHeaderRecord As String
        Dim strNewTransactionCountRecord As String
        Dim strRecord As String = ""
        Dim lTransactionCount As Int32

        Dim bError As Boolean

        Try

            lReturnValue = 1

            ' Deleting nothing returns success at once, without validating paths or touching any
            ' file.
            If lNoTransactionsToDelete = 0 Then
                lReturnValue = 0
                DeleteRecords = lReturnValue
                Exit Function
            End If

            If ValidateParameters(strFileLocation, bBackupFile, strBackupFileLocation) <> 0 Then
                DeleteRecords = lReturnValue
                Exit Function
            End If

            oFile = New FileSystem
            lTransactionOpenFileHandle = 0
            lTemporaryOpenFileHandle = 0

            ' Unlike AddTransaction, there is no existence check here, so a missing transaction
            ' file fails with ERRNO_TRANSFILE_FAILOPENFILE.
            lTransactionOpenFileHandle = oFile.OpenFile(strFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.OpenForRead, 5)
            If lTransactionOpenFileHandle <= 0 Then
                m_strErrorMessage = "Failed opening transaction file " & strFileLocation & FILENAME_TRANSACTION & oFile.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_TRANSFILE_FAILOPENFILE
                bError = True
            Else
                If oFile.ReadLineFromFile(lTransactionOpenFileHandle, strRecord) <> 0 Then
                    m_strErrorMessage = "Failed reading transaction file header record"
                    m_lErrorCode = ERRNO_TRANSFILE_FAILREADHEADER
                    bError = True
                Else

                    lTransactionCount = GetTransactionCountFromHeader(strRecord)
                    ' Example: header "H,5" with two positions to delete gives "H,3" and "T,3".
                    strNewHeaderRecord = "H," & CStr(lTransactionCount - lNoTransactionsToDelete)
                    strNewTransactionCountRecord = "T," & CStr(lTransactionCount - lNoTransactionsToDelete)

                    lTemporaryOpenFileHandle = oFile.OpenFile(strFileLocation & FILENAME_TEMPORARY, FileSystem.OpenFileMode.OpenForAppend, 5)
                    If lTemporaryOpenFileHandle <= 0 Then
                        m_strErrorMessage = "Failed opening transaction file " & strFileLocation & FILENAME_TEMPORARY & oFile.ErrorInformation.ErrorMessage
                        m_lErrorCode = ERRNO_TRANSFILE_FAILOPENFILE
                        bError = True
                    Else
                        If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strNewHeaderRecord) <> 0 Then
                            m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strNewHeaderRecord
                            m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                            bError = True
                        Else

                            Dim lCurrLine As Int32
                            Dim lSearchEntryIndex As Int32

                            lCurrLine = 1
                            lSearchEntryIndex = 0
                            Do While lCurrLine <= lTransactionCount And bError = False
                                If oFile.ReadLineFromFile(lTransactionOpenFileHandle, strRecord) <> 0 Then
                                    m_strErrorMessage = "Failed reading data from file " & strFileLocation & FILENAME_TRANSACTION
                                    m_lErrorCode = ERRNO_TRANSFILE_READDATAFILE
                                    bError = True
                                Else
                                    If lSearchEntryIndex < lNoTransactionsToDelete Then
                                        If lTransactionLocIds(lSearchEntryIndex) <> lCurrLine Then
                                            If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strRecord) <> 0 Then
                                                m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strRecord
                                                m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                                                bError = True
                                            End If
                                        Else
                                            lSearchEntryIndex = lSearchEntryIndex + 1
                                        End If
                                    Else
                                        If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strRecord) <> 0 Then
                                            m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strRecord
                                            m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                                            bError = True
                                        End If
                                    End If
                                End If
                                ' The counter advances even after an error; the loop condition
                                ' then stops on bError.
                                lCurrLine = lCurrLine + 1
                            Loop

                            If bError = False Then
                                If oFile.WriteLineToFile(lTemporaryOpenFileHandle, strNewTransactionCountRecord) <> 0 Then
                                    m_strErrorMessage = "Failed writing data to file " & strFileLocation & "PrClientOfflineTrans.tmp " & strRecord
                                    m_lErrorCode = ERRNO_TRANSFILE_WRITEDATAFILE
                                    bError = True
                                End If
                            End If

                        End If
                    End If
                End If
            End If

            If lTemporaryOpenFileHandle > 0 Then
                oFile.CloseFile(lTemporaryOpenFileHandle)
            End If
            If lTransactionOpenFileHandle > 0 Then
                oFile.CloseFile(lTransactionOpenFileHandle)
            End If

            ' Same replace-then-backup sequence as AddTransaction: the backup copy is attempted
            ' only after the transaction file has been replaced, and the temporary file is deleted
            ' whatever the outcome.
            If bError = False Then
                If oFile.CopyFile(strFileLocation & FILENAME_TEMPORARY, strFileLocation & FILENAME_TRANSACTION, 5) <> 0 Then
                    m_strErrorMessage = "Failed copying temporary file to transaction file : " & strFileLocation & "PrClientOfflineTrans.tmp -> " & strFileLocation & FILENAME_TRANSACTION
                    m_lErrorCode = ERRNO_TRANSFILE_COPYTMPTOTRANS
                Else
                    If bBackupFile = True Then
                        If oFile.CopyFile(strFileLocation & FILENAME_TRANSACTION, strBackupFileLocation & FILENAME_TRANSACTION, 5) <> 0 Then
                            m_strErrorMessage = "Failed copying transactiuon file to backup location : " & strFileLocation & "PrClientOfflineTrans.csv -> " & strBackupFileLocation & FILENAME_TRANSACTION
                            m_lErrorCode = ERRNO_TRANSFILE_COPYTRANSTOBACKUP
                        Else
                            lReturnValue = 0
                        End If
                    Else
                        lReturnValue = 0
                    End If
                End If
            End If

            oFile.DeleteFile(strFileLocation & FILENAME_TEMPORARY, 5)

            DeleteRecords = lReturnValue
        Catch oException As Exception
            m_strErrorMessage = "TPRTransactionFile.DeleteRecords() Failed - " & oException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            DeleteRecords = 1
        End Try

    End Function

    ''' <summary>
    ''' Only reports whether the transaction file is present. It neither checks the folder nor
    ''' removes a leftover temporary file, and an empty location returns False without any
    ''' file-system call.
    ''' </summary>
    Function DoesTransactionFileExist(strFileLocation As String) As Boolean
        Dim oFile As FileSystem
        oFile = New FileSystem
        If strFileLocation = "" Then
            DoesTransactionFileExist = False
        Else
            ' Passes FileSystem.OS.Windows to ParsePath, whereas ValidateParameters calls
            ' ParsePath with the location alone.
            DoesTransactionFileExist = oFile.DoesFileExist(FileSystem.ParsePath(strFileLocation, FileSystem.OS.Windows) + FILENAME_TRANSACTION)
        End If
        oFile = Nothing
    End Function

    ''' <summary>
    ''' Starts a sequential read session by opening the transaction file into m_oFile and
    ''' m_lFileHandle for GetNextRecord, returning 0 on success. With bReadHeaderRecord, the header
    ''' line is consumed and its count placed in lTransactionCount, so the caller knows how many
    ''' GetNextRecord calls return records before the trailer. Without it, the first GetNextRecord
    ''' returns the header line itself. CloseTransactionFile must follow to release the handle.
    ''' </summary>
    Function OpenTransactionFile(strFileLocation As String, bReadHeaderRecord As String, ByRef lTransactionCount As Integer) As Integer
        Dim strRecord As String

        strRecord = ""
        Try

            OpenTransactionFile = 1
            ' Passes no backup location, so only the transaction folder is checked; a leftover
            ' temporary file is deleted here as well.
            If ValidateParameters(strFileLocation, False, "") <> 0 Then
                Exit Function
            End If

            m_oFile = New FileSystem
            m_lFileHandle = m_oFile.OpenFile(strFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.OpenForRead, 5)
            If m_lFileHandle <= 0 Then
                m_strErrorMessage = "Failed opening transaction file " & m_oFile.ErrorInformation.ErrorMessage
                m_lErrorCode = ERRNO_TRANSFILE_FAILOPENFILE
                Exit Function
            End If

            If bReadHeaderRecord = True Then
                If m_oFile.ReadLineFromFile(m_lFileHandle, strRecord) <> 0 Then
                    m_strErrorMessage = "Failed reading data from file " & strFileLocation & "PrClientOfflineTrans.csv " & m_oFile.ErrorInformation.ErrorMessage
                    m_lErrorCode = ERRNO_TRANSFILE_READDATAFILE
                    Exit Function
                Else
                    lTransactionCount = GetTransactionCountFromHeader(strRecord)
                End If
            End If

            OpenTransactionFile = 0

        Catch oException As Exception
            m_strErrorMessage = "TPRTransactionFile.OpenTransactionFile() Failed - " & oException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            OpenTransactionFile = 1
        End Try
    End Function
    ''' <summary>
    ''' Reads the next line of the session opened by OpenTransactionFile. It keeps no count, so
    ''' reading past the last record returns the "T,n" trailer line, and after that whatever
    ''' ReadLineFromFile reports.
    ''' </summary>
    Function GetNextRecord(ByRef strTransactionRecord As String, bDecrypt As Boolean) As Integer
        Dim oAes As Aes

        Try

            GetNextRecord = 1

            strTransactionRecord = 1
            If m_oFile.ReadLineFromFile(m_lFileHandle, strTransactionRecord) <> 0 Then
                m_strErrorMessage = "Failed reading data from file PrClientOfflineTrans.csv"
                m_lErrorCode = ERRNO_TRANSFILE_READDATAFILE
                Exit Function
            Else
                If bDecrypt = True Then
                    oAes = New Aes
                    ' Decrypts in place with the same key, vector and mode that AddTransaction
                    ' uses, so bDecrypt should be set only for records written with encryption.
                    If oAes.Decrypt(Aes.AesEncrytionType.AesEncryptAsBase64String, AES_KEY, AES_VECTOR, strTransactionRecord, strTransactionRecord) <> 0 Then
                        m_strErrorMessage = "Failed decrypting transaction record"
                        m_lErrorCode = ERRNO_TRANSFILE_DECRYPTTRANSREC
                        Exit Function
                    End If
                End If
            End If

            GetNextRecord = 0
        Catch oException As Exception
            m_strErrorMessage = "TPRTransactionFile.GetNextRecord() Failed - " & oException.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            GetNextRecord = 1
        End Try

    End Function

    ''' <summary>
    ''' Releases the read session and resets the handle to 0. Any exception is swallowed, so calling
    ''' it with no open session returns quietly.
    ''' </summary>
    Sub CloseTransactionFile()
        Try
            m_oFile.CloseFile(m_lFileHandle)
            m_oFile = Nothing
            m_lFileHandle = 0
        Catch oException As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Reads the count after the first comma of a header or trailer line. For "H,12" the comma is
    ''' at position 2, so the text from position 3, "12", is converted to 12. A line with no comma
    ''' gives 0, in which case AddTransaction copies no records and writes a count of 1.
    ''' </summary>
    Private Function GetTransactionCountFromHeader(strHeader As String)
        Dim lReturnValue As Object
        Dim iCommaPosn As Int16
        lReturnValue = 0

        iCommaPosn = VB6Wrapper.Instr(strHeader, ",")
        If iCommaPosn > 0 Then
            lReturnValue = TextUtils.ConvertToInt(VB6Wrapper.Mid(strHeader, iCommaPosn + 1, -1))
        End If

        GetTransactionCountFromHeader = lReturnValue
    End Function

    ''' <summary>
    ''' Checks and prepares the locations before any rewrite or read. It rejects an empty
    ''' transaction location, or an empty backup location when bBackupFile is set, and normalises
    ''' both in place. It also requires both folders to exist and deletes any leftover temporary
    ''' file. Returns 0 when every check passes, otherwise 1 with the reason recorded.
    ''' </summary>
    Private Function ValidateParameters(ByRef strFileLocation As String, bBackupFile As Boolean, ByRef strBackupFileLocation As String) As Integer
        Try

            ValidateParameters = 1

            Dim bError As Boolean
            Dim oFile As FileSystem

            bError = False
            oFile = New FileSystem

            If VB6Wrapper.Len(strFileLocation) = 0 Then
                m_strErrorMessage = "Transaction file location is an empty string"
                m_lErrorCode = ERRNO_TRANSFILE_EMPTYFILELOC
                bError = True
            Else
                ' The parsed path is written back to the caller's variable, which is what the
                ' callers' direct concatenation with the file names depends on.
                strFileLocation = FileSystem.ParsePath(strFileLocation)
                If (bBackupFile And VB6Wrapper.Len(strBackupFileLocation) = 0) Then
                    m_strErrorMessage = "Backup transaction file location is an empty string"
                    m_lErrorCode = ERRNO_TRANSFILE_EMPTYBACKUPFILELOC
                    bError = True
                ElseIf (bBackupFile = True) Then
                    strBackupFileLocation = FileSystem.ParsePath(strBackupFileLocation)
                End If

                If bError = False Then
                    If oFile.DoesFolderExist(strFileLocation) = False Then
                        m_strErrorMessage = "Transaction file location does not exist"
                        m_lErrorCode = ERRNO_TRANSFILE_TRANSDIRNOTEXIST
                        bError = True
                    Else
                        ' Clearing the temporary file here is what makes the later OpenForAppend
                        ' start from an empty file. If the delete fails, the operation stops
                        ' rather than appending to old content.
                        If oFile.DoesFileExist(strFileLocation & FILENAME_TEMPORARY) = True Then
                            If oFile.DeleteFile(strFileLocation & FILENAME_TEMPORARY, 5) <> 0 Then
                                m_strErrorMessage = "Error deleting temporary transaction file " & oFile.ErrorInformation.ErrorMessage
                                m_lErrorCode = ERRNO_TRANSFILE_DELETETMPFILE
                                bError = True
                            End If
                        End If
                    End If

                    If bError = False Then
                        If bBackupFile = True Then
                            ' The backup folder is checked only after the main folder passes, so
                            ' at most one folder error is reported.
                            If oFile.DoesFolderExist(strBackupFileLocation) = False Then
                                m_strErrorMessage = "Backup transaction file location does not exist"
                                m_lErrorCode = ERRNO_TRANSFILE_BACKUPTRANSDIRNOTEXIST
                                bError = True
                            End If
                        End If
                    End If
                End If
            End If

            oFile = Nothing
            ValidateParameters = VB6Wrapper.Iif(bError = True, 1, 0)
        Catch ex As Exception
            m_strErrorMessage = "TPRTransactionFile.ValidateParameters() Failed - " & ex.Message
            m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
            ValidateParameters = 1
        End Try
    End Function

    ''' <summary>
    ''' Text of the last failure. It is not cleared by later successful calls, so it is meaningful
    ''' only after a method has returned 1.
    ''' </summary>
    ReadOnly Property strErrorMessage As String
        Get
            Return m_strErrorMessage
        End Get
    End Property
    ''' <summary>
    ''' Code of the last failure, one of the ERRNO_ values assigned in this class, with the same
    ''' lifetime as strErrorMessage.
    ''' </summary>
    ReadOnly Property lErrorCode As Int32
        Get
            Return m_lErrorCode
        End Get
    End Property

End Class
