' Registration dialog where Enter and Escape act as OK and Cancel, and three links open a web
' page, a mail draft and a PDF through the shell. OK sends the name and email to
' Form1.SendRegisterInfo, locks the buttons while awaiting it, and closes only on an "OK" reply.
' Process is imported so Start can be called unqualified.
Imports System.Diagnostics.Process


Public NotInheritable Class Register

    Private Sub Register_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Make it so that enter works as OK
        Me.AcceptButton = Me.btnOK
        ' Make it so that escape works as Cancel
        Me.CancelButton = Me.btnCancel

    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Dim url As String

        url = "https://vendor.example/personvern.html"
        ' UseShellExecute must be True so the shell opens the URL with the default app; otherwise
        ' Start treats it as a program path and throws, which the Catch shows.
        Try
            ' Åpner standard nettleser med den gitte URL-en
            Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Sub LinkLabel2_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel2.LinkClicked
        Dim email As String
        Dim subject As String
        Dim mailtoLink As String
        Try
            ' Definer e-postadressen og emnet
            email = LinkLabel2.Text
            ' Percent-encoding keeps spaces and the Norwegian letters valid in the mailto query,
            ' e.g. a space becomes %20; the address from the label is not encoded.
            subject = System.Uri.EscapeDataString("Hjelp knyttet til Wellenia Assist")

            ' Lag mailto-lenken med emne
            mailtoLink = $"mailto:{email}?subject={subject}"
            ' Åpne mailtoLink i standard e-postklient
            Start(New ProcessStartInfo(mailtoLink) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub


    Private Sub LinkLabel3_LinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel3.LinkClicked
        Dim url As String

        url = "https://vendor.example/dpia.pdf"
        Try
            ' Åpner standard nettleser med den gitte URL-en
            Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

    Private Async Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        ' Both fields must be non-empty; if either is blank nothing happens and no message is
        ' shown. Whitespace-only input still passes.
        If name1.Text <> "" And email.Text <> "" Then
            Cursor = Cursors.WaitCursor
            ' Disabling both buttons stops a second send or a close while the await is pending.
            btnOK.Enabled = False
            btnCancel.Enabled = False

            Dim intro = Await Form1.SendRegisterInfo(name1.Text, email.Text)

            ' Buttons come back before the reply is checked, so the user can retry after a failure
            ' message.
            btnOK.Enabled = True
            btnCancel.Enabled = True
            Cursor = Cursors.Default

            ' Only the exact string "OK" counts as success; any other reply is shown verbatim and
            ' the form stays open.
            If intro = "OK" Then
                MessageBox.Show(Me, $"{email.Text} er nå registrert. Du kan logge inn.", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Close()
            Else
                MessageBox.Show(Me, $"{intro}", "Wellenia Assist", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        End If
    End Sub

End Class
