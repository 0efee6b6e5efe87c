Public Class SRTDecoder
    Inherits SRTBase
    Public Event FrameArrived(ByVal sender As Object, ByVal e As FrameArrivedEventArgs)
    Public Event SamplesArrived(ByVal sender As Object, ByVal e As SamplesArrivedEventArgs)
    Public Event DataArrived(ByVal sender As Object, ByVal e As DataArrivedEventArgs)
    Public DataEnabled As Boolean
    Public CurrentVideoCodec As TSCodec
    Public Sub New(ByVal sck As Integer, ByVal dev As VCDevice, ByVal decodeDelay As Long)
        MyBase.New(sck)
        Throw New VCException("SRTDecoder is not written yet.")
    End Sub
    Public Overrides Function IsConnected() As Boolean
        Return False
    End Function
End Class
