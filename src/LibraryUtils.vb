Imports System.Runtime.InteropServices

Public Class LibraryUtils
    <DllImport("libdl.so.2")> Private Shared Function dlopen(ByVal fileName As String, ByVal flags As Int32) As IntPtr
    End Function
    Private Const RTLD_NOW As Int32 = 2

    ''' <summary>
    ''' Loads a native library ahead of its first call, by the names Mono maps a .dll name to,
    ''' beside the assemblies first. Returns IntPtr.Zero, logged, where none loads. It loads without
    ''' RTLD_GLOBAL, so each library binds to its own globals before Mono's later global load.
    ''' </summary>
    Public Shared Function LoadLibrary(ByVal fileName As String) As IntPtr
        Dim _base = IO.Path.GetFileNameWithoutExtension(fileName)
        Dim _names = {"lib" & _base & ".so", _base & ".so", fileName}
        Try
            For Each _dir In {AppDomain.CurrentDomain.BaseDirectory, ""}
                For Each _name In _names
                    Dim h = dlopen(If(_dir = "", _name, IO.Path.Combine(_dir, _name)), RTLD_NOW)
                    If h <> IntPtr.Zero Then Return h
                Next
            Next
        Catch ex As Exception
            VCLogging.WriteError(ex, "LibraryUtils.LoadLibrary")
        End Try
        VCLogging.WriteWarning("LibraryUtils.LoadLibrary: " & fileName & " not loaded")
        Return IntPtr.Zero
    End Function
End Class
