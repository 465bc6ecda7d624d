' Opens an authenticated HTTP GET to the relay and reads an endless binary stream of 32-byte
' headers, each followed by a payload of the size the header gives. Image payloads are copied into
' updateQueue, and text payloads go to HandleAddBytes on the UI thread. The first complete pass
' completes connectionTcs with True and posts StartRunning. Shared flags (doStartRunning,
' isSenderConnected, connectionSuccessful, isSenderAdmin, imageCounter) are read and written
' atomically because this runs off the UI thread. The Finally block always returns the pooled
' buffers, clears the running state and runs SessionDisconnected.
Imports System.Buffers
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading


Partial Public Class Form1
    Inherits Form

    ' retrieve incoming image frames
    Private Async Function FetchImagesAsync(cancellationToken As CancellationToken, connectionTcs As TaskCompletionSource(Of Boolean)) As Task
        Dim sessionKey = sessionKeyValue
        ' With no session key the method returns at once, before any request, and leaves
        ' connectionTcs untouched.
        If String.IsNullOrEmpty(sessionKey) Then Return
        Dim sessionCts = New CancellationTokenSource(TimeSpan.FromSeconds(5))
        ' Fetch the latest access token.
        Dim accessToken As String = ""
        If Not String.IsNullOrEmpty(_accessToken) Then
            accessToken = _accessToken
            If String.IsNullOrEmpty(accessToken) Then
                DebugLogger.AppendDebugMessage($"FetchImagesAsync: missing access token; aborting.")
                connectionTcs.TrySetResult(False)
                Return
            End If
        End If

        ' The token is checked here so that a cancellation raised before the request surfaces as
        ' OperationCanceledException to the caller rather than to the handlers below.
        cancellationToken.ThrowIfCancellationRequested()
        DebugLogger.AppendDebugMessage("FetchImagesAsync SessionKey: " & sessionKey)
        Dim uniqueID As String = Nothing
        Dim relayBaseUrl As String = Nothing
        ' Invoke runs on the UI thread because ActiveControl belongs to the form, and it blocks
        ' until done, so uniqueID and relayBaseUrl are filled in before the URL is built.
        Invoke(
            Sub()
                ' The part after the first underscore becomes uniqueID; for a control named
                ' "btn_42" it is "42", and a name without an underscore leaves uniqueID as
                ' Nothing.
                Dim controlNameParts As String() = ActiveControl.Name.Split("_"c)
                If controlNameParts.Length > 1 Then
                    uniqueID = controlNameParts(1)
                    DebugLogger.AppendDebugMessage("FetchImagesAsync uniqueID: " & uniqueID & " | " & $"{PK} - {userEmail}")
                Else
                    DebugLogger.AppendDebugMessage("FetchImagesAsync: Control Name is not as expected: " & ActiveControl.Name)
                End If
                Dim relayConfig As RelayConfig = jsonSaver.LoadConfig()
                relayBaseUrl = relayConfig.RelayBaseUrl
            End Sub
        )
        ' Only userEmail is escaped; sessionKey, PK, uniqueID and the GUID are placed into the
        ' query as they are.
        Dim Url = $"{relayBaseUrl}/Assist_Relay.ashx?" &
        $"action=receiverFetchImages&sessionKey={sessionKey}&token={PK}&email={Uri.EscapeDataString(userEmail)}&uniqueid={uniqueID}&JWT=1&GUID={Volatile.Read(sGUID)}"

        Dim destBuffer As Byte() = ArrayPool(Of Byte).Shared.Rent(61)
        Dim addBytes As String = ",12121212121212121212121212121212"
        Dim poolBuffer As Byte() = Encoding.UTF8.GetBytes(addBytes)
        Dim isSenderConnectedSet As Boolean = False

        Dim totalTime = Stopwatch.StartNew()

        ' Allocate a buffer large enough to handle your maximum frame data.
        Dim maxFrameSize = 1024 * 1000
        ' Rent may hand back a larger array; only the first headerFrameSize bytes are ever read
        ' from it, and it is reused for every frame.
        Dim frameData As Byte() = ArrayPool(Of Byte).Shared.Rent(maxFrameSize)

        Dim progressQueue = New Queue(Of (DateTime, Long))

        Dim lastPingSend As DateTime = DateTime.Now.AddSeconds(5)
        Dim frameQueue As New Queue(Of (DateTime, Integer))()
        Dim _frameIndex As Integer = 0
        Try
            Try
                Using httpReqMsg As New HttpRequestMessage(HttpMethod.Get, Url)
                    Try
                        If Not String.IsNullOrEmpty(accessToken) Then
                            httpReqMsg.Headers.Authorization = New AuthenticationHeaderValue("Bearer", accessToken)
                            httpReqMsg.Headers.Accept.Add(New MediaTypeWithQualityHeaderValue("application/octet-stream"))
                        End If
                    Catch exH As Exception
                        DebugLogger.AppendDebugMessage($"FetchImagesAsync Add Headers failed: {exH.Message}")
                    End Try

                    ' ResponseHeadersRead makes SendAsync return once headers arrive, so the body
                    ' can be consumed as a live stream instead of being buffered whole.
                    Using HttpResponseMsg As HttpResponseMessage = Await httpClientReceiver.SendAsync(httpReqMsg, HttpCompletionOption.ResponseHeadersRead, cancellationToken).ConfigureAwait(False)
                        ' A 401 or 403 shows the expiry message and completes connectionTcs with
                        ' False; any other non-success status completes it with False silently.
                        If HttpResponseMsg.StatusCode = HttpStatusCode.Unauthorized OrElse
   HttpResponseMsg.StatusCode = HttpStatusCode.Forbidden Then
                            DebugLogger.AppendDebugMessage($"FetchImagesAsync auth failed: {CInt(HttpResponseMsg.StatusCode)} {HttpResponseMsg.ReasonPhrase}")

                            ' Optional UX: only show if we actually sent something
                            If CInt(HttpResponseMsg.StatusCode) <> 0 Then
                                ShowInfoMessage("Sesjonen er utløpt. Start på nytt.")
                            End If
                            DebugLogger.AppendDebugMessage("FetchImagesAsync StatusCode End")
                            connectionTcs.TrySetResult(False)
                            Return
                        ElseIf Not HttpResponseMsg.IsSuccessStatusCode Then
                            DebugLogger.AppendDebugMessage("FetchImagesAsync StatusCode ERROR")
                            connectionTcs.TrySetResult(False)
                            Return
                        End If


                        Using receiveStream As Stream = Await HttpResponseMsg.Content.ReadAsStreamAsync().ConfigureAwait(False)

                            ' An exception inside one pass is logged and the loop moves on to the
                            ' next header read. A broken connection and cancellation go on to the
                            ' outer handlers, and an Exit While also leaves the loop.
                            While receiveStream.CanRead AndAlso Not cancellationToken.IsCancellationRequested
                                Try

                                    cancellationToken.ThrowIfCancellationRequested()
                                    ' CompareExchange with equal values is an atomic read of
                                    ' cancelAllTasks; a value of 1 ends the loop without throwing.
                                    If Interlocked.CompareExchange(cancelAllTasks, 0, 0) = 1 Then
                                        DebugLogger.AppendDebugMessage("FetchImagesAsync Cancel Token")
                                        Exit While
                                    End If
                                    ' A fresh buffer each pass, because a resync may replace it
                                    ' with the array it returns.
                                    Dim headerBuffer As Byte() = New Byte(32 - 1) {}


                                    ' ---- Read & parse header ----
                                    Dim success = Await ReadFullAsync(receiveStream, headerBuffer, 0, headerBuffer.Length, cancellationToken).ConfigureAwait(False)
                                    If headerBuffer Is Nothing OrElse headerBuffer.Length < 32 Then
                                        DebugLogger.AppendDebugMessage("Bad header length!")
                                        Exit While
                                    End If

                                    ' If the first read didn’t get 32 bytes, we have desynced → resync
                                    If Not success Then
                                        DebugLogger.AppendDebugMessage("Failed to read full 32-byte header; attempting resync…")
                                        ' A resync that yields Nothing ends the loop normally,
                                        ' which reaches the Finally cleanup like any other exit.
                                        Dim newHdr = Await TryResyncToNextHeaderAsync(receiveStream, cancellationToken, 262144).ConfigureAwait(False)
                                        If newHdr Is Nothing Then Exit While          ' end connection gracefully
                                        headerBuffer = newHdr                        ' use recovered header
                                    End If

                                    ' Optional but recommended: validate SOF & version before trusting fields
                                    If Not HeaderLooksSane(headerBuffer) Then
                                        DebugLogger.AppendDebugMessage("Header invalid; attempting resync…")
                                        Dim newHdr = Await TryResyncToNextHeaderAsync(receiveStream, cancellationToken, 262144).ConfigureAwait(False)
                                        If newHdr Is Nothing Then Exit While
                                        headerBuffer = newHdr
                                    End If

                                    ' Parse header
                                    Dim headerVersion As Byte = headerBuffer(4)
                                    Dim headerFlags As Byte = headerBuffer(5)

                                    ' Flags (bitmask)
                                    ' 0x01 = addBytes=true
                                    ' 0x02 = IsWebp=true
                                    ' 0x04 = IsAdmin=true
                                    Dim flags As Integer = headerFlags
                                    ' For flags = &H6, isWebp is True, handlingAddBytes is False
                                    ' and the admin bit is set, so the payload is treated as an
                                    ' image.
                                    Dim isWebp As Boolean = ((flags And &H2) <> 0)
                                    Dim handlingAddBytes As Boolean = ((flags And &H1) <> 0)

                                    ' Little-endian integers
                                    Dim x As Integer = ReadInt32LE(headerBuffer, 8)
                                    Dim y As Integer = ReadInt32LE(headerBuffer, 12)
                                    Dim w As Integer = ReadInt32LE(headerBuffer, 16)
                                    Dim h As Integer = ReadInt32LE(headerBuffer, 20)
                                    Dim headerFrameSize As Integer = ReadInt32LE(headerBuffer, 24)
                                    ' A negative or oversized length skips to the next pass
                                    ' without reading any payload, so the following read treats
                                    ' the next 32 stream bytes as a header.
                                    If headerFrameSize < 0 OrElse headerFrameSize > maxFrameSize Then
                                        DebugLogger.AppendDebugMessage("Frame size out of range: " & CStr(headerFrameSize) & "; attempting resync…")
                                        Continue While
                                    End If
                                    Dim frameIndex As Integer = 0
                                    frameIndex = ReadInt32LE(headerBuffer, 28)

                                    ' Gaps are only logged, never rejected: after frame 7, frame 8
                                    ' passes silently while frame 10 logs "7 | 9". The check is
                                    ' skipped while _frameIndex is still 0.
                                    If _frameIndex > 0 And Not (_frameIndex = frameIndex - 1) Then
                                        DebugLogger.AppendDebugMessage("frameIndex out of sync " & CStr(_frameIndex) & " | " & CStr(frameIndex - 1))
                                    End If
                                    _frameIndex = frameIndex

                                    If frameIndex > 0 Then NotifyFrameIndex(frameIndex)

                                    If (flags And &H4) <> 0 Then
                                        ' The admin flag is only ever set to True here; a later
                                        ' header without the bit does not clear it.
                                        Volatile.Write(isSenderAdmin, True)
                                    End If

                                    ' Notify connection established once.
                                    If Not isSenderConnectedSet Then
                                        isSenderConnectedSet = True
                                        Interlocked.Exchange(GlobalVars.isSenderConnected, 1)
                                        BeginInvoke(New Action(AddressOf SessionConnected))
                                    End If

                                    ' ---- Read frame data ----
                                    If Not handlingAddBytes Then
                                        totalTime.Restart()
                                        ' The read must fill exactly headerFrameSize bytes; a
                                        ' short read skips the frame and the stopwatch value is
                                        ' discarded.
                                        Dim success2 = Await ReadFullAsync(receiveStream, frameData, 0, headerFrameSize, cancellationToken).ConfigureAwait(False)
                                        If Not success2 Then
                                            Continue While
                                        End If
                                        Try
                                            Dim frameReadTime As Integer = CInt(totalTime.ElapsedMilliseconds)
                                            ' The frame is copied out because frameData is
                                            ' overwritten by the next frame and returned to the
                                            ' pool in Finally, so queue consumers must own their
                                            ' bytes. A zero size yields an empty array.
                                            Dim fCopy = New Byte(headerFrameSize - 1) {}
                                            Buffer.BlockCopy(frameData, 0, fCopy, 0, headerFrameSize)
                                            updateQueue.Add(Tuple.Create(fCopy, New Rectangle(x, y, w, h), isWebp))
                                            DebugLogger.AppendDebugMessage($"{sessionKey} | Que: {x},{y},{w},{h} |  {headerFrameSize} | {updateQueue.Count} | {frameIndex}")
                                            SafeAccumulateBytes(headerFrameSize)
                                        Catch exs As Exception
                                            DebugLogger.AppendDebugMessage($"FetchImages: {exs.Message}")
                                            Continue While
                                        End Try
                                    Else
                                        ' ---- Handle addBytes ----
                                        Dim addBytesBuf As Byte() = ArrayPool(Of Byte).Shared.Rent(headerFrameSize)
                                        Try
                                            Dim success3 = Await ReadFullAsync(receiveStream, addBytesBuf, 0, headerFrameSize, cancellationToken).ConfigureAwait(False)
                                            If success3 Then
                                                Dim txt As String = Encoding.UTF8.GetString(addBytesBuf, 0, headerFrameSize)
                                                ' BeginInvoke queues HandleAddBytes on the UI thread
                                                ' without waiting, so the stream keeps being read
                                                ' meanwhile.
                                                BeginInvoke(Sub() HandleAddBytes(txt))
                                            End If
                                        Finally
                                            ArrayPool(Of Byte).Shared.Return(addBytesBuf)
                                        End Try
                                    End If

                                    ' ---- Track connection closure for starting next session ----
                                    If Interlocked.CompareExchange(doStartRunning, 0, 0) = 0 Then
                                        Volatile.Write(connectionSuccessful, True)
                                        Interlocked.Exchange(doStartRunning, 1)
                                        connectionTcs.TrySetResult(True)
                                        BeginInvoke(New Action(AddressOf StartRunning))
                                    End If
                                    ' Counts every pass that gets this far, including text
                                    ' payloads and text reads that came up short.
                                    Interlocked.Increment(imageCounter)

                                Catch ex As HttpRequestException
                                    DebugLogger.AppendDebugMessage($"FetchImagesAsync -HttpRequestException")
                                    Throw
                                Catch ex As IOException
                                    DebugLogger.AppendDebugMessage($"FetchImagesAsync -IOException")
                                    Throw
                                Catch ex As SocketException
                                    DebugLogger.AppendDebugMessage($"FetchImagesAsync -SocketException")
                                    Throw
                                Catch ex As Exception When Not TypeOf ex Is OperationCanceledException
                                    DebugLogger.AppendDebugMessage("FetchImagesAsync Error: " & ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
                ' Reached when the loop ends without an exception; TrySetResult has no effect if
                ' the task was already completed.
                connectionTcs.TrySetResult(True)
            Catch ex As HttpRequestException
                ' These three handlers only log; connectionTcs keeps whatever state earlier steps
                ' gave it.
                DebugLogger.AppendDebugMessage($"FetchImagesAsync -HttpRequestException")
            Catch ex As IOException
                DebugLogger.AppendDebugMessage($"FetchImagesAsync -IOException")
            Catch ex As SocketException
                DebugLogger.AppendDebugMessage($"FetchImagesAsync -SocketException")
            Catch ex As OperationCanceledException
                DebugLogger.AppendDebugMessage($"FetchImagesAsync canceled.")
                connectionTcs.TrySetCanceled()
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("FetchImagesAsync Error: " & ex.Message)
                connectionTcs.TrySetCanceled()
            End Try
        Finally
            DebugLogger.AppendDebugMessage($"FetchImagesAsync Completed")
            ' Both pooled buffers are returned on every path, so no reference to frameData may
            ' outlive this method; that is why frames were copied.
            ArrayPool(Of Byte).Shared.Return(frameData)
            ArrayPool(Of Byte).Shared.Return(destBuffer)
            connectionSuccessful = False
            ConnectionReceiveClosed()

            Interlocked.Exchange(doStartRunning, 0)
            ' Invoke blocks this background task until SessionDisconnected has run on the UI
            ' thread.
            Invoke(New Action(AddressOf SessionDisconnected))


        End Try
    End Function


    ''' <summary>
    ''' Reports a frame index to the mouse endpoint as a POST with an empty JSON body and the index
    ''' in the query string. Without a session key nothing is sent, and failures are logged, not
    ''' thrown.
    ''' </summary>
    Private Async Function SendBackFrameIndex(index As Integer) As Task
        Dim sessionKey = sessionKeyValue

        If Not String.IsNullOrEmpty(sessionKey) Then
            Dim reqBody = New StringContent("", System.Text.Encoding.UTF8, "application/json")
            Try
                Await HttpClientMouse.PostAsync($"{URL_Config}/Assist_mouse.ashx?sessionKey={sessionKey}&action=frameIndex&token={PK}&index={index}", reqBody).ConfigureAwait(False)
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("SendBackFrameIndex: " & ex.Message)
            End Try
        End If
    End Function

End Class
