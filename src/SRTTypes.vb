Imports System.Net
Imports System.Runtime.InteropServices

Public Enum SRTConnectionType
    Caller
    Listener
    Rendezvous
End Enum

Public Enum SRTConnectFlags
    None
    Rendezvous
End Enum

''' <summary>
''' Latency is in ms; DecodeDelay in 100 ns units is added to the timestamps a receiver raises.
''' </summary>
Public Class SRTOptions
    Public Latency As Integer
    Public Passphrase As String
    Public KeyLengthBytes As Integer
    Public StreamID As String
    Public SendBuffer As Integer
    Public ReceiveBuffer As Integer
    Public DecodeDelay As Long
End Class

''' <summary>
''' Options starts as a new SRTOptions, so it is not Nothing unless a caller sets it so.
''' </summary>
Public Class SRTConnectOptions
    Public LocalEndPoint As IPEndPoint
    Public Options As New SRTOptions
    Public Flags As SRTConnectFlags
End Class

''' <summary>
''' SRTDecoder releases the frame as soon as its FrameArrived handlers return, so a handler must
''' copy whatever it keeps of the picture.
''' </summary>
Public Class FrameArrivedEventArgs
    Inherits EventArgs
    Public ReadOnly Frame As VCFrame

    Public Sub New(ByVal f As VCFrame)
        Frame = f
    End Sub
End Class

Public Class SamplesArrivedEventArgs
    Inherits EventArgs
    Public ReadOnly Sample As VCSample

    Public Sub New(ByVal s As VCSample)
        Sample = s
    End Sub
End Class

''' <summary>
''' In SRTDecoder, Buffer is a fresh copy of one received message, and Length equals its size.
''' </summary>
Public Class DataArrivedEventArgs
    Inherits EventArgs
    Public ReadOnly Buffer As Byte()
    Public ReadOnly Length As Integer

    Public Sub New(ByVal buf() As Byte, ByVal len As Integer)
        Buffer = buf
        Length = len
    End Sub
End Class

''' <summary>
''' What SRT.CreateInstance returns: one end of a connection that either sends what is written or
''' raises what it receives.
''' </summary>
Public MustInherit Class SRTSendReceive
    Inherits SRTBase

    Protected m_DataEnabled As Boolean = False

    Public Event Connected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event FrameArrived(ByVal sender As Object, ByVal e As FrameArrivedEventArgs)
    Public Event SamplesArrived(ByVal sender As Object, ByVal e As SamplesArrivedEventArgs)
    Public Event DataArrived(ByVal sender As Object, ByVal e As DataArrivedEventArgs)

    Public Overridable Sub SetDataEnabled(ByVal enabled As Boolean)
        m_DataEnabled = enabled
    End Sub

    ''' <summary>
    ''' These are what every connection end must supply; Program reads send statistics through
    ''' GetSocket.
    ''' </summary>
    Public MustOverride Sub Write(ByVal buf() As Byte, ByVal len As Integer)
    Public MustOverride Function GetCurrentVideoCodec() As TSCodec
    Public MustOverride Function GetLastDestination() As IPEndPoint
    Public MustOverride Function GetSocket() As SRTBase

    ''' <summary>
    ''' A VB event can only be raised by its declaring class, so these Protected methods are how
    ''' derived classes raise the four events.
    ''' </summary>
    Protected Sub OnConnected()
        RaiseEvent Connected(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnFrameArrived(ByVal e As FrameArrivedEventArgs)
        RaiseEvent FrameArrived(Me, e)
    End Sub
    Protected Sub OnSamplesArrived(ByVal e As SamplesArrivedEventArgs)
        RaiseEvent SamplesArrived(Me, e)
    End Sub
    Protected Sub OnDataArrived(ByVal e As DataArrivedEventArgs)
        RaiseEvent DataArrived(Me, e)
    End Sub
End Class

''' <summary>
''' Sends what is written on a connected socket, in messages of at most SRT.PACKET_SIZE bytes.
''' </summary>
Public Class SRTSend
    Inherits SRTBase

    Private Const SRTS_CONNECTED As Integer = 5

    Public Sub New(ByVal sck As Integer)
        MyBase.New(sck)
    End Sub

    ''' <summary>
    ''' Each slice is copied to the start of _msg and sent as one message; len = 2.5 × PACKET_SIZE
    ''' gives two full messages and one of half size. A Send returning SRT_ERROR ends the call with
    ''' the rest unsent and nothing reported, and len 0 sends nothing.
    ''' </summary>
    Public Sub Write(ByVal buf() As Byte, ByVal len As Integer)
        Dim _msg(SRT.PACKET_SIZE - 1) As Byte
        Dim _pos = 0
        While _pos < len
            Dim _n = Math.Min(SRT.PACKET_SIZE, len - _pos)
            Buffer.BlockCopy(buf, _pos, _msg, 0, _n)
            If Send(_msg, _n) = SRT.SRT_ERROR Then Return
            _pos += _n
        End While
    End Sub

    Public Overrides Function IsConnected() As Boolean
        ' SRTO_STATE is read into 4 bytes of native memory, freed in Finally even when the query
        ' fails and False returns early. Only the SRTS_CONNECTED state counts as connected.
        Dim _state = Marshal.AllocHGlobal(4)
        Try
            Dim _len = 4
            If SRT.srt_getsockflag(m_Socket, SRT.SRT_SOCKOPT.SRTO_STATE, _state, _len) <> 0 Then Return False
            Return Marshal.ReadInt32(_state) = SRTS_CONNECTED
        Finally
            Marshal.FreeHGlobal(_state)
        End Try
    End Function
End Class
