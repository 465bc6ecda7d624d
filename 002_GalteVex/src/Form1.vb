' Runs both ends of a remote-assistance session in one form. The sharing side captures the
' selected screen and posts the changed region as a WebP tile, framed by a 32-byte header, to an
' HTTP relay; it also polls the relay for mouse events and replays them. The controlling side
' draws the tiles it receives onto a canvas the size of the remote screen, and posts its own mouse
' moves, wheel steps and button releases. A timer checks the clipboard by hashing text, images and
' file lists, hands real changes to the other side, and uses flags so that content set from the
' other side is not sent back. Capture, fetch and post loops run on pool threads while the UI
' thread handles events, so shared connection flags and counters go through Volatile and
' Interlocked.
Imports System.Collections.Specialized
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Web.HttpUtility
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports Microsoft.Win32
Imports SharpDX.Direct3D
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI
Imports System.IO.Hashing
Imports System.Threading
Imports System.Xml.XPath
Imports System.Text.Json
Imports System.Text
Imports SharpDX

Partial Public Class Form1
    Inherits Form

    ' ---------------- Connection state ----------------
    ' The server's base address: the App.config "Url" setting, decrypted for this machine when it
    ' holds no "://"; empty means the production portal.
    Friend Shared URL_Config As String = ServerBaseUrl(System.Configuration.ConfigurationManager.AppSettings("Url"))
    ' The session token sent as token= on every relay call.
    Friend Shared PK As String = ""
    ''' <summary>
    ''' Base delay for the mouse-release flag; DelayMouseUpFlag holds the flag for four times this,
    ''' 50 × 4 = 200 ms.
    ''' </summary>
    Friend Const EarlyFlagResetMs As Integer = 50
    Private _accessToken As String = ""
    Private securityTokenReceiver As String = ""
    Private sGUID As String = ""
    Private uniqueIDtemp As String
    ''' <summary>
    ''' Returned in place of the server's answer by SendRegisterInfo when the register request
    ''' throws, so callers can show it directly to the user.
    ''' </summary>
    Private msgNoConnection As String = "Får ikke kontakt med Wellenia Assist-serveren. Sjekk nettverkstilkoblingen."
    ''' <summary>
    ''' Used for frame posts, registration, password checks and clipboard and file posts;
    ''' PostToRelayAsync and ShareScreenAsync share it.
    ''' </summary>
    Private httpClient As New HttpClient()
    ''' <summary>
    ''' Kept apart from the frame client, so mouse clicks, receiver info and cursor images are not
    ''' queued behind large frame uploads.
    ''' </summary>
    Private HttpClientMouse As New HttpClient()
    ''' <summary>
    ''' No timeout, so a long-held GET from FetchMouseEventsAsync is not cut off while the relay
    ''' waits for events.
    ''' </summary>
    Private httpClientReceiver As New HttpClient() With {.Timeout = Timeout.InfiniteTimeSpan}
    Private httpClientClipboard As New HttpClient() With {.Timeout = Timeout.InfiniteTimeSpan}
    Private receiveThread As Thread
    Private cursorReceiveThread As Thread
    Private clipboardReceiveTask As Task
    Private ctsQueueProcessing As CancellationTokenSource
    ''' <summary>
    ''' Decoded-frame work items of (payload, target rectangle, flag); ConnectionReceive empties it
    ''' before a new consumer starts, so tiles from an earlier session are never drawn.
    ''' </summary>
    Private updateQueue As New System.Collections.Concurrent.BlockingCollection(Of Tuple(Of Byte(), Rectangle, Boolean))()
    ''' <summary>
    ''' Mouse input waiting to be posted: d carries the wheel delta, and it is 0 for a plain move.
    ''' </summary>
    Private mouseEventQueue As New System.Collections.Concurrent.ConcurrentQueue(Of (x As Integer, y As Integer, d As Integer))()
    ''' <summary>
    ''' These counters and flags are Integer rather than Boolean so that Interlocked.Exchange and
    ''' CompareExchange can set them atomically from any thread; 1 means on and 0 means off.
    ''' </summary>
    Private cancelAllTasks As Integer
    Private doStartRunning As Integer
    Private sConnectOK As Integer
    Private giveControl As Integer
    Private imageCounter As Integer
    ''' <summary>
    ''' Index of the last frame acknowledged to the other side; PING_TimerSub resends it while it is
    ''' above 0.
    ''' </summary>
    Private recvFrameIndex As Integer
    Private _turboTickGate As Integer
    Private bytesSentInWindow As Integer
    Private windowStartTicks As Long
    Private screenWidth As Integer
    Private screenHeight As Integer
    Private attemptCount As Integer
    Private lastAttemptTime As DateTime
    Private isRunningIMAGE_SERVER As Boolean
    Private connectionSuccessful As Boolean
    Private initialConnection As Boolean
    Private inConnectionReceiveCLOSE As Boolean
    Private inCheckUniqueID As Boolean
    Private isSenderAdmin As Boolean
    Private isReceiverClipBoard As Boolean
    Private isFileCopyingCancelled As Boolean
    Private kobleFra As Boolean
    ' ---------------- Mouse, drag and cursor state ----------------
    Private inMouseFlush As Boolean
    Private mouseButtonDown As Integer
    Private mouseDownValid As Boolean
    Private mouseDownPoint As System.Drawing.Point
    Private lastLocalMouse As System.Drawing.Point
    Private clientDragging As Boolean
    Private forceLocalOnly As Boolean
    Private inEndDrag As Boolean
    Private initialDragRect As Rectangle
    Private predictedRect As Rectangle
    Private lastCursorBitmap As Bitmap
    Private winEventHook As IntPtr
    ' ---------------- Desktop effects and clipboard state ----------------
    Private visualEffectsManager As New VisualEffectsManager()
    ''' <summary>
    ''' Raw UserPreferencesMask bytes read before TurnDownVisualEffects changes the menu and tooltip
    ''' effects, kept so that the close path can write them back.
    ''' </summary>
    Private originalMenuSettings As Byte()
    Private isShowWindowContentsWhileDragging As Boolean
    Private ignoreClipboardChange As Boolean
    Private script_old_clipboard As String
    Private lastOpenAppTitle As String = ""
    ' Lower-case parts of window titles whose clipboard content is not kept for reuse.
    Private appExclusionListLower As New List(Of String)
    Private downloadForm As Download
    Private mouseOverlayForm As TransparentOverlay

    ''' <summary>
    ''' Any setting containing "://" is used as it stands; anything else non-empty is taken as
    ''' encrypted for this machine and decrypted first.
    ''' </summary>
    Private Shared Function ServerBaseUrl(setting As String) As String
        If String.IsNullOrEmpty(setting) Then Return "https://portal.example"
        If InStr(setting, "://") = 0 Then Return EncryptionHelper.DecryptStringLOCAL(setting)
        Return setting
    End Function

    ''' <summary>
    ''' Sets capture up for the given screen: the DirectX path when the settings allow it and it
    ''' starts, else the GDI path.
    ''' </summary>
    Private Sub InitializeScreenCapture(screenIndex As Integer)
        Try
            ' An index outside the current screen list, for example after a monitor was unplugged,
            ' falls back to the first screen instead of throwing.
            If screenIndex < 0 OrElse screenIndex >= Screen.AllScreens.Length Then screenIndex = 0
            Volatile.Write(GlobalVars.selectedScreenIndex, screenIndex)
            Dim bounds = Screen.AllScreens(screenIndex).Bounds
            Volatile.Write(screenWidth, bounds.Width)
            Volatile.Write(screenHeight, bounds.Height)
            ' DirectX initialisation is only attempted while neverChangeHW reads 0; otherwise the
            ' And short-circuits and hw is False, so GDI capture is chosen.
            Dim hw = Volatile.Read(ScreenCaptureHelper.neverChangeHW) = 0 AndAlso ScreenCapture.InitializeDirectX(bounds.Width, bounds.Height)
            ScreenCaptureHelper.SetHWAcceleration(If(hw, "1", "0"), bounds.Width, bounds.Height)
            ' Set to 1 only after every step above has succeeded; the Catch puts it back to 0, so
            ' other code can tell a failed setup from a working one.
            Volatile.Write(ScreenCaptureHelper._initializedMain, 1)
        Catch ex As Exception
            Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
            DebugLogger.AppendDebugMessage("InitializeScreenCapture: " & ex.Message)
        End Try
    End Sub

    ' The bounds of the shared screen; an index no screen has any more means the first one.
    Private Shared Function SelectedScreenBounds() As Rectangle
        Dim index = Volatile.Read(GlobalVars.selectedScreenIndex)
        If index < 0 OrElse index >= Screen.AllScreens.Length Then index = 0
        Return Screen.AllScreens(index).Bounds
    End Function

    ''' <summary>
    ''' One image of the selected screen: from DirectX duplication while hardware capture is on,
    ''' else (or when no duplicated frame comes) copied from the screen with GDI. Nothing on failure.
    ''' </summary>
    Private Function ScreenCaptureWithBitBltMain() As Task(Of Bitmap)
        Return Task.Run(Function() As Bitmap
                            Try
                                ' A DirectX frame is returned as it is; when CaptureFrame gives
                                ' Nothing (for example, no new frame was duplicated) the code
                                ' falls through to a full GDI copy, so callers still get an image.
                                If ScreenCaptureHelper.GetHWAcceleration() = "1" Then
                                    Dim frame = ScreenCapture.CaptureFrame()
                                    If frame IsNot Nothing Then Return frame
                                End If
                                Dim bounds = SelectedScreenBounds()
                                ' A new bitmap is made on every call and handed to the caller, who
                                ' owns and must dispose it.
                                Dim bmp As New Bitmap(bounds.Width, bounds.Height, Imaging.PixelFormat.Format32bppArgb)
                                Using g = Graphics.FromImage(bmp)
                                    g.CopyFromScreen(bounds.Location, System.Drawing.Point.Empty, bounds.Size)
                                End Using
                                Return bmp
                            Catch ex As Exception
                                DebugLogger.AppendDebugMessage("ScreenCaptureWithBitBltMain: " & ex.Message)
                                Return Nothing
                            End Try
                        End Function)
    End Function

    ' Variables for Shared clipboard interception.

    Private sharedClipboard As Integer
    Private previousClipboardHashText As String
    Private previousClipboardHashImage As String
    Private previousClipboardHashFiles As String ' Hash of copied file paths
    Private inRemoteClipboardSet As Integer '0 = false, 1 = true;
    ''' <summary>
    ''' A value of 0 counts as unknown; setClipboard resets it to 0 so that the next timer tick does
    ''' a full hash pass.
    ''' </summary>
    Private previousClipboardSeq As UInteger ' Global variable to store last sequence

    Public Const SM_XVIRTUALSCREEN As Integer = 76
    Private Const WM_SYSKEYDOWN As Integer = 260
    Private Const WM_MBUTTONUP As Integer = 520

    ' ---------------- Shared clipboard loop ----------------
    Private Sub CheckClipboardForChanges()
        Try
            ' Each early return below skips the whole check: sharing is off, content from the
            ' other side is being written, no receiver is connected, or the secure logon desktop
            ' is active.
            If Volatile.Read(sharedClipboard) <> 1 Then
                DebugLogger.AppendDebugMessage("Skip change-check: shared clipboard disabled.")
                Return
            End If
            If Volatile.Read(inRemoteClipboardSet) = 1 Then
                DebugLogger.AppendDebugMessage("Skip change-check: remote-set in progress.")
                Return
            End If
            If Volatile.Read(GlobalVars.isReceiverConnected) = 0 Then Return
            If Volatile.Read(GlobalVars.IsWinLogonActive) Then Return

            ' ---- Early sequence-number check to avoid unnecessary work ----
            Dim currentSeq As UInteger = 0
            Try
                currentSeq = GetClipboardSequenceNumber()
            Catch
            End Try
            ' The check is skipped only when both numbers are known and equal. For example,
            ' current 42 and previous 42 return here, while current 43, or a previous value of 0
            ' after setClipboard, runs every hash below.
            If currentSeq <> 0 AndAlso previousClipboardSeq <> 0 AndAlso currentSeq = previousClipboardSeq Then
                Return ' Clipboard hasn't changed yet
            End If

            DebugLogger.AppendDebugMessage("Checking Clipboard (1)")
            Dim changed As Boolean = False

            ' --- Text ---
            Try
                Dim clipText As String = ""
                ' An empty string is never hashed, so clearing the clipboard does not count as a
                ' text change.
                If TryGetClipboardText(clipText) Then
                    If Not String.IsNullOrEmpty(clipText) Then
                        Dim h As String = ComputeSHA256Hash(clipText)
                        If h <> previousClipboardHashText Then
                            previousClipboardHashText = h
                            changed = True
                        End If
                    End If
                End If
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("Text hash failed: " & ex.Message)
            End Try

            ' --- Image (DIB first, Bitmap fallback; hash encoded PNG bytes) ---
            Try
                Dim imgHash As String = ""
                ' Only a non-empty hash different from the last one counts; the stored hash is
                ' updated first, so the same picture copied again is not sent twice.
                If TryGetClipboardImageHash(imgHash) Then
                    If imgHash <> "" AndAlso imgHash <> previousClipboardHashImage Then
                        previousClipboardHashImage = imgHash
                        changed = True
                    End If
                End If
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("Image hash failed: " & ex.Message)
            End Try

            ' --- Files from Explorer (CF_HDROP / FileDropList) ---
            Try
                Dim fileHash As String = ""
                If TryGetClipboardFilesHash(fileHash) Then
                    If fileHash <> "" AndAlso fileHash <> previousClipboardHashFiles Then
                        previousClipboardHashFiles = fileHash
                        changed = True
                        ' Tag the process name for the first time and check the result

                        If Not Explorer.ClipboardHasOriginTag() Then
                            DebugLogger.AppendDebugMessage("Clipboard does not contain Wellenia Assist Files To Receiver. Skipping.")
                            changed = False
                        End If

                    End If
                End If
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("Files hash failed: " & ex.Message)
            End Try

            DebugLogger.AppendDebugMessage("Checking Clipboard (2)")

            ' --- Update sequence number BEFORE mirroring (avoid feedback loop) ---
            If currentSeq <> 0 Then
                previousClipboardSeq = currentSeq
            End If

            ' The first full pass after content from the other side was set takes that content's
            ' hashes and hands nothing on, also when the content did not count as a change (a file
            ' list without the origin tag, an image that cannot be read).
            If ignoreClipboardChange Then
                ignoreClipboardChange = False
                changed = False
            End If

            If changed Then
                DebugLogger.AppendDebugMessage("Clipboard has changed")
                HandleClipboardChange()
            End If

        Catch ex As Exception
            DebugLogger.AppendDebugMessage("CheckClipboardForChanges: " & ex.Message)
        End Try
    End Sub

    ' Text helper with retry
    Private Function TryGetClipboardText(ByRef value As String) As Boolean
        ' The output is set to empty first, so a False result never leaves an older value in the
        ' caller's variable.
        value = ""
        Try
            If Clipboard.ContainsText() Then
                value = RetryClipboardRead(Function() Clipboard.GetText(), 3, 20)
                Return True
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("TryGetClipboardText: " & ex.Message)
        End Try
        Return False
    End Function

    ' SHA-256 over bytes (streaming-friendly) 
    Private Function ComputeSHA256Hash(text As String) As String
        ' Nothing is passed on as Nothing, which the byte overload hashes as an empty array; an
        ' empty string and Nothing therefore give the same hash.
        Return ComputeSHA256Hash(If(text Is Nothing, Nothing, Encoding.UTF8.GetBytes(text)))
    End Function

    Private Function ComputeSHA256Hash(bytes() As Byte) As String
        ' SHA-256 always yields 32 bytes, so the result is always 64 lower-case hex characters,
        ' two per byte from "x2".
        If bytes Is Nothing Then bytes = Array.Empty(Of Byte)()
        Using sha As SHA256 = SHA256.Create()
            Dim hash() As Byte = sha.ComputeHash(bytes)
            Dim sb As New System.Text.StringBuilder(hash.Length * 2)
            For Each b In hash
                sb.Append(b.ToString("x2"))
            Next
            Return sb.ToString()
        End Using
    End Function

    ' -------- Image: DIB first, then DIB V5, then Bitmap fallback; hash encoded PNG bytes ----------
    Private Function TryGetClipboardImageHash(ByRef imgHash As String) As Boolean
        imgHash = ""
        Try
            ' Only a log warning: the method still tries to read, because the timer that calls it
            ' runs on the UI thread, which Windows Forms normally marks as STA.
            If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then
                DebugLogger.AppendDebugMessage("TryGetClipboardImageHash: Non-STA thread; clipboard may not work reliably.")
            End If

            Dim data As IDataObject = RetryClipboardRead(Function() Clipboard.GetDataObject(), 3, 20)
            If data Is Nothing Then
                DebugLogger.AppendDebugMessage("TryGetClipboardImageHash: IDataObject is Nothing.")
                Return False
            End If

            ' 1) DIB -> DIB V5
            If data.GetDataPresent("DeviceIndependentBitmap", True) Then
                Dim dib = GetClipboardDibBytes(data, "DeviceIndependentBitmap")
                If dib IsNot Nothing AndAlso dib.Length > 0 Then
                    imgHash = ComputeSHA256Hash(dib)
                    Return True
                End If
            End If
            If data.GetDataPresent("DeviceIndependentBitmapV5", True) Then
                Dim dibV5 = GetClipboardDibBytes(data, "DeviceIndependentBitmapV5")
                If dibV5 IsNot Nothing AndAlso dibV5.Length > 0 Then
                    imgHash = ComputeSHA256Hash(dibV5)
                    Return True
                End If
            End If

            ' 2) Bitmap fallback (includes PrintScreen / app->app)
            If data.GetDataPresent("Bitmap", True) OrElse Clipboard.ContainsImage() Then
                Dim bmp As Image = RetryClipboardRead(Function() Clipboard.GetImage(), 3, 20)
                If bmp IsNot Nothing Then
                    Using bmp
                        Using ms As New MemoryStream()
                            bmp.Save(ms, Imaging.ImageFormat.Png)
                            imgHash = ComputeSHA256Hash(ms.ToArray())
                            Return True
                        End Using
                    End Using
                Else
                    DebugLogger.AppendDebugMessage("TryGetClipboardImageHash: Clipboard.GetImage returned Nothing.")
                End If
            End If

            Return False
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("TryGetClipboardImageHash: " & ex.Message)
            Return False
        End Try
    End Function

    ' Extract DIB-ish bytes robustly (supports Stream, bytes, System.Drawing.Bitmap)
    Private Function GetClipboardDibBytes(dataObj As IDataObject, format As String) As Byte()
        Try
            ' The True argument lets Windows Forms convert from related formats, so the returned
            ' object's type varies; the checks below handle each form.
            Dim obj = dataObj.GetData(format, True)
            If obj Is Nothing Then Return Nothing
            ' MemoryStream is tested before the general Stream case because it is also a Stream;
            ' ToArray returns the whole buffer whatever the position.
            If TypeOf obj Is MemoryStream Then
                Dim ms = DirectCast(obj, MemoryStream)
                If ms.CanSeek Then ms.Position = 0
                Return ms.ToArray()
            End If
            If TypeOf obj Is Byte() Then
                Return DirectCast(obj, Byte())
            End If
            If TypeOf obj Is Bitmap Then
                ' The clipboard's bitmap is disposed together with the memory stream once its PNG
                ' bytes have been taken.
                Using bmp As Bitmap = DirectCast(obj, Bitmap), ms As New MemoryStream()
                    bmp.Save(ms, Imaging.ImageFormat.Png)
                    Return ms.ToArray()
                End Using
            End If
            If TypeOf obj Is System.IO.Stream Then
                Using s As System.IO.Stream = DirectCast(obj, System.IO.Stream)
                    If s.CanSeek Then s.Position = 0
                    Using ms As New MemoryStream()
                        s.CopyTo(ms)
                        Return ms.ToArray()
                    End Using
                End Using
            End If

            DebugLogger.AppendDebugMessage("GetClipboardDibBytes: Unexpected data type: " & obj.GetType().FullName)
            Return Nothing
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("GetClipboardDibBytes: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ' -------- Files (Explorer): CF_HDROP/FileDropList first, then FGDW/FGDA fallback ----------
    Private Const CF_HDROP As UInt32 = 15
    ''' <summary>
    ''' A 0 result from this call is treated by CheckClipboardForChanges as unknown, which forces a
    ''' full hash pass rather than a skip.
    ''' </summary>
    <DllImport("user32.dll")> Private Shared Function GetClipboardSequenceNumber() As UInteger : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function IsClipboardFormatAvailable(uFormat As UInteger) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetClipboardData(uFormat As UInteger) As IntPtr : End Function
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)> Private Shared Function DragQueryFile(hDrop As IntPtr, iFile As UInteger, lpszFile As System.Text.StringBuilder, cch As UInteger) As UInteger : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function OpenClipboard(hWndNewOwner As IntPtr) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function CloseClipboard() As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> Private Shared Function RegisterClipboardFormat(lpszFormat As String) As UInteger : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function EnumClipboardFormats(format As UInteger) As UInteger : End Function
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)> Private Shared Function GetClipboardFormatName(format As UInteger, lpszFormatName As System.Text.StringBuilder, cchMaxCount As Integer) As Integer : End Function
    <DllImport("user32.dll")> Private Shared Function GetForegroundWindow() As IntPtr : End Function
    <DllImport("user32.dll")> Private Shared Function UnhookWinEvent(hWinEventHook As IntPtr) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True, EntryPoint:="GetCursorInfo")> Private Shared Function GetCursorInfoNative(ByRef pci As CURSORINFO) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True, EntryPoint:="GetIconInfo")> Private Shared Function GetIconInfoNative(hIcon As IntPtr, ByRef piconinfo As ICONINFO) As Boolean : End Function
    <DllImport("gdi32.dll")> Private Shared Function DeleteObject(hObject As IntPtr) As Boolean : End Function

    ''' <summary>
    ''' Sequential layout makes the fields line up with the native CURSORINFO; the native call
    ''' expects cbSize set to the structure's size before it is made.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure CURSORINFO
        Public cbSize As Integer
        Public flags As Integer
        Public hCursor As IntPtr
        Public ptScreenPos As DragStartNative.POINT
    End Structure

    ''' <summary>
    ''' Mirrors the native ICONINFO: the hotspot is the cursor's active point, and the two bitmap
    ''' handles belong to the caller, who releases them with DeleteObject.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure ICONINFO
        Public fIcon As Boolean
        Public xHotspot As Integer
        Public yHotspot As Integer
        Public hbmMask As IntPtr
        Public hbmColor As IntPtr
    End Structure

    ' Try native CF_HDROP (via GetClipboardData)
    Private Function TryGetClipboardFilesHash(ByRef filesHash As String) As Boolean
        filesHash = ""
        Try
            ' 1) Windows Forms: IDataObject.FileDropList (for Explorer copies)
            If Clipboard.ContainsFileDropList() Then
                DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: FileDropList present (WF)")
                Dim sc As StringCollection = RetryClipboardRead(Function() Clipboard.GetFileDropList(), 3, 20)
                If sc IsNot Nothing AndAlso sc.Count > 0 Then
                    Return ComputeFilesHashFromPaths(sc.Cast(Of String)(), filesHash)
                Else
                    DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: WF list empty/null")
                End If
            Else
                DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: no FileDropList present (WF)")
            End If

            ' 2) Native CF_HDROP
            Dim paths As List(Of String) = Nothing
            ' Reached when the managed list is missing or empty; the native read opens the
            ' clipboard itself and closes it again before returning.
            If TryGetFileDropListNative(paths) AndAlso paths IsNot Nothing AndAlso paths.Count > 0 Then
                DebugLogger.AppendDebugMessage($"TryGetClipboardFilesHash: CF_HDROP native got {paths.Count} entries")
                Return ComputeFilesHashFromPaths(paths, filesHash)
            Else
                DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: CF_HDROP native not available")
            End If

            ' 3) FGDW/FGDA metadata fallback
            Dim vfHash As String = ""
            ' The last resort for virtual files (such as items inside archives) that have names
            ' but no disk paths; its hash covers names only.
            If TryGetVirtualFilesDescriptorHash(vfHash) Then
                If vfHash <> "" Then
                    filesHash = vfHash
                    DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: used FileGroupDescriptor hash")
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: " & ex.Message)
            Return False
        End Try
    End Function

    ' Compute a hash from a list of real file paths
    ' Include size + LastWriteTimeUtc per file; sort the pairs for determinism
    Private Function ComputeFilesHashFromPaths(paths As IEnumerable(Of String), ByRef outHash As String) As Boolean
        ' Each path becomes "path|size|ticks". For a 12-byte file at C:\a.txt that is
        ' "C:\a.txt|12|" followed by its UTC write time in ticks; a folder has size 0, and a
        ' missing path gives size 0 and ticks 0.
        outHash = ""
        Try
            Dim entries As New List(Of String)
            For Each p In paths
                Try
                    Dim size As Long = 0
                    Dim lastWrite As DateTime = DateTime.MinValue
                    ' A path that cannot be read still adds its entry with zero size and time;
                    ' only an exception skips it, and that skip is logged.
                    If System.IO.File.Exists(p) Then
                        Dim fi = New System.IO.FileInfo(p)
                        size = fi.Length
                        lastWrite = fi.LastWriteTimeUtc
                        DebugLogger.AppendDebugMessage($"File: {p} | Size={size} | LastWrite={lastWrite:O}")
                    ElseIf System.IO.Directory.Exists(p) Then
                        Dim di = New System.IO.DirectoryInfo(p)
                        lastWrite = di.LastWriteTimeUtc
                        DebugLogger.AppendDebugMessage($"Dir: {p} | LastWrite={lastWrite:O}")
                    Else
                        DebugLogger.AppendDebugMessage($"Path: {p} | not found")
                    End If
                    entries.Add($"{p}|{size}|{lastWrite.Ticks}")
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage($"HashFromPaths failed on {p}: {ex.Message}")
                End Try
            Next
            ' Sorting ignores case so that the same set of files gives the same fingerprint,
            ' whatever order the copying program listed them in.
            entries.Sort(StringComparer.OrdinalIgnoreCase)
            Dim fingerprint = String.Join("||", entries)
            DebugLogger.AppendDebugMessage("Files fingerprint=" & fingerprint)
            outHash = ComputeSHA256Hash(fingerprint)
            DebugLogger.AppendDebugMessage("Files hash=" & outHash)
            ' True when at least one entry was built, so a list whose every path threw yields
            ' False even though a hash of the empty string was stored.
            Return entries.Count > 0
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ComputeFilesHashFromPaths: " & ex.Message)
            Return False
        End Try
    End Function

    ' Elevation check: enumeration is often blocked across MIC labels ----------
    Private Function IsProcessElevated() As Boolean
        ' Any failure to read the identity counts as not elevated; the value is used only in the
        ' probe's log line.
        Try
            Using identity = WindowsIdentity.GetCurrent()
                Return (New WindowsPrincipal(identity)).IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        Catch
            Return False
        End Try
    End Function

    ' TryOpenClipboard with retries 
    Private Function TryOpenClipboardWithRetry(Optional retries As Integer = 6, Optional delayMs As Integer = 30) As Boolean
        ' The loop runs retries + 1 times and sleeps after each failed attempt; with the defaults
        ' 6 and 30, that is seven attempts and at most 210 ms of waiting.
        For i As Integer = 0 To retries
            If OpenClipboard(IntPtr.Zero) Then Return True
            Threading.Thread.Sleep(delayMs)
        Next
        Return False
    End Function

    ' Main clipboard format probing  
    Private Sub DebugProbeClipboardFormatsNative()
        Try
            Dim seq As UInteger = 0
            Try : seq = GetClipboardSequenceNumber() : Catch : End Try
            Dim proc = If(IsProcessElevated(), "Elevated", "NotElevated")
            DebugLogger.AppendDebugMessage($"Clipboard probe: Seq={seq}, Proc={proc}")

            ' Every native read between OpenClipboard and CloseClipboard must happen while this
            ' process holds the clipboard, so a failed open ends the probe.
            If Not TryOpenClipboardWithRetry() Then
                DebugLogger.AppendDebugMessage("DebugProbe: OpenClipboard failed (locked?)")
                Return
            End If

            Try
                Dim hasHdrop = IsClipboardFormatAvailable(CF_HDROP)
                DebugLogger.AppendDebugMessage("Avail CF_HDROP: " & hasHdrop.ToString())

                ' Registering a name that already exists returns the same format id, so this looks
                ' up the shell's format without creating a new one.
                Dim hasPidl = IsClipboardFormatAvailable(RegisterClipboardFormat("Shell IDList Array"))
                DebugLogger.AppendDebugMessage("Avail Shell IDList Array: " & hasPidl.ToString())

                Dim hasFgdW = IsClipboardFormatAvailable(RegisterClipboardFormat("FileGroupDescriptorW"))
                Dim hasFgd = IsClipboardFormatAvailable(RegisterClipboardFormat("FileGroupDescriptor"))
                DebugLogger.AppendDebugMessage($"Avail FileGroupDescriptorW: {hasFgdW}, FileGroupDescriptor: {hasFgd}")

                Dim hasFnW = IsClipboardFormatAvailable(RegisterClipboardFormat("FileNameW"))
                Dim hasFn = IsClipboardFormatAvailable(RegisterClipboardFormat("FileName"))
                DebugLogger.AppendDebugMessage($"Avail FileNameW: {hasFnW}, FileName: {hasFn}")
            Finally
                CloseClipboard()
            End Try
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("DebugProbeClipboardFormatsNative: " & ex.Message)
        End Try
    End Sub

    ' Native CF_HDROP file list
    Private Function TryGetFileDropListNative(ByRef paths As List(Of String)) As Boolean
        paths = New List(Of String)()
        Try
            ' If the clipboard cannot be opened within the retries, the caller falls back to the
            ' descriptor path instead of waiting longer.
            If Not TryOpenClipboardWithRetry(6, 30) Then
                DebugLogger.AppendDebugMessage("CF_HDROP: OpenClipboard failed")
                Return False
            End If
            Try
                ' Early returns inside this Try still pass through Finally, so the clipboard is
                ' closed on every path once it has been opened.
                If Not IsClipboardFormatAvailable(CF_HDROP) Then Return False
                Dim hDrop = GetClipboardData(CF_HDROP)
                If hDrop = IntPtr.Zero Then Return False

                ' Index 0xFFFFFFFF asks DragQueryFile for the number of files rather than for a
                ' name.
                Dim count = DragQueryFile(hDrop, &HFFFFFFFFUI, Nothing, 0)
                If count = 0 Then Return False

                ' count is unsigned, and the zero case has already returned, so count - 1 cannot
                ' wrap around to a huge value.
                For i As UInteger = 0 To count - 1
                    ' 32767 characters is the longest extended-length path Windows allows, so no
                    ' name is cut short.
                    Dim sb As New System.Text.StringBuilder(32767)
                    If DragQueryFile(hDrop, i, sb, CUInt(sb.Capacity)) > 0 Then
                        Dim p = sb.ToString()
                        If Not String.IsNullOrWhiteSpace(p) Then paths.Add(p)
                    End If
                Next
                Return paths.Count > 0
            Finally
                CloseClipboard()
            End Try
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("TryGetFileDropListNative: " & ex.Message)
            Return False
        End Try
    End Function

    ' Dump all available clipboard formats (IDataObject) 
    Private Sub DebugDumpClipboardFormats()
        Try
            Dim apt = Thread.CurrentThread.GetApartmentState()
            DebugLogger.AppendDebugMessage("Clipboard formats dump (APT=" & apt.ToString() & ")")

            Dim dataObject As IDataObject = Nothing
            Try
                dataObject = Clipboard.GetDataObject()
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("GetDataObject failed: " & ex.Message)
                Return
            End Try

            If dataObject Is Nothing Then
                DebugLogger.AppendDebugMessage("No IDataObject on clipboard")
                Return
            End If

            Dim formats = dataObject.GetFormats(True)
            If formats Is Nothing OrElse formats.Length = 0 Then
                DebugLogger.AppendDebugMessage("No formats reported")
            Else
                For Each f In formats
                    DebugLogger.AppendDebugMessage("Format: " & f)
                Next
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("DebugDumpClipboardFormats: " & ex.Message)
        End Try
    End Sub

    ' --- FGDW/FGDA metadata fallback hash for Explorer copies (no shell calls) ---
    Private Function TryGetVirtualFilesDescriptorHash(ByRef outHash As String) As Boolean
        outHash = ""
        Try
            ' IDataObject reads of these formats need an STA thread; from any other thread the
            ' method returns False at once instead of risking a failed COM call.
            If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then Return False
            Dim dataObject As IDataObject = Clipboard.GetDataObject()
            If dataObject Is Nothing Then Return False

            Dim entries As New List(Of String)

            ' Prefer FGDW (UTF-16)
            Try
                ' The Unicode descriptor comes first; the ANSI form is read only when the Unicode
                ' one gave no names.
                If dataObject.GetDataPresent("FileGroupDescriptorW", True) Then
                    Dim ms = TryCast(dataObject.GetData("FileGroupDescriptorW"), System.IO.Stream)
                    If ms IsNot Nothing Then entries.AddRange(ParseFileGroupDescriptorW(ms))
                End If
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("FGDW parse failed: " & ex.Message)
            End Try

            ' Fallback FGDA (legacy ANSI)
            If entries.Count = 0 Then
                Try
                    If dataObject.GetDataPresent("FileGroupDescriptor", True) Then
                        Dim ms = TryCast(dataObject.GetData("FileGroupDescriptor"), System.IO.Stream)
                        If ms IsNot Nothing Then entries.AddRange(ParseFileGroupDescriptorA(ms))
                    End If
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("FGDA parse failed: " & ex.Message)
                End Try
            End If

            If entries.Count > 0 Then
                entries.Sort(StringComparer.OrdinalIgnoreCase)
                ' Upper-casing after the case-insensitive sort makes the hash ignore letter case,
                ' so "Report.PDF" and "report.pdf" match.
                Dim fingerprint = String.Join(";", entries).ToUpperInvariant()
                outHash = ComputeSHA256Hash(fingerprint)
                Return True
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("TryGetVirtualFilesDescriptorHash: " & ex.Message)
        End Try
        Return False
    End Function

    ' ---------- FGDW/FGDA parsers (simplified; only filenames) ----------
    Private Function ParseFileGroupDescriptorW(ms As System.IO.Stream) As IEnumerable(Of String)
        Dim names As New List(Of String)
        Try
            ' leaveOpen True keeps the clipboard's stream open after the reader is disposed; the
            ' count comes from the first four bytes.
            Using br As New System.IO.BinaryReader(ms, Encoding.Unicode, True)
                ' Header: uint count
                Dim count As Integer = CInt(br.ReadUInt32())
                ' Descriptor stride 592 bytes (72 bytes of fields, then the name); name read at
                ' offset 72, 520 bytes
                Dim descSize As Integer = 592
                ' The loop ends at the first record that does not fit in the stream, so a header
                ' claiming more records than the data holds yields only the complete ones.
                For i As Integer = 0 To count - 1
                    ' Example: record i = 1 starts at 4 + 592 = 596, and its name is read from
                    ' 668.
                    Dim baseOffset As Integer = 4 + (i * descSize)
                    If baseOffset + 72 + 520 > ms.Length Then Exit For
                    ms.Position = baseOffset + 72
                    Dim chars() As Char = br.ReadChars(260) ' 260 UTF-16 chars
                    ' The name field is fixed-width and padded with NUL characters, which are
                    ' trimmed off here.
                    Dim name As String = New String(chars).TrimEnd(ChrW(0))
                    If Not String.IsNullOrWhiteSpace(name) Then names.Add(name)
                Next
            End Using
        Catch ex As Exception
        End Try
        Return names
    End Function

    Private Function ParseFileGroupDescriptorA(ms As System.IO.Stream) As IEnumerable(Of String)
        Dim names As New List(Of String)
        Try
            ' Same walk as the Unicode parser, with one byte per character.
            Using br As New System.IO.BinaryReader(ms, Encoding.ASCII, True)
                Dim count As Integer = CInt(br.ReadUInt32())
                ' Descriptor stride 332 bytes; name read at offset 72, 260 bytes (ANSI)
                Dim descSize As Integer = 332
                For i As Integer = 0 To count - 1
                    Dim baseOffset As Integer = 4 + (i * descSize)
                    ' Example: record 1 starts at 4 + 332 = 336, and its name is read from 408.
                    If baseOffset + 72 + 260 > ms.Length Then Exit For
                    ms.Position = baseOffset + 72
                    Dim raw() As Byte = br.ReadBytes(260)
                    ' ANSI names are padded with NULs and sometimes spaces, so both are trimmed.
                    Dim name As String = Encoding.ASCII.GetString(raw).TrimEnd(ChrW(0), " "c)
                    If Not String.IsNullOrWhiteSpace(name) Then names.Add(name)
                Next
            End Using
        Catch ex As Exception
        End Try
        Return names
    End Function

    ' Reusable retry for flaky clipboard sets 
    Private Function RetryClipboardRead(Of T)(producer As Func(Of T), Optional retries As Integer = 3, Optional delayMs As Integer = 20) As T
        ' The Return inside Try ends the loop on the first success; with retries 3, the producer
        ' runs up to four times, 20 ms apart.
        Dim lastEx As Exception = Nothing
        For i = 0 To retries
            Try
                Return producer()
            Catch ex As Exception
                lastEx = ex
                Thread.Sleep(delayMs)
            End Try
        Next
        If lastEx IsNot Nothing Then DebugLogger.AppendDebugMessage("RetryClipboardRead failed: " & lastEx.Message)
        ' When every try has failed, the result is the type's default: Nothing for objects, and
        ' False for the Boolean that setClipboard passes in.
        Return Nothing
    End Function

    ' Image reduction functions.
    ' Reduces the color depth of a Bitmap (up to 16.7M colors)
    ' to 8 bits per pixel grayscale equivalent.
    Function ReduceTo8bppIndexed(bmp As Bitmap) As Bitmap
        'Create new bitmap with PixelFormat = 8bppIndexed and original size.
        Dim new8bppBitmap As New Bitmap(bmp.Width, bmp.Height, Imaging.PixelFormat.Format8bppIndexed)

        'Set 8bpp color palette to grayscale.
        Dim grayscale As Imaging.ColorPalette = new8bppBitmap.Palette
        ' The palette index equals the gray level, so index 128 is the colour (128,128,128) and
        ' pixel bytes can be written as brightness directly.
        For c As Integer = 0 To 255
            grayscale.Entries(c) = Color.FromArgb(c, c, c)
        Next
        new8bppBitmap.Palette = grayscale

        'An indexed bitmap takes no Graphics, so each pixel's gray level is written as its palette index.
        Dim data = new8bppBitmap.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format8bppIndexed)
        ' One row buffer is reused for every row; bytes past the image width stay 0 and fill the
        ' stride padding.
        Dim row(data.Stride - 1) As Byte
        For y As Integer = 0 To bmp.Height - 1
            For x As Integer = 0 To bmp.Width - 1
                Dim p = bmp.GetPixel(x, y)
                ' Weighted brightness in integer thousandths; pure red (255,0,0) gives 255 × 299 \
                ' 1000 = 76, and white gives 255.
                row(x) = CByte((p.R * 299 + p.G * 587 + p.B * 114) \ 1000)
            Next
            ' The whole stride is copied, so each row's padding is written too and the locked
            ' memory is completely filled.
            Marshal.Copy(row, 0, data.Scan0 + y * data.Stride, data.Stride)
        Next
        new8bppBitmap.UnlockBits(data)

        Return new8bppBitmap
    End Function

    'Speed up for CV calls.
    <ThreadStatic> Private Shared _scratch32 As Bitmap
    ''' <summary>
    ''' ThreadStatic gives each thread its own scratch bitmap and size, so image work on different
    ''' pool threads never shares one buffer.
    ''' </summary>
    <ThreadStatic> Private Shared _scratchW, _scratchH As Integer

    Private Shared Sub EnsureScratch32(w As Integer, h As Integer)
        ' A new bitmap is made only when there is none yet or the size changed; the old one is
        ' disposed first, so at most one exists per thread.
        If _scratch32 Is Nothing OrElse _scratchW <> w OrElse _scratchH <> h Then
            If _scratch32 IsNot Nothing Then
                Try : _scratch32.Dispose() : Catch : End Try
                _scratch32 = Nothing
            End If
            ' PixelFormat.Format32bppArgb
            _scratch32 = New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
            _scratchW = w : _scratchH = h
        End If
    End Sub
    ' ---------------- Start-up and layouts ----------------
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ' The permanent ID is set up before capture starts; then sharing is switched on and
            ' the clipboard timer begins, in that order, so the first tick already sees sharing
            ' enabled.
            Dim hash = UniqueIDGenerator.GetUniqueHardwareHash()
            InitializePermanentIDAsync(hash, PermanentIDFromHash(hash))
            InitializeScreenCapture(Volatile.Read(GlobalVars.selectedScreenIndex))
            Volatile.Write(sharedClipboard, 1)
            clipboardTimer.Start()
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("Form1_Load: " & ex.Message)
        End Try
    End Sub

    ' This machine's fixed six-digit ID (digits 1-9), the same on every start for the same hardware hash.
    Private Shared Function PermanentIDFromHash(hash As String) As String
        ' Each ASCII byte of the hash gives one digit, (b Mod 9) + 1, so digits are always 1 to 9;
        ' byte 65 gives 65 Mod 9 = 2, plus 1 = 3. Six digits are taken, fewer if the hash is
        ' shorter.
        Dim id = ""
        For Each b In Encoding.ASCII.GetBytes(hash)
            If id.Length = 6 Then Exit For
            id &= CStr((b Mod 9) + 1)
        Next
        Return id
    End Function

    ''' <summary>
    ''' An empty code is ignored, so the current UniqueID stays in use.
    ''' </summary>
    Private Sub SendAssistID(sUniqueID As String)
        ' The fixed ID is this machine's session key until a typed session code replaces it.
        If Not String.IsNullOrEmpty(sUniqueID) Then UniqueID = sUniqueID
    End Sub

    Private Sub clipboardTimer_Tick(sender As Object, e As EventArgs) Handles clipboardTimer.Tick
        CheckClipboardForChanges()
    End Sub

    Private Sub chk_clipboard_CheckedChanged(sender As Object, e As EventArgs) Handles chk_clipboard.CheckedChanged
        ' Written with Volatile, so the clipboard check on the next tick sees the new value at
        ' once.
        Volatile.Write(sharedClipboard, If(chk_clipboard.Checked, 1, 0))
    End Sub

    Private Sub chk_giveControl_CheckedChanged(sender As Object, e As EventArgs) Handles chk_giveControl.CheckedChanged
        Volatile.Write(giveControl, If(chk_giveControl.Checked, 1, 0))
    End Sub

    Private Sub linkLabel_Click(sender As Object, e As EventArgs)
        ShowLogin()
    End Sub

    Private Sub copyTextIcon_Click(sender As Object, e As EventArgs) Handles copyTextIcon.Click
        ' An empty code is not copied, so the user's clipboard is left as it was.
        If sessionText.Text <> "" Then Clipboard.SetText(sessionText.Text)
    End Sub

    Private Sub generateCodeIcon_Click(sender As Object, e As EventArgs) Handles generateCodeIcon.Click
        GenerateSessionCodeAsync()
    End Sub

    ' After a sign-in: take the user from the sign-in dialog and show the remote-control layout.
    Private Sub ShowHideButtons()
        ' The e-mail and access token are copied from the sign-in dialog's shared fields; the
        ' remote-control layout is shown only if the sharing layout is still on screen.
        userEmail = Authenticate.UserEmail
        _accessToken = Authenticate._accessToken
        yourUserEmail.Text = userEmail
        If ALLOW_Button.Visible Then EnableGiveAssist()
    End Sub

    ' The remote-control layout: this PC's session id to give the other side, and "Fjernstyr".
    Private Sub EnableGiveAssist()
        assistanseLabel.Text = "Gi assistanse"
        yourInfo.Visible = False
        sessionCODE.Visible = False
        ALLOW_Button.Visible = False
        yourLabel.Visible = False
        ' The PIN label and box appear only when a PIN has been filled in.
        yourPinLabel.Visible = yourPinText.Text <> ""
        yourPinText.Visible = yourPinText.Text <> ""

        sessionLabel.Visible = True
        sessionText.Visible = True
        CONNECT_Button.Visible = True
        copyTextIcon.Visible = True
        generateCodeIcon.Visible = True

        linkLabel.Text = "Jeg trenger assistanse"
        ' A fresh code is requested only when the box is empty, so switching layouts keeps an
        ' existing code.
        If sessionText.Text = "" Then GenerateSessionCodeAsync()
        CONNECT_Button.Focus()
    End Sub

    Private Sub UnfocusControl()
        ' Moves focus to the connect button, so that no text box keeps the caret.
        ActiveControl = CONNECT_Button
    End Sub

    Private Sub ShowInfoMessage(message As String)
        ' Posted with BeginInvoke, so a background caller does not wait for the user to close the
        ' box.
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ShowInfoMessage(message)))
            Return
        End If
        MessageBox.Show(Me, message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    ' A note under the controls that does not stop the user.
    Private Sub ShowInfoNote(message As String)
        If InvokeRequired Then
            BeginInvoke(New Action(Sub() ShowInfoNote(message)))
            Return
        End If
        lblInfo.Text = message
    End Sub

    Private Sub MinimizeWindowAndTray()
        ' Only minimises the window; the sessions keep running.
        WindowState = FormWindowState.Minimized
    End Sub

    Private Sub closeAppSub(sender As Object, e As EventArgs)
        ' The timer is stopped first, so Close runs once even if another tick was queued.
        closeAppTimer.Stop()
        Close()
    End Sub

    Private Sub PING_TimerSub(sender As Object, e As EventArgs)
        ' Repeats the last frame acknowledgement so that a lost one does not stall the other side.
        If Volatile.Read(recvFrameIndex) > 0 Then NotifyFrameIndex(Volatile.Read(recvFrameIndex))
    End Sub

    Private Sub bandwidthTimer_Tick(sender As Object, e As EventArgs) Handles bandwidthTimer.Tick
        ' Exchange reads the counter and zeroes it in one step, so no bytes are lost between
        ' reading and resetting; 204800 bytes shows as "200 KB/s".
        ImageCountLabel.Text = $"{Interlocked.Exchange(bytesReceivedInSecond, 0) \ 1024} KB/s"
    End Sub

    ' ---------------- Cross-thread helpers (the Invoke forms the pieces call) ----------------
    Public Overloads Sub Invoke(method As Action)
        ' Runs the action directly when already on the UI thread, and otherwise waits for the UI
        ' thread to run it.
        If InvokeRequired Then MyBase.Invoke(method) Else method()
    End Sub

    Public Overloads Function Invoke(Of T)(method As Func(Of T)) As T
        ' The UI thread's return value comes back boxed and is cast to T.
        If InvokeRequired Then Return DirectCast(MyBase.Invoke(method), T)
        Return method()
    End Function

    Public Function InvokeAsync(method As Action) As Task
        ' Always posts with BeginInvoke, even from the UI thread; the task completes once the
        ' action has run, or faults with the action's exception.
        Dim tcs As New TaskCompletionSource(Of Boolean)()
        BeginInvoke(New Action(Sub()
                                   Try
                                       method()
                                       tcs.TrySetResult(True)
                                   Catch ex As Exception
                                       tcs.TrySetException(ex)
                                   End Try
                               End Sub))
        Return tcs.Task
    End Function

    Private Shared Function CreateHttpClient(protocols As System.Security.Authentication.SslProtocols, sendBufferSize As Integer, receiveBufferSize As Integer, useProxy As Boolean) As HttpClient
        ' One limit is used for the request buffer, the larger of the two sizes; passing True lets
        ' the client dispose the handler.
        Dim handler As New HttpClientHandler With {.SslProtocols = protocols, .UseProxy = useProxy, .MaxRequestContentBufferSize = Math.Max(sendBufferSize, receiveBufferSize)}
        Return New HttpClient(handler, True)
    End Function

    Private Shared Function GetAppVersion() As String
        Return GetType(Form1).Assembly.GetName().Version.ToString()
    End Function

    Private Shared Function GenerateSessionSecret() As String
        ' "N" gives 32 hex digits with no dashes, so the secret can go into a URL as it is.
        Return Guid.NewGuid().ToString("N")
    End Function

    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function OpenInputDesktop(dwFlags As Integer, fInherit As Boolean, dwDesiredAccess As Integer) As IntPtr : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function CloseDesktop(hDesktop As IntPtr) As Boolean : End Function

    ' The input desktop cannot be opened while the workstation is locked.
    Private Shared Function IsDesktopLocked() As Boolean
        Try
            ' A zero handle means the input desktop could not be opened with this access, which is
            ' read as locked.
            Dim h = OpenInputDesktop(0, False, &H100)
            If h = IntPtr.Zero Then Return True
            ' The opened handle is closed again right away; only whether opening succeeded
            ' matters.
            CloseDesktop(h)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
        Return False
    End Function

    Public Async Function SendRegisterInfo(name As String, email As String) As Task(Of String)
        Try
            ' Name, e-mail and machine name are escaped, so spaces or ampersands in them cannot
            ' break the query string.
            Dim url = $"{URL_Config}/Assist_Relay.ashx?action=register&name={Uri.EscapeDataString(name)}&email={Uri.EscapeDataString(email)}&machinename={Uri.EscapeDataString(Environment.MachineName)}"
            Using response = Await httpClient.PostAsync(url, New StringContent("", Encoding.UTF8, "application/json"))
                Return Await response.Content.ReadAsStringAsync()
            End Using
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SendRegisterInfo: " & ex.Message)
            Return msgNoConnection
        End Try
    End Function

    ' ---------------- Remote control (the side that clicks "Fjernstyr") ----------------
    Private bytesReceivedInSecond As Integer
    Private remoteScreenSize As Size

    ' Runs on the UI thread: takes the session id, asks for a sign-in where the other side or the
    ' server requires one, and reports through tcs and sConnectOK whether to go on.
    Private Async Function StartConnectionAsync(tcs As TaskCompletionSource(Of Boolean)) As Task
        Try
            ' An empty session code ends the attempt before any server call is made.
            sessionKeyValue = sessionText.Text.Trim()
            If sessionKeyValue = "" Then
                Interlocked.Exchange(sConnectOK, 0)
                Return
            End If
            ' A permanent ID always needs a sign-in; otherwise one is needed only when the server
            ' asks for it every time.
            Dim isPermanent = (Await GetSenderIsPermanentID(sessionKeyValue, URL_Config, CancellationToken.None)) = "1"
            If userEmail = "" AndAlso (isPermanent OrElse (Await GetRequiredAuthenticationAlways(URL_Config)) = "1") Then
                ShowLogin(If(isPermanent, "1", "0"))
                ' Giving up at the sign-in dialog leaves userEmail empty, which marks the
                ' connection as refused.
                If userEmail = "" Then Interlocked.Exchange(sConnectOK, 0)
            End If
            ' From here this PC is the connected receiver of the session (ConnectionReceiveClosed resets it).
            If Volatile.Read(sConnectOK) = 1 Then Interlocked.Exchange(GlobalVars.isReceiverConnected, 1)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("StartConnectionAsync: " & ex.Message)
            Interlocked.Exchange(sConnectOK, 0)
        Finally
            ' Finally always sets the result, so the caller awaiting tcs gets an answer even after
            ' an exception.
            tcs.TrySetResult(Volatile.Read(sConnectOK) = 1)
        End Try
    End Function

    ' Body of receiveThread: starts the frame consumer and the frame stream for this session.
    Private Sub ConnectionReceive()
        ' A new token source for each session; cancelling it ends both loops started below.
        ctsQueueProcessing = New CancellationTokenSource()
        Dim token = ctsQueueProcessing.Token
        Dim dummy As Tuple(Of Byte(), Rectangle, Boolean) = Nothing
        ' Any tiles left from an earlier session are emptied out before the consumer starts.
        While updateQueue.TryTake(dummy)
        End While
        Task.Run(Function() ProcessQueueAsync(token))
        Task.Run(Function() FetchImagesAsync(token, New TaskCompletionSource(Of Boolean)()))
    End Sub

    Private Async Sub SendReceiverUserInfo()
        Try
            ' Posts this machine's user and name to the relay for the session; failures are only
            ' logged.
            Dim url = $"{URL_Config}/Assist_Relay.ashx?action=receiverUserInfo&sessionKey={sessionKeyValue}&token={PK}&email={Uri.EscapeDataString(If(userEmail, ""))}&machinename={Uri.EscapeDataString(Environment.MachineName)}"
            Await HttpClientMouse.PostAsync(url, New StringContent("", Encoding.UTF8, "application/json")).ConfigureAwait(False)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SendReceiverUserInfo: " & ex.Message)
        End Try
    End Sub

    Private Sub StartMouseSender()
        ' Remove then Add, so that calling this twice still leaves exactly one subscription and
        ' each move is not sent twice.
        RemoveHandler pictureBox.MouseMove, AddressOf PictureBox_MouseMove
        RemoveHandler pictureBox.MouseUp, AddressOf PictureBox_MouseUp
        AddHandler pictureBox.MouseMove, AddressOf PictureBox_MouseMove
        AddHandler pictureBox.MouseUp, AddressOf PictureBox_MouseUp
    End Sub

    Private Sub InitWheelCoalescing()
        RemoveHandler pictureBox.MouseWheel, AddressOf PictureBox_MouseWheel
        AddHandler pictureBox.MouseWheel, AddressOf PictureBox_MouseWheel
    End Sub

    Private Sub PictureBox_MouseMove(sender As Object, e As MouseEventArgs)
        ' CompareExchange with equal values is an atomic read; input is dropped while no session
        ' is connected.
        If Interlocked.CompareExchange(GlobalVars.isSenderConnected, 0, 0) <> 1 Then Return
        mouseEventQueue.Enqueue((e.X, e.Y, 0))
        ' Moves are only queued while a flush is running; that flush sends them in its batch.
        If Not inMouseFlush Then FlushMouseQueueAsync()
    End Sub

    ' Wheel steps that arrive while a post is running go out together in the next batch.
    Private Sub PictureBox_MouseWheel(sender As Object, e As MouseEventArgs)
        If Interlocked.CompareExchange(GlobalVars.isSenderConnected, 0, 0) <> 1 Then Return
        mouseEventQueue.Enqueue((e.X, e.Y, e.Delta))
        If Not inMouseFlush Then FlushMouseQueueAsync()
    End Sub

    Private Async Sub PictureBox_MouseUp(sender As Object, e As MouseEventArgs)
        ' The button code is taken and cleared before the post is awaited, so a second MouseUp
        ' during the post returns early instead of sending a duplicate release.
        If Interlocked.CompareExchange(GlobalVars.isSenderConnected, 0, 0) <> 1 OrElse mouseButtonDown = 0 Then Return
        Dim buttonCode = mouseButtonDown
        mouseButtonDown = 0
        mouseDownValid = False
        Volatile.Write(LMB_Up, 1)
        ' A one-element JSON array with MD 0 (released) and the button that went down;
        ' ApplyMouseEvent on the other side reads these same field names.
        Dim json = JsonSerializer.Serialize(New List(Of Object) From {New With {.X = e.X, .Y = e.Y, .MD = 0, .BTN = buttonCode}})
        Try
            Await HttpClientMouse.PostAsync($"{URL_Config}/Assist_Mouse.ashx?sessionKey={sessionKeyValue}&token={PK}&action=mouseupdown", New StringContent(json, Encoding.UTF8, "application/json")).ConfigureAwait(False)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("PictureBox_MouseUp: " & ex.Message)
        End Try
    End Sub

    ' ---------------- Frame stream ----------------
    Private Shared Function ReadInt32LE(buffer As Byte(), offset As Integer) As Integer
        ' Little-endian: the bytes 10 27 00 00 (hex) give 0x2710 = 10000.
        Return buffer(offset) Or (CInt(buffer(offset + 1)) << 8) Or (CInt(buffer(offset + 2)) << 16) Or (CInt(buffer(offset + 3)) << 24)
    End Function

    ' A frame header: "A12!", version 1, flags, two spare bytes, then x, y, w, h, payload size
    ' and frame index as little-endian Int32.
    Private Shared Function HeaderLooksSane(header As Byte()) As Boolean
        ' Checks the magic "A12!", version 1, and that width (byte 16), height (20) and payload
        ' size (24) are not negative.
        If header Is Nothing OrElse header.Length < 32 Then Return False
        If header(0) <> AscW("A"c) OrElse header(1) <> AscW("1"c) OrElse header(2) <> AscW("2"c) OrElse header(3) <> AscW("!"c) Then Return False
        If header(4) <> 1 Then Return False
        Return ReadInt32LE(header, 16) >= 0 AndAlso ReadInt32LE(header, 20) >= 0 AndAlso ReadInt32LE(header, 24) >= 0
    End Function

    ' Reads exactly count bytes; False when the stream ends first.
    Private Shared Async Function ReadFullAsync(stream As Stream, buffer As Byte(), offset As Integer, count As Integer, ct As CancellationToken) As Task(Of Boolean)
        While count > 0
            ' One ReadAsync may return fewer bytes than asked; the loop keeps reading until count
            ' reaches 0, or returns False when the stream ends first.
            Dim n = Await stream.ReadAsync(buffer, offset, count, ct).ConfigureAwait(False)
            If n = 0 Then Return False
            offset += n
            count -= n
        End While
        Return True
    End Function

    Private Sub NotifyFrameIndex(index As Integer)
        ' The index is stored before it is sent, so PING_TimerSub repeats the newest
        ' acknowledgement.
        Volatile.Write(recvFrameIndex, index)
        SendBackFrameIndex(index)
    End Sub

    Private Sub SafeAccumulateBytes(count As Integer)
        ' Interlocked.Add, because frame readers add bytes while the bandwidth timer zeroes the
        ' total.
        Interlocked.Add(bytesReceivedInSecond, count)
    End Sub

    ' Text that the other side sends inside the frame stream, "key=value" (e.g. its screen size).
    Private Sub HandleAddBytes(text As String)
        DebugLogger.AppendDebugMessage("HandleAddBytes: " & text)
        ' Only "screen=WxH" is acted on; "screen=1920x1080" gives a remote size of 1920 by 1080,
        ' and any other key is only logged.
        Dim parts = text.Split("="c)
        If parts.Length = 2 AndAlso parts(0) = "screen" Then
            Dim wh = parts(1).Split("x"c)
            If wh.Length = 2 Then remoteScreenSize = New Size(CInt(wh(0)), CInt(wh(1)))
        End If
    End Sub

    Private Sub SessionConnected()
        CONNECT_Button.Text = "Koble fra"
        Cursor = Cursors.Default
    End Sub

    Private Sub StartRunning()
        ' Remove then Add keeps a single ping handler when sessions are started again.
        RemoveHandler PING_timer.Tick, AddressOf PING_TimerSub
        AddHandler PING_timer.Tick, AddressOf PING_TimerSub
        PING_timer.Start()
    End Sub

    Private Sub SessionDisconnected()
        Cursor = Cursors.Default
        bandwidthTimer.Stop()
    End Sub

    Private Sub ShowDisconnectedLayout()
        ' The close message is sent only when the layout was not already disconnected, so that
        ' ending twice does not send it twice.
        If CONNECT_Button.Text <> "Fjernstyr" Then SendReceiverClose()
        CONNECT_Button.Text = "Fjernstyr"
        linkLabel.Enabled = True
        Cursor = Cursors.Default
        EndClientDrag()
        pictureBox.Image = Nothing
        AutoScroll = False
        ' The height is cut to the top of the picture box, which hides the picture area.
        ClientSize = New Size(420, pictureBox.Top)
    End Sub

    Private Sub StopSessionTimers()
        EndClientDrag()
        PING_timer.Stop()
        bandwidthTimer.Stop()
    End Sub

    Private Sub StopClipboardTimer()
        clipboardTimer.Stop()
    End Sub

    Private Sub OnProcessQueueCanceled()
        DebugLogger.AppendDebugMessage("ProcessQueue stopped.")
    End Sub

    Private Sub OnProcessQueueFaulted()
        ConnectionReceiveClosed()
    End Sub

    Private Shared Sub SafeReturnBuffer(buffer As Byte())
        ' Frames are exact-size copies; only arrays the pool can take back are returned.
        If buffer Is Nothing OrElse buffer.Length < 16 OrElse (buffer.Length And (buffer.Length - 1)) <> 0 Then Return
        Try
            System.Buffers.ArrayPool(Of Byte).Shared.Return(buffer)
        Catch
        End Try
    End Sub

    ' Draws one decoded tile into the picture of the other side's screen, shown at its own size so
    ' that a point on pictureBox is the same point on that screen.
    Private Sub SafeUpdatePictureBox(tile As Bitmap, rect As Rectangle, isWebp As Boolean, frameIndex As Integer, Optional done As Action = Nothing)
        If tile Is Nothing Then Return
        If InvokeRequired Then
            ' Re-posted to the UI thread with all arguments, so the canvas and controls are
            ' touched only there.
            BeginInvoke(New Action(Sub() SafeUpdatePictureBox(tile, rect, isWebp, frameIndex, done)))
            Return
        End If
        Try
            If canvasLock Is Nothing Then canvasLock = New Object()
            SyncLock canvasLock
                ' Before the remote size is known, the canvas is sized to the tile's far corner; a
                ' first tile at (0,0) of 1920×1080 gives a 1920×1080 canvas.
                Dim size = If(remoteScreenSize.IsEmpty, New Size(rect.Right, rect.Bottom), remoteScreenSize)
                ' A size change replaces the canvas, so earlier content is dropped and the screen
                ' is rebuilt from the tiles that follow.
                If canvas Is Nothing OrElse canvas.Size <> size Then canvas = New Bitmap(size.Width, size.Height)
                Using g = Graphics.FromImage(canvas)
                    g.DrawImage(tile, rect.X, rect.Y, rect.Width, rect.Height)
                End Using
            End SyncLock
            ' The tile is disposed here, after drawing; callers hand over ownership and must not
            ' use it again.
            tile.Dispose()
            If pictureBox.Image IsNot canvas Then
                pictureBox.SizeMode = PictureBoxSizeMode.Normal
                pictureBox.Image = canvas
                pictureBox.Size = canvas.Size
                AutoScroll = True
                ' The window grows to show the picture but no larger than the working area, and
                ' the height leaves 40 pixels spare.
                ClientSize = New Size(Math.Min(pictureBox.Right, Screen.FromControl(Me).WorkingArea.Width), Math.Min(pictureBox.Bottom, Screen.FromControl(Me).WorkingArea.Height - 40))
            End If
            pictureBox.Invalidate()
            ' The optional callback runs only after a successful draw.
            done?.Invoke()
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SafeUpdatePictureBox: " & ex.Message)
        End Try
    End Sub

    ' ---------------- Drag ghost (the other side's window being dragged) ----------------
    Private ghostForm As Form

    Private Sub StartClientDrag(rect As Rectangle)
        clientDragging = True
        initialDragRect = rect
    End Sub

    Private Sub GhostShowAt(x As Integer, y As Integer, winT As Integer, srcX As Integer, srcY As Integer, hasSrc As Boolean)
        ' The ghost is created once and reused: borderless, topmost, 40% opaque, and kept out of
        ' the taskbar.
        If ghostForm Is Nothing Then ghostForm = New Form With {.FormBorderStyle = FormBorderStyle.None, .ShowInTaskbar = False, .TopMost = True, .Opacity = 0.4, .BackColor = Color.SteelBlue, .StartPosition = FormStartPosition.Manual}
        ' Without a known window rectangle, the ghost takes a placeholder size of 120×80.
        Dim size = If(initialDragRect.IsEmpty, New Size(120, 80), initialDragRect.Size)
        ' Picture-box coordinates are turned into screen coordinates, so the ghost sits over the
        ' matching point of the remote image.
        Dim p = pictureBox.PointToScreen(New System.Drawing.Point(x, y))
        ghostForm.Bounds = New Rectangle(p, size)
        If Not ghostForm.Visible Then ghostForm.Show(Me)
    End Sub

    Private Sub EndGhostFromStream()
        If InvokeRequired Then
            ' Re-posted to the UI thread, because the stream readers call it from background
            ' threads.
            BeginInvoke(New Action(AddressOf EndGhostFromStream))
            Return
        End If
        ghostForm?.Hide()
    End Sub

    Private Sub EndClientDrag()
        clientDragging = False
        forceLocalOnly = False
        EndGhostFromStream()
    End Sub

    ' Ghost moves are dropped for a short while after the button is released.
    Private Async Sub DelayMouseUpFlag()
        ' The flag is up for 200 ms (4 × EarlyFlagResetMs); the drag-end marker is cleared only
        ' after that.
        Volatile.Write(LMB_Up, 1)
        Await Task.Delay(EarlyFlagResetMs * 4)
        Volatile.Write(LMB_Up, 0)
        Volatile.Write(inEndDrag, False)
    End Sub

    Private Sub UninstallMouseHook()
        ' Removes all three handlers, so no more input is queued for the relay once the session
        ' ends.
        RemoveHandler pictureBox.MouseMove, AddressOf PictureBox_MouseMove
        RemoveHandler pictureBox.MouseUp, AddressOf PictureBox_MouseUp
        RemoveHandler pictureBox.MouseWheel, AddressOf PictureBox_MouseWheel
    End Sub

    ' ---------------- Sharing this screen (the side that gets help) ----------------
    Private LMB_Up As Integer
    Private sharingCts As CancellationTokenSource
    Private frameIndexSent As Integer

    ' Starts sharing for the code typed in sessionCODE; a second click stops it.
    Private Sub ALLOW_Button_Click(sender As Object, e As EventArgs)
        ' The button text doubles as the sharing state: while it reads "Stopp deling", a click
        ' stops sharing instead of starting it.
        If ALLOW_Button.Text = "Stopp deling" Then
            StopSharing()
            Return
        End If
        Dim code = sessionCODE.Text.Trim()
        If code = "" Then Return
        ' The screen picker appears only with more than one monitor; a negative choice cancels,
        ' and one screen keeps the capture set up at load.
        If Screen.AllScreens.Length > 1 Then
            ' ShowInTaskbar is given before the window exists: under Mono, the picker's Load changing it
            ' makes a second window that outlives the dialog, and its mouse messages end the app.
            Using picker As New SelectScreen With {.ShowInTaskbar = False}
                picker.ShowDialog(Me)
                If picker.SelectedIndex < 0 Then Return
                InitializeScreenCapture(picker.SelectedIndex)
            End Using
        End If
        ' Session state is set before the loops start: the code, effects turned down, the cancel
        ' flag cleared and the running flag set, so the loops see it all at once.
        UniqueID = code
        TurnDownVisualEffects()
        Interlocked.Exchange(cancelAllTasks, 0)
        Volatile.Write(isRunningIMAGE_SERVER, True)
        sharingCts = New CancellationTokenSource()
        Dim token = sharingCts.Token
        ALLOW_Button.Text = "Stopp deling"
        ' All three loops run on the thread pool; the first two end when sharingCts is cancelled.
        Task.Run(Function() ShareScreenAsync(code, token))
        Task.Run(Function() FetchMouseEventsAsync(code, token))
        Task.Run(Function() FetchClipboardAsync())
        turboTimer.Start()
        ' The file window, from which files are sent to the other side with "Last ned".
        If fileWindow Is Nothing OrElse fileWindow.IsDisposed Then fileWindow = New Explorer()
        ' The file window opens together with sharing; a closed or disposed one is replaced with a
        ' new one.
        fileWindow.Show()
    End Sub

    Private fileWindow As Explorer

    ' Menu and tooltip fades, window contents while dragging and the wallpaper are turned down
    ' while sharing, once a run; the close path puts back what is kept here.
    Private Sub TurnDownVisualEffects()
        ' Static keeps done across calls, so the settings are read and changed only once per
        ' process and the values saved are the user's own.
        Static done As Boolean
        If done Then Return
        done = True
        Try
            ' The mask is saved before anything is changed, so the saved value is the one to put
            ' back.
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Control Panel\Desktop")
                originalMenuSettings = TryCast(key?.GetValue("UserPreferencesMask"), Byte())
            End Using
            visualEffectsManager.SetFadeSlideMenusIntoView(False)
            visualEffectsManager.SetFadeSlideToolTipsAndMenuFade(False, False)
            visualEffectsManager.DisableVisualEffects()
            ' Without user32 (Mono) this query throws, and the dragging setting is left alone.
            isShowWindowContentsWhileDragging = visualEffectsManager.IsShowWindowContentsWhileDraggingEnabled()
            ' The setting is switched off only after its current state has been stored.
            visualEffectsManager.EnableShowWindowContentsWhileDragging(False)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("TurnDownVisualEffects: " & ex.Message)
        End Try
    End Sub

    Private Sub StopSharing()
        ' The token is cancelled before flags are cleared, so the capture and mouse loops stop at
        ' their next check.
        fileWindow?.Close()
        sharingCts?.Cancel()
        Volatile.Write(isRunningIMAGE_SERVER, False)
        Interlocked.Exchange(GlobalVars.isReceiverConnected, 0)
        turboTimer.Stop()
        ' The relay is told that sharing ended, and the button goes back to its start text.
        SendSenderClose()
        ALLOW_Button.Text = "Del skjerm"
    End Sub

    ' Builds one frame as the receiving side reads it: a 32-byte header and the payload.
    Friend Shared Function BuildFrame(flags As Byte, rect As Rectangle, payload As Byte(), index As Integer) As Byte()
        ' The frame is header plus payload; a 100-byte payload gives 132 bytes, with x at offset
        ' 8, y 12, width 16, height 20, size 24 and index 28. Bytes 6 and 7 stay 0.
        Dim frame = New Byte(32 + payload.Length - 1) {}
        Encoding.ASCII.GetBytes("A12!").CopyTo(frame, 0)
        frame(4) = 1
        frame(5) = flags
        Dim fields = {rect.X, rect.Y, rect.Width, rect.Height, payload.Length, index}
        For i = 0 To fields.Length - 1
            ' BitConverter writes in the machine's byte order, which on little-endian hosts
            ' matches what ReadInt32LE reads.
            BitConverter.GetBytes(fields(i)).CopyTo(frame, 8 + i * 4)
        Next
        payload.CopyTo(frame, 32)
        Return frame
    End Function

    ' Captures the selected screen, encodes the part that changed since the last capture as WebP
    ' and posts it to the relay, at most as fast as the other side's bandwidth allows. The relay
    ' answers "1" while a receiver is connected.
    Private Async Function ShareScreenAsync(sessionKey As String, ct As CancellationToken) As Task
        ' The URL is built once per run, with the session key and token fixed for the loop's whole
        ' life.
        Dim url = $"{URL_Config}/Assist_Relay.ashx?action=senderFrame&sessionKey={sessionKey}&token={PK}&email={Uri.EscapeDataString(If(userEmail, ""))}"
        Dim sentSize As Boolean = False
        Dim comparer As New BitmapComparer()
        Dim dirty As Rectangle = Rectangle.Empty
        While Not ct.IsCancellationRequested
            Try
                Using shot = Await TryCaptureValidScreenshotAsync().ConfigureAwait(False)
                    If shot IsNot Nothing Then
                        Dim body As Byte()
                        ' Until the relay confirms a receiver, no comparison is made, and only the
                        ' screen size is sent.
                        Dim changed = If(sentSize, comparer.GetChangedRegionEMGU(shot), Rectangle.Empty)
                        ' The comparer drops changes too thin to report (a caret that moved on), so
                        ' once the screen is quiet the area changed since the last quiet pass goes
                        ' again as it is now.
                        If changed.IsEmpty AndAlso sentSize AndAlso Not dirty.IsEmpty Then
                            ' Example: a 10×10 change at (50,50) was stored as dirty; on a quiet
                            ' pass it is resent as (46,46) 18×18, clipped to the screen, and dirty
                            ' is cleared.
                            changed = Rectangle.Intersect(Rectangle.Inflate(dirty, 4, 4), New Rectangle(0, 0, shot.Width, shot.Height))
                            dirty = Rectangle.Empty
                        ElseIf Not changed.IsEmpty AndAlso changed.Size <> shot.Size Then
                            ' A full-screen change is not added to dirty, because that tile
                            ' already covered everything.
                            dirty = If(dirty.IsEmpty, changed, Rectangle.Union(dirty, changed))
                        End If
                        If changed.IsEmpty Then
                            ' The screen size; with no change, it is what tells this loop that a
                            ' receiver is still connected.
                            body = BuildFrame(1, Rectangle.Empty, Encoding.UTF8.GetBytes($"screen={shot.Width}x{shot.Height}"), 0)
                        Else
                            Dim webp As Byte()
                            Using tile = shot.Clone(changed, shot.PixelFormat)
                                ' Quality 50; the clone is disposed as soon as it is encoded.
                                webp = Await ToWebPAsync(tile, 50).ConfigureAwait(False)
                            End Using
                            ' Flag 2 and a rising index mark an image tile; only tiles wait for
                            ' the bandwidth gate, and size frames go at once.
                            body = BuildFrame(2, changed, webp, Interlocked.Increment(frameIndexSent))
                            Await BandwidthGateAsync(body.Length, receiverBandwidthBps, ct).ConfigureAwait(False)
                        End If
                        Using content As New ByteArrayContent(body)
                            content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")
                            Using response = Await httpClient.PostAsync(url, content, ct).ConfigureAwait(False)
                                Dim answer = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                                Dim connected = response.IsSuccessStatusCode AndAlso answer.StartsWith("1")
                                ' A receiver that (re)connects gets the whole screen first.
                                If connected AndAlso Not sentSize Then comparer.ResetBaseline()
                                sentSize = connected
                                ' The relay's answer decides whether a receiver is connected; a
                                ' failure or any answer not starting with "1" counts as
                                ' disconnected.
                                Interlocked.Exchange(GlobalVars.isReceiverConnected, If(connected, 1, 0))
                                If connected Then CursorSend()
                            End Using
                        End Using
                    End If
                End Using
                ' About 10 passes a second with a receiver, and one a second while waiting for
                ' one.
                Await Task.Delay(If(Volatile.Read(GlobalVars.isReceiverConnected) = 1, 100, 1000), ct).ConfigureAwait(False)
            Catch ex As OperationCanceledException
                Exit While
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("ShareScreenAsync: " & ex.Message)
                ' A change that did not go out is sent with the whole screen next time.
                comparer.ResetBaseline()
                ' Wait() blocks this pool thread for up to a second; cancellation throws inside
                ' it, which the empty Catch swallows, and the While condition then ends the loop.
                Try : Task.Delay(1000, ct).Wait() : Catch : End Try
            End Try
        End While
        ' The comparer is disposed only after the loop has ended.
        comparer.Dispose()
    End Function

    ' Takes the mouse events the other side posted (mousecoord/mouseupdown) and applies them here.
    Private Async Function FetchMouseEventsAsync(sessionKey As String, ct As CancellationToken) As Task
        ' The receiver client has no timeout, so the relay can hold this GET until events come.
        Dim url = $"{URL_Config}/Assist_Mouse.ashx?action=senderFetchMouse&sessionKey={sessionKey}&token={PK}"
        While Not ct.IsCancellationRequested
            Try
                Dim json = Await httpClientReceiver.GetStringAsync(url).ConfigureAwait(False)
                If Not String.IsNullOrWhiteSpace(json) Then
                    Using doc = JsonDocument.Parse(json)
                        ' The answer must be a JSON array; each element is applied in order.
                        For Each ev In doc.RootElement.EnumerateArray()
                            ApplyMouseEvent(ev)
                        Next
                    End Using
                Else
                    ' An empty answer waits 30 ms before polling again, so an immediately
                    ' returning relay is not polled in a tight loop.
                    Await Task.Delay(30, ct).ConfigureAwait(False)
                End If
            Catch ex As OperationCanceledException
                Exit While
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("FetchMouseEventsAsync: " & ex.Message)
                Try : Task.Delay(1000, ct).Wait() : Catch : End Try
            End Try
        End While
    End Function

    <DllImport("user32.dll")> Private Shared Sub mouse_event(dwFlags As Integer, dx As Integer, dy As Integer, dwData As Integer, dwExtraInfo As IntPtr) : End Sub

    Private Sub ApplyMouseEvent(ev As JsonElement)
        ' Coordinates are relative to the shared screen, so its origin is added; on a second
        ' monitor at x 1920, an event at x 10 lands at 1930.
        Dim bounds = SelectedScreenBounds()
        Dim x = ev.GetProperty("X").GetInt32(), y = ev.GetProperty("Y").GetInt32()
        Cursor.Position = New System.Drawing.Point(bounds.X + x, bounds.Y + y)
        Dim md As JsonElement, btn As JsonElement, mw As JsonElement
        Dim flags = 0, data = 0
        ' BTN 2 maps to the right button and any other value to the left; MD 1 means press. These
        ' are the standard mouse_event flags 0x2/0x4 (left) and 0x8/0x10 (right).
        If ev.TryGetProperty("MD", md) AndAlso ev.TryGetProperty("BTN", btn) Then
            Dim down = md.GetInt32() = 1
            flags = If(btn.GetInt32() = 2, If(down, &H8, &H10), If(down, &H2, &H4))
        ElseIf ev.TryGetProperty("MW", mw) AndAlso mw.GetInt32() <> 0 Then
            flags = &H800
            data = mw.GetInt32()
        End If
        ' A plain move has no flags; the cursor was already placed above, so there is nothing more
        ' to send.
        If flags = 0 Then Return
        Try
            mouse_event(flags, 0, 0, data, IntPtr.Zero)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' Only a missing user32 library or entry point is caught here, and the same event then
            ' goes through X11.
            FakeButtonOnX11(flags, data)
        End Try
    End Sub

    <DllImport("libX11.so.6")> Private Shared Function XOpenDisplay(name As IntPtr) As IntPtr : End Function
    <DllImport("libX11.so.6")> Private Shared Function XFlush(display As IntPtr) As Integer : End Function
    <DllImport("libXtst.so.6")> Private Shared Function XTestFakeButtonEvent(display As IntPtr, button As UInteger, isPress As Integer, delay As ULong) As Integer : End Function
    Private Shared x11Display As IntPtr

    ' Where user32 is missing (Mono on X11), the same button event goes through the XTest extension.
    Private Shared Sub FakeButtonOnX11(flags As Integer, wheelDelta As Integer)
        Try
            ' The display connection is opened once and kept in a shared field for later calls.
            If x11Display = IntPtr.Zero Then x11Display = XOpenDisplay(IntPtr.Zero)
            Select Case flags
                ' X11 numbers the left button 1 and the right button 3; isPress is 1 for a press
                ' and 0 for a release.
                Case &H2, &H4 : XTestFakeButtonEvent(x11Display, 1, If(flags = &H2, 1, 0), 0)
                Case &H8, &H10 : XTestFakeButtonEvent(x11Display, 3, If(flags = &H8, 1, 0), 0)
                Case &H800
                    ' Buttons 4 and 5 are wheel up and down; each wheel event is one press and
                    ' release whatever the delta's size.
                    Dim button = If(wheelDelta > 0, 4UI, 5UI)
                    XTestFakeButtonEvent(x11Display, button, 1, 0)
                    XTestFakeButtonEvent(x11Display, button, 0, 0)
            End Select
            ' Flush sends the faked events to the server now instead of leaving them buffered.
            XFlush(x11Display)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"Mouse button event {flags} cannot be sent on this system: {ex.Message}")
        End Try
    End Sub

    ' ---------------- Cursor ----------------
    ' Where user32 is missing (Mono on X11) the cursor comes from the XFixes extension: its
    ' serial stands for the handle, and its image and hotspot are kept for the calls below.
    <DllImport("libXfixes.so.3")> Private Shared Function XFixesGetCursorImage(display As IntPtr) As IntPtr : End Function
    <DllImport("libX11.so.6")> Private Shared Function XFree(data As IntPtr) As Integer : End Function
    Private Shared x11Cursor As Bitmap
    Private Shared x11Hotspot As System.Drawing.Point

    Private Shared Function GetCursorInfo(ByRef pci As CURSORINFO) As Boolean
        Try
            ' On Windows the native call gives the answer directly; the X11 path below runs only
            ' when user32 cannot be loaded.
            Return GetCursorInfoNative(pci)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
        End Try
        If x11Display = IntPtr.Zero Then x11Display = XOpenDisplay(IntPtr.Zero)
        Dim image = XFixesGetCursorImage(x11Display)
        If image = IntPtr.Zero Then Return False
        Try
            ' Width and height are read as 16-bit values at offsets 4 and 6, and the hotspot at 8
            ' and 10, of the XFixes cursor image.
            Dim width = Marshal.ReadInt16(image, 4), height = Marshal.ReadInt16(image, 6)
            x11Hotspot = New System.Drawing.Point(Marshal.ReadInt16(image, 8), Marshal.ReadInt16(image, 10))
            ' Each pixel sits in one unsigned long, so the stride is IntPtr.Size bytes; only the
            ' low 32 bits, the ARGB value, are read.
            Dim pixels = Marshal.ReadIntPtr(image, 24)
            Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
            For i = 0 To width * height - 1
                ' One pixel per unsigned long, ARGB in its low 32 bits.
                bmp.SetPixel(i Mod width, i \ width, Color.FromArgb(Marshal.ReadInt32(pixels, i * IntPtr.Size)))
            Next
            x11Cursor = bmp
            ' The cursor serial at offset 16 stands in for the handle, so a changed serial looks
            ' like a new cursor to callers.
            pci.hCursor = New IntPtr(Marshal.ReadInt64(image, 16))
            pci.flags = 1
            Return True
        Finally
            ' XFree runs in Finally, so the X server's image memory is released even when building
            ' the bitmap fails.
            XFree(image)
        End Try
    End Function

    Private Shared Function GetIconInfo(hIcon As IntPtr, ByRef info As ICONINFO) As Boolean
        Try
            Return GetIconInfoNative(hIcon, info)
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            ' The hotspot comes from the last XFixes read; True only when a cursor image is
            ' cached.
            info.xHotspot = x11Hotspot.X
            info.yHotspot = x11Hotspot.Y
            Return x11Cursor IsNot Nothing
        End Try
    End Function

    Private Shared Function GetCursorBitmap(hCursor As IntPtr) As Bitmap
        Try
            If hCursor = IntPtr.Zero Then Return Nothing
            ' A clone is returned, so the caller may dispose it without losing the cached X11
            ' image.
            If x11Cursor IsNot Nothing Then Return CType(x11Cursor.Clone(), Bitmap)
            Using cursorIcon = Icon.FromHandle(hCursor)
                Return cursorIcon.ToBitmap()
            End Using
        Catch ex As Exception
            ' Any failure, including a handle that is not an icon, yields Nothing rather than an
            ' exception.
            Return Nothing
        End Try
    End Function

    Private Shared Function AreBitmapsEqual(a As Bitmap, b As Bitmap) As Boolean
        ' Different sizes are unequal at once; otherwise every pixel is compared, which costs
        ' width × height GetPixel calls per bitmap.
        If a.Size <> b.Size Then Return False
        For y = 0 To a.Height - 1
            For x = 0 To a.Width - 1
                If a.GetPixel(x, y) <> b.GetPixel(x, y) Then Return False
            Next
        Next
        Return True
    End Function

    Private Async Function SendImageCursorAsync(imageBytes As Byte(), url As String, sessionKey As String, info As String) As Task
        Using content As New ByteArrayContent(imageBytes)
            content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("image/png")
            ' The info text is escaped, because it goes in the query string next to the session
            ' key and token.
            Await HttpClientMouse.PostAsync($"{url}?action=cursor&sessionKey={sessionKey}&token={PK}&info={Uri.EscapeDataString(info)}", content).ConfigureAwait(False)
        End Using
    End Function

    ' ---------------- Shared clipboard: handing a change on, setting what arrives ----------------
    Private Enum ClipboardFormat
        Text
        Html
    End Enum

    ' A local change goes to the other side of the running session: from the controlling side
    ' under its session key, from the sharing side to the receiver.
    Private Sub HandleClipboardChange()
        ' The sharing side always sends to the receiver; the controlling side sends only when it
        ' has a session key.
        Dim toReceiver = Volatile.Read(isRunningIMAGE_SERVER)
        If Not toReceiver AndAlso String.IsNullOrEmpty(sessionKeyValue) Then Return
        CheckReceiverClipboardForChanges(CancellationToken.None, toReceiver)
    End Sub

    Private Sub setClipboard(text As String, copy As Boolean, format As ClipboardFormat, source As String)
        ' Raised before writing, so CheckClipboardForChanges skips its pass while this write is
        ' going on.
        Volatile.Write(inRemoteClipboardSet, 1)
        Try
            ' Plain text is set as the string itself: under Mono, text set in a DataObject makes this
            ' process read a later copy of a program that answers every format (xclip) as serialized
            ' data, and the read fails.
            Dim data As Object = text
            If format = ClipboardFormat.Html Then
                Dim htmlData As New DataObject()
                htmlData.SetData(DataFormats.Html, text)
                Dim fragment = ExtractHtmlFragment(text)
                ' Alongside the HTML, the fragment with all tags removed is set as Unicode text,
                ' so programs that paste only plain text still get words.
                If Not String.IsNullOrEmpty(fragment) Then htmlData.SetData(DataFormats.UnicodeText, System.Text.RegularExpressions.Regex.Replace(fragment, "<[^>]+>", ""))
                data = htmlData
            End If
            RetryClipboardRead(Function()
                                   ' The lambda returns True only so that it fits the generic
                                   ' retry helper; a set that keeps failing is only logged.
                                   Clipboard.SetDataObject(data, copy)
                                   Return True
                               End Function, 3, 20)
            ' Zeroing the stored sequence forces the next tick to rehash rather than skip on a
            ' matching number.
            previousClipboardSeq = 0
            DebugLogger.AppendDebugMessage($"setClipboard ({format}) from {source}")
        Finally
            ' Finally lowers the flag even if setting the clipboard threw, so the change check is
            ' never left off.
            Volatile.Write(inRemoteClipboardSet, 0)
        End Try
    End Sub

    ' Sets what the other side sent, on the UI thread, so that the loop neither reads it while it
    ' is written nor hands it back as a local change.
    Private Sub SetClipboardFromOtherSide(setContent As Action)
        ' Invoke waits until the UI thread has run the setter, so the clipboard is written on the
        ' thread that owns it.
        Invoke(Sub()
                   Volatile.Write(inRemoteClipboardSet, 1)
                   Try
                       setContent()
                       ' Set only after setContent succeeds; the next full pass then takes the new
                       ' hashes without sending them back.
                       ignoreClipboardChange = True
                   Finally
                       Volatile.Write(inRemoteClipboardSet, 0)
                   End Try
               End Sub)
    End Sub

    Private Async Function SetClipboardImageFromBytesAsync(imageBytes As Byte(), mime As String) As Task
        Try
            Dim bmp As Bitmap
            If mime = "image/webp" Then
                ' WebP bytes are decoded by the WebP helper; every other type goes through
                ' Image.FromStream.
                bmp = Await FromWebPAsync(imageBytes).ConfigureAwait(False)
            Else
                Using ms As New MemoryStream(imageBytes)
                    ' New Bitmap makes a copy while the stream is still open, because an image
                    ' from FromStream needs its stream for as long as it lives.
                    bmp = New Bitmap(Image.FromStream(ms))
                End Using
            End If
            If bmp Is Nothing Then Return
            SetClipboardFromOtherSide(Sub() Clipboard.SetImage(bmp))
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SetClipboardImageFromBytesAsync: " & ex.Message)
        End Try
    End Function

    ' True when the text holds a web address, so that the HTML form of it is the one to paste.
    Private Shared Function HTMLTextFromWebsites(text As String) As Boolean
        Return text IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(text, "https?://", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ' Decodes cached CF_HTML bytes, without a byte-order mark or trailing NULs.
    Private Shared Function MapCachedHtmlBytesToStringRelaxed(bytes As Byte(), enc As Encoding) As String
        If bytes Is Nothing Then Return ""
        ' Removes a leading byte-order mark and trailing NULs left by the fixed-size clipboard
        ' buffer.
        Return enc.GetString(bytes).TrimStart(ChrW(&HFEFF)).TrimEnd(ChrW(0))
    End Function

    <DllImport("user32.dll")> Private Shared Function GetClipboardOwner() As IntPtr : End Function
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)> Private Shared Function GetWindowText(hWnd As IntPtr, text As StringBuilder, count As Integer) As Integer : End Function

    Private Shared Function WindowTitle(hWnd As IntPtr) As String
        Try
            Dim sb As New StringBuilder(256)
            ' Titles longer than 255 characters are cut; a zero handle or any failure gives "".
            If hWnd <> IntPtr.Zero AndAlso GetWindowText(hWnd, sb, sb.Capacity) > 0 Then Return sb.ToString()
        Catch
        End Try
        Return ""
    End Function

    Private ReadOnly Property getLastOpenApplicationTitle As String
        Get
            Try
                ' The cached title wins; only an empty cache falls back to the foreground window's
                ' title.
                If lastOpenAppTitle = "" Then Return WindowTitle(GetForegroundWindow())
            Catch
            End Try
            Return lastOpenAppTitle
        End Get
    End Property

    Private ReadOnly Property getClipboardApplicationTitle As String
        Get
            Try
                ' The clipboard owner's window title; "" when there is no owner or the call fails.
                Return WindowTitle(GetClipboardOwner())
            Catch
                Return ""
            End Try
        End Get
    End Property

    Private Function ClipboardRetryGetDataObject(retries As Integer, delayMs As Integer) As IDataObject
        Return RetryClipboardRead(Function() Clipboard.GetDataObject(), retries, delayMs)
    End Function

    Private Function GetBytesFromData(o As Object) As Byte()
        Return TryCastToBytes(o)
    End Function

    ' The MIME type that the leading bytes show, or Nothing.
    Private Shared Function SniffImageMime(b As Byte()) As String
        If b Is Nothing OrElse b.Length < 12 Then Return Nothing
        ' Known file signatures, checked in order: PNG, JPEG, GIF, BMP, then TIFF in both byte
        ' orders. At least 12 bytes are needed because the WebP test reads bytes 8 to 11.
        If b(0) = &H89 AndAlso b(1) = &H50 AndAlso b(2) = &H4E AndAlso b(3) = &H47 Then Return "image/png"
        If b(0) = &HFF AndAlso b(1) = &HD8 Then Return "image/jpeg"
        If b(0) = &H47 AndAlso b(1) = &H49 AndAlso b(2) = &H46 Then Return "image/gif"
        If b(0) = &H42 AndAlso b(1) = &H4D Then Return "image/bmp"
        If (b(0) = &H49 AndAlso b(1) = &H49 AndAlso b(2) = &H2A) OrElse (b(0) = &H4D AndAlso b(1) = &H4D AndAlso b(3) = &H2A) Then Return "image/tiff"
        ' WebP is a RIFF container with "WEBP" at offset 8.
        If Encoding.ASCII.GetString(b, 0, 4) = "RIFF" AndAlso Encoding.ASCII.GetString(b, 8, 4) = "WEBP" Then Return "image/webp"
        Return Nothing
    End Function

    Private Shared Function SniffImageFormat(b As Byte()) As String
        ' Never Nothing, so the result can go straight into a log line.
        Return If(SniffImageMime(b), "unknown")
    End Function

    ' The first <img src="data:image/...;base64,..."> in the HTML, as (mime, base64).
    Private Shared Function TryExtractFirstHtmlDataUri(html As String) As Tuple(Of String, String)
        ' Only the first data URI is taken; whitespace inside the base64 is removed so the text
        ' can be decoded.
        Dim m = System.Text.RegularExpressions.Regex.Match(html, "data:(image/[a-z+.-]+);base64,([A-Za-z0-9+/=\s]+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Not m.Success Then Return Nothing
        Return Tuple.Create(m.Groups(1).Value, System.Text.RegularExpressions.Regex.Replace(m.Groups(2).Value, "\s", ""))
    End Function

    Private Shared Function KnownCfName(fmt As UInteger) As String
        ' The standard numeric clipboard format ids; any other id, including registered formats,
        ' gives Nothing.
        Select Case fmt
            Case 1 : Return "CF_TEXT"
            Case 2 : Return "CF_BITMAP"
            Case 8 : Return "CF_DIB"
            Case 13 : Return "CF_UNICODETEXT"
            Case 14 : Return "CF_ENHMETAFILE"
            Case 15 : Return "CF_HDROP"
            Case 17 : Return "CF_DIBV5"
            Case Else : Return Nothing
        End Select
    End Function

    Private Function DumpDir() As String
        ' CreateDirectory does nothing when the folder already exists, so this is safe to call
        ' before every save.
        Dim d = Path.Combine(Path.GetTempPath(), "WelleniaAssistClipboard")
        Directory.CreateDirectory(d)
        Return d
    End Function

    Private Sub SaveBytes(raw As Byte(), name As String, ext As String)
        Dim p = Path.Combine(DumpDir(), name & "." & ext)
        ' A file with the same name is overwritten.
        File.WriteAllBytes(p, raw)
        DebugLogger.AppendDebugMessage("Saved: " & p)
    End Sub

    ' The BITMAPINFOHEADER fields of a DIB, for the log.
    Private Shared Function InspectDibHeader(raw As Byte(), offset As Integer, fileHeaderSize As Integer) As String
        ' Reads biSize, width, height and bit count at offsets 0, 4, 8 and 14 after the given
        ' offset; fewer than 16 bytes there gives a short note.
        If raw Is Nothing OrElse raw.Length < offset + 16 Then Return "DIB too short"
        Return $"biSize={BitConverter.ToInt32(raw, offset)} w={BitConverter.ToInt32(raw, offset + 4)} h={BitConverter.ToInt32(raw, offset + 8)} bpp={BitConverter.ToInt16(raw, offset + 14)}"
    End Function

    ' Writes the DIB with a BITMAPFILEHEADER in front, so that it opens as a .bmp file.
    Private Sub SaveDibAsBmp(raw As Byte(), name As String)
        ' A 14-byte file header goes in front of the DIB: "BM", then the total size at offset 2,
        ' and bytes 6 to 9 stay 0.
        Dim bmp = New Byte(14 + raw.Length - 1) {}
        bmp(0) = &H42 : bmp(1) = &H4D
        BitConverter.GetBytes(bmp.Length).CopyTo(bmp, 2)
        Dim headerSize = BitConverter.ToInt32(raw, 0), bpp = BitConverter.ToInt16(raw, 14), used = BitConverter.ToInt32(raw, 32)
        ' The pixel offset skips the header and palette: with no colour count given, 8 bits per
        ' pixel means 256 entries, so 14 + 40 + 1024 = 1078; 24 bits per pixel has no palette, so
        ' 54.
        Dim colors = If(used > 0, used, If(bpp <= 8, 1 << bpp, 0))
        BitConverter.GetBytes(14 + headerSize + colors * 4).CopyTo(bmp, 10)
        raw.CopyTo(bmp, 14)
        SaveBytes(bmp, name, "bmp")
    End Sub

    Private Sub DumpFormat_EMF(label As String, stamp As String)
        ' Eight tries, 25 ms apart, because another program may hold the clipboard.
        Dim data = ClipboardRetryGetDataObject(8, 25)
        DebugLogger.AppendDebugMessage($"[{label}] CF_ENHMETAFILE: {If(data IsNot Nothing AndAlso data.GetDataPresent(DataFormats.EnhancedMetafile, False), "present", "not present")}")
    End Sub

    Private Sub DumpFormat_HTML(label As String, stamp As String)
        If Not Clipboard.ContainsText(TextDataFormat.Html) Then
            DebugLogger.AppendDebugMessage($"[{label}] CF_HTML: not present")
            Return
        End If
        ' The CF_HTML text is logged by length and saved to the dump folder with the given stamp
        ' in its name.
        Dim html = Clipboard.GetText(TextDataFormat.Html)
        DebugLogger.AppendDebugMessage($"[{label}] CF_HTML chars={html.Length} | CF_HTML header={LooksLikeCfHtml(html)}")
        SaveBytes(Encoding.UTF8.GetBytes(html), $"clip_html_{stamp}", "html")
    End Sub

    Private Sub DumpFormat_Text(label As String)
        DebugLogger.AppendDebugMessage($"[{label}] CF_UNICODETEXT chars={If(Clipboard.ContainsText(), Clipboard.GetText().Length, 0)}")
    End Sub

    Private Sub DumpFormat_Files(label As String)
        ' An empty sequence is used when there are no files, so the log line always has a list.
        Dim files = If(Clipboard.ContainsFileDropList(), Clipboard.GetFileDropList().Cast(Of String)(), Enumerable.Empty(Of String)())
        DebugLogger.AppendDebugMessage($"[{label}] CF_HDROP: {String.Join(", ", files)}")
    End Sub

    ' ---------------- Sending the clipboard and files ----------------
    Private Async Function PostToRelayAsync(url As String, content As HttpContent) As Task(Of Boolean)
        Try
            ' Using disposes the content whatever the outcome, so file streams passed in are
            ' always closed.
            Using content
                Using response = Await httpClient.PostAsync(url, content).ConfigureAwait(False)
                    If Not response.IsSuccessStatusCode Then DebugLogger.AppendDebugMessage($"Post {url}: {response.StatusCode}")
                    ' Only the status code counts; the answer body is not read.
                    Return response.IsSuccessStatusCode
                End Using
            End Using
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"Post {url}: {ex.Message}")
            Return False
        End Try
    End Function

    Private Function ClipboardUrl(action As String, sessionKey As String, toReceiver As Boolean) As String
        ' The sharing side adds "Receiver" to the action: "fileCount" becomes "fileCountReceiver".
        Return $"{URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action={action}{If(toReceiver, "Receiver", "")}&token={PK}"
    End Function

    Private Function SendClipboardTextAsync(payload As String, url As String, sessionKey As String, isJson As Boolean) As Task(Of Boolean)
        ' JSON or plain text is chosen by the isJson flag; the session key parameter does not
        ' change the post.
        Return PostToRelayAsync(url, New StringContent(payload, Encoding.UTF8, If(isJson, "application/json", "text/plain")))
    End Function

    Private Function SendClipboardImageAsync(imageBytes As Byte(), url As String, mime As String) As Task(Of Boolean)
        Dim content As New ByteArrayContent(imageBytes)
        content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue(mime)
        Return PostToRelayAsync(url, content)
    End Function

    Private Function SendTotalFileCountAsync(sessionKey As String, totalFiles As Integer, totalFileSize As Long, token As CancellationToken, toReceiver As Boolean) As Task(Of Boolean)
        ' Sends the number of files and their total bytes before the uploads, so the other side
        ' can size its progress bar.
        Return PostToRelayAsync(ClipboardUrl("fileCount", sessionKey, toReceiver) & $"&totalFiles={totalFiles}&totalFileSize={totalFileSize}", New StringContent(""))
    End Function

    Private Function SendAllFilesCompletedAsync(sessionKey As String, token As CancellationToken, toReceiver As Boolean) As Task(Of Boolean)
        Return PostToRelayAsync(ClipboardUrl("filesCompleted", sessionKey, toReceiver), New StringContent(""))
    End Function

    Private Async Function UploadFileAsync(filePath As String, sessionKey As String, token As CancellationToken, toReceiver As Boolean) As Task
        ' A missing file or a cancelled token is skipped without any request being made.
        If token.IsCancellationRequested OrElse Not File.Exists(filePath) Then Return
        Dim fi As New FileInfo(filePath)
        ' Only the file's own name is sent, with its creation and change times in round-trip "o"
        ' form.
        Dim url = ClipboardUrl("fileUpload", sessionKey, toReceiver) & $"&fileName={Uri.EscapeDataString(fi.Name)}&createdDate={Uri.EscapeDataString(fi.CreationTime.ToString("o"))}&modifiedDate={Uri.EscapeDataString(fi.LastWriteTime.ToString("o"))}"
        ' FileShare.ReadWrite lets files that other programs have open still be read;
        ' PostToRelayAsync disposes the stream along with the content.
        Dim content As New StreamContent(New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
        content.Headers.ContentType = New System.Net.Http.Headers.MediaTypeHeaderValue("application/octet-stream")
        Await PostToRelayAsync(url, content).ConfigureAwait(False)
    End Function

    Private Async Function UploadDirectoryFilesAsync(directoryPath As String, sessionKey As String, token As CancellationToken, toReceiver As Boolean) As Task
        ' Every file in every subfolder is uploaded one at a time; each name is sent without its
        ' folder path.
        For Each f In Directory.GetFiles(directoryPath, "*", SearchOption.AllDirectories)
            ' The token is checked between files, so cancelling stops before the next upload and
            ' not in the middle of one.
            If token.IsCancellationRequested Then Return
            Await UploadFileAsync(f, sessionKey, token, toReceiver).ConfigureAwait(False)
        Next
    End Function

    ' ---------------- Receiving files ----------------
    Private Shared Function GetClipboardSessionDir(sessionKey As String) As String
        ' One temporary folder for each session key; it is created when missing.
        Dim dir = Path.Combine(Path.GetTempPath(), "Wellenia Assist", sessionKey)
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ' Renames the finished .part file to its name, replacing an older file of that name.
    Private Shared Function CommitTempFile(partPath As String, finalPath As String) As Boolean
        Try
            If String.IsNullOrEmpty(partPath) OrElse Not File.Exists(partPath) Then Return False
            ' An existing file of that name is deleted first, because File.Move does not
            ' overwrite.
            If File.Exists(finalPath) Then File.Delete(finalPath)
            File.Move(partPath, finalPath)
            Return True
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("CommitTempFile: " & ex.Message)
            Return False
        End Try
    End Function

    Private Sub CopyFilesToClipboard(files As List(Of String))
        Dim list As New StringCollection()
        list.AddRange(files.ToArray())
        ' The copy list is built before the UI-thread setter runs, so the setter only places it on
        ' the clipboard.
        SetClipboardFromOtherSide(Sub() Clipboard.SetFileDropList(list))
    End Sub

    Private Sub SimulateCtrlV()
        Try
            ' Ctrl+V is sent on the UI thread, and SendWait waits until the keys are processed.
            Invoke(Sub() SendKeys.SendWait("^v"))
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SimulateCtrlV: " & ex.Message)
        End Try
    End Sub

    ' Tells the relay to drop the rest of the files of this transfer.
    Private Sub CancelClipBoardFilesFromSSE(sessionKey As String)
        ' The post is not awaited, so the caller goes on at once and a failure is only logged.
        PostToRelayAsync($"{URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=cancelFiles&token={PK}", New StringContent(""))
    End Sub

    ' The Download window's cancel: the rest of the incoming files are dropped.
    Friend Sub CancelFileCopying()
        ' Volatile, because the Download window sets it on the UI thread while the receive loop
        ' reads it elsewhere.
        Volatile.Write(isFileCopyingCancelled, True)
    End Sub

    Private Sub SetReceiverProgressMaximum(maxValue As Integer)
        ' The null-conditional call does nothing when no Download window exists yet.
        downloadForm?.SetProgressBarMaximum(maxValue)
    End Sub

    Private Sub UpdateReceiverProgress(value As Integer)
        downloadForm?.UpdateProgressBar(value)
    End Sub

    ' While files arrive, the window is covered so that no click lands in it, and the Download
    ' window shows the progress.
    Private Sub BeginBlueBorderInvoker(totalFiles As Integer, sizeText As String)
        ' The overlay covers the form's bounds at this moment; a closed or disposed overlay or
        ' Download window is replaced with a new one.
        If mouseOverlayForm Is Nothing OrElse mouseOverlayForm.IsDisposed Then mouseOverlayForm = New TransparentOverlay(Me)
        mouseOverlayForm.Bounds = Bounds
        mouseOverlayForm.Show(Me)
        If downloadForm Is Nothing OrElse downloadForm.IsDisposed Then downloadForm = New Download(Me)
        downloadForm.Show(Me)
        downloadForm.UpdateProgressInfo($"{totalFiles} filer ({sizeText})")
    End Sub

    Private Sub ShowReceiverFileSizeUnderBorderInvoker(files As String, totalFiles As String)
        downloadForm?.UpdateProgressInfo($"Sender fil {files} av {totalFiles}")
    End Sub

    Private Sub ReceiverFileSizeUnderBorderInvoker()
        downloadForm?.UpdateProgressInfo("Mottar filer")
    End Sub

    Private Sub ShowReceiverFileCountUnderBorder(count As Integer, total As Integer)
        downloadForm?.UpdateProgressInfo($"Mottatt {count} av {total} filer")
    End Sub

    Private Sub ReceiverSideExpectedFilesCompleted(total As Integer)
        downloadForm?.UpdateProgressInfo($"Alle {total} filer er mottatt")
    End Sub

    Private Sub ResetReceiverClipboardUI()
        ' Clears the local progress bar and note, then hides the Download label and the overlay,
        ' so the form takes clicks again.
        ProgressBar1.Value = 0
        lblInfo.Text = ""
        downloadForm?.HideProgressLabel()
        mouseOverlayForm?.Hide()
    End Sub

    Private Sub ReceiverSideExpectedFilesReceivedCancelled()
        ' A cancelled transfer resets the same UI as a finished one.
        ResetReceiverClipboardUI()
    End Sub

    Private Sub DeleteKeyEventToFileAsync()
        ' This app writes no key events to a file, so there is nothing to delete.
    End Sub

    ' Marks for the service that the clipboard stream of a session ended and must be started again.
    Private NotInheritable Class WriteRestartFlag
        ''' <summary>
        ''' Writes one line, "key|source|time", to a fixed file in the shared application data
        ''' folder, replacing any earlier flag.
        ''' </summary>
        Public Shared Sub Save(sessionKey As String, source As String)
            Try
                Dim dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Wellenia Assist")
                Directory.CreateDirectory(dir)
                File.WriteAllText(Path.Combine(dir, "restart.flag"), $"{sessionKey}|{source}|{DateTime.UtcNow:o}")
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("WriteRestartFlag: " & ex.Message)
            End Try
        End Sub
    End Class

    ' ---------------- Password check against the relay ----------------
    Private Async Function VerifyPass(serverUrl As String, sessionKey As String, encryptedPassword As String, caller As String) As Task(Of Boolean)
        Try
            ' The encrypted password goes in the body, so it is not part of the query string.
            Dim url = $"{serverUrl}?action=verifyPassword&sessionKey={sessionKey}&token={PK}"
            Using response = Await httpClient.PostAsync(url, New StringContent(encryptedPassword, Encoding.UTF8, "text/plain"))
                ' Only the status code decides the result; any failure to reach the server counts
                ' as a wrong password.
                Return response.IsSuccessStatusCode
            End Using
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"VerifyPass ({caller}): {ex.Message}")
            Return False
        End Try
    End Function
    ' ---------------- Clipboard image copies ----------------
    ' A copy of the clipboard image that outlives the clipboard's own object.
    Private Shared Function BuildPngImage(img As Image) As Image
        ' New Bitmap copies the pixels, so the result lives on after the clipboard's image is
        ' disposed.
        Return New Bitmap(img)
    End Function

    ' The clipboard image as a plain 24-bit bitmap.
    Private Shared Function BuildBmpImage(img As Image) As Bitmap
        ' Drawn onto a 24-bit surface, so any alpha channel is flattened away.
        Dim bmp As New Bitmap(img.Width, img.Height, Imaging.PixelFormat.Format24bppRgb)
        Using g = Graphics.FromImage(bmp)
            g.DrawImage(img, 0, 0, img.Width, img.Height)
        End Using
        Return bmp
    End Function

    Private Shared Function ImageToPngBytes(img As Image) As Byte()
        ' Nothing in gives Nothing out; otherwise the image's PNG encoding is returned.
        If img Is Nothing Then Return Nothing
        Using ms As New MemoryStream()
            img.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function
End Class
