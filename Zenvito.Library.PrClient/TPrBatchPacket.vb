' Builds comma-separated request payloads for a batch and a batch enquiry from settable
' properties, and parses the matching replies into read-only totals. Callers set the request
' properties (and Session for the full batch), call BuildBatchPayload or BuildBatchEnquiryPayload
' to get the packet text, then pass the reply text to BreakOutBatchPayload or
' BreakOutBatchEnquiryPayload. Each Build and BreakOut method returns 0 on success and 1 on
' failure; on failure strErrorMessage and lErrorCode describe the cause. Both parse methods write
' the same batch number, count and value fields, so whichever ran last decides what those
' properties report.
Imports Zenvito.Library.Common

Friend Class TPrBatchPacket

  ''' <summary>
  ''' Sizes of the two batch request layouts, matching the 8 and 9 fields BuildBatchPayload chooses
  ''' by protocol version.
  ''' </summary>
  Private Enum BatchRequestFieldCount
    FieldCount_v36 = 8
    FieldCount_v61 = 9
  End Enum

  Public Enum INTPRBATCH_BATCHMODE
    INTPRBATCH_BM_ALLTRANSACTIONS = 0
    INTPRBATCH_BM_MERCHRANSACTIONS
    INTPRBATCH_BM_CLIENTMERCHTRANSACTIONS
    INTPRBATCH_BM_CLOSESHIFTFORCLIENT
  End Enum

  ''' <summary>
  ''' Zero asks for all files and is sent as "*"; 1 to 9 are sent as that digit in the request.
  ''' </summary>
  Public Enum INTPRBATCH_NUMBEROFFILESTOBATCH
    INTPRBATCH_NF_ALLFILES = 0
    INTPRBATCH_NF_ONEFILE
    INTPRBATCH_NF_TWOFILES
    INTPRBATCH_NF_THREEFILES
    INTPRBATCH_NF_FOURFILES
    INTPRBATCH_NF_FIVEFILES
    INTPRBATCH_NF_SIXFILES
    INTPRBATCH_NF_SEVENFILES
    INTPRBATCH_NF_EIGHTFILES
    INTPRBATCH_NF_NINEFILES
  End Enum

  ''' <summary>
  ''' Only the fuel class changes the request, putting "P" in the card class field; credit/debit
  ''' sends an empty field.
  ''' </summary>
  Public Enum INTPRBATCH_CARDCLASS
    INTPRBATCH_CC_CREDITDEBIT = 0
    INTPRBATCH_CC_FUELTRANSACTION
  End Enum

  '------------------- Segment Sections --------------------------------------------------
  '
  '  From proprietary association protocol specification
  '
  Private Const RSPPKT_BATCH_FLDCNT As Short = 7
  ''' <summary>
  ''' REQPKT_BENQ_FLDCNT is the number of fields BuildBatchEnquiryPayload sends; the RSPPKT counts,
  ''' including the 7 above, are the minimum field counts each parse method accepts.
  ''' </summary>
  Private Const REQPKT_BENQ_FLDCNT As Short = 2
  Private Const RSPPKT_BENQ_FLDCNT As Short = 5
  '
  '  BATCH REQUEST, fields 1=1 start at 0 in array !
  '
  Private Const FLDID_REQBATCH_BATCHMODE As Short = 0 '1     ' Batch mode
  Private Const FLDID_REQBATCH_SERVICE As Short = FLDID_REQBATCH_BATCHMODE + 1 '2     ' Optional - The Service List * = ALL
  Private Const FLDID_REQBATCH_NOFILES2BATCH As Short = FLDID_REQBATCH_SERVICE + 1 '3     ' Batch 0=All, 1=to N files
  '
  '  Here is the actual code shift in the fields for the Jan 26, 2009 fuel batch v25 update
  '
  Private Const FLDID_REQBATCH_SUBMITDIRECT As Short = FLDID_REQBATCH_NOFILES2BATCH + 1 '4     ' Batch protocol PayServer->Acquirer
  Private Const FLDID_REQBATCH_UPLOADFILES As Short = FLDID_REQBATCH_SUBMITDIRECT + 1 '5     ' Upload files to host from PayServers
  Private Const FLDID_REQBATCH_SUBMITONEDAY As Short = FLDID_REQBATCH_UPLOADFILES + 1 '6     ' Submit One Day Files = 1, 0 = all transactions up to SL date
  Private Const FLDID_REQBATCH_LASTSETTLEDATE As Short = FLDID_REQBATCH_SUBMITONEDAY + 1 '7     ' Date of POS last settled 
  Private Const FLDID_REQBATCH_CARDCLASS As Short = FLDID_REQBATCH_LASTSETTLEDATE + 1 '8     ' Card class
  ''' <summary>
  ''' Zero-based position 8, filled only when the protocol version is 28 or higher, which is why the
  ''' request then has 9 fields instead of 8.
  ''' </summary>
  Private Const FLDID_REQBATCH_BATCHNUMBER As Short = FLDID_REQBATCH_CARDCLASS + 1
  '
  '  PayRouter batch response
  '
  Private Const FLDID_RSPBATCH_BATCHNUMBER As Short = 0 '   batch number
  ''' <summary>
  ''' Reply positions run 0 to 6 as batch number, credit count, credit value, debit count, debit
  ''' value, last transaction date, shift number.
  ''' </summary>
  Private Const FLDID_RSPBATCH_CREDITCOUNT As Short = FLDID_RSPBATCH_BATCHNUMBER + 1 ' 1   Credit count
  Private Const FLDID_RSPBATCH_CREDITVALUE As Short = FLDID_RSPBATCH_CREDITCOUNT + 1 ' 2   Credit value
  Private Const FLDID_RSPBATCH_DEBITCOUNT As Short = FLDID_RSPBATCH_CREDITVALUE + 1 '  3   Debit count
  Private Const FLDID_RSPBATCH_DEBITVALUE As Short = FLDID_RSPBATCH_DEBITCOUNT + 1 '  4  Debit value
  Private Const FLDID_RSPBATCH_LASTTRANSDATE As Short = FLDID_RSPBATCH_DEBITVALUE + 1 ' 5   Last Transaction date
  Private Const FLDID_RSPBATCH_SHIFTNUMBER As Short = FLDID_RSPBATCH_LASTTRANSDATE + 1 ' 6   Shift number
  '
  '------------------ BATCH ENQUIRY PAYLOAD ------------------------------------------------
  '
  Private Const FLDID_REQBENQ_BATCHMODE As Short = 0 '1     ' Batch mode
  Private Const FLDID_REQBENQ_SERVICE As Short = FLDID_REQBENQ_BATCHMODE + 1 '2     ' Optional - The Service List * = ALL
  '
  '   Batch enquiry response
  '
  Private Const FLDID_RSPBENQ_BATCHNO As Short = 0 '   Batch no
  ''' <summary>
  ''' The enquiry reply uses the same order as the first five batch reply positions.
  ''' </summary>
  Private Const FLDID_RSPBENQ_CREDITCOUNT As Short = FLDID_RSPBENQ_BATCHNO + 1 ' 1   Credit count
  Private Const FLDID_RSPBENQ_CREDITVALUE As Short = FLDID_RSPBENQ_CREDITCOUNT + 1 ' 2   Credit value
  Private Const FLDID_RSPBENQ_DEBITCOUNT As Short = FLDID_RSPBENQ_CREDITVALUE + 1 '  3   Debit count
  Private Const FLDID_RSPBENQ_DEBITVALUE As Short = FLDID_RSPBENQ_DEBITCOUNT + 1 '  4  Debit value
  '
  '------------------ END SEGMENT SECTIONS --------------------------------------------------
  '
  Private Const BM_ALLTRANSACTIONS As String = "A"
  Private Const BM_MERCHTRANSACTIONS As String = "M"
  Private Const BM_CLIENTMERCHTRANS As String = "O"
  Private Const BM_CLOSESHIFTFORCLIENT As String = "S"
  Private Const FILETOBATCH_ALLFILES As String = "*"
  Private Const SUBMIT_DIRECTTOACQUIRER As String = "1"
  Private Const SUBMIT_TOPAYSERVER As String = "0"
  Private Const UPLOAD_YES As String = "1"
  Private Const UPLOAD_NO As String = "0"
  Private Const SUBMIT_ONEDAYONLY As String = "1"
  Private Const SUBMIT_ALLTRANSACTIONS As String = "0"

  ''' <summary>
  ''' Defaults to zero, INTPRBATCH_BM_ALLTRANSACTIONS, so an unset mode is sent as "A".
  ''' </summary>
  Private m_lBatchMode As INTPRBATCH_BATCHMODE
  Private m_strBatchService As String = ""
  Private m_lNumberOfFilesToBatch As INTPRBATCH_NUMBEROFFILESTOBATCH
  Private m_bSubmitDirectToAcquirer As Boolean = False
  Private m_bUploadBatchFiles As Boolean = False
  Private m_bSubmitOneDaysFiles As Boolean = False
  Private m_strEndSettlementDate As String = ""
  ''' <summary>
  ''' Written only on failure, so they keep the last failure's text and code even after a later call
  ''' succeeds.
  ''' </summary>
  Private m_strErrorMessage As String = ""
  Private m_lErrorCode As Long = 0
  ''' <summary>
  ''' Reply values written by the BreakOut methods; they keep their previous values when a parse
  ''' fails before reaching them.
  ''' </summary>
  Private m_lBatchNumber As Long = 0
  Private m_lCreditRecordCount As Long = 0
  Private m_lDebitRecordCount As Long = 0
  Private m_lCreditRecordValue As Long = 0
  Private m_lDebitRecordValue As Long = 0
  Private m_strLastTransactionDate As String = ""
  Private m_lCardClass As INTPRBATCH_CARDCLASS = INTPRBATCH_CARDCLASS.INTPRBATCH_CC_CREDITDEBIT
  Private m_lShiftNumber As Long = 0

  ''' <summary>
  ''' Splits an enquiry reply with CSVRecord.BreakOutFields and copies the batch number and the
  ''' credit and debit counts and values into the reply fields. Last transaction date and shift
  ''' number are left untouched here, and fields past the fifth are ignored.
  ''' </summary>
  Public Function BreakOutBatchEnquiryPayload(ByVal strPacket As String) As Long
    Try
      Dim lRetCode As Long = 1
      Dim clsCSV As CSVRecord = New CSVRecord
      Dim astrFields(0) As String
      Dim lFieldCount As Integer

      If (clsCSV.BreakOutFields(astrFields, lFieldCount, strPacket) <> 0) Then
        m_strErrorMessage = "Error breaking out PayRouter Batch Enquiry Payload Packet"
        m_lErrorCode = &H7547
        Return lRetCode
      End If

      ' Rejects replies with fewer than five fields before any reply field is written, so the five
      ' positions read below are within the reported count.
      If (lFieldCount < RSPPKT_BENQ_FLDCNT) Then
        m_strErrorMessage = "Invalid number of fields in PayRouter Batch Enquiry Payload Packet"
        m_lErrorCode = &H7548
        Return lRetCode
      End If

      ' Values are read by position constant rather than in array order; for example credit value
      ' comes from position 2 and debit count from position 3.
      m_lBatchNumber = TextUtils.ConvertToInt(astrFields(FLDID_RSPBENQ_BATCHNO))
      m_lCreditRecordCount = TextUtils.ConvertToInt(astrFields(FLDID_RSPBENQ_CREDITCOUNT))
      m_lDebitRecordCount = TextUtils.ConvertToInt(astrFields(FLDID_RSPBENQ_DEBITCOUNT))
      m_lCreditRecordValue = TextUtils.ConvertToInt(astrFields(FLDID_RSPBENQ_CREDITVALUE))
      m_lDebitRecordValue = TextUtils.ConvertToInt(astrFields(FLDID_RSPBENQ_DEBITVALUE))

      Return 0
    Catch excError As Exception
      m_strErrorMessage = "TPrBatchPacket.BreakOutBatchEnquiryPayload() Failed - " & excError.Message
      m_lErrorCode = &H7530
      Return 1
    End Try
  End Function

  ''' <summary>
  ''' Maps a batch mode to its one-letter code: all transactions "A", merchant "M", close shift "S";
  ''' client-merchant and any value outside the enum fall through to "O", as does the Catch.
  ''' </summary>
  Private Function GetBatchModeTypeStr(ByVal lBatchMode As INTPRBATCH_BATCHMODE) As String
    Try
      Select Case lBatchMode
        Case INTPRBATCH_BATCHMODE.INTPRBATCH_BM_ALLTRANSACTIONS
          Return (BM_ALLTRANSACTIONS)
        Case INTPRBATCH_BATCHMODE.INTPRBATCH_BM_MERCHRANSACTIONS
          Return (BM_MERCHTRANSACTIONS)
        Case INTPRBATCH_BATCHMODE.INTPRBATCH_BM_CLOSESHIFTFORCLIENT
          Return (BM_CLOSESHIFTFORCLIENT)
        Case Else
          Return (BM_CLIENTMERCHTRANS)
      End Select
    Catch excError As Exception
      Return (BM_CLIENTMERCHTRANS)
    End Try
  End Function

  ''' <summary>
  ''' Sends only batch mode and service, so it does not read Session or the protocol version.
  ''' aFields(2) has three slots because the bound is inclusive, but REQPKT_BENQ_FLDCNT of 2 is the
  ''' count handed to BuildPacket.
  ''' </summary>
  Public Function BuildBatchEnquiryPayload(ByRef strPacket As String) As Long
    Try
      Dim aFields(2) As String
      Dim lRetCode As Long = 1
      Dim clsCSV As CSVRecord = New CSVRecord

      aFields(FLDID_REQBENQ_BATCHMODE) = GetBatchModeTypeStr(m_lBatchMode)
      aFields(FLDID_REQBENQ_SERVICE) = m_strBatchService

      If (clsCSV.BuildPacket(aFields, REQPKT_BENQ_FLDCNT, strPacket) <> 0) Then
        m_strErrorMessage = "Error building PayRouter Batch Enquiry Payload Packet"
        m_lErrorCode = &H7544
      Else
        lRetCode = 0
      End If
      Return lRetCode
    Catch excError As Exception
      m_strErrorMessage = "TPrBatchPacket.BuildBatchEnquiryPayload() Failed - " & excError.Message
      m_lErrorCode = &H7530
      Return 1
    End Try
  End Function

  ''' <summary>
  ''' Builds the full batch request from the request properties. Session must be set first: its
  ''' protocol version picks 8 fields below version 28 and 9 from 28 on, the ninth being
  ''' BatchNumber. With Session left as Nothing the version read throws, and the Catch returns 1
  ''' with &amp;H7530.
  ''' </summary>
  Public Function BuildBatchPayload(ByRef strPacket As String) As Long
    Try
      Dim aFields() As String = {}
      Dim lFieldCount As Integer = 0
      Dim lRetCode As Long = 1
      Dim clsCSV As CSVRecord = New CSVRecord

      If Session.Parameters.lPrProtocolVersion.Version >= 28 Then
        lFieldCount = 9
      Else
        lFieldCount = 8
      End If

      ' ReDim takes an upper bound, so the array gets lFieldCount + 1 slots; for version 30 that
      ' is indexes 0 to 9 with BuildPacket told 9 fields, and for version 27 slot 8 stays Nothing.
      ReDim aFields(lFieldCount)

      aFields(FLDID_REQBATCH_BATCHMODE) = GetBatchModeTypeStr(m_lBatchMode)
      aFields(FLDID_REQBATCH_SERVICE) = m_strBatchService

      ' Anything outside 1 to 9, including zero, becomes "*"; for example INTPRBATCH_NF_THREEFILES
      ' sends "3", while a value of 12 cast to the enum sends "*".
      If (m_lNumberOfFilesToBatch < INTPRBATCH_NUMBEROFFILESTOBATCH.INTPRBATCH_NF_ONEFILE) Or _
        (m_lNumberOfFilesToBatch > INTPRBATCH_NUMBEROFFILESTOBATCH.INTPRBATCH_NF_NINEFILES) Or _
        (m_lNumberOfFilesToBatch = INTPRBATCH_NUMBEROFFILESTOBATCH.INTPRBATCH_NF_ALLFILES) Then
        aFields(FLDID_REQBATCH_NOFILES2BATCH) = FILETOBATCH_ALLFILES
      Else
        ' CInt turns the enum into its numeric value, so the field holds the digit rather than the
        ' member name.
        aFields(FLDID_REQBATCH_NOFILES2BATCH) = CStr(CInt(m_lNumberOfFilesToBatch))
      End If

      ' Each flag becomes its "1" code when True and its "0" code otherwise.
      aFields(FLDID_REQBATCH_SUBMITDIRECT) = CStr(VB6Wrapper.Iif(m_bSubmitDirectToAcquirer = True, SUBMIT_DIRECTTOACQUIRER, SUBMIT_TOPAYSERVER))
      aFields(FLDID_REQBATCH_UPLOADFILES) = CStr(VB6Wrapper.Iif(m_bUploadBatchFiles = True, UPLOAD_YES, UPLOAD_NO))
      aFields(FLDID_REQBATCH_SUBMITONEDAY) = CStr(VB6Wrapper.Iif(m_bSubmitOneDaysFiles = True, SUBMIT_ONEDAYONLY, SUBMIT_ALLTRANSACTIONS))
      aFields(FLDID_REQBATCH_LASTSETTLEDATE) = m_strEndSettlementDate
      ' Fuel sends "P"; credit/debit sends an empty string, which still occupies position 7.
      aFields(FLDID_REQBATCH_CARDCLASS) = CStr(VB6Wrapper.Iif(m_lCardClass = INTPRBATCH_CARDCLASS.INTPRBATCH_CC_FUELTRANSACTION, "P", ""))
      ' Re-reads the version so the batch number is written only when the ninth field exists.
      If Session.Parameters.lPrProtocolVersion.Version >= 28 Then
        aFields(FLDID_REQBATCH_BATCHNUMBER) = CStr(_batchNumber)
      End If
      If (clsCSV.BuildPacket(aFields, lFieldCount, strPacket) <> 0) Then
        m_strErrorMessage = "Error building PayRouter Batch Payload Packet"
        m_lErrorCode = &H7543
      Else
        lRetCode = 0
      End If
      Return lRetCode
    Catch excError As Exception
      m_strErrorMessage = "TPrBatchPacket.BuildBatchPayload() Failed - " & excError.Message
      m_lErrorCode = &H7530
      Return 1
    End Try
  End Function

  ''' <summary>
  ''' Parses the full batch reply: a split error gives &amp;H7545 and fewer than seven fields gives
  ''' &amp;H7546, both before any reply field changes. On success it sets all seven reply values,
  ''' keeping the last transaction date as raw text.
  ''' </summary>
  Public Function BreakOutBatchPayload(ByVal strPacket As String) As Long
    Try
      Dim lRetCode As Long = 1
      Dim clsCSV As CSVRecord = New CSVRecord
      Dim astrFields(0) As String
      Dim lFieldCount As Integer

      If (clsCSV.BreakOutFields(astrFields, lFieldCount, strPacket) <> 0) Then
        m_strErrorMessage = "Error breaking out PayRouter Batch Payload Packet"
        m_lErrorCode = &H7545
        Return lRetCode
      End If

      If (lFieldCount < RSPPKT_BATCH_FLDCNT) Then
        m_strErrorMessage = "Invalid number of fields in PayRouter Batch Payload Packet"
        m_lErrorCode = &H7546
        Return lRetCode
      End If

      m_lBatchNumber = TextUtils.ConvertToInt(astrFields(FLDID_RSPBATCH_BATCHNUMBER))
      m_lCreditRecordCount = TextUtils.ConvertToInt(astrFields(FLDID_RSPBATCH_CREDITCOUNT))
      m_lDebitRecordCount = TextUtils.ConvertToInt(astrFields(FLDID_RSPBATCH_DEBITCOUNT))
      m_lCreditRecordValue = TextUtils.ConvertToInt(astrFields(FLDID_RSPBATCH_CREDITVALUE))
      m_lDebitRecordValue = TextUtils.ConvertToInt(astrFields(FLDID_RSPBATCH_DEBITVALUE))
      m_strLastTransactionDate = astrFields(FLDID_RSPBATCH_LASTTRANSDATE)
      m_lShiftNumber = TextUtils.ConvertToInt(astrFields(FLDID_RSPBATCH_SHIFTNUMBER))

      Return 0
    Catch excError As Exception
      m_strErrorMessage = "TPrBatchRequest.BreakOutBatchPayload() Failed - " & excError.Message
      m_lErrorCode = &H7530
      Return 1
    End Try
  End Function

  Public Property lBatchMode() As INTPRBATCH_BATCHMODE
    Get
      Return m_lBatchMode
    End Get
    Set(ByVal Value As INTPRBATCH_BATCHMODE)
      m_lBatchMode = Value
    End Set
  End Property

  Public Property strBatchService() As String
    Get
      Return m_strBatchService
    End Get
    Set(ByVal Value As String)
      m_strBatchService = Value
    End Set
  End Property

  ''' <summary>
  ''' Stored unchecked; BuildBatchPayload turns out-of-range values into "*".
  ''' </summary>
  Public Property lNumberOfFilesToBatch() As INTPRBATCH_NUMBEROFFILESTOBATCH
    Get
      Return m_lNumberOfFilesToBatch
    End Get
    Set(ByVal Value As INTPRBATCH_NUMBEROFFILESTOBATCH)
      m_lNumberOfFilesToBatch = Value
    End Set
  End Property

  Public Property bSubmitDirectToAcquirer() As Boolean
    Get
      Return m_bSubmitDirectToAcquirer
    End Get
    Set(ByVal Value As Boolean)
      m_bSubmitDirectToAcquirer = Value
    End Set
  End Property

  Public Property bUploadBatchFiles() As Boolean
    Get
      Return m_bUploadBatchFiles
    End Get
    Set(ByVal Value As Boolean)
      m_bUploadBatchFiles = Value
    End Set
  End Property

  Public Property bSubmitOneDaysFiles() As Boolean
    Get
      Return m_bSubmitOneDaysFiles
    End Get
    Set(ByVal Value As Boolean)
      m_bSubmitOneDaysFiles = Value
    End Set
  End Property

  ''' <summary>
  ''' Copied as given into position 6 of the batch request; no format is checked here.
  ''' </summary>
  Public Property strEndSettlementDate() As String
    Get
      Return m_strEndSettlementDate
    End Get
    Set(ByVal Value As String)
      m_strEndSettlementDate = Value
    End Set
  End Property

  Public ReadOnly Property strErrorMessage() As String
    Get
      Return m_strErrorMessage
    End Get
  End Property

  Public ReadOnly Property lErrorCode() As Long
    Get
      Return m_lErrorCode
    End Get
  End Property

  ''' <summary>
  ''' Filled from replies by either parse method; separate from BatchNumber, which holds the value
  ''' sent in requests.
  ''' </summary>
  Public ReadOnly Property lBatchNumber() As Long
    Get
      Return m_lBatchNumber
    End Get
  End Property

  Public ReadOnly Property lCreditRecordCount() As Long
    Get
      Return m_lCreditRecordCount
    End Get
  End Property

  Public ReadOnly Property lDebitRecordCount() As Long
    Get
      Return m_lDebitRecordCount
    End Get
  End Property

  Public ReadOnly Property lCreditRecordValue() As Long
    Get
      Return m_lCreditRecordValue
    End Get
  End Property

  Public ReadOnly Property lDebitRecordValue() As Long
    Get
      Return m_lDebitRecordValue
    End Get
  End Property

  Public ReadOnly Property strLastTransactionDate() As String
    Get
      Return m_strLastTransactionDate
    End Get
  End Property

  Public Property lCardClass() As INTPRBATCH_CARDCLASS
    Get
      Return m_lCardClass
    End Get
    Set(ByVal Value As INTPRBATCH_CARDCLASS)
      m_lCardClass = Value
    End Set
  End Property

  Public ReadOnly Property lShiftNumber() As Long
    Get
      Return m_lShiftNumber
    End Get
  End Property

  ''' <summary>
  ''' Outgoing batch number, sent only when the protocol version is 28 or higher; parsing replies
  ''' never changes it.
  ''' </summary>
  Public Property BatchNumber() As Long
    Get
      Return _batchNumber
    End Get
    Set(ByVal Value As Long)
      _batchNumber = Value
    End Set
  End Property
  Private _batchNumber As Long = 0

  ''' <summary>
  ''' Must be set before BuildBatchPayload, which reads its protocol version; the other methods here
  ''' do not use it.
  ''' </summary>
  Public Property Session() As PRClientSession
    Get
      Return _session
    End Get
    Set(ByVal Value As PRClientSession)
      _session = Value
    End Set
  End Property
  Private _session As PRClientSession

End Class
