Imports SolsaTo
Imports SophosUpdateGui

' The tray program, through its window as Main creates it.
Public Class GuiTests
    Implements IDisposable

    Private ReadOnly M As New Machine
    ''' <summary>
    ''' SU is a shared field, so it is read with a null target. Every window that Start opens works
    ''' on this same object.
    ''' </summary>
    Private ReadOnly SU As SophosUpdateCls = CType(Machine.Field(GetType(frmSophosUpdate), "SU").GetValue(Nothing), SophosUpdateCls)
    ''' <summary>
    ''' Every window Start opened, so Dispose can stop any window a test left running.
    ''' </summary>
    Private ReadOnly Windows As New List(Of frmSophosUpdate)

    Public Sub New()
        ' Under the test host the running program is the host: the tools are beside the tests.
        SU.AppRoot = Machine.BinDir & "\"
        SU.CheckAtStartup = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' ToArray copies the list first, because Close removes each window from Windows while the
        ' loop runs.
        For Each f As frmSophosUpdate In Windows.ToArray()
            Close(f)
        Next
        ' M is disposed after the windows are stopped; it kills the sites process and deletes the
        ' test's folder.
        M.Dispose()
    End Sub

    ' Starts the program anew, its window shown as Application.Run shows it; returns once its
    ' start ended.
    Private Function Start() As frmSophosUpdate
        ' Both shared flags are reset as a fresh start has them. An earlier window in the same
        ' process leaves bInitializing False, as the wait below shows.
        Machine.Field(GetType(frmSophosUpdate), "bInitializing").SetValue(Nothing, True)
        Machine.Field(GetType(frmSophosUpdate), "iInitializing").SetValue(Nothing, 1)
        Dim f As New frmSophosUpdate
        Windows.Add(f)
        f.Show()
        ' The window clears bInitializing when its start is done. After 10 seconds the test fails
        ' instead of hanging.
        Assert.True(Machine.WaitFor(Function() Not CBool(Machine.Field(GetType(frmSophosUpdate), "bInitializing").GetValue(Nothing)), 10))
        Return f
    End Function

    ' Ends the program: its one-per-user mutex released, its window and timer stopped. (Closing
    ' it would dispose it, and Mono goes on painting disposed windows.)
    Private Sub Close(ByVal f As frmSophosUpdate)
        ' Remove returns False for a window already stopped, so a test's own Close followed by
        ' Dispose releases the mutex only once.
        If Not Windows.Remove(f) Then Exit Sub
        CType(Machine.Field(GetType(frmSophosUpdate), "mtSUform").GetValue(f), Threading.Mutex).ReleaseMutex()
        f.Hide()
        CType(Machine.Field(GetType(frmSophosUpdate), "_tmrGui_refresh").GetValue(f), Timer).Enabled = False
    End Sub

    Private Sub InstalledWithUpdate()
        ' Layout "95", version "3.72" and one option are handed to antivirus.sh.
        M.Antivirus("95", "3.72", "AllowUnload=YES")
        ' As SU reads it when the program starts with the antivirus installed.
        Machine.Field(GetType(SophosUpdateCls), "bWxInterchkRestart").SetValue(SU, True)
        ' Two entries, so a successful update should report 2 IDEs in total, both new.
        M.PublishZip("downloads/ide/372_ides.zip", ("one.ide", Now), ("two.ide", Now))
    End Sub

    <Fact>
    Public Sub UpdateNowShowsTheUpdateInTheWindow()
        InstalledWithUpdate()
        Dim f As frmSophosUpdate = Start()
        CType(f.Controls("btnUpdate"), Button).PerformClick()
        ' Waits up to 60 seconds for the success text and for the button to be enabled again. On
        ' timeout, the current status text becomes the failure message.
        Assert.True(Machine.WaitFor(Function() f.Controls("lStatus").Text = "Update successful." And f.Controls("btnUpdate").Enabled, 60), f.Controls("lStatus").Text)
        Assert.Equal("3.72", f.Controls("lVersion").Text)
        ' The counts are total, new and updated: 2, 2 and 0 for the two entries published above.
        Assert.Equal({"2", "2", "0"}, {f.Controls("lTotalIDEs").Text, f.Controls("lNewIDEs").Text, f.Controls("lUpdatedIDEs").Text})
        Assert.NotEqual("Never", f.Controls("lLastSuccesfulUpdate").Text)
        ' The second zip entry must end up in the antivirus folder.
        Assert.True(File.Exists(M.Sav("two.ide")))
    End Sub

    <Fact>
    Public Sub SettingsTogglesAreSavedAndShownAtTheNextStart()
        ' Keys are positions in the first menu's items; 4 is not tested. Each function reads the
        ' setting's current value from SU.
        Dim settings As New Dictionary(Of Integer, Func(Of Boolean)) From {
            {0, Function() SU.CheckAtStartup}, {1, Function() SU.CheckAtConnect}, {2, Function() SU.CheckEveryHour},
            {3, Function() SU.RunSystrayAtStartup}, {5, Function() SU.PopupAtStartUp}, {6, Function() SU.SystemTrayInfo}}
        Dim f As frmSophosUpdate = Start()
        For Each setting In settings
            Dim bWas As Boolean = setting.Value.Invoke()
            ' The check mark must match SU before the click, and the click must flip SU's value.
            Assert.Equal(bWas, f.Menu.MenuItems(0).MenuItems(setting.Key).Checked)
            f.Menu.MenuItems(0).MenuItems(setting.Key).PerformClick()
            Assert.Equal(Not bWas, setting.Value.Invoke())
        Next
        ' A press on the tray icon leaves the check marks as they are.
        GetType(frmSophosUpdate).GetMethod("hdlContextMenu", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {Nothing, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
        ' After the tray press, each mark must still match the values flipped above.
        For Each setting In settings
            Assert.Equal(setting.Value.Invoke(), f.Menu.MenuItems(0).MenuItems(setting.Key).Checked)
        Next
        ' The window is stopped and started again, so the new window's marks must match the
        ' toggled values.
        Close(f)
        f = Start()
        For Each setting In settings
            Assert.Equal(setting.Value.Invoke(), f.Menu.MenuItems(0).MenuItems(setting.Key).Checked)
        Next
    End Sub

    <Fact>
    Public Sub ClosingTheWindowOnlyHidesIt()
        Dim f As frmSophosUpdate = Start()
        Assert.True(f.Visible)
        ' Close on the form must leave it hidden but not disposed.
        f.Close()
        Assert.False(f.Visible)
        Assert.False(f.IsDisposed)
    End Sub

    <Fact>
    Public Sub TheSupportPageOpensInTheBrowser()
        ' Passes as long as clicking the second item of the third menu does not throw.
        Start().Menu.MenuItems(2).MenuItems(1).PerformClick()
    End Sub

    <Fact>
    Public Sub ANewEventShowsOneBalloon()
        Dim f As frmSophosUpdate = Start()
        ' WithEvents fields are reached through their underscore-prefixed backing fields: first
        ' the form's tray icon, then the Windows Forms icon inside it.
        Dim niIcon As Object = Machine.Field(GetType(frmSophosUpdate), "_niNotifyIcon").GetValue(f)
        Dim balloon As NotifyIcon = CType(Machine.Field(niIcon.GetType(), "_niIcon").GetValue(niIcon), NotifyIcon)
        Dim iBalloons As Integer = 0
        AddHandler balloon.BalloonTipShown, Sub() iBalloons += 1
        ' Waits until the window has read every message already present, so only the event written
        ' below can raise a balloon.
        Assert.True(Machine.WaitFor(Function() SU.MessageRead = SU.NewMessage, 5))
        ' Pumps one more second with a condition that never holds, so any late balloon shows
        ' before counting starts.
        Machine.WaitFor(Function() False, 1)
        Dim iBefore As Integer = iBalloons
        SU.WriteEvent("Title", "Message", EventLogEntryType.Information)
        Assert.True(Machine.WaitFor(Function() iBalloons > iBefore, 5))
        ' Two more seconds of pumping, after which exactly one balloon more than before must have
        ' been shown.
        Machine.WaitFor(Function() False, 2)
        Assert.Equal(iBefore + 1, iBalloons)
    End Sub

    <Fact>
    Public Sub ConnectingStartsAnUpdate()
        InstalledWithUpdate()
        Dim f As frmSophosUpdate = Start()
        ' As if the address had been 127.0.0.1, not connected, until now.
        Machine.Field(GetType(frmSophosUpdate), "sLastIP").SetValue(Nothing, "127.0.0.1")
        ' Passes only if, after sLastIP is set to the loopback address, an update runs to success
        ' within 60 seconds with no button pressed.
        Assert.True(Machine.WaitFor(Function() f.Controls("lStatus").Text = "Update successful.", 60), f.Controls("lStatus").Text)
    End Sub

End Class
