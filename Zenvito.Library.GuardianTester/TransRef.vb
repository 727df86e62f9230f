' Shows a dialog where the user picks how a transaction is identified: the last reference, entry
' on the addin front end, a typed positive number, an RRN, or a client transaction reference. One
' shared CheckedChanged handler keeps one option checked and enables only the input boxes that
' match it. The OK handler checks that input, stores it in private fields and closes the form only
' when the input is valid. Callers read the results through the properties after closing, and
' should check FormCancelled first.
Imports Zenvito.Library.Common

Friend Class TransRef
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Starts at -1, which means "use last transref" in the TransactionReference comment, so a form
    ''' closed without OK still reports that choice.
    ''' </summary>
    Private _transactionReference As Integer = -1
    Private _transactionRRN As String = String.Empty
    Private _cloudClientTransactionReference As String = String.Empty

    ''' <summary>
    ''' Only the Cancel button sets this, so closing the form any other way leaves it False.
    ''' </summary>
    Private _formCancelled As Boolean = False
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Give the user one last chance to exit without attempting a connection
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub cmdCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCancel.Click
        _formCancelled = True
        Me.Close()
    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Process the selected radio button, then exit
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub cmdOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdOk.Click

        ' Stays False when validation fails, so the dialog stays open and the user can correct the
        ' entry.
        Dim exitOk = False

        If optLastTransRef.Checked Then         '* Last transaction reference
            ' Choosing a mode that is not numeric leaves this field unchanged, so after an RRN or
            ' client reference entry it still holds its earlier value, -1 by default.
            _transactionReference = -1
            exitOk = True

        ElseIf optAddinEnter.Checked Then       '* Enter transaction reference on addin front-end
            _transactionReference = 0
            exitOk = True

        ElseIf optEnterTransRef.Checked Then    '* Enter transaction reference
            ' Text that converts to zero or less is rejected with a warning, because 0 and -1 are
            ' reserved for the other two modes.
            If TextUtils.ConvertToInt(txtTransRef.Text) > 0 Then
                _transactionReference = TextUtils.ConvertToInt(txtTransRef.Text)
                exitOk = True
            Else
                MessageBox.Show("Transaction reference value must be greater than zero", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        ElseIf optTransactionRRN.Checked = True Then
            ' Whitespace-only input counts as empty after Trim, and the stored value is the
            ' trimmed text.
            If String.IsNullOrEmpty(txtTransactionRRN.Text.Trim()) = False Then
                Me._transactionRRN = txtTransactionRRN.Text.Trim()
                exitOk = True
            Else
                MessageBox.Show("Please enter Transaction RRN value", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        ElseIf optClientTransactionReference.Checked = True Then
            ' Uses the same trim-and-reject-empty rule as the RRN branch.
            If String.IsNullOrEmpty(txtClientTransactionReference.Text.Trim()) = False Then
                Me._cloudClientTransactionReference = txtClientTransactionReference.Text.Trim()
                exitOk = True
            Else
                MessageBox.Show("Please enter Client Transaction Reference value", "GuardianTester", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        If exitOk Then
            Me.Close()
        End If

    End Sub

    Private Sub frmTransRef_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' Calling the handler directly applies the enabled states for the default option even if
        ' Select raised no CheckedChanged.
        optLastTransRef.Select()
        optAddinEnter_CheckedChanged(optLastTransRef, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Handles all five radio buttons. Each branch re-checks its own button and unchecks the rest,
    ''' which can raise CheckedChanged again. That re-entry finds the same button checked and
    ''' applies the same state. Branches are tested in order, so the earliest checked option wins.
    ''' </summary>
    Private Sub optAddinEnter_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles optEnterTransRef.CheckedChanged, optAddinEnter.CheckedChanged, optLastTransRef.CheckedChanged, optTransactionRRN.CheckedChanged, optClientTransactionReference.CheckedChanged

        If optAddinEnter.Checked Then
            optEnterTransRef.Checked = False
            optLastTransRef.Checked = False
            optAddinEnter.Checked = True

            optTransactionRRN.Checked = False
            optClientTransactionReference.Checked = False

            txtTransRef.Enabled = False
            txtTransactionRRN.Enabled = False
            txtClientTransactionReference.Enabled = False
            chkVoidRelatedTransactions.Enabled = False
        ElseIf optEnterTransRef.Checked Then
            optEnterTransRef.Checked = True
            optLastTransRef.Checked = False
            optAddinEnter.Checked = False

            optTransactionRRN.Checked = False
            optClientTransactionReference.Checked = False

            txtTransRef.Enabled = True
            txtTransactionRRN.Enabled = False
            txtClientTransactionReference.Enabled = False
            chkVoidRelatedTransactions.Enabled = False
        ElseIf optLastTransRef.Checked Then
            optEnterTransRef.Checked = False
            optLastTransRef.Checked = True
            optAddinEnter.Checked = False

            optTransactionRRN.Checked = False
            optClientTransactionReference.Checked = False

            txtTransRef.Enabled = False
            txtTransactionRRN.Enabled = False
            txtClientTransactionReference.Enabled = False
            chkVoidRelatedTransactions.Enabled = False
        ElseIf optTransactionRRN.Checked = True Then
            optEnterTransRef.Checked = False
            optLastTransRef.Checked = False
            optAddinEnter.Checked = False

            optTransactionRRN.Checked = True
            optClientTransactionReference.Checked = False

            txtTransRef.Enabled = False
            txtTransactionRRN.Enabled = True
            txtClientTransactionReference.Enabled = False
            ' This is the only branch that enables the void checkbox.
            chkVoidRelatedTransactions.Enabled = True
        ElseIf optClientTransactionReference.Checked Then
            optEnterTransRef.Checked = False
            optLastTransRef.Checked = False
            optAddinEnter.Checked = False

            optTransactionRRN.Checked = False
            optClientTransactionReference.Checked = True

            txtTransRef.Enabled = False
            txtTransactionRRN.Enabled = False
            txtClientTransactionReference.Enabled = True
            chkVoidRelatedTransactions.Enabled = False
        End If
    End Sub

    Private Sub txtTransRef_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles txtTransRef.KeyPress
        Dim KeyAscii As Short
        ' GetAsciiCode returns 0 for a key that should be refused. Marking the event Handled then
        ' drops the keystroke, and any other code replaces the typed character.
        KeyAscii = TextUtils.GetAsciiCode(eventArgs.KeyChar)
        eventArgs.KeyChar = Convert.ToChar(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub

    Private Sub TransRef_Closed(sender As System.Object, e As System.EventArgs) Handles Me.Closed

    End Sub

    Private Sub TransRef_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

    End Sub

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Transaction reference = -1 	                    - use last transref
    '                       = 0  	                    - call addin getGuiCmdTransRef for transref
    '                       = 1 ... number of transrefs - use this transref
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property TransactionReference() As Integer
        Get
            TransactionReference = _transactionReference
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Was this form cancelled?
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property FormCancelled() As Boolean
        Get
            FormCancelled = _formCancelled
        End Get
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Send transaction lookup instead of transaction command?
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public ReadOnly Property TransactionLookup() As Boolean
        Get
            ' Reads the checkbox directly instead of a stored field, so the value is its state at
            ' the moment of reading.
            TransactionLookup = chkTransactionLookup.Checked
        End Get
    End Property

    ''' <summary>
    ''' The setter lets a caller preset the value. OK overwrites it only when the RRN option is
    ''' chosen and the box is not empty.
    ''' </summary>
    Public Property TransactionRRN As String
        Get
            Return _transactionRRN
        End Get
        Set(value As String)
            _transactionRRN = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same rule as TransactionRRN: OK replaces the value only when the client
    ''' reference option holds text.
    ''' </summary>
    Public Property CloudClientTransactionReference As String
        Get
            Return _cloudClientTransactionReference
        End Get
        Set(value As String)
            _cloudClientTransactionReference = value
        End Set
    End Property

    Public ReadOnly Property VoidAssociatedPreauths() As Boolean
        Get
            ' Returns the checkbox state whether or not the box is currently enabled, so a tick
            ' made under the RRN option stays after switching to another option.
            Return chkVoidRelatedTransactions.Checked
        End Get
    End Property
End Class
