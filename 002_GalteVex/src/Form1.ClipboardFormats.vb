' Converts clipboard content between the forms the app handles and holds Form1's sign-in layout
' switching, random ID and password generation, gzip and Base64 text packing, a WebView2 runtime
' check and a cursor send. Image data is read as raw bytes, and DIB or Bitmap data is re-encoded
' as PNG through a BMP header built in memory, so callers get bytes plus a mime type. HTML is
' wrapped into CF_HTML with UTF-8 byte offsets and later cut back out by reading those offsets,
' while RTF pictures are either extracted and trimmed to their image signature or stripped out.
' The shared state is small: userEmail decides which branch ShowLogin takes and is cleared on
' sign-out, and callCount with lastResetTime rate-limits getRandom.
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.Design.AxImporter
Imports System.Security.Cryptography
Imports System.Web.HttpUtility
Imports System.Threading
Imports System.Threading.Thread
Imports System.IO
Imports System.IO.Compression
Imports System.Drawing.Imaging
Imports Emgu.CV.ocl
Imports System.Text
Imports System.IO.Pipes
Imports System.Diagnostics.Eventing.Reader
Imports Emgu.CV
Imports Emgu.CV.CvEnum
Imports System.Drawing
Imports Emgu.CV.Structure
Imports System.Windows.Forms
Imports System.Threading.Tasks
Imports System.IO.IsolatedStorage
Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports System.Management
Imports System.Text.RegularExpressions


Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' These are Win32 values: GetSystemMetrics indexes and a window message. They
    ''' must keep the Windows header numbers.
    ''' </summary>
    Public Const SM_CXVIRTUALSCREEN As Integer = 78
    Public Const SM_YVIRTUALSCREEN As Integer = 77
    Private Const WM_CANCELMODE As Integer = 31
    Private Const SM_CXSIZEFRAME As Integer = 32

    ''' <summary>
    ''' Controls that ShowLogin and yourUserEmail_Click show, hide, relabel or click to switch
    ''' layouts; their Text values, such as "Stopp deling" and "Fjernstyr", also serve as state
    ''' checks there.
    ''' </summary>
    Private WithEvents copyTextIcon As PictureBox
    Private WithEvents generateCodeIcon As PictureBox
    Private WithEvents ALLOW_Button As Button
    Private WithEvents sessionLabel As Label
    Public WithEvents sessionText As TextBox
    Public WithEvents sessionCODE As TextBox
    Private WithEvents assistanseLabel As Label
    Private WithEvents linkLabel As Label
    Private WithEvents linkLabelIcon As PictureBox
    Private WithEvents yourLabel As Label
    Private WithEvents yourInfo As Label
    Private WithEvents yourPinLabel As Label
    Private WithEvents yourPinText As Label
    Public WithEvents yourUserEmail As Label
    Private WithEvents CONNECT_Button As Button

    ''' <summary>
    ''' Timing harness for BitmapComparer.GetChangedRegion: loads two fixed image files and compares
    ''' the same pair 20 times, logging each run's milliseconds and the changed rectangle as
    ''' left,top,width,height. Restart zeroes the stopwatch on each pass, so every logged time
    ''' covers a single call. If either file is missing or unreadable, LoadBitmapFromFile has
    ''' already logged why, and only the failure line follows.
    ''' </summary>
    Public Sub CompareBitmapsFromFile()
        ' Specify the paths to your local image files
        Dim imagePath1 As String = "C:\Users\devuser\Dropbox\BackupUtvikling2016\SDINT2023-Remote\GalteVex\bin\Debug\net8.0-windows7.0\bmp1.jpg"
        Dim imagePath2 As String = "C:\Users\devuser\Dropbox\BackupUtvikling2016\SDINT2023-Remote\GalteVex\bin\Debug\net8.0-windows7.0\bmp2.jpg"

        Try
            Dim bmp1 As Bitmap = LoadBitmapFromFile(imagePath1)
            Dim bmp2 As Bitmap = LoadBitmapFromFile(imagePath2)

            If bmp1 IsNot Nothing AndAlso bmp2 IsNot Nothing Then
                ' Create an instance of the BitmapComparer class
                Dim comparer As New BitmapComparer()
                Dim rect As Rectangle

                ' Use Stopwatch to measure the performance
                Dim stopwatch As New Stopwatch()

                For i = 1 To 20

                    stopwatch.Restart()

                    ' Compare the bitmaps and get the changed region
                    rect = comparer.GetChangedRegion(bmp1, bmp2)

                    DebugLogger.AppendDebugMessage("Compare time: " & CInt(stopwatch.ElapsedMilliseconds) & ". " & rect.Left & "," & rect.Top & "," & rect.Width & "," & rect.Height)
                Next

            Else
                DebugLogger.AppendDebugMessage("Failed to load one or both images.")
            End If
            ' Null-conditional disposal, because one bitmap may be Nothing when only the other
            ' file loaded.
            bmp1?.Dispose()
            bmp2?.Dispose()
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("CompareBitmapsFromFile: " & ex.Message)
        End Try
    End Sub


    ' Helper method to load a bitmap from a file
    Private Function LoadBitmapFromFile(ByVal filePath As String) As Bitmap
        ' Returns Nothing rather than throwing, both for a missing file and for one that cannot be
        ' decoded, after logging the reason, so callers only need a null check. A Bitmap built
        ' from a path keeps that file locked until it is disposed.
        Try
            If File.Exists(filePath) Then
                Return New Bitmap(filePath)
            Else
                DebugLogger.AppendDebugMessage("File not found: " & filePath)
                Return Nothing
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("Error loading image: " & ex.Message)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Branches on userEmail. When it is empty, the sign-in dialog is shown modally with a message
    ''' chosen by permanentID ("1" or anything else), and buttons are refreshed through
    ''' ShowHideButtons only on OK. When a user is signed in, it either hands over to
    ''' EnableGiveAssist if ALLOW_Button is visible, or sets up the layout with ALLOW_Button and
    ''' sessionCODE showing and the session-entry controls hidden.
    ''' </summary>
    Private Sub ShowLogin(Optional permanentID As String = "0")

        ' Close the Authenticate form if it's open
        Authenticate.Close()

        ' Created before the Try so that Finally can dispose it; it is built even on the signed-in
        ' path, where it is never shown.
        Dim signInForm = New SignIn With {
                .StartPosition = FormStartPosition.Manual
                }
        Try
            If userEmail = "" Then

                ' Set the owner to the parent form (Form1)
                signInForm.Owner = Me

                ' Set the label's text based on the permanentID parameter
                If permanentID = "1" Then
                    signInForm.Label1.Text = "Fjernstyring av fast installerte enheter krever innlogging." & vbCrLf & "Om du allerede er registrert, kan du logge inn."
                Else
                    signInForm.Label1.Text = "For å fjernstyre andre enheter må du registrere deg." & vbCrLf & "Om du allerede er registrert, kan du logge inn."
                End If

                ' Calculate the center position of the form
                Dim parentCenter As System.Drawing.Point = New System.Drawing.Point(Me.Location.X, Me.Location.Y)
                ' Worked example: a form at (200,100) sized 800x600 has its center at (600,400),
                ' so the dialog's top-left becomes (600,300). Math.Max clamps a negative
                ' coordinate to 0, for example when the form sits mostly off the left or top edge.
                parentCenter.Offset(Me.Width \ 2, Me.Height \ 2) ' Get center point of the parent form

                Dim newX As Integer = Math.Max(0, parentCenter.X)
                Dim newY As Integer = Math.Max(0, parentCenter.Y - 100)

                ' Set the new location for the signInForm
                signInForm.Location = New Point(newX, newY)

                ' Show the sign-in form as a dialog
                Dim result = signInForm.ShowDialog()
                If result = DialogResult.OK Then
                    ShowHideButtons()
                End If
            Else

                ' A visible ALLOW_Button sends control to EnableGiveAssist; otherwise the lines
                ' below switch the controls by hand.
                If ALLOW_Button.Visible Then
                    EnableGiveAssist()
                Else

                    assistanseLabel.Text = "Få assistanse"
                    yourInfo.Visible = True
                    sessionCODE.Visible = True
                    yourLabel.Visible = False
                    yourPinLabel.Visible = False
                    yourPinText.Visible = False
                    ALLOW_Button.Visible = True
                    ALLOW_Button.Focus()

                    sessionLabel.Visible = False
                    sessionText.Visible = False
                    CONNECT_Button.Visible = False
                    copyTextIcon.Visible = False
                    generateCodeIcon.Visible = False

                    linkLabel.Text = "Jeg vil fjernstyre en annen PC"
                    linkLabelIcon.Image = My.Resources.pc

                    ' Focus is set last on sessionCODE, after ALLOW_Button was focused above, so
                    ' the code box ends up with the keyboard.
                    sessionCODE.Focus()
                End If

            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"linkLabel_Click: {ex.Message}")
        Finally
            ' A form shown with ShowDialog is not disposed when it closes, so it is released here;
            ' the IsDisposed check skips a form that is already gone.
            If Not signInForm.IsDisposed Then
                signInForm.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Empty means no signed-in user. ShowLogin branches on it and yourUserEmail_Click resets it to
    ''' empty.
    ''' </summary>
    Public userEmail As String = ""

    ''' <summary>
    ''' Signs out. It starts Authenticate.LogoutAsync without awaiting it and closes that form, then
    ''' ends any active session by clicking the UI's own buttons so that their click handlers run.
    ''' ALLOW_Button showing "Stopp deling" marks an active share, and a visible CONNECT_Button with
    ''' text other than "Fjernstyr" marks an active connection. The user name field and label are
    ''' cleared last, after those handlers have run.
    ''' </summary>
    Private Sub yourUserEmail_Click(sender As Object, e As EventArgs)
        Try

            ' Call logoutAsync method
            Authenticate.LogoutAsync()

            ' Close the Authenticate form if it's open
            Authenticate.Close()

            If ALLOW_Button.Visible AndAlso ALLOW_Button.Text = "Stopp deling" Then
                ALLOW_Button.PerformClick()
            End If

            If CONNECT_Button.Visible Then

                If CONNECT_Button.Text <> "Fjernstyr" Then
                    CONNECT_Button.PerformClick()
                End If

                ' Called directly with EventArgs.Empty, as if the link had been clicked, to switch
                ' the view away from the connect layout.
                linkLabel_Click(linkLabel, EventArgs.Empty)

            End If

            ' Cleared in either layout.
            userEmail = ""
            yourUserEmail.Text = ""

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"{ex.Message}")
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when a non-empty runtime version string comes back. An empty or null
    ''' version shows a message to the user, while an exception is only logged, and False is
    ''' returned without any message.
    ''' </summary>
    Public Function CheckWebView2Runtime() As Boolean

        Dim found As Boolean = False

        Try
            Dim runtimeVersion As String = CoreWebView2Environment.GetAvailableBrowserVersionString(Nothing, Nothing)

            If String.IsNullOrEmpty(runtimeVersion) Then
                ShowInfoMessage("WebView2 Runtime x86 er ikke installert")
            Else
                DebugLogger.AppendDebugMessage("WebView2 Runtime Version: " & runtimeVersion)
                ' Proceed with your WebView2 control initialization
                found = True
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"CheckWebView2Runtime: {ex.Message}")
        End Try

        Return found

    End Function

    ''' <summary>
    ''' Rate-limit window for getRandom: callCount counts the calls made since lastResetTime.
    ''' lastResetTime starts at DateTime.MinValue, so the first call always opens a fresh window.
    ''' </summary>
    Private callCount As Integer
    Private lastResetTime As DateTime

    ' Reads image bytes from clipboard data, trying PNG, JPEG, DIB and Bitmap in that order
    Private Function TryGetClipboardImageBytes(dobj As IDataObject, ByRef mime As String) As Byte()
        ' mime is cleared first so the caller sees Nothing whenever no bytes are returned. PNG and
        ' JFIF data come back as stored, while DIB and Bitmap data are re-encoded as PNG, so
        ' image/jpeg appears only in the JFIF case.
        mime = Nothing
        If dobj Is Nothing Then
            Return Nothing
        End If

        ' PNG
        Dim pngFormat As DataFormats.Format = DataFormats.GetFormat("PNG")
        ' With autoConvert set to False, only data stored under this exact format name counts;
        ' nothing is converted from other formats.
        If dobj.GetDataPresent(pngFormat.Name, False) Then
            Dim pngData As Object = dobj.GetData(pngFormat.Name, False)
            ' A format that is present but whose data is neither bytes nor a stream yields Nothing
            ' here, and the search falls through to the next format.
            Dim pngBytes As Byte() = TryCastToBytes(pngData)
            If pngBytes IsNot Nothing Then
                mime = "image/png"
                Return pngBytes
            End If
        End If

        ' JPEG
        Dim jpegFormat As DataFormats.Format = DataFormats.GetFormat("JFIF")
        If dobj.GetDataPresent(jpegFormat.Name, False) Then
            Dim jpegData As Object = dobj.GetData(jpegFormat.Name, False)
            Dim jpegBytes As Byte() = TryCastToBytes(jpegData)
            If jpegBytes IsNot Nothing Then
                mime = "image/jpeg"
                Return jpegBytes
            End If
        End If

        ' DIB
        If dobj.GetDataPresent(DataFormats.Dib, True) Then
            Dim dibData As Object = dobj.GetData(DataFormats.Dib, True)
            Dim dibBytes As Byte() = TryCastToBytes(dibData)
            If dibBytes IsNot Nothing Then
                Try
                    ' A DIB that fails to decode is logged, and the search falls through to the
                    ' Bitmap format instead of aborting.
                    Using dibBitmap As Bitmap = DIBToBitmap(dibBytes)
                        If dibBitmap IsNot Nothing Then
                            Using ms As New MemoryStream()
                                dibBitmap.Save(ms, ImageFormat.Png)
                                mime = "image/png"
                                Return ms.ToArray()
                            End Using
                        End If
                    End Using
                Catch ex As Exception
                    DebugLogger.AppendDebugMessage("DIB→Bitmap failed: " & ex.Message)
                End Try
            End If
        End If

        ' Bitmap
        If dobj.GetDataPresent(DataFormats.Bitmap, True) Then
            ' TryCast gives Nothing when the data is not a Bitmap. The Using disposes the
            ' clipboard bitmap once it has been encoded.
            Dim clipBitmap As Bitmap = TryCast(dobj.GetData(DataFormats.Bitmap, True), Bitmap)
            If clipBitmap IsNot Nothing Then
                Using clipBitmap
                    Using ms As New MemoryStream()
                        clipBitmap.Save(ms, ImageFormat.Png)
                        mime = "image/png"
                        Return ms.ToArray()
                    End Using
                End Using
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Turns clipboard payloads into a byte array. Arrays are returned as they are, a MemoryStream
    ''' is copied whole regardless of its position, and any other stream is read from its current
    ''' position to the end. A stream is disposed after copying, so the object passed in must not be
    ''' reused. Any other type gives Nothing.
    ''' </summary>
    Private Function TryCastToBytes(o As Object) As Byte()
        If o Is Nothing Then
            Return Nothing
        ElseIf TypeOf o Is Byte() Then
            Return DirectCast(o, Byte())
        ElseIf TypeOf o Is MemoryStream Then
            Return DirectCast(o, MemoryStream).ToArray()
        ElseIf TypeOf o Is Stream Then
            Using source As Stream = DirectCast(o, Stream)
                Using ms As New MemoryStream()
                    source.CopyTo(ms)
                    Return ms.ToArray()
                End Using
            End Using
        End If
        Return Nothing
    End Function

    ' Builds a BMP file in memory from a packed DIB and loads it
    Private Function DIBToBitmap(dib As Byte()) As Bitmap
        ' A packed DIB holds an info header, an optional colour table or masks, and then the
        ' pixels, with no file header. Below 40 bytes there is no room for the header fields read
        ' below, so Nothing is returned.
        If dib Is Nothing OrElse dib.Length < 40 Then
            Return Nothing
        End If

        Using ms As New MemoryStream()
            Dim fileType As UShort = 19778 ' "BM"
            ' The pixels follow the 14-byte file header, the info header and any palette, or the
            ' BI_BITFIELDS masks that follow a 40-byte header.
            Dim headerSize As Integer = BitConverter.ToInt32(dib, 0), bitCount As Integer = BitConverter.ToUInt16(dib, 14), colorsUsed As Integer = BitConverter.ToInt32(dib, 32)
            ' Worked examples: 8 bpp with colorsUsed 0 gives 14 + 40 + 256 * 4 = 1078; 24 bpp with
            ' a 40-byte header gives 54; 32 bpp with compression 3 and a 40-byte header gives 14 +
            ' 40 + 12 = 66.
            Dim pixelOffset As UInteger = CUInt(14 + headerSize + If(bitCount <= 8, If(colorsUsed = 0, 1 << bitCount, colorsUsed) * 4, If(BitConverter.ToInt32(dib, 16) = 3 AndAlso headerSize = 40, 12, 0)))
            ' leaveOpen is True so that ms stays usable after the writer is disposed, since the
            ' stream is read back below.
            Using writer As New BinaryWriter(ms, Encoding.ASCII, True)
                writer.Write(fileType)
                ' Writes a zero file-size placeholder and the two reserved words; the real size is
                ' patched in once the DIB has been written.
                writer.Write(0UI)
                writer.Write(CUShort(0))
                writer.Write(CUShort(0))
                writer.Write(pixelOffset)
                writer.Write(dib)
                writer.Flush()
                Dim fileSize As UInteger = CUInt(ms.Length)
                ' The total is only known at this point: 14 header bytes plus the whole DIB.
                ' Seeking to 2 overwrites the placeholder written earlier.
                ms.Position = 2
                writer.Write(fileSize)
            End Using
            ms.Position = 0
            ' A copy, since a bitmap read from a stream needs the stream for its whole life.
            Using fromStream As Image = Image.FromStream(ms)
                Return New Bitmap(fromStream)
            End Using
        End Using
    End Function

    ' Wraps HTML in the CF_HTML clipboard format unless it already is
    Private Function EnsureCfHtml(htmlOrCf As String) As String
        ' Text that already starts with a CF_HTML header is passed through untouched, so repeated
        ' calls do not wrap it again.
        If htmlOrCf.StartsWith("Version:", StringComparison.OrdinalIgnoreCase) Then
            Return htmlOrCf
        End If

        Dim html As String = htmlOrCf
        ' A bare fragment gets an html and body wrapper before the fragment markers and the outer
        ' wrapper are added below.
        If html.IndexOf("<html", StringComparison.OrdinalIgnoreCase) < 0 Then
            html = "<html><body>" & html & "</body></html>"
        End If

        ' Each ########## placeholder is ten characters long, and each replacement is a ten-digit
        ' D10 number, so substitution never changes the header's length and the offsets computed
        ' first stay valid. The header is 13 + 22 + 20 + 26 + 24 = 105 ASCII characters, so
        ' StartHTML is always 0000000105.
        Dim header As String = $"Version:1.0{vbCrLf}" &
                               $"StartHTML:##########{vbCrLf}" &
                               $"EndHTML:##########{vbCrLf}" &
                               $"StartFragment:##########{vbCrLf}" &
                               $"EndFragment:##########{vbCrLf}"

        Dim body As String = "<html><body><!--StartFragment-->" & html & "<!--EndFragment--></body></html>"
        Dim result As String = header & body

        Dim startHtml As Integer = header.Length
        Dim endHtml As Integer = result.Length
        ' StartFragment and EndFragment point at the first character of each marker comment, not
        ' past it.
        Dim startFragment As Integer = result.IndexOf("<!--StartFragment-->", StringComparison.OrdinalIgnoreCase)
        Dim endFragment As Integer = result.IndexOf("<!--EndFragment-->", StringComparison.OrdinalIgnoreCase)

        ' If a marker is not found, the body tags are used instead, and failing those, the bounds
        ' of the whole document.
        If startFragment < 0 OrElse endFragment < 0 Then
            startFragment = result.IndexOf("<body", StringComparison.OrdinalIgnoreCase)
            If startFragment < 0 Then
                startFragment = startHtml
            End If
            endFragment = result.IndexOf("</body>", StringComparison.OrdinalIgnoreCase)
            If endFragment < 0 Then
                endFragment = endHtml
            End If
        End If

        ' CF_HTML offsets count UTF-8 bytes; the header before them is ASCII.
        endHtml = Encoding.UTF8.GetByteCount(result)
        ' A character position becomes the byte count of the text before it. An "ø" before the
        ' fragment counts as one character but two bytes, so the byte offset is one larger than
        ' the index.
        startFragment = Encoding.UTF8.GetByteCount(result.Substring(0, startFragment))
        endFragment = Encoding.UTF8.GetByteCount(result.Substring(0, endFragment))
        result = result.Replace("StartHTML:##########", "StartHTML:" & startHtml.ToString("D10")).Replace("EndHTML:##########", "EndHTML:" & endHtml.ToString("D10")).Replace("StartFragment:##########", "StartFragment:" & startFragment.ToString("D10")).Replace("EndFragment:##########", "EndFragment:" & endFragment.ToString("D10"))

        Return result
    End Function

    ' Decodes a packed DIB into a 32bpp bitmap
    Private Function TryDecodeDibToBitmap(dibBytes As Byte()) As Bitmap
        ' Like DIBToBitmap, it puts a 14-byte BMP file header in front of the DIB, but it fills
        ' the file size from the image size, accepts only 40-, 108- and 124-byte info headers, and
        ' redraws the result into a 32bpp premultiplied-alpha bitmap. Any failure, including an
        ' unsupported header size, returns Nothing without logging.
        Try
            If dibBytes Is Nothing OrElse dibBytes.Length < 40 Then
                Return Nothing
            End If

            Dim headerSize As Integer = BitConverter.ToInt32(dibBytes, 0)
            Select Case headerSize
                Case 40, 108, 124
                    Dim dibWidth As Integer = BitConverter.ToInt32(dibBytes, 4)
                    Dim dibHeight As Integer = BitConverter.ToInt32(dibBytes, 8)
                    Dim bitCount As UShort = BitConverter.ToUInt16(dibBytes, 14)
                    Dim compression As Integer = BitConverter.ToInt32(dibBytes, 16)

                    Dim paletteSize As Integer = 0
                    If bitCount <= 8 Then
                        Dim colorsUsed As Integer = BitConverter.ToInt32(dibBytes, 32)
                        If colorsUsed = 0 Then
                            colorsUsed = 1 << bitCount
                        End If
                        paletteSize = colorsUsed * 4
                    ElseIf compression = 3 AndAlso headerSize = 40 Then
                        ' Compression 3 is BI_BITFIELDS: three 4-byte colour masks follow a
                        ' 40-byte header (V4 and V5 headers hold them).
                        paletteSize = 12
                    End If

                    Dim fileHeader(13) As Byte
                    fileHeader(0) = 66 ' "B"
                    fileHeader(1) = 77 ' "M"
                    Buffer.BlockCopy(BitConverter.GetBytes(14 + headerSize + paletteSize), 0, fileHeader, 10, 4)

                    Dim imageSize As Integer = BitConverter.ToInt32(dibBytes, 20)
                    Dim absHeight As Integer = Math.Abs(dibHeight)
                    ' Rows are padded to 4 bytes: width 100 at 24 bpp gives (2400 + 31) \ 32 * 4 =
                    ' 300 bytes per row. A negative height marks rows stored top-down, so its
                    ' absolute value is used to size the image when the stored imageSize is 0.
                    Dim stride As Integer = ((dibWidth * bitCount + 31) \ 32) * 4
                    If imageSize = 0 Then
                        imageSize = stride * absHeight
                    End If
                    Buffer.BlockCopy(BitConverter.GetBytes(14 + headerSize + paletteSize + imageSize), 0, fileHeader, 2, 4)

                    Using ms As New MemoryStream(14 + dibBytes.Length)
                        ms.Write(fileHeader, 0, 14)
                        ms.Write(dibBytes, 0, dibBytes.Length)
                        ms.Position = 0

                        ' With validateImageData set to True, FromStream checks the data up front,
                        ' so a malformed DIB throws here and ends in the Catch.
                        Dim decoded As Image = Image.FromStream(ms, True, True)
                        ' Drawing into a new bitmap gives a result that no longer depends on
                        ' decoded or ms, both of which are released before the method returns.
                        Dim result As New Bitmap(decoded.Width, decoded.Height, PixelFormat.Format32bppPArgb)
                        Using g As Graphics = Graphics.FromImage(result)
                            g.DrawImageUnscaled(decoded, 0, 0)
                        End Using
                        decoded.Dispose()
                        Return result
                    End Using
            End Select

            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ' Returns the fragment (or the HTML part) of a CF_HTML string
    Private Function ExtractHtmlFragment(cfHtml As String) As String
        ' Null or empty input is returned as it is. GetHeaderInt gives -1 for a missing key, which
        ' then fails the range checks below.
        If String.IsNullOrEmpty(cfHtml) Then
            Return cfHtml
        End If

        Try
            Dim startFragment As Integer = GetHeaderInt(cfHtml, "StartFragment")
            Dim endFragment As Integer = GetHeaderInt(cfHtml, "EndFragment")
            ' The offsets count UTF-8 bytes, so they are applied to the text's bytes.
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(cfHtml)
            ' The bounds checks keep GetString from throwing on bad header values. Fragment
            ' offsets win, then StartHTML/EndHTML, then the whole string.
            If startFragment >= 0 AndAlso endFragment > startFragment AndAlso endFragment <= bytes.Length Then
                Return Encoding.UTF8.GetString(bytes, startFragment, endFragment - startFragment)
            End If

            Dim startHtml As Integer = GetHeaderInt(cfHtml, "StartHTML")
            Dim endHtml As Integer = GetHeaderInt(cfHtml, "EndHTML")
            If startHtml >= 0 AndAlso endHtml > startHtml AndAlso endHtml <= bytes.Length Then
                Return Encoding.UTF8.GetString(bytes, startHtml, endHtml - startHtml)
            End If

            Return cfHtml
        Catch ex As Exception
            ' A header number too large for Integer makes Integer.Parse throw inside GetHeaderInt,
            ' which also falls back to the full input.
            Return cfHtml
        End Try
    End Function

    ''' <summary>
    ''' Takes the first "key:digits" match anywhere in the string, header or body, and returns -1
    ''' when there is none. The pattern admits only digits, so Parse can fail only by overflow.
    ''' </summary>
    Private Function GetHeaderInt(s As String, key As String) As Integer
        Dim headerMatch As Match = Regex.Match(s, key & ":(\d+)")
        If headerMatch.Success Then
            Return Integer.Parse(headerMatch.Groups(1).Value)
        Else
            Return -1
        End If
    End Function

    ' Removes embedded base64 images from HTML
    Private Function StripHtmlDataUris(html As String) As String
        ' Only double-quoted src attributes holding a base64 data:image URI are emptied, so
        ' src="data:image/png;base64,..." becomes src="". Single-quoted or unquoted attributes and
        ' non-image data URIs are left alone.
        If String.IsNullOrEmpty(html) Then
            Return html
        End If
        Return Regex.Replace(html, "src\s*=\s*""data:image/[^;]+;base64,[^""]+""", "src=""""", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function

    ' Removes {\pict ...} groups from RTF
    Private Function StripRtfPict(rtf As String) As String
        If String.IsNullOrEmpty(rtf) Then
            Return rtf
        End If

        ' Copies characters one at a time and drops each group that opens with "{\pict", up to its
        ' matching close brace, by tracking nesting depth. Only the \pict group is removed; any
        ' group enclosing it stays, now without the picture. An unclosed \pict group drops
        ' everything to the end of the text.
        Dim sb As New StringBuilder(rtf.Length)
        Dim i As Integer = 0
        Dim depth As Integer = 0
        Dim inPict As Boolean = False

        While i < rtf.Length
            ' IndexOf searching from i returns i + 1 only when "\pict" sits right after this
            ' brace. The i + 5 bound requires at least five characters after it.
            If Not inPict AndAlso rtf(i) = "{"c AndAlso i + 5 < rtf.Length AndAlso rtf.IndexOf("\pict", i, StringComparison.Ordinal) = i + 1 Then
                inPict = True
                depth = 0
            End If

            If inPict Then
                ' depth starts at 0 and becomes 1 on the opening brace, so the close brace that
                ' brings it back to 0 belongs to this group, and that brace is skipped too.
                If rtf(i) = "{"c Then
                    depth += 1
                End If
                If rtf(i) = "}"c Then
                    depth -= 1
                    If depth = 0 Then
                        inPict = False
                        i += 1
                        Continue While
                    End If
                End If
                i += 1
            Else
                sb.Append(rtf(i))
                i += 1
            End If
        End While

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Returns a copy that starts at the first match of the eight-byte signature, cutting off any
    ''' bytes before it. With no match, or fewer than 8 bytes, the same array comes back unchanged.
    ''' The outer loop stops at Length - 8 so that bytes(i + j) stays in range.
    ''' </summary>
    Private Function SliceAtPngSignature(bytes As Byte()) As Byte()
        If bytes Is Nothing OrElse bytes.Length < 8 Then
            Return bytes
        End If

        Dim signature As Byte() = {137, 80, 78, 71, 13, 10, 26, 10}
        For i As Integer = 0 To bytes.Length - signature.Length
            Dim found As Boolean = True
            For j As Integer = 0 To signature.Length - 1
                If bytes(i + j) <> signature(j) Then
                    found = False
                    Exit For
                End If
            Next
            If found Then
                Dim count As Integer = bytes.Length - i
                Dim result(count - 1) As Byte
                Buffer.BlockCopy(bytes, i, result, 0, count)
                Return result
            End If
        Next

        Return bytes
    End Function

    ''' <summary>
    ''' Works the same way with a two-byte marker: it copies from the first occurrence, or else
    ''' returns the input array itself. The loop ends at Length - 2, so reading bytes(i + 1) stays
    ''' in range.
    ''' </summary>
    Private Function SliceAtJpegSignature(bytes As Byte()) As Byte()
        If bytes Is Nothing OrElse bytes.Length < 2 Then
            Return bytes
        End If

        For i As Integer = 0 To bytes.Length - 2
            If bytes(i) = 255 AndAlso bytes(i + 1) = 216 Then
                Dim count As Integer = bytes.Length - i
                Dim result(count - 1) As Byte
                Buffer.BlockCopy(bytes, i, result, 0, count)
                Return result
            End If
        Next

        Return bytes
    End Function

    ' Extracts the first picture of an RTF string as (mime type, bytes)
    Private Function ExtractFirstRtfPict(rtf As String) As Tuple(Of String, Byte())
        ' Returns Nothing for empty input, for text with no "{\pict" group, for an unclosed group,
        ' or when no data can be decoded; otherwise it returns a tuple of mime type and bytes.
        If String.IsNullOrEmpty(rtf) Then
            Return Nothing
        End If

        Dim start As Integer = rtf.IndexOf("{\pict", StringComparison.Ordinal)
        If start < 0 Then
            Return Nothing
        End If

        Dim depth As Integer = 0
        Dim pos As Integer
        For pos = start To rtf.Length - 1
            If rtf(pos) = "{"c Then
                depth += 1
            End If
            If rtf(pos) = "}"c Then
                depth -= 1
                If depth = 0 Then
                    Exit For
                End If
            End If
        Next

        ' If no closing brace ends the loop, VB leaves pos at rtf.Length, one past the last index;
        ' Exit For leaves it on the closing brace instead.
        If pos >= rtf.Length Then
            Return Nothing
        End If

        Dim pict As String = rtf.Substring(start, pos - start + 1)
        Dim mime As String = Nothing
        Dim kind As String = Nothing

        ' The kind comes from the first keyword found in this order. If none is found, mime stays
        ' Nothing, and the result uses application/octet-stream.
        If pict.IndexOf("\pngblip", StringComparison.OrdinalIgnoreCase) >= 0 Then
            kind = "png"
            mime = "image/png"
        ElseIf pict.IndexOf("\jpegblip", StringComparison.OrdinalIgnoreCase) >= 0 Then
            kind = "jpeg"
            mime = "image/jpeg"
        ElseIf pict.IndexOf("\dibitmap", StringComparison.OrdinalIgnoreCase) >= 0 Then
            kind = "dib"
            mime = "image/dib"
        ElseIf pict.IndexOf("\emfblip", StringComparison.OrdinalIgnoreCase) >= 0 Then
            kind = "emf"
            mime = "image/emf"
        ElseIf pict.IndexOf("\wmetafile", StringComparison.OrdinalIgnoreCase) >= 0 OrElse pict.IndexOf("\wmetafile8", StringComparison.OrdinalIgnoreCase) >= 0 Then
            kind = "wmf"
            mime = "image/wmf"
        End If

        Dim data As Byte() = Nothing

        ' Binary data given with \binN
        ' The length follows the keyword directly, and one space ends the control word.
        Dim binMatch As Match = Regex.Match(pict, "\\bin(\d+) ?")
        If binMatch.Success Then
            Dim binLength As Integer = Integer.Parse(binMatch.Groups(1).Value)
            Dim dataStart As Integer = binMatch.Index + binMatch.Length
            Dim dataEnd As Integer = Math.Min(dataStart + binLength, pict.Length)
            ' Each character of the raw run becomes one byte, and characters above 255, which
            ' cannot fit in a byte, are skipped. The run is clamped to the end of the group, so
            ' \bin100 with 40 characters left yields at most 40 bytes.
            Dim raw As String = pict.Substring(dataStart, dataEnd - dataStart)
            Dim ms As New MemoryStream(binLength)
            For i As Integer = 0 To raw.Length - 1
                Dim code As Integer = AscW(raw(i))
                If code <= 255 Then
                    ms.WriteByte(CByte(code))
                End If
            Next
            data = ms.ToArray()
        End If

        ' Hex encoded data
        If data Is Nothing Then
            ' Control words and their numbers are taken out first, so only the picture's hex
            ' digits are kept. An odd count drops the last digit.
            Dim hexDigits As String = Regex.Replace(Regex.Replace(pict, "\\[A-Za-z]+-?\d*", ""), "[^0-9A-Fa-f]", "")
            ' Two digits make one byte, so 7 digits give count 3. Hex digits from anywhere in the
            ' group, nested groups included, end up in data in order, which is why PNG and JPEG
            ' data are cut at their signature below.
            If hexDigits.Length >= 2 Then
                Dim count As Integer = hexDigits.Length \ 2
                Dim decoded(count - 1) As Byte
                Dim index As Integer = 0
                For i As Integer = 0 To count - 1
                    decoded(i) = Convert.ToByte(hexDigits.Substring(index, 2), 16)
                    index += 2
                Next
                data = decoded
            End If
        End If

        If data Is Nothing OrElse data.Length = 0 Then
            Return Nothing
        End If

        ' The other kinds (dib, emf, wmf and unknown) keep their bytes exactly as decoded.
        If kind = "png" Then
            data = SliceAtPngSignature(data)
        ElseIf kind = "jpeg" Then
            data = SliceAtJpegSignature(data)
        End If

        Return Tuple.Create(Of String, Byte())(If(mime, "application/octet-stream"), data)
    End Function

    ''' <summary>
    ''' Only checks for presence and reads no image data. Clipboard.ContainsImage asks the live
    ''' system clipboard, not dobj, and the other checks test dobj by format name, with conversion
    ''' allowed only for Bitmap. EMF, WMF and DIBV5 count here, so True here does not mean
    ''' TryGetClipboardImageBytes will return bytes.
    ''' </summary>
    Private Function HasClipboardImageFast(dobj As IDataObject) As Boolean
        Try
            If dobj Is Nothing Then
                Return False
            End If

            If Clipboard.ContainsImage() Then
                Return True
            End If

            Dim hasDib As Boolean = dobj.GetDataPresent(DataFormats.Dib, False)
            Dim hasBitmap As Boolean = dobj.GetDataPresent(DataFormats.Bitmap, True)
            Dim pngFormat As DataFormats.Format = DataFormats.GetFormat("PNG")
            Dim hasPng As Boolean = dobj.GetDataPresent(pngFormat.Name, False)
            Dim hasDibV5 As Boolean = dobj.GetDataPresent("DeviceIndependentBitmapV5", False)
            Dim hasEmf As Boolean = dobj.GetDataPresent(DataFormats.EnhancedMetafile, False)
            Dim hasWmf As Boolean = dobj.GetDataPresent(DataFormats.MetafilePict, False)

            Return hasDib OrElse hasDibV5 OrElse hasBitmap OrElse hasPng OrElse hasEmf OrElse hasWmf
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("HasClipboardImageFast: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pairs with GzipDecompressFromBase64: UTF-8 encoding, gzip at Optimal level, then Base64.
    ''' leaveOpen is True so that ms can be read after the inner Using closes gz, and that close
    ''' must come first because it writes the final compressed block.
    ''' </summary>
    Private Function GzipCompressToBase64(input As String) As String
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(input)
        Using ms As New MemoryStream()
            Using gz As New GZipStream(ms, CompressionLevel.Optimal, True)
                gz.Write(bytes, 0, bytes.Length)
            End Using
            Return Convert.ToBase64String(ms.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' Reverses GzipCompressToBase64. It throws on input that is not Base64 or not gzip data, and
    ''' there is no Catch here, so callers must handle those errors.
    ''' </summary>
    Private Function GzipDecompressFromBase64(b64 As String) As String
        Dim bytes As Byte() = Convert.FromBase64String(b64)
        Using ms As New MemoryStream(bytes)
            Using gz As New GZipStream(ms, CompressionMode.Decompress)
                Using output As New MemoryStream()
                    gz.CopyTo(output)
                    Dim decompressed As Byte() = output.ToArray()
                    Return Encoding.UTF8.GetString(decompressed)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns a six-digit ID made of digits 1 to 9, limited to three IDs per window; a new window
    ''' opens on the first call more than 60 seconds after the last reset. A limited call shows a
    ''' message and returns "000000", which no real ID can equal because real IDs contain no zeros.
    ''' Each digit is one random byte mod 9, plus 1: a byte of 200 gives 200 mod 9 = 2, so digit 3.
    ''' If an exception occurs, it is logged and the digits built so far, possibly none, are
    ''' returned.
    ''' </summary>
    Private Function getRandom() As String

        Dim id = ""
        Try
            ' Reset the counter every minute
            If (DateTime.Now.Subtract(lastResetTime).TotalSeconds > 60) Then
                callCount = 0
                lastResetTime = DateTime.Now
            End If

            ' Guard clause if the function has been called 3 times in the last minute
            If callCount >= 3 Then
                ShowInfoMessage("Du må vente i 1 minutt før nye ID'er kan generéres.")
                Return "000000"
            End If

            ' Counted before generating, so a call that then fails still uses up one of the three.
            callCount += 1

            ' Generate your random number here
            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                For i As Integer = 1 To 6
                    Dim b(0) As Byte
                    rng.GetBytes(b)
                    Dim randomNumber As Integer = (b(0) Mod 9) + 1
                    id &= randomNumber.ToString()
                Next
            End Using

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"getRandom {ex.Message}")
        End Try

        Return id

    End Function

    ''' <summary>
    ''' Builds eight characters, each chosen by one random byte modulo the 58-character set, which
    ''' leaves out 0, I, l and o. Example: a byte of 200 gives 200 mod 58 = 26, which is index 26,
    ''' "C". If an exception occurs, it is logged and the partial string is returned.
    ''' </summary>
    Private Function getRandomPassword() As String

        Dim id = ""

        Dim validCharacters() As Char = "abcdefghijkmnpqrstuvwxyzABCDEFGHJKLMNOPQRSTUVWXYZ123456789".ToCharArray()

        Try

            Using rng As RandomNumberGenerator = RandomNumberGenerator.Create()
                For i As Integer = 1 To 8
                    Dim b(0) As Byte
                    rng.GetBytes(b)
                    Dim randomCharIndex As Integer = b(0) Mod validCharacters.Length
                    id &= validCharacters(randomCharIndex)
                Next
            End Using

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"getRandomPassword {ex.Message}")
        End Try

        Return id

    End Function

    Private Sub CursorSend()

        Try
            ' CompareExchange with 0 and 0 reads the shared flag atomically without changing it,
            ' since it writes 0 only when the value is already 0. The cursor is sent only while
            ' the flag is 1.
            If Interlocked.CompareExchange(GlobalVars.isReceiverConnected, 0, 0) = 1 Then
                ' The returned task is not awaited, so this method returns without waiting for the
                ' send to finish.
                SendCursorInfo($"{URL_Config}/Assist_Cursor.ashx", UniqueID).ConfigureAwait(False)
            End If
        Catch ex As Exception
            ' Log the exception message and stack trace for debugging
            DebugLogger.AppendDebugMessage($"CursorSend: {ex.Message} | {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Passed with every cursor update in CursorSend; it is Nothing until assigned.
    ''' </summary>
    Public UniqueID As String
End Class
