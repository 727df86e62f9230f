''' <summary>
''' Builds a text report of card transaction totals from a CSV input file and keeps per-scheme
''' figures for reconciliation. GenerateReport opens the output file and prints the merchant header
''' through PrintMerchDetails. It then calls PopulateTotalsStructure once for credit/debit schemes
''' and, when asked, once more for fuel schemes, printing a section from _totals after each pass.
''' Every printed line goes through PrintLine, which writes it to the open file and also copies it
''' into a buffer exposed as ReportAsString. Each pass appends its per-scheme figures to
''' _reconciliationTotals, which the Get* accessors read once GenerateReport has returned, and the
''' input file is deleted after the report file is closed.
''' </summary>
Friend Class CreateReport

  ''' <summary>
  ''' Holds the amounts and counts gathered for one scheme. The amounts are summed integers that are
  ''' passed to FormatAmount together with the currency exponent. transactionCount counts included
  ''' records of any transaction type, not only A, B and F.
  ''' </summary>
  Structure CARDSCHEMETOTALS
    Public cardScheme As String
    Public saleAmount As Integer
    Public cashAmount As Integer
    Public gratuityAmount As Integer
    Public refundAmount As Integer
    Public donationAmount As Integer
    Public transactionCount As Integer
    Public SaleTransactionCount As Integer
    Public cashbackTansactionCount As Integer
    Public refundTransactionCount As Integer
  End Structure

  Private _errorInfo As Common.ErrorInfo
  ''' <summary>
  ''' Working accumulators for the pass in progress. Each PopulateTotalsStructure call resets
  ''' _cardSchemeCount to 0 but reuses this array, so only the first _cardSchemeCount entries belong
  ''' to the current pass.
  ''' </summary>
  Private _totals() As CARDSCHEMETOTALS
  ''' <summary>
  ''' Per-scheme snapshots appended after every pass. They are not cleared between the credit/debit
  ''' pass and the fuel pass of one GenerateReport call, so fuel entries follow the earlier ones.
  ''' </summary>
  Private _reconciliationTotals() As CARDSCHEMETOTALS
  Private _cardSchemeCount As Integer
  ''' <summary>
  ''' Number of filled _reconciliationTotals entries. It is reset only at the start of the
  ''' credit/debit section in GenerateReport.
  ''' </summary>
  Private _reconciliationCardSchemeCount As Integer
  Private _file As Common.FileSystem
  ''' <summary>
  ''' Handle returned by OpenFile for the report being written. A value of zero or less means the
  ''' open failed.
  ''' </summary>
  Private _outputFileHandle As Integer
  Private _reportFile As String
  ''' <summary>
  ''' Receives every line that PrintLine wrote to the file successfully, each followed by
  ''' Common.AsciiCharacter.LfCr.
  ''' </summary>
  Private _reportAsString As Text.StringBuilder

  ''' <summary>
  ''' Zero-based field positions within one CSV record of the input file. A record must have at
  ''' least FLD_CARDSCHEME + 1 fields, while the donation field is optional.
  ''' </summary>
  Private Const FLD_TRANSTYPE As Short = 2
  Private Const FLD_SALEAMOUNT As Short = 3
  Private Const FLD_CASHAMOUNT As Short = 4
  Private Const FLD_GRATUITYAMOUNT As Short = 5
  Private Const FLD_CARDSCHEME As Short = 6
  Private Const FLD_DONATIONAMOUNT As Short = 7

  ''' <summary>
  ''' Line width passed to the justify and centre helpers for every formatted line.
  ''' </summary>
  Private Const MAX_LENGTH As Short = 40
  Private Const UNDERLINE As String = "----------------------------------------"

  ''' <summary>
  ''' Starts with empty arrays and an empty buffer so ReDim Preserve and ReportAsString work before
  ''' any report exists. _file stays Nothing until GenerateReport creates it, so PrintLine only logs
  ''' an error if it is called earlier.
  ''' </summary>
  Public Sub New()
    _totals = {}
    _reconciliationTotals = {}
    _cardSchemeCount = 0
    _reconciliationCardSchemeCount = 0
    _outputFileHandle = 0
    _reportFile = ""
    _reportAsString = New Text.StringBuilder("")
  End Sub
  ''' <summary>
  ''' Prints the merchant name, the address lines and site number that are not empty, then a line
  ''' with the report date on the left and the till number on the right. Returns 0 on success and 1
  ''' when an argument is Nothing; failed writes are only logged by PrintLine and do not change the
  ''' result.
  ''' </summary>
  Private Function PrintMerchDetails(ByRef tillInformation As TransactionData.TillInformation, ByVal reportName As String) As Integer
    Dim exitCode As Integer = 1
    Dim dateStr As String

    If (tillInformation Is Nothing) Or (reportName Is Nothing) Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
    Else
      ' Builds the date text from character ranges of reportName: 10–11, 8–9, 4–7, then 13–14 and
      ' 15–16, joined with "-", "-", " " and ":". If characters 4 to 16 are "AAAABBCC_DDEE", the
      ' result is "CC-BB-AAAA DD:EE" and character 12 is ignored. A name shorter than 17
      ' characters makes Substring throw ArgumentOutOfRangeException, which is not caught here.
      dateStr = Common.TextUtils.Concatenate(reportName.Substring(10, 2), "-", reportName.Substring(8, 2), "-", reportName.Substring(4, 4), " ",
                                             reportName.Substring(13, 2), ":", reportName.Substring(15, 2))

      PrintLine(tillInformation.MerchantName)

      If tillInformation.Address1 <> "" Then
        PrintLine(tillInformation.Address1)
      End If

      If tillInformation.Address2 <> "" Then
        PrintLine(tillInformation.Address2)
      End If

      If tillInformation.Address3 <> "" Then
        PrintLine(tillInformation.Address3)
      End If

      If tillInformation.SiteNumber <> "" Then
        PrintLine(tillInformation.SiteNumber)
      End If

      PrintLine("")
      PrintLine(Common.TextUtils.LeftRightJustifyData(dateStr, Common.TextUtils.Concatenate("TILL ", tillInformation.TillNumber), MAX_LENGTH))
      PrintLine("")

      exitCode = 0
    End If

    Return exitCode
  End Function
  ''' <summary>
  ''' Adds up the five amounts over the first _cardSchemeCount entries of _totals and returns them
  ''' through the ByRef arguments. Four of the outputs are zeroed first, but gratuity is not, so it
  ''' adds to whatever the caller passes in; GenerateReport sets TotalGratuity to 0 before each
  ''' call.
  ''' </summary>
  Private Sub CalculateTotals(ByRef sale As Integer, ByRef refund As Integer, ByRef cash As Integer, ByRef donation As Integer, ByRef gratuity As Integer)
    Dim cardSchemeLoop As Integer

    sale = 0
    cash = 0
    refund = 0
    donation = 0

    For cardSchemeLoop = 0 To (_cardSchemeCount - 1)
      sale += _totals(cardSchemeLoop).saleAmount
      cash += _totals(cardSchemeLoop).cashAmount
      refund += _totals(cardSchemeLoop).refundAmount
      donation += _totals(cardSchemeLoop).donationAmount
      gratuity += _totals(cardSchemeLoop).gratuityAmount
    Next
  End Sub
  ''' <summary>
  ''' Writes one line to the open report file and appends it to _reportAsString only if the write
  ''' returns 0. A Nothing line, a missing FileSystem object or a failed write is logged, and the
  ''' line is then left out of both the file and the buffer.
  ''' </summary>
  Private Sub PrintLine(ByVal outputLine As String)
    If (outputLine Is Nothing) Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
    ElseIf (_file Is Nothing) Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "FileSystem object is nothing", 0, _errorInfo, -1)
    ElseIf (_file.WriteLineToFile(_outputFileHandle, outputLine) <> 0) Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed writing line to file [", outputLine, "]"), 0, _errorInfo, -1)
    Else
      _reportAsString.Append(outputLine)
      _reportAsString.Append(Common.AsciiCharacter.LfCr)
    End If
  End Sub
  ''' <summary>
  ''' Searches the entries of the current pass in order and returns the index whose cardScheme
  ''' equals the name. Returns -1 when there is no match or the name is Nothing, and the caller then
  ''' treats the scheme as new.
  ''' </summary>
  Private Function FindCardSchemeIndex(ByVal cardSchemeName As String) As Integer
    Dim cardSchemeLoop As Integer
    Dim retVal As Integer = -1

    If cardSchemeName Is Nothing Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
    Else
      cardSchemeLoop = 0

      For cardSchemeLoop = 0 To (_cardSchemeCount - 1)
        If _totals(cardSchemeLoop).cardScheme = cardSchemeName Then
          retVal = cardSchemeLoop
          Exit For
        End If
      Next
    End If

    Return retVal
  End Function

  ''' <summary>
  ''' Returns 0 once the output file has been opened, even if one or both totals passes fail.
  ''' Returns 1 if an argument is Nothing or the output file cannot be opened, and in that case the
  ''' input file is kept. currencyExponent only changes how amounts are formatted.
  ''' </summary>
  Public Function GenerateReport(ByRef tillInformation As TransactionData.TillInformation, ByVal reportLocation As String, ByVal reportName As String,
                                 ByVal reportType As ProcessReport.REPORTHOOK_REPORTTYPE, ByVal includeFuel As Boolean, Optional ByVal currencyExponent As Integer = 2) As Integer
    Dim cardSchemeLoop As Integer
    Dim SaleTotal As Integer
    Dim TotalSale As Integer
    Dim TotalRefund As Integer
    Dim TotalCash As Integer
    Dim TotalDonation As Integer
    Dim TotalGratuity As Integer
    Dim TotalCount As Integer
    Dim exitCode As Integer = 1

    If (tillInformation Is Nothing) Or (reportLocation Is Nothing) Or (reportName Is Nothing) Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
    Else
      SaleTotal = 0
      TotalSale = 0
      TotalRefund = 0
      TotalCash = 0
      TotalDonation = 0
      TotalGratuity = 0
      TotalCount = 0
      _file = New Common.FileSystem
      ' The output path is the folder returned by ParsePath, then "RPT_", then reportName without
      ' its first four characters. For example, the input name "ABCD1234.csv" gives "RPT_1234.csv"
      ' in the same folder.
      _reportFile = Common.TextUtils.Concatenate(Common.FileSystem.ParsePath(reportLocation, Common.FileSystem.OS.Windows), "RPT_", reportName.Substring(4))
      _outputFileHandle = _file.OpenFile(_reportFile, Common.FileSystem.OpenFileMode.Create)

      If (_outputFileHandle <= 0) Then
        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed opening file [", _reportFile, "]"), 0, _errorInfo, -1)
      Else
        PrintLine(UNDERLINE)
        PrintMerchDetails(tillInformation, reportName)
        PrintLine(UNDERLINE)
        PrintLine("")

        ' Reconciliation entries are reset only here, so the fuel pass below adds to the
        ' credit/debit entries instead of replacing them.
        _reconciliationCardSchemeCount = 0

        ' True selects the credit/debit filter. If this pass fails, the whole credit section is
        ' left out, but the fuel section is still attempted.
        If (PopulateTotalsStructure(reportLocation, reportName, True) = 0) Then
          ' Only the Z-report type changes the heading; every other report type gets the X-report
          ' heading.
          If reportType = ProcessReport.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_ZREPORT Then
            PrintLine(Common.TextUtils.CentreText("CREDIT CARD Z-REPORT", MAX_LENGTH))
          Else
            PrintLine(Common.TextUtils.CentreText("CREDIT CARD X-REPORT", MAX_LENGTH))
          End If

          PrintLine("")

          ' When no scheme passed the filter, a NO TRANSACTIONS block replaces the per-scheme
          ' blocks, and the grand totals below still print as zeros.
          If (_cardSchemeCount = 0) Then
            PrintLine(UNDERLINE)
            PrintLine(Common.TextUtils.CentreText("NO TRANSACTIONS", MAX_LENGTH))
            PrintLine(UNDERLINE)
            PrintLine("")
            PrintLine("")
          Else
            cardSchemeLoop = 0
            For cardSchemeLoop = 0 To (_cardSchemeCount - 1)
              PrintLine(UNDERLINE)

              ' Puts the upper-cased scheme name on the left and "COUNT=" with transactionCount on
              ' the right; the count includes records of every type.
              PrintLine(Common.TextUtils.LeftRightJustifyData((_totals(cardSchemeLoop).cardScheme.ToUpper), Common.TextUtils.Concatenate("COUNT=", _totals(cardSchemeLoop).transactionCount), MAX_LENGTH))

              PrintLine(UNDERLINE)
              ' SALE and REFUND always print, even when zero, while the cashback, gratuity and
              ' donation lines appear only for positive amounts.
              PrintLine(Common.TextUtils.LeftRightJustifyData("SALE", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).saleAmount, currencyExponent), MAX_LENGTH))

              If _totals(cardSchemeLoop).cashAmount > 0 Then
                PrintLine(Common.TextUtils.LeftRightJustifyData("CASHBACK", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).cashAmount, currencyExponent), MAX_LENGTH))
              End If

              If _totals(cardSchemeLoop).gratuityAmount > 0 Then
                PrintLine(Common.TextUtils.LeftRightJustifyData("GRATUITY", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).gratuityAmount, currencyExponent), MAX_LENGTH))
              End If

              If _totals(cardSchemeLoop).donationAmount > 0 Then
                PrintLine(Common.TextUtils.LeftRightJustifyData("DONATION", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).donationAmount, currencyExponent), MAX_LENGTH))
              End If

              ' Refunds are stored as positive amounts and shown with a leading minus sign.
              PrintLine(Common.TextUtils.LeftRightJustifyData("REFUND", Common.TextUtils.Concatenate("-", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).refundAmount, currencyExponent)), MAX_LENGTH))

              PrintLine(UNDERLINE)
              ' For a scheme with sale 1500, cash 200, gratuity 100, donation 0 and refund 300,
              ' this gives 1500 + 200 + 100 + 0 - 300 = 1600.
              SaleTotal = _totals(cardSchemeLoop).saleAmount + _totals(cardSchemeLoop).cashAmount + _totals(cardSchemeLoop).gratuityAmount + _totals(cardSchemeLoop).donationAmount - _totals(cardSchemeLoop).refundAmount
              PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL", Common.CurrencyUtils.FormatAmount(SaleTotal, currencyExponent), MAX_LENGTH))
              PrintLine(UNDERLINE)
              PrintLine("")

              TotalCount += _totals(cardSchemeLoop).transactionCount
            Next
          End If

          ' The grand amounts are recomputed from _totals rather than added up in the loop above;
          ' TotalCount is the only figure that comes from the loop.
          CalculateTotals(TotalSale, TotalRefund, TotalCash, TotalDonation, TotalGratuity)
          PrintLine("")

          PrintLine(UNDERLINE)
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL COUNT", TotalCount, MAX_LENGTH))
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL SALE", Common.CurrencyUtils.FormatAmount(TotalSale, currencyExponent), MAX_LENGTH))
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL CASHBACK", Common.CurrencyUtils.FormatAmount(TotalCash, currencyExponent), MAX_LENGTH))
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL GRATUITY", Common.CurrencyUtils.FormatAmount(TotalGratuity, currencyExponent), MAX_LENGTH))
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL DONATION", Common.CurrencyUtils.FormatAmount(TotalDonation, currencyExponent), MAX_LENGTH))
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL REFUND", Common.TextUtils.Concatenate("-", Common.CurrencyUtils.FormatAmount(TotalRefund, currencyExponent)), MAX_LENGTH))
          PrintLine(UNDERLINE)
          PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL", Common.CurrencyUtils.FormatAmount(TotalSale + TotalCash + TotalGratuity + TotalDonation - TotalRefund, currencyExponent), MAX_LENGTH))
          PrintLine(UNDERLINE)
          PrintLine("")
          PrintLine(Common.TextUtils.CentreText("END OF REPORT", MAX_LENGTH))
          PrintLine(UNDERLINE)
          PrintLine("")
        End If

        If includeFuel Then
          ' False selects the fuel filter. _cardSchemeCount restarts at 0, so the credit/debit
          ' figures printed above are no longer the entries being read from _totals.
          If (PopulateTotalsStructure(reportLocation, reportName, False) = 0) Then
            cardSchemeLoop = 0
            ' Every running figure is zeroed again, because the loop adds to TotalCount and
            ' CalculateTotals adds to TotalGratuity.
            SaleTotal = 0
            TotalSale = 0
            TotalCash = 0
            TotalDonation = 0
            TotalRefund = 0
            TotalGratuity = 0
            TotalCount = 0

            If reportType = ProcessReport.REPORTHOOK_REPORTTYPE.REPORTHOOK_RT_ZREPORT Then
              PrintLine(Common.TextUtils.CentreText("FUEL CARD Z-REPORT", MAX_LENGTH))
            Else
              PrintLine(Common.TextUtils.CentreText("FUEL CARD X-REPORT", MAX_LENGTH))
            End If

            PrintLine("")

            If (_cardSchemeCount = 0) Then
              PrintLine(UNDERLINE)
              PrintLine(Common.TextUtils.CentreText("NO TRANSACTIONS", MAX_LENGTH))
              PrintLine(UNDERLINE)
              PrintLine("")
              PrintLine("")
            Else
              cardSchemeLoop = 0
              For cardSchemeLoop = 0 To (_cardSchemeCount - 1)
                PrintLine(UNDERLINE)

                PrintLine(Common.TextUtils.LeftRightJustifyData((_totals(cardSchemeLoop).cardScheme.ToUpper), Common.TextUtils.Concatenate("COUNT=", _totals(cardSchemeLoop).transactionCount), MAX_LENGTH))

                PrintLine(UNDERLINE)
                PrintLine(Common.TextUtils.LeftRightJustifyData("SALE", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).saleAmount, currencyExponent), MAX_LENGTH))

                If _totals(cardSchemeLoop).cashAmount > 0 Then
                  PrintLine(Common.TextUtils.LeftRightJustifyData("CASHBACK", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).cashAmount, currencyExponent), MAX_LENGTH))
                End If

                If _totals(cardSchemeLoop).gratuityAmount > 0 Then
                  PrintLine(Common.TextUtils.LeftRightJustifyData("GRATUITY", Common.TextUtils.Concatenate("-", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).gratuityAmount, currencyExponent)), MAX_LENGTH))
                End If

                If _totals(cardSchemeLoop).donationAmount > 0 Then
                  PrintLine(Common.TextUtils.LeftRightJustifyData("DONATION", Common.TextUtils.Concatenate("-", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).donationAmount, currencyExponent)), MAX_LENGTH))
                End If

                PrintLine(Common.TextUtils.LeftRightJustifyData("REFUND", Common.TextUtils.Concatenate("-", Common.CurrencyUtils.FormatAmount(_totals(cardSchemeLoop).refundAmount, currencyExponent)), MAX_LENGTH))

                PrintLine(UNDERLINE)
                SaleTotal = _totals(cardSchemeLoop).saleAmount + _totals(cardSchemeLoop).cashAmount + _totals(cardSchemeLoop).gratuityAmount + _totals(cardSchemeLoop).donationAmount - _totals(cardSchemeLoop).refundAmount
                PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL", Common.CurrencyUtils.FormatAmount(SaleTotal, currencyExponent), MAX_LENGTH))
                PrintLine(UNDERLINE)
                PrintLine("")

                TotalCount += _totals(cardSchemeLoop).transactionCount
              Next
            End If

            CalculateTotals(TotalSale, TotalRefund, TotalCash, TotalDonation, TotalGratuity)
            PrintLine("")
            PrintLine(UNDERLINE)
            PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL COUNT", TotalCount, MAX_LENGTH))
            PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL SALE", Common.CurrencyUtils.FormatAmount(TotalSale, currencyExponent), MAX_LENGTH))
            PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL REFUND", Common.TextUtils.Concatenate("-", Common.CurrencyUtils.FormatAmount(TotalRefund, currencyExponent)), MAX_LENGTH))
            PrintLine(UNDERLINE)
            ' The fuel grand total is sale + cashback + gratuity + donation - refund, as in the
            ' per-scheme TOTAL above.
            PrintLine(Common.TextUtils.LeftRightJustifyData("TOTAL", Common.CurrencyUtils.FormatAmount(TotalSale + TotalCash + TotalGratuity + TotalDonation - TotalRefund, currencyExponent), MAX_LENGTH))
            PrintLine(UNDERLINE)
            PrintLine("")
            PrintLine(Common.TextUtils.CentreText("END OF REPORT", MAX_LENGTH))
            PrintLine(UNDERLINE)
            PrintLine("")
          End If
        End If

        ' The report is closed before the input is deleted, and the deletion happens whatever the
        ' totals passes returned.
        _file.CloseFile(_outputFileHandle)
        ' The input path is rebuilt from reportLocation and the full reportName, the same path
        ' PopulateTotalsStructure reads.
        _file.DeleteFile(Common.FileSystem.ParsePath(reportLocation, Common.FileSystem.OS.Windows) & reportName)
        exitCode = 0
      End If
    End If

    Return exitCode
  End Function
  ''' <summary>
  ''' Reads the input CSV, skips its first line, and adds up amounts per scheme in _totals for
  ''' records in the requested category. It then appends a copy of the _totals elements to
  ''' _reconciliationTotals. Returns 0 when every record was read, and 1 when an argument is
  ''' Nothing, the file cannot be opened or a record is too short.
  ''' </summary>
  Private Function PopulateTotalsStructure(ByVal reportLocation As String, ByVal reportName As String, ByVal creditDebitReport As Boolean) As Integer
    Dim exitCode As Integer = 1
    Dim reportFileHandle As Integer = 0
    Dim recordDetail As String
    Dim fields() As String
    Dim fieldCount As Integer
    Dim cardSchemeIndex As Integer
    Dim firstLine As Boolean
    Dim badRecord As Boolean
    Dim creditDebitScheme As Boolean ' Calculate this and compare to creditDebitReport

    If (reportLocation Is Nothing) Or (reportName Is Nothing) Then
      Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, "Null value(s) passed", 0, _errorInfo, -1)
    Else
      Dim cs As PayRouter.CardScheme
      Dim csv As Common.CSVRecord

      recordDetail = ""
      fields = {}
      fieldCount = 0
      cardSchemeIndex = 0
      firstLine = True
      cs = New PayRouter.CardScheme
      ' Resetting the count starts a fresh pass. FindCardSchemeIndex searches only below this
      ' count, and new entries are written at this index, so older entries are replaced as new
      ' schemes appear.
      _cardSchemeCount = 0
      csv = New Common.CSVRecord

      ' Needs the _file object created in GenerateReport, so this method can only run during a
      ' report.
      reportFileHandle = _file.OpenFile(Common.TextUtils.Concatenate(Common.FileSystem.ParsePath(reportLocation, Common.FileSystem.OS.Windows), reportName), Common.FileSystem.OpenFileMode.Read)

      If reportFileHandle <= 0 Then
        Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Failed opening file [", Common.FileSystem.ParsePath(reportLocation, Common.FileSystem.OS.Windows), reportName), 0, _errorInfo, -1)
        ' Skips CloseFile because no handle was obtained; _cardSchemeCount is already 0, so a
        ' failed open leaves the pass empty and returns 1.
        GoTo endOfProc
      End If

      badRecord = False

      ' Reading stops at end of file or at the first short record. Amounts gathered before a short
      ' record are kept and still copied for reconciliation.
      Do While Not _file.IsEndOfFile(reportFileHandle) And Not badRecord
        recordDetail = ""
        _file.ReadLineFromFile(reportFileHandle, recordDetail)

        creditDebitScheme = False

        ' The first line is treated as a header and never parsed.
        If Not firstLine Then
          csv.BreakOutFields(fields, fieldCount, recordDetail)

          ' Index FLD_CARDSCHEME (6) must exist, so a record needs at least seven fields; a
          ' shorter record ends the pass with a failure.
          If (fieldCount <= FLD_CARDSCHEME) Then
            Common.ApplicationLog.Log(Common.ApplicationLog.LogFileSeverity.Error, Common.TextUtils.Concatenate("Invalid number of fields in report record [", recordDetail, "]"), 0, _errorInfo, -1)
            badRecord = True
          Else
            ' A scheme field longer than three characters that starts with "S:" in either case has
            ' the prefix removed and is flagged. For example, "s:ABC" becomes "ABC" and is
            ' flagged, while "S:A" stays unchanged because its length is exactly three.
            If (fields(FLD_CARDSCHEME).Length > 3) Then
              If (fields(FLD_CARDSCHEME).Substring(0, 2).ToUpper = "S:") Then
                fields(FLD_CARDSCHEME) = fields(FLD_CARDSCHEME).Substring(2)
                creditDebitScheme = True
              End If
            End If

            ' The credit/debit pass keeps unflagged schemes whose id is below 100. The fuel pass
            ' keeps flagged schemes and any scheme whose id is 100 to 199. So a flagged name
            ' reaches only the fuel pass, whatever its id, and an unflagged id of 200 or more
            ' reaches neither pass.
            If ((creditDebitReport And cs.GetCardSchemeIdFromSchemeName(fields(FLD_CARDSCHEME)) < 100 And creditDebitScheme = False) _
                Or (creditDebitReport = False And ((cs.GetCardSchemeIdFromSchemeName(fields(FLD_CARDSCHEME)) >= 100 And cs.GetCardSchemeIdFromSchemeName(fields(FLD_CARDSCHEME)) <= 199) Or creditDebitScheme = True))) Then
              ' The stripped name is the key, so "S:ABC" and "ABC" records share one entry when
              ' both pass the filter in the same pass.
              cardSchemeIndex = FindCardSchemeIndex(fields(FLD_CARDSCHEME))

              If cardSchemeIndex = -1 Then
                ' ReDim Preserve sizes the array to _cardSchemeCount + 1 elements, keeping the
                ' earlier entries and making room for the new one at the end.
                ReDim Preserve _totals(_cardSchemeCount)
                _totals(_cardSchemeCount) = New CARDSCHEMETOTALS
                _totals(_cardSchemeCount).cardScheme = fields(FLD_CARDSCHEME)

                ' The first record of a scheme sets up its entry. A type other than A, B or F
                ' leaves every amount at zero but still counts as one transaction below.
                Select Case fields(FLD_TRANSTYPE)
                  Case "A"
                    _totals(_cardSchemeCount).cashAmount = 0
                    _totals(_cardSchemeCount).saleAmount = Common.TextUtils.ConvertToInt(fields(FLD_SALEAMOUNT))
                    _totals(_cardSchemeCount).gratuityAmount = Common.TextUtils.ConvertToInt(fields(FLD_GRATUITYAMOUNT))

                    ' Donation is read only when index FLD_DONATIONAMOUNT exists, that is, when
                    ' the record has at least eight fields.
                    If fieldCount <= FLD_DONATIONAMOUNT Then
                      _totals(_cardSchemeCount).donationAmount = 0
                    Else
                      _totals(_cardSchemeCount).donationAmount = Common.TextUtils.ConvertToInt(fields(FLD_DONATIONAMOUNT))
                    End If

                    _totals(_cardSchemeCount).refundAmount = 0
                    _totals(_cardSchemeCount).SaleTransactionCount = 1
                  Case "B"
                    ' Salerec had cashback element
                    _totals(_cardSchemeCount).cashAmount = Common.TextUtils.ConvertToInt(fields(FLD_CASHAMOUNT))
                    _totals(_cardSchemeCount).saleAmount = Common.TextUtils.ConvertToInt(fields(FLD_SALEAMOUNT))
                    _totals(_cardSchemeCount).refundAmount = 0
                    _totals(_cardSchemeCount).cashbackTansactionCount = 1
                    _totals(_cardSchemeCount).SaleTransactionCount = 1
                  Case "F"
                    ' Refund record
                    _totals(_cardSchemeCount).cashAmount = 0
                    _totals(_cardSchemeCount).saleAmount = 0
                    ' The refund amount is taken from the sale amount field and stored as a
                    ' positive value.
                    _totals(_cardSchemeCount).refundAmount = Common.TextUtils.ConvertToInt(fields(FLD_SALEAMOUNT))
                    _totals(_cardSchemeCount).refundTransactionCount = 1
                End Select

                _totals(_cardSchemeCount).transactionCount = 1
                _cardSchemeCount += 1
              Else
                ' For an existing entry, amounts are added to the running totals using the same
                ' field rules as for a new one; unknown types only raise transactionCount.
                Select Case fields(FLD_TRANSTYPE)
                  Case "A"
                    _totals(cardSchemeIndex).saleAmount += Common.TextUtils.ConvertToInt(fields(FLD_SALEAMOUNT))

                    If fieldCount > FLD_DONATIONAMOUNT Then
                      _totals(cardSchemeIndex).donationAmount += Common.TextUtils.ConvertToInt(fields(FLD_DONATIONAMOUNT))
                    End If

                    _totals(cardSchemeIndex).gratuityAmount += Common.TextUtils.ConvertToInt(fields(FLD_GRATUITYAMOUNT))
                    _totals(cardSchemeIndex).SaleTransactionCount += 1
                  Case "B"
                    _totals(cardSchemeIndex).cashAmount += Common.TextUtils.ConvertToInt(fields(FLD_CASHAMOUNT))
                    _totals(cardSchemeIndex).saleAmount += Common.TextUtils.ConvertToInt(fields(FLD_SALEAMOUNT))
                    _totals(cardSchemeIndex).cashbackTansactionCount += 1
                    _totals(cardSchemeIndex).SaleTransactionCount += 1
                  Case "F"
                    ' Refund record
                    _totals(cardSchemeIndex).refundAmount += Common.TextUtils.ConvertToInt(fields(FLD_SALEAMOUNT))
                    _totals(cardSchemeIndex).refundTransactionCount += 1
                End Select

                ' Records A (sale 1000, gratuity 100), B (sale 500, cash 200) and F (sale field
                ' 300) for one scheme leave sale 1500, cash 200, gratuity 100 and refund 300. They
                ' also leave transactionCount 3, SaleTransactionCount 2, cashbackTansactionCount 1
                ' and refundTransactionCount 1.
                _totals(cardSchemeIndex).transactionCount += 1
              End If
            End If
          End If
        Else
          firstLine = False
        End If
      Loop

      ' Create second structure (reconciliation fields)

      If (_totals.Length > 0) And (_cardSchemeCount > 0) Then
        ' Copies each element of the _totals array in order, appending after any entries left by
        ' an earlier pass of the same report.
        For cardSchemeIndex = 0 To (_totals.Length - 1)
          ReDim Preserve _reconciliationTotals(_reconciliationCardSchemeCount)
          _reconciliationTotals(_reconciliationCardSchemeCount).cardScheme = _totals(cardSchemeIndex).cardScheme
          _reconciliationTotals(_reconciliationCardSchemeCount).saleAmount = _totals(cardSchemeIndex).saleAmount
          _reconciliationTotals(_reconciliationCardSchemeCount).refundAmount = _totals(cardSchemeIndex).refundAmount
          _reconciliationTotals(_reconciliationCardSchemeCount).cashAmount = _totals(cardSchemeIndex).cashAmount
          _reconciliationTotals(_reconciliationCardSchemeCount).gratuityAmount = _totals(cardSchemeIndex).gratuityAmount
          _reconciliationTotals(_reconciliationCardSchemeCount).donationAmount = _totals(cardSchemeIndex).donationAmount
          _reconciliationTotals(_reconciliationCardSchemeCount).transactionCount = _totals(cardSchemeIndex).transactionCount
          _reconciliationTotals(_reconciliationCardSchemeCount).SaleTransactionCount = _totals(cardSchemeIndex).SaleTransactionCount
          _reconciliationTotals(_reconciliationCardSchemeCount).cashbackTansactionCount = _totals(cardSchemeIndex).cashbackTansactionCount
          _reconciliationTotals(_reconciliationCardSchemeCount).refundTransactionCount = _totals(cardSchemeIndex).refundTransactionCount
          _reconciliationCardSchemeCount += 1
        Next
      End If

      _file.CloseFile(reportFileHandle)

      ' A short record leaves exitCode at 1, even though the file was closed and the totals were
      ' copied.
      If Not badRecord Then
        exitCode = 0
      End If
    End If

endOfProc:

    Return exitCode
  End Function
  ''' <summary>
  ''' Returns a copy made by GetCopy, or a new ErrorInfo when none is held, so callers never receive
  ''' Nothing.
  ''' </summary>
  Public ReadOnly Property ErrorInformation() As Common.ErrorInfo
    Get
      If (_errorInfo Is Nothing) Then
        Return New Common.ErrorInfo
      End If

      Return _errorInfo.GetCopy
    End Get
  End Property
  Public ReadOnly Property ReportFile() As String
    Get
      Return _reportFile
    End Get
  End Property
  ''' <summary>
  ''' The buffer is created only in the constructor and never cleared, so lines from successive
  ''' GenerateReport calls on one instance accumulate.
  ''' </summary>
  Public ReadOnly Property ReportAsString() As String
    Get
      Return _reportAsString.ToString
    End Get
  End Property
  ''' <summary>
  ''' Counts reconciliation entries across both passes, not the schemes of the last pass. Valid
  ''' indices for the Get* accessors run from 0 to this value minus one.
  ''' </summary>
  Public ReadOnly Property CardSchemeCount() As Integer
    Get
      Return _reconciliationCardSchemeCount
    End Get
  End Property
  ''' <summary>
  ''' Indexes the array directly, so an index out of range throws IndexOutOfRangeException.
  ''' </summary>
  Public Function GetCardScheme(ByVal cardSchemeIndex As Integer) As String
    Return _reconciliationTotals(cardSchemeIndex).cardScheme
  End Function
  ''' <summary>
  ''' The reconciliation sale amount includes gratuity and donation but not cashback, which
  ''' GetCashbackAmount reports separately. For sale 1500, gratuity 100 and donation 0, it returns
  ''' 1600.
  ''' </summary>
  Public Function GetSaleAmount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).saleAmount + _reconciliationTotals(cardSchemeIndex).gratuityAmount + _reconciliationTotals(cardSchemeIndex).donationAmount
  End Function
  Public Function GetSaleTransactionCount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).SaleTransactionCount
  End Function
  Public Function GetCashbackAmount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).cashAmount
  End Function
  Public Function GetCashbackTransactionCount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).cashbackTansactionCount
  End Function
  ''' <summary>
  ''' Total of the sale amount fields of F records, returned as a positive number.
  ''' </summary>
  Public Function GetRefundAmount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).refundAmount
  End Function
  Public Function GetRefundTransactionCount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).refundTransactionCount
  End Function
  ''' <summary>
  ''' Counts every included record for the scheme, including types other than A, B and F, so it can
  ''' exceed the sale count plus the refund count.
  ''' </summary>
  Public Function GetransactionCount(ByVal cardSchemeIndex As Integer) As Integer
    Return _reconciliationTotals(cardSchemeIndex).transactionCount
  End Function
End Class
