Imports System.IO.Compression
Imports System.Net.Sockets
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>
''' What one test runs against (README: the stand-ins): a clean program registry key, the sites'
''' proxy serving a folder of the test's own through http_proxy, and the antivirus stand-in.
''' Tests run one at a time (xunit.runner.json): the programs share one registry key and one
''' temp folder.
''' </summary>
Public Class Machine
    Implements IDisposable

    Public Shared ReadOnly BinDir As String = Path.GetDirectoryName(GetType(Machine).Assembly.Location)
    Public Shared ReadOnly StubsDir As String = Path.GetFullPath(Path.Combine(BinDir, "..", "stubs"))
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "test" & Guid.NewGuid().ToString("N"))
    Public ReadOnly SavDir As String = Path.Combine(Root, "sav")
    Private ReadOnly pSites As Process

    Public Sub New()
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\SolsaTo", False)
        ' Not installed: removed as the antivirus stand-in removes it, past Mono's registry cache.
        Dim sSophosKey As String = Path.Combine(Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"), "LocalMachine", "software", "sophos")
        If Directory.Exists(sSophosKey) Then Directory.Delete(sSophosKey, True)
        Registry.CurrentUser.DeleteSubKeyTree("SOFTWARE\SolsaTo", False)
        ' The daily version checks wait minutes before they start: today's are done.
        Dim SU As New SolsaTo.SophosUpdateCls(BinDir)
        SU.LastVersionCheck = Now
        SU.LastSUVersionCheck = Now
        Dim listener As New TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim iPort As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Directory.CreateDirectory(Site(""))
        pSites = Run("python3", Path.Combine(StubsDir, "sites.py"), iPort, Site(""))
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & iPort & "/")
        Assert.True(WaitFor(Function() CanConnect(iPort), 20), "sites.py did not start")
    End Sub

    Private Shared Function CanConnect(ByVal iPort As Integer) As Boolean
        Try
            Using client As New TcpClient("127.0.0.1", iPort)
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        pSites.Kill()
        Run("pkill", "-x", "ICSUPP95").WaitForExit()
        Directory.Delete(Root, True)
    End Sub

    Public Shared Function Run(ByVal sFile As String, ByVal ParamArray args() As Object) As Process
        Dim sArgs As String = String.Join(" ", Array.ConvertAll(args, Function(a) """" & CStr(a) & """"))
        Return Process.Start(New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False})
    End Function

    ' The antivirus stand-in installed in SavDir: layout, version, then options.
    Public Sub Antivirus(ByVal sLayout As String, ByVal sVersion As String, ByVal ParamArray options() As Object)
        Dim args As New List(Of Object) From {sLayout, sVersion, SavDir}
        args.AddRange(options)
        Dim p As Process = Run(Path.Combine(StubsDir, "antivirus.sh"), args.ToArray())
        p.WaitForExit()
        Assert.Equal(0, p.ExitCode)
    End Sub

    Public Function Sav(ByVal sName As String) As String
        Return Path.Combine(SavDir, sName)
    End Function

    ' A path on the download and support sites.
    Public Function Site(ByVal sPath As String) As String
        Return Path.Combine(Root, "site", sPath)
    End Function

    Public Sub Publish(ByVal sPath As String, ByVal sText As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Site(sPath)))
        File.WriteAllText(Site(sPath), sText)
    End Sub

    ' A zip on the site of files each holding its own name, written at the given times.
    Public Sub PublishZip(ByVal sPath As String, ByVal ParamArray files() As (Name As String, Time As Date))
        Directory.CreateDirectory(Path.GetDirectoryName(Site(sPath)))
        Using zip As ZipArchive = ZipFile.Open(Site(sPath), ZipArchiveMode.Create)
            For Each f In files
                Dim entry As ZipArchiveEntry = zip.CreateEntry(f.Name)
                entry.LastWriteTime = f.Time
                Using w As New StreamWriter(entry.Open())
                    w.Write(f.Name)
                End Using
            Next
        End Using
    End Sub

    ' An installed .ide file holding "old".
    Public Sub InstalledIde(ByVal sName As String, ByVal dTime As Date)
        File.WriteAllText(Sav(sName), "old")
        File.SetLastWriteTime(Sav(sName), dTime)
    End Sub

    ' Waits, pumping the windows' messages, until bDone says so; False when time runs out.
    Public Shared Function WaitFor(ByVal bDone As Func(Of Boolean), ByVal iSeconds As Integer) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until bDone()
            If Now > dEnd Then Return False
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    ' A private or shared field of a program's class.
    Public Shared Function Field(ByVal tType As Type, ByVal sName As String) As FieldInfo
        Return tType.GetField(sName, BindingFlags.NonPublic Or BindingFlags.Static Or BindingFlags.Instance)
    End Function

End Class
