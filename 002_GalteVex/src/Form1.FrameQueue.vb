Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Diagnostics.Eventing
Imports System.Diagnostics.Tracing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO.Compression
Imports System.Management
Imports System.Net.Http
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Runtime.Intrinsics
Imports System.Runtime.Intrinsics.X86
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Threading
Imports System.Windows.Input
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports WelleniaASSIST
Imports WelleniaASSIST.HelperFunctions
Imports WelleniaASSIST.SharedFunctions
Imports SharpDX.IO
Imports WinForms.DataVisualization.Charting
Imports Point = System.Drawing.Point

Partial Public Class Form1
    Inherits Form

    Private sessionKeyValue As String

    Private panelContainer As Panel
    Private ImageCountLabel As Label

    Private set_delay As ComboBox
    Private set_quality As ComboBox
    Private set_turbo As ComboBox

    Private groupBoxSETTINGS As BorderlessGroupBox

    ' Global bitmap + lock for rendering
    Private canvas As Bitmap
    Private canvasLock As Object

    Private WithEvents pictureBox As PictureBox
    Private WithEvents SET_Right As PictureBox
    Public WithEvents uniqueIDLabel As Label
    Private WithEvents set_username As TextBox
    Private WithEvents set_password As TextBox
    Private WithEvents set_btn_login As Button
    Private WithEvents PING_timer As System.Windows.Forms.Timer

    Public Class BorderlessGroupBox
        Inherits GroupBox

        ''' <summary>
        ''' The base paint is cleared straight after, so only the right and bottom lines remain;
        ''' Width - 1 and Height - 1 keep the lines inside the control.
        ''' </summary>
        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            MyBase.OnPaint(e)

            Try ' Clear the background
                e.Graphics.Clear(BackColor)
                ' Draw right border
                Using pen As New Pen(Color.Gray)
                    e.Graphics.DrawLine(pen, Width - 1, 0, Width - 1, Height)
                    ' Draw bottom border
                    e.Graphics.DrawLine(pen, 0, Height - 1, Width, Height - 1)
                End Using
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Public Class SocketEventListener
        Inherits EventListener

        Protected Overrides Sub OnEventSourceCreated(eventSource As EventSource)
            ' Only these two sources are enabled, at Informational level.
            If eventSource.Name = "System.Net.Sockets" OrElse eventSource.Name = "System.Net.NameResolution" Then
                ' Aktiver send-, motta- og feilhendelser
                EnableEvents(eventSource, EventLevel.Informational)
            End If
        End Sub

        Protected Overrides Sub OnEventWritten(eventData As EventWrittenEventArgs)
            DebugLogger.AppendDebugMessage($"[ETW] {eventData.EventSource.Name} - {eventData.EventName} - {String.Join(", ", eventData.Payload)}")
        End Sub
    End Class

    ''' <summary>
    ''' Represents a received frame's content (Bytes), rectangle (Rect),
    ''' and whether it's a full (key) frame (IsFull).
    ''' </summary>
    Public Class Frame
        Public Property Bytes As Byte()
        Public Property Rect As Rectangle
        Public Property IsFull As Boolean
    End Class


    ''' <summary>
    ''' Consumer loop for updateQueue; cancellation surfaces as OperationCanceledException from the
    ''' enumerator and is handled by the first Catch.
    ''' </summary>
    Private Async Function ProcessQueueAsync(cancellationToken As CancellationToken) As Task

        Try
            While Not cancellationToken.IsCancellationRequested

                ' Use GetConsumingEnumerable for fast, efficient blocking iteration
                For Each queueItem In updateQueue.GetConsumingEnumerable(cancellationToken)
                    Dim frameData As Byte() = queueItem.Item1
                    Dim rect As Rectangle = queueItem.Item2
                    Dim isWebp As Boolean = queueItem.Item3
                    Dim handledBlank As Boolean = False

                    ' Early page-switch sentinel (web mode) clears forceLocalOnly even during drag
                    If Not isWebp AndAlso rect.X = 8001 Then
                        forceLocalOnly = False
                    End If

                    ' Ignore image frames while suppressed during drag-out
                    If Volatile.Read(inEndDrag) And rect.X >= 8000 Then
                        Continue For
                    End If


                    ' === Handle ENDDRAG sentinel early ===
                    If Not isWebp AndAlso rect.X = 8002 Then
                        ' Close suppression window and clean up ghost immediately
                        Volatile.Write(inEndDrag, True)
                        If forceLocalOnly Then EndClientDrag() Else EndGhostFromStream()  ' drive ghost hide from stream too
                        ' Return any pooled buffer and drop this frame
                        SafeReturnBuffer(frameData)
                        handledBlank = True
                        DelayMouseUpFlag()
                        Continue For
                    End If

                    ' === ULTRA-FAST MOUSE PATH for binary mouse frames (55/66) ===
                    If Not isWebp AndAlso frameData IsNot Nothing AndAlso frameData.Length >= 12 Then
                        If forceLocalOnly AndAlso clientDragging Then
                            ' During Web drag swallow 55/66 and 255 so only Web drives the ghost
                            SafeReturnBuffer(frameData)
                            handledBlank = True
                            Continue For
                        End If
                        Dim t As Byte = frameData(0)
                        ' Late blank during web-drag: finalize drop and keep ghost hidden
                        If t = 255 Then
                            If forceLocalOnly Then EndClientDrag() Else EndGhostFromStream()
                            SafeReturnBuffer(frameData)
                            handledBlank = True
                            Continue For
                        End If
                        If t = 1 OrElse t = 2 Then
                            ' While LMB_Up is 1, ghost moves are discarded and the mouse-up delay
                            ' is triggered again for each one.
                            If Volatile.Read(LMB_Up) = 1 Then
                                DelayMouseUpFlag()
                                SafeReturnBuffer(frameData)
                                handledBlank = True
                                Continue For
                            End If
                            ' Four Int16 values at byte offsets 2, 4, 6 and 8 in the machine's
                            ' byte order (little-endian on x86/x64); bytes 0x10 0x00 at offset 2
                            ' give xx = 16, and negative values keep their sign when widened.
                            Dim xx As Integer = BitConverter.ToInt16(frameData, 2)
                            Dim yy As Integer = BitConverter.ToInt16(frameData, 4)
                            Dim ww As Integer = BitConverter.ToInt16(frameData, 6)
                            Dim hh As Integer = BitConverter.ToInt16(frameData, 8)
                            ' The source point is read only when the frame is at least 14 bytes
                            ' long; otherwise it stays 0,0 and hasSrc is False.
                            Dim hasSrc As Boolean = (frameData.Length >= 14)
                            Dim srcX As Integer = 0, srcY As Integer = 0
                            If hasSrc Then
                                srcX = BitConverter.ToInt16(frameData, 10)
                                srcY = BitConverter.ToInt16(frameData, 12)
                            End If

                            ' Marshal to UI thread and return immediately (no base64, no buffers kept)
                            BeginInvoke(New Action(
                                Sub()
                                    ' Checked again on the UI thread because a drag end can arrive
                                    ' between queueing this call and running it.
                                    If Volatile.Read(inEndDrag) Then
                                        ' Dropping image deltas in Web drag
                                        Return
                                    End If
                                    GhostShowAt(xx, yy, 1, srcX, srcY, hasSrc)
                                End Sub))

                            SafeReturnBuffer(frameData)
                            Continue For ' done; don't keep frameData ⇒ head-chasing at its best
                        End If

                    End If
                    ' === END ULTRA-FAST MOUSE PATH ===

                    ' Handle all updates here
                    If isWebp Then
                        ' After this await the loop may continue on a thread-pool thread rather
                        ' than the UI thread.
                        Dim webpBitmap As Bitmap = Await FromWebPAsync(frameData).ConfigureAwait(False)
                        SafeUpdatePictureBox(webpBitmap, rect, isWebp, Volatile.Read(recvFrameIndex), Nothing)
                        SafeReturnBuffer(frameData)
                        handledBlank = True
                    Else
                        ' Non-WebP data shorter than 100 bytes is not drawn and falls through to
                        ' the buffer return below.
                        If frameData IsNot Nothing AndAlso frameData.Length >= 100 Then
                            Dim bitmap As Bitmap = Await FromWebPAsync(frameData).ConfigureAwait(False)
                            SafeUpdatePictureBox(bitmap, rect, isWebp, Volatile.Read(recvFrameIndex), Nothing)
                            SafeReturnBuffer(frameData)
                            handledBlank = True
                        End If
                    End If

                    ' Returns buffers no branch above consumed, such as short non-WebP data.
                    If Not handledBlank Then SafeReturnBuffer(frameData)
                Next

            End While

            DebugLogger.AppendDebugMessage("EXIT ProcessQueueAsync")

        Catch ex As OperationCanceledException
            DebugLogger.AppendDebugMessage("ProcessQueueAsync canceled: " & ex.Message)
            ' Invoke runs the handler on the UI thread and blocks this worker until it finishes.
            Invoke(New Action(AddressOf OnProcessQueueCanceled))
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ProcessQueueAsync Exception: " & ex.Message & " | " & ex.StackTrace)
            Invoke(New Action(AddressOf OnProcessQueueFaulted))
        End Try

    End Function


    ''' <summary>
    ''' Sends all queued mouse moves in one POST; it returns early, leaving the queue untouched,
    ''' while the image server runs or when the URL or session key is empty.
    ''' </summary>
    Private Async Function FlushMouseQueueAsync() As Task
        If Volatile.Read(isRunningIMAGE_SERVER) Then Return
        If mouseEventQueue.IsEmpty Then Return ' Exit if no events

        If String.IsNullOrEmpty(URL_Config) Then Return
        ' Copied into a local so the whole request uses one key even if the field changes during
        ' the await.
        Dim sessionKeyValue As String = Me.sessionKeyValue
        If String.IsNullOrEmpty(sessionKeyValue) Then Return

        ' Reset in Finally, so it is cleared after a failed post as well.
        inMouseFlush = True
        Try
            ' Prepare batch data (converted to JSON format for server compatibility)
            Dim coordinates As New List(Of Object)()
            Dim coord As (x As Integer, y As Integer, d As Integer)
            While mouseEventQueue.TryDequeue(coord)
                ' Serializes as [{"X":10,"Y":20,"MW":0}]; a failed post drops the batch, since
                ' dequeued events are not requeued.
                coordinates.Add(New With {.X = coord.x, .Y = coord.y, .MW = coord.d})
            End While

            Dim json As String = JsonSerializer.Serialize(coordinates)
            Using RC_content = New StringContent(json, Encoding.UTF8, "application/json") ' JSON data as string

                ' HTTP POST (batch update mouse coordinates (JSON))
                Await HttpClientMouse.PostAsync($"{URL_Config}/Assist_Mouse.ashx?sessionKey={sessionKeyValue}&token={PK}&action=mousecoord", RC_content).ConfigureAwait(False)
            End Using
        Catch ex As Exception
        Finally
            inMouseFlush = False
        End Try
    End Function

    ''' <summary>
    ''' Forwards left and right presses to the server, first opening a client drag if one is not
    ''' already active.
    ''' </summary>
    Private Async Sub PictureBox_MouseDown(sender As Object, e As MouseEventArgs)

        If Not URL_Config = "" AndAlso Not Volatile.Read(isRunningIMAGE_SERVER) Then

            ' These two writes happen before the checks below, so they take effect even when the
            ' handler exits early.
            Volatile.Write(LMB_Up, 0)

            forceLocalOnly = True

            Try

                pictureBox.ContextMenuStrip = Nothing

                If groupBox.Visible = True Then
                    Exit Sub
                End If
                If Volatile.Read(isRunningIMAGE_SERVER) Then
                    Exit Sub
                End If

                Dim sessionKeyValue As String
                ' Reads the session key on the UI thread when called from another thread.
                If InvokeRequired Then
                    sessionKeyValue = Invoke(Function() sessionText.Text)
                Else
                    sessionKeyValue = sessionText.Text
                End If

                If String.IsNullOrEmpty(sessionKeyValue) Then
                    Exit Sub
                End If

                ' CompareExchange with 0 and 0 is an atomic read that never changes the value.
                If Interlocked.CompareExchange(GlobalVars.isSenderConnected, 0, 0) = 1 Then

                    ' Hvis vi ikke allerede er i klient-drag, prøv å åpne det før vi evt. trykker knappene
                    If Not clientDragging Then
                        If Not initialDragRect.IsEmpty Then
                            StartClientDrag(initialDragRect)
                        ElseIf Not predictedRect.IsEmpty Then
                            StartClientDrag(predictedRect)
                        End If
                    End If

                    Dim DXPoint As Integer = e.X
                    Dim DYPoint As Integer = e.Y
                    Dim buttonCode As Integer

                    If e.Button = MouseButtons.Left Then

                        buttonCode = 1 ' LEFT
                        mouseButtonDown = 1
                        ' Only left presses record the down position.
                        mouseDownPoint = New Point(e.X, e.Y)  ' <- store PC client down position
                        mouseDownValid = True
                    ElseIf e.Button = MouseButtons.Right Then

                        buttonCode = 2 ' RIGHT
                        mouseButtonDown = 2
                    Else
                        ' Other buttons send nothing, but forceLocalOnly stays True and a client
                        ' drag may already have been started.
                        Exit Sub
                    End If

                    ' The correct position for the ghost image is the position the mouse goes down
                    lastLocalMouse = New Point(e.X, e.Y)

                    Dim coordinates As New List(Of Object)()
                    ' Serializes as [{"X":120,"Y":45,"MD":1,"BTN":1}]; MD = 1 marks a press.
                    coordinates.Add(New With {.X = DXPoint, .Y = DYPoint, .MD = 1, .BTN = buttonCode})
                    Dim json As String = JsonSerializer.Serialize(coordinates)
                    Using RC_content = New StringContent(json, Encoding.UTF8, "application/json") ' JSON data as string
                        ' Handle MouseDown: queued updates and position tracking
                        Using response = Await HttpClientMouse.PostAsync($"{URL_Config}/Assist_Mouse.ashx?sessionKey={sessionKeyValue}&token={PK}&action=mouseupdown", RC_content).ConfigureAwait(False)
                        End Using
                    End Using
                End If
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("PictureBox_MouseDown - " & ex.Message & " | Stack Trace: " & ex.StackTrace)
            End Try
        End If
    End Sub

End Class
