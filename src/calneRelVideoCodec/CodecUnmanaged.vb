' Declares, for use inside this assembly, the exports of a native video codec DLL, each with the
' Cdecl calling convention. CodecCreate returns a handle that every other call takes and that
' CodecDestroy releases. The Encode functions read source pixels and the Decode functions write
' into a destination buffer. CodecSaveTo and CodecLoadFrom move data between the handle and a
' buffer. Many entry points are declared twice, once with managed arrays and once with raw
' pointers.
Imports System.Runtime.InteropServices

Namespace calneRelVideoCodec
Friend Class CodecUnmanaged

    Public Const FOURCC As String = "VMX1"
    ''' <summary>
    ''' Every DllImport below names this file, and the EntryPoint strings must match its exports
    ''' exactly.
    ''' </summary>
    Public Const DLL As String = "calneRelVideoCodec_x64.dll"

    ''' <summary>
    ''' mt is a Boolean with no MarshalAs, so it crosses as a 4-byte Win32 BOOL.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecCreate", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecCreate(w As Int32, h As Int32, q As Int32, fmt As Int32, mt As Boolean) As IntPtr : End Function


    <DllImport(DLL, EntryPoint:="CodecDestroy", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub CodecDestroy(h As IntPtr) : End Sub

    'Input
    <DllImport(DLL, EntryPoint:="CodecEncodeUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeUYVY(h As IntPtr, src As Byte(), srcStride As Int32) As Int32 : End Function

    ''' <summary>
    ''' The Byte() overloads pin the managed array only for the duration of the call. The IntPtr
    ''' overloads of the same entry points expect memory that the caller keeps valid.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecEncodeYUY2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeYUY2(h As IntPtr, src As Byte(), srcStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecEncodeRGBA", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeRGBA(h As IntPtr, src As Byte(), srcStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecEncodeYUY2", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeYUY2(h As IntPtr, src As IntPtr, srcStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecEncodeRGBA", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeRGBA(h As IntPtr, src As IntPtr, srcStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecEncodeUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeUYVY(h As IntPtr, src As IntPtr, srcStride As Int32) As Int32 : End Function

    ''' <summary>
    ''' NV12 takes a luma plane and one interleaved CbCr plane, each with its own stride.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecEncodeNV12", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeNV12(h As IntPtr, pY As IntPtr, yStride As Int32, pCBCR As IntPtr, cbcrStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecEncodeNV12", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeNV12(h As IntPtr, y As Byte(), yStride As Int32, cbcr As Byte(), cbcrStride As Int32) As Int32 : End Function

    ''' <summary>
    ''' YV12 takes three separate planes, each with its own stride.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecEncodeYV12", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeYV12(h As IntPtr, pY As IntPtr, yStride As Int32, pCB As IntPtr, cbStride As Int32, pCR As IntPtr, crStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecEncodeYV12", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecEncodeYV12(h As IntPtr, y As Byte(), yStride As Int32, cb As Byte(), cbStride As Int32, cr As Byte(), crStride As Int32) As Int32 : End Function


    'Decode
    <DllImport(DLL, EntryPoint:="CodecDecodeUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecDecodeUYVY(h As IntPtr, dst As Byte(), dstStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecDecodeUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecDecodeUYVY(h As IntPtr, dst As IntPtr, dstStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecDecodePreviewUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecDecodePreviewUYVY(h As IntPtr, dst As Byte(), dstStride As Int32) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecDecodePreviewUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecDecodePreviewUYVY(h As IntPtr, dst As IntPtr, dstStride As Int32) As Int32 : End Function


    <DllImport(DLL, EntryPoint:="CodecResetStream", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub CodecResetStream(h As IntPtr) : End Sub

    ''' <summary>
    ''' No length is passed, so a destination buffer must already be large enough for whatever the
    ''' call writes.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecSaveTo", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecSaveTo(h As IntPtr, dst As IntPtr) As Int32 : End Function

    <DllImport(DLL, EntryPoint:="CodecSaveTo", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecSaveTo(h As IntPtr, dst As Byte()) As Int32 : End Function

    ''' <summary>
    ''' Unlike CodecSaveTo, this call passes the source length explicitly.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecLoadFrom", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecLoadFrom(h As IntPtr, src As IntPtr, srcLength As Int32) As Int32 : End Function

    ''' <summary>
    ''' Both Int16 arrays go across without lengths, so their sizes must cover what the native side
    ''' reads and writes.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="CodecTest", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CodecTest(h As IntPtr, src As Int16(), dst As Int16()) As Int32 : End Function


End Class
End Namespace
