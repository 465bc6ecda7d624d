' Checks with a relay handler whether the remote sender client is connected and, if the sender
' requires a password, collects and verifies one through a modal login dialog. The other functions
' query the same relay for the receiver's user status and the sender's disabled and permanent-ID
' flags. CheckPassword first polls for the connection, then asks whether a password is needed, and
' only then positions and shows the dialog. Failed attempts add up in the form-level attemptCount,
' which keeps its value between calls until a correct password resets it. The HTTP helpers share
' the form's httpClient and return False or an empty string on failure instead of throwing.
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    Private Async Function CheckPassword() As Task(Of Boolean)

        ' Limits the connection polling below to about five seconds. With one-second pauses and a
        ' fast relay, that is roughly six checks before giving up.
        Dim waitStopwatch As Stopwatch = New Stopwatch()
        waitStopwatch.Start()

        Dim senderConnected As Boolean = False
        Dim relayUrl As String = $"{URL_Config}/Assist_Relay.ashx"

        Dim passwordForm As LoginForm1 = New LoginForm1
        ' Manual positioning is required, or the Location assigned further down would be ignored
        ' when the dialog opens.
        passwordForm.StartPosition = FormStartPosition.Manual

        Try

            Do

                senderConnected = Await ClientStatusChecker.IsSenderClientConnectedAsync(sessionKeyValue, relayUrl)
                If senderConnected OrElse waitStopwatch.ElapsedMilliseconds >= 5000 Then Exit Do
                Await Task.Delay(1000)

            Loop

            waitStopwatch.Stop()

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"CheckPassword: {ex.Message}")
            ' Every exit path disposes the dialog itself, because it is created before anything is
            ' known about the connection.
            If Not passwordForm.IsDisposed Then passwordForm.Dispose() ' Close login form
            Return False
        End Try

        If Not senderConnected Then
            GoTo E2
        End If

        ' Asked only after the sender is confirmed connected. When no password is needed, the
        ' dialog is never shown.
        Dim passwordRequired As Boolean = Await ClientStatusChecker.IsSenderPasswordRequired(sessionKeyValue, relayUrl)

        If Not passwordRequired Then
            If Not passwordForm.IsDisposed Then passwordForm.Dispose() ' Close login form
            Return True
        End If

        passwordForm.Owner = Me ' Set the owner form
        Dim centerPoint = Me.Location
        ' Places the dialog's corner at the owner's centre, then raises it 100 pixels. For an
        ' owner at (200,150) sized 800x600, this gives (600,350). For an owner at (-500,50) sized
        ' 400x300, the centre is (-300,200), which is clamped to (0,100).
        centerPoint.Offset(Me.Width \ 2, Me.Height \ 2)

        ' Ensure loginForm1's top-left is never off-screen.
        Dim x = Math.Max(0, centerPoint.X) ' Ensure x is not less than 0
        Dim y = Math.Max(0, centerPoint.Y - 100) ' Ensure y is not less than 0
        passwordForm.Location = New Point(x, y)

        Dim isPasswordVerified As Boolean = False

        Try

            Do
                ' Checked before every showing, so once five failures have built up in the field,
                ' later calls return False without opening the dialog.
                If attemptCount >= 5 Then
                    Return False
                End If

                Select Case passwordForm.ShowDialog()

                    Case DialogResult.OK

                        Dim socketPassword As String = passwordForm.Password1.Text
                        socketPassword = EncryptionHelper.EncryptStringLOCAL(socketPassword)

                        ' A blank result after encryption re-shows the dialog without counting an
                        ' attempt. Any result other than OK or Cancel also just re-shows it.
                        If String.IsNullOrWhiteSpace(socketPassword) Then
                            passwordForm.Label1.Text = "Passordet er ikke korrekt. Forsøk igjen."
                            passwordForm.Label1.ForeColor = System.Drawing.Color.Red
                            passwordForm.Password1.Focus()
                            Continue Do
                        Else
                            ' Verify password here
                            Dim isVerified = Await VerifyPass(relayUrl, sessionKeyValue, socketPassword, "CheckPassword")

                            If isVerified Then
                                ' Password is correct
                                isPasswordVerified = True
                                ' Only a successful verification clears the shared counter.
                                attemptCount = 0
                                Exit Do
                            Else
                                ' Password is incorrect, show error message
                                passwordForm.Label1.Text = "Passordet er ikke korrekt. Forsøk igjen."
                                passwordForm.Label1.ForeColor = System.Drawing.Color.Red
                                passwordForm.Password1.Focus()
                                attemptCount += 1
                                lastAttemptTime = DateTime.Now
                            End If

                        End If

                    Case DialogResult.Cancel
                        Return False

                End Select
            Loop Until isPasswordVerified

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"CheckPassword: {ex.Message}")
            Return False
        Finally
            ' Runs on every exit from this block, including the Return statements inside the loop.
            If Not passwordForm.IsDisposed Then passwordForm.Dispose() ' Close login form
        End Try

        ' Reached only after the loop ends with a verified password.
        Return True

' Reached through the GoTo when polling timed out without finding the sender.
E2:     DebugLogger.AppendDebugMessage("Sender is not connected!")
        If Not passwordForm.IsDisposed Then passwordForm.Dispose() ' Close login form
        Return False

    End Function


    ''' <summary>
    ''' Looks only at the HTTP status code, never the response body. An unsuccessful status, a
    ''' cancellation or any exception all give False.
    ''' </summary>
    Private Async Function GetReceiverIsSystemsUser(sessionKey As String, serverUrl As String, token As CancellationToken, useremail As String) As Task(Of Boolean)

        Try
            Dim apiUrl As String = $"{serverUrl}/Assist_Relay.ashx?action=getReceiverIsSystemsUser&sessionKey={sessionKey}&usereMail={Uri.EscapeDataString(useremail)}&token={PK}"
            Dim response = Await httpClient.GetAsync(apiUrl, token)
            If response.IsSuccessStatusCode Then
                Return True
            Else
                Return False
            End If
        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetReceiverIsSystemsUser: Request canceled.")
            Return False
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetReceiverIsSystemsUser: Exception: {ex.Message}")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the relay's raw response text unparsed. An empty string stands for an error status,
    ''' a cancellation or an exception, so callers cannot tell those apart from an empty body.
    ''' </summary>
    Private Async Function GetSenderIsDisabled(sessionKey As String, serverUrl As String, token As CancellationToken) As Task(Of String)

        Dim senderDisabled As String

        Try

            Dim apiUrl As String = $"{serverUrl}/Assist_Relay.ashx?action=getSenderIsDisabled&sessionKey={sessionKey}&token={PK}"
            Dim response = Await httpClient.GetAsync(apiUrl, token)
            If response.IsSuccessStatusCode Then
                senderDisabled = Await response.Content.ReadAsStringAsync()
                DebugLogger.AppendDebugMessage($" Is Sender Disabled: {senderDisabled}")
                Return senderDisabled
            Else
                DebugLogger.AppendDebugMessage($"GetSenderIsDisabled: {response.StatusCode} - {response.ReasonPhrase}")
                Return String.Empty
            End If

        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetSenderIsDisabled: Request canceled.")
            Return String.Empty
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetSenderIsDisabled: Exception: {ex.Message}")
            Return String.Empty
        End Try

    End Function

    ''' <summary>
    ''' Works the same way as GetSenderIsDisabled, but for the permanent-ID action: the raw body on
    ''' success, otherwise an empty string.
    ''' </summary>
    Private Async Function GetSenderIsPermanentID(sessionKey As String, serverUrl As String, token As CancellationToken) As Task(Of String)

        Dim senderPermanent As String

        Try
            Dim apiUrl As String = $"{serverUrl}/Assist_Relay.ashx?action=getSenderIsPermanentID&sessionKey={sessionKey}&token={PK}"
            Dim response = Await httpClient.GetAsync(apiUrl, token)
            If response.IsSuccessStatusCode Then
                senderPermanent = Await response.Content.ReadAsStringAsync()
                DebugLogger.AppendDebugMessage($" Is Sender Permanent: {senderPermanent}")
                Return senderPermanent
            Else
                DebugLogger.AppendDebugMessage($"GetSenderIsPermanentID: {response.StatusCode} - {response.ReasonPhrase}")
                Return String.Empty
            End If
        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetSenderIsPermanentID: Request canceled.")
            Return String.Empty
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetSenderIsPermanentID: Exception: {ex.Message}")
            Return String.Empty
        End Try

    End Function
End Class
