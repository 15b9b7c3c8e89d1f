' A tray-resident Windows Forms front end that shows the state held in the shared SophosUpdateCls
' instance SU and starts updates and version checks. Load refuses a second copy per user through a
' named mutex, builds the notify icon and its menu, and parks the window off screen. A GUI timer
' then polls SU on each tick to refresh labels, animate the icon and raise balloon tips. After ten
' warm-up ticks the timer also decides whether a running service handles updates or the form
' starts them itself: at startup, on a new IP address, hourly, or on request. Updates and version
' checks run on background threads, which exit aborts and joins; closing while visible only hides
' the form, and the real close disposes the icon and releases the mutex.
Imports System.Reflection
Imports System.Resources
Imports System.Threading


Partial Public Class frmSophosUpdate

    ''' <summary>
    ''' The update thread; StartUpdate checks IsAlive so only one runs at a time, and hdlExit aborts
    ''' and joins it.
    ''' </summary>
    Dim thrUpdate As Thread
    Dim thrVersionCheck As Thread
    Dim thrSUVersionCheck As Thread
    ''' <summary>
    ''' Per-user mutex created and taken in AlreadyRunning, held for the life of the form and closed
    ''' in the Closing handler.
    ''' </summary>
    Dim mtSUform As Mutex
    ''' <summary>
    ''' Date this process last started a version check; together with the date stored in SU it
    ''' limits each check to once per day.
    ''' </summary>
    Dim dLastVersionCheck As Date
    Dim dLastSUVersionCheck As Date

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

#Region " Create notifyicon "
    ''' <summary>
    ''' Loaded from embedded resources; the timer tick picks one of these for the tray icon on every
    ''' tick.
    ''' </summary>
    Dim mSearchIcon As System.Drawing.Icon
    Dim mAlertIcon As System.Drawing.Icon
    Dim mBusyIcon As System.Drawing.Icon
    Dim mNotConnectedIcon As System.Drawing.Icon
    Dim mSearchIcon2 As System.Drawing.Icon
    ''' <summary>
    ''' WithEvents so the MouseDown and DoubleClick handlers attach; Load also treats a non-Nothing
    ''' value as proof that it already ran.
    ''' </summary>
    Private WithEvents niNotifyIcon As ShellComponents.NotifyIcon

    ''' <summary>
    ''' Loads the five icons, creates the notify icon if none exists, builds its context menu and
    ''' sets the tooltip limit from the shell version: 5 or newer allows 127 characters, older
    ''' shells 63.
    ''' </summary>
    Private Sub InitializeNotifyicon()

        mSearchIcon = New System.Drawing.Icon(GetType(frmSophosUpdate).Assembly.GetManifestResourceStream("SophosUpdateGui.SophosUpdate1.ico"))
        mAlertIcon = New System.Drawing.Icon(GetType(frmSophosUpdate).Assembly.GetManifestResourceStream("SophosUpdateGui.SophosUpdate2.ico"))
        mBusyIcon = New System.Drawing.Icon(GetType(frmSophosUpdate).Assembly.GetManifestResourceStream("SophosUpdateGui.SophosUpdate3.ico"))
        mNotConnectedIcon = New System.Drawing.Icon(GetType(frmSophosUpdate).Assembly.GetManifestResourceStream("SophosUpdateGui.SophosUpdate4.ico"))
        mSearchIcon2 = New System.Drawing.Icon(GetType(frmSophosUpdate).Assembly.GetManifestResourceStream("SophosUpdateGui.SophosUpdate5.ico"))

        If niNotifyIcon Is Nothing Then
            niNotifyIcon = New ShellComponents.NotifyIcon()
        End If

        ' Set the properties for the Icon
        niNotifyIcon.Icon = mSearchIcon
        niNotifyIcon.Visible = True

        ' The bound 4 declares five elements, indices 0 to 4, one per menu entry.
        Dim mnuItems(4) As MenuItem
        mnuItems(0) = New MenuItem("Exit", New EventHandler(AddressOf Me.hdlExit))
        mnuItems(1) = New MenuItem("-")
        mnuItems(2) = New MenuItem("Update now!", New EventHandler(AddressOf btnUpdate_Click))
        mnuItems(3) = New MenuItem("Settings...", New EventHandler(AddressOf hdlSettings))
        ' Bold default entry; Settings uses the same handler as double-clicking the icon.
        mnuItems(3).DefaultItem = True
        mnuItems(4) = New MenuItem("About", New EventHandler(AddressOf hdlAbout))
        ' Kept so hdlContextMenu can re-enable or disable it each time the menu opens.
        Me.mnuUpdateNow = mnuItems(2)
        If SU.IsUser = True Then
            Me.mnuUpdateNow.Enabled = False
        End If

        ' Create the popup context menu
        Dim popup As New ContextMenu(mnuItems)
        ' And wire it up to the icon.
        niNotifyIcon.ContextMenu = popup
        If niNotifyIcon.ShellVersion >= 5 Then
            MaxTooltipLen = 127
        Else
            MaxTooltipLen = 63
        End If

    End Sub

    ''' <summary>
    ''' Enablement is recomputed on each mouse press on the icon, so a change in SU.IsUser shows on
    ''' the next menu. The check mark of mnuPopupAtStartUp follows SU.PopupAtStartUp.
    ''' </summary>
    Private Sub hdlContextMenu(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles niNotifyIcon.MouseDown

        Dim bisUser As Boolean

        bisUser = SU.IsUser
        Me.mnuCheckAtStartup.Enabled = Not bisUser
        Me.mnuCheckAtConnect.Enabled = Not bisUser
        Me.mnuCheckEveryHour.Enabled = Not bisUser
        Me.mnuPopupAtStartUp.Checked = SU.PopupAtStartUp
        Me.mnuPopupAtStartUp.Enabled = Not bisUser
        Me.btnUpdate.Visible = Not bisUser
        mnuUpdateNow.Enabled = Not bisUser

        ' A right click while the window sits in the taskbar hides it and closes any open About
        ' dialog before the menu appears.
        If ShowInTaskbar And e.Button = MouseButtons.Right Then
            ShowInTaskbar = False
            Me.Hide()

            If Not gfabout Is Nothing Then gfabout.Close()
        End If

    End Sub

    Private Sub hdlSettings(ByVal sender As Object, ByVal e As System.EventArgs) Handles niNotifyIcon.DoubleClick

        ' Load parks the window at Left -10000; the first show moves it back to the position saved
        ' in frmLeft.
        If Me.Left < 0 Then Me.Left = frmLeft

        ShowInTaskbar = True
        Me.Show()
        Me.Activate()

    End Sub

    ''' <summary>
    ''' ShowAbout runs on its own thread, so the tray menu handler returns while the modal dialog is
    ''' open.
    ''' </summary>
    Private Sub hdlAbout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim thrAbout As New Thread(AddressOf ShowAbout)
        thrAbout.Start()
    End Sub

    ''' <summary>
    ''' Non-Nothing only while the About dialog is open; a second request activates it instead of
    ''' opening another, and the Closing handler closes it.
    ''' </summary>
    Private Shared gfabout As frmAbout

    ''' <summary>
    ''' ShowDialog blocks this thread until the dialog closes; then the wget help file under
    ''' SU.AppRoot may be opened, and gfabout is reset so the next request builds a fresh dialog.
    ''' </summary>
    Private Sub ShowAbout()
        If gfabout Is Nothing Then
            gfabout = New frmAbout
            gfabout.ShowDialog()
            If gfabout.ShowWgetHelp Then
                Try
                    Shell("winhlp32.exe """ & SU.AppRoot & "wget.hlp""", AppWinStyle.NormalFocus)
                Catch
                    MsgBox("The Wget help file could not opened! " & Err.Description, MsgBoxStyle.Exclamation, "Sophos Update")
                End Try
            End If
            gfabout = Nothing
        Else
            gfabout.Activate()
        End If
    End Sub

    ''' <summary>
    ''' Each background thread that exists and is not already aborted is aborted and then joined, so
    ''' none still touches SU or the form while it closes.
    ''' </summary>
    Private Sub hdlExit(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not thrUpdate Is Nothing AndAlso thrUpdate.ThreadState <> System.Threading.ThreadState.Aborted Then
            thrUpdate.Abort()
            thrUpdate.Join()
        End If
        'wait for version checking threads
        If Not thrVersionCheck Is Nothing AndAlso thrVersionCheck.ThreadState <> System.Threading.ThreadState.Aborted Then
            thrVersionCheck.Abort()
            thrVersionCheck.Join()
        End If
        If Not thrSUVersionCheck Is Nothing AndAlso thrSUVersionCheck.ThreadState <> System.Threading.ThreadState.Aborted Then
            thrSUVersionCheck.Abort()
            thrSUVersionCheck.Join()
        End If
        ' Hiding first makes Visible False, so the Closing handler takes its real-close branch
        ' instead of cancelling.
        Me.Hide()
        Me.Close()
    End Sub

    ''' <summary>
    ''' While visible, closing only hides the window and cancels, so the program stays in the tray;
    ''' when hidden it stops the timer, so the tick no longer touches the icon, then disposes the
    ''' icon and closes the mutex, ignoring any errors.
    ''' </summary>
    Private Sub frmSophosUpdate_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Not gfabout Is Nothing Then gfabout.Close()
        If Me.Visible = True Then
            ShowInTaskbar = False
            Me.Hide()
            e.Cancel = True
        Else
            Me.tmrGui_refresh.Enabled = False
            Try
                niNotifyIcon.Dispose()
            Catch
            End Try
            Try
                mtSUform.Close()
                Me.niNotifyIcon.Visible = False
            Catch
            End Try
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Shared by the form, its menus and the background threads; every setting and status shown
    ''' comes from this object.
    ''' </summary>
    Private Shared SU As New SolsaTo.SophosUpdateCls("")
    Private Shared bUseService As Boolean = False
    ''' <summary>
    ''' Counts down the warm-up ticks; bInitializing stays True until it reaches zero.
    ''' </summary>
    Private Shared iInitializing As Integer = 10
    Private Shared bInitializing As Boolean = True
    ''' <summary>
    ''' Default for older shells; InitializeNotifyicon raises it to 127 on shell version 5 or newer.
    ''' </summary>
    Private Shared MaxTooltipLen As Integer = 63
    ''' <summary>
    ''' Minute and hour seen on the previous tick, so the hourly trigger fires once instead of on
    ''' every tick within the trigger minute.
    ''' </summary>
    Private Shared iPrevHour As Integer
    Private Shared iPrevMin As Integer
    ''' <summary>
    ''' Minute past each hour at which the hourly check runs, taken from the clock when warm-up
    ''' ends.
    ''' </summary>
    Private Shared iMinTrig As Integer
    Private Shared iMin As Integer
    Private Shared iHour As Integer
    ''' <summary>
    ''' IP address seen on the previous tick; a change counts as a new network connection.
    ''' </summary>
    Private Shared sLastIP As String

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New frmSophosUpdate)
    End Sub

    Dim mnuUpdateNow As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' The form's Left before Load moved it off screen.
    ''' </summary>
    Dim frmLeft As Integer

    ''' <summary>
    ''' This and the following option handlers each flip the check mark and write the new state to
    ''' the matching SU property.
    ''' </summary>
    Private Sub mnuCheckAtStartup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCheckAtStartup.Click
        mnuCheckAtStartup.Checked = Not mnuCheckAtStartup.Checked
        SU.CheckAtStartup = mnuCheckAtStartup.Checked
    End Sub

    Private Sub mnuCheckAtConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCheckAtConnect.Click
        mnuCheckAtConnect.Checked = Not mnuCheckAtConnect.Checked
        SU.CheckAtConnect = mnuCheckAtConnect.Checked
    End Sub

    Private Sub mnuCheckEveryHour_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCheckEveryHour.Click
        mnuCheckEveryHour.Checked = Not mnuCheckEveryHour.Checked
        SU.CheckEveryHour = mnuCheckEveryHour.Checked
    End Sub

    Private Sub mnuRunSystrayAtStartup_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuRunSystrayAtStartup.Click
        mnuRunSystrayAtStartup.Checked = Not mnuRunSystrayAtStartup.Checked
        SU.RunSystrayAtStartup = mnuRunSystrayAtStartup.Checked
    End Sub

    ''' <summary>
    ''' Only hides the window; the program keeps running in the tray until Exit on the icon menu.
    ''' </summary>
    Private Sub mnuExit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuExit.Click
        ShowInTaskbar = False
        Me.Hide()
    End Sub

    Private Sub mnuPopupAtStartUp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuPopupAtStartUp.Click
        mnuPopupAtStartUp.Checked = Not mnuPopupAtStartUp.Checked
        SU.PopupAtStartUp = mnuPopupAtStartUp.Checked
    End Sub

    Private Sub mnuSystemTrayInfo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSystemTrayInfo.Click
        mnuSystemTrayInfo.Checked = Not mnuSystemTrayInfo.Checked
        SU.SystemTrayInfo = mnuSystemTrayInfo.Checked
    End Sub

    Private Sub mnuEnableInterChkRestart_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuEnableInterChkRestart.Click
        ' Only enabling asks for confirmation; answering No returns before the check mark changes,
        ' while disabling needs no prompt.
        If mnuEnableInterChkRestart.Checked = False Then
            Select Case MsgBox("By enabling this option Sophos Update will be able to restart Sophos after a succesful update." & vbCr & vbCr & "WARNING! Enabling auto restart enables other applications to stop your Anti-Virus software." & vbCr & vbCr & "Do you want to continue?", MsgBoxStyle.YesNo + MsgBoxStyle.Question, "Enabling auto restart for Windows 95/98/ME")
                Case MsgBoxResult.No
                    Exit Sub
                Case MsgBoxResult.Yes
                    MsgBox("Auto restart is enabled. This setting is not effective until the system has restarted!", MsgBoxStyle.OkOnly + MsgBoxStyle.Information, "Enabling auto restart for Windows 95/98/ME")
            End Select
        End If
        mnuEnableInterChkRestart.Checked = Not mnuEnableInterChkRestart.Checked
        SU.EnableInterChkRestart = mnuEnableInterChkRestart.Checked
    End Sub


    Private Sub mnuAbout_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuAbout.Click
        Dim thrAbout As New Thread(AddressOf ShowAbout)
        thrAbout.Start()
    End Sub

    ''' <summary>
    ''' Returns True when another process of the same user holds the mutex, or when creating or
    ''' waiting on it fails. WaitOne(0) returns at once instead of blocking. On False this process
    ''' owns the mutex until the Closing handler closes it. An unreadable user name falls back to
    ''' "NA".
    ''' </summary>
    Public Function AlreadyRunning() As Boolean
        Dim sUserName As String
        Try
            sUserName = Environment.UserName
        Catch
            sUserName = "NA"
        End Try
        Try
            mtSUform = New Mutex(False, "SophosUpdateGUI" & sUserName)
        Catch
            Return True
        End Try
        Try

            If mtSUform.WaitOne(0, False) = False Then
                'the formwas already running
                Return True
            End If

            Return False
        Catch
            Return True
        End Try
    End Function

    Private Sub lNewVersion_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles lNewVersion.LinkClicked

        ' The tick handler adds a link only when a newer version is known; an empty link has
        ' nothing to open.
        If CStr(e.Link.LinkData) = "" Then Exit Sub
        System.Diagnostics.Process.Start(e.Link.LinkData.ToString)
    End Sub

    Private Sub mnuSupport_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuSupport.Click
        System.Diagnostics.Process.Start("http://www.support.example/sophosupdate")
    End Sub

    ''' <summary>
    ''' Runs the check on the UI thread and compares the first three dotted parts numerically, major
    ''' first. Example: remote 2.10.0 against local 2.9.5 has an equal major and 10 &gt; 9, so it is
    ''' newer. Only a newer version updates LatestSophosUpdateVersion and LastSUVersionCheck.
    ''' </summary>
    Private Sub mnuCheckForUpdates_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mnuCheckForUpdates.Click
        Dim SUNewversion As String
        Dim oldcursor, checkcursor As Cursor
        SUNewversion = SU.SophosUpdateNewVersionCheck
        oldcursor = Cursor.Current
        checkcursor = New Cursor(GetType(frmSophosUpdate).Assembly.GetManifestResourceStream("SophosUpdateGui.SophosUpdate3.ico"))
        Cursor.Current = checkcursor
        If SUNewversion <> "" Then
            Dim sSUNewversion() As String = SUNewversion.Split(CChar("."))
            Dim sloclversion() As String = Application.ProductVersion.Split(CChar("."))
            ' A version with fewer than three parts cannot be compared.
            If sSUNewversion.Length >= 3 And sloclversion.Length >= 3 Then
                Dim bnew As Boolean = False
                If CInt(sSUNewversion(0)) > CInt(sloclversion(0)) Then
                    bnew = True
                ElseIf CInt(sSUNewversion(0)) = CInt(sloclversion(0)) And CInt(sSUNewversion(1)) > CInt(sloclversion(1)) Then
                    bnew = True
                ElseIf CInt(sSUNewversion(0)) = CInt(sloclversion(0)) And CInt(sSUNewversion(1)) = CInt(sloclversion(1)) And CInt(sSUNewversion(2)) > CInt(sloclversion(2)) Then
                    bnew = True
                End If
                If bnew = False Then
                    MsgBox("Your current version of Sophos Update is up to date!", MsgBoxStyle.Information, "Update checking")
                Else
                    SU.LatestSophosUpdateVersion = SUNewversion
                    SU.LastSUVersionCheck = Now.Date
                    Dim vret As MsgBoxResult
                    vret = MsgBox("Version '" & SUNewversion & "' of Sophos Update is available now. Your current version is '" & Application.ProductVersion & "'." & vbCr & vbCr & "Do you want to download the new version now?", MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "New update available")
                    Select Case vret
                        Case MsgBoxResult.Ok
                            System.Diagnostics.Process.Start("http://www.support.example/sophosupdate")
                    End Select
                End If
            Else
                MsgBox("Unable to perform a version check", MsgBoxStyle.Exclamation, "Update checking")
            End If
        Else
            MsgBox("Unable connect to the Sophos Update support site", MsgBoxStyle.Exclamation, "Update checking")
        End If
        Cursor.Current = oldcursor
        checkcursor.Dispose()

    End Sub

    ''' <summary>
    ''' Runs on a background thread and waits one minute before asking for the latest version. Work
    ''' is skipped when the answer matches the stored version, ignoring trailing dots. A trailing
    ''' dot is stripped before storing, so "3.1.2." is kept as "3.1.2". LastSUVersionCheck is set to
    ''' today in every case, so the tick starts no second check that day.
    ''' </summary>
    Sub DoSUVersionCheck()
        Thread.Sleep(60000)
        Dim SUNewversion As String
        SUNewversion = SU.SophosUpdateNewVersionCheck
        If (SU.LatestSophosUpdateVersion <> SUNewversion.TrimEnd(CChar("."))) And (SUNewversion <> "") Then
            Dim sSUNewversion() As String = SUNewversion.Split(CChar("."))
            Dim sloclversion() As String = Application.ProductVersion.Split(CChar("."))

            If sSUNewversion.Length >= 3 And sloclversion.Length >= 3 Then
                Dim bnew As Boolean = False
                If CInt(sSUNewversion(0)) > CInt(sloclversion(0)) Then
                    bnew = True
                ElseIf CInt(sSUNewversion(0)) = CInt(sloclversion(0)) And CInt(sSUNewversion(1)) > CInt(sloclversion(1)) Then
                    bnew = True
                ElseIf CInt(sSUNewversion(0)) = CInt(sloclversion(0)) And CInt(sSUNewversion(1)) = CInt(sloclversion(1)) And CInt(sSUNewversion(2)) > CInt(sloclversion(2)) Then
                    bnew = True
                End If
                If bnew Then
                    If SUNewversion.EndsWith(".") Then
                        SUNewversion = SUNewversion.Substring(0, SUNewversion.LastIndexOf("."))
                    End If
                    SU.LastStatus = "New Sophos Update Version available."
                    SU.WriteEvent("New version available", "Sophos Update Version " & SUNewversion & " is available now at the support site.", EventLogEntryType.Information)
                    SU.LatestSophosUpdateVersion = SUNewversion
                End If
            End If
        End If
        SU.LastSUVersionCheck = Now.Date
    End Sub

    Private Sub frmSophosUpdate_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Mono raises Load again each time ShowInTaskbar makes the window's handle anew.
        If Not niNotifyIcon Is Nothing Then Exit Sub
        ' Hiding before Close sends the Closing handler down its real-close branch, so this second
        ' copy exits instead of staying hidden.
        If AlreadyRunning() Then
            Me.Hide()
            Me.Close()
            Exit Sub
        End If
        InitializeNotifyicon()
        ' Menu check marks start from the settings stored in SU.
        mnuCheckAtStartup.Checked = SU.CheckAtStartup
        mnuCheckAtConnect.Checked = SU.CheckAtConnect
        mnuCheckEveryHour.Checked = SU.CheckEveryHour
        mnuRunSystrayAtStartup.Checked = SU.RunSystrayAtStartup
        mnuPopupAtStartUp.Checked = SU.PopupAtStartUp
        mnuSystemTrayInfo.Checked = SU.SystemTrayInfo
        mnuEnableInterChkRestart.Checked = SU.EnableInterChkRestart
        ' The auto-restart option is shown only when SU.IsNT is False.
        mnuEnableInterChkRestart.Visible = Not SU.IsNT
        ' The window waits out of sight until hdlSettings shows it, once Load has ended.
        frmLeft = Me.Left
        Me.Left = -10000
        If SU.PopupAtStartUp Then BeginInvoke(New EventHandler(AddressOf hdlSettings), Me, Nothing)
        ' The timer drives warm-up, the display refresh and all scheduled checks from here on.
        tmrGui_refresh.Enabled = True
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' The service runs the update when it sees the trigger.
        If bUseService Then
            SU.IsTriggered = True
        Else
            StartUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Ignored while an update thread is alive or SU reports busy, so only one update runs at a
    ''' time; the thread runs SU.UpdateIDEs.
    ''' </summary>
    Private Sub StartUpdate()
        If (Not thrUpdate Is Nothing AndAlso thrUpdate.IsAlive) Or SU.Busy Then Exit Sub
        thrUpdate = New Thread(AddressOf SU.UpdateIDEs)
        thrUpdate.Start()
    End Sub

    Private Sub tmrGui_refresh_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrGui_refresh.Tick
        ' The first ticks let the program settle before it looks for the service and checks.
        If bInitializing Then
            iInitializing = iInitializing - 1
            If iInitializing <= 0 Then
                bInitializing = False
                ' Whether the service is running is checked once, when warm-up ends; later service
                ' changes are not seen.
                bUseService = SU.ServiceStatus = ServiceProcess.ServiceControllerStatus.Running
                sLastIP = SU.IPAddress
                ' Hourly checks fire at this minute of each hour: warm-up ending at 14:37 gives
                ' checks at 15:37, 16:37 and so on. iPrevMin is set to the same minute, so no
                ' check fires at once.
                iMinTrig = Now.Minute
                iPrevMin = Now.Minute
                iPrevHour = Now.Hour
                If SU.CheckAtStartup And Not bUseService Then StartUpdate()
            End If
        End If

        lVersion.Text = SU.SophosVersion
        ' A date of New Date(0) means no update has happened yet.
        lLastUpdate.Text = IIf(SU.LastUpdate = New Date(0), "Never", SU.LastUpdate)
        lLastSuccesfulUpdate.Text = IIf(SU.LastSuccessfulUpdate = New Date(0), "Never", SU.LastSuccessfulUpdate)
        lTotalIDEs.Text = SU.TotalIDEs
        lNewIDEs.Text = SU.NewIDEs
        lUpdatedIDEs.Text = SU.UpdatedIDEs
        lStatus.Text = SU.LastStatus
        lStatusText.Text = SU.LastEventlogTitle & vbCrLf & SU.LastEventlogMessage
        lServiceStatus.Text = IIf(bUseService, "Service active", "Service not active")
        Dim sNewVersion As String = ""
        If IsNewerVersion(SU.LatestSophosUpdateVersion) Then sNewVersion = "Sophos Update " & SU.LatestSophosUpdateVersion & " is available at the support site."
        ' The link label is rebuilt only when its text changes, not on every tick.
        If lNewVersion.Text <> sNewVersion Then
            lNewVersion.Text = sNewVersion
            lNewVersion.Links.Clear()
            If sNewVersion <> "" Then lNewVersion.Links.Add(0, sNewVersion.Length, "http://www.support.example/sophosupdate")
        End If

        Dim bBusy As Boolean = SU.Busy
        btnUpdate.Enabled = Not bBusy
        If bBusy Then
            ' While busy, the icon alternates between two images on each tick, animating it.
            niNotifyIcon.Icon = IIf(niNotifyIcon.Icon Is mBusyIcon, mSearchIcon2, mBusyIcon)
        ElseIf SU.UseNotConnectedIcon Then
            niNotifyIcon.Icon = mNotConnectedIcon
        ElseIf SU.UseAlertIcon Then
            niNotifyIcon.Icon = mAlertIcon
        Else
            niNotifyIcon.Icon = mSearchIcon
        End If
        ' Left truncates the tooltip to the limit chosen for the shell version.
        niNotifyIcon.Text = Microsoft.VisualBasic.Left("Sophos Update: " & SU.LastStatus, MaxTooltipLen)

        ' A balloon for each new event.
        Dim iNewMessage As Integer = SU.NewMessage
        ' SU counts new events in NewMessage; recording it as read even when balloons are off
        ' stops an old event from popping up later when they are turned on.
        If iNewMessage <> SU.MessageRead Then
            SU.MessageRead = iNewMessage
            If SU.SystemTrayInfo Then
                Dim tiIcon As ToolTipIcon = ToolTipIcon.Info
                Select Case SU.LastEventlogMessageType
                    Case EventLogEntryType.Error
                        tiIcon = ToolTipIcon.Error
                    Case EventLogEntryType.Warning
                        tiIcon = ToolTipIcon.Warning
                End Select
                niNotifyIcon.ShowBalloonTip(10000, SU.LastEventlogTitle, SU.LastEventlogMessage, tiIcon)
            End If
        End If

        ' During warm-up only the display above is refreshed.
        If bInitializing Then Exit Sub
        ' Sophos Update's own version, once a day.
        If dLastSUVersionCheck <> Now.Date And SU.LastSUVersionCheck <> Now.Date Then
            dLastSUVersionCheck = Now.Date
            thrSUVersionCheck = New Thread(AddressOf DoSUVersionCheck)
            thrSUVersionCheck.Start()
        End If
        ' Without the service, the checks below are the program's own.
        If bUseService Then Exit Sub

        ' Just connected to the network.
        Dim sIP As String = SU.IPAddress
        If sIP <> sLastIP Then
            sLastIP = sIP
            If SU.CheckAtConnect And sIP <> "127.0.0.1" Then StartUpdate()
        End If

        ' Every hour at minute iMinTrig.
        iMin = Now.Minute
        iHour = Now.Hour
        ' Fires when the current minute equals iMinTrig and the minute or hour differs from the
        ' last tick: with iMinTrig 37, the first tick at 15:37 starts an update and later ticks
        ' within 15:37 do not.
        If SU.CheckEveryHour And iMin = iMinTrig And (iMin <> iPrevMin Or iHour <> iPrevHour) Then StartUpdate()
        iPrevMin = iMin
        iPrevHour = iHour

        ' A newer Sophos version, once a day.
        If dLastVersionCheck <> Now.Date And SU.LastVersionCheck <> Now.Date Then
            dLastVersionCheck = Now.Date
            thrVersionCheck = New Thread(AddressOf SU.DoVersionCheck)
            thrVersionCheck.Start()
        End If
    End Sub

    ' Is sVersion newer than this program's version?
    Private Function IsNewerVersion(ByVal sVersion As String) As Boolean
        Try
            ' Trailing dots are trimmed and System.Version compares field by field; any string it
            ' cannot parse, such as an empty or non-numeric one, yields False.
            Return New Version(sVersion.TrimEnd(CChar("."))) > New Version(Application.ProductVersion)
        Catch
            Return False
        End Try
    End Function

End Class
