' The DirectX objects live in module fields shared by every caller and guarded by one lock object,
' so capture, rebinding the output and teardown never overlap. SyncLock is reentrant on the same
' thread, which lets InitializeDirectX call EnsureCurrentOutput1, ResumeDuplication and Release
' while it already holds the lock. The factory, adapter and device are built once per
' InitializeDirectX. The output binding and the duplication with its staging texture can each be
' rebuilt on their own afterwards. Setup failures are logged and turned into False; an error while
' copying an acquired frame in CaptureFrame reaches the caller only after the frame is released.
Imports System.Drawing.Imaging
Imports System.Threading
Imports SharpDX.Direct3D11
Imports SharpDX.DXGI

''' <summary>
''' Hardware screen capture through DXGI desktop duplication. InitializeDirectX builds the factory
''' and device; EnsureCurrentOutput1 binds the output of the selected screen; ResumeDuplication
''' starts duplicating it; CaptureFrame copies the next desktop image into a Bitmap. Where DirectX
''' is missing every call fails (False or Nothing) and the caller takes the GDI path.
''' </summary>
Module ScreenCapture
    ''' <summary>
    ''' Only these two fields are Public. Release disposes every field and sets it to Nothing, so
    ''' the Nothing checks in the other methods then see an empty state.
    ''' </summary>
    Public _factory As Factory1
    Public _currentOutput1 As Output1
    Private _adapter As Adapter1
    Private _device As SharpDX.Direct3D11.Device
    Private _duplication As OutputDuplication
    Private _staging As Texture2D
    ''' <summary>
    ''' The size handed to ResumeDuplication. CaptureFrame sizes its Bitmap and its row copy from
    ''' it, and it always matches the staging texture because both are set in the same call.
    ''' </summary>
    Private _width, _height As Integer
    Private ReadOnly _sync As New Object()

    Public Function InitializeDirectX(width As Integer, height As Integer) As Boolean
        SyncLock _sync
            Try
                ' Releasing first means a second initialization drops the previous COM objects
                ' before it creates new ones.
                Release()
                _factory = New Factory1()
                ' Only adapter 0 is used. EnsureCurrentOutput1 indexes its outputs by screen index
                ' and falls back to output 0 when the index does not exist there.
                _adapter = _factory.GetAdapter1(0)
                _device = New SharpDX.Direct3D11.Device(_adapter)
                ' Read with Volatile.Read because other threads write the selected screen index.
                EnsureCurrentOutput1(Volatile.Read(GlobalVars.selectedScreenIndex))
                Return ResumeDuplication(_currentOutput1, width, height)
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("InitializeDirectX: " & ex.Message)
                ' Clears whatever was partly created. _duplication is then Nothing, so
                ' CaptureFrame returns Nothing, which sends the caller to the GDI path.
                Release()
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>Binds _currentOutput1 to the adapter output of the given screen index (the first one when out of range).</summary>
    Public Sub EnsureCurrentOutput1(screenIndex As Integer)
        SyncLock _sync
            Try
                If _adapter Is Nothing Then Return
                ' With no outputs the method returns early and keeps whatever binding was there
                ' before.
                Dim count = _adapter.GetOutputCount()
                If count = 0 Then Return
                ' Example: with 2 outputs, index 5 or -1 binds output 0.
                If screenIndex < 0 OrElse screenIndex >= count Then screenIndex = 0
                ' The Using disposes only the base Output. The Output1 obtained through
                ' QueryInterface is a separate reference that stays in _currentOutput1.
                Using output = _adapter.GetOutput(screenIndex)
                    _currentOutput1?.Dispose()
                    _currentOutput1 = output.QueryInterface(Of Output1)()
                End Using
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("EnsureCurrentOutput1: " & ex.Message)
            End Try
        End SyncLock
    End Sub

    Public Function ResumeDuplication(output1 As Output1, width As Integer, height As Integer) As Boolean
        SyncLock _sync
            Try
                ' Without a bound output, for example because EnsureCurrentOutput1 swallowed an
                ' error, the method returns False rather than throwing.
                If output1 Is Nothing OrElse _device Is Nothing Then Return False
                ' The old duplication and staging texture are disposed before the new ones are
                ' created, so a resume after a screen change holds only one of each.
                _duplication?.Dispose()
                _staging?.Dispose()
                _duplication = output1.DuplicateOutput(_device)
                _width = width : _height = height
                ' A Staging texture with CPU read access is what MapSubresource can read. B8G8R8A8
                ' has the same in-memory byte order as GDI+ Format32bppArgb, so CaptureFrame
                ' copies rows without converting pixels.
                _staging = New Texture2D(_device, New Texture2DDescription With {
                    .CpuAccessFlags = CpuAccessFlags.Read, .BindFlags = BindFlags.None, .Format = Format.B8G8R8A8_UNorm,
                    .Width = width, .Height = height, .OptionFlags = ResourceOptionFlags.None, .MipLevels = 1, .ArraySize = 1,
                    .SampleDescription = New SampleDescription(1, 0), .Usage = ResourceUsage.Staging})
                Return True
            Catch ex As Exception
                DebugLogger.AppendDebugMessage("ResumeDuplication: " & ex.Message)
                Return False
            End Try
        End SyncLock
    End Function

    ''' <summary>The next duplicated desktop image, or Nothing when none arrives within timeoutMs or duplication is not running.</summary>
    Public Function CaptureFrame(Optional timeoutMs As Integer = 100) As Bitmap
        SyncLock _sync
            ' Nothing until ResumeDuplication has succeeded, or after Release.
            If _duplication Is Nothing Then Return Nothing
            Dim info As OutputDuplicateFrameInformation
            Dim resource As SharpDX.DXGI.Resource = Nothing
            Try
                ' A timeout or any other failing result arrives as SharpDXException. No frame is
                ' held in that case, so the method returns before the Finally that calls
                ' ReleaseFrame.
                _duplication.AcquireNextFrame(timeoutMs, info, resource)
            Catch ex As SharpDX.SharpDXException
                Return Nothing
            End Try
            Try
                Using tex = resource.QueryInterface(Of Texture2D)()
                    ' Copies the GPU frame into the staging texture, which the CPU can map.
                    _device.ImmediateContext.CopyResource(tex, _staging)
                End Using
                Dim box = _device.ImmediateContext.MapSubresource(_staging, 0, MapMode.Read, SharpDX.Direct3D11.MapFlags.None)
                Try
                    Dim bmp As New Bitmap(_width, _height, PixelFormat.Format32bppArgb)
                    Dim bd = bmp.LockBits(New Rectangle(0, 0, _width, _height), ImageLockMode.WriteOnly, bmp.PixelFormat)
                    For y = 0 To _height - 1
                        ' Copied row by row because the texture's RowPitch and the bitmap's Stride
                        ' may both be wider than the pixels. Example: at width 1920 each row
                        ' copies 7680 bytes, starting at that row's own offset on each side.
                        SharpDX.Utilities.CopyMemory(bd.Scan0 + y * bd.Stride, box.DataPointer + y * box.RowPitch, _width * 4)
                    Next
                    bmp.UnlockBits(bd)
                    ' The caller owns the returned Bitmap and must dispose it.
                    Return bmp
                Finally
                    ' Unmapped even when the Bitmap work throws, so the staging texture can be
                    ' mapped again on the next frame.
                    _device.ImmediateContext.UnmapSubresource(_staging, 0)
                End Try
            Finally
                resource?.Dispose()
                ' Each acquired frame is released here, including after an error; DXGI will not
                ' hand out the next frame while one is still held.
                _duplication.ReleaseFrame()
            End Try
        End SyncLock
    End Function

    Public Sub Release()
        SyncLock _sync
            ' Objects are disposed in the reverse order of creation, each before the object it
            ' came from, and every field is cleared so that calling Release twice does nothing
            ' more.
            _staging?.Dispose() : _staging = Nothing
            _duplication?.Dispose() : _duplication = Nothing
            _currentOutput1?.Dispose() : _currentOutput1 = Nothing
            _device?.Dispose() : _device = Nothing
            _adapter?.Dispose() : _adapter = Nothing
            _factory?.Dispose() : _factory = Nothing
        End SyncLock
    End Sub
End Module
