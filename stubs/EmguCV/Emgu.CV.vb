' Stand-in for the Emgu.CV image library, which no registry here serves. It holds only the members
' that BitmapComparer calls and does their pixel work in managed code on 8-bit images
' (4-channel BGRA or 1-channel gray).
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure
Imports Emgu.CV.Util

Namespace Emgu.CV.CvEnum
    Public Enum DepthType
        Cv8U = 0
    End Enum
    Public Enum ElementShape
        Rectangle = 0
    End Enum
    Public Enum ColorConversion
        Bgra2Gray = 10
    End Enum
    Public Enum ThresholdType
        Binary = 0
    End Enum
    Public Enum BorderType
        [Default] = 4
    End Enum
    Public Enum RetrType
        External = 0
    End Enum
    Public Enum ChainApproxMethod
        ChainApproxSimple = 2
    End Enum
    Public Enum MorphOp
        Erode = 0
        Dilate = 1
        Close = 3
    End Enum
End Namespace

Namespace Emgu.CV.Structure
    Public Structure MCvScalar
        Public V0, V1, V2, V3 As Double
        Public Sub New(v0 As Double, Optional v1 As Double = 0, Optional v2 As Double = 0, Optional v3 As Double = 0)
            Me.V0 = v0 : Me.V1 = v1 : Me.V2 = v2 : Me.V3 = v3
        End Sub
    End Structure
    Public Structure Bgra
    End Structure
    Public Structure Gray
    End Structure
End Namespace

Namespace Emgu.CV.Util
    Public Class VectorOf(Of T)
        Implements IDisposable
        Friend ReadOnly Items As New List(Of T)
        Public ReadOnly Property Size As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return Items(index)
            End Get
        End Property
        ''' <summary>
        ''' Dispose does nothing in this stub because the items are a managed list, whereas Emgu
        ''' CV's vectors release their native memory here.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class VectorOfPoint
        Inherits VectorOf(Of Point)
    End Class

    Public Class VectorOfVectorOfPoint
        Inherits VectorOf(Of VectorOfPoint)
    End Class
End Namespace

Namespace Emgu.CV
    ''' <summary>Anything CvInvoke takes: a Mat or an Image.</summary>
    Public Interface IInputArray
        Function GetInputArray() As Mat
    End Interface

    ''' <summary>An 8-bit image of Rows x Cols pixels with NumberOfChannels bytes each, rows packed.</summary>
    Public Class Mat
        Implements IInputArray, IDisposable
        Friend Data As Byte() = New Byte() {}
        Private _handle As GCHandle
        Public ReadOnly Property Rows As Integer
        Public ReadOnly Property Cols As Integer
        Public ReadOnly Property NumberOfChannels As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The depth argument is ignored in this stub, which always stores one byte per channel,
        ''' unlike Emgu CV, whose Mat allocates elements of the requested depth.
        ''' </summary>
        Public Sub New(rows As Integer, cols As Integer, type As DepthType, channels As Integer)
            Allocate(rows, cols, channels)
        End Sub

        Friend Sub Allocate(rows As Integer, cols As Integer, channels As Integer)
            If rows = _Rows AndAlso cols = _Cols AndAlso channels = _NumberOfChannels AndAlso Data.Length > 0 Then Return
            Free()
            _Rows = rows : _Cols = cols : _NumberOfChannels = channels
            Data = New Byte(rows * cols * channels - 1) {}
            _handle = GCHandle.Alloc(Data, GCHandleType.Pinned)
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return Cols
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return Rows
            End Get
        End Property
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Data.Length = 0
            End Get
        End Property
        Public ReadOnly Property [Step] As Integer
            Get
                Return Cols * NumberOfChannels
            End Get
        End Property
        Public ReadOnly Property DataPointer As IntPtr
            Get
                Return If(_handle.IsAllocated, _handle.AddrOfPinnedObject(), IntPtr.Zero)
            End Get
        End Property

        Public Sub SetTo(value As MCvScalar)
            Dim v = {value.V0, value.V1, value.V2, value.V3}
            For i = 0 To Data.Length - 1
                Data(i) = CByte(Math.Max(0, Math.Min(255, v(i Mod NumberOfChannels))))
            Next
        End Sub

        Public Sub CopyTo(dst As Mat)
            dst.Allocate(Rows, Cols, NumberOfChannels)
            Buffer.BlockCopy(Data, 0, dst.Data, 0, Data.Length)
        End Sub

        Public Function Clone() As Mat
            Dim m As New Mat()
            CopyTo(m)
            Return m
        End Function

        Public Function ToImage(Of TColor As Structure, TDepth)(Optional copyData As Boolean = False) As Image(Of TColor, TDepth)
            Return New Image(Of TColor, TDepth)(If(copyData, Clone(), Me), copyData)
        End Function

        Public Function GetInputArray() As Mat Implements IInputArray.GetInputArray
            Return Me
        End Function

        Private Sub Free()
            If _handle.IsAllocated Then _handle.Free()
            Data = New Byte() {}
            _Rows = 0 : _Cols = 0
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Free()
        End Sub
    End Class

    ''' <summary>A typed view of a Mat: Bgra gives 4 channels, Gray one.</summary>
    Public Class Image(Of TColor As Structure, TDepth)
        Implements IInputArray, IDisposable
        Friend ReadOnly Mat As Mat
        Private ReadOnly _ownsMat As Boolean

        Friend Sub New(mat As Mat, ownsMat As Boolean)
            Me.Mat = mat : _ownsMat = ownsMat
        End Sub

        Public Sub New(width As Integer, height As Integer)
            Me.New(New Mat(height, width, DepthType.Cv8U, If(GetType(TColor) Is GetType(Gray), 1, 4)), True)
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return Mat.Width
            End Get
        End Property
        Public ReadOnly Property Height As Integer
            Get
                Return Mat.Height
            End Get
        End Property

        Public Function AbsDiff(other As Image(Of TColor, TDepth)) As Image(Of TColor, TDepth)
            Dim result As New Image(Of TColor, TDepth)(Width, Height)
            CvInvoke.AbsDiff(Me, other, result)
            Return result
        End Function

        Public Function GetInputArray() As Mat Implements IInputArray.GetInputArray
            Return Mat
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            If _ownsMat Then Mat.Dispose()
        End Sub
    End Class

    Public Module BitmapExtension
        ''' <summary>Copies the bitmap's pixels as 4-channel BGRA into dst, resizing it as needed.</summary>
        <Runtime.CompilerServices.Extension>
        Public Sub ToMat(bitmap As Bitmap, dst As Mat)
            dst.Allocate(bitmap.Height, bitmap.Width, 4)
            Dim bd = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            Try
                For y = 0 To bitmap.Height - 1
                    Marshal.Copy(bd.Scan0 + y * bd.Stride, dst.Data, y * dst.Step, dst.Step)
                Next
            Finally
                bitmap.UnlockBits(bd)
            End Try
        End Sub

        <Runtime.CompilerServices.Extension>
        Public Function ToMat(bitmap As Bitmap) As Mat
            Dim m As New Mat()
            ToMat(bitmap, m)
            Return m
        End Function
    End Module

    Public Class CvInvoke
        Public Shared Sub AbsDiff(src1 As IInputArray, src2 As IInputArray, dst As IInputArray)
            Dim a = src1.GetInputArray(), b = src2.GetInputArray(), d = dst.GetInputArray()
            If a.Rows <> b.Rows OrElse a.Cols <> b.Cols OrElse a.NumberOfChannels <> b.NumberOfChannels Then
                Throw New ArgumentException("AbsDiff needs inputs of the same size and type.")
            End If
            d.Allocate(a.Rows, a.Cols, a.NumberOfChannels)
            For i = 0 To a.Data.Length - 1
                d.Data(i) = CByte(Math.Abs(CInt(a.Data(i)) - b.Data(i)))
            Next
        End Sub

        Public Shared Sub CvtColor(src As IInputArray, dst As IInputArray, code As ColorConversion)
            ' The conversion code is ignored: any input is read as B, G, R from its first three
            ' channels and turned into one-channel gray. Emgu CV instead performs whichever
            ' conversion the code names.
            Dim s = src.GetInputArray(), d = dst.GetInputArray()
            Dim gray = New Byte(s.Rows * s.Cols - 1) {}
            For p = 0 To gray.Length - 1
                Dim o = p * s.NumberOfChannels
                gray(p) = CByte(Math.Round(0.114 * s.Data(o) + 0.587 * s.Data(o + 1) + 0.299 * s.Data(o + 2)))
            Next
            d.Allocate(s.Rows, s.Cols, 1)
            Buffer.BlockCopy(gray, 0, d.Data, 0, gray.Length)
        End Sub

        Public Shared Function Threshold(src As IInputArray, dst As IInputArray, thresh As Double, maxValue As Double, type As ThresholdType) As Double
            ' The threshold type is ignored and a binary threshold is always applied, unlike Emgu
            ' CV, which applies the type it is given.
            Dim s = src.GetInputArray(), d = dst.GetInputArray()
            Dim result = New Byte(s.Data.Length - 1) {}
            For i = 0 To result.Length - 1
                result(i) = If(s.Data(i) > thresh, CByte(Math.Min(255, maxValue)), CByte(0))
            Next
            d.Allocate(s.Rows, s.Cols, s.NumberOfChannels)
            Buffer.BlockCopy(result, 0, d.Data, 0, result.Length)
            Return thresh
        End Function

        Public Shared Function GetStructuringElement(shape As ElementShape, ksize As Size, anchor As Point) As Mat
            Dim m As New Mat(ksize.Height, ksize.Width, DepthType.Cv8U, 1)
            m.SetTo(New MCvScalar(1))
            Return m
        End Function

        Public Shared Sub Dilate(src As IInputArray, dst As IInputArray, element As IInputArray, anchor As Point, iterations As Integer, borderType As BorderType, borderValue As MCvScalar)
            ' The anchor, border type and border value are ignored, and only the kernel's size is
            ' used, not its cells. With a full rectangular kernel and the default border this
            ' gives the same result as OpenCV, but a custom anchor, kernel or border would not.
            Morph(src, dst, element, iterations, True)
        End Sub

        Public Shared Sub Erode(src As IInputArray, dst As IInputArray, element As IInputArray, anchor As Point, iterations As Integer, borderType As BorderType, borderValue As MCvScalar)
            Morph(src, dst, element, iterations, False)
        End Sub

        Public Shared Sub MorphologyEx(src As IInputArray, dst As IInputArray, operation As MorphOp, kernel As IInputArray, anchor As Point, iterations As Integer, borderType As BorderType, borderValue As MCvScalar)
            Select Case operation
                Case MorphOp.Erode : Morph(src, dst, kernel, iterations, False)
                Case MorphOp.Dilate : Morph(src, dst, kernel, iterations, True)
                Case MorphOp.Close
                    Morph(src, dst, kernel, iterations, True)
                    Morph(dst, dst, kernel, iterations, False)
                Case Else : Throw New NotSupportedException(operation.ToString())
            End Select
        End Sub

        ''' <summary>
        ''' Max (dilate) or min (erode) over the kernel's window, centred; pixels beyond the border are
        ''' ignored. The window is taken whole (GetStructuringElement sets every cell), so it is done
        ''' along the rows first and then along the columns.
        ''' </summary>
        Private Shared Sub Morph(src As IInputArray, dst As IInputArray, element As IInputArray, iterations As Integer, dilate As Boolean)
            Dim s = src.GetInputArray(), d = dst.GetInputArray(), k = element.GetInputArray()
            Dim cur = CType(s.Data.Clone(), Byte())
            Dim w = s.Cols, h = s.Rows, ch = s.NumberOfChannels
            ' Zero or negative iteration counts still run one pass here, whereas OpenCV copies the
            ' source unchanged when the iteration count is 0.
            For it = 1 To Math.Max(1, iterations)
                cur = MorphPass(MorphPass(cur, h, w, w * ch, ch, ch, k.Cols, dilate), w, h, ch, w * ch, ch, k.Rows, dilate)
            Next
            d.Allocate(h, w, ch)
            Buffer.BlockCopy(cur, 0, d.Data, 0, cur.Length)
        End Sub

        ' For each of "lines" lines (lineStep apart) of "count" cells (cellStep apart), each with ch
        ' channels: the max or min of the window of "size" cells centred on each cell.
        Private Shared Function MorphPass(data As Byte(), lines As Integer, count As Integer, lineStep As Integer, cellStep As Integer, ch As Integer, size As Integer, dilate As Boolean) As Byte()
            Dim result = New Byte(data.Length - 1) {}
            For line = 0 To lines - 1
                For i = 0 To count - 1
                    Dim jFrom = Math.Max(0, i - size \ 2), jTo = Math.Min(count - 1, i - size \ 2 + size - 1)
                    For c = 0 To ch - 1
                        Dim origin = line * lineStep + c
                        Dim best = data(origin + jFrom * cellStep)
                        For j = jFrom + 1 To jTo
                            Dim v = data(origin + j * cellStep)
                            If (v > best) = dilate AndAlso v <> best Then best = v
                        Next
                        result(origin + i * cellStep) = best
                    Next
                Next
            Next
            Return result
        End Function

        ''' <summary>
        ''' Outer contours of the non-zero areas (8-connected) of a 1-channel image. A contour holds
        ''' the area's pixels that touch the outside background (background reachable from the image
        ''' edge) or the edge itself; areas inside another area's hole have no such pixel and are left
        ''' out, as with External retrieval.
        ''' </summary>
        Public Shared Sub FindContours(image As IInputArray, contours As VectorOfVectorOfPoint, hierarchy As IInputArray, mode As RetrType, method As ChainApproxMethod)
            ' Mode, method and hierarchy are ignored. Each contour lists every boundary pixel in
            ' the order the flood reaches it. OpenCV instead traces the border in order, cuts
            ' straight runs down to their end points under ChainApproxSimple and fills the
            ' hierarchy.
            Dim m = image.GetInputArray()
            Dim w = m.Cols, h = m.Rows
            contours.Items.Clear()
            If w = 0 OrElse h = 0 Then Return
            Dim fg = Function(x As Integer, y As Integer) m.Data(y * w + x) <> 0
            ' Only the box around the non-zero pixels, one pixel wider on each side, is searched:
            ' everything beyond it is background that reaches the edge.
            Dim x0 = w, y0 = h, x1 = -1, y1 = -1
            For p = 0 To w * h - 1
                If m.Data(p) <> 0 Then x0 = Math.Min(x0, p Mod w) : x1 = Math.Max(x1, p Mod w) : y0 = Math.Min(y0, p \ w) : y1 = Math.Max(y1, p \ w)
            Next
            If x1 < 0 Then Return
            x0 = Math.Max(0, x0 - 1) : y0 = Math.Max(0, y0 - 1) : x1 = Math.Min(w - 1, x1 + 1) : y1 = Math.Min(h - 1, y1 + 1)
            ' Outside background: 4-connected flood from the box's edge.
            Dim outside(w * h - 1) As Boolean
            Dim stack As New Stack(Of Integer)
            For x = x0 To x1
                stack.Push(y0 * w + x) : stack.Push(y1 * w + x)
            Next
            For y = y0 To y1
                stack.Push(y * w + x0) : stack.Push(y * w + x1)
            Next
            While stack.Count > 0
                Dim p = stack.Pop()
                Dim px = p Mod w, py = p \ w
                If outside(p) OrElse fg(px, py) Then Continue While
                outside(p) = True
                If px > x0 Then stack.Push(p - 1)
                If px < x1 Then stack.Push(p + 1)
                If py > y0 Then stack.Push(p - w)
                If py < y1 Then stack.Push(p + w)
            End While
            Dim isOuter = Function(x As Integer, y As Integer) x = 0 OrElse y = 0 OrElse x = w - 1 OrElse y = h - 1 OrElse
                outside(y * w + x - 1) OrElse outside(y * w + x + 1) OrElse outside((y - 1) * w + x) OrElse outside((y + 1) * w + x)
            Dim seen(w * h - 1) As Boolean
            For y = y0 To y1
                For x = x0 To x1
                    Dim start = y * w + x
                    If seen(start) OrElse Not fg(x, y) Then Continue For
                    Dim contour As New VectorOfPoint()
                    stack.Push(start) : seen(start) = True
                    While stack.Count > 0
                        Dim p = stack.Pop()
                        Dim px = p Mod w, py = p \ w
                        If isOuter(px, py) Then contour.Items.Add(New Point(px, py))
                        For dy = -1 To 1
                            For dx = -1 To 1
                                Dim nx = px + dx, ny = py + dy
                                If nx < 0 OrElse ny < 0 OrElse nx >= w OrElse ny >= h Then Continue For
                                Dim n = ny * w + nx
                                If Not seen(n) AndAlso fg(nx, ny) Then seen(n) = True : stack.Push(n)
                            Next
                        Next
                    End While
                    If contour.Size > 0 Then contours.Items.Add(contour)
                Next
            Next
        End Sub

        Public Shared Function BoundingRectangle(points As VectorOfPoint) As Rectangle
            If points.Size = 0 Then Return Rectangle.Empty
            Dim minX = points.Items.Min(Function(p) p.X), maxX = points.Items.Max(Function(p) p.X)
            Dim minY = points.Items.Min(Function(p) p.Y), maxY = points.Items.Max(Function(p) p.Y)
            Return New Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1)
        End Function
    End Class
End Namespace
