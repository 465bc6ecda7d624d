' Shows grey hint text in an empty TextBox by sending EM_SETCUEBANNER, optionally keeping it
' visible while focused.
Imports System.Runtime.InteropServices

Module CueBannerHelper

    Private Const EM_SETCUEBANNER As Integer = &H1501

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Private Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As String) As IntPtr
    End Function

    Public Sub SetCueBanner(tb As TextBox, cueText As String, showWhenFocused As Boolean)
        If tb Is Nothing OrElse tb.IsDisposed Then Return
        ' The message needs a window handle, so the handle is created first for a control not yet
        ' shown.
        If Not tb.IsHandleCreated Then
            tb.CreateControl()
        End If
        Dim wParam As IntPtr = If(showWhenFocused, New IntPtr(1), IntPtr.Zero)
        SendMessage(tb.Handle, EM_SETCUEBANNER, wParam, cueText)
    End Sub

End Module
