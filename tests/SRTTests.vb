Imports System.Net
Imports System.Threading

Public Class SRTTests
    Inherits HostTest

    Private Shared ReadOnly Local As IPAddress = IPAddress.Parse("127.0.0.1")

    ''' <summary>
    ''' Binding UDP to port 0 makes the system pick a free port. The port is released on Dispose, so
    ''' the SRT end that uses it next binds the number only afterwards.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Using u As New Sockets.UdpClient(New IPEndPoint(Local, 0))
            Return CType(u.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Shared Function EndPoint(ByVal port As Integer) As IPEndPoint
        Return New IPEndPoint(Local, port)
    End Function

    ''' <summary>
    ''' Polls every 50 ms and gives False once ms milliseconds have passed without the condition
    ''' holding.
    ''' </summary>
    Private Shared Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 10000) As Boolean
        Dim sw = Diagnostics.Stopwatch.StartNew()
        While Not condition()
            If sw.ElapsedMilliseconds > ms Then Return False
            Thread.Sleep(50)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Counts what a receiving end raises.
    ''' </summary>
    Private Class Received
        ''' <summary>
        ''' The handlers below run on the receiver's threads, so the counters change through
        ''' Interlocked while the test thread reads them.
        ''' </summary>
        Public Connected, Frames, Samples, SamplesPerChannel, Data, Exceptions As Integer
        Public FirstFrame As VCSize
        Public FrameTimes As New List(Of Long)
        Public LastSample As VCSample

        Public Sub New(ByVal r As SRTSendReceive)
            AddHandler r.Connected, Sub(s, e) Interlocked.Increment(Connected)
            AddHandler r.FrameArrived, Sub(s, e)
                                           ' FirstFrame is taken before Frames is incremented, so
                                           ' it holds the size of the first picture raised.
                                           If Frames = 0 Then FirstFrame = e.Frame.Size
                                           SyncLock FrameTimes
                                               FrameTimes.Add(e.Frame.Timestamp)
                                           End SyncLock
                                           Interlocked.Increment(Frames)
                                       End Sub
            AddHandler r.SamplesArrived, Sub(s, e)
                                             LastSample = e.Sample
                                             Interlocked.Add(SamplesPerChannel, e.Sample.SamplesPerChannel)
                                             Interlocked.Increment(Samples)
                                         End Sub
            AddHandler r.DataArrived, Sub(s, e) Interlocked.Increment(Data)
            AddHandler r.ThreadException, Sub(s, e) Interlocked.Increment(Exceptions)
        End Sub
    End Class

    ''' <summary>
    ''' Feeds a TSEncoder's output into the sending end, in real time, for the given pictures.
    ''' </summary>
    Private Shared Sub Pump(ByVal sender As SRTSendReceive, ByVal pictures As Integer, Optional ByVal fmt As TSFormat = Nothing, Optional ByVal onChannels() As Integer = Nothing)
        If fmt Is Nothing Then fmt = VideoTests.Format(TSCodec.H264)
        Using enc As New TSEncoder(fmt, Nothing)
            AddHandler enc.PacketEncoded, Sub(s, e) sender.Write(e.Buffer, e.BufferLength)
            For n = 0 To pictures - 1
                ' Pictures are 400000 apart in 100 ns units (40 ms, 25 a second). Each picture
                ' comes with 1920 samples, which is 40 ms at 48 kHz, and the Sleep keeps that pace
                ' in real time.
                VideoTests.WritePicture(enc, n, n * 400000L)
                enc.WriteSamples(AudioTests.Tone(1920, 48000, fmt.Channels, n * 1920, 1000, onChannels))
                Thread.Sleep(40)
            Next
            ' Waits before the encoder is disposed, so the last packets it raises reach the
            ' sender.
            Thread.Sleep(300)
        End Using
    End Sub

    Private Shared Function Listener(ByVal port As Integer, ByVal receiver As Boolean, Optional ByVal passphrase As String = Nothing, Optional ByVal decodeDelay As Long = 0) As SRTSendReceive
        ' A listener binds the given local port, while a caller leaves its local end open and
        ' targets the port.
        Return SRT.CreateInstance(SRTConnectionType.Listener, EndPoint(port), Nothing, 200, passphrase, 16, Nothing, receiver, decodeDelay)
    End Function

    Private Shared Function Caller(ByVal port As Integer, ByVal receiver As Boolean, Optional ByVal passphrase As String = Nothing, Optional ByVal streamID As String = Nothing) As SRTSendReceive
        Return SRT.CreateInstance(SRTConnectionType.Caller, Nothing, EndPoint(port), 200, passphrase, 16, streamID, receiver, 0)
    End Function

    <Fact>
    Public Sub CallerSendsAndListenerReceivesDecoded()
        Dim port = FreePort()
        Dim id = "cam-" & Guid.NewGuid().ToString("N")
        ' The listener's handlers are attached before the caller exists, so no connection is missed.
        Using l = Listener(port, True)
            Dim r As New Received(l)
            Using c = Caller(port, False, Nothing, id)
                Assert.True(WaitFor(Function() c.IsConnected()))
                Pump(c, 25)
                ' At least 90% of the 25 * 1920 samples a channel that were sent are raised.
                Assert.True(WaitFor(Function() r.Frames >= 15 And r.SamplesPerChannel >= 25 * 1920 * 9 \ 10))
                Assert.Equal(0, r.Exceptions)
                Assert.Equal(1, r.Connected)
                Assert.Equal(New VCSize(320, 240), r.FirstFrame)
                Assert.Equal(2, r.LastSample.Channels)
                Assert.Equal(r.LastSample.SamplesPerChannel * 2, r.LastSample.Samples.Length)
                Assert.Equal(TSCodec.H264, l.GetCurrentVideoCodec())
                ' DataArrived stays silent until SetDataEnabled(True) below.
                Assert.Equal(0, r.Data)
                ' Non-zero totals on both ends show that packets crossed the sockets, not only
                ' that the handlers ran.
                Assert.True(l.GetSocket().GetStatistics(False, False).pktRecvTotal > 0)
                Assert.True(c.GetSocket().GetStatistics(False, False).pktSentTotal > 0)

                l.SetDataEnabled(True)
                Pump(c, 5)
                Assert.True(WaitFor(Function() r.Data > 0))
                Dim log = IO.File.ReadAllText(IO.Path.Combine(Environment.GetEnvironmentVariable("HOME"), "calneRelStorage", "logs", "vc-" & Now.ToString("yyyyMMdd") & ".log"))
                ' The listener writes the stream ID the caller connected with to the day's log.
                Assert.Contains("SRT.Listener.StreamID: " & id, log)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ListenerSendsToTwoCallers()
        Dim port = FreePort()
        Using l = Listener(port, False)
            Dim rl As New Received(l)
            Using c1 = Caller(port, True), c2 = Caller(port, True)
                Dim r1 As New Received(c1), r2 As New Received(c2)
                ' Both callers connect to the same listener port, and the listener raises
                ' Connected once for each.
                Assert.True(WaitFor(Function() rl.Connected = 2))
                Pump(l, 25)
                Assert.True(WaitFor(Function() r1.Frames > 10 And r2.Frames > 10))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RendezvousEndsConnectAndOneReceives()
        Dim p1 = FreePort(), p2 = FreePort()
        ' In rendezvous mode each end binds its own port and targets the other's. Only b decodes,
        ' and a sends.
        Using a = SRT.CreateInstance(SRTConnectionType.Rendezvous, EndPoint(p1), EndPoint(p2), 200, Nothing, 0, Nothing, False, 0),
              b = SRT.CreateInstance(SRTConnectionType.Rendezvous, EndPoint(p2), EndPoint(p1), 200, Nothing, 0, Nothing, True, 0)
            Dim r As New Received(b)
            Assert.True(WaitFor(Function() a.IsConnected()))
            Pump(a, 25)
            Assert.True(WaitFor(Function() r.Frames > 10))
        End Using
    End Sub

    <Fact>
    Public Sub PassphraseMustMatchAndBeAccepted()
        Dim port = FreePort()
        Using l = Listener(port, True, "correct horse battery"), c = Caller(port, False, "correct horse battery")
            Dim r As New Received(l)
            Assert.True(WaitFor(Function() c.IsConnected()))
            Pump(c, 25)
            Assert.True(WaitFor(Function() r.Frames > 10))
        End Using

        port = FreePort()
        Using l = Listener(port, True, "correct horse battery"), c = Caller(port, False, "wrong horse battery")
            ' With a mismatched passphrase the caller must still be unconnected after 4 s.
            Assert.False(WaitFor(Function() c.IsConnected(), 4000))
        End Using

        ' SRT refuses passphrases shorter than 10 characters, and this 5-character one must
        ' surface as a VCException.
        Assert.Throws(Of VCException)(Function() Listener(FreePort(), True, "short"))
    End Sub

    Private Shared m_LogLines As Integer
    ''' <summary>
    ''' The delegate is held in a shared field so it stays alive while native code can still call
    ''' it; a delegate referenced only from native code can be collected.
    ''' </summary>
    Private Shared ReadOnly m_LogHandler As SRT.SRT_LOG_HANDLER_FN = Sub(o, level, file, line, area, message) Interlocked.Increment(m_LogLines)

    <Fact>
    Public Sub DebugLoggingReachesTheHandler()
        SRT.SetDebugLogging(SRT.SRT_LOGLEVEL.DEBUG, m_LogHandler)
        Try
            Dim port = FreePort()
            Using l = Listener(port, True), c = Caller(port, False)
                Assert.True(WaitFor(Function() c.IsConnected()))
            End Using
            Assert.True(m_LogLines > 0)
        Finally
            ' Restores the ERR level with no handler, so later tests do not count into m_LogLines.
            SRT.SetDebugLogging(SRT.SRT_LOGLEVEL.ERR, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub CallerReconnectsWhenTheListenerComesBack()
        Dim port = FreePort()
        Using c = Caller(port, False)
            Using l = Listener(port, True)
                Assert.True(WaitFor(Function() c.IsConnected()))
            End Using
            ' Disposing the listener must drop the caller's connection before a new listener is
            ' tried.
            Assert.True(WaitFor(Function() Not c.IsConnected()))
            Dim l2 As SRTSendReceive = Nothing
            ' The port may not be bindable again at once, so creating the listener is retried
            ' until it no longer throws VCException.
            Assert.True(WaitFor(Function()
                                    Try
                                        l2 = Listener(port, True)
                                        Return True
                                    Catch ex As VCException
                                        Return False
                                    End Try
                                End Function))
            Using l2
                Dim r As New Received(l2)
                ' The caller reconnects on its own, which may take longer than the default 10 s
                ' wait.
                Assert.True(WaitFor(Function() c.IsConnected(), 15000))
                Pump(c, 25)
                Assert.True(WaitFor(Function() r.Frames > 10))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub DecodeDelayShiftsRaisedTimestamps()
        Dim port = FreePort()
        Const delay As Long = 1230000
        Using l = Listener(port, True, Nothing, delay), c = Caller(port, False)
            Dim r As New Received(l)
            Assert.True(WaitFor(Function() c.IsConnected()))
            Pump(c, 25)
            Assert.True(WaitFor(Function() r.Frames > 10 And r.Samples > 0))
            ' Pictures were sent 400000 apart from 0, and audio in frames of 1024 samples from 0.
            Assert.All(r.FrameTimes, Sub(t) Assert.Equal(0L, (t - delay) Mod 400000))
            ' Audio times are in samples, so the delay of 1230000 is converted to 1230000 * 48000
            ' \ 10000000 = 5904 samples. What remains must be a whole number of 1024-sample
            ' frames.
            Assert.Equal(0L, (r.LastSample.Timestamp - delay * 48000 \ 10000000) Mod 1024)
        End Using
    End Sub

    <Fact>
    Public Sub SeparateTracksArriveAsOneSampleInTrackOrder()
        Dim port = FreePort()
        Dim fmt = VideoTests.Format(TSCodec.H264, 8)
        ' With separate tracks, the 8 channels travel as pairs, and the receiver must join them
        ' back into one 8-channel sample in track order.
        fmt.AudioSeparateTracks = True
        Using l = Listener(port, True), c = Caller(port, False)
            Dim r As New Received(l)
            Assert.True(WaitFor(Function() c.IsConnected()))
            ' The tone is on the second track only.
            Pump(c, 25, fmt, {2, 3})
            Assert.True(WaitFor(Function() r.Samples > 5))
            Dim s = r.LastSample
            Assert.Equal(8, s.Channels)
            Dim tone = AudioTests.Level({s}, 2)
            Assert.True(tone > 0)
            ' Channel 3 carries the same tone as channel 2, so its level must be at least half of
            ' channel 2's.
            Assert.True(AudioTests.Level({s}, 3) > tone / 2)
            For Each ch In {0, 1, 4, 5, 6, 7}
                Assert.True(AudioTests.Level({s}, ch) < tone / 20)
            Next
        End Using
    End Sub
End Class
