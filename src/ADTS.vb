Imports System.Runtime.InteropServices

Public Enum MPEG4AudioObjectType
    AACLC = 2
End Enum

''' <summary>
''' Writes the 7-byte ADTS header (no CRC) that starts each AAC frame.
''' </summary>
Public Class ADTSWriter
    Friend Shared ReadOnly SampleRates() As Integer = {96000, 88200, 64000, 48000, 44100, 32000, 24000, 22050, 16000, 12000, 11025, 8000, 7350}

    Private m_ObjectType As Integer
    Private m_RateIndex As Integer
    Private m_ChannelConfig As Integer

    Public Sub New(ByVal objectType As MPEG4AudioObjectType, ByVal sampleRate As Integer, ByVal channels As Integer)
        m_ObjectType = objectType
        m_RateIndex = Array.IndexOf(SampleRates, sampleRate)
        If m_RateIndex < 0 Then Throw New VCException("Sample rate not supported by ADTS: " & sampleRate)
        ' Channel configuration 7 is the 7.1 layout, so 8 channels are written as 7.
        m_ChannelConfig = channels
        If channels = 8 Then m_ChannelConfig = 7
    End Sub

    Public Sub WriteHeader(ByVal buf() As Byte, ByVal payloadLength As Integer)
        Dim _frameLength = payloadLength + 7
        buf(0) = &HFF
        buf(1) = &HF1
        buf(2) = CByte((((m_ObjectType - 1) And 3) << 6) Or (m_RateIndex << 2) Or ((m_ChannelConfig >> 2) And 1))
        buf(3) = CByte(((m_ChannelConfig And 3) << 6) Or ((_frameLength >> 11) And 3))
        buf(4) = CByte((_frameLength >> 3) And &HFF)
        buf(5) = CByte(((_frameLength And 7) << 5) Or &H1F)
        buf(6) = &HFC
    End Sub
End Class

''' <summary>
''' Reads the sample rate, channels and payload offset from an ADTS header in native memory.
''' </summary>
Public Class ADTSReader
    Private m_SampleRate As Integer
    Private m_Channels As Integer
    Private m_FramesOffset As Integer

    Public Sub ReadHeader(ByVal p As IntPtr)
        Dim _b1 = Marshal.ReadByte(p, 1)
        Dim _b2 = Marshal.ReadByte(p, 2)
        Dim _b3 = Marshal.ReadByte(p, 3)
        m_SampleRate = ADTSWriter.SampleRates((_b2 >> 2) And &HF)
        m_Channels = ((_b2 And 1) << 2) Or (_b3 >> 6)
        If m_Channels = 7 Then m_Channels = 8
        ' protection_absent 0 means a 2-byte CRC follows the header.
        m_FramesOffset = If((_b1 And 1) = 1, 7, 9)
    End Sub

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

    Public ReadOnly Property FramesOffset() As Integer
        Get
            Return m_FramesOffset
        End Get
    End Property
End Class
