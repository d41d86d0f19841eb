Imports belnotec
Imports dalbemex

' A local capture source (brand 200, address capt://card:channel[:gpu]). Attach registers the
' channel with the shared capture engine, which then hands it the encoded frames; each becomes a
' video MediaSample stamped with the global timer. Detach gives the channel back.
Public Class CaptureParser
    Public Event SampleReceived(ByVal deviceid As Short, streamindex As Integer, sample As MediaSample)

    Private globaltimer As MainTimer

    Private parserdeviceid As Short
    Private parserstreamindex As Integer
    Private parseraddress As String               'capt://card:channel[:gpu]
    Private parserframerate As Integer            'frames per second
    Private parserbitrate As Integer              'bit/s
    Private parserstatus As CaptureStatus         'shared capture engine
    Private parsercardid As Integer
    Private parserchannelindex As Integer
    Private parsergpuindex As Integer
    Private parserattached As Boolean

    Sub New(deviceid As Short, streamindex As Integer, address As String, framerate As Integer, bitrate As Integer, status As CaptureStatus)
        parserdeviceid = deviceid
        parserstreamindex = streamindex
        parseraddress = address
        parserframerate = framerate
        parserbitrate = bitrate
        parserstatus = status
    End Sub

    Public Sub SetTimer(timer As MainTimer)
        globaltimer = timer
    End Sub

    Public Sub Attach()
        If parserattached Then Return
        If Not CaptureHelper.ParseAddress(parseraddress, parsercardid, parserchannelindex, parsergpuindex) Then Return
        parserattached = parserstatus.Register(parsercardid, parserchannelindex, parsergpuindex, parserframerate, parserbitrate, AddressOf framehandler)
    End Sub

    Public Sub Detach()
        If Not parserattached Then Return
        parserstatus.Unregister(parsercardid, parserchannelindex)
        parserattached = False
    End Sub

    Private Sub framehandler(mediasubtype As Short, data() As Byte)
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, mediasubtype, parserdeviceid, data.Length, globaltimer.GetAbsoluteTimeStamp(), globaltimer.GetRelativeTimeStamp())
        Buffer.BlockCopy(data, 0, sample.samplebuffer, MediaSample.HEADERSIZE, data.Length)
        RaiseEvent SampleReceived(parserdeviceid, parserstreamindex, sample)
    End Sub

End Class
