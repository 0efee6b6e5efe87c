''' <summary>
''' Sends five seconds of generated H.264 pictures and a stereo AAC tone from an SRT caller to an SRT
''' listener on 127.0.0.1, and prints once a second what the listener raised and what the caller sent.
''' </summary>
Module Program
    ''' <summary>
    ''' LoadLibraries runs before any SRT or encoder object is made. The port comes from the first
    ''' argument, else 9000, and Integer.Parse throws on a non-number.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        calneRelCodecLibrary.LoadLibraries()
        Dim port = If(args.Length > 0, Integer.Parse(args(0)), 9000)
        Dim ep As New IPEndPoint(IPAddress.Parse("127.0.0.1"), port)
        Dim frames = 0, samples = 0

        Using listener = SRT.CreateInstance(SRTConnectionType.Listener, ep, Nothing, 200, Nothing, 0, Nothing, True, 0),
              caller = SRT.CreateInstance(SRTConnectionType.Caller, Nothing, ep, 200, Nothing, 0, Nothing, False, 0)
            ' The counters change through Interlocked because the handlers may run on whichever
            ' thread raises the events, while the loop below reads them.
            AddHandler listener.FrameArrived, Sub(s, e) Interlocked.Increment(frames)
            AddHandler listener.SamplesArrived, Sub(s, e) Interlocked.Add(samples, e.Sample.SamplesPerChannel)
            ' There is no timeout, so Main waits here, checking every 100 ms, until the caller
            ' reports a connection.
            While Not caller.IsConnected()
                Thread.Sleep(100)
            End While

            Dim fmt As New TSFormat With {.VideoCodec = TSCodec.H264, .Size = New VCSize(320, 240), .FrameRate = 25, .KeyFrameInterval = 25,
                .VideoBandwidth = 500000, .AudioCodec = TSCodec.AAC, .SampleRate = 48000, .Channels = 2, .AudioBandwidth = 128000}
            Using enc As New TSEncoder(fmt, Nothing)
                AddHandler enc.PacketEncoded, Sub(s, e) caller.Write(e.Buffer, e.BufferLength)
                For n = 0 To 5 * 25 - 1
                    Dim f = enc.GetFrame()
                    Dim b = f.GetBuffer(0)
                    Dim pix(b.CurrentLength - 1) As Byte
                    For i = 0 To pix.Length - 1
                        ' Each byte is its index divided by 320 plus 2n, kept to 8 bits, so the
                        ' pattern shifts every frame; for n = 3 and i = 640 the byte is 2 + 6 = 8.
                        pix(i) = CByte((i \ 320 + n * 2) And &HFF)
                    Next
                    Runtime.InteropServices.Marshal.Copy(pix, 0, b.LockBuffer(), pix.Length)
                    b.UnlockBuffer()
                    ' 400000 units of 100 ns are 40 ms, one frame at 25 fps.
                    f.Timestamp = n * 400000L
                    enc.WriteFrame(f)

                    ' 1920 samples per channel are 48000 / 25, one frame's worth of audio, and the
                    ' timestamp counts samples.
                    Dim tone As New VCSample(1920, 48000, 2, n * 1920)
                    For i = 0 To 1920 - 1
                        ' The phase uses the absolute index n * 1920 + i, so the 1 kHz tone runs
                        ' on between calls without a jump.
                        tone.Samples(2 * i) = CSng(0.5 * Math.Sin(2 * Math.PI * 1000 * (n * 1920 + i) / 48000))
                        tone.Samples(2 * i + 1) = tone.Samples(2 * i)
                    Next
                    enc.WriteSamples(tone)

                    ' This is true for n = 24, 49 and so on, so (n + 1) \ 25 prints 1 to 5.
                    If (n Mod 25 = 24) Then
                        Console.WriteLine("second {0}: frames received {1}, samples received {2}, packets sent {3}",
                                          (n + 1) \ 25, frames, samples, caller.GetSocket().GetStatistics(False, False).pktSentTotal)
                    End If
                    Thread.Sleep(40)
                Next
            End Using
        End Using
        Return 0
    End Function
End Module
