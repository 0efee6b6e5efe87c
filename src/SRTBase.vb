''' <summary>
''' Base for SRT socket wrappers: each instance calls srt_startup when built and srt_cleanup when
''' disposed, so library start and cleanup pair up per object. It holds one socket handle, with zero
''' meaning none, and CloseSocket zeroes it after closing so disposal closes it at most once. Send
''' and Receive hand the call straight to srt_send and srt_recv and return their result. The shared
''' m_E flag turns true on the first startup and then stays true. GetStatistics turns its flags into
''' 0 or 1 and returns whatever srt_bistats fills in.
''' </summary>
Public MustInherit Class SRTBase
    Inherits VCBase

    Protected m_Socket As Integer

    Public MustOverride Function IsConnected() As Boolean

    Protected Shared m_E As Boolean = False
    Private Shared m_Init As Boolean = False

    Private Sub Startup()
        SRT.srt_startup()
        If Not m_Init Then m_Init = True : m_E = True
    End Sub
    Private Sub Shutdown()

        SRT.srt_cleanup()
    End Sub
    Public Sub New()

        Startup()
    End Sub
    Public Sub New(ByVal sck As Integer)

        Startup()
        m_Socket = sck
    End Sub

    Protected Function Send(ByVal buf() As Byte, ByVal len As Integer) As Integer
        Return SRT.srt_send(m_Socket, buf, len)

    End Function
    Protected Function Receive(ByVal buf As Byte(), ByVal len As Integer) As Integer
        Return SRT.srt_recv(m_Socket, buf, len)
    End Function
    Protected Function Receive(ByVal buf As IntPtr, ByVal len As Integer) As Integer
        Return SRT.srt_recv(m_Socket, buf, len)
    End Function

    Protected Sub CloseSocket()

        If (m_Socket <> 0) Then

            SRT.srt_close(m_Socket)
            m_Socket = 0
        End If
    End Sub
    Protected Overrides Sub DisposeInternal()

        CloseSocket()
        Shutdown()
        MyBase.DisposeInternal()
    End Sub
    Public Function GetStatistics(ByVal clear As Boolean, ByVal instantaneous As Boolean) As SRT.SRT_TRACEBSTATS

        Dim ret As New SRT.SRT_TRACEBSTATS

        Dim clear_i As Integer = 0
        If clear Then clear_i = 1
        Dim instantaneous_i As Integer = 0
        If instantaneous Then instantaneous_i = 1

        SRT.srt_bistats(m_Socket, ret, clear_i, instantaneous_i)

        Return ret
    End Function
End Class
