Imports System.ServiceProcess
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class SophosUpdateService
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one user Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New SophosUpdateService}

        ' Run blocks until every service in the array has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Shared fields are created once per process and keep their values if the service is stopped
    ''' and started again.
    ''' </summary>
    Private Shared WithEvents tmrCheckTrigger As New System.Timers.Timer
    Private Shared thrUpdate, thrVersionCheck As Thread
    Private Shared SU As New SophosUpdateCls("")


    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer. Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        '
        'SophosUpdateService
        '
        Me.AutoLog = False
        Me.ServiceName = "SophosUpdate"

    End Sub

#End Region

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Shared iPrevHour, iPrevMin, iMinTrig As Integer
    Shared sLastIP As String
    Shared dLastVersionCheck As DateTime
    Protected Overrides Sub OnStart(ByVal args() As String)
        dLastVersionCheck = SU.LastVersionCheck
        SU.Busy = False
        SU.LastStatus = "Service started."
        sLastIP = SU.IPAddress
        SU.AppRoot = GetType(SophosUpdateService).Assembly.Location
        ' Keeps everything up to and including the last backslash (or this system's separator), e.g.
        ' "C:\Svc\app.exe" becomes "C:\Svc\". With none the result is "", which the next line turns
        ' into "\".
        SU.AppRoot = SU.AppRoot.Substring(0, Math.Max(SU.AppRoot.LastIndexOf("\"), SU.AppRoot.LastIndexOf(IO.Path.DirectorySeparatorChar)) + 1)
        If Not SU.AppRoot.EndsWith("\") Then SU.AppRoot &= "\"
        iMinTrig = Now.Minute
        iPrevMin = Now.Minute
        iPrevHour = Now.Hour
        ' This update can begin before the trigger timer is enabled.
        If SU.CheckAtStartup Then StartUpdate()
        tmrCheckTrigger.Interval = 1000
        tmrCheckTrigger.Enabled = True
        tmrCheckTrigger.Start()
    End Sub

    Protected Overrides Sub OnStop()
        ' The timer is disabled before the threads are aborted, so the trigger check stops firing
        ' first.
        tmrCheckTrigger.Enabled = False
        If thrUpdate Is Nothing = False AndAlso thrUpdate.ThreadState <> Threading.ThreadState.Aborted Then
            thrUpdate.Abort()
            ' Join waits until the aborted thread has ended, so Busy is reset only afterwards.
            thrUpdate.Join()
            SU.Busy = False
        End If

        If thrVersionCheck Is Nothing = False AndAlso thrVersionCheck.ThreadState <> Threading.ThreadState.Aborted Then
            thrVersionCheck.Abort()
            thrVersionCheck.Join()
            SU.Busy = False
        End If

    End Sub

    Private Shared Sub StartUpdate()
        If (Not thrUpdate Is Nothing AndAlso thrUpdate.IsAlive) Or SU.Busy Then Exit Sub
        thrUpdate = New Thread(AddressOf SU.UpdateIDEs)
        thrUpdate.Start()
    End Sub

    Private Shared Sub tmrCheckTrigger_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrCheckTrigger.Elapsed
        ' The GUI's Update now.
        If SU.IsTriggered Then StartUpdate()

        ' Just connected to the network.
        Dim sIP As String = SU.IPAddress
        If sIP <> sLastIP Then
            sLastIP = sIP
            If SU.CheckAtConnect And sIP <> "127.0.0.1" Then StartUpdate()
        End If

        ' Every hour at minute iMinTrig.
        If SU.CheckEveryHour And Now.Minute = iMinTrig And (Now.Minute <> iPrevMin Or Now.Hour <> iPrevHour) Then StartUpdate()
        iPrevMin = Now.Minute
        iPrevHour = Now.Hour

        ' A newer Sophos version, once a day.
        If dLastVersionCheck <> Now.Date Then
            dLastVersionCheck = Now.Date
            thrVersionCheck = New Thread(AddressOf SU.DoVersionCheck)
            thrVersionCheck.Start()
        End If
    End Sub
End Class
