''' <summary>
''' Represents one audio track of the transport stream. Write copies a contiguous run of channels
''' out of an interleaved sample into a reusable VCSample owned by this track. It then passes that
''' sample to the track's AAC encoder: FAACEncoder for more than 4 channels, otherwise VCAACEncoder,
''' both with ADTS output. TSEncoder reads encoded data through AudioEncoder and uses Index as the
''' muxer stream number. Disposing the track disposes its encoder.
''' </summary>
Public Class TSAudioStream
    Inherits VCBase

    Private m_AudioEncoder As VCAudioEncoderBase
    Private m_AudioIndex As Integer
    Private m_SampleRate As Integer
    Private m_Channels As Integer
    Private m_Bandwidth As Integer

    Private m_Sample As VCSample

    Public Sub New(ByVal idx As Integer, ByVal sRate As Integer, ByVal ch As Integer, ByVal bandwidth As Integer)
        m_AudioIndex = idx
        m_SampleRate = sRate
        m_Channels = ch
        m_Bandwidth = bandwidth
        m_Sample = New VCSample(sRate, sRate, ch, 0)

        If (ch > 4) Then
            m_AudioEncoder = New FAACEncoder(m_SampleRate, m_Channels, m_Bandwidth, True)
        Else
            m_AudioEncoder = New VCAACEncoder(m_SampleRate, m_Channels, m_Bandwidth, True)
        End If

    End Sub

    Public ReadOnly Property Index() As Integer
        Get
            Return m_AudioIndex
        End Get
    End Property

    Public Function Write(ByVal s As VCSample, ByVal startChannel As Integer) As Boolean
        Dim _samples = s.SamplesPerChannel
        ' Offsets are in bytes with 4 bytes per sample value. For example, taking channels 2–3 of
        ' a 6-channel input copies 8 bytes from byte 8, then steps 24 bytes per sample.
        Dim _copyLen = m_Channels * 4
        Dim _source = s.Samples
        Dim _dest = m_Sample.Samples
        Dim _sourceIdx = startChannel * 4
        Dim _sourceNextSample = s.Channels * 4
        Dim _destIdx = 0

        For cnt = 0 To _samples - 1
            Buffer.BlockCopy(_source, _sourceIdx, _dest, _destIdx, _copyLen)
            _destIdx += _copyLen
            _sourceIdx += _sourceNextSample
        Next

        ' m_Sample is reused, so its timestamp and length are overwritten on every call before
        ' encoding.
        m_Sample.Timestamp = s.Timestamp
        m_Sample.SamplesPerChannel = _samples
        Return m_AudioEncoder.WriteSamples(m_Sample)
    End Function

    Public ReadOnly Property AudioEncoder() As VCAudioEncoderBase
        Get
            Return m_AudioEncoder
        End Get
    End Property

    Protected Overrides Sub DisposeInternal()
        If (m_AudioEncoder IsNot Nothing) Then
            m_AudioEncoder.Dispose()
            m_AudioEncoder = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
