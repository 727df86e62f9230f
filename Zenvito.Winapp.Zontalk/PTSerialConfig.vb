' A Windows Forms dialog that edits the serial-port settings of a Zontalk profile, for either its
' server side or its client side as chosen by a constructor flag. On load, the six drop-downs are
' bound to lookup lists and set to their first entry, then the profile's stored values for the
' chosen side are selected over those defaults. OK writes the selections back into the same
' profile object and closes, so the caller sees the changes through its own reference. Errors are
' logged, and on OK they are also shown to the user.
Imports Zenvito.Library.Common
Imports Zenvito.Library.Communications
Imports Zenvito.Library.Zontalk

Public Class PTSerialConfig

    Public Property ZontalkClientProfileLookups As ZontalkClientProfileLookups
    Public Property Profile As ZontalkProfile

    ''' <summary>
    ''' True makes both FillFields and OK_Click read and write the Server* fields, False the Client*
    ''' fields.
    ''' </summary>
    Public Property IsServerConfiguration As Boolean

    ''' <summary>
    ''' All three properties must be set here, before Load, because InitFields and FillFields read
    ''' them.
    ''' </summary>
    Public Sub New(profileLookups As ZontalkClientProfileLookups, zontalkProfile As ZontalkProfile, serverConfiguration As Boolean)
        ' This call is required by the designer.
        InitializeComponent()
        Me.ZontalkClientProfileLookups = profileLookups
        Me.Profile = zontalkProfile
        Me.IsServerConfiguration = serverConfiguration
    End Sub


    ''' <summary>
    ''' InitFields must run first, since selecting a stored value needs the data sources already
    ''' bound. Any exception is logged and swallowed, so the form still shows with whatever was set
    ''' before the failure.
    ''' </summary>
    Private Sub PTSerialConfig_Load(eventSender As Object, eventArgs As EventArgs) Handles MyBase.Load
        Try
            InitFields()
            FillFields()
        Catch ex As Exception
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fatal, ex.ToString(), 0, Nothing, -1)
        End Try
    End Sub

    Private Sub InitFields()
        Try

            ' Each lookup item shows its Value, while its Key is what SelectedValue returns and
            ' what FillFields matches against. SelectedIndex 0 gives a default and throws if the
            ' lookup is empty, which Load then logs.
            cboPort.DataSource = ZontalkClientProfileLookups.Ports
            cboPort.DisplayMember = "Value"
            cboPort.ValueMember = "Key"
            cboPort.SelectedIndex = 0


            cboBaudRate.DataSource = ZontalkClientProfileLookups.BaudRates
            cboBaudRate.DisplayMember = "Value"
            cboBaudRate.ValueMember = "Key"
            cboBaudRate.SelectedIndex = 0

            cboParity.DataSource = ZontalkClientProfileLookups.Parity
            cboParity.DisplayMember = "Value"
            cboParity.ValueMember = "Key"
            cboParity.SelectedIndex = 0

            cboDatabits.DataSource = ZontalkClientProfileLookups.DataBits
            cboDatabits.DisplayMember = "Value"
            cboDatabits.ValueMember = "Key"
            cboDatabits.SelectedIndex = 0

            cboStopbit.DataSource = ZontalkClientProfileLookups.StopBits
            cboStopbit.DisplayMember = "Value"
            cboStopbit.ValueMember = "Key"
            cboStopbit.SelectedIndex = 0

            cboFlowControl.DataSource = ZontalkClientProfileLookups.SerialFlowControls
            cboFlowControl.DisplayMember = "Value"
            cboFlowControl.ValueMember = "Key"
            cboFlowControl.SelectedIndex = 0

            ' Autobaud starts unchecked and FillFields then overwrites it from the profile.
            chkAutobaud.CheckState = System.Windows.Forms.CheckState.Unchecked
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub FillFields()
        Try
            If Me.IsServerConfiguration Then
                ' An empty port or a zero baud rate keeps the first-entry default from InitFields.
                If Not String.IsNullOrEmpty(Me.Profile.ServerComPort) Then
                    cboPort.SelectedValue = Me.Profile.ServerComPort
                End If
                If Me.Profile.ServerBaudRate <> 0 Then
                    ' The baud rate is matched as text, so a stored 9600 selects the item whose
                    ' Key is "9600".
                    cboBaudRate.SelectedValue = Me.Profile.ServerBaudRate.ToString()
                End If

                ' These four are set without a guard and select an item only if its Key compares
                ' equal to the stored value.
                cboParity.SelectedValue = Me.Profile.ServerParity
                cboDatabits.SelectedValue = Me.Profile.ServerDatabits
                cboStopbit.SelectedValue = Me.Profile.ServerStopbit
                cboFlowControl.SelectedValue = Me.Profile.ServerFlowControl
            Else
                If Not String.IsNullOrEmpty(Me.Profile.ClientComPort) Then
                    cboPort.SelectedValue = Me.Profile.ClientComPort
                End If
                If Me.Profile.ClientBaudRate <> 0 Then
                    cboBaudRate.SelectedValue = Me.Profile.ClientBaudRate.ToString()
                End If

                cboParity.SelectedValue = Me.Profile.ClientParity
                cboDatabits.SelectedValue = Me.Profile.ClientDatabits
                cboStopbit.SelectedValue = Me.Profile.ClientStopbit
                cboFlowControl.SelectedValue = Me.Profile.ClientFlowControl
            End If

            ' A single Autobaud flag is used for both the server and the client side.
            chkAutobaud.Checked = Me.Profile.Autobaud
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Sub Cancel_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdCancel.Click
        ' Closes without writing anything more; fields that a failed OK had already set keep
        ' their new values.
        Me.Close()
    End Sub

    Private Sub OK_Click(eventSender As Object, eventArgs As EventArgs) Handles cmdOK.Click
        Try

            If Me.IsServerConfiguration Then
                ' Convert.ToInt32 turns the Key "9600" into 9600. A Nothing selection becomes 0,
                ' which FillFields treats as unset.
                Me.Profile.ServerComPort = Convert.ToString(cboPort.SelectedValue)
                Me.Profile.ServerBaudRate = Convert.ToInt32(cboBaudRate.SelectedValue)
                ' Enum.Parse takes the key's text as a member name or a number. An empty selection
                ' gives "", which throws. The catch logs it and tells the user, the dialog stays
                ' open and the server fields set above keep their new values.
                Me.Profile.ServerParity = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialParity), Convert.ToString(cboParity.SelectedValue)), SerialDeviceParameters.SerialParity)
                Me.Profile.ServerDatabits = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialDataBits), Convert.ToString(cboDatabits.SelectedValue)), SerialDeviceParameters.SerialDataBits)
                Me.Profile.ServerStopbit = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialStopBit), Convert.ToString(cboStopbit.SelectedValue)), SerialDeviceParameters.SerialStopBit)
                Me.Profile.ServerFlowControl = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialFlowControl), Convert.ToString(cboFlowControl.SelectedValue)), SerialDeviceParameters.SerialFlowControl)
            Else
                ' The client branch mirrors the server branch field for field.
                Me.Profile.ClientComPort = Convert.ToString(cboPort.SelectedValue)
                Me.Profile.ClientBaudRate = Convert.ToInt32(cboBaudRate.SelectedValue)
                Me.Profile.ClientParity = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialParity), Convert.ToString(cboParity.SelectedValue)), SerialDeviceParameters.SerialParity)
                Me.Profile.ClientDatabits = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialDataBits), Convert.ToString(cboDatabits.SelectedValue)), SerialDeviceParameters.SerialDataBits)
                Me.Profile.ClientStopbit = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialStopBit), Convert.ToString(cboStopbit.SelectedValue)), SerialDeviceParameters.SerialStopBit)
                Me.Profile.ClientFlowControl = CType(System.Enum.Parse(GetType(SerialDeviceParameters.SerialFlowControl), Convert.ToString(cboFlowControl.SelectedValue)), SerialDeviceParameters.SerialFlowControl)
            End If

            ' Close is reached only when every field above converted without an exception.
            Me.Profile.Autobaud = chkAutobaud.Checked
            Me.Close()
        Catch ex As Exception
            ' The failure is logged at Fatal level and reported to the user, and the form stays
            ' open so the user can change the selection and press OK again.
            ApplicationLog.Log(ApplicationLog.LogFileSeverity.Fatal, ex.ToString(), 0, Nothing, -1)
            MsgBox("Failed saving serial settings." & vbNewLine & ex.Message, vbOKOnly Or vbExclamation)
        End Try
    End Sub


End Class
