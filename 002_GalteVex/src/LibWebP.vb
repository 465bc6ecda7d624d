' Binds the native libwebp encoder and decoder through P/Invoke and wraps the common cases in two
' task-based helpers. ToWebPAsync locks a Bitmap's pixels, encodes them with WebPEncodeBGRA,
' copies the library-allocated result into a managed array and releases it with WebPFree.
' FromWebPAsync pins the input bytes, reads the dimensions with WebPGetInfo and decodes straight
' into a locked Bitmap. The structures, enums and lower-level imports mirror the native advanced
' API and are passed by reference, so their field order and sizes must match the native layout.
Imports System.Runtime.InteropServices

Module LibWebP

    ''' <summary>
    ''' Shared by every import and by GetWebPMemoryWritePtr, so every entry point resolves against
    ''' the same module name.
    ''' </summary>
    Private Const WEBP_DLL As String = "libwebp.dll"

    ''' <summary>
    ''' Members are numbered 0 to 5 in declaration order and passed to native code as integers, so
    ''' the order must not change.
    ''' </summary>
    Public Enum WebPPreset
        [DEFAULT] = 0
        [PICTURE]
        [PHOTO]
        [DRAWING]
        [ICON]
        [TEXT]
    End Enum

    ''' <summary>
    ''' GetWebPErrorMessage casts an integer code to this enum, so the members must stay sequential
    ''' from 0 to 10.
    ''' </summary>
    Public Enum WebPEncodingError
        VP8_ENC_OK = 0
        VP8_ENC_ERROR_OUT_OF_MEMORY      ' memory error allocating objects
        VP8_ENC_ERROR_BITSTREAM_OUT_OF_MEMORY    ' memory error while flushing bits
        VP8_ENC_ERROR_NULL_PARAMETER     ' a pointer parameter is NULL
        VP8_ENC_ERROR_INVALID_CONFIGURATION  ' configuration is invalid
        VP8_ENC_ERROR_BAD_DIMENSION      ' picture has invalid width/height
        VP8_ENC_ERROR_PARTITION0_OVERFLOW    ' partition #0 is too big to fit in 512k.
        VP8_ENC_ERROR_PARTITION_OVERFLOW ' partition is too big to fit in 16M
        VP8_ENC_ERROR_BAD_WRITE          ' picture writer returned an I/O error
        VP8_ENC_ERROR_FILE_TOO_BIG       ' file would be too big to fit in 4G
        VP8_ENC_ERROR_USER_ABORT         ' user interrupted
    End Enum

    ''' <summary>
    ''' Passed ByRef to the config, validate and encode entry points. A VB structure is laid out
    ''' sequentially by default, so reordering or retyping a field shifts every later offset. Fill
    ''' it through WebPConfigPreset before changing individual fields.
    ''' </summary>
    Public Structure WebPConfig
        Public lossless As Integer
        Public quality As Single
        Public method As Integer
        Public image_hint As Integer
        Public target_size As Integer
        Public target_PSNR As Single
        Public segments As Integer
        Public sns_strength As Integer
        Public filter_strength As Integer
        Public filter_sharpness As Integer
        Public filter_type As Integer
        Public autofilter As Integer
        Public alpha_compression As Integer
        Public alpha_filtering As Integer
        Public alpha_quality As Integer
        Public pass As Integer
        Public show_compressed As Integer
        Public preprocessing As Integer
        Public partitions As Integer
        Public partition_limit As Integer
        Public emulate_jpeg_size As Integer
        Public thread_level As Integer
        Public low_memory As Integer
        Public near_lossless As Integer
        Public exact As Integer
        Public use_delta_palette As Integer
        Public use_sharp_yuv As Integer
        Public qmin As Integer
        Public qmax As Integer
    End Structure

    ''' <summary>
    ''' Struct needed for writing memory
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=0)>
    Public Structure WebPMemoryWriter
        ''' <summary>
        ''' Pack:=0 keeps the platform's default alignment, so the pointer-sized fields widen on
        ''' 64-bit just as in the native struct. Release the buffer held here with
        ''' WebPMemoryWriterClear.
        ''' </summary>
        Public mem As IntPtr
        Public size As UIntPtr
        Public max_size As UIntPtr
        ''' <summary>
        ''' The ByValArray pad is stored inline, so the struct keeps the native size.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=1)>
        Public pad() As UInteger
    End Structure

    ''' <summary>
    ''' Each pad array is marshalled inline at its fixed size, which keeps the later fields such as
    ''' writer, error_code and memory_ at their native offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=0)>
    Public Structure WebPPicture
        Public use_argb As Integer
        Public colorspace As Integer ' color-space: should be YUV420 for now (=Y'CbCr).
        Public width As Integer      ' <-- dimensions (less or equal to WEBP_MAX_DIMENSION)
        Public height As Integer
        Public y As IntPtr           ' pointers to luma/chroma planes.
        Public u As IntPtr
        Public v As IntPtr
        Public y_stride As Integer   ' luma/chroma strides.
        Public uv_stride As Integer
        Public a As IntPtr           ' pointer to the alpha plane
        Public a_stride As Integer   ' stride of the alpha plane
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public pad1() As UInteger     ' padding for later use
        Public argb As IntPtr        ' Alternative ARGB input/output.
        Public argb_stride As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public pad2() As UInteger     ' padding for later use
        ''' <summary>
        ''' Holds a native function pointer, such as the one from GetWebPMemoryWritePtr; custom_ptr
        ''' carries the state that function writes into.
        ''' </summary>
        Public writer As IntPtr
        Public custom_ptr As IntPtr
        ' Output stats
        Public extra_info_type As Integer
        Public extra_info As IntPtr
        Public stats As IntPtr
        ''' <summary>
        ''' Set by the library when encoding fails; GetWebPErrorMessage turns it into text.
        ''' </summary>
        Public error_code As Integer
        Public progress_hook As IntPtr
        Public user_data As IntPtr
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)>
        Public pad3() As UInteger     ' padding for later use
        Public u0 As IntPtr
        Public v0 As IntPtr
        Public uv0_stride As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)>
        Public pad4() As UInteger     ' padding for later use
        Public memory_ As IntPtr
        Public memory_argb_ As IntPtr
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public pad5() As IntPtr
    End Structure


    ''' <summary>
    ''' Cdecl matches the native writer callback. A delegate marshalled to native code must stay
    ''' referenced for the whole encode, or the collector may free its thunk.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function WebPWriterFunction(data As IntPtr, data_size As UIntPtr, picture As IntPtr) As Integer

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPMemoryWrite(ByVal data As IntPtr, ByVal data_size As UIntPtr, ByVal picture As IntPtr) As Integer
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPConfigInitInternal(ByRef config As WebPConfig,
       ByVal preset As WebPPreset, ByVal quality As Single, ByVal version As Integer) As Integer
    End Function

    ' The library's header defines this one inline (it exports only the Internal entry point),
    ' with the encoder ABI version of the libwebp 1.x headers.
    Private Const WEBP_ENCODER_ABI_VERSION As Integer = &H20F
    ''' <summary>
    ''' Fills config with the preset's defaults at the given quality. Run it before
    ''' WebPValidateConfig or WebPEncode, because the native side checks the version passed here.
    ''' </summary>
    Public Function WebPConfigPreset(ByRef config As WebPConfig,
       ByVal preset As WebPPreset, ByVal quality As Single) As Integer
        Return WebPConfigInitInternal(config, preset, quality, WEBP_ENCODER_ABI_VERSION)
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPValidateConfig(ByRef config As WebPConfig) As Integer
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPEncode(ByRef config As WebPConfig, ByRef pic As WebPPicture) As Integer
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Sub WebPMemoryWriterInit(ByRef writer As WebPMemoryWriter)
    End Sub

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Sub WebPMemoryWriterClear(ByRef writer As WebPMemoryWriter)
    End Sub

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPPictureAlloc(ByRef picture As WebPPicture) As Integer
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Sub WebPPictureFree(ByRef picture As WebPPicture)
    End Sub

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPPictureImportBGRA(ByRef picture As WebPPicture, ByVal bgra As IntPtr,
        ByVal stride As Integer) As Integer
    End Function

    ''' <summary>
    ''' Useful for checking that the loaded DLL matches the ABI that WEBP_ENCODER_ABI_VERSION
    ''' assumes.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPGetEncoderVersion() As Integer
    End Function

    ''' <summary>  Encoding API </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
    Public Function WebPEncodeBGRA(ByVal bgra As IntPtr, ByVal width As Integer, ByVal height As Integer, ByVal stride As Integer, ByVal quality_factor As Single, ByRef output As IntPtr) As UIntPtr
    End Function


    ''' <summary>
    ''' Must be called with an ABI version before a WebPPicture is filled; it is the exported form
    ''' of the header's inline picture initializer.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPPictureInitInternal(ByRef picture As WebPPicture, ByVal version As Integer) As Integer
    End Function

    ''' <summary>
    ''' Frees memory that was allocated by the library.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
    Public Sub WebPFree(ByVal ptr As IntPtr)
    End Sub

    ''' <summary>
    ''' Same export as WebPMemoryWriterInit but takes a raw pointer, so a writer that lives in
    ''' unmanaged memory is initialised in place instead of through a ByRef copy.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl,
         EntryPoint:="WebPMemoryWriterInit")>
    Public Sub WebPMemoryWriterInitPtr(ByVal writerPtr As IntPtr)
    End Sub

    ''' <summary>
    ''' Pointer form of WebPMemoryWriterClear, matching WebPMemoryWriterInitPtr for writers kept in
    ''' unmanaged memory.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl,
     EntryPoint:="WebPMemoryWriterClear")>
    Public Sub WebPMemoryWriterClearPtr(ByVal writerPtr As IntPtr)
    End Sub

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
    Public Function WebPEncodingErrorMessage(ByVal code As Integer) As IntPtr

    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True, SetLastError:=True)>
    Private Function GetModuleHandleW(ByVal lpModuleName As String) As IntPtr
    End Function

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, ExactSpelling:=True, SetLastError:=True)>
    Private Function LoadLibraryW(ByVal lpFileName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Export names are byte strings, which is why CharSet.Ansi is used here while the module
    ''' lookups use Unicode.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Ansi, ExactSpelling:=True, SetLastError:=True)>
    Private Function GetProcAddress(ByVal hModule As IntPtr, ByVal procName As String) As IntPtr
    End Function

    ''' <summary>
    ''' Returns the native address of WebPMemoryWrite for fields that expect a C function pointer,
    ''' with no managed delegate whose lifetime must be kept. An already mapped module is reused,
    ''' and LoadLibraryW runs only if the DLL is not mapped yet. Zero means failure and is logged.
    ''' </summary>
    Public Function GetWebPMemoryWritePtr() As IntPtr
        Dim hModule As IntPtr = GetModuleHandleW(WEBP_DLL)
        If hModule = IntPtr.Zero Then
            hModule = LoadLibraryW(WEBP_DLL)
        End If
        If hModule = IntPtr.Zero Then
            DebugLogger.AppendDebugMessage($"[WEBP] Could not get modulehandle for libwebp.dll")
            Return IntPtr.Zero
        End If
        Dim FunctionPtr As IntPtr = GetProcAddress(hModule, "WebPMemoryWrite")
        If FunctionPtr = IntPtr.Zero Then
            DebugLogger.AppendDebugMessage($"[WEBP] GetProcAddress(WebPMemoryWrite) failed")
        End If
        Return FunctionPtr
    End Function

    ''' <summary>
    ''' Reads only the header; returns nonzero and fills width and height when the data is valid
    ''' WebP.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
    Public Function WebPGetInfo(data As IntPtr, data_size As UInteger, ByRef width As Integer, ByRef height As Integer) As Integer
    End Function

    ''' <summary>
    ''' output_buffer_size must cover stride times height. A nonzero return means success, as
    ''' FromWebPAsync tests it.
    ''' </summary>
    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
    Public Function WebPDecodeBGRAInto(data As IntPtr, data_size As UInteger, output_buffer As IntPtr, output_buffer_size As UInteger, output_stride As Integer) As Integer
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl, ExactSpelling:=True)>
    Public Function WebPDecodeBGRInto(data As IntPtr, data_size As UInteger, output_buffer As IntPtr, output_buffersize As UInteger, output_stride As Integer) As Integer
    End Function

    <DllImport(WEBP_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Function WebPPictureImportRGB(ByRef picture As WebPPicture, rgb As IntPtr, ByVal stride As Integer) As Integer

    End Function

    ''' <summary>
    ''' VB's CType does not throw for values outside the enum, so any unlisted code reaches Case
    ''' Else. For example, 5 gives the bad-dimension text and 42 gives "Unknown error #42".
    ''' </summary>
    Public Function GetWebPErrorMessage(ByVal code As Integer) As String
        Select Case CType(code, WebPEncodingError)
            Case WebPEncodingError.VP8_ENC_OK : Return "OK"
            Case WebPEncodingError.VP8_ENC_ERROR_OUT_OF_MEMORY : Return "Out of memory"
            Case WebPEncodingError.VP8_ENC_ERROR_BITSTREAM_OUT_OF_MEMORY : Return "Bitstream out of memory"
            Case WebPEncodingError.VP8_ENC_ERROR_NULL_PARAMETER : Return "Null parameter"
            Case WebPEncodingError.VP8_ENC_ERROR_INVALID_CONFIGURATION : Return "Invalid configuration"
            Case WebPEncodingError.VP8_ENC_ERROR_BAD_DIMENSION : Return "Bad dimension (max 16383×16383)"
            Case WebPEncodingError.VP8_ENC_ERROR_PARTITION0_OVERFLOW : Return "Partition 0 overflow (>512 KiB)"
            Case WebPEncodingError.VP8_ENC_ERROR_PARTITION_OVERFLOW : Return "Partition overflow (>16 MiB)"
            Case WebPEncodingError.VP8_ENC_ERROR_BAD_WRITE : Return "Write error"
            Case WebPEncodingError.VP8_ENC_ERROR_FILE_TOO_BIG : Return "File too big"
            Case WebPEncodingError.VP8_ENC_ERROR_USER_ABORT : Return "User aborted"
            Case Else : Return $"Unknown error #{code}"
        End Select
    End Function

    ''' <summary>
    ''' Encodes the bitmap as lossy WebP at the given quality (0-100). Nothing when the library refuses.
    ''' </summary>
    Public Function ToWebPAsync(bmp As Bitmap, quality As Integer) As Task(Of Byte())
        ' Runs on a pool thread, and the bitmap stays locked until the task ends, so the caller
        ' must not touch bmp before awaiting it.
        Return Task.Run(Function() As Byte()
                            Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
                            ' Format32bppArgb is stored in memory as B, G, R, A bytes, which is
                            ' the order WebPEncodeBGRA reads. LockBits converts other pixel
                            ' formats, and the stride is passed through even when it exceeds width
                            ' times 4.
                            Dim data = bmp.LockBits(rect, Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format32bppArgb)
                            Try
                                Dim output As IntPtr
                                Dim size = WebPEncodeBGRA(data.Scan0, bmp.Width, bmp.Height, data.Stride, CSng(quality), output)
                                ' A null pointer or zero size means the encoder produced nothing,
                                ' and the caller gets Nothing.
                                If output = IntPtr.Zero OrElse size.ToUInt64() = 0UL Then Return Nothing
                                Dim bytes = New Byte(CInt(size.ToUInt64()) - 1) {}
                                Marshal.Copy(output, bytes, 0, bytes.Length)
                                ' The buffer belongs to the library, so it is freed with WebPFree
                                ' once the copy is made.
                                WebPFree(output)
                                Return bytes
                            Finally
                                ' Runs on every exit, including the early Return Nothing and
                                ' exceptions.
                                bmp.UnlockBits(data)
                            End Try
                        End Function)
    End Function

    ''' <summary>
    ''' Decodes WebP bytes into a 32-bit bitmap. Nothing for data that is not WebP.
    ''' </summary>
    Public Function FromWebPAsync(webp As Byte()) As Task(Of Bitmap)
        Return Task.Run(Function() As Bitmap
                            ' Empty input returns before any native call.
                            If webp Is Nothing OrElse webp.Length = 0 Then Return Nothing
                            ' Pinned so the garbage collector cannot move the array while native
                            ' code reads it; the Finally block releases the pin.
                            Dim pin = GCHandle.Alloc(webp, GCHandleType.Pinned)
                            Try
                                Dim width, height As Integer
                                ' Zero means the header is not WebP.
                                If WebPGetInfo(pin.AddrOfPinnedObject(), CUInt(webp.Length), width, height) = 0 Then Return Nothing
                                Dim bmp As New Bitmap(width, height, Imaging.PixelFormat.Format32bppArgb)
                                Dim data = bmp.LockBits(New Rectangle(0, 0, width, height), Imaging.ImageLockMode.WriteOnly, Imaging.PixelFormat.Format32bppArgb)
                                ' Example: a 100×50 image has a stride of 400, so the buffer
                                ' passed is 20000 bytes.
                                Dim ok = WebPDecodeBGRAInto(pin.AddrOfPinnedObject(), CUInt(webp.Length), data.Scan0, CUInt(data.Stride * height), data.Stride) <> 0
                                ' The bitmap is unlocked before it is either returned or disposed,
                                ' so callers never get a locked bitmap.
                                bmp.UnlockBits(data)
                                If ok Then Return bmp
                                bmp.Dispose()
                                Return Nothing
                            Finally
                                pin.Free()
                            End Try
                        End Function)
    End Function

End Module
