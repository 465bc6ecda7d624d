Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '#######################################################################################
    ' FORM CLOSE EVENT
    '#######################################################################################
    Private Async Sub Form1_Close(sender As Object, e As FormClosingEventArgs)
        Try
            ' Unhook the WinEvent Hook
            Try
                ' Failures are swallowed so the remaining cleanup still runs.
                UnhookWinEvent(winEventHook)
            Catch
            End Try

            ' === UNINSTALL THE MOUSE HOOK ===
            Try
                UninstallMouseHook()
            Catch
            End Try

            ' === CLEANUP CLIPBOARD HANDLER ===
            Invoke(AddressOf StopClipboardTimer)

            DebugLogger.AppendDebugMessage("APP CLOSING")

            ' Delete key events
            DeleteKeyEventToFileAsync()

            ' Connected side reports closingReceiver and tears down its threads. Otherwise the
            ' desktop settings are restored and closingSender is reported.
            If connectionSuccessful Then
                ' Cancel form closing until all processes are successful
                ' The form will close by itself when these steps are processed. Set before the
                ' first Await, since the close goes on as soon as this handler returns.
                e.Cancel = True

                SendReceiverClose()
                ' SendReceiverClose is Async Sub and cannot be awaited, so this fixed wait is the
                ' only thing giving its POST time to go out. After ConfigureAwait(False), the rest
                ' may run off the UI thread.
                Await Task.Delay(1000).ConfigureAwait(False) ' Delay to ensure the close request is sent
                Interlocked.Exchange(doStartRunning, 0)

                ' Cleared before Close() below, so a repeated closing pass takes the else branch
                ' and does not send closingReceiver or join the threads again.
                connectionSuccessful = False

                ' Cancel operations
                If ctsQueueProcessing IsNot Nothing Then
                    Try
                        ' Cancel on a disposed source throws ObjectDisposedException, which is
                        ' logged and ignored.
                        If Not ctsQueueProcessing.IsCancellationRequested Then
                            ctsQueueProcessing.Cancel()
                        End If
                    Catch ex As ObjectDisposedException
                        DebugLogger.AppendDebugMessage("CancellationTokenSource already disposed.")
                    End Try
                End If

                ' Ensure threads have finished
                If receiveThread IsNot Nothing Then
                    If receiveThread.IsAlive Then
                        ' Join has no timeout. It returns only once the thread has seen the
                        ' cancellation above and exited.
                        receiveThread.Join()
                    End If
                    receiveThread = Nothing
                    DebugLogger.AppendDebugMessage("PROCESS: Receive Thread Cancelled")
                End If

                If cursorReceiveThread IsNot Nothing Then
                    If cursorReceiveThread.IsAlive Then
                        cursorReceiveThread.Join()
                    End If
                    cursorReceiveThread = Nothing
                    DebugLogger.AppendDebugMessage("PROCESS: Cursor Thread Cancelled")
                End If

                ' Marshalled with Invoke because the code after the ConfigureAwait(False) await
                ' may be on a thread-pool thread.
                Invoke(AddressOf StopSessionTimers)

            Else
                If originalMenuSettings IsNot Nothing Then
                    visualEffectsManager.RestoreOriginalWallpaper()
                    ' Opened writable so the saved UserPreferencesMask value can be written back.
                    Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
                    key.SetValue("UserPreferencesMask", originalMenuSettings)
                    key.Close()
                End If

                If Volatile.Read(isShowWindowContentsWhileDragging) Then
                    ' Restore window content display during drag operations
                    visualEffectsManager.EnableShowWindowContentsWhileDragging(True)
                End If

                SendSenderClose()

            End If

        Catch ex As Exception
            ' Handle any exceptions and log
            DebugLogger.AppendDebugMessage("APP CLOSE: " & ex.Message & " | " & ex.StackTrace)
        End Try

        ' Close DOWNLOAD FOLDER OF CLIENT. After a connection this runs off the UI thread, so the
        ' control is read there.
        Dim toDeleteSession As String = Invoke(Function() sessionCODE.Text)
        ' With no session code there is no per-session folder to remove.
        If toDeleteSession <> "" Then
            Try
                ' This Is for the Client
                Await DeleteAllFilesInSessionDirectoryAsync(toDeleteSession)
            Catch
            End Try
        End If

        Await Task.Delay(200).ConfigureAwait(False) ' Short delay to ensure the UI updates
        If InvokeRequired Then Invoke(New MethodInvoker(AddressOf Close)) Else Close()
        kobleFra = False
    End Sub

    Private Async Sub SendSenderClose()
        ' Capture the session key on the UI thread
        Dim sessionKey As String
        If InvokeRequired Then
            sessionKey = Invoke(Function() UniqueID)
        Else
            sessionKey = UniqueID
        End If
        ' With no session key or email, nothing is posted and the relay is not told the sender
        ' left.
        If String.IsNullOrEmpty(sessionKey) OrElse String.IsNullOrEmpty(userEmail) Then
            Return
        End If
        Dim content As New StringContent("", Encoding.UTF8, "application/json")
        Try
            ' The body is empty. Session, action and token travel only in the query string.
            Await HttpClientMouse.PostAsync($"{URL_Config}/Assist_Relay.ashx?sessionKey={sessionKey}&action=closingSender&token={PK}", content).ConfigureAwait(False)
            Await Task.Delay(100) ' Slight delay to ensure the request is processed
        Catch ex As Exception
            ' Handle any exception silently
        End Try
    End Sub

    Private Async Sub SendReceiverClose()
        ' Capture the session key on the UI thread
        Dim sessionKey As String
        If InvokeRequired Then
            sessionKey = Invoke(Function() sessionKeyValue)
        Else
            sessionKey = sessionKeyValue
        End If

        ' Same rule as the sender path: nothing is sent unless both values are present.
        If String.IsNullOrEmpty(userEmail) OrElse String.IsNullOrEmpty(sessionKey) Then
            Return
        End If

        Dim content As New StringContent("", Encoding.UTF8, "application/json")
        Try
            Await HttpClientMouse.PostAsync($"{URL_Config}/Assist_Relay.ashx?sessionKey={sessionKey}&action=closingReceiver&token={PK}", content).ConfigureAwait(False)
        Catch ex As Exception
            ' Handle any exception silently
        End Try
    End Sub


    Private Async Sub ConnectionReceiveClosed()
        ' The Client has send the message that they want to close the connection
        ' In this situation there is no app realy closing
        ' We need to cancel all tasks

        Try
            ' Blocks an overlapping call while an earlier one is inside the Try. The Finally
            ' clears the flag on every exit.
            If inConnectionReceiveCLOSE Then
                Exit Try
            End If

            ' RESET THE ROLES OF GIVE CONTROL AND SHARED CLIPBOARD
            Volatile.Write(giveControl, 0)
            ' Sets control state directly, so this method has to run on the UI thread.
            chk_giveControl.Checked = False
            Volatile.Write(sharedClipboard, 1)
            chk_clipboard.Checked = True

            DebugLogger.AppendDebugMessage("CONNECTION CLOSING")

            Invoke(AddressOf ShowDisconnectedLayout)

            ' Once cancelAllTasks is 1, later calls still reset the checkboxes and run
            ' ShowDisconnectedLayout, then stop here. The Finally still clears the guard flag.
            If Volatile.Read(cancelAllTasks) = 1 Then
                Return
            End If

            inConnectionReceiveCLOSE = True

            Interlocked.Exchange(cancelAllTasks, 1) ' Cancel all tasks

            Interlocked.Exchange(GlobalVars.isSenderConnected, 0) ' Sender is pending on reconnection so make it 0 again
            Interlocked.Exchange(GlobalVars.isReceiverConnected, 0)
            DebugLogger.AppendDebugMessage("PROCESS: Cancelled All Tasks.")

            PING_timer.Stop()
            ' Stop alone leaves the handler attached. Removing it means a later AddHandler
            ' subscribes once, not twice.
            RemoveHandler PING_timer.Tick, AddressOf PING_TimerSub
            DebugLogger.AppendDebugMessage("PROCESS: Ping Thread Removed")
            Interlocked.Exchange(GlobalVars.isSenderConnected, 0)

            closeAppTimer.Stop()
            RemoveHandler closeAppTimer.Tick, AddressOf closeAppSub
            DebugLogger.AppendDebugMessage("PROCESS: App Timer Removed")

            connectionSuccessful = False
            initialConnection = False

            ' Cancel operations
            If ctsQueueProcessing IsNot Nothing Then
                ' An ObjectDisposedException here goes to the Catch below and skips the thread
                ' joins.
                ctsQueueProcessing.Cancel()
            End If

            ' Ensure threads have finished
            If receiveThread IsNot Nothing Then
                If receiveThread.IsAlive Then
                    receiveThread.Join() ' Wait for the receiver thread to finish
                End If
                receiveThread = Nothing
                DebugLogger.AppendDebugMessage("PROCESS: Receive Thread Cancelled")
            End If

            If cursorReceiveThread IsNot Nothing Then
                If cursorReceiveThread.IsAlive Then
                    cursorReceiveThread.Join() ' Wait for the receiver thread to finish
                End If
                cursorReceiveThread = Nothing
                DebugLogger.AppendDebugMessage("PROCESS: Cursor Thread Cancelled")
            End If

            Await Invoke(Function()
                             Return Task.CompletedTask
                         End Function)
        Catch ex As Exception
            inConnectionReceiveCLOSE = False
        Finally
            inConnectionReceiveCLOSE = False
        End Try

        ' Await the delay to ensure it doesn't run in the background
        Await Task.Delay(100)
    End Sub

    ''' <summary>
    ''' Errors are logged and never rethrown, so callers always see this task complete normally.
    ''' </summary>
    Private Async Function DeleteAllFilesInSessionDirectoryAsync(sessionKey As String) As Task
        Try
            Dim tempPath As String = Path.Combine(Path.GetTempPath(), "Wellenia Assist")
            If tempPath = "" Then
                DebugLogger.AppendDebugMessage("DeleteAllFilesInSessionDirectoryAsync: Temp Path does not exist!")
                Return
            End If
            If sessionKey = "" Then
                DebugLogger.AppendDebugMessage("DeleteAllFilesInSessionDirectoryAsync: SessionKey is empty!")
                Return
            End If
            ' Example: session key ABC gives <temp>\<app folder>\ABC. Only that folder and its
            ' contents are deleted.
            Dim sessionDirectory As String = Path.Combine(tempPath, sessionKey)

            ' Check if the directory exists
            If Directory.Exists(sessionDirectory) Then
                ' Delete the directory and all its files
                Await Task.Run(Sub() Directory.Delete(sessionDirectory, True))
                DebugLogger.AppendDebugMessage($"Deleted session directory and contents: {sessionDirectory}")
            Else
                DebugLogger.AppendDebugMessage($"Session directory {sessionDirectory} does not exist.")
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"Error deleting session directory: {ex.Message} | {ex.StackTrace}")
        End Try
    End Function

End Class
