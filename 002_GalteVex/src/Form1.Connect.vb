' Runs the client side of a remote session. The connect handler opens the connection and checks
' the password, with a wait after repeated failures. It then starts the receive thread, the
' clipboard fetch and the timers. BandwidthGateAsync paces outgoing data against a one-second
' window kept in windowStartTicks and bytesSentInWindow. TryCaptureValidScreenshotAsync returns a
' readable bitmap, resetting ScreenCaptureHelper._initializedMain and retrying whenever capture
' fails.
Imports System.Buffers
Imports System.Collections.Concurrent
Imports System.Diagnostics.Eventing.Reader
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO.Pipes
Imports System.Net.Quic
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Runtime.Intrinsics
Imports System.Runtime.Intrinsics.X86
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.Text.Json
Imports System.Text.Json.Nodes
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Threading.Channels
Imports System.Threading.Tasks.Schedulers
Imports System.Windows.Forms.LinkLabel
Imports K4os.Compression.LZ4
Imports Masuit.Tools.Windows
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.Web.WebView2.Core
Imports SDRClient
Imports SDRClient.Keyer
Imports SDRLib
Imports SDRLib.SpeexDSP
Imports SDRSharp.FAGC.Dsp
Imports SDRSharp.Radio.PortAudio
Imports SDRSharp.Radio.PortAudio.PortAudio
Imports SDRSharpSA.RigCtrl.ComboChecker
Imports SharpDX
Imports SharpDX.Direct3D
Imports WindowsInput
Imports WindowsInput.Events
Imports WindowsInput.Native


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' BandwidthGateAsync has a parameter with this same name, so this Integer field is hidden
    ''' inside that method and the gate uses the Double it is given.
    ''' </summary>
    Private receiverBandwidthBps As Integer

    ''' <summary>
    ''' Returns True only when it waited. The rate is in bits per second. Example: at 8,000,000 bps
    ''' and 0.1 s into the window, 800,000 bits are allowed. With 90,000 bytes already counted plus
    ''' a 20,000-byte image, that is 880,000 bits, so the excess is 80,000 bits, or 10 ms of delay.
    ''' A rate of zero or less returns False and counts nothing.
    ''' </summary>
    Private Async Function BandwidthGateAsync(sImageSizeInBytes As Integer, receiverBandwidthBps As Double, ct As CancellationToken) As Task(Of Boolean)
        If receiverBandwidthBps <= 0 Then Return False

        Dim now As Long = Stopwatch.GetTimestamp()
        Dim elapsed As Double = (now - windowStartTicks) / CDbl(Stopwatch.Frequency)
        ' Once a full second has passed, the window restarts. Because elapsed is then zero,
        ' nothing is allowed yet, so the first send of a fresh window always waits at least 1 ms.
        If elapsed >= 1.0 Then
            bytesSentInWindow = 0
            windowStartTicks = now
            elapsed = 0.0
        End If

        Dim allowedBits As Double = receiverBandwidthBps * elapsed
        Dim sentBits As Double = (bytesSentInWindow + sImageSizeInBytes) * 8.0

        If sentBits > allowedBits Then
            Dim remainingSec As Double = (sentBits - allowedBits) / receiverBandwidthBps
            ' The delay is clamped to between 1 and 250 ms, so the check below always passes and a
            ' large excess is paid off over several calls instead of one long wait.
            Dim delayMs As Integer = CInt(Math.Min(250, Math.Max(1, Math.Ceiling(remainingSec * 1000))))
            If delayMs > 0 Then
                ' If ct is cancelled, Task.Delay throws out of this method and the bytes are never
                ' counted.
                Await Task.Delay(delayMs, ct).ConfigureAwait(False)

                Dim finished = Stopwatch.GetTimestamp()
                Dim finElapsed = (finished - windowStartTicks) / CDbl(Stopwatch.Frequency)
                ' The delay may have carried past the window's end, so the count is reset before
                ' this send is added.
                If finElapsed >= 1.0 Then
                    bytesSentInWindow = 0
                    windowStartTicks = finished
                End If
                Interlocked.Add(bytesSentInWindow, sImageSizeInBytes)

                Return True
            End If
        End If

        ' Sends that need no wait are counted too, so later calls in the same window see them.
        Interlocked.Add(bytesSentInWindow, sImageSizeInBytes)
        Return False
    End Function

    ''' <summary>
    ''' Returns a bitmap the caller owns, or Nothing once every retry has failed.
    ''' ScreenCaptureHelper._initializedMain is set to 1 after a good capture and to 0 after any
    ''' failure.
    ''' </summary>
    Private Async Function TryCaptureValidScreenshotAsync(Optional existingScreenshot As Bitmap = Nothing, Optional maxRetries As Integer = 10, Optional delayMs As Integer = 50) As Task(Of Bitmap)
        ' Validate existing screenshot first
        If existingScreenshot IsNot Nothing Then
            ' On success, the same instance is returned and the caller keeps ownership. On
            ' failure, the bitmap is disposed here and a new one is captured below.
            Try
                Dim clone As Bitmap = Nothing
                Dim width As Integer = 0
                Dim height As Integer = 0
                Try
                    ' Cloning and reading the size test whether the bitmap can still be read. Only
                    ' the clone is disposed, and the original is returned as it is.
                    clone = CType(existingScreenshot.Clone(), Bitmap)
                    width = clone.Width
                    height = clone.Height
                    clone?.Dispose()
                    Return existingScreenshot
                Catch ex As Exception
                    ' A failed probe resets the capture state for the selected screen before the
                    ' retry loop runs.
                    Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
                    InitializeScreenCapture(Volatile.Read(GlobalVars.selectedScreenIndex))
                    DebugLogger.AppendDebugMessage("Initial screenshot validation failed: " & ex.Message)
                    existingScreenshot.Dispose()
                End Try
            Catch ex As Exception
                Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
                DebugLogger.AppendDebugMessage("Initial screenshot invalid: " & ex.Message)
                existingScreenshot.Dispose()
            End Try
        End If

        ' Retry capture
        For i = 1 To maxRetries
            ' With maxRetries at zero or below, the loop is skipped and the method returns
            ' Nothing.
            Dim testScreenshot As Bitmap = Nothing
            Try
                testScreenshot = Await ScreenCaptureWithBitBltMain()

                ' A Nothing result re-initializes capture, but a thrown exception only clears the
                ' flag.
                If testScreenshot Is Nothing Then
                    Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
                    InitializeScreenCapture(Volatile.Read(GlobalVars.selectedScreenIndex))
                    DebugLogger.AppendDebugMessage($"Retry {i}: Screenshot is Nothing")
                Else
                    Volatile.Write(ScreenCaptureHelper._initializedMain, 1)
                    Dim width = testScreenshot.Width
                    Dim height = testScreenshot.Height

                    DebugLogger.AppendDebugMessage($"Retry {i}: Valid screenshot {width}x{height}")
                    Return testScreenshot
                End If

            Catch ex As Exception
                Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
                DebugLogger.AppendDebugMessage($"Attempt {i}: Screenshot invalid ({ex.Message})")
            End Try

            ' This runs only when the attempt did not return, so a bitmap that failed after
            ' capture is not leaked.
            If testScreenshot IsNot Nothing Then
                testScreenshot.Dispose()
            End If

            ' This wait takes no cancellation token and also runs after the final attempt.
            Await Task.Delay(delayMs).ConfigureAwait(False)
        Next

        Volatile.Write(ScreenCaptureHelper._initializedMain, 0)
        DebugLogger.AppendDebugMessage("TryCaptureValidScreenshotAsync: Failed after max retries.")
        Return Nothing
    End Function




    ''' <summary>
    ''' The button caption chooses between connecting and, under any other caption, closing the
    ''' session.
    ''' </summary>
    Private Async Sub CONNECT_Button_Click(sender As Object, e As EventArgs)
        Try
            Me.BeginInvoke((Sub() UnfocusControl()))
            Interlocked.Exchange(cancelAllTasks, 0)
            If CONNECT_Button.Text = "Fjernstyr" Then
                ' The flag is set to 1 before connecting. If it reads 0 after tcs completes, the
                ' handler stops and restores the cursor.
                Interlocked.Exchange(sConnectOK, 1)
                Dim tcs As New TaskCompletionSource(Of Boolean)()
                CONNECT_Button.ForeColor = ColorTranslator.FromHtml("#645452")
                ' StartConnectionAsync is started through Invoke, and its Task and then tcs are
                ' both awaited before the password step.
                Await Me.Invoke(Function() StartConnectionAsync(tcs))
                Await tcs.Task
                CONNECT_Button.ForeColor = ColorTranslator.FromHtml("#645452")
                If sConnectOK = 0 Then
                    Cursor = Cursors.Default
                    Exit Sub
                End If

                ' After a failed password with attemptCount at 5 or more, the rest of a two-minute
                ' wait is shown and awaited. For example, a last attempt 45 s ago shows "1m 15s"
                ' and waits 75 s before attemptCount is reset.
                If Not Await CheckPassword() Then
                    ConnectionReceiveClosed()
                    If attemptCount >= 5 Then
                        Dim elapsedSinceLastAttempt = DateTime.Now - lastAttemptTime
                        If elapsedSinceLastAttempt < TimeSpan.FromMinutes(2) Then
                            Dim remaining = TimeSpan.FromMinutes(2) - elapsedSinceLastAttempt
                            Dim minutes As Integer = Math.Max(0, remaining.Minutes)
                            Dim seconds As Integer = Math.Max(0, remaining.Seconds)
                            Dim totalSeconds As Double = Math.Max(0.0, remaining.TotalSeconds)
                            ShowInfoMessage($"For mange forsøk på å angi korrekt passord. Forsøk igjen om {minutes}m {seconds}s.")
                            Await Task.Delay(TimeSpan.FromMinutes(2) - elapsedSinceLastAttempt)
                        End If
                        attemptCount = 0
                    End If
                    Return
                End If

                ' User info, mouse sending and wheel coalescing start before the receive thread
                ' below.
                SendReceiverUserInfo()
                StartMouseSender()
                InitWheelCoalescing()
                initialConnection = False

                Cursor = Cursors.WaitCursor
                ' DoEvents lets the wait cursor and the placeholder image paint while the handler
                ' is still running on the UI thread.
                Application.DoEvents()

                pictureBox.Image = Nothing
                pictureBox.Size = New Size(Width, 220)
                pictureBox.SizeMode = PictureBoxSizeMode.CenterImage

                pictureBox.Image = My.Resources.motion2
                pictureBox.Invalidate()

                linkLabel.Enabled = False
                ' Quality, delay and turbo are set back to fixed starting values on each new
                ' connection.
                set_quality.SelectedText = "50"
                set_delay.SelectedText = "60"
                set_turbo.SelectedText = "0"

                ' A previous receive thread is joined before a new one starts, and Join blocks the
                ' UI thread until it exits.
                If receiveThread IsNot Nothing Then
                    If receiveThread.IsAlive Then
                        receiveThread.Join()
                    End If
                    receiveThread = Nothing
                    Await Task.Delay(200)
                End If

                ' As a background thread it does not keep the process alive at exit.
                receiveThread = New Thread(AddressOf ConnectionReceive) With {
                            .Priority = ThreadPriority.Highest,
                            .IsBackground = True
                        }
                receiveThread.Start()
                DebugLogger.AppendDebugMessage("PROCESS: Receive Thread Started")
                ' The clipboard flag is set before the fetch task starts, so the task sees it as
                ' soon as it runs.
                Volatile.Write(isReceiverClipBoard, True)
                clipboardReceiveTask = Task.Run(Function() FetchClipboardAsync(sessionKeyValue))
                If downloadForm IsNot Nothing Then downloadForm.Dispose()
                downloadForm = New Download(Me)
                DebugLogger.AppendDebugMessage("PROCESS: Fetch Clipboard")
                bandwidthTimer.Start()
                AddHandler closeAppTimer.Tick, AddressOf closeAppSub
                ' The interval is 20 minutes (1,200,000 ms). The timer starts only when URL_Config
                ' contains the given text, compared without regard to case.
                closeAppTimer.Interval = 20 * 60000
                If InStr(URL_Config, "galbebex", CompareMethod.Text) > 0 Then
                    closeAppTimer.Start()
                    DebugLogger.AppendDebugMessage("closeAppTimer.Enabled: " & closeAppTimer.Enabled & " | " & closeAppTimer.Interval)
                End If
            Else
                ConnectionReceiveClosed()
            End If
        Catch ex As Exception
            ' Exceptions are only logged, so the cursor and button state stay as they were when
            ' the error happened.
            DebugLogger.AppendDebugMessage("CONNECT_Button_Click: " & ex.Message & vbCrLf)
        End Try
    End Sub

End Class
