' Builds the four HTML fragments of a card payment receipt for either the merchant or the customer
' copy: header, card details, amounts and trailer. Each Build method first clears its ByRef
' section string. If the till or transaction object is Nothing it logs and returns 1; otherwise it
' fills section and returns 0. BuildHeaderSection opens an outer and an inner table, the card and
' amount sections add rows only, and BuildTrailorSection closes both tables, so the fragments
' render correctly only when joined with the header first and the trailer last. The merchantCopy
' flag picks which ReceiptRules from transactionInfo.GetReceiptRules control masking and the
' optional lines.
Imports System.Text
Imports Zenvito.Library.Common
Imports Zenvito.Library.Common.ApplicationLog
Imports Zenvito.Library.Common.ApplicationLog.LogFileSeverity
Imports Zenvito.Library.Common.ObscureData
Imports Zenvito.Library.Localisation
Imports Zenvito.Library.Localisation.LocalisationLibrary
Imports Zenvito.Library.Common.CurrencyUtils

''' <summary>
''' Declared Friend, so code outside this assembly reaches it only through IReceipt. The layout
''' fields and EMV dump settings below are the only state shared between its methods.
''' </summary>
Friend Class HtmlReceipt
    Implements IReceipt

#Region " DATA "

    ''' <summary>
    ''' Passed to every ApplicationLog.Log call made on a Nothing argument, and read by
    ''' ErrorInformation, which substitutes a fresh ErrorInfo while this is still Nothing.
    ''' </summary>
    Private _errorInfo As ErrorInfo

    ' These values used to define how the receipt is drawn
    ' Setting those values affects how the receipt looks
    Private ReceiptMaximumLineLength As Integer = 40
    Private ReceiptPixelsPerCharacter As Integer = 10

    ' EMV data bitmap and dump flag
    Private _dumpEmvData As Boolean = False
    ''' <summary>
    ''' This is an OR of BM_EMV_* flags read by DumpEmvData. That method runs only for chip entry
    ''' and only when _dumpEmvData is True, and it prints one labelled row for each set bit.
    ''' </summary>
    Private _emvDataBitmap As Integer = 0

    ' Merchant copy signature and card obscoring requirements
    Private _refundSignatureCustomerReceipt As Boolean = False
    Private _obscurePanMerchantCopy As Boolean = True

#End Region

#Region " CONSTANTS "

    ''' <summary>
    ''' Compared as an exact string with EmvApplicationIdentifier when choosing the contactless AID
    ''' row. A match prints the application identifier even when EmvDfName is longer.
    ''' </summary>
    Private Const PRNMSG_VISAAID As String = "A0000000031010"

    ' EMV data bitmaps
    Private Const BM_EMV_APPLABEL As Integer = &H1
    ''' <summary>
    ''' Each flag is a separate power of two, so any set of them combines into one Integer by OR.
    ''' The highest one used, BM_EMV_APPID at &amp;H400000, is bit 22, well inside Integer range.
    ''' </summary>
    Private Const BM_EMV_PREFAPPLABEL As Integer = &H2
    Private Const BM_EMV_CRYPTOGRAM As Integer = &H4
    Private Const BM_EMV_TVR As Integer = &H8
    Private Const BM_EMV_RESPONSECODE As Integer = &H10
    Private Const BM_EMV_CRYPTOAMOUNT As Integer = &H20
    Private Const BM_EMV_CRYPTOTYPE As Integer = &H40
    Private Const BM_EMV_TERMTRANSDATE As Integer = &H80
    Private Const BM_EMV_UNPREDNUMBER As Integer = &H100
    Private Const BM_EMV_IAD As Integer = &H200
    Private Const BM_EMV_AUC As Integer = &H400
    Private Const BM_EMV_CID As Integer = &H800
    Private Const BM_EMV_CVMR As Integer = &H1000
    Private Const BM_EMV_APPVERSION As Integer = &H2000
    Private Const BM_EMV_TSI As Integer = &H4000
    Private Const BM_EMV_TERMTYPE As Integer = &H8000
    Private Const BM_EMV_TERMCAPS As Integer = &H10000
    Private Const BM_EMV_IACDENIAL As Integer = &H20000
    Private Const BM_EMV_IACONLINE As Integer = &H40000
    Private Const BM_EMV_IACDEFAULT As Integer = &H80000
    Private Const BM_EMV_DFNAME As Integer = &H100000
    Private Const BM_EMV_PANSEQNO As Integer = &H200000
    Private Const BM_EMV_APPID As Integer = &H400000

#End Region

    ''' <summary>
    ''' Keeps nothing. BuildHeaderSection takes its date from TransactionDate or from the clock.
    ''' </summary>
    Public Sub SetReceiptDate(ByVal receiptDate As DateTime) Implements IReceipt.SetReceiptDate

    End Sub

    ''' <summary>
    ''' Leaves ReceiptMaximumLineLength and ReceiptPixelsPerCharacter unchanged, so the table width
    ''' stays at 400 whatever is passed.
    ''' </summary>
    Public Sub SetPrintWidth(ByVal printWidth As Integer) Implements IReceipt.SetPrintWidth

    End Sub
#Region " PUBLIC FUNCTIONS "

    '*** Merchant header *********************************************************
    ' The merchant header section is printed first on the physical receipt.
    ' It may contain MID and TID numbers, address, and any other static data about.
    ' the place the transaction was taken.
    ' This data is not obtained from the terminal link, but is read from the configuration file
    '
    '*****************************************************************************
    ' Format ....
    ' <CRLF>MID: 983934874     USR:0001<CRLF> 
    ' if supported: <CRLF>13/03/08  REF:-00204608<CRLF>
    ' <CRLF> PLEASE KEEP THIS FOR YOUR RECORDS<CRLF>

    Public Function BuildHeaderSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildHeaderSection

        ' Returns 0 with section holding the header rows, or 1 with section empty. The output
        ' opens two nested tables, 400 pixels wide, that remain open; the matching closing
        ' elements come from BuildTrailorSection. After the merchant name, address and phone
        ' lines, the rows use three cells: MID, TID and USR, then a keep-for-records banner, then
        ' date, reference and time.
        Const SUCCESS As Integer = 0
        Const FAILURE As Integer = 1

        ' Initialise
        BuildHeaderSection = FAILURE
        ' Cleared before the null check, so a failed call leaves section empty rather than holding
        ' text from an earlier call.
        section = ""

        ' Check data provided
        If tillInformation Is Nothing Or transactionInfo Is Nothing Then
            ' Both operands of this Or are reference comparisons, so evaluating both sides cannot
            ' throw. FAILURE is already set, so the early exit returns 1.
            ApplicationLog.Log(LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Add section data...
        Dim headerSection As New StringBuilder("")
        ' The clock is the fallback. dateString is replaced below only when TransactionDate has
        ' exactly 8 characters, and timeString only when TransactionTime has exactly 6.
        Dim receiptTime As DateTime = DateTime.Now
        Dim dateString As String = receiptTime.ToString("dd/MM/yy")
        ' The colon in this format string is the culture's time separator, so the fallback time
        ' can print with a different character under some cultures.
        Dim timeString As String = receiptTime.ToString("HH:mm:ss")

        headerSection.Append("<table align=center cellspacing = 0 cellpadding = 0 border=1 width=")
        ' 40 × 10 = 400, written as the width of this bordered outer table and again for the inner
        ' table below.
        headerSection.Append(CStr(ReceiptMaximumLineLength * ReceiptPixelsPerCharacter))
        headerSection.Append(">")
        ' AsciiCharacter.LfCr only separates lines of the HTML source. Visible line breaks on the
        ' receipt come from table rows and explicit line-break elements.
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr><td>")
        headerSection.Append("<table align=left cellspacing = 0 cellpadding = 0 border=0 width=")
        headerSection.Append(CStr(ReceiptMaximumLineLength * ReceiptPixelsPerCharacter))
        headerSection.Append(">")
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr><td align=left class=receipt colspan=3><BR></td></tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        ' Each optional merchant line is written only when it is non-empty. Length is read
        ' directly on these TillInformation properties, so none of them may be Nothing.
        If tillInformation.MerchantName.Length > 0 Then
            headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;")
            headerSection.Append(tillInformation.MerchantName)
            headerSection.Append("</td></tr>")
            headerSection.Append(AsciiCharacter.LfCr)
        End If

        If tillInformation.Address1.Length > 0 Then
            headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;")
            headerSection.Append(tillInformation.Address1)
            headerSection.Append("</td></tr>")
            headerSection.Append(AsciiCharacter.LfCr)
        End If

        If tillInformation.Address2.Length > 0 Then
            headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;")
            headerSection.Append(tillInformation.Address2)
            headerSection.Append("</td></tr>")
            headerSection.Append(AsciiCharacter.LfCr)
        End If

        If tillInformation.Address3.Length > 0 Then
            headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;")
            headerSection.Append(tillInformation.Address3)
            headerSection.Append("</td></tr>")
            headerSection.Append(AsciiCharacter.LfCr)
        End If

        If tillInformation.Address4.Length > 0 Then
            headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;")
            headerSection.Append(tillInformation.Address4)
            headerSection.Append("</td></tr>")
            headerSection.Append(AsciiCharacter.LfCr)
        End If

        If tillInformation.PhoneNumber.Length > 0 Then
            headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;")
            headerSection.Append(tillInformation.PhoneNumber)
            headerSection.Append("</td></tr>")
            headerSection.Append(AsciiCharacter.LfCr)
        End If

        headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;<br></td></tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr>")

        If merchantCopy = False Then

            ' On the customer copy the MID goes through ObscurePortionOfString with arguments 0
            ' and 4, while the merchant copy prints it unchanged. The TID below follows the same
            ' split.
            headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;MID:&nbsp;", ObscurePortionOfString(transactionInfo.MerchantNumber, 0, 4), "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        Else

            headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;MID:&nbsp;", transactionInfo.MerchantNumber, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If

        headerSection.Append(AsciiCharacter.LfCr)

        If merchantCopy = False Then

            headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;TID:&nbsp;", ObscurePortionOfString(transactionInfo.TerminalId, 0, 4), "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        Else

            headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;TID:&nbsp;", transactionInfo.TerminalId, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If

        headerSection.Append(AsciiCharacter.LfCr)

        If tillInformation.OperatorId.Length > 0 Then

            headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;USR:&nbsp;", tillInformation.OperatorId, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        Else
            ' With no operator ID, an empty cell is still written so the row keeps the three cells
            ' that the colspan=3 rows around it expect.
            headerSection.Append("<td align=left class=receipt colspan=1></td>")
        End If

        headerSection.Append("</tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;<br></td></tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        ' Non-breaking spaces between the words keep the banner on one line inside the 400-pixel
        ' table.
        headerSection.Append("<tr><td align=center class=receipt colspan=3><b>&nbsp;PLEASE&nbsp;KEEP&nbsp;THIS&nbsp;FOR&nbsp;YOUR&nbsp;RECORDS</b></td></tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;<br></td></tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr>")

        ' TransactionDate is used only when it is exactly 8 characters. Characters 6-7, 4-5
        ' and 2-3 are joined with "/", so "20080313" prints "13/03/08". Any other
        ' length keeps the clock date, which uses the current culture's date separator for
        ' "/".
        If transactionInfo.TransactionDate.Length = 8 Then
            dateString = TextUtils.Concatenate(transactionInfo.TransactionDate.Substring(6, 2), "/", transactionInfo.TransactionDate.Substring(4, 2), "/", transactionInfo.TransactionDate.Substring(2, 2), "", "", "", "", "", "", "", "", "", "")
        End If
        headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;", dateString, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        headerSection.Append(AsciiCharacter.LfCr)
        ' The middle cell of the three-cell date row: date on the left, this reference in the
        ' middle and time on the right. The reference is passed through CStr before it is joined.
        headerSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;", "REF NO: ", CStr(transactionInfo.TransactionReference), "</td>", "", "", "", "", "", "", "", "", "", "", ""))
        headerSection.Append(AsciiCharacter.LfCr)
        ' A 6-character TransactionTime is read as hour, minute and second pairs, so "143005"
        ' prints "14:30:05". Any other length keeps the clock time captured above.
        If transactionInfo.TransactionTime.Length = 6 Then
            timeString = TextUtils.Concatenate(transactionInfo.TransactionTime.Substring(0, 2), ":", transactionInfo.TransactionTime.Substring(2, 2), ":", transactionInfo.TransactionTime.Substring(4, 2), "", "", "", "", "", "", "", "", "", "")
        End If
        headerSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=1>&nbsp;", timeString, "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("</tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        headerSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;<br></td></tr>")
        headerSection.Append(AsciiCharacter.LfCr)

        ' Add to the section data passed in...
        section = headerSection.ToString

        ' Success
        BuildHeaderSection = SUCCESS
    End Function

    ''' <summary>
    ''' Writes rows for the card name, the AID and cryptogram lines (chip and contactless only), the
    ''' transaction type, the card number with expiry, the start date and issue number, and any
    ''' reference texts. Returns 0 with section set, or 1 with section empty when either argument is
    ''' Nothing. It writes no table opening or closing, so its output must sit inside the tables
    ''' opened by BuildHeaderSection.
    ''' </summary>
    Public Function BuildCardDetailsSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildCardDetailsSection

        Const SUCCESS As Integer = 0
        Const FAILURE As Integer = 1

        ' Initialise
        BuildCardDetailsSection = FAILURE
        section = ""

        ' Check data provided
        If tillInformation Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Define/format fields
        Dim cardNumber As String = ""
        '
        ' Format the receipt rules
        Dim merchantReceiptRules As ReceiptRules
        Dim customerReceiptRules As ReceiptRules
        ' Both rule sets are fetched up front and later blocks choose between them with
        ' merchantCopy. GetReceiptRules(True) gives the merchant rules and False gives the
        ' customer rules.
        merchantReceiptRules = transactionInfo.GetReceiptRules(True)
        customerReceiptRules = transactionInfo.GetReceiptRules(False)
        Dim cardDetailsSection As New StringBuilder("")
        Dim expiryDateReceiptRule As Boolean = transactionInfo.GetReceiptRules(merchantCopy).PrintExpiryDate
        Dim startDateReceiptRule As Boolean = transactionInfo.GetReceiptRules(merchantCopy).PrintStartDate
        Dim issueNumberReceiptRule As Boolean = transactionInfo.GetReceiptRules(merchantCopy).PrintIssueNumber
        '
        ' Define/format fields
        '
        Dim cardName As String
        ' Both start empty and in the chip branch are first assigned only at the cryptogram step.
        ' panSeqNum collects the localised PAN sequence text for whichever branch runs.
        Dim applicationId As String = ""
        Dim applicationLabel As String = ""
        Dim panSeqNum As String = ""
        '
        ' Transaction on a chip card
        '
        If transactionInfo.DataEntry = TransactionInfo.DataEntryType.Chipped Then
            '
            ' Set the application name (max 16 chars) from the preferred application label data element.
            ' If that's not available, from the present preferred name.
            '
            If transactionInfo.EmvPreferredApplicationLabel.Length > 0 Then
                ' For chip cards the name comes from the preferred application label, then the
                ' application label, then the stored card name. If the chosen name differs from
                ' CardName (a case-sensitive comparison), one bold row shows both: CardName
                ' "Debit" with preferred label "My Debit" prints "DEBIT (My Debit)". If they are
                ' equal, only the upper-cased CardName is printed.
                cardName = transactionInfo.EmvPreferredApplicationLabel
                '
                ' If that's not available, from the present card name if available.
                '
            ElseIf transactionInfo.EmvApplicationLabel.Length > 0 Then
                cardName = transactionInfo.EmvApplicationLabel
            Else
                cardName = transactionInfo.CardName
            End If
            '
            ' If the application name we've decided on is not the same as the present
            ' card name, then print both.
            '
            If transactionInfo.CardName <> cardName Then
                '
                ' Print card name as present card name (application label) - if one is available
                '
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate(transactionInfo.CardName.ToUpper, "&nbsp;", "(", cardName, ")"), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            Else
                '
                ' Else, just print one instance of the card name on its own
                '
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", transactionInfo.CardName.ToUpper, "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If
            '
            ' Transaction on a contactless card
            '
        ElseIf transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped Then
            '
            ' Set the application name (max 16 chars) from the preferred application label data element.
            ' If that's not available, from the present preferred name.
            '
            If transactionInfo.EmvPreferredApplicationLabel.Length > 0 Then
                ' Contactless uses the same order of choice. The first row, however, is CardName
                ' as stored (not upper-cased) followed by CONTACTLESS. The chosen label goes on a
                ' second row only when it differs from CardName ignoring case: label "DEBIT" with
                ' CardName "Debit" gives one row, while "My Debit" adds a second.
                cardName = transactionInfo.EmvPreferredApplicationLabel
                '
                ' If that's not available, from the present card name if available.
                '
            ElseIf transactionInfo.EmvApplicationLabel.Length > 0 Then
                cardName = transactionInfo.EmvApplicationLabel
            Else
                cardName = transactionInfo.CardName
            End If
            '
            ' Print card name as present card name (application label)
            '
            cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", transactionInfo.CardName, "&nbsp;CONTACTLESS</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            '
            ' If the preferred application name is not the same as the present
            ' card name, then print both.
            '
            If cardName.Length > 0 AndAlso cardName.ToUpper <> transactionInfo.CardName.ToUpper Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", cardName, "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If
            '
            ' Transaction on any other card
            '
        Else
            ' Keyed, swiped and any other entry type print only the upper-cased CardName.
            cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", transactionInfo.CardName.ToUpper, "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        cardDetailsSection.Append(AsciiCharacter.LfCr)

        ' Chip entry writes the AID row when one is present and then prepares the PAN sequence
        ' text. At this point applicationId and applicationLabel are still empty, so of the three
        ' alternatives below only the panSeqNum row can be written.
        If transactionInfo.DataEntry = TransactionInfo.DataEntryType.Chipped Then
            ' AID line to be printed if the AID information is available.
            ' ------------------------------------------------------------
            If transactionInfo.EmvApplicationIdentifier.Length > 0 Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTAID), transactionInfo.EmvApplicationIdentifier), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If
            If transactionInfo.EmvPanSequenceNumber.Length > 0 Then
                ' The localised PRTCPSEQN prefix is joined straight onto the number with no
                ' separator. The other localised prefixes in this method are joined the same way.
                panSeqNum = TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTCPSEQN), transactionInfo.EmvPanSequenceNumber)
            End If
            ' Print the application id, label and PAN sequence number line if any of them is available.
            ' -------------------------------------------------------------------------------
            If applicationId <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(applicationId, "&nbsp;", applicationLabel, "&nbsp;", panSeqNum), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            ElseIf applicationLabel <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(applicationLabel, "&nbsp;", panSeqNum), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            ElseIf panSeqNum <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", panSeqNum, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If
            ' Both are reset before the cryptogram row is built, so nothing from the PAN sequence
            ' choice above carries into it.
            applicationId = ""
            applicationLabel = ""
            If transactionInfo.EmvTransactionCryptogram.Length > 0 Then
                ' A non-empty cryptogram is labelled with the localised PRTARQC text, unless the
                ' state is Declined, in which case PRTTC is used. With no cryptogram applicationId
                ' stays empty, and the else branch below writes a row with an empty cell.
                If transactionInfo.CurrentTransactionState <> TransactionInfo.TransactionState.Declined Then
                    applicationId = TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTARQC), transactionInfo.EmvTransactionCryptogram)
                Else
                    applicationId = TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTTC), transactionInfo.EmvTransactionCryptogram)
                End If
            End If

            If applicationId <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(applicationId, "&nbsp;", applicationLabel), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            Else
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", applicationLabel, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If
            ' The diagnostic dump sits inside the chip branch after the cryptogram row, so it
            ' appears only for chip entry and only when _dumpEmvData is True. Which fields it
            ' prints depends on _emvDataBitmap.
            If _dumpEmvData Then
                DumpEmvData(transactionInfo, cardDetailsSection)
            End If

            'Data entry Tapped
        ElseIf transactionInfo.DataEntry = TransactionInfo.DataEntryType.Tapped Then
            'If any AID information is available, print that with PAN sequence if any
            If (transactionInfo.EmvApplicationIdentifier.Length > 0 AndAlso transactionInfo.EmvApplicationIdentifier.Length >= transactionInfo.EmvDfName.Length) Or (transactionInfo.EmvApplicationIdentifier = PRNMSG_VISAAID) Then
                ' For contactless entry, EmvApplicationIdentifier is printed when it is non-empty
                ' and at least as long as EmvDfName, or when it equals PRNMSG_VISAAID; otherwise
                ' EmvDfName is printed if present. With a 14-character identifier and a
                ' 16-character DF name, the DF name is printed unless the identifier matches that
                ' constant. If both are empty, no AID row is written.
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTAID), transactionInfo.EmvApplicationIdentifier), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            ElseIf transactionInfo.EmvDfName.Length > 0 Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTAID), transactionInfo.EmvDfName), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If

            If transactionInfo.EmvPanSequenceNumber.Length > 0 Then
                panSeqNum = TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTCPSEQN), transactionInfo.EmvPanSequenceNumber)
            End If

            ' In the contactless branch applicationId and applicationLabel keep their empty
            ' starting values, so only the panSeqNum row can appear here.
            If applicationId <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(applicationId, "&nbsp;", applicationLabel, "&nbsp;", panSeqNum), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            ElseIf applicationLabel <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", TextUtils.Concatenate(applicationLabel, "&nbsp;", panSeqNum), "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            ElseIf panSeqNum <> "" Then
                cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", panSeqNum, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            End If
        End If

        '
        ' Format the transaction type
        '
        cardDetailsSection.Append("<tr><tr><td align=left class=receipt colspan=3><b>&nbsp;")
        ' Each listed type appends " (CANCELLED)" to its label when the state is Cancelled. Any
        ' type without text here, SaleWithCash included, leaves the bold cell empty.
        Select Case transactionInfo.TransType
            Case TransactionInfo.TransactionType.CashAdvance
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("CASH ADVANCE (CANCELLED)")
                Else
                    cardDetailsSection.Append("CASH ADVANCE")
                End If
            Case TransactionInfo.TransactionType.FinalRefund
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("FINAL REFUND (CANCELLED)")
                Else
                    cardDetailsSection.Append("FINAL REFUND")
                End If
            Case TransactionInfo.TransactionType.FinalSale
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("FINAL SALE (CANCELLED)")
                Else
                    cardDetailsSection.Append("FINAL SALE")
                End If
            Case TransactionInfo.TransactionType.PreauthRefund
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("PREAUTH REFUND (CANCELLED)")
                Else
                    cardDetailsSection.Append("PREAUTH REFUND")
                End If
            Case TransactionInfo.TransactionType.PreauthSale
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("PREAUTH (CANCELLED)")
                Else
                    cardDetailsSection.Append("PREAUTH")
                End If
            Case TransactionInfo.TransactionType.Refund
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("REFUND (CANCELLED)")
                Else
                    cardDetailsSection.Append("REFUND")
                End If
            Case TransactionInfo.TransactionType.Sale
                If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
                    cardDetailsSection.Append("SALE (CANCELLED)")
                Else
                    cardDetailsSection.Append("SALE")
                End If
            Case TransactionInfo.TransactionType.SaleWithCash
        End Select
        cardDetailsSection.Append("</b></td></tr>")

        cardDetailsSection.Append(AsciiCharacter.LfCr)

        '
        ' Go print the card number, expiry date and ticket number if required
        '
        cardDetailsSection.Append("<tr>")
        cardDetailsSection.Append(AsciiCharacter.LfCr)
        '
        ' Is printing of obscured pans required
        '
        If merchantCopy = False Then
            '
            ' Customer copy
            '
            If customerReceiptRules.ObscureDigits = True Then
                ' With masking enabled on the customer copy, the card number goes through
                ' ObscureCardNumber with the customer rules' ObscureDigitCount, then through
                ' InsertSpaceCharacters with 4. A Nothing or empty card number leaves cardNumber
                ' empty, so the cell is still written but holds no digits.
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    cardNumber = TextUtils.InsertSpaceCharacters(ObscureCardNumber(transactionInfo.CardNumber, customerReceiptRules.ObscureDigitCount), 4)
                End If
            Else
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    cardNumber = TextUtils.InsertSpaceCharacters(transactionInfo.CardNumber, 4)
                End If
            End If
        Else
            '
            ' Merchant copy
            '
            If merchantReceiptRules.ObscureDigits = True Then
                ' The merchant copy repeats the same logic with the merchant rules, so the two
                ' copies can mask different digit counts, or one can mask while the other does
                ' not.
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    cardNumber = TextUtils.InsertSpaceCharacters(ObscureCardNumber(transactionInfo.CardNumber, merchantReceiptRules.ObscureDigitCount), 4)
                End If
            Else
                If Not String.IsNullOrEmpty(transactionInfo.CardNumber) Then
                    cardNumber = TextUtils.InsertSpaceCharacters(transactionInfo.CardNumber, 4)
                End If
            End If
        End If

        ' The card number spans two columns, leaving the third for the expiry cell when one is
        ' printed.
        cardDetailsSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=2>&nbsp;", cardNumber, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        cardDetailsSection.Append(AsciiCharacter.LfCr)

        '
        ' Go print expiry date if required
        '
        If ((merchantCopy = False And customerReceiptRules.PrintExpiryDate = True) Or (merchantCopy = True And merchantReceiptRules.PrintExpiryDate = True)) And transactionInfo.ExpiryDate.Length > 0 Then
            ' The expiry is printed only when this copy's rules allow it and ExpiryDate is
            ' non-empty. It is printed exactly as stored, with no reformatting.
            cardDetailsSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=1>&nbsp;", transactionInfo.ExpiryDate, "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        cardDetailsSection.Append("</tr>")
        cardDetailsSection.Append(AsciiCharacter.LfCr)
        '
        ' Go and print start date
        '
        cardDetailsSection.Append("<tr>")
        cardDetailsSection.Append(AsciiCharacter.LfCr)
        '
        ' Is printing of start Date required
        '
        If ((merchantCopy = False And customerReceiptRules.PrintStartDate = True) Or (merchantCopy = True And merchantReceiptRules.PrintStartDate = True)) And transactionInfo.StartDate.Length > 0 Then
            ' The start date and issue number share one row, each behind its own rule and
            ' non-empty check. If neither qualifies, an empty row is still written.
            cardDetailsSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;", TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTSD), transactionInfo.StartDate), "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        '
        ' Go and print issue number
        '
        If ((merchantCopy = False And customerReceiptRules.PrintIssueNumber = True) Or (merchantCopy = True And merchantReceiptRules.PrintIssueNumber = True)) And transactionInfo.IssueNumber.Length > 0 Then
            cardDetailsSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;", TextUtils.Concatenate(GetLocalisedString(MessageStrings.PRTIN), transactionInfo.IssueNumber), "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        cardDetailsSection.Append("</tr>")
        cardDetailsSection.Append(AsciiCharacter.LfCr)

        '
        ' Go print any reference text if there is any
        '
        If transactionInfo.ReferenceText1.Length > 0 Or transactionInfo.ReferenceText2.Length > 0 Or transactionInfo.ReferenceText3.Length > 0 Or transactionInfo.ReferenceText4.Length > 0 Or transactionInfo.MerchantReferenceNumber.Length > 0 Then

            ' The spacer rows before and after the reference block are written only when at least
            ' one of the four reference texts or the merchant reference number is non-empty.
            cardDetailsSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;<br></td></tr>")
            cardDetailsSection.Append(AsciiCharacter.LfCr)

            If transactionInfo.ReferenceText1.Length > 0 Then
                ' When the till has no label configured, the fixed wording REF 1 to REF 4 is used.
                ' Otherwise the till's label is printed, followed by a colon, before the text.
                If tillInformation.ReferenceText1Label.Length = 0 Then
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;REF&nbsp;1:&nbsp;", transactionInfo.ReferenceText1, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
                Else
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", tillInformation.ReferenceText1Label, ":&nbsp;", transactionInfo.ReferenceText1, "</td></tr>", "", "", "", "", "", "", "", "", "", ""))
                End If
                cardDetailsSection.Append(AsciiCharacter.LfCr)
            End If
            If transactionInfo.ReferenceText2.Length > 0 Then
                If tillInformation.ReferenceText2Label.Length = 0 Then
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;REF&nbsp;2:&nbsp;", transactionInfo.ReferenceText2, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
                Else
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", tillInformation.ReferenceText2Label, ":&nbsp;", transactionInfo.ReferenceText2, "</td></tr>", "", "", "", "", "", "", "", "", "", ""))
                End If
                cardDetailsSection.Append(AsciiCharacter.LfCr)
            End If
            If transactionInfo.ReferenceText3.Length > 0 Then
                If tillInformation.ReferenceText3Label.Length = 0 Then
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;REF&nbsp;3:&nbsp;", transactionInfo.ReferenceText3, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
                Else
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", tillInformation.ReferenceText3Label, ":&nbsp;", transactionInfo.ReferenceText3, "</td></tr>", "", "", "", "", "", "", "", "", "", ""))
                End If
                cardDetailsSection.Append(AsciiCharacter.LfCr)
            End If
            If transactionInfo.ReferenceText4.Length > 0 Then
                If tillInformation.ReferenceText4Label.Length = 0 Then
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;REF&nbsp;4:&nbsp;", transactionInfo.ReferenceText4, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
                Else
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", tillInformation.ReferenceText4Label, ":&nbsp;", transactionInfo.ReferenceText4, "</td></tr>", "", "", "", "", "", "", "", "", "", ""))
                End If
                cardDetailsSection.Append(AsciiCharacter.LfCr)
            End If

            If transactionInfo.MerchantReferenceNumber.Length > 0 Then
                ' The merchant reference number follows the same pattern and falls back to RRN
                ' when RRNLabel is empty.
                If tillInformation.RRNLabel.Length = 0 Then
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;RRN:&nbsp;", transactionInfo.MerchantReferenceNumber, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
                Else
                    cardDetailsSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;", tillInformation.RRNLabel, ":&nbsp;", transactionInfo.MerchantReferenceNumber, "</td></tr>", "", "", "", "", "", "", "", "", "", ""))
                End If
                cardDetailsSection.Append(AsciiCharacter.LfCr)
            End If

            cardDetailsSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;<br></td></tr>")
            cardDetailsSection.Append(AsciiCharacter.LfCr)
        End If

        ' Add to the section data passed in...
        section = cardDetailsSection.ToString

        ' Success
        Return SUCCESS
    End Function
    ''' <summary>
    ''' Appends one bold, labelled row for each BM_EMV_* bit set in _emvDataBitmap, printing the
    ''' transactionInfo values as stored. The rows come in a fixed order that differs from bit
    ''' order: APPID is first, and CryptoType comes before CryptoAmt. A zero bitmap writes only the
    ''' two line breaks. On a Nothing argument it logs and appends nothing.
    ''' </summary>
    Private Sub DumpEmvData(ByRef transactionInfo As TransactionInfo, ByRef buffer As StringBuilder)

        ' Check data provided
        If transactionInfo Is Nothing Or buffer Is Nothing Then
            ApplicationLog.Log(LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Sub

        End If
        buffer.Append(AsciiCharacter.LfCr)
        ' Each test masks a single bit. With _emvDataBitmap = &H400004, only the APPID row and the
        ' TransCryptoGram row are printed.
        If (_emvDataBitmap And BM_EMV_APPID) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("APPID:", transactionInfo.EmvApplicationIdentifier), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_APPLABEL) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("AppLabel:", transactionInfo.EmvApplicationLabel), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_PREFAPPLABEL) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("PrefAppLabel:", transactionInfo.EmvPreferredApplicationLabel), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_CRYPTOGRAM) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("TransCryptoGram:", transactionInfo.EmvTransactionCryptogram), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_TVR) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("Tvr:", transactionInfo.EmvTvr), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_RESPONSECODE) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("ResponseCode:", transactionInfo.EmvResponseCode), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_CRYPTOTYPE) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("CryptoType:", transactionInfo.EmvTransactionType), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_CRYPTOAMOUNT) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("CryptoAmt:", transactionInfo.EmvCryptogramAmount), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_TERMTRANSDATE) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("TermTransDate:", transactionInfo.EmvTerminalTransactionDate), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_UNPREDNUMBER) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("UnpredictableNo:", transactionInfo.EmvUnpredictableNumber), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_IAD) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("Iad:", transactionInfo.EmvIad), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_AUC) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("Auc:", transactionInfo.EmvAuc), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_CID) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("Cid:", transactionInfo.EmvCid), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_CVMR) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("Cvnr:", transactionInfo.EmvCvmr), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_APPVERSION) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("AppVersion:", transactionInfo.EmvAppVersion), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_TSI) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("Tsi:", transactionInfo.EmvTsi), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_TERMTYPE) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("TermType:", transactionInfo.EmvTerminalType), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_TERMCAPS) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("TermCaps:", transactionInfo.EmvTerminalCapabilities), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_IACDENIAL) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("IacDenial:", transactionInfo.EmvIacDenial), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_IACONLINE) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("IacOnline:", transactionInfo.EmvIacOnline), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_IACDEFAULT) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("IacDefault:", transactionInfo.EmvIacDefault), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_DFNAME) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("DfName:", transactionInfo.EmvDfName), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If
        If (_emvDataBitmap And BM_EMV_PANSEQNO) <> 0 Then
            buffer.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3><b>&nbsp;", TextUtils.Concatenate("PanSeqNo:", transactionInfo.EmvPanSequenceNumber), "</b></td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If

        buffer.Append(AsciiCharacter.LfCr)

    End Sub

    '*** Transaction data section *******************************************
    ' This section contains the transaction information obtained from the host on
    ' transaction authorisation. Information includes an authorisation code,
    ' the card details and any extra required transaction data.
    ' The transaction data section will be printed on all authorised transactions,
    ' however some of the information included on the transactionh data section may
    ' not always be available due to host limitations. If data is unavailable then
    ' it is not printed, or if the data is supplied by the till, it is simply reprinted
    ' to the receipt
    '
    '*****************************************************************************
    ' Format ....
    ' <CRLF>MID: 983934874     USR:0001<CRLF> 
    ' if supported: <CRLF>13/03/08  REF:-00204608<CRLF>
    ' SALE<CRLF>
    ' if supported: PPE52383783<CRLF>
    ' <CRLF>CARD NUMBER  <CR> <CRLF> (<EX:1793<CRLF>
    ' AMOUNT<CR> GBP2.50<CRLF>
    ' <CRLF> PLEASE KEEP THIS FOR YOUR RECORDS<CRLF>

    Public Function BuildAmountSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean) As Integer Implements IReceipt.BuildAmountSection

        ' Writes the amount rows. Without DCC it prints AMOUNT and TOTAL in the base currency, or,
        ' when needed, a GRATUITY row and a TOTAL row with dotted placeholders. With DCC it prints
        ' the base AMOUNT, the exchange rate, the optional mark-up, trailer text and rate source,
        ' then the amount and TOTAL in the DCC currency. Amount strings are turned into display
        ' text by FormatAmount together with a currency exponent.
        Const SUCCESS As Integer = 0
        Const FAILURE As Integer = 1

        ' Initialise
        BuildAmountSection = FAILURE
        section = ""

        ' Check data provided
        If tillInformation Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Format the receipt rules
        Dim merchantReceiptRules As ReceiptRules
        Dim customerReceiptRules As ReceiptRules
        merchantReceiptRules = transactionInfo.GetReceiptRules(True)
        customerReceiptRules = transactionInfo.GetReceiptRules(False)

        ' Define/format fields
        Dim tranAmount As String = ""
        Dim dccAmount As String = ""
        Dim ttlAmount As String = ""
        ' True only for an authorised Sale whose current copy's rules ask for a gratuity line.
        ' When True, the dotted placeholder rows replace the filled-in TOTAL.
        Dim needGratuityLine As Boolean = False


        ' Format the amount
        Dim amountSection As New StringBuilder("")
        Dim rateFormat As String

        If transactionInfo.DccAccepted = True Then ' Dcc Transaction

            ' Under DCC the base amount is formatted without any gratuity, while GratuityAmount is
            ' added to the DCC amount before it is formatted with the DCC exponent. Every sum goes
            ' through CInt, so non-numeric text, or a value beyond the Integer limit of
            ' 2,147,483,647, throws an exception instead of returning FAILURE.
            tranAmount = FormatAmount(transactionInfo.TransactionAmount, transactionInfo.GetBaseCurrencyExponent)
            If transactionInfo.GratuityAmount.Length > 0 Then
                dccAmount = FormatAmount(CStr(CInt(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccAmount)) + CInt(transactionInfo.GratuityAmount)), CInt(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyExponent)))
            Else
                dccAmount = FormatAmount(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccAmount), CInt(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurrencyExponent)))
            End If
            ' On a DCC receipt, TOTAL shows the DCC-currency amount rather than the base amount.
            ttlAmount = dccAmount
        Else
            ' Include any gratuity already given in the amount
            If transactionInfo.GratuityAmount.Length > 0 Then
                ' Without DCC the gratuity is added as integers first. TransactionAmount "250" and
                ' GratuityAmount "50" give "300", which FormatAmount receives with the base
                ' exponent, and TOTAL then repeats the same value as AMOUNT.
                tranAmount = FormatAmount(CStr(CInt(transactionInfo.TransactionAmount) + CInt(transactionInfo.GratuityAmount)), transactionInfo.GetBaseCurrencyExponent)
            Else
                tranAmount = FormatAmount(transactionInfo.TransactionAmount, transactionInfo.GetBaseCurrencyExponent)
            End If
            ttlAmount = tranAmount

        End If
        '
        ' Work out if printing of the gratuity receipt rule applies
        '
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised And transactionInfo.TransType() = TransactionInfo.TransactionType.Sale Then
            ' The copy decides which rule applies, so the merchant and customer copies can differ
            ' in whether the gratuity line appears.
            If merchantCopy = True Then
                needGratuityLine = merchantReceiptRules.PrintGratuityLine
            Else
                needGratuityLine = customerReceiptRules.PrintGratuityLine
            End If
        End If
        '
        ' Add relavent information to the receipt
        '
        If transactionInfo.DccAccepted = False Then
            amountSection.Append("<tr>")


            ' Part 1 TRANSACTION AMOUNT
            amountSection.Append("<td align=left class=receipt colspan=1>&nbsp;AMOUNT</td>")
            ' The currency code and the formatted amount are joined with no space, which gives the
            ' GBP2.50 form shown in the format notes above.
            amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=2>", transactionInfo.CurrencyCode, tranAmount, "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", ""))

            amountSection.Append("</tr>")
            amountSection.Append(AsciiCharacter.LfCr)

            amountSection.Append("<tr><td align=left class=receipt colspan=3><br></td></tr>")
            amountSection.Append(AsciiCharacter.LfCr)

            'Part 2 TOTAL
            If needGratuityLine = True Then

                ' The gratuity layout prints dotted placeholders instead of values, with the
                ' currency code in the middle column of both the GRATUITY row and the TOTAL row.
                amountSection.Append("<tr><td align=left class=receipt colspan=3><br></td></tr>")
                amountSection.Append(AsciiCharacter.LfCr)

                ' GRATUITY
                amountSection.Append("<tr>")
                amountSection.Append("<td align=left class=receipt colspan=1>&nbsp;GRATUITY</td>")
                amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=1>", transactionInfo.CurrencyCode, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
                amountSection.Append("<td align=right class=receipt colspan=1>........&nbsp;</td>")
                amountSection.Append("</tr>")
                amountSection.Append(AsciiCharacter.LfCr)

                amountSection.Append("<td align=left class=receipt colspan=1><b>&nbsp;TOTAL</b></td>")
                amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=1><b>", transactionInfo.CurrencyCode, "</b></td>", "", "", "", "", "", "", "", "", "", "", "", ""))
                amountSection.Append("<td align=right class=receipt colspan=1><b>.......&nbsp;</b></td>")
                amountSection.Append("</tr>")
                amountSection.Append(AsciiCharacter.LfCr)

            Else

                amountSection.Append("<tr>")
                amountSection.Append(AsciiCharacter.LfCr)
                amountSection.Append("<td align=left class=receipt colspan=1><b>&nbsp;TOTAL</b></td>")
                ' Without a gratuity line, TOTAL repeats ttlAmount in bold across two columns.
                amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=2><b>", transactionInfo.CurrencyCode, ttlAmount, "&nbsp;</b></td>", "", "", "", "", "", "", "", "", "", "", ""))
                amountSection.Append("</tr>")
                amountSection.Append(AsciiCharacter.LfCr)

            End If

        Else

            ' Dcc Part 1 TRANSACTION AMOUNT
            amountSection.Append("<tr>")
            amountSection.Append(AsciiCharacter.LfCr)

            amountSection.Append("<td align=left class=receipt colspan=1>&nbsp;AMOUNT</td>")
            amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=2>", transactionInfo.CurrencyCode, tranAmount, "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", ""))

            amountSection.Append(AsciiCharacter.LfCr)
            amountSection.Append("</tr>")
            amountSection.Append(AsciiCharacter.LfCr)
            '
            ' Part 2 Ex RATE
            '
            amountSection.Append("<tr>")
            amountSection.Append(AsciiCharacter.LfCr)


            rateFormat = TextUtils.Concatenate("{0:N", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateDisplayDecimals), "}", "", "", "", "", "", "", "", "", "", "", "", "")
            ' The rate row reads "EX RATE: 1", then the base currency code, "=", the rate, and the
            ' DCC currency code. The rate is the ExchangeRate field string exactly as stored, with
            ' no rounding or formatting applied.
            amountSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=3>&nbsp;EX RATE:&nbsp;1&nbsp;", transactionInfo.CurrencyCode, "&nbsp;=&nbsp;", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.ExchangeRate), "&nbsp;", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode) & "</td>", "", "", "", "", "", "", "", "", ""))

            amountSection.Append("</tr>")
            amountSection.Append(AsciiCharacter.LfCr)
            '
            ' If Dcc displayed and receiptRules = markUp, print mark up data
            '
            If transactionInfo.IsDCCDisplayOptionsEnabled(TransactionInfo.DCCDisplayOptions.PrintMarkup) = True Then
                ' The mark-up row prints only when the PrintMarkup display option is on and
                ' DccMargin is non-empty. A percent sign is appended to the stored text, so a
                ' margin of "3.5" shows as "MARK-UP OF: 3.5%".
                If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMargin).Length > 0 Then

                    amountSection.Append("<tr>")
                    amountSection.Append(AsciiCharacter.LfCr)
                    amountSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=3>&nbsp;MARK-UP OF:&nbsp;&nbsp;", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMargin), "%</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
                    amountSection.Append("</tr>")
                    amountSection.Append(AsciiCharacter.LfCr)


                End If

            End If
            '
            ' If Dcc displayed and receiptRules printECBMessage print mark up trailer message
            '
            If (transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkuptrailerText) = "") = False Then
                ' The trailer text is printed only when it is non-empty and the PrintEcbMessage
                ' option is on. It is centred with CentreText to ReceiptMaximumLineLength, which
                ' is 40, before going into the cell.
                If transactionInfo.IsDCCDisplayOptionsEnabled(TransactionInfo.DCCDisplayOptions.PrintEcbMessage) = True Then
                    If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkuptrailerText).Length > 0 Then

                        amountSection.Append("<tr>")
                        amountSection.Append(AsciiCharacter.LfCr)
                        amountSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=3>&nbsp;", TextUtils.CentreText(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccMarkuptrailerText), ReceiptMaximumLineLength) & "</td>", "", "", "", "", "", "", "", "", "", "", "", "", ""))

                        amountSection.Append("</tr>")
                        amountSection.Append(AsciiCharacter.LfCr)

                    End If
                End If
            End If

            '
            ' If Dcc displayed and receiptRules printRateSource print rate source
            '
            If (transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource) = "") = False Then
                ' The rate source uses the same two checks, with PrintRateSource as the display
                ' option.
                If transactionInfo.IsDCCDisplayOptionsEnabled(TransactionInfo.DCCDisplayOptions.PrintRateSource) = True Then
                    If transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource).Length > 0 Then

                        amountSection.Append("<tr>")
                        amountSection.Append(AsciiCharacter.LfCr)
                        amountSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=3>&nbsp;RATE SOURCE:&nbsp;&nbsp;", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccRateSource) & "</td>", "", "", "", "", "", "", "", "", "", "", "", "", ""))
                        amountSection.Append("</tr>")
                        amountSection.Append(AsciiCharacter.LfCr)

                    End If
                End If
            End If


            amountSection.Append("<tr>")
            amountSection.Append(AsciiCharacter.LfCr)
            'Amount in alternate currency
            amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=3>", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode), dccAmount, "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", ""))

            amountSection.Append("</tr>")
            amountSection.Append(AsciiCharacter.LfCr)
            amountSection.Append("<tr><td align=right class=receipt colspan=3><b>TRANSACTION CURRENCY&nbsp;</b></td></tr>")

            amountSection.Append(AsciiCharacter.LfCr)
            ' Dcc Part 3 TOTAL
            amountSection.Append("<tr><td align=left class=receipt colspan=3><br></td></tr>")
            amountSection.Append(AsciiCharacter.LfCr)

            amountSection.Append("<tr>")
            amountSection.Append(AsciiCharacter.LfCr)

            amountSection.Append("<td align=left class=receipt colspan=1><b>&nbsp;TOTAL</b></td>")
            ' The DCC TOTAL uses the DCC currency code and dccAmount, so it matches the converted
            ' amount row above it, not the base AMOUNT.
            amountSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=2><b>", transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccCurencyCode), dccAmount, "&nbsp;</b></td>", "", "", "", "", "", "", "", "", "", "", ""))
            amountSection.Append("</tr>")
            amountSection.Append(AsciiCharacter.LfCr)

            amountSection.Append("<tr><td align=left class=receipt colspan=3><br></td></tr>")

        End If
        ' One final spacer row is written for both the DCC and the non-DCC layout.
        amountSection.Append("<tr><td align=left class=receipt colspan=3><br></td></tr>")

        ' Add to the section data passed in...
        section = amountSection.ToString

        ' Success
        BuildAmountSection = SUCCESS
    End Function

    '*** Merchant trailor section *******************************************
    ' The merchant trailing section is printed at the bottom of the receipt.
    ' It holds the signature line, the entry/authorisation details, the
    ' verification message and the transaction status.
    '
    '*****************************************************************************
    ' Format ....
    ' <CRLF>SIGNATURE...........................<CRLF> (if no PIN verification)
    '
    Public Function BuildTrailorSection(ByRef tillInformation As TillInformation, ByRef transactionInfo As TransactionInfo, ByRef section As String, ByVal merchantCopy As Boolean, ByVal duplicateReceipt As Boolean) As Integer Implements IReceipt.BuildTrailorSection

        ' Writes the closing rows: the account instruction, an optional signature line, the auth
        ' code, the entry, mode and authorisation-source codes, the verification text, the DCC
        ' trailer, the state banner and the duplicate and copy labels. It then closes both tables
        ' opened by BuildHeaderSection. Returns 0 with section set, or 1 with section empty when
        ' either argument is Nothing.
        Const SUCCESS As Integer = 0
        Const FAILURE As Integer = 1
        ' Initialise
        BuildTrailorSection = FAILURE
        section = ""

        ' Check data provided
        If tillInformation Is Nothing Or transactionInfo Is Nothing Then
            ApplicationLog.Log(LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Format the receipt rules
        Dim merchantReceiptRules As ReceiptRules
        Dim customerReceiptRules As ReceiptRules
        merchantReceiptRules = transactionInfo.GetReceiptRules(True)
        customerReceiptRules = transactionInfo.GetReceiptRules(False)

        ' Define/format fields
        Dim printSignatureLine As Boolean = True
        Dim dataEntryStr As String = ""
        Dim transactionModeString As String = ""
        Dim authSourceString As String = ""
        Dim customerVerificationMessage As String = ""


        ' Format the trailor
        Dim trailorSection As New StringBuilder("")
        Dim formattedTrailor As String = ""

        'Is an additional signature line or no verification message item required?
        ' -------------------------------------------------------------------------
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
            ' Only authorised transactions get the instruction. Refund and FinalRefund ask to
            ' credit the account; every other type asks to debit it.
            If transactionInfo.TransType = TransactionInfo.TransactionType.Refund Or transactionInfo.TransType = TransactionInfo.TransactionType.FinalRefund Then
                trailorSection.Append(TextUtils.Concatenate("<tr><td align=center class=receipt colspan=3><b>", "PLEASE", "&nbsp;", "CREDIT", "&nbsp;", "MY", "&nbsp;", "ACCOUNT", "</b></td></tr>", "", "", "", "", "", ""))
            Else
                trailorSection.Append(TextUtils.Concatenate("<tr><td align=center class=receipt colspan=3><b>", "PLEASE", "&nbsp;", "DEBIT", "&nbsp;", "MY", "&nbsp;", "ACCOUNT", "</b></td></tr>", "", "", "", "", "", ""))
            End If
        End If
        trailorSection.Append(AsciiCharacter.LfCr)
        ' Work out if we need to print a signature line
        ' ---------------------------------------------
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
            ' For authorised, customer-present transactions, the merchant copy carries the SIGN
            ' line except for Refund and PreauthRefund, and the customer copy carries it only for
            ' those two types. FinalRefund follows the sales rule and prints on the merchant copy.
            ' Customer-not-present transactions get no signature line on either copy, and states
            ' other than Authorised never reach this block.
            If transactionInfo.TransMode <> TransactionInfo.TransactionMode.CustomerNotPresent Then

                ' Figure out if we print the SIGNATURE line or not
                If merchantCopy = True Then
                    If (transactionInfo.TransType = TransactionInfo.TransactionType.Refund Or transactionInfo.TransType = TransactionInfo.TransactionType.PreauthRefund) And Not transactionInfo.TransType = TransactionInfo.TransactionType.FinalRefund Then
                        printSignatureLine = False
                    Else
                        printSignatureLine = True
                    End If
                Else
                    If (transactionInfo.TransType = TransactionInfo.TransactionType.Refund Or transactionInfo.TransType = TransactionInfo.TransactionType.PreauthRefund) And Not transactionInfo.TransType = TransactionInfo.TransactionType.FinalRefund Then
                        printSignatureLine = True
                    Else
                        printSignatureLine = False
                    End If
                End If
            Else
                printSignatureLine = False
            End If
            ' Print the signature line if required
            If printSignatureLine = True Then
                ' Two blank lines leave writing space above the dotted SIGN line.
                trailorSection.Append("<tr><td align=left class=receipt colspan=3><bR><BR></td></tr>")
                trailorSection.Append(AsciiCharacter.LfCr)

                trailorSection.Append("<tr><td align=left class=receipt colspan=3>&nbsp;SIGN&nbsp;................................................</td></tr>")
                trailorSection.Append(AsciiCharacter.LfCr)
            End If
        End If
        '
        ' Format data
        '
        trailorSection.Append("<tr><td align=left class=receipt colspan=3><bR></td></tr>")
        ' Short codes for the entry and mode row. An entry type or mode that is not listed leaves
        ' its string empty and its cell blank.
        Select Case transactionInfo.DataEntry
            Case TransactionInfo.DataEntryType.Keyed
                dataEntryStr = "DE=KEYED"

            Case TransactionInfo.DataEntryType.Swiped
                dataEntryStr = "DE=SWIPED"

            Case TransactionInfo.DataEntryType.Tapped
                dataEntryStr = "DE=TAPPED"

            Case TransactionInfo.DataEntryType.Chipped
                dataEntryStr = "DE=CHIPPED"
        End Select
        Select Case transactionInfo.TransMode
            Case TransactionInfo.TransactionMode.CustomerNotPresent
                transactionModeString = "CM=CNP"
            Case TransactionInfo.TransactionMode.CustomerPresent
                transactionModeString = "CM=CP"
        End Select
        ' VB evaluates And before Or, so this reads as (merchant copy and merchant rule) or
        ' (customer copy and customer rule). When the rule is off, authSourceString stays empty,
        ' but its cell is still written below.
        If merchantCopy And merchantReceiptRules.PrintAuthSource Or Not merchantCopy And customerReceiptRules.PrintAuthSource Then
            Select Case transactionInfo.AuthSource
                Case TransactionInfo.AuthorisationSource.LocalAuthorised
                    authSourceString = "ASC=DEVGEN"

                Case TransactionInfo.AuthorisationSource.OnlineAuthorised
                    authSourceString = "ASC=ONLINE"

                Case TransactionInfo.AuthorisationSource.VoiceAuthorised
                    authSourceString = "ASC=VOICE"

                Case TransactionInfo.AuthorisationSource.NoAuthorisationSource
                    authSourceString = "ASC=NONE"
            End Select
        End If

        ' The AUTH CODE row appears for any state except Cancelled, as long as
        ' AuthorisationMessage is non-empty. The value printed is AuthorisationCode.
        If transactionInfo.CurrentTransactionState <> TransactionInfo.TransactionState.Cancelled And transactionInfo.AuthorisationMessage.Length > 0 Then
            trailorSection.Append(TextUtils.Concatenate("<tr><td align=left class=receipt colspan=3>&nbsp;AUTH CODE: ", transactionInfo.AuthorisationCode, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
        End If

        trailorSection.Append(AsciiCharacter.LfCr)

        trailorSection.Append("<tr>")
        trailorSection.Append(AsciiCharacter.LfCr)
        ' Three cells fill the three columns: the entry code on the left, and the mode and
        ' authorisation source right-aligned.
        trailorSection.Append(TextUtils.Concatenate("<td align=left class=receipt colspan=1>&nbsp;", dataEntryStr, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        trailorSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=1>", transactionModeString, "</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        trailorSection.Append(TextUtils.Concatenate("<td align=right class=receipt colspan=1>", authSourceString, "&nbsp;</td>", "", "", "", "", "", "", "", "", "", "", "", ""))
        trailorSection.Append("</tr>")
        trailorSection.Append("<tr><td align=left class=receipt colspan=3><bR></td></tr>")
        ' Was the transaction in Card Present mode
        ' ----------------------------------------
        If transactionInfo.TransMode <> TransactionInfo.TransactionMode.CustomerNotPresent Then

            ' What type of authorisation was it
            ' ---------------------------------
            ' Signature customer verification
            If transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.SignatureVerification And transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
                ' Verification text is written only for customer-present transactions. SIGNATURE
                ' VERIFIED also needs the Authorised state, while the PIN, PIN and signature,
                ' cardholder device and no-verification texts print whatever the state. A method
                ' matching none of these still writes a centred empty row.
                customerVerificationMessage = "SIGNATURE VERIFIED"
                'PIN customer verification
            ElseIf transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PinVerification Then
                customerVerificationMessage = "PIN VERIFIED"
                'PIN & Signature verification
            ElseIf transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.PinAndSignature Then
                customerVerificationMessage = "PIN AND SIG VERIFIED"
            ElseIf transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.CardHolderDevice Then  'Changed to Mobile wallet text rather than signature and pin
                customerVerificationMessage = "CARDHOLDER DEVICE VERIFIED"
            ElseIf transactionInfo.CustomerVerificationMethod = TransactionInfo.CustomerVerification.NoVerification Then
                customerVerificationMessage = "NO VERIFICATION"
            End If
            trailorSection.Append(TextUtils.Concatenate("<tr><td align=center class=receipt colspan=3>", customerVerificationMessage, "</td></tr>", "", "", "", "", "", "", "", "", "", "", "", ""))
            trailorSection.Append("<tr><td align=left class=receipt colspan=3><BR></td></tr>")
            trailorSection.Append(AsciiCharacter.LfCr)
        End If
        If transactionInfo.DccAccepted() Then

            ' The DCC trailer is wrapped at 60 characters, wider than the 40-character receipt
            ' line. The return code is not checked: a Nothing or empty trailer leaves
            ' formattedTrailor empty, so nothing is appended.
            FormatDccTrailor(transactionInfo.GetDccFieldValue(TransactionInfo.DccFields.DccReceiptTrailor), 60, formattedTrailor)
            trailorSection.Append(formattedTrailor)

        End If

        trailorSection.Append("<tr><td align=left class=receipt colspan=3><BR></td></tr>")
        trailorSection.Append(AsciiCharacter.LfCr)

        ' Print footer/trailor notes for a successful transaction
        If transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Cancelled Then
            ' State banner. A state other than these four prints no banner, only the spacer rows
            ' around it.
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>TRANSACTION CANCELLED</b></td></tr>")
        ElseIf transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Authorised Then
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>TRANSACTION AUTHORISED</b></td></tr>")
        ElseIf transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Referred Then
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>TRANSACTION REFERRED</b></td></tr>")
        ElseIf transactionInfo.CurrentTransactionState = TransactionInfo.TransactionState.Declined Then
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>TRANSACTION DECLINED</b></td></tr>")
        End If

        'If a duplicate receipt ...
        trailorSection.Append("<tr><td align=left class=receipt colspan=3><BR></td></tr>")
        If duplicateReceipt = True Then
            ' The duplicate banner does not depend on merchantCopy and is written before the copy
            ' label.
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>DUPLICATE RECEIPT</b></td></tr>")
            trailorSection.Append("<tr><td align=left class=receipt colspan=3><BR></td></tr>")
            trailorSection.Append(AsciiCharacter.LfCr)
        End If
        If merchantCopy = True Then
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>MERCHANT COPY</b></td></tr>")
        Else
            trailorSection.Append("<tr><td align=center class=receipt colspan=3><b>CUSTOMER COPY</b></td></tr>")
        End If
        'Finish the trailr
        trailorSection.Append("</table>")
        ' These closing elements end the inner table, the cell and row that wrap it, and the outer
        ' table opened in BuildHeaderSection. That is why the trailer must be the last fragment
        ' joined.
        trailorSection.Append(AsciiCharacter.LfCr)

        trailorSection.Append("</td></tr>")
        trailorSection.Append(AsciiCharacter.LfCr)

        trailorSection.Append("</table>")
        ' Add to the section data passed in...
        section = trailorSection.ToString

        ' Success
        BuildTrailorSection = SUCCESS
    End Function


    ''' <summary>
    ''' Word-wraps dccReceiptTrailor into centred single-cell rows of at most maximumWidth
    ''' characters, with spaces turned into non-breaking spaces. Returns 0 with section set, or 1
    ''' with section empty after logging when the text is Nothing or empty. BuildTrailorSection
    ''' calls it with a width of 60.
    ''' </summary>
    Public Function FormatDccTrailor(ByVal dccReceiptTrailor As String, ByVal maximumWidth As Integer, ByRef section As String) As Integer Implements IReceipt.FormatDccTrailor
        Const SUCCESS As Integer = 0
        Const FAILURE As Integer = 1

        'Initialise
        FormatDccTrailor = FAILURE
        section = ""

        'Validate params
        If dccReceiptTrailor Is Nothing Then
            ApplicationLog.Log(LogError, "Null value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        ' Empty text counts as a failure, not as an empty success, so section stays empty and 1 is
        ' returned.
        If dccReceiptTrailor.Length = 0 Then
            ApplicationLog.Log(LogError, "Zero length value(s) passed", 0, _errorInfo, -1)
            Exit Function
        End If

        Dim trailor As New StringBuilder("")
        Dim lineIndex As Integer = 0

        'Convert the incoming string to an array of words.
        Dim words() As String = TextUtils.ConvertToWordArray(dccReceiptTrailor)

        'Iterate through the words and build the trailor lines, consisting of words separated by spaces
        'and kept within the maximum line width/length.
        Dim saveLine As New StringBuilder("")
        ' Splitting into words is left to TextUtils.ConvertToWordArray. Words are kept whole and
        ' are never broken across rows.
        Dim numberOfWords As Integer = words.Length

        saveLine = New StringBuilder("")
        ' The loop counter is 1-based, so words(lineIndex - 1) is the current word.
        For lineIndex = 1 To numberOfWords Step 1
            ' A word joins the current line while the line length, plus one space, plus the word
            ' length stays below maximumWidth - 1. With width 8 and the words "AAA" and "BB":
            ' 0+1+3=4 is below 7, so the line becomes " AAA". Then 4+1+2=7 is not below 7, so "
            ' AAA" is written and "BB" starts the next line.
            If (saveLine.Length + 1 + words(lineIndex - 1).Length) < (maximumWidth - 1) Then
                saveLine.Append(TextUtils.Concatenate(" ", words(lineIndex - 1)))
            Else
                ' If the first word is already too long, the still-empty line is written as a
                ' blank row before that word starts its own line. An over-long word is not broken,
                ' so its row can exceed maximumWidth.
                trailor.Append("<tr><td align=center class=receipt colspan=3>&nbsp;")
                ' Replace changes saveLine in place. That is harmless only because saveLine is
                ' replaced by a new builder right after. Spaces become &nbsp; so the line is
                ' not broken or collapsed when rendered.
                trailor.Append(saveLine.Replace(" ", "&nbsp;"))
                trailor.Append(TextUtils.Concatenate("&nbsp;</td></tr>", AsciiCharacter.LfCr))
                ' A line started by a wrap holds the carried word with no leading space. Lines
                ' built only in the Append branch above begin with a space, which becomes a
                ' non-breaking space.
                saveLine = New StringBuilder(words(lineIndex - 1))
            End If
        Next

        'There ... there's line not yet output
        If saveLine.Length > 0 Then
            ' Unlike the rows written inside the loop, the last row has no trailing &nbsp;. An
            ' empty word array writes nothing and still returns success.
            trailor.Append("<tr><td align=center class=receipt colspan=3>&nbsp;")
            trailor.Append(saveLine.Replace(" ", "&nbsp;"))
            trailor.Append(TextUtils.Concatenate("</td></tr>", AsciiCharacter.LfCr))
        End If

        'Return the trailor
        section = trailor.ToString

        'That's all folks !
        FormatDccTrailor = SUCCESS
    End Function
    ''' <summary>
    ''' Returns Nothing, so any caller of IReceipt.GetReceiptLines must handle a Nothing result from
    ''' this implementation.
    ''' </summary>
    Public Function GetReceiptLines() As String() Implements IReceipt.GetReceiptLines
        'No implemetation required here, created to support new configurable receipt
        Return Nothing
    End Function
#End Region

#Region " PROPERTIES "
    Public ReadOnly Property ErrorInformation() As ErrorInfo Implements IReceipt.ErrorInformation
        Get
            If _errorInfo Is Nothing Then
                ' While no error object exists, a new ErrorInfo is returned, so in that case
                ' callers do not receive Nothing.
                Return New ErrorInfo
            End If

            Return _errorInfo.GetCopy
        End Get
    End Property

#End Region

End Class
