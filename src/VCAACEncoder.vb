Imports System.Runtime.InteropServices

''' <summary>
''' AAC encoder over the native wrapper. It takes interleaved float samples in frames of the
''' encoder's fixed size and queues the encoded frames, with ADTS headers when asked, as one VCData
''' per call, timed in samples as FAACEncoder does.
''' </summary>
Public Class VCAACEncoder
    Inherits VCAudioEncoderBase

    ''' <summary>
    ''' This is the native handle from FF_CreateInstance, and it is IntPtr.Zero once disposed.
    ''' </summary>
    Private m_Instance As IntPtr
    Private m_Channels As Integer
    Private m_SampleRate As Integer
    Private m_FrameSize As Integer
    Private m_ADTSWriter As ADTSWriter

    ''' <summary>
    ''' m_Input holds one frame of interleaved floats, m_FrameSize * channels long, and m_InputPos
    ''' counts how many are filled, so a partial frame carries over between WriteSamples calls.
    ''' </summary>
    Private m_Input() As Single
    Private m_InputPos As Integer
    ''' <summary>
    ''' This counts the frames given to the encoder and is used to time each FFFrame in samples per
    ''' channel.
    ''' </summary>
    Private m_FramesIn As Int64 = 0

    ''' <summary>
    ''' Int64.MinValue marks that no sample has arrived yet.
    ''' </summary>
    Private m_StartTimestamp As Int64 = Int64.MinValue
    Private m_TotalSamples As Int64 = 0
    Private m_OutQueue As New Generic.Queue(Of VCData)()

    Public Sub New(ByVal sampleRate As Integer, ByVal channels As Integer, ByVal bitRate As Integer, ByVal adts As Boolean)
        m_Channels = channels
        m_SampleRate = sampleRate
        m_Instance = calneRelCodecLibrary.FF_CreateInstance()
        If (m_Instance = IntPtr.Zero) Then
            Throw New VCException("Error creating encoder instance.")
        End If

        ' m_Input below is sized from m_FrameSize as it stands after this call.
        Dim _rc = calneRelCodecLibrary.FF_SetAudioCodec(m_Instance, calneRelCodecLibrary.CODEC_AAC, calneRelCodecLibrary.AV_SAMPLE_FMT_FLT, sampleRate, channels, bitRate, m_FrameSize, 0)
        If (_rc <> 0) Then
            Throw New VCException("Error configuring AAC encoder: " & calneRelCodecLibrary.GetErrorString(_rc))
        End If
        If (adts) Then
            m_ADTSWriter = New ADTSWriter(MPEG4AudioObjectType.AACLC, sampleRate, channels)
        End If
        ReDim m_Input(m_FrameSize * channels - 1)
    End Sub

    Public Overrides Function WriteSamples(ByVal s As VCSample) As Boolean
        ' Only the first sample's timestamp is kept, and later output is timed by counting samples
        ' from it, so timestamps on later samples are never read.
        If (m_StartTimestamp = Int64.MinValue) Then
            m_StartTimestamp = s.Timestamp
        End If

        Dim _frames As Integer = 0
        Using _mem As New IO.MemoryStream()
            Dim _pos = 0
            Dim _total = s.SamplesPerChannel * m_Channels
            ' Leftover samples stay in m_Input until a whole frame is there.
            While (_pos < _total)
                ' With m_FrameSize 1024, stereo (2048 floats) and 3840 floats per call, the first
                ' call encodes one frame and leaves 1792. The second fills that frame with 256,
                ' encodes it, encodes one more full frame and leaves 1536.
                Dim _n = Math.Min(m_Input.Length - m_InputPos, _total - _pos)
                Array.Copy(s.Samples, _pos, m_Input, m_InputPos, _n)
                _pos += _n
                m_InputPos += _n
                If (m_InputPos = m_Input.Length) Then
                    m_InputPos = 0
                    _frames += EncodeFrame(_mem)
                End If
            End While

            ' All packets of one call go out as a single VCData, and a call that yields no packet
            ' queues nothing.
            If (_mem.Length > 0) Then
                Dim _buf() As Byte = _mem.ToArray()
                Dim _data As New VCData()
                _data.Data = _buf
                _data.DataLength = _buf.Length
                _data.DataOffset = 0
                ' The timestamp is taken before m_TotalSamples grows, so it marks the start of
                ' this call's output: the first timestamp plus m_FrameSize for each packet already
                ' queued.
                _data.Timestamp = m_StartTimestamp + m_TotalSamples
                m_TotalSamples += _frames * m_FrameSize
                SyncLock (m_OutQueue)
                    m_OutQueue.Enqueue(_data)
                End SyncLock
            End If
        End Using
        Return True
    End Function

    ''' <summary>
    ''' Encodes m_Input and writes every packet the encoder gives back to mem. Returns their count.
    ''' </summary>
    Private Function EncodeFrame(ByVal mem As IO.MemoryStream) As Integer
        ' m_Input is pinned so the address handed to native code stays fixed during
        ' FF_EncodeFrame, and Finally frees the pin even when the encode throws.
        Dim _handle = GCHandle.Alloc(m_Input, GCHandleType.Pinned)
        Try
            Dim f As New calneRelCodecLibrary.FFFrame(calneRelCodecLibrary.FFFrame.ARRAY_LENGTH)
            f.Data(0) = _handle.AddrOfPinnedObject()
            f.NumSamples = m_FrameSize
            f.Channels = m_Channels
            f.SampleRate = m_SampleRate
            f.SampleFormat = FFSampleFormat.F32
            ' Frame k starts at k * m_FrameSize samples per channel.
            f.PTS = m_FramesIn * m_FrameSize
            m_FramesIn += 1
            Dim _rc = calneRelCodecLibrary.FF_EncodeFrame(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, f)
            If (_rc <> 0) Then
                Throw New VCException("AAC encode error: " & calneRelCodecLibrary.GetErrorString(_rc))
            End If
        Finally
            _handle.Free()
        End Try

        Dim _count = 0
        Dim p As New calneRelCodecLibrary.FFPacket()
        ' This drains every ready packet, possibly none. Each is copied into a managed buffer,
        ' behind 7 ADTS header bytes when an ADTSWriter exists, before FF_ReturnPacket hands it
        ' back.
        While calneRelCodecLibrary.FF_ReadPacket(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, p) = 0
            Dim _head = If(m_ADTSWriter Is Nothing, 0, 7)
            Dim _buf(p.Length + _head - 1) As Byte
            If (m_ADTSWriter IsNot Nothing) Then m_ADTSWriter.WriteHeader(_buf, p.Length)
            Marshal.Copy(p.Buffer, _buf, _head, p.Length)
            mem.Write(_buf, 0, _buf.Length)
            calneRelCodecLibrary.FF_ReturnPacket(m_Instance, p)
            _count += 1
        End While
        Return _count
    End Function

    ''' <summary>
    ''' This takes the oldest output under the same lock WriteSamples uses, or returns Nothing when
    ''' the queue is empty.
    ''' </summary>
    Public Overrides Function ReadSamples() As VCData
        SyncLock (m_OutQueue)
            If m_OutQueue.Count > 0 Then Return m_OutQueue.Dequeue()
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the native instance is released here, and queued VCData stays with the garbage
    ''' collector.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If (m_Instance <> IntPtr.Zero) Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
