' Stand-in for the Wellenia Assist relay server, which is not part of this repository. It serves
' Assist_Relay.ashx, Assist_Mouse.ashx, Assist_Cursor.ashx, Assist_Clipboard.ashx and the sign-in
' start page azure.aspx on 127.0.0.1, keeps every session in memory and relays between the side
' that shares its screen ("sender") and the side that controls it ("receiver").
' Usage: RelayServer.exe <port> [--user name@domain] [--password pw] [--require-auth]
Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading

Public Module Program
    Private Class Session
        Public Hash As String = ""
        Public Permanent As Boolean
        Public AppVer As String = ""
        Public Email As String = ""
        Public Guid As String = ""
        Public ReceiverEmail As String = ""
        Public LastSenderSeen As DateTime = DateTime.MinValue
        Public ReceiverStreams As Integer
        Public Frames As New BlockingCollection(Of Byte())()
        Public Mouse As New BlockingCollection(Of String)()
        Public LastFrameIndex As Integer
        Public Cursor As Byte()
        Public CursorInfo As String = ""
        Public ToSender As New BlockingCollection(Of String)()
        Public ToReceiver As New BlockingCollection(Of String)()
        Public CancelToSender As Boolean
        Public CancelToReceiver As Boolean
        Public ReceiverGone As New CancellationTokenSource()
        Public Closed As New CancellationTokenSource()
    End Class

    Private ReadOnly Sessions As New ConcurrentDictionary(Of String, Session)()
    Private ReadOnly Registered As New ConcurrentDictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly Tokens As New ConcurrentDictionary(Of String, String)()
    Private SignInUser As String = "user@example.org"
    Private Password As String = Nothing
    Private RequireAuth As Boolean

    Sub Main(args As String())
        Dim port = If(args.Length > 0, CInt(args(0)), 8088)
        For i = 1 To args.Length - 1
            Select Case args(i)
                Case "--user" : i += 1 : SignInUser = args(i)
                Case "--password" : i += 1 : Password = args(i)
                Case "--require-auth" : RequireAuth = True
            End Select
        Next
        Registered(SignInUser) = "sign-in user"
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Relay stand-in listening on http://127.0.0.1:{port}/")
        ' The app's "Url" setting for this address, encrypted for this machine as the app reads it.
        Dim setting = Convert.ToBase64String(ProtectedData.Protect(Encoding.UTF8.GetBytes($"http://127.0.0.1:{port}"), Nothing, DataProtectionScope.LocalMachine))
        Console.WriteLine("Url setting: " & setting)
        While True
            Dim context = listener.GetContext()
            Task.Run(Sub() Handle(context))
        End While
    End Sub

    Private Function GetSession(key As String) As Session
        Return Sessions.GetOrAdd(If(key, ""), Function(k) New Session())
    End Function

    Private Sub Reply(context As HttpListenerContext, status As Integer, body As String)
        Try
            context.Response.StatusCode = status
            Dim bytes = Encoding.UTF8.GetBytes(body)
            context.Response.ContentType = "text/plain; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Catch ex As Exception
            Console.WriteLine("Reply: " & ex.Message)
        End Try
    End Sub

    Private Function ReadBody(context As HttpListenerContext) As Byte()
        Using ms As New MemoryStream()
            context.Request.InputStream.CopyTo(ms)
            Return ms.ToArray()
        End Using
    End Function

    Private Function Json(s As String) As String
        Dim sb As New StringBuilder("""")
        For Each c In If(s, "")
            Select Case c
                Case """"c : sb.Append("\""")
                Case "\"c : sb.Append("\\")
                Case Else
                    If AscW(c) < 32 Then sb.Append("\u" & AscW(c).ToString("x4")) Else sb.Append(c)
            End Select
        Next
        Return sb.Append("""").ToString()
    End Function

    Private Sub Handle(context As HttpListenerContext)
        Dim q = context.Request.QueryString
        Dim page = context.Request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant()
        Dim action = If(q("action"), "")
        Dim key = If(q("sessionKey"), "")
        Console.WriteLine($"{context.Request.HttpMethod} {page} {action} {key}")
        Try
            Select Case page
                Case "azure.aspx"
                    Dim token = System.Guid.NewGuid().ToString("N")
                    Tokens(token) = SignInUser
                    Dim host = context.Request.Url.Authority
                    context.Response.Redirect($"https://{host}/assist-finish.html#upn={Uri.EscapeDataString(SignInUser.Replace("@", "_"))}&assist_token={token}")
                    context.Response.Close()
                Case "assist_relay.ashx" : Relay(context, action, key)
                Case "assist_mouse.ashx" : Mouse(context, action, key)
                Case "assist_cursor.ashx"
                    Dim s = GetSession(key)
                    s.Cursor = ReadBody(context)
                    s.CursorInfo = If(q("info"), "")
                    Reply(context, 200, "OK")
                Case "assist_clipboard.ashx" : ClipboardAction(context, action, key)
                Case Else : Reply(context, 404, "Not found")
            End Select
        Catch ex As Exception
            Console.WriteLine($"{action}: {ex.Message}")
            Reply(context, 500, ex.Message)
        End Try
    End Sub

    Private Sub Relay(context As HttpListenerContext, action As String, key As String)
        Dim q = context.Request.QueryString
        Dim s As Session = Nothing
        Select Case action
            Case "validateUniqueID"
                If key.Length <> 6 OrElse Not key.All(AddressOf Char.IsDigit) Then Reply(context, 400, "Ugyldig ID") : Return
                s = GetSession(key)
                Dim hash = If(q("hash"), "")
                If s.Hash <> "" AndAlso s.Hash <> hash Then Reply(context, 409, "ID-en er i bruk på en annen PC") : Return
                s.Hash = hash
                s.Permanent = q("tmp") = "0"
                s.AppVer = If(q("appver"), "")
                s.Email = If(q("email"), "")
                s.Guid = If(q("GUID"), "")
                Reply(context, 200, key)
            Case "getKey" : Reply(context, 200, GetSession(key).Guid)
            Case "getSenderAppVer" : Reply(context, 200, GetSession(key).AppVer)
            Case "getSenderEmailList"
                If GetSession(key).Email.Equals(If(q("email"), ""), StringComparison.OrdinalIgnoreCase) Then Reply(context, 200, "1") Else Reply(context, 404, "0")
            Case "getSenderIsDisabled" : Reply(context, 200, "0")
            Case "getSenderIsPermanentID" : Reply(context, 200, If(GetSession(key).Permanent, "1", "0"))
            Case "getReceiverIsSystemsUser"
                If Registered.ContainsKey(If(q("usereMail"), "")) Then Reply(context, 200, "1") Else Reply(context, 403, "0")
            Case "getRequireAuthenticationAlways" : Reply(context, 200, If(RequireAuth, "1", "0"))
            Case "getSenderConnected"
                Reply(context, 200, If(DateTime.UtcNow - GetSession(key).LastSenderSeen < TimeSpan.FromSeconds(5), "1", "0"))
            Case "getSenderPasswordRequired" : Reply(context, 200, If(Password Is Nothing, "0", "1"))
            Case "verifyPassword"
                Dim given = ""
                Try
                    given = Encoding.UTF8.GetString(ProtectedData.Unprotect(Convert.FromBase64String(Encoding.UTF8.GetString(ReadBody(context))), Nothing, DataProtectionScope.LocalMachine))
                Catch
                End Try
                If Password IsNot Nothing AndAlso given = Password Then Reply(context, 200, "OK") Else Reply(context, 403, "Feil passord")
            Case "receiverUserInfo"
                GetSession(key).ReceiverEmail = If(q("email"), "")
                Reply(context, 200, "OK")
            Case "register"
                Dim email = If(q("email"), "")
                If email = "" Then Reply(context, 400, "E-postadressen mangler.") : Return
                If Registered.TryAdd(email, If(q("name"), "")) Then Reply(context, 200, "OK") Else Reply(context, 409, $"{email} er allerede registrert.")
            Case "senderFrame"
                s = GetSession(key)
                s.LastSenderSeen = DateTime.UtcNow
                Dim body = ReadBody(context)
                Dim connected = Volatile.Read(s.ReceiverStreams) > 0
                ' Every frame is kept: after the first, a frame holds only what changed.
                If connected Then s.Frames.Add(body)
                Console.WriteLine($"  frame of {body.Length} bytes")
                Reply(context, 200, If(connected, "1", "0"))
            Case "receiverFetchImages" : StreamFrames(context, GetSession(key))
            Case "closingReceiver"
                If Sessions.TryGetValue(key, s) Then
                    Dim gone = s.ReceiverGone
                    s.ReceiverGone = New CancellationTokenSource()
                    gone.Cancel()
                End If
                Reply(context, 200, "OK")
            Case "closingSender"
                If Sessions.TryRemove(key, s) Then s.Closed.Cancel()
                Reply(context, 200, "OK")
            Case Else : Reply(context, 400, "Unknown action")
        End Select
    End Sub

    ' The frames the sender posts, in the order posted, as one endless octet stream.
    Private Sub StreamFrames(context As HttpListenerContext, s As Session)
        Dim auth = context.Request.Headers("Authorization")
        If auth IsNot Nothing AndAlso Not Tokens.ContainsKey(auth.Replace("Bearer ", "").Trim()) Then Reply(context, 401, "Unauthorized") : Return
        Dim dummy As Byte() = Nothing
        While s.Frames.TryTake(dummy)
        End While
        Dim gone = s.ReceiverGone.Token
        Interlocked.Increment(s.ReceiverStreams)
        Try
            context.Response.StatusCode = 200
            context.Response.ContentType = "application/octet-stream"
            context.Response.SendChunked = True
            Dim output = context.Response.OutputStream
            Using stop1 = CancellationTokenSource.CreateLinkedTokenSource(gone, s.Closed.Token)
                While True
                    Dim frame As Byte() = Nothing
                    If s.Frames.TryTake(frame, 1000, stop1.Token) Then
                        output.Write(frame, 0, frame.Length)
                        output.Flush()
                    End If
                End While
            End Using
        Catch ex As Exception
            Console.WriteLine("Frame stream ended: " & ex.Message)
        Finally
            Interlocked.Decrement(s.ReceiverStreams)
            Try : context.Response.Close() : Catch : End Try
        End Try
    End Sub

    Private Sub Mouse(context As HttpListenerContext, action As String, key As String)
        Dim s = GetSession(key)
        Select Case action
            Case "mousecoord", "mouseupdown"
                Dim arr = Encoding.UTF8.GetString(ReadBody(context)).Trim()
                If arr.StartsWith("[") AndAlso arr.Length > 2 Then s.Mouse.Add(arr.Substring(1, arr.Length - 2))
                Reply(context, 200, "OK")
            Case "frameIndex"
                s.LastFrameIndex = CInt(If(context.Request.QueryString("index"), "0"))
                Reply(context, 200, "OK")
            Case "senderFetchMouse"
                Dim parts As New List(Of String)
                Dim item As String = Nothing
                If s.Mouse.TryTake(item, 1000) Then
                    parts.Add(item)
                    While s.Mouse.TryTake(item)
                        parts.Add(item)
                    End While
                End If
                Reply(context, 200, If(parts.Count = 0, "", "[" & String.Join(",", parts) & "]"))
            Case Else : Reply(context, 400, "Unknown action")
        End Select
    End Sub

    Private Function SseEvent(name As String, data As String) As String
        Return $"event: {name}" & vbLf & $"data: {data}" & vbLf & vbLf
    End Function

    ' Posts from the controlling side go to the sender's stream, posts ending in "Receiver" from
    ' the sharing side go to the receiver's stream.
    Private Sub ClipboardAction(context As HttpListenerContext, action As String, key As String)
        Dim q = context.Request.QueryString
        Dim s = GetSession(key)
        If action = "senderSide" OrElse action = "receiverSide" Then
            StreamEvents(context, s, action = "receiverSide")
            Return
        End If
        Dim toReceiver = action.EndsWith("Receiver")
        Dim target = If(toReceiver, s.ToReceiver, s.ToSender)
        Select Case If(toReceiver, action.Substring(0, action.Length - 8), action)
            Case "clipboardtext"
                target.Add(SseEvent("clipboardtext", "{""data"":" & Json(Encoding.UTF8.GetString(ReadBody(context))) & "}"))
            Case "clipboardImage"
                Dim mime = If(context.Request.ContentType, "image/png")
                target.Add(SseEvent("clipboardimage", "{""data"":" & Json(Convert.ToBase64String(ReadBody(context))) & ",""mime"":" & Json(mime) & "}"))
            Case "fileCount"
                If toReceiver Then s.CancelToReceiver = False Else s.CancelToSender = False
                target.Add(SseEvent("fileCount", $"{{""totalFiles"":{CInt(q("totalFiles"))},""totalFileSize"":{CLng(q("totalFileSize"))}}}"))
            Case "fileUpload"
                Dim b64 = Convert.ToBase64String(ReadBody(context))
                Const chunk As Integer = 65536
                Dim chunks = Math.Max(1, CInt(Math.Ceiling(b64.Length / chunk)))
                target.Add(SseEvent("fileReady", $"{{""fileName"":{Json(q("fileName"))},""base64Size"":{b64.Length},""chunks"":{chunks}}}"))
                For i = 0 To b64.Length - 1 Step chunk
                    target.Add(SseEvent("fileData", b64.Substring(i, Math.Min(chunk, b64.Length - i))))
                Next
                target.Add(SseEvent("fileEnd", $"{{""createdDate"":{Json(q("createdDate"))},""modifiedDate"":{Json(q("modifiedDate"))}}}"))
            Case "filesCompleted"
            Case "cancelFiles"
                ' The side that cancels is the one reading this session's stream.
                If s.ToReceiver.Count > 0 Then s.CancelToReceiver = True
                If s.ToSender.Count > 0 Then s.CancelToSender = True
            Case Else
                Reply(context, 400, "Unknown action")
                Return
        End Select
        Reply(context, 200, "OK")
    End Sub

    Private Sub StreamEvents(context As HttpListenerContext, s As Session, receiverSide As Boolean)
        Dim source = If(receiverSide, s.ToReceiver, s.ToSender)
        Try
            context.Response.StatusCode = 200
            context.Response.ContentType = "text/event-stream"
            context.Response.SendChunked = True
            Dim output = context.Response.OutputStream
            Dim stopToken = If(receiverSide, CancellationTokenSource.CreateLinkedTokenSource(s.ReceiverGone.Token, s.Closed.Token).Token, s.Closed.Token)
            Dim hello = Encoding.UTF8.GetBytes(": connected" & vbLf & vbLf)
            output.Write(hello, 0, hello.Length)
            output.Flush()
            While True
                Dim ev As String = Nothing
                If source.TryTake(ev, 1000, stopToken) Then
                    Dim cancelled = If(receiverSide, s.CancelToReceiver, s.CancelToSender)
                    If cancelled AndAlso (ev.StartsWith("event: fileData") OrElse ev.StartsWith("event: fileReady") OrElse ev.StartsWith("event: fileEnd")) Then Continue While
                    Dim bytes = Encoding.UTF8.GetBytes(ev)
                    output.Write(bytes, 0, bytes.Length)
                    output.Flush()
                End If
            End While
        Catch ex As Exception
            Console.WriteLine("Event stream ended: " & ex.Message)
        Finally
            Try : context.Response.Close() : Catch : End Try
        End Try
    End Sub
End Module
