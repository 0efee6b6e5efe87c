Imports System.Threading

''' <summary>
''' Base of the library's objects. Dispose runs DisposeInternal once; worker failures are logged
''' and raised through ThreadException.
''' </summary>
Public MustInherit Class VCBase
    Implements IDisposable

    Private m_Disposed As Boolean = False

    Public Event ThreadException(ByVal sender As Object, ByVal e As VCExceptionEventArgs)

    Protected Sub OnThreadException(ByVal ex As Exception, ByVal source As String)
        VCLogging.WriteError(ex, source)
        RaiseEvent ThreadException(Me, New VCExceptionEventArgs(ex))
    End Sub

    Protected Overridable Sub DisposeInternal()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        DisposeInternal()
    End Sub
End Class

Public Class VCException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class VCExceptionEventArgs
    Inherits EventArgs

    Private m_Exception As Exception

    Public Sub New(ByVal ex As Exception)
        m_Exception = ex
    End Sub

    Public ReadOnly Property Exception() As Exception
        Get
            Return m_Exception
        End Get
    End Property
End Class

Public Enum VCLoggingSeverity
    Info
    Warning
    [Error]
End Enum

''' <summary>
''' A background thread that calls its procedure again and again, one pass per call, until exit is
''' asked. An exception from a pass is raised through ThreadException and the next pass follows.
''' </summary>
Public Class VCThread
    Inherits VCBase

    Private m_Thread As Thread
    Private m_Proc As Action(Of Object)
    Private m_Param As Object
    Private m_Exit As Boolean = False

    Public Sub StartThread(ByVal proc As Action(Of Object), ByVal param As Object)
        m_Proc = proc
        m_Param = param
        m_Thread = New Thread(AddressOf Run)
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    Private Sub Run()
        While Not m_Exit
            Try
                m_Proc(m_Param)
            Catch ex As Exception
                OnThreadException(ex, "VCThread")
            End Try
        End While
    End Sub

    Public ReadOnly Property IsThreadExited() As Boolean
        Get
            Return m_Exit
        End Get
    End Property

    Public Sub BeginThreadExit()
        m_Exit = True
    End Sub

    Protected Overrides Sub DisposeInternal()
        BeginThreadExit()
        If m_Thread IsNot Nothing AndAlso m_Thread IsNot Thread.CurrentThread Then m_Thread.Join()
        MyBase.DisposeInternal()
    End Sub
End Class

Public Class VCLock
End Class
