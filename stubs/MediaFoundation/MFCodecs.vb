' Stand-in for Windows Media Foundation, which cannot be had here. MFEncoder and MFDecoder code
' video through calneRelCodecLibrary's video calls instead of Media Foundation transforms.
Imports System.Runtime.InteropServices
Imports zaldeTix.calneRelCodecLibrary

Namespace MediaFoundation
    Public Enum MFMediaType
        H264
        HEVC
        AV1
    End Enum

    ''' <summary>
    ''' Takes NV12 pictures from GetFrame and gives encoded frames through ReadFrame, with the
    ''' timestamps they went in with. A key frame is asked for every KeyFrameInterval frames and
    ''' after ForceKeyFrame.
    ''' </summary>
    Public Class MFEncoder
        Inherits VCVideoEncoderBase

        Private m_Type As MFMediaType
        Private m_Instance As IntPtr
        Private m_Size As VCSize
        Private m_KeyFrameInterval As Integer
        Private m_ForceKeyFrame As Boolean = False
        Private m_FrameCount As Long = 0
        Private m_Timestamps As New Dictionary(Of Long, Long)
        Private m_OutQueue As New Queue(Of VCFrame)

        ''' <summary>
        ''' The dev argument is ignored in this stub, so no graphics device takes part in encoding.
        ''' </summary>
        Public Sub New(ByVal type As MFMediaType, ByVal dev As VCDevice)
            m_Type = type
        End Sub

        Public Overrides Sub Initialize(ByVal profile As VCVideoProfile)
            m_Size = profile.Size
            m_KeyFrameInterval = profile.KeyFrameInterval
            m_Instance = FF_CreateInstance()
            If (m_Instance = IntPtr.Zero) Then Throw New VCException("Error creating encoder instance.")
            Dim _codec = {CODEC_H264, CODEC_HEVC, CODEC_LIBAOM_AV1}(m_Type)
            Dim _rc = FF_SetVideoCodec(m_Instance, _codec, GetFFPixelFormat(VCVideoFormat.NV12), m_Size.Width, m_Size.Height, profile.Bandwidth, profile.Profile, 1, profile.FrameRate, 0)
            If (_rc <> 0) Then Throw New VCException("Error configuring video encoder: " & GetErrorString(_rc))
            VCLogging.WriteInfo("MF.Encoder.Initialize: " & _codec & "," & m_Size.ToString() & "," & profile.FrameRate & "," & profile.Bandwidth)
        End Sub

        Public Overrides Function GetFrame() As VCFrame
            Dim _buf As New VCBuffer(m_Size.Width * m_Size.Height * 3 \ 2)
            _buf.CurrentLength = _buf.MaxLength
            Return New VCFrame(_buf, m_Size, VCVideoFormat.NV12)
        End Function

        ''' <summary>
        ''' Encodes the picture and releases it.
        ''' </summary>
        Public Overrides Function WriteFrame(ByVal f As VCFrame) As Boolean
            Dim _buf = f.GetBuffer(0)
            Dim ff As New FFFrame(FFFrame.ARRAY_LENGTH)
            Dim p = _buf.LockBuffer()
            ff.Data(0) = p
            ff.Data(1) = p + m_Size.Width * m_Size.Height
            ff.Stride(0) = m_Size.Width
            ff.Stride(1) = m_Size.Width
            ff.Width = m_Size.Width
            ff.Height = m_Size.Height
            ff.Format = GetFFPixelFormat(VCVideoFormat.NV12)
            ff.PTS = m_FrameCount
            If m_ForceKeyFrame Or (m_KeyFrameInterval > 0 AndAlso m_FrameCount Mod m_KeyFrameInterval = 0) Then ff.Flags = 1
            m_ForceKeyFrame = False
            m_Timestamps(m_FrameCount) = f.Timestamp
            m_FrameCount += 1
            Dim _rc = FF_EncodeFrame(m_Instance, FFStreamType.Video, ff)
            _buf.UnlockBuffer()
            f.Release()
            If (_rc <> 0) Then Return False

            Dim pkt As New FFPacket()
            While FF_ReadPacket(m_Instance, FFStreamType.Video, pkt) = 0
                Dim _out As New VCBuffer(pkt.Length)
                _out.CurrentLength = pkt.Length
                Dim _data(pkt.Length - 1) As Byte
                Marshal.Copy(pkt.Buffer, _data, 0, pkt.Length)
                Marshal.Copy(_data, 0, _out.LockBuffer(), pkt.Length)
                Dim _frame As New VCFrame(_out, m_Size, VCVideoFormat.Unknown)
                _frame.KeyFrame = (pkt.Flags And AV_PKT_FLAG_KEY) <> 0
                _frame.Timestamp = m_Timestamps(pkt.PTS)
                m_Timestamps.Remove(pkt.PTS)
                FF_ReturnPacket(m_Instance, pkt)
                SyncLock m_OutQueue
                    m_OutQueue.Enqueue(_frame)
                End SyncLock
            End While
            Return True
        End Function

        Public Overrides Function ReadFrame(ByRef f As VCFrame) As Boolean
            SyncLock m_OutQueue
                If m_OutQueue.Count = 0 Then Return False
                f = m_OutQueue.Dequeue()
            End SyncLock
            Return True
        End Function

        Public Overrides Sub ForceKeyFrame()
            m_ForceKeyFrame = True
        End Sub

        Protected Overrides Sub DisposeInternal()
            If (m_Instance <> IntPtr.Zero) Then FF_DestroyInstance(m_Instance) : m_Instance = IntPtr.Zero
            SyncLock m_OutQueue
                For Each f In m_OutQueue
                    f.Release()
                Next
                m_OutQueue.Clear()
            End SyncLock
            MyBase.DisposeInternal()
        End Sub
    End Class

    ''' <summary>
    ''' Takes compressed video and gives decoded pictures, timed as the data that went in (100 ns),
    ''' or defFrameRate apart where the data had no time. Pictures in formats FFmpeg names but the
    ''' library does not are converted to UYVY.
    ''' </summary>
    Public Class MFDecoder
        Inherits VCBase

        Private m_Instance As IntPtr
        Private m_FrameDuration As Long
        Private m_LastTimestamp As Long = 0

        ''' <summary>
        ''' The dev argument is ignored in this stub, and defFrameRate only sets the decoder's frame
        ''' rate and the spacing given to pictures that arrive without a time.
        ''' </summary>
        Public Sub New(ByVal type As MFMediaType, ByVal dev As VCDevice, ByVal defFrameRate As Integer)
            m_FrameDuration = SRT.NS_TIME_BASE \ Math.Max(defFrameRate, 1)
            m_Instance = FF_CreateInstance()
            If (m_Instance = IntPtr.Zero) Then Throw New VCException("Error creating decoder instance.")
            Dim _rc = FF_SetVideoCodec(m_Instance, {CODEC_H264, CODEC_HEVC, CODEC_AV1}(type), 0, 0, 0, 0, 0, 1, defFrameRate, 1)
            If (_rc <> 0) Then Throw New VCException("Error configuring video decoder: " & GetErrorString(_rc))
        End Sub

        Public Function WriteData(ByVal p As IntPtr, ByVal len As Integer, ByVal timestamp As Long) As Boolean
            Return FF_WritePacket(m_Instance, FFStreamType.Video, p, 0, len, timestamp, timestamp) = 0
        End Function

        Public Function ReadFrame(ByRef f As VCFrame) As Boolean
            Dim ff As New FFFrame(FFFrame.ARRAY_LENGTH)
            If FF_DecodeFrame(m_Instance, FFStreamType.Video, ff) <> 0 Then Return False
            Try
                Dim _size As New VCSize(ff.Width, ff.Height)
                Dim _buf As VCBuffer
                Dim _format = GetVCVideoFormat(ff.Format)
                If FFPixelFormatRequiresConversion(ff.Format) Then
                    _format = VCVideoFormat.UYVY
                    Dim m = CreateFFMemoryFrame(_size, _format)
                    FF_SetScaler(m_Instance, ff.Width, ff.Height, ff.Format, ff.Width, ff.Height, m.Format)
                    FF_Scale(m_Instance, ff.Data, ff.Stride, 0, ff.Height, m.Data, m.Stride)
                    _buf = New VCBuffer(m.Data(0), ff.Width * ff.Height * 2)
                Else
                    ' Planes are packed one after another; the second plane of NV12 is half height.
                    Dim _rows = {ff.Height, If(_format = VCVideoFormat.NV12, ff.Height \ 2, ff.Height), ff.Height}
                    Dim _len = 0
                    For k = 0 To 2
                        If ff.Data(k) <> IntPtr.Zero Then _len += ff.Stride(k) * _rows(k)
                    Next
                    _buf = New VCBuffer(_len)
                    Dim _row(_len - 1) As Byte
                    Dim _pos = 0
                    For k = 0 To 2
                        If ff.Data(k) = IntPtr.Zero Then Continue For
                        Marshal.Copy(ff.Data(k), _row, _pos, ff.Stride(k) * _rows(k))
                        _pos += ff.Stride(k) * _rows(k)
                    Next
                    Marshal.Copy(_row, 0, _buf.LockBuffer(), _len)
                End If
                _buf.CurrentLength = _buf.MaxLength
                f = New VCFrame(_buf, _size, _format)
                f.KeyFrame = ff.Flags <> 0
                m_LastTimestamp = If(ff.PTS = PTS_NOT_SET, m_LastTimestamp + m_FrameDuration, ff.PTS)
                f.Timestamp = m_LastTimestamp
            Finally
                FF_ReturnFrame(m_Instance, ff)
            End Try
            Return True
        End Function

        Protected Overrides Sub DisposeInternal()
            If (m_Instance <> IntPtr.Zero) Then FF_DestroyInstance(m_Instance) : m_Instance = IntPtr.Zero
            MyBase.DisposeInternal()
        End Sub
    End Class
End Namespace
