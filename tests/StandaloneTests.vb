Imports System.Net.Sockets
Imports Microsoft.Win32

' The older standalone updater, through its SophosUpdate class as its window calls it.
Public Class StandaloneTests
    Implements IDisposable

    ''' <summary>
    ''' A fresh Machine for each test, released in Dispose.
    ''' </summary>
    Private ReadOnly M As New Machine

    Public Sub Dispose() Implements IDisposable.Dispose
        M.Dispose()
    End Sub

    ' Under the test host the running program is the host: the tools are beside the tests.
    Private Shared Function Updater() As SophosUpdate.SophosUpdate
        Dim SU As New SophosUpdate.SophosUpdate
        ' sAppRoot would otherwise point at the test host's folder; the trailing backslash is
        ' added because the path is joined directly to file names.
        Machine.Field(GetType(SophosUpdate.SophosUpdate), "sAppRoot").SetValue(SU, Machine.BinDir & "\")
        Return SU
    End Function

    ' DoAsync, then what the window's timer reads once the update has written its status.
    Private Shared Function UpdateAsync() As SophosUpdate.SophosUpdate
        Dim SU As SophosUpdate.SophosUpdate = Updater()
        SU.DoAsync()
        ' Both conditions are needed, because GetRegstatus reads the status from the registry, so
        ' the wait must also see LastStatus written there, for up to 60 seconds.
        Assert.True(Machine.WaitFor(Function() Not SU.Busy And Not Registry.LocalMachine.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate").GetValue("LastStatus") Is Nothing, 60))
        ' Copies the stored status into the properties the assertions read.
        SU.GetRegstatus()
        Return SU
    End Function

    <Fact>
    Public Sub DoAsyncMovesNewAndNewerFiles()
        M.Antivirus("95", "3.72")
        M.InstalledIde("newer.ide", #1/1/2020#)
        M.InstalledIde("older.ide", #1/1/2020#)
        M.PublishZip("downloads/ide/372_ides.zip", ("new.ide", #1/1/2021#), ("newer.ide", #1/1/2021#), ("older.ide", #1/1/2019#))
        Dim SU As SophosUpdate.SophosUpdate = UpdateAsync()
        ' The standalone updater does not restart InterCheck, so its success message says the
        ' update takes effect after a restart.
        Assert.Equal("Update successful. The update will be effective the next time this computer is restarted!", SU.LastStatus)
        ' The installed "3.72" is read as the number 372.
        Assert.Equal(372, SU.SophosVersion)
        Assert.Equal({1, 1, 3}, {SU.NewIDEs, SU.UpdatedIDEs, SU.TotalIDEs})
        Assert.Equal("newer.ide", File.ReadAllText(M.Sav("newer.ide")))
        Assert.Equal("old", File.ReadAllText(M.Sav("older.ide")))
        Assert.True(File.Exists(M.Sav("new.ide")))
    End Sub

    <Fact>
    Public Sub DoAsyncWithoutTheAntivirus()
        ' Without a Machine.Antivirus call, no antivirus key exists.
        Assert.Equal("Sophos Anti-Virus was not installed", UpdateAsync().LastStatus)
        ' Its key without a version number.
        M.Antivirus("95", "")
        Dim SU As SophosUpdate.SophosUpdate = Updater()
        ' Called synchronously here, so LastStatus is set without waiting.
        SU.UpdateIDEs()
        Assert.Equal("Sophos Anti-Virus was not installed", SU.LastStatus)
    End Sub

    <Fact>
    Public Sub DoAsyncWithNothingToDownload()
        M.Antivirus("95", "3.72")
        ' Nothing is published, and this updater reports that as no newer update.
        Assert.Equal("No newer update available.", UpdateAsync().LastStatus)
    End Sub

    <Fact>
    Public Sub DoAsyncWhenTheDownloadHangs()
        M.Antivirus("95", "3.72")
        ' A proxy that takes the request and never answers.
        Dim proxy As New TcpListener(Net.IPAddress.Loopback, 0)
        proxy.Start()
        ' http_proxy sends the download through the silent listener, so the updater runs into its
        ' download timeout.
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & CType(proxy.LocalEndpoint, Net.IPEndPoint).Port & "/")
        Assert.Equal("Download failed. Update not available.", UpdateAsync().LastStatus)
        proxy.Stop()
    End Sub

    <Fact>
    Public Sub CheckAtStartupIsSavedForTheNextStart()
        ' The form reads this setting when it loads, so the box starts checked.
        SaveSetting("SophosUpdate", "Settings", "CheckAtStartup", 1)
        Dim f As New SophosUpdate.frmSophosUpdate
        f.Show()
        Dim chkCheckAtStartup As CheckBox = CType(f.Controls("chkCheckAtStartup"), CheckBox)
        Assert.True(chkCheckAtStartup.Checked)
        ' Unchecking the box saves the setting straight away; the new form below shows it
        ' unchecked.
        chkCheckAtStartup.Checked = False
        f.Hide()
        f = New SophosUpdate.frmSophosUpdate
        f.Show()
        Assert.False(CType(f.Controls("chkCheckAtStartup"), CheckBox).Checked)
        f.Hide()
    End Sub

End Class
