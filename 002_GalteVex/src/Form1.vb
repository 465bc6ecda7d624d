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
    Friend Const EarlyFlagResetMs As Integer = 50
    Private _accessToken As String = ""
    Private securityTokenReceiver As String = ""
    Private sGUID As String = ""
    Private uniqueIDtemp As String
    Private msgNoConnection As String = "Får ikke kontakt med Wellenia Assist-serveren. Sjekk nettverkstilkoblingen."
    Private httpClient As New HttpClient()
    Private HttpClientMouse As New HttpClient()
    Private httpClientReceiver As New HttpClient() With {.Timeout = Timeout.InfiniteTimeSpan}
    Private httpClientWithInfiniteTimeout2 As New HttpClient() With {.Timeout = Timeout.InfiniteTimeSpan}
    Private receiveThread As Thread
    Private cursorReceiveThread As Thread
    Private clipboardReceiveTask As Task
    Private ctsQueueProcessing As CancellationTokenSource
    Private updateQueue As New System.Collections.Concurrent.BlockingCollection(Of Tuple(Of Byte(), Rectangle, Boolean))()
    Private mouseEventQueue As New System.Collections.Concurrent.ConcurrentQueue(Of (x As Integer, y As Integer, d As Integer))()
    Private cancelAllTasks As Integer
    Private doStartRunning As Integer
    Private sConnectOK As Integer
    Private giveControl As Integer
    Private imageCounter As Integer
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
    Private inCheckUinqueID As Boolean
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
    Private originalMenuSettings As Byte()
    Private isShowWindowContenDragging As Boolean
    Private ignoreClipboardChange As Boolean
    Private script_old_clipboard As String
    Private lastOpenAppTitle As String = ""
    ' Lower-case parts of window titles whose clipboard content is not kept for reuse.
    Private appExclusionListLower As New List(Of String)
    Private downloadForm As Download
    Private mouseOverlayForm As TransparentOverlay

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
            If screenIndex < 0 OrElse screenIndex >= Screen.AllScreens.Length Then screenIndex = 0
            Volatile.Write(GlobalVars.selectedScreenIndex, screenIndex)
            Dim bounds = Screen.AllScreens(screenIndex).Bounds
            Volatile.Write(screenWidth, bounds.Width)
            Volatile.Write(screenHeight, bounds.Height)
            Dim hw = Volatile.Read(ScreenCaptureHelper.neverChangeHW) = 0 AndAlso ScreenCapture.InitializeDirectX(bounds.Width, bounds.Height)
            ScreenCaptureHelper.SetHWAcceleration(If(hw, "1", "0"), bounds.Width, bounds.Height)
            Volatile.Write(ScreenCaptureHelper._initializedMain, 1)
        Catch ex As Exception
            Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
            DebugLogger.AppendDebugMessage("InitializeScreenCapture: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' One image of the selected screen: from DirectX duplication while hardware capture is on,
    ''' else (or when no duplicated frame comes) copied from the screen with GDI. Nothing on failure.
    ''' </summary>
    Private Function ScreenCaptureWithBitBltMain() As Task(Of Bitmap)
        Return Task.Run(Function() As Bitmap
                            Try
                                If ScreenCaptureHelper.GetHWAcceleration() = "1" Then
                                    Dim frame = ScreenCapture.CaptureFrame()
                                    If frame IsNot Nothing Then Return frame
                                End If
                                Dim index = Volatile.Read(GlobalVars.selectedScreenIndex)
                                If index < 0 OrElse index >= Screen.AllScreens.Length Then index = 0
                                Dim bounds = Screen.AllScreens(index).Bounds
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
    Private previousClipboardSeq As UInteger ' Global variable to store last sequence

    Public Const SM_XVIRTUALSCREEN As Integer = 76
    Private Const WM_SYSKEYDOWN As Integer = 260
    Private Const WM_MBUTTONUP As Integer = 520

    ' ---------------- Shared clipboard loop ----------------
    Private Sub CheckClipboardForChanges()
        Try
            ' Cheap flag checks come first so that nothing touches the clipboard while sharing is
            ' off, no receiver is connected or the logon desktop is active.
            If Volatile.Read(sharedClipboard) <> 1 Then
                DebugLogger.AppendDebugMessage("Skip change-check: shared clipboard disabled.")
                Return
            End If
            ' While inRemoteClipboardSet is 1, local reads are skipped so that content being
            ' written into the clipboard is not picked up as a new local change.
            If Volatile.Read(inRemoteClipboardSet) = 1 Then
                DebugLogger.AppendDebugMessage("Skip change-check: remote-set in progress.")
                Return
            End If
            If Volatile.Read(GlobalVars.isReceiverConnected) = 0 Then Return
            If Volatile.Read(GlobalVars.IsWinLogonActive) Then Return

            ' ---- Early sequence-number check to avoid unnecessary work ----
            Dim currentSeq As UInteger = 0
            ' If the call throws, currentSeq stays 0, which turns off the shortcut below and
            ' forces a full hash check on every pass.
            Try
                currentSeq = GetClipboardSequenceNumber()
            Catch
            End Try
            ' 0 means unknown on either side, so the shortcut is taken only when both numbers are
            ' real and equal.
            If currentSeq <> 0 AndAlso previousClipboardSeq <> 0 AndAlso currentSeq = previousClipboardSeq Then
                Return ' Clipboard hasn't changed yet
            End If

            DebugLogger.AppendDebugMessage("Checking Clipboard (1)")
            Dim changed As Boolean = False

            ' --- Text ---
            Try
                Dim clipText As String = ""
                If TryGetClipboardText(clipText) Then
                    ' Empty or null text never replaces the stored hash. Clearing the clipboard
                    ' and then copying the same text again is therefore not reported.
                    If Not String.IsNullOrEmpty(clipText) Then
                        Dim h As String = ComputeSHA256Hash(clipText)
                        ' The stored hash starts as Nothing, so the first non-empty text after
                        ' start-up always counts as a change.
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
                If TryGetClipboardImageHash(imgHash) Then
                    ' An empty hash is ignored here, for the same reason as empty text.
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
                        ' The hash is stored before the tag check. A file set rejected below is
                        ' therefore not offered again until its fingerprint changes.
                        previousClipboardHashFiles = fileHash
                        changed = True
                        ' Tag the process name for the first time and check the result

                        If Not ClipboardTagToReceiver() Then
                            DebugLogger.AppendDebugMessage("Clipboard does not contain Wellenia Assist Files To Receiver. Skipping.")
                            ' This sets the flag for the whole pass, so a text or image change
                            ' found earlier in the same pass is also not handed on.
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
                ' Only a real sequence number is stored. After a failed read, the older value is
                ' kept.
                previousClipboardSeq = currentSeq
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
        value = ""
        Try
            If Clipboard.ContainsText() Then
                ' On repeated failure RetryClipboardRead returns Nothing and True is still
                ' returned. The caller's IsNullOrEmpty check absorbs this.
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
        Return ComputeSHA256Hash(If(text Is Nothing, Nothing, Encoding.UTF8.GetBytes(text)))
    End Function

    Private Function ComputeSHA256Hash(bytes() As Byte) As String
        ' Nothing is hashed as an empty array rather than throwing.
        If bytes Is Nothing Then bytes = Array.Empty(Of Byte)()
        Using sha As SHA256 = SHA256.Create()
            Dim hash() As Byte = sha.ComputeHash(bytes)
            ' SHA-256 gives 32 bytes, so the result is always 64 lowercase hex characters.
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
            ' Only a log entry is written here. The read is still attempted on a non-STA thread.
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
                ' The first format that yields bytes wins. DIB bytes are hashed raw, while the
                ' Bitmap path hashes PNG, so the same picture can give different hashes depending
                ' on which format answered.
                Dim v5 = GetClipboardDibBytes(data, "DeviceIndependentBitmap")
                If v5 IsNot Nothing AndAlso v5.Length > 0 Then
                    imgHash = ComputeSHA256Hash(v5)
                    Return True
                End If
            End If
            If data.GetDataPresent("DeviceIndependentBitmapV5", True) Then
                Dim v5b = GetClipboardDibBytes(data, "DeviceIndependentBitmapV5")
                If v5b IsNot Nothing AndAlso v5b.Length > 0 Then
                    imgHash = ComputeSHA256Hash(v5b)
                    Return True
                End If
            End If

            ' 2) Bitmap fallback (includes PrintScreen / app->app)
            If data.GetDataPresent("Bitmap", True) OrElse Clipboard.ContainsImage() Then
                ' Using disposes the clipboard image after encoding. Nothing else may keep a
                ' reference to it.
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
            Dim obj = dataObj.GetData(format, True)
            If obj Is Nothing Then Return Nothing
            If TypeOf obj Is MemoryStream Then
                Dim ms = DirectCast(obj, MemoryStream)
                If ms.CanSeek Then ms.Position = 0
                Return ms.ToArray()
            End If
            If TypeOf obj Is Byte() Then
                ' The array is returned as-is, without a copy.
                Return DirectCast(obj, Byte())
            End If
            If TypeOf obj Is Bitmap Then
                ' The Bitmap taken from the data object is disposed once it has been encoded to
                ' PNG.
                Using bmp As Bitmap = DirectCast(obj, Bitmap), ms As New MemoryStream()
                    bmp.Save(ms, Imaging.ImageFormat.Png)
                    Return ms.ToArray()
                End Using
            End If
            If TypeOf obj Is System.IO.Stream Then
                ' The stream from the data object is disposed after it is copied.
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
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetCursorInfo(ByRef pci As CURSORINFO) As Boolean : End Function
    <DllImport("user32.dll", SetLastError:=True)> Private Shared Function GetIconInfo(hIcon As IntPtr, ByRef piconinfo As ICONINFO) As Boolean : End Function

    <StructLayout(LayoutKind.Sequential)>
    Private Structure CURSORINFO
        Public cbSize As Integer
        Public flags As Integer
        Public hCursor As IntPtr
        Public ptScreenPos As DragStartNative.POINT
    End Structure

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
                    ' When Windows Forms reports a non-empty list, its result is final and the
                    ' native and descriptor paths are not tried.
                    Return ComputeFilesHashFromPaths(sc.Cast(Of String)(), filesHash)
                Else
                    DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: WF list empty/null")
                End If
            Else
                DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: no FileDropList present (WF)")
            End If

            ' 2) Native CF_HDROP
            Dim paths As List(Of String) = Nothing
            If TryGetFileDropListNative(paths) AndAlso paths IsNot Nothing AndAlso paths.Count > 0 Then
                DebugLogger.AppendDebugMessage($"TryGetClipboardFilesHash: CF_HDROP native got {paths.Count} entries")
                Return ComputeFilesHashFromPaths(paths, filesHash)
            Else
                DebugLogger.AppendDebugMessage("TryGetClipboardFilesHash: CF_HDROP native not available")
            End If

            ' 3) FGDW/FGDA metadata fallback
            Dim vfHash As String = ""
            ' This fingerprint uses names only, is uppercased and is joined with ";". It never
            ' equals a path-based hash, so switching source always counts as a change.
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
        outHash = ""
        Try
            Dim entries As New List(Of String)
            For Each p In paths
                Try
                    Dim size As Long = 0
                    Dim lastWrite As DateTime = DateTime.MinValue
                    ' A missing path is still fingerprinted, as "path|0|0", because
                    ' DateTime.MinValue.Ticks is 0. Directories always contribute size 0.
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
                    ' Example: "C:\a.txt|1024|<ticks>". Saving the file changes its size or write
                    ' time, so the hash changes even when the paths stay the same.
                    entries.Add($"{p}|{size}|{lastWrite.Ticks}")
                Catch ex As Exception
                    ' A path that throws is left out of the fingerprint rather than failing the
                    ' whole list.
                    DebugLogger.AppendDebugMessage($"HashFromPaths failed on {p}: {ex.Message}")
                End Try
            Next
            ' Sorting makes the hash independent of the order in which Explorer lists the
            ' selection.
            entries.Sort(StringComparer.OrdinalIgnoreCase)
            Dim fingerprint = String.Join("||", entries)
            DebugLogger.AppendDebugMessage("Files fingerprint=" & fingerprint)
            outHash = ComputeSHA256Hash(fingerprint)
            DebugLogger.AppendDebugMessage("Files hash=" & outHash)
            ' outHash is set even when no entry was collected, so callers must go by the return
            ' value.
            Return entries.Count > 0
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ComputeFilesHashFromPaths: " & ex.Message)
            Return False
        End Try
    End Function

    ' Elevation check: enumeration is often blocked across MIC labels ----------
    Private Function IsProcessElevated() As Boolean
        Try
            Using identity = WindowsIdentity.GetCurrent()
                Return (New WindowsPrincipal(identity)).IsInRole(WindowsBuiltInRole.Administrator)
            End Using
        Catch
            ' Any failure is reported as not elevated. Here the result only feeds a log line.
            Return False
        End Try
    End Function

    ' TryOpenClipboard with retries 
    Private Function TryOpenClipboardWithRetry(Optional retries As Integer = 6, Optional delayMs As Integer = 30) As Boolean
        ' 0 To retries means retries+1 attempts. With the defaults that is 7 tries and up to 7×30
        ' = 210 ms, including a sleep after the last failure.
        For i As Integer = 0 To retries
            ' Each successful open must be paired with CloseClipboard, or other processes stay
            ' locked out of the clipboard.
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

            ' Return happens before the Try, so CloseClipboard runs only when the open succeeded.
            If Not TryOpenClipboardWithRetry() Then
                DebugLogger.AppendDebugMessage("DebugProbe: OpenClipboard failed (locked?)")
                Return
            End If

            Try
                Dim hasHdrop = IsClipboardFormatAvailable(CF_HDROP)
                DebugLogger.AppendDebugMessage("Avail CF_HDROP: " & hasHdrop.ToString())

                ' RegisterClipboardFormat returns the same ID for the same name on every call. It
                ' is used here only to get the ID to query.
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
            ' The clipboard stays open until the Finally below. This covers the early Returns too.
            If Not TryOpenClipboardWithRetry(6, 30) Then
                DebugLogger.AppendDebugMessage("CF_HDROP: OpenClipboard failed")
                Return False
            End If
            Try
                If Not IsClipboardFormatAvailable(CF_HDROP) Then Return False
                ' The handle belongs to the clipboard. It is not freed here and is used only
                ' before CloseClipboard.
                Dim hDrop = GetClipboardData(CF_HDROP)
                If hDrop = IntPtr.Zero Then Return False

                ' An index of 0xFFFFFFFF makes DragQueryFile return the file count instead of
                ' copying a name.
                Dim count = DragQueryFile(hDrop, &HFFFFFFFFUI, Nothing, 0)
                If count = 0 Then Return False

                ' count - 1 cannot wrap around below zero because count = 0 has already returned.
                For i As UInteger = 0 To count - 1
                    ' 32767 characters is the longest path Windows accepts, so long-path entries
                    ' fit.
                    Dim sb As New System.Text.StringBuilder(32767)
                    ' A return of 0 means the entry could not be read, and that entry is skipped.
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

            Dim crn As IDataObject = Nothing
            Try
                crn = Clipboard.GetDataObject()
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("GetDataObject failed: " & ex.Message)
                Return
            End Try

            If crn Is Nothing Then
                DebugLogger.AppendDebugMessage("No IDataObject on clipboard")
                Return
            End If

            ' True also lists formats the data object can convert to, not just the ones stored
            ' natively.
            Dim formats = crn.GetFormats(True)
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
            ' Unlike the image path, a non-STA thread returns False here without logging.
            If Thread.CurrentThread.GetApartmentState() <> ApartmentState.STA Then Return False
            Dim crn As IDataObject = Clipboard.GetDataObject()
            If crn Is Nothing Then Return False

            Dim entries As New List(Of String)

            ' Prefer FGDW (UTF-16)
            Try
                If crn.GetDataPresent("FileGroupDescriptorW", True) Then
                    Dim ms = TryCast(crn.GetData("FileGroupDescriptorW"), System.IO.Stream)
                    If ms IsNot Nothing Then entries.AddRange(ParseFileGroupDescriptorW(ms))
                End If
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("FGDW parse failed: " & ex.Message)
            End Try

            ' Fallback FGDA (legacy ANSI)
            If entries.Count = 0 Then
                Try
                    If crn.GetDataPresent("FileGroupDescriptor", True) Then
                        Dim ms = TryCast(crn.GetData("FileGroupDescriptor"), System.IO.Stream)
                        If ms IsNot Nothing Then entries.AddRange(ParseFileGroupDescriptorA(ms))
                    End If
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("FGDA parse failed: " & ex.Message)
                End Try
            End If

            If entries.Count > 0 Then
                entries.Sort(StringComparer.OrdinalIgnoreCase)
                ' Uppercasing after sorting makes the hash case-insensitive. For example, "b.txt"
                ' and "A.txt" become "A.TXT;B.TXT".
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
            ' leaveOpen is True, so disposing the reader leaves the data object's stream open.
            Using br As New System.IO.BinaryReader(ms, Encoding.Unicode, True)
                ' Header: uint count
                Dim count As Integer = CInt(br.ReadUInt32())
                ' Descriptor stride 716 bytes; name read at offset 76, 520 bytes
                Dim descSize As Integer = 716
                For i As Integer = 0 To count - 1
                    ' Example: record i = 1 starts at 4 + 716 = 720, and its name is read from
                    ' 796.
                    Dim baseOffset As Integer = 4 + (i * descSize)
                    ' A record that would run past the end of the stream stops the loop, so a
                    ' truncated stream gives only its complete records.
                    If baseOffset + 76 + 520 > ms.Length Then Exit For
                    ms.Position = baseOffset + 76
                    Dim chars() As Char = br.ReadChars(260) ' 260 UTF-16 chars
                    ' Padding NULs after the name are removed.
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
            ' Reader errors are swallowed and the names read so far are returned.
            Using br As New System.IO.BinaryReader(ms, Encoding.ASCII, True)
                Dim count As Integer = CInt(br.ReadUInt32())
                ' Descriptor stride 700 bytes; name read at offset 260, 260 bytes (ANSI)
                Dim descSize As Integer = 700
                For i As Integer = 0 To count - 1
                    Dim baseOffset As Integer = 4 + (i * descSize)
                    If baseOffset + 260 + 260 > ms.Length Then Exit For
                    ms.Position = baseOffset + 260
                    Dim raw() As Byte = br.ReadBytes(260)
                    ' Encoding.ASCII turns bytes above 127 into "?". Trailing NULs and spaces are
                    ' removed.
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
        Dim lastEx As Exception = Nothing
        ' 0 To retries means retries+1 attempts. With 3 and 20 that is 4 tries and at most 80 ms
        ' of sleeping.
        For i = 0 To retries
            Try
                ' Only exceptions cause a retry. A Nothing result is returned at once.
                Return producer()
            Catch ex As Exception
                lastEx = ex
                Thread.Sleep(delayMs)
            End Try
        Next
        If lastEx IsNot Nothing Then DebugLogger.AppendDebugMessage("RetryClipboardRead failed: " & lastEx.Message)
        ' After all attempts fail, the default of T is returned: Nothing for reference types.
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
        For c As Integer = 0 To 255
            ' Palette index c maps to gray (c, c, c), so 0 is black and 255 is white.
            grayscale.Entries(c) = Color.FromArgb(c, c, c)
        Next
        ' The Palette property returns a copy, so the edited palette has to be assigned back.
        new8bppBitmap.Palette = grayscale

        'Using new 8bppIndexed Bitmap as Graphics object...
        Using g As Graphics = Graphics.FromImage(new8bppBitmap)
            'Draw original bitmap onto new 8bppIndexed.
            g.DrawImage(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
        End Using

        Return new8bppBitmap
    End Function

    'Speed up for CV calls.
    <ThreadStatic> Private Shared _scratch32 As Bitmap
    <ThreadStatic> Private Shared _scratchW, _scratchH As Integer

    Private Shared Sub EnsureScratch32(w As Integer, h As Integer)
        ' The bitmap is reused while the size stays the same. On a size change the old one is
        ' disposed, so callers must not keep it across calls with a different size.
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
End Class
