' Closes a given process in two steps. It first posts WM_CLOSE to each top-level window the
' process owns. If the process is still running half a second later, it kills it. Handles are
' found by walking every top-level window with EnumWindows and keeping those whose owning process
' ID matches. The result list and the target ID reach the callback through a GCHandle passed as
' lParam. Each step is logged through AppendDebugMessage.
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class WindowCloser

    Private Const WM_CLOSE As UInteger = &H10

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function PostMessage(hWnd As IntPtr, msg As UInteger, wParam As IntPtr, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function EnumWindows(callback As EnumWindowsProc, lParam As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowThreadProcessId(hWnd As IntPtr, ByRef lpdwProcessId As Integer) As UInteger
    End Function

    Private Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ' Method to close the window of a specific process
    Public Shared Sub CloseProcessWindow(process As Process)
        ' A process that is Nothing or has already exited returns at once, with nothing logged.
        If process Is Nothing OrElse process.HasExited Then Return

        AppendDebugMessage($"Attempting to close process windows for: {process.ProcessName} (ID: {process.Id})")

        ' Enumerate all windows for the process and send WM_CLOSE
        For Each handle In EnumerateProcessWindows(process.Id)
            ' PostMessage only queues the message and returns at once. True means it was queued,
            ' not that the window closed.
            If PostMessage(handle, WM_CLOSE, IntPtr.Zero, IntPtr.Zero) Then
                AppendDebugMessage($"Sent WM_CLOSE message to {process.ProcessName} window (Handle: {handle})")
            Else
                AppendDebugMessage($"Failed to send WM_CLOSE message to {process.ProcessName} window (Handle: {handle})")
            End If
        Next

        ' Wait for the process to close
        Thread.Sleep(500) ' Allow some time for the process to exit after sending WM_CLOSE

        ' Only one fixed 500 ms wait is given. A window that is slow to close, or that shows a
        ' prompt, ends up killed.
        If Not process.HasExited Then
            AppendDebugMessage($"{process.ProcessName} did not close with WM_CLOSE. Attempting Process.Kill.")
            Try
                process.Kill()
                ' WaitForExit with no timeout blocks until the killed process has really gone.
                process.WaitForExit() ' Wait for it to exit
                AppendDebugMessage($"Process killed: {process.ProcessName} (ID: {process.Id})")
            Catch ex As Exception
                AppendDebugMessage($"Failed to kill process: {process.ProcessName} (ID: {process.Id}). Error: {ex.Message}")
            End Try
        Else
            AppendDebugMessage($"{process.ProcessName} exited successfully after WM_CLOSE.")
        End If
    End Sub

    ' Helper method to enumerate window handles for a given process
    Private Shared Function EnumerateWindowHandles(process As Process) As IEnumerable(Of IntPtr)
        Dim [handles] As New List(Of IntPtr)
        ' The list and the target ID are wrapped in a GCHandle so that managed state can pass
        ' through EnumWindows' lParam as an IntPtr and be recovered in the callback.
        Dim handle = GCHandle.Alloc(Tuple.Create([handles], process.Id))

        Try
            ' EnumWindows calls the callback for every top-level window before it returns, so the
            ' handle can be freed right after.
            EnumWindows(AddressOf EnumWindowsCallback, GCHandle.ToIntPtr(handle))
        Finally
            handle.Free()
        End Try

        Return [handles]
    End Function

    ' Enumerate window callback for checking the process ID
    Private Shared Function EnumWindowsCallback(hWnd As IntPtr, lParam As IntPtr) As Boolean
        Dim processId As Integer
        ' Fills processId with the ID of the process that created the window. The returned thread
        ' ID is ignored.
        GetWindowThreadProcessId(hWnd, processId)

        Dim handle = GCHandle.FromIntPtr(lParam)
        Dim state = CType(handle.Target, Tuple(Of List(Of IntPtr), Integer))
        Dim windowHandles As List(Of IntPtr) = state.Item1

        If processId = state.Item2 Then
            windowHandles.Add(hWnd)
        End If

        ' Returning True tells EnumWindows to keep going through all remaining windows.
        Return True
    End Function

    ' Enumerate windows for the given process ID
    Private Shared Iterator Function EnumerateProcessWindows(targetProcessId As Integer) As IEnumerable(Of IntPtr)
        ' Scans the running processes only to find the one with the given ID. If it has already
        ' gone, nothing is yielded.
        For Each proc In Process.GetProcesses()
            If proc.Id = targetProcessId Then
                For Each handle In EnumerateWindowHandles(proc)
                    Yield handle
                Next
            End If
        Next
    End Function

End Class
