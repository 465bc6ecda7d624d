' Installs or updates a desktop app from a zip embedded in this executable, and with /uninstall
' removes it again. Main reads the command-line switches, optionally shows a splash form on its
' own STA thread, and blocks on InstallerStartSignal until it is set elsewhere. It then resolves a
' per-user or machine-wide folder, relaunching itself elevated when a machine-wide install lacks
' admin rights. Under a global mutex it first repairs changed files from the payload. Only when
' the packaged version.txt differs from the installed one does it stop the app and service,
' extract everything, record the version, and register an uninstall entry pointing at a copy of
' this executable. The preserve and always-replace sets drive both the repair and the extraction
' passes, while DesiredScope and SilentMode are module-wide state that most helpers read.
Imports System.IO
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography

Imports System.Security.AccessControl
Imports System.Security.Principal
Imports System.ComponentModel
Imports System.Threading
Imports Microsoft.Win32
Imports System.ServiceProcess


Module Installer
    ' === Embedded version file inside the zip ===
    Private Const VersionFile As String = "version.txt"


    '''
    ''' Always overwrite these files/prefixes during a normal update (so they match your latest build),
    ''' even if the user has edited them in the install dir. Everything else stays as-is.
    '''
    Private ReadOnly AlwaysReplaceFiles As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
    "Wellenia Assist.exe",
    "Wellenia Assist.dll.config",
    "Wellenia Assist.dll",
    "Wellenia Assist.pdb",
    "Wellenia Assist.deps.json",
    "Wellenia Assist.runtimeconfig.json",
    "Microsoft.WindowsDesktop.App.deps.json",
    "Microsoft.WindowsDesktop.App.runtimeconfig.json",
    "WebView2Loader.dll"
}


    ' Add more entries if needed; prefix blocks always get replaced
    Private ReadOnly AlwaysReplacePrefixes As New List(Of String) From {
    "SVC\"
}


    '''
    ''' Preserve selected subtrees if they already exist (e.g., logs).
    ''' 
    Private ReadOnly PreserveDirPrefixes As New List(Of String) From {
    "", ""
}


    '''
    ''' Preserve specific user-authored/runtime files if they already exist.
    ''' NOTE: Do NOT preserve any *.config (we always replace your updated configs).
    '''
    Private ReadOnly PreserveIfExists As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
    "Assist.dat",
    "Wellenia Assist UI.log",
    "Wellenia Assist Service.log"
}
    ' Make all WebView2/WinForms DPI stuff crisp on hi-DPI systems
    Private ReadOnly DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2 As IntPtr =
    CType(-4, IntPtr) ' DPI_AWARENESS_CONTEXT_PER_MONITOR_AWARE_V2
    Private Declare Function SetProcessDpiAwarenessContext Lib "user32.dll" (ByVal value As IntPtr) As Boolean


    ' === State set only by native launcher (AppHost/C# bootstrap) ===
    Private SilentMode As Boolean = False

    ' === App constants ===
    Private ReadOnly MainExeName As String = "Wellenia Assist.exe"
    ''' <summary>
    ''' Computed during the module's field initialization, before any module field is first read. A
    ''' missing payload therefore throws a TypeInitializationException instead of reaching the Catch
    ''' in Main.
    ''' </summary>
    Private ReadOnly PayloadResourceName As String = FindPayloadName()

    ' Pick scope based on /allusers switch (set at startup)
    Friend DesiredScope As InstallScope = InstallScope.PerUser

    ' Helper so UI knows where to go on first screen
    Friend Enum InstallScope
        ''' <summary>
        ''' PerUser is the default. AllUsers selects the folder under CommonApplicationData and
        ''' needs elevation; see GetOrCreateInstallDir.
        ''' </summary>
        PerUser = 0
        AllUsers = 1
    End Enum
    ' === Entry point ===
    Friend InstallerStartSignal As New System.Threading.ManualResetEventSlim(False)
    ''' <summary>
    ''' ExitCode is set to 1 only in the Catch around the install steps. Successful runs, /uninstall
    ''' and a second declined UAC prompt all end with 0.
    ''' </summary>
    Sub Main()


        ' Ensure Windows Forms DPI + cultures initialize BEFORE any forms are created.
        Try
            ' SetCompatibleTextRenderingDefault throws if a window already exists in the process,
            ' so these calls come before the splash thread starts. The empty Catch keeps a failure
            ' here from stopping the install.
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
        Catch ex As Exception

        End Try

        ' Parse args (skip the exe path)

        Dim args = Environment.GetCommandLineArgs().Skip(1).ToArray()

        ' Read flags from the original argument array - using simple Boolean results
        Dim wantUninstall As Boolean = HasSwitch(args, "uninstall")
        ' The elevated relaunch adds /allusers to its own arguments, so the child process arrives
        ' here with AllUsers already chosen.
        If HasSwitch(args, "allusers") Then DesiredScope = InstallScope.AllUsers
        Dim wantAdmin As Boolean = HasSwitch(args, "admin")

        ' --- Handle /uninstall early ---
        If wantUninstall Then
            ' Uninstall needs no splash, mutex or payload checks. PerformUninstall swallows its
            ' own errors, so the exit code is 0 whatever it managed to remove.
            PerformUninstall()
            Environment.ExitCode = 0
            Return
        End If

        SilentMode = HasSwitch(args, "quiet") OrElse
             HasSwitch(args, "silent") OrElse
             HasSwitch(args, "*")


        Dim splash As SplashHandle = Nothing
        Dim splashForm As SplashForm = Nothing
        ' In silent mode splash and splashForm stay Nothing, which is why every later status
        ' update is guarded by a null check.
        If Not SilentMode Then
            ' StartSplashOnUiThread returns only after the form object exists.
            ' InstallerStartSignal is a Friend event that nothing in this module sets, so Main
            ' waits below until code outside the module signals the Install click.
            splash = StartSplashOnUiThread()
            splashForm = splash.Form
            splashForm.ReportStatus("Klar til installasjon")
            ' Wait until user clicks Install
            InstallerStartSignal.Wait()
        End If

        ' Decide ONE install dir (per-user default; /allusers only if requested/admin)
        Dim installDir As String = GetOrCreateInstallDir()
        ' --- UAC decline: let the user choose again; a second failure ends the app ---
        If String.IsNullOrWhiteSpace(installDir) Then
            ' If the user clicked Cancel on the UAC prompt, fall back to the splash screen

            If splashForm IsNot Nothing Then
                ' GetOrCreateInstallDir returns an empty result only when the UAC prompt was
                ' declined. A successful elevation exits this process instead, so reaching here
                ' means this same process must offer the choice again.
                splashForm.ReportStatus("")
                splashForm.ReportProgress(0)
                ' The controls belong to the splash thread, so the layout reset is queued onto
                ' that thread with BeginInvoke. It unchecks the all-users box and brings back the
                ' Install button so the user can choose again.
                splashForm.BeginInvoke(
            Sub()
                splashForm.chkInstallForAll.Checked = False
                splashForm.ProgressBar1.Visible = False
                splashForm.Button1.Visible = True
                splashForm.lnkAdvanced.Visible = True
                splashForm.pnlAdvanced.Visible = False
            End Sub
            )
            End If

            ' Resetting the scope makes the retry produce the per-user folder unless DesiredScope
            ' is changed again before the signal. In silent mode there is no form, so the retry
            ' goes per-user.
            DesiredScope = InstallScope.PerUser
            ' ManualResetEventSlim stays set after the first click, so without Reset the next Wait
            ' would return at once. A silent run has no splash to set it and retries at once.
            If Not SilentMode Then
                InstallerStartSignal.Reset()
                InstallerStartSignal.Wait()
            End If

            ' A second empty result means the prompt was declined again. The splash is closed and
            ' Main returns with ExitCode still at its default of 0.
            installDir = GetOrCreateInstallDir()
            If String.IsNullOrWhiteSpace(installDir) Then
                CloseSplash(splash)
                Return
            End If
        End If

        ' Single-instance mutex (global so it blocks across sessions; avoids races on update)
        Using mtx As New Mutex(False, AppMutexName)

            ' WaitOne(0) tests the mutex without blocking. The mutex is taken only after any
            ' elevated relaunch, and the parent of that relaunch never gets this far, so it never
            ' holds the mutex against its elevated child.
            If Not mtx.WaitOne(0) Then
                If splashForm IsNot Nothing Then
                    splashForm.ReportStatus("Installer already running.")
                End If
                ' The pause keeps the "already running" status readable before the splash closes.
                Threading.Thread.Sleep(1200)
                CloseSplash(splash)
                Return
            End If

            Try
                ' --- Splash: idle → user clicks → running ---
                If splashForm IsNot Nothing Then splashForm.ReportStatus("Starter…")
                If splashForm IsNot Nothing Then splashForm.ReportProgress(1)
                ' The chosen folder is shown as the status line, and the 3-second pause keeps it
                ' visible.
                If splashForm IsNot Nothing Then splashForm.ReportStatus(If(installDir, ""))
                Threading.Thread.Sleep(3000)

                ' ====== SMART UPDATE LOGIC ======
                Dim packagedVer As String = GetPackagedVersion() ' from embedded version.txt
                ' Without a version.txt in the zip, the version becomes the current UTC time to
                ' the second (14 digits). That differs from whatever an earlier run wrote, so such
                ' a payload takes the full update path on every run.
                If String.IsNullOrWhiteSpace(packagedVer) Then packagedVer = DateTime.UtcNow.ToString("yyyyMMddHHmmss")

                ' Returns Nothing when no version file exists. It has no error handling of its
                ' own, so an unreadable version file lands in the Catch below and fails the
                ' install.
                Dim installedVer As String = GetInstalledVersion(installDir) ' null if not present

                ' Repair missing or changed files
                If splashForm IsNot Nothing Then splashForm.ReportStatus("Reparerer filer…")
                ' Repair runs on every start, even when the versions match, so deleted or edited
                ' files in the install folder are restored. It gets no report callback, so its
                ' per-file failures pass silently.
                RepairFromPayload(installDir)

                ' A missing installed version (Nothing) never equals the packaged string, so a
                ' first install always takes the full path. Versions are compared as text ignoring
                ' case, not as numbers.
                If Not String.Equals(packagedVer, installedVer, StringComparison.OrdinalIgnoreCase) Then

                    ' Running copies of the app are closed first so the extraction below can
                    ' overwrite their files.
                    StopRunningAppIfAny(installDir)

                    ' --- Stop the service if it is running ---
                    Dim serviceWasStopped As Boolean = False
                    ' Only an elevated process touches the service. In an unelevated run
                    ' serviceWasStopped stays False, and no restart is attempted.
                    If IsAdmin() Then
                        If splashForm IsNot Nothing Then splashForm.ReportStatus("Sjekker Wellenia Assist Service…")
                        ' The result is True only if the service was running or paused before the
                        ' stop, and that decides whether it is started again below.
                        serviceWasStopped = StopServiceIfRunning("Wellenia Assist", 15, Sub(msg) If splashForm IsNot Nothing Then splashForm.ReportStatus(msg))
                        Threading.Thread.Sleep(1000)
                    End If
                    If splashForm IsNot Nothing Then splashForm.ReportStatus("Kopierer filer…")

                    ' Overwrite matching files; update version file; refresh ARP
                    ExtractPayloadWithProgress(installDir, Sub(p As Integer, m As String)
                                                               ' Called from this worker thread for every 256 KB
                                                               ' chunk, passing the per-file message and the
                                                               ' overall percentage straight to the splash.
                                                               If splashForm IsNot Nothing Then splashForm.ReportStatus(m)
                                                               If splashForm IsNot Nothing Then splashForm.ReportProgress(p)
                                                           End Sub)
                    ' Written only after extraction returns. ExtractPayloadWithProgress rethrows
                    ' on failure, so a broken update leaves the old version file in place and the
                    ' next run tries again.
                    WriteInstalledVersion(installDir, packagedVer)

                    ' Register uninstall using a frozen copy of this installer.
                    Try
                        ' The uninstall command points at a copy placed in the install folder
                        ' rather than at wherever this executable runs from. Any failure in
                        ' copying or registering is swallowed and does not fail the install.
                        Dim me_path As String = Assembly.GetEntryAssembly().Location
                        Dim frozen_path As String = Path.Combine(installDir, Path.GetFileName(me_path))
                        File.Copy(me_path, frozen_path, True)
                        RegisterAddRemoveEntry(installDir, packagedVer, frozen_path)
                    Catch

                    End Try

                    ' Restart Windows service if it was stopped earlier
                    If serviceWasStopped AndAlso IsAdmin() Then
                        ' The restart waits up to 20 seconds. On failure the status tells the user
                        ' to start the service by hand, and the pause gives time to read it.
                        If Not StartServiceIfInstalled("Wellenia Assist", 20, Sub(msg) If splashForm IsNot Nothing Then splashForm.ReportStatus(msg)) Then
                            If splashForm IsNot Nothing Then splashForm.ReportStatus("Tjenesten Wellenia Assist ble ikke startet. Start manuelt via Windows Tjenester/Services.")
                            Threading.Thread.Sleep(600)
                        End If
                    End If
                Else
                    ' Equal versions mean the repair pass above was all that was needed, so the
                    ' bar jumps straight to 100.
                    If splashForm IsNot Nothing Then splashForm.ReportStatus("Oppdatert.")
                    If splashForm IsNot Nothing Then splashForm.ReportProgress(100)
                    Threading.Thread.Sleep(300)
                End If


                ' Remove old per-user leftovers ONLY when final install is machine-wide
                If installDir.StartsWith(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                 StringComparison.OrdinalIgnoreCase) Then
                    ' Runs only when the chosen folder lies under CommonApplicationData, that is,
                    ' for a machine-wide install. It removes a per-user copy of the current
                    ' account left by an earlier install.
                    CleanupLocalAppDataInstall()
                End If

                ' === Launch main app ===
                If splashForm IsNot Nothing Then splashForm.ReportStatus("Starter Wellenia Assist…")
                Threading.Thread.Sleep(2000)
                ' Silent runs never start the app, though the shortcut below is still created.
                If Not SilentMode Then LaunchMainExe(installDir)

                ' Always ensure Start Menu shortcut exists (no desktop shortcut)
                CreateStartMenuShortcut(installDir)

                ' Success
                Environment.ExitCode = 0
            Catch ex As Exception
                ' Error handling
                If splashForm IsNot Nothing Then splashForm.ReportStatus("Failed: " & ex.Message)
                ' An extraction failure has already shown its own message box before reaching
                ' here, so a non-silent user sees a second dialog for it.
                If Not SilentMode Then
                    MessageBox.Show("Installasjon feilet: " & ex.Message,
                            "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Environment.ExitCode = 1
            Finally
                ' In silent mode splash is Nothing and CloseSplash returns at once.
                CloseSplash(splash) ' ALWAYS close the single UI thread
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Deletes only the shortcut file, then the folder if nothing else is in it; the non-recursive
    ''' Delete would fail on a non-empty folder. All errors are ignored.
    ''' </summary>
    Private Sub DeleteStartMenuShortcut()
        Try
            Dim startMenuDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                        "Wellenia Assist")
            Dim lnk = Path.Combine(startMenuDir, "Wellenia Assist.lnk")
            If File.Exists(lnk) Then File.Delete(lnk)
            If Directory.Exists(startMenuDir) AndAlso Not Directory.EnumerateFileSystemEntries(startMenuDir).Any() Then
                Directory.Delete(startMenuDir, False)
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A recursive Directory.Delete fails on read-only files, so their attribute is cleared first.
    ''' Each file is handled on its own so one failure doesn't stop the rest. An error in the final
    ''' delete is swallowed and may leave the folder partly removed.
    ''' </summary>
    Private Sub DeleteDirectorySafe(path As String)
        If String.IsNullOrWhiteSpace(path) Then Return
        Try
            If Not Directory.Exists(path) Then Return

            ' Clear read-only attributes so Delete doesn’t fail on locked files
            For Each f In Directory.GetFiles(path, "*", SearchOption.AllDirectories)
                Try
                    Dim attrs = File.GetAttributes(f)
                    If (attrs And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                        File.SetAttributes(f, attrs And Not FileAttributes.ReadOnly)
                    End If
                Catch
                End Try
            Next

            Directory.Delete(path, True)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Used by uninstall. It matches every process with the app's executable name wherever it runs
    ''' from, unlike StopRunningAppIfAny. Each process gets a close request and 1.5 seconds to exit
    ''' before it is killed, and processes that can't be accessed are skipped.
    ''' </summary>
    Private Sub TryCloseRunningInstance()
        Try
            Dim baseName = Path.GetFileNameWithoutExtension(MainExeName)
            For Each p As Process In Process.GetProcessesByName(baseName)
                Try
                    p.CloseMainWindow()
                    If Not p.WaitForExit(1500) Then
                        p.Kill()
                        p.WaitForExit(2000)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' The shortcut goes into the current user's Start Menu Programs folder, even for a
    ''' machine-wide install. It is built through the WScript.Shell COM object with late binding.
    ''' Save overwrites an existing shortcut, so repeated runs keep one current link. Errors are
    ''' ignored.
    ''' </summary>
    Private Sub CreateStartMenuShortcut(installDir As String)
        ' User Start Menu (alltid trygt uten admin)
        Try
            Dim startMenuDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Programs),
                                        "Wellenia Assist")
            Directory.CreateDirectory(startMenuDir)
            Dim lnk = Path.Combine(startMenuDir, "Wellenia Assist.lnk")
            Dim target = Path.Combine(installDir, MainExeName)

            Dim shell = CreateObject("WScript.Shell")
            Dim link = shell.CreateShortcut(lnk)
            link.TargetPath = target
            link.WorkingDirectory = installDir
            link.Save()
        Catch
        End Try
    End Sub

    '''
    ''' Checks if Windows serviceName exists (returns False if missing or access denied)
    '''
    Private Function ServiceExists(serviceName As String) As Boolean
        ' Any failure to query the status, whether the service is missing or access is refused, is
        ' reported as the service not existing.
        Try
            Using sc As New ServiceController(serviceName)
                Dim status = sc.Status ' forces access; throws if not present
                Return True
            End Using
        Catch
            Return False
        End Try
    End Function
    '''
    ''' Returns True if service was stopped by us (so we can try to restart it after update).
    ''' Handles paused, auto-start, etc.
    '''
    Private Function StopServiceIfRunning(serviceName As String, Optional timeoutSeconds As Integer = 15, Optional report As Action(Of String) = Nothing) As Boolean
        ' Returns False at once when the service can't be found, so callers need not check first.
        If Not ServiceExists(serviceName) Then Return False

        Try
            Using sc As New ServiceController(serviceName)
                ' The state is read once. A stop that is already pending counts as not running, so
                ' such a service is waited for but not restarted later.
                Dim initial = sc.Status
                Dim running =
                (initial = ServiceControllerStatus.Running OrElse
                initial = ServiceControllerStatus.PausePending OrElse
                initial = ServiceControllerStatus.Paused OrElse
                initial = ServiceControllerStatus.ContinuePending OrElse
                initial = ServiceControllerStatus.StartPending)

                ' Stop is sent only when the service is neither stopped nor stopping.
                If initial <> ServiceControllerStatus.Stopped AndAlso
               initial <> ServiceControllerStatus.StopPending Then
                    If report IsNot Nothing Then report("Stopper tjeneste …")
                    ' When the service does not accept Stop, the function returns the initial
                    ' running flag without waiting.
                    If sc.CanStop Then sc.Stop() Else Return running
                End If

                ' WaitForStatus returns at once when the state is already Stopped, and otherwise
                ' throws a timeout exception after timeoutSeconds. The Catch turns that into
                ' False, so a service that doesn't stop in time is not restarted either.
                sc.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(timeoutSeconds))
                Return running
            End Using
        Catch ex As Exception
            If report IsNot Nothing Then report("Kunne ikke stoppe tjenesten Wellenia Assist: " & ex.Message)
            Return False
        End Try
    End Function

    '''
    ''' Attempts to restart the service. Returns True if started and is running.
    '''
    Private Function StartServiceIfInstalled(serviceName As String, Optional timeoutSeconds As Integer = 20, Optional report As Action(Of String) = Nothing) As Boolean
        ' Returns True right away for a running service; otherwise it starts the service and
        ' waits. A start that times out or is refused goes to the Catch, reports the reason and
        ' returns False.
        If Not ServiceExists(serviceName) Then Return False

        Try
            Using sc As New ServiceController(serviceName)
                ' If already running, done
                If sc.Status = ServiceControllerStatus.Running Then Return True

                If report IsNot Nothing Then report("Starter tjenesten Wellenia Assist …")
                sc.Start()
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(timeoutSeconds))
                Return (sc.Status = ServiceControllerStatus.Running)
            End Using
        Catch ex As Exception
            If report IsNot Nothing Then report("Kunne ikke starte tjenesten Wellenia Assist: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Keeps the form together with the thread running its message loop, so CloseSplash can queue
    ''' the close onto that thread and then join it.
    ''' </summary>
    Private Class SplashHandle
        Public ReadOnly Form As SplashForm
        Public ReadOnly UiThread As Threading.Thread
        Public Sub New(f As SplashForm, t As Threading.Thread)
            Form = f : UiThread = t
        End Sub
    End Class

    ''' <summary>
    ''' The Global\ prefix puts the name in the machine-wide namespace, so installers running in
    ''' different sessions, such as two logged-on users, exclude each other.
    ''' </summary>
    Private Const AppMutexName As String = "Global\WelleniaAssistInstallerMutex"

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment thread with its own message loop, so the
    ''' splash runs on a separate STA thread while Main continues. The form variable is assigned
    ''' inside that thread, and the ready event makes this function wait until then, so the returned
    ''' handle never carries Nothing.
    ''' </summary>
    Private Function StartSplashOnUiThread() As SplashHandle
        Dim form As SplashForm = Nothing
        Dim ready As New Threading.ManualResetEvent(False)
        Dim t As New Threading.Thread(
        Sub()
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            form = New SplashForm()
            ready.Set()
            Application.Run(form) ' enters the message loop
        End Sub)
        ' A background thread, so the process can exit even if the form never closes.
        t.IsBackground = True
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        ready.WaitOne()
        Return New SplashHandle(form, t)
    End Function

    ''' <summary>
    ''' Close must run on the form's own thread, so it is queued with BeginInvoke, which ends
    ''' Application.Run and lets the thread finish. The join waits at most 3 seconds, and both steps
    ''' swallow errors, for example when the form is already gone.
    ''' </summary>
    Private Sub CloseSplash(h As SplashHandle)
        If h Is Nothing OrElse h.Form Is Nothing Then Return
        Try
            h.Form.BeginInvoke(Sub() h.Form.Close())
        Catch
        End Try
        Try
            If h.UiThread IsNot Nothing AndAlso h.UiThread.IsAlive Then h.UiThread.Join(3000)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Exact names match case-insensitively through the set's comparer. Prefixes are tested with
    ''' StartsWith, so a path such as SVC\sub\file.dll is always replaced, while svc.dll at the root
    ''' is not.
    ''' </summary>
    Private Function IsAlwaysReplace(rel As String) As Boolean
        If AlwaysReplaceFiles.Contains(rel) Then Return True
        For Each pre In AlwaysReplacePrefixes
            If rel.StartsWith(pre, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    '=== Args/UAC helpers ===================================================
    Private Function HasSwitch(args As IEnumerable(Of String), name As String) As Boolean
        ' Each argument has all leading '-' and '/' characters removed and is then compared whole,
        ' ignoring case. "--AllUsers" matches "allusers", but "/allusers:1" does not. A Nothing
        ' element throws inside the loop and yields False.
        Try
            For Each a In args
                If String.Equals(a.TrimStart("-"c, "/"c), name, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            Return False
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The runas verb works only with UseShellExecute True and makes Windows show the UAC prompt.
    ''' Once the elevated process starts, this one exits with code 0, so code after a successful
    ''' call never runs. Win32 error 1223 is the code for a cancelled operation; it becomes an
    ''' OperationCanceledException with message "UAC_CANCELLED" that GetOrCreateInstallDir filters
    ''' on. Other launch errors are rethrown.
    ''' </summary>
    Private Sub RelaunchElevatedWithSameArgs(args As IEnumerable(Of String))
        Try
            Dim psi As New ProcessStartInfo() With {
            .FileName = Process.GetCurrentProcess().MainModule.FileName,
            .UseShellExecute = True,
            .Verb = "runas",
            .Arguments = BuildArgumentString(args)
        }
            Process.Start(psi)
            Environment.Exit(0)
        Catch ex As Win32Exception
            ' User cancelled UAC prompt → surface a friendly cancel
            If ex.NativeErrorCode = 1223 Then Throw New OperationCanceledException("UAC_CANCELLED")
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Joins the individually quoted arguments with single spaces.
    ''' </summary>
    Private Function BuildArgumentString(args As IEnumerable(Of String)) As String
        ' Simple quoting: wrap any arg containing spaces in quotes
        Dim list As New List(Of String)
        For Each a In args
            list.Add(QuoteArg(a))
        Next
        Return String.Join(" ", list)
    End Function

    ''' <summary>
    ''' An empty argument becomes a pair of quotes so it still counts as an argument. An argument
    ''' containing a space, tab or quote is wrapped in quotes with inner quotes escaped as \": My
    ''' Dir becomes "My Dir", and a"b becomes "a\"b". Anything else passes through unchanged.
    ''' </summary>
    Private Function QuoteArg(a As String) As String
        If a.Length = 0 Then Return """"""
        Dim needsQuotes As Boolean = a.IndexOfAny(New Char() {" "c, Chr(9), """"c}) >= 0
        If Not needsQuotes Then Return a
        Return """" & a.Replace("""", "\""") & """"
    End Function

    Private Sub EnsureAdminElseRelaunch()
        If Not IsAdmin() Then
            Dim psi As New ProcessStartInfo() With {
            .FileName = Process.GetCurrentProcess().MainModule.FileName,
            .UseShellExecute = True,
            .Verb = "runas"
        }
            Process.Start(psi)
            Environment.Exit(0)
        End If
    End Sub

    ''' <summary>
    ''' Reports membership for the token this process runs with. Under UAC, an administrator's
    ''' unelevated process gets False, which is what triggers the elevated relaunch.
    ''' </summary>
    Private Function IsAdmin() As Boolean
        Dim id = WindowsIdentity.GetCurrent()
        Dim pr = New WindowsPrincipal(id)
        Return pr.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Targets the same path as GetPerUserInstallDir for the current account. Read-only flags are
    ''' cleared first because a recursive Delete fails on them. Any error leaves the folder in place
    ''' without being reported.
    ''' </summary>
    Private Sub CleanupLocalAppDataInstall()
        Try
            Dim localDir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                    "Programs", "Wellenia Assist")
            If Directory.Exists(localDir) Then
                For Each f In Directory.GetFiles(localDir, "*", SearchOption.AllDirectories)
                    Try
                        Dim attrs = File.GetAttributes(f)
                        If (attrs And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                            File.SetAttributes(f, attrs And Not FileAttributes.ReadOnly)
                        End If
                    Catch
                    End Try
                Next
                Directory.Delete(localDir, True)
            End If
        Catch ex As Exception
            ' ignore
        End Try
    End Sub

    '=== Install dir policy ================================================

    Private Function GetOrCreateInstallDir() As String
        ' In AllUsers scope, an unelevated process relaunches itself elevated with /admin and
        ' /allusers added when missing, and this process ends. Only a declined UAC prompt returns
        ' Nothing to Main. Per-user scope never needs elevation. Any other exception shows a
        ' message (unless silent) and is rethrown.
        Try
            If DesiredScope = InstallScope.AllUsers Then
                ' Machine-wide path
                Dim machineDir = GetAllUsersInstallDir()
                If Not IsAdmin() Then
                    Try
                        Dim args = Environment.GetCommandLineArgs().Skip(1).ToList()
                        ' Checks for an existing switch with the same trimming HasSwitch uses, so
                        ' the relaunch does not carry duplicates.
                        If Not args.Any(Function(a) a.TrimStart("-"c, "/"c).Equals("admin", StringComparison.OrdinalIgnoreCase)) Then
                            args.Add("/admin")
                        End If
                        If Not args.Any(Function(a) a.TrimStart("-"c, "/"c).Equals("allusers", StringComparison.OrdinalIgnoreCase)) Then
                            args.Add("/allusers")
                        End If
                        RelaunchElevatedWithSameArgs(args) ' exits once the elevated process has started
                        ' Reached only if RelaunchElevatedWithSameArgs returns without exiting;
                        ' this ends the process as well.
                        Environment.Exit(0)
                    Catch ex As OperationCanceledException When ex.Message = "UAC_CANCELLED"
                        ' User clicked NO on UAC → treat as cancel: return to splash screen
                        Return Nothing
                    End Try
                End If


                ' Only an elevated process reaches this. The folder is created and its access
                ' rules are set before anything is written into it.
                Directory.CreateDirectory(machineDir)
                HardenProgramDataLayout(machineDir)
                Return machineDir
            Else
                ' Per-user path (default)
                Dim perUserDir = GetPerUserInstallDir()
                Directory.CreateDirectory(perUserDir)
                Return perUserDir
            End If
        Catch ex As Exception
            If Not SilentMode Then
                MsgBox("Installasjon feilet: " & ex.Message, MsgBoxStyle.Critical, "Wellenia Assist")
            End If
            Throw
        End Try
    End Function

    'BRUKER DENNE IKKE LENGER OLD
    Private Function GetOrCreateInstallDirOLD() As String
        Try
            ' Read flags from CLI passed by native launcher
            Dim args = Environment.GetCommandLineArgs().Skip(1).ToArray()
            Dim wantAdmin As Boolean = HasSwitch(args, "admin")

            Dim pf As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
            Dim machineDir As String = Path.Combine(pf, "Wellenia Assist")

            ' If machine dir exists with our exe -> prefer machine install
            If File.Exists(Path.Combine(machineDir, "Wellenia Assist.exe")) Then
                Directory.CreateDirectory(machineDir)
                HardenProgramDataLayout(machineDir)
                Return machineDir
            End If

            ' Admin or requested → machine install
            If IsAdmin() OrElse wantAdmin Then
                Directory.CreateDirectory(machineDir)
                HardenProgramDataLayout(machineDir)
                Return machineDir
            End If

            ' Otherwise per-user
            Dim userBase As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Programs")
            Directory.CreateDirectory(userBase)
            Dim userDir As String = Path.Combine(userBase, "Wellenia Assist")
            Directory.CreateDirectory(userDir)
            Return userDir
        Catch ex As Exception
            If Not SilentMode Then
                MsgBox("Installasjon feilet: " & ex.Message, MsgBoxStyle.Critical, "Wellenia Assist")
            End If
            Throw
        End Try
    End Function

    'LOCKS SPECIAL FOLDERS A BIT
    Private Sub HardenProgramDataLayout(root As String)
        ' Ensure Data subfolder exists
        Dim dataDir = Path.Combine(root, "Data")
        ' Data is created before any rules are applied, so it exists to receive its own looser
        ' rule set at the end.
        Directory.CreateDirectory(dataDir)

        Try
            ' SIDs
            Dim usersSid As New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing)
            Dim adminsSid As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)

            ' Root: Users RX, Administrators Modify. The folder may have been made by a standard
            ' user, so it starts from an empty rule set (no rule of the maker stays) and the
            ' Administrators become its owner.
            Dim rootSec As New DirectorySecurity()
            ' With Administrators as owner, a standard user who created the folder no longer owns
            ' it and cannot rewrite its rules.
            rootSec.SetOwner(adminsSid)
            ' The arguments True, False block the rules inherited from ProgramData and copy none
            ' of them, so the rules added below are the only ones on the root.
            rootSec.SetAccessRuleProtection(True, False) ' break inheritance
            ' ResetAccessRule replaces any rule for the same account; on this new, empty security
            ' object it acts as an add. Modify grants reading, writing and deleting, but not
            ' changing permissions or ownership.
            rootSec.ResetAccessRule(New FileSystemAccessRule(
            adminsSid, FileSystemRights.Modify,
            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit,
            PropagationFlags.None, AccessControlType.Allow))
            ' Users get read and execute, inherited by every subfolder and file, so standard users
            ' can run the app but not change its files.
            rootSec.AddAccessRule(New FileSystemAccessRule(
            usersSid, FileSystemRights.ReadAndExecute,
            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit,
            PropagationFlags.None, AccessControlType.Allow))
            Directory.SetAccessControl(root, rootSec)
            ' What is already inside gets the Administrators as owner and only the inherited rules.
            For Each d In Directory.GetDirectories(root, "*", SearchOption.AllDirectories)
                Dim dirSec As New DirectorySecurity()
                dirSec.SetOwner(adminsSid)
                dirSec.SetAccessRuleProtection(False, False)
                Directory.SetAccessControl(d, dirSec)
            Next
            For Each f In Directory.GetFiles(root, "*", SearchOption.AllDirectories)
                Dim fileSec As New FileSecurity()
                fileSec.SetOwner(adminsSid)
                fileSec.SetAccessRuleProtection(False, False)
                File.SetAccessControl(f, fileSec)
            Next

            ' Data: Users + Admins Modify (or tighten to Users RX if you don’t need runtime writes here)
            Dim dataSec As New DirectorySecurity()
            ' Data is cut off from the root's rules in the same way and given Modify for both
            ' Users and Administrators, so the app running as a standard user can write there.
            dataSec.SetOwner(adminsSid)
            dataSec.SetAccessRuleProtection(True, False)
            ' Admins Modify
            dataSec.ResetAccessRule(New FileSystemAccessRule(
            adminsSid, FileSystemRights.Modify,
            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit,
            PropagationFlags.None, AccessControlType.Allow))
            ' Users also Modify — change to ReadAndExecute if you prefer locked-down
            dataSec.AddAccessRule(New FileSystemAccessRule(
            usersSid, FileSystemRights.Modify,
            InheritanceFlags.ContainerInherit Or InheritanceFlags.ObjectInherit,
            PropagationFlags.None, AccessControlType.Allow))
            Directory.SetAccessControl(dataDir, dataSec)
        Catch ex As PlatformNotSupportedException
            ' Only where the file system has no access lists (Mono) is the install done without
            ' them; any other failure stops it, so no folder a user can change is installed into.
        End Try
    End Sub

    '=== ZIP update/repair ====================================================
    '''
    ''' Returns True if rel path is under any preserved subtree prefix.
    '''
    Private Function IsUnderPreservedDir(rel As String) As Boolean
        ' Each configured prefix is tested, ignoring case.
        For Each pre In PreserveDirPrefixes
            ' An empty entry is no subtree; every path would start with it.
            If pre <> "" AndAlso rel.StartsWith(pre, StringComparison.OrdinalIgnoreCase) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Walks every zip entry and rewrites only files that are missing, always-replaced, or
    ''' different from the entry; preserved files that already exist are left alone. Each write goes
    ''' through a temporary file in the same folder followed by a move. A failure on one file is
    ''' reported when a callback is given and then skipped, so the remaining entries are still
    ''' checked.
    ''' </summary>
    Private Sub RepairFromPayload(targetDir As String, Optional report As Action(Of String) = Nothing, Optional deepHash As Boolean = False)
        Directory.CreateDirectory(targetDir)
        ' GetManifestResourceStream returns Nothing when no resource has that name, and that is
        ' turned into an exception.
        Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream(PayloadResourceName)
            If s Is Nothing Then Throw New InvalidOperationException("Resource stream not found: " & PayloadResourceName)
            Using za As New ZipArchive(s, ZipArchiveMode.Read, False)
                For Each e In za.Entries
                    ' Zip entry names use '/', so they are converted to the local separator before
                    ' any path work or set lookup; the preserve and replace lists are written with
                    ' '\'.
                    Dim rel = e.FullName.Replace("/", Path.DirectorySeparatorChar)
                    If String.IsNullOrEmpty(rel) Then Continue For

                    ' Create directories first
                    If rel.EndsWith(Path.DirectorySeparatorChar) Then
                        Directory.CreateDirectory(Path.Combine(targetDir, rel))
                        Continue For
                    End If

                    ' The root gets a trailing separator, so for a target C:\App an entry
                    ' resolving to C:\App2\x is rejected, as well as one like ..\x. Rejected
                    ' entries are skipped silently.
                    Dim outPath = Path.GetFullPath(Path.Combine(targetDir, rel))
                    Dim root = Path.GetFullPath(targetDir) & Path.DirectorySeparatorChar
                    If Not outPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Continue For

                    ' Skip preserved files that already exist, unless they must always be replaced
                    If ((PreserveIfExists IsNot Nothing AndAlso PreserveIfExists.Contains(rel)) _
   OrElse IsUnderPreservedDir(rel)) _
   AndAlso File.Exists(outPath) AndAlso Not IsAlwaysReplace(rel) Then Continue For

                    Dim needsWrite As Boolean = Not File.Exists(outPath)
                    If Not needsWrite Then
                        If IsAlwaysReplace(rel) Then
                            needsWrite = True
                        Else

                            ' Quick checks (size + timestamp)
                            Dim fi As New IO.FileInfo(outPath)
                            ' Length is the uncompressed size, so it compares directly with the
                            ' file on disk.
                            If fi.Length <> e.Length Then
                                needsWrite = True
                            Else
                                Dim diskTimeUtc = File.GetLastWriteTimeUtc(outPath)
                                Dim zipTimeUtc = e.LastWriteTime.UtcDateTime
                                ' The ZIP format stores times to two-second precision, hence the
                                ' tolerance. For example, disk 10:00:01 and entry 10:00:00 differ
                                ' by 1 second and count as the same. Because each written file is
                                ' stamped with the entry's time below, an unchanged file passes
                                ' this check on the next run.
                                If Math.Abs((diskTimeUtc - zipTimeUtc).TotalSeconds) > 2 Then
                                    ' If timestamps obviously differ → optionally verify hash when deepHash=true
                                    If deepHash Then
                                        ' With deepHash the contents decide: two SHA-256 digests
                                        ' are compared byte by byte, so a file with only a
                                        ' different timestamp is left alone.
                                        Dim shaZip = ComputeSha256(e)
                                        Dim shaFile = ComputeSha256(outPath)
                                        needsWrite = Not shaZip.SequenceEqual(shaFile)
                                    Else
                                        ' Fast path: consider changed
                                        needsWrite = True
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If needsWrite Then
                        Try
                            Directory.CreateDirectory(Path.GetDirectoryName(outPath))
                            ' The temp file sits beside the target so the move stays on one
                            ' volume, and the GUID suffix keeps temp names from clashing with each
                            ' other or with leftovers.
                            Dim tempPath As String = outPath & "." & Guid.NewGuid().ToString("N") & ".tmp"
                            ' Extract to temp
                            Using src = e.Open(), dst As New FileStream(tempPath, FileMode.Create, FileAccess.Write, FileShare.None)
                                src.CopyTo(dst)
                            End Using
                            ' Preserve Last Write Time DateTime if known
                            Try
                                ' Stamping the zip's time lets the timestamp check above recognise
                                ' the file as current next time.
                                File.SetLastWriteTimeUtc(tempPath, e.LastWriteTime.UtcDateTime)
                            Catch
                            End Try

                            ' Clear read-only if needed
                            If File.Exists(outPath) Then
                                Try
                                    Dim attrs = File.GetAttributes(outPath)
                                    If (attrs And FileAttributes.ReadOnly) = FileAttributes.ReadOnly Then
                                        File.SetAttributes(outPath, attrs And Not FileAttributes.ReadOnly)
                                    End If
                                Catch
                                End Try
                            End If

                            ' Replace with retry/backoff (helps with AV/FS races)
                            Dim tries As Integer = 0
                            ' Delete-then-move is retried on IOException, up to four attempts in
                            ' all, 150 ms apart; the fourth failure is rethrown to the outer
                            ' Catch. Other exception types, such as access denied, are not
                            ' retried.
                            Try
                                Do
                                    Try
                                        If File.Exists(outPath) Then File.Delete(outPath)
                                        File.Move(tempPath, outPath)
                                        Exit Do
                                    Catch ioex As IOException
                                        tries += 1
                                        If tries > 3 Then Throw
                                        Threading.Thread.Sleep(150)
                                    End Try
                                Loop
                            Finally
                                ' Ensure temp cleanup if a move failed
                                If File.Exists(tempPath) Then
                                    ' Removes the temp file only when the move never happened.
                                    Try : File.Delete(tempPath) : Catch : End Try
                                End If
                            End Try
                            If report IsNot Nothing Then report("Restored " & rel)
                        Catch ex As Exception
                            ' The failure is reported and swallowed, so the loop continues with
                            ' the next entry.
                            If report IsNot Nothing Then report("Failed to restore " & rel & ": " & ex.Message)
                        End Try

                    End If
                Next
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Hashes the entry's decompressed bytes, so it can be compared with the file on disk.
    ''' </summary>
    Private Function ComputeSha256(entry As ZipArchiveEntry) As Byte()
        Using s = entry.Open(), alg = SHA256.Create()
            Return alg.ComputeHash(s)
        End Using
    End Function
    ''' <summary>
    ''' Opens the file for reading while still allowing other readers.
    ''' </summary>
    Private Function ComputeSha256(path As String) As Byte()
        Using fs As New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read), alg = SHA256.Create()
            Return alg.ComputeHash(fs)
        End Using
    End Function


    ''' <summary>
    ''' Opens its own resource stream, separate from the extraction passes. A missing resource, a
    ''' missing entry or any read error yields Nothing, which Main replaces with a timestamp. Trim
    ''' removes surrounding whitespace and line breaks so the value compares with what
    ''' WriteInstalledVersion stored.
    ''' </summary>
    Private Function GetPackagedVersion() As String
        Try
            Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream(PayloadResourceName)
                If s Is Nothing Then Return Nothing
                Using za As New ZipArchive(s, ZipArchiveMode.Read, False)
                    Dim e = za.GetEntry(VersionFile)
                    If e Is Nothing Then Return Nothing
                    Using r As New StreamReader(e.Open())
                        Return r.ReadToEnd().Trim()
                    End Using
                End Using
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function GetInstalledVersion(installDir As String) As String
        Dim p = Path.Combine(installDir, VersionFile)
        If Not File.Exists(p) Then Return Nothing
        ' The trim drops the newline that WriteInstalledVersion appends.
        Return File.ReadAllText(p).Trim()
    End Function

    ''' <summary>
    ''' Errors are swallowed. A version file that fails to write leaves the folder looking outdated,
    ''' so the next run performs the full update again.
    ''' </summary>
    Private Sub WriteInstalledVersion(installDir As String, ver As String)
        Try
            Directory.CreateDirectory(installDir)
            File.WriteAllText(Path.Combine(installDir, VersionFile), ver & Environment.NewLine)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Extracts every entry over the existing files, keeping only preserved files that already
    ''' exist, and reports progress as a percentage of all uncompressed bytes. Errors are shown
    ''' (unless silent) and rethrown, which lets Main skip writing the new version.
    ''' </summary>
    Private Sub ExtractPayloadWithProgress(targetDir As String, report As Action(Of Integer, String))
        Try
            Directory.CreateDirectory(targetDir)

            ' --- PASS 1: compute total *uncompressed* bytes of all file entries
            Dim totalBytes As Long = 0
            ' Pass 1 only sums entry sizes. The resource stream is opened again for pass 2 because
            ' the first one is disposed with its archive.
            Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream(PayloadResourceName)
                If s Is Nothing Then Throw New InvalidOperationException("Resource stream not found: " & PayloadResourceName)
                Using za As New ZipArchive(s, ZipArchiveMode.Read, False)
                    For Each e In za.Entries
                        ' Folder entries are recognised by either slash, since they carry no data
                        ' to count.
                        If Not e.FullName.EndsWith("/") AndAlso Not e.FullName.EndsWith("\") Then
                            totalBytes += e.Length
                        End If
                    Next
                End Using
            End Using
            ' An empty payload would make the divisor zero; 1 keeps the percentage arithmetic
            ' defined.
            If totalBytes <= 0 Then totalBytes = 1

            ' --- PASS 2: extract with byte-granular progress
            Dim writtenBytes As Long = 0
            Using s = Assembly.GetExecutingAssembly().GetManifestResourceStream(PayloadResourceName)
                If s Is Nothing Then Throw New InvalidOperationException("Resource stream not found: " & PayloadResourceName)
                Using za As New ZipArchive(s, ZipArchiveMode.Read, False)
                    For Each e In za.Entries
                        Dim rel = e.FullName.Replace("/", Path.DirectorySeparatorChar)
                        ' Directories
                        If String.IsNullOrEmpty(rel) OrElse rel.EndsWith(Path.DirectorySeparatorChar) Then
                            Directory.CreateDirectory(Path.Combine(targetDir, rel))
                            Continue For
                        End If

                        ' Path traversal guard
                        Dim outPath = Path.GetFullPath(Path.Combine(targetDir, rel))
                        Dim root = Path.GetFullPath(targetDir) & Path.DirectorySeparatorChar
                        If Not outPath.StartsWith(root, StringComparison.OrdinalIgnoreCase) Then Continue For

                        ' Respect preserved files/folders only if they already exist
                        If (PreserveIfExists IsNot Nothing AndAlso PreserveIfExists.Contains(rel)) OrElse IsUnderPreservedDir(rel) Then
                            If File.Exists(outPath) AndAlso Not IsAlwaysReplace(rel) Then
                                ' Count the skipped bytes as "written" so UI progress continues smoothly
                                writtenBytes += e.Length
                                ' Progress is integer division after scaling by 100. With
                                ' totalBytes 2,000,000 and writtenBytes 500,000, the bar gets
                                ' 50,000,000 \ 2,000,000 = 25. Long arithmetic keeps the
                                ' multiplication from overflowing.
                                report(CInt((writtenBytes * 100L) \ totalBytes), "Hopper over " & IO.Path.GetFileName(rel) & " (bevart)…")
                                Continue For
                            End If
                        End If

                        ' Ensure parent exists
                        Directory.CreateDirectory(Path.GetDirectoryName(outPath))

                        ' Retry/backoff for transient locks
                        Dim tries As Integer = 0
                        Do
                            Try
                                ' File.Create truncates an existing file and writes straight into
                                ' it without a temp file, and a retry restarts the entry from its
                                ' first byte.
                                Using src = e.Open(), dst As FileStream = File.Create(outPath)
                                    ' The array bound 262143 gives 262,144 elements, that is, 256
                                    ' KB.
                                    Dim buf(262143) As Byte ' 256 KB buffer
                                    Do
                                        Dim read As Integer = src.Read(buf, 0, buf.Length)
                                        If read <= 0 Then Exit Do
                                        dst.Write(buf, 0, read)
                                        writtenBytes += read
                                        report(CInt((writtenBytes * 100L) \ totalBytes), "Kopierer " & IO.Path.GetFileName(rel) & "…")
                                    Loop
                                End Using
                                Exit Do
                            Catch ioex As IOException
                                ' Up to four attempts in all, 150 ms apart, for an IOException
                                ' such as a file still held open; the last failure goes to the
                                ' outer Catch.
                                tries += 1
                                If tries > 3 Then Throw
                                Threading.Thread.Sleep(150)
                            End Try
                        Loop
                    Next
                End Using
            End Using

            report(100, "Installasjon er ferdig.")
        Catch ex As Exception
            If Not SilentMode Then
                MsgBox("Installasjon feilet: " & ex.Message, MsgBoxStyle.Critical, "Wellenia Assist")
            End If
            Throw
        End Try
    End Sub


    '=== Add/Remove Programs & uninstall ====================================
    Private Sub RegisterAddRemoveEntry(installDir As String, installedVersion As String, installerExePath As String)
        ' Always registered per-user in HKCU
        Try
            ' The entry is written to HKCU even for a machine-wide install, so only the installing
            ' account sees it in Add/Remove Programs. CreateSubKey opens the key if it already
            ' exists and SetValue overwrites each value, so an update refreshes the version and
            ' location.
            Using key = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\Wellenia Assist", True)
                Dim exePath As String = Path.Combine(installDir, MainExeName)
                key.SetValue("DisplayName", "Wellenia Assist", RegistryValueKind.String)
                key.SetValue("Publisher", "LanneVik", RegistryValueKind.String)
                key.SetValue("DisplayVersion", installedVersion, RegistryValueKind.String)
                key.SetValue("InstallLocation", installDir, RegistryValueKind.String)
                ' The main executable supplies the icon shown in the list.
                key.SetValue("DisplayIcon", exePath, RegistryValueKind.String)

                ' Fallback used when no installer path is passed in.
                If String.IsNullOrWhiteSpace(installerExePath) Then
                    installerExePath = Path.Combine(installDir, "StartAssist.exe")
                End If
                ' The path is quoted so spaces in it don't split the command line. Windows runs
                ' this string with /uninstall, which sends Main straight to PerformUninstall.
                Dim uninstall As String = """" & installerExePath & """" & " /uninstall"
                key.SetValue("UninstallString", uninstall, RegistryValueKind.String)
            End Using
        Catch
        End Try
    End Sub

    Private Sub CopyDirectoryPreserving(src As String, dst As String, preserve As ISet(Of String))
        Dim rel As String
        For Each dirPath In Directory.GetDirectories(src, "*", SearchOption.AllDirectories)
            rel = dirPath.Substring(src.Length).TrimStart(Path.DirectorySeparatorChar)
            Directory.CreateDirectory(Path.Combine(dst, rel))
        Next

        For Each filePath In Directory.GetFiles(src, "*", SearchOption.AllDirectories)
            Dim relFile As String = filePath.Substring(src.Length).TrimStart(Path.DirectorySeparatorChar)
            If preserve Is Nothing OrElse Not preserve.Contains(relFile) OrElse Not File.Exists(Path.Combine(dst, relFile)) Then
                Dim target As String = Path.Combine(dst, relFile)
                Directory.CreateDirectory(Path.GetDirectoryName(target))
                Do
                    Try
                        File.Copy(filePath, target, True)
                        Exit Do
                    Catch ioex As IOException
                        Threading.Thread.Sleep(200)
                    End Try
                Loop
            End If
        Next
    End Sub

    ''' <summary>
    ''' Matches by executable name and then by folder, so copies of the app running from another
    ''' location are left alone. Reading MainModule can throw for processes this one may not
    ''' inspect, and those are skipped. Each matching process gets a close request and 3 seconds
    ''' before it is killed.
    ''' </summary>
    Private Sub StopRunningAppIfAny(installDir As String)
        For Each p As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(MainExeName))
            Try
                ' Compares folder strings ignoring case, so installDir must be given without a
                ' trailing separator to match.
                If String.Equals(Path.GetDirectoryName(p.MainModule.FileName), installDir, StringComparison.OrdinalIgnoreCase) Then
                    p.CloseMainWindow()
                    If Not p.WaitForExit(3000) Then
                        p.Kill()
                        p.WaitForExit(2000)
                    End If
                End If
            Catch
            End Try
        Next
    End Sub

    ' Per-user default install location (non-admin)
    Private Function GetPerUserInstallDir() As String
        ' CleanupLocalAppDataInstall builds this same path itself when it removes a per-user copy.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                        "Programs", "Wellenia Assist")
    End Function

    ' Machine-wide install location (only if explicitly allowed as admin)
    Private Function GetAllUsersInstallDir() As String
        ' This ProgramData folder is the one HardenProgramDataLayout locks down.
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                        "Wellenia Assist")
    End Function

    ' Find where we’ve already installed (so /uninstall hits the right place)
    Private Function ExistingInstallDir() As String
        ' Prefer the registered location, else machine path, else per-user path
        Try
            Using k = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\Wellenia Assist", False)
                Dim p = TryCast(k?.GetValue("InstallLocation"), String)
                If Not String.IsNullOrWhiteSpace(p) AndAlso Directory.Exists(p) Then Return p
            End Using
        Catch
        End Try

        Dim machine = GetAllUsersInstallDir()
        If IO.File.Exists(IO.Path.Combine(machine, MainExeName)) Then Return machine

        Dim perUser = GetPerUserInstallDir()
        If IO.File.Exists(IO.Path.Combine(perUser, MainExeName)) Then Return perUser

        Return Nothing
    End Function

    ''' <summary>
    ''' Runs as a best-effort sequence: close the app, stop the service, find the install folder,
    ''' remove the shortcut and the folder, remove any per-user copy, then delete the uninstall key.
    ''' Each step swallows its own errors so later steps still run.
    ''' </summary>
    Private Sub PerformUninstall()
        Try
            '' Close the running app before doing any uninstall
            TryCloseRunningInstance()

            ' ---- Stop the Windows service if running
            Try
                ' The result is ignored, and a failed stop does not halt the uninstall.
                StopServiceIfRunning("Wellenia Assist", 10)
            Catch
            End Try

            '' ------------------------------------------------------------------
            '' 2) Resolve where we installed
            '' ------------------------------------------------------------------
            Dim installDir As String = Nothing
            ' The registered InstallLocation takes priority. It is used without checking that the
            ' folder still exists, and DeleteDirectorySafe returns quietly for a missing one.
            Try
                Using k = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Uninstall\Wellenia Assist", False)
                    If k IsNot Nothing Then
                        installDir = TryCast(k.GetValue("InstallLocation"), String)
                    End If
                End Using
            Catch
            End Try
            ' Fallback order is the machine-wide folder if it exists, then the per-user one. With
            ' neither, installDir stays Nothing and only the shortcut, per-user cleanup and
            ' registry steps run.
            If String.IsNullOrWhiteSpace(installDir) Then
                ' Prefer ALLUSERS path if it exists, else per-user
                Dim machine = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Wellenia Assist")
                If Directory.Exists(machine) Then
                    installDir = machine
                Else
                    Dim perUser = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Programs", "Wellenia Assist")
                    If Directory.Exists(perUser) Then installDir = perUser
                End If
            End If

            '' ------------------------------------------------------------------
            '' 3) Remove shortcuts and the install dir
            '' ------------------------------------------------------------------
            DeleteStartMenuShortcut()
            If Not String.IsNullOrWhiteSpace(installDir) Then
                ' Run from the Add/Remove entry, this exe is the copy inside the install dir. A
                ' running exe cannot be deleted but can be moved, so it is moved to the temp folder
                ' first and the folder can go.
                Dim self = Path.GetFullPath(Assembly.GetExecutingAssembly().Location)
                ' The trailing separator keeps a sibling folder with a longer name from matching:
                ' for C:\App, C:\App2\setup.exe does not count as inside.
                If self.StartsWith(Path.GetFullPath(installDir).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase) Then
                    ' The executable moves to the temp folder under a random name. If the move
                    ' fails, the folder delete below cannot remove that file.
                    Try : File.Move(self, Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".exe")) : Catch : End Try
                End If
                DeleteDirectorySafe(installDir)
            End If
            ' Also removes a per-user copy when installDir pointed at the machine-wide folder.
            CleanupLocalAppDataInstall()

            '' ------------------------------------------------------------------
            '' 4) Remove the Add/Remove Programs entry (HKCU)
            '' ------------------------------------------------------------------
            Try : Registry.CurrentUser.DeleteSubKeyTree("Software\Microsoft\Windows\CurrentVersion\Uninstall\Wellenia Assist", False) : Catch : End Try

        Catch
            ' stay quiet; uninstall is best-effort
        End Try
    End Sub

    '=== Launch main EXE ====================================================
    Private Sub LaunchMainExe(installDir As String)
        ' A missing executable throws, which Main reports as a failed install, while a failure to
        ' start it is only shown, not rethrown. It is started directly (UseShellExecute False), so
        ' the app inherits this process's token and runs elevated after an elevated install.
        Dim p = Path.Combine(installDir, MainExeName)
        If Not File.Exists(p) Then Throw New FileNotFoundException("Main exe missing", p)

        Dim psi As New ProcessStartInfo() With {
        .FileName = p,
        .WorkingDirectory = installDir,
        .UseShellExecute = False
    }
        Try
            Process.Start(psi)
        Catch ex As Exception
            If Not SilentMode Then
                MessageBox.Show("Kunne ikke starte Wellenia Assist: " & ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try
    End Sub

    '=== .NET Desktop Runtime 8 probe (optional best-effort) ================
    Private Function IsDotNetDesktopRuntime8Present() As Boolean
        Dim arch As String = If(Environment.Is64BitOperatingSystem, "x64", "x86")
        Dim key = $"SOFTWARE\dotnet\Setup\InstalledVersions\{arch}\sharedfx\WindowsDesktop"
        Using k = Registry.LocalMachine.OpenSubKey(key)
            If k Is Nothing Then Return False
            For Each vn In k.GetValueNames()
                Dim v = TryCast(k.GetValue(vn), String)
                If v IsNot Nothing AndAlso v.StartsWith("8.") Then Return True
            Next
            Return False
        End Using
    End Function

    ''' <summary>
    ''' Runs during module initialization. Names ending in "Assist.zip" are preferred; otherwise the
    ''' first resource ending in ".zip" is used, in the order GetManifestResourceNames returns them.
    ''' With no zip at all, the exception lists every resource name to show what was embedded.
    ''' </summary>
    Private Function FindPayloadName() As String
        Dim names = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
        ' Look for any resource that ends with your zip; tweak the filename to match exactly.
        Dim found As String = names.FirstOrDefault(Function(n) n.EndsWith(".Assist.zip", StringComparison.OrdinalIgnoreCase) OrElse
                                                       n.EndsWith("Assist.zip", StringComparison.OrdinalIgnoreCase))
        ' Optional fallback: allow versioned names like Wellenia_Assist_1.7.0.23.zip
        If found Is Nothing Then
            found = names.FirstOrDefault(Function(n) n.EndsWith(".zip", StringComparison.OrdinalIgnoreCase))
        End If

        If found Is Nothing Then
            Throw New InvalidOperationException("Embedded Assist.zip not found. Resources: " & String.Join(", ", names))
        End If

        Return found
    End Function

End Module
