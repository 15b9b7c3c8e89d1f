' Windows Forms window that starts an update through a SophosUpdate instance and shows its
' progress: a timer repeatedly calls GetRegstatus and copies its status fields into labels. The
' check-at-startup choice is stored under SophosUpdate\Settings\CheckAtStartup, defaults to 1, and
' triggers an update at load.
Imports System
Imports system.drawing
Imports System.Windows.Forms

Imports Microsoft.Win32

Partial Public Class frmSophosUpdate

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    Dim SU As New SophosUpdate


    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New frmSophosUpdate())
    End Sub

    Private Sub frmSophosUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lStatus.Text = SU.LastStatus

        ' GetSetting returns a string, so the stored "1" or "0" becomes a Boolean through CBool.
        chkCheckAtStartup.Checked = CBool(GetSetting("SophosUpdate", "Settings", "CheckAtStartup", 1))
        If chkCheckAtStartup.Checked Then
            ' Both arguments are ignored by the click handler, so passing Nothing is harmless.
            btnUpdate_Click(Me, Nothing)
        End If

    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        SU.DoAsync()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        SU.GetRegstatus()

        lStatus.Text = SU.LastStatus
        ' New Date(0) is zero ticks, treated as no update recorded yet.
        lLastSuccesfulUpdate.Text = IIf(SU.LastSuccessfulUpdate = New Date(0), "Never", SU.LastSuccessfulUpdate)
        lLastUpdate.Text = IIf(SU.LastUpdate = New Date(0), "Never", SU.LastUpdate)
        lTotalIDEs.Text = SU.TotalIDEs
        lUpdatedIDEs.Text = SU.UpdatedIDEs
        lNewIDEs.Text = SU.NewIDEs
        lVersion.Text = SU.SophosVersion
        ' The button follows Busy as of the latest tick only.
        btnUpdate.Enabled = Not SU.Busy
    End Sub

    Private Sub chkCheckAtStartup_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkCheckAtStartup.CheckedChanged
        ' Stores 1 or 0 so the CBool in Load reads it back.
        SaveSetting("SophosUpdate", "Settings", "CheckAtStartup", IIf(chkCheckAtStartup.Checked, 1, 0))
    End Sub
End Class
