''' <summary>
''' Video formats a device delivers (media type ids 1 to 5), from CommonShared.GetVideoFormatSupport.
''' </summary>
Public Structure VideoFormatSupport
    Public mjpeg As Boolean
    Public mpeg4 As Boolean
    Public h264 As Boolean
    Public h265 As Boolean
    Public av1 As Boolean
End Structure
