Imports System.IO
Imports System.Text.Json

''' <summary>
''' Where the frame stream is fetched from: RelayBaseUrl is the relay's base address.
''' </summary>
Public Class RelayConfig
    Public Property RelayBaseUrl As String
End Class

''' <summary>
''' Reads RelayConfig from relayconfig.json beside the program; without the file the frames come
''' from the app's own server address.
''' </summary>
Public Module jsonSaver
    Public Function LoadConfig() As RelayConfig
        Dim file = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "relayconfig.json")
        Dim config As RelayConfig = Nothing
        Try
            If IO.File.Exists(file) Then config = JsonSerializer.Deserialize(Of RelayConfig)(IO.File.ReadAllText(file))
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("LoadConfig: " & ex.Message)
        End Try
        If config Is Nothing Then config = New RelayConfig()
        If String.IsNullOrEmpty(config.RelayBaseUrl) Then config.RelayBaseUrl = Form1.URL_Config
        Return config
    End Function
End Module
