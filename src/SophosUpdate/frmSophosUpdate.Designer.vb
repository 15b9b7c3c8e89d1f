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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents lUpdatedIDEs As System.Windows.Forms.Label
    Friend WithEvents lNewIDEs As System.Windows.Forms.Label
    Friend WithEvents chkCheckAtStartup As System.Windows.Forms.CheckBox
    Friend WithEvents lTotalIDEs As System.Windows.Forms.Label
    Friend WithEvents lStatus As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lVersion As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents lLastUpdate As System.Windows.Forms.Label
    Friend WithEvents lLastSuccesfulUpdate As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(frmSophosUpdate))
        Me.btnUpdate = New System.Windows.Forms.Button()
        Me.lStatus = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lVersion = New System.Windows.Forms.Label()
        Me.lLastUpdate = New System.Windows.Forms.Label()
        Me.lLastSuccesfulUpdate = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lTotalIDEs = New System.Windows.Forms.Label()
        Me.lNewIDEs = New System.Windows.Forms.Label()
        Me.lUpdatedIDEs = New System.Windows.Forms.Label()
        Me.chkCheckAtStartup = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(336, 152)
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
        Me.lStatus.Size = New System.Drawing.Size(424, 32)
        Me.lStatus.TabIndex = 1
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 80)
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
        Me.Label2.Text = "Version:"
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
        Me.lVersion.Size = New System.Drawing.Size(112, 16)
        Me.lVersion.TabIndex = 6
        Me.lVersion.Text = "-"
        '
        'lLastUpdate
        '
        Me.lLastUpdate.ForeColor = System.Drawing.Color.Blue
        Me.lLastUpdate.Location = New System.Drawing.Point(144, 32)
        Me.lLastUpdate.Name = "lLastUpdate"
        Me.lLastUpdate.Size = New System.Drawing.Size(112, 16)
        Me.lLastUpdate.TabIndex = 7
        Me.lLastUpdate.Text = "-"
        '
        'lLastSuccesfulUpdate
        '
        Me.lLastSuccesfulUpdate.ForeColor = System.Drawing.Color.Blue
        Me.lLastSuccesfulUpdate.Location = New System.Drawing.Point(144, 56)
        Me.lLastSuccesfulUpdate.Name = "lLastSuccesfulUpdate"
        Me.lLastSuccesfulUpdate.Size = New System.Drawing.Size(112, 16)
        Me.lLastSuccesfulUpdate.TabIndex = 8
        Me.lLastSuccesfulUpdate.Text = "-"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(264, 8)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 16)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Total IDEs:"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(264, 32)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(72, 16)
        Me.Label6.TabIndex = 10
        Me.Label6.Text = "New IDEs:"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(264, 56)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(80, 16)
        Me.Label7.TabIndex = 11
        Me.Label7.Text = "Updated IDEs:"
        '
        'lTotalIDEs
        '
        Me.lTotalIDEs.ForeColor = System.Drawing.Color.Blue
        Me.lTotalIDEs.Location = New System.Drawing.Point(352, 8)
        Me.lTotalIDEs.Name = "lTotalIDEs"
        Me.lTotalIDEs.Size = New System.Drawing.Size(48, 16)
        Me.lTotalIDEs.TabIndex = 12
        Me.lTotalIDEs.Text = "-"
        '
        'lNewIDEs
        '
        Me.lNewIDEs.ForeColor = System.Drawing.Color.Blue
        Me.lNewIDEs.Location = New System.Drawing.Point(352, 32)
        Me.lNewIDEs.Name = "lNewIDEs"
        Me.lNewIDEs.Size = New System.Drawing.Size(48, 16)
        Me.lNewIDEs.TabIndex = 13
        Me.lNewIDEs.Text = "-"
        '
        'lUpdatedIDEs
        '
        Me.lUpdatedIDEs.ForeColor = System.Drawing.Color.Blue
        Me.lUpdatedIDEs.Location = New System.Drawing.Point(352, 56)
        Me.lUpdatedIDEs.Name = "lUpdatedIDEs"
        Me.lUpdatedIDEs.Size = New System.Drawing.Size(48, 16)
        Me.lUpdatedIDEs.TabIndex = 14
        Me.lUpdatedIDEs.Text = "-"
        '
        'chkCheckAtStartup
        '
        Me.chkCheckAtStartup.Location = New System.Drawing.Point(8, 144)
        Me.chkCheckAtStartup.Name = "chkCheckAtStartup"
        Me.chkCheckAtStartup.Size = New System.Drawing.Size(216, 16)
        Me.chkCheckAtStartup.TabIndex = 15
        Me.chkCheckAtStartup.Text = "Check for updates at startup"
        '
        'frmSophosUpdate
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(448, 190)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.chkCheckAtStartup, Me.lUpdatedIDEs, Me.lNewIDEs, Me.lTotalIDEs, Me.Label7, Me.Label6, Me.Label5, Me.lLastSuccesfulUpdate, Me.lLastUpdate, Me.lVersion, Me.Label4, Me.Label3, Me.Label2, Me.Label1, Me.lStatus, Me.btnUpdate})
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmSophosUpdate"
        Me.Text = "Sophos update"
        Me.ResumeLayout(False)

    End Sub

End Class
