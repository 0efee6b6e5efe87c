''' <summary>
''' Muxes one video encoder and one or more AAC audio tracks into an MPEG-TS stream through a native
''' muxer, whose output comes back through write_packet and is raised as PacketEncoded. Callers push
''' frames and samples into the encoders with WriteFrame and WriteSamples. A background thread
''' running MuxProc pulls encoded output and writes it to the muxer with converted timestamps. When
''' the AccurateBandwidth flag sets a mux rate, timestamps are rebased on the first one seen, and a
''' large forward gap recreates the muxer. The video stream index comes after all audio stream
''' indexes.
''' </summary>
Public Class TSEncoder
    Inherits VCBase
    ''' <summary>
    ''' The delegate is kept in a field so the garbage collector cannot free it while native code
    ''' holds its function pointer.
    ''' </summary>
    Private m_WriteFunc As calneRelCodecLibrary.write_packet
    Private m_pWriteFunc As IntPtr

    Private m_VideoIndex As Integer
    Private m_Format As TSFormat

    Private m_VideoEncoder As VCVideoEncoderBase
    Private m_AudioStreams() As TSAudioStream = {}
    Private WithEvents m_Thread As VCThread
    Public Event PacketEncoded(ByVal sender As Object, ByVal e As TSPacketEventArgs)

    Protected Sub OnPacketEncoded(ByVal buf() As Byte, ByVal len As Integer)
        RaiseEvent PacketEncoded(Me, New TSPacketEventArgs(buf, len))
    End Sub

    Private Sub MuxProc()
        Dim f As VCFrame = Nothing
        Dim a As VCData = Nothing
        While (m_Thread.IsThreadExited = False)
            Dim _somethingWasDone As Boolean = False

            ' Each frame read is released in Finally, even when muxing it throws.
            If (m_VideoEncoder.ReadFrame(f)) Then
                _somethingWasDone = True
                Try
                    WriteFrameInternal(f)
                Finally
                    f.Release()
                End Try
            End If

            If (m_AudioStreams IsNot Nothing) Then
                ' Reads at most one audio packet per track per pass, interleaving audio with
                ' video.
                For Each v In m_AudioStreams
                    a = v.AudioEncoder.ReadSamples()
                    If (a IsNot Nothing) Then
                        _somethingWasDone = True
                        WriteSampleInternal(v.Index, a)
                    End If
                Next
            End If

            ' When a pass finds no video and no audio, the method sleeps 4 ms and returns.
            If (_somethingWasDone = False) Then
                Threading.Thread.Sleep(4)
                Exit While
            End If

        End While
    End Sub

    Private m_Instance As IntPtr

    Private m_ATracks As Integer = 1
    Private m_Sync As New VCLock()
    Private m_MuxRate As Integer = 0
    Private m_LastTimestamp As Int64 = -1
    Private m_Offset As Int64 = 0
    ''' <summary>
    ''' Compared with the forward gap between consecutive timestamps, in the units
    ''' CheckDiscontinuity receives.
    ''' </summary>
    Private Const DISCONTINUITY As Int64 = 5000000

    Public Sub New(ByVal fmt As TSFormat, ByVal dev As VCDevice)
        ' Only a single combined track is limited to 8 channels; separate tracks split channels
        ' into stereo pairs.
        If (fmt.Channels > 8) And (fmt.AudioSeparateTracks = False) Then
            Throw New VCException("This encoder supports a maximum of 8 channels of audio.")
        End If

        If (fmt.AudioCodec <> TSCodec.AAC) Then
            Throw New VCException("Audio codec not supported.")
        End If

        If (fmt.VideoCodec <> TSCodec.H264) And (fmt.VideoCodec <> TSCodec.HEVC) And (fmt.VideoCodec <> TSCodec.AV1) Then
            Throw New VCException("Video codec not supported.")
        End If

        If (fmt.SampleRate <> 44100) And (fmt.SampleRate <> 48000) Then
            Throw New VCException("Sample rate not supported.")
        End If

        If ((fmt.Size.Width Mod 4 <> 0) Or (fmt.Size.Height Mod 4 <> 0)) Then
            Throw New VCException("Resolution not supported: " + fmt.Size.ToString())
        End If

        ' TSFormat is a class, so raising these floors also changes the caller's object.
        If (fmt.AudioBandwidth < 64000) Then fmt.AudioBandwidth = 64000
        If (fmt.VideoBandwidth < 100000) Then fmt.VideoBandwidth = 100000

        m_WriteFunc = AddressOf Me.write_packet
        m_pWriteFunc = Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(m_WriteFunc)
        m_ATracks = 1
        If (fmt.AudioSeparateTracks) Then
            ' One track per stereo pair, so 6 channels give 3 tracks.
            m_ATracks = fmt.Channels / 2
            VCLogging.WriteInfo("TS.Encoder.SeparateAudioTracks: " & m_ATracks)
        End If

        m_MuxRate = 0

        ' This holds only when the AccurateBandwidth bit is already set in Flags.
        If (fmt.Flags = (fmt.Flags Or TSFormatFlags.AccurateBandwidth)) Then
            Dim _bw As Integer = fmt.VideoBandwidth
            _bw += (fmt.AudioBandwidth * m_ATracks)
            ' Total bandwidth plus 10%. For example, 4,000,000 video + 128,000 × 1 track gives
            ' 4,540,800.
            m_MuxRate = _bw * 1.1F
            VCLogging.WriteInfo("TS.Encoder.MuxRate: " & m_MuxRate)
        End If
        ' CreateMux reads m_Format, so it must be assigned first.
        m_Format = fmt
        CreateMux()

        If (fmt.VideoCodec = TSCodec.HEVC) Then
            m_VideoEncoder = New VCHEVCEncoder(dev)
        ElseIf (fmt.VideoCodec = TSCodec.AV1) Then
            m_VideoEncoder = New VCAV1Encoder(dev)
        ElseIf (fmt.VideoCodec = TSCodec.H264) Then
            m_VideoEncoder = New VC264Encoder(dev)
        End If

        m_VideoEncoder.Initialize(New VCVideoProfile("Custom", fmt.Size, fmt.FrameRate, fmt.VideoBandwidth, fmt.KeyFrameInterval, fmt.VideoProfile))

        ReDim m_AudioStreams(m_ATracks - 1)
        For i = 0 To m_ATracks - 1
            Dim _ch = fmt.Channels
            If (fmt.AudioSeparateTracks) Then
                _ch = 2
            End If

            m_AudioStreams(i) = New TSAudioStream(i, fmt.SampleRate, _ch, fmt.AudioBandwidth)
            VCLogging.WriteInfo("TS.Encoder.NewAudioTrack: " & i & "," & fmt.SampleRate & "," & _ch & "," & fmt.AudioBandwidth)
        Next
        ' Audio tracks take stream indexes 0 to n-1, so video uses n.
        m_VideoIndex = m_AudioStreams.Length

        ' Started last because MuxProc dereferences the video encoder and every audio stream.
        m_Thread = New VCThread()
        m_Thread.StartThread(AddressOf MuxProc, Nothing)
        VCLogging.WriteInfo("TS.NewEncoder: " & fmt.Size.ToString() & "," & fmt.FrameRate & "," & fmt.VideoBandwidth & "," & fmt.KeyFrameInterval & "," & fmt.AudioBandwidth & "," & fmt.SampleRate & "," & fmt.Channels & "," & fmt.AudioSeparateTracks)
    End Sub

    Private Sub CreateMux()
        m_Instance = calneRelCodecLibrary.FF_CreateInstance()
        If (m_Instance = IntPtr.Zero) Then
            Throw New VCException("Could not create TS Muxer.")
        End If

        ' m_MuxRate is 0 unless AccurateBandwidth was set. Encoded output is delivered through
        ' m_pWriteFunc.
        Dim _rc = calneRelCodecLibrary.FF_SetOutputFormat2(m_Instance, calneRelCodecLibrary.MUX_TS, GetCodecName(m_Format.VideoCodec), GetCodecName(m_Format.AudioCodec),
         m_ATracks,
         m_Format.SampleRate,
         IntPtr.Zero, m_MuxRate,
         SRT.PACKET_SIZE,
        m_pWriteFunc)

        If (_rc <> 0) Then
            Throw New VCException("Could not initialize TS Muxer: " & _rc)
        End If

        VCLogging.WriteInfo("TS.NewMuxer")
    End Sub

    Private Sub DestroyMux()
        If (m_Instance <> IntPtr.Zero) Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
    End Sub

    Protected Overrides Sub DisposeInternal()
        ' The thread is disposed before the encoders and muxer it reads from are released.
        If (m_Thread IsNot Nothing) Then
            m_Thread.Dispose()
        End If

        If (m_VideoEncoder IsNot Nothing) Then
            m_VideoEncoder.Dispose()
            m_VideoEncoder = Nothing
        End If

        If (m_AudioStreams IsNot Nothing) Then
            For Each v In m_AudioStreams
                v.Dispose()
            Next
            m_AudioStreams = Nothing
        End If

        DestroyMux()

        MyBase.DisposeInternal()
    End Sub

    Private Function GetCodecName(ByVal c As TSCodec) As String
        Select Case c
            Case TSCodec.H264
                Return calneRelCodecLibrary.CODEC_H264
            Case TSCodec.AV1
                Return calneRelCodecLibrary.CODEC_LIBAOM_AV1
            Case TSCodec.AAC
                Return calneRelCodecLibrary.CODEC_AAC
            Case TSCodec.HEVC
                Return calneRelCodecLibrary.CODEC_HEVC
        End Select
        ' Reached only for a codec with no case above.
        Throw New VCException("Codec not supported")
    End Function

    ''' <summary>
    ''' Called by the native muxer with encoded TS data. The buffer and reported length go straight
    ''' to event handlers, and 0 is returned regardless.
    ''' </summary>
    Private Function write_packet(ByVal opaque As IntPtr, ByVal buf() As Byte, ByVal buflen As Integer) As Integer
        OnPacketEncoded(buf, buflen)

        Return 0
    End Function

    ''' <summary>
    ''' The first timestamp sets both the offset and the last value. Timestamps before the offset
    ''' are dropped without updating the last value. A forward jump of at least DISCONTINUITY
    ''' recreates the muxer and rebases on the new time: last 10,000,000 and new 16,000,000 give a
    ''' gap of 6,000,000, so the next rebased time is 0.
    ''' </summary>
    Private Sub CheckDiscontinuity(ByVal tsns As Int64)
        If (m_LastTimestamp = -1) Then
            m_LastTimestamp = tsns
            m_Offset = tsns
            VCLogging.WriteInfo("TS.Offset: " & tsns)
        End If

        If (tsns < m_Offset) Then
            VCLogging.WriteInfo("TS.SkipDisc: " & tsns)
            Return
        End If

        ' Video and audio share m_LastTimestamp, so the gap is measured across both streams, and
        ' backward steps never trigger a reset.
        Dim _diff = tsns - m_LastTimestamp
        If (_diff >= DISCONTINUITY) Then
            VCLogging.WriteInfo("TS.Discontinuity: " & tsns & "," & _diff & "," & m_Offset)
            DestroyMux()
            CreateMux()
            m_Offset = tsns
        End If
        m_LastTimestamp = tsns
    End Sub

    Private Sub WriteFrameInternal(ByVal f As VCFrame)
        Dim _ts = f.Timestamp
        ' Rebasing only happens with a mux rate; otherwise the frame timestamp is used as is.
        If (m_MuxRate > 0) Then
            CheckDiscontinuity(_ts)
            _ts = _ts - m_Offset
            If (_ts < 0) Then
                VCLogging.WriteInfo("TS.SkipVideo: " & _ts)
                Return
            End If
        End If

        Dim _buf = f.GetBuffer(0)
        Dim pBuf As IntPtr = _buf.LockBuffer()
        Try
            ' Converts from NS_TIME_BASE to TS_TIME_BASE, multiplying first to keep precision. The
            ' same value is passed as both PTS and DTS.
            _ts = (_ts * SRT.TS_TIME_BASE) / SRT.NS_TIME_BASE
            Dim _keyFrame = 0
            If (f.KeyFrame) Then
                _keyFrame = 1
            End If
            Dim _rc = calneRelCodecLibrary.FF_WriteFormat(m_Instance, m_VideoIndex, pBuf, _buf.CurrentLength, _keyFrame, _ts, _ts, 0)

            If (_rc < 0) Then
                Throw New VCException("SRT Write Video Error: " & _rc)
            End If
        Finally
            _buf.UnlockBuffer()
        End Try
    End Sub

    Private Sub WriteSampleInternal(ByVal idx As Integer, ByVal f As VCData)
        Dim _ts = f.Timestamp
        If (m_MuxRate > 0) Then
            ' Audio timestamps arrive as sample counts and are turned into NS_TIME_BASE units, so
            ' they share the video offset. 48000 samples at 48000 Hz give exactly NS_TIME_BASE.
            _ts = (_ts * SRT.NS_TIME_BASE) / m_Format.SampleRate
            CheckDiscontinuity(_ts)
            _ts = _ts - m_Offset
            If (_ts < 0) Then
                VCLogging.WriteInfo("TS.SkipAudio: " & _ts)
                Return
            End If

            _ts = (_ts * SRT.TS_TIME_BASE) / SRT.NS_TIME_BASE
        Else
            ' Without a mux rate, sample counts go straight to TS_TIME_BASE.
            _ts = (_ts * SRT.TS_TIME_BASE) / m_Format.SampleRate
        End If

        Dim _rc = calneRelCodecLibrary.FF_WriteFormat(m_Instance, idx, f.Data, f.DataLength, 0, _ts, _ts, 0)

        If (_rc < 0) Then
            Throw New Exception("SRT Write Audio Error: " & _rc)
        End If

    End Sub

    Public Function GetFrame() As VCFrame
        Return m_VideoEncoder.GetFrame()
    End Function

    Public Function WriteFrame(ByVal f As VCFrame) As Boolean
        Return m_VideoEncoder.WriteFrame(f)
    End Function

    Public Function WriteSamples(ByVal s As VCSample) As Boolean
        ' Track i gets channels i×2 and i×2+1. Only the last track's result is returned.
        If (m_AudioStreams.Length > 1) Then
            Dim _result As Boolean = False
            For i = 0 To m_AudioStreams.Length - 1
                _result = m_AudioStreams(i).Write(s, i * 2)
            Next
            Return _result
        End If

        ' A single track receives the sample unchanged.
        Return m_AudioStreams(0).AudioEncoder.WriteSamples(s)

    End Function

    Private Sub m_Thread_ThreadException(ByVal sender As Object, ByVal e As VCExceptionEventArgs) Handles m_Thread.ThreadException
        OnThreadException(e.Exception, "TSEncoder.Mux")
    End Sub

    Public Sub ForceKeyFrame()
        m_VideoEncoder.ForceKeyFrame()
    End Sub
End Class

Public Class TSFormat
    Public VideoCodec As TSCodec
    Public Size As VCSize
    Public FrameRate As Integer
    Public VideoBandwidth As Integer
    Public VideoProfile As Integer

    Public AudioCodec As TSCodec
    Public SampleRate As Integer
    Public Channels As Integer
    Public AudioBandwidth As Integer
    Public KeyFrameInterval As Integer

    ''' <summary>
    ''' When True, Channels is split into stereo tracks instead of one track.
    ''' </summary>
    Public AudioSeparateTracks As Boolean
    ''' <summary>
    ''' Only AccurateBandwidth is tested here.
    ''' </summary>
    Public Flags As TSFormatFlags
End Class

Public Class TSPacketEventArgs
    Inherits [EventArgs]

    ''' <summary>
    ''' Holds the muxer's array reference and its reported length as given.
    ''' </summary>
    Private m_Buffer As Byte()
    Private m_BufferLength As Integer

    Public Sub New(ByVal b() As Byte, ByVal len As Integer)
        m_Buffer = b
        m_BufferLength = len
    End Sub

    Public ReadOnly Property Buffer() As Byte()
        Get
            Return m_Buffer
        End Get
    End Property

    Public ReadOnly Property BufferLength() As Integer
        Get
            Return m_BufferLength
        End Get
    End Property

End Class
