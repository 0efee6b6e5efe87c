' Connects out to a remote SRT endpoint in caller or rendezvous mode on a worker thread and, once
' connected, wraps the socket in a decoder when receiving or a sender when sending. The
' constructor starts ProcFunc, which either creates, configures and connects a new socket, or
' checks the existing wrapper and discards it once it reports a disconnect, leaving the field
' empty for a later run, and then sleeps a second. Decoder events are raised again as this
' object's events, and Write goes to the current sender. Other methods copy the shared fields into
' locals first, because the worker thread can replace them at any time.
Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Threading

Public Class SRTCaller
    Inherits SRTSendReceive

    ''' <summary>
    ''' Holds the active SRTDecoder or SRTSend; m_Decoder and m_Sender are typed views of the same
    ''' object and are set and cleared along with it.
    ''' </summary>
    Private WithEvents m_SendReceive As SRTBase
    Private WithEvents m_Decoder As SRTDecoder
    Private m_Sender As SRTSend
    Private WithEvents m_Thread As VCThread
    Private m_EndPoint As IPEndPoint
    Private m_ReceiverDevice As VCDevice
    Private m_Receiver As Boolean
    Private m_Options As SRTConnectOptions

    Public Sub New(ByVal ep As IPEndPoint, ByVal o As SRTConnectOptions, ByVal receiver As Boolean, Optional receiverDevice As VCDevice = Nothing)

        m_Options = o
        m_Receiver = receiver
        m_ReceiverDevice = receiverDevice
        m_EndPoint = ep
        m_Thread = New VCThread
        ' All fields are assigned before the thread starts, so ProcFunc sees a complete setup.
        m_Thread.StartThread(AddressOf ProcFunc, Nothing)
    End Sub
    Private Sub m_Thread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_Thread.ThreadException

        OnThreadException(e.Exception, "SRTConnect.Thread")
    End Sub
    Private Sub ProcFunc()

        Dim sr As SRTBase
        sr = m_SendReceive
        If sr Is Nothing Then

            Dim sck As Integer = SRT.srt_socket(SRT.AF_INET, SRT.SOCK_DGRAM, 0)
            If sck = SRT.SRT_ERROR Then

                Throw New VCException("Could not create SRT socket")
            End If

            ' Options go on the socket before the connect call, so key length, passphrase, stream
            ' ID, latency and buffer sizes are in place for the connection.
            SRT.ConfigureOptions(sck, m_Options.Options)
            Dim e As SRT.sockaddr_in = SRT.CreateSocketAddressV4(m_EndPoint)
            Dim result As Integer
            If (m_Options.Flags = SRTConnectFlags.Rendezvous) Then

                ' Rendezvous uses the configured local endpoint as well as the remote one, with
                ' the connect timeout set to 300 ms.
                Dim connection_timeout As Integer = 300
                SRT.srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_CONNTIMEO, connection_timeout, 4)
                Dim local_ep As SRT.sockaddr_in = SRT.CreateSocketAddressV4(m_Options.LocalEndPoint)
                result = SRT.srt_rendezvous(sck, local_ep, Marshal.SizeOf(local_ep), e, Marshal.SizeOf(e))
            Else

                result = SRT.srt_connect(sck, e, Marshal.SizeOf(e))
            End If
            If result = 0 Then

                ' OnConnected is raised before the wrapper exists, so during that event
                ' IsConnected still returns False.
                OnConnected()

                If m_Receiver Then

                    ' From here the socket handle lives only inside the wrapper, which is what
                    ' gets disposed later.
                    m_SendReceive = New SRTDecoder(sck, m_ReceiverDevice, m_Options.Options.DecodeDelay)
                    m_Decoder = CType(m_SendReceive, SRTDecoder)
                    ' Copies the current data-enabled state, so a setting made before the
                    ' connection also applies to the new decoder.
                    m_Decoder.DataEnabled = m_DataEnabled
                    VCLogging.WriteInfo("SRT.Caller.NewReceive")
                Else

                    m_SendReceive = New SRTSend(sck)
                    m_Sender = CType(m_SendReceive, SRTSend)
                    VCLogging.WriteInfo("SRT.Caller.NewSend")
                End If
            Else

                ' On a failed connect the socket is closed and m_SendReceive stays Nothing.
                SRT.srt_close(sck)
            End If
        Else
            If sr.IsConnected() = False Then

                ' The wrapper is disposed and all three references are cleared together, so Write
                ' and GetCurrentVideoCodec stop using it.
                m_SendReceive.Dispose()
                m_SendReceive = Nothing
                m_Decoder = Nothing
                m_Sender = Nothing
            End If
        End If
        ' Spaces out connection attempts and status checks by one second.
        Thread.Sleep(1000)
    End Sub

    Public Overrides Sub SetDataEnabled(enabled As Boolean)

        MyBase.SetDataEnabled(enabled)
        ' Local copy, because the worker thread may clear m_Decoder between the check and the
        ' call.
        Dim d As SRTDecoder = m_Decoder
        If d IsNot Nothing Then d.DataEnabled = enabled
    End Sub
    Protected Overrides Sub DisposeInternal()

        If m_Thread IsNot Nothing Then

            ' The worker is told to stop before the wrapper it manages is disposed.
            m_Thread.BeginThreadExit()
            m_Thread.Dispose()
            m_Thread = Nothing
        End If
        If m_SendReceive IsNot Nothing Then

            m_SendReceive.Dispose()
            m_Socket = 0
            m_Decoder = Nothing
            m_Sender = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Private Sub m_Decoder_FrameArrived(sender As Object, e As FrameArrivedEventArgs) Handles m_Decoder.FrameArrived

        ' Frames are passed on only once m_E is set, which happens after the first SRT startup.
        If SRTBase.m_E Then OnFrameArrived(e)
    End Sub
    Private Sub m_Decoder_SamplesArrived(sender As Object, e As SamplesArrivedEventArgs) Handles m_Decoder.SamplesArrived

        OnSamplesArrived(e)
    End Sub
    Private Sub m_SendReceive_ThreadException(ByVal sender As Object, ByVal e As VCExceptionEventArgs) Handles m_SendReceive.ThreadException
        OnThreadException(e.Exception, "SRTConnect.SocketThread")
    End Sub

    Public Overrides Sub Write(buffer() As Byte, len As Integer)

        ' While no sender is connected, the data is simply dropped.
        Dim s As SRTSend = m_Sender
        If s IsNot Nothing Then
            If SRTBase.m_E Then s.Write(buffer, len)
        End If
    End Sub
    Public Overrides Function IsConnected() As Boolean

        Dim s As SRTBase = m_SendReceive
        If s IsNot Nothing Then

            Return s.IsConnected()
        Else

            ' Stays False until a connection has produced a wrapper.
            Return False
        End If
    End Function

    Public Overrides Function GetCurrentVideoCodec() As TSCodec

        Dim d As SRTDecoder = m_Decoder
        If d IsNot Nothing Then

            Return d.CurrentVideoCodec
        Else

            ' Returned while not connected or when this caller only sends.
            Return TSCodec.None
        End If
    End Function
    Private Sub m_Decoder_DataArrived(sender As Object, e As DataArrivedEventArgs) Handles m_Decoder.DataArrived

        OnDataArrived(e)
    End Sub

    Public Overrides Function GetLastDestination() As IPEndPoint

        ' Returns the configured destination, not an address reported by the peer.
        Return m_EndPoint
    End Function
    Public Overrides Function GetSocket() As SRTBase
        Return m_SendReceive
    End Function

End Class
