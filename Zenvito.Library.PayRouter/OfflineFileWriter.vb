' Builds a merchant's offline configuration file from the PayRouter database, as a sequence of
' bracketed-style sections written one line at a time through a shared file handle. A caller sets
' ConfigFilePerClient, calls SetClient to fix the merchant, client and file name, and calls
' SetUnavailableSchemes, OutputPath and the MaxTrans properties, before WriteFile runs the whole
' job. WriteFile resolves the merchant, client and country IDs, then calls WriteSection for each
' section value 1 to 9. The general section comes from single queries on the Clients and lookup
' tables. Every other section gets its rows from OfflineFileWriterCommon.GetFullTable;
' GetRequiredData sends each row to a per-section getter, which follows foreign keys with
' ExtractRowFromDatabase or ExtractRowWithXKeys, and writeDataToFile emits it as a numbered
' comma-separated line. Instance state shared across these calls includes _fileHandle,
' _errorMessage, the excluded scheme list and the list of currencies already written.
Option Explicit On

Imports Zenvito.Library.Database


Public Class OfflineFileWriter

#Region "Declarations"
    '========================================================================='
    '   Declarations
    '========================================================================='
    Private Const NO_ERROR As String = "No specifc error message available"
    ''' <summary>
    ''' Appended to the merchant name, or to merchant and client, by SetClient to form the output
    ''' file name.
    ''' </summary>
    Private Const FILENAME_SUFFIX As String = ".cfg"
    Private Const TEMP_SUFFIX As String = ".txt"

    ''' <summary>
    ''' General lines built by GetGeneralSectionLine; WriteGeneralSection loops one past this count,
    ''' so a fifth, blank line follows them.
    ''' </summary>
    Private Const NUM_GENERAL_SECTION_LINES As Integer = 4
    Private Const GENERAL_CLIENTID As String = "ClientId="
    Private Const GENERAL_REFNO As String = "TransRefNo="
    Private Const GENERAL_CLIENTPRIV As String = "ClientPrivileges="
    Private Const GENERAL_RECEIPTRULES As String = "ReceiptRules="
    Private Const GENERAL_POSFEATURES As String = "PosFeatures="


    '//Terminal or Acquirer section
    Private Const NUM_HOST_PROFILE_KEYS As Integer = 3
    ''' <summary>
    ''' getAcquirerData searches terminals on this many keys: auth host, currency, merchant and
    ''' client. NUM_HOST_PROFILE_KEYS (3) is used for the host profile search, which has no client
    ''' key.
    ''' </summary>
    Private Const NUM_TERMINAL_KEYS As Integer = 4
    '//

    '// Number of fields in each section
    Private Const FLDCNT_RECEIPTFIELD As Integer = 1
    ''' <summary>
    ''' Each count is used in two ways. GetRequiredFields does ReDim (count - 1), which gives
    ''' exactly count elements. The getters first Dim (count), which gives one extra element, but
    ''' that array is replaced as soon as GetRequiredFields or ExtractRowFromDatabase runs on it.
    ''' </summary>
    Private Const FLDCNT_CARDRANGES As Integer = 5
    Private Const FLDCNT_CARDSCHEMES As Integer = 2
    Private Const FLDCNT_CARDCLASSES As Integer = 1
    Private Const FLDCNT_LIMITS As Integer = 8
    Private Const FLDCNT_CURRENCIES As Integer = 3
    Private Const FLDCNT_ACQUIRERIDS As Integer = 4
    Private Const FLDCNT_HOSTPROFILES As Integer = 1
    Private Const FLDCNT_TERMINALSMANAGEDPERDEV As Integer = 1
    Private Const FLDCNT_TERMINALS As Integer = 1
    Private Const FLDCNT_AUTHHOSTS As Integer = 1
    Private Const FLDCNT_ACQUIRERS As Integer = 2
    Private Const FLDCNT_EXTRAFIELDS As Integer = 4
    Private Const FLDCNT_SCHEMERULES As Integer = 6
    Private Const FLDCNT_CARDTYPES As Integer = 7
    Private Const FLDCNT_CHECKS As Integer = 1
    Private Const FLDCNT_EMVAIDS As Integer = 3
    '//*******************************************
    'errors/warning/information
    Private _errorMessage As String = ""
    ''' <summary>
    ''' Holds the text of the most recent failure, set by the data getters and read by
    ''' WriteSectionData and WriteSection when they log.
    ''' </summary>
    Private _dsn As String = ""

    Private _dbUsername As String = ""
    Private _dbPassword As String = "xxx"
    Private _useWindowsAuthentication As Boolean = False

    ''' <summary>
    ''' Used unescaped in log text, and with single quotes doubled in the general-section SQL, where
    ''' it is matched against the client name column.
    ''' </summary>
    Private _clientName As String = ""
    Private _clientID As Integer = 0
    Private _merchantName As String = ""
    ''' <summary>
    ''' Copied from OfflineFileWriterCommon.MerchantID in WriteFile; zero there means the merchant
    ''' was not resolved and the file is discarded.
    ''' </summary>
    Private _merchantID As Integer = 0
    Private _limitMerchantID As Integer = 0
    ''' <summary>
    ''' Joined directly to _filename with no separator, so it must already end with a directory
    ''' separator.
    ''' </summary>
    Private _outputPath As String = ""
    ''' <summary>
    ''' Set only by SetClient; WriteFile and InitFile rely on SetClient having been called first.
    ''' </summary>
    Private _filename As String = ""

    '//*******************************************
    'File objects
    Private _file As New Common.FileSystem
    ''' <summary>
    ''' Returned by _file.OpenFile in InitFile and used by every WriteData call until WriteFile
    ''' closes it.
    ''' </summary>
    Private _fileHandle As Integer = 0

    '//*******************************************
    'Misc objects
    Private _currencyId(-1) As String
    ''' <summary>
    ''' Number of distinct currency ids recorded in _currencyId, which is filled from index 1.
    ''' Element 0 is never read. SetClient resets the count to zero for each new client.
    ''' </summary>
    Private _numCurrenciesFound As Integer
    ''' <summary>
    ''' Starts as a zero-length array, so schemeNotAvailable finds nothing until
    ''' SetUnavailableSchemes fills it.
    ''' </summary>
    Private _unavailableSchemeArray(-1) As String

    ''' <summary>
    ''' Read in SetClient to choose the file name, so it has to be set before SetClient is called.
    ''' </summary>
    Private _configFilePerClient As Boolean = False

    Private _selectedClients As SortedDictionary(Of Integer, PayRouterDatabaseFields.OfflineMerchants)


    ''' <summary>
    ''' Passed to every DatabaseAccessor this class creates, to each BitmapHandler, and to
    ''' OfflineFileWriterCommon.
    ''' </summary>
    Private _dbConnectionInfo As DatabaseConnectionInfo
    '//*****************************************************************************
    'General error object used primarily for logging
    Private _errorInfo As New Common.ErrorInfo

    '//*****************************************************************************
    'These values are written into the general section of the config file
    Private _maximumTransValue As Integer = 0
    ''' <summary>
    ''' With _maximumTransValue and _maximumTransCount, written as MaxDays=, MaxValue= and
    ''' MaxTransactions= at the end of the general section, and only when all general lines
    ''' succeeded.
    ''' </summary>
    Private _maximumTransDays As Integer = 0
    Private _maximumTransCount As Integer = 0

    ''' <summary>
    ''' One instance holds the merchant, client and country context. It is passed to every
    ''' BitmapHandler and builds the WHERE and ORDER BY fragments used by the lookup queries.
    ''' </summary>
    Private _offlineFileWriterCommon As New OfflineFileWriterCommon

    ''' <summary>
    ''' Looked up from the Clients table by client ID in WriteFile and passed on to
    ''' OfflineFileWriterCommon.CountryID.
    ''' </summary>
    Private _countryID As Integer = 0
#End Region


#Region "Properties"
    '===============================================================================================
    '
    '  Information about me property
    '
    Public Property ConfigFilePerClient() As Boolean
        Get
            Return _configFilePerClient
        End Get
        Set(value As Boolean)
            ' Takes effect only at the next SetClient call, because that is where the file name is
            ' built.
            _configFilePerClient = value
        End Set
    End Property

    '===============================================================================================
    '
    '  Database connection property (IDB connections)
    '
    Public Property DatabaseConnection() As DatabaseConnectionInfo
        Get
            Return _dbConnectionInfo
        End Get
        Set(ByVal Value As DatabaseConnectionInfo)
            _dbConnectionInfo = Value
        End Set
    End Property

    ''' <summary>
    ''' WriteFile rejects an empty or whitespace path and a folder that does not exist. Include a
    ''' trailing separator, because the file path is built by plain concatenation.
    ''' </summary>
    Public Property OutputPath() As String
        Get
            Return _outputPath
        End Get
        Set(ByVal Value As String)
            _outputPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Written verbatim as MaxValue=&lt;value&gt;. The class applies no range check.
    ''' </summary>
    Public Property MaxTransValue() As Integer
        Get
            Return _maximumTransValue
        End Get
        Set(ByVal Value As Integer)
            _maximumTransValue = Value
        End Set
    End Property

    Public Property MaxTransDays() As Integer
        Get
            Return _maximumTransDays
        End Get
        Set(ByVal Value As Integer)
            _maximumTransDays = Value
        End Set
    End Property

    Public Property MaxTransCount() As Integer
        Get
            Return _maximumTransCount
        End Get
        Set(ByVal Value As Integer)
            _maximumTransCount = Value
        End Set
    End Property
#End Region


#Region "initialisation and set up functions"
    '===============================================================================================
    '
    '  Constructor and other initialisation functions
    '
    '//*******************************************************************************************
    '//New. Set up instance varibles and database connection
    Public Sub New(ByVal dbConnectionInfo As DatabaseConnectionInfo)
        'Call parent constructor 
        MyBase.New()
        'save database connection
        _dbConnectionInfo = dbConnectionInfo

    End Sub

    '//*******************************************************************************************
    '//Initialise
    Public Sub Initialise(ByVal dbConnectionInfo As DatabaseConnectionInfo)
        'save database connection
        _dbConnectionInfo = dbConnectionInfo
    End Sub

    '//*******************************************************************************************
    '//setclient If we are goung to write an individual file for each client , then this sub
    'sets the client name
    Public Sub SetClient(ByVal merchant As String, ByVal client As String)
        ' Both names also feed the log messages and the general-section SQL.
        _merchantName = merchant
        _clientName = client

        If _configFilePerClient = True Then
            ' For example, merchant "M1" and client "C1" give "M1-C1.cfg" when a file per client
            ' is set, and "M1.cfg" otherwise.
            _filename = merchant & "-" & client & FILENAME_SUFFIX
        Else
            _filename = merchant & FILENAME_SUFFIX
        End If

        ' The shared helper needs the names before WriteFile asks it for the merchant and client
        ' IDs.
        _offlineFileWriterCommon.MerchantName = _merchantName
        _offlineFileWriterCommon.ClientName = _clientName

        ' firstOccuranceOfCurrency scans only up to this count, so zeroing it stops currencies
        ' recorded for the previous client from suppressing this client's currency lines.
        _numCurrenciesFound = 0


    End Sub

    ' //*******************************************************************************************
    '//for MMS write file only runs for one client and file name is set previously
    Public Function Launch(ByVal selectedClients As SortedDictionary(Of Integer, PayRouterDatabaseFields.OfflineMerchants)) As Integer

        Return 1

    End Function


    '//*******************************************************************************************
    '//Write file
    Public Function WriteFile() As Integer
        ' Stays FAIL on every early exit: no connection, bad path, missing folder, failed open,
        ' unresolved IDs, or an exception.
        Dim rtnval As Integer = Zenvito.Library.TransactionData.ReturnCode.FAIL

        '//*****************************************************************************
        'set up database accessor object: recycle the same one

        Dim dbAccessor As New Database.DatabaseAccessor(_dbConnectionInfo, False)

        Try

            ' This accessor is used only for the country lookup; the helper methods each open
            ' their own connection.
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.INFO, "Starting to write file for client " & _merchantName & ", " & _clientName, 0, _errorInfo)

            '//*****************************************************************************
            'connect to database
            If dbAccessor.Connect <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                ' Nothing has been created or opened yet on this branch, so nothing needs cleaning
                ' up.
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed connecting to Payrouter database", 0, New Common.ErrorInfo)

                '//*****************************************************************************
                'Check to see if an output path has been defined
            ElseIf _outputPath.Trim() = "" Then
                ' Checked before the folder test, so an empty path is reported as unset rather
                ' than as missing.
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Output Path has not been set", 0, New Common.ErrorInfo)
                '//*****************************************************************************
                'Check to see if the ouput folder exists
            ElseIf _file.DoesFolderExist(_outputPath) = False Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Output Path does not exist", 0, New Common.ErrorInfo)

                '//*****************************************************************************
                'Try to open or create output config file
            ElseIf InitFile() <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                ' InitFile may have created the empty file before the open failed, so it is closed
                ' and deleted to leave no partial output behind.
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, Common.TextUtils.Concatenate("Failed opening file [", _outputPath & _filename, "]"), 0, New Common.ErrorInfo)
                _file.CloseFile(_fileHandle)
                _file.DeleteFile(_outputPath & _filename)

                '//*****************************************************************************
                'set client id and merchant id 
            Else
                ' The connection is handed to the helper before its merchant and client ID lookups
                ' run.
                _offlineFileWriterCommon.dbConnection = _dbConnectionInfo
                ' The IDs are read back through the helper's properties after each Get call, which
                ' stores them on the helper itself.
                _offlineFileWriterCommon.GetMerchantID()
                _merchantID = _offlineFileWriterCommon.MerchantID
                _offlineFileWriterCommon.GetClientID()
                _clientID = _offlineFileWriterCommon.ClientID

                ' A zero ID means the merchant or client could not be resolved. The file was
                ' already opened, so it is closed and deleted. Or evaluates both sides, which is
                ' harmless here.
                If _clientID = 0 Or _merchantID = 0 Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, Common.TextUtils.Concatenate("Failed opening file [", _outputPath & _filename, "]"), 0, New Common.ErrorInfo)
                    _file.CloseFile(_fileHandle)
                    _file.DeleteFile(_outputPath & _filename)

                Else
                    'get country 
                    _countryID = Database.DatabaseUtils.GetIntegerFieldValue(dbAccessor, _dbConnectionInfo.ConstructTableName(PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients)), PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CountryId), PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId), _clientID)
                    ' Shared with the helper so the later per-section queries can use it.
                    _offlineFileWriterCommon.CountryID = _countryID

                    '//*****************************************************************************
                    '//Loop through each config file section, writing data to the output file
                    For section As Integer = 1 To 9
                        ' Section numbers are cast straight to SectionManager.section, so the enum
                        ' must define values 1 to 9 in output order. A failing section is logged
                        ' inside WriteSection and does not stop the loop.
                        If WriteSection(CType(section, SectionManager.section)) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                            ' Set per failing section, but the assignment after the file is closed
                            ' overwrites it with SUCCESS.
                            rtnval = Zenvito.Library.TransactionData.ReturnCode.FAIL
                        End If
                    Next section

                    '//****************************************************************************
                    '//Finished writing file so close the file
                    _file.CloseFile(_fileHandle)

                    ' The file is closed before this log line, so every section has been written
                    ' by the time it appears.
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.INFO, "Finished writing file for client " & _merchantName & ", " & _clientName, 0, _errorInfo)

                    'success!
                    rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS

                End If

            End If

            '//*****************************************************************************
            'disconnect from database and tidy up
        Catch ex As Exception
            ' An exception leaves the result as FAIL. The file handle is not closed on this path.
            Common.ApplicationLog.LogException(ex, 0, New Common.ErrorInfo)
        Finally
            ' Runs on every path, including exceptions, so the accessor's connection is always
            ' released.
            dbAccessor.Disconnect()
            dbAccessor = Nothing
        End Try
        ' Assigning the function name returns the value, the same as a Return statement.
        WriteFile = rtnval
    End Function

#End Region

#Region "block of functions that manipulate the file"
    '===============================================================================================
    '
    '  These functions manipulate the file
    '
    '//*******************************************************************************************
    'Tries to open the file; if the file doesn't exist then an attempt is made to create it.
    'The function returns an integer value of zero on success and > 0 for failure
    Private Function InitFile() As Integer
        ' Any exception from create or open is logged and leaves FAIL; there is no other failure
        ' path.
        Dim rtnval As Integer = Zenvito.Library.TransactionData.ReturnCode.FAIL

        Try

            '//*****************************************************************************
            '//If file doesn't exist, create it
            If _file.DoesFileExist(_outputPath & _filename) = False Then _file.CreateEmptyFile(_outputPath & _filename)

            '//*****************************************************************************
            '//Open the file for writing
            _fileHandle = _file.OpenFile(_outputPath & _filename, Common.FileSystem.OpenFileMode.READ_WRITE)
            ' The file is opened in READ_WRITE mode whether it was just created or already
            ' existed.
            rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS

        Catch ex As Exception
            ' _fileHandle keeps its previous value when opening throws; WriteFile still passes it
            ' to CloseFile.
            Common.ApplicationLog.LogException(ex, 0, New Common.ErrorInfo)
        End Try

        ' Every call site compares the result with SUCCESS rather than with a number.
        InitFile = rtnval
    End Function

#End Region

#Region "block of functions that manipulate the sections"
    '===============================================================================================
    '
    '  This block of functions deals with the manipulation of the file sections
    '
    '==========================================================================================
    'This function writes the supplied section to file
    'The function returns an integer value of zero on success and > 0 for failure
    Private Function WriteSection(ByVal eSection As SectionManager.section) As Integer
        ' Returned as FAIL unless the data path below succeeds. The general-section path uses Exit
        ' Function and returns the function's unassigned Integer default of 0, not rtnval.
        Dim rtnval As Integer = Zenvito.Library.TransactionData.ReturnCode.FAIL


        Try

            '//*****************************************************************************
            '//write section heading
            If WriteData(SectionManager.sectionName(eSection), True) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                ' Prepends to whatever _errorMessage last held, so the logged text may include a
                ' failure from an earlier step.
                _errorMessage = "Failed to write section heading " & SectionManager.sectionName(eSection) & " : " & _errorMessage
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, _errorMessage, 0, _errorInfo)

                '//*****************************************************************************
                '//now write the structure; begin with general section
            Else

                ' The general section has no table behind it, so it is built line by line instead
                ' of from GetFullTable rows.
                If eSection = SectionManager.section.GENERAL_SECTION Then
                    ' The result of WriteGeneralSection is not checked here; its own failures are
                    ' logged inside it.
                    WriteGeneralSection()
                    Exit Function

                    '//*****************************************************************************
                    '//all other sections
                Else

                    '//*****************************************************************************
                    '// a) write table into an in memory datatable from the database
                    If _offlineFileWriterCommon.GetFullTable(eSection) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                        '//*****************************************************************************
                        '//if there is no data then we just write a blank line
                        If WriteData("", True) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                            ' When GetFullTable fails, the section keeps its heading and is
                            ' followed by one blank line, and rtnval stays FAIL.
                            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed to write blank line to File", 0, _errorInfo)
                        End If

                        '//*****************************************************************************
                        ' //otherwise we iterate through the datatable
                        'Write the section data to file
                    Else
                        ' RetrievedDataTable holds the rows that the successful GetFullTable call
                        ' has just loaded for this section.
                        rtnval = WriteSectionData(eSection, _offlineFileWriterCommon.RetrievedDataTable)
                        ' WriteSectionData reports success as 0, which is mapped here to
                        ' ReturnCode.SUCCESS; any other value is returned as it is.
                        If rtnval = 0 Then
                            rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged with a fresh ErrorInfo, and the result stays at rtnval.
            Common.ApplicationLog.LogException(ex, 0, New Common.ErrorInfo)
        End Try
        WriteSection = rtnval
    End Function


#End Region

#Region "block of functions that manipulated the actual section data"
    '===============================================================================================
    '
    '  This block of functions deals with the manipulation of the actual section data
    '
    '  Retrieves datarows from db and extracts data. This data is then written to the 
    '  output file.
    '===============================================================================================
    '//*******************************************************************************************
    '//Writes all rows of data OF THE GIVEN TYPE (e.g. cardranges, limits etc)
    Private Function WriteSectionData(ByVal eSection As SectionManager.section, ByRef dataTable As DataTable) As Integer
        '//
        'form output string
        '//Name of subkey =value of field1, value of field2 ....
        Dim dbRow As DataRow
        ' Reassigned for every row, so the value returned reflects the last row handled and the
        ' trailing blank line, not every row.
        Dim rtnval As Integer = 1
        ' Line keys in a section start at 1 and advance only after a successful write. Rows that
        ' are skipped or fail do not use up a number. For example, rows written, excluded, written
        ' give keys 1 and 2.
        Dim lineNumber As Integer = 1
        ' Any exception ends the row loop early, is logged, and returns the rtnval in effect at
        ' that point.
        Try
            ' One buffer, sized numSectionFields + 1, is reused for every row. A slot that a
            ' getter leaves unset keeps the previous row's value, which may already have been
            ' quoted by writeDataToFile.
            Dim stringArray(SectionManager.numSectionFields(eSection)) As String

            ' dataTable comes from the section's full table, read through the shared helper.
            For Each dbRow In dataTable.Rows


                '//*****************************************************************************
                '//get the data required for the section; returns -1 if function fails,
                'returns 1 if this row does not have to written to file  (e.g. wrong currency),
                'returns 0 if the function succeeds and the line can be written
                rtnval = GetRequiredData(dbRow, eSection, stringArray)
                ' On -1 the row is skipped and logged with the getter's _errorMessage; rtnval
                ' stays -1 unless a later row resets it.
                If rtnval = -1 Then
                    ' Nothing is written for this row, and lineNumber does not advance.
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Error getting data: " & _errorMessage & " - Skipping entry", 0, Nothing)

                ElseIf rtnval = 1 Then
                    '//=0
                    rtnval = 0
                    '//*****************************************************************************
                    '//call subroutine to write the formed string to the file
                Else
                    ' Only the first numSectionFields slots are written, even where a getter fills
                    ' more of the array.
                    If writeDataToFile(lineNumber, stringArray, SectionManager.numSectionFields(eSection)) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                        ' A failed write leaves lineNumber unchanged, so the next successful row
                        ' reuses the same key.
                        rtnval = -1
                    Else
                        ' Line keys advance only after a line has been written.
                        lineNumber = lineNumber + 1
                    End If
                End If
            Next

            ' Every section that has data ends with a blank line, separating it from the next
            ' heading.
            If WriteData("", True) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                _errorMessage = "Failed to write blank line to file"
                rtnval = -1
            End If

        Catch ex As Exception
            ' The exception is logged without updating _errorMessage.
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Error in function writeSectionData: " & ex.Message)
        End Try
        ' The return value follows the -1 / 1 / 0 convention described above, not ReturnCode.
        WriteSectionData = rtnval
    End Function

    '//*******************************************************************************************
    '//gets required data from section
    Private Function GetRequiredData(ByRef dataRow As DataRow, ByVal eSection As SectionManager.section, ByRef outputArray() As String) As Integer
        ' Sections with no case below return FAIL; WriteSectionData then treats the row as failed
        ' only when FAIL is -1.
        GetRequiredData = Zenvito.Library.TransactionData.ReturnCode.FAIL
        Try

            ' The section value picks the getter; each getter fills outputArray in the column
            ' order of its config line and returns -1, 1 or 0.
            Select Case eSection

                Case SectionManager.section.CARDRANGE_SECTION
                    GetRequiredData = GetCardRangeData(dataRow, outputArray)

                Case SectionManager.section.LIMITS_SECTION
                    GetRequiredData = GetLimitsData(dataRow, outputArray)

                Case SectionManager.section.CURRENCY_SECTION
                    GetRequiredData = GetCurrencyData(dataRow, outputArray)

                Case SectionManager.section.ACQUIRER_SECTION
                    GetRequiredData = getAcquirerData(dataRow, outputArray)

                Case SectionManager.section.EXTRAFIELDS_SECTION
                    GetRequiredData = getExtraFieldsData(dataRow, outputArray)

                Case SectionManager.section.SCHEMERULES_SECTION
                    GetRequiredData = getSchemeRulesData(dataRow, outputArray)

                Case SectionManager.section.CARDTYPE_SECTION
                    GetRequiredData = getCardTypeData(dataRow, outputArray)

                Case SectionManager.section.EMVAIDS_SECTION
                    GetRequiredData = getEmvAIdsData(dataRow, outputArray)

                Case Else
                    ' Only _errorMessage is set for unhandled sections; the return value stays
                    ' FAIL.
                    _errorMessage = "Section not yet implemented"

            End Select

        Catch ex As Exception
            _errorMessage = "Error in getRequiredData: " & ex.Message
        End Try
    End Function

    '//*******************************************************************************************
    '//gets the required data for card ranges. Requires data from cardranges, cardschemes, cardtypes and cardclasses
    Private Function GetCardRangeData(ByRef dataRow As DataRow, ByRef OutputArray() As String) As Integer
        ' Returned only by the final assignment. The Exit Function branches instead return the
        ' function's own value: -1 from the line below, or 1 for an excluded scheme.
        Dim rtnval As Integer = Zenvito.Library.TransactionData.ReturnCode.FAIL
        Dim cardTypeString As String = ""
        Try
            ' Replaced by GetRequiredFields with a 5-element array; each later
            ' ExtractRowFromDatabase call replaces it again with the shape of the table it reads.
            Dim requiredFieldArray(FLDCNT_CARDTYPES) As String
            ' Exit Function returns this value, so each early-exit branch below yields -1 unless
            ' it sets 1 first.
            GetCardRangeData = -1


            '//*****************************************************************************
            '//get the required fields for the cardrange file
            If GetRequiredFields(SectionManager.SearchTable.CARDRANGES, dataRow, requiredFieldArray) = -1 Then
                ' rtnval is still FAIL here, so the final assignment returns FAIL on this path.
                _errorMessage = "Could not get required fields for card range"


            Else
                'get the required fields for the cardrange file
                OutputArray(1) = requiredFieldArray(1)
                ' Slots 1 to 4 get the range start, range end, start length and end length from
                ' the card range row.
                OutputArray(2) = requiredFieldArray(2)
                OutputArray(3) = requiredFieldArray(3)
                OutputArray(4) = requiredFieldArray(4)
                'The card type is stored as the index
                cardTypeString = requiredFieldArray(0)

                '//*****************************************************************************
                '//get the card type
                If ExtractRowFromDatabase(SectionManager.SearchTable.CARDTYPES, cardTypeString, requiredFieldArray) = -1 Then
                    ' The lookup key is copied to cardTypeString first, because
                    ' ExtractRowFromDatabase overwrites requiredFieldArray with the card type row.
                    _errorMessage = "Could not get required fields for card type"
                    Exit Function

                Else

                    ' Slot 6 receives the card type name, field 0 of the card type row.
                    OutputArray(6) = requiredFieldArray(0)


                    '//*****************************************************************************
                    '//get the card scheme; stored in field 6 of the card type data
                    cardTypeString = requiredFieldArray(6)
                    ' Field 6 of the card type row is CardSchemeId, the key for the card scheme
                    ' lookup.
                    If ExtractRowFromDatabase(SectionManager.SearchTable.CARDSCHEMES, cardTypeString, requiredFieldArray) = -1 Then
                        ' The lookup is limited by OfflineFileWriterCommon.OnlyThisClient, so a
                        ' scheme missing for this client also lands here.
                        _errorMessage = "Could not get required fields for card scheme"
                        Exit Function

                        '//*****************************************************************************
                        '//check to see that the card scheme in not present in the list which we are excluding
                    Else
                        ' Field 0 of the scheme row is CardSchemeName, which is compared with the
                        ' excluded scheme list.
                        If schemeNotAvailable(requiredFieldArray(0)) Then
                            ' 1 tells WriteSectionData to skip the row quietly, without logging or
                            ' writing.
                            GetCardRangeData = 1
                            Exit Function
                        Else
                            ' Slot 0 holds the scheme name, so each card range line begins with
                            ' its scheme.
                            OutputArray(0) = requiredFieldArray(0)
                            '//if we are still here, then all info is ok


                            '//*****************************************************************************
                            '//get the card class; stored in field 1 of the card scheme data
                            cardTypeString = requiredFieldArray(1)
                            ' Field 1 of the scheme row is the CardClass key for the class lookup.
                            If ExtractRowFromDatabase(SectionManager.SearchTable.CARDCLASSES, cardTypeString, requiredFieldArray) = -1 Then
                                ' An Exit Function here returns -1 even though slots 0 to 4 and 6
                                ' are already filled.
                                _errorMessage = "Could not get required fields for card class"
                                Exit Function

                            Else
                                'Takes only the first character from teh string (to comply with Iridium config file)
                                OutputArray(5) = Common.VB6Wrapper.Left((requiredFieldArray(0)).ToUpper, 1)

                                '//*****************************************************************************
                                ' //end of subroutine
                                rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _errorMessage = "Error in getCardRangeData: " & ex.Message
            GetCardRangeData = -1
        End Try
        ' Reached only after the class lookup succeeds or the first field copy fails, so the value
        ' is SUCCESS or FAIL.
        GetCardRangeData = rtnval
    End Function

    '//*******************************************************************************************
    '//gets the required data for limits
    Private Function GetLimitsData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        ' Resized to eight elements by GetRequiredFields before any use.
        Dim requiredFieldArray(FLDCNT_LIMITS) As String
        ' Filled by BitmapHandler.createBitmaps; only elements 1 and 2 are read here.
        Dim bitmapArray(-1) As String
        Dim bitmap As BitmapHandler
        Dim bitmapValue As Long = 0
        ' The Return statements below exit with -1 or 1 directly and skip the final assignment.
        Dim rtnval As Integer = Zenvito.Library.TransactionData.ReturnCode.FAIL
        Dim currencyString As String = ""
        Dim schemeString As String = ""
        Try
            '//*****************************************************************************
            'instantiate bitmap handler object
            bitmap = New BitmapHandler(_dbConnectionInfo, SectionManager.section.LIMITS_SECTION, _offlineFileWriterCommon)



            '//*****************************************************************************
            '//get the required fields for the limits
            If GetRequiredFields(SectionManager.SearchTable.LIMITS, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for limits"
            Else
                outputArray(4) = requiredFieldArray(2)
                outputArray(5) = requiredFieldArray(3)
                outputArray(6) = requiredFieldArray(4)
                outputArray(7) = requiredFieldArray(5)
                outputArray(8) = requiredFieldArray(6)
                outputArray(9) = requiredFieldArray(7)

                '//create bitmaps from the data
                Select Case bitmap.createBitmaps(dataRow, bitmapArray)
                    ' A bitmap failure is reported before the scheme is checked, so even an
                    ' excluded scheme's row is logged here.
                    Case -1
                        _errorMessage = "could not create limits' bitmap values"
                        Return -1
                    Case 1
                        Return 1
                End Select

                '//******************************************************************************
                'get reduced transaction
                '//the reduced transactions bit is dealt with a bit differently (uses invert logic)
                outputArray(2) = bitmapArray(1)
                ' The string bitmap element is converted implicitly to Long so that bit arithmetic
                ' can be applied.
                bitmapValue = bitmapArray(2)
                ' Clears the bit with value 2 if it is set; other bits are unchanged. For example,
                ' 7 becomes 5, and 5 stays 5.
                If bitmapValue And &H2 Then
                    bitmapValue = bitmapValue - &H2
                End If
                ' The Long is converted back to its decimal string form for the output array.
                outputArray(3) = bitmapValue


                ' Both keys are saved before ExtractRowFromDatabase replaces requiredFieldArray
                ' with the scheme row.
                currencyString = requiredFieldArray(1)
                schemeString = requiredFieldArray(0)
                'get the card scheme; used only to check if we will be including the record in the final config file
                If ExtractRowFromDatabase(SectionManager.SearchTable.CARDSCHEMES, schemeString, requiredFieldArray) = -1 Then
                    _errorMessage = "Could not get required fields for card scheme"
                    ' Slots 2 to 9 are already filled, but -1 makes WriteSectionData skip the
                    ' line.
                    Return -1

                Else

                    '//*****************************************************************************
                    '//check to see that the card scheme in not present in the list which we are excluding
                    If schemeNotAvailable(requiredFieldArray(0)) = True Then
                        ' Excluded schemes drop the whole limit line without logging.
                        Return 1
                    Else

                        ' Slot 0 is the scheme name, taken from field 0 of the card scheme row.
                        outputArray(0) = requiredFieldArray(0)
                        '//if we are still here, then all info is ok

                        'get the currency; used for the output array and to compare with the user defined currency
                        '//*****************************************************************************
                        '//get the currency
                        If ExtractRowFromDatabase(SectionManager.SearchTable.CURRENCIES, currencyString, requiredFieldArray) = -1 Then
                            ' The message mentions the card scheme, but this branch is the
                            ' currency lookup.
                            _errorMessage = "Could not get required fields for card scheme"
                            Return -1

                        Else
                            ' Slot 1 is field 0 of the currency row, the ISO alpha code.
                            outputArray(1) = requiredFieldArray(0)

                            '//END OF SUBROUTINE
                            rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            _errorMessage = "Error in getLimitsData: " & ex.Message
            ' -1 makes WriteSectionData log the _errorMessage set just above and skip the row.
            rtnval = -1
        End Try
        GetLimitsData = rtnval
    End Function


    '//*******************************************************************************************
    '//checks to see if the card scheme is one we cannot use
    Private Function schemeNotAvailable(ByVal strScheme As String) As Boolean
        ' With no excluded schemes, the upper bound is -1, the loop does not run, and the result
        ' is False.
        Dim schemeFound As Boolean = False
        For i As Integer = 0 To _unavailableSchemeArray.GetUpperBound(0)
            ' Only the stored entries are trimmed; strScheme is compared as passed. For example,
            ' an input of "A, B" stores " B", which still matches "B".
            If strScheme = _unavailableSchemeArray(i).Trim() Then
                schemeFound = True
                Exit For
            End If
        Next i
        Return schemeFound
    End Function

#End Region

#Region "block of functions that manipulate config ids, fields etc"
    '===============================================================================================
    '
    '  This block of functions deals with getting the required information in the required format 
    '  from the database. There are two types of information held in the database, Ids and fields. 
    '  The actual data is in tables.
    '  
    '  Information exists in three formats in the database
    '  (1) As a field within a table
    '  (2) As a foreign key within a table
    '  (3) In the lookup table
    '
    '  The ids are stored as foreign keys which point to the 'index' field in the main table 
    '  (e.g. field card scheme id is stored as a foreign key in the limit table indexed by card scheme id field in card scheme table)
    '
    '  Some fields are stored as an index into the lookup table e.g. reciept print text
    '===============================================================================================

    '//*******************************************************************************************
    '//writes the general section of the ini file
    Private Function WriteGeneralSection() As Integer
        ' Any failed line leaves FAIL, and the three Max lines are then not written at all.
        WriteGeneralSection = Zenvito.Library.TransactionData.ReturnCode.FAIL
        Dim outputString As String = ""
        Dim lineNumber As Integer = 0
        Dim errorOccured As Boolean = False
        Try

            '//*****************************************************************************
            'Notes if an error occurs
            For lineNumber = 1 To NUM_GENERAL_SECTION_LINES + 1
                ' A failed line is not written, but the loop goes on, so later general lines still
                ' appear.
                If GetGeneralSectionLine(lineNumber, outputString) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                    errorOccured = True
                    'general section line has been written
                Else
                    If WriteData(outputString, True) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed Writing General Section line to File", 0, Nothing)
                        errorOccured = True
                    End If
                End If
            Next

            'if there are no errors then write
            If Not errorOccured Then
                ' These three writes are not checked; WriteGeneralSection reports SUCCESS even if
                ' one of them fails.
                WriteData("MaxValue=" & _maximumTransValue, True)
                WriteData("MaxTransactions=" & _maximumTransCount, True)
                WriteData("MaxDays=" & _maximumTransDays, True)

                WriteGeneralSection = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
            End If

        Catch ex As Exception
            ' Exceptions are logged, and the result stays FAIL.
            Common.ApplicationLog.LogException(ex, 0, New Common.ErrorInfo)
        End Try
    End Function

    '//*******************************************************************************************
    '//Extracts individual lines from the general section 
    Private Function GetGeneralSectionLine(ByVal lineNumber As Integer, ByRef fieldText As String) As Integer
        GetGeneralSectionLine = Zenvito.Library.TransactionData.ReturnCode.FAIL
        Dim dbReader As IDatabaseReader = Nothing
        Dim fieldDefinition As SqlFieldDefinition

        ' Each call opens and closes its own connection, so one general section makes up to five
        ' separate connections.
        Dim dbAccessor As New DatabaseAccessor(_dbConnectionInfo, False)
        Dim dbRecord As DatabaseRecord = Nothing

        Dim finished As Boolean = False
        Dim sql As New System.Text.StringBuilder("")
        Dim fieldName As String = ""
        Dim fieldValue As String = ""
        Dim intVal As Integer = 0


        Try

            '//*****************************************************************************
            'connect to database
            If dbAccessor.Connect <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed connecting to Payrouter database", 0, New Common.ErrorInfo)

            Else

                Select Case lineNumber
                    '//*****************************************************************************
                    'Get line number
                    Case 1
                        ' The client name has each single quote doubled so that it stays inside
                        ' the SQL string literal; the merchant ID is an Integer and is appended
                        ' directly.
                        sql.Append("SELECT " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionReference) + " FROM " + PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) + " WHERE " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName) & "='" & _clientName.Replace("'", "''") & "' AND " & _
                                                     PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & "=" & _merchantID
                                   )
                        ' Needed both for the field definition and for reading the integer back
                        ' from the record.
                        fieldName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionReference)
                    Case 2
                        sql.Append("SELECT " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientMode) + " FROM " + PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) + " WHERE " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName) & "='" & _clientName.Replace("'", "''") & "' AND " & _
                                                     PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & "=" & _merchantID
                                   )
                        fieldName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientMode)

                    Case 3
                        ' The receipt rule comes from the lookup table, not from the Clients row,
                        ' so no SQL is built for this line.
                        If GetValueFromLookupTable(SectionManager.SearchTable.RECEIPTFIELD, fieldValue) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                            _errorMessage = "General section: Failed to look up receipt rule in Lookup_T"
                            GetGeneralSectionLine = -1
                        Else
                            fieldText = GENERAL_RECEIPTRULES & fieldValue
                            GetGeneralSectionLine = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                        End If
                    Case 4
                        sql.Append("SELECT " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PosFeature) + " FROM " + PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Clients) + " WHERE " + PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientName) & "='" & _clientName.Replace("'", "''") & "' AND " & _
                                                     PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId) & "=" & _merchantID
                                   )
                        fieldName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PosFeature)

                    Case 5
                        ' The empty text makes WriteGeneralSection write a blank line after the
                        ' four data lines.
                        fieldText = ""
                        GetGeneralSectionLine = Zenvito.Library.TransactionData.ReturnCode.SUCCESS

                    Case Else
                        fieldText = ""
                        _errorMessage = "General section: tried to write a non-existant line (" & lineNumber & ")"
                        GetGeneralSectionLine = -1

                End Select

                If lineNumber = 1 Or lineNumber = 2 Or lineNumber = 4 Then

                    'Sets up field definitions array
                    fieldDefinition = New SqlFieldDefinition
                    ' Each selected column is read as an integer, so non-numeric values are not
                    ' supported here.
                    fieldDefinition.AddField(fieldName, SqlFieldDefinition.FieldType.INTEGER_TYPE)


                    'gets data reader
                    dbReader = dbAccessor.GetDatabaseReader()
                    If dbReader Is Nothing Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Database reader is nothing", 0, New Common.ErrorInfo)

                        'executes query
                    ElseIf dbReader.ExecuteReader(sql.ToString(), False, fieldDefinition) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, Common.TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString(), "]"), 0, New Common.ErrorInfo)

                        'no records
                    ElseIf Not dbReader.HaveRecords Then
                        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Error Getting " & fieldName & Environment.NewLine & sql.ToString, 0, New Common.ErrorInfo)

                    Else

                        '//*****************************************************************************
                        'Get record of data
                        Do Until finished
                            ' If the query returns several rows, each overwrites fieldText and the
                            ' last one read is used.
                            dbRecord = dbReader.GetRecord()

                            If dbRecord Is Nothing Then
                                finished = True
                            Else
                                '//*****************************************************************************
                                'get each element in query
                                intVal = dbRecord.GetIntegerValue(fieldName)
                                Select Case lineNumber
                                    Case 1
                                        'For some reason refno in offline file is one less than that in dvc,
                                        'so we have to increment it by one
                                        fieldText = GENERAL_REFNO & intVal + 1
                                    Case 2
                                        fieldText = GENERAL_CLIENTPRIV & intVal
                                    Case 4
                                        fieldText = GENERAL_POSFEATURES & intVal
                                End Select

                                '//finished bit of work
                                GetGeneralSectionLine = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                            End If
                        Loop
                    End If

                    '//*****************************************************************************
                    'close reader and database connection
                    dbReader.CloseReader()
                    ' Clearing both references makes the Finally block skip its second close and
                    ' disconnect on this normal path.
                    dbReader = Nothing
                    dbAccessor.Disconnect()
                    dbAccessor = Nothing
                End If

            End If
        Catch ex As Exception
            Common.ApplicationLog.LogException(ex, 0, _errorInfo)
        Finally
            ' Covers early exits and exceptions, where the reader or connection may still be open.
            If dbReader IsNot Nothing Then dbReader.CloseReader()
            If dbAccessor IsNot Nothing Then dbAccessor.Disconnect()
        End Try
    End Function

    '//*******************************************************************************************
    '//gets value from lookup table for indexed fields ie receipt field and terminals managed per dev which come from this table
    Private Function GetValueFromLookupTable(ByVal eTable As SectionManager.SearchTable, ByRef output As String) As Integer
        ' Returns 1 on unknown tables, the ExtractRowFromDatabase result on known ones (-1 meaning
        ' no row), and -1 on an exception.
        GetValueFromLookupTable = 1
        Dim index As String = ""

        Dim db As New DatabaseAccessor(_dbConnectionInfo, False)
        Dim fieldArray(-1) As String

        Try

            If eTable = SectionManager.SearchTable.RECEIPTFIELD Then
                ' The surrounding single quotes belong to the value passed as Index, which goes
                ' unchanged into OfflineFileWriterCommon.TableIndex.
                index = "'ReceiptPrintingRules'"

            ElseIf eTable = SectionManager.SearchTable.TERMINALSMANAGEDPERDEV Then
                'TerminalsManagedPerDevice
                index = "'TerminalsManagedPerDevice'"

            Else
                ' For an unknown table the index stays empty, so the extraction below is skipped
                ' and output is left unchanged.
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "No lookup value set for field " & eTable, 0, _errorInfo)
                GetValueFromLookupTable = -1
            End If

            If index.Trim <> "" Then
                'calls functions that extracts row
                GetValueFromLookupTable = ExtractRowFromDatabase(eTable, index, fieldArray)
                ' If no row was found, fieldArray is still zero-length and this read throws; the
                ' Catch block then returns -1.
                output = fieldArray(0)
            End If

        Catch ex As Exception
            Common.ApplicationLog.LogException(ex, 0, _errorInfo)
            GetValueFromLookupTable = -1
        End Try

    End Function

    '//*******************************************************************************************
    '//gets a row of fileds from database; takes as parameters the searachindex (which is used to get the table and index name) 
    'and the fields to be returned (as an array). It return 0 on success
    Private Function ExtractRowFromDatabase(ByVal eSearchIndex As SectionManager.SearchTable, ByVal Index As String, ByRef requiredFieldArray() As String) As Integer
        ' GetTableDetails fills this with the key column that Index is matched against.
        Dim indexName As String = ""
        Dim tableName As String = ""
        ' Stays -1 for a failed connection, unknown table, failed query or no matching rows, which
        ' is the value callers test for.
        Dim fieldNum As Integer = -1
        Dim sql As New System.Text.StringBuilder("")
        Dim dbReader As IDatabaseReader = Nothing
        Dim fieldDefinition As New SqlFieldDefinition
        ' Each lookup opens its own connection, so one output line can open several connections in
        ' turn.
        Dim dbAccessor As New DatabaseAccessor(_dbConnectionInfo, False)


        Try
            If dbAccessor.Connect <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed connecting to Payrouter database", 0, New Common.ErrorInfo)
            ElseIf GetTableDetails(indexName, tableName, eSearchIndex) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed getting Table details (ExtractRowFromDatabase)", 0, New Common.ErrorInfo)
            Else
                ' The key match is combined with the helper's per-client filter, and the helper's
                ' ORDER BY for the table decides which matching row comes first.
                sql.Append("SELECT * FROM " & tableName & " WHERE " _
                    & "(" & _offlineFileWriterCommon.TableIndex(indexName, Index) & _
                        " AND " & _offlineFileWriterCommon.OnlyThisClient(eSearchIndex) & ")" _
                    & _offlineFileWriterCommon.orderBy(eSearchIndex))

                dbReader = dbAccessor.GetDatabaseReader()
                If dbReader Is Nothing Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Database reader is nothing", 0, New Common.ErrorInfo)

                ElseIf dbReader.ExecuteReader(sql.ToString(), False, fieldDefinition) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, Common.TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString(), "]"), 0, New Common.ErrorInfo)
                ElseIf Not dbReader.HaveRecords Then
                    ' No matching row is logged as an error even when the caller expects it, such
                    ' as a scheme outside this client's filter.
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Record not found (SQL : " & sql.ToString() & ")", 0, New Common.ErrorInfo)

                Else
                    Dim dataTable As DataTable
                    Dim dbrow As DataRow

                    ' The reader's rows are copied to a DataTable so that GetRequiredFields can
                    ' read columns by name.
                    dataTable = dbReader.GetDataTable()
                    '//call function that writes returns only one row and creates lineoutput
                    For Each dbrow In dataTable.Rows
                        ' GetRequiredFields resizes the caller's array to the looked-up table's
                        ' shape, so callers save any keys they still need before calling.
                        fieldNum = GetRequiredFields(eSearchIndex, dbrow, requiredFieldArray)
                        ' Stops at the first row whose field copy reports SUCCESS, so only one
                        ' row's fields are returned.
                        If fieldNum = Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                            Exit For
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Common.ApplicationLog.LogException(ex, 0, _errorInfo)
            ' An exception also yields -1, the same as a missing row.
            fieldNum = -1
        Finally
            If dbReader IsNot Nothing Then dbReader.CloseReader()
            ' Disconnect runs on every path, including a failed Connect.
            dbAccessor.Disconnect()
        End Try
        ExtractRowFromDatabase = fieldNum
    End Function

    '//*******************************************************************************************
    '//gets a row of fileds from database; takes as parameters the searachindex (which is used to get the table and index name) 
    'and the fields to be returned (as an array) - takes an array of indexes and fields meaning more than one key can be used to determine the entry
    'written for the cardcurrencies form so that we can extract data from tables that have such composite keys e.g. ddacq,acq and card scheme
    Public Function ExtractRowWithXKeys(ByVal eSearchIndex As SectionManager.SearchTable, ByVal numFields As Integer, ByRef Fields() As String, ByRef Indexes() As String, ByRef RequiredFieldArray() As String) As Integer
        Dim indexName As String = ""
        Dim tableName As String = ""
        ' Stays -1 unless a row is found, as in ExtractRowFromDatabase.
        Dim fieldNum As Integer = -1
        Dim sql As New System.Text.StringBuilder("")
        Dim dbReader As IDatabaseReader = Nothing
        Dim fieldDefinition As New SqlFieldDefinition
        Dim dbAccessor As New DatabaseAccessor(_dbConnectionInfo, False)
        Dim i As Integer = 0

        Try
            If dbAccessor.Connect <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed connecting to Payrouter database", 0, New Common.ErrorInfo)
            ElseIf GetTableDetails(indexName, tableName, eSearchIndex) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                ' Unlike ExtractRowFromDatabase, an unknown table is not logged here.
                fieldNum = -1
            Else
                ' Unlike ExtractRowFromDatabase, no per-client filter is added; each key pair in
                ' Fields and Indexes must narrow the rows by itself.
                sql.Append("SELECT * FROM " & tableName & " WHERE (")

                ' Uses only the first numFields pairs. For example, with numFields 3 the clause is
                ' (k0 AND k1 AND k2), even when the arrays hold four entries.
                For i = 0 To numFields - 1
                    sql.Append(_offlineFileWriterCommon.TableIndex(Fields(i), Indexes(i)))
                    If i < (numFields - 1) Then
                        sql.Append(" AND ")
                    Else
                        sql.Append(")")
                    End If
                Next i

                ' The helper's ordering for this table decides which matching row is taken.
                sql.Append(_offlineFileWriterCommon.orderBy(eSearchIndex))


                dbReader = dbAccessor.GetDatabaseReader()
                If dbReader Is Nothing Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Database reader is nothing", 0, New Common.ErrorInfo)
                ElseIf dbReader.ExecuteReader(sql.ToString(), False, fieldDefinition) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, Common.TextUtils.Concatenate("Failed executing reader. Sql=[", sql.ToString(), "]"), 0, New Common.ErrorInfo)
                ElseIf Not dbReader.HaveRecords Then
                    Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "No rows found for SQL: " & sql.ToString(), 0, New Common.ErrorInfo)

                Else
                    Dim dataTable As DataTable
                    Dim dbrow As DataRow

                    dataTable = dbReader.GetDataTable()
                    '//call function that writes returns only one row and creates lineoutput
                    For Each dbrow In dataTable.Rows
                        ' The first row is taken unconditionally; the result of GetRequiredFields
                        ' is ignored.
                        GetRequiredFields(eSearchIndex, dbrow, RequiredFieldArray)
                        fieldNum = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                        Exit For
                    Next
                End If
            End If
        Catch ex As Exception
            ' The log text names ExtractRowFromDatabase although it comes from this method; the
            ' result stays -1.
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.CRITICAL, "Error in ExtractRowFromDatabase: " & ex.Message)
        Finally
            If dbReader IsNot Nothing Then dbReader.CloseReader()
            dbAccessor.Disconnect()
        End Try
        ExtractRowWithXKeys = fieldNum
    End Function

    '//*******************************************************************************************
    '//gets the required table data to be selected from the fields of an anticipated table
    Private Function GetRequiredFields(ByVal searchIndex As SectionManager.SearchTable, ByVal dataRow As DataRow, ByRef requiredFieldArray() As String) As Integer
        ' Each case resizes the caller's array and copies named columns as strings, in the fixed
        ' slot order that the getters rely on.
        Select Case searchIndex

            Case SectionManager.SearchTable.RECEIPTFIELD
                ReDim requiredFieldArray(FLDCNT_RECEIPTFIELD - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LookupValue)).ToString

            Case SectionManager.SearchTable.HOSTPROFILES
                ReDim requiredFieldArray(FLDCNT_HOSTPROFILES - 1)
                ' A host profile row provides its AuthHost value, which getAcquirerData uses both
                ' as a terminal key and as the auth host key.
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthHost)).ToString

            Case SectionManager.SearchTable.CARDRANGES
                ReDim requiredFieldArray(FLDCNT_CARDRANGES - 1)
                'In card range config section the card type key is also held here (unlike database)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardType)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.StartRange)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EndRange)).ToString
                requiredFieldArray(3) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.StartLength)).ToString
                requiredFieldArray(4) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.EndLength)).ToString


            Case SectionManager.SearchTable.CARDSCHEMES
                ReDim requiredFieldArray(FLDCNT_CARDSCHEMES - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardClass)).ToString

            Case SectionManager.SearchTable.CARDCLASSES
                ' Gives two elements, not one; only element 0 is filled and read.
                ReDim requiredFieldArray(FLDCNT_CARDCLASSES)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardClassName)).ToString

            Case SectionManager.SearchTable.LIMITS
                ReDim requiredFieldArray(FLDCNT_LIMITS - 1)
                ' Slots 0 and 1 hold the scheme and currency keys; slots 2 to 7 are the limit
                ' amounts copied into output slots 4 to 9.
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FloorLimit)).ToString
                requiredFieldArray(3) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.StandInFloorLimit)).ToString
                requiredFieldArray(4) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CashFloorLimit)).ToString
                requiredFieldArray(5) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CashStandInFloorLimit)).ToString
                requiredFieldArray(6) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MaxTransaction)).ToString
                requiredFieldArray(7) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MaxCashAmount)).ToString

            Case SectionManager.SearchTable.CURRENCIES
                ReDim requiredFieldArray(FLDCNT_CURRENCIES - 1)
                ' Slot 0, the ISO alpha code, is the only currency field used by the limits and
                ' acquirer lines; the currency section uses all three.
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IsoAlpha)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.Decimals)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IsoNumeric)).ToString

            Case SectionManager.SearchTable.ACQUIRERIDS
                ReDim requiredFieldArray(FLDCNT_ACQUIRERIDS - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId)).ToString
                ' Slot 2 is copied straight into output slot 2 of the acquirer line.
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthID)).ToString
                requiredFieldArray(3) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionMode)).ToString

            Case SectionManager.SearchTable.TERMINALSMANAGEDPERDEV
                ReDim requiredFieldArray(FLDCNT_TERMINALSMANAGEDPERDEV - 1)
                'field name has value in index name already
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LookupValue)).ToString

            Case SectionManager.SearchTable.TERMINALS
                ReDim requiredFieldArray(FLDCNT_TERMINALS - 1)
                ' The terminal serial number becomes output slot 3 of the acquirer line.
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TermSerialNum)).ToString

            Case SectionManager.SearchTable.AUTHHOSTS
                ReDim requiredFieldArray(FLDCNT_AUTHHOSTS - 1)
                ' The AcquirerID column of the auth host row is the key used for the acquirer
                ' lookup.
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerID)).ToString

            Case SectionManager.SearchTable.ACQUIRERS
                ReDim requiredFieldArray(FLDCNT_ACQUIRERS - 1)
                ' A database NULL is returned as DBNull rather than Nothing, so that case goes to
                ' the ToString branch below and gives an empty string.
                If dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReferralPhoneNum)) Is Nothing Then
                    requiredFieldArray(0) = ""
                Else
                    requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReferralPhoneNum)).ToString
                End If
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ReferralText)).ToString

            Case SectionManager.SearchTable.EXTRAFIELDS
                ReDim requiredFieldArray(FLDCNT_EXTRAFIELDS - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)).ToString
                ' Slot 1 is written unchanged as output slot 1; slot 0 is the scheme key for the
                ' exclusion check.
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.FieldsBitmap)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DataEntryMethod)).ToString
                requiredFieldArray(3) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransactionMode)).ToString

            Case SectionManager.SearchTable.SCHEMERULES
                ReDim requiredFieldArray(FLDCNT_SCHEMERULES - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)).ToString
                ' Slots 1 to 5 go straight to output slots 1 to 5 of the scheme rule line.
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.DataEntryBitmap)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransModeBitmap)).ToString
                requiredFieldArray(3) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.TransTypesBitmap)).ToString
                requiredFieldArray(4) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.VoiceauthAllowed)).ToString
                requiredFieldArray(5) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ForceAcceptAllowed)).ToString


            Case SectionManager.SearchTable.CARDTYPES
                ReDim requiredFieldArray(FLDCNT_CARDTYPES - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardTypeName)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IssueNumberPosition)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.IssueNumberLength)).ToString
                requiredFieldArray(3) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ValidityPeriodPosition)).ToString
                requiredFieldArray(4) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.StartDatePosition)).ToString
                ' Slot 5 is the card type key used to find the checks row, and slot 6 is the
                ' scheme key used by the card range chain.
                requiredFieldArray(5) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardType)).ToString
                requiredFieldArray(6) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)).ToString

            Case SectionManager.SearchTable.CHECKS
                ReDim requiredFieldArray(FLDCNT_CHECKS - 1)
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ChecksBitmap)).ToString

            Case SectionManager.SearchTable.EMVAIDS
                ReDim requiredFieldArray(FLDCNT_EMVAIDS - 1)
                ' The scheme name is read from the row itself, so EMV AID rows need no scheme
                ' lookup.
                requiredFieldArray(0) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.RID)).ToString
                requiredFieldArray(1) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.PIX)).ToString
                requiredFieldArray(2) = dataRow(PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeName)).ToString

            Case Else
                ' On an unknown table the caller's array is left as it was.
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "In getRequiredFields, could not get details for table " & searchIndex, 0, Nothing)

        End Select
    End Function

    '//*******************************************************************************************
    '//gets the details of a particular table that will be required to select the indexed entry
    Private Function GetTableDetails(ByRef indexName As String, ByRef tableName As String, ByVal eSearchIndex As SectionManager.SearchTable) As Integer
        'returns 1 if the function fails
        GetTableDetails = Zenvito.Library.TransactionData.ReturnCode.SUCCESS

        ' Maps a lookup kind to its table and key column for ExtractRowFromDatabase; only these
        ' kinds can be looked up by a single key.
        Select Case eSearchIndex

            Case SectionManager.SearchTable.RECEIPTFIELD
                ' The receipt field and terminals-per-device kinds share the lookup table and are
                ' told apart by the lookup name value passed as the key.
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Lookup)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LookupName)

            Case SectionManager.SearchTable.CARDTYPES
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.CardType)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardType)

            Case SectionManager.SearchTable.CARDSCHEMES
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.CardScheme)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)

            Case SectionManager.SearchTable.CARDCLASSES
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.CardClass)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardClass)

            Case SectionManager.SearchTable.CURRENCIES
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Currency)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId)

            Case SectionManager.SearchTable.HOSTPROFILES
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.HostProfile)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.HostProfileID)

            Case SectionManager.SearchTable.TERMINALSMANAGEDPERDEV
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Lookup)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.LookupName)

            Case SectionManager.SearchTable.TERMINALS
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Terminals)
                ' The terminals entry has no key column because terminals are read only through
                ' ExtractRowWithXKeys, which takes its key columns from the caller.
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.None)

            Case SectionManager.SearchTable.AUTHHOSTS
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.AuthHost)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthHost)

            Case SectionManager.SearchTable.ACQUIRERS
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Acquirer)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AcquirerID)

            Case SectionManager.SearchTable.SCHEMERULES
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.SchemeRule)
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)

            Case SectionManager.SearchTable.CHECKS
                tableName = PayRouterDatabaseTables.GetTableName(PayRouterDatabaseTables.DatabaseTable.Checks)
                ' The checks table is keyed by card type, which is why getCardTypeData passes the
                ' card type key it read.
                indexName = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardType)

            Case Else
                ' 1 signals failure to ExtractRowFromDatabase, which then returns -1 without
                ' querying.
                GetTableDetails = 1
                Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.INFO, "In getTableDetails, could not get details for table " & eSearchIndex, 0)

        End Select
    End Function

#End Region


#Region "block of general functions"
    '===============================================================================================
    '
    '  This block of functions provide general routines for the class
    '
    '===============================================================================================

    '//*******************************************************************************************
    'write data to file (writes a string to file). If LineOutput is set to true then a newline char added
    'returns an integer value of zero on success and > 0 for failure
    Private Function WriteData(ByVal buffer As String, ByVal lineOutput As Boolean) As Integer
        ' Stays FAIL if WriteLineToFile throws; the exception is logged.
        WriteData = Zenvito.Library.TransactionData.ReturnCode.FAIL
        Try

            ' Either value of lineOutput goes through WriteLineToFile, so both produce the same
            ' output.
            Select Case lineOutput
                Case True
                    If _file.WriteLineToFile(_fileHandle, buffer) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                        WriteData = Zenvito.Library.TransactionData.ReturnCode.FAIL
                    Else
                        WriteData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                    End If

                Case Else
                    If _file.WriteLineToFile(_fileHandle, buffer) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                        WriteData = Zenvito.Library.TransactionData.ReturnCode.FAIL
                    Else
                        WriteData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                    End If

            End Select


        Catch ex As Exception
            Common.ApplicationLog.LogException(ex, 0, New Common.ErrorInfo)
        End Try
    End Function

    '//*******************************************************************************************
    '//for every id found, replace the id with the comma seperated set of foreign keys to which it corresponds
    Private Function DereferenceIds() As Integer
        ' Builds only the start of a statement and assigns no result.
        Dim findString As New System.Text.StringBuilder("")

        findString.Append("Select ")

    End Function

    '//*******************************************************************************************
    '//Sets up the array of card schemes we are to exclude
    Public Sub SetUnavailableSchemes(ByVal schemes As String)
        Dim parseString As String = ""
        Dim schemeArray(-1) As String
        ' Double-quote characters are removed before splitting, so "A","B" and A,B give the same
        ' list.
        parseString = schemes.Replace(Chr(&H22), "")
        ' An empty or blank input keeps the zero-length array, which clears any earlier
        ' exclusions.
        If parseString.Trim <> "" Then
            ' Spaces after commas are kept here and trimmed when compared in schemeNotAvailable.
            schemeArray = parseString.Split(","c)
        End If
        _unavailableSchemeArray = schemeArray
    End Sub

    '//*******************************************************************************************
    '//gets the required data for currencies. Requires data from currencies
    Private Function GetCurrencyData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        ' The currency section is built from limit rows, so the row's fields are read with the
        ' LIMITS layout.
        Dim requiredFieldArray(FLDCNT_LIMITS) As String
        GetCurrencyData = -1
        Dim currencyString As String = ""

        Try
            '//*****************************************************************************
            '//get the required fields for the currency
            If GetRequiredFields(SectionManager.SearchTable.LIMITS, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for currency"


            ElseIf firstOccuranceOfCurrency(requiredFieldArray(1)) = False Then
                'If this variable is one ,then we instantly return from this function as we
                ' have already processed a line with this currency. If true then we get all required data
                GetCurrencyData = 1
            Else
                currencyString = requiredFieldArray(1)
                'select all required fields for the currency section
                If ExtractRowFromDatabase(SectionManager.SearchTable.CURRENCIES, currencyString, requiredFieldArray) = -1 Then
                    _errorMessage = "Could not get required fields for currency"


                Else
                    'populate output array with required fields
                    outputArray(0) = requiredFieldArray(0)
                    outputArray(1) = requiredFieldArray(1)
                    outputArray(2) = requiredFieldArray(2)

                    GetCurrencyData = 0
                End If
            End If
        Catch ex As Exception
            _errorMessage = "Error in getCurrencyData: " & ex.Message
            GetCurrencyData = -1
        End Try

    End Function

    '//*******************************************************************************************
    '//Checks if there is another entry with the same currencyid as the one passed - stores it's value also with the
    'indexed entry in the count variable if it is the first occurance
    Private Function firstOccuranceOfCurrency(ByVal curr As String) As Boolean
        Dim i As Integer = 0
        Dim returnValue As Boolean = False
        Try
            ' Scans indices 1 to the count; element 0 is never used. A count of 0 skips the scan.
            For i = 1 To _numCurrenciesFound


                ' Matching is on the raw key string, so "826" and " 826" are treated as different
                ' currencies.
                If _currencyId(i) = curr Then
                    Return False
                End If
            Next i

            _numCurrenciesFound += 1
            ' Grows the array by one, keeping earlier entries. For example, the first new ID makes
            ' the count 1 and is stored at index 1.
            ReDim Preserve _currencyId(_numCurrenciesFound)
            _currencyId(_numCurrenciesFound) = curr
            returnValue = True

        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, ("Error in firstOccuranceOfCurrency: " & ex.Message))
            ' This assignment is overwritten by the final assignment below, which returns
            ' returnValue.
            firstOccuranceOfCurrency = False
        End Try

        firstOccuranceOfCurrency = returnValue


    End Function

    '//*******************************************************************************************
    '//gets the required data for Acquirer. Requires data from Acquirer
    Private Function getAcquirerData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        ' Resized by GetRequiredFields and by each lookup; the scheme and currency keys are copied
        ' out first because later lookups overwrite them.
        Dim requiredFieldArray(NUM_TERMINAL_KEYS) As String

        ' Four key slots are enough for the largest search, the terminal search on
        ' NUM_TERMINAL_KEYS keys.
        Dim terminalsSearchParamArray(NUM_TERMINAL_KEYS) As String
        Dim terminalSearchIndices(NUM_TERMINAL_KEYS) As String
        Dim bitmapArray(-1) As String
        ' Stays 0 unless the bitmap step sets -1 or 1; the lookup chain below runs only while the
        ' value equals SUCCESS.
        getAcquirerData = 0
        Dim bitmap As BitmapHandler
        Dim cardSchemeString As String = ""
        Dim currencyIdString As String = ""
        Dim hostProfileString As String = ""
        Dim acquirerIdString As String = ""

        Dim numTerminalSearchParams As Integer = 0
        ' Set when both terminal searches fail, so that the auth host and acquirer lookups are
        ' skipped and the result stays -1.
        Dim bypassTerminalSearch As Boolean = False
        ' Built before the Try block, so an exception in this constructor is not caught here.
        bitmap = New BitmapHandler(_dbConnectionInfo, SectionManager.section.ACQUIRER_SECTION, _offlineFileWriterCommon)

        Try
            '//*****************************************************************************
            '//get the required fields for the acquirer
            If GetRequiredFields(SectionManager.SearchTable.ACQUIRERIDS, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for acquirer"


            Else
                cardSchemeString = requiredFieldArray(0)
                currencyIdString = requiredFieldArray(1)
                ' Output slot 2 is the AuthID from the acquirer ID row.
                outputArray(2) = requiredFieldArray(2)

                'create bitmaps from the data
                Select Case bitmap.createBitmaps(dataRow, bitmapArray)
                    Case -1
                        _errorMessage = "could not create acquirers' bitmap values"
                        getAcquirerData = -1
                    Case 1
                        getAcquirerData = 1
                End Select

                If getAcquirerData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                    ' Reset to -1 so that any failure in the chain below leaves -1 without setting
                    ' it again.
                    getAcquirerData = -1

                    ' Output slot 6 is element 1 from the bitmap handler.
                    outputArray(6) = bitmapArray(1)
                    'now get the rest of the fields following the procedure:

                    acquirerIdString = cardSchemeString

                    'get the card scheme
                    If ExtractRowFromDatabase(SectionManager.SearchTable.CARDSCHEMES, acquirerIdString, requiredFieldArray) = -1 Then
                        _errorMessage = "Could not get required fields for card schemes"

                    Else
                        If schemeNotAvailable(requiredFieldArray(0)) Then
                            ' An excluded scheme returns 1 before the currency, host or terminal
                            ' lookups, so the row is skipped quietly.
                            getAcquirerData = 1
                        Else
                            outputArray(0) = requiredFieldArray(0)

                            'get currency symbol
                            acquirerIdString = currencyIdString
                            If ExtractRowFromDatabase(SectionManager.SearchTable.CURRENCIES, acquirerIdString, requiredFieldArray) = -1 Then
                                _errorMessage = "Could not get required fields for currencies"
                            Else
                                ' Output slot 1 is the currency's ISO alpha code.
                                outputArray(1) = requiredFieldArray(0)

                                ' find Hostprofile  cardschemeid  currencyid
                                terminalSearchIndices(0) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CardSchemeId)
                                terminalsSearchParamArray(0) = cardSchemeString
                                terminalSearchIndices(1) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId)
                                terminalsSearchParamArray(1) = currencyIdString
                                terminalSearchIndices(2) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId)
                                terminalsSearchParamArray(2) = _offlineFileWriterCommon.MerchantID.ToString

                                'extract host profile fields from db
                                If ExtractRowWithXKeys(SectionManager.SearchTable.HOSTPROFILES, NUM_HOST_PROFILE_KEYS, terminalSearchIndices, terminalsSearchParamArray, requiredFieldArray) = -1 Then
                                    _errorMessage = "Could not get required fields for host profiles"
                                Else
                                    ' Saved here because the terminal lookups overwrite
                                    ' requiredFieldArray.
                                    hostProfileString = requiredFieldArray(0)

                                    'Not sure if all these fields need to be reset, but to be on the safe side, they are
                                    ' find authid on deviceid
                                    numTerminalSearchParams = NUM_TERMINAL_KEYS
                                    'gets list of params to be searched and the fields for which they will be searched
                                    terminalSearchIndices(0) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.AuthHost)
                                    ' Reads the host profile row's AuthHost, still in
                                    ' requiredFieldArray, so this line must run before the
                                    ' terminal search.
                                    terminalsSearchParamArray(0) = requiredFieldArray(0)
                                    terminalSearchIndices(1) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.CurrencyId)
                                    terminalsSearchParamArray(1) = currencyIdString
                                    terminalSearchIndices(2) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.MerchantId)
                                    terminalsSearchParamArray(2) = _offlineFileWriterCommon.MerchantID.ToString
                                    terminalSearchIndices(3) = PayRouterDatabaseFields.GetFieldName(PayRouterDatabaseFields.DatabaseField.ClientId)
                                    ' The client ID is the fourth key, so the first search looks
                                    ' for a terminal assigned to this client.
                                    terminalsSearchParamArray(3) = _offlineFileWriterCommon.ClientID.ToString


                                    'if no terminal is found for this client, search again without the client
                                    If ExtractRowWithXKeys(SectionManager.SearchTable.TERMINALS, numTerminalSearchParams, terminalSearchIndices, terminalsSearchParamArray, requiredFieldArray) = -1 Then
                                        '//******************************************************************************************************************
                                        'note terminal serial number has to be zero for this search
                                        'authid has been already dereferenced to give the host id and device id
                                        numTerminalSearchParams = 3
                                        If ExtractRowWithXKeys(SectionManager.SearchTable.TERMINALS, numTerminalSearchParams, terminalSearchIndices, terminalsSearchParamArray, requiredFieldArray) = -1 Then
                                            _errorMessage = "Could not get required fields for terminals"
                                            bypassTerminalSearch = True
                                        Else
                                            'Not going to use device as we are using serial num
                                            outputArray(3) = requiredFieldArray(0)

                                        End If
                                    Else
                                        'Not going to use device as we are using serial num
                                        outputArray(3) = requiredFieldArray(0)

                                    End If
                                    ' Reached with a serial number in output slot 3 from one of
                                    ' the two searches.
                                    If bypassTerminalSearch = False Then
                                        'find referral number on host id  accid find host id
                                        If ExtractRowFromDatabase(SectionManager.SearchTable.AUTHHOSTS, hostProfileString, requiredFieldArray) = -1 Then
                                            _errorMessage = "Could not get required fields for auth hosts"

                                        Else
                                            ' The auth host row's AcquirerID is the key for the
                                            ' acquirer row.
                                            acquirerIdString = requiredFieldArray(0)
                                            If ExtractRowFromDatabase(SectionManager.SearchTable.ACQUIRERS, acquirerIdString, requiredFieldArray) = -1 Then
                                                _errorMessage = "Could not get required fields for acquirers"

                                            Else
                                                ' Slots 4 and 5 are the referral phone number and
                                                ' referral text from the acquirer row.
                                                outputArray(4) = requiredFieldArray(0)
                                                outputArray(5) = requiredFieldArray(1)

                                                '//*****************************************************************************
                                                ' //end of subroutine
                                                getAcquirerData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.CRITICAL, "Error in getAcquirerData: " & ex.Message)
            ' Any exception makes WriteSectionData skip the row.
            getAcquirerData = -1
        End Try

    End Function

    '//*******************************************************************************************
    '//gets the required data for ExtraFields. Requires data from Extrafields
    Private Function getExtraFieldsData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        ' rtnval starts at -1, so each failure below only sets _errorMessage, while the Return
        ' statements exit directly.
        Dim requiredFieldArray(FLDCNT_EXTRAFIELDS) As String
        Dim bitmapArray(-1) As String
        Dim bitmap As BitmapHandler
        Dim rtnval As Integer = -1
        Dim schemeString As String = ""

        Try
            '//*****************************************************************************
            'instantiate bitmap handler object
            bitmap = New BitmapHandler(_dbConnectionInfo, SectionManager.section.EXTRAFIELDS_SECTION, _offlineFileWriterCommon)

            '//*****************************************************************************
            '//get the required fields for the extra fields
            If GetRequiredFields(SectionManager.SearchTable.EXTRAFIELDS, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for extra fields"
            Else
                ' Output slot 1 is the raw FieldsBitmap value; slots 2 and 3 come from the bitmap
                ' handler.
                outputArray(1) = requiredFieldArray(1)

                Select Case bitmap.createBitmaps(dataRow, bitmapArray)
                    Case -1
                        _errorMessage = "could not create extra fields' bitmap values"
                        Return -1
                    Case 1
                        Return 1
                End Select

                outputArray(2) = bitmapArray(1)
                outputArray(3) = bitmapArray(2)


                ' Saved before the scheme lookup overwrites requiredFieldArray.
                schemeString = requiredFieldArray(0)

                'get the card scheme; used only to check if we will be including the record in the final config file
                If ExtractRowFromDatabase(SectionManager.SearchTable.CARDSCHEMES, schemeString, requiredFieldArray) = -1 Then
                    _errorMessage = "Could not get required fields for card scheme"
                ElseIf schemeNotAvailable(requiredFieldArray(0)) Then
                    ' An excluded scheme skips the row quietly, even though slots 1 to 3 were
                    ' already filled.
                    rtnval = 1
                Else
                    outputArray(0) = requiredFieldArray(0)
                    '//if we are still here, then all info is ok

                    rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                End If
            End If
        Catch ex As Exception
            ' The exception leaves rtnval at its last value, which is -1 unless it was set to 1 or
            ' SUCCESS just before.
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.CRITICAL, "Error in getExtraFieldsData: " & ex.Message)
        End Try
        getExtraFieldsData = rtnval

    End Function

    '//*******************************************************************************************
    '//gets the required data for SchemeRules. Requires data from SchemeRules and DefaultExtraFields
    Private Function getSchemeRulesData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        Dim requiredFieldArray(FLDCNT_SCHEMERULES) As String
        Dim bitmapArray(-1) As String
        Dim bitmap As BitmapHandler
        ' Stays -1 on any failed step, including an exception, because the Catch block does not
        ' change it.
        getSchemeRulesData = -1
        Dim schemeString As String = ""

        Try
            '//*****************************************************************************
            'instantiate bitmap handler object
            bitmap = New BitmapHandler(_dbConnectionInfo, SectionManager.section.SCHEMERULES_SECTION, _offlineFileWriterCommon)

            '//*****************************************************************************
            '//get the required fields for the scheme rules
            If GetRequiredFields(SectionManager.SearchTable.SCHEMERULES, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for extra fields"
            Else
                ' Slots 1 to 5 are the entry-method, mode and type bitmaps and the voice auth and
                ' force accept flags, copied unchanged.
                outputArray(1) = requiredFieldArray(1)
                outputArray(2) = requiredFieldArray(2)
                outputArray(3) = requiredFieldArray(3)
                outputArray(4) = requiredFieldArray(4)
                outputArray(5) = requiredFieldArray(5)

                schemeString = requiredFieldArray(0)

                'get the card scheme; used only to check if we will be including the record in the final config file
                If ExtractRowFromDatabase(SectionManager.SearchTable.CARDSCHEMES, schemeString, requiredFieldArray) = -1 Then
                    _errorMessage = "Could not get required fields for card scheme"
                ElseIf schemeNotAvailable(requiredFieldArray(0)) Then
                    getSchemeRulesData = 1
                Else
                    outputArray(0) = requiredFieldArray(0)
                    '//if we are still here, then all info is ok

                    getSchemeRulesData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                End If
            End If
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.CRITICAL, "Error in getSchemeRulesData: " & ex.Message)
        End Try

    End Function

    '//*******************************************************************************************
    '//gets the required data for CardTypes. 
    Private Function getCardTypeData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        Dim requiredFieldArray(FLDCNT_CARDTYPES) As String
        ' Card type lines are not filtered by excluded schemes; only a failed field copy, a
        ' missing checks row or an exception gives -1.
        getCardTypeData = -1
        Dim checksString As String = ""
        Dim bitmap As BitmapHandler


        Try
            '//*****************************************************************************
            'instantiate bitmap handler object
            bitmap = New BitmapHandler(_dbConnectionInfo, SectionManager.section.CARDTYPE_SECTION, _offlineFileWriterCommon)

            '//*****************************************************************************
            '//get the required fields for the card types
            If GetRequiredFields(SectionManager.SearchTable.CARDTYPES, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for card types"

            Else

                'Sorts static info
                outputArray(0) = requiredFieldArray(0)
                outputArray(1) = requiredFieldArray(1)
                outputArray(2) = requiredFieldArray(2)
                outputArray(3) = requiredFieldArray(3)
                outputArray(4) = requiredFieldArray(4)

                'Deals with checksbitmap
                checksString = requiredFieldArray(5)
                If ExtractRowFromDatabase(SectionManager.SearchTable.CHECKS, checksString, requiredFieldArray) = -1 Then
                    _errorMessage = "Could not get required fields for checks"
                    getCardTypeData = -1
                Else
                    ' Output slot 5 is the ChecksBitmap from the checks row.
                    outputArray(5) = requiredFieldArray(0)
                    getCardTypeData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                End If


            End If
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.CRITICAL, "Error in getCardTypeData: " & ex.Message)
        End Try

    End Function

    '//*******************************************************************************************
    '//gets the required data for EMV AIDs. 
    Private Function getEmvAIdsData(ByRef dataRow As DataRow, ByRef outputArray() As String) As Integer
        Dim requiredFieldArray(FLDCNT_EMVAIDS) As String
        ' Stays -1 if the field copy fails or throws.
        getEmvAIdsData = -1


        Try

            '//*****************************************************************************
            '//get the required fields for the EMV AIDs
            If GetRequiredFields(SectionManager.SearchTable.EMVAIDS, dataRow, requiredFieldArray) = -1 Then
                _errorMessage = "Could not get required fields for extra fields"
            Else
                'check the card scheme to see if we will be including the record in the final config file
                If schemeNotAvailable(requiredFieldArray(2)) Then
                    getEmvAIdsData = 1
                Else
                    ' The line is written as scheme name, RID, PIX, which is a different order
                    ' from the row layout.
                    outputArray(1) = requiredFieldArray(0)
                    outputArray(2) = requiredFieldArray(1)
                    outputArray(0) = requiredFieldArray(2)
                    '//if we are still here, then all info is ok

                    getEmvAIdsData = Zenvito.Library.TransactionData.ReturnCode.SUCCESS
                End If
            End If
        Catch ex As Exception
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.CRITICAL, "Error in getEmvAIdsData: " & ex.Message)
        End Try

    End Function

    '//*******************************************************************************************
    '//write required data for a line to file, setting data as required
    Private Function writeDataToFile(ByVal lineNumber As Integer, ByVal OutputArray() As String, ByVal numElems As Integer) As Integer
        ' 1 means failure; only a successful WriteData changes it to SUCCESS.
        Dim rtnval As Integer = 1
        Dim i As Integer = 0
        Dim commandPresent As Boolean = False
        Dim lineOutput As New System.Text.StringBuilder("")
        Try
            ' The line starts with its per-section key, for example "3=" for the third line
            ' written in the section.
            lineOutput.Append(lineNumber & "=")

            For i = 0 To numElems - 1
                commandPresent = False
                ' A Nothing element is written as an empty value, keeping its comma. With A,
                ' Nothing, C the line is 1=A,,C. With A, B, Nothing it is 1=A,B, because B has
                ' already appended its comma.
                If OutputArray(i) IsNot Nothing Then
                    ' Values that contain a comma or start with a double quote get CSV-style
                    ' quoting; all other values are trimmed. Quoted values are not trimmed.
                    If OutputArray(i).Contains(",") Or (Common.VB6Wrapper.Mid(OutputArray(i), 1, 1) = Chr(&H22)) Then
                        commandPresent = True
                    End If
                    If commandPresent = True Then
                        ' Doubles embedded quotes before wrapping. For example, a,b becomes "a,b",
                        ' and a value starting with a quote, such as "x", becomes """x""".
                        OutputArray(i) = OutputArray(i).Replace(Chr(&H22), Chr(&H22) & Chr(&H22))
                        OutputArray(i) = Chr(&H22) & OutputArray(i) & Chr(&H22)
                    Else
                        OutputArray(i) = OutputArray(i).Trim()
                    End If
                    ' The quoted or trimmed value is also stored back into the shared array, so
                    ' the caller's buffer changes.
                    lineOutput.Append(OutputArray(i))

                End If
                ' Separators go between slots only, so numElems values give numElems - 1 commas
                ' and no trailing comma.
                If i < numElems - 1 Then lineOutput.Append(",")
            Next i
            'write line to file
            If WriteData(lineOutput.ToString, True) <> Zenvito.Library.TransactionData.ReturnCode.SUCCESS Then
                _errorMessage = ("Failed to write line to file")
                rtnval = 1
            Else
                rtnval = Zenvito.Library.TransactionData.ReturnCode.SUCCESS

            End If
        Catch ex As Exception
            ' The exception is logged with the partly built line, and 1 is returned.
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.ERR, "Failed building output string: " & lineOutput.ToString)

        End Try
        writeDataToFile = rtnval
    End Function

#End Region

End Class
