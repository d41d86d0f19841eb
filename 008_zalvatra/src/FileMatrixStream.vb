' Exports up to filenumber JPEG images from one device into a fresh temp-<session> folder under
' the root path, at most one every filedelay milliseconds, and then raises Exported with the
' folder and user data. The first sample fixes the video type. MJPEG samples are written directly
' in HandleSample, while other types are queued to a worker thread that decodes them and
' re-encodes each picture with the encoder from SetEncoder. Update arms a one-shot timer for
' exports that never fill up, and closefilestream is the shared exit.
Imports System.Drawing
Imports System.Threading
Imports solrenor
Imports belnotec
Imports telnotro

Public Class FileMatrixStream : Inherits BaseMatrixStream

    ''' <summary>
    ''' Samples are enqueued while the queue holds at most 200, so it can reach 201.
    ''' </summary>
    Const SAMPLELIMIT = 200

    Dim filesession As Long
    Dim fileserverid As Short
    Dim filenumber As Integer
    Dim filedelay As Integer
    Dim filerootpath As String
    Dim fileimageid As String
    Dim fileuserdata As Object
    Dim filesavepath As String
    Dim filefirstsample As Boolean
    Dim filevideotype As SAMPLEVIDEOTYPE
    Dim filetimestamp As Long
    Dim filecount As Integer

    Dim forcetimer As New Timer(AddressOf forcetimercallback, Nothing, -1, -1)

    'async file writing variables
    Dim asyncfilequeue As Queue(Of MediaSample)
    Dim asyncfiledatahandle As ManualResetEvent
    Dim asyncfileclosehandle As ManualResetEvent
    Dim asyncfilethread As Thread

    'GPU unit manager
    Dim gpumanager As GPUUnitManager

    'image encoding variables
    Dim jpeginfo As Imaging.ImageCodecInfo
    Dim jpegparams As Imaging.EncoderParameters

    Public Event Exported(sender As FileMatrixStream, path As String, userdata As Object)

    Public Sub New(timer As dalbemex.MainTimer, manager As GPUUnitManager, session As Long, serverid As Short, imageid As String, number As Integer, delay As Integer, path As String, userdata As Object)

        MyBase.New(timer)

        streamtype = 3

        gpumanager = manager

        filesession = session
        fileserverid = serverid
        fileimageid = imageid
        filenumber = number
        filedelay = delay
        filerootpath = path
        fileuserdata = userdata
        filesavepath = ""

        connected = True

    End Sub

    Public Sub SetEncoder(info As Imaging.ImageCodecInfo, params As Imaging.EncoderParameters)

        jpeginfo = info
        jpegparams = params

    End Sub

    Public Overrides Sub HandleSample(sample As MediaSample)

        If sample.mediatype = 1 Then Exit Sub
        If Not auditvideosample(sample.videosubtype) Then Exit Sub

        If Not filefirstsample Then

            filefirstsample = True

            ' A folder left from the same session is deleted first, and errors from deleting or
            ' creating the folder are ignored.
            filesavepath = filerootpath & "temp-" & Converter.ToString(filesession) & "\"

            If IO.Directory.Exists(filesavepath) Then
                Try
                    IO.Directory.Delete(filesavepath, True)
                Catch ex As Exception
                End Try
            End If
            Try
                IO.Directory.CreateDirectory(filesavepath)
            Catch ex As Exception
            End Try

        End If

        ' The first sample latches the video type, and later samples of a different type are
        ' ignored.
        If filevideotype = 0 Then filevideotype = MediaSample.GetVideoType(sample.videosubtype)
        If filevideotype = MediaSample.GetVideoType(sample.videosubtype) = False Then Exit Sub

        If filevideotype = SAMPLEVIDEOTYPE.MJPEG Then

            ' The first sample sets the due time, and each written image moves it on by filedelay
            ' ms in ticks; 500 ms adds 5000000. The due time is not pulled up to the sample, so
            ' after a gap several consecutive samples are written.
            If filetimestamp = 0 Then filetimestamp = sample.relativetimestamp

            If sample.relativetimestamp >= filetimestamp Then

                filetimestamp += (filedelay * TimeSpan.TicksPerMillisecond)

                If filecount < filenumber Then

                    filecount += 1
                    writesample(sample, filesavepath, filecount)

                    If filecount = filenumber Then closefilestream()

                End If

            End If

        Else

            ' The worker starts lazily on the first non-MJPEG sample, once filevideotype is known,
            ' because it picks its decoder from that type.
            If asyncfilethread Is Nothing Then

                asyncfilequeue = New Queue(Of MediaSample)
                asyncfiledatahandle = New ManualResetEvent(False)
                asyncfileclosehandle = New ManualResetEvent(False)

                asyncfilethread = New Thread(AddressOf filethreadwork)
                asyncfilethread.Start()

            End If

            If asyncfilequeue.Count <= SAMPLELIMIT Then

                asyncfilequeue.Enqueue(sample)
                asyncfiledatahandle.Set()

            Else
                ' An over-full queue drops the sample and sets keyframeflag, so queueing resumes
                ' at a starting subtype.
                keyframeflag = True
            End If

        End If

    End Sub

    Public Sub Update(channel As BaseMatrixChannel, deviceid As Short, framerate As Double, ishigh As Integer)

        streamhandle.WaitOne()

        matrixchannel = channel
        updatedevicecontext(deviceid, framerate, ishigh)

        ' Fires once, after every image should have been due plus 10 s; for example, 5 images at
        ' 1000 ms give 15000 ms. Each Update restarts the countdown.
        forcetimer.Change(filenumber * filedelay + 10000, Timeout.Infinite)

        streamhandle.Set()

    End Sub

    Public Overrides Sub Close()

        streamhandle.WaitOne()

        ' closefilestream clears connected, so a second Close does nothing.
        If connected = False Then
            streamhandle.Set()
            Exit Sub
        End If

        closefilestream()

        streamhandle.Set()

    End Sub

    Private Sub filethreadwork()

        Dim decoder As VideoMPEGDecoder = Nothing

        Select Case filevideotype

            Case SAMPLEVIDEOTYPE.MPEG
                decoder = New VideoMPEGDecoder(globaltimer, True, gpumanager, VideoMPEGDecoder.DECODERTYPE.MPEG4, 0, 1, 0, 0, -1, False, False)
            Case SAMPLEVIDEOTYPE.H264
                decoder = New VideoMPEGDecoder(globaltimer, True, gpumanager, VideoMPEGDecoder.DECODERTYPE.H264, 0, 1, 0, 0, -1, False, False)
            Case SAMPLEVIDEOTYPE.H265
                decoder = New VideoMPEGDecoder(globaltimer, True, gpumanager, VideoMPEGDecoder.DECODERTYPE.H265, 0, 1, 0, 0, -1, False, False)
            Case SAMPLEVIDEOTYPE.MJPEG
                decoder = New VideoMPEGDecoder(globaltimer, True, gpumanager, VideoMPEGDecoder.DECODERTYPE.MJPEG, 0, 1, 0, 0, -1, False, False)

        End Select

        Dim exportimage As Bitmap = Nothing
        Dim eventarray() As ManualResetEvent = {asyncfileclosehandle, asyncfiledatahandle}

        Do

            ' The close handle is index 0, so a close request wins over pending data.
            If WaitHandle.WaitAny(eventarray) = 0 Then Exit Do

            ' The queue is shared with HandleSample, which runs under streamhandle when PassSample
            ' calls it, so Dequeue and the reset of the data handle use the same handle.
            streamhandle.WaitOne()

            Dim nextsample = asyncfilequeue.Dequeue
            If asyncfilequeue.Count = 0 Then asyncfiledatahandle.Reset()

            streamhandle.Set()

            ' Every sample is decoded, including ones the delay skips, and only the throttle below
            ' decides which results are saved.
            Dim latestimage = decoder.DecodeSampleBitmap(nextsample, Nothing, Nothing)

            If filetimestamp = 0 Then filetimestamp = nextsample.relativetimestamp

            If nextsample.relativetimestamp < filetimestamp Then Continue Do

            filetimestamp += (filedelay * TimeSpan.TicksPerMillisecond)

            If latestimage IsNot Nothing Then

                ' A failure to load the decoder output as a Bitmap leaves exportimage Nothing, so
                ' that sample writes no file and adds no count.
                Dim imagedata As New IO.MemoryStream(latestimage.bufferdata)

                Try
                    exportimage = New Bitmap(imagedata)
                Catch ex As Exception
                End Try

                If exportimage IsNot Nothing Then

                    filecount += 1
                    writesample(exportimage, filesavepath, filecount)
                    exportimage.Dispose()
                    exportimage = Nothing

                End If

            End If

            streamhandle.WaitOne()

            ' Stops after filenumber images, or once another path has closed the stream; in that
            ' case closefilestream has already run and is not repeated.
            If connected = False OrElse filecount = filenumber Then
                If connected Then closefilestream()
                streamhandle.Set()
                Exit Do
            End If

            streamhandle.Set()

        Loop

        decoder.Close()

    End Sub

    Private Sub writesample(sample As MediaSample, path As String, number As Integer)

        ' The file name is <imageid>-<serverid>-<deviceid>-<number>.jpg, for example
        ' cam-2-7-3.jpg; the dash after the image id is left out when there is no id.
        path = path & fileimageid & If(fileimageid = "", "", "-") & Converter.ToString(fileserverid) & "-" & Converter.ToString(streamdeviceid) & "-" & Converter.ToString(number) & ".jpg"

        Dim fs As IO.FileStream = Nothing

        Try
            fs = New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
            ' Writes the payload after the MediaSample header, datasize - HEADERSIZE bytes; open
            ' and write errors are ignored.
            fs.Write(sample.samplebuffer, MediaSample.HEADERSIZE, sample.datasize - MediaSample.HEADERSIZE)
        Catch ex As Exception
        End Try

        Try
            If fs IsNot Nothing Then fs.Close()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub writesample(sample As Bitmap, path As String, number As Integer)

        Dim imagedata As New IO.MemoryStream
        sample.Save(imagedata, jpeginfo, jpegparams)
        Dim buffer = imagedata.ToArray

        path = path & fileimageid & If(fileimageid = "", "", "-") & Converter.ToString(fileserverid) & "-" & Converter.ToString(streamdeviceid) & "-" & Converter.ToString(number) & ".jpg"

        Dim fs As IO.FileStream = Nothing

        Try
            fs = New IO.FileStream(path, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
            fs.Write(buffer, 0, buffer.Length)
        Catch ex As Exception
        End Try

        Try
            If fs IsNot Nothing Then fs.Close()
        Catch ex As Exception
        End Try

    End Sub

    Private Sub forcetimercallback(state As Object)

        streamhandle.WaitOne()

        If connected = False Then
            streamhandle.Set()
            Exit Sub
        End If

        ' Ends the export with whatever images exist if fewer than filenumber were written.
        If filecount < filenumber Then closefilestream()

        streamhandle.Set()

    End Sub

    Private Sub closefilestream()

        ' Each caller holds streamhandle here. Exported is raised on a thread-pool thread so its
        ' handlers run outside that section, and clearing connected makes Close, the timer and
        ' PassSample skip this stream afterwards.
        If asyncfileclosehandle IsNot Nothing Then asyncfileclosehandle.Set()
        ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Exported(Me, filesavepath, fileuserdata))
        forcetimer.Dispose()

        connected = False

    End Sub

End Class
