' Runs the main form's features against the relay server started in this test process, with the
' form's server address pointed at it. Private members are reached through the Field, Member and
' CallMember helpers. Async work is waited for with WaitFor, which pumps window messages so that
' continuations posted to this STA test thread can run. Tests also share the clipboard, the temp
' log file and global flags; each test sets what it needs and resets those flags in Finally.
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

' The main app's jobs, run against the relay stand-in started inside this test process.
<TestFixture, Apartment(ApartmentState.STA)>
Public Class MainAppTests
    ''' <summary>
    ''' The relay listens on this port and every address in the tests is built from it.
    ''' </summary>
    Private Const Port As Integer = 18088
    ''' <summary>
    ''' Shared, so the relay thread is started only once per test process even if the setup runs
    ''' again.
    ''' </summary>
    Private Shared relayStarted As Boolean
    Private Shared ReadOnly FormType As Type = GetType(GalteVex.Form1)
    ''' <summary>
    ''' Instance and Static together let one helper reach both form members and shared members.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static

    <OneTimeSetUp>
    Public Sub StartRelay()
        If Not relayStarted Then
            ' A background thread does not keep the test process alive after the tests end.
            Dim t As New Thread(Sub() RelayServer.Program.Main({CStr(Port)})) With {.IsBackground = True}
            t.Start()
            relayStarted = True
            ' Gives the relay time to start listening before the first request.
            Thread.Sleep(500)
        End If
        ' Set on the shared field with a Nothing target, so every form created afterwards talks to
        ' the local relay, including relay addresses that LoadConfig falls back to.
        FormType.GetField("URL_Config", Flags).SetValue(Nothing, $"http://127.0.0.1:{Port}")
    End Sub

    Friend Shared Function Field(target As Object, name As String) As Object
        Return FormType.GetField(name, Flags).GetValue(target)
    End Function

    Friend Shared Function CallMember(target As Object, name As String, ParamArray args As Object()) As Object
        ' Picks the first method with this name and this argument count. The caller casts the
        ' returned object, for example to Task(Of Boolean) for async methods.
        Return FormType.GetMethods(Flags).First(Function(m) m.Name = name AndAlso m.GetParameters().Length = args.Length).Invoke(target, args)
    End Function

    ' Pumps the form's messages until the condition holds or the time is up.
    Friend Shared Function WaitFor(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim until = DateTime.Now.AddSeconds(seconds)
        While DateTime.Now < until
            ' The test thread is the form's UI thread, so without DoEvents the form's awaited
            ' continuations would never run while the test waits.
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(20)
        End While
        ' Checked once more after the time is up, so a condition that became true during the last
        ' sleep still counts.
        Return condition()
    End Function

    <Test>
    Public Sub StartShowsThisMachinesIdFromTheRelay()
        Using form As New GalteVex.Form1()
            form.Show()
            Assert.That(WaitFor(Function() form.uniqueIDLabel.Text <> "", 15), [Is].True)
            ' The relay in this test process hands out six digits, each from 1 to 9.
            Assert.That(form.uniqueIDLabel.Text, Does.Match("^[1-9]{6}$"))
            Assert.That(form.UniqueID, [Is].EqualTo(form.uniqueIDLabel.Text))
        End Using
    End Sub
    <Test>
    Public Sub WebPRoundTripKeepsSizeAndPixels()
        Dim bmp As New System.Drawing.Bitmap(64, 48)
        Using g = System.Drawing.Graphics.FromImage(bmp)
            ' Filled with one colour so any pixel can be compared with known values.
            g.Clear(System.Drawing.Color.FromArgb(255, 200, 30, 60))
        End Using
        Dim webpModule = FormType.Assembly.GetType("GalteVex.LibWebP")
        ' 90 is the quality argument passed to the encoder.
        Dim bytes = DirectCast(webpModule.GetMethod("ToWebPAsync").Invoke(Nothing, {bmp, 90}), Task(Of Byte())).Result
        Assert.That(bytes, [Is].Not.Null)
        Dim back = DirectCast(webpModule.GetMethod("FromWebPAsync").Invoke(Nothing, {bytes}), Task(Of System.Drawing.Bitmap)).Result
        Assert.That(back.Size, [Is].EqualTo(bmp.Size))
        Dim p = back.GetPixel(30, 20)
        ' Lossy encoding may shift each channel a little. Example: a pixel read back as (198, 33,
        ' 61) differs by 2 + 3 + 1 = 6, under the limit of 30.
        Assert.That(Math.Abs(CInt(p.R) - 200) + Math.Abs(CInt(p.G) - 30) + Math.Abs(CInt(p.B) - 60), [Is].LessThan(30))
        ' Five bytes that are not WebP must give Nothing rather than an exception.
        Assert.That(DirectCast(webpModule.GetMethod("FromWebPAsync").Invoke(Nothing, {New Byte() {1, 2, 3, 4, 5}}), Task(Of System.Drawing.Bitmap)).Result, [Is].Null)
        Dim preset = webpModule.GetMethod("WebPConfigPreset")
        ' The first parameter is ByRef, so GetElementType gives the structure type, and a default
        ' instance is created. The enum value 0 and quality 75 follow it.
        Dim config = {Activator.CreateInstance(preset.GetParameters()(0).ParameterType.GetElementType()), [Enum].ToObject(preset.GetParameters()(1).ParameterType, 0), 75.0F}
        ' The test expects a non-zero return from the preset call.
        Assert.That(preset.Invoke(Nothing, config), [Is].Not.EqualTo(0))
    End Sub
    Friend Shared Function Member(target As Object, name As String) As Object
        ' The property is tried first, then the field of the same name, so controls are found
        ' whichever kind of member holds them.
        Dim p = FormType.GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(target)
        Return FormType.GetField(name, Flags).GetValue(target)
    End Function

    ' One PC shares its screen under a code, the other controls it: the picture is the shared
    ' screen and follows its changes, a click reaches the shared screen at the same point, and
    ' disconnecting tells the relay.
    <Test>
    Public Sub RemoteControlShowsTheSharedScreenAndForwardsClicks()
        Using sharer As New GalteVex.Form1(), controller As New GalteVex.Form1()
            sharer.Show()
            controller.Show()
            ' The controller's ID label fills only after it has reached the relay, so this shows
            ' both forms are talking to it.
            Assert.That(WaitFor(Function() controller.uniqueIDLabel.Text <> "", 15), [Is].True)
            sharer.sessionCODE.Text = "314159"
            ' Starts sharing under the code just typed. The button text then offers to stop.
            CallMember(sharer, "ALLOW_Button_Click", Nothing, EventArgs.Empty)
            Assert.That(DirectCast(Member(sharer, "ALLOW_Button"), Button).Text, [Is].EqualTo("Stopp deling"))
            controller.sessionText.Text = "314159"
            ' The controller joins the same six-digit code the sharer published.
            CallMember(controller, "CONNECT_Button_Click", Nothing, EventArgs.Empty)
            Dim picture = DirectCast(Member(controller, "pictureBox"), PictureBox)
            ' Waits up to 30 seconds for a picture wider than 100 pixels.
            Assert.That(WaitFor(Function() picture.Image IsNot Nothing AndAlso picture.Image.Width > 100, 30), [Is].True, "picture")
            ' The picture has the full size of the primary screen, so picture coordinates match
            ' screen coordinates one to one.
            Assert.That(picture.Image.Size, [Is].EqualTo(Screen.PrimaryScreen.Bounds.Size))
            ' A change on the shared screen reaches the picture in a frame of only the changed part.
            Using marker As New Form With {.FormBorderStyle = FormBorderStyle.None, .StartPosition = FormStartPosition.Manual, .Bounds = New System.Drawing.Rectangle(700, 600, 100, 60), .BackColor = System.Drawing.Color.Red, .ShowInTaskbar = False}
                marker.Show()
                ' The red marker covers screen pixels 700–799 across and 600–659 down. Pixel (750,
                ' 630) is its centre, which only turns red in the picture once a frame with the
                ' change has arrived.
                Assert.That(WaitFor(Function() DirectCast(picture.Image, System.Drawing.Bitmap).GetPixel(750, 630).R > 200 AndAlso DirectCast(picture.Image, System.Drawing.Bitmap).GetPixel(750, 630).G < 60, 30), [Is].True, "change")
            End Using
            ' Each logged line for this session holds a rectangle after "Que:" in the second
            ' pipe-separated field, as x, y, width and height separated by commas.
            Dim rects = File.ReadAllLines(Path.Combine(Path.GetTempPath(), "Wellenia-Assist.log")).Where(Function(l) l.Contains("314159 | Que:")).Select(Function(l) l.Split("|"c)(1).Replace("Que:", "").Split(","c).Select(Function(v) CInt(v)).ToArray())
            ' At least one rectangle must have a smaller area than the full frame. Example: for a
            ' 1920x1080 picture the bound is 2,073,600 pixels.
            Assert.That(rects.Any(Function(r) r(2) * r(3) < picture.Image.Width * picture.Image.Height), [Is].True, "changed part only")

            ' Clicks at (123, 45) in the picture. Both sides run on this machine, so the cursor
            ' should move to that screen point.
            CallMember(controller, "PictureBox_MouseDown", picture, New MouseEventArgs(MouseButtons.Left, 1, 123, 45, 0))
            Assert.That(WaitFor(Function() Cursor.Position = New System.Drawing.Point(123, 45), 10), [Is].True, "cursor")

            Dim connect = DirectCast(Member(controller, "CONNECT_Button"), Button)
            ' While connected, the button no longer shows its connect text.
            Assert.That(connect.Text, [Is].Not.EqualTo("Fjernstyr"))
            CallMember(controller, "CONNECT_Button_Click", Nothing, EventArgs.Empty)
            ' The second click disconnects: the button text returns and the picture is cleared.
            Assert.That(WaitFor(Function() connect.Text = "Fjernstyr" AndAlso picture.Image Is Nothing, 10), [Is].True, "disconnect")
            CallMember(sharer, "ALLOW_Button_Click", Nothing, EventArgs.Empty)
            ' Stopping sharing restores the sharer's button text.
            Assert.That(DirectCast(Member(sharer, "ALLOW_Button"), Button).Text, [Is].EqualTo("Del skjerm"))
        End Using
    End Sub

    ' The frame stream: a header found again after stray bytes gives back the fields it was built with.
    <Test>
    Public Sub FrameStreamResyncsAfterStrayBytesAndRejectsBadHeaders()
        Dim form As New GalteVex.Form1()
        Dim payload = New Byte() {9, 8, 7, 6, 5}
        ' A type-2 frame built for the rectangle (10, 20, 30, 40), a 5-byte payload and the value
        ' 7.
        Dim frame = DirectCast(CallMember(Nothing, "BuildFrame", CByte(2), New System.Drawing.Rectangle(10, 20, 30, 40), payload, 7), Byte())
        ' Six stray bytes come before the frame, so the reader has to search for the header.
        Dim data = New Byte() {65, 49, 50, 0, 1, 2}.Concat(frame).ToArray()
        Using stream As New MemoryStream(data)
            Dim header = DirectCast(CallMember(form, "TryResyncToNextHeaderAsync", stream, CancellationToken.None, 1000), Task(Of Byte())).Result
            Assert.That(header, [Is].Not.Null)
            ' The header fields are little-endian Int32 values at offsets 8 to 28. They must give
            ' back the rectangle, the payload length 5 and the 7.
            Dim fields = {8, 12, 16, 20, 24, 28}.Select(Function(o) CInt(CallMember(Nothing, "ReadInt32LE", header, o))).ToArray()
            Assert.That(fields, [Is].EqualTo({10, 20, 30, 40, 5, 7}))
            Dim body = New Byte(4) {}
            ' The payload follows the header directly, and all 5 bytes are read.
            Assert.That(DirectCast(CallMember(Nothing, "ReadFullAsync", stream, body, 0, 5, CancellationToken.None), Task(Of Boolean)).Result, [Is].True)
            Assert.That(body, [Is].EqualTo(payload))
            ' The stream is exhausted, so reading even one more byte gives False.
            Assert.That(DirectCast(CallMember(Nothing, "ReadFullAsync", stream, body, 0, 1, CancellationToken.None), Task(Of Boolean)).Result, [Is].False)
        End Using
        ' Changing byte 4 must be enough for the header check to reject the frame.
        frame(4) = 2
        Assert.That(CallMember(Nothing, "HeaderLooksSane", frame), [Is].False)
        ' Only the first 20 bytes of the altered frame are left. There is no acceptable header in
        ' them, so the search gives Nothing instead of waiting.
        Using cut As New MemoryStream(frame.Take(20).ToArray())
            Assert.That(DirectCast(CallMember(form, "TryResyncToNextHeaderAsync", cut, CancellationToken.None, 1000), Task(Of Byte())).Result, [Is].Null)
        End Using
        ' Stopped while it looks for the first header, the reader ends as cancelled, not as connected.
        Using client As New Net.Http.HttpClient(), stopReading As New CancellationTokenSource()
            form.Show()
            ' The reader follows the session key set in this field.
            FormType.GetField("sessionKeyValue", Flags).SetValue(form, "141421")
            Dim connected As New TaskCompletionSource(Of Boolean)()
            Dim reading = DirectCast(CallMember(form, "FetchImagesAsync", stopReading.Token, connected), Task)
            ' Pumps messages for one second; the condition is never true, so the whole second
            ' passes.
            WaitFor(Function() False, 1)
            ' Five bytes are posted as a sender frame for the session. They are too short to form
            ' a header.
            client.PostAsync($"http://127.0.0.1:{Port}/Assist_Relay.ashx?action=senderFrame&sessionKey=141421", New Net.Http.ByteArrayContent({1, 2, 3, 4, 5})).Wait()
            WaitFor(Function() False, 1)
            stopReading.Cancel()
            Assert.That(WaitFor(Function() reading.IsCompleted, 15), [Is].True)
            ' Cancelled while still looking for a header, the reader must cancel the connected
            ' task rather than complete it.
            Assert.That(connected.Task.IsCanceled, [Is].True)
        End Using
        form.Dispose()
    End Sub
    ' Answers every password dialog that CheckPassword shows with the given text.
    Private Shared Function AnswerPasswordDialogs(password As String, counter As Action) As System.Windows.Forms.Timer
        Dim t As New System.Windows.Forms.Timer With {.Interval = 100}
        ' The timer runs on the UI thread, so it can answer the modal dialogs that CheckPassword
        ' opens while the test thread pumps messages.
        AddHandler t.Tick, Sub()
                               ' ToList takes a copy because closing a dialog changes
                               ' Application.OpenForms.
                               For Each dialog In Application.OpenForms.OfType(Of GalteVex.LoginForm1)().ToList()
                                   dialog.Password1.Text = password
                                   ' Setting DialogResult closes the modal dialog as if OK had
                                   ' been pressed.
                                   dialog.DialogResult = DialogResult.OK
                                   counter()
                               Next
                           End Sub
        t.Start()
        ' The caller disposes the timer with Using, which stops the answering.
        Return t
    End Function

    ' Five wrong passwords end the tries, and no dialog is shown again while the count stands;
    ' the right one is accepted.
    <Test>
    Public Sub FifthWrongPasswordEndsTheTriesAndTheRightOneIsAccepted()
        Dim relayModule = GetType(RelayServer.Program)
        ' Gives the relay a password. The Finally sets it back to Nothing so other tests run
        ' without one.
        relayModule.GetField("Password", Flags).SetValue(Nothing, "secret")
        Try
            Using form As New GalteVex.Form1(), client As New Net.Http.HttpClient()
                form.Show()
                ' An empty sender frame is posted under key 271828 before the form is told to use
                ' that key.
                client.PostAsync($"http://127.0.0.1:{Port}/Assist_Relay.ashx?action=senderFrame&sessionKey=271828", New Net.Http.ByteArrayContent({})).Wait()
                FormType.GetField("sessionKeyValue", Flags).SetValue(form, "271828")
                Dim shown = 0
                Using AnswerPasswordDialogs("wrong", Sub() shown += 1)
                    Dim check = DirectCast(CallMember(form, "CheckPassword"), Task(Of Boolean))
                    Assert.That(WaitFor(Function() check.IsCompleted, 30), [Is].True)
                    Assert.That(check.Result, [Is].False)
                    ' The loop stops after exactly five dialogs.
                    Assert.That(shown, [Is].EqualTo(5))
                    Assert.That(Field(form, "attemptCount"), [Is].EqualTo(5))
                    Dim again = DirectCast(CallMember(form, "CheckPassword"), Task(Of Boolean))
                    ' With the count at five, a new check gives False at once and shows no further
                    ' dialog, so shown stays at 5.
                    Assert.That(WaitFor(Function() again.IsCompleted, 30) AndAlso Not again.Result AndAlso shown = 5, [Is].True)
                End Using
                ' The counter is reset by hand before the right password is tried.
                FormType.GetField("attemptCount", Flags).SetValue(form, 0)
                client.PostAsync($"http://127.0.0.1:{Port}/Assist_Relay.ashx?action=senderFrame&sessionKey=271828", New Net.Http.ByteArrayContent({})).Wait()
                Using AnswerPasswordDialogs("secret", Sub() shown += 1)
                    Dim right = DirectCast(CallMember(form, "CheckPassword"), Task(Of Boolean))
                    Assert.That(WaitFor(Function() right.IsCompleted, 30) AndAlso right.Result, [Is].True)
                End Using
            End Using
        Finally
            relayModule.GetField("Password", Flags).SetValue(Nothing, Nothing)
        End Try
    End Sub
    ' Change detection: a new text is handed on once, the same text again is not, an empty
    ' clipboard is no change, nothing is checked while sharing is off, a file list goes on only
    ' with the file window's tag, and what the other side sent is not handed back.
    <Test>
    Public Sub ClipboardChangeIsHandedOnOnceAndNotWhenEmptyOffOrUntagged()
        ' isReceiverConnected is a shared field of the GlobalVars module, so it is set with a
        ' Nothing target and cleared again in Finally.
        Dim globals = FormType.Assembly.GetType("GalteVex.GlobalVars").GetField("isReceiverConnected", Flags)
        Using form As New GalteVex.Form1()
            globals.SetValue(Nothing, 1)
            Try
                ' A change that is handed on starts the reader for this (controlling) side's session.
                FormType.GetField("sessionKeyValue", Flags).SetValue(form, "probe")
                Dim log = Path.Combine(Path.GetTempPath(), "Wellenia-Assist.log")
                ' Deletes the log first, so the marker line can only come from this one call to
                ' CheckClipboardForChanges.
                Dim handedOn = Function(setup As Action) As Boolean
                                   File.Delete(log)
                                   setup()
                                   CallMember(form, "CheckClipboardForChanges")
                                   Return File.Exists(log) AndAlso File.ReadAllText(log).Contains("CheckReceiverClipboardForChanges | probe")
                               End Function
                ' Clipboard sharing is on while this field is 1.
                FormType.GetField("sharedClipboard", Flags).SetValue(form, 1)
                Assert.That(handedOn(Sub() Clipboard.SetText("first text")), [Is].True)
                ' The stored hash is the SHA-256 the form computes for the same text, which is how
                ' a repeated copy is recognised.
                Assert.That(Field(form, "previousClipboardHashText"), [Is].EqualTo(CallMember(form, "ComputeSHA256Hash", "first text")))
                ' The same text again matches the stored hash, so it is not handed on.
                Assert.That(handedOn(Sub() Clipboard.SetText("first text")), [Is].False)
                Assert.That(handedOn(Sub() Clipboard.Clear()), [Is].False)
                FormType.GetField("sharedClipboard", Flags).SetValue(form, 0)
                ' With sharing off, nothing is handed on, even new text.
                Assert.That(handedOn(Sub() Clipboard.SetText("second text")), [Is].False)
                FormType.GetField("sharedClipboard", Flags).SetValue(form, 1)
                ' Turned back on, the text that was skipped while sharing was off now counts as a
                ' change.
                Assert.That(handedOn(Sub() Clipboard.SetText("second text")), [Is].True)
                ' A file list goes on only with the file window's tag.
                Dim untagged As New Specialized.StringCollection From {Path.GetTempFileName()}
                Assert.That(handedOn(Sub() Clipboard.SetFileDropList(untagged)), [Is].False)
                Dim tagged As New DataObject()
                tagged.SetFileDropList(New Specialized.StringCollection From {Path.GetTempFileName()})
                ' The custom format "Wellenia/ToReceiver" tags the file list. Passing False stops
                ' it being converted to other formats.
                tagged.SetData("Wellenia/ToReceiver", False, New Byte() {1})
                ' True keeps the data on the clipboard after this process exits.
                Assert.That(handedOn(Sub() Clipboard.SetDataObject(tagged, True)), [Is].True)
                ' What the other side sent is not handed back, even when it is not a change of its
                ' own (an untagged file list), and the next own copy goes on.
                Dim fromOtherSide = Sub()
                                        Clipboard.SetFileDropList(New Specialized.StringCollection From {Path.GetTempFileName()})
                                        ' The flag marks the clipboard content as received from
                                        ' the other side.
                                        FormType.GetField("ignoreClipboardChange", Flags).SetValue(form, True)
                                    End Sub
                Assert.That(handedOn(fromOtherSide), [Is].False)
                ' The flag was left set after the skipped check and not reset by the test, yet the
                ' next own copy goes on. The check that skipped the received content has therefore
                ' cleared the flag.
                Assert.That(handedOn(Sub() Clipboard.SetText("third text")), [Is].True)
                FormType.GetField("ignoreClipboardChange", Flags).SetValue(form, True)
                Assert.That(handedOn(Sub() Clipboard.SetText("text from the other side")), [Is].False)
            Finally
                globals.SetValue(Nothing, 0)
            End Try
        End Using
    End Sub
    ' The result of a task whose continuations may need this (UI) thread.
    Private Shared Function Finished(Of T)(task As Task(Of T)) As T
        ' Pumps messages until the task finishes, so continuations that need this thread can run
        ' before Result is read.
        WaitFor(Function() task.IsCompleted, 30)
        Return task.Result
    End Function

    Private Shared Function Done(task As Task) As Boolean
        ' True for a task that completed within 30 seconds without faulting; a cancelled task also
        ' counts.
        Return WaitFor(Function() task.IsCompleted, 30) AndAlso Not task.IsFaulted
    End Function

    ' Two files of different sizes sent to the receiver arrive whole in its session folder and on
    ' its clipboard.
    <Test>
    Public Sub FilesSentToTheReceiverArriveWholeInChunks()
        Dim globals = FormType.Assembly.GetType("GalteVex.GlobalVars").GetField("isReceiverConnected", Flags)
        Dim source = Path.Combine(Path.GetTempPath(), "send-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(source)
        Dim small = Path.Combine(source, "small.txt"), large = Path.Combine(source, "large.bin")
        File.WriteAllText(small, "a small file")
        Dim bytes = New Byte(299999) {}
        ' A fixed seed of 7 makes the 300,000 random bytes the same on every run.
        Call New Random(7).NextBytes(bytes)
        File.WriteAllBytes(large, bytes)
        Using receiver As New GalteVex.Form1(), sender As New GalteVex.Form1()
            receiver.Show()
            Clipboard.Clear()
            globals.SetValue(Nothing, 1)
            Try
                ' The receiver starts reading file data for session 161803.
                Dim reading = DirectCast(CallMember(receiver, "FetchClipboardAsync", "161803"), Task)
                WaitFor(Function() False, 1)
                ' Announces 2 files totalling 300012 bytes: "a small file" is 12 bytes, plus the
                ' 300,000-byte binary file.
                Assert.That(Done(DirectCast(CallMember(sender, "SendTotalFileCountAsync", "161803", 2, 300012L, CancellationToken.None, True), Task)), [Is].True)
                For Each f In {small, large}
                    Assert.That(Done(DirectCast(CallMember(sender, "UploadFileAsync", f, "161803", CancellationToken.None, True), Task)), [Is].True)
                Next
                ' Received files land in the "Wellenia Assist" folder under the temp path, in a
                ' subfolder named after the session.
                Dim target = Path.Combine(Path.GetTempPath(), "Wellenia Assist", "161803")
                Assert.That(WaitFor(Function() Clipboard.ContainsFileDropList() AndAlso Clipboard.GetFileDropList().Count = 2, 30), [Is].True)
                Assert.That(File.ReadAllText(Path.Combine(target, "small.txt")), [Is].EqualTo("a small file"))
                ' The larger file must arrive byte for byte, so no part may be lost or repeated.
                Assert.That(File.ReadAllBytes(Path.Combine(target, "large.bin")), [Is].EqualTo(bytes))
                Assert.That(Clipboard.GetFileDropList().Cast(Of String)().Select(AddressOf Path.GetFileName), [Is].EquivalentTo({"small.txt", "large.bin"}))
            Finally
                globals.SetValue(Nothing, 0)
                Directory.Delete(source, True)
            End Try
        End Using
    End Sub
    ' Sign-in: the start page of the relay leads to the finish address, from which the user and
    ' the token are taken; the finish rule and the fragment/query parsing hold for other addresses.
    <Test>
    Public Sub SignInTakesUserAndTokenFromTheFinishAddress()
        Dim authType = GetType(GalteVex.Authenticate)
        ' The address is encrypted with DPAPI at machine scope and Base64-encoded, the form that
        ' Authenticate decrypts from URL_Config.
        Dim encrypted = Convert.ToBase64String(Security.Cryptography.ProtectedData.Protect(Text.Encoding.UTF8.GetBytes($"http://127.0.0.1:{Port}"), Nothing, Security.Cryptography.DataProtectionScope.LocalMachine))
        Using auth As New GalteVex.Authenticate()
            auth.URL_Config = encrypted
            Dim shown = auth.ShowDialog()
            Assert.That(shown, [Is].EqualTo(DialogResult.OK))
            Assert.That(auth.UserEmail, [Is].EqualTo("user@example.org"))
            ' The token is 32 lowercase hexadecimal characters.
            Assert.That(auth._accessToken, Does.Match("^[0-9a-f]{32}$"))
            Dim isFinish = Function(uri As String) CBool(authType.GetMethod("IsFinishUri", Flags).Invoke(auth, {uri}))
            Dim param = Function(uri As String, key As String) CStr(authType.GetMethod("ExtractFragmentParam", Flags).Invoke(auth, {uri, key}))
            ' An https address on the same port whose path ends in the finish page counts,
            ' whatever the letter case, even with a trailing slash and a fragment.
            Assert.That(isFinish($"https://127.0.0.1:{Port}/x/Assist-Finish.html/#upn=a"), [Is].True)
            ' Plain http does not count.
            Assert.That(isFinish($"http://127.0.0.1:{Port}/assist-finish.html"), [Is].False)
            ' A different port does not count.
            Assert.That(isFinish($"https://127.0.0.1:{Port + 1}/assist-finish.html"), [Is].False)
            Assert.That(isFinish("not an address"), [Is].False)
            ' A value in the fragment wins over the same key in the query.
            Assert.That(param("https://h/assist-finish.html?assist_token=q#upn=a_b.no&assist_token=f1", "assist_token"), [Is].EqualTo("f1"))
            ' Without it in the fragment, the query value is used.
            Assert.That(param("https://h/assist-finish.html?assist_token=q#upn=a_b.no", "assist_token"), [Is].EqualTo("q"))
            Assert.That(param("https://h/assist-finish.html#upn=a_b.no", "assist_token"), [Is].Null)
            ' Values are URL-decoded: %2B becomes "+" and "+" becomes a space.
            Assert.That(param("https://h/assist-finish.html#assist_token=a%2Bb+c", "assist_token"), [Is].EqualTo("a+b c"))
        End Using
        ' A plain address in the setting is used as it is.
        Using plain As New GalteVex.Authenticate(), giveUp As New System.Windows.Forms.Timer With {.Interval = 20000}
            plain.URL_Config = $"http://127.0.0.1:{Port}/azure.aspx"
            ' Closes the dialog after 20 seconds, so a sign-in that never finishes fails the
            ' assertion instead of hanging the run.
            AddHandler giveUp.Tick, Sub() plain.Close()
            giveUp.Start()
            Assert.That(plain.ShowDialog(), [Is].EqualTo(DialogResult.OK))
        End Using
    End Sub

    ' The link switches between the two layouts once signed in, and asks a signed-out user to sign in.
    <Test>
    Public Sub LinkSwitchesLayoutsWhenSignedInAndAsksForSignInOtherwise()
        Using form As New GalteVex.Form1()
            form.Show()
            Dim shownText As String = Nothing
            Using t As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler t.Tick, Sub()
                                       ' Answers every SignIn dialog with Cancel and keeps the
                                       ' message it showed.
                                       For Each dialog In Application.OpenForms.OfType(Of GalteVex.SignIn)().ToList()
                                           shownText = dialog.Label1.Text
                                           dialog.DialogResult = DialogResult.Cancel
                                       Next
                                   End Sub
                t.Start()
                CallMember(form, "linkLabel_Click", Nothing, EventArgs.Empty)
            End Using
            Assert.That(shownText, Does.StartWith("For å fjernstyre andre enheter må du registrere deg."))
            Dim visible = Function(name As String) DirectCast(Member(form, name), Control).Visible
            ' After the cancelled sign-in, the sharing layout is still shown.
            Assert.That(visible("ALLOW_Button") AndAlso Not visible("CONNECT_Button"), [Is].True)

            ' A non-empty e-mail counts as signed in, so the link now switches layouts.
            form.userEmail = "user@example.org"
            CallMember(form, "linkLabel_Click", Nothing, EventArgs.Empty)
            Assert.That(visible("CONNECT_Button") AndAlso visible("sessionText") AndAlso Not visible("ALLOW_Button") AndAlso Not visible("sessionCODE"), [Is].True)
            ' The controlling layout's code box fills in within 15 seconds.
            Assert.That(WaitFor(Function() form.sessionText.Text <> "", 15), [Is].True)
            CallMember(form, "linkLabel_Click", Nothing, EventArgs.Empty)
            Assert.That(visible("ALLOW_Button") AndAlso visible("sessionCODE") AndAlso Not visible("CONNECT_Button"), [Is].True)
            ' Back in the sharing layout, the link offers to control another PC.
            Assert.That(DirectCast(Member(form, "linkLabel"), Label).Text, [Is].EqualTo("Jeg vil fjernstyre en annen PC"))
            ' Signing out from the sharing layout signs the user out too.
            CallMember(form, "yourUserEmail_Click", Nothing, EventArgs.Empty)
            ' Clicking the e-mail from the sharing layout clears it.
            Assert.That(form.userEmail, [Is].Empty)
        End Using
    End Sub
    ' Each compare method finds the one rectangle in which two frames differ, and nothing for
    ' equal frames.
    <Test>
    Public Sub BitmapComparerFindsTheChangedRectangle()
        Dim make = Function(changed As Boolean) As System.Drawing.Bitmap
                       Dim bmp As New System.Drawing.Bitmap(200, 150, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                       Using g = System.Drawing.Graphics.FromImage(bmp)
                           g.Clear(System.Drawing.Color.White)
                           ' The changed area covers x 50–79 and y 40–59, so its Right is 80 and
                           ' its Bottom is 60.
                           If changed Then g.FillRectangle(System.Drawing.Brushes.DarkBlue, 50, 40, 30, 20)
                       End Using
                       Return bmp
                   End Function
        Dim changedArea As New System.Drawing.Rectangle(50, 40, 30, 20)
        ' Within the code's tolerances: bounds may stop short of the last changed pixel, and the
        ' precise method samples every 4th pixel.
        Dim near = Function(found As System.Drawing.Rectangle) Math.Abs(found.X - 50) <= 4 AndAlso Math.Abs(found.Y - 40) <= 4 AndAlso Math.Abs(found.Right - 80) <= 4 AndAlso Math.Abs(found.Bottom - 60) <= 4
        Dim comparer As New GalteVex.BitmapComparer()
        Dim before = make(False), after = make(True), same = make(False)
        ' The plain comparison must find the exact rectangle.
        Assert.That(comparer.GetChangedRegion(before, after), [Is].EqualTo(changedArea))
        Assert.That(comparer.GetChangedRegion(before, same).IsEmpty, [Is].True)
        Assert.That(near(comparer.GetPreciseChangedRegionRectsEMGU(before, after)), [Is].True, "GetPreciseChangedRegionRectsEMGU " & comparer.GetPreciseChangedRegionRectsEMGU(before, after).ToString())
        Assert.That(comparer.GetPreciseChangedRegionRectsEMGU(before, same).IsEmpty, [Is].True)
        ' This method compares with the frame from its previous call, so the first call only
        ' stores the unchanged frame.
        comparer.GetChangedRegionEMGU(before)
        Assert.That(near(comparer.GetChangedRegionEMGU(after)), [Is].True, "GetChangedRegionEMGU")
        ' Called again with the same frame, it compares that frame with itself and finds nothing.
        Assert.That(comparer.GetChangedRegionEMGU(after).IsEmpty, [Is].True)
    End Sub
    ''' <summary>
    ''' Without Static, because the Explorer members are reached on a window instance.
    ''' </summary>
    Private Shared ReadOnly ExplorerFlags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance

    Private Shared Function NewFolder(ParamArray files As String()) As String
        Dim dir = Path.Combine(Path.GetTempPath(), "explorer-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        For Each f In files
            Dim parts = f.Split("="c)
            ' "name=content" creates a file with that text; a name without "=" creates a folder.
            If parts.Length = 1 Then Directory.CreateDirectory(Path.Combine(dir, f)) Else File.WriteAllText(Path.Combine(dir, parts(0)), parts(1))
        Next
        Return dir
    End Function

    Private Shared Function OpenFolder(window As GalteVex.Explorer, dir As String) As ListView
        ' Waits for the async load so the list holds the folder's entries before the test reads
        ' it.
        Dim load = DirectCast(GetType(GalteVex.Explorer).GetMethod("LoadDirectoryContentsAsync", ExplorerFlags).Invoke(window, {dir, CancellationToken.None}), Task)
        Assert.That(WaitFor(Function() load.IsCompleted, 20), [Is].True)
        Return DirectCast(GetType(GalteVex.Explorer).GetProperty("ListViewFiles", ExplorerFlags).GetValue(window), ListView)
    End Function

    ' Folders come first by name, files by the clicked column; a second click reverses both.
    <Test>
    Public Sub FileWindowSortsFoldersByNameAndFilesByTheClickedColumn()
        ' The files get sizes of 100, 5 and 50 bytes, an order that differs from their name order,
        ' so the expected lists show which key column 1 sorts by.
        Dim dir = NewFolder("b-dir", "a-dir", "a.txt=" & New String("x"c, 100), "c.txt=12345", "b.txt=" & New String("y"c, 50))
        Try
            Using window As New GalteVex.Explorer()
                window.Show()
                Dim list = OpenFolder(window, dir)
                Dim click = Sub() GetType(GalteVex.Explorer).GetMethod("ListViewFiles_ColumnClick", ExplorerFlags).Invoke(window, {list, New ColumnClickEventArgs(1)})
                ' The "..." entry is left out of the compared names.
                Dim names = Function() list.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).Where(Function(t) t <> "...").ToArray()
                click()
                Assert.That(names(), [Is].EqualTo({"a-dir", "b-dir", "c.txt", "b.txt", "a.txt"}))
                click()
                ' The second click reverses the order of both the folders and the files.
                Assert.That(names(), [Is].EqualTo({"b-dir", "a-dir", "a.txt", "b.txt", "c.txt"}))
            End Using
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    ' A single pasted file replaces the file of the same name without asking.
    <Test>
    Public Sub FileWindowPasteOverwritesAFileOfTheSameName()
        Dim source = NewFolder("note.txt=new text"), target = NewFolder("note.txt=old text")
        Try
            Using window As New GalteVex.Explorer()
                window.Show()
                OpenFolder(window, target)
                Clipboard.SetFileDropList(New Specialized.StringCollection From {Path.Combine(source, "note.txt")})
                ' A single file with the same name is replaced; no question is asked.
                GetType(GalteVex.Explorer).GetMethod("PasteFilesAndFolders", ExplorerFlags).Invoke(window, {CancellationToken.None})
                Assert.That(File.ReadAllText(Path.Combine(target, "note.txt")), [Is].EqualTo("new text"))
                ' The drive list is no folder: Ctrl+V there pastes nothing (not into the working folder).
                GetType(GalteVex.Explorer).GetMethod("ShowRootDirectories", ExplorerFlags).Invoke(window, Nothing)
                ' An empty current path stands for the drive list.
                GetType(GalteVex.Explorer).GetField("currentPath", ExplorerFlags).SetValue(window, "")
                GetType(GalteVex.Explorer).GetMethod("ListViewFiles_KeyDown", ExplorerFlags).Invoke(window, {Nothing, New KeyEventArgs(Keys.Control Or Keys.V)})
                Dim stray = Path.Combine(Environment.CurrentDirectory, "note.txt")
                Dim pastedThere = File.Exists(stray)
                ' The stray file is removed before the assertion, so a failure does not leave it
                ' behind.
                If pastedThere Then File.Delete(stray)
                Assert.That(pastedThere, [Is].False)
            End Using
        Finally
            Directory.Delete(source, True)
            Directory.Delete(target, True)
        End Try
    End Sub
    ' The bandwidth gate: no limit lets a frame go at once; over the budget it waits, at most 250 ms.
    <Test>
    Public Sub BandwidthGateWaitsOnlyOverBudgetAndAtMostAQuarterSecond()
        Using form As New GalteVex.Form1()
            Dim gate = Function(size As Integer, bps As Double) Finished(DirectCast(CallMember(form, "BandwidthGateAsync", size, bps, CancellationToken.None), Task(Of Boolean)))
            ' With a rate of 0 there is no limit, and the frame goes at once.
            Assert.That(gate(50000, 0), [Is].False)
            FormType.GetField("windowStartTicks", Flags).SetValue(form, Stopwatch.GetTimestamp())
            Dim watch = Stopwatch.StartNew()
            ' 200,000 bytes in a fresh window go over the budget, so the call waits and gives
            ' True.
            Assert.That(gate(200000, 1000000.0), [Is].True)
            ' The measured wait must fall between 200 and 700 ms.
            Assert.That(watch.ElapsedMilliseconds, [Is].InRange(200, 700))
            Assert.That(Field(form, "bytesSentInWindow"), [Is].EqualTo(200000))
            ' The window is moved half a second into the past and its byte count cleared, so a
            ' 1,000-byte frame fits within the budget.
            FormType.GetField("windowStartTicks", Flags).SetValue(form, Stopwatch.GetTimestamp() - Stopwatch.Frequency \ 2)
            FormType.GetField("bytesSentInWindow", Flags).SetValue(form, 0)
            Assert.That(gate(1000, 1000000.0), [Is].False)
        End Using
    End Sub

    ' A usable screenshot is kept, a broken one is replaced by a new one, and a new one has the
    ' screen's size.
    <Test>
    Public Sub CaptureKeepsAValidShotReplacesABrokenOneAndTakesTheScreen()
        Using form As New GalteVex.Form1()
            Dim capture = Function(existing As System.Drawing.Bitmap) Finished(DirectCast(CallMember(form, "TryCaptureValidScreenshotAsync", existing, 2, 10), Task(Of System.Drawing.Bitmap)))
            Dim good As New System.Drawing.Bitmap(10, 10)
            ' A usable bitmap comes back as the very same instance.
            Assert.That(capture(good), [Is].SameAs(good))
            Dim broken As New System.Drawing.Bitmap(10, 10)
            ' A disposed bitmap can no longer be used, so it has to be replaced.
            broken.Dispose()
            Assert.That(capture(broken).Size, [Is].EqualTo(Screen.PrimaryScreen.Bounds.Size))
            Dim shot = capture(Nothing)
            ' With no bitmap given, a new capture of the primary screen's size is taken.
            Assert.That(shot.Size, [Is].EqualTo(Screen.PrimaryScreen.Bounds.Size))
        End Using
    End Sub

    ' Clipboard text formats: an RTF picture gives its own bytes (hex or binary), CF_HTML offsets
    ' count UTF-8 bytes both ways, Office w: tags go but their text stays, and file descriptor
    ' lists give their names.
    <Test>
    Public Sub ClipboardFormatsGiveTheirPictureFragmentTextAndNames()
        Dim form As New GalteVex.Form1()
        Dim pict = Function(rtf As String) DirectCast(CallMember(form, "ExtractFirstRtfPict", rtf), Tuple(Of String, Byte())).Item2
        ' Hex pairs in the picture group decode to bytes: "0102ab" gives 1, 2, 0xAB.
        Assert.That(pict("{\rtf1{\pict\wmetafile8\picw10\pich10 0102ab}}"), [Is].EqualTo(New Byte() {1, 2, &HAB}))
        ' \bin3 takes the next three characters as raw bytes.
        Assert.That(pict("{\rtf1{\pict\wmetafile8\bin3 " & ChrW(1) & ChrW(2) & ChrW(3) & "}}"), [Is].EqualTo(New Byte() {1, 2, 3}))
        ' "blåbær" has two characters of two UTF-8 bytes each, so its byte offsets are 2 larger
        ' than its character count. Offsets counted in characters would cut the fragment.
        Dim built = Text.Encoding.UTF8.GetString(DirectCast(CallMember(form, "BuildCfHtmlBytesUtf8", "<b>blåbær</b>", "t"), Byte()))
        Assert.That(CallMember(form, "ExtractHtmlFragment", built), [Is].EqualTo("<b>blåbær</b>"))
        Dim wrapped = CStr(CallMember(form, "EnsureCfHtml", "<i>ø</i>"))
        ' EndHTML must equal the wrapped text's full length in UTF-8 bytes.
        Assert.That(CallMember(form, "GetHeaderInt", wrapped, "EndHTML"), [Is].EqualTo(Text.Encoding.UTF8.GetByteCount(wrapped)))
        Assert.That(CStr(CallMember(form, "ExtractHtmlFragment", wrapped)), Does.EndWith("<i>ø</i></body></html>"))
        ' The w: tags are removed and the text inside them is kept.
        Assert.That(CallMember(form, "ReplaceImagesWithPlaceholderVMLAware", "<p><w:sdt id=""1"">Hei</w:sdt> og <w:r>hallo</w:r></p>", "[x]"), [Is].EqualTo("<p>Hei og hallo</p>"))
        ' Two records each: wide names at offset 72 of 592 bytes, ANSI names at 72 of 332.
        For Each descriptor In {New With {.Name = "ParseFileGroupDescriptorW", .Size = 592, .Enc = Text.Encoding.Unicode},
                            New With {.Name = "ParseFileGroupDescriptorA", .Size = 332, .Enc = Text.Encoding.ASCII}}
            ' The buffer holds a 4-byte count followed by two records of the given size.
            Dim data = New Byte(4 + 2 * descriptor.Size - 1) {}
            data(0) = 2
            For i = 0 To 1
                Dim name = descriptor.Enc.GetBytes({"first.txt", "second.doc"}(i))
                ' Record i starts at 4 + i × size. Example: the second wide name starts at 4 + 592
                ' + 72 = 668.
                Array.Copy(name, 0, data, 4 + i * descriptor.Size + 72, name.Length)
            Next
            Assert.That(DirectCast(CallMember(form, descriptor.Name, New MemoryStream(data)), IEnumerable(Of String)), [Is].EqualTo({"first.txt", "second.doc"}), descriptor.Name)
        Next
    End Sub

    ' Pictures: a gray 8-bit copy keeps each pixel's gray level, a DIB with a palette decodes to
    ' its pixels, and an unreadable picture gives way to the HTML copy.
    <Test>
    Public Sub PicturesDecodeFromGrayCopiesDibsAndTheHtmlFallback()
        Dim form As New GalteVex.Form1()
        Dim source As New System.Drawing.Bitmap(4, 2)
        source.SetPixel(1, 1, System.Drawing.Color.FromArgb(200, 200, 200))
        ' Reduces the picture to an 8-bit indexed copy with one grey level per pixel.
        Dim gray = form.ReduceTo8bppIndexed(source)
        Assert.That(gray.PixelFormat, [Is].EqualTo(System.Drawing.Imaging.PixelFormat.Format8bppIndexed))
        Assert.That(gray.GetPixel(1, 1).R, [Is].EqualTo(200))
        ' The untouched pixels of a new Bitmap read as 0.
        Assert.That(gray.GetPixel(0, 0).R, [Is].EqualTo(0))
        Dim bmpFile As New MemoryStream()
        gray.Save(bmpFile, System.Drawing.Imaging.ImageFormat.Bmp)
        ' Skipping the 14-byte BMP file header leaves the DIB that DIBToBitmap expects.
        Dim fromDib = DirectCast(CallMember(form, "DIBToBitmap", bmpFile.ToArray().Skip(14).ToArray()), System.Drawing.Bitmap)
        Assert.That(fromDib.GetPixel(1, 1).R, [Is].EqualTo(200))
        Assert.That(fromDib.GetPixel(2, 1).R, [Is].EqualTo(0))
        Dim png As New MemoryStream()
        source.Save(png, System.Drawing.Imaging.ImageFormat.Png)
        ' The first 40 bytes of the PNG cannot be decoded as a picture.
        Dim broken = png.ToArray().Take(40).ToArray()
        Dim html = "<img src=""data:image/png;base64," & Convert.ToBase64String(png.ToArray()) & """>"
        ' The broken picture bytes are given together with HTML that holds the full PNG as a data
        ' URI, so a result can come only from the HTML.
        Dim webp = Finished(DirectCast(CallMember(form, "EnsureWebPBytesAsync", broken, "image/png", Nothing, html, 80), Task(Of Tuple(Of Byte(), String))))
        Assert.That(webp, [Is].Not.Null, "HTML copy")
    End Sub

    ' Received file data: when a later part of the buffer fails to decode, what was written
    ' before it is not written again.
    <Test>
    Public Sub Base64PartWrittenBeforeABadPartIsNotWrittenAgain()
        Dim form As New GalteVex.Form1()
        Dim file = Path.GetTempFileName()
        Try
            Using fs As New FileStream(file, FileMode.Create)
                ' Base64 turns 4 characters into 3 bytes, so 1,048,576 "A" characters decode to
                ' 786,432 bytes. The "!!!!" that follows cannot be decoded.
                Dim buffer As New Text.StringBuilder(New String("A"c, 1024 * 1024) & "!!!!")
                Dim write = DirectCast(CallMember(form, "ProcessBase64BufferChunkAsync", buffer, fs, False), Task(Of Long))
                WaitFor(Function() write.IsCompleted, 30)
                Assert.That(write.IsFaulted, [Is].True)
                ' Only the part that failed is left in the buffer, so the part already written is
                ' not written again.
                Assert.That(buffer.ToString(), [Is].EqualTo("!!!!"))
            End Using
            ' Checked after the stream is closed, so everything written is on disk.
            Assert.That(New FileInfo(file).Length, [Is].EqualTo(786432))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    ' Desktop effects: each switch changes only its own bit of UserPreferencesMask.
    <Test>
    Public Sub VisualEffectSwitchesChangeOnlyTheirOwnBits()
        ' The user's current mask is read first and written back in Finally.
        Dim before = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "UserPreferencesMask", Nothing)
        Try
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "UserPreferencesMask", New Byte() {&H9E, &H3E, &H7, &H80})
            ' The manager is created by its type name inside the application assembly.
            Dim manager = Activator.CreateInstance(FormType.Assembly.GetType("GalteVex.VisualEffectsManager"))
            Dim mask = DirectCast(manager.GetType().GetMethod("SetFadeSlideMenusIntoView").Invoke(manager, {False}), Byte())
            Assert.That(mask, [Is].EqualTo(New Byte() {&H9C, &H3E, &H7, &H80}))
            mask = DirectCast(manager.GetType().GetMethod("SetFadeSlideToolTipsAndMenuFade").Invoke(manager, {False, False}), Byte())
            Assert.That(mask, [Is].EqualTo(New Byte() {&H9C, &H34, &H7, &H80}))
        Finally
            If before IsNot Nothing Then Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Control Panel\Desktop", "UserPreferencesMask", before)
        End Try
    End Sub

    ' A folder counts as the user's own only inside the profile, not beside it under a longer name.
    <Test>
    Public Sub UserWritableMeansInsideTheProfileNotBesideIt()
        Dim check = Function(folder As String) CBool(FormType.Assembly.GetType("GalteVex.InstallSecurity").GetMethod("IsUnderUserWritableLocation", Flags).Invoke(Nothing, {folder}))
        ' The trailing separator is removed so that the sibling path below is built in the same
        ' form.
        Dim profile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile).TrimEnd(Path.DirectorySeparatorChar)
        Assert.That(check(Path.Combine(profile, "app")), [Is].True)
        ' A path such as C:\Users\x-other\app begins with the text of C:\Users\x but lies beside
        ' the profile, not inside it, so it is rejected.
        Assert.That(check(profile & "-other" & Path.DirectorySeparatorChar & "app"), [Is].False)
    End Sub
End Class
