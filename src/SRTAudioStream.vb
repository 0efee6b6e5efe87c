' Decodes ADTS-framed AAC packets for one audio stream and gathers the decoded interleaved samples
' in a buffer that holds one second of audio, for a consumer to drain. Write parses each packet's
' header, builds the decoder from the first header's rate and channel count, and appends decoded
' output. The consumer either pulls whole frames with CopySamples, which moves leftovers to the
' buffer start, or takes the last decoded block with GetSample, which empties the buffer.
Imports calneRelCodecLibrary

Public Class SRTAudioStream
    Inherits VCBase

    Private m_StreamIndex As Integer
    Private m_ADTS As ADTSReader
    Private m_AudioDecoder As VCAudioDecoderBase
    Private m_SampleRate As Integer
    Private m_Channels As Integer

    ''' <summary>
    ''' Both arrays hold interleaved Singles, and m_WritePosition counts Singles, not bytes;
    ''' m_TempBuffer is the same size so the two can be swapped when leftovers move.
    ''' </summary>
    Private m_Buffer() As Single
    Private m_TempBuffer() As Single
    Private m_WritePosition As Integer

    Private m_LastSample As VCSample
    Private m_LastTimestamp As Long

    Public Sub New(ByVal streamIndex As Integer)

        m_StreamIndex = streamIndex
        m_ADTS = New ADTSReader
    End Sub
    Public ReadOnly Property Index() As Integer

        Get
            Return m_StreamIndex
        End Get
    End Property
    Public ReadOnly Property SampleRate() As Integer

        Get
            Return m_SampleRate
        End Get
    End Property
    Public ReadOnly Property Channels() As Integer

        Get
            Return m_Channels
        End Get
    End Property

    Public Sub Write(ByVal pkt As FFPacket)

        m_ADTS.ReadHeader(pkt.Buffer)

        If m_AudioDecoder Is Nothing Then

            ' Set up once from the first packet; later headers do not change the decoder or the
            ' buffer size.
            m_AudioDecoder = New VCAACDecoder(m_ADTS.SampleRate, m_ADTS.Channels)
            m_SampleRate = m_ADTS.SampleRate
            m_Channels = m_ADTS.Channels
            Dim size As Integer = m_SampleRate * m_Channels
            ReDim m_Buffer(size - 1)
            ReDim m_TempBuffer(size - 1)
            m_WritePosition = 0
        End If

        ' PTS is on the 90 kHz clock, so at 48000 Hz a PTS of 180000 becomes sample time 96000.
        Dim ts As Long = CLng(pkt.PTS * m_ADTS.SampleRate / SRT.TS_TIME_BASE)
        m_AudioDecoder.WriteSamples(pkt.Buffer, m_ADTS.FramesOffset, pkt.Length, ts)

        Dim d As VCSample = m_AudioDecoder.ReadSamples()
        If d IsNot Nothing Then

            m_LastSample = d
            m_LastTimestamp = d.Timestamp

            Dim max As Integer = d.SamplesPerChannel * d.Channels
            Dim spaceleft As Integer = m_Buffer.Length - m_WritePosition
            ' A decoded block that would fill or pass the remaining space is dropped whole, with
            ' only a warning.
            If max >= spaceleft Then

                VCLogging.WriteWarning("SRTAudioStream.Overflow")
                Exit Sub
            End If

            Buffer.BlockCopy(d.Samples, 0, m_Buffer, m_WritePosition * 4, max * 4)
            m_WritePosition += max
        End If
    End Sub
    Public Function GetSample() As VCSample

        ' Everything buffered is discarded, not only the returned sample.
        m_WritePosition = 0
        Dim d As VCSample = m_LastSample
        m_LastSample = Nothing
        Return d
    End Function
    Public ReadOnly Property LastTimestamp() As Long

        Get
            Return m_LastTimestamp
        End Get
    End Property
    Public Sub CopySamples(ByVal samplesPerChannel As Integer, ByVal dst() As Single, ByVal dstIndex As Integer, ByVal dstChannels As Integer)

        Dim srcIndex As Integer = 0
        ' dstIndex arrives in Singles, but BlockCopy offsets are in bytes.
        dstIndex *= 4

        For i As Integer = 0 To samplesPerChannel - 1

            ' Copies one frame per step; dst advances by dstChannels, so any destination channels
            ' beyond m_Channels keep their values.
            Buffer.BlockCopy(m_Buffer, srcIndex, dst, dstIndex, m_Channels * 4)
            srcIndex += m_Channels * 4
            dstIndex += dstChannels * 4
        Next

        ' With 2 channels, 3 frames copied and 10 Singles written, srcIndex is 24 bytes and 4
        ' Singles move to the start.
        Dim remainder As Integer = m_WritePosition - srcIndex \ 4
        If remainder > 0 Then

            Dim b() As Single = m_TempBuffer
            Buffer.BlockCopy(m_Buffer, srcIndex, b, 0, remainder * 4)
            m_TempBuffer = m_Buffer
            m_Buffer = b
        End If
        m_WritePosition = Math.Max(remainder, 0)
    End Sub
    Public ReadOnly Property SampleLength() As Integer

        Get
            Return m_WritePosition
        End Get
    End Property
    Protected Overrides Sub DisposeInternal()

        If m_AudioDecoder IsNot Nothing Then

            m_AudioDecoder.Dispose()
            m_AudioDecoder = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub
End Class
