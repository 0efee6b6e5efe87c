Namespace MediaFoundation
    Public Enum MFMediaType
        H264
        HEVC
        AV1
    End Enum

    Public Class MFEncoder
        Inherits VCVideoEncoderBase
        Public Sub New(ByVal type As MFMediaType, ByVal dev As VCDevice)
            Throw New VCException("MFEncoder is not written yet.")
        End Sub
        Public Overrides Sub Initialize(profile As VCVideoProfile)
        End Sub
        Public Overrides Function GetFrame() As VCFrame
            Return Nothing
        End Function
        Public Overrides Function WriteFrame(f As VCFrame) As Boolean
            Return False
        End Function
        Public Overrides Function ReadFrame(ByRef f As VCFrame) As Boolean
            Return False
        End Function
        Public Overrides Sub ForceKeyFrame()
        End Sub
    End Class

    Public Class MFDecoder
        Inherits VCBase
        Public Sub New(ByVal type As MFMediaType, ByVal dev As VCDevice, ByVal defFrameRate As Integer)
            Throw New VCException("MFDecoder is not written yet.")
        End Sub
    End Class
End Namespace
