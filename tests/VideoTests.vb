Imports System.Runtime.InteropServices
Imports zaldeTix.calneRelCodecLibrary
Imports zaldeTix.MediaFoundation

Public Class VideoTests
    Inherits HostTest

    ''' <summary>
    ''' Builds the format every test starts from: 320x240 pictures at 25 fps with a key frame every
    ''' 25 pictures, plus 48 kHz AAC. Only the video codec and the channel count change between
    ''' tests.
    ''' </summary>
    Friend Shared Function Format(ByVal codec As TSCodec, Optional ByVal channels As Integer = 2) As TSFormat
        Return New TSFormat With {.VideoCodec = codec, .Size = New VCSize(320, 240), .FrameRate = 25, .KeyFrameInterval = 25, .VideoBandwidth = 500000,
            .AudioCodec = TSCodec.AAC, .SampleRate = 48000, .Channels = channels, .AudioBandwidth = 128000}
    End Function

    ''' <summary>
    ''' Fills a moving NV12 picture, timed in 100 ns.
    ''' </summary>
    Friend Shared Sub WritePicture(ByVal enc As TSEncoder, ByVal n As Integer, ByVal timestamp As Long)
        ' Each picture gets a row pattern of (i \ 320 + 2n) And 255 over the whole buffer, so the
        ' NV12 chroma bytes continue the row count past the luma plane. For example, chroma row 60
        ' lies at byte 76800 + 60 * 320, which gives 300 And 255 = 44.
        Dim f = enc.GetFrame()
        Dim b = f.GetBuffer(0)
        Dim pix(b.CurrentLength - 1) As Byte
        For i = 0 To pix.Length - 1
            pix(i) = CByte((i \ 320 + n * 2) And &HFF)
        Next
        ' The buffer stays locked only for the copy and is unlocked before the frame is
        ' timestamped and written.
        Marshal.Copy(pix, 0, b.LockBuffer(), pix.Length)
        b.UnlockBuffer()
        f.Timestamp = timestamp
        Assert.True(enc.WriteFrame(f))
    End Sub

    ''' <summary>
    ''' Runs a TSEncoder over count pictures at 25 fps and 40 ms of tone each; returns the chunks it raised.
    ''' </summary>
    Friend Shared Function Encode(ByVal fmt As TSFormat, ByVal count As Integer, Optional ByVal perPicture As Action(Of TSEncoder, Integer) = Nothing, Optional ByVal jumpAt As Integer = Integer.MaxValue) As List(Of Byte())
        Dim chunks As New List(Of Byte())
        Using enc As New TSEncoder(fmt, Nothing)
            ' Only BufferLength bytes of e.Buffer belong to the chunk, so they are copied into a
            ' new array of that size. Chunks are added in the order the event raises them, which
            ' Demux relies on when it joins them back into a stream.
            AddHandler enc.PacketEncoded, Sub(s, e)
                                              Dim c(e.BufferLength - 1) As Byte
                                              Array.Copy(e.Buffer, c, e.BufferLength)
                                              SyncLock chunks
                                                  chunks.Add(c)
                                              End SyncLock
                                          End Sub
            For n = 0 To count - 1
                If perPicture IsNot Nothing Then perPicture(enc, n)
                ' From picture jumpAt on, time is a second ahead.
                Dim ahead = If(n >= jumpAt, 1, 0)
                ' Timestamps are in 100 ns units, so 400000 is 40 ms per picture and 10000000 adds
                ' one second. With jumpAt 10, picture 10 is stamped 14000000 instead of 4000000.
                WritePicture(enc, n, n * 400000L + ahead * 10000000L)
                ' 1920 samples are 40 ms at 48 kHz, so audio keeps pace with video. The sample
                ' offset jumps by 48000, the same second, from jumpAt on.
                Assert.True(enc.WriteSamples(AudioTests.Tone(1920, 48000, fmt.Channels, n * 1920 + ahead * 48000, 1000)))
            Next
            Threading.Thread.Sleep(500)
        End Using
        Return chunks
    End Function

    ''' <summary>
    ''' Packets(k) and Data(k) describe the same packet. Codecs is ordered by stream index.
    ''' </summary>
    Friend Class Demuxed
        Public Codecs As New List(Of String)
        Public Packets As New List(Of FFPacket)
        Public Data As New List(Of Byte())
    End Class

    Friend Shared Function Demux(ByVal chunks As List(Of Byte())) As Demuxed
        ' The chunks are joined into a temporary .ts file because FF_OpenInput reads from a path.
        ' The file is deleted after the instance is destroyed.
        Dim file = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString() & ".ts")
        IO.File.WriteAllBytes(file, chunks.SelectMany(Function(c) c).ToArray())
        Dim d As New Demuxed
        Dim inst = FF_CreateInstance()
        Dim info As New FFInputInfo
        Assert.Equal(0, FF_OpenInput(inst, file, info))
        Dim p As New FFPacket
        ' Reading stops at the first nonzero result. Each payload is copied out of p.Buffer into a
        ' managed array at the same index as its packet record.
        While FF_ReadFormatPacket(inst, p) = 0
            Dim b(p.Length - 1) As Byte
            Marshal.Copy(p.Buffer, b, 0, p.Length)
            d.Packets.Add(p)
            d.Data.Add(b)
        End While
        ' The tests expect audio at index 0 (or 0 to 3 with separate tracks) and video after it.
        For i = 0 To FF_GetStreamCount(inst) - 1
            Dim name As IntPtr
            Dim si As New FFStreamInfo
            FF_GetStreamInfo(inst, i, name, si)
            d.Codecs.Add(Marshal.PtrToStringAnsi(name))
        Next
        FF_DestroyInstance(inst)
        IO.File.Delete(file)
        Return d
    End Function

    ''' <summary>
    ''' Decodes the packets of one stream and returns the pictures.
    ''' </summary>
    Friend Shared Function DecodeVideo(ByVal dec As MFDecoder, ByVal d As Demuxed, ByVal stream As Integer) As List(Of VCFrame)
        Dim l As New List(Of VCFrame)
        For k = 0 To d.Packets.Count - 1
            If d.Packets(k).StreamIndex <> stream Then Continue For
            ' The array is pinned so its address stays fixed while WriteData reads it. It is
            ' unpinned right after.
            Dim h = GCHandle.Alloc(d.Data(k), GCHandleType.Pinned)
            dec.WriteData(h.AddrOfPinnedObject(), d.Data(k).Length, d.Packets(k).PTS)
            h.Free()
            Dim f As VCFrame = Nothing
            ' After each packet, every picture the decoder has ready is drained, so the count
            ' matches pictures rather than packets.
            While dec.ReadFrame(f)
                l.Add(f)
            End While
        Next
        ' The decoder handed in is disposed here, so callers construct a fresh one per call.
        dec.Dispose()
        Return l
    End Function

    <Fact>
    Public Sub H264WithStereoAACMuxesAndDecodes()
        Dim chunks = Encode(Format(TSCodec.H264), 25)
        ' 1316 is seven 188-byte transport packets. Only the final chunk may be shorter.
        Assert.True(chunks.Take(chunks.Count - 1).All(Function(c) c.Length = 1316))
        Assert.True(chunks.All(Function(c) c.Length Mod 188 = 0 AndAlso c(0) = &H47))
        Dim d = Demux(chunks)
        Assert.Equal({"aac", "h264"}, d.Codecs)
        ' Stream 1 is video, following the codec order asserted above.
        Dim frames = DecodeVideo(New VC264Decoder(Nothing, 25), d, 1)
        Assert.Equal(25, frames.Count)
        Assert.True(frames.All(Function(f) f.Size.Width = 320 And f.Size.Height = 240 And f.Format = VCVideoFormat.UYVY))
        ' At the centre of picture 0, Y is 120 and U and V come from chroma row 60: (240 + 60) And 255 = 44.
        Dim uyvy(3) As Byte
        ' UYVY has 2 bytes per pixel and a 640-byte row. Row 120, column 160 starts at 120 * 640 +
        ' 320, and its bytes are U, Y, V, Y. The ranges allow for coding loss around 44 and 120.
        Marshal.Copy(frames(0).GetBuffer(0).LockBuffer() + 120 * 640 + 160 * 2, uyvy, 0, 4)
        Assert.InRange(uyvy(0), 40, 48)
        Assert.InRange(uyvy(1), 116, 124)
        Assert.InRange(uyvy(2), 40, 48)
        Dim audio = AudioTests.Decode(d.Data.Where(Function(b, k) d.Packets(k).StreamIndex = 0), 48000, 2)
        ' 25 pictures supply 48000 samples per channel. The bound asks for 40 AAC frames of 1024
        ' samples, leaving room for frames still buffered at the end.
        Assert.True(audio.Sum(Function(s) s.SamplesPerChannel) >= 40 * 1024)
    End Sub

    <Fact>
    Public Sub HEVCAndAV1MuxAndDecode()
        Dim hevc = Demux(Encode(Format(TSCodec.HEVC), 10))
        Assert.Equal({"aac", "hevc"}, hevc.Codecs)
        Assert.Equal(10, DecodeVideo(New MFDecoder(MFMediaType.HEVC, Nothing, 25), hevc, 1).Count)
        Dim av1 = Demux(Encode(Format(TSCodec.AV1), 10))
        Assert.Equal({"aac", "av1"}, av1.Codecs)
        Dim frames = DecodeVideo(New VCAV1Decoder(Nothing, 25), av1, 1)
        Assert.Equal(10, frames.Count)
        Assert.Equal(320, frames(0).Size.Width)
    End Sub

    <Fact>
    Public Sub SixChannelsGoThroughFAACAndEightSplitIntoStereoTracks()
        Dim six = Demux(Encode(Format(TSCodec.H264, 6), 10))
        Assert.Equal({"aac", "h264"}, six.Codecs)
        ' The first audio packet's header is enough to read the channel count.
        Assert.Equal(6, AudioTests.Header(six.Data(six.Packets.FindIndex(Function(p) p.StreamIndex = 0))).Channels)

        Dim fmt = Format(TSCodec.H264, 8)
        ' With separate tracks, 8 channels become four stereo streams 0 to 3, followed by video.
        fmt.AudioSeparateTracks = True
        Dim eight = Demux(Encode(fmt, 10))
        Assert.Equal({"aac", "aac", "aac", "aac", "h264"}, eight.Codecs)
        For t = 0 To 3
            Dim track = t
            Assert.Equal(2, AudioTests.Header(eight.Data(eight.Packets.FindIndex(Function(p) p.StreamIndex = track))).Channels)
        Next
    End Sub

    <Fact>
    Public Sub AccurateBandwidthPadsToTheMuxRateAndRestartsOnAJump()
        ' The mux rate counts what the format asks for, and what the streams leave of it is padded
        ' with null packets (PID 0x1FFF).
        Dim nulls = Function(chunks As List(Of Byte())) chunks.SelectMany(Function(c) c).Where(Function(b, k) k Mod 188 = 1 AndAlso (b And &H1F) = &H1F).Count()
        Dim fmt = Format(TSCodec.H264)
        ' 2000000 bits per second is far more than the AAC stream fills, so a mux rate built from
        ' the format leaves a large gap to pad.
        fmt.AudioBandwidth = 2000000
        Assert.Equal(0, nulls(Encode(fmt, 25)))
        fmt.Flags = TSFormatFlags.AccurateBandwidth
        Assert.True(nulls(Encode(fmt, 25)) > 100)

        ' At picture 10 time jumps a second ahead; then one picture older than the new start comes.
        Dim jumped = Encode(fmt, 20, Sub(enc, n)
                                         ' The extra picture at 10 ms is older than the post-jump
                                         ' timeline. The decoded count of 20 below shows it does
                                         ' not add a picture.
                                         If n = 12 Then WritePicture(enc, 100, 100000L)
                                     End Sub, 10)
        Dim d = Demux(jumped)
        Dim video = d.Packets.Where(Function(p) p.StreamIndex = 1).ToList()
        Assert.Equal(20, DecodeVideo(New VC264Decoder(Nothing, 25), d, 1).Count)
        ' The muxer restarted at the jump, so its timestamps begin again.
        Assert.Equal(video(0).PTS, video(10).PTS)
    End Sub

    <Theory>
    <InlineData(TSCodec.H264)>
    <InlineData(TSCodec.HEVC)>
    Public Sub ForceKeyFrameMakesTheNextFrameAKeyFrame(ByVal codec As TSCodec)
        ' Key frames come every KeyFrameInterval (25) pictures, and where one is forced.
        Dim d = Demux(Encode(Format(codec), 30, Sub(enc, n)
                                                            If n = 7 Then enc.ForceKeyFrame()
                                                        End Sub))
        ' k counts only video packets. So the expected list 0, 7, 25 shows the interval still
        ' counts from the start after the key frame forced at picture 7.
        Dim keys = d.Packets.Where(Function(p) p.StreamIndex = 1).Select(Function(p, k) If((p.Flags And AV_PKT_FLAG_KEY) <> 0, k, -1)).Where(Function(k) k >= 0)
        Assert.Equal({0, 7, 25}, keys)
    End Sub
End Class
