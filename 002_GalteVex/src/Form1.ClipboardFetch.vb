' Receives clipboard content pushed by a server as a Server-Sent Events stream and applies it
' locally. Text and HTML go onto the clipboard, images go to an image setter, and file batches are
' written into a per-session directory and then placed on the clipboard as files.
' FetchClipboardAsync holds one long GET request open, reads each block of an event: line plus its
' data: lines, and dispatches the finished event by its type. File transfer relies on this event
' order: fileCount, then for each file fileReady, its fileData chunks and fileEnd. Locals of the
' method carry the open FileStream, the base64 buffer and the paths across loop passes. Form
' fields read with Volatile decide when reading stops or files are skipped, and UI work is
' marshalled through Invoke.
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Text
Imports System.Text.Json
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Returns only after the stream ends, a stop flag is seen or an error is handled. With no
    ''' argument it uses the form's UniqueID and the senderSide action, and after applying content
    ''' it minimizes the window or pastes. A non-empty sessionKeyValue selects the receiverSide
    ''' action and suppresses both of those steps.
    ''' </summary>
    Private Async Function FetchClipboardAsync(Optional ByVal sessionKeyValue As String = "") As Task

        ' When URL_Config is empty the whole method does nothing, including the cleanup and the
        ' final delay at the end.
        If URL_Config <> "" Then

            ' The form's UniqueID is the default key, and a key passed in replaces it.
            Dim sessionKey = Me.UniqueID
            If sessionKeyValue <> "" Then sessionKey = sessionKeyValue

            DebugLogger.AppendDebugMessage("FetchClipboardAsync: " & sessionKey)
            ' Reached only when UniqueID is empty and no key was passed in. No request is sent, so
            ' the Finally cleanup below does not run either.
            If String.IsNullOrEmpty(sessionKey) Then Exit Function

            ' Both URLs carry the session key and the PK token as query values. The second string
            ' replaces the first only when a key was passed in, so exactly one of senderSide or
            ' receiverSide is requested.
            Dim fetchUrl As String = String.Format("{0}/Assist_Clipboard.ashx?sessionKey={1}&action=senderSide&token={2}",
                                    URL_Config, sessionKey, PK)

            If sessionKeyValue <> "" Then fetchUrl = String.Format("{0}/Assist_Clipboard.ashx?sessionKey={1}&action=receiverSide&token={2}",
                                    URL_Config, sessionKey, PK)

            ' expectedTotal is set by fileCount, and expectedFiles collects the final paths of
            ' committed files. A batch is complete when the list size reaches the total.
            Dim expectedTotal As Integer = 0
            Dim expectedFiles As New List(Of String)()

            ' Holds the base64 text of the file currently being received across all of its
            ' fileData events. It is cleared on fileReady and fileEnd, and it is handed to the
            ' deferred flush if reading stops mid-file.
            Dim sb As New StringBuilder(65536)
            Dim fileName As String = ""
            Dim partialFilePath As String = ""
            Dim finalFilePath As String = ""
            ' base64Size and writtenBytes are only logged. writtenBytes sums the byte counts
            ' returned by the decode-and-write calls for the current file.
            Dim base64Size As Long = 0
            Dim writtenBytes As Long = 0
            ' Set when a part of the current file failed to decode or write; such a file is not
            ' committed.
            Dim fileFailed As Boolean = False

            ' The stream is created on fileReady and used by the fileData handler
            ' until fileEnd flushes and disposes it.
            Dim fs As FileStream = Nothing

            ' State handed over to the cleanup after the request ends
            Dim deferredFs As FileStream = Nothing
            ' These locals receive the stream, the paths and the buffer in Finally. VB does not
            ' allow Await inside Finally, so the awaited flush and the commit run after the Try
            ' block instead.
            Dim deferredPart As String = Nothing
            Dim deferredFinal As String = Nothing
            Dim deferredSb As StringBuilder = Nothing

            ' Per-file progress state. totalChunksToTransfer is the progress maximum,
            ' chunksTransferredSoFar counts finished fileData events, and processedBytes holds the
            ' file's base64Size for estimating the maximum when fileReady gave no chunk count.
            Dim totalChunksToTransfer As Integer = 0
            Dim chunksTransferredSoFar As Integer = 0
            Dim processedBytes As Long = 0

            DebugLogger.AppendDebugMessage("Fetch Clipboard Started " & Volatile.Read(isRunningIMAGE_SERVER) & " | " & Volatile.Read(isSenderConnected))

            Try
                ' An Accept header of text/event-stream asks the server for an SSE response.
                Dim request As New HttpRequestMessage(HttpMethod.Get, fetchUrl)
                request.Headers.Accept.Add(New Net.Http.Headers.MediaTypeWithQualityHeaderValue("text/event-stream"))

                ' ResponseHeadersRead makes SendAsync return as soon as the headers arrive, so the
                ' event stream is read while the server keeps sending rather than being buffered
                ' whole. Because ConfigureAwait(False) lets the rest run on pool threads, all UI
                ' work below goes through Invoke.
                Using response = Await httpClientClipboard _
                                     .SendAsync(request, HttpCompletionOption.ResponseHeadersRead) _
                                     .ConfigureAwait(False)

                    ' A non-success status throws HttpRequestException. That lands in the first
                    ' Catch, so it never sets the restart flag.
                    response.EnsureSuccessStatusCode()
                    Using stream = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                        ' The reader decodes UTF-8 without BOM detection and uses a 64 KB buffer.
                        ' ReadLineAsync strips line terminators, so an empty string is the blank
                        ' line that ends an SSE event.
                        Using reader = New StreamReader(stream, Encoding.UTF8, False, 65536)

                            ' Each pass reads one complete event and acts on it. The loop ends on
                            ' EOF, when cancelAllTasks is set, or when image sharing is not
                            ' running and no receiver is connected.
                            While True
                                If Volatile.Read(cancelAllTasks) = 1 Then
                                    DebugLogger.AppendDebugMessage("Reader loop exit: cancelAllTasks==1")
                                    Exit While
                                End If

                                ' VB evaluates the comparison before Or, so this reads as "image
                                ' server running, or receiver flag equals 1". The loop continues
                                ' while either holds.
                                If Not (Volatile.Read(isRunningIMAGE_SERVER) Or Volatile.Read(isReceiverConnected) = 1) Then
                                    DebugLogger.AppendDebugMessage("Reader loop exit: not sharing and no receiver connected")
                                    Exit While
                                End If

                                Dim eventType As String = Nothing

                                ' Read lines until an "event:" line is found
                                Dim line As String = Nothing
                                ' Lines before the event line are skipped: blank lines, other SSE
                                ' fields such as id:, comments, and any data: line that arrives
                                ' before an event: line.
                                Do
                                    line = Await reader.ReadLineAsync().ConfigureAwait(False)
                                    If line Is Nothing Then
                                        ' EOF — connection closed
                                        Exit While
                                    End If

                                    If line.Length = 0 Then Continue Do

                                    If line.StartsWith("event:", StringComparison.Ordinal) Then
                                        ' Substring(6) removes "event:" and Trim removes the
                                        ' optional space, so "event: fileData" yields "fileData".
                                        ' The comparisons below are ordinal and case-sensitive, so
                                        ' "FileData" matches no case.
                                        eventType = line.Substring(6).Trim()
                                        Exit Do
                                    End If
                                Loop

                                If line Is Nothing Then Exit While

                                ' Reset data for the new event
                                Dim sbData As StringBuilder = Nothing
                                ' Precompute once (no per-line string comparison needed)
                                Dim isFileData As Boolean = String.Equals(eventType, "fileData", StringComparison.Ordinal)
                                ' isFileData and fileDataChars are used only by the progress step
                                ' that runs after the event's data lines are read.
                                Dim fileDataChars As Integer = 0 ' Total base64 characters received for this fileData event

                                ' Read "data:" lines until blank line (end of this SSE event)
                                Dim dataLine As String
                                ' EOF inside an event exits the outer loop directly, so a
                                ' half-received event is never dispatched.
                                Do
                                    dataLine = Await reader.ReadLineAsync().ConfigureAwait(False)
                                    If dataLine Is Nothing Then
                                        ' EOF
                                        Exit While
                                    End If

                                    If dataLine.Length = 0 Then
                                        ' Blank line = end of event
                                        Exit Do
                                    End If

                                    ' Lines inside the event that do not start with data: are
                                    ' ignored. Several data: lines of a non-file event are joined
                                    ' with no separator between them.
                                    If dataLine.StartsWith("data:", StringComparison.Ordinal) Then
                                        ' SSE allows one space after the colon. "data: {...}"
                                        ' gives contentStart 6, "data:{...}" gives 5, and a bare
                                        ' "data:" of length 5 contributes nothing.
                                        Dim contentStart As Integer = 5
                                        If dataLine.Length > contentStart AndAlso dataLine(contentStart) = " "c Then
                                            contentStart += 1
                                        End If

                                        ' Buffer non-fileData event data for JSON parsing (not needed for fileData)
                                        Select Case eventType
                                            Case "fileData"
                                                ' While the user has cancelled, every data line of a
                                                ' fileData event calls CancelClipBoardFilesFromSSE
                                                ' again and its content is discarded.
                                                If Volatile.Read(isFileCopyingCancelled) Then
                                                    CancelClipBoardFilesFromSSE(sessionKey)
                                                    DebugLogger.AppendDebugMessage("File copy is cancelled, skipping chunk.")
                                                    Continue Do
                                                End If

                                                ' No file mid-write: the chunk cannot be stored
                                                If fs Is Nothing OrElse String.IsNullOrEmpty(partialFilePath) Then
                                                    ' fs is Nothing when no fileReady opened a stream,
                                                    ' or when fileReady failed or was skipped. Chunks of
                                                    ' such a file are dropped without setting
                                                    ' fileFailed.
                                                    DebugLogger.AppendDebugMessage("[fileData] No open stream; chunk ignored.")
                                                    Continue Do
                                                End If

                                                If dataLine.Length > contentStart Then
                                                    Try
                                                        ' sb is not cleared between chunks. Whatever the
                                                        ' call with False leaves in it stays for the next
                                                        ' chunk, or for the call with True at fileEnd.
                                                        Dim appendedChars = AppendBase64Payload(sb, dataLine, contentStart)
                                                        fileDataChars += appendedChars

                                                        Dim written = Await ProcessBase64BufferChunkAsync(sb, fs, False).ConfigureAwait(False)
                                                        writtenBytes += written
                                                    Catch ex As Exception
                                                        ' A failed chunk keeps the file from being
                                                        ' committed at fileEnd.
                                                        fileFailed = True
                                                        ' Later chunks of the same file are still decoded
                                                        ' and written; only the commit at fileEnd is
                                                        ' withheld.
                                                        DebugLogger.AppendDebugMessage("[fileData] decode/write failed: " & ex.Message)
                                                    End Try
                                                End If
                                            ' Every other event type collects its data here for
                                            ' JSON parsing after the event ends. sbData stays
                                            ' Nothing when the event carried no data line.
                                            Case Else
                                                ' Lazy init only when needed (reduces GC pressure)
                                                If sbData Is Nothing Then sbData = New StringBuilder(2048)
                                                ' Avoid Substring allocation
                                                If dataLine.Length > contentStart Then
                                                    sbData.Append(dataLine, contentStart, dataLine.Length - contentStart)
                                                End If
                                        End Select

                                        ' A stop request ends reading of this event early. The
                                        ' partial event is still dispatched below, and the outer
                                        ' loop then exits at its first check.
                                        If Volatile.Read(cancelAllTasks) = 1 Then Exit Do
                                    End If
                                Loop

                                ' Handle completed event
                                If isFileData Then
                                    ' This counts fileData events, including ones whose chunks
                                    ' were dropped because no stream was open or the copy was
                                    ' cancelled.
                                    chunksTransferredSoFar += 1
                                    ' Without a chunk count from fileReady, estimate it from the
                                    ' base64 size and the size of the first chunk.
                                    If totalChunksToTransfer = 0 AndAlso processedBytes > 0 AndAlso fileDataChars > 0 Then
                                        ' Example: base64Size 400000 and a first event carrying
                                        ' 65536 characters give 400000 / 65536 ≈ 6.1, rounded up
                                        ' to 7 chunks. This runs at most once per file because
                                        ' totalChunksToTransfer is non-zero afterwards, and
                                        ' Math.Max keeps the result at least 1.
                                        Dim chunkIncrement As Integer = CInt(Math.Ceiling(CDbl(processedBytes) / CDbl(fileDataChars)))
                                        totalChunksToTransfer = Math.Max(1, chunkIncrement)
                                        Invoke(Sub() SetReceiverProgressMaximum(totalChunksToTransfer))
                                    End If
                                    ' Invoke blocks this loop until the UI thread has updated the
                                    ' progress display.
                                    Invoke(Sub() UpdateReceiverProgress(chunksTransferredSoFar))
                                End If

                                Select Case eventType
                                    Case "clipboardtext"
                                        If sbData IsNot Nothing Then
                                            Try
                                                ' The event data is an envelope whose "data"
                                                ' property holds the payload string. If that
                                                ' property is missing, nothing is applied.
                                                Dim jsonDoc As JsonDocument = JsonDocument.Parse(sbData.ToString())
                                                Using jsonDoc
                                                    Dim envelope = jsonDoc.RootElement
                                                    Dim dataEl As JsonElement
                                                    If envelope.TryGetProperty("data", dataEl) Then
                                                        ' Payload is base64 JSON, optionally prefixed "GZ|" (gzip) or "PL|" (plain)
                                                        Dim rawPayload As String = dataEl.GetString()
                                                        Dim payloadPrefix As String = Nothing
                                                        Dim payload As String = rawPayload
                                                        ' A tag is recognised only when the third character
                                                        ' is "|" and the first three are exactly "GZ|" or
                                                        ' "PL|". For example, "GZ|abc" leaves "abc" to be
                                                        ' decompressed, while "XY|abc" keeps all six
                                                        ' characters and is decoded as plain base64.
                                                        If rawPayload IsNot Nothing AndAlso rawPayload.Length >= 3 AndAlso rawPayload(2) = "|"c Then
                                                            Dim tag As String = rawPayload.Substring(0, 3)
                                                            If tag = "GZ|" OrElse tag = "PL|" Then
                                                                payloadPrefix = tag
                                                                payload = rawPayload.Substring(3)
                                                            End If
                                                        End If

                                                        Dim payloadJson As String
                                                        ' Both branches base64-decode, but only GZ| payloads
                                                        ' are gunzipped before UTF-8 decoding. Invalid
                                                        ' base64 or gzip data throws, the Catch below logs
                                                        ' it, and nothing reaches the clipboard.
                                                        If payloadPrefix = "GZ|" Then
                                                            Dim compressed As Byte() = Convert.FromBase64String(payload)
                                                            Using input As New MemoryStream(compressed)
                                                                Using gz As New GZipStream(input, CompressionMode.Decompress)
                                                                    Using output As New MemoryStream()
                                                                        gz.CopyTo(output)
                                                                        payloadJson = Encoding.UTF8.GetString(output.ToArray())
                                                                    End Using
                                                                End Using
                                                            End Using
                                                        Else
                                                            Dim plainBytes As Byte() = Convert.FromBase64String(payload)
                                                            payloadJson = Encoding.UTF8.GetString(plainBytes)
                                                        End If

                                                        Dim payloadDoc As JsonDocument = JsonDocument.Parse(payloadJson)
                                                        Using payloadDoc
                                                            Dim r = payloadDoc.RootElement
                                                            ' A payload without a numeric schema is treated as
                                                            ' schema 1. Schema 2 and above read htmlRaw and
                                                            ' utf8Raw as plain strings, while older schemas
                                                            ' carry base64 in html and utf8.
                                                            Dim schema As Integer = 1
                                                            Dim el As JsonElement
                                                            If r.TryGetProperty("schema", el) AndAlso el.ValueKind = JsonValueKind.Number Then
                                                                schema = el.GetInt32()
                                                            End If
                                                            Dim htmlRaw As String = Nothing
                                                            Dim utf8Raw As String = Nothing
                                                            If schema >= 2 Then
                                                                ' Prefer raw, untouched strings (no Base64)
                                                                If r.TryGetProperty("htmlRaw", el) AndAlso el.ValueKind = JsonValueKind.String Then
                                                                    htmlRaw = el.GetString()
                                                                End If
                                                                If r.TryGetProperty("utf8Raw", el) AndAlso el.ValueKind = JsonValueKind.String Then
                                                                    utf8Raw = el.GetString()
                                                                End If
                                                            Else
                                                                ' Legacy Base64 payloads
                                                                Dim htmlB64 As String = Nothing
                                                                Dim utf8B64 As String = Nothing
                                                                If r.TryGetProperty("html", el) AndAlso el.ValueKind = JsonValueKind.String Then
                                                                    htmlB64 = el.GetString()
                                                                End If
                                                                If r.TryGetProperty("utf8", el) AndAlso el.ValueKind = JsonValueKind.String Then
                                                                    utf8B64 = el.GetString()
                                                                End If
                                                                ' A legacy field that fails to decode is silently
                                                                ' left Nothing, so the other field can still be
                                                                ' applied.
                                                                If Not String.IsNullOrEmpty(htmlB64) Then
                                                                    Try
                                                                        htmlRaw = Encoding.UTF8.GetString(Convert.FromBase64String(htmlB64))
                                                                    Catch
                                                                    End Try
                                                                End If
                                                                If Not String.IsNullOrEmpty(utf8B64) Then
                                                                    Try
                                                                        utf8Raw = Encoding.UTF8.GetString(Convert.FromBase64String(utf8B64))
                                                                    Catch
                                                                    End Try
                                                                End If
                                                            End If

                                                            ' Normalize incoming HTML for Office/Outlook before caching
                                                            Dim htmlNormDiag As String = Nothing
                                                            ' NormalizeIncomingHtmlForPaste returns the HTML to
                                                            ' keep and reports what it did through htmlNormDiag.
                                                            ' That report is logged even when no HTML was
                                                            ' present.
                                                            If Not String.IsNullOrEmpty(htmlRaw) Then
                                                                htmlRaw = NormalizeIncomingHtmlForPaste(htmlRaw, htmlNormDiag)
                                                            End If
                                                            DebugLogger.AppendDebugMessage("HTML normalize:" & If(htmlNormDiag, " [none]"))

                                                            Dim htmlBytes As Byte() = Nothing
                                                            If Not String.IsNullOrEmpty(htmlRaw) Then
                                                                ' The HTML is converted to bytes once here. The UI
                                                                ' step below maps those bytes back to the string
                                                                ' that is handed to setClipboard.
                                                                htmlBytes = BuildCfHtmlBytesUtf8(htmlRaw, "Clipboard Paste (text only)")
                                                            End If

                                                            ' Detect Excel foreground (OpusApp window class) without enumerating windows.
                                                            Dim isExcelForeground As Boolean = False
                                                            ' GetClassName writes the foreground window's class
                                                            ' into the 256-character buffer and returns its
                                                            ' length. A zero return or any exception leaves
                                                            ' isExcelForeground False.
                                                            Try
                                                                Dim foregroundWindow As IntPtr = GetForegroundWindow()
                                                                Dim cls As New StringBuilder(256)
                                                                If GetClassName(foregroundWindow, cls, cls.Capacity) > 0 Then
                                                                    isExcelForeground = String.Equals(cls.ToString(), "OpusApp",
                                                                        StringComparison.OrdinalIgnoreCase)
                                                                End If
                                                            Catch
                                                            End Try

                                                            ' hasHtml is False when no HTML arrived or when the
                                                            ' built byte array is empty.
                                                            Dim hasHtml = htmlBytes IsNot Nothing AndAlso htmlBytes.Length > 0

                                                            ' All clipboard and form-field work runs
                                                            ' synchronously on the UI thread, using values
                                                            ' captured from this event.
                                                            Invoke(Sub()
                                                                       ' ignoreClipboardChange is False while setClipboard
                                                                       ' runs. It becomes True only afterwards, together
                                                                       ' with script_old_clipboard being set to the applied
                                                                       ' value.
                                                                       ignoreClipboardChange = False

                                                                       ' Ensure synthetic A→V is not attributed to Notepad
                                                                       lastOpenAppTitle = ""

                                                                       Dim data As Object = Nothing
                                                                       Dim prefer = ClipboardFormat.Text
                                                                       ' Text is the default. HTML is chosen only when
                                                                       ' HTMLTextFromWebsites accepts the plain text and
                                                                       ' HTML bytes also exist.
                                                                       If HTMLTextFromWebsites(utf8Raw) Then prefer = ClipboardFormat.Html

                                                                       ' With Excel in front, HTML is set if present;
                                                                       ' without HTML nothing is set and only utf8Raw is
                                                                       ' recorded. Elsewhere, HTML is set when preferred
                                                                       ' and present, otherwise plain text is set, which is
                                                                       ' Nothing if neither text field arrived.
                                                                       If isExcelForeground Then
                                                                           ' In Excel we only serve our cached HTML; no plain Unicode Text
                                                                           If hasHtml Then
                                                                               Dim htmlString = MapCachedHtmlBytesToStringRelaxed(htmlBytes, Encoding.UTF8)
                                                                               data = htmlString
                                                                               setClipboard(htmlString, False, ClipboardFormat.Html, "Data.vb (receiver path)")
                                                                           Else
                                                                               ' No HTML in Excel → do not set plain Unicode Text
                                                                               data = utf8Raw
                                                                           End If
                                                                       Else
                                                                           If prefer = ClipboardFormat.Html AndAlso hasHtml Then
                                                                               Dim htmlString = MapCachedHtmlBytesToStringRelaxed(htmlBytes, Encoding.UTF8)
                                                                               data = htmlString
                                                                               setClipboard(htmlString, False, ClipboardFormat.Html, "Data.vb (receiver path)")
                                                                           Else
                                                                               data = utf8Raw
                                                                               setClipboard(utf8Raw, False, ClipboardFormat.Text, "Data.vb (receiver path)")
                                                                           End If
                                                                       End If

                                                                       ' Stash and mark current content
                                                                       ignoreClipboardChange = True
                                                                       ' script_old_clipboard keeps the value just applied.
                                                                       ' It is blanked when the title of the last opened
                                                                       ' application, or of the clipboard's source
                                                                       ' application, contains any entry of
                                                                       ' appExclusionListLower.
                                                                       script_old_clipboard = data

                                                                       Dim lastOpen = getLastOpenApplicationTitle.ToLowerInvariant()
                                                                       If appExclusionListLower.Any(Function(s) lastOpen.Contains(s)) Then script_old_clipboard = ""

                                                                       Dim lastClip = getClipboardApplicationTitle.ToLowerInvariant()
                                                                       If appExclusionListLower.Any(Function(s) lastClip.Contains(s)) Then script_old_clipboard = ""
                                                                   End Sub)

                                                            ' The 160 ms wait happens before minimizing. On the
                                                            ' receiverSide path, where a key was passed in, the
                                                            ' window is left as it is.
                                                            Await Task.Delay(160)
                                                            If sessionKeyValue = "" Then
                                                                Invoke(Sub() MinimizeWindowAndTray())
                                                            End If
                                                        End Using
                                                    End If
                                                End Using
                                            Catch ex As Exception
                                                DebugLogger.AppendDebugMessage("clipboardtext parse/apply failed: " & ex.Message)
                                            End Try
                                        End If

                                    ' The image JSON needs a non-empty "data" base64 string, and
                                    ' "mime" defaults to image/png when it is absent or blank. Bad
                                    ' base64 throws here and is logged.
                                    Case "clipboardimage"
                                        Try
                                            If sbData IsNot Nothing Then
                                                Dim imgDoc As JsonDocument = JsonDocument.Parse(sbData.ToString())
                                                Using imgDoc
                                                    Dim imageMime As String
                                                    Dim imageBytes As Byte()
                                                    Dim imageRoot = imgDoc.RootElement
                                                    Dim dataBase64 As JsonElement
                                                    If imageRoot.TryGetProperty("data", dataBase64) Then
                                                        Dim base64Text As String = dataBase64.GetString()
                                                        If Not String.IsNullOrEmpty(base64Text) Then
                                                            imageMime = "image/png"
                                                            Dim mimeEl As JsonElement
                                                            If imageRoot.TryGetProperty("mime", mimeEl) Then
                                                                Dim m = mimeEl.GetString()
                                                                If Not String.IsNullOrWhiteSpace(m) Then
                                                                    imageMime = m
                                                                End If
                                                            End If
                                                            imageBytes = Convert.FromBase64String(base64Text)
                                                            ' The image is applied on a pool task that is not
                                                            ' awaited. The reader moves on to the next event at
                                                            ' once, and errors inside that task are not caught
                                                            ' here.
                                                            Task.Run(Function() SetClipboardImageFromBytesAsync(imageBytes, imageMime))
                                                        End If
                                                    End If
                                                End Using
                                            End If
                                        Catch ex As Exception
                                            DebugLogger.AppendDebugMessage("clipboardimage parse/apply failed: " & ex.Message)
                                        End Try

                                    ' fileCount starts a new batch by removing old files from the
                                    ' session directory first. The list and total are then reset
                                    ' even if the JSON below fails to parse, which leaves
                                    ' expectedTotal at 0.
                                    Case "fileCount"
                                        Await DeleteAllFilesInSessionDirectoryAsync(sessionKey)
                                        ' Reset per-prompt file-copy cancel so the pending prompt can be approved again
                                        Volatile.Write(isFileCopyingCancelled, False)
                                        expectedFiles.Clear()
                                        expectedTotal = 0
                                        If sbData IsNot Nothing Then
                                            Try
                                                Dim jsonDoc2 As JsonDocument = JsonDocument.Parse(sbData.ToString())
                                                Using jsonDoc2
                                                    Dim root2 = jsonDoc2.RootElement
                                                    If root2.TryGetProperty("totalFiles", Nothing) Then
                                                        ' totalFiles must be a JSON number. A string value
                                                        ' throws and is logged, which leaves expectedTotal
                                                        ' at 0 and the blue border not started.
                                                        expectedTotal = root2.GetProperty("totalFiles").GetInt32()

                                                        ' Optional total size of all files
                                                        Dim totalFileSizeValue As Long = 0
                                                        If root2.TryGetProperty("totalFileSize", Nothing) Then
                                                            totalFileSizeValue = root2.GetProperty("totalFileSize").GetInt64()
                                                        End If

                                                        ' Format size string for UI (KB/MB with 2 decimal places)
                                                        Dim sizeUnit As String
                                                        ' Example: 1536 bytes gives 1.5, shown as "1.50 KB",
                                                        ' and 3145728 bytes gives 3, shown as "3.00 MB". A
                                                        ' missing totalFileSize shows "0.00 KB".
                                                        If totalFileSizeValue < 1048576 Then ' < 1MB
                                                            sizeUnit = $"{Math.Round(totalFileSizeValue / 1024, 3):F2} KB"
                                                        Else ' >= 1MB
                                                            sizeUnit = $"{Math.Round(totalFileSizeValue / 1048576, 3):F2} MB"
                                                        End If

                                                        Invoke(Sub() BeginBlueBorderInvoker(expectedTotal, sizeUnit))
                                                        DebugLogger.AppendDebugMessage($"Expecting {expectedTotal} files.")
                                                    End If
                                                End Using
                                            Catch ex As Exception
                                                DebugLogger.AppendDebugMessage("fileCount parse failed: " & ex.Message)
                                            End Try
                                        End If

                                    Case "fileUploading"
                                        ' Show the sending size under the blue border during the download phase
                                        If sbData IsNot Nothing Then
                                            Try
                                                Dim jsonDocSize As JsonDocument = JsonDocument.Parse(sbData.ToString())
                                                Using jsonDocSize
                                                    Dim rootSize = jsonDocSize.RootElement

                                                    ' GetRawText keeps the quotes of a JSON string and
                                                    ' Trim removes them, so both "3" and 3 become the
                                                    ' text 3. Without totalFiles in the event, the count
                                                    ' from fileCount is shown instead.
                                                    Dim files As String = If(rootSize.TryGetProperty("files", Nothing),
                                                        rootSize.GetProperty("files").GetRawText().Trim(""""c),
                                                        "")

                                                    Dim totalFiles As String = If(rootSize.TryGetProperty("totalFiles", Nothing),
                                                        rootSize.GetProperty("totalFiles").GetRawText().Trim(""""c),
                                                        expectedTotal.ToString())

                                                    Invoke(Sub() ShowReceiverFileSizeUnderBorderInvoker(files, totalFiles))
                                                End Using
                                            Catch ex As Exception
                                                DebugLogger.AppendDebugMessage("fileUploading parse failed: " & ex.Message)
                                            End Try
                                        End If

                                    ' A cancelled copy skips this file without opening a stream.
                                    ' The cancel flag stays set until the next fileCount, batch
                                    ' completion or exit, so the chunks that follow are dropped as
                                    ' well.
                                    Case "fileReady"
                                        ' If the user locally copied/cut, stop processing incoming files
                                        If Volatile.Read(isFileCopyingCancelled) Then
                                            CancelClipBoardFilesFromSSE(sessionKey)
                                            DebugLogger.AppendDebugMessage("File copy is cancelled, skipping file.")
                                            Exit Select
                                        End If

                                        ' An empty expectedFiles list means this is the first file
                                        ' of the batch, so the download-phase display is switched
                                        ' on only once per batch.
                                        If expectedFiles.Count = 0 Then
                                            Invoke(Sub() ReceiverFileSizeUnderBorderInvoker())
                                        End If

                                        ' Reset chunk progress counters for the new file
                                        fileFailed = False
                                        ' Counters are reset before parsing, so a failed fileReady
                                        ' leaves the progress at zero rather than at the previous
                                        ' file's values.
                                        chunksTransferredSoFar = 0
                                        totalChunksToTransfer = 0
                                        processedBytes = 0

                                        ' A stream is still open here only if the previous file
                                        ' never got its fileEnd. It is closed, and its .part file
                                        ' stays on disk uncommitted because the paths are
                                        ' overwritten below.
                                        Try
                                            ' Close any leftover stream from the previous file
                                            If fs IsNot Nothing Then
                                                Try
                                                    Await fs.FlushAsync().ConfigureAwait(False)
                                                Catch
                                                End Try
                                                Try
                                                    fs.Dispose()
                                                Catch
                                                End Try
                                                fs = Nothing
                                            End If

                                            ' Parse fileName and base64Size from sbData
                                            Dim fileReadyDoc As JsonDocument = JsonDocument.Parse(If(sbData IsNot Nothing, sbData.ToString(), "{}"))
                                            Using fileReadyDoc
                                                Dim fileReadyRoot = fileReadyDoc.RootElement
                                                ' fileName and base64Size are required and the chunk
                                                ' count is optional. Without event data "{}" is
                                                ' parsed, GetProperty("fileName") throws, and the
                                                ' Catch leaves fs Nothing, so this file's chunks are
                                                ' ignored.
                                                fileName = SanitizeFileName(fileReadyRoot.GetProperty("fileName").GetString())
                                                base64Size = fileReadyRoot.GetProperty("base64Size").GetInt64()
                                                processedBytes = base64Size
                                                If fileReadyRoot.TryGetProperty("chunks", Nothing) Then
                                                    totalChunksToTransfer = fileReadyRoot.GetProperty("chunks").GetInt32()
                                                ElseIf fileReadyRoot.TryGetProperty("chunkBytes", Nothing) AndAlso fileReadyRoot.TryGetProperty("fileSize", Nothing) Then
                                                    ' No chunks field: compute from chunkBytes + fileSize
                                                    Dim cbBytes As Integer = fileReadyRoot.GetProperty("chunkBytes").GetInt32()
                                                    Dim fSize As Long = fileReadyRoot.GetProperty("fileSize").GetInt64()
                                                    ' Example: fileSize 1000000 and chunkBytes 262144
                                                    ' give 3.81, rounded up to 4 chunks. A chunkBytes of
                                                    ' 0 makes CInt throw, and the Catch below treats it
                                                    ' as a failed fileReady.
                                                    totalChunksToTransfer = CInt(Math.Ceiling(CDbl(fSize) / CDbl(cbBytes)))
                                                Else
                                                    totalChunksToTransfer = 0
                                                End If
                                            End Using

                                            ' Build paths: part file while writing, final path for rename
                                            Dim clipboardPartDir As String = GetClipboardSessionDir(sessionKey)
                                            ' The name has already passed through SanitizeFileName
                                            ' before it is joined to the session directory. Data
                                            ' is written to name.part until fileEnd renames it.
                                            finalFilePath = Path.Combine(clipboardPartDir, fileName)
                                            partialFilePath = finalFilePath & ".part"
                                            sb.Clear()
                                            writtenBytes = 0

                                            ' FileMode.Create truncates any existing .part of the
                                            ' same name. FileShare.Read lets others read while the
                                            ' file is written, and the last argument enables
                                            ' asynchronous I/O for the awaited writes.
                                            fs = New FileStream(partialFilePath,
                                                                FileMode.Create, FileAccess.Write,
                                                                FileShare.Read, 128 * 1024, True)
                                            ' Names longer than 25 characters are cut. For
                                            ' example, a 30-character name shows its first 25
                                            ' characters followed by "...".
                                            Dim displayName As String = If(fileName.Length > 25, fileName.Substring(0, 25) & "...", fileName)
                                            Dim statusText As String = $"Mottar: {displayName}"
                                            ' The progress maximum is the chunk count when known.
                                            ' Otherwise 100 is used until the first fileData event
                                            ' estimates a count.
                                            If totalChunksToTransfer > 0 Then
                                                ResetProgressUI(totalChunksToTransfer, statusText)
                                            Else
                                                ResetProgressUI(100, statusText)
                                            End If
                                            DebugLogger.AppendDebugMessage($"[fileReady] {fileName} → .part: {partialFilePath}, base64Size={base64Size}")
                                        Catch ex As Exception
                                            DebugLogger.AppendDebugMessage("fileReady failed: " & ex.Message)
                                            If fs IsNot Nothing Then
                                                Try
                                                    fs.Dispose()
                                                Catch
                                                End Try
                                                fs = Nothing
                                            End If
                                        End Try

                                    ' fileEnd writes any remaining buffered base64, always
                                    ' disposes the stream, and then commits the .part file unless
                                    ' a chunk failed.
                                    Case "fileEnd"
                                        ' Flush any remaining base64 chars from the StringBuilder to the file
                                        If fs IsNot Nothing Then
                                            Try
                                                Dim flushedBytes = Await ProcessBase64BufferChunkAsync(sb, fs, True).ConfigureAwait(False)
                                                writtenBytes += flushedBytes
                                                Try
                                                    Await fs.FlushAsync().ConfigureAwait(False)
                                                Catch
                                                End Try
                                            Catch exFlush As Exception
                                                fileFailed = True
                                                DebugLogger.AppendDebugMessage("[fileEnd] decode/write failed: " & exFlush.Message)
                                            Finally
                                                Try
                                                    fs.Dispose()
                                                Catch
                                                End Try
                                                fs = Nothing
                                            End Try
                                        End If

                                        ' sb is cleared even when no stream was open, so no
                                        ' buffered text carries over into the next file.
                                        sb.Clear()

                                        ' Parse file times
                                        Dim fileTimesCreated As String = Nothing
                                        Dim fileTimesModified As String = Nothing
                                        ' createdDate and modifiedDate are optional strings. A
                                        ' parse failure is logged, and the file is still committed
                                        ' without its times.
                                        If sbData IsNot Nothing Then
                                            Try
                                                Dim sbDoc As JsonDocument = JsonDocument.Parse(sbData.ToString())
                                                Using sbDoc
                                                    Dim fileTimesRoot = sbDoc.RootElement
                                                    If fileTimesRoot.TryGetProperty("createdDate", Nothing) Then fileTimesCreated = fileTimesRoot.GetProperty("createdDate").GetString()
                                                    If fileTimesRoot.TryGetProperty("modifiedDate", Nothing) Then fileTimesModified = fileTimesRoot.GetProperty("modifiedDate").GetString()
                                                End Using
                                            Catch exTS As Exception
                                                DebugLogger.AppendDebugMessage($"[fileEnd] Timestamp parse failed: {exTS.Message}")
                                            End Try
                                        End If

                                        ' AndAlso short-circuits, so a failed file is never
                                        ' renamed and its .part stays in the session directory.
                                        Dim committed As Boolean = Not fileFailed AndAlso CommitTempFile(partialFilePath, finalFilePath)

                                        ' A failed commit does not add to expectedFiles, so the
                                        ' batch cannot reach expectedTotal and its files are not
                                        ' placed on the clipboard.
                                        If Not committed Then
                                            DebugLogger.AppendDebugMessage($"[fileEnd] Commit failed: {partialFilePath} → {finalFilePath}")
                                            fileName = ""
                                            partialFilePath = ""
                                            finalFilePath = ""
                                            base64Size = 0
                                            writtenBytes = 0
                                        Else
                                            ' Apply file times after commit
                                            Try
                                                If Not String.IsNullOrEmpty(fileTimesCreated) Then
                                                    Dim t As DateTime
                                                    ' DateTime.TryParse uses the current culture. A text
                                                    ' it cannot parse, or a file whose times cannot be
                                                    ' set, is skipped silently.
                                                    If DateTime.TryParse(fileTimesCreated, t) Then
                                                        Try : File.SetCreationTime(finalFilePath, t) : Catch : End Try
                                                    End If
                                                End If
                                                If Not String.IsNullOrEmpty(fileTimesModified) Then
                                                    Dim t As DateTime
                                                    If DateTime.TryParse(fileTimesModified, t) Then
                                                        Try : File.SetLastWriteTime(finalFilePath, t) : Catch : End Try
                                                    End If
                                                End If
                                            Catch
                                            End Try

                                            Dim fileSize As Long = 0
                                            Try : fileSize = New FileInfo(finalFilePath).Length : Catch : End Try

                                            DebugLogger.AppendDebugMessage($"[fileEnd] Saved: {finalFilePath} | bytes={fileSize} (written={writtenBytes})")
                                            ' Completion needs a positive expectedTotal; with 0,
                                            ' files are committed but never placed on the
                                            ' clipboard. Example: with totalFiles 3, the third
                                            ' commit makes the count 3 and completes the batch.
                                            expectedFiles.Add(finalFilePath)
                                            ' Show file count below blue border
                                            Invoke(Sub() ShowReceiverFileCountUnderBorder(expectedFiles.Count, expectedTotal))
                                            ' Check if all expected files have arrived
                                            If expectedFiles.Count >= expectedTotal AndAlso expectedTotal > 0 Then
                                                DebugLogger.AppendDebugMessage($"All {expectedTotal} files received.")
                                                Invoke(Sub() ReceiverSideExpectedFilesCompleted(expectedTotal))
                                                ' Re-arm file-copy cancel for the next pending prompt
                                                Volatile.Write(isFileCopyingCancelled, False)
                                                ' Copy received files to the system clipboard
                                                CopyFilesToClipboard(expectedFiles)
                                                ' CopyFilesToClipboard receives the list before it
                                                ' is cleared. SimulateCtrlV runs only on the
                                                ' senderSide path, where no key was passed in.
                                                If sessionKeyValue = "" Then SimulateCtrlV()
                                                expectedFiles.Clear()
                                                Invoke(Sub() ResetReceiverClipboardUI())
                                            End If
                                            ' Per-file state is cleared, so after a normal fileEnd
                                            ' the Finally handover finds no open file.
                                            fileName = ""
                                            partialFilePath = ""
                                            finalFilePath = ""
                                            base64Size = 0
                                            writtenBytes = 0
                                        End If

                                End Select

                                ' A 5 ms pause follows every event, including fileData events.
                                Await Task.Delay(5).ConfigureAwait(False)

                            End While

                            DebugLogger.AppendDebugMessage("FetchClipboardAsync: End of reader loop reached.")
                        End Using
                    End Using
                End Using

            Catch ex As HttpRequestException
                ' HTTP failures are only logged. The restart-flag path below runs only for other
                ' exceptions.
                DebugLogger.AppendDebugMessage("HTTP error while fetching clipboard: " & ex.Message & " | Stack Trace: " & ex.StackTrace)

            Catch ex As Exception
                DebugLogger.AppendDebugMessage("General error while fetching clipboard: " & ex.Message & " | Stack Trace: " & ex.StackTrace)
                ' When running as a service, a general failure blocks this thread for a random 0
                ' to 120000 ms and then records a restart request for the session key. This
                ' happens inside Catch, so the wait completes before Finally runs.
                If Volatile.Read(startedAsService) Then
                    Dim rnd As New Random()
                    Dim maxRange = 2 * 60 * 1000 ' = 2min = 120 sec
                    Thread.Sleep(rnd.Next(0, maxRange + 1))
                    WriteRestartFlag.Save(sessionKey, "FetchClipboard")
                End If

            Finally
                ' The cancel flag is cleared on every exit after the request started, including a
                ' normal EOF.
                Try
                    ' Reset file copy cancel state and unlock the UI
                    Volatile.Write(isFileCopyingCancelled, False)
                    ' Runs on every exit after the request started, including EOF, cancellation
                    ' and errors. Without a window handle (app closing) the open file below is
                    ' still handed on.
                    Try
                        ' Only InvalidOperationException is caught here. Any other exception from
                        ' the UI call skips to the outer Catch, and the file handover below is
                        ' then skipped.
                        Invoke(Sub() ReceiverSideExpectedFilesReceivedCancelled())
                    Catch exForm As InvalidOperationException
                        DebugLogger.AppendDebugMessage("InvalidOperationException when invoking ReceiverSideExpectedFilesReceivedCancelled: " & exForm.Message)
                    End Try

                    ' Unconditionally hide the mouseOverlayForm
                    Try
                        ' Invoke throws InvalidOperationException when the form's handle is gone
                        ' or not yet created.
                        ' The overlay exists only once it has been shown (not on the controlling side).
                        Invoke(Sub() If mouseOverlayForm IsNot Nothing Then mouseOverlayForm.Visible = False)
                    Catch exForm As InvalidOperationException
                        DebugLogger.AppendDebugMessage("InvalidOperationException when invoking mouseOverlayForm: " & exForm.Message)
                    End Try

                    ' Hand over any open FileStream and its paths to the cleanup below
                    deferredFs = fs : fs = Nothing
                    deferredPart = partialFilePath : partialFilePath = ""
                    deferredFinal = finalFilePath : finalFilePath = ""
                    ' sb is swapped for an empty builder so the deferred flush owns the original
                    ' buffer, including any base64 the interrupted file still had pending.
                    deferredSb = sb : sb = New StringBuilder(0)
                Catch exFinally As Exception
                    DebugLogger.AppendDebugMessage("General error while cleaning up clipboard (Finally): " & exFinally.Message & " | " & exFinally.StackTrace)
                End Try
            End Try

            ' Flush and dispose a stream left open by an interrupted transfer
            If deferredFs IsNot Nothing Then
                Try
                    ' Only a transfer cut off between fileReady and fileEnd leaves a stream here.
                    ' Its buffered base64 is written with the final flag before the stream is
                    ' disposed.
                    Await ProcessBase64BufferChunkAsync(deferredSb, deferredFs, True).ConfigureAwait(False)
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("Deferred flush failed: " & ex.Message)
                Finally
                    Try : deferredFs.Dispose() : Catch : End Try
                End Try
            End If

            ' Move a leftover .part file to the expected filename
            If Not String.IsNullOrEmpty(deferredPart) AndAlso File.Exists(deferredPart) Then
                ' A leftover .part is renamed to its final name even though fileEnd never arrived,
                ' so the file holds only what was written before the stop. It is not added to
                ' expectedFiles and not placed on the clipboard.
                If Not CommitTempFile(deferredPart, deferredFinal) Then
                    DebugLogger.AppendDebugMessage($"Deferred commit failed: {deferredPart} → {deferredFinal}")
                End If
            End If

            ' The method waits a further 500 ms after cleanup before it returns.
            Await Task.Delay(500).ConfigureAwait(False)
            DebugLogger.AppendDebugMessage("FetchClipboardAsync STOPPED!")

        End If
    End Function

End Class
