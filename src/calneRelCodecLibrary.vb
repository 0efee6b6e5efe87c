' Declares the P/Invoke surface of a native media library, whose dependencies are the FFmpeg DLLs
' loaded in LoadLibraries, plus managed helpers around it. A handle from FF_CreateInstance is
' passed to each FF_ call that takes an instance. The sequential structures FFPacket, FFFrame and
' FFInputInfo are marshalled by reference, so their field order must match the native side.
' String-filename overloads convert names to null-terminated UTF-8 bytes before calling the Byte()
' declarations. The other helpers convert timestamps, map pixel and sample formats by name, and
' allocate and free unmanaged frame planes.
Imports System.Runtime.InteropServices
Imports System.Text

Public Class calneRelCodecLibrary

    ''' <summary>
    ''' Used as the DllImport target for every declaration here, and loaded explicitly, last, by
    ''' LoadLibraries.
    ''' </summary>
    Public Const DLL_PATH As String = "calneRelCodecLibrary.dll"
    'Muxer formats
    Public Const MUX_TS As String = "mpegts"
    'Codec Types
    Public Const CODEC_H264 As String = "h264"
    Public Const CODEC_HEVC As String = "hevc"
    Public Const CODEC_AAC As String = "aac"
    Public Const CODEC_LIBAOM_AV1 As String = "libaom-av1"
    Public Const CODEC_AV1 As String = "av1"
    ''' <summary>
    ''' Sentinel equal to Int64.MinValue, with only the sign bit set. ConvertTimestamp and the other
    ''' conversion helpers do not check for it, so callers must filter it out first.
    ''' </summary>
    Public Const PTS_NOT_SET As Int64 = &H8000000000000000L


    Public Const AV_SAMPLE_FMT_S16 As Int32 = &H1
    Public Const AV_SAMPLE_FMT_FLT As Int32 = &H3
    Public Const AV_PKT_FLAG_KEY As Int32 = &H1

    ''' <summary>
    ''' Sequential layout makes the field order and sizes the native contract. FF_ReadFormatPacket,
    ''' FF_ReadPacket and FF_ReturnPacket all take it by reference, so reordering fields breaks each
    ''' of them.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FFPacket
        Public StreamIndex As Int32
        Public Buffer As IntPtr
        Public Length As Int32
        Public Flags As Int32
        Public PTS As Int64
        Public DTS As Int64
        Public Duration As Int64
        Public NativePtr As IntPtr
    End Structure

    ''' <summary>
    ''' Returns the handle that each instance-taking FF_ call expects; release it with
    ''' FF_DestroyInstance.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_CreateInstance")>
    Public Shared Function FF_CreateInstance() As IntPtr : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_DestroyInstance")>
    Public Shared Sub FF_DestroyInstance(instance As IntPtr) : End Sub

    ''' <summary>
    ''' FF_SetInputFormat takes this callback as a raw IntPtr. The delegate has to be converted to a
    ''' function pointer and kept referenced for as long as native code may call it, or the garbage
    ''' collector can collect it.
    ''' </summary>
    Public Delegate Function read_packet(
        ByVal opaque As IntPtr,
        ByVal buf As IntPtr,
        ByVal buf_size As Int32) As Int32

    ''' <summary>
    ''' SizeParamIndex 2 makes the marshaller build buf from buf_size bytes, so the callback
    ''' receives a managed array of exactly that many bytes.
    ''' </summary>
    Public Delegate Function write_packet(
        ByVal opaque As IntPtr,
        <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal buf As Byte(),
        ByVal buf_size As Int32) As Int32


    ''' <summary>
    ''' Set, Cur and End are plain origins, while Size is a flag bit. A seek callback should
    ''' therefore test for Size with And rather than compare the whole value.
    ''' </summary>
    Public Enum Whence As Integer
        [Set] = &H0
        Cur = &H1
        [End] = &H2
        Size = &H10000 'Flag
    End Enum

    ''' <summary>
    ''' Also passed to FF_SetInputFormat as a raw pointer, so, like read_packet, it must stay
    ''' referenced while the input is in use.
    ''' </summary>
    Public Delegate Function seek(ByVal opaque As IntPtr, ByVal offset As Int64, ByVal wh As Whence) As Int64

    ''' <summary>
    ''' Raw form: pass either a filename as null-terminated UTF-8 bytes, or a write_packet callback
    ''' pointer with pkt_size. The managed overloads further down fill the unused half with Nothing
    ''' or zeros.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_SetOutputFormat")>
    Public Shared Function FF_SetOutputFormat(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, <MarshalAs(UnmanagedType.LPStr)> videoCodec As String, <MarshalAs(UnmanagedType.LPStr)> audioCodec As String, sampleRate As Int32, opaque As IntPtr, filename As Byte(), pkt_size As Int32, write_packet As IntPtr) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_SetCodecContext")>
    Public Shared Function FF_SetCodecContext(ctx As IntPtr, thread_count As Int32) As Int32 : End Function
    ''' <summary>
    ''' Same as FF_SetOutputFormat, with an added audio track count and muxrate.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_SetOutputFormat2")>
    Public Shared Function FF_SetOutputFormat2(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, <MarshalAs(UnmanagedType.LPStr)> videoCodec As String, <MarshalAs(UnmanagedType.LPStr)> audioCodec As String, audioTracks As Int32, sampleRate As Int32, opaque As IntPtr, filename As Byte(), muxrate As Int32, pkt_size As Int32, write_packet As IntPtr) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_WriteFormat")>
    Public Shared Function FF_WriteFormat(instance As IntPtr, streamIndex As Int32, buf As Byte(), bufLen As Int32, flags As Int32, pts As Int64, dts As Int64, duration As Int64) As Int32 : End Function
    ''' <summary>
    ''' Shares the native entry point with the Byte() overload, but takes unmanaged memory that the
    ''' caller keeps valid for the call.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_WriteFormat")>
    Public Shared Function FF_WriteFormat(instance As IntPtr, streamIndex As Int32, buf As IntPtr, bufLen As Int32, flags As Int32, pts As Int64, dts As Int64, duration As Int64) As Int32 : End Function
    'Input Context
    <DllImport(DLL_PATH, EntryPoint:="FF_SetInputFormat")>
    Public Shared Function FF_SetInputFormat(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, opaque As IntPtr, pkt_size As Int32, read_packet As IntPtr, seek As IntPtr) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_ReadFormatPacket")>
    Public Shared Function FF_ReadFormatPacket(instance As IntPtr, ByRef p As FFPacket) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_GetStreamCount")>
    Public Shared Function FF_GetStreamCount(instance As IntPtr) As Int32 : End Function

    ''' <summary>
    ''' These values are sent to native code as they are, so Video must stay 0 and Audio 1.
    ''' </summary>
    Public Enum FFStreamType
        Video = 0
        Audio = 1
    End Enum

    ''' <summary>
    ''' Embedded by value in FFInputInfo, so any change to its size shifts the offset of every field
    ''' after VideoStream.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FFStreamInfo
        Public Index As Int32
        Public TimeBase As VCRational
        Public FrameRate As VCRational
        Public AspectRatio As VCRational
        Public Duration As Int64
    End Structure

    ''' <summary>
    ''' FormatName is a native string pointer, not a managed String, so it has to be read through
    ''' Marshal.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FFInputInfo
        Public FormatName As IntPtr
        Public Duration As Int64
        Public StartTime As Int64
        Public VideoStream As FFStreamInfo
        Public AudioStream As FFStreamInfo
    End Structure

    ''' <summary>
    ''' codecName comes back as a native string pointer, to be read the same way
    ''' GetNameByPixelFormat reads its name.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_GetStreamInfo")>
    Public Shared Function FF_GetStreamInfo(instance As IntPtr, streamIndex As Int32, ByRef codecName As IntPtr, ByRef s As FFStreamInfo) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_SetDevice")>
    Public Shared Function FF_SetDevice(instance As IntPtr, typ As Int32, devMan As IntPtr) As Int32 : End Function
    'STREAM Functions
    <DllImport(DLL_PATH, EntryPoint:="FF_WritePacket")>
    Public Shared Function FF_WritePacket(instance As IntPtr, streamType As FFStreamType, buf As Byte(), offset As Int32, bufLen As Int32, pts As Int64, dts As Int64) As Int32 : End Function
    ''' <summary>
    ''' Pointer overload for native buffers. offset and bufLen are passed through unchanged, as
    ''' FFAudioDecoder.WriteSamples does with VCData's offset and length.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_WritePacket")>
    Public Shared Function FF_WritePacket(instance As IntPtr, streamType As FFStreamType, buf As IntPtr, offset As Int32, bufLen As Int32, pts As Int64, dts As Int64) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_ReadPacket")>
    Public Shared Function FF_ReadPacket(instance As IntPtr, streamType As FFStreamType, ByRef packet As FFPacket) As Int32 : End Function
    ''' <summary>
    ''' FFAudioDecoder builds the frame with New FFFrame(ARRAY_LENGTH) so that Data and Stride have
    ''' the slots the marshalling expects. It hands the frame back with FF_ReturnFrame whether or
    ''' not decoding succeeded.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_DecodeFrame")>
    Public Shared Function FF_DecodeFrame(instance As IntPtr, streamType As FFStreamType, ByRef frame As FFFrame) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_EncodeFrame")>
    Public Shared Function FF_EncodeFrame(instance As IntPtr, streamType As FFStreamType, ByRef frame As FFFrame) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_ReturnFrame")>
    Public Shared Function FF_ReturnFrame(instance As IntPtr, ByRef frame As FFFrame) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_ReturnPacket")>
    Public Shared Function FF_ReturnPacket(instance As IntPtr, ByRef packet As FFPacket) As Int32 : End Function

    <DllImport(DLL_PATH, EntryPoint:="FF_SetVideoCodec")>
    Public Shared Function FF_SetVideoCodec(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> codecName As String, pix_fmt As Int32, width As Int32, height As Int32, bitRate As Int32, profile As Int32, timebaseN As Int32, timebaseD As Int32, decode As Int32) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_GetErrorString")>
    Public Shared Function FF_GetErrorString(buffer As StringBuilder, bufferLength As Int32, errCode As Int32) As Int32 : End Function
    ''' <summary>
    ''' fixedSamplesPerChannel is an output written by the native call.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_SetAudioCodec")>
    Public Shared Function FF_SetAudioCodec(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> codecName As String, sampleFormat As Int32, sampleRate As Int32, channels As Int32, bitRate As Int32, ByRef fixedSamplesPerChannel As Int32, decode As Int32) As Int32 : End Function

    ''' <summary>
    ''' Kept private so that callers go through the String overload, which adds the UTF-8 conversion
    ''' and the terminator.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_OpenInput")>
    Private Shared Function FF_OpenInput(instance As IntPtr, filename As Byte(), ByRef info As FFInputInfo) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_SeekInput")>
    Public Shared Function FF_SeekInput(instance As IntPtr, streamIndex As Int32, timestamp As Int64, flags As Int32) As Int32 : End Function

    <DllImport(DLL_PATH, EntryPoint:="FF_FlushCodec")>
    Public Shared Function FF_FlushCodec(instance As IntPtr, streamType As Int32) As Int32 : End Function

    'Scaling functions
    <DllImport(DLL_PATH, EntryPoint:="FF_SetScaler")>
    Public Shared Function FF_SetScaler(instance As IntPtr, srcW As Int32, srcH As Int32, srcFormat As Int32, dstW As Int32, dstH As Int32, dstFormat As Int32) As Int32 : End Function

    ''' <summary>
    ''' ByValArray with SizeConst ARRAY_LENGTH marshals Data and Stride inline as 8 elements each.
    ''' The constructor sizes both arrays to match, whereas a frame declared without it leaves both
    ''' arrays Nothing.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure FFFrame
        Public Const ARRAY_LENGTH As Int32 = 8
        Public Sub New(arrayLength As Int32)
            ReDim Data(arrayLength - 1)
            ReDim Stride(arrayLength - 1)
        End Sub
        Public StreamIndex As UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ARRAY_LENGTH)>
        Public Data As IntPtr()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ARRAY_LENGTH)>
        Public Stride As Int32()
        Public Flags As Int32
        Public PTS As Int64
        Public DTS As Int64
        Public Duration As Int64
        Public Width As Int32
        Public Height As Int32
        Public Format As Int32 'ffmpeg pixel format
        Public AspectRatio As VCRational

        ''' <summary>
        ''' The audio fields share the structure with the video ones. FFAudioDecoder reads
        ''' NumSamples, Channels, SampleRate and PTS from a decoded frame.
        ''' </summary>
        Public NumSamples As Int32
        Public Interlaced As Int32
        Public TopFieldFirst As Int32
        Public Channels As Int32
        Public SampleRate As Int32
        Public SampleFormat As FFSampleFormat
        Public NativePtr As IntPtr
    End Structure

    ''' <summary>
    ''' The srcSlice/srcStride and dst/dstStride arrays line up by plane index, the same way
    ''' FFFrame.Data and Stride do.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_Scale")>
    Public Shared Function FF_Scale(instance As IntPtr, srcSlice() As IntPtr, srcStride() As Int32, srcSliceY As Int32, srcSliceH As Int32, dst() As IntPtr, dstStride() As Int32) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_GetPixelFormatByName")>
    Public Shared Function FF_GetPixelFormatByName(<MarshalAs(UnmanagedType.LPStr)> name As String) As Int32 : End Function
    <DllImport(DLL_PATH, EntryPoint:="FF_GetNameByPixelFormat")>
    Public Shared Function FF_GetNameByPixelFormat(pix_fmt As Int32, ByRef name As IntPtr) As Int32 : End Function

    'Conversion
    <DllImport(DLL_PATH, EntryPoint:="UYVYToYUV422P10")>
    Public Shared Sub UYVYToYUV422P10(src As IntPtr, srcStep As Int32, dstY As IntPtr, dstU As IntPtr, dstV As IntPtr, dstStepY As Int32, dstStepUV As Int32, width As Int32, height As Int32) : End Sub

    ''' <summary>
    ''' Loads the listed libraries one at a time, with DLL_PATH loaded last, after all the others.
    ''' </summary>
    Public Shared Sub LoadLibraries()
        LibraryUtils.LoadLibrary("libfaac.dll")
        LibraryUtils.LoadLibrary("srt.dll")
        LibraryUtils.LoadLibrary("avutil-56.dll")
        LibraryUtils.LoadLibrary("swresample-3.dll")
        LibraryUtils.LoadLibrary("avcodec-58.dll")
        LibraryUtils.LoadLibrary("avformat-58.dll")
        LibraryUtils.LoadLibrary("swscale-5.dll")
        LibraryUtils.LoadLibrary(DLL_PATH)
    End Sub

    ''' <summary>
    ''' Callback output: there is no filename, so the Byte() argument is Nothing and reaches native
    ''' code as a null pointer.
    ''' </summary>
    Public Shared Function FF_SetOutputFormat(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, <MarshalAs(UnmanagedType.LPStr)> videoCodec As String, <MarshalAs(UnmanagedType.LPStr)> audioCodec As String, sampleRate As Int32, opaque As IntPtr, pkt_size As Int32, write_packet As IntPtr) As Int32
        Return FF_SetOutputFormat(instance, formatName, videoCodec, audioCodec, sampleRate, opaque, CType(Nothing, Byte()), pkt_size, write_packet)
    End Function
    ''' <summary>
    ''' File output: the name is UTF-8 encoded with vbNullChar appended to form a C string, and
    ''' pkt_size 0 with IntPtr.Zero means no callback. For example, "out.ts" becomes 7 bytes ending
    ''' in 0.
    ''' </summary>
    Public Shared Function FF_SetOutputFormat(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, <MarshalAs(UnmanagedType.LPStr)> videoCodec As String, <MarshalAs(UnmanagedType.LPStr)> audioCodec As String, sampleRate As Int32, opaque As IntPtr, filename As String) As Int32
        Dim fb = System.Text.Encoding.UTF8.GetBytes(filename + vbNullChar)
        Return FF_SetOutputFormat(instance, formatName, videoCodec, audioCodec, sampleRate, opaque, fb, 0, IntPtr.Zero)
    End Function
    Public Shared Function FF_SetOutputFormat2(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, <MarshalAs(UnmanagedType.LPStr)> videoCodec As String, <MarshalAs(UnmanagedType.LPStr)> audioCodec As String, audioTracks As Int32, sampleRate As Int32, opaque As IntPtr, muxrate As Int32, pkt_size As Int32, write_packet As IntPtr) As Int32
        Return FF_SetOutputFormat2(instance, formatName, videoCodec, audioCodec, audioTracks, sampleRate, opaque, CType(Nothing, Byte()), muxrate, pkt_size, write_packet)
    End Function
    ''' <summary>
    ''' Works like the file overload of FF_SetOutputFormat, with muxrate and pkt_size both 0.
    ''' </summary>
    Public Shared Function FF_SetOutputFormat2(instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> formatName As String, <MarshalAs(UnmanagedType.LPStr)> videoCodec As String, <MarshalAs(UnmanagedType.LPStr)> audioCodec As String, audioTracks As Int32, sampleRate As Int32, opaque As IntPtr, filename As String) As Int32
        Dim fb = System.Text.Encoding.UTF8.GetBytes(filename + vbNullChar)
        Return FF_SetOutputFormat2(instance, formatName, videoCodec, audioCodec, audioTracks, sampleRate, opaque, fb, 0, 0, IntPtr.Zero)
    End Function


    ''' <summary>
    ''' The 1024-character capacity is also passed as bufferLength, and the native return value is
    ''' not checked.
    ''' </summary>
    Public Shared Function GetErrorString(errCode As Int32) As String
        Dim sb As New StringBuilder(1024)
        FF_GetErrorString(sb, 1024, errCode)
        Return sb.ToString
    End Function

    Public Shared Function FF_OpenInput(instance As IntPtr, filename As String, ByRef info As FFInputInfo) As Int32
        Dim fb = System.Text.Encoding.UTF8.GetBytes(filename + vbNullChar)
        Return FF_OpenInput(instance, fb, info)
    End Function


    ''' <summary>
    ''' namePtr starts at IntPtr.Zero, so if the native call sets nothing this returns "unknown".
    ''' GetVCVideoFormat then maps "unknown" to VCVideoFormat.Unknown.
    ''' </summary>
    Public Shared Function GetNameByPixelFormat(pix_fmt As Int32) As String
        Dim namePtr As IntPtr = IntPtr.Zero
        FF_GetNameByPixelFormat(pix_fmt, namePtr)
        If namePtr <> IntPtr.Zero Then
            Return Marshal.PtrToStringAnsi(namePtr)
        Else
            Return "unknown"
        End If
    End Function

    ''' <summary>
    ''' Converts to 10,000,000 units per second in Double arithmetic, then rounds back to Int64.
    ''' Example: src 180000 with tb 1/90000 gives 180000*1e7/90000 = 20,000,000. PTS_NOT_SET is not
    ''' special-cased; its product exceeds the Int64 range, so the conversion back throws
    ''' OverflowException.
    ''' </summary>
    Public Shared Function ConvertTimestamp(src As Int64, tb As VCRational) As Int64
        Return src * 10000000.0 * tb.num / tb.den
    End Function
    ''' <summary>
    ''' Multiplies by 10, so 1,500,000 becomes 15,000,000.
    ''' </summary>
    Public Shared Function ConvertFromFFTimestamp(src As Int64) As Int64
        Return src * 10
    End Function
    ''' <summary>
    ''' The / operator divides in Double, and the result is rounded to Int64 with banker's rounding,
    ''' not truncated: 15 gives 2, 25 gives 2 and 14 gives 1. A round trip through
    ''' ConvertFromFFTimestamp therefore loses anything below 10.
    ''' </summary>
    Public Shared Function ConvertToFFTimestamp(src As Int64) As Int64
        Return src / 10
    End Function

    ''' <summary>
    ''' Looks the name up in the native library on every call. Formats without a case here throw
    ''' VCException, so a new format also needs its name added to GetVCVideoFormat.
    ''' </summary>
    Public Shared Function GetFFPixelFormat(fmt As VCVideoFormat) As Int32
        Select Case fmt
            Case VCVideoFormat.NV12
                Return FF_GetPixelFormatByName("nv12")
            Case VCVideoFormat.UYVY
                Return FF_GetPixelFormatByName("uyvy422")
            Case VCVideoFormat.YUY2
                Return FF_GetPixelFormatByName("yuyv422")
            Case VCVideoFormat.YUV422P10
                Return FF_GetPixelFormatByName("yuv422p10le")
            Case VCVideoFormat.D3D9Surface
                Return FF_GetPixelFormatByName("dxva2_vld")
            Case Else
                Throw New VCException("Not supported")
        End Select
    End Function

    ''' <summary>
    ''' Reverse of GetFFPixelFormat, matched by name so that it does not depend on native numeric
    ''' values. Any other name maps to VCVideoFormat.Unknown.
    ''' </summary>
    Public Shared Function GetVCVideoFormat(fmt As Int32) As VCVideoFormat
        Select Case GetNameByPixelFormat(fmt)
            Case "nv12"
                Return VCVideoFormat.NV12
            Case "uyvy422"
                Return VCVideoFormat.UYVY
            Case "yuyv422"
                Return VCVideoFormat.YUY2
            Case "yuv422p10le"
                Return VCVideoFormat.YUV422P10
            Case "dxva2_vld"
                Return VCVideoFormat.D3D9Surface
            Case Else
                Return VCVideoFormat.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Maps packed and planar 16-bit, 32-bit integer and float formats; any other FFSampleFormat
    ''' maps to Unknown.
    ''' </summary>
    Public Shared Function GetVCAudioFormat(fmt As FFSampleFormat) As VCAudioFormat
        Select Case fmt
            Case FFSampleFormat.F32
                Return VCAudioFormat.Float32
            Case FFSampleFormat.F32P
                Return VCAudioFormat.Float32P
            Case FFSampleFormat.S16
                Return VCAudioFormat.PCM16
            Case FFSampleFormat.S16P
                Return VCAudioFormat.PCM16P
            Case FFSampleFormat.S32
                Return VCAudioFormat.PCM32
            Case FFSampleFormat.S32P
                Return VCAudioFormat.PCM32P
            Case Else
                Return VCAudioFormat.Unknown
        End Select

    End Function

    ''' <summary>
    ''' True exactly when GetVCVideoFormat has no mapping for the format.
    ''' </summary>
    Public Shared Function FFPixelFormatRequiresConversion(fmt As Int32) As Boolean
        If GetVCVideoFormat(fmt) = VCVideoFormat.Unknown Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Allocates uninitialised planes with AllocHGlobal; the caller owns them and releases them
    ''' with FreeFFMemoryFrame. Only UYVY and YUV422P10 get planes. Any other format throws, either
    ''' from GetFFPixelFormat or at Case Else.
    ''' </summary>
    Public Shared Function CreateFFMemoryFrame(sz As VCSize, vc As VCVideoFormat) As FFFrame
        Dim f As New FFFrame(FFFrame.ARRAY_LENGTH)
        f.AspectRatio = New VCRational(1, 1)
        f.Format = GetFFPixelFormat(vc)
        f.Width = sz.Width
        f.Height = sz.Height

        Select Case vc
            Case VCVideoFormat.UYVY
                ' Packed 4:2:2 at 2 bytes per pixel: a 1920x1080 frame takes 4,147,200 bytes with
                ' a stride of 3840.
                f.Data(0) = Marshal.AllocHGlobal(sz.Width * sz.Height * 2)
                f.Stride(0) = sz.Width * 2
            Case VCVideoFormat.YUV422P10
                ' Each 10-bit sample takes 2 bytes, so the luma stride is width*2. Each chroma
                ' plane has half the width at 2 bytes per sample, which comes to width bytes per
                ' row, e.g. 1920 for a 1920-wide frame.
                f.Data(0) = Marshal.AllocHGlobal(sz.Width * sz.Height * 2)
                f.Data(1) = Marshal.AllocHGlobal(sz.Width * sz.Height)
                f.Data(2) = Marshal.AllocHGlobal(sz.Width * sz.Height)
                f.Stride(0) = sz.Width * 2
                f.Stride(1) = sz.Width
                f.Stride(2) = sz.Width
            Case Else
                Throw New VCException("Pixel format not supported.")
        End Select
        Return f
    End Function

    ''' <summary>
    ''' Frees each non-zero plane and zeroes its slot, so a second call frees nothing. Use it only
    ''' for frames from CreateFFMemoryFrame; decoded frames go back through FF_ReturnFrame instead.
    ''' </summary>
    Public Shared Sub FreeFFMemoryFrame(ByRef f As FFFrame)
        For i As Int32 = 0 To f.Data.Length - 1
            Dim ptr As IntPtr = f.Data(i)
            If ptr <> IntPtr.Zero Then Marshal.FreeHGlobal(ptr)
            f.Data(i) = IntPtr.Zero
        Next
    End Sub

    ''' <summary>
    ''' Unlisted formats return 1, so buffers for them are sized at one byte per sample.
    ''' </summary>
    Public Shared Function GetBytesPerSample(f As FFSampleFormat) As Int32
        Select Case f
            Case FFSampleFormat.S16, FFSampleFormat.S16P
                Return 2
            Case FFSampleFormat.S32, FFSampleFormat.S32P, FFSampleFormat.F32, FFSampleFormat.F32P
                Return 4
            Case Else
                Return 1
        End Select
    End Function

End Class
