Imports System.Threading

''' <summary>
''' Capture state: whether the hardware (DirectX) path is in use ("1") or the GDI path ("0"),
''' whether capture has been set up for the selected screen, and whether the settings forbid
''' switching to hardware capture.
''' </summary>
Module ScreenCaptureHelper
    Public _initializedMain As Integer
    Public neverChangeHW As Integer
    Private _hwAcceleration As Integer

    Public Function GetHWAcceleration() As String
        Return CStr(Volatile.Read(_hwAcceleration))
    End Function

    ''' <summary>"1" turns the hardware path on for a width x height desktop; anything else turns it off and releases DirectX.</summary>
    Public Function SetHWAcceleration(value As String, width As Integer, height As Integer) As Task
        Dim onOff = If(value = "1", 1, 0)
        Volatile.Write(_hwAcceleration, onOff)
        If onOff = 0 Then ScreenCapture.Release()
        DebugLogger.AppendDebugMessage($"HW acceleration {onOff} at {width}x{height}")
        Return Task.CompletedTask
    End Function
End Module
