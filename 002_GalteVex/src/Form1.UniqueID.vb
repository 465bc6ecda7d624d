Imports System
Imports System.Windows.Forms
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices
Imports System.Text.Json
Imports System.Web
Imports Microsoft.Win32
Imports System.Security.AccessControl
Imports System.ServiceProcess
Imports System.Globalization.CultureInfo
Imports System.Threading.Tasks
Imports System.Net.Http
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Media


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private Async Function InitializeAsync3(UniqueID As String) As Task(Of String)
        Dim shash As String
        shash = UniqueIDGenerator.GetUniqueHardwareHash()
        Return Await CheckUniqueID(shash, UniqueID, "1")
    End Function

    Private Async Function InitializeAsync4(UniqueID As String) As Task(Of String)
        Dim shash As String
        shash = UniqueIDGenerator.GetUniqueHardwareHash()
        Return Await CheckUniqueID(shash, UniqueID, "1")
    End Function

    Private Async Sub InitializeAsync5(UniqueID As String)
        Try
            Dim shash As String
            shash = UniqueIDGenerator.GetUniqueHardwareHash()
            ' Exceptions are caught here because an Async Sub cannot pass them to its caller.
            uniqueIDtemp = Await CheckUniqueID(shash, UniqueID, "0")
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"InitializeAsync5: {ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Returns six characters on success, "000000" on any non-success status, and Nothing when a
    ''' call is already running or the request throws.
    ''' </summary>
    Private Async Function CheckUniqueID(shash As String, sUniqueID As String, sIsTemp As String) As Task(Of String)

        ' Mark in-progress
        If Volatile.Read(inCheckUniqueID) Then
            DebugLogger.AppendDebugMessage($"CheckUniqueID Reentrant")
            Return Nothing
        End If

        Volatile.Write(inCheckUniqueID, True)

        ' A fresh session secret is stored before the URL is built, so the request carries the new
        ' GUID; with "0" the current one is sent again.
        If sIsTemp = "1" Then
            Volatile.Write(sGUID, GenerateSessionSecret())
        End If

        Dim urlWithParams = $"{URL_Config}/Assist_Relay.ashx?action=validateUniqueID&hash={Uri.EscapeDataString(shash)}&sessionKey={Uri.EscapeDataString(sUniqueID)}&url={Uri.EscapeDataString(URL_Config)}&appver={Uri.EscapeDataString(GetAppVersion())}&tmp={Uri.EscapeDataString(sIsTemp)}&machinename={Uri.EscapeDataString(Environment.MachineName)}&email={Uri.EscapeDataString(userEmail)}&token={PK}&GUID={Volatile.Read(sGUID)}"

        ' This token cancels the request once 12 seconds have passed.
        Dim timeout As TimeSpan = TimeSpan.FromSeconds(12)
        Dim cts = New CancellationTokenSource(timeout)

        Try
            Try

                Dim response As HttpResponseMessage = Await httpClient.GetAsync(urlWithParams, cts.Token).ConfigureAwait(False)

                Dim resultConfig As String = ""

                If response.IsSuccessStatusCode Then

                    resultConfig = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    ' Mid is 1-based; a body shorter than six characters is returned whole.
                    Return Mid(resultConfig, 1, 6)
                Else
                    resultConfig = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    ' CompareMethod.Text makes the match case-insensitive; only then is the
                    ' server's own text shown.
                    If InStr(resultConfig, "deaktivert", CompareMethod.Text) > 0 Then
                        DebugLogger.AppendDebugMessage(resultConfig)
                        ShowInfoMessage(resultConfig)
                    Else
                        ShowInfoMessage($"{msgNoConnection}")
                    End If
                    Return "000000"
                End If

            Catch ex As HttpRequestException
                DebugLogger.AppendDebugMessage($"CheckUniqueID: Server is down or unreachable. {ex.Message}")
                ShowInfoMessage($"{msgNoConnection}")

            Catch ex As TaskCanceledException When cts.Token.IsCancellationRequested
                DebugLogger.AppendDebugMessage("CheckUniqueID: Request timed out.")
                ShowInfoMessage($"{msgNoConnection}")

            Catch ex As Exception
                DebugLogger.AppendDebugMessage($"CheckUniqueID: {ex.Message}")
                ShowInfoMessage($"{msgNoConnection}")
            End Try

        Finally
            Volatile.Write(inCheckUniqueID, False)
            cts.Dispose()
        End Try

        Return Nothing
    End Function

End Class
