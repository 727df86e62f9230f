' A dialog that collects one fuel product entry (product code, amount, VAT rate, description, and
' either litres or quantity) and appends it to a FuelProductInformation array supplied by the
' caller. The constructor keeps the array and its used count. On OK the array is grown by one
' slot, the new entry is filled from the text boxes, and the count is incremented. The caller then
' reads FormCancelled, FuelProductInfo and FuelProductInfoCount back. Text-change handlers
' re-check whether OK may be enabled, and key-press handlers filter the typed characters.
Option Compare Text
Option Strict Off
Option Explicit On


Imports Zenvito.Library.Common
Imports Zenvito.Library.GuardianClient
Friend Class frmFuelProduct
	Inherits System.Windows.Forms.Form
	
    ''' <summary>
    ''' Slots 0 to _fuelProductInfoCount - 1 hold entries; cmdOK_Click may replace this with a
    ''' larger array.
    ''' </summary>
    Private _fuelProductInfo() As FuelProductInformation
    ''' <summary>
    ''' Number of used slots, which is also the index where the next entry is written.
    ''' </summary>
    Private _fuelProductInfoCount As Integer = 0
	
    ''' <summary>
    ''' Set only by the Cancel button, so callers can tell Cancel apart from OK.
    ''' </summary>
    Private _formCancelled As Boolean = False
    ''' <summary>
    ''' When True, the Load handler leaves the quantity choice set in the constructor instead of
    ''' forcing litres.
    ''' </summary>
    Private _taxfreeForm As Boolean = False
	
Public Sub New(ByRef fuelProductInfo() As FuelProductInformation, ByRef fuelProductInfoCount As Integer)
	
	' This call is required by the Windows Form Designer.
	InitializeComponent()

    _fuelProductInfo = fuelProductInfo
    _fuelProductInfoCount = fuelProductInfoCount

End Sub

Public Sub New(ByRef fuelProductInfo() As FuelProductInformation, ByRef fuelProductInfoCount As Integer, ByVal taxfreeForm As Boolean)

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    _fuelProductInfo = fuelProductInfo
    _fuelProductInfoCount = fuelProductInfoCount

    ' Tax-free mode forces quantity entry and disables the litres option so it cannot be chosen
    ' again.
    If taxfreeForm = True Then
        optQuantity.Checked = True
        optLitres.Enabled = False
        _taxfreeForm = True
    End If


End Sub

    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        _formCancelled = True
        Me.Close()
    End Sub

    Private Sub frmFuelProduct_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load


        ' Clear the screen
        txtProd.Text = ""
        txtAmount.Text = ""

        ' The handler is called directly so the fields get enabled even if optLitres was already
        ' checked and CheckedChanged never fired.
        If _taxfreeForm = False Then

            optLitres.Checked = True
            optQuantity.Checked = False

            optLitres_CheckedChanged(optLitres, New System.EventArgs())

        End If

        cmdOK.Enabled = False

    End Sub

    Private Sub optLitres_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optLitres.CheckedChanged
        ' Checked is resolved late-bound on the Object sender, which needs Option Strict Off; on a
        ' switch both handlers fire, but only the newly checked one acts.
        If eventSender.Checked Then

            EnableDisableField(True, txtLitres)
            EnableDisableField(False, txtQuantity)

        End If
    End Sub

    Private Sub optQuantity_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optQuantity.CheckedChanged
        If eventSender.Checked Then

            EnableDisableField(False, txtLitres)
            EnableDisableField(True, txtQuantity)

        End If
    End Sub

    Private Sub txtAmount_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtAmount.TextChanged

        EnableDisableOkButton()

    End Sub
	
    Private Sub txtAmount_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtAmount.KeyPress
        Dim keyAscii As Short = VB6Wrapper.Asc(eventArgs.KeyChar)
        ' Keys.D0 to Keys.D9 equal the character codes of '0' to '9' (48 to 57), and 45 is '-';
        ' for example 'a' (97) is turned into 0.
        If Not ((keyAscii >= Keys.D0 And keyAscii <= Keys.D9) Or keyAscii = Keys.Back Or keyAscii = 45) Then
            keyAscii = 0
        End If
        ' A rejected key becomes character 0, and setting Handled keeps it out of the box.
        eventArgs.KeyChar = Convert.ToChar(keyAscii)
        If keyAscii = 0 Then
            eventArgs.Handled = True
        End If

    End Sub
	
	
    Private Sub txtLitres_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtLitres.TextChanged

        EnableDisableOkButton()

    End Sub
	
    Private Sub txtLitres_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtLitres.KeyPress
        Dim KeyAscii As Short = TextUtils.GetAsciiCode(eventArgs.KeyChar)
        ' A result of 0 from NumericBox is treated as a rejected key below.
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub txtProd_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtProd.TextChanged

        EnableDisableOkButton()

    End Sub
	
    Private Sub txtProd_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtProd.KeyPress
        Dim KeyAscii As Short = TextUtils.GetAsciiCode(eventArgs.KeyChar)
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub
	
    Private Sub txtQuantity_TextChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles txtQuantity.TextChanged

        EnableDisableOkButton()

    End Sub
	
    Private Sub txtQuantity_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtQuantity.KeyPress
        Dim KeyAscii As Short = TextUtils.GetAsciiCode(eventArgs.KeyChar)
        KeyAscii = TextBox.NumericBox(KeyAscii, 0, 0, 0)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

Private Sub EnableDisableOkButton()

        ' And/Or do not short-circuit, so all four conversions run; VAT rate and description are
        ' not required. For example, product "12", amount "500", litres "" and quantity "3"
        ' enables OK.
        If TextUtils.ConvertToInt(txtProd.Text) > 0 And TextUtils.ConvertToInt(txtAmount.Text) > 0 And (TextUtils.ConvertToInt(txtLitres.Text) > 0 Or TextUtils.ConvertToInt(txtQuantity.Text) > 0) Then
            cmdOK.Enabled = True
        Else
            ' Disabled until product, amount and litres or quantity are all filled in.
            cmdOK.Enabled = False
        End If


    End Sub

    Private Sub cmdOK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOK.Click

        ' Grows the array to an upper bound of the current count, keeping existing entries. With a
        ' count of 2, indices 0 to 2 exist and the new entry goes in slot 2.
        ReDim Preserve _fuelProductInfo(_fuelProductInfoCount)
        _fuelProductInfo(_fuelProductInfoCount) = New FuelProductInformation

        _fuelProductInfo(_fuelProductInfoCount).Deleted = False

        _fuelProductInfo(_fuelProductInfoCount).ProductCode = txtProd.Text
        _fuelProductInfo(_fuelProductInfoCount).Amount = txtAmount.Text

        _fuelProductInfo(_fuelProductInfoCount).VatRate = txtVatRate.Text
        _fuelProductInfo(_fuelProductInfoCount).Description = txtDescription.Text

        ' Only one of Litres or Quantity is filled; the other keeps the value the new object
        ' starts with.
        If optLitres.Checked Then
            _fuelProductInfo(_fuelProductInfoCount).Litres = txtLitres.Text
        Else
            _fuelProductInfo(_fuelProductInfoCount).Quantity = txtQuantity.Text
            ' An empty quantity is stored as "0".
            If _fuelProductInfo(_fuelProductInfoCount).Quantity = "" Then _fuelProductInfo(_fuelProductInfoCount).Quantity = "0"
        End If

        ' The count rises only after the entry is complete, so the next entry is placed after this
        ' one.
        _fuelProductInfoCount += 1

        Me.Close()

    End Sub

    Public ReadOnly Property FormCancelled() As Boolean
        Get
            FormCancelled = _formCancelled
        End Get
    End Property

    ''' <summary>
    ''' After OK this may be a different array from the one passed in, so callers read it back here.
    ''' </summary>
    Public ReadOnly Property FuelProductInfo() As FuelProductInformation()
        Get
            FuelProductInfo = _fuelProductInfo
        End Get
    End Property

    Public ReadOnly Property FuelProductInfoCount() As Integer
        Get
            FuelProductInfoCount = _fuelProductInfoCount
        End Get
    End Property

End Class
