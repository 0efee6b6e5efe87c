' Binds the shared Media Foundation decoder and encoder bases to H.264 by passing the H264 media
' type.
Imports zaldeTix.MediaFoundation

Public Class VC264Decoder
    Inherits MFDecoder
    Public Sub New(ByVal dev As VCDevice, ByVal defFrameRate As Integer)
        MyBase.New(MediaFoundation.MFMediaType.H264, dev, defFrameRate)
    End Sub

End Class

Public Class VC264Encoder
    Inherits MediaFoundation.MFEncoder

    Public Sub New(ByVal dev As VCDevice)
        MyBase.New(MediaFoundation.MFMediaType.H264, dev)
    End Sub
End Class
