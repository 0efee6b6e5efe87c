Imports System.Runtime.InteropServices

Public Structure VCSize
    Public Width As Integer
    Public Height As Integer

    Public Sub New(ByVal w As Integer, ByVal h As Integer)
        Width = w
        Height = h
    End Sub

    ''' <summary>
    ''' For example, it gives "320x240".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Width & "x" & Height
    End Function
End Structure

''' <summary>
''' Blittable, as it crosses to native code inside FFStreamInfo and FFFrame.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure VCRational
    Public num As Int32
    Public den As Int32

    Public Sub New(ByVal n As Int32, ByVal d As Int32)
        num = n
        den = d
    End Sub
End Structure

Public Enum VCVideoFormat
    Unknown
    NV12
    UYVY
    YUY2
    YUV422P10
    D3D9Surface
End Enum

Public Enum VCAudioFormat
    Unknown
    Float32
    Float32P
    PCM16
    PCM16P
    PCM32
    PCM32P
End Enum

''' <summary>
''' FFmpeg's AVSampleFormat numbers.
''' </summary>
Public Enum FFSampleFormat As Int32
    S16 = 1
    S32 = 2
    F32 = 3
    S16P = 6
    S32P = 7
    F32P = 8
End Enum

Public Enum TSCodec
    None
    H264
    HEVC
    AV1
    AAC
End Enum

<Flags>
Public Enum TSFormatFlags
    None = 0
    AccurateBandwidth = 1
End Enum

Public Class VCUtils
    ''' <summary>
    ''' Sample i of channel c goes to dst(i * channels + c), so with 2 channels sample 3 of channel
    ''' 1 lands at 7. dst needs samplesPerChannel * channels elements and each plane
    ''' samplesPerChannel, or an index is out of range.
    ''' </summary>
    Public Shared Sub ConvertToInterleaved(ByVal planes()() As Single, ByVal dst() As Single, ByVal samplesPerChannel As Integer, ByVal channels As Integer)
        For i = 0 To samplesPerChannel - 1
            For c = 0 To channels - 1
                dst(i * channels + c) = planes(c)(i)
            Next
        Next
    End Sub
End Class

''' <summary>
''' Interleaved float audio. The timestamp is in samples.
''' </summary>
Public Class VCSample
    ''' <summary>
    ''' The constructor sizes this once to samplesPerChannel * channels, with channel c of sample i
    ''' at i * channels + c, so stereo uses 2i and 2i + 1.
    ''' </summary>
    Private m_Samples() As Single
    Private m_SamplesPerChannel As Integer
    Private m_SampleRate As Integer
    Private m_Channels As Integer
    Private m_Timestamp As Long

    Public Sub New(ByVal samplesPerChannel As Integer, ByVal sampleRate As Integer, ByVal channels As Integer, ByVal timestamp As Long)
        m_SamplesPerChannel = samplesPerChannel
        m_SampleRate = sampleRate
        m_Channels = channels
        m_Timestamp = timestamp
        ' A new Single array is zero-filled, so a sample starts as silence.
        ReDim m_Samples(samplesPerChannel * channels - 1)
    End Sub

    Public ReadOnly Property Samples() As Single()
        Get
            Return m_Samples
        End Get
    End Property

    ''' <summary>
    ''' Setting this changes only the count, not the array, so Samples.Length stays what the
    ''' constructor made it.
    ''' </summary>
    Public Property SamplesPerChannel() As Integer
        Get
            Return m_SamplesPerChannel
        End Get
        Set(value As Integer)
            m_SamplesPerChannel = value
        End Set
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

    ''' <summary>
    ''' At 48000 Hz, one second later is 48000 higher.
    ''' </summary>
    Public Property Timestamp() As Long
        Get
            Return m_Timestamp
        End Get
        Set(value As Long)
            m_Timestamp = value
        End Set
    End Property
End Class

''' <summary>
''' Encoded audio. The timestamp is in samples.
''' </summary>
Public Class VCData
    ''' <summary>
    ''' The payload is Data from DataOffset for DataLength bytes; VCAACEncoder fills all of Data
    ''' from offset 0.
    ''' </summary>
    Public Data() As Byte
    Public DataOffset As Integer
    Public DataLength As Integer
    Public Timestamp As Long
End Class

''' <summary>
''' Native memory that holds one picture or one encoded frame.
''' </summary>
Public Class VCBuffer
    ''' <summary>
    ''' The memory is native, from Marshal.AllocHGlobal or handed over, and it is freed only by
    ''' Release.
    ''' </summary>
    Private m_Buffer As IntPtr
    Private m_MaxLength As Integer
    ''' <summary>
    ''' This starts at 0 and is set apart from MaxLength by whoever fills the buffer. Program sizes
    ''' its pixel copy from it.
    ''' </summary>
    Private m_CurrentLength As Integer

    Public Sub New(ByVal maxLength As Integer)
        m_MaxLength = maxLength
        m_Buffer = Marshal.AllocHGlobal(maxLength)
    End Sub

    ''' <summary>
    ''' Takes over memory from Marshal.AllocHGlobal.
    ''' </summary>
    Public Sub New(ByVal p As IntPtr, ByVal maxLength As Integer)
        m_MaxLength = maxLength
        m_Buffer = p
    End Sub

    ''' <summary>
    ''' This returns the raw pointer; nothing is pinned or locked, so UnlockBuffer has nothing to
    ''' undo.
    ''' </summary>
    Public Function LockBuffer() As IntPtr
        Return m_Buffer
    End Function

    Public Sub UnlockBuffer()
    End Sub

    Public ReadOnly Property MaxLength() As Integer
        Get
            Return m_MaxLength
        End Get
    End Property

    Public Property CurrentLength() As Integer
        Get
            Return m_CurrentLength
        End Get
        Set(value As Integer)
            m_CurrentLength = value
        End Set
    End Property

    ''' <summary>
    ''' Zeroing the pointer makes a second Release do nothing, and LockBuffer then returns
    ''' IntPtr.Zero.
    ''' </summary>
    Public Sub Release()
        If m_Buffer <> IntPtr.Zero Then Marshal.FreeHGlobal(m_Buffer) : m_Buffer = IntPtr.Zero
    End Sub
End Class

''' <summary>
''' One picture, raw or encoded. The timestamp is in 100 ns units.
''' </summary>
Public Class VCFrame
    Private m_Buffer As VCBuffer

    ''' <summary>
    ''' Program gives frame n the value n * 400000, 40 ms apart.
    ''' </summary>
    Public Timestamp As Long
    Public KeyFrame As Boolean
    Public Size As VCSize
    Public Format As VCVideoFormat

    Public Sub New(ByVal buf As VCBuffer, ByVal sz As VCSize, ByVal fmt As VCVideoFormat)
        m_Buffer = buf
        Size = sz
        Format = fmt
    End Sub

    ''' <summary>
    ''' index is ignored, because a frame has a single buffer.
    ''' </summary>
    Public Function GetBuffer(ByVal index As Integer) As VCBuffer
        Return m_Buffer
    End Function

    ''' <summary>
    ''' This frees the buffer's native memory, so the frame's pixels are gone after this call.
    ''' </summary>
    Public Sub Release()
        m_Buffer.Release()
    End Sub
End Class

''' <summary>
''' These read-only fields are fixed by the constructor.
''' </summary>
Public Class VCVideoProfile
    Public ReadOnly Name As String
    Public ReadOnly Size As VCSize
    Public ReadOnly FrameRate As Integer
    Public ReadOnly Bandwidth As Integer
    Public ReadOnly KeyFrameInterval As Integer
    Public ReadOnly Profile As Integer

    Public Sub New(ByVal n As String, ByVal sz As VCSize, ByVal fr As Integer, ByVal bw As Integer, ByVal kfi As Integer, ByVal p As Integer)
        Name = n
        Size = sz
        FrameRate = fr
        Bandwidth = bw
        KeyFrameInterval = kfi
        Profile = p
    End Sub
End Class

Public MustInherit Class VCVideoEncoderBase
    Inherits VCBase
    Public MustOverride Sub Initialize(ByVal profile As VCVideoProfile)
    Public MustOverride Function GetFrame() As VCFrame
    Public MustOverride Function WriteFrame(ByVal f As VCFrame) As Boolean
    Public MustOverride Function ReadFrame(ByRef f As VCFrame) As Boolean
    Public MustOverride Sub ForceKeyFrame()
End Class

''' <summary>
''' VCAACEncoder implements this pair: samples go in, and encoded VCData comes out, or Nothing when
''' none is ready.
''' </summary>
Public MustInherit Class VCAudioEncoderBase
    Inherits VCBase
    Public MustOverride Function WriteSamples(ByVal s As VCSample) As Boolean
    Public MustOverride Function ReadSamples() As VCData
End Class

''' <summary>
''' Encoded input comes either as a VCData or as native memory with an offset, a length and a pts.
''' </summary>
Public MustInherit Class VCAudioDecoderBase
    Inherits VCBase
    Public MustOverride Function WriteSamples(ByVal d As VCData) As Boolean
    Public MustOverride Function WriteSamples(ByVal p As IntPtr, ByVal offset As Integer, ByVal len As Integer, ByVal pts As Long) As Boolean
    Public MustOverride Function ReadSamples() As VCSample
End Class
