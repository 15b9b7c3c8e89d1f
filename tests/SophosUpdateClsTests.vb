Imports Microsoft.Win32
Imports SolsaTo

' The class library, through SophosUpdateCls as the programs call it.
Public Class SophosUpdateClsTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so every test works on its own
    ''' Machine, which Dispose releases afterwards.
    ''' </summary>
    Private ReadOnly M As New Machine

    Public Sub Dispose() Implements IDisposable.Dispose
        M.Dispose()
    End Sub

    ' On the 95 layout, with IDEs for this version installed: the server's zip holds a new .ide,
    ' a newer one and an older one than those installed.
    Private Function Installed95(ByVal sAllowUnload As String) As SophosUpdateCls
        ' The AllowUnload value decides how UpdateIDEs treats InterCheck: with YES it stops and
        ' restarts it, and with NO the status says the update takes effect after a reboot.
        M.Antivirus("95", "3.72", "AllowUnload=" & sAllowUnload)
        ' Both installed files are dated 2020 and read "old", so only a zip entry dated later
        ' replaces one.
        M.InstalledIde("newer.ide", #1/1/2020#)
        M.InstalledIde("older.ide", #1/1/2020#)
        ' Against the 2020 files, new.ide is absent, newer.ide (2021) is later, and older.ide
        ' (2019) is earlier, which gives one new file, one updated file and one left alone.
        M.PublishZip("downloads/ide/372_ides.zip", ("new.ide", #1/1/2021#), ("newer.ide", #1/1/2021#), ("older.ide", #1/1/2019#))
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        ' Set to the same 372 that names the published zip.
        SU.LastUpdatedVersion = "372"
        Return SU
    End Function

    <Fact>
    Public Sub UpdateIDEsMovesNewAndNewerFilesAndRestartsInterCheck()
        Dim SU As SophosUpdateCls = Installed95("YES")
        SU.UpdateIDEs()
        Assert.Equal("Update successful.", SU.LastStatus)
        ' TotalIDEs counts all three zip entries; NewIDEs counts only new.ide and UpdatedIDEs only
        ' newer.ide, because older.ide is not moved.
        Assert.Equal({1, 1, 3}, {SU.NewIDEs, SU.UpdatedIDEs, SU.TotalIDEs})
        ' A published file holds its own name as its text, so this shows which copy ended up in
        ' place.
        Assert.Equal("new.ide", File.ReadAllText(M.Sav("new.ide")))
        Assert.Equal("newer.ide", File.ReadAllText(M.Sav("newer.ide")))
        Assert.Equal("old", File.ReadAllText(M.Sav("older.ide")))
        Assert.NotEqual(New Date(0), SU.LastSuccessfulUpdate)
        ' A successful run sets both timestamps together.
        Assert.Equal(SU.LastUpdate, SU.LastSuccessfulUpdate)
        ' Exactly one process after the update: InterCheck was started again, but not twice.
        Assert.Single(Process.GetProcessesByName("ICSUPP95"))
        Assert.False(SU.Busy)
    End Sub

    <Fact>
    Public Sub UpdateIDEsWarnsWhenInterCheckCannotBeStopped()
        ' InterCheck's restart was allowed when the class started, and is no longer.
        Dim SU As SophosUpdateCls = Installed95("YES")
        ' The restart was allowed when the class was built and is switched off before the run, so
        ' the files still move but the status carries a warning and the alert icon is set.
        SU.EnableInterChkRestart = False
        SU.UpdateIDEs()
        Assert.Equal("Update successful, Intercheck restart disabled!", SU.LastStatus)
        Assert.Equal("newer.ide", File.ReadAllText(M.Sav("newer.ide")))
        Assert.True(SU.UseAlertIcon)
        Assert.False(SU.Busy)
    End Sub

    <Fact>
    Public Sub UpdateIDEsLeavesInterCheckAloneWhenItsRestartIsNotAllowed()
        Dim SU As SophosUpdateCls = Installed95("NO")
        SU.UpdateIDEs()
        ' With NO, the files are moved but InterCheck is not restarted; this still counts as a
        ' successful update.
        Assert.Equal("Update successful. Effective after reboot.", SU.LastStatus)
        Assert.Equal(SU.LastUpdate, SU.LastSuccessfulUpdate)
        ' Nothing newer: it only checks that InterCheck runs.
        SU.UpdateIDEs()
        ' On the second run everything is current, so nothing is moved.
        Assert.Equal("No newer update available.", SU.LastStatus)
        Assert.False(SU.Busy)
    End Sub

    <Theory>
    <InlineData("not installed", SophosUpdateCls.NOTINSTALLED)>
    <InlineData("InstallRunLen=0", SophosUpdateCls.INSTALLATIONBUSYSTAT)>
    <InlineData("nothing to download", "Unable to download updates.")>
    <InlineData("no ide files", "Error unpacking downloaded updates.")>
    Public Sub UpdateIDEsStopsWithItsStatus(ByVal sCase As String, ByVal sStatus As String)
        ' "not installed" sets up no antivirus at all; every other case installs the NT layout and
        ' passes sCase as an extra setting, for example InstallRunLen=0, which yields the
        ' busy-installation status.
        If sCase <> "not installed" Then M.Antivirus("NT", "3.72", sCase)
        ' The zip downloads, but it holds no .ide entry, so unpacking is reported as failed.
        If sCase = "no ide files" Then M.PublishZip("downloads/ide/372_ides.zip", ("readme.txt", Now))
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        SU.UpdateIDEs()
        Assert.Equal(sStatus, SU.LastStatus)
        ' New Date(0) means no successful update has been recorded; none of these stops sets it.
        Assert.Equal(New Date(0), SU.LastSuccessfulUpdate)
        Assert.False(SU.Busy)
    End Sub

    <Fact>
    Public Sub UpdateIDEsLeavesAnUpdateThatIsBusyAlone()
        Dim SU As SophosUpdateCls = Installed95("YES")
        ' While Busy is already set, UpdateIDEs returns without moving any files and leaves the
        ' flag for the other run to clear.
        SU.Busy = True
        SU.UpdateIDEs()
        Assert.False(File.Exists(M.Sav("new.ide")))
        Assert.True(SU.Busy)
    End Sub

    <Fact>
    Public Sub NewerVersionAvailableFindsTheVersionWhoseListIsTheWebList()
        M.Antivirus("NT", "3.72")
        ' The web list matches 374's list and not 373's, so 374 is expected.
        M.Publish("downloads/ide/web_list.txt", "b.ide")
        M.Publish("downloads/ide/373_list.txt", "a.ide")
        M.Publish("downloads/ide/374_list.txt", "b.ide")
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        Assert.Equal(374, SU.NewerVersionAvailable())
        ' With 373's list gone the result is 0 even though 374's list still exists, so the test
        ' expects the search to stop at the first missing list.
        File.Delete(M.Site("downloads/ide/373_list.txt"))
        Assert.Equal(0, SU.NewerVersionAvailable())
    End Sub

    <Fact>
    Public Sub SophosUpdateNewVersionCheckReadsTheFirstLineOfVerTxt()
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        ' Only the first line is returned; the line after it is ignored.
        M.Publish("sophosupdate/ver.txt", "2.1.0" & vbCrLf & "notes")
        Assert.Equal("2.1.0", SU.SophosUpdateNewVersionCheck())
        File.Delete(M.Site("sophosupdate/ver.txt"))
        ' A missing file yields an empty string, not an error.
        Assert.Equal("", SU.SophosUpdateNewVersionCheck())
    End Sub

    <Fact>
    Public Sub WriteEventCountsAndKeepsTheLastEvent()
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        ' The count is taken first because it may not start at zero.
        Dim iMessages As Integer = SU.NewMessage
        SU.WriteEvent("First", "One", EventLogEntryType.Information)
        ' The padding is trimmed before the title and message are kept.
        SU.WriteEvent(" Second ", " Two ", EventLogEntryType.Warning)
        Assert.Equal(iMessages + 2, SU.NewMessage)
        Assert.Equal("Second", SU.LastEventlogTitle)
        Assert.Equal("Two", SU.LastEventlogMessage)
        Assert.Equal(EventLogEntryType.Warning, SU.LastEventlogMessageType)
    End Sub

    <Fact>
    Public Sub EnableInterChkRestartWritesAndReadsInterChkCfg()
        M.Antivirus("95", "3.72")
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        ' On the 95 layout, without an AllowUnload entry the restart reads as disabled.
        Assert.False(SU.EnableInterChkRestart)
        SU.EnableInterChkRestart = True
        Assert.Contains("AllowUnload=YES", File.ReadAllText(M.Sav("INTERCHK.CFG")))
        Assert.True(SU.EnableInterChkRestart)
        ' The reading ignores case and the spaces around the equals sign.
        File.WriteAllText(M.Sav("INTERCHK.CFG"), "[InterCheckGlobal]" & vbCrLf & "allowunload = yes" & vbCrLf)
        Assert.True(SU.EnableInterChkRestart)
        SU.EnableInterChkRestart = False
        Assert.False(SU.EnableInterChkRestart)
    End Sub

    <Fact>
    Public Sub RunSystrayAtStartupWritesTheGuiUnderRun()
        Dim SU As New SophosUpdateCls(Machine.BinDir)
        Dim sRun As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
        SU.RunSystrayAtStartup = True
        ' The value is the quoted path to the GUI executable in BinDir.
        Assert.Equal("""" & Machine.BinDir & "\SophosUpdateGui.exe""", Registry.CurrentUser.OpenSubKey(sRun).GetValue("SophosUpdate"))
        Assert.True(SU.RunSystrayAtStartup)
        SU.RunSystrayAtStartup = False
        ' Setting False deletes the value rather than blanking it.
        Assert.Null(Registry.CurrentUser.OpenSubKey(sRun).GetValue("SophosUpdate"))
        Assert.False(SU.RunSystrayAtStartup)
    End Sub

    <Fact>
    Public Sub ListToArrAndArrToList()
        ' By default the list is split on ";" and sorted; passing False with "." keeps the order,
        ' so "3.72" gives "3" and "72".
        Assert.Equal({"a", "b", "c"}, CType(SophosUpdateCls.ListToArr("c;a;b"), String()))
        Assert.Equal({"3", "72"}, CType(SophosUpdateCls.ListToArr("3.72", ".", False), String()))
        Assert.Empty(SophosUpdateCls.ListToArr(""))
        ' ArrToList keeps empty entries by default, and True drops them.
        Assert.Equal("a;;c", SophosUpdateCls.ArrToList(New String() {"a", "", "c"}))
        Assert.Equal("a,c", SophosUpdateCls.ArrToList(New String() {"a", "", "c"}, ",", True))
    End Sub

End Class
