' Stands in for a live MJPEG camera parser by loading one JPEG file from disk and re-emitting it
' on a timer. SetCustomVideoParamsEx reads the file into jpegdata. Attach then starts a
' three-second periodic timer, but only if that load succeeded, and Detach stops the timer. Each
' tick wraps the cached bytes in a new cSample with a 28-byte header and passes it on through
' firesample, while timerhandle keeps ticks from overlapping.
Imports dalbemex
Imports belnotec

Public Class cFakeMJPEGParser
    Inherits cMJPEGParser
    Private Const FAKEFILE = "fake.jpg"
    Private Const FAKEFPM As Integer = 20
    ''' <summary>
    ''' Files larger than this (51,200 bytes) are rejected by SetCustomVideoParamsEx, as are empty
    ''' files.
    ''' </summary>
    Private Const FAKEMAXSIZE As Integer = 50 * 1024
    Private fakepath As String
    Private jpegdata() As Byte
    Private jpegdatasize As Integer
    Private newsample As cSample
    Private fpmtimer As System.Threading.Timer
    ''' <summary>
    ''' Created signaled so the first timer tick can take it; a tick that finds it unsignaled skips
    ''' its frame instead of running alongside the previous one.
    ''' </summary>
    Private timerhandle As New System.Threading.AutoResetEvent(True)

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal deviceport As Integer, ByVal timer As cTimer, ByVal fakepath As String)
        MyBase.New(address, username, password, timeout, usessl, deviceid, deviceport, 0, timer, False, False)
        ' fakepath is joined to FAKEFILE with no separator in between, so it must already end with
        ' a path separator.
        Me.fakepath = fakepath
    End Sub

    Public Overrides Sub Attach()
        ' No timer is started unless a file has been loaded, so SetCustomVideoParamsEx must run
        ' before Attach.
        If jpegdata Is Nothing Then Return
        Dim timeoutms As Integer = 3000
        ' The first tick comes after 3000 ms, and further ticks follow every 3000 ms.
        fpmtimer = New System.Threading.Timer(AddressOf fakemjpegdatacallback, Nothing, timeoutms, timeoutms)
    End Sub
    Public Overrides Sub Detach()
        If fpmtimer IsNot Nothing Then
            ' Stops further callbacks before disposing; a tick already running may still finish.
            fpmtimer.Change(-1, -1)
            fpmtimer.Dispose()
            fpmtimer = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Ignores all its video parameters and instead reloads the fake JPEG; any failure leaves
    ''' jpegdata as Nothing.
    ''' </summary>
    Public Overrides Sub SetCustomVideoParamsEx(ByVal resolutionwidth As Integer, ByVal resolutionheight As Integer, ByVal framerate As Integer, ByVal compression As Integer, ByVal rotation As Integer)

        ' Cleared first so that a failed reload also disables Attach rather than reusing the
        ' previous frame.
        jpegdata = Nothing
        Dim readerror As Boolean
        Dim filehandle As System.IO.FileStream
        Dim filesize As Long

        Try
            filehandle = New System.IO.FileStream(fakepath + FAKEFILE, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read)
        Catch ex As Exception
            Return
        End Try

        Try
            filesize = filehandle.Length
        Catch ex As Exception
            readerror = True
        End Try

        ' A size of 0 or above 51,200 bytes is handled like a read error: the file is closed and
        ' nothing is loaded.
        If filesize = 0 OrElse filesize > FAKEMAXSIZE Then readerror = True
        If readerror Then
            Try
                filehandle.Close()
            Catch ex As Exception

            End Try
            Return
        End If

        ReDim jpegdata(filesize - 1)

        Try
            ' A short read counts as failure, and jpegdatasize is only updated on success.
            If (filehandle.Read(jpegdata, 0, filesize) <> filesize) Then readerror = True
        Catch ex As Exception
            readerror = True
        End Try

        If readerror Then
            jpegdata = Nothing
        Else
            jpegdatasize = filesize
        End If

        Try
            filehandle.Close()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Empty, so any data the base class passes here is discarded; frames come from the timer
    ''' instead.
    ''' </summary>
    Protected Overrides Sub mjpegdatacallback(ByVal data() As Byte, ByVal datasize As Integer)

    End Sub
    Private Sub fakemjpegdatacallback(ByVal state As Object)

        ' Zero timeout, so this returns at once and is false while another tick still holds the
        ' event.
        Dim timerentered As Boolean = timerhandle.WaitOne(0)
        If timerentered = False Then Exit Sub
        createsample()
        firesample(deviceid, newsample)
        ' Released only after the sample has been fired, so the next tick cannot start building
        ' while this one is still firing.
        timerhandle.Set()

    End Sub
    Private Sub createsample()

        ' A fresh cSample is created on each tick, so this code never writes into samples that
        ' were already handed on.
        newsample = New cSample
        With newsample
            .deviceid = deviceid
            .absolutetimestamp = timer.GetAbsoluteTimeStamp
            .relativetimestamp = timer.GetRelativeTimeStamp
            ' The total size is the JPEG plus the 28-byte header, so a 10,000-byte file gives
            ' 10,028; specialdatasize gets the same value.
            .size = jpegdatasize + 28
            .mediatype = MEDIATYPE.VIDEO
            .mediasubtype = MEDIASUBTYPE.mjpeg
            .specialdatasize = .size
            .specialvideokeyframe = True

            'We create one sample per frame
            ReDim .samplebuffer(.size - 1)
            ' Header layout: bytes 0-1 are fixed at 204, short 1 at 2, device id at 4, absolute
            ' timestamp at 6, total size at 14 and relative timestamp at 18. Bytes 26-27 stay
            ' zero, and all values are written in machine byte order by BitConverter.
            .samplebuffer(0) = 204
            .samplebuffer(1) = 204
            Dim shortvalue As Short
            Dim longvalue As Long
            Dim intvalue As Integer

            shortvalue = 1
            Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 2, 2)
            shortvalue = .deviceid
            Buffer.BlockCopy(BitConverter.GetBytes(shortvalue), 0, .samplebuffer, 4, 2)
            longvalue = .absolutetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(longvalue), 0, .samplebuffer, 6, 8)
            intvalue = .size
            Buffer.BlockCopy(BitConverter.GetBytes(intvalue), 0, .samplebuffer, 14, 4)
            longvalue = .relativetimestamp
            Buffer.BlockCopy(BitConverter.GetBytes(longvalue), 0, .samplebuffer, 18, 8)
            ' Copies the cached frame after the header, filling offsets 28 through size-1.
            Buffer.BlockCopy(jpegdata, 0, newsample.samplebuffer, 28, jpegdatasize)

        End With
    End Sub
End Class
