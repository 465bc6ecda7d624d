Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Emgu.CV
Imports Emgu.CV.Util
Imports Emgu.CV.CvEnum
Imports Emgu.CV.Structure

''' <summary>
''' Holds one baseline frame per instance in lastMat and compares new frames with it, or compares
''' two given bitmaps directly. Results are in the pixel coordinates of the input. Many paths return
''' Rectangle.Empty both for no change and for a failure.
''' </summary>
Public Class BitmapComparer

    ' EMGU2025 Version
    ' Crop the Regions.


    Private useFallbackMethod As Boolean = False ' Toggle for comparison method

    ' NEW: persistent , pre-allocated working Mats to avoid per-frame allocations
    Private lastMat As Emgu.CV.Mat = Nothing
    ''' <summary>
    ''' These Mats are owned by this instance and replaced or disposed by it, so keep no references
    ''' to them outside matLock.
    ''' </summary>
    Private currentMat As Emgu.CV.Mat = Nothing
    Private diffMat As Emgu.CV.Mat = Nothing
    Private grayMat As Emgu.CV.Mat = Nothing
    ''' <summary>
    ''' ResetBaseline, GetChangedRegionEMGU and GetChangedRegionEMGUAsync take this lock around all
    ''' Mat work. The helpers that resize or fill the Mats take no lock of their own, so call them
    ''' only while holding it.
    ''' </summary>
    Private ReadOnly matLock As New Object() ' guard for mat access (multi-threads concurrency issues)


    ' Dimensions used for Mats
    Private scaleFactor1 As Integer = 1


    ' Helper method to handle memory (Safe Zone)
    <DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")>
    Private Shared Sub CopyMemory(ByVal dest As IntPtr, ByVal src As IntPtr, ByVal count As Integer)
    End Sub

    Public Property UseFallbackMethodSet As Boolean
        Get
            Return useFallbackMethod
        End Get
        Set(value As Boolean)
            useFallbackMethod = value
        End Set
    End Property


    ''' <summary>
    ''' The ColorMatrix rows are the input R, G and B weights, each feeding all three outputs. Every
    ''' pixel becomes 0.3R+0.59G+0.11B; the weights sum to 1, so white stays white. Alpha is copied
    ''' unchanged. On failure the blank bitmap of the same size is returned.
    ''' </summary>
    Private Function ConvertToGrayscale(original As Image) As Image
        Dim grayscale As New Bitmap(original.Width, original.Height)
        Try
            Using g As Graphics = Graphics.FromImage(grayscale)
                Dim colorMatrix As New ColorMatrix(New Single()() {
                    New Single() {0.3F, 0.3F, 0.3F, 0, 0},
                    New Single() {0.59F, 0.59F, 0.59F, 0, 0},
                    New Single() {0.11F, 0.11F, 0.11F, 0, 0},
                    New Single() {0, 0, 0, 1, 0},
                    New Single() {0, 0, 0, 0, 1}
                })
                Dim imageAttributes As New ImageAttributes()
                imageAttributes.SetColorMatrix(colorMatrix)
                g.DrawImage(original, New Rectangle(0, 0, grayscale.Width, grayscale.Height),
                            0, 0, original.Width, original.Height, GraphicsUnit.Pixel, imageAttributes)
            End Using
        Catch ex As Exception
            ' Handle any errors
        End Try
        Return grayscale
    End Function

    ' Optimized when compare unsafe pointers.
    ' Did not reduce a lot the CPU use for a large fullscreen capture.
    Public Function GetPreciseChangedRegionRectsEMGU(bitmap1 As Bitmap, bitmap2 As Bitmap) As Rectangle
        Dim minX As Integer = Integer.MaxValue
        Dim maxX As Integer = Integer.MinValue
        Dim minY As Integer = Integer.MaxValue
        Dim maxY As Integer = Integer.MinValue

        ' Check the timming solution - yes quicker for large fullscreen
        Dim bmpRect As New Rectangle(0, 0, bitmap1.Width, bitmap1.Height)

        Dim dat1 As BitmapData = Nothing
        Dim dat2 As BitmapData = Nothing

        Try
            dat1 = bitmap1.LockBits(bmpRect, ImageLockMode.[ReadOnly], PixelFormat.Format32bppArgb)
            ' bitmap2 is locked with bitmap1's rectangle and read with bitmap1's stride, so both
            ' must have the same size. Both are locked as 32bpp ARGB, so equal widths give equal
            ' strides. A smaller bitmap2 throws here; the exception leaves this method after
            ' Finally unlocks dat1.
            dat2 = bitmap2.LockBits(bmpRect, ImageLockMode.[ReadOnly], PixelFormat.Format32bppArgb)

            Dim stride As Integer = dat1.Stride

            Dim p1 As IntPtr = dat1.Scan0
            Dim p2 As IntPtr = dat2.Scan0

            ' Samples every 4th pixel in each direction, so a change that touches no sampled pixel
            ' is missed, and the result spans only sampled points. Example: a single changed pixel
            ' at (8,12) gives (8,12,1,1).
            For y As Integer = 0 To bitmap1.Height - 1 Step 4
                Dim currentLine As Integer = y * stride

                For x As Integer = 0 To bitmap1.Width - 1 Step 4
                    Dim index As Integer = currentLine + x * 4
                    ' For Format32bppArgb the bytes at index are B, G, R, A in memory order; alpha
                    ' is not compared.
                    Dim b1 = Marshal.ReadByte(p1, index)
                    Dim g1 = Marshal.ReadByte(p1, index + 1)
                    Dim r1 = Marshal.ReadByte(p1, index + 2)
                    Dim b2 = Marshal.ReadByte(p2, index)
                    Dim g2 = Marshal.ReadByte(p2, index + 1)
                    Dim r2 = Marshal.ReadByte(p2, index + 2)

                    If r1 <> r2 OrElse g1 <> g2 OrElse b1 <> b2 Then
                        If x < minX Then minX = x
                        If x > maxX Then maxX = x
                        If y < minY Then minY = y
                        If y > maxY Then maxY = y
                    End If
                Next
            Next

            ' Ensure the changed region is within bounds
            If minX <= maxX AndAlso minY <= maxY Then
                minX = Math.Max(0, minX)
                minY = Math.Max(0, minY)
                maxX = Math.Min(bitmap1.Width - 1, maxX)
                maxY = Math.Min(bitmap1.Height - 1, maxY)
                ' Create a rectangle for the changed region
                Return New Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1)
            Else
                Return Rectangle.Empty ' No differences found
            End If
        Finally
            ' Clean up resources
            If dat1 IsNot Nothing Then bitmap1.UnlockBits(dat1)
            If dat2 IsNot Nothing Then bitmap2.UnlockBits(dat2)
        End Try
    End Function


    ' Request a re-capture of the baseline (e.g., on client join/quality change/scale change).
    Public Sub ResetBaseline()
        ' Only lastMat is dropped; baselineReady keeps its value. GetChangedRegionEMGU then
        ' rebuilds the baseline through its size check, and GetChangedRegionEMGUAsync through its
        ' Nothing check. Both return the full frame next when returnFullOnFirst is True.
        SyncLock matLock
            If lastMat IsNot Nothing Then
                lastMat.Dispose()
                lastMat = Nothing ' will be re-initialized on next capture
            End If
        End SyncLock
    End Sub

    ' Optional: periodically compact LOH to reduce fragmentation from Mat/Image allocations.
    ' Non-blocking; runs a background Gen2 collection with compaction.
    Public Sub CompactLargeObjectsNonBlocking()
        Try
            ' CompactOnce stays set until the next blocking full collection compacts the large
            ' object heap; the runtime then resets it to Default.
            GCSettings.LargeObjectHeapCompactionMode = GCLargeObjectHeapCompactionMode.CompactOnce
            GC.Collect(GC.MaxGeneration, GCCollectionMode.Forced, blocking:=False, compacting:=True)
        Catch ex As Exception
            ' Ignore - best effort
        End Try
    End Sub

    ' Ensure persistent Mats (4-ch BGRA) are allocated to match the given dimensions.
    Private Sub EnsureMats(width As Integer, height As Integer)
        ' Reallocate only when size changes
        If currentMat Is Nothing OrElse currentMat.Width <> width OrElse currentMat.Height <> height Then
            ' Only currentMat's size is checked because all five objects are reallocated together
            ' here. Reallocation also drops the baseline and clears baselineReady, so
            ' GetChangedRegionEMGU treats the next frame as a first capture.
            Try
                currentMat?.Dispose()
            Catch
            End Try
            currentMat = Nothing

            Try
                lastMat?.Dispose()
            Catch
            End Try
            lastMat = Nothing
            Try
                diffMat?.Dispose()
            Catch
            End Try
            diffMat = Nothing

            Try
                grayMat?.Dispose()
            Catch
            End Try
            grayMat = Nothing

            Try
                morphKernel?.Dispose()
            Catch
            End Try
            morphKernel = Nothing

            ' Allocate persistent Mats once
            currentMat = New Emgu.CV.Mat(height, width, DepthType.Cv8U, 4)
            lastMat = New Emgu.CV.Mat(height, width, DepthType.Cv8U, 4)
            diffMat = New Emgu.CV.Mat(height, width, DepthType.Cv8U, 4)
            grayMat = New Emgu.CV.Mat(height, width, DepthType.Cv8U, 1)

            ' Precreate a 3x3 kernel for morphology (reused every call)
            morphKernel = CvInvoke.GetStructuringElement(ElementShape.Rectangle, New Size(3, 3), New Point(-1, -1))

            ' force re-capture baseline once after layout/size change
            Volatile.Write(baselineReady, 0)

            ' optional GC maintenance after realloc
            CompactLargeObjectsNonBlocking()
        End If
    End Sub

    ' Guard Bitmap pixel format to match the pre-allocated Mats (32bpp ARGB / BGRA)
    Private Shared Function Ensure32bppArgb(src As Bitmap) As Bitmap
        ' Returns src itself when it is already 32bpp ARGB, otherwise a new Bitmap. Only the new
        ' one belongs to the caller, so dispose the result only when it differs from src.
        If src.PixelFormat = PixelFormat.Format32bppArgb Then Return src
        Dim dst As New Bitmap(src.Width, src.Height, PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(dst)
            g.DrawImage(src, 0, 0)
        End Using
        Return dst
    End Function


    ' Precomputed kernel for morphology
    Private morphKernel As Emgu.CV.Mat

    ' Baseline ready flag: 0 = not ready, 1 = ready
    Private baselineReady As Integer = 0

    Private disposedValue As Boolean

    ' Copy Bitmap pixels into a preallocated 4‑channel Mat
    ' Ensures the source Bitmap is in Format32bppArgb (BGRA) before copying.
    Private Sub CopyBitmapToMat(src As Bitmap, dst As Emgu.CV.Mat)
        ' Copies row by row because Bitmap stride and Mat step may differ. Only w*4 bytes per row
        ' are copied, so padding on either side is skipped. dst must have at least h rows and a
        ' step of at least w*4; nothing here checks that.
        Dim w As Integer = src.Width
        Dim h As Integer = src.Height

        ' Ensure 32bpp ARGB for direct 4-channel copy
        Dim temp As Bitmap = Nothing
        Dim bmpToCopy As Bitmap = src
        If src.PixelFormat <> PixelFormat.Format32bppArgb Then
            ' The converted copy is disposed in Finally, after UnlockBits.
            temp = src.Clone(New Rectangle(0, 0, w, h), PixelFormat.Format32bppArgb)
            bmpToCopy = temp
        End If

        Dim bmpData As BitmapData = Nothing
        Try
            bmpData = bmpToCopy.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

            Dim srcPtr As IntPtr = bmpData.Scan0
            Dim dstPtr As IntPtr = dst.DataPointer
            Dim rowBytes As Integer = w * 4
            Dim dstStep As Integer = dst.Step
            Dim srcStride As Integer = bmpData.Stride

            For y As Integer = 0 To h - 1
                Dim srcRow As IntPtr = IntPtr.Add(srcPtr, y * srcStride)
                CopyMemory(IntPtr.Add(dstPtr, y * dstStep), srcRow, rowBytes)
            Next
        Finally
            If bmpData IsNot Nothing Then bmpToCopy.UnlockBits(bmpData)
            temp?.Dispose()
        End Try
    End Sub

    Public Sub Dispose()
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes repeat calls, including the one from Finalize, do nothing.
        If Not disposedValue Then
            ' free managed mats
            Try
                currentMat?.Dispose()
            Catch
            End Try
            currentMat = Nothing
            Try
                lastMat?.Dispose()
            Catch
            End Try
            lastMat = Nothing

            Try
                diffMat?.Dispose()
            Catch
            End Try
            diffMat = Nothing

            Try
                grayMat?.Dispose()
            Catch
            End Try
            grayMat = Nothing

            Try
                morphKernel?.Dispose()
            Catch
            End Try
            morphKernel = Nothing

            disposedValue = True
            Volatile.Write(baselineReady, 0)
        End If
    End Sub

    ''' <summary>
    ''' Dispose() suppresses the finalizer, so this runs only for instances never disposed.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Dispose(False)
    End Sub


    ' --- Safer EMGU bindings for old assembly [ No complex thread locks for performance gains ] ---

    ' Ensures that currentMat, diffMat, grayMat are properly allocated and dimensioned before use.
    Private Sub EnsureMatsSafe(w As Integer, h As Integer)
        ' Unlike EnsureMats, this leaves lastMat and baselineReady alone and replaces each Mat on
        ' its own, also on a channel-count mismatch. The caller checks the baseline separately.
        If currentMat Is Nothing OrElse currentMat.IsEmpty OrElse
           currentMat.Width <> w OrElse currentMat.Height <> h OrElse
           currentMat.NumberOfChannels <> 4 Then
            currentMat?.Dispose()
            currentMat = New Emgu.CV.Mat(h, w, DepthType.Cv8U, 4)
        End If

        If diffMat Is Nothing OrElse diffMat.IsEmpty OrElse
           diffMat.Width <> w OrElse diffMat.Height <> h OrElse
           diffMat.NumberOfChannels <> 4 Then
            diffMat?.Dispose()
            diffMat = New Emgu.CV.Mat(h, w, DepthType.Cv8U, 4)
        End If

        If grayMat Is Nothing OrElse grayMat.IsEmpty OrElse
           grayMat.Width <> w OrElse grayMat.Height <> h OrElse
           grayMat.NumberOfChannels <> 1 Then
            grayMat?.Dispose()
            grayMat = New Emgu.CV.Mat(h, w, DepthType.Cv8U, 1)
        End If
    End Sub

    ' Copies bitmap data to the current Emgu.CV Mat object safely, handling errors and empty inputs.
    Private Function CopyBitmapToMatSafe(src As Bitmap, ByRef dst As Emgu.CV.Mat) As Boolean
        ' Exceptions are logged and reported as False, so the caller returns Empty.
        Try
            Emgu.CV.BitmapExtension.ToMat(src, dst)
            Return (dst IsNot Nothing AndAlso Not dst.IsEmpty)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage("CopyBitmapToMatSafe failed: " & ex.Message)
            Return False
        End Try
    End Function


    ' --- PUBLIC unsafe version: GetChangedRegionEMGU ---
    ' Return value: changed rectangle in the pixel coordinates of 'currentBitmap'.
    ' If skipBaselineUpdate = True, this call does NOT modify the baseline (caller can apply ROI later).
    ' Reasons: If the Bitmap is GDI in the wrong PixelFormat (8bpp/16bpp),
    ' Mat bind to the incoherent multi-channel buffer → cvSeqPush returns NULL → crash.

    ' Thread-safe with lock, Mats persistent (currentMat, lastMat, diffMat, grayMat, kernel).
    Public Function GetChangedRegionEMGU(currentBitmap As Bitmap,
                                         Optional skipBaselineUpdate As Boolean = False,
                                         Optional returnFullOnFirst As Boolean = True,
                                         Optional resetBaseline As Boolean = False) As Rectangle

        Dim emptyResult As Rectangle = Rectangle.Empty
        If currentBitmap Is Nothing Then Return emptyResult

        ' Read dimensions NOT under lock (GDI+ call)
        Dim w As Integer, h As Integer
        Try
            w = currentBitmap.Width
            h = currentBitmap.Height
            ' Width and Height are read before taking matLock. A Bitmap in use on another thread
            ' can throw here; that is caught and returns Empty.
            If w <= 0 OrElse h <= 0 Then Return emptyResult
        Catch
            Return emptyResult
        End Try

        ' Only hold the lock for Mat work on stable buffers
        SyncLock matLock

            Try
                ' Ensure size-stable, guaranteed 4-channel mats under the SAME lock
                EnsureMatsSafe(w, h)

                ' Bind Bitmap -> persistent Mat
                If Not CopyBitmapToMatSafe(currentBitmap, currentMat) Then
                    DebugLogger.AppendDebugMessage("GetChangedRegionEMGU: CopyBitmapToMatSafe failed; currentMat empty.")
                    Return emptyResult
                End If
                ' Success means only a non-empty Mat. The channel count after the copy is not
                ' checked, and the Bgra2Gray step below needs 4 channels.
                If currentMat Is Nothing OrElse currentMat.IsEmpty Then
                    DebugLogger.AppendDebugMessage("GetChangedRegionEMGU: currentMat IsEmpty after copy.")
                    Return emptyResult
                End If

                ' If resetBaseline, invalidate the baseline
                If resetBaseline Then
                    If lastMat Is Nothing OrElse lastMat.IsEmpty OrElse
                    lastMat.Width <> w OrElse lastMat.Height <> h OrElse
                    lastMat.NumberOfChannels <> 4 Then
                        lastMat?.Dispose()
                        lastMat = New Emgu.CV.Mat(h, w, DepthType.Cv8U, 4)
                    End If
                    lastMat.SetTo(New MCvScalar(0, 0, 0, 0))
                    ' Clearing the flag sends this call into the first-capture branch below. That
                    ' branch copies the current frame over the zeroed lastMat, so a reset call
                    ' returns the full frame (or Empty when returnFullOnFirst is False), never a
                    ' diff against black.
                    Volatile.Write(baselineReady, 0)
                End If


                ' First capture: initialize baseline & return full region
                ' Instead of `Return emptyResult` (which makes the loop wait for the next frame),
                ' return the full region immediately so the client gets data right away.
                ' Initialize baseline with currentMat
                If Volatile.Read(baselineReady) = 0 Then
                    If lastMat Is Nothing OrElse lastMat.IsEmpty OrElse
                    lastMat.Width <> w OrElse lastMat.Height <> h OrElse
                    lastMat.NumberOfChannels <> 4 Then
                        lastMat?.Dispose()
                        lastMat = New Emgu.CV.Mat(h, w, DepthType.Cv8U, 4)
                    End If
                    ' This branch always sets the baseline, whatever skipBaselineUpdate says.
                    currentMat.CopyTo(lastMat)
                    Volatile.Write(baselineReady, 1)
                    If returnFullOnFirst Then
                        Return New Rectangle(0, 0, w, h)
                    Else
                        Return emptyResult
                    End If
                End If

                ' Ensure baselineMat matches size/type
                If lastMat Is Nothing OrElse lastMat.IsEmpty OrElse
               lastMat.Width <> w OrElse lastMat.Height <> h OrElse
               lastMat.NumberOfChannels <> 4 Then
                    ' Reached when the flag is 1 but lastMat is missing or has the wrong size, for
                    ' example after ResetBaseline. The current frame becomes the baseline and the
                    ' call acts like a first capture without touching the flag.
                    lastMat?.Dispose()
                    lastMat = New Emgu.CV.Mat(h, w, DepthType.Cv8U, 4)
                    currentMat.CopyTo(lastMat)
                    If returnFullOnFirst Then
                        Return New Rectangle(0, 0, w, h)
                    Else
                        Return emptyResult
                    End If
                End If

                ' Compute diff/gray/threshold/morph
                CvInvoke.AbsDiff(lastMat, currentMat, diffMat)
                ' The alpha difference from AbsDiff is dropped here; only B, G and R feed the gray
                ' value.
                CvInvoke.CvtColor(diffMat, grayMat, ColorConversion.Bgra2Gray)
                ' The binary threshold keeps gray values above 10. The gray step weights B by
                ' about 0.114, so a change of 80 levels in blue alone gives about 9 and is
                ' ignored. The same change in green gives about 47 and counts.
                CvInvoke.Threshold(grayMat, grayMat, 10, 255, ThresholdType.Binary)

                ' Make sure kernel persists
                If morphKernel Is Nothing OrElse morphKernel.IsEmpty OrElse
               morphKernel.Rows <> 3 OrElse morphKernel.Cols <> 3 Then
                    morphKernel?.Dispose()
                    morphKernel = CvInvoke.GetStructuringElement(ElementShape.Rectangle, New Size(3, 3), New Point(-1, -1))
                End If

                CvInvoke.Dilate(grayMat, grayMat, morphKernel, New Point(-1, -1), 1, BorderType.Default, New MCvScalar(0))
                ' Dilate then erode with the same 3x3 kernel is a closing. Gaps of up to two
                ' pixels between changed areas fill in, so nearby changes form one contour, and
                ' each area keeps its outer size. Swapping the two calls would instead erase every
                ' change narrower than three pixels.
                CvInvoke.Erode(grayMat, grayMat, morphKernel, New Point(-1, -1), 1, BorderType.Default, New MCvScalar(0))

                ' Find contours & bounding boxes
                Using contours As New Util.VectorOfVectorOfPoint()
                    CvInvoke.FindContours(grayMat, contours, Nothing, RetrType.External, ChainApproxMethod.ChainApproxSimple)

                    If contours IsNot Nothing AndAlso contours.Size > 0 Then
                        Dim minX As Integer = Integer.MaxValue
                        Dim minY As Integer = Integer.MaxValue
                        Dim maxX As Integer = Integer.MinValue
                        Dim maxY As Integer = Integer.MinValue

                        For i As Integer = 0 To contours.Size - 1
                            Dim rect As Rectangle = CvInvoke.BoundingRectangle(contours(i))
                            ' A box needs more than 4 pixels in both directions. A change 1 to 4
                            ' pixels wide, such as a thin caret or underline, is dropped however
                            ' long it is. The baseline is still updated below, so a dropped change
                            ' is not reported on a later call either.
                            If rect.Width > 4 AndAlso rect.Height > 4 Then
                                minX = Math.Min(minX, rect.Left)
                                minY = Math.Min(minY, rect.Top)
                                maxX = Math.Max(maxX, rect.Right)
                                maxY = Math.Max(maxY, rect.Bottom)
                            End If
                        Next

                        If minX <= maxX AndAlso minY <= maxY Then
                            ' Rectangle.Right and Bottom are already one past the last pixel, so
                            ' plain subtraction gives the size. Example: boxes (10,10,20,20) and
                            ' (50,40,10,10) give Right 30 and 60, Bottom 30 and 50, and a result
                            ' of (10,10,50,40).
                            emptyResult = New Rectangle(minX, minY, maxX - minX, maxY - minY)
                        End If
                    End If
                End Using

                ' Update baseline with currentMat
                If Not skipBaselineUpdate Then
                    ' With skipBaselineUpdate the baseline stays on the older frame, so the next
                    ' call reports all changes made since that frame.
                    currentMat.CopyTo(lastMat)
                End If

                ' By now emptyResult carries the found rectangle. It stays Empty when no box
                ' passed the filter.
                Return emptyResult

            Catch ex As Exception
                DebugLogger.AppendDebugMessage(
                        "GetChangedRegionEMGU (noGDI): " & ex.Message &
                        String.Format(" | currentMat? {0}", If(currentMat Is Nothing, "null",
                            String.Format("{0}x{1}x{2}", currentMat.Width, currentMat.Height, currentMat.NumberOfChannels))) &
                        String.Format(" | lastMat? {0}", If(lastMat Is Nothing, "null",
                            String.Format("{0}x{1}x{2}", lastMat.Width, lastMat.Height, lastMat.NumberOfChannels))) &
                        String.Format(" | diff? {0}", If(diffMat Is Nothing, "null", "ok")) &
                        String.Format(" | gray? {0}", If(grayMat Is Nothing, "null", "ok")) &
                        String.Format(" | kernel? {0}", If(morphKernel Is Nothing OrElse morphKernel.IsEmpty, "null", "ok")))
                Return emptyResult
            End Try
        End SyncLock
    End Function


    Private Function BitmapToMatSafe(bmp As Bitmap) As Emgu.CV.Mat
        ' create a 4-channel Mat (BGRA)
        Dim mat As New Emgu.CV.Mat(bmp.Height, bmp.Width, DepthType.Cv8U, 4)
        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bd = bmp.LockBits(rect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Try
            ' A 32bpp row is width*4 bytes, already a multiple of 4, so it needs no padding and
            ' matches the step of the freshly created Mat. Copying Stride*Height bytes in one call
            ' fills the Mat exactly. Example: 1920x1080 gives 7680*1080 = 8,294,400 bytes.
            Dim byteCount = bd.Stride * bmp.Height
            ' safe copy (assumes same pixel format)
            CopyMemory(mat.DataPointer, bd.Scan0, byteCount)
        Finally
            bmp.UnlockBits(bd)
        End Try
        Return mat
    End Function


    '
    ' GetChangedRegion: contour based comparison of two bitmaps
    '
    Public Function GetChangedRegion(bitmap1 As Bitmap, bitmap2 As Bitmap) As Rectangle
        Dim matBg As Emgu.CV.Mat = Nothing
        Dim matUser As Emgu.CV.Mat = Nothing
        Dim imgBg As Emgu.CV.Image(Of Emgu.CV.Structure.Bgra, Byte) = Nothing
        Dim imgUser As Emgu.CV.Image(Of Emgu.CV.Structure.Bgra, Byte) = Nothing
        Dim diff As Emgu.CV.Image(Of Emgu.CV.Structure.Bgra, Byte) = Nothing
        Dim gray As Emgu.CV.Image(Of Emgu.CV.Structure.Gray, Byte) = Nothing
        Dim contours As New Util.VectorOfVectorOfPoint()

        Try
            ' Both bitmaps must have the same size; AbsDiff needs equal-size inputs.
            matBg = Emgu.CV.BitmapExtension.ToMat(bitmap1)
            matUser = Emgu.CV.BitmapExtension.ToMat(bitmap2)

            ' With copyData False the Images share the Mats' pixel memory, so the Mats must
            ' outlive them. Finally disposes the Images before the Mats.
            imgBg = matBg.ToImage(Of Emgu.CV.Structure.Bgra, Byte)(copyData:=False)
            imgUser = matUser.ToImage(Of Emgu.CV.Structure.Bgra, Byte)(copyData:=False)

            ' Compare the differences
            diff = imgBg.AbsDiff(imgUser)

            gray = New Emgu.CV.Image(Of Emgu.CV.Structure.Gray, Byte)(diff.Width, diff.Height)
            CvInvoke.CvtColor(diff, gray, ColorConversion.Bgra2Gray)
            ' This path uses threshold 30 with no closing and no size filter, so every contour,
            ' however small, widens the result.
            CvInvoke.Threshold(gray, gray, 30, 255, ThresholdType.Binary)
            CvInvoke.FindContours(gray, contours, Nothing, RetrType.External, ChainApproxMethod.ChainApproxSimple)

            ' Initialize variables to store the bounds of the changed region
            Dim minX As Integer = Integer.MaxValue
            Dim minY As Integer = Integer.MaxValue
            Dim maxX As Integer = Integer.MinValue
            Dim maxY As Integer = Integer.MinValue

            ' traverse the contours - much better than traversing every pixel.
            If contours.Size > 0 Then
                ' Only contour points are visited. With External retrieval the outline of each
                ' changed area bounds it, so interior points add nothing.
                For i As Integer = 0 To contours.Size - 1
                    Dim contour As Util.VectorOfPoint = contours(i)
                    For j As Integer = 0 To contour.Size - 1
                        Dim point As Point = contour(j)
                        If point.X < minX Then minX = point.X
                        If point.Y < minY Then minY = point.Y
                        If point.X > maxX Then maxX = point.X
                        If point.Y > maxY Then maxY = point.Y
                    Next
                Next

                ' Create a rectangle for the changed region - containing all the points. The
                ' bounds are pixels themselves, so the size is one more than their difference.
                Return New Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1)
            Else
                Return Rectangle.Empty
            End If

        Finally
            If contours IsNot Nothing Then contours.Dispose()
            If gray IsNot Nothing Then gray.Dispose()
            If diff IsNot Nothing Then diff.Dispose()
            If imgUser IsNot Nothing Then imgUser.Dispose()
            If imgBg IsNot Nothing Then imgBg.Dispose()
            If matUser IsNot Nothing Then matUser.Dispose()
            If matBg IsNot Nothing Then matBg.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns Nothing when conversion throws, so callers must check the result.
    ''' </summary>
    Private Function BitmapToMat(bitmap As Bitmap) As Emgu.CV.Mat
        Try
            Return Emgu.CV.BitmapExtension.ToMat(bitmap)
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"BitmapToMat: {ex.Message} | Stack Trace: {ex.StackTrace}")
        End Try
        Return Nothing  ' Return Nothing on error
    End Function

    ''' <summary>
    ''' Has no Await, so the body runs synchronously on the calling thread and the returned Task is
    ''' already complete. VB does not allow Await inside SyncLock, so adding one would need a
    ''' different kind of lock. This method treats lastMat = Nothing as "no baseline" and ignores
    ''' baselineReady. It shares lastMat and currentMat with GetChangedRegionEMGU, so calling both
    ''' on one instance makes each compare against the other's last frame.
    ''' </summary>
    Public Async Function GetChangedRegionEMGUAsync(
    currentBitmap As Bitmap,
    Optional skipBaselineUpdate As Boolean = False,
    Optional returnFullOnFirst As Boolean = True,
    Optional resetBaseline As Boolean = False
           ) As Task(Of Rectangle)

        Dim changedRect As Rectangle = Rectangle.Empty


        ' Local copy stub for Image-safety (SYSTEM.DRAWING) in the thread
        ' avoid multi-thread error on Bitmaps at the GDI level.

        If currentBitmap Is Nothing Then Return changedRect

        Dim width As Integer
        Dim height As Integer
        Try
            If currentBitmap Is Nothing Then Return Rectangle.Empty
            width = currentBitmap.Width
            height = currentBitmap.Height
            If width <= 0 OrElse height <= 0 Then
                Return Rectangle.Empty
            End If
        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetChangedRegionEMGU: Bitmap.Width failed: {ex.Message}")
            Return Rectangle.Empty
        End Try

        ' serialize EMGU work: precompute inside lock, hold lock only for Mat ops
        Dim scaledCopy As Bitmap = Nothing
        Try
            SyncLock matLock
                ' The Bitmap is redrawn or cloned as 32bpp ARGB inside the lock, so the conversion
                ' below always sees one pixel format. scaledCopy is disposed in Finally after the
                ' lock is released.
                If currentBitmap.PixelFormat <> Imaging.PixelFormat.Format32bppArgb Then
                    scaledCopy = New Bitmap(currentBitmap.Width, currentBitmap.Height, Imaging.PixelFormat.Format32bppArgb)
                    Using g As Graphics = Graphics.FromImage(scaledCopy)
                        g.DrawImage(currentBitmap, 0, 0)
                    End Using
                Else
                    scaledCopy = CType(currentBitmap.Clone(), Bitmap)
                End If

                ' Bind bitmap to persistent current Mat (fast path)
                If currentMat Is Nothing OrElse currentMat.IsEmpty OrElse
           currentMat.Width <> scaledCopy.Width OrElse
           currentMat.Height <> scaledCopy.Height OrElse
           currentMat.NumberOfChannels <> 4 Then
                    currentMat?.Dispose()
                    currentMat = New Emgu.CV.Mat(scaledCopy.Height, scaledCopy.Width, DepthType.Cv8U, 4)
                End If
                BitmapExtension.ToMat(scaledCopy, currentMat)

                If currentMat Is Nothing OrElse currentMat.IsEmpty Then
                    Return changedRect
                End If

                ' Handle baseline reset (if no client is connected, etc.)
                If resetBaseline Then
                    lastMat?.Dispose()
                    lastMat = Nothing
                End If

                ' A missing baseline (first call, ResetBaseline or resetBaseline) stores a clone
                ' of this frame. skipBaselineUpdate is not consulted here.
                If lastMat Is Nothing Then
                    If returnFullOnFirst Then
                        changedRect = New Rectangle(0, 0, currentMat.Width, currentMat.Height)
                    End If
                    lastMat = currentMat.Clone()
                    Return changedRect
                End If

                ' Size changed? new baseline at new size.
                If lastMat.Width <> currentMat.Width OrElse lastMat.Height <> currentMat.Height Then
                    ' After a resize the new frame becomes the baseline and Empty is returned,
                    ' even when returnFullOnFirst is True.
                    lastMat.Dispose()
                    lastMat = currentMat.Clone()
                    Return changedRect
                End If

                Using mask As New Emgu.CV.Mat() ' mask for CvInvoke

                    ' Comparison without .Resize(…):
                    ' 1) AbsDiff
                    ' 2) Bgra2Gray
                    ' 3) Threshold
                    ' 4) MorphologyEx
                    ' 5) FindContours
                    ' 6) Boundings → Return rectangle.
                    ' Create EMGU Mat copies safer inside a LOCKED area
                    Using lastImage As Emgu.CV.Mat = lastMat.Clone(),
                                                Image As Emgu.CV.Mat = currentMat.Clone()


                        'Optimized methodology JAN 2025
                        'We now return the boundaries after the operation, with these coordinates
                        ' Calculate difference between the lastImage (the older one captured) and the current one
                        '
                        ' !! DO NOT merge in one step. Intermediate arrays must come in Mats.
                        '
                        CvInvoke.AbsDiff(lastImage, Image, mask)
                        Using grayImage As New Emgu.CV.Mat()
                            CvInvoke.CvtColor(mask, grayImage, ColorConversion.Bgra2Gray)

                            ' Threshold to binary image to cancel tiny noise
                            CvInvoke.Threshold(grayImage, grayImage, 10, 255, ThresholdType.Binary)

                            ' Morphological closing operation (merges close regions)
                            Using structKernel As Mat = CvInvoke.GetStructuringElement(ElementShape.Rectangle, New Size(3, 3), New Point(-1, -1))
                                ' Close is dilate then erode with the 3x3 kernel, the same pair
                                ' GetChangedRegionEMGU runs as two calls.
                                CvInvoke.MorphologyEx(grayImage, grayImage, MorphOp.Close, structKernel, New Point(-1, -1), 1, BorderType.Default, New MCvScalar(0))
                            End Using

                            ' Find contours
                            Using contours As New Emgu.CV.Util.VectorOfVectorOfPoint()
                                CvInvoke.FindContours(grayImage,
                                              contours, Nothing,
                                              RetrType.External,
                                              ChainApproxMethod.ChainApproxSimple)

                                ' if no changes are make then return empty rectangle
                                ' workaround, better then the original, because it defines the changes area
                                ' to compare further with the next baseline image.

                                If contours.Size = 0 Then
                                    ' When nothing changed, the baseline still advances unless
                                    ' skipBaselineUpdate is set.
                                    If skipBaselineUpdate = False Then
                                        lastMat.Dispose()
                                        lastMat = currentMat.Clone() ' Baseline update
                                    End If
                                    Return changedRect
                                End If

                                ' determine the rectangle boundries of all the contours
                                Dim minX As Integer = Integer.MaxValue
                                Dim minY As Integer = Integer.MaxValue
                                Dim maxX As Integer = Integer.MinValue
                                Dim maxY As Integer = Integer.MinValue

                                For i As Integer = 0 To contours.Size - 1
                                    Dim rect As Rectangle = CvInvoke.BoundingRectangle(contours(i))

                                    ' Filter out small (noise) regions under 5x5
                                    If rect.Width > 4 AndAlso rect.Height > 4 Then
                                        ' Same 5x5 minimum as GetChangedRegionEMGU. A change
                                        ' filtered out here still goes into the baseline below.
                                        minX = Math.Min(minX, rect.Left)
                                        minY = Math.Min(minY, rect.Top)
                                        maxX = Math.Max(maxX, rect.Right)
                                        maxY = Math.Max(maxY, rect.Bottom)
                                    End If
                                Next

                                ' Create a rectangle for the changed region
                                If minX <= maxX AndAlso minY <= maxY Then
                                    changedRect = New Rectangle(minX, minY, maxX - minX, maxY - minY)
                                End If
                            End Using

                            ' Set baseline image for next iteration with a clone of the model's currentImage
                            If skipBaselineUpdate = False Then
                                lastMat.Dispose()
                                lastMat = currentMat.Clone() ' Set baseline for next iteration
                            End If

                            Return changedRect
                        End Using
                    End Using
                End Using
            End SyncLock

        Catch ex As Exception
            DebugLogger.AppendDebugMessage($"GetChangedRegionEMGU: {ex.Message} | {ex.StackTrace}")
            Return changedRect
        Finally
            scaledCopy?.Dispose() ' always dispose the Bitmap


        End Try

    End Function 'GetChangedRegionEMGUAsync


    Public Async Function GetPreciseChangedRegionRectsEMGUX4(bitmap1 As Bitmap, bitmap2 As Bitmap) As Task(Of Rectangle)
        Dim minX As Integer = Integer.MaxValue
        Dim maxX As Integer = Integer.MinValue
        Dim minY As Integer = Integer.MaxValue
        Dim maxY As Integer = Integer.MinValue

        Dim bmpRect As New Rectangle(0, 0, bitmap1.Width, bitmap1.Height)
        Dim bmpData1 As BitmapData = Nothing
        Dim bmpData2 As BitmapData = Nothing

        Try
            ' Verrouiller la mémoire des bitmaps
            bmpData1 = bitmap1.LockBits(bmpRect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            ' Both arrays use bitmap1's stride and height, so the bitmaps must match in size.
            ' LockBits on a smaller bitmap2 throws, which is logged and returns Empty.
            bmpData2 = bitmap2.LockBits(bmpRect, ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)

            Dim stride As Integer = bmpData1.Stride
            Dim pixelData1(stride * bitmap1.Height - 1) As Byte
            Dim pixelData2(stride * bitmap2.Height - 1) As Byte

            ' Copier les données brutes
            Marshal.Copy(bmpData1.Scan0, pixelData1, 0, pixelData1.Length)
            Marshal.Copy(bmpData2.Scan0, pixelData2, 0, pixelData2.Length)

            ' Optimized lookup by 16 pixels for a fully compare by normal iteration.
            ' Make a compare from bytes arrays (uses much less CPU than bitmap comparison)
            For y As Integer = 0 To bitmap1.Height - 1 Step 4
                Dim currentLine As Integer = y * stride
                For x As Integer = 0 To bitmap1.Width - 1 Step 4
                    Dim index As Integer = currentLine + x * 4
                    ' Direct compare of the B, G and R bytes
                    If pixelData1(index) <> pixelData2(index) OrElse
                   pixelData1(index + 1) <> pixelData2(index + 1) OrElse
                           pixelData1(index + 2) <> pixelData2(index + 2) Then

                        ' Each hit widens the box by the 4-pixel sample spacing on every side, so
                        ' unsampled neighbors of a changed sample are included. Clamping keeps the
                        ' box inside the bitmap. Example: one hit at (8,12) in a 100x100 bitmap
                        ' gives min (4,8), max (12,16) and the rectangle (4,8,9,9).
                        minX = Math.Min(minX, x - 4)
                        maxX = Math.Max(maxX, x + 4)
                        minY = Math.Min(minY, y - 4)
                        maxY = Math.Max(maxY, y + 4)

                        If minX < 0 Then
                            minX = 0
                        End If
                        If minY < 0 Then
                            minY = 0
                        End If
                        If maxX > bitmap1.Width - 1 Then
                            maxX = bitmap1.Width - 1
                        End If
                        If maxY > bitmap1.Height - 1 Then
                            maxY = bitmap1.Height - 1
                        End If

                    End If
                Next

            Next

            ' Ensure the changed region is within bounds
            If minX <= maxX AndAlso minY <= maxY Then
                Return New Rectangle(minX, minY, maxX - minX + 1, maxY - minY + 1)

            Else
                ' Only the no-change path awaits. The bitmaps stay locked across this delay
                ' because Finally runs after the method resumes. A found change returns an already
                ' completed Task.
                Await Task.Delay(1).ConfigureAwait(False)

                Return Rectangle.Empty ' No differences found
            End If
        Catch ex As Exception

            ' Handle exception (the bitmaps are unlocked in Finally)
            DebugLogger.AppendDebugMessage($"GetCombinedDirtyRectangle: {ex.Message} | Stack Trace: {ex.StackTrace}")
            Return Rectangle.Empty
        Finally
            ' Clean up resources
            If bmpData1 IsNot Nothing Then bitmap1.UnlockBits(bmpData1)
            If bmpData2 IsNot Nothing Then bitmap2.UnlockBits(bmpData2)
        End Try

    End Function

End Class
