' Stand-in for the "WScript.Shell" COM object, which does not exist without Windows Script Host.
' Only the members the setup program calls: CreateShortcut, and the shortcut's TargetPath,
' WorkingDirectory and Save. Save writes the shortcut as a freedesktop.org desktop entry at the
' given path, since the Windows .lnk format has no reader here.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class Shell
    Public Function CreateShortcut(pathLink As String) As Shortcut
        Return New Shortcut(pathLink)
    End Function
End Class

Public Class Shortcut
    Public ReadOnly Property FullName As String
    Public Property TargetPath As String = ""
    Public Property WorkingDirectory As String = ""

    Friend Sub New(pathLink As String)
        _FullName = pathLink
    End Sub

    Public Sub Save()
        File.WriteAllLines(FullName, {
            "[Desktop Entry]",
            "Type=Application",
            "Name=" & Path.GetFileNameWithoutExtension(FullName),
            "Exec=mono """ & TargetPath & """",
            "Path=" & WorkingDirectory})
    End Sub
End Class
