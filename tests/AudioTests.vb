Imports System.Runtime.InteropServices

''' <summary>
''' The shared helpers chain as Encode and Frames to turn a tone into ADTS frames, then Decode to
''' turn those frames back into samples. Crossings and Level then measure one channel of the result,
''' and the other test classes reuse these helpers.
''' </summary>
Public Class AudioTests
    Inherits HostTest

    ''' <summary>
    ''' A sine of freq Hz on the given channels (all when Nothing), timed in samples.
    ''' </summary>
    Friend Shared Function Tone(ByVal spc As Integer, ByVal rate As Integer, ByVal ch As Integer, ByVal start As Long, ByVal freq As Double, Optional ByVal onChannels() As Integer = Nothing) As VCSample
        Dim s As New VCSample(spc, rate, ch, start)
        For i = 0 To spc - 1
            For c = 0 To ch - 1
                ' The phase uses the absolute sample index start + i, so blocks whose start
                ' advances by spc join without a jump. Samples on channels that are not listed are
                ' left unwritten.
                If onChannels Is Nothing OrElse onChannels.Contains(c) Then s.Samples(i * ch + c) = CSng(0.5 * Math.Sin(2 * Math.PI * freq * (start + i) / rate))
            Next
        Next
        Return s
    End Function

    ''' <summary>
    ''' Splits encoder output into its ADTS frames.
    ''' </summary>
    Friend Shared Function Frames(ByVal d As VCData) As List(Of Byte())
        Dim l As New List(Of Byte())
        Dim p = d.DataOffset
        While p < d.DataOffset + d.DataLength
            ' The 12-bit ADTS syncword is the first byte followed by the high nibble of the
            ' second; bytes FF F1 give &HFF << 4 Or &HF = &HFFF.
            Assert.Equal(&HFFF, (CInt(d.Data(p)) << 4) Or (d.Data(p + 1) >> 4))
            ' frame_length is 13 bits: the low 2 bits of byte 3, all of byte 4 and the top 3 bits
            ' of byte 5. It includes the header, so p += len lands on the next header. For
            ' example, bytes 80 2E 7F give 0 Or 368 Or 3 = 371.
            Dim len = ((d.Data(p + 3) And 3) << 11) Or (CInt(d.Data(p + 4)) << 3) Or (d.Data(p + 5) >> 5)
            Dim f(len - 1) As Byte
            Array.Copy(d.Data, p, f, 0, len)
            l.Add(f)
            p += len
        End While
        ' The frames must end exactly at the end of the data; a partial frame at the end would
        ' carry p past it.
        Assert.Equal(d.DataOffset + d.DataLength, p)
        Return l
    End Function

    Friend Shared Function Encode(ByVal enc As VCAudioEncoderBase, ByVal ch As Integer, ByVal blocks As Integer, Optional ByVal onChannels() As Integer = Nothing) As List(Of VCData)
        Dim l As New List(Of VCData)
        For b = 0 To blocks - 1
            ' Each block is 4800 samples a channel (0.1 s at 48 kHz) starting at b * 4800, so the
            ' tone runs on unbroken across blocks. Everything the encoder has ready is drained
            ' after each write, so one block can yield no VCData or several.
            Assert.True(enc.WriteSamples(Tone(4800, 48000, ch, b * 4800, 1000, onChannels)))
            Dim d = enc.ReadSamples()
            While d IsNot Nothing
                l.Add(d)
                d = enc.ReadSamples()
            End While
        Next
        Return l
    End Function

    Friend Shared Function Header(ByVal frame() As Byte) As ADTSReader
        Dim r As New ADTSReader
        ' The array is pinned so its address stays fixed while ReadHeader reads it through the
        ' native pointer. It is freed as soon as the header fields have been read.
        Dim h = GCHandle.Alloc(frame, GCHandleType.Pinned)
        r.ReadHeader(h.AddrOfPinnedObject())
        h.Free()
        Return r
    End Function

    ''' <summary>
    ''' Decodes ADTS frames and returns the interleaved samples.
    ''' </summary>
    Friend Shared Function Decode(ByVal frames As IEnumerable(Of Byte()), ByVal rate As Integer, ByVal ch As Integer) As List(Of VCSample)
        Dim l As New List(Of VCSample)
        Using dec As New VCAACDecoder(rate, ch)
            For Each f In frames
                dec.WriteSamples(New VCData With {.Data = f, .DataLength = f.Length})
                Dim s = dec.ReadSamples()
                While s IsNot Nothing
                    l.Add(s)
                    s = dec.ReadSamples()
                End While
            Next
        End Using
        Return l
    End Function

    Friend Shared Function Crossings(ByVal samples As IEnumerable(Of VCSample), ByVal channel As Integer) As Integer
        Dim n = 0
        Dim prev As Single = 0
        For Each s In samples
            For i = 0 To s.SamplesPerChannel - 1
                Dim v = s.Samples(i * s.Channels + channel)
                ' This counts sign changes, with 0 treated as positive. prev starts at 0, so a
                ' negative first sample counts once. A sine changes sign twice a period, so 1 kHz
                ' gives about 2000 a second.
                If (prev < 0 And v >= 0) Or (prev >= 0 And v < 0) Then n += 1
                prev = v
            Next
        Next
        Return n
    End Function

    Friend Shared Function Level(ByVal samples As IEnumerable(Of VCSample), ByVal channel As Integer) As Double
        Dim sum = 0.0
        For Each s In samples
            For i = 0 To s.SamplesPerChannel - 1
                sum += Math.Abs(s.Samples(i * s.Channels + channel))
            Next
        Next
        ' This is a sum of absolute values, not a mean, so it is only comparable between channels
        ' of the same samples.
        Return sum
    End Function

    <Fact>
    Public Sub AACEncoderGivesADTSFramesTimedInSamplesThatDecodeToTheTone()
        Dim out As List(Of VCData)
        Using enc As New VCAACEncoder(48000, 2, 128000, True)
            out = Encode(enc, 2, 10)
        End Using
        Dim adts As New List(Of Byte())
        Dim expected As Long = 0
        For Each d In out
            ' Timestamps are in samples, and each VCData must start where the frames of the one
            ' before it ended, at 1024 samples per AAC frame.
            Assert.Equal(expected, d.Timestamp)
            Dim fs = Frames(d)
            expected += fs.Count * 1024
            adts.AddRange(fs)
        Next
        ' Ten blocks hold 48000 samples a channel, about 46.9 frames of 1024, so asking for at
        ' least 44 allows for frames that were not given out.
        Assert.True(adts.Count >= 44)
        For Each f In adts
            Dim h = Header(f)
            Assert.Equal(48000, h.SampleRate)
            Assert.Equal(2, h.Channels)
            ' 7 is the length of an ADTS header without CRC.
            Assert.Equal(7, h.FramesOffset)
        Next

        Dim decoded = Decode(adts, 48000, 2)
        ' The duration is taken from what was decoded, so the crossing rate is measured against
        ' the real decoded length.
        Dim seconds = decoded.Sum(Function(s) s.SamplesPerChannel) / 48000.0
        Assert.Equal(2, decoded(0).Channels)
        For c = 0 To 1
            ' 1 kHz crosses zero 2000 times a second.
            Assert.InRange(Crossings(decoded, c) / seconds, 1900, 2100)
        Next
    End Sub

    <Fact>
    Public Sub FAACEncoderMapsChannelsIntoTheBitstream()
        Dim frames6 As New List(Of Byte())
        Using enc As New FAACEncoder(48000, 6, 128000, True)
            ' Input channel 2 is the centre, which the channel map puts first in the bitstream.
            For Each d In Encode(enc, 6, 5, {2})
                frames6.AddRange(Frames(d))
            Next
        End Using
        Assert.Equal(6, Header(frames6(0)).Channels)
        Dim decoded = Decode(frames6, 48000, 6)
        Dim centre = Level(decoded, 2)
        For c = 0 To 5
            ' Every other channel must sum to less than 5% of the centre's level.
            If c <> 2 Then Assert.True(Level(decoded, c) < centre / 20)
        Next

        ' With 8 input channels, only the header's channel count is checked.
        Using enc As New FAACEncoder(48000, 8, 128000, True)
            Dim d = Encode(enc, 8, 3)
            Assert.NotEmpty(d)
            Assert.Equal(8, Header(Frames(d(0))(0)).Channels)
        End Using
    End Sub
End Class
