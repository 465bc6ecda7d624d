' Changes Windows desktop appearance settings for the current user: wallpaper, the
' full-window-drag setting, and animation flags in the registry. DisableVisualEffects writes a
' one-pixel black bitmap as the wallpaper and records the previous path in originalWallpaper.
' RestoreOriginalWallpaper later reads that field, so both calls must go to the same instance, in
' that order. Registry edits to UserPreferencesMask send no notification, so callers follow them
' with BroadcastSettingsChange. Most methods catch errors and log them through DebugLogger; the
' two drag-setting methods without Try blocks report failure only through their Boolean result.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports System.Text
Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO

Public Class VisualEffectsManager

    ''' <summary>
    ''' These three overloads share one entry point: a String path for setting, a StringBuilder
    ''' buffer for reading, and an Integer passed by reference for numeric settings.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function SystemParametersInfo(uiAction As UInteger, uiParam As UInteger, pvParam As String, fWinIni As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function SystemParametersInfo(uiAction As UInteger, uiParam As UInteger, pvParam As StringBuilder, fWinIni As UInteger) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function SystemParametersInfo(uiAction As UInteger, uiParam As UInteger, ByRef pvParam As Integer, fWinIni As UInteger) As Boolean
    End Function

    Private Const SPIF_UPDATEINIFILE As UInteger = &H1
    Private Const SPIF_SENDCHANGE As UInteger = &H2
    Private Const SPI_GETDESKWALLPAPER As UInteger = &H73
    Private Const SPI_SETDESKWALLPAPER As UInteger = &H14
    Private Const SPI_GETDRAGFULLWINDOWS As UInteger = &H26
    Private Const SPI_SETDRAGFULLWINDOWS As UInteger = &H25
    Private Const WM_SETTINGCHANGE As UInteger = &H1A
    Private Const SMTO_ABORTIFHUNG As Integer = &H2
    Private Shared ReadOnly HWND_BROADCAST As IntPtr = New IntPtr(&HFFFF)
    Private Const MAX_PATH As Integer = 260

    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function SendMessageTimeout(hWnd As IntPtr, Msg As UInteger, wParam As IntPtr,
                                               lParam As String, fuFlags As UInteger, uTimeout As UInteger,
                                               ByRef lpdwResult As IntPtr) As IntPtr
    End Function

    ' Broadcast the settings change
    Public Sub BroadcastSettingsChange()
        Try
            Dim result As IntPtr = IntPtr.Zero
            ' The lParam string names the changed section, Control Panel\Desktop. SMTO_ABORTIFHUNG
            ' with a 1000 ms timeout keeps a hung window from blocking the broadcast. The return
            ' value and result are ignored.
            SendMessageTimeout(HWND_BROADCAST, WM_SETTINGCHANGE, IntPtr.Zero, "Control Panel\Desktop", SMTO_ABORTIFHUNG, 1000, result)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("Error broadcasting settings change: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only bit &amp;H2 (menu animation) of byte 0 of UserPreferencesMask changes; every other bit is written
    ''' back as read. Returns the mask written, or Nothing if the key is missing or any step
    ''' throws. Nothing is broadcast here.
    ''' </summary>
    Public Function SetFadeSlideMenusIntoView(enable As Boolean) As Byte()

        Dim result As Byte() = Nothing

        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
            If key IsNot Nothing Then
                ' A missing value leaves mask as Nothing, so indexing it throws. The Catch below
                ' handles that, and the method returns Nothing.
                Dim mask As Byte() = CType(key.GetValue("UserPreferencesMask"), Byte())
                If enable Then
                    ' With byte 0 = &H9C, Or &H2 gives &H9E, and And Not &H2 turns &H9E back
                    ' into &H9C.
                    mask(0) = mask(0) Or CType(&H2, Byte)
                Else
                    mask(0) = mask(0) And Not CType(&H2, Byte)
                End If
                ' The whole array is written back, so the other bytes keep the values that were
                ' read. A Byte() value is stored as REG_BINARY.
                key.SetValue("UserPreferencesMask", mask)
                result = mask
                key.Close()
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SetFadeSlideMenusIntoView: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Both flags live in byte 1 and go back in one SetValue. With &amp;H00, enabling both
    ''' gives &amp;H0A.
    ''' </summary>
    Public Function SetFadeSlideToolTipsAndMenuFade(enableToolTips As Boolean, enableMenuFade As Boolean) As Byte()
        Dim result As Byte() = Nothing

        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop", True)
            If key IsNot Nothing Then
                ' DirectCast throws if the value is not binary, and the array needs at least two
                ' bytes. Either failure ends up in the Catch, which returns Nothing.
                Dim userPreferencesMask As Byte() = DirectCast(key.GetValue("UserPreferencesMask"), Byte())
                If enableToolTips Then
                    userPreferencesMask(1) = userPreferencesMask(1) Or &H8 ' Enable tooltip fade
                Else
                    userPreferencesMask(1) = userPreferencesMask(1) And Not &H8 ' Disable tooltip fade
                End If
                If enableMenuFade Then
                    userPreferencesMask(1) = userPreferencesMask(1) Or &H2 ' Enable menu fade
                Else
                    userPreferencesMask(1) = userPreferencesMask(1) And Not &H2 ' Disable menu fade
                End If
                key.SetValue("UserPreferencesMask", userPreferencesMask)
                result = userPreferencesMask
                ' The key is closed only after a successful write.
                key.Close()
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SetFadeSlideToolTipsAndMenuFade: " & ex.Message)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' This stays empty until SetBlackWallpaper runs. Until then, RestoreOriginalWallpaper does
    ''' nothing.
    ''' </summary>
    Private originalWallpaper As String = ""

    ' Function to get the current wallpaper
    Public Function GetCurrentWallpaper() As String
        Dim wallpaperPath As New StringBuilder(MAX_PATH)
        Try
            ' On failure, the error is logged, and the caller still gets whatever the buffer holds
            ' as text.
            If Not SystemParametersInfo(SPI_GETDESKWALLPAPER, 260, wallpaperPath, 0) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("GetCurrentWallpaper: " & ex.Message)
        End Try

        Return wallpaperPath.ToString()
    End Function

    Public Sub SetWallpaper(wallpaperPath As String)
        Try
            ' SPIF_UPDATEINIFILE saves the change to the user profile, and SPIF_SENDCHANGE
            ' notifies open windows.
            If Not SystemParametersInfo(SPI_SETDESKWALLPAPER, 0, wallpaperPath, SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SetWallpaper: " & ex.Message)
        End Try
    End Sub

    ' Function to restore the original wallpaper
    Public Sub RestoreOriginalWallpaper()
        Try
            ' If no path was recorded, or the recorded file no longer exists, the black wallpaper
            ' stays in place.
            If Not String.IsNullOrEmpty(originalWallpaper) AndAlso File.Exists(originalWallpaper) Then
                SetWallpaper(originalWallpaper)
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("RestoreOriginalWallpaper: " & ex.Message)
        End Try
    End Sub


    ' Function to disable visual effects (set black wallpaper)
    Public Sub DisableVisualEffects()
        SetBlackWallpaper()
    End Sub

    ' Function to set a black wallpaper
    Private Sub SetBlackWallpaper()
        Try
            ' The current wallpaper is captured before it is overwritten. A second call while
            ' black.bmp is showing records black.bmp itself as the original.
            originalWallpaper = GetCurrentWallpaper()  ' Save the original wallpaper
            DebugLogger.AppendDebugMessage("SetBlackWallpaper Original Wallpaper: " & originalWallpaper)
            ' A fixed file name under local application data is overwritten on every call.
            Dim blackWallpaperPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "black.bmp")

            ' Create a black image and save it as black.bmp
            Using bmp As New Bitmap(1, 1)
                ' A new bitmap's pixel starts transparent, and Clear makes it opaque black.
                Using g As Graphics = Graphics.FromImage(bmp)
                    g.Clear(Color.Black)
                End Using
                ' The file must exist on disk before SetWallpaper, because the system loads the
                ' wallpaper from this path.
                bmp.Save(blackWallpaperPath, ImageFormat.Bmp)
            End Using

            SetWallpaper(blackWallpaperPath)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("SetBlackWallpaper: " & ex.Message)
        End Try
    End Sub

    Public Sub EnableShowWindowContentsWhileDragging(enable As Boolean)
        Try
            Dim intvalue As Integer = If(enable, 1, 0)
            ' SPI_SETDRAGFULLWINDOWS takes the setting from uiParam (1 or 0). The same Integer is
            ' passed as pvParam only to fit the overload.
            If Not SystemParametersInfo(SPI_SETDRAGFULLWINDOWS, Convert.ToUInt32(intvalue), intvalue, SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE) Then
                Throw New Win32Exception(Marshal.GetLastWin32Error())
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("EnableShowWindowContentsWhileDragging: " & ex.Message)
        End Try
    End Sub

    Public Function IsShowWindowContentsWhileDraggingEnabled() As Boolean
        Dim enabled As Integer = 0 ' Pointer to receive the current setting
        Dim uiParam As UInteger = 0 ' Unused parameter for SPI_GETDRAGFULLWINDOWS

        ' The Integer overload passes enabled by reference, so the API writes the current BOOL
        ' into it. A failed call returns False, which looks the same as the setting being off.
        If Not SystemParametersInfo(SPI_GETDRAGFULLWINDOWS, uiParam, enabled, 0) Then
            Return False
        End If

        Return enabled <> 0
    End Function

    ''' <summary>
    ''' This Shared variant does no logging and does not catch errors. Callers must check the
    ''' returned success flag.
    ''' </summary>
    Public Shared Function SetShowWindowContentsWhileDragging(enable As Boolean) As Boolean
        Dim dummy As Integer = 0 ' Unused, just for method signature
        ' The setting travels in uiParam, so dummy only fills the by-reference pvParam slot.
        Dim uiParam As UInteger = If(enable, 1UI, 0UI) ' Enable or disable the drag-full-windows setting

        ' Call the Windows API to set the ShowWindowContentsWhileDragging setting
        Return SystemParametersInfo(SPI_SETDRAGFULLWINDOWS, uiParam, dummy, SPIF_UPDATEINIFILE Or SPIF_SENDCHANGE)
    End Function

    ''' <summary>
    ''' MinAnimate is written as the string "0" (REG_SZ). Exceptions are swallowed without logging,
    ''' and nothing is broadcast.
    ''' </summary>
    Private Sub DisableAnimations()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Control Panel\Desktop\WindowMetrics", True)
            If key IsNot Nothing Then
                key.SetValue("MinAnimate", "0")
                key.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub DisableTransparency()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize", True)
            If key IsNot Nothing Then
                ' An Integer value is stored as REG_DWORD, so EnableTransparency becomes DWORD 0.
                ' Failures are ignored silently.
                key.SetValue("EnableTransparency", 0)
                key.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

End Class
