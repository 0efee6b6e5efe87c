Imports System.Runtime.InteropServices
Imports zaldeTix.calneRelCodecLibrary

Public Class CodecLibraryTests
    Inherits HostTest

    ''' <summary>
    ''' Encodes blocks of 0.1 s of the stereo 1 kHz tone with VCAACEncoder and splits the output
    ''' into single ADTS frames.
    ''' </summary>
    Private Shared Function AdtsFrames(ByVal blocks As Integer) As List(Of Byte())
        Dim l As New List(Of Byte())
        Using enc As New VCAACEncoder(48000, 2, 128000, True)
            For Each d In AudioTests.Encode(enc, 2, blocks)
                l.AddRange(AudioTests.Frames(d))
            Next
        End Using
        Return l
    End Function

    <Fact>
    Public Sub AudioStreamDecodesPacketsAndCopiesThemAtAChannelOffset()
        Dim frames = AdtsFrames(3)
        Using a As New SRTAudioStream(1)
            For k = 0 To frames.Count - 1
                Dim h = GCHandle.Alloc(frames(k), GCHandleType.Pinned)
                ' PTS is in 90 kHz ticks: 1024 samples at 48 kHz last 1024 / 48000 * 90000 = 1920
                ' ticks. The stream reports LastTimestamp in samples, so 1920 * k becomes 1024 *
                ' k.
                a.Write(New FFPacket With {.Buffer = h.AddrOfPinnedObject(), .Length = frames(k).Length, .PTS = k * 1920})
                h.Free()
            Next
            Assert.Equal(48000, a.SampleRate)
            Assert.Equal(2, a.Channels)
            Assert.Equal(CLng((frames.Count - 1) * 1024), a.LastTimestamp)
            Dim total = frames.Count * 1024
            ' SampleLength counts interleaved values, which is total samples a channel times 2
            ' channels.
            Assert.Equal(total * 2, a.SampleLength)

            ' Half of what was collected goes to channels 2 and 3 of a 4-channel buffer; the rest stays.
            Dim dst(total * 4 - 1) As Single
            ' A 4-channel destination with offset 2 writes the stream's two channels into channels
            ' 2 and 3 of frames 0 to total/2 - 1. The second call starts at total * 2 + 2, which
            ' is channel 2 of frame total/2.
            a.CopySamples(total \ 2, dst, 2, 4)
            ' Each copy removes total/2 samples a channel, which is total interleaved values, from
            ' what is held.
            Assert.Equal(total, a.SampleLength)
            a.CopySamples(total \ 2, dst, total * 2 + 2, 4)
            Assert.Equal(0, a.SampleLength)
            Dim wide As New VCSample(total, 48000, 4, 0)
            Array.Copy(dst, wide.Samples, dst.Length)
            ' Channel 0 is never written, so its level is exactly zero.
            Assert.Equal(0.0, AudioTests.Level({wide}, 0))
            Dim seconds = total / 48000.0
            ' The lower bound of 1800 leaves room for a start that does not yet carry the tone.
            Assert.InRange(AudioTests.Crossings({wide}, 2) / seconds, 1800, 2100)
            Assert.InRange(AudioTests.Crossings({wide}, 3) / seconds, 1800, 2100)

            Dim last = a.GetSample()
            Assert.Equal(CLng((frames.Count - 1) * 1024), last.Timestamp)
            ' After the last sample has been taken, GetSample gives Nothing.
            Assert.Null(a.GetSample())
        End Using
    End Sub

    <Fact>
    Public Sub HelpersMapFormatsFramesAndErrors()
        For Each f In {VCVideoFormat.NV12, VCVideoFormat.UYVY, VCVideoFormat.YUY2, VCVideoFormat.YUV422P10, VCVideoFormat.D3D9Surface}
            ' Each of these formats must map to an FFmpeg format and back to itself without
            ' needing conversion. yuv420p has no VC format, which is the case where MFDecoder
            ' converts to UYVY.
            Assert.Equal(f, GetVCVideoFormat(GetFFPixelFormat(f)))
            Assert.False(FFPixelFormatRequiresConversion(GetFFPixelFormat(f)))
        Next
        Assert.True(FFPixelFormatRequiresConversion(FF_GetPixelFormatByName("yuv420p")))
        Assert.Throws(Of VCException)(Function() GetFFPixelFormat(VCVideoFormat.Unknown))

        Dim m = CreateFFMemoryFrame(New VCSize(64, 32), VCVideoFormat.YUV422P10)
        ' YUV422P10 stores 2 bytes a sample, so the luma stride is 64 * 2 = 128, and each
        ' half-width chroma plane has 32 * 2 = 64.
        Assert.Equal({128, 64, 64}, m.Stride.Take(3))
        Assert.True(m.Data.Take(3).All(Function(p) p <> IntPtr.Zero))
        FreeFFMemoryFrame(m)
        ' Freeing clears the frame's pointers, so m holds no data afterwards.
        Assert.True(m.Data.All(Function(p) p = IntPtr.Zero))
        Assert.Throws(Of VCException)(Function() CreateFFMemoryFrame(New VCSize(64, 32), VCVideoFormat.NV12))

        ' -2 is the negative of errno ENOENT, FFmpeg's way of reporting a system error.
        Assert.Contains("No such file", GetErrorString(-2))
        Assert.Equal(VCAudioFormat.Float32P, GetVCAudioFormat(FFSampleFormat.F32P))
        Assert.Equal(VCAudioFormat.PCM16, GetVCAudioFormat(FFSampleFormat.S16))
        Assert.Equal(VCAudioFormat.Unknown, GetVCAudioFormat(CType(0, FFSampleFormat)))
        ' Planar and packed forms of the same sample type have the same size per sample.
        Assert.Equal({2, 4, 4, 4}, {FFSampleFormat.S16P, FFSampleFormat.S32, FFSampleFormat.S32P, FFSampleFormat.F32}.Select(AddressOf GetBytesPerSample))
    End Sub

    <Fact>
    Public Sub AACWrittenToAnMpegTsFileReadsBack()
        Dim frames = AdtsFrames(2)
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ts")
        Dim inst = FF_CreateInstance()
        Assert.Equal(0, FF_SetOutputFormat(inst, MUX_TS, Nothing, CODEC_AAC, 48000, IntPtr.Zero, file))
        For k = 0 To frames.Count - 1
            ' Both timestamps advance by 1920 ticks of 90 kHz, which is one 1024-sample AAC frame
            ' at 48 kHz.
            Assert.Equal(0, FF_WriteFormat(inst, 0, frames(k), frames(k).Length, 0, k * 1920, k * 1920, 0))
        Next
        FF_DestroyInstance(inst)

        inst = FF_CreateInstance()
        Dim info As New FFInputInfo
        Assert.Equal(0, FF_OpenInput(inst, file, info))
        Assert.Equal("mpegts", Marshal.PtrToStringAnsi(info.FormatName))
        Dim p As New FFPacket
        Dim n = 0
        While FF_ReadFormatPacket(inst, p) = 0
            Dim got(p.Length - 1) As Byte
            Marshal.Copy(p.Buffer, got, 0, p.Length)
            ' Each demuxed packet must equal its ADTS frame byte for byte, header included.
            Assert.Equal(frames(n), got)
            ' The muxer adds a start offset to every PTS. The arithmetic treats info.StartTime as
            ' microseconds and converts it to 90 kHz ticks before subtracting.
            Assert.Equal(n * 1920L, p.PTS - info.StartTime * 90000 \ 1000000)
            n += 1
        End While
        Dim name As IntPtr
        Dim si As New FFStreamInfo
        Assert.Equal(0, FF_GetStreamInfo(inst, 0, name, si))
        Assert.Equal("aac", Marshal.PtrToStringAnsi(name))
        FF_DestroyInstance(inst)
        ' The file is deleted before the count is checked, so a wrong count still leaves no file
        ' behind.
        IO.File.Delete(file)
        Assert.Equal(frames.Count, n)
    End Sub

    <Fact>
    Public Sub LoadLibrariesLoadsWhatIsHereAndReturns()
        LoadLibraries()
        Assert.NotEqual(IntPtr.Zero, LibraryUtils.LoadLibrary(DLL_PATH))
        Assert.NotEqual(IntPtr.Zero, LibraryUtils.LoadLibrary("srt.dll"))
        ' A library that is not present gives IntPtr.Zero instead of making LoadLibraries fail.
        Assert.Equal(IntPtr.Zero, LibraryUtils.LoadLibrary("avutil-56.dll"))
    End Sub
End Class
