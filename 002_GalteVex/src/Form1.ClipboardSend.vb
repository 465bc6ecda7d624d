Imports System.Collections.Specialized
Imports System.IO
Imports System.IO.Pipes
Imports System.Net.NetworkInformation
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports ElviRa

Partial Public Class Form1
    Inherits Form

#Region "Receiver Clipboard"

    ''' <summary>
    ''' Reads the clipboard once and sends exactly one kind of content: text (with any picture),
    ''' files, or a lone image. It always returns "", including on failure. With sendToReceiver the
    ''' session key becomes UniqueID and every action name gets the "Receiver" suffix.
    ''' </summary>
    Private Async Function CheckReceiverClipboardForChanges(token As CancellationToken, Optional sendToReceiver As Boolean = False) As Task(Of String)
        ' Without a configured service URL nothing is read or sent.
        If [String].IsNullOrEmpty(Form1.URL_Config) Then
            Return ""
        End If

        Dim sessionKey As String = Me.sessionKeyValue
        If sendToReceiver Then
            sessionKey = Me.UniqueID
        End If
        DebugLogger.AppendDebugMessage("CheckReceiverClipboardForChanges | " & sessionKey)
        ' When sendToReceiver is set, an empty UniqueID also stops here, even if sessionKeyValue
        ' is set.
        If [String].IsNullOrEmpty(sessionKey) Then
            Return ""
        End If

        Try
            DebugLogger.AppendDebugMessage("IN CheckReceiverClipboardForChanges | " & sendToReceiver)

            ' 0) Reset state
            DebugLogger.AppendDebugMessage("AptState(entry): " & System.Threading.Thread.CurrentThread.GetApartmentState().ToString())
            Dim unicodeText As String = Nothing
            Dim rtfText As String = Nothing
            Dim htmlText As String = Nothing
            Dim pngImage As Image = Nothing, bmpImage As Bitmap = Nothing

            Dim hasText As Boolean = False
            Dim hasFiles As Boolean = False
            Dim hasImage As Boolean = False

            Dim sendUrl = ""

            ' Clipboard access must run on the UI (STA) thread. The locals captured here are
            ' filled inside the delegate and are only read after the Await has finished.
            Await Me.InvokeAsync(Sub()
                                     ' 1) Attempt text content first
                                     If Clipboard.ContainsText(System.Windows.Forms.TextDataFormat.UnicodeText) Then
                                         unicodeText = Clipboard.GetText(System.Windows.Forms.TextDataFormat.UnicodeText)
                                     End If
                                     ' If plain Unicode text is missing, try reading raw bytes from the "CF_UNICODETEXT" format
                                     If [String].IsNullOrEmpty(unicodeText) AndAlso Clipboard.ContainsData(DataFormats.UnicodeText) Then
                                         Dim dataObj As IDataObject = Clipboard.GetDataObject()
                                         If dataObj IsNot Nothing AndAlso dataObj.GetDataPresent(DataFormats.UnicodeText) Then
                                             Dim bytes() As Byte = TryCast(dataObj.GetData(DataFormats.UnicodeText), Byte())
                                             If bytes IsNot Nothing Then
                                                 ' If the bytes are UTF-16 Unicode text, decode them manually
                                                 unicodeText = Encoding.Unicode.GetString(bytes)
                                             End If
                                         End If
                                     End If
                                     If Clipboard.ContainsText(System.Windows.Forms.TextDataFormat.Rtf) Then
                                         rtfText = Clipboard.GetText(System.Windows.Forms.TextDataFormat.Rtf)
                                     End If
                                     If Clipboard.ContainsText(System.Windows.Forms.TextDataFormat.Html) Then
                                         htmlText = Clipboard.GetText(System.Windows.Forms.TextDataFormat.Html)
                                     End If

                                     ' A file drop list takes precedence: the image is only
                                     ' inspected when there are no files, and hasText below is
                                     ' forced False when files are present.
                                     hasFiles = False
                                     hasImage = False

                                     ' 2) Check for file drop list (Explorer); Mono reports one that holds no file
                                     ' (or none at all) when another X program owns the clipboard.
                                     If Clipboard.ContainsFileDropList() AndAlso Clipboard.GetFileDropList()?.Count > 0 Then
                                         hasFiles = True
                                     Else
                                         ' 3) In case we have an image
                                         If Clipboard.ContainsImage() Then
                                             hasImage = True
                                             Try
                                                 Using img = Clipboard.GetImage()
                                                     If img IsNot Nothing Then
                                                         ' If it's a standard format like PNG, keep that
                                                         pngImage = BuildPngImage(img)

                                                         ' If it's a DIB (device-independent bitmap) or any other format, convert to a normal 24-bit BMP
                                                         bmpImage = BuildBmpImage(img)
                                                     End If
                                                 End Using
                                             Catch ex As Exception
                                                 DebugLogger.AppendDebugMessage("Error retrieving clipboard image, " & ex.Message)
                                             End Try
                                         End If
                                     End If

                                     ' Text wins over image. If any text format is present, a
                                     ' copied picture travels inside the text payload and the
                                     ' image-only branch further down is not used.
                                     hasText = Not hasFiles AndAlso (Not [String].IsNullOrEmpty(unicodeText) OrElse Not [String].IsNullOrEmpty(rtfText) OrElse Not [String].IsNullOrEmpty(htmlText))
                                 End Sub)

            ' After the UI thread finishes reading from the clipboard, we do our network logic here (in a background context):
            If hasText Then
                Dim htmlFragment As String = Nothing
                If Not [String].IsNullOrEmpty(htmlText) Then
                    ' The HTML is cut down to its fragment and data URIs are removed before
                    ' sending; any picture is sent as separate image data.
                    htmlFragment = ExtractHtmlFragment(htmlText)
                    htmlFragment = StripHtmlDataUris(htmlFragment)
                End If
                Dim rtfWithoutPictures As String = Nothing
                If Not [String].IsNullOrEmpty(rtfText) Then
                    rtfWithoutPictures = StripRtfPict(rtfText)
                End If

                ' Gets the unstripped RTF and HTML. Returns Nothing when there is no picture,
                ' otherwise a pair of image bytes (Item1) and MIME type (Item2).
                Dim bitmapAsWebp = Await EnsureWebPBytesAsync(ImageToPngBytes(If(pngImage, bmpImage)), "image/png", rtfText, htmlText, 50)
                pngImage?.Dispose()
                bmpImage?.Dispose()

                ' Determine if there's no text in any format, but we do have an image (bitmapAsWebp):
                Dim emptyText As Boolean = [String].IsNullOrEmpty(unicodeText) AndAlso [String].IsNullOrEmpty(rtfWithoutPictures) AndAlso [String].IsNullOrEmpty(htmlFragment)
                ' Reached when stripping left RTF and HTML empty, there is no Unicode text and no
                ' picture. unicodeText is empty here, so Base64 of zero bytes ("") goes out on the
                ' plain path.
                If emptyText AndAlso bitmapAsWebp Is Nothing Then
                    ' 1) Convert unicodeText to bytes
                    Dim raw As Byte() = System.Text.Encoding.UTF8.GetBytes(If(unicodeText, ""))
                    ' 2) Base64-encode them
                    Dim base64Text As String = Convert.ToBase64String(raw)

                    DebugLogger.AppendDebugMessage("Payload empty; using simple plain-text path.")

                    ' 4) Build the existing GET-style URL for "clipboardtext"
                    sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardtext&token={Form1.PK}"
                    If sendToReceiver = True Then
                        sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardtextReceiver&token={Form1.PK}"
                    End If

                    Await SendClipboardTextAsync(base64Text, sendUrl, sessionKey, True)

                    Return ""
                End If

                ' 1) Build the clipboard dictionary
                Dim jsonData As New Dictionary(Of [String], Object)(StringComparer.OrdinalIgnoreCase)
                jsonData("schema") = 2

                If Not [String].IsNullOrEmpty(unicodeText) Then
                    jsonData("utf8Raw") = unicodeText
                End If
                If Not [String].IsNullOrEmpty(rtfWithoutPictures) Then
                    jsonData("rtfRaw") = rtfWithoutPictures
                End If
                If Not [String].IsNullOrEmpty(htmlFragment) Then
                    jsonData("htmlRaw") = htmlFragment
                End If

                Dim imgB64 As String = Nothing
                If bitmapAsWebp IsNot Nothing Then
                    imgB64 = Convert.ToBase64String(bitmapAsWebp.Item1)
                    jsonData("imgB64") = imgB64
                    jsonData("imgMime") = bitmapAsWebp.Item2
                    DebugLogger.AppendDebugMessage("Clipboard image size (webp): " & bitmapAsWebp.Item1.Length)
                Else
                    DebugLogger.AppendDebugMessage("No renderable bitmap → no image sent.")
                End If

                ' 2) Compute the approximate payload size
                Dim hasImageBase64 As Boolean = (imgB64 IsNot Nothing)
                ' Rough size estimate: text counts as UTF-8 bytes, the image as its Base64 length,
                ' plus 256 for JSON overhead. Example: 60,000 text bytes + 250,000 Base64 chars +
                ' 256 = 310,256, which is over 300,000, so the image is split off.
                Dim byteTotalSize = 0
                byteTotalSize += If(unicodeText IsNot Nothing, Encoding.UTF8.GetByteCount(unicodeText), 0)
                byteTotalSize += If(rtfWithoutPictures IsNot Nothing, Encoding.UTF8.GetByteCount(rtfWithoutPictures), 0)
                byteTotalSize += If(htmlFragment IsNot Nothing, Encoding.UTF8.GetByteCount(htmlFragment), 0)
                byteTotalSize += If(hasImageBase64, imgB64.Length, 0)

                ' Add overhead for base64 expansions and JSON structure
                byteTotalSize += 256

                ' 3) If the total is over ~300k and we have an image, strip out the image from JSON,
                '    then send the image alone as raw bytes (octet-stream).
                If hasImageBase64 AndAlso byteTotalSize > 300000 Then
                    ' The image endpoint takes raw bytes, so the Base64 is decoded back. The image
                    ' is sent before the text JSON.
                    Dim rawImg As Byte() = Convert.FromBase64String(imgB64)

                    ' Remove imgB64/imgMime from the dictionary so we can send the text alone
                    jsonData.Remove("imgB64")
                    jsonData.Remove("imgMime")

                    DebugLogger.AppendDebugMessage("Payload too large; sending image via clipboardImage endpoint instead.")

                    sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardImage&token={Form1.PK}"
                    If sendToReceiver = True Then
                        sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardImageReceiver&token={Form1.PK}"
                    End If

                    Await SendClipboardImageAsync(rawImg, sendUrl, "image/webp")

                    ' Disable the boolean so we do not embed image in JSON anymore
                    hasImageBase64 = False
                End If

                ' 4) Serialize the (potentially text-only) dictionary into JSON, Base64-encode
                Dim finalJson As [String] = System.Text.Json.JsonSerializer.Serialize(jsonData)

                Dim base64Json As [String] = Convert.ToBase64String(Encoding.UTF8.GetBytes(finalJson))
                ' Only the "GZ|"-prefixed gzip Base64 is sent. base64Json exists just to log the
                ' uncompressed size next to it.
                Dim payloadForReceiver As String = "GZ|" & GzipCompressToBase64(finalJson)
                Dim normalLength = base64Json.Length
                Dim compressedLength = payloadForReceiver.Length
                DebugLogger.AppendDebugMessage($"Clipboard text size {normalLength} | {compressedLength}")
                ' 5242880 = 5 × 1024 × 1024. The limit applies to the compressed string length
                ' including the "GZ|" prefix. Over the limit, the user is warned and nothing is
                ' sent for the text.
                If compressedLength > 5242880 Then
                    DebugLogger.AppendDebugMessage($"Clipboard text too large to transfer {compressedLength}")
                    MessageBox.Show(Me, "Teksten er for stor til å overføres. Maksimum størrelse er 5Mb (komprimert).", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return ""
                End If

                ' Here we choose the action "clipboardtext" for the POST JSON approach
                sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardtext&token={Form1.PK}"
                If sendToReceiver = True Then
                    sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardtextReceiver&token={Form1.PK}"
                End If

                Await SendClipboardTextAsync(payloadForReceiver, sendUrl, sessionKey, True)

                Return ""

            ElseIf hasFiles Then
                DebugLogger.AppendDebugMessage("CheckReceiverClipboardForChanges: Clipboard contains FILES.")

                Dim fileList As StringCollection = Nothing
                Await Me.InvokeAsync(Sub()
                                         ' The file list is read again on the UI thread; the first
                                         ' pass only recorded that it existed.
                                         If Clipboard.ContainsFileDropList() Then
                                             fileList = Clipboard.GetFileDropList()
                                         End If
                                     End Sub)

                ' Every top-level entry counts, folders included.
                Dim fileCount As Integer = If(fileList Is Nothing, 0, fileList.Count)
                Dim totalFileCount As Integer = fileCount

                Dim totalSize As Long = 0
                If fileList IsNot Nothing Then
                    For Each stritem As String In fileList
                        ' Folders add nothing to totalSize; only top-level files are measured.
                        If Not System.IO.Directory.Exists(stritem) Then
                            Dim fileInfo As New FileInfo(stritem)
                            totalSize += fileInfo.Length
                        End If
                    Next
                End If

                DebugLogger.AppendDebugMessage($"Total files: {totalFileCount}, Total size: {totalSize} bytes.")

                ' The count and size go out before any upload, so the other side knows what to
                ' expect.
                Await SendTotalFileCountAsync(sessionKey, totalFileCount, totalSize, token, sendToReceiver)
                DebugLogger.AppendDebugMessage("Total file size sent.")

                If fileList IsNot Nothing Then
                    Dim fileNumber As Integer = 1
                    For Each fileItem As String In fileList
                        ' Cancellation is checked only between entries. Returning here skips the
                        ' completion message.
                        If token.IsCancellationRequested Then
                            DebugLogger.AppendDebugMessage("File upload cancelled.")
                            Return ""
                        End If

                        ' Check if the fileItem is a directory
                        If System.IO.Directory.Exists(fileItem) Then
                            ' Handle directory content (copy all files in the directory)
                            Await UploadDirectoryFilesAsync(fileItem, sessionKey, token, False)
                        Else
                            ' Upload the single file
                            Await UploadFileAsync(fileItem, sessionKey, token, sendToReceiver)

                            DebugLogger.AppendDebugMessage($"File upload #{fileNumber} of {totalFileCount}")
                            fileNumber += 1
                        End If
                    Next
                End If

                DebugLogger.AppendDebugMessage("All files sent.")
                Await Task.Delay(100)

                ' Sent only after every entry has been handled, after a 100 ms pause.
                Await SendAllFilesCompletedAsync(sessionKey, token, sendToReceiver)
                DebugLogger.AppendDebugMessage("File complete sent.")

            ElseIf hasImage Then
                DebugLogger.AppendDebugMessage("Clipboard contains image")
                ' This branch reads the image again, so the copies made above are not needed.
                pngImage?.Dispose()
                bmpImage?.Dispose()
                Dim webpImage As Byte() = Nothing
                Try
                    Dim img As Image = Nothing

                    ' The image is fetched again on the UI thread for this branch.
                    Await Me.InvokeAsync(Sub()
                                             If Clipboard.ContainsImage() Then
                                                 img = Clipboard.GetImage()
                                             End If
                                         End Sub)

                    If img IsNot Nothing Then
                        ' DirectCast throws if the clipboard image is not a Bitmap. The Catch
                        ' below then leaves webpImage as Nothing, and nothing is sent.
                        webpImage = Await ToWebPAsync(DirectCast(img, Bitmap), 50)
                        img.Dispose()
                    End If
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("CheckReceiverClipboardForChanges (image): " & ex.Message)
                End Try

                If webpImage IsNot Nothing Then
                    ' Same 5 MiB limit, checked here against the encoded WebP bytes.
                    If webpImage.Length > 5242880 Then
                        DebugLogger.AppendDebugMessage($"Clipboard image too large to transfer {webpImage.Length}")
                        MessageBox.Show(Me, "Bildet er for stort til å overføres. Maksimum størrelse er 5Mb (komprimert).", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Return ""
                    End If

                    sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardImage&token={Form1.PK}"
                    If sendToReceiver Then
                        sendUrl = $"{Form1.URL_Config}/Assist_Clipboard.ashx?sessionKey={sessionKey}&action=clipboardImageReceiver&token={Form1.PK}"
                    End If

                    Await SendClipboardImageAsync(webpImage, sendUrl, "image/webp")
                End If

            End If

        Catch ex As Exception
            ' Any failure is logged with its stack trace and swallowed; the caller gets "" either
            ' way.
            DebugLogger.AppendDebugMessage($"CheckReceiverClipboardForChanges: {ex.Message} | {ex.StackTrace}")
            Return ""
        End Try
        Return ""

    End Function

#End Region

End Class
