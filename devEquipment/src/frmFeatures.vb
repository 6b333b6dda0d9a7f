' Holds the designer-side half of a Windows Forms dialog: the control fields, the private state
' that the form's other code shares, the constructor and the disposal override. The controls cover
' forwarding rules (checkbox and text box pairs, radio button pairs), exclusion text boxes, the
' grdAnywhere grid, and old and new password boxes. The controls are declared WithEvents so that
' event handlers in the rest of the partial class can attach to them with Handles clauses. The
' constructor fills these fields before any other member can use them.
Option Explicit On

Imports UCClient
Imports System.Web.Services
Imports System.Net


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class frmFeatures
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declaring a field WithEvents means that assigning a new control to it detaches any
    ''' Handles-bound handlers from the old control and attaches them to the new one. Friend access
    ''' lets other code in the same assembly reach the controls directly.
    ''' </summary>
    Friend WithEvents OK As System.Windows.Forms.Button
    Friend WithEvents Cancel As System.Windows.Forms.Button
    Friend WithEvents txtForwardUnavail As System.Windows.Forms.TextBox
    Friend WithEvents Tabs As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents chkForwardNoAns As System.Windows.Forms.CheckBox
    Friend WithEvents txtForwardNoAns As System.Windows.Forms.TextBox
    Friend WithEvents chkForwardBusy As System.Windows.Forms.CheckBox
    Friend WithEvents txtForwardBusy As System.Windows.Forms.TextBox
    Friend WithEvents chkForwardAll As System.Windows.Forms.CheckBox
    Friend WithEvents txtForwardAll As System.Windows.Forms.TextBox
    Friend WithEvents chkForwardUnavail As System.Windows.Forms.CheckBox
    Friend WithEvents chkRemote As System.Windows.Forms.CheckBox
    Friend WithEvents txtRemote As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents chkDnd As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents chkHideTel As System.Windows.Forms.CheckBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents chkAnywhereAll As System.Windows.Forms.CheckBox
    Friend WithEvents lAnywhereAll As System.Windows.Forms.Label
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents Label18 As System.Windows.Forms.Label
    ''' <summary>
    ''' The grid's columns are declared further down as their own fields (Column1 through
    ''' colCallControl), so code can refer to a column by name instead of by index. Several of them
    ''' are checkbox columns, whose cell values are Boolean.
    ''' </summary>
    Friend WithEvents grdAnywhere As System.Windows.Forms.DataGridView
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage8 As System.Windows.Forms.TabPage
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents lAvailableIn As System.Windows.Forms.Label
    ''' <summary>
    ''' Each radio button pair belongs to one choice. If two buttons share a container, checking one
    ''' clears the other, so the checked state of one button is enough to read the choice.
    ''' </summary>
    Friend WithEvents radInNoans2 As System.Windows.Forms.RadioButton
    Friend WithEvents radInNoans1 As System.Windows.Forms.RadioButton
    Friend WithEvents radInBusy2 As System.Windows.Forms.RadioButton
    Friend WithEvents radInBusy1 As System.Windows.Forms.RadioButton
    Friend WithEvents txtInAlso As System.Windows.Forms.TextBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents txtInBusyForward As System.Windows.Forms.TextBox
    Friend WithEvents txtInNoansForward As System.Windows.Forms.TextBox
    Friend WithEvents txtOutForward As System.Windows.Forms.TextBox
    Friend WithEvents radOut2 As System.Windows.Forms.RadioButton
    Friend WithEvents radOut1 As System.Windows.Forms.RadioButton
    Friend WithEvents txtOutEmail As System.Windows.Forms.TextBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents lAvailableOut As System.Windows.Forms.Label
    Friend WithEvents chkOutEmail As System.Windows.Forms.CheckBox
    Friend WithEvents txtBusyExclude3 As System.Windows.Forms.TextBox
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents lBusy As System.Windows.Forms.Label
    Friend WithEvents txtBusyForward As System.Windows.Forms.TextBox
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents txtUnavailForward As System.Windows.Forms.TextBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents lUnavailable As System.Windows.Forms.Label
    Friend WithEvents radUnavail2 As System.Windows.Forms.RadioButton
    Friend WithEvents radUnavail1 As System.Windows.Forms.RadioButton
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents txtBusyExclude1 As System.Windows.Forms.TextBox
    Friend WithEvents txtBusyExclude2 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnavailExclude1 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnavailExclude2 As System.Windows.Forms.TextBox
    Friend WithEvents txtUnavailExclude3 As System.Windows.Forms.TextBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    ''' <summary>
    ''' The rings text box sits next to the seconds label. The form keeps both as separate fields,
    ''' so code can update them together.
    ''' </summary>
    Friend WithEvents txtForwardNoAnsRings As System.Windows.Forms.TextBox
    Friend WithEvents lForwardNoAnsSecs As System.Windows.Forms.Label
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colDiversionInhibit As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colAnswerConfirm As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents colCallControl As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents TabPage9 As System.Windows.Forms.TabPage
    ''' <summary>
    ''' The password fields are plain TextBox controls. Any masking or comparison between the two
    ''' new-password boxes comes from their settings or the form's code, not from the type.
    ''' </summary>
    Friend WithEvents txtNewPassword2 As System.Windows.Forms.TextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents txtNewPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents txtOldPassword As System.Windows.Forms.TextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents lblPasswordImg As System.Windows.Forms.Label

    ''' <summary>
    ''' These private fields hold state shared by the form's instance methods, and they live as long
    ''' as the form instance does.
    ''' </summary>
    Private m_url As String
    ''' <summary>
    ''' Because of As New, one dbPacket is created for each form instance when the form is
    ''' constructed, before the constructor body runs.
    ''' </summary>
    Private m_services As New dbPacket
    ''' <summary>
    ''' The credential starts as Nothing and stays that way until some code assigns it, so any use
    ''' of it must allow for that.
    ''' </summary>
    Private m_cred As NetworkCredential
    Private m_creds As String = ""
    ''' <summary>
    ''' The field is initialised to True, so anything that reads it before an assignment sees True.
    ''' The spelling is as declared and must be matched wherever the field is used.
    ''' </summary>
    Private m_Availablility As Boolean = True
    ''' <summary>
    ''' Friend access lets code elsewhere in the assembly read or assign the device. Its initial
    ''' value is Nothing, so code that uses it has to handle the case where no device has been set.
    ''' </summary>
    Friend m_Device As Device = Nothing
    Private m_DelLoc As String = ""

    ''' <summary>
    ''' InitializeComponent must run first, because until it does every WithEvents control field is
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base class disposal still runs if disposing the
        ' component container throws.
        Try
            ' When disposing is False the call comes from finalization, and managed objects must
            ' not be touched then. The container may also be Nothing if no component was ever
            ' added to it.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base Form disposal releases the window handle and the child controls. It runs on
            ' both the disposing and finalizing paths.
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
