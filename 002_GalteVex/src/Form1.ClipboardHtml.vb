' Builds and reads the Windows CF_HTML clipboard format, cleans HTML before it is pasted, and
' writes clipboard diagnostics. The CF_HTML format is an ASCII header with byte offsets, followed
' by a UTF-8 HTML document that holds fragment markers. For incoming HTML,
' NormalizeIncomingHtmlForPaste first calls LooksLikeCfHtml, then ExtractFragmentByMarkers, then
' ReplaceImagesWithPlaceholderVMLAware, which turns image, VML and Office markup into a text
' token. DumpClipboardDiagnostics must run on an STA thread. It logs the format lists and then
' calls the per-format dump handlers in a fixed order, each inside its own Try. Every handler
' reads its own clipboard data object and names its files with a timestamp shared across one run.
Option Strict Off

Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private content As StringContent

    ''' <summary>
    ''' Standard Win32 clipboard format identifiers: 2 is a device-dependent bitmap and 8 is a
    ''' device-independent bitmap.
    ''' </summary>
    Private Const CF_BITMAP As UInteger = 2
    Private Const CF_DIB As UInteger = 8

    Private Const WM_KEYDOWN As Integer = &H100     ' 256

    ''' <summary>
    ''' Replaces each character that the platform forbids in file names with an underscore and keeps
    ''' all other characters, so the length is unchanged; on Windows "a/b:c" becomes "a_b_c". Null,
    ''' empty or whitespace-only input gives "unnamed".
    ''' </summary>
    Private Function SanitizeFileName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "unnamed"
        Dim invalid = System.IO.Path.GetInvalidFileNameChars()
        Dim sb As New System.Text.StringBuilder(name.Length)
        Try
            For Each ch As Char In name
                If Array.IndexOf(invalid, ch) >= 0 Then sb.Append("_"c) Else sb.Append(ch)
            Next
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"SanitizeFileName: {ex.Message} | {ex.StackTrace}")
            ' If the loop throws, the caller gets the input back unchanged rather than a partial
            ' result.
            Return name
        End Try
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Runs synchronously on the form's UI thread through Invoke. The value is reset to 0, the
    ''' maximum is set only when newMax is given, and the label text changes only when info is not
    ''' Nothing. Any exception is swallowed, including the one Invoke raises when the form has no
    ''' window handle, so the reset simply does not happen.
    ''' </summary>
    Private Sub ResetProgressUI(Optional newMax As Integer? = Nothing, Optional info As String = Nothing)
        Try
            Me.Invoke(Sub()
                          ProgressBar1.Value = 0
                          If newMax.HasValue Then ProgressBar1.maximum = newMax.Value
                          If info IsNot Nothing Then lblInfo.Text = info
                      End Sub)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies only characters from the standard and URL-safe base64 alphabets, plus '=' padding,
    ''' from startIdx onward into dst, and returns how many were appended. For example, src "ab c"
    ''' &amp; vbCrLf &amp; "=" with startIdx 0 appends "abc=" and returns 4.
    ''' </summary>
    Private Function AppendBase64Payload(dst As Text.StringBuilder, src As String,
                                         startIdx As Integer) As Integer
        If dst Is Nothing OrElse String.IsNullOrEmpty(src) Then Return 0

        Try
            Dim len As Integer = src.Length
            ' A negative start is treated as 0, and a start at or past the end appends nothing and
            ' returns 0.
            If startIdx < 0 Then startIdx = 0
            If startIdx >= len Then Return 0

            Dim cnt As Integer = 0
            For i As Integer = startIdx To len - 1
                Dim ch As Char = src.Chars(i)
                Select Case ch
                    Case "A"c To "Z"c, "a"c To "z"c, "0"c To "9"c,
                         "+"c, "/"c, "="c, "-"c, "_"c
                        dst.Append(ch)
                        cnt += 1
                    Case Else

                End Select
            Next

            Return cnt

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"AppendBase64Payload: {ex.Message}")
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Wraps a fragment in a full HTML page between the StartFragment/EndFragment comments and puts
    ''' a CF_HTML header in front of it. The header's offsets are UTF-8 byte positions within the
    ''' whole returned text, counted from its first header character. A null fragment becomes empty,
    ''' and a null title becomes "Paste" and is HTML-encoded.
    ''' </summary>
    Private Function BuildCfHtml(ByVal fragmentHtml As String, Optional ByVal title As String = "Paste") As String
        Try
            fragmentHtml = If(fragmentHtml, "")
            title = If(title, "Paste")

            Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
            Dim ascii As System.Text.Encoding = System.Text.Encoding.ASCII

            Dim safeTitle As String = System.Web.HttpUtility.HtmlEncode(title)

            Dim doc As String =
        "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>" & safeTitle & "</title></head>" &
        "<body><!--StartFragment-->" & fragmentHtml & "<!--EndFragment--></body></html>"

            Dim headerTemplate As String =
        "Version:1.0" & vbCrLf &
        "StartHTML:0000000000" & vbCrLf &
        "EndHTML:0000000000" & vbCrLf &
        "StartFragment:0000000000" & vbCrLf &
        "EndFragment:0000000000" & vbCrLf
            ' <= wichtig: mit CRLF & Abschluss-CRLF

            Dim headerLen As Integer = ascii.GetBytes(headerTemplate).Length
            ' The body is measured in UTF-8 bytes, so EndHTML is 105 plus the body's byte length.
            ' The header is pure ASCII, so its byte count equals its character count.
            Dim bodyBytes As Byte() = enc.GetBytes(doc)
            Dim endHtml As Integer = headerLen + bodyBytes.Length

            ' Marker prüfen & korrigieren
            Dim iStartMark As Integer = doc.IndexOf("<!--StartFragment-->", StringComparison.Ordinal)
            ' The first occurrence of each marker is used. The start marker always comes from the
            ' page template, but an end marker inside fragmentHtml would be found before the
            ' template's own one.
            Dim iEndMark As Integer = doc.IndexOf("<!--EndFragment-->", StringComparison.Ordinal)

            ' The page is built with both markers, so this branch runs only if the search fails.
            ' It then points the range at the text between the body tag's '>' and "</body>", or at
            ' the document's bounds if those tags are absent.
            If iStartMark < 0 OrElse iEndMark < 0 OrElse iEndMark < iStartMark Then
                ' Fallback (selten: wäre normal, wenn du die Marker verloren hast)
                iStartMark = doc.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
                If iStartMark >= 0 Then
                    Dim gt = doc.IndexOf(">", iStartMark)
                    iStartMark = If(gt >= 0, gt + 1, 0)
                Else
                    iStartMark = 0
                End If
                iEndMark = doc.IndexOf("</body>", StringComparison.OrdinalIgnoreCase)
                If iEndMark < 0 Then iEndMark = doc.Length
            End If

            ' >>> WICHTIG: BYTEOFFSETS (keine Zeichenoffsets!)
            Dim startMarkBytesOffset As Integer = headerLen + enc.GetByteCount(doc.Substring(0, Math.Min(iStartMark + "<!--StartFragment-->".Length, doc.Length)))
            Dim endMarkBytesOffset As Integer = headerLen + enc.GetByteCount(doc.Substring(0, Math.Min(iEndMark, doc.Length)))

            ' "D10" pads to exactly ten digits (105 becomes "0000000105"), matching the
            ' placeholder width so the earlier header length stays correct.
            Dim to10 As Func(Of Integer, String) = Function(n As Integer) n.ToString("D10")
            Dim cfHtml As String = headerTemplate _
            .Replace("StartHTML:0000000000", "StartHTML:" & to10(headerLen)) _
            .Replace("EndHTML:0000000000", "EndHTML:" & to10(endHtml)) _
            .Replace("StartFragment:0000000000", "StartFragment:" & to10(startMarkBytesOffset)) _
            .Replace("EndFragment:0000000000", "EndFragment:" & to10(endMarkBytesOffset)) & doc

            Return cfHtml

        Catch ex As Exception
            ' On failure this returns the bare page without a CF_HTML header; callers that need
            ' offsets cannot rely on this result.
            DebugLogger.AppendDebugMessage("BuildCfHtml: " & ex.Message)
            ' Minimal-Fallback: der Doc-Body ohne Header (nicht ideal, aber besser als Crash)
            Return "<!DOCTYPE html><html><head><meta charset=""utf-8""><title>Paste</title></head>" &
               "<body><!--StartFragment-->" & fragmentHtml & "<!--EndFragment--></body></html>"
        End Try
    End Function

    ''' <summary>
    ''' Produces the CF_HTML block directly as bytes: an ASCII header followed by a UTF-8 page whose
    ''' body holds the fragment between markers. Returns Nothing on any exception, so callers must
    ''' check for it before putting the result on the clipboard.
    ''' </summary>
    Private Function BuildCfHtmlBytesUtf8(ByVal htmlFragment As String, Optional ByVal title As String = "") As Byte()
        Try
            ' In UTF-8 eingebetteter Body (Fragment ist HTML-Text; in den Body muss er als UTF-8 stehen)
            Dim encodedTitle As String = System.Web.HttpUtility.HtmlEncode(If(title, ""))
            Dim bodyHtml As String = String.Format(
            "<!DOCTYPE html>" & vbCrLf &
            "<html>" & vbCrLf &
            "<head>" & vbCrLf &
            "<meta http-equiv=""Content-Type"" content=""text/html; charset=utf-8"">" & vbCrLf &
            "<title>{0}</title>" & vbCrLf &
            "</head>" & vbCrLf &
            "<body>" & vbCrLf &
            "{1}{2}{3}" & vbCrLf &
            "</body>" & vbCrLf &
            "</html>",
            encodedTitle,
            "<!--StartFragment-->",
            If(htmlFragment, ""),
            "<!--EndFragment-->")

            ' Header (wir berechnen die Byte-Offsets im UTF-8)
            Dim headerTemplate As String =
            "Version:1.0" & vbCrLf &
            "StartHTML:{0}" & vbCrLf &
            "EndHTML:{1}" & vbCrLf &
            "StartFragment:{2}" & vbCrLf &
            "EndFragment:{3}" & vbCrLf

            Dim enc As System.Text.Encoding = System.Text.Encoding.UTF8
            Dim ascii As System.Text.Encoding = System.Text.Encoding.ASCII
            Dim dummy As String = New String("0"c, 10)
            ' Formatting the header with ten zeros gives it its final length, because a
            ' non-negative Int32 in "D10" format is always ten digits. This lets the header length
            ' be added to the offsets before the real numbers are known.
            Dim headerDummy As String = String.Format(headerTemplate, dummy, dummy, dummy, dummy)
            Dim headerBytes As Byte() = ascii.GetBytes(headerDummy)

            Dim bodyBytes As Byte() = enc.GetBytes(bodyHtml)

            ' Achtung: Marker-Offsets in Bytes berechnen
            Dim startMarkerIndex As Integer = bodyHtml.IndexOf("<!--StartFragment-->", System.StringComparison.Ordinal)
            Dim endMarkerIndex As Integer = bodyHtml.IndexOf("<!--EndFragment-->", System.StringComparison.Ordinal)

            If startMarkerIndex < 0 OrElse endMarkerIndex < 0 OrElse endMarkerIndex < startMarkerIndex Then
                ' Fallback: nimm die gesamte Seite als Fragment, wenn Marker fehlen
                startMarkerIndex = bodyHtml.IndexOf("<body", System.StringComparison.OrdinalIgnoreCase)
                If startMarkerIndex >= 0 Then
                    Dim gt As Integer = bodyHtml.IndexOf(">", startMarkerIndex)
                    startMarkerIndex = If(gt >= 0, gt + 1, 0)
                Else
                    startMarkerIndex = 0
                End If
                endMarkerIndex = bodyHtml.IndexOf("</body>", System.StringComparison.OrdinalIgnoreCase)
                If endMarkerIndex < 0 Then endMarkerIndex = bodyHtml.Length
            End If

            ' Byte-Offsets
            Dim startOffsetBytes As Integer = enc.GetByteCount(bodyHtml.Substring(0, startMarkerIndex)) ' vor Start-Marker
            startOffsetBytes += enc.GetByteCount("<!--StartFragment-->") ' StartFragment zeigt aufs Zeichen nach dem Marker
            ' Unlike BuildCfHtml, the marker's length is added here in bytes. The marker is ASCII,
            ' so its byte count equals its character count.
            Dim endOffsetBytes As Integer = enc.GetByteCount(bodyHtml.Substring(0, endMarkerIndex)) ' End-Marker beginnt an diesem Byte-Offset

            ' Absolute Offsets im Clipboard-Block
            Dim startHtml As Integer = headerBytes.Length
            ' All four values are absolute from the first header byte. StartHTML is the header
            ' length, and EndHTML equals the total length of the returned array.
            Dim endHtml As Integer = headerBytes.Length + bodyBytes.Length
            Dim startFragment As Integer = headerBytes.Length + startOffsetBytes
            Dim endFragment As Integer = headerBytes.Length + endOffsetBytes

            ' Header mit echten Zahlen
            Dim finalHeaderString As String = String.Format(headerTemplate,
            startHtml.ToString("D10"), endHtml.ToString("D10"),
            startFragment.ToString("D10"), endFragment.ToString("D10"))
            Dim finalHeaderBytes As Byte() = ascii.GetBytes(finalHeaderString)

            ' Komplett zusammenbauen
            Dim result(finalHeaderBytes.Length + bodyBytes.Length - 1) As Byte
            Buffer.BlockCopy(finalHeaderBytes, 0, result, 0, finalHeaderBytes.Length)
            Buffer.BlockCopy(bodyBytes, 0, result, finalHeaderBytes.Length, bodyBytes.Length)

            Return result
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("BuildCfHtmlBytesUtf8: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Replaces image-bearing markup with a placeholder string using case-insensitive regular
    ''' expressions in which '.' also matches line breaks. Lazy ".*?" ends each match at the first
    ''' matching closing tag. Null or empty input is returned as is, and after an exception the text
    ''' is returned with the replacements made up to that point.
    ''' </summary>
    Private Function ReplaceImagesWithPlaceholder(html As String, placeholder As String) As String
        If String.IsNullOrEmpty(html) Then Return html
        Try
            Dim opts As System.Text.RegularExpressions.RegexOptions =
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
            System.Text.RegularExpressions.RegexOptions.Singleline

            ' Order matters. VML shape type definitions are removed without a placeholder, and the
            ' \b keeps the v:shape pattern from matching v:shapetype. Whole containers such as
            ' picture and figure are replaced before bare img tags, so a picture holding an img
            ' yields one placeholder rather than a placeholder nested in leftover markup.
            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<v:shapetype\b[^>]*>.*?</v:shapetype>", "", opts)
            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<v:shape\b[^>]*>.*?</v:shape>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<v:imagedata\b[^>]*>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<picture\b[^>]*>.*?</picture>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<figure\b[^>]*>.*?</figure>", placeholder, opts)
            ' A link whose only content is an image is replaced as a whole, link included; <a
            ' href="x"><img src="y"></a> becomes just the placeholder.
            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<a\b[^>]*>\s*(?:<picture\b[^>]*>.*?</picture>|<img\b[^>]*>)\s*</a>",
            placeholder, opts)

            html = System.Text.RegularExpressions.Regex.Replace(
            html, "<img\b[^>]*>", placeholder, opts)

        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ReplaceImagesWithPlaceholder: " & ex.Message)
        End Try
        Return html
    End Function

    ''' <summary>
    ''' A heuristic: any one of a leading "Version:", a "StartHTML:" anywhere, or a StartFragment
    ''' comment makes the text count as CF_HTML. Plain HTML that carries only the marker comment
    ''' therefore also returns True. Null or empty input returns False.
    ''' </summary>
    Private Function LooksLikeCfHtml(s As String) As Boolean
        If String.IsNullOrEmpty(s) Then Return False
        Try
            If s.StartsWith("Version:", StringComparison.OrdinalIgnoreCase) Then Return True
            If s.IndexOf("StartHTML:", StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If s.IndexOf("<!--StartFragment-->", StringComparison.Ordinal) >= 0 Then Return True
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("LooksLikeCfHtml: " & ex.Message)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Extracts the fragment by searching the text; the header's byte offsets are not read. With
    ''' "...&lt;!--StartFragment--&gt;&lt;b&gt;x&lt;/b&gt;&lt;!--EndFragment--&gt;..." it returns
    ''' "&lt;b&gt;x&lt;/b&gt;". If the markers are missing or out of order, it returns the body's
    ''' inner HTML. Failing that, it returns the input unchanged.
    ''' </summary>
    Private Function ExtractFragmentByMarkers(cfHtml As String) As String
        If String.IsNullOrEmpty(cfHtml) Then Return cfHtml
        Try
            Dim sMark As Integer = cfHtml.IndexOf("<!--StartFragment-->", StringComparison.Ordinal)
            Dim eMark As Integer = cfHtml.IndexOf("<!--EndFragment-->", StringComparison.Ordinal)
            If sMark >= 0 AndAlso eMark > sMark Then
                sMark += "<!--StartFragment-->".Length
                Return cfHtml.Substring(sMark, eMark - sMark)
            End If

            ' The body fallback needs both the '>' of the opening body tag and a later "</body>";
            ' without either, the whole input is returned.
            Dim bodyStart As Integer = cfHtml.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
            If bodyStart >= 0 Then
                Dim gt As Integer = cfHtml.IndexOf(">", bodyStart)
                If gt > bodyStart Then
                    Dim bodyEnd As Integer = cfHtml.IndexOf("</body>", StringComparison.OrdinalIgnoreCase)
                    If bodyEnd > gt Then
                        Return cfHtml.Substring(gt + 1, bodyEnd - (gt + 1))
                    End If
                End If
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ExtractFragmentByMarkers: " & ex.Message)
        End Try

        Return cfHtml
    End Function

    ''' <summary>
    ''' Does the same replacements as ReplaceImagesWithPlaceholder and also strips Office o: and w:
    ''' markup, as Office HTML carries. The o: pattern's optional part ends at the nearest o:
    ''' closing tag of any name, so "&lt;o:p&gt;&amp;nbsp;&lt;/o:p&gt;" disappears entirely.
    ''' </summary>
    Private Function ReplaceImagesWithPlaceholderVMLAware(html As String, placeholder As String) As String
        If String.IsNullOrEmpty(html) Then Return html
        Try
            Dim opts As System.Text.RegularExpressions.RegexOptions =
            System.Text.RegularExpressions.RegexOptions.IgnoreCase Or
            System.Text.RegularExpressions.RegexOptions.Singleline

            html = System.Text.RegularExpressions.Regex.Replace(html, "<v:shapetype\b[^>]*>.*?</v:shapetype>", "", opts)
            html = System.Text.RegularExpressions.Regex.Replace(html, "<v:shape\b[^>]*>.*?</v:shape>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(html, "<v:imagedata\b[^>]*>", placeholder, opts)
            ' Office o: elements are removed without a placeholder. The optional group also
            ' removes an opening tag alone when no closing tag follows. Of w: elements only the
            ' tags go, since content controls hold the user's text.
            html = System.Text.RegularExpressions.Regex.Replace(html, "<o:[a-z0-9]+\b[^>]*>(?:.*?</o:[a-z0-9]+>)?", "", opts)
            html = System.Text.RegularExpressions.Regex.Replace(html, "</?w:[a-z0-9]+\b[^>]*>", "", opts)

            html = System.Text.RegularExpressions.Regex.Replace(html, "<picture\b[^>]*>.*?</picture>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(html, "<figure\b[^>]*>.*?</figure>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(html, "<a\b[^>]*>\s*(?:<picture\b[^>]*>.*?</picture>|<img\b[^>]*>)\s*</a>", placeholder, opts)
            html = System.Text.RegularExpressions.Regex.Replace(html, "<img\b[^>]*>", placeholder, opts)

        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ReplaceImagesWithPlaceholderVMLAware: " & ex.Message)
        End Try

        Return html
    End Function

    ''' <summary>
    ''' Prepares clipboard HTML for pasting. It extracts the fragment when the text looks like
    ''' CF_HTML, and turns media into the literal token "[image]" when the original input contained
    ''' any. Each step appends a tag to debugNote, which the caller passes by reference. After an
    ''' exception, html is returned at whatever stage it had reached.
    ''' </summary>
    Private Function NormalizeIncomingHtmlForPaste(html As String,
                                               ByRef debugNote As String) As String
        If String.IsNullOrEmpty(html) Then Return html
        Try
            ' Media is detected on the full input before extraction. An image that sits outside
            ' the fragment still counts, even though extraction then drops it.
            Dim hasMediaBefore As Boolean =
            System.Text.RegularExpressions.Regex.IsMatch(
                html, "<(?:img|v:shape|v:imagedata|picture|figure)\b",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase)

            If LooksLikeCfHtml(html) Then
                html = ExtractFragmentByMarkers(html)
                debugNote &= " [frag-extracted]"
            End If

            Dim markerToken As String = "[image]"
            If hasMediaBefore Then
                Dim hadMarker As Boolean = html.Contains(markerToken)
                html = ReplaceImagesWithPlaceholderVMLAware(html, markerToken)

                ' If no token survived, for example because the only image was outside the
                ' fragment, a token paragraph is put at the top so the paste still shows that an
                ' image existed. Any "[image]" text already in the input also counts and
                ' suppresses this.
                If Not html.Contains(markerToken) Then
                    html = "<p>" & markerToken & "</p>" & html
                    debugNote &= " [forced-top-marker]"
                End If

            End If

            Return html

        Catch ex As Exception
            DebugLogger.AppendDebugMessage("NormalizeIncomingHtmlForPaste: " & ex.Message)
            Return html
        End Try
    End Function

    ''' <summary>
    ''' True if any raster form is available: a .NET image, CF_DIB, a bitmap (with auto-conversion
    ''' allowed) or the registered "PNG" format. It also logs every listed format. Clipboard access
    ''' throws off an STA thread; that exception, like any other, is logged and gives False.
    ''' </summary>
    Private Function VerifyClipboardHasRaster() As Boolean
        Try
            Dim data = Clipboard.GetDataObject()
            If data Is Nothing Then Return False

            Dim pngFormat = DataFormats.GetFormat("PNG")
            Dim hasRaster = Clipboard.ContainsImage() OrElse
                            data.GetDataPresent(DataFormats.Dib, False) OrElse
                            data.GetDataPresent(DataFormats.Bitmap, True) OrElse
                            data.GetDataPresent(pngFormat.Name, False)

            Dim fs = data.GetFormats()
            DebugLogger.AppendDebugMessage("Clipboard formats: " & String.Join(", ", fs))

            Return hasRaster
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("VerifyClipboardHasRaster: " & ex.Message)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Logs what the clipboard holds in ten independent sections and saves image data to a temp
    ''' folder, so that a single failing format does not stop the others.
    ''' </summary>
    Private Sub DumpClipboardDiagnostics(label As String)
        ' Clipboard APIs need an STA thread. From any other thread the call is queued to the
        ' form's UI thread with BeginInvoke and this call returns at once, before the dump has
        ' run.
        If System.Threading.Thread.CurrentThread.GetApartmentState() <> System.Threading.ApartmentState.STA Then
            Me.BeginInvoke(Sub() DumpClipboardDiagnostics(label))
            Return
        End If

        Dim outDir = System.IO.Path.Combine(IO.Path.GetTempPath(), "WelleniaAssistClipboard")
        IO.Directory.CreateDirectory(outDir)
        ' One UTC timestamp, to the millisecond, is shared by all files of this run so that they
        ' can be grouped, and it keeps separate runs from overwriting each other's files.
        Dim stamp = DateTime.UtcNow.ToString("yyyyMMdd_HHmmssfff")

        ' (1) WinForms-Überblick (kein Auto-Convert)
        Try
            Dim data As IDataObject = ClipboardRetryGetDataObject(8, 25)
            If data Is Nothing Then
                DebugLogger.AppendDebugMessage($"[{label}] IDataObject: (null)")
            Else
                ' Listing formats without and with auto-conversion separates what the source
                ' actually placed on the clipboard from what .NET can convert it into.
                Dim fNoAuto = data.GetFormats(False)
                Dim fAuto = data.GetFormats(True)
                DebugLogger.AppendDebugMessage($"[{label}] IDataObject formats (no auto): {String.Join(", ", fNoAuto)}")
                DebugLogger.AppendDebugMessage($"[{label}] IDataObject formats (auto)   : {String.Join(", ", fAuto)}")
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"[{label}] IDataObject read failed: {ex.Message}")
        End Try

        ' (2) Win32: echte Format-Liste (inkl. CF_BITMAP/CF_DIB/CF_ENHMETAFILE)
        Try
            ' Enumerates formats through Win32 directly. Passing 0 to EnumClipboardFormats starts
            ' the list, and a return of 0 ends it. Each id is shown by a known name, by its
            ' registered name, or as "CF_" followed by the number.
            If OpenClipboard(IntPtr.Zero) Then
                Dim lst As New List(Of String)
                Dim fmt As UInteger = 0
                Do
                    fmt = EnumClipboardFormats(fmt)
                    If fmt = 0 Then Exit Do
                    Dim name = KnownCfName(fmt)
                    If name Is Nothing Then
                        ' The builder's capacity of 256 is passed as the buffer size. A result of
                        ' 0 means no registered name was copied.
                        Dim sb As New Text.StringBuilder(WM_KEYDOWN) ' 256
                        If GetClipboardFormatName(fmt, sb, sb.Capacity) > 0 Then name = sb.ToString() _
                    Else name = "CF_" & fmt
                    End If
                    lst.Add(name)
                Loop
                ' Closing releases the clipboard so that other programs can open it again.
                CloseClipboard()
                DebugLogger.AppendDebugMessage($"[{label}] Win32 formats: {String.Join(", ", lst)}")
            Else
                DebugLogger.AppendDebugMessage($"[{label}] OpenClipboard failed.")
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"[{label}] EnumClipboardFormats failed: {ex.Message}")
        End Try

        ' (3) DIB (CF_DIB + Header + Konvertierung)
        Try
            ' Each format handler gets its own Try, and LogErr records the exception type, message
            ' and HResult for it before the next section runs.
            DumpFormat_DIB(label, stamp)
        Catch ex As Exception
            LogErr(label, "DIB", ex)
        End Try

        ' (4) PNG (roh + decodierbar)
        Try
            DumpFormat_PNG(label, stamp)
        Catch ex As Exception
            LogErr(label, "PNG", ex)
        End Try

        ' (5) CF_BITMAP (falls Quelle nur BITMAP liefert)
        Try
            DumpFormat_Bitmap(label, stamp)
        Catch ex As Exception
            LogErr(label, "Bitmap", ex)
        End Try

        ' (6) CF_ENHMETAFILE (falls Quelle nur EMF liefert)
        Try
            DumpFormat_EMF(label, stamp)
        Catch ex As Exception
            LogErr(label, "EMF", ex)
        End Try

        ' (7) HTML (CF_HTML) – mit Header/Metadaten & Marker
        Try
            DumpFormat_HTML(label, stamp)
        Catch ex As Exception
            LogErr(label, "HTML", ex)
        End Try

        ' (8) Text (CF_UNICODETEXT)
        Try
            DumpFormat_Text(label)
        Catch ex As Exception
            LogErr(label, "Text", ex)
        End Try

        ' (9) Files (CF_HDROP)
        Try
            DumpFormat_Files(label)
        Catch ex As Exception
            LogErr(label, "Files", ex)
        End Try

        ' (10) .NET-Schnellcheck (nicht-roh)
        Try
            ' A check through the .NET API. Using disposes the image after it has been saved as
            ' PNG in the same folder.
            If Clipboard.ContainsImage() Then
                Using img = Clipboard.GetImage()
                    If img IsNot Nothing Then
                        Dim p = System.IO.Path.Combine(outDir, $"clip_dotnet_image_{stamp}.png")
                        img.Save(p, Imaging.ImageFormat.Png)
                        DebugLogger.AppendDebugMessage($"[{label}] Clipboard.GetImage() → {img.Width}x{img.Height} saved: {p}")
                    Else
                        DebugLogger.AppendDebugMessage($"[{label}] Clipboard.ContainsImage=True but GetImage() returned Nothing.")
                    End If
                End Using
            Else
                DebugLogger.AppendDebugMessage($"[{label}] Clipboard.ContainsImage = False")
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"[{label}] GetImage failed: {ex.Message}")
        End Try
    End Sub

    ' =============================================================================
    ' Dump-Handler (1 Methode je Format)
    ' =============================================================================


    Private Sub DumpFormat_DIB(label As String, stamp As String)
        ' Reads the raw CF_DIB data without conversion, logs a header summary, writes it as a BMP,
        ' and then checks that the written file loads as an image.
        Dim dataObj As IDataObject = ClipboardRetryGetDataObject(8, 25)
        If dataObj Is Nothing Then Return

        If Not dataObj.GetDataPresent(DataFormats.Dib, False) Then
            DebugLogger.AppendDebugMessage($"[{label}] CF_DIB: not present")
            Return
        End If

        Dim raw = GetBytesFromData(dataObj.GetData(DataFormats.Dib, False))
        ' Data under 40 bytes, or data that cannot be turned into bytes, is only logged, and no
        ' file is written.
        If raw Is Nothing OrElse raw.Length < 40 Then
            DebugLogger.AppendDebugMessage($"[{label}] CF_DIB: unreadable or too small")
            Return
        End If

        Dim summary = InspectDibHeader(raw, 0, 0)
        DebugLogger.AppendDebugMessage($"[{label}] CF_DIB bytes={raw.Length} | {summary}")

        Dim bmpPath = IO.Path.Combine(IO.Path.GetTempPath(), "WelleniaAssistClipboard",
                                  $"clip_dib_{stamp}.bmp")
        ' The load below opens bmpPath, so it depends on SaveDibAsBmp writing "clip_dib_" plus the
        ' stamp with a .bmp extension into that same temp folder. Changing either name breaks the
        ' check.
        SaveDibAsBmp(raw, $"clip_dib_{stamp}")

        Try
            Using fs = New IO.FileStream(bmpPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read),
              img As Image = Image.FromStream(fs, useEmbeddedColorManagement:=True, validateImageData:=True)
                DebugLogger.AppendDebugMessage($"[{label}] CF_DIB -> BMP load OK: {img.Width}x{img.Height}")
            End Using
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"[{label}] CF_DIB -> BMP load FAILED: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Formats one exception for the log, including the inner exception message when there is one.
    ''' Its own Try ensures that a logging failure never escapes a diagnostic section. The HResult
    ''' is shown as 8 hex digits in two's complement, so -1 appears as 0xFFFFFFFF.
    ''' </summary>
    Private Sub LogErr(label As String, where As String, ex As Exception)
        Try
            Dim inner = If(ex.InnerException IsNot Nothing, " | inner: " & ex.InnerException.Message, "")
            Dim t = ex.GetType().FullName
            Dim hr = System.Runtime.InteropServices.Marshal.GetHRForException(ex)
            DebugLogger.AppendDebugMessage($"[{label}] {where} failed: {t}: {ex.Message}{inner} | HResult=0x{hr:X8}")
        Catch
            ' Notfall-Logging unterdrücken
        End Try
    End Sub

    ''' <summary>
    ''' Handles data under the registered "PNG" name. The raw bytes are saved before decoding is
    ''' tried, so data that cannot be decoded is still kept for inspection.
    ''' </summary>
    Private Sub DumpFormat_PNG(label As String, stamp As String)
        Dim dataObj As IDataObject = ClipboardRetryGetDataObject(8, 25)
        If dataObj Is Nothing Then Return

        ' GetFormat returns the named format and registers it if it does not yet exist, so the
        ' lookup itself does not fail when no PNG is present.
        Dim pngFmt = System.Windows.Forms.DataFormats.GetFormat("PNG")
        If Not dataObj.GetDataPresent(pngFmt.Name, False) Then
            DebugLogger.AppendDebugMessage($"[{label}] CF_PNG('PNG'): not present")
            Return
        End If

        Dim raw = GetBytesFromData(dataObj.GetData(pngFmt.Name, False))
        If raw Is Nothing Then
            DebugLogger.AppendDebugMessage($"[{label}] PNG present but no bytes")
            Return
        End If

        DebugLogger.AppendDebugMessage($"[{label}] PNG bytes={raw.Length} | fmt={SniffImageFormat(raw)}")

        ' Rohdaten speichern (immer)
        SaveBytes(raw, $"clip_png_{stamp}", "png")

        ' Decode-Test
        Try
            ' GDI+ needs the stream for as long as the image lives. Declaring the image after the
            ' stream in one Using disposes the image first and the stream second.
            Using ms As New IO.MemoryStream(raw),
              img As Image = Image.FromStream(ms, useEmbeddedColorManagement:=True, validateImageData:=True)
                DebugLogger.AppendDebugMessage($"[{label}] PNG decode OK: {img.Width}x{img.Height}")
            End Using
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"[{label}] PNG decode FAILED: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Asks for a bitmap with auto-conversion on, so a Bitmap can also come from other raster
    ''' formats that .NET converts. The result is saved as PNG.
    ''' </summary>
    Private Sub DumpFormat_Bitmap(label As String, stamp As String)
        Dim dataObj As IDataObject = ClipboardRetryGetDataObject(8, 25)
        If dataObj Is Nothing Then Return

        If Not dataObj.GetDataPresent(DataFormats.Bitmap, True) Then
            DebugLogger.AppendDebugMessage($"[{label}] CF_BITMAP: not present")
            Return
        End If

        Dim bmp = TryCast(dataObj.GetData(DataFormats.Bitmap, True), Bitmap)
        If bmp Is Nothing Then
            DebugLogger.AppendDebugMessage($"[{label}] CF_BITMAP present but object not Bitmap.")
            Return
        End If

        Dim p = IO.Path.Combine(IO.Path.GetTempPath(), "WelleniaAssistClipboard",
                            $"clip_cfbitmap_{stamp}.png")
        ' The Bitmap obtained from the clipboard is disposed after saving, and the log line reads
        ' its size before that happens.
        Using bmp
            bmp.Save(p, Imaging.ImageFormat.Png)
            DebugLogger.AppendDebugMessage($"[{label}] CF_BITMAP -> saved: {p} ({bmp.Width}x{bmp.Height})")
        End Using
    End Sub

End Class
