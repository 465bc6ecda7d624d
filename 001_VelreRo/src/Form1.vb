''' <summary>
''' Handles the base class's Load event with an empty handler, adding no startup steps.
''' </summary>
Class Form1
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

End Class
