' Wraps a native decoder instance for audio. WriteSamples pushes compressed packets into it, and
' ReadSamples pulls one decoded frame back. ReadSamples copies each channel plane into a
' per-channel float buffer, then interleaves the buffers into a new VCSample. The native frame is
' handed back with FF_ReturnFrame on both the success path and the failure path.
Imports System.Runtime.InteropServices
Public Class FFAudioDecoder
    Inherits VCAudioDecoderBase
    Protected m_Instance As IntPtr
    Protected m_Channels As Int32
    Protected m_SampleRate As Int32
    Protected m_SamplesPerChannel As Int32
    ''' <summary>
    ''' Holds one float buffer per channel, each sampleRate long. A decoded frame may therefore hold
    ''' at most one second of samples per channel, and no more channels than the constructor was
    ''' given.
    ''' </summary>
    Private m_TempSamples()() As Single

    Public Sub New(instance As IntPtr, channels As Int32, sampleRate As Int32)
        m_Instance = instance
        m_Channels = channels
        m_SampleRate = sampleRate

        m_SamplesPerChannel = sampleRate / 10

        ReDim m_TempSamples(channels - 1)
        For i = 0 To channels - 1
            ReDim m_TempSamples(i)(sampleRate - 1)
        Next
    End Sub
    Public Overrides Function WriteSamples(d As VCData) As Boolean
        ' Returns success only when the native call returns 0. The single timestamp is passed as
        ' both pts and dts.
        If calneRelCodecLibrary.FF_WritePacket(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, d.Data, d.DataOffset, d.DataLength, d.Timestamp, d.Timestamp) = 0 Then Return True Else Return False
    End Function
    Public Overrides Function WriteSamples(p As IntPtr, offset As Integer, len As Integer, pts As Long) As Boolean
        If calneRelCodecLibrary.FF_WritePacket(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, p, offset, len, pts, pts) = 0 Then Return True Else Return False
    End Function

    Public Overrides Function ReadSamples() As VCSample
        Dim f As New calneRelCodecLibrary.FFFrame(calneRelCodecLibrary.FFFrame.ARRAY_LENGTH)
        If calneRelCodecLibrary.FF_DecodeFrame(m_Instance, calneRelCodecLibrary.FFStreamType.Audio, f) = 0 Then
            Dim s As New VCSample(f.NumSamples, f.SampleRate, f.Channels, f.PTS)
            For i = 0 To s.Channels - 1
                Marshal.Copy(f.Data(i), m_TempSamples(i), 0, s.SamplesPerChannel)
            Next
            VCUtils.ConvertToInterleaved(m_TempSamples, s.Samples, s.SamplesPerChannel, s.Channels)
            calneRelCodecLibrary.FF_ReturnFrame(m_Instance, f)
            Return s
        Else
            calneRelCodecLibrary.FF_ReturnFrame(m_Instance, f)
            Return Nothing
        End If
    End Function

End Class
