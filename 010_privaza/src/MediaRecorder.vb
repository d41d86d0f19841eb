Imports System.IO
Imports belnotec
Imports pelbera

''' <summary>
''' Records the samples of the record streams, one folder per device under rootpath: media.dat
''' holds the samples as they arrive (header and data, encryptsize bytes each) and index.dat one
''' MediaIndex entry per video sample, ordered by time. A position is cycle 1 and the byte offset
''' in media.dat. LoadSample reads back by device and time into a replay context.
''' </summary>
Partial Public Class MediaRecorder

    Private Const MEDIAFILE As String = "media.dat"
    Private Const INDEXFILE As String = "index.dat"
    Private Const MEDIACYCLE As Long = 1

    ''' <summary>
    ''' syncmediaposition is the device's last keyframe written; Reset until there is one.
    ''' eventstarts holds the record events of its last picture in time order with the time of their
    ''' first, eventtimestamp the time of that picture.
    ''' </summary>
    Private Class RecordDevice
        Public mediastream As FileStream
        Public indexstream As FileStream
        Public lasttimestamp As Long
        Public synctimestamp As Long
        Public syncmediaposition As MediaPosition
        Public eventstarts As New Dictionary(Of Integer, Long)
        Public eventtimestamp As Long
    End Class

    Private recorderrootpath As String
    Private recorderdevices As New Dictionary(Of Short, RecordDevice)
    Private recorderclosed As Boolean
    Private recorderindex As Integer

    ''' <summary>
    ''' index is the recorder's entry in the record event lists of the samples (eventdynamiclists).
    ''' </summary>
    Public Sub New(ByVal rootpath As String, Optional ByVal index As Integer = 0)
        recorderrootpath = rootpath
        recorderindex = index
    End Sub

    ''' <summary>
    ''' Returns 0 when the sample is written and -1 when it is dropped: video before a keyframe of
    ''' the device, a live (priority 0) sample older than the newest written, or a store that cannot
    ''' be opened or written. A failed write drops the keyframe, so the caller resyncs. Priority 1
    ''' (a flushed buffer) may reach back past live samples; its index entries are inserted in time.
    ''' </summary>
    Public Function QueueSample(ByVal sample As MediaSample, ByVal priority As Integer) As Integer

        Dim device As RecordDevice = getdevice(sample.deviceid)
        If device Is Nothing Then Return -1

        SyncLock device

            If device.mediastream Is Nothing Then Return -1
            If priority = 0 AndAlso sample.absolutetimestamp < device.lasttimestamp Then RaiseEvent VerifyTimestamp(Me, sample.deviceid, sample.absolutetimestamp, device.lasttimestamp) : Return -1

            Dim isvideo As Boolean = (sample.mediatype = SAMPLEMEDIATYPE.VIDEO)
            If isvideo AndAlso Not sample.videokeyframe AndAlso Not device.syncmediaposition.IsValid() Then Return -1

            Try
                Dim position As New MediaPosition(MEDIACYCLE, device.mediastream.Seek(0, SeekOrigin.End))
                device.mediastream.Write(sample.samplebuffer, 0, sample.encryptsize)
                device.mediastream.Flush()

                If isvideo Then
                    If sample.videokeyframe Then
                        device.synctimestamp = sample.absolutetimestamp
                        device.syncmediaposition = position
                    End If
                    Dim count As Integer = CInt(device.indexstream.Length \ MediaIndex.SIZE)
                    Dim offset As Integer = findentry(device.indexstream, count, sample.absolutetimestamp)
                    Dim entry As New MediaIndex(offset, sample.deviceid, sample.absolutetimestamp, position, device.synctimestamp, device.syncmediaposition)
                    writeentry(device.indexstream, count, entry)
                    recordevents(device, sample)
                End If
            Catch ex As Exception
                device.syncmediaposition.Reset()
                RaiseEvent DiskStatus(Me, recorderrootpath, 1)
                Return -1
            End Try

            If sample.absolutetimestamp > device.lasttimestamp Then device.lasttimestamp = sample.absolutetimestamp

        End SyncLock

        Return 0

    End Function

    ''' <summary>
    ''' Sends the video sample recorded at or before timestamp to the context, with the samples from
    ''' its keyframe on. Without FORCETIME (forward replay) a context that already got part of that
    ''' chain gets only the samples after it, and nothing when it got this sample. The context keeps
    ''' the position of the last sample sent. Action data is removed from plain samples unless
    ''' loadmetadata; samples are sent as stored, encrypted ones encrypted. Nothing is
    ''' sent when the device has no recording at that time. 019 passes 0, 0 and False for the three
    ''' reserved values.
    ''' </summary>
    Public Sub LoadSample(ByVal deviceid As Short, ByVal timestamp As Long, ByVal connectionid As Long, ByVal loadflags As Integer,
                          ByVal reserved1 As Integer, ByVal reserved2 As Integer, ByVal reserved3 As Boolean,
                          ByVal loadmetadata As Boolean, ByVal context As MediaReplayContext)

        Dim device As RecordDevice = Nothing
        SyncLock recorderdevices
            recorderdevices.TryGetValue(deviceid, device)
        End SyncLock

        Dim folder As String = Path.Combine(recorderrootpath, deviceid.ToString())
        Dim samples As New List(Of MediaSample)

        SyncLock If(device, New Object)
            Try
                Using indexstream As New FileStream(Path.Combine(folder, INDEXFILE), FileMode.Open, FileAccess.Read, FileShare.ReadWrite),
                      mediastream As New FileStream(Path.Combine(folder, MEDIAFILE), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

                    Dim offset As Integer = findentry(indexstream, CInt(indexstream.Length \ MediaIndex.SIZE), timestamp) - 1
                    If offset < 0 Then Exit Sub
                    Dim data(MediaIndex.SIZE - 1) As Byte
                    indexstream.Seek(CLng(offset) * MediaIndex.SIZE, SeekOrigin.Begin)
                    If indexstream.Read(data, 0, MediaIndex.SIZE) < MediaIndex.SIZE Then Exit Sub
                    Dim entry As MediaIndex = MediaIndex.FromData(0, deviceid, data)
                    If Not entry.exactmediaposition.IsValid() OrElse Not entry.syncmediaposition.IsValid() Then Exit Sub

                    Dim pointer As Long = entry.syncmediaposition.mediapointer
                    Dim exact As Long = entry.exactmediaposition.mediapointer
                    If (loadflags And LOADSAMPLEOPTIONS.FORCETIME) = 0 AndAlso context.videomediacycle = MEDIACYCLE AndAlso
                       context.videomediapointer >= pointer AndAlso context.videomediapointer <= exact Then
                        If context.videomediapointer = exact Then Exit Sub
                        Dim sent As MediaSample = readsample(mediastream, context.videomediapointer)
                        If sent Is Nothing Then Exit Sub
                        pointer = context.videomediapointer + sent.encryptsize
                    End If

                    Do While pointer <= exact
                        Dim sample As MediaSample = readsample(mediastream, pointer)
                        If sample Is Nothing Then Exit Sub
                        samples.Add(sample)
                        pointer += sample.encryptsize
                    Loop
                    context.videomediacycle = MEDIACYCLE
                    context.videomediapointer = exact
                End Using
            Catch ex As Exception
                Exit Sub
            End Try
        End SyncLock

        For Each sample As MediaSample In samples
            If sample.IsAction AndAlso Not loadmetadata AndAlso sample.encryptionstatus = 0 Then
                sample.ApplyAction()
                sample.ResetAction()
            End If
            If Not context.mediasender Is Nothing Then
                context.mediasender.SendSample(sample)
            ElseIf Not context.websocket Is Nothing Then
                sendwebsocket(context, sample)
            End If
        Next

    End Sub

    Public Sub Close()
        SyncLock recorderdevices
            recorderclosed = True
            closedevices()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Opens the device's files on first use. On failure DiskStatus tells it and nothing is kept,
    ''' so the next sample tries again. New time order and keyframe chains start after every open.
    ''' </summary>
    Private Function getdevice(ByVal deviceid As Short) As RecordDevice
        Dim device As RecordDevice = Nothing
        SyncLock recorderdevices
            If recorderclosed Then Return Nothing
            If recorderdevices.TryGetValue(deviceid, device) Then Return device
            Dim folder As String = Path.Combine(recorderrootpath, deviceid.ToString())
            device = New RecordDevice
            Try
                Directory.CreateDirectory(folder)
                device.mediastream = New FileStream(Path.Combine(folder, MEDIAFILE), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
                device.indexstream = New FileStream(Path.Combine(folder, INDEXFILE), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.Read)
                ' A partly written last entry is cut off.
                device.indexstream.SetLength(device.indexstream.Length - device.indexstream.Length Mod MediaIndex.SIZE)
            Catch ex As Exception
                safeclose(device.mediastream)
                safeclose(device.indexstream)
                RaiseEvent DiskStatus(Me, recorderrootpath, 1)
                Return Nothing
            End Try
            recorderdevices.Add(deviceid, device)
        End SyncLock
        Return device
    End Function

    ''' <summary>
    ''' Stops the device's record events that the record stream's event list no longer holds: the
    ''' list changes when a record event stops, also where the device records no picture after it.
    ''' </summary>
    Public Sub UpdateEvents(ByVal deviceid As Short, ByVal eventlist As List(Of Integer))
        Dim device As RecordDevice = Nothing
        SyncLock recorderdevices
            If Not recorderdevices.TryGetValue(deviceid, device) Then Exit Sub
        End SyncLock
        SyncLock device
            stopevents(deviceid, device, eventlist)
        End SyncLock
    End Sub

    ''' <summary>
    ''' RecordEvent tells a record event of the picture's list when the device's first picture under
    ''' it is written (stop -1), and its stop, the time of its last picture, when the event leaves
    ''' the list. A picture older than the device's last sample (an upload) leaves them alone.
    ''' </summary>
    Private Sub recordevents(ByVal device As RecordDevice, ByVal sample As MediaSample)
        If sample.absolutetimestamp < device.lasttimestamp Then Exit Sub
        Dim current As List(Of Integer) = If(sample.eventdynamiclists(recorderindex), New List(Of Integer))
        stopevents(sample.deviceid, device, current)
        For Each eventid As Integer In current
            If device.eventstarts.ContainsKey(eventid) Then Continue For
            device.eventstarts.Add(eventid, sample.absolutetimestamp)
            RaiseEvent RecordEvent(Me, sample.deviceid, eventid, sample.absolutetimestamp, -1)
        Next
        device.eventtimestamp = sample.absolutetimestamp
    End Sub

    Private Sub stopevents(ByVal deviceid As Short, ByVal device As RecordDevice, ByVal current As List(Of Integer))
        For Each eventid As Integer In New List(Of Integer)(device.eventstarts.Keys)
            If current.Contains(eventid) Then Continue For
            RaiseEvent RecordEvent(Me, deviceid, eventid, device.eventstarts(eventid), device.eventtimestamp)
            device.eventstarts.Remove(eventid)
        Next
    End Sub

    ''' <summary>
    ''' Returns how many of the count entries have a timestamp at or before timestamp.
    ''' </summary>
    Private Shared Function findentry(ByVal indexstream As FileStream, ByVal count As Integer, ByVal timestamp As Long) As Integer
        Dim low As Integer = 0
        Dim high As Integer = count
        Dim data(7) As Byte
        Do While low < high
            Dim middle As Integer = (low + high) \ 2
            indexstream.Seek(CLng(middle) * MediaIndex.SIZE, SeekOrigin.Begin)
            indexstream.Read(data, 0, 8)
            If BitConverter.ToInt64(data, 0) <= timestamp Then
                low = middle + 1
            Else
                high = middle
            End If
        Loop
        Return low
    End Function

    ''' <summary>
    ''' Appends the entry, or inserts it before the later entries that a flushed buffer reaches back
    ''' past.
    ''' </summary>
    Private Shared Sub writeentry(ByVal indexstream As FileStream, ByVal count As Integer, ByVal entry As MediaIndex)
        Dim position As Long = CLng(entry.indexoffset) * MediaIndex.SIZE
        Dim tail((count - entry.indexoffset) * MediaIndex.SIZE - 1) As Byte
        indexstream.Seek(position, SeekOrigin.Begin)
        indexstream.Read(tail, 0, tail.Length)
        Dim split As New SplitStream(tail, 0)
        split.Write(entry.ToData(), 0, MediaIndex.SIZE)
        Dim data() As Byte = split.ToArray()
        indexstream.Seek(position, SeekOrigin.Begin)
        indexstream.Write(data, 0, data.Length)
        indexstream.Flush()
    End Sub

    Private Shared Function readsample(ByVal mediastream As FileStream, ByVal pointer As Long) As MediaSample
        Dim header(MediaSample.HEADERSIZE - 1) As Byte
        mediastream.Seek(pointer, SeekOrigin.Begin)
        If mediastream.Read(header, 0, header.Length) < header.Length Then Return Nothing
        Dim sample As MediaSample = MediaSample.FromHeader(header, SAMPLEMEDIATYPE.ANY)
        If sample Is Nothing Then Return Nothing
        Dim rest As Integer = sample.encryptsize - MediaSample.HEADERSIZE
        If mediastream.Read(sample.samplebuffer, MediaSample.HEADERSIZE, rest) < rest Then Return Nothing
        Return sample
    End Function

    ''' <summary>
    ''' MJPEG goes out as the raw picture; H.264, H.265 and AV1 as an MP4 header once per context,
    ''' then one fragment per sample. Audio and other types are not sent.
    ''' </summary>
    Private Shared Sub sendwebsocket(ByVal context As MediaReplayContext, ByVal sample As MediaSample)
        If sample.mediatype <> SAMPLEMEDIATYPE.VIDEO Then Exit Sub
        Select Case MediaSample.GetVideoType(sample.videosubtype)
            Case SAMPLEVIDEOTYPE.MJPEG
                context.websocket.QueueBinaryMessage(sample.samplebuffer, sample.datasize - MediaSample.HEADERSIZE, MediaSample.HEADERSIZE)
            Case SAMPLEVIDEOTYPE.H264, SAMPLEVIDEOTYPE.H265, SAMPLEVIDEOTYPE.AV1
                If context.mp4sink Is Nothing Then context.mp4sink = New MediaMP4Sink(MP4SINKMODES.REPLAY)
                Dim absolutetimestamp As Long = sample.absolutetimestamp
                If context.mp4init = False Then
                    Dim headerfragment = context.mp4sink.GetMediaHeaderFragment(sample, Nothing)
                    If headerfragment Is Nothing Then Exit Sub
                    If context.websocket.QueueBinaryMessage({New WebDataChunk(absolutetimestamp, context.mp4sink.configdata), New WebDataChunk(headerfragment, headerfragment.Length, &H0)}) = False Then Exit Sub
                    context.mp4init = True
                End If
                Dim fragment = context.mp4sink.GetVideoDataFragment(sample, absolutetimestamp, -1, -1)
                If fragment Is Nothing Then Exit Sub
                context.websocket.QueueBinaryMessage({New WebDataChunk(absolutetimestamp, context.mp4sink.configdata), New WebDataChunk(fragment, fragment.Length, &H0)})
        End Select
    End Sub

    Private Shared Sub safeclose(ByVal stream As Stream)
        Try
            If Not stream Is Nothing Then stream.Close()
        Catch ex As Exception
        End Try
    End Sub

End Class
