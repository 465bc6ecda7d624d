Public Class SplashForm
    Public Sub ReportStatus(text As String)
        If InvokeRequired Then
            ' BeginInvoke queues the call on the UI thread and returns at once, so a worker thread
            ' never waits for the form.
            BeginInvoke(New Action(Of String)(AddressOf ReportStatus), text)
        Else
            lblStatus.Text = text
        End If
    End Sub

    Public Sub ReportProgress(pct As Integer)
        Try
            ' Clamping keeps the value inside ProgressBar's default 0 to 100 range, so 130 shows
            ' as 100 and -5 as 0.
            If pct < 0 Then pct = 0
            If pct > 100 Then pct = 100
            If InvokeRequired Then
                BeginInvoke(New Action(Of Integer)(AddressOf ReportProgress), pct)
            Else
                ProgressBar1.Value = pct
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub SplashForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Window title
        Me.Text = "Start Wellenia Assist"

        ' Remove all padding and margin
        Me.Padding = New Padding(0)

        ' PictureBox dock, height and no padding
        PictureBox1.Dock = DockStyle.Top
        PictureBox1.Height = 220
        PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
        PictureBox1.Margin = New Padding(0)
        PictureBox1.Padding = New Padding(0)
        PictureBox1.BackColor = System.Drawing.Color.FromArgb(23, 106, 161)

        ' Hides status when started
        ProgressBar1.Visible = False
        lblStatus.Visible = False

        ' Button design
        Button1.Cursor = Cursors.Hand
        Button1.Font = New Font("Segoe UI", 11)
        Button1.BackColor = System.Drawing.ColorTranslator.FromHtml("#F0F0F0")
        Button1.ForeColor = System.Drawing.ColorTranslator.FromHtml("#000")

        ' LinkLabel design
        lnkAdvanced.LinkColor = System.Drawing.ColorTranslator.FromHtml("#2F78A3")
        lnkAdvanced.LinkBehavior = LinkBehavior.HoverUnderline
        lnkAdvanced.TabStop = False

        ' Link text and position
        lnkAdvanced.Text = "Alternativer"
        lnkAdvanced.AutoSize = True
        lnkAdvanced.Top = Button1.Bottom + 12
        lnkAdvanced.Font = New Font("Segoe UI", 9, FontStyle.Regular)

        ' Align to the left
        lnkAdvanced.Left = 20

        ' Align link to bottom
        lnkAdvanced.Top = Me.ClientSize.Height - 40

        ' Is hidden by default
        pnlAdvanced.Visible = False

        ' Container, as wide as the splash form with margins
        pnlAdvanced.Width = Me.ClientSize.Width - 40
        ' With the 403 by 391 client area the panel spans 20 to 383 across and 351 to 381 down,
        ' the same top as the link.
        pnlAdvanced.Left = 20

        ' Align to the bottom
        pnlAdvanced.Top = Me.ClientSize.Height - 40
        pnlAdvanced.Height = 30

        ' No border
        pnlAdvanced.BorderStyle = BorderStyle.None


        ' Checkbox text
        chkInstallForAll.Text = "Installer for alle brukere (krever administrator)"
        chkInstallForAll.AutoSize = True

        ' Position inside the panel
        chkInstallForAll.Top = 0
        ' These coordinates are relative to pnlAdvanced once the checkbox is added to it.
        chkInstallForAll.Left = 0

        Dim tip As New ToolTip()
        tip.SetToolTip(chkInstallForAll, "Brukes i bedrift eller når PC-en deles." & Environment.NewLine & "Installerer til C:\ProgramData\Wellenia Assist")

        ' Add to the panel
        pnlAdvanced.Controls.Add(chkInstallForAll)

        ' Let the checkbox always reflect the current desired scope
        chkInstallForAll.Checked = (Installer.DesiredScope = Installer.InstallScope.AllUsers)

        ' An all-users scope opens the options at once and hides the link, since both sit in the
        ' same spot.
        If chkInstallForAll.Checked Then
            pnlAdvanced.Visible = True
            lnkAdvanced.Visible = False
        End If
    End Sub

    Private Sub lnkAdvanced_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkAdvanced.LinkClicked
        pnlAdvanced.Visible = Not pnlAdvanced.Visible
        lnkAdvanced.Text = "Alternativer"
        ' Hides the link after clicking to expand
        lnkAdvanced.Visible = False
    End Sub

    Private Sub SplashForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Only a user close ends the whole process; closes from code or from Windows pass
            ' through.
            If e.CloseReason = CloseReason.UserClosing Then
                ' Close on X (Alt+F4)
                Environment.Exit(0)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' This sets the checkbox directly, so call it on the UI thread.
    ''' </summary>
    Public Sub OnUacCancelled()
        chkInstallForAll.Checked = False
        ReportStatus("Administratorrettigheter ble ikke gitt. Installerer kun for denne brukeren.")
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Button1.Visible = False
        ProgressBar1.Visible = True
        lblStatus.Visible = True
        pnlAdvanced.Visible = False
        ' Map checkbox to desired installation scope
        Installer.DesiredScope = If(chkInstallForAll.Checked, Installer.InstallScope.AllUsers, Installer.InstallScope.PerUser)
        ' Scope is stored before the signal so the waiting installer reads the chosen value; the
        ' button is hidden so Start fires once.
        Installer.InstallerStartSignal.Set()
    End Sub
End Class
