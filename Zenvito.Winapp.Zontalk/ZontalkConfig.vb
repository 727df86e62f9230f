' Windows Forms configuration form, declared as a designer partial class. It holds the form's
' controls and six fixed texts, one for each client connection arrangement. It also holds private
' state for the loaded configuration, a profile section name, profile lookups and the current
' profile. Dispose releases the designer's component container before the base form disposes.
Imports Zenvito.Library.Zontalk

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class ZontalkConfig
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Public ToolTip1 As System.Windows.Forms.ToolTip
    ''' <summary>
    ''' WithEvents lets these controls' events be bound to handlers with Handles clauses; ToolTip1
    ''' above lacks it, so it cannot be used that way.
    ''' </summary>
    Public WithEvents chkPedDownload As System.Windows.Forms.CheckBox
    Public WithEvents chkUploadTransactionFile As System.Windows.Forms.CheckBox
    Public WithEvents chkUploadLogFiles As System.Windows.Forms.CheckBox
    Public WithEvents chkUploadAllFiles As System.Windows.Forms.CheckBox
    Public WithEvents cboPassThruType As System.Windows.Forms.ComboBox
    Public WithEvents cboOperatingMode As System.Windows.Forms.ComboBox
    Public WithEvents txtProfileName As System.Windows.Forms.TextBox
    Public WithEvents Label23 As System.Windows.Forms.Label
    Public WithEvents capDescription As System.Windows.Forms.Label
    Public WithEvents Label21 As System.Windows.Forms.Label
    Public WithEvents Label13 As System.Windows.Forms.Label
    Public WithEvents fraGeneral As System.Windows.Forms.GroupBox
    Public WithEvents txtReleaseTitle As System.Windows.Forms.TextBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox

    ''' <summary>
    ''' Stays Nothing until some code assigns it.
    ''' </summary>
    Private mstrErrorMessage As String

    ''' <summary>
    ''' Four consecutive Short values, 0 to 3, one for each named frame.
    ''' </summary>
    Private Const FRA_GENERAL As Short = 0
    Private Const FRA_COMMS As Short = 1
    Private Const FRA_CLIENT As Short = 2
    Private Const FRA_LOG As Short = 3

    ''' <summary>
    ''' Fixed explanatory texts, one for each arrangement: IP download, IP upload, IP TMS enquiry,
    ''' serial download from a Verifone device, Verifone to service pass-thru, and Verifone to
    ''' Verifone pass-thru.
    ''' </summary>
    Private Const DESC_ZONTALKSERVICECLIENT As String = "Zontalk client connects to PayRouter Zontalk Service over an IP connection and pulls down any files that are ready for download"
    Private Const DESC_ZONTALKSERVICECLIENTUPLOADFILE As String = "Zontalk client connects to PayRouter Zontalk Service over an IP connection and uploads files"
    Private Const DESC_ZONTALKSERVICECLIENTTMSENQUIRY As String = "Zontalk client connects to PayRouter Zontalk Service over an IP connection and and pulls down components (TMS Enquiry)"
    Private Const DESC_VERIFONETERMINALCLIENT As String = "Zontalk client connects to verifone Device over a serial connection and pulls down files from the Verifone device"
    Private Const DESC_VERIFONETOZONTALKSERVICEPASSTHRU As String = "Zontalk client acts as a pass-thru middle man. Zontalk client establishes an iP connection to PayRouter Zontalk Service. Zontalk client then creates a serial connection to a Verifone device. The Verifone device acts as a client to the PayRouter Zontalk Service"
    Private Const DESC_VERIFONETOVERIFONEPASSTHRU As String = "Zontalk Client acts as a pass-thru middle man. Zontalk client to establishes a serial connection to a Verifone device which acts as the server. Zontalk client establishes a connection to a second verifone device which then acts as a client to the first Verifone device"

    Private _ZontalkConfiguration As ZontalkConfiguration
    Private _ProfileSection As String


    Private _ZontalkClientProfileLookups As ZontalkClientProfileLookups

    Private _Profile As ZontalkProfile

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        ' Disposing is True only on an explicit Dispose call, so managed components are released
        ' only then and not during finalization.
        If Disposing Then
            ' components is Nothing if the designer never created a container, so the check avoids
            ' a null reference.
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        ' Runs in both cases so the base form always releases its own resources.
        MyBase.Dispose(Disposing)
    End Sub

End Class
