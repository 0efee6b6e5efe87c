Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation

''' <summary>
''' Receives MPEG-TS on a connected SRT socket and demuxes it on its own thread: video goes to its
''' decoder and is raised through FrameArrived; every AAC stream is decoded, and the streams are merged
''' in index order into one interleaved sample raised through SamplesArrived; while DataEnabled, the
''' received bytes are raised through DataArrived. Raised frames are released once the event returns.
''' DecodeDelay (100 ns) is added to every timestamp raised.
''' </summary>
Public Class SRTDecoder
    Inherits SRTBase

    ''' <summary>
    ''' Samples per channel in one AAC-LC frame.
    ''' </summary>
    Private Const AAC_FRAME_SIZE As Integer = 1024
    Private Const AVERROR_EOF As Integer = -541478725

    Public Event FrameArrived(ByVal sender As Object, ByVal e As FrameArrivedEventArgs)
    Public Event SamplesArrived(ByVal sender As Object, ByVal e As SamplesArrivedEventArgs)
    Public Event DataArrived(ByVal sender As Object, ByVal e As DataArrivedEventArgs)

    Private m_Device As VCDevice
    Private m_DecodeDelay As Long
    Private WithEvents m_Thread As VCThread
    Private m_Instance As IntPtr
    ''' <summary>
    ''' Held in a field so the delegate stays alive while the demuxer holds its function pointer.
    ''' </summary>
    Private m_ReadFunc As calneRelCodecLibrary.read_packet
    Private m_Connected As Boolean = True
    Private m_DataEnabled As Boolean = False
    Private m_CurrentVideoCodec As TSCodec = TSCodec.None
    Private m_VideoDecoder As MFDecoder
    Private m_AudioStreams As New List(Of SRTAudioStream)

    Public Sub New(ByVal sck As Integer, ByVal dev As VCDevice, ByVal decodeDelay As Long)
        MyBase.New(sck)
        m_Device = dev
        m_DecodeDelay = decodeDelay
        m_Thread = New VCThread
        m_Thread.StartThread(AddressOf ProcFunc, Nothing)
    End Sub

    Public Property DataEnabled() As Boolean
        Get
            Return m_DataEnabled
        End Get
        Set(value As Boolean)
            m_DataEnabled = value
        End Set
    End Property

    Public ReadOnly Property CurrentVideoCodec() As TSCodec
        Get
            Return m_CurrentVideoCodec
        End Get
    End Property

    Public Overrides Function IsConnected() As Boolean
        Return m_Connected
    End Function

    ''' <summary>
    ''' The demuxer's read_packet: one SRT message per call. A failed read ends the stream.
    ''' </summary>
    Private Function ReadPacket(ByVal opaque As IntPtr, ByVal buf As IntPtr, ByVal bufSize As Integer) As Integer
        Dim _len = Receive(buf, bufSize)
        If (_len <= 0) Then
            m_Connected = False
            Return AVERROR_EOF
        End If
        If m_DataEnabled Then
            Dim _data(_len - 1) As Byte
            Marshal.Copy(buf, _data, 0, _len)
            RaiseEvent DataArrived(Me, New DataArrivedEventArgs(_data, _len))
        End If
        Return _len
    End Function

    ''' <summary>
    ''' One pass: the first opens the demuxer, each later one handles one packet. Once the stream
    ''' ends the thread exits.
    ''' </summary>
    Private Sub ProcFunc()
        If (m_Instance = IntPtr.Zero) Then
            m_Instance = calneRelCodecLibrary.FF_CreateInstance()
            m_ReadFunc = AddressOf ReadPacket
            Dim _rc = calneRelCodecLibrary.FF_SetInputFormat(m_Instance, calneRelCodecLibrary.MUX_TS, IntPtr.Zero, SRT.PACKET_SIZE, Marshal.GetFunctionPointerForDelegate(m_ReadFunc), IntPtr.Zero)
            If (_rc <> 0) Then
                m_Thread.BeginThreadExit()
                If m_Connected Then Throw New VCException("Could not open SRT input: " & calneRelCodecLibrary.GetErrorString(_rc))
            End If
            Return
        End If

        Dim p As New FFPacket
        If (calneRelCodecLibrary.FF_ReadFormatPacket(m_Instance, p) <> 0) Then
            m_Connected = False
            m_Thread.BeginThreadExit()
            Return
        End If

        Dim _name As IntPtr
        Dim si As New calneRelCodecLibrary.FFStreamInfo
        calneRelCodecLibrary.FF_GetStreamInfo(m_Instance, p.StreamIndex, _name, si)
        Select Case Marshal.PtrToStringAnsi(_name)
            Case calneRelCodecLibrary.CODEC_AAC
                WriteAudio(p)
            Case calneRelCodecLibrary.CODEC_H264
                WriteVideo(p, si, TSCodec.H264)
            Case calneRelCodecLibrary.CODEC_HEVC
                WriteVideo(p, si, TSCodec.HEVC)
            Case calneRelCodecLibrary.CODEC_AV1
                WriteVideo(p, si, TSCodec.AV1)
        End Select
    End Sub

    Private Sub WriteVideo(ByVal p As FFPacket, ByVal si As calneRelCodecLibrary.FFStreamInfo, ByVal codec As TSCodec)
        If (m_VideoDecoder Is Nothing) Or (codec <> m_CurrentVideoCodec) Then
            If m_VideoDecoder IsNot Nothing Then m_VideoDecoder.Dispose()
            Dim _frameRate = If(si.FrameRate.den > 0 AndAlso si.FrameRate.num > 0, CInt(si.FrameRate.num / si.FrameRate.den), 25)
            If (codec = TSCodec.H264) Then
                m_VideoDecoder = New VC264Decoder(m_Device, _frameRate)
            ElseIf (codec = TSCodec.AV1) Then
                m_VideoDecoder = New VCAV1Decoder(m_Device, _frameRate)
            Else
                m_VideoDecoder = New MFDecoder(MFMediaType.HEVC, m_Device, _frameRate)
            End If
            m_CurrentVideoCodec = codec
            VCLogging.WriteInfo("SRT.Decoder.Video: " & codec.ToString())
        End If

        Dim _ts = calneRelCodecLibrary.ConvertTimestamp(p.PTS, si.TimeBase) + m_DecodeDelay
        m_VideoDecoder.WriteData(p.Buffer, p.Length, _ts)
        Dim f As VCFrame = Nothing
        While m_VideoDecoder.ReadFrame(f)
            Try
                RaiseEvent FrameArrived(Me, New FrameArrivedEventArgs(f))
            Finally
                f.Release()
            End Try
        End While
    End Sub

    ''' <summary>
    ''' Decodes into the stream's SRTAudioStream; once every stream holds samples, the samples all of
    ''' them hold are merged and raised.
    ''' </summary>
    Private Sub WriteAudio(ByVal p As FFPacket)
        Dim a = m_AudioStreams.Find(Function(v) v.Index = p.StreamIndex)
        If a Is Nothing Then
            a = New SRTAudioStream(p.StreamIndex)
            m_AudioStreams.Add(a)
            m_AudioStreams.Sort(New SRTAudioStreamSorter)
        End If
        a.Write(p)

        Dim _samples = Integer.MaxValue
        Dim _channels = 0
        For Each v In m_AudioStreams
            If v.Channels = 0 Then Return
            _samples = Math.Min(_samples, v.SampleLength \ v.Channels)
            _channels += v.Channels
        Next
        If _samples = 0 Then Return

        Dim _first = m_AudioStreams(0)
        ' The last decoded frame ends the collected samples, so they start this far before its end.
        Dim _ts = _first.LastTimestamp + AAC_FRAME_SIZE - _first.SampleLength \ _first.Channels
        Dim s As New VCSample(_samples, _first.SampleRate, _channels, _ts + m_DecodeDelay * _first.SampleRate \ SRT.NS_TIME_BASE)
        Dim _offset = 0
        For Each v In m_AudioStreams
            v.CopySamples(_samples, s.Samples, _offset, _channels)
            _offset += v.Channels
        Next
        RaiseEvent SamplesArrived(Me, New SamplesArrivedEventArgs(s))
    End Sub

    Private Sub m_Thread_ThreadException(ByVal sender As Object, ByVal e As VCExceptionEventArgs) Handles m_Thread.ThreadException
        OnThreadException(e.Exception, "SRTDecoder.Thread")
    End Sub

    ''' <summary>
    ''' The socket is closed first, so a read waiting on it returns and the thread can be joined.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        CloseSocket()
        If m_Thread IsNot Nothing Then m_Thread.Dispose() : m_Thread = Nothing
        If m_VideoDecoder IsNot Nothing Then m_VideoDecoder.Dispose() : m_VideoDecoder = Nothing
        For Each v In m_AudioStreams
            v.Dispose()
        Next
        m_AudioStreams.Clear()
        If (m_Instance <> IntPtr.Zero) Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
