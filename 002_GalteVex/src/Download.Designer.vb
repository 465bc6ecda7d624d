<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Download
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
        SuspendLayout()
        ' 
        ' Download
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(380, 278)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Name = "Download"
        ShowIcon = False
        ShowInTaskbar = False
        Text = "Nedlasting av filer"
        TopMost = True
        ResumeLayout(False)
    End Sub

    Private progressPictureBox As New PictureBox
    Private WithEvents progressLabel As New Label()
    Private WithEvents headingLabel As New Label()
    Private progressBar1 As New ProgressBar()
    Private WithEvents CANCEL_Button As New Button

End Class
