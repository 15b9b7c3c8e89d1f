Imports System.Reflection
Imports Microsoft.Win32
Imports SolsaTo

' The service, driven as mono-service drives it: OnStart, its timer, OnStop.
Public Class ServiceTests
    Implements IDisposable

    Private ReadOnly M As New Machine
    Private ReadOnly Service As New SophosUpdateService
    Private ReadOnly SU As New SophosUpdateCls(Machine.BinDir)

    Public Sub New()
        M.Antivirus("95", "3.72", "AllowUnload=YES")
        ' As the service's SU reads it when the service starts with the antivirus installed.
        Machine.Field(GetType(SophosUpdateCls), "bWxInterchkRestart").SetValue(Machine.Field(GetType(SophosUpdateService), "SU").GetValue(Nothing), True)
        M.PublishZip("downloads/ide/372_ides.zip", ("one.ide", Now))
    End Sub

    ' OnStop aborts the update thread wherever it is. Under Mono an abort inside a registry read or
    ' write leaves the key's values.xml open for good, and every later write to it fails: a test's
    ' update ends first.
    Public Sub Dispose() Implements IDisposable.Dispose
        If UpdateThread() IsNot Nothing Then UpdateThread().Join(60000)
        Drive("OnStop")
        M.Dispose()
    End Sub

    Private Sub Drive(ByVal sName As String, ByVal ParamArray args() As Object)
        GetType(SophosUpdateService).GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Service, args)
    End Sub

    Private Shared Function UpdateThread() As Threading.Thread
        Return CType(Machine.Field(GetType(SophosUpdateService), "thrUpdate").GetValue(Nothing), Threading.Thread)
    End Function

    <Fact>
    Public Sub StartChecksForUpdates()
        Drive("OnStart", New Object() {New String() {}})
        Assert.True(Machine.WaitFor(Function() SU.LastStatus = "Update successful.", 60), SU.LastStatus)
        Assert.True(File.Exists(M.Sav("one.ide")))
    End Sub

    <Fact>
    Public Sub TheGuisTriggerRunsAnUpdate()
        SU.CheckAtStartup = False
        Drive("OnStart", New Object() {New String() {}})
        Assert.Equal("Service started.", SU.LastStatus)
        SU.IsTriggered = True
        Assert.True(Machine.WaitFor(Function() SU.LastStatus = "Update successful.", 60), SU.LastStatus)
        Assert.Equal(0, Registry.LocalMachine.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate").GetValue("TriggerUpdate"))
    End Sub

    <Fact>
    Public Sub StopEndsARunningUpdate()
        Drive("OnStart", New Object() {New String() {}})
        Assert.True(Machine.WaitFor(Function() SU.LastStatus = "Update initiated.", 10), SU.LastStatus)
        ' Stopped in the wait that follows, not inside a registry write (see Dispose).
        Assert.True(Machine.WaitFor(Function() (UpdateThread().ThreadState And Threading.ThreadState.WaitSleepJoin) <> 0, 5))
        Drive("OnStop")
        Assert.False(SU.Busy)
        Assert.False(File.Exists(M.Sav("one.ide")))
    End Sub

End Class
