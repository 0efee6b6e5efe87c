Imports zaldeTix.MediaFoundation

''' <summary>
''' Wraps the shared Media Foundation decoder for AV1 input. The default frame rate is passed to
''' the base decoder unchanged.
''' </summary>
Public Class VCAV1Decoder
    Inherits MFDecoder
    Public Sub New(ByVal dev As VCDevice, ByVal defFrameRate As Integer)
        MyBase.New(MediaFoundation.MFMediaType.AV1, dev, defFrameRate)
    End Sub
End Class

''' <summary>
''' Wraps the shared Media Foundation encoder for AV1 output.
''' </summary>
Public Class VCAV1Encoder
    Inherits MediaFoundation.MFEncoder

    Public Sub New(ByVal dev As VCDevice)
        MyBase.New(MediaFoundation.MFMediaType.AV1, dev)
    End Sub
End Class

Public Class VCLog
    Inherits VCBase

    Private m_Stream As System.IO.StreamWriter

    ''' <summary>
    ''' Writes to a per-name log file for the current day in the shared log folder. Two
    ''' instances with the same name on the same day open the same path, and the StreamWriter
    ''' appends to the file.
    ''' </summary>
    Public Sub New(ByVal logName As String)
        Dim _fileName = VCLogging.LogPath & "\" & logName & "-" & Now.ToString("yyyyMMdd") & ".log"
        m_Stream = New System.IO.StreamWriter(_fileName, True)
        ' Each line reaches disk as it is written, so the log survives a crash.
        m_Stream.AutoFlush = True
    End Sub

    Public Sub WriteLine(ByVal szMessage As String)
        ' Logging must never throw into the caller. This also covers writes after Dispose has
        ' cleared the stream.
        Try
            m_Stream.WriteLine(szMessage)
        Catch ex As Exception

        End Try
    End Sub

    Protected Overrides Sub DisposeInternal()
        If (m_Stream IsNot Nothing) Then
            m_Stream.Dispose()
            m_Stream = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class

''' <summary>
''' Shared logger that appends to vc-yyyyMMdd.log in the documents log folder.
''' </summary>
Public Class VCLogging
    'c:\Users\user\Documents\calneRelStorage\Logs\vc-20160219.log
    Private Shared m_LogPath As String
    ' Lets one write through at a time, so a thread never finds the file still open by another.
    Private Shared ReadOnly m_WriteLock As New Object
    Public Shared ReadOnly Property LogPath() As String
        Get
            Return m_LogPath
        End Get
    End Property


    ''' <summary>
    ''' Runs once per process before any log path is used, so the folder exists before the first
    ''' write.
    ''' </summary>
    Shared Sub New()
        m_LogPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\calneRelStorage\logs"
        If IO.Directory.Exists(m_LogPath) = False Then
            IO.Directory.CreateDirectory(m_LogPath)
        End If
    End Sub

    Public Shared Sub Write(ByVal s As VCLoggingSeverity, ByVal message As String)
        Dim _fullMessage = Now.ToString() & " [" & s.ToString() & "] " & message
        WriteLogFile(_fullMessage)
    End Sub

    Public Shared Sub WriteInfo(ByVal message As String)
        Write(VCLoggingSeverity.Info, message)
    End Sub

    Public Shared Sub WriteError(ByVal ex As Exception, ByVal source As String)
        Write(VCLoggingSeverity.Error, source & vbNewLine & ex.ToString())
    End Sub

    Public Shared Sub WriteWarning(ByVal message As String)
        Write(VCLoggingSeverity.Warning, message)
    End Sub

    Private Shared Sub WriteLogFile(ByVal message As String)
        Try
            ' The date is taken on every write, so output moves to a new file at midnight
            ' without a restart.
            Dim _fileName = m_LogPath & "\vc-" & Now.ToString("yyyyMMdd") & ".log"
            ' Opens, appends and closes the file on each call. This is slower, but no handle
            ' is held between writes.
            SyncLock (m_WriteLock)
                My.Computer.FileSystem.WriteAllText(_fileName, message & vbNewLine, True)
            End SyncLock
        Catch ex As Exception

        End Try
    End Sub
End Class

''' <summary>
''' Wraps the shared Media Foundation encoder for HEVC output.
''' </summary>
Public Class VCHEVCEncoder
    Inherits MediaFoundation.MFEncoder

    Public Sub New(ByVal dev As VCDevice)
        MyBase.New(MediaFoundation.MFMediaType.HEVC, dev)
    End Sub
End Class
