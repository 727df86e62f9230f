' Keeps a CSV confirm file on disk with this layout: a header line "H,n", then n detail records
' (pay router index, merchant ID, client ID and confirm packet), then a trailer line "T,n".
' InitTransactionFile must run first, because it validates and stores the folder paths that every
' other method puts in front of the file name; it also checks the layout and hands a failed file
' to TPRVerifyConfirmFile. The three methods that change records never edit the file in place.
' Each streams the file into a temporary file in the same folder, copies that over the confirm
' file, copies the result to the backup folder when backups are on, and then deletes the temporary
' file. Reads and matches go through BreakOutConfirmRecord, which splits a detail line and has a
' TPrConfirmPacket parse the packet so that its client ID, transaction reference and confirm type
' can be compared.
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' This class will handle loading/deleting/writing confirm records
''' </summary>
Friend Class TPRConfirmFile
    ''' <summary>
    ''' Return codes for the Integer methods: 0 means success and 1 means failure. The FileSystem
    ''' read, write and copy results are compared against 0 in the same way. GetRecord adds a third
    ''' code, 2, for a found record.
    ''' </summary>
    Private Const ERR_NO_ERROR As Integer = 0
    Private Const ERR_GEN_FAILED As Integer = 1
       ''' <summary>
       ''' Text and code of the most recent failure. Only failure paths write these fields and
       ''' nothing clears them, so they mean something only right after a method has returned a
       ''' non-zero code.
       ''' </summary>
       Private m_strErrorMessage As String = ""
       Private m_lErrorCode As Integer
       ''' <summary>
       ''' Folder of the confirm file. It stays empty until InitTransactionFile stores the value
       ''' that ValidateParameters has passed through FileSystem.ParsePath. The fixed file name and
       ''' the temporary file names are appended to it directly, so every file method depends on it
       ''' being set first.
       ''' </summary>
       Private m_strConfirmFileLocation As String = ""
       ''' <summary>
       ''' Folder that receives a copy of the confirm file after each successful change. It is
       ''' checked and normalised only when backups are enabled.
       ''' </summary>
       Private m_strBackupConfirmFileLocation As String = ""
       Private m_bBackupConfirmFile As Boolean                         'Backup confirm file when full

       ''' <summary>
       ''' Session passed to every TPrConfirmPacket and TPRVerifyConfirmFile that this class
       ''' creates.
       ''' </summary>
       Private _session As PRClientSession

       'Local constants...
       Private Const FILENAME_TRANSACTION As String = "PrClientConfirm.csv"

       'Constants
       Private Const FLD_CNT As Short = 4
       ''' <summary>
       ''' Zero-based field positions inside a detail record. BuildConfirmRecord writes fields in
       ''' this order, and BreakOutConfirmRecord and ValidateFileIntegrity read them in it, so all
       ''' three must change together. FLD_CNT is the smallest number of fields a detail line may
       ''' split into.
       ''' </summary>
       Private Const FLD_ID_PAYROUTERINDEX As Short = 0
       Private Const FLD_ID_MERCHANTID As Short = 1
       Private Const FLD_ID_CLIENTID As Short = 2
       Private Const FLD_ID_CONFIRMPACKET As Short = 3

       ''' <summary>
       ''' Stores the session only; no file is touched until InitTransactionFile supplies the folder
       ''' paths.
       ''' </summary>
       Public Sub New(ByRef session As PRClientSession)
           MyBase.New()
           'Objects are actually created when the file is opened
           'Because the file location may not have been set at this point
           'For the same reason we cant validate it

           If (session Is Nothing) Then
               ' A missing session is logged and the constructor returns early. The object still
               ' exists, but its session field stays Nothing and is passed on as Nothing to the
               ' packet objects created later.
               ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Null value(s) passed", 0, New ErrorInfo)
               Exit Sub
           End If

           _session = session
       End Sub

	''' <summary>
	''' Add a new transaction to the confirm file
	''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Public Function AddTransaction(ByVal lPayRouterIndex As Integer, ByVal strMerchantId As String, ByVal strClientId As String, ByVal strConfirmPacket As String, ByVal lTransRefNo As Integer) As Integer
           ' Appends one record for the given merchant, client and transaction reference. If the
           ' file exists, an existing record with the same key is removed first through GetRecord
           ' and DeleteRecord. If that deletion fails, the old and the new record both stay. The
           ' new record goes after all copied records and just before the new trailer. Returns 0
           ' only when the confirm file, and the backup when enabled, have been replaced;
           ' otherwise it returns 1 with details in the error fields.
           Dim strHeaderRecord As String = ""
           Dim strTrailerRecord As String = ""
           Dim strTransactionRecord As String = ""
           Dim lSourceFile As Integer
           Dim oFileSys As FileSystem

           Try
               ' Failure is the default result. Only the two success branches after the copy step
               ' overwrite it.
               AddTransaction = ERR_GEN_FAILED
               oFileSys = New FileSystem

               Dim bError As Boolean = False
               Dim strTmpFilename As String = ""
               Dim strTxRecord As String = ""
               Dim lTxCount As Integer = 0

               'Generate a temporary file name
               strTmpFilename = GetTemporaryFileName()
               ' Handles stay 0 until a file is opened. The close steps below test for a positive
               ' handle, so a file that was never opened is never closed.
               Dim lDestFile As Integer = 0
               lSourceFile = 0

               ' Whether the file exists decides two things: whether a duplicate check runs and
               ' old records are copied, and whether the new header starts at 1.
               Dim bFileExists As Boolean = oFileSys.DoesFileExist(m_strConfirmFileLocation & FILENAME_TRANSACTION)

               'Open the file if it already exists
               If (bFileExists = True) Then
                   'This merchant/client already exists - warn and delete
                   If (GetRecord(0, strMerchantId, strClientId, lTransRefNo, 0, "") = 2) Then
                       ' GetRecord returns 2 when a record matches this merchant ID and whose
                       ' packet carries this client ID and reference. The delete runs here, before
                       ' the source file is opened, so the header read below already reflects the
                       ' deletion and the copied count matches the lines left.
                       ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING_MESSAGES, "Confirmation record already exists in file for [" & strMerchantId & "," & strClientId & "," & lTransRefNo & "] Deleting this record...")
                       If (DeleteRecord(strMerchantId, strClientId, lTransRefNo) = ERR_NO_ERROR) Then
                           ApplicationLog.Log(ApplicationLog.LogFileSeverity.WARNING_MESSAGES, "Confirm record successfuly deleted")
                       Else
                           ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERRORS, "Failed deleting confirm record - continuing anyway ....", 0, New ErrorInfo)
                       End If
                   End If

                   ' Only the header and the counted detail lines are read from this handle. The
                   ' old trailer is left unread and replaced by a new one.
                   lSourceFile = oFileSys.OpenFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
                   If (lSourceFile <= 0) Then
                       m_strErrorMessage = "Failed opening confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION & oFileSys.ErrorInformation.ErrorMessage
                       m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                       bError = True
                   Else
                       If (oFileSys.ReadLineFromFile(lSourceFile, strTxRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed reading confirm transaction file header record"
                           m_lErrorCode = ERRNO_CONFIRMFILE_FAILREADHEADER
                           bError = True
                       Else
                           ' The detail count is the number after the first comma of the header. A
                           ' header without a comma reads as 0.
                           lTxCount = CInt(GetTransactionCountFromHeader(strTxRecord))
                           ' Header and trailer both carry the new count. For example, an old
                           ' header "H,2" gives "H,3" and "T,3" once the new record is added.
                           strHeaderRecord = "H," & (lTxCount + 1)
                           strTrailerRecord = "T," & (lTxCount + 1)
                       End If
                   End If
               Else
                   'The transaction file does not exist - create it....
                   strHeaderRecord = "H,1"
                   ' With no file yet, the only detail record will be the new one, so both counts
                   ' are 1 and the copy loop below is skipped.
                   strTrailerRecord = "T,1"
               End If

               If (bError = False) Then
                   'Open the temporary file
                   lDestFile = oFileSys.OpenFile(m_strConfirmFileLocation & strTmpFilename, FileSystem.OpenFileMode.TEXT_WRITE, 5)
                   ' The temporary file sits in the confirm folder under a name from
                   ' GetTemporaryFileName, so the later copy stays within one folder.
                   If (lDestFile <= 0) Then
                       m_strErrorMessage = "Failed opening temporary confirm transaction file"
                       m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENTMPFILE
                       bError = True
                   Else
                       'Write the header record to the temporary file
                       If (oFileSys.WriteLineToFile(lDestFile, strHeaderRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strHeaderRecord
                           m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                           bError = True
                       Else
                           'Copy the records into the temp file
                           If (bFileExists = True) Then
                               strTxRecord = ""

                               ' Copies exactly the number of lines stated in the header, one for
                               ' one and without parsing them. For example, "H,2", r1, r2, "T,2"
                               ' becomes "H,3", r1, r2, new record, "T,3" in the temporary file.
                               For i As Integer = 1 To lTxCount
                                   'Read the transaction record from source file
                                   If (oFileSys.ReadLineFromFile(lSourceFile, strTxRecord) <> ERR_NO_ERROR) Then
                                       m_strErrorMessage = "Failed reading data from confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                                       m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                                       bError = True
                                       Exit For
                                   Else
                                       'Write the transaction record
                                       If (oFileSys.WriteLineToFile(lDestFile, strTxRecord) <> ERR_NO_ERROR) Then
                                           m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strTxRecord
                                           m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                           bError = True
                                           Exit For
                                       End If
                                   End If
                               Next

                           End If

                           If (bError = False) Then
                               'Add the new record..
                               If (BuildConfirmRecord(lPayRouterIndex, strMerchantId, strClientId, strConfirmPacket, strTransactionRecord) <> ERR_NO_ERROR) Then
                                   bError = True
                               Else
                                   If (oFileSys.WriteLineToFile(lDestFile, strTransactionRecord) <> ERR_NO_ERROR) Then
                                       m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strTxRecord
                                       m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                       bError = True
                                   ElseIf (oFileSys.WriteLineToFile(lDestFile, strTrailerRecord) <> ERR_NO_ERROR) Then
                                       m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strTrailerRecord
                                       m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                       bError = True
                                   End If
                               End If
                           End If
                       End If
                   End If
               End If

               ' Both handles are closed before any copy, including when an error stopped the
               ' writes part way through.
               If (lSourceFile > 0) Then
                   oFileSys.CloseFile(lSourceFile)
               End If

               If (lDestFile > 0) Then
                   oFileSys.CloseFile(lDestFile)
               End If

               If (bError = False) Then
                   'Copy the temp file
                   If (oFileSys.CopyFile(m_strConfirmFileLocation & strTmpFilename, m_strConfirmFileLocation & FILENAME_TRANSACTION, 5) <> ERR_NO_ERROR) Then
                       m_strErrorMessage = "Failed copying temporary file to confirm transaction file " & oFileSys.ErrorInformation.ErrorMessage
                       m_lErrorCode = ERRNO_CONFIRMFILE_COPYTMPTOTRANS

                   ElseIf (m_bBackupConfirmFile = True) Then
                       'Should we backup the confirm file....
                       If (oFileSys.CopyFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, m_strBackupConfirmFileLocation & FILENAME_TRANSACTION, 5) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed copying confirm transaction file to backup location " & oFileSys.ErrorInformation.ErrorMessage
                           m_lErrorCode = ERRNO_CONFIRMFILE_COPYTRANSTOBACKUP
                       Else
                           ' confirm file updated on time
                           AddTransaction = ERR_NO_ERROR
                       End If
                   Else
                       AddTransaction = ERR_NO_ERROR
                   End If
               End If

               'Delete the temp file
               oFileSys.DeleteFile(m_strConfirmFileLocation & strTmpFilename, 5)

               'Clean up
               oFileSys = Nothing

           Catch ex As Exception
               ' Any exception ends the method with 1. On this path the temporary-file delete
               ' above is skipped.
               m_strErrorMessage = "TPRConfirmFile.AddTransaction() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               AddTransaction = ERR_GEN_FAILED
           End Try

       End Function


	''' <summary>
	''' Build the record to add to the confirm transactions
	''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Private Function BuildConfirmRecord(ByVal lPayRouterIndex As Integer, ByVal strMerchantId As String, ByVal strClientId As String, ByVal strConfirmPacket As String, ByRef strConfirmRecord As String) As Integer
           ' Builds one detail record from the four values, in FLD_ID order, through
           ' CSVRecord.BuildPacket and returns it in strConfirmRecord. Returns 0 once BuildPacket
           ' has run. An exception sets the error fields and leaves the result at 1.
           Dim strFieldList(FLD_CNT - 1) As String

           Try
               BuildConfirmRecord = ERR_GEN_FAILED

               With New CSVRecord
                   ' The integer is stored in the String array by implicit conversion, so the
                   ' first field holds its decimal text; for example, 7 becomes "7".
                   strFieldList(FLD_ID_PAYROUTERINDEX) = lPayRouterIndex
                   strFieldList(FLD_ID_MERCHANTID) = strMerchantId
                   strFieldList(FLD_ID_CLIENTID) = strClientId
                   strFieldList(FLD_ID_CONFIRMPACKET) = strConfirmPacket
                   strConfirmRecord = ""
                   .BuildPacket(strFieldList, FLD_CNT, strConfirmRecord)
                   BuildConfirmRecord = ERR_NO_ERROR
               End With

           Catch ex As Exception
               m_strErrorMessage = "TPRConfirmFile.BuildConfirmRecord() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
           End Try

       End Function

       ''' <summary>
       ''' Break-out confirm record
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Private Function BreakOutConfirmRecord(ByRef lPayRouterIndex As Integer, ByRef strMerchantId As String, ByRef strClientId As String, ByRef oConfirmPkt As TPrConfirmPacket, ByRef strConfirmPacket As String, ByVal strConfirmRecord As String) As Integer
           ' Reverses BuildConfirmRecord. It splits one detail line, hands the four fields back
           ' through the ByRef arguments, and has oConfirmPkt parse the packet. That parse is
           ' where callers get the client ID, transaction reference and confirm type they match
           ' on. Callers attach oTxInfo to the packet before each call. Returns 0 only if both the
           ' split and the packet parse succeed.
           Dim storeFields(0) As String
           Dim shFieldCount As Short

           Try
               BreakOutConfirmRecord = ERR_GEN_FAILED

               With New CSVRecord
                   ' The number of fields found comes back in shFieldCount, and only that count is
                   ' used below to decide whether the line is complete.
                   .BreakOutFields(storeFields, shFieldCount, strConfirmRecord)

                   ' A line with fewer than FLD_CNT fields is a failure, and the ByRef outputs
                   ' keep whatever they held before.
                   If (shFieldCount < FLD_CNT) Then
                       m_strErrorMessage = "Too few fields in confirm file record packet"
                       m_lErrorCode = ERRNO_CONFIRMFILE_TOOFEWFIELDS
                   Else
                       ' The four outputs are written before the packet is parsed, so they hold
                       ' this line's values even when the packet parse below fails.
                       lPayRouterIndex = TextUtils.ConvertToInt(storeFields(FLD_ID_PAYROUTERINDEX))
                       strMerchantId = storeFields(FLD_ID_MERCHANTID)
                       strClientId = storeFields(FLD_ID_CLIENTID)
                       strConfirmPacket = storeFields(FLD_ID_CONFIRMPACKET)
                       '* Fill the structure...
                       If (oConfirmPkt.BreakOutRequestPacket(strConfirmPacket) <> ERR_NO_ERROR) Then
                           ' A packet parse failure copies the packet object's own error text and
                           ' code into this object's fields, which is what callers then log.
                           m_strErrorMessage = oConfirmPkt.strErrorMessage
                           m_lErrorCode = oConfirmPkt.lErrorCode
                       Else
                           BreakOutConfirmRecord = ERR_NO_ERROR
                       End If
                   End If
               End With

           Catch ex As Exception
               m_strErrorMessage = "TPRConfirmFile.BreakOutConfirmRecord() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
           End Try

       End Function

	''' <summary>
	''' Delete a specific tx ref no from the file
	''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Public Function DeleteRecord(ByVal strMerchantId As String, ByVal strTxOwner As String, ByVal lTransRefNo As Integer) As Integer
           Try
               ' Removes the record whose merchant ID field equals strMerchantId and whose packet
               ' carries client ID strTxOwner and reference lTransRefNo, streaming every other
               ' line into a temporary file. Lines that fail to parse are kept unchanged and
               ' logged. The confirm file is replaced only if a record was dropped. If none
               ' matched, the method returns 0 and the temporary file is discarded.
               DeleteRecord = ERR_GEN_FAILED
               Dim oFileSys As New FileSystem

               Dim bError As Boolean
               Dim bDeleted As Boolean = False
               Dim strConfirmTrailer As String = ""
               Dim strConfirmPacket As String = ""
               Dim lSourceFile As Integer = 0
               Dim lDestFile As Integer = 0
               ' One packet object and one transaction-info object are reused for every line. The
               ' info object is reattached before each parse.
               Dim oConfirmPacket As New TPrConfirmPacket(_session)
               Dim oTxInfo As New PRClientTransInfo

               Dim strMerchIdFromFile As String = ""
               Dim strTxOwnerFromFile As String = ""
               Dim lPayRouterIndex As Integer

               Dim strTmpFilename As String = ""

               'Generate a temporary file name
               strTmpFilename = GetTemporaryFileName()

               'Open existing confirm transaction file
               lSourceFile = oFileSys.OpenFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
               ' A missing or unopenable confirm file is a failure here. AddTransaction calls this
               ' method only after GetRecord has found a match in an existing file.
               If (lSourceFile <= 0) Then
                   m_strErrorMessage = "Failed opening confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION & oFileSys.ErrorInformation.ErrorMessage
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                   bError = True

                   'Read the header
               ElseIf (oFileSys.ReadLineFromFile(lSourceFile, strConfirmTrailer) <> ERR_NO_ERROR) Then
                   m_strErrorMessage = "Failed reading confirm transaction file header record"
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILREADHEADER
                   bError = True

               Else
                   ' strConfirmTrailer holds the header at this point and is reused for each
                   ' detail line below.
                   Dim lTxCount As Integer = CInt(GetTransactionCountFromHeader(strConfirmTrailer))

                   ' Both counts are set to one less than the old header. For example, "H,4"
                   ' becomes "H,3" and "T,3". The new file is used only if a record was dropped.
                   Dim strHeaderRecord As String = "H," & (lTxCount - 1)
                   Dim strTrailerRecord As String = "T," & (lTxCount - 1)

                   ' If the temporary file cannot be opened, nothing is copied, and the error path
                   ' below leaves the confirm file untouched.
                   lDestFile = oFileSys.OpenFile(m_strConfirmFileLocation & strTmpFilename, FileSystem.OpenFileMode.TEXT_WRITE, 5)
                   If (lDestFile <= 0) Then
                       m_strErrorMessage = "Failed opening confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & oFileSys.ErrorInformation.ErrorMessage
                       m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                       bError = True
                   Else
                       'Write the header record to the temporary file
                       If (oFileSys.WriteLineToFile(lDestFile, strHeaderRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strHeaderRecord
                           m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                           bError = True
                       End If
                   End If

                   If (bError = False) Then
                       'Cycle through records - deleting the specific transaction - and copy file records to new temp file
                       For i As Integer = 1 To lTxCount
                           ' Checked at the top of each pass, so a read or write error on the
                           ' previous line stops the walk.
                           If (bError = True) Then
                               Exit For
                           End If

                           'Get the record from the source file
                           If (oFileSys.ReadLineFromFile(lSourceFile, strConfirmTrailer) <> ERR_NO_ERROR) Then
                               m_strErrorMessage = "Failed reading data from confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                               m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                               bError = True
                           Else

                               'Breakout the transaction record
                               oConfirmPacket.oTxInfo = oTxInfo
                               strMerchIdFromFile = ""
                               ' A line that fails to parse is copied as it stands, so corrupt
                               ' lines survive a delete and keep their place. A parsed line is
                               ' dropped only if all three keys match: the record's merchant ID
                               ' field, and the client ID and transaction reference parsed out of
                               ' its packet. The record's own client ID field is not compared.
                               If (BreakOutConfirmRecord(lPayRouterIndex, strMerchIdFromFile, strTxOwnerFromFile, oConfirmPacket, strConfirmPacket, strConfirmTrailer) <> ERR_NO_ERROR) Then
                                   If (oFileSys.WriteLineToFile(lDestFile, strConfirmTrailer) <> ERR_NO_ERROR) Then
                                       m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strConfirmTrailer
                                       m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                       bError = True
                                   End If

                                   ' The log line carries the 1-based detail position i and the
                                   ' error that BreakOutConfirmRecord left. If the copy also
                                   ' failed, it carries the write error instead.
                                   TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, "Confirm Record Number=" & i & ". " & m_strErrorMessage)
                               Else
                                   'Add the transaction to the new file if it is not the one we are looking for...
                                   If (strMerchIdFromFile = strMerchantId And strTxOwner = oConfirmPacket.strClientID And oConfirmPacket.lTransRefNo = lTransRefNo) Then
                                       'We are not going to add this record to the file...
                                       bDeleted = True
                                   Else
                                       If (oFileSys.WriteLineToFile(lDestFile, strConfirmTrailer) <> ERR_NO_ERROR) Then
                                           m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strConfirmTrailer
                                           m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                           bError = True
                                       End If
                                   End If
                               End If

                           End If
                       Next

                       ' The trailer gets the reduced count computed from the old header, matching
                       ' the new header line.
                       If (bError <> True) Then
                           'Add the trailer
                           If (oFileSys.WriteLineToFile(lDestFile, strTrailerRecord) <> ERR_NO_ERROR) Then
                               m_strErrorMessage = "Failed writing data to confirm transaction file " & m_strConfirmFileLocation & strTmpFilename & " " & strConfirmTrailer
                               m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                               bError = True
                           End If
                       End If
                   End If
               End If

               'Clean up
               If (lDestFile > 0) Then
                   ' Handles are closed before the copy decision, on the error paths as well.
                   oFileSys.CloseFile(lDestFile)
               End If
               If (lSourceFile > 0) Then
                   oFileSys.CloseFile(lSourceFile)
               End If

               ' An error anywhere above skips both branches, which leaves the result at 1 and the
               ' confirm file unchanged.
               If (bError = False And bDeleted = False) Then
                   ' No record matched, so the file is left as it was.
                   DeleteRecord = ERR_NO_ERROR
               ElseIf (bError = False) Then
                   'Copy the temp file
                   If (oFileSys.CopyFile(m_strConfirmFileLocation & strTmpFilename, m_strConfirmFileLocation & FILENAME_TRANSACTION, 5) <> ERR_NO_ERROR) Then
                       ' Replacement and backup follow the same order as in AddTransaction. A
                       ' backup failure returns 1 after the confirm file has already lost the
                       ' record.
                       m_strErrorMessage = "Failed copying temporary file to confirm transaction file " & oFileSys.ErrorInformation.ErrorMessage
                       m_lErrorCode = ERRNO_CONFIRMFILE_COPYTMPTOTRANS

                   ElseIf (m_bBackupConfirmFile = True) Then
                       'Should we backup the confirm file....
                       If (oFileSys.CopyFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, m_strBackupConfirmFileLocation & FILENAME_TRANSACTION, 5) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed copying confirm transaction file to backup location " & oFileSys.ErrorInformation.ErrorMessage
                           m_lErrorCode = ERRNO_CONFIRMFILE_COPYTRANSTOBACKUP
                       Else
                           ' confirm file updated on time
                           DeleteRecord = ERR_NO_ERROR
                       End If
                   Else
                       DeleteRecord = ERR_NO_ERROR
                   End If
               End If

               'Delete the temp file
               oFileSys.DeleteFile(m_strConfirmFileLocation & strTmpFilename, 5)

           Catch ex As Exception
               ' An exception skips the temporary-file delete and returns 1.
               m_strErrorMessage = "TPRConfirmFile.DeleteRecord() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               DeleteRecord = ERR_GEN_FAILED
           End Try

       End Function

       ''' <summary>
       ''' Delete multiple transactions
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Public Function DeleteRecordsByRecordIndex(ByRef lRecordIds() As Integer, ByVal lNoRecordsToDelete As Integer) As Integer
           Try
               DeleteRecordsByRecordIndex = ERR_GEN_FAILED
               Dim oFileSys As New FileSystem
               Dim bError As Boolean
               Dim strCardRecord As String = ""
               Dim strCardTrailer As String = ""
               Dim strCardHeader As String = ""
               Dim strTmpFilename As String = ""
               Dim lSourceFile As Integer
               Dim lDestFile As Integer

               'Generate a temporary file name
               strTmpFilename = GetTemporaryFileName()

               ' A request for zero deletions sets the result to success before the confirm file
               ' is opened.
               If (lNoRecordsToDelete = 0) Then
                   DeleteRecordsByRecordIndex = ERR_NO_ERROR
               Else
                   lSourceFile = 0
                   lDestFile = 0

                   'Open existing confirm transaction file
                   lSourceFile = oFileSys.OpenFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
                   If (lSourceFile <= 0) Then
                       m_strErrorMessage = "Failed opening transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION & oFileSys.ErrorInformation.ErrorMessage
                       m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                       bError = True

                       'Read the header
                   ElseIf (oFileSys.ReadLineFromFile(lSourceFile, strCardRecord) <> ERR_NO_ERROR) Then
                       m_strErrorMessage = "Failed reading transaction file header record"
                       m_lErrorCode = ERRNO_CONFIRMFILE_FAILREADHEADER
                       bError = True
                   Else
                       Dim lTxCount As Integer = CInt(GetTransactionCountFromHeader(strCardRecord))
                       ' The new count is worked out up front from the request size, not from how
                       ' many lines the walk below actually skips.
                       strCardHeader = "H," & (lTxCount - lNoRecordsToDelete)
                       strCardTrailer = "T," & (lTxCount - lNoRecordsToDelete)

                       lDestFile = oFileSys.OpenFile(m_strConfirmFileLocation & strTmpFilename, FileSystem.OpenFileMode.TEXT_WRITE, 5)
                       If (lDestFile <= 0) Then
                           m_strErrorMessage = "Failed opening transaction file " & m_strConfirmFileLocation & strTmpFilename & oFileSys.ErrorInformation.ErrorMessage
                           m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                           bError = True
                       Else
                           'Write the header record to the temporary file
                           If (oFileSys.WriteLineToFile(lDestFile, strCardHeader) <> ERR_NO_ERROR) Then
                               m_strErrorMessage = "Failed writing data to file " & m_strConfirmFileLocation & strTmpFilename & " " & strCardHeader
                               m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                               bError = True
                           Else
                               'Cycle through records - deleting the specific transactions - and copy file records to new temp file
                               Dim j As Integer
                               ' Reads exactly the header count of detail lines. The old trailer
                               ' is not read and is replaced below.
                               For i As Integer = 1 To lTxCount
                                   If (bError = True) Then
                                       Exit For
                                   End If

                                   'Get the record from the source file
                                   If (oFileSys.ReadLineFromFile(lSourceFile, strCardRecord) <> ERR_NO_ERROR) Then
                                       m_strErrorMessage = "Failed reading data from file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                                       m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                                       bError = True
                                   Else
                                       ' j counts the positions matched so far. While some remain,
                                       ' a line is skipped only if its position equals
                                       ' lRecordIds(j). After the last one has matched, every
                                       ' remaining line is copied.
                                       If (j < lNoRecordsToDelete) Then
                                           If (lRecordIds(j) <> i) Then
                                               If (oFileSys.WriteLineToFile(lDestFile, strCardRecord) <> ERR_NO_ERROR) Then
                                                   m_strErrorMessage = "Failed writing data to file " & m_strConfirmFileLocation & strTmpFilename & " " & strCardRecord
                                                   m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                                   bError = True
                                               End If
                                           Else
                                               ' The walk moves to the next wanted position only on
                                               ' a match, which is why lRecordIds must be sorted
                                               ' ascending.
                                               j = j + 1
                                           End If
                                       Else
                                           If (oFileSys.WriteLineToFile(lDestFile, strCardRecord) <> ERR_NO_ERROR) Then
                                               m_strErrorMessage = "Failed writing data to file " & m_strConfirmFileLocation & strTmpFilename & " " & strCardRecord
                                               m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                               bError = True
                                           End If
                                       End If
                                   End If
                               Next

                               ' The trailer is written only when the whole walk succeeded.
                               If (bError <> True) Then
                                   'Write the trailer record to file
                                   If (oFileSys.WriteLineToFile(lDestFile, strCardTrailer) <> ERR_NO_ERROR) Then
                                       m_strErrorMessage = "Failed writing data to file " & m_strConfirmFileLocation & strTmpFilename & " " & strCardRecord
                                       m_lErrorCode = ERRNO_CONFIRMFILE_WRITEDATAFILE
                                       bError = True
                                   End If
                               End If
                           End If

                       End If
                   End If
               End If

               'Clean up
               If (lDestFile > 0) Then
                   oFileSys.CloseFile(lDestFile)
               End If
               If (lSourceFile > 0) Then
                   oFileSys.CloseFile(lSourceFile)
               End If

               ' Replacement, backup and temporary-file cleanup follow the same steps as
               ' AddTransaction. Copy failures here, however, report the ERRNO_TRANSFILE codes
               ' rather than the ERRNO_CONFIRMFILE ones.
               If (bError = False) Then
                   'Copy the temp file
                   If (oFileSys.CopyFile(m_strConfirmFileLocation & strTmpFilename, m_strConfirmFileLocation & FILENAME_TRANSACTION, 5) <> ERR_NO_ERROR) Then
                       m_strErrorMessage = "Failed copying temporary file to transaction file " & oFileSys.ErrorInformation.ErrorMessage
                       m_lErrorCode = ERRNO_TRANSFILE_COPYTMPTOTRANS

                   ElseIf (m_bBackupConfirmFile = True) Then
                       'Should we backup the confirm file....
                       If (oFileSys.CopyFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, m_strBackupConfirmFileLocation & FILENAME_TRANSACTION, 5) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed copying transactiuon file to backup location " & oFileSys.ErrorInformation.ErrorMessage
                           m_lErrorCode = ERRNO_TRANSFILE_COPYTRANSTOBACKUP
                       Else
                           ' confirm file updated on time
                           DeleteRecordsByRecordIndex = ERR_NO_ERROR
                       End If
                   Else
                       DeleteRecordsByRecordIndex = ERR_NO_ERROR
                   End If
               End If

               'Delete the temp file
               oFileSys.DeleteFile(m_strConfirmFileLocation & strTmpFilename, 5)

           Catch ex As Exception
               m_strErrorMessage = "TPRTransactionFile.DeleteRecordsByRecordIndex() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               DeleteRecordsByRecordIndex = ERR_GEN_FAILED
           End Try

       End Function

       ''' <summary>
       '''  Returns a confirm packet from file
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure, 2 - Found</returns>
       Public Function GetRecord(ByRef lPayRouterIndex As Integer, ByVal strMerchantId As String, ByVal strTxOwner As String, ByVal lTransRefNo As Integer, ByRef lRecordPosition As Integer, ByRef strConfirmPacket As String) As Integer
           Try
               ' Searches for a record by its merchant ID field and by the client ID and
               ' transaction reference in its packet. Returns 2 when found, 0 when the whole file
               ' was read without a match, and 1 when the file cannot be opened or a line cannot
               ' be read. lPayRouterIndex and strConfirmPacket come back from the last line that
               ' split into enough fields, which is the matching record when 2 is returned.
               GetRecord = ERR_GEN_FAILED
               Dim oFileSys As New FileSystem

               Dim strConfirmRecord As String = ""
               Dim lSourceFile As Integer = 0
               Dim lNoRecords As Integer
               Dim i As Integer
               Dim strMerchIdFromFile As String = ""
               Dim strTxOwnerFromFile As String = ""
               Dim oConfirmPacket As New TPrConfirmPacket(_session)
               Dim oTxInfo As New PRClientTransInfo
               Dim bError As Boolean = False
               Dim bFound As Boolean

               'Open existing confirm  file
               lSourceFile = oFileSys.OpenFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
               ' A missing confirm file counts as failure here, so AddTransaction checks that the
               ' file exists before calling.
               If (lSourceFile <= 0) Then
                   m_strErrorMessage = "Failed opening confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION & oFileSys.ErrorInformation.ErrorMessage
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                   bError = True

                   'Read the header
               ElseIf (oFileSys.ReadLineFromFile(lSourceFile, strConfirmRecord) <> ERR_NO_ERROR) Then
                   m_strErrorMessage = "Failed reading confirm transaction file header record"
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILREADHEADER
                   bError = True
               Else
                   'Cycle through records
                   lNoRecords = CInt(GetTransactionCountFromHeader(strConfirmRecord))
                   bFound = False
                   ' The loop runs up to the header count. The check at the top of the next pass
                   ' ends it early after a match, leaving later lines unread.
                   For i = 1 To lNoRecords
                       If (bError = True Or bFound = True) Then
                           Exit For
                       End If

                       'Get the record from the source file
                       If (oFileSys.ReadLineFromFile(lSourceFile, strConfirmRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed reading data from confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                           m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                           bError = True
                       Else
                           ' The info object is reattached before every parse, as in DeleteRecord.
                           oConfirmPacket.oTxInfo = oTxInfo

                           ' A line that fails to parse is logged with its position and skipped,
                           ' so it can never match.
                           If (BreakOutConfirmRecord(lPayRouterIndex, strMerchIdFromFile, strTxOwnerFromFile, oConfirmPacket, strConfirmPacket, strConfirmRecord) <> ERR_NO_ERROR) Then
                               TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, "Confirm Record Number=" & i & ". " & m_strErrorMessage)
                           Else
                               ' The client ID and reference are compared against the values
                               ' parsed out of the packet, not against the record's own client ID
                               ' field.
                               If (strMerchIdFromFile = strMerchantId And strTxOwner = oConfirmPacket.strClientID And oConfirmPacket.lTransRefNo = lTransRefNo) Then
                                   bFound = True
                                   GetRecord = 2
                               End If
                           End If
                       End If
                   Next

               End If

               'Clean up
               If (lSourceFile > 0) Then
                   oFileSys.CloseFile(lSourceFile)
               End If

               ' Only a clean, complete scan without a match becomes 0. A found record keeps the 2
               ' set in the loop, and an error keeps 1.
               If (bError = False And bFound = False) Then
                   GetRecord = ERR_NO_ERROR
               End If

           Catch ex As Exception
               m_strErrorMessage = "TPRConfirmFile.GetRecord() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               GetRecord = ERR_GEN_FAILED
           End Try

       End Function


       ''' <summary>
       ''' Get a specific confirm record based on its location in the confirm file
       ''' Underlying functions starts at position 1 with the header record so first record is position 2
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Public Function GetRecordByRecordIndex(ByRef lPayRouterIndex As Integer, ByRef strMerchantId As String, ByRef strClientId As String, ByRef strConfirmPacket As String, ByVal lRecordIndex As Integer) As Integer
           Dim strConfirmRecord As String = ""
           Dim lSourceFile As Integer = 0
           Dim bError As Boolean

           Try
               ' Reads the detail record at lRecordIndex, counted from 1 after the header, which
               ' is the same numbering GetRecordIdsBasedOnPayRouterIndex produces. For example,
               ' index 3 reads the header, skips two detail lines and parses the third. The header
               ' count is read, but the index is not compared with it, so callers must keep the
               ' index between 1 and that count. Returns 0 only if the chosen line parses.
               GetRecordByRecordIndex = ERR_GEN_FAILED
               Dim oFileSys As New FileSystem

               Dim i As Integer
               Dim oConfirmPacket As New TPrConfirmPacket(_session)
               Dim oTxInfo As New PRClientTransInfo

               lSourceFile = 0
               bError = False

               'Open existing confirm file
               lSourceFile = oFileSys.OpenFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
               If (lSourceFile <= 0) Then
                   m_strErrorMessage = "Failed opening confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION & oFileSys.ErrorInformation.ErrorMessage
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                   bError = True

                   'Read the header
               ElseIf (oFileSys.ReadLineFromFile(lSourceFile, strConfirmRecord) <> ERR_NO_ERROR) Then
                   m_strErrorMessage = "Failed reading confirm transaction file header record"
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILREADHEADER
                   bError = True
               Else
                   'Cycle through records - until you get to the record to get
                   Dim lNoRecords As Integer = CInt(GetTransactionCountFromHeader(strConfirmRecord))

                   ' Lines before the wanted one are read and discarded. A read error is recorded
                   ' here, but the remaining skips still run before the check below.
                   For i = 1 To (lRecordIndex - 1)
                       'Get the record from the source file
                       If (oFileSys.ReadLineFromFile(lSourceFile, strConfirmRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed reading data from confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                           m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                           bError = True
                       End If
                   Next

                   If (bError = False) Then
                       'Get the requested record
                       If (oFileSys.ReadLineFromFile(lSourceFile, strConfirmRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed reading data from confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                           m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                           bError = True
                       Else
                           'Convert this record to confirm structure
                           oConfirmPacket.oTxInfo = oTxInfo
                           ' The parsed fields go straight into the caller's ByRef arguments.
                           If (BreakOutConfirmRecord(lPayRouterIndex, strMerchantId, strClientId, oConfirmPacket, strConfirmPacket, strConfirmRecord) <> ERR_NO_ERROR) Then
                               ' After the skip loop finishes, i has moved one past its end value,
                               ' so the logged number equals lRecordIndex. With index 1 the loop
                               ' body never runs and i stays 1.
                               TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, "Confirm Record Number=" & i & ". " & m_strErrorMessage)
                           Else
                               GetRecordByRecordIndex = ERR_NO_ERROR
                           End If
                       End If
                   End If
               End If

               'Clean up
               If (lSourceFile > 0) Then
                   oFileSys.CloseFile(lSourceFile)
               End If

           Catch ex As Exception
               m_strErrorMessage = "TPRConfirmFile.GetRecordByRecordIndex() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               GetRecordByRecordIndex = ERR_GEN_FAILED
           End Try

       End Function


       ''' <summary>
       ''' Get specific confirm record positions based on the owner
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Public Function GetRecordIdsBasedOnPayRouterIndex(ByVal lPayRouterIndex As Integer, ByRef lRecordIds() As Integer, ByRef lNoRecords As Integer) As Integer

           Try
               GetRecordIdsBasedOnPayRouterIndex = ERR_GEN_FAILED
               Dim oFileSys As New FileSystem

               Dim strCardRecord As String = ""
               Dim lSourceFile As Integer = 0
               Dim lNoCardRecords As Integer
               Dim i As Integer
               Dim strMerchIdFromFile As String = ""
               Dim strTxOwnerFromFile As String = ""
               Dim lPayRouterIndexFromFile As Integer
               Dim strConfirmPacket As String = ""
               Dim oConfirmPacket As New TPrConfirmPacket(_session)
               Dim oTxInfo As New PRClientTransInfo

               Dim bError As Boolean

               'Get storage space for records
               ReDim lRecordIds(0)
               ' The array is reset to a single element and the count to 0, so with no matches
               ' lRecordIds still has one element. Use lNoRecords, not the array length, to know
               ' how many entries are real.
               lNoRecords = 0

               lSourceFile = 0
               bError = False

               'Open existing confirm file
               lSourceFile = oFileSys.OpenFile(m_strConfirmFileLocation & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
               If (lSourceFile <= 0) Then
                   m_strErrorMessage = "Failed opening confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION & oFileSys.ErrorInformation.ErrorMessage
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILOPENFILE
                   bError = True

                   'Read the header
               ElseIf (oFileSys.ReadLineFromFile(lSourceFile, strCardRecord) <> ERR_NO_ERROR) Then
                   m_strErrorMessage = "Failed reading confirm transaction file header record"
                   m_lErrorCode = ERRNO_CONFIRMFILE_FAILREADHEADER
                   bError = True
               Else
                   'Cycle through records
                   lNoCardRecords = CInt(GetTransactionCountFromHeader(strCardRecord))

                   lNoRecords = 0
                   ' Each pass reads the next detail line, so i is that line's position in the
                   ' same numbering the index-based methods use.
                   For i = 1 To lNoCardRecords
                       If (bError = True) Then
                           Exit For
                       End If

                       'Get the record from the source file
                       If (oFileSys.ReadLineFromFile(lSourceFile, strCardRecord) <> ERR_NO_ERROR) Then
                           m_strErrorMessage = "Failed reading data from confirm transaction file " & m_strConfirmFileLocation & FILENAME_TRANSACTION
                           m_lErrorCode = ERRNO_CONFIRMFILE_READDATAFILE
                           bError = True
                       Else
                           oConfirmPacket.oTxInfo = oTxInfo

                           If (BreakOutConfirmRecord(lPayRouterIndexFromFile, strMerchIdFromFile, strTxOwnerFromFile, oConfirmPacket, strConfirmPacket, strCardRecord) <> ERR_NO_ERROR) Then
                               TPRClientLog.LogErrorCodeAndMsg(m_lErrorCode, "Confirm Record Number=" & i & ". " & m_strErrorMessage)
                           Else
                               ' The pay router index comes from the record's first field, while
                               ' the confirm type comes from the parsed packet.
                               If (lPayRouterIndexFromFile = lPayRouterIndex And Not (oConfirmPacket.lConfirmType = 3)) Then
                                   ' The array grows by one element per match and keeps its
                                   ' earlier entries, so slot lNoRecords receives this position.
                                   ReDim Preserve lRecordIds(lNoRecords)
                                   lRecordIds(lNoRecords) = i
                                   lNoRecords = lNoRecords + 1
                               End If
                           End If
                       End If
                   Next
               End If

               'Clean up
               If (lSourceFile > 0) Then
                   oFileSys.CloseFile(lSourceFile)
               End If

               ' Lines that fail to parse do not count as errors here. They are logged and left
               ' out of the list.
               If (bError = False) Then
                   GetRecordIdsBasedOnPayRouterIndex = ERR_NO_ERROR
               End If

           Catch ex As Exception
               m_strErrorMessage = "TPRConfirmFile.GetRecordIdsBasedOnPayRouterIndex() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               GetRecordIdsBasedOnPayRouterIndex = ERR_GEN_FAILED
           End Try

       End Function


       ''' <summary>
       ''' Check if file exists
       ''' </summary>
       ''' <returns>True|False</returns>
       Public Function DoesTransactionFileExist() As Boolean
           ' Reports whether the confirm file exists in the stored folder. Before
           ' InitTransactionFile has stored a folder, the location is empty and the answer is
           ' False without any disk access.
           DoesTransactionFileExist = False

           Dim oFileSys As New FileSystem

           If (m_strConfirmFileLocation = "") Then
               Exit Function
           End If

           'Check the file exists
           DoesTransactionFileExist = oFileSys.DoesFileExist(FileSystem.ParsePath(m_strConfirmFileLocation) & FILENAME_TRANSACTION)
           oFileSys = Nothing
       End Function

       ''' <summary>
       ''' Open/create transaction file
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Public Function InitTransactionFile(ByVal strConfirmFileLocation As String, ByVal strBackupConfirmFileLocation As String, ByVal bBackupConfirmFile As Boolean) As Integer
           Try
               ' Validates the folder settings, stores them, then checks the file layout. Failed
               ' validation returns 1 and leaves any previously stored paths in place. A failed
               ' layout check triggers TPRVerifyConfirmFile.VerifyFile, whose outcome is only
               ' logged.
               InitTransactionFile = ERR_GEN_FAILED

               'Check parameters...
               If (ValidateParameters(strConfirmFileLocation, bBackupConfirmFile, strBackupConfirmFileLocation) <> ERR_NO_ERROR) Then
                   ' ValidateParameters has already filled the error fields.
                   Exit Function
               End If

               'Set local values
               m_strConfirmFileLocation = strConfirmFileLocation
               ' Both paths are stored after validation because ValidateParameters takes them
               ' ByRef and has rewritten them through FileSystem.ParsePath. Assigning them first
               ' would store the raw text.
               m_strBackupConfirmFileLocation = strBackupConfirmFileLocation
               m_bBackupConfirmFile = bBackupConfirmFile

               'First check the integrity of the file
               If (ValidateFileIntegrity() <> ERR_NO_ERROR) Then
                   ' ValidateFileIntegrity reads through the stored folder, so it must run after
                   ' the assignments above.
                   TPRClientLog.Logit("Integrity check on confirmation file failed. Attempting to repair...", True)
                   Dim oVerify As New TPRVerifyConfirmFile(_session)
                   Dim iResult As TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE
                   ' The repair receives the same folder and file name that the other methods use.
                   iResult = oVerify.VerifyFile(strConfirmFileLocation, FILENAME_TRANSACTION)
                   TPRClientLog.Logit("Confirmation file backed up to " & oVerify.strBackupFile)
                   Select Case iResult
                       Case TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE.VERIFYFILE_RC_ERROR
                           TPRClientLog.Logit("Failed repairing confirmation file [" & oVerify.strErrorMessage & "]", True)
                       Case TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FILEDOESNOTEXIST
                           TPRClientLog.Logit("Confirmation file not found - new file created")
                       Case TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FILEISEMPTY
                           TPRClientLog.Logit("Confirm file is empty - added header and trailor records")
                       Case TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FILENOTCORRUPT
                           TPRClientLog.Logit("Confirm file is not corrupt")
                       Case TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE.VERIFYFILE_RC_FAILEDFIXINGFILE
                           TPRClientLog.Logit("Failed repairing confirmation file [" & oVerify.strErrorMessage & "]", True)
                       Case TPRVerifyConfirmFile.VERIFYFILE_RETURNCODE.VERIFYFILE_RC_SUCCESSFULLYFIXEDFILE
                           TPRClientLog.Logit("Successfully repaired confirmation file")
                   End Select
                   ' Success is returned after the repair attempt whether or not it worked. The
                   ' log lines above are the only record of the outcome.
                   InitTransactionFile = ERR_NO_ERROR
                   Exit Function
               End If
               InitTransactionFile = ERR_NO_ERROR

           Catch ex As Exception
               m_strErrorMessage = "TPRConfirmFile.OpenTransactionFile() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               InitTransactionFile = ERR_GEN_FAILED
           End Try

       End Function

       ''' <summary>
       ''' Check the file integrity
       ''' 
       ''' This function checks the trailor and header records on the file and basic integrity
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Private Function ValidateFileIntegrity() As Integer
           Try
               ' Checks the layout without changing the file. A missing or empty file passes. Any
               ' other file must have at least two lines; a header whose number plus 2 equals the
               ' total line count; detail lines that start with a digit, split into at least
               ' FLD_CNT fields and carry a non-blank packet; and a next line starting with "T".
               ' For example, "H,3" passes the count test only in a five-line file.
               ValidateFileIntegrity = ERR_GEN_FAILED

               Dim oFileSys As New FileSystem
               'Check if the file exists
               If (oFileSys.DoesFileExist(FileSystem.ParsePath(m_strConfirmFileLocation) & FILENAME_TRANSACTION) = False) Then
                   ' A missing file is not an error here. The repair path in InitTransactionFile
                   ' runs only when this check fails.
                   ValidateFileIntegrity = ERR_NO_ERROR
                   Exit Function
               End If

               'Open the confirm transaction file
               Dim lSourceFile As Integer
               Dim lLineCount As Integer
               Dim strFields(0) As String
               Dim sFieldCount As Short
               Dim strLineData As String = ""

               lSourceFile = oFileSys.OpenFile(FileSystem.ParsePath(m_strConfirmFileLocation) & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
               If (lSourceFile > 0) Then
                   ' Counting uses a handle that is then closed, and a fresh handle is opened so
                   ' that the reads below begin at the first line. If either open fails, the
                   ' result stays at 1.
                   lLineCount = oFileSys.CountLinesInFile(lSourceFile)
                   oFileSys.CloseFile(lSourceFile)
                   lSourceFile = oFileSys.OpenFile(FileSystem.ParsePath(m_strConfirmFileLocation) & FILENAME_TRANSACTION, FileSystem.OpenFileMode.TEXT_READ, 5)
                   If (lSourceFile > 0) Then
                       'Loop through the file
                       If (lLineCount = 0) Then
                           'Empty file 
                           ValidateFileIntegrity = ERR_NO_ERROR
                       ElseIf (lLineCount >= 2) Then
                           With New CSVRecord
                               Dim bErrorsFound As Boolean = False

                               'Length is OK
                               'Read the header record....
                               If (oFileSys.ReadLineFromFile(lSourceFile, strLineData) <> ERR_NO_ERROR) Then
                                   bErrorsFound = True
                               Else
                                   .BreakOutFields(strFields, sFieldCount, strLineData)

                                   ' The header's first character is not checked, only its field
                                   ' count and its number.
                                   If (sFieldCount < 2) Then
                                       'header does not have a transaction count in it
                                       bErrorsFound = True
                                   ElseIf ((TextUtils.ConvertToInt(strFields(1)) + 2) <> lLineCount) Then
                                       'header does not have the correct number of records in
                                       bErrorsFound = True
                                   Else
                                       'Loop through all the lines in the file
                                       For i As Integer = 1 To TextUtils.ConvertToInt(strFields(1))
                                           If (bErrorsFound = True) Then
                                               Exit For
                                           End If

                                           strLineData = ""
                                           If (oFileSys.ReadLineFromFile(lSourceFile, strLineData) <> ERR_NO_ERROR) Then
                                               bErrorsFound = True
                                           Else
                                               ' Leading spaces are trimmed before the
                                               ' first-character test, so an indented detail line
                                               ' still passes.
                                               strLineData = VB6Wrapper.lTrim(strLineData)
                                               ' A detail line must begin with a digit, which is
                                               ' the pay router index. A header or trailer line in
                                               ' a detail position fails here.
                                               If (VB6Wrapper.IsNumeric(VB6Wrapper.Left(strLineData, 1)) = False) Then
                                                   bErrorsFound = True
                                               Else
                                                   'detail record so break out
                                                   .BreakOutFields(strFields, sFieldCount, strLineData)

                                                   ' strFields and sFieldCount are reused from the
                                                   ' header split, so only the count from this split
                                                   ' decides.
                                                   If (sFieldCount < FLD_CNT) Then
                                                       'insufficient fields in a detail record
                                                       bErrorsFound = True
                                                   ElseIf (VB6Wrapper.Len(VB6Wrapper.Trim(strFields(FLD_ID_CONFIRMPACKET))) = 0) Then
                                                       'Detail does not have a confirm packet
                                                       bErrorsFound = True
                                                   End If
                                               End If
                                           End If
                                       Next

                                       If (bErrorsFound = False) Then
                                           'Read the trailer record....
                                           strLineData = ""
                                           If (oFileSys.ReadLineFromFile(lSourceFile, strLineData) <> ERR_NO_ERROR) Then
                                               bErrorsFound = True
                                           ElseIf (VB6Wrapper.Left(VB6Wrapper.lTrim(strLineData), 1) <> "T") Then
                                               bErrorsFound = True
                                           End If
                                       End If
                                   End If
                               End If
                               ' Iif picks 1 when any check failed and 0 otherwise.
                               ValidateFileIntegrity = VB6Wrapper.Iif(bErrorsFound, ERR_GEN_FAILED, ERR_NO_ERROR)
                           End With
                       End If

                       ' The reopened handle is closed on both the empty-file path and the checked
                       ' path.
                       oFileSys.CloseFile(lSourceFile)
                   End If
               End If

           Catch ex As Exception
               m_strErrorMessage = "TPrConfirmFile.ValidateFileIntegrity() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               ValidateFileIntegrity = ERR_GEN_FAILED
           End Try

       End Function


	''' <summary>
	''' Get the /number of records in the file from the header record
	''' </summary>
	Private Function GetTransactionCountFromHeader(ByVal strHeader As String) As Object
		' Returns the number after the first comma of a header, as an Object that callers convert
		' with CInt. For example, in "H,12" the comma is at position 2, so the text from position
		' 3, "12", converts to 12. A string without a comma returns 0, which the callers treat as
		' a file with no detail records.
		Dim nfirstComma As Short
		Dim strCount As String

           GetTransactionCountFromHeader = 0
		nfirstComma = CShort(VB6Wrapper.Instr(strHeader, ","))
		If (nfirstComma > 0) Then
               strCount = VB6Wrapper.Mid(strHeader, nfirstComma + 1)
               GetTransactionCountFromHeader = TextUtils.ConvertToInt(strCount)
		End If
	End Function


       ''' <summary>
       ''' Validate input values
       ''' </summary>
       ''' <returns>0 - Success, 1 - Failure</returns>
       Private Function ValidateParameters(ByRef strFileLocation As String, ByVal bBackupFile As Boolean, ByRef strBackupFileLocation As String) As Integer
           Try
               ' Checks the settings in order: the confirm folder is not empty, the backup folder
               ' is not empty when backups are on, the confirm folder exists, and the backup
               ' folder exists when backups are on. Both paths are rewritten in place through
               ' FileSystem.ParsePath, which is why they are ByRef; the backup path is rewritten
               ' only when backups are on. The first failing check sets the error fields, and the
               ' result is 1.
               ValidateParameters = ERR_GEN_FAILED

               Dim bErrorInConfig As Boolean = False
               Dim oFileSys As New FileSystem

               'First check the confirm file params/////////
               If (VB6Wrapper.Len(strFileLocation) = 0) Then
                   m_strErrorMessage = "Confirm transaction file location is an empty string"
                   m_lErrorCode = ERRNO_CONFIRMFILE_EMPTYFILELOC
                   bErrorInConfig = True
               Else
                   ' The path is normalised before the existence checks, so DoesFolderExist sees
                   ' the same path that InitTransactionFile will store.
                   strFileLocation = FileSystem.ParsePath(strFileLocation)

                   If ((bBackupFile = True) And VB6Wrapper.Len(strBackupFileLocation) = 0) Then
                       m_strErrorMessage = "Backup confirm transaction file location is an empty string"
                       m_lErrorCode = ERRNO_CONFIRMFILE_EMPTYBACKUPFILELOC
                       bErrorInConfig = True
                   ElseIf (bBackupFile = True) Then
                       strBackupFileLocation = FileSystem.ParsePath(strBackupFileLocation)
                   End If

                   If (bErrorInConfig = False) Then
                       If (oFileSys.DoesFolderExist(strFileLocation) = False) Then
                           m_strErrorMessage = "Confirm transaction file location does not exist"
                           m_lErrorCode = ERRNO_CONFIRMFILE_TRANSDIRNOTEXIST
                           bErrorInConfig = True
                       End If
                       If (bErrorInConfig = False) Then
                           ' AndAlso skips the folder check when backups are off, so an empty or
                           ' missing backup path is then accepted.
                           If ((bBackupFile = True) AndAlso oFileSys.DoesFolderExist(strBackupFileLocation) = False) Then
                               m_strErrorMessage = "Backup confirm transaction file location does not exist"
                               m_lErrorCode = ERRNO_CONFIRMFILE_BACKUPTRANSDIRNOTEXIST
                               bErrorInConfig = True
                           End If
                       End If
                   End If
               End If

               'Clean up
               oFileSys = Nothing
               ValidateParameters = VB6Wrapper.Iif(bErrorInConfig, ERR_GEN_FAILED, 0)

           Catch ex As System.Exception
               m_strErrorMessage = "TPRConfirmFile.ValidateParameters() Failed - " & ex.Message
               m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
               ValidateParameters = ERR_GEN_FAILED
           End Try
       End Function

       ''' <summary>
       ''' Generates a unique temporary file name
       ''' </summary>
       ''' <returns>Returns a unique temporary in filename.</returns>
       Private Function GetTemporaryFileName() As String
           ' Builds "PRCLIENTCONFIRM_" followed by the date as yyyyMMdd, the time as HHmmss and a
           ' random seven-digit number, with the extension ".tmp". The random value lies from
           ' 1000000 to 9999998, because the upper bound of Random.Next is exclusive. Returns an
           ' empty string if building the name throws.
           Dim oNow As Date
           Dim szFilename As String
           Dim uRand As String
           ' A new generator is created on each call and seeded from the millisecond part of the
           ' current time, a value from 0 to 999.
           Dim oRandom As New Random(Date.Now.Millisecond)

           Try
               szFilename = ""

               'Get a rendom number to serve as unique file name
               uRand = oRandom.Next(1000000, 9999999)

               'Get the time
               oNow = Date.Now

               'Generate the file naome
               szFilename = "PRCLIENTCONFIRM_" & VB6Wrapper.Format(oNow, "yyyyMMdd") & "_" & VB6Wrapper.Format(oNow, "HHmmss") & "_" & uRand & ".tmp"

           Catch ex As Exception
               szFilename = ""
           End Try

           'Return
           GetTemporaryFileName = szFilename
       End Function

       ''' <summary>
       ''' Get error message
       ''' </summary>
       ''' <returns>Error message</returns>
       ReadOnly Property strErrorMessage() As String
           Get
               'Return the error msg
               strErrorMessage = m_strErrorMessage
           End Get
       End Property

       ''' <summary>
       ''' Get error number
       ''' </summary>
       ''' <returns>Error number</returns>
       ReadOnly Property lErrorCode() As Integer
           Get
               'Return the error
               lErrorCode = m_lErrorCode
           End Get
       End Property

   End Class
