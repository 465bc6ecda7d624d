' Asks Windows through SystemParametersInfo whether a screen saver is running at this moment.
Imports System.Runtime.InteropServices

Public Module ScreenSaverHelper
    Private Const SPI_GETSCREENSAVERRUNNING As UInteger = 114

    <DllImport("user32.dll", SetLastError:=True)>
    Private Function SystemParametersInfo(ByVal uiAction As UInteger, ByVal uiParam As UInteger, ByRef pvParam As Boolean, ByVal fWinIni As UInteger) As Boolean
    End Function

    Public Function IsScreenSaverActive() As Boolean
        Dim result As Boolean = False
        ' If the query itself fails, the result is False, the same as "not running".
        If SystemParametersInfo(SPI_GETSCREENSAVERRUNNING, 0, result, 0) Then
            Return result
        End If
        Return False
    End Function
End Module
