' Configures a native FF instance as an AAC decoder for a fixed sample rate and channel count.
' Construction throws if either the instance or the codec setup fails.
Imports zaldeTix.MediaFoundation

Public Class VCAACDecoder
    Inherits FFAudioDecoder

    Public Sub New(ByVal sampleRate As Integer, ByVal channels As Integer)
        ' CreateInstance is Shared because it must run before the base constructor, which receives
        ' the instance.
        MyBase.New(CreateInstance(), channels, sampleRate)

        Dim _rc = calneRelCodecLibrary.FF_SetAudioCodec(m_Instance, calneRelCodecLibrary.CODEC_AAC, 0, m_SampleRate, m_Channels, 0, Nothing, 1)
        ' Any nonzero return code counts as failure and is included in the message.
        If (_rc <> 0) Then
            Throw New VCException("Error configuring decoder: " & _rc)
        End If
    End Sub

    Private Shared Function CreateInstance() As IntPtr
        Dim _instance = calneRelCodecLibrary.FF_CreateInstance()
        If (_instance = IntPtr.Zero) Then
            Throw New VCException("Error creating decoder instance.")
        End If
        Return _instance
    End Function
End Class
