<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Register
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer

    'NOTA: el Diseñador de Windows Forms necesita el siguiente procedimiento
    'Se puede modificar usando el Diseñador de Windows Forms.  
    'No lo modifique con el editor de código.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Register))
        PictureBox1 = New PictureBox()
        Label1 = New Label()
        Label2 = New Label()
        name1 = New TextBox()
        email = New TextBox()
        Label3 = New Label()
        btnCancel = New Button()
        btnOK = New Button()
        LinkLabel1 = New LinkLabel()
        Label4 = New Label()
        LinkLabel2 = New LinkLabel()
        LinkLabel3 = New LinkLabel()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Image = My.Resources.Resources.SenseNewFront
        PictureBox1.Location = New Point(44, 13)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(335, 85)
        PictureBox1.TabIndex = 5
        PictureBox1.TabStop = False
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Font = New Font("Segoe UI", 9F)
        Label1.Location = New Point(44, 115)
        Label1.Name = "Label1"
        Label1.Size = New Size(252, 15)
        Label1.TabIndex = 6
        Label1.Text = "Registrer deg her for bruk av Wellenia Assist. "
        ' 
        ' Label2
        ' 
        Label2.AutoSize = True
        Label2.Font = New Font("Segoe UI", 9F)
        Label2.Location = New Point(44, 178)
        Label2.Name = "Label2"
        Label2.Size = New Size(35, 15)
        Label2.TabIndex = 7
        Label2.Text = "Navn"
        ' 
        ' name1
        ' 
        name1.Font = New Font("Segoe UI", 9F)
        name1.Location = New Point(44, 200)
        name1.MaximumSize = New Size(332, 23)
        name1.MaxLength = 80
        name1.Name = "name1"
        name1.Size = New Size(332, 23)
        name1.TabIndex = 8
        ' 
        ' email
        ' 
        email.Font = New Font("Segoe UI", 9F)
        email.Location = New Point(44, 259)
        email.MaxLength = 100
        email.Name = "email"
        email.Size = New Size(332, 23)
        email.TabIndex = 10
        ' 
        ' Label3
        ' 
        Label3.AutoSize = True
        Label3.Font = New Font("Segoe UI", 9F)
        Label3.Location = New Point(44, 237)
        Label3.Name = "Label3"
        Label3.Size = New Size(41, 15)
        Label3.TabIndex = 9
        Label3.Text = "E-post"
        ' 
        ' btnCancel
        ' 
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.Font = New Font("Segoe UI", 9F)
        btnCancel.Location = New Point(276, 319)
        btnCancel.Name = "btnCancel"
        btnCancel.Size = New Size(100, 32)
        btnCancel.TabIndex = 14
        btnCancel.Text = "A&vbryt"
        btnCancel.UseVisualStyleBackColor = False
        ' 
        ' btnOK
        ' 
        btnOK.Font = New Font("Segoe UI", 9F)
        btnOK.Location = New Point(170, 319)
        btnOK.Name = "btnOK"
        btnOK.Size = New Size(100, 32)
        btnOK.TabIndex = 13
        btnOK.Text = "&OK"
        btnOK.UseVisualStyleBackColor = False
        ' 
        ' LinkLabel1
        ' 
        LinkLabel1.AutoSize = True
        LinkLabel1.Font = New Font("Segoe UI", 9F)
        LinkLabel1.Location = New Point(260, 392)
        LinkLabel1.Name = "LinkLabel1"
        LinkLabel1.Size = New Size(116, 15)
        LinkLabel1.TabIndex = 15
        LinkLabel1.TabStop = True
        LinkLabel1.Text = "Personvernerklæring"
        ' 
        ' Label4
        ' 
        Label4.AutoSize = True
        Label4.Font = New Font("Segoe UI", 9F)
        Label4.Location = New Point(44, 136)
        Label4.Name = "Label4"
        Label4.Size = New Size(59, 15)
        Label4.TabIndex = 16
        Label4.Text = "For hjelp: "
        ' 
        ' LinkLabel2
        ' 
        LinkLabel2.AutoSize = True
        LinkLabel2.Font = New Font("Segoe UI", 9F)
        LinkLabel2.Location = New Point(99, 135)
        LinkLabel2.Name = "LinkLabel2"
        LinkLabel2.Size = New Size(139, 15)
        LinkLabel2.TabIndex = 17
        LinkLabel2.TabStop = True
        LinkLabel2.Text = "support@vendor.example"
        ' 
        ' LinkLabel3
        ' 
        LinkLabel3.AutoSize = True
        LinkLabel3.Font = New Font("Segoe UI", 9F)
        LinkLabel3.Location = New Point(260, 410)
        LinkLabel3.Name = "LinkLabel3"
        LinkLabel3.Size = New Size(33, 15)
        LinkLabel3.TabIndex = 18
        LinkLabel3.TabStop = True
        LinkLabel3.Text = "DPIA"
        ' 
        ' Register
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(441, 484)
        Controls.Add(LinkLabel3)
        Controls.Add(LinkLabel2)
        Controls.Add(Label4)
        Controls.Add(LinkLabel1)
        Controls.Add(btnCancel)
        Controls.Add(btnOK)
        Controls.Add(email)
        Controls.Add(Label3)
        Controls.Add(name1)
        Controls.Add(Label2)
        Controls.Add(Label1)
        Controls.Add(PictureBox1)
        FormBorderStyle = FormBorderStyle.FixedSingle
        Icon = CType(resources.GetObject("$this.Icon"), Icon)
        Margin = New Padding(4, 3, 4, 3)
        MaximizeBox = False
        MinimizeBox = False
        Name = "Register"
        Padding = New Padding(10)
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Wellenia Assist - Registrer deg"
        TopMost = True
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents name1 As TextBox
    Friend WithEvents email As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOK As Button
    Friend WithEvents LinkLabel1 As LinkLabel
    Friend WithEvents Label4 As Label
    Friend WithEvents LinkLabel2 As LinkLabel
    Friend WithEvents LinkLabel3 As LinkLabel
End Class
