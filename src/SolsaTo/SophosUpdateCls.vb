Imports Microsoft.Win32
Imports System.Threading
Imports System.ServiceProcess
Imports System.Net

''' <summary>
''' Wraps the update of the anti-virus identity (.ide) files. It keeps its settings and status as
''' values under SOFTWARE\SolsaTo\SophosUpdate in the registry, so separate processes, such as a
''' service and a tray program, see the same state. The named mutex held in StatusCheck coordinates
''' the Busy and TriggerUpdate flags between those processes. Downloads and unpacking run through
''' external tools in AppRoot, and the scanner is restarted afterwards through the service
''' controller or the InterCheck program.
''' </summary>
Public Class SophosUpdateCls
    ''' <summary>
    ''' Status and event texts shared with callers; UpdateIDEs compares nothing against them, it
    ''' only stores them through LastStatus and WriteEvent.
    ''' </summary>
    Public Const NOTINSTALLED = "Sophos Anti-Virus was not installed on this computer."
    Public Const INSTALLATIONBUSY = "Sophos Anti-Virus is in setup mode and can not be updated at this time."
    Public Const INSTALLATIONBUSYSTAT = "Setup in progress."

    ''' <summary>
    ''' Executable names are joined directly to sAppRoot, so AppRoot must end with a backslash,
    ''' which the constructor ensures.
    ''' </summary>
    Private Const WGET = "wget.exe"
    Private Const UNZIP = "unzip.exe"

    ''' <summary>
    ''' sTempDir backs the TempDir property only; UpdateIDEs declares its own local directory of the
    ''' same name and does not read this field.
    ''' </summary>
    Private sTempDir, sAppRoot As String
    ''' <summary>
    ''' Starts as True and is overwritten each time SophosVersion or SophosInstallerActive reads the
    ''' registry: False when only the Sweep95 key exists.
    ''' </summary>
    Private bIsNT As Boolean = True
    ''' <summary>
    ''' Guards the read-modify-write of the Busy and TriggerUpdate registry values; named in the
    ''' constructor so that every process that creates it shares one lock.
    ''' </summary>
    Private StatusCheck As System.Threading.Mutex
    ''' <summary>
    ''' Holds the address last returned by IPAddress.
    ''' </summary>
    Private sIP As String

    ' Application name
    Private Const SUGUIexe As String = "SophosUpdateGui.exe"
    ''' <summary>
    ''' Directory of the executable, or the directory passed to the constructor, without a trailing
    ''' separator.
    ''' </summary>
    Private sAssDir As String
    ''' <summary>
    ''' Stored with surrounding quotes because it is written as a command line into the Run key and
    ''' compared with that value.
    ''' </summary>
    Private sGuiPath As String
    ''' <summary>
    ''' In-memory copy of the last status set by this instance; UpdateIDEs checks it at the end to
    ''' see whether any step after "Update started" reported anything.
    ''' </summary>
    Private sLastStatus As String

    'Install mode.
    Private bIsUser As Boolean = False

    ''' <summary>
    ''' Chooses the proxy switch passed to the download tool; set by the constructor when the
    ''' http_proxy environment variable is not empty, and flipped by the retry paths when a download
    ''' fails.
    ''' </summary>
    Private bUseProxy As Boolean
    ''' <summary>
    ''' True only on non-NT systems where the InterCheck configuration allows unloading;
    ''' RestartSophos then may stop and start InterCheck instead of asking for a reboot.
    ''' </summary>
    Private bWxInterchkRestart As Boolean = False
    ''' <summary>
    ''' May stay Nothing if creating the event log fails; WriteEvent swallows the resulting error.
    ''' </summary>
    Private myEventLog As EventLog
    ''' <summary>
    ''' Controls this program's own service, named SophosUpdate, unlike the scanner service that
    ''' RestartSophos controls.
    ''' </summary>
    Private svcControl As ServiceController

    ''' <summary>
    ''' ANSI INI-file functions used by ReadIniStr and SetIniStr; the returned string is written
    ''' into a caller-supplied buffer of nSize characters.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    Private Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Function WriteProfileString Lib "kernel32" Alias "WriteProfileStringA" (ByVal lpszSection As String, ByVal lpszKeyName As String, ByVal lpszString As String) As Integer

    ''' <summary>
    ''' Affects only downloads started by this instance; it is not stored in the registry.
    ''' </summary>
    Property UseProxy() As Boolean
        Get
            Return bUseProxy
        End Get
        Set(ByVal Value As Boolean)
            bUseProxy = Value
        End Set
    End Property

    ''' <summary>
    ''' Probes write access to the machine hive: each call writes "&lt;user&gt; &lt;n&gt;" with a
    ''' rising counter and reads it back. If the read value differs, the write did not take effect
    ''' and bIsUser becomes True. Because SetRegVal itself clears bIsUser after opening the machine
    ''' key and sets it on failure, the result also reflects that write. Example: the third call
    ''' writes "bob 3"; if the key still holds "bob 2", the property returns True.
    ''' </summary>
    Public ReadOnly Property IsUser() As Boolean
        Get
            ' Static counter keeps its value between calls, so each probe writes a different value
            ' and a stale entry cannot match.
            Static lCheckCount As Long = 0
            lCheckCount = lCheckCount + 1
            Dim sLastAdministrator As String
            Try
                sLastAdministrator = Environment.UserName + " " + lCheckCount.ToString
            Catch
                sLastAdministrator = "NA"
            End Try
            ' SetRegVal updates bIsUser as a side effect, so this write must come before the
            ' return.
            SetRegVal("LastAdministrator", sLastAdministrator, RegistryHive.LocalMachine)
            If GetRegVal("LastAdministrator", "", RegistryHive.LocalMachine) <> sLastAdministrator Then bIsUser = True

            Return bIsUser

        End Get
    End Property

    Property TempDir() As String
        Get
            Return sTempDir
        End Get
        Set(ByVal Value As String)
            sTempDir = Value
        End Set
    End Property

    Property AppRoot() As String
        Get
            Return sAppRoot
        End Get
        Set(ByVal Value As String)
            sAppRoot = Value
        End Set

    End Property

    ''' <summary>
    ''' Counts from the last UpdateIDEs run that unpacked at least one .ide file; all three counters
    ''' read 0 when never written.
    ''' </summary>
    Property UpdatedIDEs() As Integer
        Get
            Return GetRegVal("LastUpdatedIDEs", 0, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Integer)
            SetRegVal("LastUpdatedIDEs", Value, RegistryHive.LocalMachine)
        End Set
    End Property

    Property TotalIDEs() As Integer
        Get
            Return GetRegVal("LastTotalIDEs", 0, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Integer)
            SetRegVal("LastTotalIDEs", Value, RegistryHive.LocalMachine)
        End Set
    End Property

    Property NewIDEs() As Integer
        Get
            Return GetRegVal("LastNewIDEs", 0, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Integer)
            SetRegVal("LastNewIDEs", Value, RegistryHive.LocalMachine)
        End Set
    End Property


    ''' <summary>
    ''' Stored as text by RegDate; the getter converts the string back to a Date and returns Date(0)
    ''' if the value cannot be converted.
    ''' </summary>
    Property LastUpdate() As Date
        Get
            Try
                Return GetRegVal("LastUpdate", New Date(0), RegistryHive.LocalMachine)
            Catch
                Return New Date(0)
            End Try
        End Get
        Set(ByVal Value As Date)
            SetRegVal("LastUpdate", RegDate(Value), RegistryHive.LocalMachine)
        End Set
    End Property

    Property LastSuccessfulUpdate() As Date
        Get
            Try
                Return GetRegVal("LastSuccessfulUpdate", New Date(0), RegistryHive.LocalMachine)
            Catch
                Return New Date(0)
            End Try
        End Get
        Set(ByVal Value As Date)
            SetRegVal("LastSuccessfulUpdate", RegDate(Value), RegistryHive.LocalMachine)
        End Set
    End Property

    ''' <summary>
    ''' Read from the registry so that other processes see the status; the setter also keeps
    ''' sLastStatus for this instance's own checks.
    ''' </summary>
    Property LastStatus() As String
        Get
            Return GetRegVal("LastStatus", "Unknown", RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As String)
            sLastStatus = Value
            SetRegVal("LastStatus", Value, RegistryHive.LocalMachine)
        End Set
    End Property

    Property LatestSophosUpdateVersion() As String
        Get
            Return GetRegVal("LatestSophosUpdateVersion", "", RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As String)
            SetRegVal("LatestSophosUpdateVersion", Value, RegistryHive.LocalMachine)
        End Set
    End Property

    Property LastUpdatedVersion() As String
        Get
            Return GetRegVal("LastUpdatedVersion", "", RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As String)
            SetRegVal("LastUpdatedVersion", Value, RegistryHive.LocalMachine)
        End Set
    End Property

    ''' <summary>
    ''' Boolean options are written as 1 or 0 and converted back on read; a missing value yields the
    ''' default given to GetRegVal (True here).
    ''' </summary>
    Property CheckAtStartup() As Boolean
        Get
            Return GetRegVal("CheckAtStartup", True, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("CheckAtStartup", IIf(Value, 1, 0), RegistryHive.LocalMachine)
        End Set
    End Property

    Property CheckAtConnect() As Boolean
        Get
            Return GetRegVal("CheckAtConnect", True, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("CheckAtConnect", IIf(Value, 1, 0), RegistryHive.LocalMachine)
        End Set
    End Property

    Property CheckEveryHour() As Boolean
        Get
            Return GetRegVal("CheckEveryHour", True, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("CheckEveryHour", IIf(Value, 1, 0), RegistryHive.LocalMachine)
        End Set
    End Property

    Property UseAlertIcon() As Boolean
        Get
            Return GetRegVal("UseAlertIcon", False, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("UseAlertIcon", IIf(Value, 1, 0), RegistryHive.LocalMachine)
        End Set
    End Property


    Property UseNotConnectedIcon() As Boolean
        Get
            Return GetRegVal("UseNotConnectedIcon", False, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("UseNotConnectedIcon", IIf(Value, 1, 0), RegistryHive.LocalMachine)
        End Set
    End Property

    ''' <summary>
    ''' Returns False if the value is missing. A failed wait or release is ignored in the getter so
    ''' that reading the flag never throws, whereas the setter lets such errors propagate.
    ''' </summary>
    Property Busy() As Boolean
        Get
            Dim bReturn As Boolean = False
            Try
                StatusCheck.WaitOne()
            Catch
            End Try
            bReturn = GetRegVal("Busy", 0, RegistryHive.LocalMachine)
            Try
                StatusCheck.ReleaseMutex()
            Catch
            End Try
            Return bReturn
        End Get
        Set(ByVal Value As Boolean)
            StatusCheck.WaitOne()
            SetRegVal("Busy", IIf(Value, 1, 0), RegistryHive.LocalMachine)
            StatusCheck.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' Per-user setting; running with the command line "/setup" forces True without reading the
    ''' registry.
    ''' </summary>
    Property PopupAtStartUp() As Boolean
        Get
            If Command() = "/setup" Then Return True
            Return GetRegVal("PopupAtStartUp", 1, RegistryHive.CurrentUser)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("PopupAtStartUp", IIf(Value, 1, 0), RegistryHive.CurrentUser)
        End Set
    End Property

    Property SystemTrayInfo() As Boolean
        Get
            Return GetRegVal("SystemTrayInfo", 1, RegistryHive.CurrentUser)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("SystemTrayInfo", IIf(Value, 1, 0), RegistryHive.CurrentUser)
        End Set
    End Property

    ''' <summary>
    ''' Returns True whenever the current user's Run key has a non-empty SophosUpdate entry, whether
    ''' or not it points at this program's quoted path. A missing Run key makes OpenSubKey return
    ''' Nothing, the GetValue call throws, and the catch returns False.
    ''' </summary>
    Property RunSystrayAtStartup() As Boolean
        Get
            Dim sRunEntry As String = ""
            Dim RgkCurrentUserRun As RegistryKey
            Dim bReturn As Boolean = False
            Try
                RgkCurrentUserRun = Registry.CurrentUser.OpenSubKey _
                    ("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", False)
                sRunEntry = CStr(RgkCurrentUserRun.GetValue("SophosUpdate", ""))
                ' sGuiPath is quoted, so this matches only an entry written by the setter below.
                If sRunEntry = sGuiPath Then bReturn = True
                RgkCurrentUserRun.Close()
                If sRunEntry <> "" And Not (sRunEntry = sGuiPath) Then
                    bReturn = True
                End If
            Catch
                Return False
            End Try
            Return bReturn
        End Get
        Set(ByVal Value As Boolean)
            Dim RgkCurrentUserRun As RegistryKey
            Try
                ' Opened writable; if the Run key does not exist it is created. An exception here
                ' leaves the key variable Nothing and the calls below then fail outside any
                ' handler.
                RgkCurrentUserRun = Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
                If RgkCurrentUserRun Is Nothing Then RgkCurrentUserRun = Registry.CurrentUser.CreateSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run")
            Catch
            End Try

            If Value Then
                RgkCurrentUserRun.SetValue("SophosUpdate", sGuiPath)
            Else
                RgkCurrentUserRun.DeleteValue("SophosUpdate", False)
            End If
            RgkCurrentUserRun.Close()
        End Set
    End Property

    ''' <summary>
    ''' Set by DoVersionCheck when a newer scanner version exists and cleared by UpdateIDEs once a
    ''' different version's files are installed.
    ''' </summary>
    Property UpdateAdvice() As Boolean
        Get
            Return GetRegVal("UpdateAdvice", False, RegistryHive.LocalMachine)
        End Get
        Set(ByVal Value As Boolean)
            SetRegVal("UpdateAdvice", IIf(Value, 1, 0), RegistryHive.LocalMachine)
        End Set
    End Property

    ''' <summary>
    ''' Opens the key with write access, or creates it, then stores the value with the type inferred
    ''' from oValue: an Integer becomes a DWORD and a String becomes a string value. Success on the
    ''' machine hive clears bIsUser and any exception sets it, so the last machine-hive write
    ''' decides the mode. Hives other than LocalMachine and CurrentUser leave RegKey Nothing, and
    ''' SetValue then fails into the second handler.
    ''' </summary>
    Private Sub SetRegVal(ByVal sPropertyName As String, ByVal oValue As Object, Optional ByVal regHive As RegistryHive = RegistryHive.LocalMachine)
        Dim RegKey As RegistryKey
        Try
            Select Case regHive
                Case RegistryHive.LocalMachine
                    RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate", True)
                    If RegKey Is Nothing Then RegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\SolsaTo\SophosUpdate")
                    ' Reaching this line means the machine key could be opened for writing.
                    bIsUser = False
                Case RegistryHive.CurrentUser
                    RegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate", True)
                    If RegKey Is Nothing Then RegKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\SolsaTo\SophosUpdate")
            End Select
        Catch
            bIsUser = True
        End Try
        Try
            With RegKey
                .SetValue(sPropertyName, oValue)
            End With
        Catch
            bIsUser = True
        End Try
        ' RegKey is Nothing when opening failed; closing only when it exists avoids a second
        ' error.
        If Not RegKey Is Nothing Then RegKey.Close()
    End Sub

    ''' <summary>
    ''' Opens the key read-only, creating it when missing, and returns the stored value or oDefValue
    ''' when the name is absent. The result is an Object; callers rely on implicit conversion, for
    ''' example a stored 1 becomes True for Boolean properties. Unlike SetRegVal, errors are not
    ''' caught here and reach the caller.
    ''' </summary>
    Private Function GetRegVal(ByVal sPropertyName As String, Optional ByVal oDefValue As Object = Nothing, Optional ByVal regHive As RegistryHive = RegistryHive.LocalMachine) As Object
        Dim RegKey As RegistryKey
        Select Case regHive
            Case RegistryHive.LocalMachine
                RegKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate", False)
                If RegKey Is Nothing Then RegKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\SolsaTo\SophosUpdate")
            Case RegistryHive.CurrentUser
                RegKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\SolsaTo\SophosUpdate", False)
                If RegKey Is Nothing Then RegKey = Registry.CurrentUser.CreateSubKey("SOFTWARE\SolsaTo\SophosUpdate")
            ' Any other hive raises error 2; RegKey stays unset and the caller receives the error.
            Case Else
                Err.Raise(2, "SophosUpdate", "Registry hive not supported")
        End Select
        With RegKey
            GetRegVal = .GetValue(sPropertyName, oDefValue)
        End With
        RegKey.Close()
    End Function

    ''' <summary>
    ''' Reading consumes the trigger: under the mutex a set flag is read and reset to 0 in one step,
    ''' so only one reader sees each trigger. The setter refuses to set the trigger while Busy is
    ''' set, but clearing it always goes through.
    ''' </summary>
    Property IsTriggered(Optional ByVal bResetTrigger As Boolean = True) As Boolean
        Get
            StatusCheck.WaitOne()
            IsTriggered = GetRegVal("TriggerUpdate", 0, RegistryHive.LocalMachine)
            If IsTriggered Then
                SetRegVal("TriggerUpdate", 0, RegistryHive.LocalMachine)
            End If
            StatusCheck.ReleaseMutex()
        End Get
        Set(ByVal Value As Boolean)
            ' Busy takes the mutex itself, so it is read before this method takes the mutex.
            If Busy And Value = True Then Exit Property
            StatusCheck.WaitOne()
            SetRegVal("TriggerUpdate", IIf(Value, 1, 0), RegistryHive.LocalMachine)
            StatusCheck.ReleaseMutex()
        End Set
    End Property

    ''' <summary>
    ''' Waits two minutes, asks NewerVersionAvailable for a newer version ID, records advice and an
    ''' event when one exists, and always stamps today's date as the last version check.
    ''' </summary>
    Public Sub DoVersionCheck()
        Dim i As Integer
        Dim sNewVersion As String
        Thread.Sleep(120000)
        i = NewerVersionAvailable()
        If i > 0 Then
            UpdateAdvice = True
            ' The first digit becomes the major part: ID 379 gives "3.79". A one-digit ID leaves
            ' sNewVersion unset and the message shows no version.
            If i.ToString.Length > 1 Then sNewVersion = i.ToString.Substring(0, 1) + "." + i.ToString.Substring(1)
            LastStatus = "Newer version of Sophos available."
            WriteEvent("Newer version available.", "Version " & sNewVersion & " of Sophos Anti-Virus is available now at http://www.sophos.com/support/downloads.", EventLogEntryType.Information)
        End If
        ' Stored through RegDate with the time cut off, so only the day is kept.
        LastVersionCheck = Now.Date
    End Sub

    ''' <summary>
    ''' Runs one complete update: claims the Busy flag, checks that the scanner is installed and not
    ''' in setup, downloads the identity archive for the installed version, unpacks it, and moves
    ''' newer or new .ide files into the scanner folder. RestartSophos is then called so that the
    ''' scanner loads them. Every exit after the claim clears Busy, and the status and event log
    ''' record the outcome.
    ''' </summary>
    Public Sub UpdateIDEs()
        ' Local working folder under the user's temp path; the same folder is used by
        ' NewerVersionAvailable and SophosUpdateNewVersionCheck.
        Dim sTempDir As String = System.IO.Path.GetTempPath() + "SophosUpdate"
        Dim NewAUdirinfo As System.IO.DirectoryInfo
        Dim lPID As Integer
        Dim sSophosPath As String
        Dim fiIDE As System.IO.FileInfo
        Dim bWriteValue As Boolean = False
        Dim RegSophosControl As RegistryKey
        Dim iNewIDEs As Integer = 0
        Dim iUpdatedIDEs As Integer = 0
        Dim iTotalIDEs As Integer
        Dim sNewIDElist As String
        Dim sUpdatedIDEs As String
        Dim bAlreadyBusy As Boolean = False
        Dim iUpdatedVersion As Integer = 0

        Try
            ' CInt of an empty or non-numeric ID throws; the empty catch then leaves 0, which is
            ' treated as "not installed" below.
            iUpdatedVersion = CInt(SophosVersionID)
        Catch
        End Try

        ' Check-and-set under the shared mutex, so two processes cannot both claim the flag.
        ' CreateSubKey opens the existing key writable or creates it.
        StatusCheck.WaitOne()
        Try
            RegSophosControl = Registry.LocalMachine.CreateSubKey("SOFTWARE\SolsaTo\SophosUpdate")
            ' A missing Busy value reads as 0 and counts as idle.
            If Not CBool(RegSophosControl.GetValue("Busy", 0)) Then
                RegSophosControl.SetValue("Busy", 1)
            Else
                bAlreadyBusy = True
            End If
            RegSophosControl.Close()
        Finally
            StatusCheck.ReleaseMutex()
        End Try

        ' Update allready in progess.
        If bAlreadyBusy Then Exit Sub

        ' ID 0 covers no scanner registry key (SophosVersion returns "0") and a version with no
        ' digits.
        If iUpdatedVersion = 0 Then
            LastStatus = NOTINSTALLED
            Busy = False
            WriteEvent("Update not possible", NOTINSTALLED, EventLogEntryType.Warning)
            Exit Sub
        End If

        ' A setup in progress would conflict with replacing its files, so the update is abandoned.
        If SophosInstallerActive Then
            LastStatus = INSTALLATIONBUSYSTAT
            Busy = False
            WriteEvent("Update not possible", INSTALLATIONBUSY, EventLogEntryType.Warning)
            Exit Sub
        End If

        LastStatus = "Update initiated."

        ' Short pause before the network check.
        Thread.Sleep(5000)

        ' When the first resolved address of this host is loopback, no network interface is taken
        ' to be up, and the tray icons are switched to "not connected".
        If IPAddress = "127.0.0.1" Then
            LastStatus = "Network not connected."
            Busy = False
            UseAlertIcon = False
            UseNotConnectedIcon = True
            Exit Sub
        End If
        UseNotConnectedIcon = False

        Try
            ' Reset triggers.
            SetRegVal("TriggerUpdate", 0)
            ' Set update time.
            LastUpdate = Now
            ' The status keeps this "Update started" prefix until a later step overwrites it; the
            ' check after the Try relies on that prefix.
            LastStatus = "Update started" & IIf(bUseProxy, " using proxy server...", "...")

            iTotalIDEs = 0

            'Create a temporary pad if it does not exist. Empty it when it does.
            Dim oFI As System.IO.FileInfo
            sUpdatedIDEs = ""
            sNewIDElist = ""
            ' Removing leftovers keeps files from an earlier run from being counted or moved as
            ' new downloads.
            If System.IO.Directory.Exists(sTempDir) = False Then
                System.IO.Directory.CreateDirectory(sTempDir)
            Else
                NewAUdirinfo = New System.IO.DirectoryInfo(sTempDir)
                For Each oFI In NewAUdirinfo.GetFiles()
                    oFI.Delete()
                Next
            End If
            NewAUdirinfo = New System.IO.DirectoryInfo(sTempDir)

            Dim WGETProcess As Process
            ' Shell waits up to 360 seconds. It returns 0 when the tool exits in time and the
            ' process ID when the wait times out. For an installed version ID "378" the archive
            ' requested is 378_ides.zip, saved in the temp folder.
            lPID = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sTempDir & """ http://www.sophos.com/downloads/ide/" & SophosVersionID & "_ides.zip", AppWinStyle.Hide, True, 360000)
            ' A timely exit without the archive counts as a failed download and leads to one retry
            ' with the proxy setting reversed, only if a proxy is configured in the environment.
            If lPID = 0 And Not System.IO.File.Exists(sTempDir & "\" & iUpdatedVersion.ToString & "_ides.zip") Then
                ' Try second time with reversed proxy settings:
                If Not Environ("http_proxy") = "" Then
                    ' The flipped setting stays in bUseProxy for later downloads by this instance.
                    bUseProxy = Not bUseProxy
                    LastStatus = "Update started" & IIf(bUseProxy, " using proxy server...", "...")
                    lPID = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sTempDir & """ http://www.sophos.com/downloads/ide/" & SophosVersionID & "_ides.zip", AppWinStyle.Hide, True, 360000)
                End If
            End If

            ' A non-zero value is the ID of a process still running after the timeout; it is
            ' killed and the update stops with an error event.
            If lPID <> 0 Then
                Try
                    WGETProcess = Process.GetProcessById(lPID)
                    WGETProcess.Kill()
                Catch
                End Try
                LastStatus = "Download failed. Update not available."
                WriteEvent("Update failed", LastStatus, EventLogEntryType.Error)
                UseAlertIcon = True
                Exit Try
            End If

            ' The tool finished but produced no archive, for example because the server has no
            ' archive for this version.
            If Not System.IO.File.Exists(sTempDir & "\" & iUpdatedVersion.ToString & "_ides.zip") Then
                LastStatus = "Unable to download updates."
                UseAlertIcon = True
                WriteEvent(LastStatus, "Check your network settings.", EventLogEntryType.Warning)
                Exit Try
            End If

            ' Unpacks quietly into the same temp folder within 10 seconds; as above, a non-zero
            ' result means the process was still running.
            lPID = Shell("""" & sAppRoot & UNZIP & """ -q """ & sTempDir & "\" & iUpdatedVersion.ToString & "_ides.zip"" -d """ & sTempDir & """", AppWinStyle.Hide, True, 10000)

            If lPID <> 0 Then
                Dim UNZIPProcess As Process
                Try
                    UNZIPProcess = Process.GetProcessById(lPID)
                    UNZIPProcess.Kill()
                Catch
                End Try
                LastStatus = "Unable to download or unpack the update information!"
                UseAlertIcon = True
                WriteEvent("Update failed", LastStatus, EventLogEntryType.Error)
                Exit Try
            End If
            ' Deleting the archive leaves only unpacked files in the folder.
            System.IO.File.Delete(sTempDir & "\" & iUpdatedVersion.ToString & "_ides.zip")

            NewAUdirinfo = New System.IO.DirectoryInfo(sTempDir)
            sSophosPath = SophosPath
            ' Only files matching *.ide are considered; anything else in the archive stays in the
            ' temp folder until the next run empties it.
            Dim arrIDEfiles() As System.IO.FileInfo = NewAUdirinfo.GetFiles("*.ide")

            ' Remove old files if new ones are available:
            If arrIDEfiles.Length > 0 And LastUpdatedVersion <> iUpdatedVersion.ToString Then
                ' A different installed version than the one last updated means the old identity
                ' files no longer apply. All .ide files in the scanner folder are deleted, and
                ' bWriteValue tells RestartSophos to report a new version.
                UpdateAdvice = False
                Dim olddirinfo As System.IO.DirectoryInfo
                bWriteValue = True
                olddirinfo = New System.IO.DirectoryInfo(sSophosPath)
                ' SophosPath ends with a backslash or is empty; an empty path makes this
                ' DirectoryInfo relative to the current directory.
                For Each fiIDE In olddirinfo.GetFiles("*.ide")
                    fiIDE.Delete()
                Next
            End If

            ' Move the files
            For Each fiIDE In arrIDEfiles
                iTotalIDEs = iTotalIDEs + 1
                ' An existing file is replaced only when the downloaded copy has a later write
                ' time; otherwise the download is discarded. Example: downloaded 10:00 versus
                ' installed 09:00 means replace, and the file counts as updated.
                If System.IO.File.Exists(sSophosPath & fiIDE.Name) Then
                    If fiIDE.LastWriteTime > System.IO.File.GetLastWriteTime(sSophosPath & fiIDE.Name) Then
                        System.IO.File.Delete(sSophosPath & fiIDE.Name)
                        fiIDE.MoveTo(sSophosPath & fiIDE.Name)
                        iUpdatedIDEs = iUpdatedIDEs + 1
                        If sUpdatedIDEs <> "" Then sUpdatedIDEs = sUpdatedIDEs & ", "
                        sUpdatedIDEs = sUpdatedIDEs & fiIDE.Name
                    Else
                        fiIDE.Delete()
                    End If
                Else
                    ' A file not present in the scanner folder is moved in and counted as new;
                    ' names are collected for the event message, for example "a.ide, b.ide".
                    fiIDE.MoveTo(sSophosPath & fiIDE.Name)
                    iNewIDEs = iNewIDEs + 1
                    If sNewIDElist <> "" Then sNewIDElist = sNewIDElist & ", "
                    sNewIDElist = sNewIDElist & fiIDE.Name
                End If
            Next
            ' Recorded only when the archive held identity files, so an empty archive does not
            ' change LastUpdatedVersion or the counters.
            If arrIDEfiles.Length > 0 Then
                LastUpdatedVersion = iUpdatedVersion.ToString
                TotalIDEs = iTotalIDEs
                LastStatus = "Update successful."
                UseAlertIcon = False
                UpdatedIDEs = iUpdatedIDEs
                NewIDEs = iNewIDEs
                ' With changes the scanner must be stopped and started to load them; without
                ' changes RestartSophos only ensures that the scanner is running.
                If iNewIDEs > 0 Or iUpdatedIDEs > 0 Then
                    If Not RestartSophos(iNewIDEs, iUpdatedIDEs, sNewIDElist, sUpdatedIDEs, False, bWriteValue) Then
                        Busy = False
                        Exit Sub
                    End If
                Else
                    ' A False result means RestartSophos already set the status and event, so the
                    ' method leaves directly after clearing Busy.
                    If Not RestartSophos(iNewIDEs, iUpdatedIDEs, sNewIDElist, sUpdatedIDEs, True, bWriteValue) Then
                        Busy = False
                        Exit Sub
                    End If
                    UseAlertIcon = False
                    ' Overwrites the status set by RestartSophos, because nothing was installed.
                    LastStatus = "No newer update available."
                End If
            Else
                ' The archive unpacked but contained no .ide files.
                LastStatus = "Error unpacking downloaded updates."
                UseAlertIcon = True
                WriteEvent(LastStatus, "Check your network settings.", EventLogEntryType.Warning)
            End If
        Catch
            ' Err.Description carries the message of the exception caught here.
            LastStatus = "Update failed: " & Err.Description
            UseAlertIcon = True
            WriteEvent("Update failed.", LastStatus, EventLogEntryType.Error)
        End Try
        ' When no step after the start set a new status, such as after an early Exit Try that
        ' skipped one, the run is reported as aborted.
        If sLastStatus.StartsWith("Update started") Then
            LastStatus = "Update process aborted."
            UseAlertIcon = True
            WriteEvent("Update failed.", LastStatus, EventLogEntryType.Error)
        End If
        Busy = False
    End Sub

    ''' <summary>
    ''' Reloads the identity files in the scanner and returns True when the scanner ends up running
    ''' normally. False means the status and an event were already written. This covers failures, a
    ''' scanner found stopped, and updates that need a reboot. With bCheckOnly the scanner is not
    ''' stopped; it is only started if it was found inactive, and that start is reported and returns
    ''' False. bNewVersion selects the message text.
    ''' </summary>
    Public Function RestartSophos(ByVal iNewIDEs As Integer, ByVal iUpdatedIDEs As Integer, ByVal sNewIDEs As String, ByVal sUpdatedIDEs As String, ByVal bCheckOnly As Boolean, ByVal bNewVersion As Boolean) As Boolean
        Dim sMessage As String
        Dim SophosService As ServiceController
        Dim iReturn As Integer
        Dim bReturn As Boolean
        Dim bRestartNotExecuted As Boolean
        Dim scProcesses() As Process

        ' With no change to a new version, the message lists new and updated files: 2 new (a.ide,
        ' b.ide) and 1 updated (c.ide) give roughly "New IDE's(2): a.ide, b.ide; Updated IDE's(1):
        ' c.ide.".
        If bNewVersion Then
            sMessage = "New Sophos version detected (" & SophosVersion & "). Old IDE's deleted. New IDE's installed: " & iNewIDEs
        Else
            sMessage = IIf(iNewIDEs > 0, " New IDE's(" & iNewIDEs & "): " & sNewIDEs & IIf(iUpdatedIDEs > 0, "; ", "."), "") & IIf(iUpdatedIDEs > 0, " Updated IDE's(" & iUpdatedIDEs & "): " & sUpdatedIDEs & ".", "")
        End If
        ' bIsNT reflects the last registry lookup of the scanner key, which callers make before
        ' this method, for example through SophosVersion.
        If bIsNT Then
            ' The scanner's service on NT-family systems.
            SophosService = New ServiceController("SWEEPSRV.SYS")
            If Not bCheckOnly Then
                LastStatus = "Update successful. Stopping Sophos Service..."
                Try
                    If SophosService.Status = ServiceControllerStatus.Running Then
                        SophosService.Stop()
                        ' WaitForStatus throws after 120 seconds if the state is not reached; the
                        ' catch treats that like a failed stop.
                        SophosService.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, 120))
                    End If
                Catch
                    UseAlertIcon = True
                    LastStatus = "WARNING Sophos Could not be stopped!"
                    LastSuccessfulUpdate = LastUpdate
                    WriteEvent(LastStatus, sMessage, EventLogEntryType.Error)
                    Return False
                End Try
            End If
    
            Try
                bRestartNotExecuted = False
                ' Only a stopped service is started here; a service in another state, such as a
                ' pending one, is left alone and the method goes on to report success.
                If SophosService.Status = ServiceControllerStatus.Stopped Then
                    If bCheckOnly Then
                        LastStatus = "Starting Sophos Service"
                        bRestartNotExecuted = True
                    Else
                        LastStatus = "Restarting Sophos Service"
                    End If
                    SophosService.Start()
                    SophosService.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, 120))
                End If
                ' Only the check-only start sets this flag, so the inner Else branch below is not
                ' taken from this code path.
                If bRestartNotExecuted Then
                    If bCheckOnly Then
                        LastStatus = "Sophos was started!"
                        WriteEvent(LastStatus, "Sophos was not active but is started now!", EventLogEntryType.Error)
                        Return False
                    Else
                        LastStatus = "WARNING Sophos could not be started!"
                        WriteEvent(LastStatus, "Check/reinstall your Sophos Anti-Virus software. " & sMessage, EventLogEntryType.Error)
                        Return False
                    End If
                End If
                ' In check-only mode a service that was already running produces no event and the
                ' method returns True.
                If Not bCheckOnly Then
                    LastSuccessfulUpdate = LastUpdate
                    LastStatus = "Update successful."
                    WriteEvent(LastStatus, sMessage, EventLogEntryType.Information)
                End If
            Catch
                ' The start failed or timed out; the outcome is decided by the service's state
                ' after the failure, and a service running anyway counts as success.
                Try
                    If SophosService.Status <> ServiceControllerStatus.Running Then
                        UseAlertIcon = True
                        If bCheckOnly Then
                            LastStatus = "WARNING Sophos could not be started!"
                            WriteEvent(LastStatus, "SOPHOS is NOT active! Check/reinstall your Sophos Anti-Virus software.", EventLogEntryType.Warning)
                            Return False
                        Else
                            LastStatus = "WARNING Sophos could not be restarted!"
                            WriteEvent(LastStatus, "Check/reinstall your Sophos Anti-Virus software. " & sMessage, EventLogEntryType.Warning)
                            Return False
                        End If
                    Else
                        Return True
                    End If
                Catch
                    Return False
                End Try
            End Try
        Else             ' Win95/98/Me/SE
            ' Without permission to unload InterCheck, only check-only runs go on; real updates
            ' are reported as effective after a reboot.
            If bWxInterchkRestart Or bCheckOnly Then
                If Not bCheckOnly Then
                    ' Force Intercheck main file to stop.
                    LastStatus = "Trying to stop Intercheck..."
                    ' Asks InterCheck to unload itself within 120 seconds; a non-zero result means
                    ' the command was still running.
                    iReturn = Shell("""" & SophosPath & "ICWIN95.EXE"" -UNLOAD", AppWinStyle.Hide, True, 120000)
                    If iReturn <> 0 Then
                        UseAlertIcon = True
                        LastStatus = "Cannot stop InterCheck!"
                        WriteEvent(LastStatus, "Please restart your computer and check your Sophos installation! " & sMessage, EventLogEntryType.Error)
                        Return False
                    End If
                End If

                ' iReturn is 0 in check-only mode because the unload above is skipped.
                If iReturn = 0 Or Not bCheckOnly Then
                    bReturn = False
                    LastStatus = "Checking Intercheck status..."
                    Thread.Sleep(1000)
                    ' One running support process means InterCheck is active. In check-only mode
                    ' that alone means success; after an unload the process is given 30 seconds to
                    ' exit.
                    scProcesses = Process.GetProcessesByName("ICSUPP95")
                    If scProcesses.Length = 1 Then
                        If Not bCheckOnly Then
                            ' The process did not exit, so the new files are in place but take
                            ' effect only after a reboot.
                            If Not scProcesses(0).WaitForExit(30000) Then
                                bReturn = True
                            End If
                        Else
                            Return True
                        End If
                    End If
                    If bReturn Then
                        LastSuccessfulUpdate = LastUpdate
                        LastStatus = "Update successful, Intercheck restart disabled!"
                        WriteEvent(LastStatus, "Update successful. Restart the computer to make the update effective. " & sMessage, EventLogEntryType.Error)
                        UseAlertIcon = True
                        Return False
                    End If

                    LastStatus = "Intercheck stopped..."
                    Thread.Sleep(2000)

                    LastStatus = "Starting Intercheck..."
                    ' Restarts InterCheck silently; again, a non-zero result means it did not
                    ' finish within 120 seconds.
                    iReturn = Shell("""" & SophosPath & "ICWIN95.EXE"" -SILENT", AppWinStyle.Hide, True, 120000)
                    If iReturn <> 0 Then
                        UseAlertIcon = True
                        LastSuccessfulUpdate = LastUpdate
                        LastStatus = "Sophos Intercheck cannot be Restarted!"
                        WriteEvent(LastStatus, "Check/reinstall your Sophos Anti-Virus software. Cannot restart InterCheck! " & sMessage, EventLogEntryType.Error)
                        Return False
                    End If

                    ' Getting here in check-only mode means InterCheck was not running and has now
                    ' been started, which is reported and returns False.
                    If bCheckOnly Then
                        UseAlertIcon = True
                        LastStatus = "Intercheck was activated!"
                        WriteEvent(LastStatus, "Intercheck was not active but was started successfully!", EventLogEntryType.Error)
                        Return False
                    End If

                    UseAlertIcon = False
                    LastSuccessfulUpdate = LastUpdate
                    LastStatus = "Update successful."
                    WriteEvent(LastStatus, sMessage, EventLogEntryType.Information)
                End If
            Else
                ' A real update without permission to unload: files are installed but not loaded.
                UseAlertIcon = True
                LastSuccessfulUpdate = LastUpdate
                LastStatus = "Update successful. Effective after reboot."
                WriteEvent(LastStatus, "Sophos was updated sucessfully. The update will be effective after a reboot! " & sMessage, EventLogEntryType.Error)
                Return False
            End If
        End If
        ' Reached on NT after a successful stop and start or an already running check, and on the
        ' other path after a successful InterCheck restart.
        Return True

    End Function

    ''' <summary>
    ''' Downloads a version file for this updater and returns its first line. It returns "0" when
    ''' the download tool is still running at its timeout, and an empty string when no file was
    ''' produced. Deleting the old file first ensures that the existence check sees only this
    ''' download.
    ''' </summary>
    Public Function SophosUpdateNewVersionCheck() As String
        Dim iReturn As Integer
        Dim sVersionDir As String
        Dim WGETProcess As Process

        sVersionDir = IO.Path.GetTempPath() + "SophosUpdate"

        Try
            IO.File.Delete(sVersionDir & "\ver.txt")
        Catch
        End Try

        ' 30-second limit for the first attempt; the retry with reversed proxy setting below
        ' allows 360 seconds.
        iReturn = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sVersionDir & """ http://updates.example/sophosupdate/ver.txt", AppWinStyle.Hide, True, 30000)
        If iReturn = 0 And Not System.IO.File.Exists(sVersionDir & "\ver.txt") Then
            If Not Environ("http_proxy") = "" Then
                bUseProxy = Not bUseProxy
                iReturn = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sVersionDir & """ http://updates.example/sophosupdate/ver.txt", AppWinStyle.Hide, True, 360000)
            End If
        End If
        ' A non-zero result is the process ID of a download still running after the timeout.
        If iReturn <> 0 Then
            Try
                WGETProcess = Process.GetProcessById(iReturn)
                WGETProcess.Kill()
            Catch
            End Try
            Return "0"
        End If

        If Not System.IO.File.Exists(sVersionDir & "\ver.txt") Then
            Return ""
        End If

        Dim iVersionFileNumber As Integer
        Dim sSophosUpdateVersion As String
        ' Uses the Visual Basic file-number API; FreeFile picks an unused number, which is closed
        ' right after reading one line.
        iVersionFileNumber = FreeFile()
        FileOpen(iVersionFileNumber, sVersionDir & "\ver.txt", OpenMode.Input, OpenAccess.Read, OpenShare.Shared)
        sSophosUpdateVersion = LineInput(iVersionFileNumber)
        FileClose(iVersionFileNumber)

        Try
            System.IO.File.Delete(sVersionDir & "\ver.txt")
        Catch
        End Try

        Return sSophosUpdateVersion
    End Function

    ''' <summary>
    ''' Searches for the newest published scanner version and returns its ID, or 0 when none is
    ''' newer, the scanner is not installed, or any download or step fails. It downloads the current
    ''' list file, then tries list files for ID+1, ID+2 and so on until one is missing or matches
    ''' the current list. Example: installed 378; if 379_list.txt exists and differs but
    ''' 380_list.txt equals web_list.txt, the result is 380; if 379_list.txt is missing, the result
    ''' is 0.
    ''' </summary>
    Public Function NewerVersionAvailable() As Integer
        Dim sVersionCheckDir As String = System.IO.Path.GetTempPath() + "SophosUpdate"
        Dim iSophosUpdateVersion As Integer
        Dim iMaxNewSophosVersion As Integer
        Dim bMaxSophosVersionfound As Boolean
        Dim iReturn As Integer

        Try

            ' A non-numeric ID throws here and the outer catch returns 0.
            iMaxNewSophosVersion = CInt(SophosVersionID)
            iSophosUpdateVersion = iMaxNewSophosVersion

            If iMaxNewSophosVersion = 0 Then Return 0

            If Not System.IO.Directory.Exists(sVersionCheckDir) Then
                System.IO.Directory.CreateDirectory(sVersionCheckDir)
            End If

            Try
                System.IO.File.Delete(sVersionCheckDir & "\web_list.txt")
            Catch
            End Try

            ' Same timeout convention as elsewhere: a 30-second wait, and a non-zero result is the
            ' process ID of a download still running.
            iReturn = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sVersionCheckDir & """ http://www.sophos.com/downloads/ide/web_list.txt", AppWinStyle.Hide, True, 30000)
            If iReturn = 0 And Not IO.File.Exists(sVersionCheckDir & "\web_list.txt") Then
                If Not Environ("http_proxy") = "" Then
                    bUseProxy = Not bUseProxy
                    iReturn = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sVersionCheckDir & """ http://www.sophos.com/downloads/ide/web_list.txt", AppWinStyle.Hide, True, 30000)
                End If
            End If


            ' Kills a download still running after the timeout and reports no newer version.
            If iReturn <> 0 Then
                ' Download failed => Assume no update available:
                Dim WGETProcess2 As Process
                Try
                    WGETProcess2 = Process.GetProcessById(iReturn)
                    WGETProcess2.Kill()
                Catch
                End Try
                Return 0
            End If

            If Not IO.File.Exists(sVersionCheckDir & "\web_list.txt") Then
                ' Assume no newer version available:
                Return 0
            End If

            ' Each pass tests the next higher ID; the loop ends only through one of the stop
            ' conditions below or a Return.
            Do

                ' Each pass tries the next version number, for example 379 after 378.
                iMaxNewSophosVersion = iMaxNewSophosVersion + 1

                Try
                    System.IO.File.Delete(sVersionCheckDir & "\" & iMaxNewSophosVersion.ToString & "_list.txt")
                Catch
                End Try

                iReturn = Shell("""" & sAppRoot & WGET & """ " + IIf(bUseProxy, "-Y on", "-Y off") + " -P""" & sVersionCheckDir & """ http://www.sophos.com/downloads/ide/" & iMaxNewSophosVersion & "_list.txt", AppWinStyle.Hide, True, 30000)
                ' A timed-out probe ends the whole search with 0, even if a newer match might
                ' exist.
                If iReturn <> 0 Then
                    Dim WGETProcess2 As Process
                    Try
                        WGETProcess2 = Process.GetProcessById(iReturn)
                        WGETProcess2.Kill()
                    Catch
                    End Try
                    Return 0
                End If

                ' A missing list file means the server has nothing for this ID; the search stops
                ' and keeps the best match so far.
                If IO.File.Exists(sVersionCheckDir & "\" & iMaxNewSophosVersion.ToString & "_list.txt") = False Then
                    bMaxSophosVersionfound = True
                Else
                    ' Identical content to the current list marks this ID as the version currently
                    ' published.
                    If FilesEqual(sVersionCheckDir & "\web_list.txt", sVersionCheckDir & "\" & iMaxNewSophosVersion.ToString & "_list.txt") Then
                        iSophosUpdateVersion = iMaxNewSophosVersion
                        bMaxSophosVersionfound = True
                    Else
                        ' Stop once a version above the installed one has already been recorded.
                        If iSophosUpdateVersion > CInt(SophosVersionID) Then
                            bMaxSophosVersionfound = True
                        End If
                    End If
                    Try
                        System.IO.File.Delete(sVersionCheckDir & "\" & iMaxNewSophosVersion.ToString & "_list.txt")
                    Catch
                    End Try
                End If

            Loop Until bMaxSophosVersionfound

            Try
                System.IO.File.Delete(sVersionCheckDir & "\web_list.txt")
            Catch
            End Try

            ' Only a different ID counts as newer; a search that ended without a match still holds
            ' the installed ID and returns 0.
            If iSophosUpdateVersion <> CInt(SophosVersionID) Then
                Return iSophosUpdateVersion
            End If

            Return 0

        Catch
            Return 0
        End Try

    End Function

    ''' <summary>
    ''' Reads both files fully as strings in binary mode and compares them exactly. An empty file
    ''' reads as an empty string, so two empty files are equal. Any open or read error closes both
    ''' files and yields False.
    ''' </summary>
    Private Function FilesEqual(ByVal sFile1 As String, ByVal sFile2 As String) As Boolean
        Dim iFileNumber1 As Integer
        Dim iFileNumber2 As Integer
        Dim sText1 As String = ""
        Dim sText2 As String = ""
        Try
            iFileNumber1 = FreeFile()
            ' Each file gets its own number from FreeFile; the first must be opened before
            ' FreeFile is called again, or both would get the same number.
            FileOpen(iFileNumber1, sFile1, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
            iFileNumber2 = FreeFile()
            FileOpen(iFileNumber2, sFile2, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)

            ' LOF gives the byte length, so InputString reads the whole file at once.
            If Not EOF(iFileNumber1) Then sText1 = InputString(iFileNumber1, CInt(LOF(iFileNumber1)))
            If Not EOF(iFileNumber2) Then sText2 = InputString(iFileNumber2, CInt(LOF(iFileNumber2)))

            FileClose(iFileNumber1, iFileNumber2)

            If sText1 = sText2 Then
                Return True
            Else
                Return False
            End If

        Catch errMatch As Exception
            Console.WriteLine(Err.Description)
            Try
                FileClose(iFileNumber1, iFileNumber2)
            Catch
            End Try
            Return False
        End Try

    End Function

    ''' <summary>
    ''' SophosVersion is evaluated for its side effect of setting bIsNT from the registry; its value
    ''' is discarded.
    ''' </summary>
    Public Readonly Property IsNT As Boolean
        Get
            Dim sTest As Object = SophosVersion
            Return bIsNT
        End Get
    End Property

    Public Readonly Property IPAddress() As String
        Get
            sIP = Dns.GetHostByName(Dns.GetHostName().ToString()).AddressList(0).ToString()
            Return sIP
        End Get
    End Property

    ''' <summary>
    ''' Prefers the NT key and falls back to the 95 key, setting bIsNT accordingly. Returns "0" when
    ''' neither exists and the not-installed message when the key has no Version value.
    ''' </summary>
    Public ReadOnly Property SophosVersion() As String
        Get
            Dim oSUKey As RegistryKey
            oSUKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\SweepNT")
            If oSUKey Is Nothing Then
                oSUKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\Sweep95")
                bIsNT = False
            Else
                bIsNT = True
            End If
            If oSUKey Is Nothing Then Return "0"
            ' Assigning to the property name sets the return value, so the key is still closed
            ' before the getter ends.
            SophosVersion = CStr(oSUKey.GetValue("Version", NOTINSTALLED))
            oSUKey.Close()
        End Get
    End Property

    ''' <summary>
    ''' A present InstallRunLen value, 0 or more, is taken as setup in progress; a missing value
    ''' reads as -1 and means idle. Also refreshes bIsNT.
    ''' </summary>
    Public ReadOnly Property SophosInstallerActive() As Boolean
        Get
            Dim oSUKey As RegistryKey
            Dim iInstallrunlen As Integer
            oSUKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\SweepNT")
            If oSUKey Is Nothing Then
                oSUKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\Sweep95")
                bIsNT = False
            Else
                bIsNT = True
            End If
            If oSUKey Is Nothing Then Return False
            iInstallrunlen = CInt(oSUKey.GetValue("InstallRunLen", -1))
            oSUKey.Close()
            Return iInstallrunlen >= 0
        End Get
    End Property

    ''' <summary>
    ''' Joins the first two dot-separated parts of the version and keeps only digits. Example:
    ''' "3.78" gives "378"; "0", returned when not installed, gives "0"; a version text without
    ''' digits gives an empty string.
    ''' </summary>
    Public ReadOnly Property SophosVersionID() As String
        Get
            Dim sLong As String = ""
            Dim char1 As Char
            Dim sReturn As String
            ' Splitting without sorting keeps the parts in order, which matters because the major
            ' part must come first.
            Dim sSplitVersion As Array = ListToArr(SophosVersion, ".", False)
            If sSplitVersion.Length > 1 Then
                sLong = sSplitVersion(0) & sSplitVersion(1)
            Else
                sLong = CStr(sSplitVersion(0))
            End If

            sReturn = ""
            For Each char1 In sLong
                If Char.IsDigit(char1) Then sReturn = sReturn + char1
            Next
            Return sReturn
        End Get
    End Property

    ''' <summary>
    ''' Returns the scanner's install folder with a trailing backslash, or an empty string when no
    ''' key or Path value exists; callers join file names directly to it.
    ''' </summary>
    Public ReadOnly Property SophosPath() As String
        Get
            Dim oSUKey As RegistryKey
            oSUKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\SweepNT")
            If oSUKey Is Nothing Then
                oSUKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Sophos\Sweep95")
            End If
            If oSUKey Is Nothing Then Return ""
            Dim sTempSuPath As String = CStr(oSUKey.GetValue("Path", ""))
            oSUKey.Close()
            If Not (sTempSuPath = "") Then
                If Not (Right(sTempSuPath, 1) = "\") Then sTempSuPath = sTempSuPath + "\"
            End If
            Return sTempSuPath
        End Get
    End Property

    ''' <summary>
    ''' Returns the current state of this program's own service, refreshed first; on any error it
    ''' returns 0, which matches none of the named states.
    ''' </summary>
    Public ReadOnly Property ServiceStatus() As ServiceProcess.ServiceControllerStatus
        Get
            Try
                svcControl.Refresh()
                Return svcControl.Status
            Catch
                Return 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Counter raised by one on each WriteEvent call.
    ''' </summary>
    Public ReadOnly Property NewMessage() As Integer
        Get
            Return GetRegVal("NewMessage", 0, RegistryHive.LocalMachine)
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the event log is set up first so that later steps can write to it, the mutex
    ''' before any Busy access, and AppRoot and sGuiPath before EnableInterChkRestart reads the
    ''' registry. AssemblyDir, when given, replaces the directory of the running executable.
    ''' </summary>
    Public Sub New(Optional ByVal AssemblyDir As String = "")
        Try
            ' Failure is ignored; WriteEvent then has no event log and skips that write.
            myEventLog = New EventLog
            myEventLog.Source = "SophosUpdate"
        Catch
        End Try

        ' Constructing a ServiceController does not contact the service; a missing service only
        ' fails when Status is read.
        svcControl = New ServiceController("SophosUpdate")
        'Check all running updates.
        'or without service if this is not possible.
        Try
            ' The named mutex is shared by every process that uses this name; creating it can fail
            ' when another process created it with access rights this one lacks.
            StatusCheck = New System.Threading.Mutex(False, "SOPHOSUPDCHK")
        Catch
            ' For error number 5 the code stops its own service, retries the named mutex, and
            ' restarts the service. If that fails, it falls back to a private unnamed mutex and
            ' user mode, in which this instance coordinates only with itself.
            If Err.Number = 5 Then
                If svcControl.Status = ServiceControllerStatus.Running Then
                    Try
                        svcControl.Stop()
                        svcControl.WaitForStatus(ServiceControllerStatus.Stopped)
                        StatusCheck = New System.Threading.Mutex(False, "SOPHOSUPDCHK")
                        svcControl.Start()
                    Catch
                        StatusCheck = New System.Threading.Mutex(False)
                        bIsUser = True
                    End Try
                Else
                    StatusCheck = New System.Threading.Mutex(False)
                    bIsUser = True
                End If
            Else
                Try
                    StatusCheck = New System.Threading.Mutex(False)
                    bIsUser = True
                Catch
                End Try
            End If
        End Try

        If Not AssemblyDir = "" Then
            sAssDir = AssemblyDir
        Else
            sAssDir = System.Windows.Forms.Application.ExecutablePath
            ' Cuts at the last separator: "C:\App\gui.exe" has its last backslash at index 6, and
            ' Left with 6 characters gives "C:\App".
            sAssDir = Left(sAssDir, Math.Max(sAssDir.LastIndexOf("\"), sAssDir.LastIndexOf(IO.Path.DirectorySeparatorChar)))
        End If
        AppRoot = sAssDir & "\"
        ' Get gui directory
        sGuiPath = """" & sAssDir & "\" & SUGUIexe & """"
        ' IsNT reads the registry here, so bIsNT is current before EnableInterChkRestart is
        ' evaluated.
        If Not IsNT And EnableInterChkRestart Then
            bWxInterchkRestart = True
        End If
        ' Any non-empty http_proxy environment variable turns the proxy on by default; the
        ' download retries may flip it later.
        If Not Environ("http_proxy") = "" Then bUseProxy = True
    End Sub

    ''' <summary>
    ''' Splits sList at each occurrence of sSeparator into a String array, keeping empty parts, and
    ''' sorts it unless told not to. Example: "b;a;;c" unsorted gives "b","a","","c"; sorted gives
    ''' "","a","b","c". An empty input gives an empty array.
    ''' </summary>
    Public Shared Function ListToArr(ByVal sList As String, Optional ByVal sSeparator As String = ";", Optional ByVal bSortArray As Boolean = True) As Array
        Dim collTemp As Collection = New Collection()
        Dim lPosition As Integer
        Dim sText As String
        sText = sList
        If sText = "" Then
            ListToArr = System.Array.CreateInstance(GetType(String), 0)
            Exit Function
        End If
        Do
            ' InStr is 1-based and returns 0 when there is no further separator, which ends the
            ' loop after adding the remaining text.
            lPosition = InStr(sText, sSeparator)
            If lPosition = 0 Then
                collTemp.Add(sText)
            Else
                collTemp.Add(Left(sText, lPosition - 1))
                ' Continues one character after the separator's start.
                sText = Mid(sText, lPosition + 1)
            End If
        Loop Until lPosition = 0

        ' Transfering to array.
        Dim arrText As Array = System.Array.CreateInstance(GetType(String), collTemp.Count)
        lPosition = 0
        For Each sText In collTemp
            arrText(lPosition) = sText
            lPosition = lPosition + 1
        Next

        If bSortArray Then System.Array.Sort(arrText)
        Return arrText
    End Function

    ''' <summary>
    ''' Joins the items with sSeparator, skipping empty items only when bRemoveEmpty is True.
    ''' Example: "a","","b" gives "a;;b" by default and "a;b" with removal. The array is passed
    ''' ByRef but is not modified.
    ''' </summary>
    Public Shared Function ArrToList(ByRef arrArray As Array, Optional ByVal sSeparator As String = ";", Optional ByVal bRemoveEmpty As Boolean = False) As String
        ArrToList = ""
        Dim sItem As String
        For Each sItem In arrArray
            If Not bRemoveEmpty Or Not sItem = "" Then
                If Not ArrToList = "" Then ArrToList = ArrToList + sSeparator
                ArrToList = ArrToList + sItem
            End If
        Next
    End Function

    ''' <summary>
    ''' Applies only to non-NT systems: reads AllowUnload from the InterCheck configuration file in
    ''' the scanner folder, where only "YES" in any letter case means allowed. On NT the getter is
    ''' always False and the setter does nothing.
    ''' </summary>
    Public Property EnableInterChkRestart() As Boolean
        Get
            '"YES"=allowed, everything else disallow.'
            If Not IsNT Then
                Dim sTemp As String = UCase(ReadIniStr(SophosPath & "INTERCHK.CFG", "InterCheckGlobal", "AllowUnload", "NO"))
                If (sTemp = "YES") Then Return True

                Return False
            Else
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            ' Only allowed to set for win95/98/me/SE instances:
            If Not IsNT Then
                SetIniStr(SophosPath & "INTERCHK.CFG", "InterCheckGlobal", "AllowUnload", IIf(Value, "YES", "NO"))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads into a 256-character buffer and keeps the number of characters the API reports, so
    ''' longer values are cut off. An empty file name reads the system's win.ini through
    ''' GetProfileString.
    ''' </summary>
    Private Function ReadIniStr(ByVal File As String, ByVal Section As String, ByVal Parameter As String, ByVal DefaultValue As String) As String
        Dim strResult As String
        Dim sDummy As String = Space(256)
        Dim iLen As Integer
        If File = "" Then
            iLen = GetProfileString(Section, Parameter, DefaultValue, sDummy, Len(sDummy))
        Else
            iLen = GetPrivateProfileString(Section, Parameter, DefaultValue, sDummy, Len(sDummy), File)
        End If
        ' The API returns the copied length without the terminating null, so Left trims the
        ' padding.
        strResult = Left(sDummy, iLen)
        Return strResult
    End Function

    ''' <summary>
    ''' Writes through the INI API; an empty file name writes to win.ini. The API's result is not
    ''' checked.
    ''' </summary>
    Private Sub SetIniStr(ByVal File As String, ByVal Section As String, ByVal Parameter As String, ByVal Value As String)
        If File = "" Then
            WriteProfileString(Section, Parameter, Value)
        Else
            WritePrivateProfileString(Section, Parameter, Value, File)
        End If
    End Sub

    ''' <summary>
    ''' Formats dates for storage in the registry. The escaped slashes are written literally instead
    ''' of as the culture's date separator, which keeps the stored text the same on every system.
    ''' </summary>
    Public Function RegDate(ByVal dDate As Date) As String
        ' An unset Date equals Date(0), so it is stored as that value's default text instead of a
        ' formatted string.
        If dDate = CDate(Nothing) Then
            Return CStr(New Date(0))
        End If
        Return Format(dDate, "yyyy\/MM\/dd HH:mm:ss")
    End Function

    ''' <summary>
    ''' Stored and returned without a time part, so comparisons with other dates work per day.
    ''' </summary>
    Property LastVersionCheck() As Date
        Get
            Dim dLastCheck As Date = New Date(0)
            Try
                dLastCheck = CDate(GetRegVal("LastVersionCheck", New Date(0), RegistryHive.LocalMachine))
            Catch
            End Try
            ' A missing value or one that cannot be converted yields Date(0).
            Return dLastCheck.Date
        End Get
        Set(ByVal Value As Date)
            SetRegVal("LastVersionCheck", RegDate(Value.Date), RegistryHive.LocalMachine)
        End Set
    End Property

    Property LastSUVersionCheck() As Date
        Get
            Dim dLastCheck As Date = New Date(0)
            Try
                dLastCheck = CDate(GetRegVal("LastSUVersionCheck", New Date(0), RegistryHive.LocalMachine))
            Catch
            End Try
            Return dLastCheck.Date
        End Get
        Set(ByVal Value As Date)
            SetRegVal("LastSUVersionCheck", RegDate(Value.Date), RegistryHive.LocalMachine)
        End Set
    End Property

    ''' <summary>
    ''' Per-user value in the current user's hive, unlike NewMessage, which lives in the machine
    ''' hive.
    ''' </summary>
    Property MessageRead() As Integer
        Get
            Return GetRegVal("MessageRead", 0, RegistryHive.CurrentUser)
        End Get
        Set(ByVal Value As Integer)
            SetRegVal("MessageRead", Value, RegistryHive.CurrentUser)
        End Set
    End Property

    ''' <summary>
    ''' Stored as its Integer value; 0 is returned when nothing was stored yet.
    ''' </summary>
    Property LastEventlogMessageType() As EventLogEntryType
        Get
            Return CType(GetRegVal("LastEventlogMessageType", 0, RegistryHive.LocalMachine), EventLogEntryType)
        End Get
        Set(ByVal Value As EventLogEntryType)
            SetRegVal("LastEventlogMessageType", CInt(Value), RegistryHive.LocalMachine)
        End Set
    End Property

    Property LastEventlogMessage() As String
        Get
            Return CStr(GetRegVal("LastEventlogMessage", "", RegistryHive.LocalMachine))
        End Get
        Set(ByVal Value As String)
            SetRegVal("LastEventlogMessage", Value, RegistryHive.LocalMachine)
        End Set
    End Property

    ''' <summary>
    ''' Stored as text by RegDate; a value that cannot be converted reads back as Date(0).
    ''' </summary>
    Property LastEventlogMessageTime() As Date
        Get
            Try
                Return GetRegVal("LastEventlogMessageTime", New Date(0), RegistryHive.LocalMachine)
            Catch
                Return New Date(0)
            End Try
        End Get
        Set(ByVal Value As Date)
            SetRegVal("LastEventlogMessageTime", RegDate(Value), RegistryHive.LocalMachine)
        End Set
    End Property

    Property LastEventlogTitle() As String
        Get
            Return CStr(GetRegVal("LastEventlogTitle", "", RegistryHive.LocalMachine))
        End Get
        Set(ByVal Value As String)
            SetRegVal("LastEventlogTitle", Value, RegistryHive.LocalMachine)
        End Set
    End Property


    ''' <summary>
    ''' Writes one entry to the application event log and mirrors title, text, type and time in the
    ''' registry for other processes, then raises the NewMessage counter. Both parts catch their own
    ''' errors, so a missing event log or registry access never stops the caller.
    ''' </summary>
    Public Sub WriteEvent(ByVal sTitle As String, ByVal sMessage As String, ByVal etEventType As System.Diagnostics.EventLogEntryType)
        Try
            ' Title and message are joined into one entry; Trim removes the leading or trailing
            ' space when either part is empty.
            myEventLog.WriteEntry(Trim(sTitle & " " & sMessage), etEventType)
        Catch
        End Try
        Try
            LastEventlogTitle = Trim(sTitle)
            LastEventlogMessage = Trim(sMessage)
            LastEventlogMessageType = etEventType
            LastEventlogMessageTime = Now
            ' Read-modify-write without the mutex; the value is read back from the registry and
            ' raised by one.
            SetRegVal("NewMessage", GetRegVal("NewMessage", 0, RegistryHive.LocalMachine) + 1, RegistryHive.LocalMachine)
        Catch
        End Try
    End Sub

End Class
