''' <summary>
''' Stand-in for the graphics device a Windows build hands its codecs. Nothing here uses one, so it
''' is a plain class.
''' </summary>
Public Class VCDevice
End Class
