' A dialog form lets the user pick a date from a month calendar and a time from hour, minute and
' second drop-downs. Both constructors fill and enable the controls through InitialiseFields. The
' second constructor then presets the calendar and the time. OK stores the combined date and time
' plus an hhmmss string, sets the selected flag and closes the form. Callers read the three
' properties after the form closes.
Option Explicit On
Option Strict On
Imports Zenvito.Library.Common

Public Class DateTimeSelector

    ''' <summary>
    ''' This placeholder date is what SelectedDate returns unless OK is pressed.
    ''' </summary>
    Private _selectedDate As Date = CDate("01/01/1900")
    Private _selectedTime As String = ""
    ''' <summary>
    ''' This flag stays False when the form is closed by Cancel or the title bar, so callers should
    ''' check it before using the other values.
    ''' </summary>
    Private _dateTimeSelected As Boolean = False
    Private _formCaption As String = "Select Date/Time"

    Public Sub New(ByVal formCaption As String, ByVal selectDate As Boolean, ByVal selectTime As Boolean)

        InitializeComponent()

        ' On a null caption, the error is logged and InitialiseFields is skipped, so the
        ' drop-downs stay empty.
        If formCaption Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
        Else
            Call InitialiseFields(selectDate, selectTime)
            If formCaption.Length > 0 Then
                Me.Text = formCaption
            Else
                Me.Text = _formCaption
            End If
        End If


    End Sub
    Public Sub New(ByVal formCaption As String, ByVal startingDate As Date, ByVal startingTime As String)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        If formCaption Is Nothing Or startingTime Is Nothing Then
            Call ApplicationLog.Log(ApplicationLog.LogFileSeverity.ERR, "Null value(s) passed", 0, New ErrorInfo)
        Else
            Call InitialiseFields(True, True)
            If formCaption.Length > 0 Then
                Me.Text = formCaption
            Else
                Me.Text = _formCaption
            End If
            ' This must come after InitialiseFields, which sets the calendar to today.
            calCalender.SetDate(startingDate)
            If DateTimeUtils.IsValidhhmmss(startingTime) Then
                ' For example, "143005" gives "14", "30" and "05". An invalid string leaves all
                ' three at "00".
                cboHr.Text = startingTime.Substring(0, 2)
                cboMin.Text = startingTime.Substring(2, 2)
                cboSec.Text = startingTime.Substring(4, 2)
            End If
        End If
    End Sub
    Private Sub InitialiseFields(ByVal selectDate As Boolean, ByVal selectTime As Boolean)

        Dim i As Integer = 0

        Dim pe As New PadExtract

        For i = 0 To 23
            ' The values are front-padded to two characters so they match the two-character pieces
            ' used in the time strings.
            cboHr.Items.Add(pe.PadString(CStr(i), PadExtract.PaddingType.FrontPad, 2))
        Next

        For i = 0 To 59
            cboMin.Items.Add(pe.PadString(CStr(i), PadExtract.PaddingType.FrontPad, 2))
            cboSec.Items.Add(pe.PadString(CStr(i), PadExtract.PaddingType.FrontPad, 2))
        Next

        cboHr.SelectedIndex = 0
        cboMin.SelectedIndex = 0
        cboSec.SelectedIndex = 0

        ' Limiting the selection to one day makes SelectionRange.Start the chosen day.
        calCalender.MaxSelectionCount = 1
        calCalender.SetDate(Date.Now)

        If selectDate = False Then
            calCalender.Enabled = False
        End If

        If selectTime = False Then
            cboHr.Enabled = False
            cboMin.Enabled = False
            cboSec.Enabled = False
        End If


    End Sub
    Private Sub DateTimeSelector_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' For example, hour "09", minute "05" and second "00" build "yyyy/MM/dd 09:05:00" for
        ' CDate to parse.
        _selectedDate = CDate(TextUtils.Concatenate(calCalender.SelectionRange.Start.ToString("yyyy/MM/dd"), " ", cboHr.Text, ":", cboMin.Text, ":", cboSec.Text))
        ' The same values give "090500".
        _selectedTime = TextUtils.Concatenate(cboHr.Text, cboMin.Text, cboSec.Text)
        _dateTimeSelected = True
        Me.Close()
    End Sub

    Public ReadOnly Property SelectedDate() As Date
        Get
            Return _selectedDate
        End Get
    End Property
    Public ReadOnly Property SelectedTime() As String
        Get
            Return _selectedTime
        End Get
    End Property
    Public ReadOnly Property DateTimeSelected() As Boolean
        Get
            Return _dateTimeSelected
        End Get
    End Property
End Class
