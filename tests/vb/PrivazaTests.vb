Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports belnotec
Imports solrenor
Imports privaza

Public Class PrivazaTests

    ' A camera on 127.0.0.1 answering each request with the text answer gives for its path and body; it keeps
    ' the path and body of every request.
    Private Class Camera
        Implements IDisposable
        Private listener As New HttpListener
        Private answer As Func(Of String, String, String)
        Public Requests As New List(Of String)
        Public Address As String

        Public Sub New(answer As Func(Of String, String, String))
            Me.answer = answer
            ' The HttpListener needs a fixed port in its prefix, so a TcpListener on port 0 lets
            ' the system pick a free loopback port, which is read back and released before the
            ' HttpListener binds it.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Address = "127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            listener.Prefixes.Add("http://" & Address & "/")
            listener.Start()
            ' The worker is a background thread, so a test that ends without disposing the camera
            ' does not keep the process alive.
            Dim worker As New Thread(AddressOf serve) With {.IsBackground = True}
            worker.Start()
        End Sub

        ''' <summary>
        ''' Requests are served one at a time in arrival order. The loop ends only when GetContext
        ''' throws, which is what Dispose causes by closing the listener.
        ''' </summary>
        Private Sub serve()
            Do
                Dim context As HttpListenerContext
                Try
                    context = listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                ' The whole body is read before answering, so the recorded request and the answer
                ' function both see the complete text.
                Dim body As String = New StreamReader(context.Request.InputStream).ReadToEnd()
                ' The record is the path and query, one space, then the body. The ONVIF test
                ' splits on the first space to get the path back.
                Dim request As String = context.Request.Url.PathAndQuery & " " & body
                SyncLock Requests
                    Requests.Add(request)
                End SyncLock
                ' The answer function runs outside the lock, so a slow answer never blocks WaitFor
                ' from reading Requests.
                Dim data As Byte() = Encoding.UTF8.GetBytes(answer(context.Request.Url.PathAndQuery, body))
                ' A request with an empty body, such as the Axis list GET, is answered as
                ' text/xml. A request with a body, such as a SOAP post, is answered as SOAP XML.
                context.Response.ContentType = If(body = "", "text/xml", "application/soap+xml; charset=utf-8")
                ' The length comes from the encoded bytes rather than the string, because UTF-8
                ' can take more than one byte per character.
                context.Response.ContentLength64 = data.Length
                context.Response.OutputStream.Write(data, 0, data.Length)
                context.Response.Close()
            Loop
        End Sub

        ''' <summary>
        ''' Polls 100 times with a 100 ms sleep, about ten seconds in all. It returns True as soon
        ''' as any recorded request contains text as a substring, so a partial path or a SOAP action
        ''' name is enough.
        ''' </summary>
        Public Function WaitFor(text As String) As Boolean
            For i As Integer = 1 To 100
                SyncLock Requests
                    If Requests.Exists(Function(r) r.Contains(text)) Then Return True
                End SyncLock
                Thread.Sleep(100)
            Next
            Return False
        End Function

        ''' <summary>
        ''' Closing the listener makes the pending GetContext in serve throw, which ends the worker
        ''' thread.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Close()
        End Sub
    End Class

    ' Runs the storage's 15 s pull tick three times, the count after which an idle storage asks for the list.
    Private Shared Sub pulltick(storage As Object)
        ' The tick is a private instance method, so it is found by reflection and invoked with
        ' Nothing as its one argument.
        Dim tick As MethodInfo = storage.GetType().GetMethod("edgepulltimercallback", BindingFlags.NonPublic Or BindingFlags.Instance)
        For i As Integer = 1 To 3
            tick.Invoke(storage, New Object() {Nothing})
        Next
    End Sub

    Private Shared Function newfolder() As String
        ' The "N" format gives the GUID without hyphens, so each test gets its own empty folder.
        ' Each test deletes that folder recursively at its end.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "privaza-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ' An MJPEG sample whose payload starts with marker, as the recorder hands it to the backup.
    Private Shared Function camerasample(marker As Byte, timestamp As Long) As MediaSample
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.MJPEG, 2, 64, timestamp, timestamp)
        ' Byte 40 of the buffer is the marker that the backup tests read back to tell which sample
        ' came out of the file.
        sample.samplebuffer(40) = marker
        Return sample
    End Function

    ' The same sample as a camera stores it, encrypted under the camera's AES-256 key.
    Private Shared Function encryptedsample(marker As Byte, timestamp As Long, keys()() As Byte) As MediaSample
        Dim sample As MediaSample = camerasample(marker, timestamp)
        Dim crypt As New MainCrypt(keys(0), keys(1), keys(2))
        Dim size As Integer
        ' EncryptSampleData returns a new buffer and reports the encrypted length through size.
        ' That length is kept in encryptsize, and the status is set to the same mode 4 that was
        ' passed to the call.
        sample.samplebuffer = crypt.EncryptSampleData(sample.samplebuffer, sample.datasize, 4, size, Nothing)
        crypt.Close()
        sample.encryptsize = size
        sample.encryptionstatus = 4
        Return sample
    End Function

    <Fact>
    Public Sub BackupWithPasswordIsReadBackByFileReplayEngine()
        Dim root As String = newfolder()
        ' The task is given the password already passed through EncryptStringToString, while the
        ' reader below gets the plain text.
        Dim task As New MediaBackupTask(1, 7, root, MainCrypt.EncryptStringToString("secret"), 2, New Date(2026, 3, 4, 10, 17, 30),
                                        3600, 0, 0, "", 4, "1 1 1 0")
        task.SetNames("Main/Server", "Door:Cam")
        ' SetNames drops '/' and ':' so the names can go into a file name. The start, 17 minutes
        ' past the hour, is rounded down to the half hour, giving "10-00". The S number follows
        ' the first constructor argument (1 here, 3 in the split test).
        Assert.Equal("10-00 S1 MainServer 2 DoorCam.galvefen", task.GetFile())
        Dim camerakeys(2)() As Byte
        ' Two password-derived key sets: the writer holds the "camera" set, and samples under the
        ' other set are ones it cannot decrypt.
        HashHelper.GetPasswordKeys("camera", camerakeys)
        Dim otherkeys(2)() As Byte
        HashHelper.GetPasswordKeys("stranger", otherkeys)

        ' The writer takes the camera's three keys to open incoming samples, and the task's key
        ' and status to encrypt what it stores.
        Dim writer As New ServerGALVEFENWriter(camerakeys(0), camerakeys(1), camerakeys(2), task.encryptkey, task.baseencryptionstatus)
        Dim folder As String = task.GetFolder()
        Dim target As String = folder & task.GetFile()
        Assert.Equal(0, writer.CreateFolder(folder))
        ' The bytes given to CreateFile come back from the header as dewarpinfodata.
        Assert.Equal(0, writer.CreateFile(target, New Byte() {7, 8, 9}))
        ' A plain sample and one encrypted under the writer's camera keys both return 0, meaning
        ' written.
        Assert.Equal(0, writer.WriteSample(camerasample(1, 1000L)))
        Assert.Equal(0, writer.WriteSample(encryptedsample(2, 2000L, camerakeys)))
        ' a sample under a key the writer does not hold is skipped and not counted
        Assert.Equal(1, writer.WriteSample(encryptedsample(3, 3000L, otherkeys)))
        writer.CloseFile()

        Dim reader As New FileReplayEngine(Nothing, 2, "secret", False)
        Dim header As GALVEFENFileHeader = reader.LoadHeader(target)
        Assert.True(header.isencrypted)
        ' Two, not three: the skipped sample is not counted in the header.
        Assert.Equal(2, header.samplecount)
        Assert.Equal(New Byte() {7, 8, 9}, header.dewarpinfodata)
        Assert.True(reader.ParseFileAsync(target))
        ' Samples come back in write order and decrypted, so each marker at byte 40 matches its
        ' sample. Nothing is returned once both have been read.
        Assert.Equal(CByte(1), reader.GetNextSample(False).samplebuffer(40))
        Assert.Equal(CByte(2), reader.GetNextSample(False).samplebuffer(40))
        Assert.Null(reader.GetNextSample(False))
        ' A reader with another password cannot parse the file, so ParseFileAsync returns False.
        Assert.False(New FileReplayEngine(Nothing, 2, "wrong", False).ParseFileAsync(target))
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub BackupWithoutPasswordIsWrittenInTheClear()
        Dim root As String = newfolder()
        ' An empty password gives the task an empty encryptkey, which the next line checks.
        Dim task As New MediaBackupTask(1, 7, root, "", 2, New Date(2026, 3, 4, 10, 45, 0), 600, 0, 0, "", 4, "0 0 0 0")
        Assert.Empty(task.encryptkey)
        Dim camerakeys(2)() As Byte
        HashHelper.GetPasswordKeys("camera", camerakeys)
        Dim target As String = task.GetFolder() & task.GetFile()

        ' no writer without an open file, and none that can read the camera's samples without its keys
        Dim nokeys(2)() As Byte
        HashHelper.GetEmptyKeys(nokeys)
        Dim keyless As New ServerGALVEFENWriter(nokeys(0), nokeys(1), nokeys(2), task.encryptkey, task.baseencryptionstatus)
        ' Before CreateFile has opened a file, WriteSample returns -1.
        Assert.Equal(-1, keyless.WriteSample(camerasample(1, 1000L)))
        Assert.Equal(0, keyless.CreateFolder(task.GetFolder()))
        Assert.Equal(0, keyless.CreateFile(target, Nothing))
        ' With empty keys the writer cannot decrypt the camera's sample, so it returns 1
        ' (skipped), as for the foreign key in the test above.
        Assert.Equal(1, keyless.WriteSample(encryptedsample(1, 1000L, camerakeys)))
        keyless.CloseFile()

        Dim writer As New ServerGALVEFENWriter(camerakeys(0), camerakeys(1), camerakeys(2), task.encryptkey, task.baseencryptionstatus)
        Assert.Equal(0, writer.CreateFile(target, Nothing))
        Assert.Equal(0, writer.WriteSample(encryptedsample(5, 1000L, camerakeys)))
        writer.CloseFile()

        Dim reader As New FileReplayEngine(Nothing, 2, "", False)
        Dim header As GALVEFENFileHeader = reader.LoadHeader(target)
        Assert.False(header.isencrypted)
        Assert.Equal(1, header.samplecount)
        Assert.True(reader.ParseFileAsync(target))
        Dim sample As MediaSample = reader.GetNextSample(False)
        ' The writer decrypted the sample with the camera keys and stored it unencrypted, so it is
        ' read back with status 0 and its marker intact.
        Assert.Equal(0, sample.encryptionstatus)
        Assert.Equal(CByte(5), sample.samplebuffer(40))
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub BackupTaskSplitsTheDownloadAtHalfHours()
        ' The start is 750 s before the next half hour, so the first chunk is 750 s long. That
        ' leaves 3600 − 750 = 2850 s for the chunks that follow.
        Dim task As New MediaBackupTask(3, 1, "/backup", "", 12, New Date(2026, 3, 4, 10, 17, 30), 3600, 0, 0, "", 4, "0 0 0 1")
        Assert.Equal(750, task.progresslastduration)
        ' Stamps count 10,000,000 per second: 750 s is 7,500,000,000 between the first and last
        ' stamp.
        Assert.Equal(750L * 10000000L, task.laststamp - task.firststamp)
        ' The folder joins the root, "S" with the first argument, a day folder and the fifth
        ' argument (12). It uses backslashes even after a root written with a forward slash.
        Assert.Equal("/backup\S3\2026-03-04\12\", task.GetFolder())
        Assert.Equal("10-00.galvefen", task.GetFile())
        ' Shift moves to the next chunk and returns True while time remains; this chunk is a full
        ' 1800 s half hour.
        Assert.True(task.Shift())
        Assert.Equal(1800, task.progresslastduration)
        Assert.Equal("10-30.galvefen", task.GetFile())
        ' a failed write keeps the chunk, so the same half hour is tried again
        task.writeerror = True
        Assert.True(task.Shift())
        Assert.Equal("10-30.galvefen", task.GetFile())
        task.writeerror = False
        Assert.True(task.Shift())
        ' The last chunk is the remainder: 3600 − 750 − 1800 = 1050 s.
        Assert.Equal(1050, task.progresslastduration)
        Assert.Equal("11-00.galvefen", task.GetFile())
        ' Once the whole duration has been covered, Shift returns False.
        Assert.False(task.Shift())
    End Sub

    <Fact>
    Public Sub BackupFrameFilterKeepsKeyframesAtTheFrameRate()
        ' With keyframes every 1,000,000, a filter built with 2 passes one keyframe every
        ' 5,000,000: at 1,000,000, then 6,000,000, and so on.
        Dim filter As New BackupFrameFilter(2)
        Dim key As MediaSample = camerasample(0, 0)
        Dim delta As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.H264OTHER, 2, 64, 0, 0)
        Dim passed As New List(Of Long)
        For t As Long = 1000000 To 20000000 Step 1000000
            key.relativetimestamp = t
            delta.relativetimestamp = t
            ' A delta frame never passes this filter, whatever its timestamp.
            Assert.False(filter.Filter(delta))
            If filter.Filter(key) Then passed.Add(t)
        Next
        Assert.Equal(New Long() {1000000, 6000000, 11000000, 16000000}, passed.ToArray())
        ' after a long gap the schedule restarts at the next keyframe instead of passing every one
        passed.Clear()
        ' After the gap from 16,000,000 to 90,000,000, the first keyframe passes and the 5,000,000
        ' spacing starts again from it: 90,000,000 and then 95,000,000.
        For t As Long = 90000000 To 99000000 Step 1000000
            key.relativetimestamp = t
            If filter.Filter(key) Then passed.Add(t)
        Next
        Assert.Equal(New Long() {90000000, 95000000}, passed.ToArray())
        ' A filter built with 0 passes everything, delta frames included.
        Assert.True(New BackupFrameFilter(0).Filter(delta))
    End Sub

    <Fact>
    Public Sub MapAtomEngineKeepsTheLowestIndexAndEvictsTheOldestThousand()
        Dim map As New MapAtomEngine
        ' For one key, here atom 1 with 3, the lowest value mapped wins: 60 does not replace 50,
        ' but 40 does.
        map.MapAtom(1, 3, 50)
        map.MapAtom(1, 3, 60)
        Assert.Equal(50, map.GetAtom(1, 3))
        map.MapAtom(1, 3, 40)
        Assert.Equal(40, map.GetAtom(1, 3))
        ' A key that was never mapped reads -1.
        Assert.Equal(-1, map.GetAtom(1, 4))
        ' Unmapping with the current value removes the mapping, so the key reads -1 again.
        map.UnmapAtom(1, 3, 40)
        Assert.Equal(-1, map.GetAtom(1, 3))
        ' After an unmap, RemapAtom sets a new value on that key. On key (2, 3), never mapped, it
        ' sets nothing.
        map.RemapAtom(1, 3, 45)
        Assert.Equal(45, map.GetAtom(1, 3))
        map.RemapAtom(2, 3, 45)
        Assert.Equal(-1, map.GetAtom(2, 3))

        ' This brings the map to 40,000 keys: atoms 2 to 40000, plus (1, 3).
        For atom As Integer = 2 To 40000
            map.MapAtom(atom, 3, atom)
        Next
        ' At 40,000 keys nothing has been evicted yet.
        Assert.Equal(45, map.GetAtom(1, 3))
        ' the 40001st key evicts the first thousand mapped, whatever their use since
        map.MapAtom(1, 5, 9)
        Assert.Equal(-1, map.GetAtom(1, 3))
        ' The thousand evicted are atoms 1 to 1000 in mapping order; atom 1001 keeps its value.
        Assert.Equal(-1, map.GetAtom(1000, 3))
        Assert.Equal(1001, map.GetAtom(1001, 3))
        Assert.Equal(9, map.GetAtom(1, 5))
        ' After UnmapAtoms(30000), the key of atom 30000 is gone and atom 29999 still reads its
        ' value.
        map.UnmapAtoms(30000)
        Assert.Equal(-1, map.GetAtom(30000, 3))
        Assert.Equal(29999, map.GetAtom(29999, 3))
    End Sub

    <Fact>
    Public Sub AxisEdgeStorageQueuesCompletedSDCardRecordingsOfItsSourceOldestFirst()
        ' Of the six entries only "early" and "late" are queued. "live" is still recording,
        ' "second" has source 2, "nas" is on another disk, and "bad" has a start time without the
        ' Z. "early" has no source attribute and is still taken.
        Dim list As String = "<?xml version=""1.0""?><root><recordings>" &
            "<recording diskid=""SD_DISK"" recordingid=""late"" starttime=""2026-03-04T10:10:00.25Z"" stoptime=""2026-03-04T10:20:00Z"" recordingstatus=""completed"" source=""1""/>" &
            "<recording diskid=""SD_DISK"" recordingid=""live"" starttime=""2026-03-04T10:20:00Z"" stoptime=""2026-03-04T10:30:00Z"" recordingstatus=""recording"" source=""1""/>" &
            "<recording diskid=""SD_DISK"" recordingid=""second"" starttime=""2026-03-04T08:00:00Z"" stoptime=""2026-03-04T08:10:00Z"" recordingstatus=""completed"" source=""2""/>" &
            "<recording diskid=""NAS"" recordingid=""nas"" starttime=""2026-03-04T08:00:00Z"" stoptime=""2026-03-04T08:10:00Z"" recordingstatus=""completed""/>" &
            "<recording diskid=""SD_DISK"" recordingid=""bad"" starttime=""2026-03-04T08:00:00"" stoptime=""2026-03-04T08:10:00Z"" recordingstatus=""completed""/>" &
            "<recording diskid=""SD_DISK"" recordingid=""early"" starttime=""2026-03-04T09:00:00Z"" stoptime=""2026-03-04T09:05:00Z"" recordingstatus=""completed""/>" &
            "</recordings></root>"
        Dim folder As String = newfolder()
        ' The camera answers every request with the same list.
        Using camera As New Camera(Function(page, body) list)
            Dim storage As New AxisEdgeStorage(folder & "/", 1, 4, camera.Address, "", "", 0, Nothing, 1, False)
            ' The storage is given a MainTimer before the ticks are run.
            storage.globaltimer = New dalbemex.MainTimer(0)
            pulltick(storage)
            Assert.True(camera.WaitFor("/axis-cgi/record/list.cgi?recordingid=all"))
            Dim queue As List(Of EdgeRecording) = Nothing
            ' The list is handled off the test thread, so the private queue field is polled for up
            ' to about five seconds until it has entries.
            For i As Integer = 1 To 50
                queue = CType(GetType(AxisEdgeStorage).GetField("currentedgelist", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(storage), List(Of EdgeRecording))
                If queue.Count > 0 Then Exit For
                Thread.Sleep(100)
            Next
            ' The queue is in start order, so "early" comes first even though "late" is listed
            ' before it.
            Assert.Equal(New String() {"early", "late"}, queue.ConvertAll(Function(r) r.id).ToArray())
            ' The quarter second in the start time is kept, and the stamp is the UTC file time of
            ' that instant.
            Assert.Equal(New Date(2026, 3, 4, 10, 10, 0, DateTimeKind.Utc).AddMilliseconds(250).ToFileTimeUtc(), queue(1).starttimestamp)
            ' The storage is closed while the camera still answers; the Using block disposes the
            ' camera afterwards.
            storage.Close()
        End Using
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub ONVIFEdgeStorageReplaysOnlyStoppedRecordingsWithASecondOfNewMedia()
        ' Wraps a body in a SOAP 1.2 envelope that also declares the tt schema prefix, which every
        ' answer below uses.
        Dim envelope As Func(Of String, String) = Function(body) "<env:Envelope xmlns:env=""http://www.w3.org/2003/05/soap-envelope"" xmlns:tt=""http://www.onvif.org/ver10/schema"">" &
                                                     "<env:Body>" & body & "</env:Body></env:Envelope>"
        ' Builds a recording information answer from a token, an earliest time and a status. The
        ' latest time is the same for every token.
        Dim information As Func(Of String, String, String, String) = Function(token, start, status) envelope(
            "<tse:GetRecordingInformationResponse xmlns:tse=""http://www.onvif.org/ver10/search/wsdl""><tse:RecordingInformation>" &
            "<tt:RecordingToken>" & token & "</tt:RecordingToken><tt:EarliestRecording>" & start & "</tt:EarliestRecording>" &
            "<tt:LatestRecording>2026-03-04T10:00:00Z</tt:LatestRecording><tt:RecordingStatus>" & status & "</tt:RecordingStatus>" &
            "</tse:RecordingInformation></tse:GetRecordingInformationResponse>")
        ' The order of tests matters. GetRecordings is matched first. A body naming "short" gets
        ' short's information, any other information request gets long's, and everything else gets
        ' the replay URI.
        Dim answer As Func(Of String, String, String) =
            Function(page, body)
                If body.Contains("GetRecordings") Then
                    Return envelope("<trc:GetRecordingsResponse xmlns:trc=""http://www.onvif.org/ver10/recording/wsdl"">" &
                                    "<trc:RecordingItem><tt:RecordingToken>short</tt:RecordingToken></trc:RecordingItem>" &
                                    "<trc:RecordingItem><tt:RecordingToken>long</tt:RecordingToken></trc:RecordingItem>" &
                                    "<trc:RecordingItem><tt:RecordingToken>live</tt:RecordingToken></trc:RecordingItem>" &
                                    "</trc:GetRecordingsResponse>")
                ElseIf body.Contains(">short<") Then
                    ' short ends half a second after it starts, less than the second of media a
                    ' replay needs.
                    Return information("short", "2026-03-04T09:59:59.5Z", "Stopped")
                ElseIf body.Contains("GetRecordingInformation") Then
                    ' long has an hour of media and is stopped, so it is the one replayed.
                    Return information("long", "2026-03-04T09:00:00Z", "Stopped")
                Else
                    Return envelope("<trp:GetReplayUriResponse xmlns:trp=""http://www.onvif.org/ver10/replay/wsdl""><trp:Uri>rtsp://10.0.0.9/replay/long</trp:Uri></trp:GetReplayUriResponse>")
                End If
            End Function
        Dim folder As String = newfolder()
        Using camera As New Camera(answer)
            Dim storage As New ONVIFEdgeStorage(folder & "/", 1, 5, camera.Address, "", "", 0, Nothing, 1, False, 0, Nothing)
            storage.globaltimer = New dalbemex.MainTimer(0)
            ' These three paths are the ones the assertion below expects, in call order.
            storage.SetServices("/onvif/recording", "/onvif/search", "/onvif/replay")
            pulltick(storage)
            Assert.True(camera.WaitFor("GetReplayUri"))
            storage.Close()
            ' Only records whose body holds a SOAP envelope are kept; the path is the text before
            ' the first space.
            Dim soap As List(Of String) = camera.Requests.FindAll(Function(r) r.Contains("Envelope"))
            Assert.Equal(New String() {"/onvif/recording", "/onvif/search", "/onvif/search", "/onvif/replay"},
                         soap.ConvertAll(Function(r) r.Substring(0, r.IndexOf(" "c))).ToArray())
            ' The second request asks search for short's information, and the fourth asks replay
            ' for long's URI with RTP-Unicast streaming.
            Assert.Contains(">short<", soap(1))
            Assert.Contains(">long<", soap(3))
            Assert.Contains("RTP-Unicast", soap(3))
            ' both tokens keep a download context, so a later list resumes after what was fetched
            Assert.True(storage.GetDownloadStore().ContainsKey("short"))
            Assert.True(storage.GetDownloadStore().ContainsKey("long"))
        End Using
        Directory.Delete(folder, True)
    End Sub

    ' A video sample of the device recorded at timestamp, as the record streams pass it; its payload starts with marker.
    Private Shared Function recordsample(subtype As Short, deviceid As Short, marker As Byte, timestamp As Long) As MediaSample
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, subtype, deviceid, 64, timestamp, timestamp)
        ' The marker goes at HEADERSIZE; the replay tests read it back as the first byte of what
        ' is sent.
        sample.samplebuffer(MediaSample.HEADERSIZE) = marker
        Return sample
    End Function

    ' A replay viewer connection that keeps the markers of the samples the recorder sends it.
    Private Class ReplayViewer : Inherits pelbera.cMediaSender
        ''' <summary>
        ''' Markers are kept in the order the recorder calls SendSample. Returning True reports each
        ''' send as done.
        ''' </summary>
        Public Markers As New List(Of Byte)
        Public Overrides Function SendSample(sample As MediaSample) As Boolean
            Markers.Add(sample.samplebuffer(MediaSample.HEADERSIZE))
            Return True
        End Function
    End Class

    <Fact>
    Public Sub RecorderReplaysThePictureOfTheDeviceAtTheRequestedTimeToTheWebSocket()
        Dim root As String = newfolder()
        Dim recorder As New MediaRecorder(root)
        For i As Integer = 1 To 3
            ' Devices 3 and 4 each get three samples, one every 10,000,000. The markers are 1 to 3
            ' for device 3 and 11 to 13 for device 4, all queued at priority 0.
            Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.MJPEG, 3, CByte(i), i * 10000000L), 0))
            Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.MJPEG, 4, CByte(10 + i), i * 10000000L), 0))
        Next
        recorder.Close()

        ' read back from the store by a new recorder, as after a restart
        Dim replay As New MediaRecorder(root)
        ' A loopback TCP pair: the accepted server socket becomes the websocket, and the client
        ' end reads what the recorder sends.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Using client As New TcpClient()
            client.Connect(IPAddress.Loopback, CType(listener.LocalEndpoint, IPEndPoint).Port)
            ' The timeout makes a frame that never comes fail the read instead of hanging the
            ' test.
            client.ReceiveTimeout = 10000
            Dim websocket As New StateWebSocket With {.socket = listener.AcceptSocket()}
            websocket.CreateSender(False)
            Dim context As New MediaReplayContext(websocket)
            Dim stream As NetworkStream = client.GetStream()
            ' nothing was recorded before the first second; then the picture at or before each time, by device
            replay.LoadSample(3, 5000000L, 1, 1, 0, 0, False, False, context)
            ' Each entry is the device, the time and the expected marker. Device 3 at 25,000,000
            ' finds its 20,000,000 sample (2), device 4 at 35,000,000 finds 30,000,000 (13), and
            ' device 3 at exactly 10,000,000 finds marker 1.
            For Each request As Long() In {New Long() {3, 25000000L, 2}, New Long() {4, 35000000L, 13}, New Long() {3, 10000000L, 1}}
                replay.LoadSample(CShort(request(0)), request(1), 1, 1, 0, 0, False, False, context)
                Dim header(1) As Byte
                Assert.Equal(2, stream.Read(header, 0, 2))
                ' By the WebSocket standard, 0x82 is a final binary frame. The next byte, 64, is
                ' an unmasked payload length small enough to need no extended length field.
                Assert.Equal(&H82, CInt(header(0)))
                Assert.Equal(64, CInt(header(1)))
                Dim payload(63) As Byte
                Dim got As Integer = 0
                ' A socket read may return fewer bytes than asked, so reads repeat until all 64
                ' have arrived.
                Do While got < 64
                    got += stream.Read(payload, got, 64 - got)
                Loop
                Assert.Equal(CByte(request(2)), payload(0))
            Next
            websocket.CloseSender()
        End Using
        listener.Stop()
        replay.Close()
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub RecorderKeepsTheKeyframeChainAndReplaysForwardWithoutRepeats()
        Dim root As String = newfolder()
        Dim recorder As New MediaRecorder(root)
        ' a delta frame before any keyframe is refused, so the record stream resyncs
        Assert.Equal(-1, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264OTHER, 5, 0, 9L), 0))
        ' The keyframe at 10 starts a chain, and the deltas at 11 and 12 join it.
        Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264KEY, 5, 1, 10L), 0))
        Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264OTHER, 5, 2, 11L), 0))
        Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264OTHER, 5, 3, 12L), 0))
        ' a live sample older than the newest is refused; a flushed pre-alarm buffer (priority 1) may reach back
        Assert.Equal(-1, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264OTHER, 5, 9, 11L), 0))
        ' At priority 1 a keyframe at 5 and a delta at 6 are accepted, though both are older than
        ' the newest sample at 12.
        Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264KEY, 5, 4, 5L), 1))
        Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264OTHER, 5, 5, 6L), 1))

        ' a picture comes with the frames from its keyframe on
        Dim viewer As New ReplayViewer
        ' FORCETIME at 12 sends the chain from the keyframe at 10 through 12: markers 1, 2, 3.
        recorder.LoadSample(5, 12L, 1, LOADSAMPLEOPTIONS.FORCETIME, 0, 0, False, False, New MediaReplayContext(viewer))
        Assert.Equal(New Byte() {1, 2, 3}, viewer.Markers.ToArray())
        viewer.Markers.Clear()
        ' At 7 the chain starts at the reached-back keyframe at 5 and includes its delta at 6:
        ' markers 4, 5.
        recorder.LoadSample(5, 7L, 1, LOADSAMPLEOPTIONS.FORCETIME, 0, 0, False, False, New MediaReplayContext(viewer))
        Assert.Equal(New Byte() {4, 5}, viewer.Markers.ToArray())

        ' forward replay sends only what the context has not had
        viewer.Markers.Clear()
        ' One context is shared by the three calls, so it carries what has already been sent from
        ' one call to the next.
        Dim context As New MediaReplayContext(viewer)
        recorder.LoadSample(5, 11L, 1, 0, 0, 0, False, False, context)
        recorder.LoadSample(5, 12L, 1, 0, 0, 0, False, False, context)
        recorder.LoadSample(5, 12L, 1, 0, 0, 0, False, False, context)
        ' Across the calls at 11, 12 and 12 again, each of 1, 2, 3 is sent once; the repeated
        ' request adds nothing.
        Assert.Equal(New Byte() {1, 2, 3}, viewer.Markers.ToArray())
        recorder.Close()
        Directory.Delete(root, True)
    End Sub

    <Fact>
    Public Sub RecorderRefusesSamplesWhileItsStoreCannotBeWrittenAndResumesAtAKeyframe()
        Dim root As String = newfolder()
        ' A file sits where the store folder should be, so the recorder cannot write its store.
        Dim blocked As String = Path.Combine(root, "store")
        File.WriteAllText(blocked, "not a folder")
        Dim recorder As New MediaRecorder(blocked)
        ' While the store path is a file, even a keyframe is refused.
        Assert.Equal(-1, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264KEY, 2, 1, 10L), 0))
        File.Delete(blocked)
        ' With the file gone, a delta frame is still refused, because recording resumes only at a
        ' keyframe.
        Assert.Equal(-1, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264OTHER, 2, 2, 11L), 0))
        ' The next keyframe is accepted and restarts recording.
        Assert.Equal(0, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264KEY, 2, 3, 12L), 0))
        recorder.Close()
        ' After Close, every sample is refused, keyframes included.
        Assert.Equal(-1, recorder.QueueSample(recordsample(SAMPLEVIDEOSUBTYPE.H264KEY, 2, 4, 13L), 0))
        Directory.Delete(root, True)
    End Sub

End Class
