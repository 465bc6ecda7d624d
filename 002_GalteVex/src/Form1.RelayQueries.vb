' Asks a relay handler over HTTP for facts about a session and gets ID codes that are then shown
' on the form. Each query builds a GET URL with an action parameter and sends it through the
' shared httpClient. It returns the body or a success flag, and maps a failure status, a
' cancellation or any exception to an empty string or False after logging it. GetKey also restarts
' SERVICE_timer in its Finally when running as a service, on every outcome. The two Async Sub
' methods await CheckUniqueID and then set a control, going through Invoke when the call is not on
' the control's thread.
Imports System.Data.Common
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.Text.Json
Imports System.Threading
Imports System.Web
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits Form


    ''' <summary>
    ''' Returns the raw body unparsed. A failure status, a cancellation or an exception all give an
    ''' empty string, so callers cannot tell them apart from an empty reply.
    ''' </summary>
    Private Async Function GetRequiredAuthenticationAlways(serverUrl As String) As Task(Of String)
        Try
            Dim url = $"{serverUrl}/Assist_Relay.ashx?action=getRequireAuthenticationAlways"
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url)

            If response.IsSuccessStatusCode Then
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                DebugLogger.AppendDebugMessage($" Require Autnetication Always: {responseBody}")
                Return responseBody
            Else
                DebugLogger.AppendDebugMessage($"GetRequiredAuthenticationAlways: {response.StatusCode} - {response.ReasonPhrase}")
                Return String.Empty
            End If
        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetRequiredAuthenticationAlways: Request canceled.")
            Return String.Empty
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetRequiredAuthenticationAlways: Exception: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Only the status code decides the result and the body is never read. userEmail is escaped for
    ''' the URL but sessionKey is inserted as given.
    ''' </summary>
    Private Async Function GetSenderEmailList(sessionKey As String, serverUrl As String) As Task(Of Boolean)
        Try
            Dim url As String = $"{serverUrl}/Assist_Relay.ashx?action=getSenderEmailList&sessionKey={sessionKey}&email={Uri.EscapeDataString(userEmail)}"
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url)

            If response.IsSuccessStatusCode Then
                Return True
            Else
                Return False
            End If
        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetSenderEmailList: Request canceled.")
            Return False
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetSenderEmailList: Exception: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same contract as GetRequiredAuthenticationAlways, except that the caller's token
    ''' can cancel the request.
    ''' </summary>
    Private Async Function GetSenderAppVer(sessionKey As String, serverUrl As String, token As CancellationToken) As Task(Of String)
        Try
            Dim url = $"{serverUrl}/Assist_Relay.ashx?action=getSenderAppVer&sessionKey={sessionKey}&token={Form1.PK}"
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url, token)

            If response.IsSuccessStatusCode Then
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                DebugLogger.AppendDebugMessage($"Sender App Version: {responseBody}")
                Return responseBody
            Else
                DebugLogger.AppendDebugMessage($"GetSenderAppVer: {response.StatusCode} - {response.ReasonPhrase}")
                Return String.Empty
            End If
        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetSenderAppVer: Request canceled.")
            Return String.Empty
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetSenderAppVer: Exception: {ex.Message}")
            Return String.Empty
        End Try
    End Function

    Private Async Function GetKey(sessionKey As String, serverUrl As String, token As CancellationToken) As Task(Of String)
        Try
            ' An empty field is set to a fixed text and stored back, so later calls reuse that
            ' value instead of checking again.
            If securityTokenReceiver = "" Then
                securityTokenReceiver = "YOUR_RECEIVER_SECURITY_TOKEN"
            End If
            Dim url = $"{serverUrl}/Assist_Relay.ashx?action=getKey&sessionKey={sessionKey}&token={securityTokenReceiver}"
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(url, token)

            If response.IsSuccessStatusCode Then
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                Return responseBody
            Else
                DebugLogger.AppendDebugMessage($"GetKey: ")
                Return String.Empty
            End If
        Catch ex As TaskCanceledException
            DebugLogger.AppendDebugMessage("GetKey: Request canceled. ")
            Return String.Empty
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetKey: Exception: {ex.Message}")
            Return String.Empty
        Finally
            If Volatile.Read(GlobalVars.startedAsService) Then
                SERVICE_timer.Start()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Being Async Sub, callers cannot await it or see its errors, so every exception is caught and
    ''' logged here.
    ''' </summary>
    Private Async Sub InitializePermanentIDAsync(shash As String, sUniqueID As String)
        Try
            Dim uniqueID = Await CheckUniqueID(shash, sUniqueID, "0")
            ' Nothing (no answer) or "000000" (refused): the ID is neither shown nor used.
            If String.IsNullOrEmpty(uniqueID) OrElse uniqueID = "000000" Then Return
            ' Shows the sUniqueID that was passed in, not the returned value. The returned value
            ' only decides whether the ID is shown and sent.
            If (uniqueIDLabel.InvokeRequired) Then
                uniqueIDLabel.Invoke(Sub() uniqueIDLabel.Text = sUniqueID)
            Else
                uniqueIDLabel.Text = sUniqueID
            End If
            SendAssistID(sUniqueID)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"InitializePermanentIDAsync: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Requests a new code built from the hardware hash and getRandom(). It uses the same
    ''' empty/"000000" refusal rule as InitializePermanentIDAsync, but here the value the server
    ''' returns is the one shown and logged.
    ''' </summary>
    Private Async Sub GenerateSessionCodeAsync()
        Try
            Dim sUniqueID = Await CheckUniqueID(UniqueIDGenerator.GetUniqueHardwareHash(), getRandom(), "1")
            If Not String.IsNullOrEmpty(sUniqueID) AndAlso sUniqueID <> "000000" Then

                If (sessionText.InvokeRequired) Then
                    sessionText.Invoke(Sub() sessionText.Text = sUniqueID)
                Else
                    sessionText.Text = sUniqueID
                End If
                DebugLogger.AppendDebugMessage($"New Session ID Generated: {sUniqueID}")

                ' Shows the user the new code with a note to enter it on the other PC. This
                ' happens only after the code has been accepted above.
                ShowInfoNote($"{sUniqueID} oppgis i Wellenia Assist på PC som skal fjernstyres.")
            End If

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GenerateSessionCodeAsync: {ex.Message}")
        End Try
    End Sub


End Class
