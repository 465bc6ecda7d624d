Public Class TransparentOverlay
    Inherits Form

    ''' <summary>
    ''' Bounds are copied once here, so the overlay does not follow later moves or resizes of the
    ''' target form.
    ''' </summary>
    Public Sub New(targetForm As Form)
        FormBorderStyle = FormBorderStyle.None
        WindowState = FormWindowState.Normal
        TopMost = True
        StartPosition = FormStartPosition.Manual
        BackColor = Color.Black
        Opacity = 0.01 ' Slightly visible to ensure proper rendering
        ShowInTaskbar = False
        Bounds = targetForm.Bounds ' Match the target form's bounds
    End Sub

    ' Swallow mouse clicks and key presses; let all other messages through
    Protected Overrides Sub WndProc(ByRef m As Message)
        ' Dropped messages never reach the base handler. Other mouse messages, such as
        ' right-button ones, still pass.
        If m.Msg <> &H201 AndAlso ' WM_LBUTTONDOWN
           m.Msg <> &H202 AndAlso ' WM_LBUTTONUP
           m.Msg <> &H203 AndAlso ' WM_LBUTTONDBLCLK
           m.Msg <> &H100 AndAlso ' WM_KEYDOWN
           m.Msg <> &H101 AndAlso ' WM_KEYUP
           m.Msg <> &H104 AndAlso ' WM_SYSKEYDOWN
           m.Msg <> &H105 Then ' WM_SYSKEYUP
            MyBase.WndProc(m)
        End If
    End Sub
End Class
