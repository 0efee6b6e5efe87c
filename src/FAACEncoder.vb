''' <summary>
''' Turns interleaved float audio into AAC frames with the native libfaac encoder and hands the
''' results out through a locked queue. The constructor opens the encoder, which reports how many
''' samples each frame takes and the largest frame it can emit; those two numbers size the read and
''' output buffers. The constructor then rewrites the encoder's configuration. WriteSamples clamps
''' each value to 16-bit PCM and fills the read buffer. It encodes every time the buffer is full and
''' queues one VCData with the frames that call produced. ReadSamples dequeues those results, and
''' DisposeInternal closes the native handle.
''' </summary>
Public Class FAACEncoder
    Inherits VCAudioEncoderBase

    Private m_SampleRate As Integer
    Private m_Channels As Integer
    ''' <summary>
    ''' Holds the requested bit rate scaled by sampleRate/44100 and then split across channels. For
    ''' example, 128000 at 48000 Hz gives 139320, and with 2 channels that is 69660.
    ''' </summary>
    Private m_BitRatePerChannel As Integer
    Private m_ADTS As Boolean

    Private m_Handle As IntPtr

    ''' <summary>
    ''' Filled in by faacEncOpen: the number of 16-bit values, across all channels, that one encode
    ''' call consumes.
    ''' </summary>
    Private m_InputSamples As Integer
    Private m_MaxOutputBytes As Integer

    Private m_OutputBuffer As Byte()
    Private m_ReadBuffer As Byte()
    ''' <summary>
    ''' Bytes already filled in m_ReadBuffer. It persists across WriteSamples calls, so a partial
    ''' frame is completed by the next call.
    ''' </summary>
    Private m_ReadBufferPos As Integer

    ''' <summary>
    ''' MinValue marks that no sample has arrived yet, so the first input's timestamp becomes the
    ''' base.
    ''' </summary>
    Private m_StartTimestamp As Int64 = Int64.MinValue
    Private Const BYTES_PER_SAMPLE As Integer = 2

    Private m_TempBuffer() As Byte = {}

    ''' <summary>
    ''' Per-channel samples already stamped on queued output. Each new VCData is stamped with
    ''' m_StartTimestamp plus this count.
    ''' </summary>
    Private m_TotalSamples As Int64 = 0

    ''' <summary>
    ''' Per-channel samples in one encoded frame. For example, 2048 input values over 2 channels
    ''' gives 1024.
    ''' </summary>
    Private m_SampleDuration As Int64 = 0
    Private m_Duration As Int64 = 0

    Private m_OutQueue As Generic.Queue(Of VCData)

    Private m_Temp16 As Short()
    Private m_ADTSWriter As ADTSWriter

    Public Sub New(ByVal sampleRate As Integer, ByVal ch As Integer, ByVal br As Integer, ByVal adts As Boolean)
        If (ch > 8) Then
            Throw New VCException("This encoder supports a maximum of 8 channels Of audio.")
        End If
        ' Uses Int64 so that br times sampleRate cannot overflow before the division.
        Dim _bitRate As Int64 = br
        _bitRate = _bitRate * sampleRate
        _bitRate = _bitRate / 44100.0

        m_BitRatePerChannel = _bitRate / ch
        m_SampleRate = sampleRate
        m_Channels = ch
        m_ADTS = adts
        If (adts) Then
            m_ADTSWriter = New ADTSWriter(MPEG4AudioObjectType.AACLC, sampleRate, ch)
        End If

        ' faacEncOpen returns m_InputSamples and m_MaxOutputBytes, and the buffer sizes below
        ' depend on them.
        m_Handle = libfaac.faacEncOpen(m_SampleRate, m_Channels, m_InputSamples, m_MaxOutputBytes)
        If (m_Handle = IntPtr.Zero) Then
            Throw New VCException("Could not create FAAC Encoder")
        End If

        Dim _conf As libfaac.faacEncConfiguration
        ' The pointer refers to the encoder's own configuration. It is copied into a managed
        ' structure, edited, written back with StructureToPtr, and only then applied.
        Dim pI As IntPtr = libfaac.faacEncGetCurrentConfiguration(m_Handle)
        _conf = CType(Runtime.InteropServices.Marshal.PtrToStructure(pI, GetType(libfaac.faacEncConfiguration)), libfaac.faacEncConfiguration)
        ' AAC LC matches the ADTS writer. Input format 1 is 16-bit PCM, which is why
        ' WriteSamples converts to Short.
        _conf.aacObjectType = MPEG4AudioObjectType.AACLC
        _conf.inputformat = 1
        _conf.useTns = 0
        _conf.useLfe = 0
        _conf.allowMidside = 1

        If (adts) Then
            ' In libfaac, output format 1 is ADTS-framed and 0 is raw.
            _conf.outputformat = 1
        Else
            _conf.outputformat = 0
        End If
        _conf.bandwidth = 0
        _conf.quantqual = 0
        ' libfaac takes its bitRate per channel, which is why the total was divided by ch.
        _conf.bitRate = m_BitRatePerChannel

        ' Only 4, 6 and 8 channels get a custom input-channel reorder. Every other count keeps the
        ' encoder's default map.
        If (ch = 4) Then
            _conf.channel_map(0) = 2
            _conf.channel_map(1) = 0
            _conf.channel_map(2) = 1
            _conf.channel_map(3) = 3
        ElseIf (ch = 6) Then
            _conf.channel_map(0) = 2
            _conf.channel_map(1) = 0
            _conf.channel_map(2) = 1
            _conf.channel_map(3) = 4
            _conf.channel_map(4) = 5
            _conf.channel_map(5) = 3
        ElseIf (ch = 8) Then
            _conf.channel_map(0) = 2
            _conf.channel_map(1) = 0
            _conf.channel_map(2) = 1
            _conf.channel_map(3) = 6
            _conf.channel_map(4) = 7
            _conf.channel_map(5) = 4
            _conf.channel_map(6) = 5
            _conf.channel_map(7) = 3
        End If

        Runtime.InteropServices.Marshal.StructureToPtr(_conf, pI, False)
        ' faacEncSetConfiguration signals success only by returning 1.
        If (libfaac.faacEncSetConfiguration(m_Handle, pI) <> 1) Then
            Throw New VCException("FAAC configuration is not supported")
        End If

        m_OutputBuffer = New Byte(m_MaxOutputBytes - 1) {}
        ' Holds exactly one frame of input at 2 bytes per sample, so a full buffer is one encode
        ' call.
        m_ReadBuffer = New Byte(m_InputSamples * BYTES_PER_SAMPLE - 1) {}
        m_ReadBufferPos = 0

        m_SampleDuration = m_InputSamples / m_Channels
        m_Duration = SamplesToTimestamp(m_SampleDuration)

        ' Sized for one frame. WriteSamples enlarges it when an input holds more values.
        ReDim m_Temp16(m_InputSamples - 1)

        m_OutQueue = New Generic.Queue(Of VCData)()
    End Sub

    ''' <summary>
    ''' Converts a per-channel sample count to SRT.NS_TIME_BASE units. It multiplies before dividing
    ''' to keep precision.
    ''' </summary>
    Private Function SamplesToTimestamp(ByVal samples As Int64) As Int64
        samples = samples * SRT.NS_TIME_BASE
        samples = samples / m_SampleRate
        Return samples
    End Function

    Public Overrides Function WriteSamples(ByVal s As VCSample) As Boolean
        If (m_StartTimestamp = Int64.MinValue) Then
            m_StartTimestamp = s.Timestamp
        End If

        ' Samples are interleaved, so the value count is per-channel samples times channels. For
        ' example, 480 samples × 2 channels gives 960.
        Dim _readLen = s.SamplesPerChannel * s.Channels
        If (m_Temp16.Length < _readLen) Then
            ReDim m_Temp16(_readLen - 1)
        End If

        For i = 0 To _readLen - 1
            Dim _val = s.Samples(i)
            ' Clamps to the 16-bit range. Inside the range a value is scaled by 32767, so 0.25
            ' becomes 8192 after rounding.
            If (_val >= 1.0) Then
                m_Temp16(i) = &H7FFF
            ElseIf (_val <= -1.0) Then
                m_Temp16(i) = -32768
            Else
                m_Temp16(i) = CType(_val * &H7FFF, Short)
            End If
        Next

        Dim _sampleCount As Int64 = 0
        Using _mem As New IO.MemoryStream()

            Dim _pos As Integer = 0
            Dim _readBytes = _readLen * BYTES_PER_SAMPLE

            ' Copies as much as fits into the read buffer and encodes each time it fills. For
            ' example, 1920 bytes arriving when 3000 of 4096 are used: 1096 bytes complete a
            ' frame, and the other 824 start the next one.
            While (_pos < _readBytes)
                Dim bytesRemaining = m_ReadBuffer.Length - m_ReadBufferPos
                Dim bytesleft = _readBytes - _pos
                Dim bytesToRead = Math.Min(bytesRemaining, bytesleft)
                ' BlockCopy offsets are in bytes, so _pos counts bytes into m_Temp16, not Short
                ' elements.
                Buffer.BlockCopy(m_Temp16, _pos, m_ReadBuffer, m_ReadBufferPos, bytesToRead)
                _pos += bytesToRead
                m_ReadBufferPos += bytesToRead

                If (m_ReadBufferPos >= m_ReadBuffer.Length) Then
                    m_ReadBufferPos = 0
                    Dim _byteCnt = libfaac.faacEncEncode(m_Handle, m_ReadBuffer, m_InputSamples, m_OutputBuffer, m_MaxOutputBytes)
                    ' An encode that yields no bytes adds nothing to _sampleCount, so timestamps
                    ' advance only by frames actually emitted.
                    If (_byteCnt > 0) Then
                        If (m_ADTS) Then
                            ' Rewrites the 7-byte ADTS header in place before copying, passing the
                            ' payload length without the header.
                            m_ADTSWriter.WriteHeader(m_OutputBuffer, _byteCnt - 7)
                        End If
                        _mem.Write(m_OutputBuffer, 0, _byteCnt)
                        _sampleCount += m_SampleDuration
                    End If
                End If
            End While


            ' Only calls that produced bytes enqueue anything. The VCData is stamped before this
            ' call's samples are added to m_TotalSamples.
            If (_mem.Length > 0) Then
                Dim _buf() As Byte = _mem.ToArray()
                Dim _data As New VCData()
                _data.Data = _buf
                _data.DataLength = _buf.Length
                _data.DataOffset = 0
                _data.Timestamp = m_StartTimestamp + m_TotalSamples
                m_TotalSamples += _sampleCount

                ' The queue is also read by TSEncoder's mux thread through ReadSamples.
                SyncLock (m_OutQueue)
                    m_OutQueue.Enqueue(_data)
                End SyncLock
            End If
        End Using

        Return True
    End Function

    Public Overrides Function ReadSamples() As VCData
        ' The unlocked Count is only a quick pre-check; it is tested again under the lock before
        ' dequeuing.
        If (m_OutQueue.Count > 0) Then
            SyncLock (m_OutQueue)
                If m_OutQueue.Count > 0 Then
                    Return m_OutQueue.Dequeue()
                End If
            End SyncLock
        End If

        Return Nothing
    End Function

    Protected Overrides Sub DisposeInternal()
        If (m_Handle <> IntPtr.Zero) Then
            libfaac.faacEncClose(m_Handle)
            ' Clearing the handle keeps a second dispose from closing it again.
            m_Handle = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
