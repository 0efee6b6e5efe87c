''' <summary>
''' Loads the native libraries ahead of their first call, as a host of the library does. Loaded so,
''' the libsrt that SRT calls and the one Debian's libavformat links each keep their own globals.
''' </summary>
Public MustInherit Class HostTest
    ''' <summary>
    ''' A shared constructor runs once, before the first instance of any derived test class is made,
    ''' so the libraries load ahead of every native call in these tests.
    ''' </summary>
    Shared Sub New()
        calneRelCodecLibrary.LoadLibraries()
    End Sub
End Class

Public Class CoreTests
    Inherits HostTest

    ''' <summary>
    ''' The log files are read from $HOME/calneRelStorage/logs. Each file is named by its prefix and
    ''' the day as yyyyMMdd.
    ''' </summary>
    Private Shared ReadOnly LogDir As String = IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "calneRelStorage", "logs")

    <Fact>
    Public Sub LoggingWritesItsLinesToTheDayFiles()
        Dim _id = Guid.NewGuid().ToString()
        VCLogging.WriteInfo("info " & _id)
        VCLogging.WriteWarning("warning " & _id)
        VCLogging.WriteError(New VCException("boom " & _id), "src " & _id)
        Dim _text = IO.File.ReadAllText(IO.Path.Combine(LogDir, "vc-" & Now.ToString("yyyyMMdd") & ".log"))
        Assert.Contains("[Info] info " & _id, _text)
        Assert.Contains("[Warning] warning " & _id, _text)
        Assert.Contains("[Error] src " & _id, _text)
        Assert.Contains("boom " & _id, _text)

        ' Lines written from several threads at once all reach the file.
        Dim _threads = Enumerable.Range(0, 4).Select(Function(t) New Threading.Thread(
            Sub()
                For i = 0 To 199
                    VCLogging.WriteInfo("thread " & t & " line " & i & " " & _id)
                Next
            End Sub)).ToList()
        _threads.ForEach(Sub(t) t.Start())
        _threads.ForEach(Sub(t) t.Join())
        _text = IO.File.ReadAllText(IO.Path.Combine(LogDir, "vc-" & Now.ToString("yyyyMMdd") & ".log"))
        Assert.Equal(800, Enumerable.Range(0, 800).Count(Function(n) _text.Contains("] thread " & (n \ 200) & " line " & (n Mod 200) & " " & _id & vbNewLine)))

        ' A second log of the same name on the same day adds to the first one's file.
        For Each _line In {"line 1", "line 2"}
            ' Each log is disposed before the next one with the same name opens, so the second
            ' must add to the file instead of replacing it.
            Using _log As New VCLog("test-" & _id)
                _log.WriteLine(_line)
            End Using
        Next
        Assert.Equal({"line 1", "line 2"}, IO.File.ReadAllLines(IO.Path.Combine(LogDir, "test-" & _id & "-" & Now.ToString("yyyyMMdd") & ".log")))
    End Sub

    Private Shared Function ValidFormat() As TSFormat
        Return New TSFormat With {.VideoCodec = TSCodec.H264, .Size = New VCSize(320, 240), .FrameRate = 25, .AudioCodec = TSCodec.AAC, .SampleRate = 48000, .Channels = 2}
    End Function

    <Fact>
    Public Sub TSEncoderRefusesUnsupportedFormats()
        ' Each case changes one field of an otherwise valid format, so every refusal is traced to
        ' that single field.
        Dim _cases As New List(Of Action(Of TSFormat)) From {
            Sub(f) f.Channels = 10,
            Sub(f) f.AudioCodec = TSCodec.H264,
            Sub(f) f.VideoCodec = TSCodec.AAC,
            Sub(f) f.SampleRate = 32000,
            Sub(f) f.Size = New VCSize(322, 240)}
        For Each _change In _cases
            ' A fresh format for each case keeps the changes from adding up. The Action changes
            ' the same object that is then passed to TSEncoder.
            Dim _fmt = ValidFormat()
            _change(_fmt)
            Assert.Throws(Of VCException)(Function() New TSEncoder(_fmt, Nothing))
        Next
    End Sub

    <Fact>
    Public Sub SocketAddressesRoundTrip()
        ' ConvertPort gives network byte order: 9000 is &H2328, and swapping its bytes gives
        ' &H2823.
        Assert.Equal(CUShort(&H2823), SRT.ConvertPort(9000))
        Dim _ep As New Net.IPEndPoint(Net.IPAddress.Parse("127.0.0.1"), 9001)
        Dim _sa = SRT.CreateSocketAddressV4(_ep)
        Assert.Equal(127, CInt(_sa.sin_addr.s_b1))
        Assert.Equal(_ep, SRT.CreateEndPointV4(_sa))
    End Sub

    <Fact>
    Public Sub TimestampsConvertBetweenClocks()
        ' 180000 ticks at 1/90000 is 2 s, which is 20,000,000 in 100 ns units.
        Assert.Equal(20000000L, calneRelCodecLibrary.ConvertTimestamp(180000, New VCRational(1, 90000)))
        ' FFmpeg's microseconds become 100 ns units: 1,500,000 µs gives 15,000,000.
        Assert.Equal(15000000L, calneRelCodecLibrary.ConvertFromFFTimestamp(1500000))
        ' 15 and 25 become 1.5 and 2.5 and both give 2, which is what rounding half to even
        ' yields.
        Assert.Equal(2L, calneRelCodecLibrary.ConvertToFFTimestamp(15))
        Assert.Equal(2L, calneRelCodecLibrary.ConvertToFFTimestamp(25))
    End Sub

    <Fact>
    Public Sub ThreadRepeatsStopsAndReportsExceptions()
        Dim _count = 0
        Dim _errors As New List(Of Exception)
        Dim _t As New VCThread
        AddHandler _t.ThreadException, Sub(s, e) _errors.Add(e.Exception)
        _t.StartThread(Sub()
                           _count += 1
                           Threading.Thread.Sleep(5)
                           If _count = 3 Then Throw New VCException("third")
                       End Sub, Nothing)
        ' At 5 ms or more per run, 300 ms allows many runs. The exception on the third run is
        ' reported through ThreadException and does not end the loop.
        Threading.Thread.Sleep(300)
        _t.BeginThreadExit()
        Assert.True(_t.IsThreadExited)
        _t.Dispose()
        Dim _final = _count
        Threading.Thread.Sleep(50)
        ' More than 3 runs shows the loop kept going after the exception. An unchanged count 50 ms
        ' after Dispose shows that nothing ran after it.
        Assert.True(_final > 3)
        Assert.Equal(_final, _count)
        Assert.Equal("third", Assert.Single(_errors).Message)
    End Sub
End Class
