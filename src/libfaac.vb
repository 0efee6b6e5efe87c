Imports System.Runtime.InteropServices

''' <summary>
''' Declarations for libfaac.dll. faacEncConfiguration follows libfaac's header, with its
''' unsigned long fields as 32-bit values, as the Windows library has them.
''' </summary>
Public Class libfaac
    ''' <summary>
    ''' Resolved by the platform's DLL search when the first declared function is called. A missing
    ''' library shows up as an exception at that call, not here.
    ''' </summary>
    Public Const DLL_PATH As String = "libfaac.dll"

    ''' <summary>
    ''' The structure is marshalled to and from the native pointers that
    ''' faacEncGetCurrentConfiguration returns and faacEncSetConfiguration takes. Field order and
    ''' widths must match the native struct; a wrong width shifts every field after it to the wrong
    ''' offset.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure faacEncConfiguration
        Public version As Int32
        Public name As IntPtr
        Public copyright As IntPtr
        Public mpegVersion As Int32
        Public aacObjectType As Int32
        Public allowMidside As Int32
        Public useLfe As Int32
        Public useTns As Int32
        Public bitRate As Int32
        Public bandwidth As Int32
        Public quantqual As Int32
        Public outputformat As Int32
        Public psymodellist As IntPtr
        Public psymodelidx As Int32
        Public inputformat As Int32
        Public shortctl As Int32
        ''' <summary>
        ''' Marshalled inline as exactly 64 Int32 values, so the native struct has the whole channel
        ''' table in place rather than a pointer to it.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
        Public channel_map As Int32()
        Public pnslevel As Int32
    End Structure

    ''' <summary>
    ''' The library fills inputSamples with the number of samples to pass to each faacEncEncode
    ''' call, and maxOutputBytes with the output buffer size that call needs. A zero handle means
    ''' the encoder could not be opened.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Shared Function faacEncOpen(ByVal sampleRate As Int32, ByVal numChannels As Int32, ByRef inputSamples As Int32, ByRef maxOutputBytes As Int32) As IntPtr
    End Function
    <DllImport(DLL_PATH)> Public Shared Function faacEncGetCurrentConfiguration(ByVal hEncoder As IntPtr) As IntPtr
    End Function
    <DllImport(DLL_PATH)> Public Shared Function faacEncSetConfiguration(ByVal hEncoder As IntPtr, ByVal config As IntPtr) As Int32
    End Function
    ''' <summary>
    ''' samplesInput counts samples over all channels together, and bufferSize is the length of
    ''' outputBuffer. The result is the number of bytes written (negative on error), and Out copies
    ''' those bytes back into the managed array.
    ''' </summary>
    <DllImport(DLL_PATH)> Public Shared Function faacEncEncode(ByVal hEncoder As IntPtr, ByVal inputBuffer As Byte(), ByVal samplesInput As Int32, <Out()> ByVal outputBuffer As Byte(), ByVal bufferSize As Int32) As Int32
    End Function
    <DllImport(DLL_PATH)> Public Shared Function faacEncClose(ByVal hEncoder As IntPtr) As Int32
    End Function
End Class
