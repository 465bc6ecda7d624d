Imports GalteVex.DarkModeCS
Imports GalteVex.Settings.Languages
Imports GalteVex.Settings.UserSettings
Imports System.Web
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Win32
Imports Microsoft.VisualBasic.Logging
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Text
Imports GalteVex.Classes
Imports System.Threading.Channels

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Decodes whole four-character groups from buffer into fs and removes them from buffer.
    ''' Returns the bytes written; null or empty input returns 0. On an error the part already
    ''' written is removed from buffer and the error is passed on.
    ''' </summary>
    Private Async Function ProcessBase64BufferChunkAsync(buffer As StringBuilder, fs As IO.FileStream, Optional flushAll As Boolean = False) As Task(Of Long)
        ' Build chunks of 4-char groups; ensure we only decode full groups unless flushAll=true
        If fs Is Nothing OrElse buffer Is Nothing Then Return 0L
        Dim total As Integer = buffer.Length
        If total = 0 Then Return 0L
        Dim written As Long = 0

        ' If flushAll, try to pad to multiple of 4 (invalid base64 if not but best-effort).
        Dim toProcess As Integer
        If flushAll Then
            toProcess = (total \ 4) * 4
        Else
            ' only process full 4-char groups to keep base64 valid
            toProcess = (total \ 4) * 4
        End If

        ' Process in chunks to avoid huge allocations
        Dim offset As Integer = 0
        ' A multiple of 4, so each slice decodes on its own: 1,048,576 chars give at most
        ' 786,432 bytes.
        Const chunkSize As Integer = 1024 * 1024 ' 1M chunk size (chars)

        Try
            While offset < toProcess
                Dim take As Integer = Math.Min(chunkSize, toProcess - offset)
                ' Extract substring without allocating whole builder content into string
                ' using a char array
                Dim chArr(take - 1) As Char
                buffer.CopyTo(offset, chArr, 0, take)
                Dim bytes() As Byte = Convert.FromBase64CharArray(chArr, 0, take)
                Await fs.WriteAsync(bytes, 0, bytes.Length).ConfigureAwait(False)
                written += bytes.Length
                offset += take
            End While

            If toProcess > 0 Then
                ' remove processed chars
                buffer.Remove(0, toProcess)
            End If

            ' if flushAll, try to flush remaining characters as padded base64
            If flushAll AndAlso buffer.Length > 0 Then
                ' After the removal above, only 1 to 3 chars remain here.
                Dim remLen As Integer = buffer.Length
                ' pad to multiple of 4
                Dim padLen As Integer = (4 - (remLen Mod 4)) Mod 4
                Dim newLen As Integer
                newLen = remLen + padLen
                Dim padded(newLen - 1) As Char
                buffer.CopyTo(0, padded, 0, remLen)
                For i As Integer = remLen To newLen - 1
                    padded(i) = "="c
                Next
                Dim decodedBytes() As Byte = Convert.FromBase64CharArray(padded, 0, newLen)
                Await fs.WriteAsync(decodedBytes, 0, decodedBytes.Length).ConfigureAwait(False)
                written += decodedBytes.Length
                buffer.Clear()
            End If
        Catch ex As Exception
            ' The chunks already written are not written again by the next call, and the caller
            ' learns that the file misses data.
            DebugLogger.AppendDebugMessage("ProcessBase64BufferChunkAsync: " & ex.Message & " | " & ex.StackTrace)
            ' (Past the loop the processed part was already removed.)
            If offset < toProcess Then buffer.Remove(0, offset)
            Throw
        End Try

        Return written
    End Function

End Class
