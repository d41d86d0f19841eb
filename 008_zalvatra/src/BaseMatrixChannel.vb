Imports selrorex
Imports priraren
Public Class BaseMatrixChannel

    Public open As Boolean '' channel has been attached to mediarecord/playbacksession 
    Public encryptionstatus As Integer ''media server playback related, record if content is encrypted, see enum ENCRYPTIONSTATUS.xx
    Public parsertype As Integer = -1 '' mediasitem.xx
    Public specialindices(RESERVEDSTREAM.MAXVALUE) As Integer ''play related, store special stream index

    '' bit/s
    Public mediarecordframerates() As Double
    Public mediabufferframerates() As Double
    Public mediastreamcount As Integer ''online related, reported by streams[x].mediastreamcount
    Public mediaattached As Boolean ''notify live view, on(not attach yet)->off->on, hdd/cloud playback, on->parsing_open_success->off-->parsing_close->on

    Public mjpegparser As cMJPEGParser ''live view, play back only 
    Public rtspparser As BaseRTSPParser ''live view, play back only
    Public onvifrtspparser As ONVIFRTSPParser ''live view, play back only
    Public captureparser As CaptureParser ''record only 
    Public fileparser As FileParser ''live view, play back only
    Public audioparser As cAudioParser ''live view, play back only
    Public parserpersistence As Integer

    Public streams() As BaseMatrixStream = New BaseMatrixStream() {}
    Public streamindex As Integer = -1 ''store active stream index, normally is 0, for gis it can be 0 or 1

    '' store received json data, in tcp mode, keep max 500 data, udp mode keep max 1000
    Public jsondatalist As New List(Of String)
    Public jsondatacount As Long

    Public Sub New()
        ' Both arrays hold five slots that start at -1, meaning no rate. Reset and
        ' IsMediaRecordedOrBuffered index 0 to 4 and rely on this length.
        mediarecordframerates = New Double() {-1, -1, -1, -1, -1}
        mediabufferframerates = New Double() {-1, -1, -1, -1, -1}

        ' All 20 special indices start at -1, and Reset does not clear them again.
        For x = 0 To specialindices.Length - 1
            specialindices(x) = -1
        Next
    End Sub
    ''' <summary>
    ''' Clears only the stream count and the rates. Parsers, streams, streamindex and special
    ''' indices keep their values.
    ''' </summary>
    Public Sub Reset()
        mediastreamcount = 0
        For x = 0 To 4
            mediarecordframerates(x) = -1
            mediabufferframerates(x) = -1
        Next
    End Sub
    ''' <summary>
    ''' A rate of 0 counts as recorded or buffered. Only negative values in all ten slots give
    ''' False.
    ''' </summary>
    Public Function IsMediaRecordedOrBuffered() As Boolean
        For x = 0 To 4
            If mediarecordframerates(x) >= 0 OrElse mediabufferframerates(x) >= 0 Then Return True
        Next
        Return False
    End Function
End Class
