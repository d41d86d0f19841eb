''' <summary>
''' Sends audio to the Axis transmit page in 8 buffers of 480 bytes, 3840 bytes in all.
''' </summary>
Public Class AxisAudioSender
    Inherits SimpleHTTPSender

    Public Const AXISPAGE As String = "axis-cgi/audio/transmit.cgi"
    Public Const AXISDATASIZE As Integer = 480
    Public Const AXISDATACOUNT As Integer = 8

    Public Sub New(address As String, username As String, password As String, delayinterval As Integer)
        MyBase.New(address, AXISPAGE, username, password, delayinterval)
        initialdatasize = AXISDATASIZE
        initialdatacount = AXISDATACOUNT
        httpauthpresumebasic = False
        httpuseoldversion = False
        httpusecontinueheader = True
    End Sub

    ''' <summary>
    ''' Left empty: this sender adds no special header.
    ''' </summary>
    Protected Overrides Sub fillspecialheader(data() As Byte)
    End Sub
End Class
