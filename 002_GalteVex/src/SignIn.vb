''' <summary>
''' Asks a signed-out user to sign in (through Authenticate) or to register (through Register)
''' before controlling another PC; closes with OK once a sign-in finished.
''' </summary>
Public Class SignIn
    Inherits Form

    ''' <summary>
    ''' Public so the code that opens the dialog can set the message; the tests read it from there.
    ''' </summary>
    Public Label1 As New Label With {.Location = New Point(20, 20), .Size = New Size(360, 60), .Font = New Font("Segoe UI", 10)}
    Private WithEvents btnLogin As New Button With {.Text = "Logg inn", .Location = New Point(20, 95), .Size = New Size(110, 32)}
    Private WithEvents btnRegister As New Button With {.Text = "Registrer", .Location = New Point(140, 95), .Size = New Size(110, 32)}
    ''' <summary>
    ''' Because of its DialogResult, Cancel closes the modal dialog without any handler code.
    ''' </summary>
    Private WithEvents btnCancel As New Button With {.Text = "Avbryt", .Location = New Point(260, 95), .Size = New Size(110, 32), .DialogResult = DialogResult.Cancel}

    Public Sub New()
        Text = "Wellenia Assist"
        ClientSize = New Size(400, 145)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        CancelButton = btnCancel
        Controls.AddRange(New Control() {Label1, btnLogin, btnRegister, btnCancel})
    End Sub

    Private Sub btnLogin_Click(sender As Object, e As EventArgs) Handles btnLogin.Click
        Dim auth As New Authenticate()
        ' A sign-in counts only if the dialog returns OK and yields a non-empty e-mail. Otherwise
        ' this form stays open for another try.
        If auth.ShowDialog(Me) = DialogResult.OK AndAlso Not String.IsNullOrEmpty(auth.UserEmail) Then
            Authenticate.UserEmail = auth.UserEmail
            Authenticate._accessToken = auth._accessToken
            ' Setting DialogResult closes the modal SignIn with OK.
            DialogResult = DialogResult.OK
        End If
        ' Disposed explicitly because a form shown with ShowDialog is not disposed when it closes.
        auth.Dispose()
    End Sub

    Private Sub btnRegister_Click(sender As Object, e As EventArgs) Handles btnRegister.Click
        Using register As New Register()
            ' The Register result is ignored, so SignIn stays open and the user can sign in
            ' afterwards.
            register.ShowDialog(Me)
        End Using
    End Sub
End Class
