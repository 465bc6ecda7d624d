Public Class Download

    ' The main window, told when the user cancels the transfer.
    Private ReadOnly assistForm As Form

    Public Sub New(formInstance As Form)
        InitializeComponent()
        assistForm = formInstance
        Try
            TopMost = True
            BackColor = Color.White
            progressPictureBox.BackColor = ColorTranslator.FromHtml("#FEFEFE")
            progressPictureBox.Size = New Size(380, 230)
            progressPictureBox.Location = New Point(0, 0)
            progressPictureBox.BorderStyle = BorderStyle.None
            progressPictureBox.Visible = False
            progressPictureBox.SizeMode = PictureBoxSizeMode.Normal
            AddHandler progressPictureBox.Paint, AddressOf ProgressPictureBox_Paint

            Me.Controls.Add(progressPictureBox)
            Me.Width = progressPictureBox.Width
            Me.Height = progressPictureBox.Height + 50
            progressLabel = New Label()
            progressLabel.AutoSize = True
            progressLabel.Font = New Drawing.Font("Segoe UI", 9, FontStyle.Regular)
            progressLabel.ForeColor = ColorTranslator.FromHtml("#000")
            progressLabel.BackColor = Color.Transparent
            ' Offsets are taken from the 230-pixel picture box height: label at y 95, bar at y
            ' 115, button at y 160.
            progressLabel.Location = New Point(68, progressPictureBox.Height - 135)
            progressLabel.Text = ""
            progressLabel.Visible = True
            progressPictureBox.Controls.Add(progressLabel)
            headingLabel = New Label()
            headingLabel.AutoSize = True
            headingLabel.Font = New Drawing.Font("Segoe UI", 16, FontStyle.Regular)
            headingLabel.ForeColor = ColorTranslator.FromHtml("#000")
            headingLabel.BackColor = Color.Transparent
            headingLabel.Location = New Point(67, 25)
            headingLabel.Text = "Overfører filer"
            headingLabel.Visible = True
            progressPictureBox.Controls.Add(headingLabel)
            progressBar1 = New ProgressBar
            progressBar1.Minimum = 0
            progressBar1.Maximum = 100
            progressBar1.Value = 0
            progressBar1.Size = New Size(220, 25)
            progressBar1.Location = New Point(70, progressPictureBox.Height - 115)
            progressPictureBox.Controls.Add(progressBar1)
            CANCEL_Button.[Text] = "Avbryt"
            CANCEL_Button.Size = New Size(120, 40)
            CANCEL_Button.Cursor = Cursors.Hand
            CANCEL_Button.Location = New Point(130, progressPictureBox.Height - 70)
            CANCEL_Button.Font = New Drawing.Font("Segoe UI", 10)
            CANCEL_Button.ForeColor = ColorTranslator.FromHtml("#8379C1")
            CANCEL_Button.Enabled = True
            ' The Handles clause already attaches it; removed first so a click runs it once.
            RemoveHandler CANCEL_Button.Click, AddressOf CANCEL_Button_Click
            AddHandler CANCEL_Button.Click, AddressOf CANCEL_Button_Click
            progressPictureBox.Controls.Add(CANCEL_Button)

        Catch ex As Exception
            DebugLogger.AppendDebugMessage("Failed to initialize DirectX: " & ex.Message & " | " & ex.StackTrace)
        End Try

    End Sub

    Private Sub ProgressPictureBox_Paint(sender As Object, e As PaintEventArgs)
        Try
            Dim pb As PictureBox = DirectCast(sender, PictureBox)

            Dim borderPen As New Pen(ColorTranslator.FromHtml("#f0f0f0"), 2)
            ' Width and height are reduced by 1 so the right and bottom edges fall inside the
            ' control.
            e.Graphics.DrawRectangle(borderPen, 0, 0, pb.Width - 1, pb.Height - 1)
            borderPen.Dispose()
            Dim image As Image = My.Resources.file_transfer
            Dim x As Integer = 20 ' X coordinate
            Dim y As Integer = 20 ' Y coordinate
            Dim width As Integer = 32 ' Width of the image
            Dim height As Integer = 32 ' Height of the image
            e.Graphics.DrawImage(image, New Rectangle(x, y, width, height))
            ' The resource property makes a new image on every read.
            image.Dispose()
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("ProgressPictureBox_Paint: " & ex.Message & " | " & ex.StackTrace)
        End Try

    End Sub

    Public Sub UpdateProgressBar(value As Integer)
        If progressBar1.InvokeRequired Then
            ' Invoke blocks the worker thread until the UI thread has run this same method again,
            ' so updates are applied in call order.
            progressBar1.Invoke(New Action(Sub() UpdateProgressBar(value)))
            Return
        End If

        ' Values outside Minimum..Maximum are dropped rather than assigned, because
        ' ProgressBar.Value throws for them. With Maximum set to 250, a value of 120 shows about
        ' 48%.
        If value >= progressBar1.Minimum AndAlso value <= progressBar1.Maximum Then
            progressBar1.Value = value
        End If
    End Sub

    Public Sub SetProgressBarMaximum(maxValue As Integer)
        If progressBar1.InvokeRequired Then
            progressBar1.Invoke(New Action(Sub() SetProgressBarMaximum(maxValue)))
            Return
        End If

        ' If the new maximum is below the current Value, ProgressBar lowers Value to match, so the
        ' bar never holds an out-of-range value.
        progressBar1.Maximum = maxValue
    End Sub

    Public Sub UpdateProgressInfo(text As String)
        ' Invoke the UI update to the UI thread
        Try
            If Me.InvokeRequired Then
                Me.Invoke(New Action(Sub()
                                         ' Cancelling hid the button, so every status update makes
                                         ' it visible again.
                                         ShowCancelButton()
                                         progressPictureBox.Visible = True
                                         progressLabel.Text = text
                                         progressPictureBox.BringToFront()
                                     End Sub))
            Else
                ' Update the UI control
                ShowCancelButton()
                progressPictureBox.Visible = True
                progressLabel.Text = text
                progressPictureBox.BringToFront()
            End If
            ' Reads Visible on the calling thread after Invoke has returned.
            DebugLogger.AppendDebugMessage("ShowProgressInfo: " & CStr(progressPictureBox.Visible))
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("UpdateProgressInfo: " & ex.Message & " | Stack Trace: " & ex.StackTrace)
        End Try
    End Sub

    Private Sub CANCEL_Button_Click(sender As Object, e As EventArgs) Handles CANCEL_Button.Click
        DebugLogger.AppendDebugMessage("MouseOverLay: CANCEL")
        TryCast(assistForm, Form1)?.CancelFileCopying()
        CancelClipboardFetch()
    End Sub
    ''' <summary>
    ''' Does not marshal to the UI thread, so it must be called from it. It hides the whole form,
    ''' and UpdateProgressInfo never shows it again, so the caller has to call Show before the next
    ''' transfer.
    ''' </summary>
    Public Sub CancelClipboardFetch()
        Try
            HideCancelButton()
            ' Value goes back to 0 first so it stays valid under whatever maximum was set. The
            ' maximum then returns to 100 for percentage updates.
            progressBar1.Value = 0
            progressBar1.Maximum = 100
            progressLabel.Text = ""
        Catch ex As Exception
        End Try

    End Sub
    Private Sub ShowCancelButton()
        CANCEL_Button.Visible = True
    End Sub
    Private Sub HideCancelButton()
        CANCEL_Button.Visible = False

        HideProgressLabel()
    End Sub
    Public Sub HideProgressLabel()
        Try

            Me.Hide()
            DebugLogger.AppendDebugMessage("HideProgresInfo: " & CStr(progressPictureBox.Visible))

        Catch ex As Exception
            DebugLogger.AppendDebugMessage("HideProgressLabel: " & ex.Message & " | Stack Trace: " & ex.StackTrace)
        End Try
    End Sub

    Private Sub CenterProgressLabel()
        ' Calculate the center coordinates
        Dim labelSize As Size = progressLabel.Size
        ' With a width of 380 and a label 101 wide, the result is 139.5, which CInt rounds to the
        ' even 140.
        Dim x As Integer = CInt((progressPictureBox.Width - labelSize.Width) / 2)
        Dim y As Integer = CInt((progressPictureBox.Height - labelSize.Height) / 2)
        ' Set the label's location
        progressLabel.Location = New Point(x, y)
    End Sub

    Private Sub Download_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
