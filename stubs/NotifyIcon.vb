' Stand-in for ShellComponents.NotifyIcon, an outside tray icon component: wraps Windows Forms'
' NotifyIcon with just the members that the tray program uses.
Namespace Global.ShellComponents

    Public Class NotifyIcon
        Implements IDisposable

        Private WithEvents niIcon As New System.Windows.Forms.NotifyIcon

        Public Event MouseDown As MouseEventHandler
        Public Event DoubleClick As EventHandler

        Property Icon() As System.Drawing.Icon
            Get
                Return niIcon.Icon
            End Get
            Set(ByVal Value As System.Drawing.Icon)
                niIcon.Icon = Value
            End Set
        End Property

        Property Visible() As Boolean
            Get
                Return niIcon.Visible
            End Get
            Set(ByVal Value As Boolean)
                niIcon.Visible = Value
            End Set
        End Property

        Property ContextMenu() As ContextMenu
            Get
                Return niIcon.ContextMenu
            End Get
            Set(ByVal Value As ContextMenu)
                niIcon.ContextMenu = Value
            End Set
        End Property

        ' The tooltip.
        Property Text() As String
            Get
                Return niIcon.Text
            End Get
            Set(ByVal Value As String)
                niIcon.Text = Value
            End Set
        End Property

        ' The major version of the system's shell32.dll; 0 where there is none.
        ReadOnly Property ShellVersion() As Integer
            Get
                Dim sShell32 As String = IO.Path.Combine(Environment.SystemDirectory, "shell32.dll")
                If Not IO.File.Exists(sShell32) Then Return 0
                Return FileVersionInfo.GetVersionInfo(sShell32).FileMajorPart
            End Get
        End Property

        Public Sub ShowBalloonTip(ByVal iTimeout As Integer, ByVal sTitle As String, ByVal sText As String, ByVal tiIcon As ToolTipIcon)
            niIcon.ShowBalloonTip(iTimeout, sTitle, sText, tiIcon)
        End Sub

        Private Sub niIcon_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles niIcon.MouseDown
            RaiseEvent MouseDown(Me, e)
        End Sub

        Private Sub niIcon_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles niIcon.DoubleClick
            RaiseEvent DoubleClick(Me, e)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            niIcon.Dispose()
        End Sub

    End Class

End Namespace
