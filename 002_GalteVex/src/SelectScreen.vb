' Builds a dialog that captures every attached monitor, shows a scaled thumbnail of each in one
' row, and records which screen the user picks. Load adds a header label and calls
' CreateScreenThumbnails, which captures each screen with CaptureScreenImage, shrinks it with
' ResizeImage and wires the mouse and paint handlers. selectedPictureBoxIndex is the shared
' highlight state: keys move it, PictureBox_Paint draws an orange border on the matching
' thumbnail, and PictureBox_Click, also reached through Enter, fills the public selection
' properties before closing. FormClosing then disposes the thumbnails and controls.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Public Class SelectScreen
    Inherits System.Windows.Forms.Form

    Dim WithEvents yourInfo As New Label()
    Private pictureBoxes As New List(Of PictureBox)()
    Public Property selectedScreen As String
    Public Property SelectedDeviceName As String
    ''' <summary>
    ''' Stays -1 when the dialog closes without a pick, for example through Escape, which clears
    ''' only selectedScreen.
    ''' </summary>
    Public Property SelectedIndex As Integer = -1

    Private Sub SelectScreen_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitializeComponent()
        ' Lets the form's KeyDown see arrow, Tab and Enter keys before any child control handles
        ' them.
        Me.KeyPreview = True
        ' Removes whatever InitializeComponent placed, so the form shows only the label and
        ' thumbnails built here.
        Controls.Clear()
        Try
            Me.FormBorderStyle = FormBorderStyle.FixedDialog
            Me.ShowInTaskbar = False

            yourInfo.Text = "Hvilken skjerm skal deles?"
            yourInfo.Font = New Font("Segoe UI", 12, FontStyle.Regular)
            yourInfo.Location = New System.Drawing.Point(5, 10)
            yourInfo.ForeColor = ColorTranslator.FromHtml("#333")
            yourInfo.AutoSize = True
            yourInfo.Visible = True
            Me.Controls.Add(yourInfo)
            CreateScreenThumbnails()

        Catch ex As Exception

        End Try
        Me.KeyPreview = True

    End Sub

    Private Sub SelectScreen_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Me.Activate()
    End Sub

    Private Sub SelectScreen_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' The controls and the thumbnails go with the dialog.
            For Each pb In pictureBoxes
                pb.Image?.Dispose()
            Next
            ' ToArray takes a snapshot, because disposing a control takes it out of Controls while
            ' the loop is still running.
            For Each c In Controls.Cast(Of Control)().ToArray()
                c.Dispose()
            Next
            Controls.Clear()
            pictureBoxes.Clear()
            ' Reset so that no later paint finds a stale highlight.
            selectedPictureBoxIndex = -1
        Catch ex As Exception
        End Try

    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        ' The base call raises Load, so the thumbnails already exist when the width is set from
        ' the screen count.
        MyBase.OnLoad(e)
        Try
            Dim totalThumbnailWidth As Integer = GetTotalThumbnailWidth()
            Me.Width = totalThumbnailWidth
            PerformLayout()
        Catch ex As Exception
        End Try

    End Sub

    Public Sub CreateScreenThumbnails()
        Dim screens As Screen() = Screen.AllScreens
        Dim thumbnailWidth As Integer = 200
        ' 200 * 9 / 16 gives 112.5, which CInt rounds to the even value 112, a 16:9 thumbnail.
        Dim thumbnailHeight As Integer = CInt(thumbnailWidth * 9 / 16)
        Dim marginX As Integer = 10

        Try
            For i As Integer = 0 To screens.Length - 1
                Dim screen As Screen = screens(i)

                Dim thumbnail As Bitmap = CaptureScreenImage(screen)
                Dim pictureBox As New PictureBox()
                Dim resizedThumbnail As Bitmap = ResizeImage(thumbnail, thumbnailWidth, thumbnailHeight)
                thumbnail.Dispose()
                pictureBox.Image = resizedThumbnail
                pictureBox.SizeMode = PictureBoxSizeMode.StretchImage
                pictureBox.Size = New Size(thumbnailWidth, thumbnailHeight)
                ' Thumbnails sit 210 pixels apart: screen 0 at x=10, screen 1 at x=220, all at
                ' y=40.
                pictureBox.Location = New System.Drawing.Point(marginX + (i * (thumbnailWidth + marginX)), 40)
                ' The device name in Tag is how PictureBox_Click maps a thumbnail back to a
                ' screen.
                pictureBox.Tag = screen.DeviceName
                AddHandler pictureBox.Click, AddressOf PictureBox_Click
                AddHandler pictureBox.MouseEnter, AddressOf PictureBox_MouseEnter
                AddHandler pictureBox.MouseLeave, AddressOf PictureBox_MouseLeave
                AddHandler pictureBox.Paint, AddressOf PictureBox_Paint

                Me.Controls.Add(pictureBox)
                pictureBoxes.Add(pictureBox)

                Dim nameLabel As New Label()
                nameLabel.Text = screen.DeviceName
                nameLabel.AutoSize = True
                nameLabel.ForeColor = ColorTranslator.FromHtml("#645452")
                ' The label sits 5 pixels under its thumbnail, at y = 40 + 112 + 5 = 157.
                nameLabel.Location = New Point(pictureBox.Location.X + thumbnailWidth \ 2 - nameLabel.Width \ 2 + 30, pictureBox.Location.Y + thumbnailHeight + 5)
                nameLabel.TextAlign = ContentAlignment.MiddleCenter
                Me.Controls.Add(nameLabel)
            Next

            If pictureBoxes.Count > 0 Then
                ' Preselecting the first thumbnail lets Enter choose a screen without any arrow
                ' key being pressed.
                selectedPictureBoxIndex = 0
                UpdateSelectedPictureBox()
            End If
        Catch ex As Exception
        End Try

    End Sub



    Private selectedPictureBoxIndex As Integer = -1

    Public Function GetTotalThumbnailWidth() As Integer
        Dim thumbnailWidth As Integer = 200
        Dim marginX As Integer = 10

        Dim screens = Screen.AllScreens
        ' Must match the layout in CreateScreenThumbnails; two screens give 210 * 2 + 50 = 470
        ' pixels.
        Dim totalWidth As Integer = (thumbnailWidth + marginX) * screens.Length + 50

        Return totalWidth
    End Function

    Private Sub PictureBox_Click(sender As Object, e As EventArgs)
        Try
            Dim clickedPictureBox As PictureBox = DirectCast(sender, PictureBox)

            Dim deviceName As String = CStr(CType(sender, Control).Tag)
            ' The index is looked up again in Screen.AllScreens by name and is -1 if no current
            ' screen has that device name.
            Dim screenIndex As Integer = Array.FindIndex(Screen.AllScreens, Function(s) s.DeviceName.Equals(deviceName, StringComparison.OrdinalIgnoreCase))

            Dim index As Integer = pictureBoxes.IndexOf(clickedPictureBox)
            selectedPictureBoxIndex = index
            UpdateSelectedPictureBox()

            SelectedDeviceName = deviceName
            SelectedIndex = screenIndex

            ' selectedScreen carries the screen index as text, e.g. "1" for the second screen, or
            ' Nothing when the lookup failed.
            selectedScreen = If(screenIndex >= 0, screenIndex.ToString(), Nothing)

            Me.Close()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub PictureBox_Paint(sender As Object, e As PaintEventArgs)
        Try
            Dim pictureBox As PictureBox = DirectCast(sender, PictureBox)
            Dim borderThickness As Integer = 5

            ' Each thumbnail compares its own list position with the selection, which is why
            ' UpdateSelectedPictureBox invalidates all of them.
            If pictureBoxes.IndexOf(pictureBox) = selectedPictureBoxIndex Then
                Dim borderColor As Color = Color.Orange
                Using borderPen As New Pen(borderColor, borderThickness)
                    e.Graphics.DrawRectangle(borderPen, 0, 0, pictureBox.Width - 1, pictureBox.Height - 1)
                End Using
            End If
        Catch ex As Exception
        End Try

    End Sub

    Private Sub UpdateSelectedPictureBox()
        Try
            For i As Integer = 0 To pictureBoxes.Count - 1
                pictureBoxes(i).Invalidate()
            Next
        Catch ex As Exception
        End Try

    End Sub

    Private Sub PictureBox_MouseEnter(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.Hand
    End Sub

    Private Sub PictureBox_MouseLeave(sender As Object, e As EventArgs)
        Me.Cursor = Cursors.Default
    End Sub
    Private Sub SelectScreen_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        Try
            If e.KeyCode = Keys.Right Then
                ' Wraps around: with three thumbnails Right moves from 2 to 0, and Left moves from
                ' 0 to (0 - 1 + 3) Mod 3 = 2. With no thumbnails, Mod 0 throws and the Catch below
                ' swallows it.
                selectedPictureBoxIndex = (selectedPictureBoxIndex + 1) Mod pictureBoxes.Count
            ElseIf e.KeyCode = Keys.Left Then
                selectedPictureBoxIndex = (selectedPictureBoxIndex - 1 + pictureBoxes.Count) Mod pictureBoxes.Count
            ElseIf e.KeyCode = Keys.Tab Then
                selectedPictureBoxIndex = (selectedPictureBoxIndex + 1) Mod pictureBoxes.Count
            ElseIf e.KeyCode = Keys.Enter Then
                If selectedPictureBoxIndex >= 0 AndAlso selectedPictureBoxIndex < pictureBoxes.Count Then
                    ' Passes the thumbnail as sender so that Enter sets the same results and
                    ' closes just like a mouse click.
                    PictureBox_Click(pictureBoxes(selectedPictureBoxIndex), EventArgs.Empty)
                End If
            ElseIf e.KeyCode = Keys.Escape Then
                selectedScreen = Nothing
                Me.Close()
            End If

            ' Runs after every key so the border follows the new index, including keys that change
            ' nothing.
            UpdateSelectedPictureBox()
        Catch ex As Exception
        End Try
    End Sub

    Private Function CaptureScreenImage(ByVal screen As Screen) As Bitmap
        Dim bounds As Rectangle = screen.Bounds
        ' Full-resolution bitmap sized to the screen; bounds.X and bounds.Y are desktop
        ' coordinates and can be negative for screens left of or above the primary one.
        Dim screenImage As New Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppArgb)
        Try

            Using g As Graphics = Graphics.FromImage(screenImage)
                g.CopyFromScreen(bounds.X, bounds.Y, 0, 0, bounds.Size, CopyPixelOperation.SourceCopy)
            End Using
        Catch ex As Exception
        End Try

        ' A blank bitmap is still returned if the copy fails, so the caller always receives an
        ' image to resize and dispose.
        Return screenImage
    End Function

    Private Function ResizeImage(ByVal image As Image, ByVal width As Integer, ByVal height As Integer) As Bitmap
        ' A new bitmap that the caller owns; the source image is left alone and is disposed by
        ' CreateScreenThumbnails right after this returns.
        Dim resizedImage As New Bitmap(width, height)
        Try
            Using g As Graphics = Graphics.FromImage(resizedImage)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(image, 0, 0, width, height)
            End Using
        Catch ex As Exception
        End Try

        Return resizedImage
    End Function

End Class
