Imports System.Threading

''' <summary>
''' The ONVIF service a client command is sent to.
''' </summary>
Public Enum ONVIFSERVICE As Integer
    MEDIA = 0
    MEDIA2 = 1
    PTZ = 2
End Enum

''' <summary>
''' State of one asynchronous ONVIF request made for a client: the binding in use (one of the
''' three), the requesting client and request uuid, the command name for the reply and the
''' command's parameters. The completion callback sets waithandle, which ends the timeout wait.
''' </summary>
Public Class AsyncONVIFParams
    Public waithandle As New ManualResetEvent(False)
    Public userparams() As String
    Public deviceid As Short
    Public onvifmedia As OnvifMedia.MediaBinding
    Public onvifmedia2 As OnvifMedia2.Media2Binding
    Public onvifptz As OnvifPTZ.PTZBinding
    Public uuid As String
    Public clientcontext As Short
    Public commandname As String
End Class
