Imports System.IO
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports SharpDX.Direct3D11
Imports System.Media
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Management
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports GalteVex.settings_form
Imports Microsoft.Web.WebView2.Core
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Audio stream stalls -> zum krank machen!"


    ''' <summary>
    ''' Returns the 32-byte header that starts with the marker. It returns Nothing on end of stream,
    ''' cancellation, any other exception, a scan past scanLimitBytes (262144 by default), or a
    ''' failed HeaderLooksSane check.
    ''' </summary>
    Private Async Function TryResyncToNextHeaderAsync(stream As Stream, ct As Threading.CancellationToken, Optional scanLimitBytes As Integer = 256 * 1024) As Threading.Tasks.Task(Of Byte())
        Try
            ' Look for "A12!" at the start of a header; total header size = 32
            Const headerTotalLen As Integer = 32

            Dim frame = New Byte(headerTotalLen - 1) {}
            Dim window(3) As Byte
            Dim filled As Integer = 0
            Dim consumed As Integer = 0

            ' Fill the window with the first 4 bytes
            While filled < 4
                Dim b = New Byte(0) {}
                ' Reading one byte at a time means no byte past the candidate marker is taken from
                ' the stream.
                Dim r = Await stream.ReadAsync(b, 0, 1, ct).ConfigureAwait(False)
                If r = 0 Then Return Nothing
                window(filled) = b(0)
                filled += 1
                consumed += 1
                If consumed > scanLimitBytes Then Return Nothing
            End While

            ' Check ASCII "A12!"
            While window(0) <> AscW("A"c) OrElse window(1) <> AscW("1"c) OrElse window(2) <> AscW("2"c) OrElse window(3) <> AscW("!"c)
                ' Shift window with 1 new byte
                Dim nextByte = New Byte(0) {}
                Dim r = Await stream.ReadAsync(nextByte, 0, 1, ct).ConfigureAwait(False)
                If r = 0 Then Return Nothing
                ' Sliding by one byte finds the marker at any offset.
                window(0) = window(1)
                window(1) = window(2)
                window(2) = window(3)
                window(3) = nextByte(0)
                ' Only the bytes read while scanning count toward the limit; the 28 header bytes
                ' below do not.
                consumed += 1
                If consumed > scanLimitBytes Then Return Nothing
            End While

            ' We already have first 4 bytes of the frame in window
            frame(0) = window(0)
            frame(1) = window(1)
            frame(2) = window(2)
            frame(3) = window(3)

            ' Read the rest of the header (28 bytes)
            Dim restNeeded = headerTotalLen - 4
            Dim readOffset = 4
            While restNeeded > 0
                ' ReadAsync may return fewer bytes than asked, so keep reading until all 28
                ' arrive. A return of 0 means the stream ended mid-header.
                Dim rr = Await stream.ReadAsync(frame, readOffset, restNeeded, ct).ConfigureAwait(False)
                If rr = 0 Then Return Nothing
                readOffset += rr
                restNeeded -= rr
            End While

            ' A marker match alone is not accepted. Bytes already read stay consumed even when
            ' this returns Nothing.
            If HeaderLooksSane(frame) Then
                Return frame
            End If
            Return Nothing
        Catch ex As OperationCanceledException
            Return Nothing
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("Resync exception: " & ex.Message)
            Return Nothing
        End Try
    End Function

#End Region


End Class
