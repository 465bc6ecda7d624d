' Turns whatever image the clipboard offers into WebP bytes by trying three sources in turn: the
' raw image bytes, an image data URI in the HTML, then an RTF picture payload. Each source that
' decodes is redrawn onto a 32bpp premultiplied-alpha bitmap. The first bitmap produced goes to
' ToWebPAsync with the given quality. A failure in one stage is logged and falls through to the
' next, and the method returns a bytes-and-mime tuple or Nothing.
Imports System.IO

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Decodes the clipboard image (PNG / JPEG / GIF / BMP / TIFF / DIB) into a bitmap and re-encodes it as WebP.
    ''' If that yields no bitmap, the first image data URI in the clipboard HTML is used, then the first
    ''' RTF \pict payload. <paramref name="quality"/> drives the WebP quality knob.
    ''' Returns Nothing when no image could be decoded or encoded.
    ''' </summary>
    Private Async Function EnsureWebPBytesAsync(imgBytes As Byte(), imgMime As String, rtf As String, html As String, quality As Integer) As Task(Of Tuple(Of Byte(), String))
        ' Holds the single result shared by all three stages. Each later stage runs only while
        ' this is still Nothing, so the first source that decodes wins.
        Dim img As Bitmap = Nothing
        Try
            If imgBytes IsNot Nothing AndAlso imgBytes.Length > 0 Then
                Dim mime = SniffImageMime(imgBytes)
                ' Only these five sniffed formats go through GDI+. Any other sniff result,
                ' including Nothing, is handed to the DIB decoder instead.
                If mime = "image/png" OrElse mime = "image/jpeg" OrElse mime = "image/gif" OrElse mime = "image/bmp" OrElse mime = "image/tiff" Then
                    Try
                    Using ms = New MemoryStream(imgBytes, False)
                        ' validateImageData is True, so corrupt data throws here rather than at
                        ' first use. The Catch below logs it, and the HTML and RTF fallbacks are
                        ' tried next.
                        Using src = Image.FromStream(ms, True, True)
                            ' The image is copied into a new bitmap so the result no longer
                            ' depends on the stream disposed at End Using. SourceCopy writes
                            ' source pixels and alpha straight into the transparent target instead
                            ' of blending them.
                            img = New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)
                            Using g = Graphics.FromImage(img)
                                g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                                g.DrawImageUnscaled(src, 0, 0)
                            End Using
                        End Using
                    End Using
                    Catch ex As Exception
                        DebugLogger.AppendDebugMessage("Clipboard image decode failed: " & ex.Message)
                        ' If the bitmap was created but drawing into it threw, it is disposed and
                        ' cleared so the HTML fallback still runs.
                        img?.Dispose()
                        img = Nothing
                    End Try
                Else
                    img = TryDecodeDibToBitmap(imgBytes)
                End If
            End If

            If img Is Nothing AndAlso Not String.IsNullOrEmpty(html) Then
                Try
                    Dim extracted = TryExtractFirstHtmlDataUri(html)
                    If extracted IsNot Nothing Then
                        ' Item2 is treated as the base64 payload of the data URI. Malformed base64
                        ' throws here and is logged by the Catch below.
                        Dim decoded = Convert.FromBase64String(extracted.Item2)
                        ' Payloads whose bytes are not a recognised image are skipped without
                        ' attempting a GDI+ decode.
                        If SniffImageMime(decoded) IsNot Nothing Then
                            Using ms = New MemoryStream(decoded, False)
                                Using src = Image.FromStream(ms, True, True)
                                    img = New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)
                                    Using g = Graphics.FromImage(img)
                                        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                                        g.DrawImageUnscaled(src, 0, 0)
                                    End Using
                                End Using
                            End Using
                        End If
                    End If
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("CF_HTML data URI decode failed: " & ex.Message)
                End Try
            End If

            If img Is Nothing AndAlso Not String.IsNullOrEmpty(rtf) Then
                Try
                    Dim pict = ExtractFirstRtfPict(rtf)
                    If pict IsNot Nothing AndAlso pict.Item2 IsNot Nothing Then
                        ' The RTF picture bytes are tried as a DIB first, and only then through
                        ' GDI+ if they sniff as a known image format.
                        Dim bmp = TryDecodeDibToBitmap(pict.Item2)
                        If bmp Is Nothing AndAlso SniffImageMime(pict.Item2) IsNot Nothing Then
                            Using ms = New MemoryStream(pict.Item2, False)
                                Using src = Image.FromStream(ms, True, True)
                                    bmp = New Bitmap(src.Width, src.Height, Imaging.PixelFormat.Format32bppPArgb)
                                    Using g = Graphics.FromImage(bmp)
                                        g.CompositingMode = Drawing2D.CompositingMode.SourceCopy
                                        g.DrawImageUnscaled(src, 0, 0)
                                    End Using
                                End Using
                            End Using
                        End If
                        ' bmp can still be Nothing here, which leaves img unset and makes the
                        ' method return Nothing below.
                        img = bmp
                    End If
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("RTF \\pict decode failed: " & ex.Message)
                End Try
            End If

            If img Is Nothing Then
                Return Nothing
            End If
            DebugLogger.AppendDebugMessage("Clipboard Image Exists")
            Dim webpBytes = Await ToWebPAsync(img, quality)
            ' Disposed only after the awaited encode has finished with the bitmap.
            img.Dispose()
            ' A null or zero-length encoder result counts as failure, just like no decodable
            ' image.
            If webpBytes IsNot Nothing AndAlso webpBytes.Length > 0 Then
                Return Tuple.Create(webpBytes, "image/webp")
            End If
            Return Nothing
        Catch ex As Exception
            ' Catches failures outside the per-source handlers, such as a throwing DIB decode or
            ' encoder, and releases any bitmap still held.
            If img IsNot Nothing Then img.Dispose()
            DebugLogger.AppendDebugMessage("EnsureWebPBytesAsync fatal: " & ex.Message & " | " & ex.StackTrace)
            Return Nothing
        End Try
    End Function
End Class
