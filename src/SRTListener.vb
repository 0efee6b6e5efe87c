' Listens on a bound SRT socket and accepts peers on a background thread, acting as a receiver or
' a sender depending on a constructor flag. In receiver mode each accepted socket replaces the
' current SRTDecoder, and that decoder's frame, sample, data and thread-exception events are
' forwarded to the base class. In sender mode each accepted socket is wrapped in an SRTSend and
' added to the sender array, and Write copies outgoing data to every sender. The constructor
' creates, binds and listens on the socket before it starts the accept thread, and DisposeInternal
' closes the socket before it releases the thread, decoder and senders.
Imports System.Runtime.InteropServices
Imports System.Threading
Public Class SRTListener
  Inherits SRTSendReceive
  Private m_Receiver As Boolean = False
  Private m_ReceiverDevice As VCDevice = Nothing
  Private WithEvents m_Decoder As SRTDecoder = Nothing
  Private m_Senders() As SRTSend = {}
  Private WithEvents m_ListenThread As VCThread
  Private m_LastDestination As Net.IPEndPoint
  Private m_SRTOptions As SRTOptions
  ''' <summary>
  ''' Throws VCException if the socket cannot be created, bound or put into listening, and disposes
  ''' the object first on a bind or listen failure. The options are kept so every later decoder gets
  ''' their DecodeDelay.
  ''' </summary>
  Public Sub New(ByVal src As Net.IPEndPoint, o As SRTOptions, ByVal receiver As Boolean, Optional receiverDevice As VCDevice = Nothing)
    m_Receiver = receiver
    m_ReceiverDevice = receiverDevice
    m_SRTOptions = o
    m_Socket = SRT.srt_socket(SRT.AF_INET, SRT.SOCK_DGRAM, 0)

    If m_Socket = SRT.SRT_ERROR Then Throw New VCException("Error creating SRT socket.")

    SRT.ConfigureOptions(m_Socket, o)
    Dim su = SRT.CreateSocketAddressV4(src)
    If SRT.srt_bind(m_Socket, su, Marshal.SizeOf(su)) <> 0 Then Dispose() : Throw New VCException("Error binding to SRT socket.")
    ' The second argument is the backlog: up to 5 connections may wait to be accepted.
    If SRT.srt_listen(m_Socket, 5) <> 0 Then Dispose() : Throw New VCException("Error listening on SRT socket.")

    m_ListenThread = New VCThread
    m_ListenThread.StartThread(AddressOf ProcFunc, Nothing)
    VCLogging.WriteInfo("SRT.Listener.New: " + src.ToString)
  End Sub
  ''' <summary>
  ''' Every sender gets the same buffer and length. In receiver mode, or before any peer connects,
  ''' the array is empty and nothing is sent.
  ''' </summary>
  Public Overrides Sub Write(buf() As Byte, len As Integer)
    For Each v In m_Senders
      If SRTBase.m_E Then v.Write(buf, len)
    Next
  End Sub
  ''' <summary>
  ''' The flag is stored in the base class and pushed to the current decoder, and ProcFunc copies
  ''' the stored flag to any decoder it creates later.
  ''' </summary>
  Public Overrides Sub SetDataEnabled(enabled As Boolean)
    MyBase.SetDataEnabled(enabled)
    If m_Decoder IsNot Nothing Then m_Decoder.DataEnabled = enabled
  End Sub
  ''' <summary>
  ''' In receiver mode only the decoder counts, while in sender mode one connected sender is enough.
  ''' </summary>
  Public Overrides Function IsConnected() As Boolean
    If m_Receiver Then
      If m_Decoder IsNot Nothing AndAlso m_Decoder.IsConnected Then Return True
      Return False
    End If
    For Each v In m_Senders
      If v.IsConnected Then Return True
    Next
    Return False
  End Function
  ''' <summary>
  ''' Each call accepts at most one peer and then sleeps for one second. On a failed accept it
  ''' returns at once if the thread has exited, and otherwise it still waits the second.
  ''' </summary>
  Protected Sub ProcFunc()
    Dim sa As SRT.sockaddr_in
    Dim newsocket As Integer = SRT.srt_accept(m_Socket, sa, Marshal.SizeOf(sa))
    If newsocket <> SRT.SRT_ERROR Then
      m_LastDestination = SRT.CreateEndPointV4(sa)

      If m_Receiver Then
        ' The new decoder is installed and given the data flag before the old one is disposed.
        ' Assigning a WithEvents field moves the event handlers to the new instance.
        Dim old As SRTDecoder = m_Decoder
        m_Decoder = New SRTDecoder(newsocket, m_ReceiverDevice, m_SRTOptions.DecodeDelay)
        m_Decoder.DataEnabled = m_DataEnabled
        If old IsNot Nothing Then old.Dispose() : old = Nothing
        VCLogging.WriteInfo("SRT.Listener.NewReceive")

        Dim streamid = SRT.GetStreamID(newsocket)
        If Not String.IsNullOrEmpty(streamid) Then VCLogging.WriteInfo("SRT.Listener.StreamID: " + streamid)
      Else
        ' Builds a new array rather than changing m_Senders in place, so Write and GetSocket,
        ' which may be iterating the old array on another thread, always see a complete array.
        ' Senders whose peers have gone are disposed and left out.
        Dim l As New List(Of SRTSend)
        For Each v In m_Senders
          If v.IsConnected Then l.Add(v) Else v.Dispose()
        Next
        l.Add(New SRTSend(newsocket))
        m_Senders = l.ToArray
        VCLogging.WriteInfo("SRT.Listener.NewSend")
      End If

      OnConnected()
    Else
      If m_ListenThread.IsThreadExited Then Return
    End If
    Thread.Sleep(1000)
  End Sub
  Protected Overrides Sub DisposeInternal()
    ' After the senders are disposed, m_Senders becomes an empty array, so later calls to Write or
    ' GetSocket iterate nothing.
    CloseSocket()
    If m_ListenThread IsNot Nothing Then m_ListenThread.Dispose() : m_ListenThread = Nothing
    If m_Decoder IsNot Nothing Then m_Decoder.Dispose() : m_Decoder = Nothing
    If m_Senders IsNot Nothing Then
      For Each v In m_Senders
        If v IsNot Nothing Then v.Dispose()
      Next
      m_Senders = {}
    End If
    MyBase.DisposeInternal()
  End Sub
  Private Sub m_ListenThread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_ListenThread.ThreadException
    OnThreadException(e.Exception, "SRTListener.Thread")
  End Sub
  Private Sub m_Decoder_FrameArrived(sender As Object, e As FrameArrivedEventArgs) Handles m_Decoder.FrameArrived
    ' Frames pass only while SRTBase.m_E is set, whereas samples and data are always forwarded.
    If SRTBase.m_E Then OnFrameArrived(e)
  End Sub
  Private Sub m_Decoder_SamplesArrived(sender As Object, e As SamplesArrivedEventArgs) Handles m_Decoder.SamplesArrived
    OnSamplesArrived(e)
  End Sub
  Private Sub m_Decoder_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_Decoder.ThreadException
    OnThreadException(e.Exception, "SRTListener.DecodeThread")
  End Sub
  Public Overrides Function GetCurrentVideoCodec() As TSCodec
    If m_Decoder IsNot Nothing Then
      Return m_Decoder.CurrentVideoCodec
    End If
    Return TSCodec.None
  End Function
  Private Sub m_Decoder_DataArrived(sender As Object, e As DataArrivedEventArgs) Handles m_Decoder.DataArrived
    OnDataArrived(e)
  End Sub
  Public Overrides Function GetLastDestination() As System.Net.IPEndPoint
    Return m_LastDestination
  End Function
  Public Overrides Function GetSocket() As SRTBase
    ' Copies the field once so that a concurrent replacement cannot change the array during the
    ' loop. The first connected sender wins, otherwise the first sender is returned, the decoder
    ' only when there are no senders, and otherwise Nothing.
    Dim l = m_Senders
    If l IsNot Nothing AndAlso l.Length > 0 Then
      For Each v In l
        If v.IsConnected Then Return v
      Next
      Return l(0)
    End If
    If m_Decoder IsNot Nothing Then Return m_Decoder
    Return Nothing
  End Function
End Class
