''' <summary>
''' Asks the relay about the PC that shares its screen under a session key.
''' </summary>
Public NotInheritable Class ClientStatusChecker
    Private Shared ReadOnly client As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(10)}

    Private Shared Async Function AskAsync(serverUrl As String, action As String, sessionKey As String) As Task(Of Boolean)
        Try
            Dim body = Await client.GetStringAsync($"{serverUrl}?action={action}&sessionKey={sessionKey}&token={Form1.PK}")
            Return body.Trim() = "1"
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"ClientStatusChecker {action}: {ex.Message}")
            Return False
        End Try
    End Function

    ' True once the sharing side is connected to the relay under this session key.
    Public Shared Function IsSenderClientConnectedAsync(sessionKey As String, serverUrl As String) As Task(Of Boolean)
        Return AskAsync(serverUrl, "getSenderConnected", sessionKey)
    End Function

    Public Shared Function IsSenderPasswordRequired(sessionKey As String, serverUrl As String) As Task(Of Boolean)
        Return AskAsync(serverUrl, "getSenderPasswordRequired", sessionKey)
    End Function
End Class
