''' <summary>
''' Sets up the inherited HTTP sender to post audio to the Axis transmit page in eight 480-byte
''' buffers, using the continue header instead of the old HTTP version and not presuming basic
''' authentication.
''' </summary>
Public Class cAxisAudioSender
    Inherits cSimpleHTTPSender


    ' Pagina Axis per la trasmissione audio
    Public Const AXISPAGE As String = "axis-cgi/audio/transmit.cgi"
    ' buffer di dati
    Public Const AXISDATASIZE As Integer = 480
    ' numero di buffer
    Public Const AXISDATACOUNT As Integer = 8
    Public Const AXISHEADERSIZE As Integer = 0

    Public Sub New(address As String, username As String, password As String, Optional delayinterval As Integer = 0)
        MyBase.New(address, AXISPAGE, username, password, delayinterval)
        initialdatasize = AXISDATASIZE
        initialdatacount = AXISDATACOUNT
        httpauthpresumebasic = False
        httpuseoldversion = False
        httpusecontinueheader = True

    End Sub
    ''' <summary>
    ''' Left empty, so no special header bytes are written into the data.
    ''' </summary>
    Protected Overrides Sub fillspecialheader(data() As Byte, size As Integer)
    End Sub
End Class
