' Appends UTC-timestamped lines to a fixed log file in the user's temporary folder, and empties
' that file once it passes 5 MB so it cannot grow without bound. Both public routines get the same
' path from GetAppFolderLogFilePath. Any I/O failure goes to the console and is not raised to the
' caller.
Imports System.IO

Module DebugLogger
    Dim Debug_Config As String

    Public Sub AppendDebugMessage(ByVal message As String)
        Try
            Dim logFilePath As String = GetAppFolderLogFilePath("Wellenia-Assist.log")
            Dim logFileInfo As New FileInfo(logFilePath)
            ' The size is checked before writing, so the file can go over 5,242,880 bytes by the
            ' one line being added. It is emptied on the next call.
            If logFileInfo.Exists AndAlso logFileInfo.Length > 5 * 1024 * 1024 Then
                DeleteDebugLogFile()
            End If
            Using writer As New StreamWriter(logFilePath, True)
                writer.WriteLine(String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} - {1}", DateTime.UtcNow, message))
            End Using
        Catch ex As Exception
            Console.WriteLine("An error occurred while writing to the log file: " & ex.Message)
        End Try
    End Sub

    Public Sub DeleteDebugLogFile()
        Try
            Dim logFilePath As String = GetAppFolderLogFilePath("Wellenia-Assist.log")
            ' Opening with append set to False cuts the existing file to zero length instead of
            ' removing it.
            Using writer As New StreamWriter(logFilePath, False)
                writer.Write("")
            End Using
        Catch ex As Exception
            Console.WriteLine("An error occurred while clearing the log file: " & ex.Message)
        End Try
    End Sub

    Private Function GetAppFolderLogFilePath(Optional ByVal logFileName As String = "Wellenia-Assist.log") As String
        On Error Resume Next
        Dim appFolderPath As String = Path.GetTempPath
        GetAppFolderLogFilePath = Path.Combine(appFolderPath, logFileName)
    End Function

End Module
