''' <summary>
''' The About box: program name and version. Its Wget help button sets ShowWgetHelp and closes the
''' box; ShowAbout then opens the help file.
''' </summary>
Public Class frmAbout
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Stays False when the box is left through OK or the title bar's close button, so a caller can
    ''' tell those exits apart from the help button.
    ''' </summary>
    Public ShowWgetHelp As Boolean = False

    Friend WithEvents lProduct As System.Windows.Forms.Label
    Friend WithEvents btnWgetHelp As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button

    Public Sub New()
        MyBase.New()
        Me.lProduct = New System.Windows.Forms.Label
        Me.btnWgetHelp = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.lProduct.Location = New System.Drawing.Point(8, 8)
        Me.lProduct.Size = New System.Drawing.Size(280, 48)
        ' The name and version come from the assembly's attributes, so the label follows the built
        ' program. The label is 48 high so both lines fit.
        Me.lProduct.Text = Application.ProductName & vbCrLf & "Version " & Application.ProductVersion
        Me.btnWgetHelp.Location = New System.Drawing.Point(8, 64)
        Me.btnWgetHelp.Size = New System.Drawing.Size(96, 24)
        Me.btnWgetHelp.Text = "Wget help"
        Me.btnOK.Location = New System.Drawing.Point(192, 64)
        Me.btnOK.Size = New System.Drawing.Size(96, 24)
        Me.btnOK.Text = "OK"
        ' With DialogResult set, a modal box closes on this button without any Click handler.
        ' AcceptButton lets Enter do the same.
        Me.btnOK.DialogResult = DialogResult.OK
        Me.AcceptButton = Me.btnOK
        Me.ClientSize = New System.Drawing.Size(296, 96)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.lProduct, Me.btnWgetHelp, Me.btnOK})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "About Sophos Update"
    End Sub

    ''' <summary>
    ''' If the box is shown modally, Close makes it report Cancel rather than OK, in addition to
    ''' setting the flag.
    ''' </summary>
    Private Sub btnWgetHelp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnWgetHelp.Click
        ShowWgetHelp = True
        Me.Close()
    End Sub

End Class
