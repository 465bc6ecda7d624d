' Implements a borderless, rounded file-manager window that lists drives, folders and files in a
' details ListView and launches system tools and files. Navigation goes through
' LoadDirectoryContentsAsync. It counts the folder's entries, clears the list, sets currentPath
' and hands LoadDirectoryItems to a worker thread, which builds rows, adds icons from GetIcon and
' advances the progress bar through UI-thread invokes. ShowRootDirectories instead fills the list
' with ready drives and leaves currentPath untouched. Renaming, deleting, pasting, clipboard
' copies and the properties dialog all combine currentPath with a row's text to get a path, and
' files open through OpenFileWithAssociatedProgram. The one CancellationTokenSource created on
' load and cancelled on closing supplies the token passed to every load, paste, delete and
' refresh.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Management
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Principal
Public Class Explorer
    Inherits Form

    ''' <summary>
    ''' Folder whose contents the list shows; an empty string means the drive list is shown. It is
    ''' set only after a load has counted the folder's entries, and callers clear it after calling
    ''' ShowRootDirectories.
    ''' </summary>
    Private currentPath As String = String.Empty
    ''' <summary>
    ''' Small-icon list shared with the ListView, keyed by drive name or full path. It is cleared at
    ''' the start of each listing, so keys need only be unique within one folder.
    ''' </summary>
    Private imageListIcons As New ImageList()
    Private directoryItems As New List(Of ListViewItem)
    ''' <summary>
    ''' Column last clicked for sorting; -1 until the first header click, and with -1 the file
    ''' comparer matches no case and treats every pair as equal.
    ''' </summary>
    Private sortColumn As Integer = -1
    ''' <summary>
    ''' Direction for the next sort; flipped when the same header is clicked again and reset to
    ''' ascending on a new column.
    ''' </summary>
    Private sortAscending As Boolean = True
    ' Constants for SHGetFileInfo function
    Private Const SHGFI_ICON As UInt32 = &H100
    ''' <summary>
    ''' Combined with SHGFI_ICON in GetIcon: the small variant gives flags &amp;H101, while the
    ''' large one leaves &amp;H100 because its value is zero.
    ''' </summary>
    Private Const SHGFI_SMALLICON As UInt32 = &H1
    Private Const SHGFI_LARGEICON As UInt32 = &H0
    ''' <summary>
    ''' Given an instance at construction so PositionCloseButton, called from OnResize, always has a
    ''' button to move; Explorer_Load replaces it with the configured button that is added to the
    ''' form.
    ''' </summary>
    Private closeButton As New Button()
    Private closeButtonRect As Rectangle
    Private borderColor As Color = Color.LightGray
    Private borderWidth As Integer = 1
    ''' <summary>
    ''' True between a left mouse-down and the next mouse-up on the form surface; while set, mouse
    ''' moves drag the window.
    ''' </summary>
    Private drag As Boolean
    ''' <summary>
    ''' Cursor position in client coordinates at mouse-down; each move shifts the window by the
    ''' cursor's offset from this point.
    ''' </summary>
    Private dragStartPoint As DragStartNative.POINT
    Private titleLabel As Label
    Private iconPictureBox As PictureBox
    ''' <summary>
    ''' Created once in Explorer_Load; its token goes to every load, paste, delete and refresh, and
    ''' it is cancelled and disposed when the form closes.
    ''' </summary>
    Private cts As System.Threading.CancellationTokenSource

    ''' <summary>
    ''' Edit-control message used by SetTextBoxPadding; the two EC flags below mark both the left
    ''' and right margin in lParam as applying.
    ''' </summary>
    Private Const EM_SETMARGINS As Integer = &HD3
    Private Const EC_LEFTMARGIN As Integer = &H1
    Private Const EC_RIGHTMARGIN As Integer = &H2

    Private Const WM_SYSCOMMAND As Integer = &H112
    Private Const SC_CLOSE As Integer = &HF060

    ' Declaration for SendMessage
    Private Declare Auto Function SendMessage Lib "user32.dll" (hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As IntPtr
    ''' <summary>
    ''' Sets the inner left and right margins of a TextBox by sending it the edit-control margin
    ''' message, with the left margin in the low 16 bits of lParam and the right margin in the high
    ''' 16 bits. Reading Handle creates the control's window if needed. Any failure is swallowed and
    ''' the default margins stay.
    ''' </summary>
    Private Sub SetTextBoxPadding(ByVal textBox As TextBox, ByVal leftPadding As Integer, ByVal rightPadding As Integer)
        Try
            ' Example: left 10 and right 10 give 10 Or (10 << 16) = 10 + 655360 = 655370.
            Dim margins As Integer = leftPadding Or (rightPadding << 16)
            SendMessage(textBox.Handle, EM_SETMARGINS, EC_LEFTMARGIN Or EC_RIGHTMARGIN, margins)
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Enter in the command box runs the typed text through StartRun, which splits it into program
    ''' and arguments. With empty text nothing runs, but the key is still consumed.
    ''' </summary>
    Private Sub TextBox1_KeyDown(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyDown
        Try
            ' Check if Enter is pressed
            If e.KeyCode = Keys.Enter Then
                ' Start execution
                If Not String.IsNullOrEmpty(TextBox1.Text) Then
                    StartRun(TextBox1.Text)
                End If

                ' Suppress "beep" from Enter key
                e.SuppressKeyPress = True
                e.Handled = True
            End If
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Selecting all on focus lets new typing replace the previous command in one go.
    ''' </summary>
    Private Sub TextBox1_Enter(sender As Object, e As EventArgs) Handles TextBox1.Enter
        If Not String.IsNullOrEmpty(TextBox1.Text) Then
            TextBox1.SelectAll()
        End If
    End Sub

    Private Sub Explorer_LocationChanged(sender As Object, e As EventArgs) Handles MyBase.LocationChanged
    End Sub

    Private Sub Explorer_SizeChanged(sender As Object, e As EventArgs) Handles MyBase.SizeChanged
    End Sub

    ' Background area behind the bottom buttons
    Private buttonBackgroundRect As New Rectangle(0, 472, 816, 60)
    ''' <summary>
    ''' Fill colour for the strip behind the tool buttons; Form_Paint fills the rectangle above with
    ''' it on every paint, at fixed coordinates that do not follow resizing.
    ''' </summary>
    Private buttonBackgroundColor As Color = ColorTranslator.FromHtml("#f0f0f0")

    ''' <summary>
    ''' Registered in Explorer_Load before DrawCustomBorder, and Paint handlers run in subscription
    ''' order, so the border is drawn over this strip.
    ''' </summary>
    Private Sub Form_Paint(sender As Object, e As PaintEventArgs)
        Try
            ' Create a brush with the desired color
            Using fillBrush As New SolidBrush(buttonBackgroundColor)
                ' Fill the background area with the new color
                e.Graphics.FillRectangle(fillBrush, buttonBackgroundRect)
            End Using

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a system file's associated icon on a button, scaled to the given size. The icon lookup
    ''' sits outside the Try, so a missing file throws to the caller. In Explorer_Load all ten calls
    ''' share one Try, so one failure leaves the later buttons without icons.
    ''' </summary>
    Private Sub SetButtonIcon(button As Button, iconPath As String, width As Integer, height As Integer)
        ' Get the icon associated with the file path
        Dim fileIcon As Icon = Icon.ExtractAssociatedIcon(iconPath)

        Try
            ' Check if an icon was extracted
            If fileIcon IsNot Nothing Then
                ' Convert the icon to a Bitmap
                Dim bmp As Bitmap = fileIcon.ToBitmap()

                ' Resize the Bitmap to the desired dimensions
                Dim resizedBmp As New Bitmap(bmp, New Size(width, height))

                ' Set the resized bitmap as the button's image
                button.Image = resizedBmp

                ' Dispose of the icon and original bitmap
                fileIcon.Dispose()
                ' The resized bitmap is a separate image, so the icon and the first bitmap can be
                ' released once the button holds it.
                bmp.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each tool button builds an absolute path in the system directory and hands it to StartRun;
    ''' when the path has no space, the whole string becomes the file name. StartRun uses the shell,
    ''' which lets the .msc and .cpl entries open through their file associations.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "Taskmgr.exe")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "cmd.exe")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "msinfo32.exe")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "diskmgmt.msc")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "control.exe")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "devmgmt.msc")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button8_Click(sender As Object, e As EventArgs) Handles Button8.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "ncpa.cpl")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button9_Click(sender As Object, e As EventArgs) Handles Button9.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "eventvwr.msc")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button10_Click(sender As Object, e As EventArgs) Handles Button10.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "regedit.exe")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub Button11_Click(sender As Object, e As EventArgs) Handles Button11.Click
        Try
            Dim appPath As String = Path.Combine(Environment.SystemDirectory, "notepad.exe")
            StartRun(appPath)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Button12 copies the selected rows to the clipboard with the origin tag; Timer1_Tick enables
    ''' it only while the selection holds no folders and no "..." row.
    ''' </summary>
    Private Sub Button12_Click(sender As Object, e As EventArgs) Handles Button12.Click
        Try
            CopySelectedFilesToClipboard()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Paints a grayscale copy of the button's image, centred on the button. Example: a 32-pixel
    ''' button with a 24-pixel image gives x = CInt(8 / 2) = 4; an odd gap such as 9 gives CInt(4.5)
    ''' = 4, because CInt rounds halves to even.
    ''' </summary>
    Private Sub Button_Paint(sender As Object, e As PaintEventArgs)
        Dim btn As Button = CType(sender, Button)

        ' Get the image from the button
        If btn.Image IsNot Nothing Then
            Dim img As Image = btn.Image
            ' Calculate the position to center the image within the button
            Dim x As Integer = CInt((btn.Width - img.Width) / 2)
            Dim y As Integer = CInt((btn.Height - img.Height) / 2)

            ' Draw the grayscale image
            Using gray = ConvertToGrayscale(img)
                ' A new grayscale bitmap is built on every paint and disposed right after drawing,
                ' so nothing is cached between paints.
                e.Graphics.DrawImage(gray, x, y)
            End Using
        End If
    End Sub

    ' Function to convert an image to grayscale
    Private Function ConvertToGrayscale(original As Image) As Image
        ' Returns a new bitmap that the caller owns and must dispose. Each output channel is 0.3 R
        ' + 0.59 G + 0.11 B of the source, and alpha passes through unchanged; pure red (255, 0,
        ' 0) gives a gray level of 76.5 before conversion to a byte. If drawing fails, the blank
        ' bitmap of the same size is still returned.
        Dim grayscale As New Bitmap(original.Width, original.Height)

        Try
            Using g As Graphics = Graphics.FromImage(grayscale)
                ' Create a color matrix to convert to grayscale
                Dim grayMatrix As New Imaging.ColorMatrix(New Single()() {
                New Single() {0.3F, 0.3F, 0.3F, 0, 0},
                New Single() {0.59F, 0.59F, 0.59F, 0, 0},
                New Single() {0.11F, 0.11F, 0.11F, 0, 0},
                New Single() {0, 0, 0, 1, 0},
                New Single() {0, 0, 0, 0, 1}
            })

                Using attributes As New Imaging.ImageAttributes()
                attributes.SetColorMatrix(grayMatrix)

                ' Draw the original bitmap onto the new grayscale bitmap
                g.DrawImage(original, New Rectangle(0, 0, grayscale.Width, grayscale.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel, attributes)
                End Using
            End Using
        Catch ex As Exception
        End Try

        Return grayscale
    End Function

    ''' <summary>
    ''' The close button turns red with white text while hovered and reverts on leave, standing in
    ''' for a caption close button on this borderless window.
    ''' </summary>
    Private Sub CloseButton_MouseEnter(sender As Object, e As EventArgs)
        closeButton.BackColor = Color.Red
        closeButton.ForeColor = Color.White
    End Sub

    Private Sub CloseButton_MouseLeave(sender As Object, e As EventArgs)
        closeButton.BackColor = Color.Transparent
        closeButton.ForeColor = Color.Black
    End Sub

    ''' <summary>
    ''' Reports whether the folder's files can be listed. Any() forces at least the first step of
    ''' the enumeration, so an access error surfaces here whether it arises at the call or at the
    ''' first read. The result of Any() is discarded, so an empty but readable folder also returns
    ''' True. Any exception, including one for a missing folder, gives False.
    ''' </summary>
    Private Function HasAccessToFolder(folderPath As String) As Boolean
        Try
            ' Try to enumerate the files in the directory
            Dim files = Directory.EnumerateFiles(folderPath)
            files.Any()
            ' If no exception is thrown, we have access
            Return True
        Catch ex As UnauthorizedAccessException
            ' Access is denied
            Return False
        Catch ex As Exception
            ' Other exceptions, handle as needed
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Draws a rounded outline that matches the region set by SetRoundedCorners. With borderWidth
    ''' 1, integer division of 1 by 2 gives an offset of 0, so the rectangle is (0, 0, width - 1,
    ''' height - 1) and the right and bottom edges stay inside the client area.
    ''' </summary>
    Private Sub DrawCustomBorder(sender As Object, e As PaintEventArgs)
        Try
            ' Set high-quality and smooth rendering
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            e.Graphics.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality

            Using borderPen As New Pen(borderColor, borderWidth)
                ' Set the pen alignment
                borderPen.Alignment = Drawing2D.PenAlignment.Inset

                ' Define the rectangle that will be the border
                Dim rect As New Rectangle(borderWidth \ 2, borderWidth \ 2, Me.ClientSize.Width - borderWidth, Me.ClientSize.Height - borderWidth)

                ' Draw the rounded rectangle
                Using borderPath As Drawing2D.GraphicsPath = GetRoundedRectanglePath(rect, cornerRadius)
                    e.Graphics.DrawPath(borderPen, borderPath)
                End Using
            End Using
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a closed path of four quarter arcs, one per corner, going clockwise from the
    ''' top-left; the straight edges are the segments GraphicsPath inserts between consecutive arcs
    ''' of one figure. Each arc sits in a square of side 2 × radius, so with radius 8 and a 100-wide
    ''' rectangle at x 0 the top-right arc box starts at x 84. The caller owns and disposes the
    ''' path.
    ''' </summary>
    Private Function GetRoundedRectanglePath(rect As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim figurePath As New Drawing2D.GraphicsPath()
        Try
            figurePath.StartFigure()
            figurePath.AddArc(rect.Left, rect.Top, radius * 2, radius * 2, 180, 90)
            figurePath.AddArc(rect.Right - radius * 2, rect.Top, radius * 2, radius * 2, 270, 90)
            figurePath.AddArc(rect.Right - radius * 2, rect.Bottom - radius * 2, radius * 2, radius * 2, 0, 90)
            figurePath.AddArc(rect.Left, rect.Bottom - radius * 2, radius * 2, radius * 2, 90, 90)
            figurePath.CloseFigure()
        Catch ex As Exception
            Return figurePath
        End Try
        Return figurePath
    End Function

    ''' <summary>
    ''' Shared by the window region and the painted border, so both curves line up.
    ''' </summary>
    Private cornerRadius As Integer = 8 ' Radius for the rounded corners
    Private roundedPath As Drawing2D.GraphicsPath

    ' Method to set rounded corners
    Private Sub SetRoundedCorners()
        ' Clips the borderless window to a rounded rectangle of the current client size. It is
        ' called on load and on every resize, so the shape follows the window's size.
        Try
            ' Define the rectangle with rounded corners
            Dim rect As New Rectangle(0, 0, Me.ClientSize.Width, Me.ClientSize.Height)

            ' Create a rounded rectangle path
            Using regionPath As Drawing2D.GraphicsPath = GetRoundedRectanglePath(rect, cornerRadius)
                ' Set the form's region
                Me.Region = New Region(regionPath)
            End Using
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Builds the custom caption: a 24×24 picture of Form1's icon at (10, 10) and the title label
    ''' at (50, 10), both added to the form's controls. Explorer_Load calls it once, after the
    ''' standard border has been removed.
    ''' </summary>
    Private Sub InitializeTitleBar()
        Try
            ' Create and configure the PictureBox for the icon
            iconPictureBox = New PictureBox()
            ' Use the application icon
            Dim appIcon As Icon = Form1.Icon
            ' Zoom scales the bitmap into the 24×24 box and keeps its proportions.
            iconPictureBox.Image = appIcon.ToBitmap() ' Convert icon to Bitmap
            iconPictureBox.SizeMode = PictureBoxSizeMode.Zoom ' Adjust image size to fit
            iconPictureBox.Size = New Size(24, 24)
            iconPictureBox.Location = New Point(10, 10) ' Position it to the top-left

            ' Add the icon PictureBox to the form
            Me.Controls.Add(iconPictureBox)

            ' Create and configure the Label for the title
            titleLabel = New Label()
            titleLabel.Text = "Wellenia Assist - Filbehandler"
            titleLabel.Font = New Font("Segoe UI", 12, FontStyle.Regular)
            titleLabel.ForeColor = Color.Black
            titleLabel.AutoSize = True

            ' Add the title label to the form
            Me.Controls.Add(titleLabel)
            titleLabel.BringToFront() ' Ensure it's in front of other controls
            titleLabel.Location = New Point(50, 10) ' Set position after icon PictureBox
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Both this handler and the OnResize override run on each resize: this one reshapes the region
    ''' and repaints the border, while the override moves the close button.
    ''' </summary>
    Private Sub Explorer_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        SetRoundedCorners()
        Me.Invalidate() ' Trigger Paint event
    End Sub

    ''' <summary>
    ''' Starts a window drag on a left press on the form's own surface. Presses on child controls go
    ''' to those controls and do not move the window, because these handlers are attached to the
    ''' form only.
    ''' </summary>
    Private Sub Form_MouseDown(sender As Object, e As MouseEventArgs)
        Try
            If e.Button = MouseButtons.Left Then
                drag = True
                dragStartPoint = e.Location
            End If
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Moves the window by the cursor's offset from the press point. Example: pressed at (100, 20)
    ''' with the cursor now at (130, 25) in client coordinates, the window moves 30 right and 5
    ''' down. As the window follows, the cursor's client position returns toward the press point.
    ''' </summary>
    Private Sub Form_MouseMove(sender As Object, e As MouseEventArgs)
        Try
            If drag Then
                Me.Location = New Point(Me.Location.X + e.X - dragStartPoint.X, Me.Location.Y + e.Y - dragStartPoint.Y)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Form_MouseUp(sender As Object, e As MouseEventArgs)
        drag = False
    End Sub

    ''' <summary>
    ''' Pins the close button to the top-right corner with an 8-pixel margin; for an 800-wide window
    ''' the button lands at x = 800 - 30 - 8 = 762.
    ''' </summary>
    Private Sub PositionCloseButton()
        Try
            ' Set the position of the close button to the top-right corner
            Dim edgeMargin As Integer = 8 ' Margin from the edges
            closeButton.Location = New Point(Me.Width - closeButton.Width - edgeMargin, edgeMargin)
            closeButton.BringToFront() ' Ensure it's in front of other controls
        Catch ex As Exception
            Return
        End Try
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs)
        ' Close the form when the button is clicked
        Me.Close()
    End Sub

    ''' <summary>
    ''' The base OnResize runs first, so the Resize event handlers fire before the close button is
    ''' moved.
    ''' </summary>
    Protected Overrides Sub OnResize(e As EventArgs)
        MyBase.OnResize(e)
        ' Adjust the close button's position when the form resizes
        PositionCloseButton()
    End Sub

    ''' <summary>
    ''' Adds an Allow rule with FullControl for the built-in Administrators group to the folder's
    ''' ACL and writes the ACL back; the existing rules remain. Changing the ACL needs rights over
    ''' it, and a refusal arrives as UnauthorizedAccessException with its own message. ItemActivate
    ''' calls this only when the user agreed and IsUserAdministrator returned True.
    ''' </summary>
    Private Sub GrantFolderAccess(folderPath As String)
        Try
            ' Get the DirectoryInfo object for the specified path
            Dim folderInfo As New DirectoryInfo(folderPath)
            ' Get the current access control settings
            Dim folderSecurity As DirectorySecurity = folderInfo.GetAccessControl()
            ' Get the Administrators group identity
            Dim administratorsSid As New SecurityIdentifier(WellKnownSidType.BuiltinAdministratorsSid, Nothing)
            ' Add a new access rule for the Administrators
            folderSecurity.AddAccessRule(New FileSystemAccessRule(administratorsSid, FileSystemRights.FullControl, AccessControlType.Allow))
            ' Set the updated access control settings back to the folder
            folderInfo.SetAccessControl(folderSecurity)
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("You need administrative privileges to modify folder permissions.", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch ex As Exception
            MessageBox.Show($"Failed to grant access: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the list with one row per drive that reports ready; drives that are not ready are
    ''' skipped. Each row gets four subitems so SortListViewItems and OnlyFilesSelected can read the
    ''' fourth column, and the generic logo icon is stored under the drive name. currentPath is not
    ''' touched here, so callers clear it themselves.
    ''' </summary>
    Private Sub ShowRootDirectories()
        Try
            ListViewFiles.Items.Clear()
            imageListIcons.Images.Clear() ' Clear existing icons

            ' Get all drives
            Dim drives As DriveInfo() = DriveInfo.GetDrives()
            ' Rows appear in the order DriveInfo.GetDrives returns the drives.
            For Each drive As DriveInfo In drives
                If drive.IsReady Then
                    ' Create a ListViewItem for each drive
                    Dim item As New ListViewItem(drive.Name)
                    item.SubItems.Add("") ' Size
                    ' ParseStrictNorwegianDate parses with the same culture and the pattern
                    ' dd.MM.yyyy HH:mm:ss, so these dates sort correctly when this culture's
                    ' general format produces that pattern.
                    item.SubItems.Add(drive.RootDirectory.LastWriteTime.ToString("G", CultureInfo.CreateSpecificCulture("nb-NO"))) ' Date Modified in Norwegian format
                    item.SubItems.Add("") ' Type, so every row has the fourth column
                    ' Instead of directly setting the image, use an image key
                    Dim driveIcon As Icon = SystemIcons.WinLogo
                    ' Drive names are unique and the image list was just cleared, so each key is
                    ' added once.
                    imageListIcons.Images.Add(drive.Name, driveIcon)
                    item.ImageKey = drive.Name
                    ListViewFiles.Items.Add(item)
                End If
            Next

            ' Ensure the ListView is updated
            ListViewFiles.Refresh()
            ' Set focus to the first item and ensure it's selected
            If ListViewFiles.Items.Count > 0 Then
                ' Selecting the first row and focusing the list lets arrow keys and Enter work at
                ' once.
                ListViewFiles.Items(0).Selected = True
                ListViewFiles.Select() ' Ensure ListView has focus
            Else
                ListViewFiles.Focus()
            End If

            ' Update labels
            labelTotalCount.Text = ""
            ' The drive list has no folder path or entry count, so both footer labels are blanked.
            labelPath.Text = ""

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Turns on the protected DoubleBuffered property through reflection, because it cannot be set
    ''' from outside the control; it is used on the ListView to reduce flicker while the list is
    ''' refilled. A type without this property would give Nothing, and the call would throw a
    ''' NullReferenceException.
    ''' </summary>
    Public Sub EnableDoubleBuffering(ctrl As Control)
        ctrl.GetType().GetProperty("DoubleBuffered", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(ctrl, True, Nothing)
    End Sub

    ''' <summary>
    ''' True only when the process token is in the Administrators role; under UAC that holds for an
    ''' elevated process.
    ''' </summary>
    Private Function IsUserAdministrator() As Boolean
        Dim identity As WindowsIdentity = WindowsIdentity.GetCurrent()
        Dim principal As New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ''' <summary>
    ''' Runs on a worker thread from LoadDirectoryContentsAsync and returns the rows for one folder:
    ''' folders first, then files, each in the order the file system returns them. Rows are built
    ''' off the UI thread; only image-list adds and progress steps are marshalled with Invoke.
    ''' Cancellation ends a loop early and returns the rows built so far. An exception shows a
    ''' message and also returns the rows collected up to that point.
    ''' </summary>
    Private Function LoadDirectoryItems(folderPath As String, cancellationToken As System.Threading.CancellationToken) As List(Of ListViewItem)
        Dim items As New List(Of ListViewItem)()
        Try
            ' Add directories
            For Each dirPath As String In Directory.GetDirectories(folderPath)
                If cancellationToken.IsCancellationRequested Then Exit For
                Dim dirInfo As New DirectoryInfo(dirPath)
                Dim attributes As FileAttributes = dirInfo.Attributes And (FileAttributes.Hidden Or FileAttributes.System)

                Dim item As New ListViewItem(dirInfo.Name)

                ' Check for access rights
                If Not HasAccessToFolder(dirPath) Then
                    ' Inaccessible folders are shown in red with a tooltip. The hidden/system
                    ' check below runs afterwards and overrides the colour with gray, but the
                    ' tooltip stays.
                    item.ForeColor = Color.Red
                    item.ToolTipText = "Ingen tilgang"
                End If

                ' Add conditional formatting for hidden or system folders
                Dim isHidden As Boolean = (dirInfo.Attributes And FileAttributes.Hidden) <> 0
                Dim isSystem As Boolean = (dirInfo.Attributes And FileAttributes.System) <> 0
                If isHidden OrElse isSystem Then
                    item.ForeColor = Color.Gray ' Faded text
                    ' Each hidden or system row gets its own new Font; the file branch does the
                    ' same.
                    item.Font = New Font("Segoe UI", 9, FontStyle.Italic) ' Use italic font
                End If

                item.SubItems.Add("") ' Size
                item.SubItems.Add(dirInfo.LastWriteTime.ToString("G")) ' Date Modified
                ' This "Filmappe" type text is the marker that SortListViewItems and
                ' OnlyFilesSelected use to tell folders from files, so all three must stay in
                ' step.
                item.SubItems.Add("Filmappe") ' Type

                Dim key As String = dirInfo.FullName
                ' Invoke blocks the worker until the UI thread has added the icon. If GetIcon
                ' returns nothing, ImageKey still names a key without an image, and the row shows
                ' no icon.
                If Not imageListIcons.Images.ContainsKey(key) Then
                    Dim itemIcon As Icon = GetIcon(dirPath, False)
                    If itemIcon IsNot Nothing Then
                        ' The image list belongs to the UI thread, which paints from it.
                        ListViewFiles.Invoke(Sub() imageListIcons.Images.Add(key, itemIcon))
                    End If
                End If
                item.ImageKey = key

                items.Add(item)
                ' Each listed entry advances the bar by one toward the maximum set from the entry
                ' count; after cancellation the step is skipped.
                If Not cancellationToken.IsCancellationRequested Then
                    ProgressBarLoading.Invoke(Sub() ProgressBarLoading.Increment(1))
                End If
            Next

            ' Add files
            For Each filePath As String In Directory.GetFiles(folderPath)

                If cancellationToken.IsCancellationRequested Then Exit For
                Dim fileItemInfo As New FileInfo(filePath)
                Dim attributes As FileAttributes = fileItemInfo.Attributes And (FileAttributes.Hidden Or FileAttributes.System)

                Dim item As New ListViewItem(fileItemInfo.Name)
                ' Size is the raw byte count with no grouping; SortListViewItems parses it back as
                ' a Long.
                item.SubItems.Add(fileItemInfo.Length.ToString()) ' Size
                item.SubItems.Add(fileItemInfo.LastWriteTime.ToString("G")) ' Date Modified
                ' Type is the extension without its dot, for example "txt" for notes.txt; a file
                ' without an extension gets an empty type.
                item.SubItems.Add(fileItemInfo.Extension.TrimStart("."c)) ' Type

                ' Add conditional formatting for hidden or system files
                Dim isHidden As Boolean = (fileItemInfo.Attributes And FileAttributes.Hidden) <> 0
                Dim isSystem As Boolean = (fileItemInfo.Attributes And FileAttributes.System) <> 0
                If isHidden OrElse isSystem Then
                    item.ForeColor = Color.Gray ' Faded text
                    item.Font = New Font("Segoe UI", 9, FontStyle.Italic) ' Use italic font
                End If

                Dim key As String = fileItemInfo.FullName
                If Not imageListIcons.Images.ContainsKey(key) Then
                    Dim itemIcon As Icon = GetIcon(filePath, False)
                    If itemIcon IsNot Nothing Then
                        ' The image list belongs to the UI thread, which paints from it.
                        ListViewFiles.Invoke(Sub() imageListIcons.Images.Add(key, itemIcon))
                    End If
                End If
                item.ImageKey = key

                items.Add(item)

                If Not cancellationToken.IsCancellationRequested Then
                    ProgressBarLoading.Invoke(Sub() ProgressBarLoading.Increment(1))
                End If

            Next

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
        ' Reached after both loops and after an exception. SetProgressBarVisibility does its own
        ' marshalling, so it can be called from this worker thread; the caller's finally block
        ' hides the bar again.
        SetProgressBarVisibility(False)
        Return items
    End Function
    ''' <summary>
    ''' Keeps the progress bar and the path label in opposite visibility, since they share the
    ''' footer. When called off the UI thread it re-invokes itself there. The disposed and handle
    ''' checks skip the update while the form is closing or before the bar has a window.
    ''' </summary>
    Private Sub SetProgressBarVisibility(isVisible As Boolean)
        If ProgressBarLoading.InvokeRequired Then
            ProgressBarLoading.Invoke(New Action(Of Boolean)(AddressOf SetProgressBarVisibility), isVisible)
        Else
            If Not Me.IsDisposed AndAlso ProgressBarLoading.IsHandleCreated Then
                ProgressBarLoading.Visible = isVisible
                labelPath.Visible = Not isVisible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marshals like SetProgressBarVisibility; a value outside Minimum to Maximum makes the
    ''' ProgressBar throw.
    ''' </summary>
    Private Sub SetProgressBarValue(value As Integer)
        If ProgressBarLoading.InvokeRequired Then
            ProgressBarLoading.Invoke(New Action(Of Integer)(AddressOf SetProgressBarValue), value)
        Else
            If Not Me.IsDisposed Then
                ProgressBarLoading.Value = value
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the bar's upper bound to the folder's entry count, so each Increment(1) from
    ''' LoadDirectoryItems is one entry; an empty folder sets it to 0.
    ''' </summary>
    Private Sub SetProgressBarMax(value As Integer)
        If ProgressBarLoading.InvokeRequired Then
            ProgressBarLoading.Invoke(New Action(Of Integer)(AddressOf SetProgressBarMax), value)
        Else
            If Not Me.IsDisposed Then
                ProgressBarLoading.Maximum = value
            End If
        End If
    End Sub

    Private Sub ListViewFiles_RetrieveVirtualItem(sender As Object, e As RetrieveVirtualItemEventArgs) Handles ListViewFiles.RetrieveVirtualItem

        Try
            If e.ItemIndex >= 0 AndAlso e.ItemIndex < directoryItems.Count Then
                Dim item As ListViewItem = directoryItems(e.ItemIndex)
                e.Item = item
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Cancels running loads, pastes and deletes before the form goes away; loops that check the
    ''' token stop at their next check.
    ''' </summary>
    Private Sub Explorer_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If cts IsNot Nothing Then
            cts.Cancel()
            cts.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Collects the Process objects returned by launches in this class, each also written to the
    ''' debug log.
    ''' </summary>
    Private startedProcesses As New List(Of Process)

    ''' <summary>
    ''' Launches a command line typed by the user or built by a tool button. If the text starts with
    ''' a quote, the program name runs up to the first quote followed by a space; otherwise it runs
    ''' up to the first space. Shell execution lets documents, .msc and .cpl files open through
    ''' their associations.
    ''' </summary>
    Private Sub StartRun(appstart As String)
        Try
            ' Create a ProcessStartInfo object
            Dim startInfo As New ProcessStartInfo

            ' Separate the file path and arguments
            If appstart.StartsWith("""") AndAlso appstart.Contains("""") Then
                ' Example: "C:\Program Files\App\a.exe" -x finds the closing quote before the
                ' space, so the name is C:\Program Files\App\a.exe and the arguments are -x. A
                ' quoted name with nothing after it has no quote-space pair, so the whole text
                ' without its quotes becomes the name.
                Dim endQuoteIndex As Integer = appstart.IndexOf(""" ", StringComparison.Ordinal)
                If endQuoteIndex > 0 Then
                    startInfo.FileName = appstart.Substring(0, endQuoteIndex + 1).Trim(""""c)
                    startInfo.Arguments = appstart.Substring(endQuoteIndex + 2).Trim()
                Else
                    startInfo.FileName = appstart.Trim(""""c)
                End If
            Else
                ' Example: notepad.exe notes.txt splits into notepad.exe and notes.txt; an
                ' unquoted path that itself contains a space is split at that space as well.
                Dim firstSpaceIndex As Integer = appstart.IndexOf(" "c)
                If firstSpaceIndex > 0 Then
                    startInfo.FileName = appstart.Substring(0, firstSpaceIndex).Trim()
                    startInfo.Arguments = appstart.Substring(firstSpaceIndex + 1).Trim()
                Else
                    startInfo.FileName = appstart
                End If
            End If

            ' Check if the current process has administrative privileges
            Dim principal As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
            ' An elevated process starts the program in the program's own folder, otherwise in the
            ' user profile; for a bare name such as cmd.exe the folder part is an empty string.
            Dim isAdmin As Boolean = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)


            ' Set the working directory
            startInfo.WorkingDirectory = If(isAdmin, Path.GetDirectoryName(startInfo.FileName), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))
            startInfo.UseShellExecute = True

            ' Start the process
            Dim newProcess As Process = Process.Start(startInfo)
            ' Shell execution can return Nothing when no new process is started for the request,
            ' so only real Process objects are recorded.
            If newProcess IsNot Nothing Then
                startedProcesses.Add(newProcess)
                DebugLogger.AppendDebugMessage("Added process to list: " & newProcess.ProcessName & " (ID: " & newProcess.Id & ")")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub StartRunElevated(appstart As String)
        Try
            ' Create a ProcessStartInfo object
            Dim startInfo As New ProcessStartInfo

            ' Separate the file path and arguments
            If appstart.Contains(" "c) AndAlso
           appstart.StartsWith("""") AndAlso
           appstart.EndsWith("""") Then
                Dim endQuoteIndex As Integer = appstart.IndexOf(""" ", StringComparison.Ordinal)

                If endQuoteIndex > 0 Then
                    startInfo.FileName = appstart.Substring(0, endQuoteIndex + 1).Trim()
                    startInfo.Arguments = appstart.Substring(endQuoteIndex + 2).Trim()
                Else
                    startInfo.FileName = appstart
                End If
            Else
                Dim firstSpaceIndex As Integer = appstart.IndexOf(" "c)

                If firstSpaceIndex > 0 Then
                    startInfo.FileName = appstart.Substring(0, firstSpaceIndex).Trim()
                    startInfo.Arguments = appstart.Substring(firstSpaceIndex + 1).Trim()
                Else
                    startInfo.FileName = appstart
                End If
            End If

            startInfo.UseShellExecute = True

            ' Start the process
            Dim newProcess As Process = Process.Start(startInfo)
            If newProcess IsNot Nothing Then
                startedProcesses.Add(newProcess)
                DebugLogger.AppendDebugMessage("Added process to list: " & newProcess.ProcessName & " (ID: " & newProcess.Id & ")")
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("StartRunElevated: " & ex.Message)
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the file carries a signing certificate that is within its validity dates
    ''' and whose chain builds with online revocation checking across the whole chain. An unsigned
    ''' file makes the certificate load throw a CryptographicException, which gives False; other
    ''' exceptions, such as one for a missing file, reach the caller. Online revocation checking can
    ''' need network access and make this call slow.
    ''' </summary>
    Public Function IsFileSignedAndValid(filePath As String) As Boolean
        Try
            ' Load the certificate from the signed file
            Dim cert As New X509Certificate2(X509Certificate.CreateFromSignedFile(filePath))

            ' Get certificate validity dates
            Dim certValidFrom As DateTime = cert.NotBefore
            Dim certValidTo As DateTime = cert.NotAfter

            ' Check if the current date is within the certificate validity period
            Dim currentDate As DateTime = DateTime.UtcNow
            ' The certificate's own dates are checked before the chain, so a signer outside its
            ' validity period returns False without any revocation lookup.
            If currentDate < certValidFrom OrElse currentDate > certValidTo Then
                Return False
            End If

            ' Validate the certificate chain
            Dim chain As New X509Chain()
            ' Configure chain policy
            chain.ChainPolicy.RevocationMode = X509RevocationMode.Online
            chain.ChainPolicy.RevocationFlag = X509RevocationFlag.EntireChain
            chain.ChainPolicy.VerificationFlags = X509VerificationFlags.NoFlag

            ' Build the chain and check its validity
            If Not chain.Build(cert) Then
                Return False
            End If

            ' The certificate is valid if it passes all checks
            Return True
        Catch ex As System.Security.Cryptography.CryptographicException
            ' Handle certificate errors
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the file's folder starts with the system, Program Files or Program Files (x86)
    ''' folder, compared without regard to case; subfolders at any depth count. Example: C:\Program
    ''' Files\App\bin\a.exe lies under Program Files, so it counts as inside a listed folder.
    ''' </summary>
    Private Function IsInTrustedFolder(filePath As String) As Boolean
        ' Define trusted folders
        Dim trustedFolders As String() = {
        Environment.GetFolderPath(Environment.SpecialFolder.System),
        Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles),
        Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
    }

        Dim fileFolder As String = Path.GetDirectoryName(filePath)

        ' Check if the file is in a trusted folder
        Return trustedFolders.Any(Function(folder) fileFolder.StartsWith(folder, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Opens a file from the list. A file with a listed program or script extension prompts first
    ''' if it lies outside the listed system folders or lacks a valid signature, and a No ends the
    ''' call. After that, .exe files start directly, .zip files open in explorer.exe, and everything
    ''' else uses the registry open command or, when there is none, OpenFileWithDefaultApp.
    ''' </summary>
    Private Sub OpenFileWithAssociatedProgram(filePath As String)

        Dim fileExtension As String = Path.GetExtension(filePath).ToLowerInvariant()

        ' Check if the current process has administrative privileges
        Dim principal As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
        Dim isAdmin As Boolean = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)

        ' Define a list of executable file extensions
        Dim executableExtensions As String() = {
        ".exe", ".dll", ".bat", ".cmd", ".vbs", ".js", ".ps1", ".hta", ".msi", ".com", ".scr", ".jar", ".lnk", ".wsf"
    }

        Dim notTrusted As String = ""
        Dim noSignature As String = ""
        ' These checks only build the warning text; the condition below calls both checks again.
        If Not IsInTrustedFolder(filePath) Then
            notTrusted = " (ikke systemmappe) "
        End If
        If Not IsFileSignedAndValid(filePath) Then
            noSignature = " (ugyldig sertifikat) "
        End If

        ' Check if the file extension is in the list of executable extensions
        If executableExtensions.Contains(fileExtension) And (Not IsInTrustedFolder(filePath) Or Not IsFileSignedAndValid(filePath)) Then
            Dim result As DialogResult = MessageBox.Show($"Vil du starte {filePath}?" & notTrusted & noSignature, "Wellenia Assist", MessageBoxButtons.YesNo, MessageBoxIcon.Warning)
            If result <> DialogResult.Yes Then
                DebugLogger.AppendDebugMessage($"Execution of the file was canceled: {filePath}")
                Exit Sub
            End If
        End If


        ' Get the associated program from the registry
        Dim associatedProgram As String = GetAssociatedProgram(fileExtension)
        Dim proc As Process

        ' The extension was lowercased at the top, so .EXE also lands here.
        If fileExtension = ".exe" Then
            ' Special handling for .exe files
            Try
                DebugLogger.AppendDebugMessage("Filepath: " & filePath)
                ' Started without the shell, with its own window and its output shown there. The
                ' working directory is chosen below.
                Dim startInfo As New ProcessStartInfo(filePath) With {
                .UseShellExecute = False,
                .RedirectStandardOutput = False,
                .RedirectStandardError = False,
                .CreateNoWindow = False
            }

                startInfo.WorkingDirectory = If(isAdmin, Path.GetDirectoryName(startInfo.FileName), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))

                ' Start the new process
                proc = Process.Start(startInfo)
                If proc IsNot Nothing Then
                    startedProcesses.Add(proc)
                    DebugLogger.AppendDebugMessage("Added process to list: " & proc.ProcessName & " (ID: " & proc.Id & ")")
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Wellenia Assist - 1", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        ElseIf fileExtension = ".zip" Then
            ' Special handling for .zip files
            Try
                ' Open the .zip file with the default Explorer application
                Dim explorerInfo As New ProcessStartInfo("explorer.exe", $"""{filePath}""") With {
                .UseShellExecute = True
            }
                ' explorer.exe is a bare name, so for an elevated process the working directory
                ' becomes an empty string; otherwise it is the user profile.
                explorerInfo.WorkingDirectory = If(isAdmin, Path.GetDirectoryName(explorerInfo.FileName), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))
                proc = Process.Start(explorerInfo)
                If proc IsNot Nothing Then
                    startedProcesses.Add(proc)
                    DebugLogger.AppendDebugMessage("Added process to list: " & proc.ProcessName & " (ID: " & proc.Id & ")")
                End If
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try
        Else
            ' The registry command is split into program and arguments: by the quoted part when it
            ' starts with a quote, otherwise at the first space.
            If Not String.IsNullOrEmpty(associatedProgram) Then
                Me.Cursor = Cursors.Hand

                ' Expand environment variables if present
                associatedProgram = Environment.ExpandEnvironmentVariables(associatedProgram)

                Dim executablePath As String
                Dim arguments As String = ""

                ' Determine if the associated program path is quoted
                If associatedProgram.StartsWith("""") Then
                    ' Handle full path with quotes
                    Dim firstQuote As Integer = associatedProgram.IndexOf("""")
                    ' Example: "C:\Apps\Viewer\v.exe" /open gives executablePath
                    ' C:\Apps\Viewer\v.exe and arguments /open.
                    Dim secondQuote As Integer = associatedProgram.IndexOf("""", firstQuote + 1)
                    executablePath = associatedProgram.Substring(firstQuote + 1, secondQuote - firstQuote - 1).Trim()
                    arguments = associatedProgram.Substring(secondQuote + 1).Trim()
                Else
                    ' Handle full path without quotes or other formats
                    Dim spaceIndex As Integer = associatedProgram.IndexOf(" ")
                    If spaceIndex = -1 Then
                        executablePath = associatedProgram
                    Else
                        executablePath = associatedProgram.Substring(0, spaceIndex).Trim()
                        arguments = associatedProgram.Substring(spaceIndex + 1).Trim()
                    End If
                End If

                ' Replace any placeholder with actual argument
                If arguments.Contains("%1") Then
                    ' %1 is the shell's placeholder for the document path; for example, arguments
                    ' %1 with C:\Docs\a.txt become "C:\Docs\a.txt". Without a placeholder, the
                    ' quoted path is appended after a space.
                    arguments = arguments.Replace("%1", $"""{filePath}""").Trim()
                Else
                    arguments = arguments & " """ & filePath & """"
                End If

                executablePath = Replace(executablePath, "(x86) (x86)", "(x86)")

                ' Logging the extracted values for debugging
                DebugLogger.AppendDebugMessage("Executable Path: " & executablePath)
                DebugLogger.AppendDebugMessage("Arguments: " & arguments)

                Try
                    ' Create a ProcessStartInfo to run the associated program with the file as an argument
                    Dim startInfo As New ProcessStartInfo(executablePath) With {
                    .UseShellExecute = True,
                    .Arguments = arguments
                }
                    startInfo.WorkingDirectory = If(isAdmin, Path.GetDirectoryName(startInfo.FileName), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))

                    proc = Process.Start(startInfo)
                    If proc IsNot Nothing Then
                        startedProcesses.Add(proc)
                        DebugLogger.AppendDebugMessage("Added process to list: " & proc.ProcessName & " (ID: " & proc.Id & ")")
                    End If

                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    DebugLogger.AppendDebugMessage("Failed to open file with associated program: " & ex.Message)
                End Try
            Else
                OpenFileWithDefaultApp(filePath, fileExtension)
            End If

            ' The cursor was set to Hand before the launch and is restored here; the .exe and .zip
            ' branches never change it.
            Me.Cursor = Cursors.Default
        End If
    End Sub

    Public Sub KillTasks()
    End Sub

    ''' <summary>
    ''' Ends the direct children found by a WMI query on ParentProcessID, then the process itself,
    ''' and waits for each one to exit. Grandchildren are not searched. A failure to end a child or
    ''' the parent is logged and skipped; only the query itself can throw to the caller.
    ''' </summary>
    Public Shared Sub KillProcessAndChildren(processId As Integer)
        ' Get child processes
        Dim searcher As New ManagementObjectSearcher($"Select * From Win32_Process Where ParentProcessID={processId}")
        Dim processCollection As ManagementObjectCollection = searcher.Get()

        ' Iterate through child processes and kill them
        For Each proc As ManagementObject In processCollection
            ' ProcessID comes back from WMI as an unsigned value, so it is converted to Integer.
            Dim childProcessId As Integer = Convert.ToInt32(proc("ProcessID"))
            Dim childProc As Process = Nothing
            Try
                childProc = Process.GetProcessById(childProcessId)
                childProc.Kill()
                childProc.WaitForExit() ' Ensure the process is completely terminated
                DebugLogger.AppendDebugMessage($"Child process killed: {childProc.ProcessName} (ID: {childProcessId})")
            Catch ex As Exception
                DebugLogger.AppendDebugMessage($"Failed to kill child process (ID: {childProcessId}): {ex.Message}")
            End Try
        Next

        ' Kill the parent process
        Try
            Dim parentProc As Process = Process.GetProcessById(processId)
            parentProc.Kill()
            parentProc.WaitForExit() ' Ensure the process is completely terminated
            DebugLogger.AppendDebugMessage($"Parent process killed: {parentProc.ProcessName} (ID: {processId})")
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"Failed to kill parent process (ID: {processId}): {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Runs taskkill with /F for the process id, without a window or the shell, and waits for
    ''' taskkill to finish. The success line is logged once taskkill exits, whatever its exit code;
    ''' only a failure to start it is logged as a failure.
    ''' </summary>
    Public Shared Sub ForceKillProcessById(processId As Integer)
        Try
            Process.Start(New ProcessStartInfo("taskkill", $"/PID {processId} /F") With {
            .CreateNoWindow = True,
            .UseShellExecute = False
        }).WaitForExit()
            DebugLogger.AppendDebugMessage($"Process forcefully killed with taskkill: PID {processId}")
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"Failed to forcefully kill process with taskkill: PID {processId}. Error: {ex.Message}")
        End Try
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        MyBase.OnFormClosing(e)
        KillTasks()
    End Sub

    ''' <summary>
    ''' Images and PDFs open in the executable at a fixed path under %ProgramFiles(x86)%, with the
    ''' file path passed quoted as the argument; every other extension shows the Open With dialog.
    ''' It expects the lowercased extension that OpenFileWithAssociatedProgram passes.
    ''' </summary>
    Private Sub OpenFileWithDefaultApp(filePath As String, fileExtension As String)
        Try
            ' Check if the current process has administrative privileges
            Dim principal As New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
            Dim isAdmin As Boolean = principal.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator)
            Dim proc As Process

            ' Determine the appropriate application to open the file
            Select Case fileExtension
                Case ".pdf", ".jpg", ".jpeg", ".png", ".bmp", ".gif", ".tiff", ".webp"
                    Dim applicationPath As String = Environment.ExpandEnvironmentVariables("%ProgramFiles(x86)%\Microsoft\Edge\Application\msedge.exe")
                    ' The path is quoted so that a path with spaces reaches the program as one
                    ' argument.
                    filePath = """" & filePath & """"
                    DebugLogger.AppendDebugMessage(filePath)
                    DebugLogger.AppendDebugMessage(applicationPath)
                    Dim startInfo As New ProcessStartInfo(applicationPath) With {
                         .Arguments = filePath,
                         .UseShellExecute = True
                     }
                    startInfo.WorkingDirectory = If(isAdmin, Path.GetDirectoryName(startInfo.FileName), Environment.GetFolderPath(Environment.SpecialFolder.UserProfile))
                    proc = Process.Start(startInfo)
                    If proc IsNot Nothing Then
                        startedProcesses.Add(proc)
                        DebugLogger.AppendDebugMessage("Added process to list: " & proc.ProcessName & " (ID: " & proc.Id & ")")
                    End If
                Case Else
                    OpenFileWithDefaultAppDialogBox(filePath, fileExtension)
            End Select

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            DebugLogger.AppendDebugMessage("Failed to open file: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Opens the shell's Open With dialog for the file through rundll32. ShellExecute returns a
    ''' value above 32 on success, so 32 or less means the dialog did not start.
    ''' </summary>
    Private Sub OpenFileWithDefaultAppDialogBox(filePath As String, fileExtension As String)
        Try
            Dim result = ShellExecute(IntPtr.Zero, "open", "rundll32.exe", $"shell32.dll,OpenAs_RunDLL {filePath}", "", 5) ' SW_SHOW = 5

            If result.ToInt64() <= 32 Then
                MessageBox.Show("Failed to open the 'Open With' dialog.")
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Escape closes the form from any focused control, because ProcessCmdKey runs before the
    ''' control's own key handling; returning True stops the key there.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Try
            If keyData = Keys.Escape Then
                Me.Close()
                Return True
            End If
        Catch
            ' Suppress the beep by handling the exception
        End Try
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Keyboard commands for the list. Each check is a separate If, so a key that meets several
    ''' conditions runs all of them in order: Ctrl+Alt+V is marked handled first and, with a folder
    ''' open, still meets the Ctrl+V test further down. Any exception is swallowed.
    ''' </summary>
    Private Sub ListViewFiles_KeyDown(sender As Object, e As KeyEventArgs) Handles ListViewFiles.KeyDown
        Try
            ' Ctrl + Alt + V
            If e.Control AndAlso e.Alt AndAlso e.KeyCode = Keys.V Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
            ' Handle Backspace key to navigate to the parent directory
            If e.KeyCode = Keys.Back AndAlso Not String.IsNullOrEmpty(currentPath) Then
                ' GetParent of a drive root such as C:\ gives Nothing, which leads to the drive
                ' list. Otherwise the parent is loaded without being awaited, so the handler
                ' returns while loading continues.
                Dim parentDirectory As String = System.IO.Directory.GetParent(currentPath)?.FullName
                If parentDirectory IsNot Nothing Then
                    LoadDirectoryContentsAsync(parentDirectory, cts.Token)
                Else
                    ShowRootDirectories()
                    currentPath = String.Empty
                End If
            End If

            ' Handle Ctrl+C to copy selected items
            If e.Control AndAlso e.KeyCode = Keys.C Then
                CopySelectedFilesToClipboardLOCAL()
            End If

            ' Alt+Enter - Viser egenskaper for valgt element
            If e.Alt AndAlso e.KeyCode = Keys.Enter Then
                ShowPropertiesForSelectedItems()
                e.Handled = True
            End If

            ' Delete key - Prompt before deleting selected items. Not in the drive list, where a
            ' row is a whole drive.
            If e.KeyCode = Keys.Delete AndAlso Not String.IsNullOrEmpty(currentPath) Then
                If MessageBox.Show("Er du sikker på at du vil slette valgte elementer?", "Bekreft sletting", MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                    DeleteSelectedItems(cts.Token)
                End If
                ListViewFiles.Focus() ' Hold fokus på ListView
            End If

            ' F2 - Enable label edit
            If e.KeyCode = Keys.F2 AndAlso ListViewFiles.SelectedItems.Count = 1 Then
                Dim selectedItem As ListViewItem = ListViewFiles.SelectedItems(0)
                ' In the drive list currentPath is empty, so a row C:\ combines to C:\, exists as
                ' a directory and equals its own root, and the test below refuses the edit. Folder
                ' and file names inside a folder pass the test.
                Dim itemPath As String = System.IO.Path.Combine(currentPath, selectedItem.Text)
                ' Tillat ikke omdøping av rotmapper
                If selectedItem.Text <> "..." AndAlso (Not Directory.Exists(itemPath) OrElse System.IO.Path.GetPathRoot(itemPath) <> itemPath) Then
                    selectedItem.BeginEdit()
                End If
            End If

            ' F5 - Refresh current directory
            If e.KeyCode = Keys.F5 Then
                ' Like the other handlers here, the refresh is started and not awaited.
                RefreshCurrentDirectory(cts.Token)
            End If

            ' Ctrl + V, only into a folder (the drive list has none)
            If e.Control AndAlso e.KeyCode = Keys.V AndAlso Not String.IsNullOrEmpty(currentPath) Then
                PasteFilesAndFolders(cts.Token)
            End If
        Catch
            ' Suppress the beep by handling the exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the file drop list on the clipboard into currentPath, files with overwrite and
    ''' folders recursively through CopyDirectory, then reloads the folder. More than one entry asks
    ''' first, with No as the default button; a single entry is copied at once. The Preferred
    ''' DropEffect is not read, so entries are copied even when the source marked them for moving.
    ''' </summary>
    Private Sub PasteFilesAndFolders(cancellationToken As System.Threading.CancellationToken)
        Try
            If cancellationToken.IsCancellationRequested Then Exit Sub

            If Clipboard.ContainsFileDropList() Then
                Dim droppedFiles As System.Collections.Specialized.StringCollection = Clipboard.GetFileDropList()

                If droppedFiles.Count > 1 Then
                    If MessageBox.Show($"Ønsker du å kopiere {droppedFiles.Count} elementer til {currentPath}?",
                                       "Bekreft lim inn", MessageBoxButtons.YesNo, MessageBoxIcon.Question,
                                       MessageBoxDefaultButton.Button2) = DialogResult.No Then
                        ' User chose not to paste
                        Exit Sub
                    End If
                End If
                ' Native paste logic
                For Each filePath As String In droppedFiles
                    ' Example: C:\Src\a.txt pasted into D:\Work becomes D:\Work\a.txt and replaces
                    ' any file of that name.
                    Dim destPath As String = System.IO.Path.Combine(currentPath, System.IO.Path.GetFileName(filePath))

                    ' An entry that is neither an existing file nor an existing folder is skipped
                    ' without a message.
                    If System.IO.File.Exists(filePath) Then
                        System.IO.File.Copy(filePath, destPath, True)
                    ElseIf System.IO.Directory.Exists(filePath) Then
                        CopyDirectory(filePath, destPath, cancellationToken)
                    End If
                Next

                ' Refresh the directory contents after pasting
                LoadDirectoryContentsAsync(currentPath, cancellationToken)
            Else
                MessageBox.Show("Clipboard does not contain any files or folders to paste.", "Paste", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Copies a folder tree depth-first, the files of each level before its subfolders, creating
    ''' folders as needed and overwriting files. Each call has its own Try, so an error in one
    ''' subfolder shows a message while its siblings are still copied. Cancellation stops the
    ''' current level and returns.
    ''' </summary>
    Private Sub CopyDirectory(sourceDir As String, destDir As String, cancellationToken As System.Threading.CancellationToken)
        Try
            If cancellationToken.IsCancellationRequested Then Exit Sub

            ' Create the destination directory if it does not exist
            System.IO.Directory.CreateDirectory(destDir)

            ' Copy files
            For Each filePath As String In System.IO.Directory.GetFiles(sourceDir)
                If cancellationToken.IsCancellationRequested Then Exit For
                Dim destFilePath As String = System.IO.Path.Combine(destDir, System.IO.Path.GetFileName(filePath))
                System.IO.File.Copy(filePath, destFilePath, True)
            Next

            ' Copy directories recursively
            For Each dirPath As String In System.IO.Directory.GetDirectories(sourceDir)
                If cancellationToken.IsCancellationRequested Then Exit For
                Dim destDirPath As String = System.IO.Path.Combine(destDir, System.IO.Path.GetFileName(dirPath))
                CopyDirectory(dirPath, destDirPath, cancellationToken)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Renames the file or folder on disk after an in-place edit. A null label means the edit was
    ''' cancelled and an unchanged label needs no work; both cancel, so the row keeps its text. A
    ''' failed move shows the error and cancels the edit. A name that matches neither a folder nor a
    ''' file leaves the disk untouched while the row shows the new text.
    ''' </summary>
    Private Sub ListViewFiles_AfterLabelEdit(sender As Object, e As LabelEditEventArgs) Handles ListViewFiles.AfterLabelEdit
        If e.Label Is Nothing OrElse e.Label = ListViewFiles.Items(e.Item).Text Then
            e.CancelEdit = True
            Return
        End If

        Dim oldName As String = ListViewFiles.Items(e.Item).Text
        Dim oldPath As String = System.IO.Path.Combine(currentPath, oldName)
        Dim newPath As String = System.IO.Path.Combine(currentPath, e.Label)

        Try
            If Directory.Exists(oldPath) Then
                Directory.Move(oldPath, newPath)
            ElseIf File.Exists(oldPath) Then
                ' Directory.Move and File.Move throw when the new name already exists, which leads
                ' to the message and the cancelled edit.
                File.Move(oldPath, newPath)
            End If
        Catch ex As Exception
            MessageBox.Show($"Failed to rename '{oldName}': {ex.Message}", "Rename Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            e.CancelEdit = True
        End Try
    End Sub

    ''' <summary>
    ''' Deletes each selected row's folder, with all its contents, or file, and removes the row; an
    ''' error shows a message for that item. Cancellation returns before the count label is
    ''' refreshed.
    ''' </summary>
    Private Sub DeleteSelectedItems(cancellationToken As System.Threading.CancellationToken)
        For Each item As ListViewItem In ListViewFiles.SelectedItems
            If cancellationToken.IsCancellationRequested Then Exit Sub
            Dim itemPath As String = System.IO.Path.Combine(currentPath, item.Text)
            Try
                If Directory.Exists(itemPath) Then
                    ' True removes the folder together with everything inside it; without it a
                    ' non-empty folder would throw.
                    Directory.Delete(itemPath, True)
                ElseIf File.Exists(itemPath) Then
                    File.Delete(itemPath)
                End If
                ' Remove the deleted item from the list
                ListViewFiles.Items.Remove(item)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Next

        UpdateTotalItemCountLabel()
    End Sub

    ''' <summary>
    ''' Reads the count from disk rather than from the rows, so the "..." row is not included.
    ''' </summary>
    Private Sub UpdateTotalItemCountLabel()
        ' Calculate the total number of files and directories in the current path
        Dim totalCount As Integer = System.IO.Directory.GetDirectories(currentPath).Length + System.IO.Directory.GetFiles(currentPath).Length
        ' Update the total count label
        labelTotalCount.Text = $"Total items: {totalCount}"
    End Sub

    ' Vis egenskaper for valgte filer og mapper
    Private Sub ShowPropertiesForSelectedItems()
        Try
            ' The properties dialog opens only for a single selection; with several rows or none
            ' selected, nothing happens.
            If ListViewFiles.SelectedItems.Count = 1 Then
                For Each item As ListViewItem In ListViewFiles.SelectedItems
                    Dim itemPath As String = System.IO.Path.Combine(currentPath, item.Text)
                    ShowPropertiesDialog(itemPath)
                Next
            End If
        Catch ex As Exception

        End Try
    End Sub

    ' Structure for SHELLEXECUTEINFO
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure SHELLEXECUTEINFO
        ''' <summary>
        ''' Fields follow the native structure's order, as sequential layout requires; cbSize must
        ''' hold the marshalled size so the shell can read the layout.
        ''' </summary>
        Public cbSize As Integer
        Public fMask As Integer
        Public hwnd As IntPtr
        Public lpVerb As String
        Public lpFile As String
        Public lpParameters As String
        Public lpDirectory As String
        Public nShow As Integer
        Public hInstApp As IntPtr
        Public lpIDList As IntPtr
        Public lpClass As String
        Public hkeyClass As IntPtr
        Public dwHotKey As Integer
        Public hIcon As IntPtr
        Public hProcess As IntPtr
    End Structure

    ' Declaration for ShellExecuteEx
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function ShellExecuteEx(ByRef lpExecInfo As SHELLEXECUTEINFO) As Boolean
    End Function

    ' Declaration for ShellExecute
    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function ShellExecute(hwnd As IntPtr, lpOperation As String, lpFile As String, lpParameters As String, lpDirectory As String, nShowCmd As Integer) As IntPtr
    End Function

    ''' <summary>
    ''' Tells ShellExecuteEx to use the item's shell menu, which the properties verb needs.
    ''' </summary>
    Private Const SEE_MASK_INVOKEIDLIST As Integer = &HC
    Private Const SW_SHOW As Integer = 5

    ''' <summary>
    ''' Opens the shell's properties sheet for a path. A False return from ShellExecuteEx shows a
    ''' message, and exceptions are swallowed.
    ''' </summary>
    Private Sub ShowPropertiesDialog(filePath As String)
        Try
            ' Vis egenskapsvinduet for den valgte filen eller mappen

            Dim shellInfo As New SHELLEXECUTEINFO()
            shellInfo.cbSize = Marshal.SizeOf(shellInfo)
            shellInfo.lpVerb = "properties"
            shellInfo.lpFile = filePath
            shellInfo.nShow = SW_SHOW
            shellInfo.fMask = SEE_MASK_INVOKEIDLIST

            If Not ShellExecuteEx(shellInfo) Then
                ' Handle error if ShellExecuteEx fails
                MessageBox.Show("Failed to display properties dialog.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' Puts the selected rows on the clipboard as a file drop list that shell paste understands,
    ''' plus two extra formats: Preferred DropEffect as the 4-byte value 1 (copy), and the origin
    ''' tag that ClipboardHasOriginTag checks. Paths that no longer exist are dropped and duplicates
    ''' are removed ignoring case; if none remain, the clipboard is left unchanged. Passing True to
    ''' SetDataObject keeps the data available after this process ends.
    ''' </summary>
    Private Sub CopySelectedFilesToClipboard()
        Try
            If ListViewFiles.SelectedItems.Count = 0 Then Exit Sub

            ' Build absolute paths
            Dim paths = ListViewFiles.SelectedItems.
        Cast(Of ListViewItem)().
        Select(Function(it) System.IO.Path.Combine(currentPath, it.Text)).
        Where(Function(p) System.IO.File.Exists(p) OrElse System.IO.Directory.Exists(p)).
        Distinct(StringComparer.OrdinalIgnoreCase).
        ToArray()

            If paths.Length = 0 Then Exit Sub

            ' Build FileDropList for native paste
            Dim coll = New System.Collections.Specialized.StringCollection()
            coll.AddRange(paths)

            Dim d = New DataObject()
            d.SetFileDropList(coll)

            ' Add "Preferred DropEffect = Copy" (1)
            Try
                Dim fmtEffect = DataFormats.GetFormat("Preferred DropEffect")
                ' BitConverter gives the little-endian bytes 01 00 00 00, the DWORD form in which
                ' this format is read.
                d.SetData(fmtEffect.Name, False, BitConverter.GetBytes(1UI))
            Catch
                ' ignore if Shell omitter den – ikke kritisk
            End Try

            ' Avsender-tag (permanent hvis du senere vil autorisere "paste in elevated"):
            Try
                Dim fmt = DataFormats.GetFormat(ORIGIN_FMT_NAME_TO_RECEIVER)
                ' ClipboardHasOriginTag tests only whether this format is present, not the value
                ' of this byte.
                d.SetData(fmt.Name, False, New Byte() {1}) ' 1 = tillat flytting i elevert inn-lim
            Catch
            End Try

            Clipboard.SetDataObject(d, True)

            DebugLogger.AppendDebugMessage($"Elevated Explorer: copied {paths.Length} item(s) to clipboard (origin-tagged).")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Works like CopySelectedFilesToClipboard but without the origin tag, so ClipboardHasOriginTag
    ''' returns False after a Ctrl+C copy; both write the same log line.
    ''' </summary>
    Private Sub CopySelectedFilesToClipboardLOCAL()
        Try
            If ListViewFiles.SelectedItems.Count = 0 Then Exit Sub

            ' Build absolute paths
            Dim paths = ListViewFiles.SelectedItems.
        Cast(Of ListViewItem)().
        Select(Function(it) System.IO.Path.Combine(currentPath, it.Text)).
        Where(Function(p) System.IO.File.Exists(p) OrElse System.IO.Directory.Exists(p)).
        Distinct(StringComparer.OrdinalIgnoreCase).
        ToArray()

            If paths.Length = 0 Then Exit Sub

            ' Build FileDropList for native paste
            Dim coll = New System.Collections.Specialized.StringCollection()
            coll.AddRange(paths)

            Dim d = New DataObject()
            d.SetFileDropList(coll)

            ' Add "Preferred DropEffect = Copy" (1)
            Try
                Dim fmtEffect = DataFormats.GetFormat("Preferred DropEffect")
                d.SetData(fmtEffect.Name, False, BitConverter.GetBytes(1UI))
            Catch
                ' ignore if Shell omitter den – ikke kritisk
            End Try

            Clipboard.SetDataObject(d, True)

            DebugLogger.AppendDebugMessage($"Elevated Explorer: copied {paths.Length} item(s) to clipboard (origin-tagged).")

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ' Konstant for å identifisere opphav
    Private Const ORIGIN_FMT_NAME_TO_RECEIVER As String = "Wellenia/ToReceiver"

    ' Sjekk om clipboard har vår opphavsmarkør
    Friend Shared Function ClipboardHasOriginTag() As Boolean
        ' Friend and Shared, so other code in the assembly can test the clipboard without an
        ' instance. Returns False when the clipboard is empty, lacks the format or cannot be read;
        ' autoconvert False means only the exact format name matches.
        Try
            Dim dobj = Clipboard.GetDataObject()
            Return (dobj IsNot Nothing) AndAlso dobj.GetDataPresent(ORIGIN_FMT_NAME_TO_RECEIVER, False)
        Catch
            Return False
        End Try
    End Function

    Private Sub CopySelectedFilesToClipboardOLD()
        Try
            If ListViewFiles.SelectedItems.Count > 0 Then
                ' Create a list to hold selected file paths
                Dim selectedPaths As New List(Of String)

                ' Build full paths for selected items
                For Each item As ListViewItem In ListViewFiles.SelectedItems
                    Dim itemPath As String = System.IO.Path.Combine(currentPath, item.Text)
                    selectedPaths.Add(itemPath)
                Next

                ' Set the clipboard with the file paths
                Dim data As New DataObject()
                data.SetData(DataFormats.FileDrop, True, selectedPaths.ToArray())
                Clipboard.SetDataObject(data, True)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the open command for an extension from HKEY_CLASSES_ROOT: the extension key's default
    ''' value names a ProgID, and that ProgID's shell\open\command default value is the command
    ''' line. Nothing is returned when either key is missing; a missing default value makes ToString
    ''' throw, and the empty Catch turns that into Nothing too.
    ''' </summary>
    Private Function GetAssociatedProgram(fileExtension As String) As String
        Try
            ' Open the registry key for the file extension
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(fileExtension)
                If key IsNot Nothing Then
                    ' Get the program association from the registry
                    Dim progID As String = key.GetValue("").ToString()
                    Using progKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot.OpenSubKey(progID & "\shell\open\command")
                        If progKey IsNot Nothing Then
                            ' Get the associated program command line
                            Dim program As String = progKey.GetValue("").ToString()
                            DebugLogger.AppendDebugMessage("Associated Command for " & progID & ": " & program)
                            Return program
                        Else
                            DebugLogger.AppendDebugMessage("No command key found for file type: " & progID)
                        End If
                    End Using
                Else
                    DebugLogger.AppendDebugMessage("No registry entry found for file extension: " & fileExtension)
                End If
            End Using
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Asks the shell for a file's or folder's icon, small unless largeIcon is True. The native
    ''' handle is cloned into a managed Icon and then destroyed, so the caller owns an icon that
    ''' does not depend on that handle. Nothing means no icon: the call threw, returned zero, or the
    ''' handle could not be wrapped.
    ''' </summary>
    Public Function GetIcon(ByVal filePath As String, ByVal Optional largeIcon As Boolean = False) As Icon
        Dim fi As New SHFILEINFO()
        Dim flags As UInt32 = SHGFI_ICON Or If(Not largeIcon, SHGFI_SMALLICON, SHGFI_LARGEICON)
        Dim result As IntPtr
        Try
            result = SHGetFileInfo(filePath, 0, fi, CType(Marshal.SizeOf(fi), UInt32), flags)
        Catch ex As Exception
            ' No shell icons on this system (shell32 missing): the entry is listed without one.
            Return Nothing
        End Try

        If result = IntPtr.Zero Then
            Return Nothing
        End If

        Try
            Dim resultIcon As Icon = CType(Icon.FromHandle(fi.hIcon).Clone(), Icon)
            DestroyIcon(fi.hIcon)
            Return resultIcon
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sequential layout that mirrors the shell's file-info structure; 260 and 80 are the fixed
    ''' character counts of its display-name and type-name buffers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SHFILEINFO
        Public hIcon As IntPtr
        Public iIcon As Integer
        Public dwAttributes As UInt32
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public szDisplayName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=80)> Public szTypeName As String
    End Structure

    <DllImport("shell32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function SHGetFileInfo(pszPath As String, dwFileAttributes As UInt32, ByRef psfi As SHFILEINFO, cbFileInfo As UInt32, uFlags As UInt32) As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Private Shared Function DestroyIcon(ByVal hIcon As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Example: clicking Size sorts files by size ascending, clicking it again sorts descending,
    ''' and clicking Name next starts ascending again.
    ''' </summary>
    Private Sub ListViewFiles_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles ListViewFiles.ColumnClick
        ' Sortering ved klikk på et spaltehode
        If e.Column = sortColumn Then
            ' Reverse the current sort order if clicking the same column
            sortAscending = Not sortAscending
        Else
            ' Sort by the new column in ascending order
            sortColumn = e.Column
            sortAscending = True
        End If

        ' Perform the sort
        SortListViewItems()
    End Sub

    ''' <summary>
    ''' Reorders the rows as "..." first, then folders, then files. Folders are always ordered by
    ''' name, with only the direction following the current state; files follow the clicked column.
    ''' A list holding exactly one row other than "..." is left as it is.
    ''' </summary>
    Private Sub SortListViewItems()
        Try
            If ListViewFiles.Items.Count = 1 AndAlso ListViewFiles.Items(0).Text <> "..." Then Exit Sub

            ' Preserve the "..." item
            Dim dotDotItem As ListViewItem = Nothing
            ' "..." is taken out before the split and put back first, so it never moves and never
            ' lands among the files because of its "-" type.
            If ListViewFiles.Items.Count > 0 AndAlso ListViewFiles.Items(0).Text = "..." Then
                dotDotItem = ListViewFiles.Items(0)
                ListViewFiles.Items.Remove(dotDotItem)
            End If

            ' Split items into file and folder items
            Dim folderItems As List(Of ListViewItem) = ListViewFiles.Items.Cast(Of ListViewItem)().Where(Function(item) item.SubItems(3).Text = "Filmappe").ToList()
            ' Folder and file rows are told apart by the "Filmappe" text in the fourth column,
            ' which every row has (drive rows leave it empty and sort with the files).
            Dim fileItems As List(Of ListViewItem) = ListViewFiles.Items.Cast(Of ListViewItem)().Where(Function(item) item.SubItems(3).Text <> "Filmappe").ToList()

            ' Sort folders by name, files by the current sorting criteria
            folderItems.Sort(Function(a, b)
                                 If sortAscending Then
                                     Return String.Compare(a.Text, b.Text)
                                 Else
                                     Return String.Compare(b.Text, a.Text)
                                 End If
                             End Function)

            fileItems.Sort(Function(a, b)
                               Dim result As Integer = 0
                               Select Case sortColumn
                                   Case 0 ' Name column
                                       result = String.Compare(a.Text, b.Text)
                                   Case 1 ' Size column
                                       ' Handle file sizes considering spaces
                                       Dim sizeA As Long = 0
                                       Dim sizeB As Long = 0
                                       ' Removing spaces also accepts grouped figures. Text that
                                       ' does not parse, such as a drive row's empty size, counts
                                       ' as 0.
                                       Long.TryParse(a.SubItems(1).Text.Replace(" ", ""), sizeA)
                                       Long.TryParse(b.SubItems(1).Text.Replace(" ", ""), sizeB)
                                       result = sizeA.CompareTo(sizeB)
                                   Case 2 ' Date Modified column
                                       ' Dates that do not match the strict pattern become
                                       ' DateTime.MinValue and sort first in ascending order.
                                       Dim dateA As DateTime = ParseStrictNorwegianDate(a.SubItems(2).Text)
                                       Dim dateB As DateTime = ParseStrictNorwegianDate(b.SubItems(2).Text)
                                       result = dateA.CompareTo(dateB)
                                   Case 3 ' Type column
                                       result = String.Compare(a.SubItems(3).Text, b.SubItems(3).Text)
                               End Select

                               If Not sortAscending Then
                                   result = -result ' Reverse order for descending sort
                               End If
                               Return result
                           End Function)
            ' Clear the ListView and re-add the sorted items
            ListViewFiles.BeginUpdate()
            ' Rows are cleared and re-added between BeginUpdate and EndUpdate, so the list
            ' repaints once.
            ListViewFiles.Items.Clear()
            If dotDotItem IsNot Nothing Then
                ListViewFiles.Items.Add(dotDotItem)
            End If
            ListViewFiles.Items.AddRange(folderItems.ToArray())
            ListViewFiles.Items.AddRange(fileItems.ToArray())
            ListViewFiles.EndUpdate()
        Catch ex As Exception
            MessageBox.Show("Error during sorting: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Accepts only the exact pattern dd.MM.yyyy HH:mm:ss with the nb-NO culture; any other text
    ''' writes a debug line and returns DateTime.MinValue.
    ''' </summary>
    Private Function ParseStrictNorwegianDate(ByVal dateString As String) As DateTime
        Dim norwegianCulture As CultureInfo = CultureInfo.CreateSpecificCulture("nb-NO")
        Dim parsedDate As DateTime

        If DateTime.TryParseExact(dateString, "dd.MM.yyyy HH:mm:ss", norwegianCulture, DateTimeStyles.None, parsedDate) Then
            Return parsedDate
        Else
            Debug.WriteLine($"Unable to parse date '{dateString}' with Norwegian format.")
            ' Return a minimum date value
            Return DateTime.MinValue
        End If
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Runs the command box text, the same as pressing Enter in it.
    ''' </summary>
    Private Sub Button1_Click_1(sender As Object, e As EventArgs) Handles Button1.Click
        If TextBox1.Text <> "" Then StartRun(TextBox1.Text)
    End Sub

    Private Function OnlyFilesSelected(lv As ListView) As Boolean
        ' Mappe er merket med "Filmappe" i SubItems(3) når listen populeres
        If lv.SelectedItems.Count = 0 Then Return False
        ' True only when at least one row is selected and every selected row has four columns, is
        ' not marked Filmappe in the fourth column (ignoring case) and is not the "..." row. Drive
        ' rows have an empty type, so they count as files here.
        Return lv.SelectedItems.Cast(Of ListViewItem)() _
        .All(Function(it) it.SubItems.Count >= 4 AndAlso
                          Not String.Equals(it.SubItems(3).Text, "Filmappe", StringComparison.OrdinalIgnoreCase) AndAlso
                          Not String.Equals(it.Text, "...", StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Polled at the 50 ms interval set in Explorer_Load to keep Button12 in step with the
    ''' selection; On Error Resume Next keeps a failure from interrupting the timer.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        On Error Resume Next
        If OnlyFilesSelected(ListViewFiles) Then
            Button12.Enabled = True
        Else
            Button12.Enabled = False
        End If
    End Sub

    Public overlayForm As TransparentOverlay
    ''' <summary>
    ''' Builds the custom window on load. It restyles and lays out the bottom tool buttons with
    ''' their tooltips and icons, replaces the standard border with a rounded region and a painted
    ''' outline, adds the caption, drag handlers and close button, and sets up the four-column list.
    ''' After a short topmost phase it shows the drive list and starts the selection timer. As an
    ''' Async Sub it returns at the Await, and the rest runs when the delay ends.
    ''' </summary>
    Private Async Sub Explorer_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Created first, before any step that can fail, so later handlers always find a token
        ' source.
        cts = New System.Threading.CancellationTokenSource()

        Try

            Dim buttons As Button() = {Button2, Button3, Button4, Button5, Button6, Button7, Button8, Button9, Button10, Button11, Button12}
            ' Create a ToolTip component
            Dim buttonToolTip As New ToolTip()


            ' Subscribe to the Paint event
            AddHandler Me.Paint, AddressOf Form_Paint

            Try
                Dim i As Integer = 1
                ' Button3 is moved down 27 pixels first; every button's Top is then copied from
                ' it, so the whole row sits at that height.
                Button3.Top = Button3.Top + 27

                For Each btn As Button In buttons
                    If btn IsNot Nothing Then
                        btn.Text = ""
                        btn.Size = New Size(32, 32)
                        btn.Cursor = Cursors.Hand
                        btn.FlatStyle = FlatStyle.Flat
                        btn.FlatAppearance.MouseDownBackColor = Color.Transparent
                        btn.FlatAppearance.MouseOverBackColor = Color.Transparent
                        btn.BackColor = Color.Transparent

                        ' Button_Paint then draws each button's icon in grayscale on the flat,
                        ' transparent button.
                        AddHandler btn.Paint, AddressOf Button_Paint

                        btn.Top = Button3.Top
                        ' Example: once Button3 is 32 wide, i = 2 gives 52 × 2 + 90 = 194 and i =
                        ' 3 gives 246. For i = 1 Button3 has not been resized yet, so Button2's
                        ' position uses Button3's designer width.
                        btn.Left = (Button3.Width + 20) * i + 90
                        ' i counts only buttons that are not Nothing, so while all are present
                        ' cases 1 to 10 map to Button2 through Button11. Button12, as the
                        ' eleventh, gets no tooltip and is moved and restyled later in this
                        ' method.
                        Select Case i
                            Case 1
                                buttonToolTip.SetToolTip(btn, "Oppgavebehandling")
                            Case 2
                                buttonToolTip.SetToolTip(btn, "CMD")
                            Case 3
                                buttonToolTip.SetToolTip(btn, "Systeminformasjon")
                            Case 4
                                buttonToolTip.SetToolTip(btn, "Diskbehandling")
                            Case 5
                                buttonToolTip.SetToolTip(btn, "Kontrollpanel")
                            Case 6
                                buttonToolTip.SetToolTip(btn, "Enhetsbehandling")
                            Case 7
                                buttonToolTip.SetToolTip(btn, "Nettverkstilkoblinger")
                            Case 8
                                buttonToolTip.SetToolTip(btn, "Hendelsesliste")
                            Case 9
                                buttonToolTip.SetToolTip(btn, "Registerredigering")
                            Case 10
                                buttonToolTip.SetToolTip(btn, "Notisblokk")
                        End Select
                        i = i + 1
                    End If
                Next

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End Try

            Try
                Dim appPath As String

                appPath = Path.Combine(Environment.SystemDirectory, "Taskmgr.exe")
                SetButtonIcon(Button2, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "cmd.exe")
                SetButtonIcon(Button3, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "msinfo32.exe")
                SetButtonIcon(Button4, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "diskmgmt.msc")
                SetButtonIcon(Button5, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "control.exe")
                SetButtonIcon(Button6, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "devmgmt.msc")
                SetButtonIcon(Button7, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "ncpa.cpl")
                SetButtonIcon(Button8, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "eventvwr.msc")
                SetButtonIcon(Button9, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "regedit.exe")
                SetButtonIcon(Button10, appPath, 24, 24)

                appPath = Path.Combine(Environment.SystemDirectory, "notepad.exe")
                SetButtonIcon(Button11, appPath, 24, 24)

            Catch ex As Exception
            End Try

            ' The bar starts hidden, which also shows the path label.
            SetProgressBarVisibility(False)
            SetTextBoxPadding(TextBox1, 10, 10)
            ' Enable label editing
            Me.ListViewFiles.LabelEdit = True

            ListViewFiles.Font = New Font("Segoe UI", 10, FontStyle.Regular)
            labelPath.TextAlign = ContentAlignment.MiddleRight
            labelPath.Width = 400
            labelPath.AutoEllipsis = True
            labelPath.AutoSize = False
            ' Both footer labels sit directly under the list; the path label is right-aligned in a
            ' 400-pixel box that ends 8 pixels from the right edge.
            labelPath.Top = ListViewFiles.Top + ListViewFiles.Height
            labelPath.Left = Me.ClientSize.Width - 400 - 8

            AddHandler Me.Paint, AddressOf DrawCustomBorder

            labelTotalCount.Top = ListViewFiles.Top + ListViewFiles.Height
            labelTotalCount.Left = 10

            ' Set the form to have no border
            Me.FormBorderStyle = FormBorderStyle.None
            ' Padding equal to the border width keeps docked children off the painted outline.
            Me.Padding = New Padding(borderWidth)

            ' Set rounded corners
            SetRoundedCorners()
            Me.Invalidate() ' Trigger Paint event

            InitializeTitleBar()

            ' Allow form dragging
            AddHandler Me.MouseDown, AddressOf Form_MouseDown
            AddHandler Me.MouseMove, AddressOf Form_MouseMove
            AddHandler Me.MouseUp, AddressOf Form_MouseUp

            ' Initialize the close button
            closeButton = New Button()
            closeButton.Size = New Size(30, 30) ' Smaller size for aesthetics
            closeButton.Text = "X"
            closeButton.Font = New Font("Segoe UI", 12, FontStyle.Regular)
            closeButton.ForeColor = Color.Black
            closeButton.FlatStyle = FlatStyle.Flat
            closeButton.FlatAppearance.BorderSize = 0
            closeButton.Cursor = Cursors.Hand
            AddHandler closeButton.Click, AddressOf CloseButton_Click
            AddHandler closeButton.MouseEnter, AddressOf CloseButton_MouseEnter
            AddHandler closeButton.MouseLeave, AddressOf CloseButton_MouseLeave


            ' Position the close button in the top-right corner
            PositionCloseButton()
            ' Add the close button to the form
            Me.Controls.Add(closeButton)

            EnableDoubleBuffering(ListViewFiles)

            ' Setup ListView
            ListViewFiles.View = View.Details
            ListViewFiles.FullRowSelect = True
            ListViewFiles.GridLines = True
            ' Non-virtual mode: rows live in Items, which every handler in this class reads and
            ' changes.
            ListViewFiles.VirtualMode = False

            ' Add columns to ListView
            ListViewFiles.Columns.Add("Navn", 350, HorizontalAlignment.Left)
            ListViewFiles.Columns.Add("Størrelse", 100, HorizontalAlignment.Right)
            ListViewFiles.Columns.Add("Endringdato", 150, HorizontalAlignment.Left)
            ListViewFiles.Columns.Add("Type", 100, HorizontalAlignment.Left)

            ' Set image list for ListView icons
            imageListIcons.ImageSize = New Size(16, 16)
            ' Icons in the list are 16×16, matching the small icons GetIcon requests.
            ListViewFiles.SmallImageList = imageListIcons

            ' Keeping the window topmost for 200 ms brings it in front of other windows once, then
            ' returns it to normal stacking.
            Me.TopMost = True

            ' Short delay while the form is shown on top
            Await Task.Delay(200)

            Me.TopMost = False
            ShowRootDirectories()

            Button12.Text = " Last ned "
            Button12.AutoSize = True ' Automatic adjustment for text length

            Button12.FlatStyle = FlatStyle.System
            ' Button12 sits at the left end of the tool row, at x 20 and at the same height as the
            ' other buttons.
            Button12.Location = New Point(20, Button3.Top)

            Timer1.Interval = 50
            Timer1.Start()

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Handles Enter or a double-click on a row. "..." goes to the parent folder, or from a drive
    ''' root to the drive list. A folder loads, after an offer to grant access if it cannot be read,
    ''' and a file opens through OpenFileWithAssociatedProgram.
    ''' </summary>
    Private Async Sub ListViewFiles_ItemActivate(sender As Object, e As EventArgs) Handles ListViewFiles.ItemActivate
        If ListViewFiles.SelectedIndices.Count = 0 Then
            MessageBox.Show("No items available to activate.", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If
        Try
            ' Determine the selected item index and get the item
            Dim selectedIndex As Integer = ListViewFiles.SelectedIndices(0)
            ' SelectedIndices(0) is the lowest selected index, so with several rows selected the
            ' topmost one is activated.
            Dim selectedItem As ListViewItem = ListViewFiles.Items(selectedIndex)

            If selectedItem.Text = "..." Then
                ' Handle the "..." item to go up one directory level
                Dim parentDirectory As String = System.IO.Directory.GetParent(currentPath)?.FullName
                If parentDirectory IsNot Nothing Then
                    Await LoadDirectoryContentsAsync(parentDirectory, cts.Token)
                Else
                    ShowRootDirectories()
                    currentPath = String.Empty
                End If
            Else
                ' Handle normal item activation
                Dim itemPath As String = System.IO.Path.Combine(currentPath, selectedItem.Text)
                If Directory.Exists(itemPath) Then
                    If Not HasAccessToFolder(itemPath) Then
                        Dim result As DialogResult = MessageBox.Show("Du har ikke tilgang til denne mappen. Vil du forsøke å gi deg selv tilgang?", "Wellenia Assist", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                        ' Access is granted only when the user agrees and the process is an
                        ' administrator; a Yes without admin rights shows a notice. In every case
                        ' the folder is then loaded, and LoadDirectoryContentsAsync reports if it
                        ' still cannot be read.
                        If result = DialogResult.Yes AndAlso IsUserAdministrator() Then
                            GrantFolderAccess(itemPath)
                        Else
                            If result = DialogResult.Yes Then MessageBox.Show("Du må være innlogget som administrator.", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                    End If
                    Await LoadDirectoryContentsAsync(itemPath, cts.Token)
                ElseIf File.Exists(itemPath) Then
                    OpenFileWithAssociatedProgram(itemPath)
                End If
            End If
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Du har ikke tilgang til denne mappen.", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    ''' <summary>
    ''' Shows a folder's contents. It first counts the entries to size the progress bar, then clears
    ''' the list, icons and labels, sets currentPath and adds the "..." row. The remaining rows are
    ''' built on a worker thread by LoadDirectoryItems and added as one range. Whatever happens, the
    ''' finally block restores the cursor, hides the bar, re-enables and focuses the list and fills
    ''' the footer labels.
    ''' </summary>
    Private Async Function LoadDirectoryContentsAsync(folderPath As String, cancellationToken As System.Threading.CancellationToken) As Task
        If cancellationToken.IsCancellationRequested Then Exit Function ' Check for cancellation

        Cursor = Cursors.WaitCursor
        If Not cancellationToken.IsCancellationRequested Then
            SetProgressBarVisibility(True)
        End If
        If Not cancellationToken.IsCancellationRequested Then
            SetProgressBarValue(0)
        End If

        Dim isRootPath As Boolean = folderPath.Equals(Directory.GetDirectoryRoot(folderPath), StringComparison.OrdinalIgnoreCase) AndAlso folderPath.Length = 3

        ' Check for items before loading
        Dim itemCount As Integer
        ' The entry count is taken before anything is cleared. An access error here therefore
        ' leaves the current listing, path and image list untouched, and the method returns early.
        ' Only UnauthorizedAccessException and a folder that no longer exists are caught here;
        ' other errors reach the caller.
        Try
            itemCount = Directory.EnumerateFileSystemEntries(folderPath, "*", SearchOption.TopDirectoryOnly).Count()
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Du har ikke tilgang til " & folderPath, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetProgressBarVisibility(False)
            Cursor = Cursors.Default
            Exit Function
        Catch ex As DirectoryNotFoundException
            ' The folder was deleted or renamed since it was shown.
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            SetProgressBarVisibility(False)
            Cursor = Cursors.Default
            Exit Function
        End Try

        labelTotalCount.Text = "Vent litt..."
        labelPath.Text = ""
        ' The list is disabled while the worker runs, so no activation or key command acts on a
        ' half-built listing; the finally block enables it again.
        ListViewFiles.Enabled = False
        ListViewFiles.Items.Clear()
        imageListIcons.Images.Clear()
        ' currentPath changes only here, after the entry count succeeded, so an early exit leaves
        ' the previous folder current.
        Me.currentPath = folderPath
        SetProgressBarMax(itemCount)

        Dim item As New ListViewItem("...") With {
                .ImageKey = "folder"
            }
        item.SubItems.Add("")
        item.SubItems.Add("")
        ' The "..." row's fourth column is "-" rather than empty; SortListViewItems lifts the row
        ' out by its name before sorting.
        item.SubItems.Add("-")
        ' Add the special item as the first item in ListViewFiles
        ListViewFiles.Items.Add(item)

        Try
            ' The rows are built on a thread-pool thread and added here on the UI thread after the
            ' Await, in one AddRange.
            Dim items As List(Of ListViewItem) = Await Task.Run(Function() LoadDirectoryItems(folderPath, cancellationToken))
            ListViewFiles.Items.AddRange(items.ToArray())
            ListViewFiles.SmallImageList = imageListIcons
            ListViewFiles.Refresh() ' Force the ListView to redraw
        Catch ex As UnauthorizedAccessException
            MessageBox.Show("Du har ikke tilgang til " & folderPath, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Finally
            Cursor = Cursors.Default
            SetProgressBarVisibility(False)
            ListViewFiles.Enabled = True

            ' Set focus to the ListView
            If ListViewFiles.Items.Count > 0 Then
                ListViewFiles.Items(0).Selected = True
                ListViewFiles.Select() ' Ensure ListView has focus
            Else
                ListViewFiles.Focus()
            End If

            ' Minus one leaves out the "..." row: a folder with 3 subfolders and 2 files has 6
            ' rows and shows "5 elementer".
            labelTotalCount.Text = $"{ListViewFiles.Items.Count - 1} elementer"
            labelPath.Text = currentPath
        End Try
    End Function

    ''' <summary>
    ''' Reloads currentPath, or shows the drive list when none is set; as an Async Sub, its callers
    ''' do not wait for it.
    ''' </summary>
    Private Async Sub RefreshCurrentDirectory(cancellationToken As System.Threading.CancellationToken)
        If String.IsNullOrEmpty(currentPath) Then
            ShowRootDirectories()
        Else
            Await LoadDirectoryContentsAsync(currentPath, cancellationToken)
        End If
    End Sub

End Class
