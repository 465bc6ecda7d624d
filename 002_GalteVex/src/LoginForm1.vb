''' <summary>
''' Asks for the password of the PC to be controlled; CheckPassword reads Password1 and writes its
''' refusal into Label1.
''' </summary>
Public Class LoginForm1
    Inherits Form

    Public Label1 As New Label With {.Text = "Passord for PC-en som skal fjernstyres:", .Location = New Point(20, 15), .Size = New Size(300, 36)}
    Public Password1 As New TextBox With {.Location = New Point(20, 55), .Size = New Size(300, 25), .UseSystemPasswordChar = True}
    Private btnOK As New Button With {.Text = "OK", .Location = New Point(130, 95), .Size = New Size(90, 30), .DialogResult = DialogResult.OK}
    Private btnCancel As New Button With {.Text = "Avbryt", .Location = New Point(230, 95), .Size = New Size(90, 30), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Wellenia Assist"
        ClientSize = New Size(340, 140)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {Label1, Password1, btnOK, btnCancel})
    End Sub
End Class
