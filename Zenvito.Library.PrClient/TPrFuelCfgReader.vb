Option Strict Off
Option Explicit On

Imports Zenvito.Library.Common

''' <summary>
''' Reads one of nine comma-separated fuel configuration files one record at a time and returns
''' fields of the current record by position. A caller first opens a file with OpenFile, which
''' chooses the file by type. It then calls GetNextRecord repeatedly, and each successful call
''' replaces m_strFields. The typed Get...Field methods index that array with the enum for the file
''' type. GetNextRecord closes the file itself when it reaches the end. Failures don't throw: they
''' return a nonzero status and leave a message and code in strErrorMessage and lErrorCode.
''' </summary>
Friend Class TPrFuelCfgReader

  '---------------------------------------------------------------------------
  'private data members used to return error information
  Private m_strErrorMessage As String = ""
  ''' <summary>
  ''' Error code from the most recent failure, paired with m_strErrorMessage; neither is reset when
  ''' a later call succeeds.
  ''' </summary>
  Private m_lErrorCode As Integer

  ''' <summary>
  ''' File system helper created anew by each OpenFile; m_lFileHandle only has meaning with this
  ''' instance.
  ''' </summary>
  Private m_oFile As Zenvito.Library.Common.FileSystem
  Private m_lFileHandle As Integer
  ''' <summary>
  ''' Fields of the current record. GetNextRecord resets it to one empty element before reading, so
  ''' after a failed read every accessor returns an empty string.
  ''' </summary>
  Private m_strFields() As String = {""}
  ''' <summary>
  ''' Cleared by OpenFile and exposed through strFileVersion.
  ''' </summary>
  Private m_strFileVersion As String = ""
  ''' <summary>
  ''' Full path of the open file, kept only for error messages.
  ''' </summary>
  Private m_strFile As String = ""
  ''' <summary>
  ''' Type chosen in OpenFile; GetNextRecord uses it to pick which minimum field count applies.
  ''' </summary>
  Private m_lFileType As PRFUEL_CONFIGFILES

#Region "Constants"

  ''' <summary>
  ''' File names per file type. OpenFile appends the chosen one directly to the parsed path and adds
  ''' no separator itself.
  ''' </summary>
  Const FN_CARDRANGE As String = "cr.csv"
  Const FN_CARDTYPE As String = "ct.csv"
  Const FN_FUELCARDTYPE As String = "petct.csv"
  Const FN_SWIPECHECK As String = "sc.csv"
  Const FN_ACCOUNTCODE As String = "ac.csv"
  Const FN_COUNTRYCODE As String = "cc.csv"
  Const FN_CARDSCHEME As String = "cs.csv"
  Const FN_PRODUCTCODE As String = "pc.csv"
    Const FN_PRODUCTS As String = "prod.csv"

    ''' <summary>
    ''' Minimum number of fields each file type's records must have; records with more fields are
    ''' accepted. For example, a card range line with four fields fails against 5.
    ''' </summary>
    Private Const FC_CARDRANGE As Short = 5
  Private Const FC_CARDTYPE As Short = 8
  Private Const FC_FUELCARDTYPE As Short = 22
  Private Const FC_SWIPECHECK As Short = 2
  Private Const FC_ACCOUNTCODE As Short = 1
  Private Const FC_COUNTRYCODE As Short = 2
  Private Const FC_CARDSCHEME As Short = 11
  Private Const FC_PRODUCTCODE As Short = 6
  Private Const FC_PRODUCTS As Short = 5
#End Region

#Region "Enumeratiors"

  ''' <summary>
  ''' Each field enum gives zero-based positions in m_strFields, and the matching accessor uses the
  ''' enum value directly as the array index.
  ''' </summary>
  Enum PRFUEL_CARDSCHEME
    PRFUEL_CS_FLD_CARDSCHEMEID
    PRFUEL_CS_FLD_CARDCLASS
    PRFUEL_CS_FLD_SCHEMENAME
    PRFUEL_CS_FLD_FLAGS
    PRFUEL_CS_FLD_TRANSTYPES
    PRFUEL_CS_FLD_MAILORDER
    PRFUEL_CS_FLD_KEYEDENTRY
    PRFUEL_CS_FLD_MULTIPERIOD
    PRFUEL_CS_FLD_MULTICOUNT
    PRFUEL_CS_FLD_PREAUTHLIFETIME
    PRFUEL_CS_FLD_TERMINALNO
  End Enum

  Enum PRFUEL_FUELCARDTYPEFIELDS
    PRFFUEL_FCT_FLD_CARDTYPEID
    PRFFUEL_FCT_FLD_ALTCARDTYPEID
    PRFFUEL_FCT_FLD_CARDSCHEMEID
    PRFFUEL_FCT_FLD_COUNTRYCODEPOS
    PRFFUEL_FCT_FLD_INTERCHANGEPOS
    PRFFUEL_FCT_FLD_ELECTRONICCONFIGBITMAP
    PRFFUEL_FCT_FLD_ELECTRONICCARDBITMAP
    PRFFUEL_FCT_FLD_MANUALCONFIGBITMAP
    PRFFUEL_FCT_FLD_MANUALCHECKBITMAP
    PRFFUEL_FCT_FLD_RESTRICTLEN
    PRFFUEL_FCT_FLD_RESTRICTPOS
    PRFFUEL_FCT_FLD_PRODCONTROLPOS
    PRFFUEL_FCT_FLD_PRODCONTROLVALUE
    PRFFUEL_FCT_FLD_ZEROCHECK
    PRFFUEL_FCT_FLD_REGCHECKIND
    PRFFUEL_FCT_FLD_REGCHECKPOS
    PRFFUEL_FCT_FLD_DATAENTRYPOS
    PRFFUEL_FCT_FLD_ACCOUNTCODEPOS
    PRFFUEL_FCT_FLD_RELEASECODEPOS
    PRFFUEL_FCT_FLD_ALLOWEDRELEASE
    PRFFUEL_FCT_FLD_CHECKS
    PRFFUEL_FCT_FLD_PINCHECKPOS
  End Enum

  Enum PRFUEL_SWIPECHECKFIELDS
    PRFUEL_SC_FLD_CARDTYPEID
    PRFUEL_SC_FLD_CHECKS
  End Enum

  Enum PRFUEL_CARDRANGEFIELDS
    PRFUEL_CR_FLD_CARDTYPEID
    PRFUEL_CR_FLD_STARTRANGE
    PRFUEL_CR_FLD_ENDRANGE
    PRFUEL_CR_FLD_STARTLEN
    PRFUEL_CR_FLD_ENDLEN
  End Enum

  ''' <summary>
  ''' Selects the file name in OpenFile and, through m_lFileType, the field-count rule in
  ''' GetNextRecord.
  ''' </summary>
  Enum PRFUEL_CONFIGFILES
    PRFUEL_CF_CARDRANGE
    PRFUEL_CF_CARDTYPE
    PRFUEL_CF_FUELCARDTYPE
    PRFUEL_CF_SWIPECHECK
    PRFUEL_CF_ACCOUNTCODE
    PRFUEL_CF_COUNTRYCODE
    PRFUEL_CF_CARDSCHEME
    PRFUEL_CF_PRODUCTCODE
    PRFUEL_CF_PRODUCTS
  End Enum


    Enum PRFUEL_CARDTYPEFIELDS
        PRFUEL_CT_FLD_CARDTYPEID
        PRFUEL_CT_FLD_CARDSCHEMEID
        PRFUEL_CT_FLD_ISSNOLEN
        PRFUEL_CT_FLD_ISSUENOPOS
        PRFUEL_CT_FLD_DIGIT14
        PRFUEL_CT_FLD_vALIDITYPERIOD
        PRFUEL_CT_FLD_STARTDATEPOS
        PRFULE_CT_FLD_CHECKS
    End Enum

  Enum PRFUEL_PRODUCTCODE
    PRFUEL_PC_FLD_PRODUCTCODE
    PRFUEL_PC_FLD_PRODUCTDESC
    PRFUEL_PC_FLD_TYPE
    PRFUEL_PC_FLD_VALUE
    PRFUEL_PC_FLD_REQUESTINFO
    PRFUEL_PC_FLD_PRECENTCHECK
    ''' <summary>
    ''' Seventh field, optional because FC_PRODUCTCODE requires only six; GetProductCodeField
    ''' returns an empty string when it is absent.
    ''' </summary>
    PRFUEL_PC_FLD_ALLSTARPRODUCTCODE
  End Enum

  Enum PRFUEL_ACCOUNTCODE
    PRFUEL_AC_FLD_ACCOUNTCODE
  End Enum

  Enum PRFUEL_COUNTRYCODE
    PRFUEL_CC_FLD_COUNTRYCODE
    PRFUEL_CC_FLD_USEINTDESIGNATOR
  End Enum

  Enum PRFUEL_PRODUCTS
    PRFUEL_PR_FLD_CARDTYPEID
    PRFUEL_PR_FLD_BITMAPPOS
    PRFUEL_PR_FLD_USEBITMAP
    PRFUEL_PR_FLD_BITMAP
    PRFUEL_PR_FLD_ALLOWEDPRODUCTS
  End Enum

#End Region


  ''' <summary>
  ''' Returns 0 when the file is open and ready for GetNextRecord, otherwise 1 with error details
  ''' set; caught exceptions also give 1.
  ''' </summary>
  Public Function OpenFile(strPath As String, lFileType As PRFUEL_CONFIGFILES) As Integer        ' Assume Fail

    Dim lReturnStatus As Integer
    Dim strFileName As String = ""

    Try
      lReturnStatus = 1 'Assume Fail

      m_oFile = New Zenvito.Library.Common.FileSystem()

      'Check path is ok
      strPath = Zenvito.Library.Common.FileSystem.ParsePath(strPath, Zenvito.Library.Common.FileSystem.OS.WIN_OS)
      m_strFileVersion = ""


      ' A type outside the enum leaves strFileName empty, so the parsed path alone is passed to
      ' the open.
      Select Case lFileType
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_CARDRANGE
          strFileName = FN_CARDRANGE
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_CARDTYPE
          strFileName = FN_CARDTYPE
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_FUELCARDTYPE
          strFileName = FN_FUELCARDTYPE
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_SWIPECHECK
          strFileName = FN_SWIPECHECK
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_ACCOUNTCODE
          strFileName = FN_ACCOUNTCODE
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_COUNTRYCODE
          strFileName = FN_COUNTRYCODE
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_CARDSCHEME
          strFileName = FN_CARDSCHEME
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTCODE
          strFileName = FN_PRODUCTCODE
        Case PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTS
          strFileName = FN_PRODUCTS
      End Select

      If ValidateFile(strPath & strFileName) = 0 Then
        m_lFileHandle = m_oFile.OpenFile(strPath & strFileName, Zenvito.Library.Common.FileSystem.OpenFileMode.READ_MODE)
        ' A handle of zero or less means the helper failed, and the helper's own message is
        ' carried into this object's message.
        If m_lFileHandle <= 0 Then
          With m_oFile.ErrorInformation
            m_strErrorMessage = String.Format("Failed opening fuel configuration file [{0}] - {1}", strPath & strFileName, .ErrorMessage)
            m_lErrorCode = ERRNO_FUELFILE_CANTOPEN
          End With
        Else
          ' File type and name are stored only on success, so a failed open keeps the values from
          ' any earlier open.
          m_lFileType = lFileType
          m_strFile = strPath & strFileName
          lReturnStatus = 0
          If lReturnStatus = 1 Then
            m_oFile.CloseFile(m_lFileHandle)
          End If
        End If
      End If

    Catch excError As Exception
      m_strErrorMessage = "TPrFuelCfgReader.OpenFile() Failed - " & excError.Message
      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR

    End Try

    Return lReturnStatus

  End Function

  Private Function ValidateFile(strFile As String) As Integer

    Return 0

  End Function

  '---------------------------------------------------------------------------

  Public Function GetNextRecord() As Integer

    ' Returns 0 with m_strFields holding the next data record, -1 after closing the file at end of
    ' file, or 1 on a read, parse or field-count error. Lines that are blank after trimming or
    ' that start with @, * or # are skipped inside the loop, so one call may consume several
    ' lines.
    Dim lReturnStatus As Integer
    Dim oCSVRecord As CSVRecord
    Dim lFieldCnt As Short
    Dim strRecord As String = ""

    Try
      lReturnStatus = 1 'assume fail

      ReDim m_strFields(0)
      strRecord = ""

      oCSVRecord = New CSVRecord

      Dim blnContinue As Boolean = False
      Dim blnFinished As Boolean

      blnFinished = False
      ' Loops until a usable record is found (blnContinue) or the call ends at end of file or on
      ' an error (blnFinished).
      Do While Not (blnContinue) And Not (blnFinished)

        If m_oFile.IsEndOfFile(m_lFileHandle) Then
          CloseFile()
          lReturnStatus = -1
          blnFinished = True

        ElseIf m_oFile.ReadLineFromFile(m_lFileHandle, strRecord) <> 0 Then
          m_strErrorMessage = String.Format("Failed reading record from fule configuation file [{0}] - {1}", m_strFile, m_oFile.ErrorInformation.ErrorMessage)
          m_lErrorCode = ERRNO_FUELFILE_READRECORD
          blnFinished = True

        Else
          strRecord = Trim(strRecord) '  Remove any trailing non-printable chars introduced by file system
          'do we have a record ?
          If (strRecord.Length > 0) AndAlso Left(strRecord, 1) <> "@" AndAlso Left(strRecord, 1) <> "*" AndAlso Left(strRecord, 1) <> "#" AndAlso strRecord <> "" Then

            ' A parse failure ends the call with status 1, and the offending line is included in
            ' the message.
            If oCSVRecord.BreakOutFields(m_strFields, lFieldCnt, strRecord) <> 0 Then
              'Problem breaking out record
              m_strErrorMessage = "Failed breaking out fule configuration file record" & " [" & m_strFile & "] [" & strRecord & "] - " & oCSVRecord.ErrorInformation.ErrorMessage
              m_lErrorCode = ERRNO_FUELFILE_BREAKOUTRECORD

              blnFinished = True

            ElseIf _
            (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_CARDRANGE And lFieldCnt < FC_CARDRANGE) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_FUELCARDTYPE And lFieldCnt < FC_FUELCARDTYPE) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_CARDTYPE And lFieldCnt < FC_CARDTYPE) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_SWIPECHECK And lFieldCnt < FC_SWIPECHECK) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_ACCOUNTCODE And lFieldCnt < FC_ACCOUNTCODE) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_COUNTRYCODE And lFieldCnt < FC_COUNTRYCODE) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTCODE And lFieldCnt < FC_PRODUCTCODE) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_PRODUCTS And lFieldCnt < FC_PRODUCTS) Or (m_lFileType = PRFUEL_CONFIGFILES.PRFUEL_CF_CARDSCHEME And lFieldCnt < FC_CARDSCHEME) Then
              ' Only the clause for m_lFileType can be true. A record with more fields than the
              ' minimum passes, and one with fewer stops the call with status 1.
              m_strErrorMessage = "Invalid number of fields in fuel configuration record [" & m_strFile & "] [" & strRecord & "]"
              m_lErrorCode = ERRNO_FUELFILE_INVALIDFIELDCOUNT

              blnFinished = True

            Else
              'valid record
              blnContinue = True
              lReturnStatus = 0

            End If
          End If

        End If
      Loop

    Catch excError As Exception
      ' lReturnStatus is still 1 here, because it becomes 0 only as the last step for a valid
      ' record.
      m_strErrorMessage = "TPrFuelCfgReader.ReadNextRecord() Failed - [" & strRecord & "]" & excError.Message

      m_lErrorCode = ERRNO_GENERAL_TRAPPEDERROR
    End Try


    Return lReturnStatus

  End Function

  ''' <summary>
  ''' An out-of-range position throws inside the Try and comes back as an empty string. All the
  ''' Get...Field accessors work this way, so an empty result doesn't show whether a field was
  ''' missing or empty.
  ''' </summary>
  Public Function GetCardRangeField(lField As PRFUEL_CARDRANGEFIELDS) As String

    Try
      GetCardRangeField = m_strFields(lField)

    Catch excError As Exception
      GetCardRangeField = ""

    End Try

  End Function

  Public Function GetCardTypeField(lField As PRFUEL_CARDTYPEFIELDS) As String

    Try
      GetCardTypeField = m_strFields(lField)

    Catch excError As Exception
      GetCardTypeField = ""

    End Try

  End Function

  Public Function GetFuelCardTypeField(lField As PRFUEL_FUELCARDTYPEFIELDS) As String

    Try
      GetFuelCardTypeField = m_strFields(lField)

    Catch excError As Exception
      GetFuelCardTypeField = ""

    End Try

  End Function

  Public Function GetSwipeCheckField(lField As PRFUEL_SWIPECHECKFIELDS) As String

    Try
      GetSwipeCheckField = m_strFields(lField)

    Catch excError As Exception
      GetSwipeCheckField = ""

    End Try

  End Function

  Public Function GetAccountCodeField(lField As PRFUEL_ACCOUNTCODE) As String

    Try
      GetAccountCodeField = m_strFields(lField)

    Catch excError As Exception
      GetAccountCodeField = ""

    End Try

  End Function

  Public Function GetCountryCodeField(lField As PRFUEL_COUNTRYCODE) As String

    Try
      GetCountryCodeField = m_strFields(lField)

    Catch excError As Exception
      GetCountryCodeField = ""

    End Try

  End Function

  Public Function GetCardSchemeField(lField As PRFUEL_CARDSCHEME) As String

    Try

      GetCardSchemeField = m_strFields(lField)

    Catch excError As Exception
      GetCardSchemeField = ""

    End Try

  End Function

  Public Function GetProductCodeField(lField As PRFUEL_PRODUCTCODE) As String

    Try
      ' Checks the length first, so a six-field record (Length 6, not above FC_PRODUCTCODE)
      ' returns an empty string for the seventh field without going through the exception path.
      If lField = PRFUEL_PRODUCTCODE.PRFUEL_PC_FLD_ALLSTARPRODUCTCODE And m_strFields.Length <= FC_PRODUCTCODE Then
        GetProductCodeField = ""
      Else
        GetProductCodeField = m_strFields(lField)
      End If

    Catch excError As Exception
      GetProductCodeField = ""

    End Try

  End Function

  Public Function GetProductsField(lField As PRFUEL_PRODUCTS) As String

    Try
      GetProductsField = m_strFields(lField)

    Catch excError As Exception
      GetProductsField = ""

    End Try

  End Function


  ''' <summary>
  ''' Exceptions from closing are ignored; GetNextRecord calls this itself at end of file.
  ''' </summary>
  Public Sub CloseFile()

    Try
      m_oFile.CloseFile(m_lFileHandle)

    Catch excError As Exception

    End Try

  End Sub


  ''' <summary>
  ''' Message from the most recent failure of OpenFile or GetNextRecord; successful calls don't
  ''' clear it.
  ''' </summary>
  Public ReadOnly Property strErrorMessage() As String
    Get
      strErrorMessage = m_strErrorMessage
    End Get
  End Property

  Public ReadOnly Property lErrorCode() As Integer
    Get
      lErrorCode = m_lErrorCode
    End Get
  End Property

  Public ReadOnly Property strFileVersion() As String
    Get
      strFileVersion = m_strFileVersion
    End Get
  End Property

End Class
