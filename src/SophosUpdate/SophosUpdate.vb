Imports System.IO
Imports Microsoft.Win32
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.ServiceProcess


''' <summary>
''' Downloads the scanner's current definition package with the WGET tool, unpacks it with UNZIP
''' into a temp folder, and moves each *.ide file that is new or newer into the scanner's install
''' folder. SophosVersion and SophosPath read the scanner's registry keys to build the package name
''' and the destination, and SophosVersion also sets bIsNT, which decides whether a service restart
''' follows. UpdateIDEs runs the pass under the bBusy flag, which it sets and clears only while
''' holding the StatusCheck mutex, so a second call during a run returns at once; DoAsync starts it
''' on a new thread. Results are kept in fields exposed by read-only properties and saved by
''' SetRegstatus, and the constructor loads the last saved results through GetRegstatus.
''' </summary>
Public Class SophosUpdate


#Region "Sophos Virusdefinition Updater for NT"
    'Description
    'The SophosUpdater class is an easy way to update the virusdefinitionfiles
    'the protection of the Sophos Antiviursoftware.
    'This class uses unzip.exe and wget.exe. Both are freeware tools you
    'can find on any linux box by default. Historicaly
    'Most windows ms-dos ports are based on source.
    '
    'In Shell:
    'Unzip http://www.abisource.com/projects/unzip/
    'Wget http://www.gnu.org/software/wget/wget.html
    '
    'Requirements
    'Needs unzip.exe and wget.exe in application directory.
    'Administrative privileges (like any Sophos installer).

    Private Const NOTINSTALLED As String = "Sophos Anti-Virus was not installed"
    Private Const WGET As String = "wget.exe"
    Private Const UNZIP As String = "unzip.exe"

#Region "Win32 Glue"

#Region "Declarations"
    ''' <summary>
    ''' Only stored and returned by TempDir; the update pass builds its own folder under the system
    ''' temp path.
    ''' </summary>
    Private sTempDir As String

    ''' <summary>
    ''' Digits-only version text filled in by SophosVersion; it forms the package file name, so
    ''' SophosVersion must be read before this is used, as UpdateIDEs does first.
    ''' </summary>
    Private sSophosVersion As String

    ''' <summary>
    ''' Folder of the running program with a trailing backslash, set in the constructor; WGET and
    ''' UNZIP are run from there.
    ''' </summary>
    Private sAppRoot As String

    ''' <summary>
    ''' Results of the last completed pass: files replaced, files added, and all *.ide files found
    ''' in the package.
    ''' </summary>
    Private iLastUpdatedIDEs As Integer
    Private iLastNewIDEs As Integer
    Private iLastTotalIDEs As Integer
    Private sLastStatus As String
    ''' <summary>
    ''' Set on each read of SophosVersion: True when the SweepNT key exists, which selects the
    ''' stop-and-restart service path after an update.
    ''' </summary>
    Private bIsNT As Boolean = True
    ''' <summary>
    ''' True while a pass runs; UpdateIDEs and Busy touch it only while holding StatusCheck.
    ''' </summary>
    Private bBusy As Boolean = False
    Private dLastUpdate As DateTime
    Private dLastSuccessfulUpdate As DateTime

    Private Declare Auto Function RegisterServiceProcess Lib "kernel32.dll" (ByVal dwProcessID As Integer, ByVal dwType As Integer) As Integer

#End Region

#End Region

#Region "Instance information"

    Public Property TempDir() As String
        Get
            Return sTempDir
        End Get
        Set(ByVal Value As String)
            sTempDir = Value
        End Set
    End Property

    ReadOnly Property UpdatedIDEs() As Integer
        Get
            Return iLastUpdatedIDEs
        End Get
    End Property

    ReadOnly Property TotalIDEs() As Integer
        Get
            Return iLastTotalIDEs
        End Get
    End Property

    ReadOnly Property NewIDEs() As Integer
        Get
            Return iLastNewIDEs
        End Get
    End Property

    ReadOnly Property LastUpdate() As DateTime
        Get
            Return dLastUpdate
        End Get
    End Property

    ReadOnly Property LastSuccessfulUpdate() As DateTime
        Get
            Return dLastSuccessfulUpdate
        End Get
    End Property

    ReadOnly Property LastStatus() As String
        Get
            Return sLastStatus
        End Get
    End Property

    ''' <summary>
    ''' Writes the last results under a machine-wide key, creating it when missing. Integers are
    ''' stored as numbers and dates as text that GetRegstatus parses back with CDate. A status of
    ''' "Unknown" and dates still at their default value are not written, so any earlier stored
    ''' value stays.
    ''' </summary>
    Private Sub SetRegstatus()

        Dim rkPkey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\SolsaTo\SophosUpdate")
        With rkPkey
            .SetValue("LastUpdatedIDEs", iLastUpdatedIDEs)
            .SetValue("LastTotalIDEs", iLastTotalIDEs)
            .SetValue("LastNewIDSs", iLastNewIDEs)
            If sLastStatus <> "Unknown" Then .SetValue("LastStatus", sLastStatus)
            If dLastUpdate <> Nothing Then .SetValue("LastUpdate", dLastUpdate)
            If dLastSuccessfulUpdate <> Nothing Then .SetValue("LastSuccesfulUpdate", dLastSuccessfulUpdate)
        End With
        rkPkey.Close()

    End Sub

    ''' <summary>
    ''' Does nothing during a pass so running values are not overwritten. If the key is missing,
    ''' OpenSubKey returns Nothing, the first GetValue throws, and the Catch resets counts to 0 and
    ''' status to "Not updated."; a single missing value instead falls back to its given default,
    ''' such as "Ready".
    ''' </summary>
    Sub GetRegstatus()
        If bBusy Then Exit Sub

        Try
            Dim rkPKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate", False)
            With rkPKey
                iLastUpdatedIDEs = CInt(.GetValue("LastUpdatedIDEs", 0))
                iLastTotalIDEs = CInt(.GetValue("LastTotalIDEs", 0))
                iLastNewIDEs = CInt(.GetValue("LastNewIDSs", 0))
                sLastStatus = CStr(.GetValue("LastStatus", "Ready"))
                dLastUpdate = CDate(.GetValue("LastUpdate", New DateTime(0)))
                dLastSuccessfulUpdate = CDate(.GetValue("LastSuccesfulUpdate", New DateTime(0)))
            End With
            rkPKey.Close()
        Catch
            iLastUpdatedIDEs = 0
            iLastTotalIDEs = 0
            iLastNewIDEs = 0
            sLastStatus = "Not updated."
            dLastUpdate = Nothing
            dLastSuccessfulUpdate = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Takes the same mutex as UpdateIDEs, so the read is ordered with that method's setting and
    ''' clearing of the flag.
    ''' </summary>
    ReadOnly Property Busy() As Boolean
        Get
            StatusCheck.WaitOne()
            Dim bTemp As Boolean = bBusy
            StatusCheck.ReleaseMutex()

            Return bTemp
        End Get
    End Property

    ''' <summary>
    ''' Named system mutex made in the constructor; because it is named, every instance in any
    ''' process shares it.
    ''' </summary>
    Dim StatusCheck As Mutex

    ''' <summary>
    ''' One full pass. After the flag is taken, every exit path, early or at the end, clears bBusy
    ''' under the mutex and calls SetRegstatus, so the saved status matches the path taken.
    ''' </summary>
    Public Sub UpdateIDEs()

        Dim DID As Integer
        Dim MyDir As String = IO.Path.GetTempPath & "SophosUpdate"
        Dim DirInfo As DirectoryInfo
        Dim FileInfo As FileInfo
        Dim tmpProc As Process
        ' Reading SophosVersion here, before the busy check, also refreshes sSophosVersion and
        ' bIsNT, which the rest of the pass relies on.
        Dim SophosVersion As Integer = Me.SophosVersion
        Dim INewer As Integer
        Dim ITotal As Integer
        Dim bAlreadyBusy As Boolean = False

        'Prechecks
        StatusCheck.WaitOne()
        ' Test and set happen in one hold of the mutex, so two callers cannot both start a pass.
        If Not bBusy Then
            bBusy = True
        Else
            bAlreadyBusy = True
        End If
        StatusCheck.ReleaseMutex()

        ' A caller that finds a pass running leaves without touching status or registry.
        If (bAlreadyBusy) Then Exit Sub

        ' 0 means neither registry key was found or its Version value held no digits.
        If SophosVersion = 0 Then
            sLastStatus = NOTINSTALLED
            StatusCheck.WaitOne()
            bBusy = False
            StatusCheck.ReleaseMutex()
            SetRegstatus()
            Exit Sub
        End If

        Try
            dLastUpdate = Now()
            sLastStatus = "Update started..."
            ITotal = 0
            Dim did2 As Integer
            ' Only files are removed from the old folder, so leftovers from an earlier pass are
            ' not compared as if newly downloaded.
            If (Directory.Exists(MyDir)) Then
                DirInfo = New DirectoryInfo(MyDir)

                For Each FileInfo In DirInfo.GetFiles
                    FileInfo.Delete()
                Next
            Else
                Directory.CreateDirectory(MyDir)
            End If
            DirInfo = New DirectoryInfo(MyDir)

            'download
            DID = Shell("""" & sAppRoot & WGET & """ -P""" & MyDir & """ http://www.sophos.com/downloads/ide/" & sSophosVersion & "_ides.zip", AppWinStyle.Hide, True, 30000)
            ' Shell with Wait set to True returns 0 when the program ends within the timeout (30 s
            ' here) and its process ID otherwise, so a non-zero value means the download was still
            ' running and gets killed.
            If DID <> 0 Then ' Sophos ide's wernt found!
                Try
                    tmpProc = Process.GetProcessById(DID)
                    tmpProc.Kill()
                Catch
                End Try
                sLastStatus = "Download failed. Update not available."

            Else
                ' Same timeout rule with 10 s; the package is unpacked into MyDir beside itself.
                did2 = Shell("""" & sAppRoot & UNZIP & """ -q """ & MyDir & "\" & sSophosVersion & "_ides.zip"" -d """ & MyDir & """", AppWinStyle.Hide, True, 10000)
                If did2 <> 0 Then ' unzip didnt decompress it
                    Try
                        tmpProc = Process.GetProcessById(did2)
                        tmpProc.Kill()
                    Catch
                    End Try
                    sLastStatus = "Unable to unpack the downloaded file!"
                Else
                    ' The package is removed before the scan so only unpacked files remain.
                    File.Delete(MyDir & "\" & sSophosVersion & "_ides.zip")
                    'download ok. unpaced ok. Now look for newer ides
                    DirInfo = New DirectoryInfo(MyDir)
                    Dim Dest As Object = SophosPath
                    ' Example: a package with a.ide newer than the installed copy, b.ide with the
                    ' same date, and c.ide not installed gives ITotal 3, INewer 1 (a replaced), b
                    ' deleted from temp, and DID 1 (c moved).
                    For Each FileInfo In DirInfo.GetFiles("*.ide")
                        ITotal += 1

                        If File.Exists(Dest & FileInfo.Name) Then
                            ' Only a strictly later write time replaces the installed file; equal
                            ' or older copies are dropped.
                            If FileInfo.LastWriteTime > File.GetLastWriteTime(Dest & FileInfo.Name) Then
                                File.Delete(Dest & FileInfo.Name)
                                FileInfo.MoveTo(Dest & FileInfo.Name)
                                INewer += 1
                            Else
                                FileInfo.Delete()
                            End If
                        Else
                            FileInfo.MoveTo(Dest & FileInfo.Name)
                            ' DID is 0 here, since this branch runs only when the download
                            ' returned 0, so it counts added files.
                            DID += 1
                        End If
                    Next FileInfo
                    iLastUpdatedIDEs = INewer
                    iLastNewIDEs = DID
                    iLastTotalIDEs = ITotal
                    sLastStatus = "Update successful."
                    ' The last-success time moves only when at least one file was added or
                    ' replaced; a pass that finds nothing new leaves it unchanged.
                    If (iLastNewIDEs > 0 Or iLastUpdatedIDEs > 0) Then
                        dLastSuccessfulUpdate = dLastUpdate
                        If bIsNT Then
                            ' Stopping and starting the service each wait up to 30 s; a timeout
                            ' throws and is caught by the matching Catch.
                            Using tmpSWSrv As New ServiceController("SWEEPSRV.SYS")
                                If tmpSWSrv.Status = ServiceControllerStatus.Running Then
                                    sLastStatus = "Update successful. Stopping Sophos Service..."
                                    Try
                                        tmpSWSrv.Stop()
                                        tmpSWSrv.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 30))
                                    Catch
                                        ' Early exits repeat the end-of-method cleanup because
                                        ' Exit Sub skips it.
                                        sLastStatus = "Update successful. WARNING Sophos Could not be stopped!"
                                        StatusCheck.WaitOne()
                                        bBusy = False
                                        StatusCheck.ReleaseMutex()
                                        dLastSuccessfulUpdate = dLastUpdate
                                        SetRegstatus()
                                        Exit Sub
                                    End Try

                                    Try
                                        sLastStatus = "Update successful. Restarting Sophos Service"
                                        tmpSWSrv.Start()
                                        tmpSWSrv.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, 30))
                                        sLastStatus = "Update successful."
                                    Catch
                                        sLastStatus = "Update successful. WARNING Sophos Could not be restarted!"
                                        StatusCheck.WaitOne()
                                        bBusy = False
                                        StatusCheck.ReleaseMutex()
                                        SetRegstatus()
                                        dLastSuccessfulUpdate = dLastUpdate
                                        Exit Sub
                                    End Try
                                Else
                                    sLastStatus = "Update successful. WARNING Sophos Service NOT running!"
                                    StatusCheck.WaitOne()
                                    bBusy = False
                                    StatusCheck.ReleaseMutex()
                                    dLastSuccessfulUpdate = dLastUpdate
                                    SetRegstatus()
                                    Exit Sub
                                End If
                            End Using
                        Else
                            ' Under the Sweep95 key no service is restarted.
                            sLastStatus = "Update successful. The update will be effective the next time this computer is restarted!"
                        End If
                    Else
                        sLastStatus = "No newer update available."
                    End If
                End If
            End If
        Catch
            ' Any exception in the pass lands here, such as a file in use during a move; files
            ' already moved stay moved.
            sLastStatus = "Update failed: " & Err.Description
        End Try

        ' Reached by every path that did not exit early.
        StatusCheck.WaitOne()
        bBusy = False
        StatusCheck.ReleaseMutex()
        SetRegstatus()

    End Sub

    ''' <summary>
    ''' Reads Version from the SweepNT key, else from Sweep95, and keeps only the digits: "3.58"
    ''' gives sSophosVersion "358" and returns 358. A missing value defaults to NOTINSTALLED, which
    ''' has no digits, so Val of "" yields 0.
    ''' </summary>
    ReadOnly Property SophosVersion() As Integer
        Get
            Dim RKPkey As RegistryKey
            RKPkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\SweepNT")
            If (RKPkey Is Nothing) Then
                RKPkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\Sweep95")
                bIsNT = False
            Else
                bIsNT = True
            End If
            If RKPkey Is Nothing Then
                Return 0
            Else
                With RKPkey
                    Dim sTMP As String
                    Dim sChar As Char
                    sTMP = .GetValue("Version", NOTINSTALLED)

                    sSophosVersion = ""
                    If sTMP <> "" Then
                        For Each sChar In sTMP
                            If Char.IsDigit(sChar) Then
                                sSophosVersion &= sChar

                            End If
                        Next
                    End If

                    .Close()
                    Return CInt(Val(sSophosVersion))
                End With

            End If
        End Get
    End Property

    ''' <summary>
    ''' Install folder from the same keys with a trailing backslash added, so "C:\Scanner" becomes
    ''' "C:\Scanner\" and file names can be appended directly. Returns "" when no key exists or Path
    ''' is empty.
    ''' </summary>
    ReadOnly Property SophosPath() As String
        Get
            Dim RKPkey As RegistryKey
            RKPkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\SweepNT")
            If (RKPkey Is Nothing) Then RKPkey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\Sweep95")
            If RKPkey Is Nothing Then
                Return ""
            Else
                Dim tmp As String
                tmp = RKPkey.GetValue("Path", "")

                RKPkey.Close()
                If tmp <> "" Then
                    If Right(tmp, 1) <> "\" Then tmp &= "\"
                End If

                Return tmp
            End If
        End Get
    End Property


    ' Runs UpdateIDEs on a thread of its own, so the window keeps refreshing meanwhile.
    Public Sub DoAsync()
        ' The thread is not joined; completion shows as Busy turning False with the properties
        ' holding the new results.
        Dim thrUpdate As New Thread(AddressOf UpdateIDEs)
        thrUpdate.Start()
    End Sub

    Sub New()
        sAppRoot = Application.ExecutablePath
        sAppRoot = sAppRoot.Substring(0, Math.Max(sAppRoot.LastIndexOf("\"), sAppRoot.LastIndexOf(Path.DirectorySeparatorChar)) + 1)
        If Not sAppRoot.EndsWith("\") Then sAppRoot += "\"
        iLastUpdatedIDEs = 0
        iLastNewIDEs = 0
        iLastTotalIDEs = 0
        ' Created before GetRegstatus and before any pass, since Busy and UpdateIDEs both wait on
        ' it.
        StatusCheck = New Mutex(False, "SOPHOSUPDCHK")
        GetRegstatus()
    End Sub


#End Region

#End Region

End Class
