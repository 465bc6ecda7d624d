Partial Public Class Form1
    Inherits Form

    Private components As System.ComponentModel.IContainer
    Private groupBox As GroupBox
    Private ProgressBar1 As ProgressBar
    Private lblInfo As Label
    Private WithEvents chk_giveControl As CheckBox
    Private WithEvents chk_clipboard As CheckBox
    Private WithEvents turboTimer As System.Windows.Forms.Timer
    Private WithEvents closeAppTimer As System.Windows.Forms.Timer
    Private WithEvents bandwidthTimer As System.Windows.Forms.Timer
    Private WithEvents SERVICE_timer As System.Windows.Forms.Timer
    Private WithEvents clipboardTimer As System.Windows.Forms.Timer

    Public Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    ' The two layouts share one window: the "Få assistanse" controls (sessionCODE, ALLOW_Button,
    ' yourInfo) and the remote-control controls (sessionLabel/sessionText, CONNECT_Button, the
    ' icons, yourPin*) sit in the same place and ShowLogin/EnableGiveAssist show one set.
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Dim font = New Font("Segoe UI", 10)
        assistanseLabel = New Label With {.Text = "Få assistanse", .Font = New Font("Segoe UI", 16), .Location = New System.Drawing.Point(20, 15), .AutoSize = True}
        yourUserEmail = New Label With {.Location = New System.Drawing.Point(230, 5), .Size = New Size(180, 20), .Cursor = Cursors.Hand, .TextAlign = ContentAlignment.MiddleRight}
        yourLabel = New Label With {.Text = "Din ID", .Location = New System.Drawing.Point(20, 55), .AutoSize = True, .Font = font, .Visible = False}
        uniqueIDLabel = New Label With {.Name = "uniqueIDLabel", .Location = New System.Drawing.Point(300, 30), .Size = New Size(100, 20), .TextAlign = ContentAlignment.MiddleRight}
        yourInfo = New Label With {.Text = "Skriv inn koden du har fått, og trykk Del skjerm.", .Location = New System.Drawing.Point(20, 55), .Size = New Size(380, 20), .Font = font}
        sessionCODE = New TextBox With {.Name = "sessionCODE", .Location = New System.Drawing.Point(20, 85), .Size = New Size(200, 25), .Font = font, .MaxLength = 6}
        ALLOW_Button = New Button With {.Name = "ALLOW_Button", .Text = "Del skjerm", .Location = New System.Drawing.Point(230, 83), .Size = New Size(120, 30), .Font = font}
        sessionLabel = New Label With {.Text = "Sesjons-ID", .Location = New System.Drawing.Point(20, 55), .AutoSize = True, .Font = font, .Visible = False}
        sessionText = New TextBox With {.Name = "sessionText", .Location = New System.Drawing.Point(20, 85), .Size = New Size(140, 25), .Font = font, .Visible = False}
        copyTextIcon = New PictureBox With {.Location = New System.Drawing.Point(165, 85), .Size = New Size(24, 24), .Cursor = Cursors.Hand, .Visible = False, .BorderStyle = BorderStyle.FixedSingle}
        generateCodeIcon = New PictureBox With {.Location = New System.Drawing.Point(195, 85), .Size = New Size(24, 24), .Cursor = Cursors.Hand, .Visible = False, .BorderStyle = BorderStyle.FixedSingle}
        CONNECT_Button = New Button With {.Name = "CONNECT_Button", .Text = "Fjernstyr", .Location = New System.Drawing.Point(230, 83), .Size = New Size(120, 30), .Font = font, .Visible = False}
        yourPinLabel = New Label With {.Text = "PIN", .Location = New System.Drawing.Point(20, 120), .AutoSize = True, .Visible = False}
        yourPinText = New Label With {.Location = New System.Drawing.Point(60, 120), .AutoSize = True, .Visible = False}
        chk_giveControl = New CheckBox With {.Text = "Gi kontroll", .Location = New System.Drawing.Point(20, 145), .AutoSize = True}
        chk_clipboard = New CheckBox With {.Text = "Delt utklippstavle", .Location = New System.Drawing.Point(140, 145), .AutoSize = True, .Checked = True}
        linkLabelIcon = New PictureBox With {.Location = New System.Drawing.Point(20, 175), .Size = New Size(24, 24), .SizeMode = PictureBoxSizeMode.Zoom, .Image = My.Resources.pc}
        linkLabel = New Label With {.Text = "Jeg vil fjernstyre en annen PC", .Location = New System.Drawing.Point(50, 178), .AutoSize = True, .ForeColor = Color.SteelBlue, .Cursor = Cursors.Hand}
        lblInfo = New Label With {.Location = New System.Drawing.Point(20, 205), .Size = New Size(380, 36)}
        ProgressBar1 = New ProgressBar With {.Location = New System.Drawing.Point(20, 245), .Size = New Size(380, 12)}
        ImageCountLabel = New Label With {.Location = New System.Drawing.Point(300, 178), .Size = New Size(100, 20), .TextAlign = ContentAlignment.MiddleRight}
        set_quality = New ComboBox With {.Visible = False}
        set_delay = New ComboBox With {.Visible = False}
        set_turbo = New ComboBox With {.Visible = False}
        groupBox = New GroupBox With {.Visible = False}
        pictureBox = New PictureBox With {.Name = "pictureBox", .Location = New System.Drawing.Point(0, 265), .Size = New Size(420, 0), .Visible = True}
        PING_timer = New System.Windows.Forms.Timer(components) With {.Interval = 5000}
        turboTimer = New System.Windows.Forms.Timer(components) With {.Interval = 2000}
        closeAppTimer = New System.Windows.Forms.Timer(components)
        bandwidthTimer = New System.Windows.Forms.Timer(components) With {.Interval = 1000}
        SERVICE_timer = New System.Windows.Forms.Timer(components) With {.Interval = 60000}
        clipboardTimer = New System.Windows.Forms.Timer(components) With {.Interval = 500}

        AddHandler CONNECT_Button.Click, AddressOf CONNECT_Button_Click
        AddHandler ALLOW_Button.Click, AddressOf ALLOW_Button_Click
        AddHandler linkLabel.Click, AddressOf linkLabel_Click
        AddHandler linkLabelIcon.Click, AddressOf linkLabel_Click
        AddHandler yourUserEmail.Click, AddressOf yourUserEmail_Click
        AddHandler pictureBox.MouseDown, AddressOf PictureBox_MouseDown
        AddHandler turboTimer.Tick, AddressOf turboTimer_Tick
        AddHandler Me.FormClosing, AddressOf Form1_Close

        SuspendLayout()
        ClientSize = New Size(420, 265)
        Text = "Wellenia Assist"
        Name = "Form1"
        BackColor = Color.White
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        Controls.AddRange(New Control() {assistanseLabel, yourUserEmail, yourLabel, uniqueIDLabel, yourInfo, sessionCODE, ALLOW_Button,
                          sessionLabel, sessionText, copyTextIcon, generateCodeIcon, CONNECT_Button, yourPinLabel, yourPinText,
                          chk_giveControl, chk_clipboard, linkLabelIcon, linkLabel, lblInfo, ProgressBar1, ImageCountLabel, groupBox, pictureBox})
        ResumeLayout(False)
        PerformLayout()
    End Sub

End Class
