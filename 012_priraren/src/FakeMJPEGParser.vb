' Produces a video stream from a still JPEG file instead of from network data. InjectCustomParams
' loads the image, Attach starts a one-second timer only if an image was loaded, and each tick
' wraps the bytes in a MediaSample and fires it. Incoming MJPEG data is ignored, so
' InjectCustomParams must run before Attach for any frames to appear.
Imports belnotec
Imports dalbemex
Imports solrenor
Imports System.Threading

Public Class FakeMJPEGParser
    Inherits cMJPEGParser
    Private Const FAKEFILE As String = "fake.jpg"
    ''' <summary>
    ''' A file larger than 51200 bytes leaves jpegdatasize at its earlier value, which is 0 before
    ''' any load.
    ''' </summary>
    Private Const FAKEMAXSIZE As Integer = 51200
    Private fakepath As String
    Private jpegdata() As Byte
    Private jpegdatasize As Integer
    Private newsample As MediaSample
    Private fpmtimer As Timer
    Private timerhandle As New AutoResetEvent(True)

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal streamindex As Integer, ByVal timer As MainTimer, ByVal deviceport As Integer, ByVal path As String)
        MyBase.New(address, username, password, timeout, usessl, False, deviceid, streamindex, Nothing, timer, deviceport, 0)
        fakepath = path
    End Sub

    Public Overrides Sub Attach()
        If jpegdata Is Nothing = False Then fpmtimer = New Timer(AddressOf fakemjpegdatacallback, Nothing, 1000, 1000)
    End Sub

    Public Overrides Sub Detach()
        If fpmtimer Is Nothing = False Then
            fpmtimer.Change(-1, -1)
            fpmtimer.Dispose()
            fpmtimer = Nothing
        End If
    End Sub

    Public Overrides Sub InjectCustomParams(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)
        ' fakepath is joined directly to the file name, so for device 5 this looks for fakepath &
        ' "5.jpg" before falling back to fake.jpg.
        Dim filepath As String = fakepath & Converter.ToString(parserdeviceid) & ".jpg"
        Dim realfilepath As String

        If System.IO.File.Exists(filepath) Then
            realfilepath = filepath
        Else
            realfilepath = fakepath & FAKEFILE
        End If

        Try
            jpegdata = System.IO.File.ReadAllBytes(realfilepath)
        Catch ex As Exception
            ' A read failure leaves jpegdata unchanged, so Attach starts no timer if nothing was
            ' loaded before.
            Exit Sub
        End Try

        Dim size As Integer = jpegdata.Length

        If size <> 0 Then
            If size <= FAKEMAXSIZE Then jpegdatasize = size
        End If
    End Sub

    ''' <summary>
    ''' Stream data is ignored here because the frames come from the timer.
    ''' </summary>
    Protected Overrides Sub mjpegdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
    End Sub

    Private Sub fakemjpegdatacallback(ByVal state As Object)
        ' WaitOne(0) does not block, so a tick that arrives while the previous one is still
        ' running is skipped instead of queued.
        If timerhandle.WaitOne(0) Then
            newsample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, 1, parserdeviceid, jpegdatasize, globaltimer.GetAbsoluteTimeStamp, globaltimer.GetRelativeTimeStamp)
            ' The image bytes go after the MediaSample header area.
            Buffer.BlockCopy(jpegdata, 0, newsample.samplebuffer, MediaSample.HEADERSIZE, jpegdatasize)
            firesample(parserdeviceid, parserstreamindex, newsample)
            timerhandle.Set()
        End If
    End Sub

End Class
