<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Explorer
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        ImageList1 = New ImageList(components)
        ProgressBarLoading = New ProgressBar()
        labelTotalCount = New Label()
        labelPath = New Label()
        ListViewFiles = New CustomListView()
        Label1 = New Label()
        TextBox1 = New TextBox()
        Button1 = New Button()
        Button2 = New Button()
        Button3 = New Button()
        Button4 = New Button()
        Button5 = New Button()
        Button6 = New Button()
        Button7 = New Button()
        Button8 = New Button()
        Button9 = New Button()
        Button10 = New Button()
        Button11 = New Button()
        Button12 = New Button()
        Timer1 = New Timer(components)
        SuspendLayout()
        ' 
        ' ImageList1
        ' 
        ImageList1.ColorDepth = ColorDepth.Depth32Bit
        ImageList1.ImageSize = New Size(16, 16)
        ImageList1.TransparentColor = Color.Transparent
        ' 
        ' ProgressBarLoading
        ' 
        ProgressBarLoading.Location = New Point(564, 43)
        ProgressBarLoading.Name = "ProgressBarLoading"
        ProgressBarLoading.Size = New Size(224, 9)
        ProgressBarLoading.TabIndex = 1
        ' 
        ' labelTotalCount
        ' 
        labelTotalCount.AutoSize = True
        labelTotalCount.ForeColor = SystemColors.ControlDark
        labelTotalCount.Location = New Point(0, 0)
        labelTotalCount.Name = "labelTotalCount"
        labelTotalCount.Size = New Size(0, 15)
        labelTotalCount.TabIndex = 2
        ' 
        ' labelPath
        ' 
        labelPath.AutoSize = True
        labelPath.ForeColor = SystemColors.GrayText
        labelPath.Location = New Point(0, 0)
        labelPath.Name = "labelPath"
        labelPath.Size = New Size(0, 15)
        labelPath.TabIndex = 3
        ' 
        ' ListViewFiles
        ' 
        ListViewFiles.Location = New Point(10, 95)
        ListViewFiles.Name = "ListViewFiles"
        ListViewFiles.Size = New Size(780, 355)
        ListViewFiles.TabIndex = 4
        ListViewFiles.UseCompatibleStateImageBehavior = False
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(9, 43)
        Label1.Name = "Label1"
        Label1.Size = New Size(28, 15)
        Label1.TabIndex = 5
        Label1.Text = "Kjør"
        ' 
        ' TextBox1
        ' 
        TextBox1.Font = New Font("Segoe UI", 10F)
        TextBox1.Location = New Point(11, 63)
        TextBox1.Name = "TextBox1"
        TextBox1.Size = New Size(717, 25)
        TextBox1.TabIndex = 6
        ' 
        ' Button1
        ' 
        Button1.Location = New Point(731, 61)
        Button1.Name = "Button1"
        Button1.Size = New Size(58, 27)
        Button1.TabIndex = 7
        Button1.Text = "OK"
        Button1.UseVisualStyleBackColor = True
        ' 
        ' Button2
        ' 
        Button2.BackColor = Color.Transparent
        Button2.FlatAppearance.BorderSize = 0
        Button2.FlatStyle = FlatStyle.Flat
        Button2.Location = New Point(154, 456)
        Button2.Name = "Button2"
        Button2.Size = New Size(32, 32)
        Button2.TabIndex = 8
        Button2.Text = "Button2"
        Button2.UseVisualStyleBackColor = False
        ' 
        ' Button3
        ' 
        Button3.BackColor = Color.Transparent
        Button3.FlatAppearance.BorderSize = 0
        Button3.FlatStyle = FlatStyle.Flat
        Button3.Location = New Point(192, 456)
        Button3.Name = "Button3"
        Button3.Size = New Size(32, 32)
        Button3.TabIndex = 9
        Button3.Text = "Button3"
        Button3.UseVisualStyleBackColor = False
        ' 
        ' Button4
        ' 
        Button4.BackColor = Color.Transparent
        Button4.FlatAppearance.BorderSize = 0
        Button4.FlatStyle = FlatStyle.Flat
        Button4.Location = New Point(239, 456)
        Button4.Name = "Button4"
        Button4.Size = New Size(32, 32)
        Button4.TabIndex = 10
        Button4.Text = "Button4"
        Button4.UseVisualStyleBackColor = False
        ' 
        ' Button5
        ' 
        Button5.BackColor = Color.Transparent
        Button5.FlatAppearance.BorderSize = 0
        Button5.FlatStyle = FlatStyle.Flat
        Button5.Location = New Point(277, 456)
        Button5.Name = "Button5"
        Button5.Size = New Size(32, 32)
        Button5.TabIndex = 11
        Button5.Text = "Button5"
        Button5.UseVisualStyleBackColor = False
        ' 
        ' Button6
        ' 
        Button6.BackColor = Color.Transparent
        Button6.FlatAppearance.BorderSize = 0
        Button6.FlatStyle = FlatStyle.Flat
        Button6.Location = New Point(315, 456)
        Button6.Name = "Button6"
        Button6.Size = New Size(32, 32)
        Button6.TabIndex = 12
        Button6.Text = "Button6"
        Button6.UseVisualStyleBackColor = False
        ' 
        ' Button7
        ' 
        Button7.BackColor = Color.Transparent
        Button7.FlatAppearance.BorderSize = 0
        Button7.FlatStyle = FlatStyle.Flat
        Button7.Location = New Point(364, 456)
        Button7.Name = "Button7"
        Button7.Size = New Size(32, 32)
        Button7.TabIndex = 13
        Button7.Text = "Button7"
        Button7.UseVisualStyleBackColor = False
        ' 
        ' Button8
        ' 
        Button8.BackColor = Color.Transparent
        Button8.FlatAppearance.BorderSize = 0
        Button8.FlatStyle = FlatStyle.Flat
        Button8.Location = New Point(414, 456)
        Button8.Name = "Button8"
        Button8.Size = New Size(32, 32)
        Button8.TabIndex = 14
        Button8.Text = "Button8"
        Button8.UseVisualStyleBackColor = False
        ' 
        ' Button9
        ' 
        Button9.BackColor = Color.Transparent
        Button9.FlatAppearance.BorderSize = 0
        Button9.FlatStyle = FlatStyle.Flat
        Button9.Location = New Point(463, 456)
        Button9.Name = "Button9"
        Button9.Size = New Size(32, 32)
        Button9.TabIndex = 15
        Button9.Text = "Button9"
        Button9.UseVisualStyleBackColor = False
        ' 
        ' Button10
        ' 
        Button10.BackColor = Color.Transparent
        Button10.FlatAppearance.BorderSize = 0
        Button10.FlatStyle = FlatStyle.Flat
        Button10.Location = New Point(501, 456)
        Button10.Name = "Button10"
        Button10.Size = New Size(32, 32)
        Button10.TabIndex = 16
        Button10.Text = "Button10"
        Button10.UseVisualStyleBackColor = False
        ' 
        ' Button11
        ' 
        Button11.BackColor = Color.Transparent
        Button11.FlatAppearance.BorderSize = 0
        Button11.FlatStyle = FlatStyle.Flat
        Button11.Location = New Point(539, 456)
        Button11.Name = "Button11"
        Button11.Size = New Size(32, 32)
        Button11.TabIndex = 17
        Button11.Text = "Button11"
        Button11.UseVisualStyleBackColor = False
        ' 
        ' Button12
        ' 
        Button12.BackColor = Color.Transparent
        Button12.Enabled = False
        Button12.FlatAppearance.BorderSize = 0
        Button12.Location = New Point(577, 456)
        Button12.Name = "Button12"
        Button12.Size = New Size(75, 32)
        Button12.TabIndex = 18
        Button12.Text = "Button12"
        Button12.UseVisualStyleBackColor = False
        ' 
        ' Explorer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(800, 530)
        Controls.Add(Button12)
        Controls.Add(Button11)
        Controls.Add(Button10)
        Controls.Add(Button9)
        Controls.Add(Button8)
        Controls.Add(Button7)
        Controls.Add(Button6)
        Controls.Add(Button5)
        Controls.Add(Button4)
        Controls.Add(Button3)
        Controls.Add(Button2)
        Controls.Add(Button1)
        Controls.Add(TextBox1)
        Controls.Add(Label1)
        Controls.Add(ListViewFiles)
        Controls.Add(labelPath)
        Controls.Add(labelTotalCount)
        Controls.Add(ProgressBarLoading)
        Name = "Explorer"
        Text = "Explorer Assist"
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents ProgressBarLoading As ProgressBar
    Friend WithEvents labelTotalCount As Label
    Friend WithEvents labelPath As Label
    Friend WithEvents ListViewFiles As CustomListView
    Friend WithEvents Label1 As Label
    Friend WithEvents TextBox1 As TextBox
    Friend WithEvents Button1 As Button
    Friend WithEvents Button2 As Button
    Friend WithEvents Button3 As Button
    Friend WithEvents Button4 As Button
    Friend WithEvents Button5 As Button
    Friend WithEvents Button6 As Button
    Friend WithEvents Button7 As Button
    Friend WithEvents Button8 As Button
    Friend WithEvents Button9 As Button
    Friend WithEvents Button10 As Button
    Friend WithEvents Button11 As Button
    Friend WithEvents Button12 As Button
    Friend WithEvents Timer1 As Timer
End Class
