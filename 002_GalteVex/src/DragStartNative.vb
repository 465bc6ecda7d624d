' Declares Win32 and DWM interop signatures, the structures they marshal, and helpers that measure
' windows, monitors and the cursor in physical screen pixels. TryGetDraggableChildRect converts a
' screen point into a top-level window's client space, finds the child window there, turns that
' child's client area into screen coordinates, and compares it with the window bounds from
' GetWindowRectPhysical. GetWindowRectPhysical tries three sources in order: DWM extended frame
' bounds, then GetWindowRect converted per monitor, then a rectangle scaled by the window's DPI.
' Other helpers resolve monitor info for a rectangle, translate hit-test codes into sizing edges,
' and read the cursor position and DPI-aware system metrics.
Imports System.Runtime.InteropServices
Imports System.Text

Module DragStartNative
    ' ===== P/Invoke =====
    Private Const WM_NCHITTEST As Integer = &H84
    Private Const HTCAPTION As Integer = 2

    Private Const GA_ROOT As UInteger = 2
    Private Const DWMWA_EXTENDED_FRAME_BOUNDS As Integer = 9
    Private Const DWMWA_CLOAKED As Integer = 14
    Private Const GW_HWNDPREV As UInteger = 3
    Private Const MONITOR_DEFAULTTONEAREST As UInteger = 2

    Private Const HTTRANSPARENT = -1
    Private Const HTNOWHERE As Integer = 0

    Private Const DWMWA_CAPTION_BUTTON_BOUNDS As Integer = 5
    Private Const WM_GETTITLEBARINFOEX As Integer = &H33F

    Private Const SMTO_ABORTIFHUNG As UInteger = &H2

    ' Hit-test constants
    Private Const HTLEFT As Integer = 10
    Private Const HTRIGHT As Integer = 11
    Private Const HTTOP As Integer = 12
    Private Const HTTOPLEFT As Integer = 13
    Private Const HTTOPRIGHT As Integer = 14
    Private Const HTBOTTOM As Integer = 15
    Private Const HTBOTTOMLEFT As Integer = 16
    Private Const HTBOTTOMRIGHT As Integer = 17

    Private Const GWL_STYLE As Integer = -16
    Private Const WS_THICKFRAME As Integer = &H40000
    Private Const SM_CYCAPTION As Integer = 4
    Private Const SM_CYFRAME As Integer = 33
    Private Const SM_CXPADDEDBORDER As Integer = 92

    ''' <summary>
    ''' CharSet.Auto binds to the Unicode export on current Windows. nMaxCount is taken from the
    ''' StringBuilder capacity, so the class name is cut to fit the buffer.
    ''' </summary>
    <Runtime.InteropServices.DllImport("user32.dll", CharSet:=CharSet.Auto)>
    Friend Function GetClassName(hWnd As IntPtr, <Out> lpClassName As System.Text.StringBuilder, nMaxCount As Integer) As Integer
    End Function

    Public Declare Function MonitorFromWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal dwFlags As UInteger) As IntPtr

    Public Declare Auto Function GetMonitorInfo Lib "user32" (ByVal hMonitor As IntPtr, ByRef lpmi As MONITORINFOEX) As Boolean

    Private Declare Function GetClientRect Lib "user32" (ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean

    Private Declare Function ClientToScreen Lib "user32" (ByVal hWnd As IntPtr, ByRef lpPoint As POINT) As Boolean

    Public Declare Function GetCursorPos Lib "user32.dll" (ByRef pt As POINT) As Boolean

    Private Declare Function WindowFromPoint Lib "user32.dll" (ByVal pt As POINT) As IntPtr

    Private Declare Function GetAncestor Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal gaFlags As UInteger) As IntPtr

    Private Declare Function ScreenToClient Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef pt As POINT) As Boolean

    Private Declare Auto Function SendMessage Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Declare Function GetWindowRect Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef rc As RECT) As Boolean

    Private Declare Function GetWindowThreadProcessId Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpdwProcessId As UInteger) As UInteger

    Private Declare Function GetWindow Lib "user32.dll" (ByVal hWnd As IntPtr, ByVal uCmd As UInteger) As IntPtr

    ''' <summary>
    ''' These two overloads call the same export, one filling a RECT and one a UInteger. cbAttribute
    ''' must equal the size of the ByRef argument, and a return of 0 (S_OK) means the value was
    ''' written.
    ''' </summary>
    Private Declare Function DwmGetWindowAttribute Lib "dwmapi.dll" (ByVal hWnd As IntPtr, ByVal dwAttribute As Integer, ByRef pvAttribute As RECT, ByVal cbAttribute As Integer) As Integer
    Private Declare Function DwmGetWindowAttribute Lib "dwmapi.dll" (ByVal hWnd As IntPtr, ByVal dwAttribute As Integer, ByRef pvAttribute As UInteger, ByVal cbAttribute As Integer) As Integer

    Private Declare Function RealChildWindowFromPoint Lib "user32.dll" (ByVal hWndParent As IntPtr, ByVal ptParentClient As POINT) As IntPtr

    Private Declare Function MapWindowPoints Lib "user32.dll" (ByVal hWndFrom As IntPtr, ByVal hWndTo As IntPtr, ByRef pt As POINT, ByVal cPoints As Integer) As Integer

    Private Declare Function DwmDefWindowProc Lib "dwmapi.dll" (ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr, ByRef plResult As Integer) As Boolean

    Private Declare Function GetParent Lib "user32.dll" (ByVal hWnd As IntPtr) As IntPtr

    Private Declare Auto Function SendMessageTimeout Lib "user32.dll" (
    ByVal hWnd As IntPtr, ByVal msg As Integer,
    ByVal wParam As IntPtr, ByVal lParam As IntPtr,
    ByVal fuFlags As UInteger, ByVal uTimeout As UInteger,
    ByRef lpdwResult As IntPtr) As IntPtr

    Private Declare Function MonitorFromPoint Lib "user32.dll" (ByVal pt As POINT, ByVal dwFlags As UInteger) As IntPtr
    Private Declare Function MonitorFromRect Lib "user32.dll" (ByRef lprc As RECT, ByVal dwFlags As UInteger) As IntPtr

    Private Declare Function GetPhysicalCursorPos Lib "user32.dll" (ByRef lpPoint As POINT) As Boolean

    Private Declare Function LogicalToPhysicalPointForPerMonitorDPI Lib "user32.dll" (ByVal hWnd As IntPtr, ByRef lpPoint As POINT) As Boolean

    Private Declare Function GetWindowLong Lib "user32.dll" (hWnd As IntPtr, nIndex As Integer) As Integer

    <DllImport("user32.dll", SetLastError:=True)> Private Function IsZoomed(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The sequential layout matches the native POINT. The widening conversions let it be used
    ''' wherever a System.Drawing.Point is expected, and the reverse.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure POINT
        Public X As Integer
        Public Y As Integer

        Public Sub New(ByVal x As Integer, ByVal y As Integer)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Widening Operator CType(ByVal p As POINT) As System.Drawing.Point
            Return New System.Drawing.Point(p.X, p.Y)
        End Operator

        Public Shared Widening Operator CType(ByVal p As System.Drawing.Point) As POINT
            Return New POINT(p.X, p.Y)
        End Operator
    End Structure

    ''' <summary>
    ''' Right and Bottom are treated as exclusive edges, so Width and Height are plain differences:
    ''' Left 10 and Right 110 give Width 100, and a reversed rectangle gives a negative value.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure RECT
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer

        Public Sub New(ByVal l As Integer, ByVal t As Integer, ByVal r As Integer, ByVal b As Integer)
            Left = l : Top = t : Right = r : Bottom = b
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return Right - Left
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return Bottom - Top
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' SizeConst makes both arrays marshal inline as six-element blocks, so they must hold exactly
    ''' six items before the structure is marshalled.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure TITLEBARINFOEX
        Public cbSize As Integer
        Public rcTitleBar As RECT
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public rgstate As Integer()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
        Public rgrect As RECT()
    End Structure

    Private Declare Function GetCapture Lib "user32.dll" () As IntPtr

    Private Declare Function GetDpiForWindow Lib "user32.dll" (ByVal hWnd As IntPtr) As UInteger

    <DllImport("user32.dll")> Private Function GetSystemMetrics(ByVal nIndex As Integer) As Integer
    End Function

    <DllImport("user32.dll")> Private Function GetSystemMetricsForDpi(ByVal nIndex As Integer, ByVal dpi As UInteger) As Integer
    End Function

    ''' <summary>
    ''' Returns True only when the child window under sp sits close to the top of topHwnd and is
    ''' short. childRectScreen is filled as soon as the child's client area is known, even when the
    ''' method then returns False.
    ''' </summary>
    Public Function TryGetDraggableChildRect(topHwnd As IntPtr, sp As POINT, ByRef childRectScreen As RECT) As Boolean
        Dim topRect As New RECT, childRectClient As New RECT
        Dim hasCaptionButtons As Boolean, noTitleBar As Boolean
        Try
            Dim childUnderCursorByPoint As IntPtr
            ' RealChildWindowFromPoint expects parent-client coordinates, so a copy of sp is
            ' converted first and the caller's point is left unchanged.
            Dim clientPoint As POINT = sp
            ScreenToClient(topHwnd, clientPoint)
            childUnderCursorByPoint = RealChildWindowFromPoint(topHwnd, clientPoint)
            ' When no child covers the point, RealChildWindowFromPoint returns the parent itself,
            ' so that case is rejected like a zero handle.
            If childUnderCursorByPoint = IntPtr.Zero OrElse childUnderCursorByPoint = topHwnd Then
                Return False
            End If
            Dim childClass As New StringBuilder(256)
            GetClassName(childUnderCursorByPoint, childClass, childClass.Capacity)
            Dim childClassName As String = childClass.ToString()

            If GetClientRect(childUnderCursorByPoint, childRectClient) = False Then
                Return False
            End If

            ' The client rectangle's origin is mapped to the screen and its size is added. For
            ' example, client 0,0,300,40 with its origin at screen 500,220 gives 500,220,800,260.
            Dim p As POINT = New POINT(childRectClient.Left, childRectClient.Top)
            ClientToScreen(childUnderCursorByPoint, p)
            childRectScreen = New RECT(p.X, p.Y, p.X + (childRectClient.Right - childRectClient.Left), p.Y + (childRectClient.Bottom - childRectClient.Top))

            If GetWindowRectPhysical(topHwnd, topRect) = False Then
                Return False
            End If
            Dim childHeight = childRectScreen.Bottom - childRectScreen.Top
            ' Example: topRect.Top 200 and child top 220 give an offset of 20, which is under 120,
            ' so noTitleBar is True. A child height of 40 is at most 80, so hasCaptionButtons is
            ' True and the method returns True.
            noTitleBar = (childRectScreen.Top - topRect.Top) < 120
            hasCaptionButtons = (childHeight <= 80)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"TryGetDraggableChildRect: {ex.Message}")
        End Try

        If noTitleBar AndAlso hasCaptionButtons Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Compares the process that owns hWnd with the current process. A pid left at 0, for example
    ''' because the handle is invalid, always gives False.
    ''' </summary>
    Private Function IsOurProcessWindow(hWnd As IntPtr) As Boolean
        Dim pid As UInteger = 0
        Try
            GetWindowThreadProcessId(hWnd, pid)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("IsOurProcessWindow: " + ex.Message)
        End Try
        Return pid <> 0 AndAlso pid = Process.GetCurrentProcess().Id
    End Function

    ''' <summary>
    ''' An HRESULT of 0 means DWM supplied the frame bounds. An exception from the call, such as a
    ''' failed load of dwmapi, is reported as False.
    ''' </summary>
    Private Function TryGetExtendedFrameBounds(hWnd As IntPtr, ByRef rc As RECT) As Boolean
        Try
            Return DwmGetWindowAttribute(hWnd, DWMWA_EXTENDED_FRAME_BOUNDS, rc, Runtime.InteropServices.Marshal.SizeOf(GetType(RECT))) = 0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A window counts as cloaked only if the attribute read succeeds and its value is nonzero. A
    ''' failure is reported as not cloaked.
    ''' </summary>
    Private Function IsCloaked(hWnd As IntPtr) As Boolean
        Try
            Dim v As UInteger = 0
            Return (DwmGetWindowAttribute(hWnd, DWMWA_CLOAKED, v, Runtime.InteropServices.Marshal.SizeOf(GetType(UInteger))) = 0) AndAlso (v <> 0)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Packs x into the low 16 bits and y into the high 16 bits, as mouse-message lParams do. For
    ''' example, x=300 and y=200 give &amp;H00C8012C. Negative values keep only their low 16 bits.
    ''' </summary>
    Private Function MakeLParam(x As Integer, y As Integer) As IntPtr
        Return CType(((y And &HFFFF) << 16) Or (x And &HFFFF), IntPtr)
    End Function

    ''' <summary>
    ''' Left and Top are inclusive and Right and Bottom exclusive. For the rectangle 0,0,100,50, the
    ''' point x=100 is outside.
    ''' </summary>
    Private Function PtInRect(r As RECT, x As Integer, y As Integer) As Boolean
        Return x >= r.Left AndAlso x < r.Right AndAlso y >= r.Top AndAlso y < r.Bottom
    End Function


    ''' <summary>
    ''' szDevice marshals as a fixed 32-character buffer. cbSize must be set to the marshalled size
    ''' before GetMonitorInfo, as done below, so the API fills the extended form.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Public Structure MONITORINFOEX
        Public cbSize As Integer
        Public rcMonitor As RECT
        Public rcWork As RECT
        Public dwFlags As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
        Public szDevice As String
    End Structure
    Public Structure KBDLLHOOKSTRUCT
        Public vkCode As UInteger
        Public scanCode As UInteger
        Public flags As UInteger
        Public time As UInteger
        Public dwExtraInfo As IntPtr
    End Structure

    ''' <summary>
    ''' pt is declared with the module's POINT type, so hook data can be passed straight to the
    ''' POINT-based helpers here.
    ''' </summary>
    Public Structure MSLLHOOKSTRUCT
        Public pt As POINT
        Public mouseData As Integer
        Public flags As Integer
        Public time As Integer
        Public dwExtraInfo As IntPtr
    End Structure

    ''' <summary>
    ''' MONITOR_DEFAULTTONEAREST means a rectangle off every screen still maps to the closest
    ''' monitor. The center-point lookup runs only if a zero handle comes back anyway. For example,
    ''' the rectangle 100,0,500,300 uses the center 300,150.
    ''' </summary>
    Public Function GetMonitorInfoForRectPhysical(ByRef r As RECT) As MONITORINFOEX
        ' 1) MonitorFromRect
        Dim hMon As IntPtr = MonitorFromRect(r, MONITOR_DEFAULTTONEAREST)  ' falls back naar nearest
        If hMon = IntPtr.Zero Then
            Dim cx = (r.Left + r.Right) \ 2
            Dim cy = (r.Top + r.Bottom) \ 2
            hMon = MonitorFromPoint(New POINT(cx, cy), MONITOR_DEFAULTTONEAREST)                      ' last resort
        End If

        Dim info As New MONITORINFOEX
        info.cbSize = Runtime.InteropServices.Marshal.SizeOf(info)
        ' If GetMonitorInfo fails, rcMonitor becomes the primary screen's size anchored at 0,0,
        ' while rcWork and dwFlags stay zero.
        If Not GetMonitorInfo(hMon, info) Then
            ' Kleine safety: fallback naar primary als dit faalt
            info.rcMonitor = New RECT(0, 0, Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
            info.szDevice = String.Empty
        End If
        Return info
    End Function

    ''' <summary>
    ''' True only for the eight border and corner codes 10 to 17. Caption, client and transparent
    ''' codes all give False.
    ''' </summary>
    Private Function IsResizeHit(hit As Integer) As Boolean
        Select Case hit
            Case HTLEFT, HTRIGHT, HTTOP, HTTOPLEFT, HTTOPRIGHT, HTBOTTOM, HTBOTTOMLEFT, HTBOTTOMRIGHT
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' These values use their own numbering, 0 to 8, not the hit-test codes. EdgeFromHit does the
    ''' translation, and any code outside the eight border codes maps to None.
    ''' </summary>
    Public Enum SizingEdge As Byte
        None = 0
        LeftEdge = 1
        RightEdge = 2
        TopEdge = 3
        BottomEdge = 4
        TopLeft = 5
        TopRight = 6
        BottomLeft = 7
        BottomRight = 8
    End Enum


    Private Function EdgeFromHit(hit As Integer) As SizingEdge
        Select Case hit
            Case HTLEFT : Return SizingEdge.LeftEdge
            Case HTRIGHT : Return SizingEdge.RightEdge
            Case HTTOP : Return SizingEdge.TopEdge
            Case HTBOTTOM : Return SizingEdge.BottomEdge
            Case HTTOPLEFT : Return SizingEdge.TopLeft
            Case HTTOPRIGHT : Return SizingEdge.TopRight
            Case HTBOTTOMLEFT : Return SizingEdge.BottomLeft
            Case HTBOTTOMRIGHT : Return SizingEdge.BottomRight
            Case Else : Return SizingEdge.None
        End Select
    End Function

    ''' <summary>
    ''' OrElse short-circuits, so GetCursorPos runs only when the physical read fails, and it then
    ''' overwrites p.
    ''' </summary>
    Private Function TryGetPhysicalCursor(ByRef p As POINT) As Boolean
        Return GetPhysicalCursorPos(p) OrElse GetCursorPos(p)  ' fallback intact
    End Function

    ''' <summary>
    ''' Every coordinate is multiplied by dpi/96 and rounded. At 144 dpi the factor is 1.5, so
    ''' 10,20,110,220 becomes 15,30,165,330. If GetDpiForWindow throws, dpi stays 96 and the
    ''' rectangle is unchanged. If it returns 0, every coordinate becomes 0.
    ''' </summary>
    Private Function ScaleRectByDpi(hWnd As IntPtr, ByRef r As RECT) As RECT
        ' alleen gebruiken als je werkelijk logisch vs. fysiek scheidt
        Dim dpi As UInteger = 96
        Try
            dpi = GetDpiForWindow(hWnd)
        Catch
        End Try
        Dim factor As Double = dpi / 96

        Return New RECT(
        CInt(Math.Round(r.Left * factor)),
        CInt(Math.Round(r.Top * factor)),
        CInt(Math.Round(r.Right * factor)),
        CInt(Math.Round(r.Bottom * factor)))
    End Function


    ''' <summary>
    ''' Returns False only when both the DWM read and GetWindowRect fail. Once GetWindowRect
    ''' succeeds, one of the later steps always produces rcOut.
    ''' </summary>
    Private Function GetWindowRectPhysical(hWnd As IntPtr, ByRef rcOut As RECT) As Boolean
        ' 1) Voorkeur: DWM extended frame (zelfde maat als cursor/monitor)
        Dim rcDwm As New RECT
        If DwmGetWindowAttribute(hWnd, DWMWA_EXTENDED_FRAME_BOUNDS, rcDwm, Runtime.InteropServices.Marshal.SizeOf(GetType(RECT))) = 0 Then
            rcOut = rcDwm
            Return True
        End If

        ' 2) Fallback: gewone rect
        Dim rc As New RECT
        If Not GetWindowRect(hWnd, rc) Then Return False

        ' 3) Preferred: per-monitor-aware conversie van logical->physical
        Dim p1 As New POINT(rc.Left, rc.Top)
        Dim p2 As New POINT(rc.Right, rc.Bottom)
        ' Both corners must convert. If the second fails after the first succeeded, the DPI
        ' fallback still scales the untouched rc, so a half-converted rectangle is never returned.
        If LogicalToPhysicalPointForPerMonitorDPI(hWnd, p1) AndAlso
       LogicalToPhysicalPointForPerMonitorDPI(hWnd, p2) Then

            rcOut = New RECT(p1.X, p1.Y, p2.X, p2.Y)
            Return True
        End If

        ' 4) Diepste fallback: schaal met per-window DPI
        rcOut = ScaleRectByDpi(hWnd, rc)
        Return True
    End Function

    ''' <summary>
    ''' Uses a 256-character buffer. If GetClassName fails, the builder stays empty and an empty
    ''' string is returned.
    ''' </summary>
    Private Function GetClassNameString(hWnd As IntPtr) As String
        Dim sb As New System.Text.StringBuilder(256)
        GetClassName(hWnd, sb, sb.Capacity)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' A result of zero or less from the DPI-aware call is treated as a failure, just like an
    ''' exception. The fallback scales the plain metric: for example, a metric of 23 at 120 dpi
    ''' becomes 23 × 1.25 = 28.75, which CInt rounds to 29.
    ''' </summary>
    Private Function GetMetricForDpi(index As Integer, dpi As UInteger) As Integer
        ' Modern API (Win10 1607+): probeer DPI-afhankelijk
        Try
            Dim v = GetSystemMetricsForDpi(index, dpi)
            If v > 0 Then Return v
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("GetMetricForDpi: " + ex.Message)
        End Try
        ' Fallback: schaal handmatig naar DPI
        Return CInt(GetSystemMetrics(index) * (dpi / 96.0))
    End Function

End Module
