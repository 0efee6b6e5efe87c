Imports System.Net
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' P/Invoke declarations for srt.dll, plus helpers for socket options, address conversion and
''' creating connections.
''' </summary>
Public Class SRT

    ''' <summary>
    ''' Found by the normal DLL search at the first call. If it is missing, DllNotFoundException is
    ''' thrown by the first SRT call, not when this class loads.
    ''' </summary>
    Public Const DLL_PATH As String = "srt.dll"

    ''' <summary>
    ''' Uses syslog severity numbers, where a lower value is more severe. srt_setloglevel receives
    ''' it as a plain integer.
    ''' </summary>
    Public Enum SRT_LOGLEVEL

        EMERG = 0
        ALERT = 1
        CRIT = 2
        ERR = 3
        WARNING = 4
        NOTICE = 5
        INFO = 6
        DEBUG = 7
    End Enum

    ''' <summary>
    ''' file, area and message arrive as pointers to native C strings and must be converted before
    ''' use.
    ''' </summary>
    Public Delegate Sub SRT_LOG_HANDLER_FN(ByVal opaque As IntPtr, ByVal level As Integer, ByVal file As IntPtr, ByVal line As Integer, ByVal area As IntPtr, ByVal message As IntPtr)

    ''' <summary>
    ''' Members are native option ids. Unnumbered members continue from the one before, so inserting
    ''' or removing a member shifts every id after it up to the next explicit value. For example,
    ''' SRTO_CONNTIMEO resolves to 36.
    ''' </summary>
    Public Enum SRT_SOCKOPT

        SRTO_MSS                       ' the Maximum Transfer Unit
        SRTO_SNDSYN                    ' if sending is blocking
        SRTO_RCVSYN                    ' if receiving is blocking
        SRTO_ISN                       ' Initial Sequence Number (valid only after srt_connect or srt_accept-ed sockets)
        SRTO_FC                        ' Flight flag size (window size)
        SRTO_SNDBUF                    ' maximum buffer in sending queue
        SRTO_RCVBUF                    ' UDT receiving buffer size
        SRTO_LINGER                    ' waiting for unsent data when closing
        SRTO_UDP_SNDBUF                ' UDP sending buffer size
        SRTO_UDP_RCVBUF                ' UDP receiving buffer size
        ''' <summary>
        ''' Ids 10 and 11 are skipped. The explicit value keeps the following ids aligned.
        ''' </summary>
        SRTO_RENDEZVOUS = 12           ' rendezvous connection mode
        SRTO_SNDTIMEO                  ' send() timeout
        SRTO_RCVTIMEO                  ' recv() timeout
        SRTO_REUSEADDR                 ' reuse an existing port or create a new one
        SRTO_MAXBW                     ' maximum bandwidth (bytes per second) that the connection can use
        SRTO_STATE                     ' current socket state, see UDTSTATUS, read only
        SRTO_EVENT                     ' current available events associated with the socket
        SRTO_SNDDATA                   ' size of data in the sending buffer
        SRTO_RCVDATA                   ' size of data available for recv
        SRTO_SENDER                    ' Sender mode (independent of conn mode), for encryption, tsbpd handshake.
        SRTO_TSBPDMODE                 ' Enable/Disable TsbPd. Enable -> Tx set origin timestamp, Rx deliver packet at origin time + delay
        SRTO_LATENCY                   ' TsbPd delay == SRTO_RCVLATENCY (prefer SRTO_RCVLATENCY)
        ''' <summary>
        ''' By implicit numbering SRTO_LATENCY is also 23, so both names send the same option.
        ''' </summary>
        SRTO_TSBPDDELAY = 23           ' Old name for SRTO_LATENCY
        SRTO_INPUTBW                   ' Estimated input stream rate.
        SRTO_OHEADBW                   ' MaxBW ceiling based on % over input stream rate. Applies when UDT_MAXBW=0 (auto).
        SRTO_PASSPHRASE                ' Password for the encrypted transmission.
        SRTO_PBKEYLEN                  ' Crypto key len in bytes {16,24,32} Default: 16 (128-bit)
        SRTO_KMSTATE                   ' Key Material exchange status (UDT_SRTKmState)
        SRTO_IPTTL                     ' IP time-to-live.
        SRTO_IPTOS                     ' IP Type of Service.
        SRTO_TLPKTDROP                 ' Enable receiver pkt drop
        SRTO_SNDDROPDELAY              ' Extra delay when dropping packets on sender
        SRTO_NAKREPORT                 ' Enable receiver to send periodic NAK reports
        SRTO_VERSION                   ' Local SRT Version
        SRTO_PEERVERSION               ' Peer SRT Version (from SRT Handshake)
        SRTO_CONNTIMEO                 ' Connect timeout in msec. Caller default: 3000, rendezvous (x 10)

        ''' <summary>
        ''' Ids 37 and 39 are skipped. The explicit 38 and 40 pin the following members.
        ''' </summary>
        _DEPRECATED_SRTO_SNDPBKEYLEN = 38 ' ->SRTO_PBKEYLEN (so that the code doesn't break)

        SRTO_SNDKMSTATE = 40          ' (GET) the state of the send key material
        SRTO_RCVKMSTATE               ' (GET) the state of the receive key material
        SRTO_LOSSMAXTTL               ' Maximum possible packet reorder tolerance
        SRTO_RCVLATENCY               ' TsbPd receiver delay (mSec) to absorb bursts
        SRTO_PEERLATENCY              ' Minimum value of the TsbPd receiver delay (mSec) for the opposite side (peer)
        SRTO_MINVERSION               ' Minimum SRT version needed for the peer (peers with less version will get connection reject)
        SRTO_STREAMID                 ' A string set to a socket and passed to the listener's accepted socket
        SRTO_CONGESTION               ' Congestion controller type selection
        SRTO_MESSAGEAPI               ' In File mode, use message API (portions of data with boundaries)
        SRTO_PAYLOADSIZE              ' Maximum payload size sent in one UDP packet (0 if unlimited)
        SRTO_TRANSTYPE                ' Transmission type (set of options required for given transmission type)
        SRTO_KMREFRESHRATE            ' After sending how many packets the encryption key should be flipped to the new key
        SRTO_KMPREANNOUNCE            ' How many packets before key flip the new key is annnounced and after key flip the old one decommissioned
        SRTO_STRICTENC                ' Connection to be rejected or quickly broken when one side encryption set or bad password
        SRTO_IPV6ONLY                 ' IPV6_V6ONLY mode
    End Enum

    ''' <summary>
    ''' The Windows socket header values for IPv4 and datagram sockets.
    ''' </summary>
    Public Const AF_INET As Integer = 2
    Public Const SOCK_DGRAM As Integer = 2
    ''' <summary>
    ''' 1316 = 7 × 188, seven MPEG transport stream packets per SRT payload.
    ''' </summary>
    Public Const PACKET_SIZE As Integer = 1316
    ''' <summary>
    ''' The MPEG-TS PTS clock runs at 90 kHz.
    ''' </summary>
    Public Const TS_TIME_BASE As Integer = 90000
    ''' <summary>
    ''' 2^33 − 1, the largest 33-bit PTS. At 90 kHz it wraps after 8589934592 / 90000 ≈ 95444 s,
    ''' about 26.5 hours.
    ''' </summary>
    Public Const TS_PTS_MAX_VALUE As Long = 8589934591
    ''' <summary>
    ''' 10,000,000 per second, the 100 ns unit of .NET ticks.
    ''' </summary>
    Public Const NS_TIME_BASE As Integer = 10000000
    Public Const SRT_ERROR As Integer = -1

    ''' <summary>
    ''' Byte-packed, mirroring the native 16-byte layout: 2 + 2 + 4 + 4 + 4. Marshal.SizeOf
    ''' therefore gives 16 as the name length.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure sockaddr_in

        Public sin_family As Short
        ''' <summary>
        ''' Holds the port in network byte order, set through ConvertPort.
        ''' </summary>
        Public sin_port As UShort
        Public sin_addr As in_addr
        ''' <summary>
        ''' These two fields fill the 8 trailing padding bytes and stay 0.
        ''' </summary>
        Public sin_zero0123 As Integer
        Public sin_zero4567 As Integer
    End Structure
    ''' <summary>
    ''' The four octets in address order. s_b1 is the first octet, so no byte swap is needed.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, Pack:=1)>
    Public Structure in_addr

        Public s_b1 As Byte
        Public s_b2 As Byte
        Public s_b3 As Byte
        Public s_b4 As Byte
    End Structure

    <DllImport(DLL_PATH)> Public Shared Function srt_startup() As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_cleanup() As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_socket(ByVal af As Integer, ByVal typ As Integer, ByVal prot As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_bind(ByVal socket As Integer, ByRef sockaddr As sockaddr_in, ByVal namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_close(ByVal sock As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_listen(ByVal sock As Integer, ByVal backlog As Integer) As Integer
    End Function

    ''' <summary>
    ''' namelen is passed in as the buffer size and comes back as the size actually written.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Shared Function srt_accept(ByVal sock As Integer, ByRef sockaddr As sockaddr_in, ByRef namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_connect(ByVal sock As Integer, ByRef sockaddr As sockaddr_in, ByVal namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_rendezvous(ByVal sock As Integer, ByRef local_name As sockaddr_in, ByVal local_namelen As Integer, ByRef remote_name As sockaddr_in, ByVal remote_namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Overloads Shared Function srt_send(ByVal sock As Integer, ByVal buf As IntPtr, ByVal bufLen As Integer) As Integer
    End Function
    <DllImport(DLL_PATH)> Public Overloads Shared Function srt_send(ByVal sock As Integer, <MarshalAs(UnmanagedType.LPArray)> ByVal buf As Byte(), ByVal bufLen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Overloads Shared Function srt_recv(ByVal sock As Integer, ByVal buf As IntPtr, ByVal bufLen As Integer) As Integer
    End Function
    ''' <summary>
    ''' Out copies what the native side wrote back into the managed array. The return value is the
    ''' byte count, or SRT_ERROR.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Overloads Shared Function srt_recv(ByVal sock As Integer, <Out()> <MarshalAs(UnmanagedType.LPArray)> buf As Byte(), ByVal bufLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' The ByRef Integer overload is for 4-byte numeric options. The IntPtr overload is for strings
    ''' with an explicit byte length.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Overloads Shared Function srt_setsockflag(ByVal socket As Integer, ByVal optName As SRT_SOCKOPT, ByRef optval As Integer, ByVal optLen As Integer) As Integer
    End Function
    <DllImport(DLL_PATH)> Public Overloads Shared Function srt_setsockflag(ByVal socket As Integer, ByVal optName As SRT_SOCKOPT, ByVal optval As IntPtr, ByVal optLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' optLen is passed in as the buffer size and comes back as the number of bytes written.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Shared Function srt_getsockflag(ByVal socket As Integer, ByVal optName As SRT_SOCKOPT, ByVal optval As IntPtr, ByRef optLen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)> Public Shared Function srt_getlasterror_str() As IntPtr
    End Function

    <DllImport(DLL_PATH)> Public Shared Sub srt_setloglevel(ByVal ll As Integer)
    End Sub
    <DllImport(DLL_PATH)> Public Shared Sub srt_setloghandler(ByVal opaque As IntPtr, ByVal handler As IntPtr)

    End Sub

    ''' <summary>
    ''' Fills perf in place. It only works while SRT_TRACEBSTATS matches the native statistics
    ''' struct field by field.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Shared Function srt_bistats(ByVal socket As Integer, ByRef perf As SRT_TRACEBSTATS, ByVal clear As Integer, ByVal instantaneous As Integer) As Integer
    End Function

    ''' <summary>
    ''' Default sequential layout. Field order and types must match the native struct exactly, with
    ''' Long for 64-bit and Integer for 32-bit. Adding, removing or retyping a field shifts every
    ''' later one.
    ''' </summary>
    Public Structure SRT_TRACEBSTATS

        Public msTimestamp As Long                            '< time since the UDT entity is started, in milliseconds
        Public pktSentTotal As Long                           '< total number of sent data packets, including retransmissions
        Public pktRecvTotal As Long                           '< total number of received packets
        Public pktSendLossTotal As Integer                    '< total number of lost packets (sender side)
        Public pktRcvLossTotal As Integer                     '< total number of lost packets (receiver side)
        Public pktRetransTotal As Integer                     '< total number of retransmitted packets
        Public pktSentACKTotal As Integer                     '< total number of sent ACK packets
        Public pktRecvACKTotal As Integer                     '< total number of received ACK packets
        Public pktSentNAKTotal As Integer                     '< total number of sent NAK packets
        Public pktRecvNAKTotal As Integer                     '< total number of received NAK packets
        Public usSndDurationTotal As Long                     '< total time duration when UDT is sending data (idle time exclusive)
        Public pktSndDropTotal As Integer                     '< number of too-late-to-send dropped packets
        Public pktRcvDropTotal As Integer                     '< number of too-late-to play missing packets
        Public pktRcvUndecryptTotal As Integer                '< number of undecrypted packets
        Public byteSentTotal As ULong                         '< total number of sent data bytes, including retransmissions
        Public byteRecvTotal As ULong                         '< total number of received bytes
        Public byteRcvLossTotal As ULong                      '< total number of lost bytes

        Public byteRetransTotal As ULong                      '< total number of retransmitted bytes
        Public byteSndDropTotal As ULong                      '< number of too-late-to-send dropped bytes
        Public byteRcvDropTotal As ULong                      '< number of too-late-to play missing bytes (estimate based on average packet size)
        Public byteRcvUndecryptTotal As ULong                 '< number of undecrypted bytes

        Public pktSent As Long                        '< number of sent data packets, including retransmissions
        Public pktRecv As Long                        '< number of received packets
        Public pktSndLoss As Integer                  '< number of lost packets (sender side)
        Public pktRcvLoss As Integer                  '< number of lost packets (receiver side)
        Public pktRetrans As Integer                  '< number of retransmitted packets
        Public pktRcvRetrans As Integer               '< number of retransmitted packets received
        Public pktSentACK As Integer                  '< number of sent ACK packets
        Public pktRecvACK As Integer                  '< number of received ACK packets
        Public pktSentNak As Integer                  '< number of sent NAK packets
        Public pktRecvNAK As Integer                  '< number of received NAK packets
        Public mbpsSendRate As Double                 '< sending rate in Mb/s
        Public mbpsRecvRate As Double                 '< receiving rate in Mb/s
        Public usSndDuration As Long                  '< busy sending time (i.e., idle time exclusive)
        Public pktReorderDistance As Integer          '< size of order discrepancy in received sequences
        Public pktRcvAvgBelatedTime As Double         '< average time of packet delay for belated packets (packets with sequence past the ACK)
        Public pktRcvBelated As Long                  '< number of received AND IGNORED packets due to having come too late
        Public pktSndDrop As Integer                  '< number of too-late-to-send dropped packets
        Public pktRcvDrop As Integer                  '< number of too-late-to play missing packets
        Public pktRcvUndecrypt As Integer             '< number of undecrypted packets
        Public byteSent As ULong                              '< number of sent data bytes, including retransmissions
        Public byteRecv As ULong                              '< number of received bytes
        Public byteRcvLoss As ULong                           '< number of lost bytes
        Public byteRetrans As ULong                           '< number of retransmitted bytes
        Public byteSndDrop As ULong                           '< number of too-late-to-send dropped bytes
        Public byteRcvDrop As ULong                           '< number of too-late-to play missing bytes (estimate based on average packet size)
        Public byteRcvUndecrypt As ULong                      '< number of undecrypted bytes
        Public usPktSndPeriod As Double               '< packet sending period, in microseconds
        Public pktFlowWindow As Integer               '< flow window size, in number of packets
        Public pktCongestionWindow As Integer         '< congestion window size, in number of packets
        Public pktFlightSize As Integer               '< number of packets on flight
        Public msRTT As Double                        '< RTT, in milliseconds
        Public mbpsBandwidth As Double                '< estimated bandwidth, in Mb/s
        Public byteAvailSndBuf As Integer             '< available UDT sender buffer size
        Public byteAvailRcvBuf As Integer             '< available UDT receiver buffer size
        Public mbpsMaxBW As Double                    '< Transmit Bandwidth ceiling (Mbps)
        Public byteMSS As Integer                     '< MTU

        Public pktSndBuf As Integer                   '< UnACKed packets in UDT sender
        Public bytesSndBuf As Integer                         '< UnACKed bytes in UDT sender
        Public msSndBuf As Integer                    '< UnACKed timespan (msec) of UDT sender
        Public msSndTsbPdDelay As Integer             '< Timestamp-based Packet Delivery Delay

        Public pktRcvBuf As Integer                   '< Undelivered packets in UDT receiver
        Public byteRcvBuf As Integer                  '< Undelivered bytes of UDT receiver
        Public msRcvBuf As Integer                    '< Undelivered timespan (msec) of UDT receiver
        Public msRcvTsbPdDelay As Integer             '< Timestamp-based Packet Delivery Delay

        Public pktSndFilterExtraTool As Integer           '< number of control packets supplied by packet filter
        Public pktRcvFilterExtraTotal As Integer          '< number of control packets received and not supplied back
        Public pktRcvFilterSupplyTotal As Integer         '< number of packets that the filter supplied extra (e.g. FEC rebuilt)
        Public pktRcvFilterLossTotal As Integer           '< number of packet losses not coverable by filter

        Public pktSndFilterExtra As Integer           '< number of control packets supplied by packet filter
        Public pktRcvFilterExtra As Integer           '< number of control packets received and not supplied back
        Public pktRcvFilterSupply As Integer          '< number of packets that the filter supplied extra (e.g. FEC rebuilt)
        Public pktRcvFilterLoss As Integer            '< number of packet losses not coverable by filter

        Public pktReorderTolerance As Integer             '< packet reorder tolerance value
        Public pktSentUniqueTotal As Long                 '< total number of sent data packets, including retransmissions
        Public pktRecvUniqueTotal As Long                 '< total number of received packets
        Public byteSentUniqueTotal As ULong               '< total number of sent data bytes, including retransmissions

        Public byteRecvUniqueTotal As ULong               '< total number of received bytes
        Public pktSentUnique As Long                      '< number of sent data packets, including retransmissions
        Public pktRecvUnique As Long                      '< number of received packets
        Public byteSentUnique As ULong                    '< number of sent data bytes, including retransmissions
        Public byteRecvUnique As ULong                        '< number of received bytes
    End Structure

    ''' <summary>
    ''' Swaps the two bytes, so the same call converts host order to network order and back. On a
    ''' little-endian host, 9000 (0x2328) becomes 10275 (0x2823).
    ''' </summary>
    Public Shared Function ConvertPort(ByVal port As UShort) As UShort

        Dim t As Byte() = BitConverter.GetBytes(port)
        Array.Reverse(t)
        Return BitConverter.ToUInt16(t, 0)
    End Function

    ''' <summary>
    ''' A listener binds to src. Caller and rendezvous connect to dst, and rendezvous also binds to
    ''' src. Any other type throws.
    ''' </summary>
    Public Shared Function CreateInstance(ByVal type As SRTConnectionType, ByVal src As IPEndPoint, ByVal dst As IPEndPoint,
                                          ByVal latencyMs As Integer, ByVal passphrase As String, ByVal keyLengthBytes As Integer, ByVal streamID As String,
                                          ByVal receiver As Boolean, ByVal decodeDelay As Long, Optional ByVal receiverDevice As VCDevice = Nothing) As SRTSendReceive

        Dim options As New SRTConnectOptions
        options.LocalEndPoint = src
        options.Options.Latency = latencyMs
        options.Options.Passphrase = passphrase
        options.Options.DecodeDelay = decodeDelay
        options.Options.KeyLengthBytes = keyLengthBytes
        options.Options.StreamID = streamID

        Select Case type

            Case SRTConnectionType.Caller

                Return New SRTCaller(dst, options, receiver, receiverDevice)

            Case SRTConnectionType.Listener

                Return New SRTListener(src, options.Options, receiver, receiverDevice)

            Case SRTConnectionType.Rendezvous

                options.Flags = SRTConnectFlags.Rendezvous
                Return New SRTCaller(dst, options, receiver, receiverDevice)
            Case Else
                Throw New VCException("SRT Output Type not supported")
        End Select
    End Function
    ''' <summary>
    ''' ip must be IPv4. An IPv6 address gives 16 bytes, of which only the first four are used.
    ''' Nothing throws ip raises NullReferenceException.
    ''' </summary>
    Public Shared Function CreateSocketAddressV4(ByVal ip As IPEndPoint) As sockaddr_in

        Dim e As New sockaddr_in
        e.sin_family = AF_INET
        e.sin_port = ConvertPort(CUShort(ip.Port))
        Dim b As Byte() = ip.Address.GetAddressBytes()
        e.sin_addr.s_b4 = b(3)
        e.sin_addr.s_b3 = b(2)
        e.sin_addr.s_b2 = b(1)
        e.sin_addr.s_b1 = b(0)
        Return e
    End Function
    Public Shared Function CreateEndPointV4(ByVal src As sockaddr_in) As IPEndPoint

        ' Rebuilds the dotted address from the octets in order, and swaps the port back to host
        ' order.
        Dim ip As String = src.sin_addr.s_b1 & "." & src.sin_addr.s_b2 & "." & src.sin_addr.s_b3 & "." & src.sin_addr.s_b4
        Dim port As Integer = ConvertPort(src.sin_port)
        Return New IPEndPoint(IPAddress.Parse(ip), port)
    End Function
    ''' <summary>
    ''' The caller must keep d referenced for as long as it is registered.
    ''' GetFunctionPointerForDelegate does not keep the delegate alive. Passing Nothing removes the
    ''' handler.
    ''' </summary>
    Public Shared Sub SetDebugLogging(ByVal loglevel As SRT_LOGLEVEL, ByVal d As SRT_LOG_HANDLER_FN)

        srt_setloglevel(loglevel)

        If d IsNot Nothing Then

            Dim l As IntPtr = Marshal.GetFunctionPointerForDelegate(d)
            srt_setloghandler(IntPtr.Zero, l)
        Else

            srt_setloghandler(IntPtr.Zero, IntPtr.Zero)
        End If
    End Sub
    ''' <summary>
    ''' Must run before connect, rendezvous or listen. It throws VCException at the first option the
    ''' library rejects, and options set before that one stay set.
    ''' </summary>
    Public Shared Sub ConfigureOptions(ByVal sck As Integer, ByVal o As SRTOptions)

        If Not String.IsNullOrEmpty(o.Passphrase) Then

            ' Defaults to 32 bytes when KeyLengthBytes is 0 or negative. The enum note lists 16,
            ' 24 and 32 as the accepted lengths.
            Dim keyLength As Integer = 32
            If o.KeyLengthBytes > 0 Then keyLength = o.KeyLengthBytes
            Dim r As Integer = srt_setsockflag(sck, SRT_SOCKOPT.SRTO_PBKEYLEN, keyLength, 4)
            If r <> 0 Then Throw New VCException("Could not set SRT Key Length")

            Dim u As IntPtr = Marshal.StringToHGlobalAnsi(o.Passphrase)
            ' The length passed is the character count, which equals the ANSI byte count for
            ' single-byte characters. The library rejects passphrase lengths outside 10–79.
            Dim err As Integer = srt_setsockflag(sck, SRT_SOCKOPT.SRTO_PASSPHRASE, u, o.Passphrase.Length)
            ' Freed before the error check, so the memory is released on both paths.
            Marshal.FreeHGlobal(u)
            If err <> 0 Then Throw New VCException("Could not set SRT PassPhrase")
            ' Logs only the key length and the passphrase length.
            VCLogging.WriteInfo("SRT.EncryptionSet: " & keyLength & "," & o.Passphrase.Length)
        End If

        If Not String.IsNullOrEmpty(o.StreamID) Then SetStreamID(sck, o.StreamID)

        ' A latency of zero or less leaves the library default.
        If o.Latency > 0 Then

            Dim err As Integer = srt_setsockflag(sck, SRT_SOCKOPT.SRTO_LATENCY, o.Latency, 4)
            If err <> 0 Then Throw New VCException("Could not set SRT Latency")
        End If
        ' Converts latency in ms to whole seconds using CInt rounding, with a minimum of 1. For
        ' example, 2500 ms gives 2 s and a default buffer of 2 × 5390336 = 10,780,672 bytes. 120
        ' ms rounds to 0, which is raised to 1.
        Dim seconds As Integer = CInt(o.Latency / 1000)
        If seconds <= 0 Then seconds = 1
        If o.SendBuffer = 0 Then o.SendBuffer = 5390336 * seconds
        If o.ReceiveBuffer = 0 Then o.ReceiveBuffer = 5390336 * seconds

        ' A negative buffer size leaves the library default.
        If o.SendBuffer > 0 Then

            Dim err As Integer = srt_setsockflag(sck, SRT_SOCKOPT.SRTO_SNDBUF, o.SendBuffer, 4)
            If err <> 0 Then Throw New VCException("Could not set SRT Send Buffer")
        End If
        If o.ReceiveBuffer > 0 Then

            Dim err As Integer = srt_setsockflag(sck, SRT_SOCKOPT.SRTO_RCVBUF, o.ReceiveBuffer, 4)
            If err <> 0 Then Throw New VCException("Could not set SRT Receive Buffer")
        End If
    End Sub

    ''' <summary>
    ''' Reads into a 64 KiB scratch buffer. bufferSize comes back as the byte count actually
    ''' returned, and only those bytes are decoded. An empty stream ID returns Nothing.
    ''' </summary>
    Public Shared Function GetStreamID(ByVal sck As Integer) As String

        Dim bufferSize As Integer = 65536
        Dim buffer As IntPtr = Marshal.AllocHGlobal(bufferSize)
        Try

            Dim r As Integer = srt_getsockflag(sck, SRT_SOCKOPT.SRTO_STREAMID, buffer, bufferSize)
            If r = 0 AndAlso bufferSize > 0 Then

                Dim data(bufferSize - 1) As Byte
                Marshal.Copy(buffer, data, 0, data.Length)
                Return Encoding.UTF8.GetString(data)
            End If
        Finally

            ' Runs on every path, including a decode exception.
            Marshal.FreeHGlobal(buffer)
        End Try
        Return Nothing
    End Function
    Public Shared Sub SetStreamID(ByVal sck As Integer, ByVal streamID As String)

        ' Sent as UTF-8 bytes without a terminator, with the length counted in bytes. The library
        ' rejects stream IDs longer than 512 bytes, which raises the exception below.
        Dim data() As Byte = Encoding.UTF8.GetBytes(streamID)
        Dim buffer As IntPtr = Marshal.AllocHGlobal(data.Length)
        Try

            Marshal.Copy(data, 0, buffer, data.Length)
            Dim r As Integer = srt_setsockflag(sck, SRT_SOCKOPT.SRTO_STREAMID, buffer, data.Length)
            If r <> 0 Then Throw New VCException("Could Not set SRT StreamID")
            VCLogging.WriteInfo("SRT.StreamIDSet: " & streamID)
        Finally

            ' Freed in Finally, so a rejected stream ID does not leak the buffer.
            Marshal.FreeHGlobal(buffer)
        End Try
    End Sub
End Class
