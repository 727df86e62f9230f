' Code-behind for a split-payment screen that lets an amount be paid in up to three tenders, each
' with its own amount box and process button. Amounts are entered through an on-screen keypad or
' the keyboard, and both routes go through Number_Click and Delete_Click, which edit whichever box
' last got focus. On load, the request's tender list and total are read, and SetupTenderScreen
' locks the tenders that are already processed. Pressing a tender button checks its amount against
' the total and the processed tenders, records it in the tender list through AddorUpdateTender,
' sets the matching flags and hides the screen, leaving the outcome in the read-only properties.
Imports System.Windows
Imports System.Windows.Input
Imports Zenvito.Library.Localisation

Imports Zenvito.Library.Common

''' <summary>
''' Interaction logic for SplitPayment.xaml
''' </summary>
Partial Public Class SplitPayment
    ''' <summary>
    ''' Which tender box last received focus: 1 to 3 for txtTender1 to txtTender3, set by the
    ''' GotFocus handlers. It stays 0 until a box is focused, and at 0 the keypad handlers write
    ''' nothing back.
    ''' </summary>
    Dim _currentInputBoxIndex As Integer = 0
    ''' <summary>
    ''' Supplies the displayed amount, the tender list, the total, and the decimal places and
    ''' maximum input length used by the keypad. Loaded reads it, so a replacement through
    ''' RequestDetails must come before Loaded to take effect.
    ''' </summary>
    Dim _request As New RequestDetails
    Dim _tender1Value As String = ""
    Dim _tender2Value As String = ""
    Dim _tender3Value As String = ""
    Dim _enableProcessButton1 As Boolean = False
    Dim _enableProcessButton2 As Boolean = False
    Dim _enableProcessButton3 As Boolean = False

    ''' <summary>
    ''' Outcome flags. Each is only ever set to True in this class and never reset, so a reused
    ''' instance keeps earlier results.
    ''' </summary>
    Dim _allTendersCancelled As Boolean = False
    Dim _processTender1 As Boolean = False
    Dim _processTender2 As Boolean = False
    Dim _processTender3 As Boolean = False
    ''' <summary>
    ''' Replaced in Loaded by the request's tender list. AddorUpdateTender adds to it, and the total
    ''' checks sum its amounts.
    ''' </summary>
    Dim _tendersList As New List(Of RequestConstants.Tender)
    ''' <summary>
    ''' Working copy used by AddorUpdateTender while a tender is created or changed.
    ''' </summary>
    Dim _singleTender As RequestConstants.Tender
    Dim _validTenderSelected As Boolean = False
    ''' <summary>
    ''' Total from AuthMessage1, treated as an integer in minor units. The tender buttons compare
    ''' Val of a box against it divided by 100, so "2500" allows at most 25.00. The total checks
    ''' compare it with amounts whose decimal point is removed, so "12.50" counts as 1250.
    ''' </summary>
    Dim _totalTransactionAmount As String = ""

    Public Property RequestDetails As RequestDetails
        Get
            Return _request
        End Get
        Set(ByVal value As RequestDetails)
            _request = value
        End Set
    End Property
    ''' <summary>
    ''' Tender1Value to Tender3Value are only stored and returned here; the tender boxes neither
    ''' read nor write them.
    ''' </summary>
    Public Property Tender1Value As String
        Get
            Return _tender1Value
        End Get
        Set(ByVal value As String)
            _tender1Value = value
        End Set
    End Property

    Public Property Tender2Value As String
        Get
            Return _tender2Value
        End Get
        Set(ByVal value As String)
            _tender2Value = value
        End Set
    End Property

    Public Property Tender3Value As String
        Get
            Return _tender3Value
        End Get
        Set(ByVal value As String)
            _tender3Value = value
        End Set
    End Property
    ''' <summary>
    ''' Read after the screen hides: AllTendersCancelled comes from the cancel button, and
    ''' ProcessTender1 to 3 and ValidTenderSelected come from an accepted tender button.
    ''' </summary>
    Public ReadOnly Property AllTendersCancelled As Boolean
        Get
            Return _allTendersCancelled
        End Get
    End Property

    Public ReadOnly Property ProcessTender1 As Boolean
        Get
            Return _processTender1
        End Get

    End Property

    Public ReadOnly Property ProcessTender2 As Boolean
        Get
            Return _processTender2
        End Get

    End Property

    Public ReadOnly Property ProcessTender3 As Boolean
        Get
            Return _processTender3
        End Get

    End Property
    Public ReadOnly Property ValidTenderSelected As Boolean
        Get
            Return _validTenderSelected
        End Get
    End Property
    ''' <summary>
    ''' Shared by the keypad buttons and, through txtEntry_KeyDown, by physical digit keys. The
    ''' focused box's text and caret position go to WPFConstants.ProcessNumericKeyPress with the
    ''' request's decimal places and maximum length, and the resulting value is written back to the
    ''' same box. A disabled box, which SetupTenderScreen uses for processed tenders, ends the press
    ''' as handled with no change.
    ''' </summary>
    Private Sub Number_Click(sender As Object, e As RoutedEventArgs) Handles Number0.Click, Number1.Click, Number2.Click, Number3.Click, Number4.Click, Number5.Click, Number6.Click, Number7.Click, Number8.Click, Number9.Click
        Dim value As String = ""
        Dim selectionStart As Integer = 0

        Select Case _currentInputBoxIndex
            Case 1
                If Not txtTender1.IsEnabled Then
                    e.Handled = True
                    Return
                End If
                value = txtTender1.Text
                selectionStart = txtTender1.SelectionStart
            Case 2
                If Not txtTender2.IsEnabled Then
                    e.Handled = True
                    Return
                End If
                value = txtTender2.Text
                selectionStart = txtTender2.SelectionStart
            Case 3
                If Not txtTender3.IsEnabled Then
                    e.Handled = True
                    Return
                End If
                value = txtTender3.Text
                selectionStart = txtTender3.SelectionStart
        End Select

        ' The sender's string form is the only thing that identifies the digit, so callers must
        ' pass one of the Number buttons as sender.
        WPFConstants.ProcessNumericKeyPress(sender.ToString, _request.DecimalPlaces, _request.InputMaxLength, value, selectionStart)

        ' With no box focused (index 0), no case matches and the result is discarded.
        Select Case _currentInputBoxIndex
            Case 1
                txtTender1.Text = value
            Case 2
                txtTender2.Text = value
            Case 3
                txtTender3.Text = value
        End Select


    End Sub

    ''' <summary>
    ''' Follows the same read, process and write-back pattern as Number_Click, using
    ''' WPFConstants.ProcessDeleteKey with the decimal places. Unlike the digit path, any exception
    ''' here is logged instead of propagating.
    ''' </summary>
    Private Sub Delete_Click(sender As Object, e As RoutedEventArgs) Handles Delete.Click
        Dim value As String = ""
        Dim selectionStart As Integer = 0
        Try

            Select Case _currentInputBoxIndex
                Case 1
                    If Not txtTender1.IsEnabled Then
                        e.Handled = True
                        Return
                    End If
                    value = txtTender1.Text
                    selectionStart = txtTender1.SelectionStart
                Case 2
                    If Not txtTender2.IsEnabled Then
                        e.Handled = True
                        Return
                    End If
                    value = txtTender2.Text
                    selectionStart = txtTender2.SelectionStart
                Case 3
                    If Not txtTender3.IsEnabled Then
                        e.Handled = True
                        Return
                    End If
                    value = txtTender3.Text
                    selectionStart = txtTender3.SelectionStart
            End Select

            WPFConstants.ProcessDeleteKey(value, _request.DecimalPlaces, selectionStart)

            Select Case _currentInputBoxIndex
                Case 1
                    txtTender1.Text = value
                Case 2
                    txtTender2.Text = value
                Case 3
                    txtTender3.Text = value
            End Select

        Catch ex As Exception
            ApplicationLog.LogException(ex, 0, New ErrorInfo(), -1)
        End Try

    End Sub

    ''' <summary>
    ''' Each GotFocus handler records its box, so later keypad presses edit the box the user last
    ''' entered.
    ''' </summary>
    Private Sub txtTender1_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtTender1.GotFocus
        _currentInputBoxIndex = 1
    End Sub

    Private Sub txtTender2_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtTender2.GotFocus
        _currentInputBoxIndex = 2
    End Sub

    Private Sub txtTender3_GotFocus(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles txtTender3.GotFocus
        _currentInputBoxIndex = 3
    End Sub

    ''' <summary>
    ''' Records cancellation of all tenders and hides the screen without touching the tender list.
    ''' </summary>
    Private Sub ButtonCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonCancel.Click
        _allTendersCancelled = True
        Me.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Validates tender 1's amount and, if it passes, stores it as tender ID "1". Empty text, a
    ''' disabled button or a zero amount fail with no message. Otherwise CheckTendersTotal decides:
    ''' an over-total amount or an underpaid final tender fails with a message, while EqualTotal or
    ''' NotChecked passes. Example: total "2500", nothing processed, entry 10.00 gives 1000, which
    ''' is not over, not short (fewer than two processed) and not equal, so NotChecked lets the part
    ''' payment through.
    ''' </summary>
    Private Sub ButtonTender1_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonTender1.Click
        Dim totalStatus As TendersTotal = TendersTotal.NotChecked
        Dim validationFailed As Boolean = False

        If txtTender1.Text.Trim() = "" OrElse ButtonTender1.IsEnabled = False Then
            validationFailed = True
        ElseIf Val(txtTender1.Text) = 0 Then
            validationFailed = True
        ElseIf Val(txtTender1.Text) > CDbl(_totalTransactionAmount) / 100 Then
            lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblPayAmountErrorID)
            validationFailed = True
        Else
            totalStatus = CheckTendersTotal(txtTender1.Text)
            ' Both branches pass. When the whole total is not in box 1 alone, or boxes 2 or 3 hold
            ' text, only the single-tender message is shown before acceptance.
            If totalStatus = TendersTotal.EqualTotal Then
                If Val(txtTender1.Text) = CDbl(_totalTransactionAmount) / 100 AndAlso txtTender2.Text.Trim() = "" AndAlso txtTender3.Text.Trim() = "" Then
                    validationFailed = False
                Else
                    lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblSplitPaySingleTenderValueID)
                    validationFailed = False
                End If
            ElseIf totalStatus = TendersTotal.MoreThanTotal Then
                lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblPayAmountErrorID)
                validationFailed = True
            ElseIf totalStatus = TendersTotal.LessThanTotal Then
                lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblSplitPayRemainTenders)
                validationFailed = True
            End If
        End If

        ' Marking the click handled stops it here, and the screen stays visible for correction.
        If validationFailed Then
            e.Handled = True
            Return
        End If

        ' AddorUpdateTender returns 0 from both of its paths. The flags are then set and the
        ' screen hidden, so one accepted tender ends this showing.
        Dim results As Integer = AddorUpdateTender("1", txtTender1.Text)
        If results = 0 Then
            _processTender1 = True
            _validTenderSelected = True
            Me.Visibility = Windows.Visibility.Hidden
        Else
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Runs the same checks as ButtonTender1 for tender ID "2", without the single-tender message
    ''' on an exact total.
    ''' </summary>
    Private Sub ButtonTender2_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonTender2.Click
        Dim totalStatus As TendersTotal = TendersTotal.NotChecked
        Dim validationFailed As Boolean = False

        If txtTender2.Text.Trim() = "" OrElse ButtonTender2.IsEnabled = False Then
            validationFailed = True
        ElseIf Val(txtTender2.Text) = 0 Then
            validationFailed = True
        ElseIf Val(txtTender2.Text) > CDbl(_totalTransactionAmount) / 100 Then
            lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblPayAmountErrorID)
            validationFailed = True
        Else
            totalStatus = CheckTendersTotal(txtTender2.Text)
            If totalStatus = TendersTotal.EqualTotal Then
                validationFailed = False
            ElseIf totalStatus = TendersTotal.MoreThanTotal Then
                lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblPayAmountErrorID)
                validationFailed = True
            ElseIf totalStatus = TendersTotal.LessThanTotal Then
                lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblSplitPayRemainTenders)
                validationFailed = True
            End If
        End If

        If validationFailed Then
            e.Handled = True
            Return
        End If

        Dim results As Integer = AddorUpdateTender("2", txtTender2.Text)
        If results = 0 Then
            _processTender2 = True
            _validTenderSelected = True
            Me.Visibility = Windows.Visibility.Hidden
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Runs the same checks as ButtonTender1 for tender ID "3", without the single-tender message
    ''' on an exact total.
    ''' </summary>
    Private Sub ButtonTender3_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles ButtonTender3.Click
        Dim totalStatus As TendersTotal = TendersTotal.NotChecked
        Dim validationFailed As Boolean = False

        If txtTender3.Text.Trim() = "" OrElse ButtonTender3.IsEnabled = False Then
            validationFailed = True
        ElseIf Val(txtTender3.Text) = 0 Then
            validationFailed = True
        ElseIf Val(txtTender3.Text) > CDbl(_totalTransactionAmount) / 100 Then
            lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblPayAmountErrorID)
            validationFailed = True
        Else
            totalStatus = CheckTendersTotal(txtTender3.Text)
            If totalStatus = TendersTotal.EqualTotal Then
                validationFailed = False
            ElseIf totalStatus = TendersTotal.MoreThanTotal Then
                lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblPayAmountErrorID)
                validationFailed = True
            ElseIf totalStatus = TendersTotal.LessThanTotal Then
                lblStatus.Content = LocalisationLibrary.GetLocalisedString(LocalisationLibrary.MessageStrings.lblSplitPayRemainTenders)
                validationFailed = True
            End If
        End If

        If validationFailed Then
            e.Handled = True
            Return
        End If

        Dim results As Integer = AddorUpdateTender("3", txtTender3.Text)
        If results = 0 Then
            _processTender3 = True
            _validTenderSelected = True
            Me.Visibility = Windows.Visibility.Hidden
        Else
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Adds a tender with the given ID and amount, or updates the amount of the existing one with
    ''' that ID. In both cases TransactionInProgress is set. New tenders start unprocessed with an
    ''' empty transaction ID. IDs are compared as strings, matching the "1" to "3" passed by the
    ''' tender buttons.
    ''' </summary>
    Private Function AddorUpdateTender(tenderID As String, tenderAmount As String) As Integer
        Dim results As Integer = 1
        Dim tenderFound As Boolean = False
        Dim tenderIndex As Integer = 0

        If (_tendersList.Count <> 0) Then

            For Each item As RequestConstants.Tender In _tendersList
                ' tenderIndex follows each visited item, so after Exit For it holds the matching
                ' tender's position. IndexOf returns the first equal item.
                tenderIndex = _tendersList.IndexOf(item)
                If (item.ID = tenderID) Then
                    tenderFound = True
                    Exit For
                End If
            Next
        End If

        If Not tenderFound Then
            _singleTender = New RequestConstants.Tender()
            _singleTender.ID = tenderID
            _singleTender.Amount = tenderAmount
            _singleTender.Processed = False
            _singleTender.TransactionInProgress = True
            _singleTender.TransactionID = ""
            _tendersList.Add(_singleTender)
            results = 0

        Else
            ' The tender is read out, changed and stored back at its index, so the update reaches
            ' the list whether Tender is a structure or a class.
            _singleTender = _tendersList.Item(tenderIndex)
            _singleTender.Amount = tenderAmount
            _singleTender.TransactionInProgress = True
            _tendersList.Item(tenderIndex) = _singleTender

            results = 0
            Return results
        End If

        Return results
    End Function

    ''' <summary>
    ''' Shows the request amount formatted with its decimal places, takes the tender list and total
    ''' from the request, then configures the boxes. Every later check depends on these values being
    ''' set here.
    ''' </summary>
    Private Sub SplitPayment_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        lblTenderAmount.Content = CurrencyUtils.FormatAmount(_request.Message, _request.DecimalPlaces)
        _tendersList = _request.Tenders
        _totalTransactionAmount = _request.AuthMessage1
        SetupTenderScreen()
    End Sub

    ''' <summary>
    ''' With no tenders yet, all three boxes are cleared, all buttons are shown and enabled, and box
    ''' 1 is focused; the boxes' enabled state is left unchanged. Otherwise each listed tender fills
    ''' its box. A processed tender has its box disabled and its button hidden, and focus moves to
    ''' the next box; an unprocessed one is enabled and focused. Focus ends where the last tender in
    ''' list order puts it, and boxes with no listed tender are left as they were.
    ''' </summary>
    Private Sub SetupTenderScreen()
        If _request.Tenders.Count = 0 Then
            txtTender1.Text = ""
            ButtonTender1.IsEnabled = True
            ButtonTender1.Visibility = Windows.Visibility.Visible
            txtTender1.Focus()

            txtTender2.Text = ""
            ButtonTender2.IsEnabled = True
            ButtonTender2.Visibility = Windows.Visibility.Visible
            txtTender3.Text = ""
            ButtonTender3.IsEnabled = True
            ButtonTender3.Visibility = Windows.Visibility.Visible
            Return
        End If

        For Each item As RequestConstants.Tender In _request.Tenders
            ' CInt turns the string ID into a number. Numbers other than 1 to 3 match no case and
            ' are skipped, while a non-numeric ID raises an exception.
            Select Case CInt(item.ID)
                Case 1
                    txtTender1.Text = item.Amount
                    If item.Processed = True Then
                        ButtonTender1.IsEnabled = False
                        ButtonTender1.Visibility = Windows.Visibility.Hidden
                        txtTender1.IsEnabled = False
                        txtTender2.Focus()
                    Else
                        ButtonTender1.IsEnabled = True
                        ButtonTender1.Visibility = Windows.Visibility.Visible
                        txtTender1.IsEnabled = True
                        txtTender1.Focus()
                    End If
                Case 2
                    txtTender2.Text = item.Amount
                    If item.Processed Then
                        ButtonTender2.IsEnabled = False
                        ButtonTender2.Visibility = Windows.Visibility.Hidden
                        txtTender2.IsEnabled = False
                        txtTender3.Focus()
                    Else
                        ButtonTender2.IsEnabled = True
                        ButtonTender2.Visibility = Windows.Visibility.Visible
                        txtTender2.IsEnabled = True
                        txtTender2.Focus()
                    End If
                Case 3
                    txtTender3.Text = item.Amount
                    If item.Processed Then
                        ButtonTender3.IsEnabled = False
                        ButtonTender3.Visibility = Windows.Visibility.Hidden
                        txtTender3.IsEnabled = False
                    Else
                        ButtonTender3.IsEnabled = True
                        ButtonTender3.Visibility = Windows.Visibility.Visible
                        txtTender3.IsEnabled = True
                        txtTender3.Focus()
                    End If
            End Select
        Next
    End Sub


    ''' <summary>
    '''     Handles the Key Down event for the tender amount textboxes
    ''' </summary>
    Private Sub txtEntry_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles txtTender1.KeyDown, txtTender2.KeyDown, txtTender3.KeyDown

        ' work out if key pressed is 0-9 or a number pad 0-9
        Dim objKeyConverter As KeyConverter = New KeyConverter()
        ' For main-row digit keys the converted text is the digit itself, which the Asc test for
        ' character codes 48 to 57 detects. Number-pad keys give a name starting with a letter and
        ' fall to the next test.
        Dim keyText As String = objKeyConverter.ConvertToString(e.Key)
        Dim okay As Boolean = False

        ' standard keyboard key being pressed
        If Asc(keyText) >= 48 AndAlso Asc(keyText) <= 57 Then
            okay = True

            ' number pad key being pressed
        ElseIf e.Key = Key.NumPad0 OrElse e.Key = Key.NumPad1 OrElse e.Key = Key.NumPad2 OrElse e.Key = Key.NumPad3 _
                    OrElse e.Key = Key.NumPad4 OrElse e.Key = Key.NumPad5 OrElse e.Key = Key.NumPad6 OrElse e.Key = Key.NumPad7 _
                    OrElse e.Key = Key.NumPad8 OrElse e.Key = Key.NumPad9 Then

            ' number pad key 0-9
            okay = True
            ' The last character of a name such as NumPad7 is the digit, so both key rows end with
            ' a one-character keyText.
            keyText = Right(e.Key.ToString, 1)
        End If

        ' 0-9 keypress (virtual or standard)
        If okay Then

            ' simulate user clicking to change the value
            Dim button = New Object
            ' The matching keypad button is passed as sender, so a key press goes through the same
            ' Number_Click path, with its disabled-box and length rules.
            Select Case keyText
                Case "0"
                    button = Number0
                    Number_Click(button, e)
                Case "1"
                    button = Number1
                    Number_Click(button, e)
                Case "2"
                    button = Number2
                    Number_Click(button, e)
                Case "3"
                    button = Number3
                    Number_Click(button, e)
                Case "4"
                    button = Number4
                    Number_Click(button, e)
                Case "5"
                    button = Number5
                    Number_Click(button, e)
                Case "6"
                    button = Number6
                    Number_Click(button, e)
                Case "7"
                    button = Number7
                    Number_Click(button, e)
                Case "8"
                    button = Number8
                    Number_Click(button, e)
                Case "9"
                    button = Number9
                    Number_Click(button, e)
            End Select
        End If

        ' Every key is marked handled, digit or not, so the TextBox never edits itself; text
        ' changes only through Number_Click and Delete_Click.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Result of CheckTendersTotal. NotChecked is returned when none of the three tests holds, and
    ''' the tender buttons treat it as a pass.
    ''' </summary>
    Private Enum TendersTotal
        NotChecked
        LessThanTotal
        MoreThanTotal
        EqualTotal
    End Enum

    ''' <summary>
    ''' True when the entered amount plus every processed tender is above the total. Amounts become
    ''' integers by dropping the decimal point: with total "2500", a processed "10.00" and an entry
    ''' "20.00", the sum is 1000 + 2000 = 3000, so the result is True. Unprocessed tenders,
    ''' including an earlier amount saved for the same box, are not counted.
    ''' </summary>
    Private Function TendersExceedsTotal(value As String) As Boolean
        Dim result As Boolean = False
        Dim totalTenders As Integer = 0

        totalTenders = TextUtils.ConvertToInt(value.Replace(".", ""))

        For Each item As RequestConstants.Tender In _tendersList
            If item.Processed Then
                totalTenders += TextUtils.ConvertToInt(item.Amount.Replace(".", ""))
            End If
        Next

        If totalTenders <= TextUtils.ConvertToInt(_totalTransactionAmount) Then
            result = False
        Else
            result = True
        End If

        Return result
    End Function

    ''' <summary>
    ''' True when the entry plus every tender with a non-empty amount, processed or not, equals the
    ''' total. With an empty list, total "2500" and entry "25.00", the sum is 2500, so it returns
    ''' True.
    ''' </summary>
    Private Function TendersEqualsTotal(value As String) As Boolean
        Dim result As Boolean = False
        Dim totalTenders As Integer = 0

        totalTenders = TextUtils.ConvertToInt(value.Replace(".", ""))

        For Each item As RequestConstants.Tender In _tendersList
            If Not String.IsNullOrEmpty(item.Amount) Then
                totalTenders += TextUtils.ConvertToInt(item.Amount.Replace(".", ""))
            End If
        Next

        If totalTenders = TextUtils.ConvertToInt(_totalTransactionAmount) Then
            result = True
        Else
            result = False
        End If

        Return result
    End Function

    ''' <summary>
    ''' Reports a shortfall only when exactly two tenders are processed, so the entry is the last
    ''' one able to settle the total. Example: total "2500", processed "10.00" and "5.00", entry
    ''' "5.00" gives 2000, below 2500 with two processed, so True. With only one processed, the same
    ''' shortfall gives False.
    ''' </summary>
    Private Function TendersLessThanTotal(value As String) As Boolean
        Dim result As Boolean = False
        Dim totalTenders As Integer = 0
        Dim intTendersEntered As Integer = 0

        totalTenders = TextUtils.ConvertToInt(value.Replace(".", ""))

        For Each item As RequestConstants.Tender In _tendersList
            If item.Processed Then
                If Not String.IsNullOrEmpty(item.Amount) Then
                    totalTenders += TextUtils.ConvertToInt(item.Amount.Replace(".", ""))
                End If
                intTendersEntered += 1
            End If
        Next

        If totalTenders >= TextUtils.ConvertToInt(_totalTransactionAmount) Then
            result = False
        Else
            If intTendersEntered = 2 Then
                result = True
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Runs the tests in the order over, short, equal, so an over-total result wins. Empty input
    ''' counts as "0". A partial entry with fewer than two tenders processed matches none of the
    ''' tests and stays NotChecked.
    ''' </summary>
    Private Function CheckTendersTotal(value As String) As TendersTotal
        Dim result As TendersTotal = TendersTotal.NotChecked
        If String.IsNullOrEmpty(value) Then
            value = "0"
        End If

        If TendersExceedsTotal(value) Then
            result = TendersTotal.MoreThanTotal
        ElseIf TendersLessThanTotal(value) Then
            result = TendersTotal.LessThanTotal
        ElseIf TendersEqualsTotal(value) Then
            result = TendersTotal.EqualTotal
        End If

        Return result
    End Function
End Class
