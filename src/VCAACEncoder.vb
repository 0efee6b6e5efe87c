Public Class VCAACEncoder
    Inherits VCAudioEncoderBase
    Public Sub New(ByVal sampleRate As Integer, ByVal channels As Integer, ByVal bitRate As Integer, ByVal adts As Boolean)
        Throw New VCException("VCAACEncoder is not written yet.")
    End Sub
    Public Overrides Function WriteSamples(s As VCSample) As Boolean
        Return False
    End Function
    Public Overrides Function ReadSamples() As VCData
        Return Nothing
    End Function
End Class
