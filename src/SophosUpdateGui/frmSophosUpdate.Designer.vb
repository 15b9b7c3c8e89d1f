Partial Public Class frmSophosUpdate
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents mnuCheckAtConnect As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCheckAtStartup As System.Windows.Forms.MenuItem
    Friend WithEvents mnuCheckEveryHour As System.Windows.Forms.MenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.MenuItem
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents tmrGui_refresh As System.Windows.Forms.Timer
    Friend WithEvents lServiceStatus As System.Windows.Forms.Label
    Friend WithEvents lUpdatedIDEs As System.Windows.Forms.Label
    Friend WithEvents mnuRunSystrayAtStartup As System.Windows.Forms.MenuItem
    Friend WithEvents lNewIDEs As System.Windows.Forms.Label
    Friend WithEvents lTotalIDEs As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lLastSuccesfulUpdate As System.Windows.Forms.Label
    Friend WithEvents lLastUpdate As System.Windows.Forms.Label
    Friend WithEvents mnuPopupAtStartUp As System.Windows.Forms.MenuItem
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents lStatus As System.Windows.Forms.Label
    Friend WithEvents mnuEnableInterChkRestart As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSystemTrayInfo As System.Windows.Forms.MenuItem
    Friend WithEvents mnuAbout As System.Windows.Forms.MenuItem
    Friend WithEvents lStatusText As System.Windows.Forms.Label
    Friend WithEvents lNewVersion As System.Windows.Forms.LinkLabel
    Friend WithEvents mnuHelp As System.Windows.Forms.MenuItem
    Friend WithEvents mnuSupport As System.Windows.Forms.MenuItem
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents mnuCheckForUpdates As System.Windows.Forms.MenuItem
    Friend WithEvents lVersion As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSophosUpdate))
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.lStatus = New System.Windows.Forms.Label
        Me.tmrGui_refresh = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.lVersion = New System.Windows.Forms.Label
        Me.lLastUpdate = New System.Windows.Forms.Label
        Me.lLastSuccesfulUpdate = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.lTotalIDEs = New System.Windows.Forms.Label
        Me.lNewIDEs = New System.Windows.Forms.Label
        Me.lUpdatedIDEs = New System.Windows.Forms.Label
        Me.lServiceStatus = New System.Windows.Forms.Label
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.mnuSettings = New System.Windows.Forms.MenuItem
        Me.mnuCheckAtStartup = New System.Windows.Forms.MenuItem
        Me.mnuCheckAtConnect = New System.Windows.Forms.MenuItem
        Me.mnuCheckEveryHour = New System.Windows.Forms.MenuItem
        Me.mnuRunSystrayAtStartup = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.mnuPopupAtStartUp = New System.Windows.Forms.MenuItem
        Me.mnuSystemTrayInfo = New System.Windows.Forms.MenuItem
        Me.mnuEnableInterChkRestart = New System.Windows.Forms.MenuItem
        Me.mnuExit = New System.Windows.Forms.MenuItem
        Me.mnuHelp = New System.Windows.Forms.MenuItem
        Me.mnuAbout = New System.Windows.Forms.MenuItem
        Me.mnuSupport = New System.Windows.Forms.MenuItem
        Me.mnuCheckForUpdates = New System.Windows.Forms.MenuItem
        Me.lStatusText = New System.Windows.Forms.Label
        Me.lNewVersion = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(336, 216)
        Me.btnUpdate.Name = "btnUpdate"
        Me.btnUpdate.Size = New System.Drawing.Size(96, 24)
        Me.btnUpdate.TabIndex = 0
        Me.btnUpdate.Text = "Update now"
        '
        'lStatus
        '
        Me.lStatus.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lStatus.ForeColor = System.Drawing.Color.Blue
        Me.lStatus.Location = New System.Drawing.Point(8, 104)
        Me.lStatus.Name = "lStatus"
        Me.lStatus.Size = New System.Drawing.Size(424, 24)
        Me.lStatus.TabIndex = 1
        '
        'tmrGui_refresh
        '
        Me.tmrGui_refresh.Enabled = False
        Me.tmrGui_refresh.Interval = 500
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 16)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Last Status:"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(112, 16)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Sophos version:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 32)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(104, 16)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Last Update check:"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(8, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(128, 16)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Last Successful Update:"
        '
        'lVersion
        '
        Me.lVersion.ForeColor = System.Drawing.Color.Blue
        Me.lVersion.Location = New System.Drawing.Point(144, 8)
        Me.lVersion.Name = "lVersion"
        Me.lVersion.Size = New System.Drawing.Size(144, 16)
        Me.lVersion.TabIndex = 6
        Me.lVersion.Text = "-"
        '
        'lLastUpdate
        '
        Me.lLastUpdate.ForeColor = System.Drawing.Color.Blue
        Me.lLastUpdate.Location = New System.Drawing.Point(144, 32)
        Me.lLastUpdate.Name = "lLastUpdate"
        Me.lLastUpdate.Size = New System.Drawing.Size(144, 16)
        Me.lLastUpdate.TabIndex = 7
        Me.lLastUpdate.Text = "-"
        '
        'lLastSuccesfulUpdate
        '
        Me.lLastSuccesfulUpdate.ForeColor = System.Drawing.Color.Blue
        Me.lLastSuccesfulUpdate.Location = New System.Drawing.Point(144, 56)
        Me.lLastSuccesfulUpdate.Name = "lLastSuccesfulUpdate"
        Me.lLastSuccesfulUpdate.Size = New System.Drawing.Size(144, 16)
        Me.lLastSuccesfulUpdate.TabIndex = 8
        Me.lLastSuccesfulUpdate.Text = "-"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(296, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 16)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Total IDEs:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(296, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 16)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "New IDEs:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(296, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(80, 16)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "Updated IDEs:"
        '
        'lTotalIDEs
        '
        Me.lTotalIDEs.ForeColor = System.Drawing.Color.Blue
        Me.lTotalIDEs.Location = New System.Drawing.Point(384, 8)
        Me.lTotalIDEs.Name = "lTotalIDEs"
        Me.lTotalIDEs.Size = New System.Drawing.Size(48, 16)
        Me.lTotalIDEs.TabIndex = 12
        Me.lTotalIDEs.Text = "-"
        '
        'lNewIDEs
        '
        Me.lNewIDEs.ForeColor = System.Drawing.Color.Blue
        Me.lNewIDEs.Location = New System.Drawing.Point(384, 32)
        Me.lNewIDEs.Name = "lNewIDEs"
        Me.lNewIDEs.Size = New System.Drawing.Size(48, 16)
        Me.lNewIDEs.TabIndex = 13
        Me.lNewIDEs.Text = "-"
        '
        'lUpdatedIDEs
        '
        Me.lUpdatedIDEs.ForeColor = System.Drawing.Color.Blue
        Me.lUpdatedIDEs.Location = New System.Drawing.Point(384, 56)
        Me.lUpdatedIDEs.Name = "lUpdatedIDEs"
        Me.lUpdatedIDEs.Size = New System.Drawing.Size(48, 16)
        Me.lUpdatedIDEs.TabIndex = 14
        Me.lUpdatedIDEs.Text = "-"
        '
        'lServiceStatus
        '
        Me.lServiceStatus.ForeColor = System.Drawing.Color.Blue
        Me.lServiceStatus.Location = New System.Drawing.Point(288, 80)
        Me.lServiceStatus.Name = "lServiceStatus"
        Me.lServiceStatus.Size = New System.Drawing.Size(144, 16)
        Me.lServiceStatus.TabIndex = 19
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuSettings, Me.mnuExit, Me.mnuHelp})
        '
        'mnuSettings
        '
        Me.mnuSettings.Index = 0
        Me.mnuSettings.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuCheckAtStartup, Me.mnuCheckAtConnect, Me.mnuCheckEveryHour, Me.mnuRunSystrayAtStartup, Me.MenuItem1, Me.mnuPopupAtStartUp, Me.mnuSystemTrayInfo, Me.mnuEnableInterChkRestart})
        Me.mnuSettings.Text = "&Settings"
        '
        'mnuCheckAtStartup
        '
        Me.mnuCheckAtStartup.Index = 0
        Me.mnuCheckAtStartup.RadioCheck = True
        Me.mnuCheckAtStartup.Text = "Check for updates at s&tartup"
        '
        'mnuCheckAtConnect
        '
        Me.mnuCheckAtConnect.Index = 1
        Me.mnuCheckAtConnect.RadioCheck = True
        Me.mnuCheckAtConnect.Text = "Check for updates if just connected to the &Internet"
        '
        'mnuCheckEveryHour
        '
        Me.mnuCheckEveryHour.Index = 2
        Me.mnuCheckEveryHour.RadioCheck = True
        Me.mnuCheckEveryHour.Text = "Check for updates every &hour"
        '
        'mnuRunSystrayAtStartup
        '
        Me.mnuRunSystrayAtStartup.Index = 3
        Me.mnuRunSystrayAtStartup.RadioCheck = True
        Me.mnuRunSystrayAtStartup.Text = "&Start program at startup/login"
        '
        'MenuItem1
        '
        Me.MenuItem1.Index = 4
        Me.MenuItem1.Text = "-"
        '
        'mnuPopupAtStartUp
        '
        Me.mnuPopupAtStartUp.Index = 5
        Me.mnuPopupAtStartUp.RadioCheck = True
        Me.mnuPopupAtStartUp.Text = "&Popup this window at startup"
        '
        'mnuSystemTrayInfo
        '
        Me.mnuSystemTrayInfo.Index = 6
        Me.mnuSystemTrayInfo.RadioCheck = True
        Me.mnuSystemTrayInfo.Text = "Show &notification info in system tray"
        '
        'mnuEnableInterChkRestart
        '
        Me.mnuEnableInterChkRestart.Index = 7
        Me.mnuEnableInterChkRestart.RadioCheck = True
        Me.mnuEnableInterChkRestart.Text = "&Enable 95/98/ME InterCheck restart"
        Me.mnuEnableInterChkRestart.Visible = False
        '
        'mnuExit
        '
        Me.mnuExit.Index = 1
        Me.mnuExit.Shortcut = System.Windows.Forms.Shortcut.CtrlF4
        Me.mnuExit.ShowShortcut = False
        Me.mnuExit.Text = "&Exit"
        '
        'mnuHelp
        '
        Me.mnuHelp.Index = 2
        Me.mnuHelp.MenuItems.AddRange(New System.Windows.Forms.MenuItem() {Me.mnuAbout, Me.mnuSupport, Me.mnuCheckForUpdates})
        Me.mnuHelp.Text = "Help"
        '
        'mnuAbout
        '
        Me.mnuAbout.Index = 0
        Me.mnuAbout.Text = "&About"
        '
        'mnuSupport
        '
        Me.mnuSupport.Index = 1
        Me.mnuSupport.Text = "&Internet support page"
        '
        'mnuCheckForUpdates
        '
        Me.mnuCheckForUpdates.Index = 2
        Me.mnuCheckForUpdates.Text = "&Check for updates of Sophos Update"
        '
        'lStatusText
        '
        Me.lStatusText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lStatusText.ForeColor = System.Drawing.Color.Blue
        Me.lStatusText.Location = New System.Drawing.Point(8, 136)
        Me.lStatusText.Name = "lStatusText"
        Me.lStatusText.Size = New System.Drawing.Size(424, 72)
        Me.lStatusText.TabIndex = 20
        '
        'lNewVersion
        '
        Me.lNewVersion.Location = New System.Drawing.Point(8, 216)
        Me.lNewVersion.Name = "lNewVersion"
        Me.lNewVersion.Size = New System.Drawing.Size(320, 32)
        Me.lNewVersion.TabIndex = 21
        '
        'frmSophosUpdate
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(442, 251)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lNewVersion, Me.lStatusText, Me.lServiceStatus, Me.lUpdatedIDEs, Me.lNewIDEs, Me.lTotalIDEs, Me.Label7, Me.Label6, Me.Label5, Me.lLastSuccesfulUpdate, Me.lLastUpdate, Me.lVersion, Me.Label4, Me.Label3, Me.Label2, Me.Label1, Me.lStatus, Me.btnUpdate})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmSophosUpdate"
        Me.ShowInTaskbar = False
        Me.Text = "Sophos update"
        Me.ResumeLayout(False)

    End Sub

End Class
