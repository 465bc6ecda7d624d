Imports System.Threading
Imports System.Threading.Tasks
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.Drawing.Imaging
Imports System.IO
Imports System.IO.Pipes
Imports System.Net.Http
Imports System.Threading.Channels
Imports System.Text.Json
Imports SharpDX.Direct3D11

Partial Public Class Form1
    Inherits Form


    Private Async Function MeasureHttpLatencyAsync(url As String) As Task
        Dim sw As Stopwatch
        sw = New Stopwatch()

        Dim bufferSize As Integer = 1024
        Using client As HttpClient = CreateHttpClient(System.Security.Authentication.SslProtocols.Tls12, bufferSize, bufferSize, False)

        ' Set reasonable timeout
        client.Timeout = TimeSpan.FromSeconds(5)

        ' The clock starts after the client is built, so client setup is not counted.
        sw.Start()

        ' ResponseHeadersRead makes GetAsync return once the headers arrive, so the time covers
        ' connection, headers and the first body byte, not the whole body.
        Using response As HttpResponseMessage = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead)
            If response.IsSuccessStatusCode Then
                Using stream As Stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    ' Read at least 1 byte
                    Dim buffer(0) As Byte
                    ' Reads one byte only. A result of 0 means the body ended empty right after
                    ' the headers.
                    Dim bytesRead As Integer = Await stream.ReadAsync(buffer, 0, 1).ConfigureAwait(False)

                    sw.Stop()
                    If bytesRead > 0 Then
                        MsgBox($"Time to first byte from {url}: {sw.ElapsedMilliseconds} ms")
                    Else
                        MsgBox("No data received after headers.")
                    End If
                End Using
            Else
                MsgBox($"HTTP failed: {response.StatusCode}")
            End If
        End Using

        ' Stop on an already stopped stopwatch has no effect, so this leaves the measured time
        ' unchanged.
        sw.Stop()

        End Using
    End Function


    Private InSendCursor As Boolean
    Private Async Sub turboTimer_Tick(sender As Object, e As EventArgs)
        ' Skip when a previous tick's body is still running, when
        ' screen-sharing is off, or when no receiver is connected.
        ' The interlocked gate means at most one tick body executes
        ' at a time even if the timer fires faster than the body completes.
        If Interlocked.CompareExchange(_turboTickGate, 1, 0) <> 0 Then Return
        Try
            If Not Volatile.Read(isRunningIMAGE_SERVER) Then Return
            If Volatile.Read(isReceiverConnected) <> 1 Then Return

            ' Nothing to restore while hardware acceleration is already active.
            If CDbl(ScreenCaptureHelper.GetHWAcceleration()) <> 0 Then Return

            ' Don't restart capture while the SYSTEM input desktop is
            ' active or still settling: wait for the desktop to hold
            ' for 1 s before restarting capture. Bail out without
            ' retrying; a later tick will re-enter this method.
            If (Not Volatile.Read(IsWinLogonActive)) And (Not IsDesktopLocked()) Then
                If Not Await WaitForContinuousStableDesktopAsync(1000).ConfigureAwait(False) Then
                    Return
                End If
            Else
                Return
            End If

            ' Checked again because the lock or winlogon state can change during the await above.
            If (Not Volatile.Read(IsWinLogonActive)) And (Not IsDesktopLocked()) Then

                ' Logic for restoring HW acceleration

                ' Update the screenwidth and screenheight with the current screen dimensions
                Dim bounds As Rectangle = Screen.AllScreens(selectedScreenIndex).Bounds
                ' Publish dimensions with volatile writes because other
                ' threads read them.
                Volatile.Write(Me.screenWidth, bounds.Width)
                Volatile.Write(Me.screenHeight, bounds.Height)
                ' These locals shadow the fields, so the rest of the tick uses one width and
                ' height pair.
                Dim screenWidth As Integer = Volatile.Read(Me.screenWidth)
                Dim screenHeight As Integer = Volatile.Read(Me.screenHeight)

                ' Verify screen dimensions are valid (greater than 0)
                If screenWidth <= 0 OrElse screenHeight <= 0 Then
                    ' Invalid screen dimensions, skip this iteration
                    Return
                End If

                ' Check if HW acceleration is needed
                If CDbl(ScreenCaptureHelper.GetHWAcceleration()) = 0 Then
                    ' Read the flag volatile for thread safety
                    If Volatile.Read(ScreenCaptureHelper.neverChangeHW) = 0 Then
                        ' With no factory there is no device, so DirectX is built from scratch.
                        ' Otherwise the existing device is reused.
                        If ScreenCapture._factory Is Nothing Then
                            ' Try to initialize DirectX
                            If ScreenCapture.InitializeDirectX(screenWidth, screenHeight) Then
                                ' Rebind the output before device capture starts.
                                ScreenCapture.EnsureCurrentOutput1(Volatile.Read(selectedScreenIndex))
                                ' The flag is set only after a successful init. On failure it
                                ' stays 0 and a later tick tries again.
                                Await ScreenCaptureHelper.SetHWAcceleration("1", screenWidth, screenHeight)
                            End If
                        Else
                            ' Keep the active DirectX device alive and only
                            ' resume duplication against the selected output.
                            ScreenCapture.EnsureCurrentOutput1(Volatile.Read(selectedScreenIndex))
                            If Not ScreenCapture.ResumeDuplication(ScreenCapture._currentOutput1, screenWidth, screenHeight) Then
                                DebugLogger.AppendDebugMessage("DirectX cannot resume")
                            Else
                                Await ScreenCaptureHelper.SetHWAcceleration("1", screenWidth, screenHeight)
                            End If
                        End If

                        ' Logged whether or not the restore worked. The last value shows the
                        ' flag's current state.
                        DebugLogger.AppendDebugMessage("Turbo timer set GPU: " & screenWidth & "," & screenHeight & "| " & ScreenCaptureHelper.GetHWAcceleration())
                    Else
                        ' Pulling of HW disabled
                        DebugLogger.AppendDebugMessage("Turbo timer set GPU: Disabled by config.")
                    End If
                End If
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("turboTimer_Tick:" & ex.Message)
        Finally
            ' Releasing the gate in Finally reopens it after every early Return and after
            ' exceptions.
            Interlocked.Exchange(_turboTickGate, 0)
        End Try
    End Sub

    ' Waits until the desktop is considered usable for screen-capture:
    ' the SYSTEM (winlogon / lock) desktop is not active and
    ' IsDesktopLocked reports false, and that condition has held
    ' continuously for at least <requiredMs>. If the state flaps
    ' (e.g. a UAC prompt briefly appears), the accumulator resets.
    ' Returns true when the desktop stays stable for requiredMs,
    ' false on maxTotalWaitMs timeout (avoids blocking forever in
    ' the caller — the screencapture restart waits for a later poll
    ' to re-trigger).
    Private Shared Async Function WaitForContinuousStableDesktopAsync(
            requiredMs As Integer,
            Optional pollMs As Integer = 100,
            Optional maxTotalWaitMs As Integer = 30000) As Task(Of Boolean)
        Dim stableStart As Stopwatch = Nothing
        Dim totalSw = Stopwatch.StartNew()
        Try
            Do While totalSw.ElapsedMilliseconds < maxTotalWaitMs
                If (Not Volatile.Read(IsWinLogonActive)) AndAlso (Not IsDesktopLocked()) Then
                    If stableStart Is Nothing Then
                        ' The first stable poll only starts the clock, so success needs at least
                        ' two polls. With requiredMs 1000 and pollMs 100 that is about 11 polls,
                        ' and the default 30000 ms cap allows about 300.
                        stableStart = Stopwatch.StartNew()
                    ElseIf stableStart.ElapsedMilliseconds >= requiredMs Then
                        Return True
                    End If
                Else
                    ' Any unstable poll discards the run, so the required time must hold without a
                    ' break.
                    stableStart = Nothing
                End If

                ' ConfigureAwait(False) lets the rest, and the caller's continuation after its own
                ' ConfigureAwait(False), run on a thread-pool thread rather than the UI thread.
                Await Task.Delay(pollMs).ConfigureAwait(False)
            Loop
        Catch ex As Exception
            ' An exception ends the wait and reports False, the same as a timeout.
            DebugLogger.AppendDebugMessage("WaitForContinuousStableDesktopAsync: " & ex.Message)
        End Try
        Return False
    End Function

    Private Async Function SendCursorInfo(url As String, sessionKey As String) As Task

        If url = "" Or sessionKey = "" Then
            Exit Function
        End If

        ' Skips this call while an earlier one is still awaiting its upload.
        If InSendCursor Then
            Exit Function
        End If

        If URL_Config = "" Then
            Exit Function
        End If

        Try
            InSendCursor = True

            ' A count of -1 replaces every match, and vbTextCompare ignores case. Only this local
            ' copy of url changes.
            url = Replace(url, "Assist_Relay.ashx", "Assist_Cursor.ashx", 1, -1, vbTextCompare)

            Dim currentCursor As New CURSORINFO
            ' GetCursorInfo requires cbSize to hold the structure size before the call.
            currentCursor.cbSize = Marshal.SizeOf(currentCursor)
            If GetCursorInfo(currentCursor) Then
                Using cursorBitmap As Bitmap = GetCursorBitmap(currentCursor.hCursor)
                If cursorBitmap IsNot Nothing Then
                    ' An unchanged cursor image sends nothing.
                    If lastCursorBitmap IsNot Nothing AndAlso AreBitmapsEqual(cursorBitmap, lastCursorBitmap) Then
                        ' No changes, no need to send
                        Exit Function
                    Else
                        If Me.lastCursorBitmap Is Nothing Then
                            DebugLogger.AppendDebugMessage("SendCursorInfo: lastCursorBitmap is nothing.")
                        End If
                        ' Update the last cursor bitmap
                        Me.lastCursorBitmap?.Dispose()
                        ' The stored copy is replaced before the upload, so the same image is not
                        ' sent again even if the upload below fails or is skipped.
                        Me.lastCursorBitmap = CType(cursorBitmap.Clone(), Bitmap)


                        ' Send the picture

                        If cursorBitmap Is Nothing Then Return

                        Using ms As New MemoryStream()
                            ' PNG keeps the cursor's transparency.
                            cursorBitmap.Save(ms, ImageFormat.Png)
                            Dim byteArray As Byte() = ms.ToArray()

                            Dim iconData As ICONINFO
                            If byteArray.Length > 0 AndAlso GetIconInfo(currentCursor.hCursor, iconData) Then
                                ' Send cursor position, hotspot, etc.
                                Dim cursorHandle As String = currentCursor.hCursor.ToString()
                                Dim hotspotX As String = CStr(iconData.xHotspot)
                                Dim hotspotY As String = CStr(iconData.yHotspot)
                                If cursorHandle = "" Then
                                    Exit Function
                                End If

                                ' The metadata is "-2,-2," followed by the hotspot. For a hotspot
                                ' of (5,3) it is "-2,-2,5,3".
                                Await SendImageCursorAsync(byteArray, url, sessionKey, "-2,-2," & hotspotX & "," & hotspotY)
                            End If
                            ' The icon info call hands over its two bitmaps, which are deleted here.
                            If iconData.hbmMask <> IntPtr.Zero Then DeleteObject(iconData.hbmMask)
                            If iconData.hbmColor <> IntPtr.Zero Then DeleteObject(iconData.hbmColor)
                        End Using
                    End If
                End If
                End Using
            End If
        Catch ex As Exception
            InSendCursor = False
            DebugLogger.AppendDebugMessage("SendCursorInfo: " & ex.Message & " | Stack Trace: " & ex.StackTrace)
        Finally
            ' This runs on every exit inside Try, including the early Exit Function for an
            ' unchanged cursor.
            InSendCursor = False
        End Try
    End Function

End Class
