Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text
Imports System.Threading
Imports belnotec
Imports pelbera
Imports priraren
Imports zalvatra

Public Class ZalvatraTests

    ''' <summary>
    ''' Upper bound in milliseconds for every socket read, poll loop and event wait, so a hanging
    ''' component fails the test instead of blocking it forever.
    ''' </summary>
    Private Const WAIT As Integer = 8000

    ''' <summary>
    ''' The keys hold the bytes 1..16, 1..24 and 1..32; each cMatrix gets them, and so does the
    ''' MainCrypt that decrypts what a viewer receives, so both sides share the same keys.
    ''' </summary>
    Private Shared ReadOnly key128 As Byte() = Enumerable.Range(1, 16).Select(Function(i) CByte(i)).ToArray()
    Private Shared ReadOnly key192 As Byte() = Enumerable.Range(1, 24).Select(Function(i) CByte(i)).ToArray()
    Private Shared ReadOnly key256 As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()

    Private Shared Function TempFolder() As String
        ' A GUID without hyphens makes the folder unique per call, and the trailing separator lets
        ' callers append file names directly with &.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "zalvatra" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' Draws a 24-bit bitmap with a red top half and a blue bottom half and returns it as JPEG
    ''' bytes; tests compare these exact bytes with what the camera delivers, so the same array must
    ''' be used for both.
    ''' </summary>
    Private Shared Function EncodeJpeg(width As Integer, height As Integer) As Byte()
        Using bitmap As New Bitmap(width, height, PixelFormat.Format24bppRgb)
            Using g As Graphics = Graphics.FromImage(bitmap)
                g.Clear(Color.Blue)
                g.FillRectangle(Brushes.Red, 0, 0, width, height \ 2)
            End Using
            Using stream As New MemoryStream
                bitmap.Save(stream, ImageFormat.Jpeg)
                Return stream.ToArray()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' the camera of a device as 019 makes it for brand "fake": one JPEG (folder\fake.jpg) a second
    ''' </summary>
    Private Shared Function FakeCamera(timer As dalbemex.MainTimer, deviceid As Short, folder As String, jpeg As Byte()) As FakeMJPEGParser
        ' The parser reads fake.jpg from the folder it is given, so the file is written before the
        ' parser is built.
        File.WriteAllBytes(folder & "fake.jpg", jpeg)
        Dim parser As New FakeMJPEGParser("127.0.0.1", "", "", 5000, 0, deviceid, 0, timer, 80, folder)
        parser.InjectCustomParams(0, 0, 0, 0, 0)
        Return parser
    End Function

    ''' <summary>
    ''' the file source of a device (brand "file"): replays a two-second H.264 MP4 in real time
    ''' </summary>
    Private Shared Function H264FileSource(timer As dalbemex.MainTimer, deviceid As Short, folder As String) As FileParser
        ' Requires ffmpeg on the PATH: it renders a 64x48 test pattern at 10 frames a second for 2
        ' s, which gives 20 frames of baseline H.264 with a key frame every 5 frames, written to
        ' clip.mp4 in the folder.
        Dim encoder As Process = Process.Start(New ProcessStartInfo("ffmpeg", "-loglevel error -f lavfi -i testsrc=size=64x48:rate=10 -t 2 -c:v libx264 -profile:v baseline -pix_fmt yuv420p -g 5 """ & folder & "clip.mp4""") With {.UseShellExecute = False})
        ' The clip must be fully written before FileParser opens the folder.
        encoder.WaitForExit()
        Return New FileParser(timer, deviceid, 0, "file://" & folder.TrimEnd(Path.DirectorySeparatorChar), 0, "", False)
    End Function

    ''' <summary>
    ''' Receive may return fewer bytes than asked for, so the loop repeats until count bytes have
    ''' arrived; 0 means the peer closed and raises EndOfStreamException, and a read idle longer
    ''' than WAIT throws a SocketException.
    ''' </summary>
    Private Shared Function ReadExactly(socket As Socket, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer
        socket.ReceiveTimeout = WAIT
        While offset < count
            Dim n As Integer = socket.Receive(data, offset, count - offset, SocketFlags.None)
            If n = 0 Then Throw New EndOfStreamException()
            offset += n
        End While
        Return data
    End Function

    ''' <summary>
    ''' Same loop for streams; here the timeout comes from whoever owns the stream, such as a
    ''' TcpClient whose ReceiveTimeout was set.
    ''' </summary>
    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer
        While offset < count
            Dim n As Integer = stream.Read(data, offset, count - offset)
            If n = 0 Then Throw New EndOfStreamException()
            offset += n
        End While
        Return data
    End Function

    ''' <summary>
    ''' Polls every 20 ms until the condition holds or WAIT has passed; a timeout returns silently,
    ''' so callers assert the condition afterwards.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean))
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.ElapsedMilliseconds < WAIT
            Thread.Sleep(20)
        End While
    End Sub

    <Fact>
    Public Sub UnicastViewerGetsTheCameraSamplesEncryptedWithTheChannelKey()
        Dim timer As New dalbemex.MainTimer(0)
        Dim netmanager As New cNetManager
        netmanager.Open(timer)
        Dim folder As String = TempFolder()
        ' Tests that hand the matrix raw sockets also give it a cNetManager; the WebSocket, DLNA
        ' and file tests leave it unset.
        Dim matrix As New cMatrix(timer, Nothing, 0, folder, key128, key192, key256) With {.netmanager = netmanager}
        ' Port 0 lets the system pick a free loopback port; the accepted server end goes to the
        ' matrix, while the viewer socket plays the remote client.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim viewer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            Dim jpeg As Byte() = EncodeJpeg(32, 24)
            ' Channel 5 is opened with 1, and the samples later arrive with encryption status 1;
            ' the tests that read plain samples open their channels with 0.
            matrix.OpenChannel(5, 1)
            Dim camera As FakeMJPEGParser = FakeCamera(timer, 5, folder, jpeg)
            ' The camera becomes stream 0 of device 5 before any viewer exists.
            matrix.SetVideoParserReference(5, 0, camera)

            viewer.Connect(CType(listener.LocalEndpoint, IPEndPoint))
            ' AddSocket returns 0 on success and sends the new connection id to the peer as 8
            ' bytes, which BitConverter reads back.
            Assert.Equal(0, matrix.AddSocket(listener.AcceptSocket()))
            Dim id As Long = BitConverter.ToInt64(ReadExactly(viewer, 8), 0)
            ' a connection id the matrix never gave out opens nothing
            Assert.False(matrix.OpenUnicastStream(0, 5, 0, id + 1000, 0, 0))
            ' opening the stream attaches the camera; its first JPEG comes a second later
            Assert.True(matrix.OpenUnicastStream(0, 5, 0, id, 0, 0))

            Dim header As Byte() = ReadExactly(viewer, MediaSample.HEADERSIZE)
            ' ANY accepts a header of any media type, so the checks below are what pin it to
            ' device 5, video and MJPEG.
            Dim sample As MediaSample = MediaSample.FromHeader(header, SAMPLEMEDIATYPE.ANY)
            Assert.NotNull(sample)
            Assert.Equal(CShort(5), sample.deviceid)
            Assert.Equal(SAMPLEMEDIATYPE.VIDEO, sample.mediatype)
            Assert.Equal(CShort(SAMPLEVIDEOSUBTYPE.MJPEG), sample.videosubtype)
            ' the channel is encrypted (status 1): the viewer gets the AES form of the sample
            Assert.Equal(1, sample.encryptionstatus)
            ' The remaining encryptsize minus header bytes go into samplebuffer right after the
            ' header, so the whole encrypted sample can be decrypted in one call.
            Buffer.BlockCopy(ReadExactly(viewer, sample.encryptsize - MediaSample.HEADERSIZE), 0, sample.samplebuffer, MediaSample.HEADERSIZE, sample.encryptsize - MediaSample.HEADERSIZE)
            ' Decryption uses the same keys the matrix was built with and returns the header
            ' followed by the plain data, in which the JPEG bytes come first.
            Dim plain As Byte() = New solrenor.MainCrypt(key128, key192, key256).DecryptSampleData(sample.samplebuffer, sample.encryptsize, sample.datasize)
            Assert.Equal(jpeg, plain.Skip(MediaSample.HEADERSIZE).Take(jpeg.Length).ToArray())
            camera.Detach()
        Finally
            ' Cleanup runs even when an assertion fails; the temp folder is deleted last, after
            ' everything that used it has been closed.
            viewer.Close()
            listener.Stop()
            matrix.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' the web client's /livemedia socket as 019 wires it: Status1 adds the socket to the matrix
    ''' </summary>
    Private Class LiveMediaServer
        Implements IDisposable
        ''' <summary>
        ''' The port is found by binding a listener to port 0, reading its number and stopping it,
        ''' so the HTTP server can take that port next.
        ''' </summary>
        Public port As Integer
        Public root As String = TempFolder()
        Public http As belsarel.ATEASHTTPServer
        ''' <summary>
        ''' WithEvents lets Status1 below be handled, and the constructor sets this same server as
        ''' the matrix's websocketserver.
        ''' </summary>
        Public WithEvents websockets As New belsarel.NORTEVIOWebSocketServer
        Public matrix As cMatrix

        Public Sub New(matrix As cMatrix)
            Me.matrix = matrix
            matrix.websocketserver = websockets
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            port = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            ' Plain HTTP without TLS (SslProtocols.None) on the probed port, serving the temporary
            ' root folder.
            http = New belsarel.ATEASHTTPServer(port, 0, root, Nothing, "", False, SslProtocols.None)
            http.AttachWebSocketServer(websockets)
            http.Listen()
            ' Listen binds on a pool thread: wait until the port answers
            Dim watch As Stopwatch = Stopwatch.StartNew()
            ' Tries to connect every 20 ms and rethrows the SocketException once WAIT has passed.
            Do
                Try
                    Using probeclient As New TcpClient()
                        probeclient.Connect(IPAddress.Loopback, port)
                    End Using
                    Exit Do
                Catch ex As SocketException
                    If watch.ElapsedMilliseconds > WAIT Then Throw
                    Thread.Sleep(20)
                End Try
            Loop
        End Sub

        ''' <summary>
        ''' Only sockets upgraded on the /livemedia path are handed to the matrix; other paths are
        ''' ignored.
        ''' </summary>
        Private Sub websockets_Status1(websocket As StateWebSocket) Handles websockets.Status1
            If websocket.path = "/livemedia" Then matrix.AddWebSocket(websocket)
        End Sub

        ''' <summary>
        ''' Closes the HTTP server first, then deletes the root folder it served.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            http.Close()
            Directory.Delete(root, True)
        End Sub
    End Class

    ''' <summary>
    ''' Reads one server-to-client WebSocket frame: the low 7 bits of byte 1 give the length, where
    ''' 126 means a 16-bit length follows and 127 a 64-bit one, both big endian; no mask key is read
    ''' because server frames are unmasked. The low 4 bits of byte 0 are returned as the opcode: 1
    ''' text, 2 binary, 8 close.
    ''' </summary>
    Private Shared Function ReadFrame(stream As Stream, ByRef payload As Byte()) As Integer
        Dim header As Byte() = ReadExactly(stream, 2)
        Dim size As Long = header(1) And &H7F
        If size = 126 Then
            Dim ext As Byte() = ReadExactly(stream, 2)
            size = ext(0) * 256 + ext(1)
        ElseIf size = 127 Then
            Dim ext As Byte() = ReadExactly(stream, 8)
            ' Reversing turns the big endian length into the little endian order that BitConverter
            ' reads on the usual platforms.
            Array.Reverse(ext)
            size = BitConverter.ToInt64(ext, 0)
        End If
        payload = ReadExactly(stream, CInt(size))
        Return header(0) And &HF
    End Function

    ''' <summary>
    ''' Box names such as ftyp, moov, moof and mdat are searched for as ASCII text anywhere in the
    ''' bytes.
    ''' </summary>
    Private Shared Function Contains(data As Byte(), text As String) As Boolean
        Return Encoding.ASCII.GetString(data).Contains(text)
    End Function

    <Fact>
    Public Sub AnonymizationHoldsSamplesBackAndAttachesTheActionsOfDetectionsInTheZone()
        Dim timer As New dalbemex.MainTimer(0)
        Dim netmanager As New cNetManager
        netmanager.Open(timer)
        Dim folder As String = TempFolder()
        Dim matrix As New cMatrix(timer, Nothing, 0, folder, key128, key192, key256) With {.netmanager = netmanager}
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim viewer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            Dim jpeg As Byte() = EncodeJpeg(32, 24)
            ' Channel 3 is opened with 0, so the viewer reads plain samples of datasize bytes.
            matrix.OpenChannel(3, 0)
            Dim camera As FakeMJPEGParser = FakeCamera(timer, 3, folder, jpeg)
            matrix.SetVideoParserReference(3, 0, camera)

            ' source 1 blurs (effect 2, level 9) objects in closed zone 4, 1.5 s before and after
            ' their detection, with the box grown by 10 % on each side
            Dim zone As New NeuralZone(4, "door", False, 0, {New PointF(10000, 10000), New PointF(90000, 10000), New PointF(90000, 90000), New PointF(10000, 90000)}, False, True, 0, "0 0", "100000 100000", 0, 0, 0, 0, 0, "")
            Dim source As New NeuralSource(1, "people", 4, 50, 0, 0, 0, "", 0, 0, 0, 0, 0, Nothing)
            source.SetupAnonym(2, 9, 1500, 10)
            ' The maps link source 1 to zone 4 for device 3 before any viewer connects.
            matrix.PrepareAnonymization(3, New Dictionary(Of Integer, NeuralSource) From {{1, source}}, New Dictionary(Of Integer, NeuralZone) From {{4, zone}})

            viewer.Connect(CType(listener.LocalEndpoint, IPEndPoint))
            Assert.Equal(0, matrix.AddSocket(listener.AcceptSocket()))
            Dim id As Long = BitConverter.ToInt64(ReadExactly(viewer, 8), 0)
            Assert.True(matrix.OpenUnicastStream(0, 3, 0, id, 0, 0))
            ' opened is the timer's relative time when the stream opened, and the detection time
            ' below is set relative to it.
            Dim opened As Long = timer.GetRelativeTimeStamp()

            ' a person inside the zone (base point 30000, 56000) and a car outside it
            Dim detections As New NeuralDetectionList()
            ' The person's box, 20000..40000 by 20000..60000, lies inside zone 4; the car's box
            ' starts at 91000, past the zone's 90000 edge, so only the person yields an action.
            detections.Add(New NeuralDetection() With {.classid = 0, .left = 20000, .top = 20000, .right = 40000, .bottom = 60000, .objectconfidence = 0.9F})
            detections.Add(New NeuralDetection() With {.classid = 2, .left = 91000, .top = 91000, .right = 99000, .bottom = 99000, .objectconfidence = 0.9F})
            ' In relative time units, where 15000000 is the 1.5 s hold, opened + 10000000 places
            ' the detection one second after the stream opened.
            matrix.NeuralImageCallback(0, 0, New ImageState() With {.deviceid = 3, .relativetimestamp = opened + 10000000}, detections)

            Dim header As Byte() = ReadExactly(viewer, MediaSample.HEADERSIZE)
            Dim sample As MediaSample = MediaSample.FromHeader(header, SAMPLEMEDIATYPE.ANY)
            ' the first JPEG is held back until a sample 1.5 s newer arrives
            Assert.True(timer.GetRelativeTimeStamp() - sample.relativetimestamp >= 15000000)
            ' The channel is plain, so the body is datasize minus the header: the JPEG, then the
            ' actions, then a trailing 4-byte media size.
            Dim data As Byte() = ReadExactly(viewer, sample.datasize - MediaSample.HEADERSIZE)
            ' The last 4 bytes give the size of the media part including the header, here
            ' jpeg.Length + HEADERSIZE, so the actions start at offset jpeg.Length in data.
            Dim mediasize As Integer = BitConverter.ToInt32(data, data.Length - 4)
            Assert.Equal(jpeg.Length + MediaSample.HEADERSIZE, mediasize)
            Assert.Equal(jpeg, data.Take(jpeg.Length).ToArray())
            ' one action: the person's box 20000,20000-40000,60000 grown by 2000 and 4000
            Dim actions As Integer = mediasize - MediaSample.HEADERSIZE
            ' Within the action, offset 2 holds its size, offsets 6 and 7 hold the effect 2 and
            ' level 9, and offset 8 starts four Int32 values.
            Assert.Equal(VideoAction.SIZE, BitConverter.ToInt32(data, actions + 2))
            Assert.Equal(New Byte() {2, 9}, data.Skip(actions + 6).Take(2).ToArray())
            ' The box grows by 10 % of its own size on each side, 2000 for the width of 20000 and
            ' 4000 for the height of 40000: left 18000, top 16000, width 20000 + 4000 = 24000,
            ' height 40000 + 8000 = 48000.
            Assert.Equal({18000, 16000, 24000, 48000}, Enumerable.Range(0, 4).Select(Function(i) BitConverter.ToInt32(data, actions + 8 + i * 4)).ToArray())
            camera.Detach()
        Finally
            viewer.Close()
            listener.Stop()
            matrix.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub WebSocketViewerGetsMP4FragmentsOfTheH264FileUntilItLosesTheViewRight()
        Dim timer As New dalbemex.MainTimer(0)
        Dim folder As String = TempFolder()
        ' No netmanager here, because this viewer arrives through the WebSocket server.
        Dim matrix As New cMatrix(timer, Nothing, 0, folder, key128, key192, key256)
        Dim source As FileParser = H264FileSource(timer, 6, folder)
        Try
            ' LiveMediaServer sets its WebSocket server on the matrix before the channel opens and
            ' the client connects.
            Using server As New LiveMediaServer(matrix)
                matrix.OpenChannel(6, 0)
                matrix.SetVideoParserReference(6, 0, source)
                Using client As New TcpClient()
                    client.Connect(IPAddress.Loopback, server.port)
                    client.ReceiveTimeout = WAIT
                    Dim stream As NetworkStream = client.GetStream()
                    ' A version 13 upgrade request with a fixed key and a loopback Origin header.
                    Dim request As String = "GET /livemedia HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & "Origin: http://127.0.0.1" & vbCrLf &
                        "Upgrade: websocket" & vbCrLf & "Connection: Upgrade" & vbCrLf &
                        "Sec-WebSocket-Key: dGhlIHNhbXBsZSBub25jZQ==" & vbCrLf & "Sec-WebSocket-Version: 13" & vbCrLf & vbCrLf
                    ' request.Length serves as the byte count, which holds because the request is
                    ' pure ASCII.
                    stream.Write(Encoding.ASCII.GetBytes(request), 0, request.Length)
                    Dim answer As String = ""
                    ' Reads one byte at a time up to the blank line, so no byte of the first frame
                    ' is swallowed along with the HTTP head.
                    Do
                        Dim one(0) As Byte
                        If stream.Read(one, 0, 1) = 0 Then Exit Do
                        answer &= ChrW(one(0))
                    Loop Until answer.EndsWith(vbCrLf & vbCrLf)
                    Assert.StartsWith("HTTP/1.1 101", answer)

                    ' the matrix answers with the connection id as text
                    Dim payload As Byte() = Nothing
                    ' The first frame is a text frame (opcode 1) carrying the id as decimal
                    ' digits.
                    Assert.Equal(1, ReadFrame(stream, payload))
                    Dim id As Long = Long.Parse(Encoding.ASCII.GetString(payload))
                    ' The first argument, 77, is the user that ApplySecurity checks against below.
                    Assert.True(matrix.OpenWebSocketStream(77, 0, 6, 0, id, 0, 0, False, False))

                    ' first the init segment (ftyp/moov), then one fragment (moof/mdat) per sample
                    Assert.Equal(2, ReadFrame(stream, payload))
                    Assert.True(Contains(payload, "ftyp") AndAlso Contains(payload, "moov"))
                    Assert.Equal(2, ReadFrame(stream, payload))
                    Assert.True(Contains(payload, "moof") AndAlso Contains(payload, "mdat"))
                    ' The second frame holds no moov, so the init segment is not repeated with the
                    ' fragment.
                    Assert.False(Contains(payload, "moov"))

                    ' rights re-check: another user's check leaves the stream; user 77 without
                    ' the View right loses it and gets a close frame
                    Dim users As New Dictionary(Of Long, BaseClientContext) From {{77, New BaseClientContext(New StateWebSocket(), "viewer", 1, 77, "", "", "")}}
                    ' A check for user 78 leaves user 77's stream running, and the next frame is
                    ' still binary.
                    matrix.ApplySecurity(users, 78)
                    Assert.Equal(2, ReadFrame(stream, payload))
                    matrix.ApplySecurity(users, 0)
                    Dim opcode As Integer
                    ' Binary frames already queued may arrive before the close, so they are
                    ' skipped until another opcode appears, which must be 8, close.
                    Do
                        opcode = ReadFrame(stream, payload)
                    Loop While opcode = 2
                    Assert.Equal(8, opcode)
                End Using
            End Using
        Finally
            source.Detach()
            matrix.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub DLNARendererGetsAnHTTPHeadAndFragmentedMP4()
        Dim timer As New dalbemex.MainTimer(0)
        Dim folder As String = TempFolder()
        Dim matrix As New cMatrix(timer, Nothing, 0, folder, key128, key192, key256)
        Dim source As FileParser = H264FileSource(timer, 8, folder)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim renderer As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            renderer.Connect(CType(listener.LocalEndpoint, IPEndPoint))
            ' The accepted end goes to the matrix, and the renderer socket plays the DLNA client.
            Dim accepted As Socket = listener.AcceptSocket()
            ' a device without an open channel has nothing to stream
            Assert.False(matrix.OpenDLNAStream(8, 0, accepted))
            matrix.OpenChannel(8, 0)
            matrix.SetVideoParserReference(8, 0, source)
            ' Once channel 8 has a video source, the same accepted socket can be opened.
            Assert.True(matrix.OpenDLNAStream(8, 0, accepted))

            Dim received As New MemoryStream
            ' The 64 KiB buffer is filled until moof shows up or the socket closes; a stall longer
            ' than WAIT throws from Receive.
            Dim buffer(65535) As Byte
            renderer.ReceiveTimeout = WAIT
            Do
                Dim n As Integer = renderer.Receive(buffer)
                If n = 0 Then Exit Do
                received.Write(buffer, 0, n)
            Loop Until Contains(received.ToArray(), "moof")
            Dim text As String = Encoding.ASCII.GetString(received.ToArray())
            Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, text)
            Assert.Contains("Content-Type: video/mp4" & vbCrLf, text)
            ' the init segment comes after the head and before the first fragment
            Dim body As Integer = text.IndexOf(vbCrLf & vbCrLf)
            Assert.True(body < text.IndexOf("ftyp") AndAlso text.IndexOf("moov") < text.IndexOf("moof"))
        Finally
            renderer.Close()
            listener.Stop()
            source.Detach()
            matrix.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub FileStreamExportsDecodedH264FramesAsJpegFiles()
        Dim timer As New dalbemex.MainTimer(0)
        Dim folder As String = TempFolder()
        Dim matrix As New cMatrix(timer, Nothing, 0, folder, key128, key192, key256)
        Dim source As FileParser = H264FileSource(timer, 4, folder)
        Dim exported As String = Nothing
        Dim userdata As Object = Nothing
        Dim done As New ManualResetEvent(False)
        ' Raised when the export has finished: it keeps the folder prefix and the user object,
        ' then releases the waiting test thread.
        AddHandler matrix.FileData, Sub(path, user)
                                        exported = path
                                        userdata = user
                                        done.Set()
                                    End Sub
        Try
            matrix.OpenChannel(4, 0)
            matrix.SetVideoParserReference(4, 0, source)
            ' The file names below show 1 as server and 4 as device; two frames are expected, and
            ' "request" comes back as the user object.
            Assert.True(matrix.OpenFileStream(1, 4, 0, "snap", 2, 0, "request"))
            Assert.True(done.WaitOne(WAIT))
            Assert.Equal("request", userdata)
            ' two frames, decoded from H.264 and encoded again as JPEG: snap-<server>-<device>-<n>.jpg
            For n As Integer = 1 To 2
                ' exported is used as a prefix for the file name; 64x48 matches the size ffmpeg
                ' rendered, so the frames were decoded at full size.
                Using image As New Bitmap(New MemoryStream(File.ReadAllBytes(exported & "snap-1-4-" & n & ".jpg")))
                    Assert.Equal(64, image.Width)
                    Assert.Equal(48, image.Height)
                End Using
            Next
        Finally
            source.Detach()
            matrix.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub DecodeFanOutRunsServerMotionOnDecodedJpegFramesUntilUnregistered()
        Dim timer As New dalbemex.MainTimer(0)
        Dim folder As String = TempFolder()
        Dim matrix As New cMatrix(timer, Nothing, 0, folder, key128, key192, key256)
        ' 999 slots, 0 to 998; only slot 6 gets a detector.
        matrix.motiondetectors = New talrito.MotionDetector(998) {}
        matrix.motiondetectors(6) = New talrito.MotionDetector()
        Dim levels As New List(Of MetaItemList)
        ' The list is filled from the MetaData handler and guarded by a lock, since the handler
        ' and the test share it.
        AddHandler matrix.MetaData, Sub(context, deviceid, itemlist)
                                        Assert.Equal(CShort(7), deviceid)
                                        SyncLock levels
                                            levels.Add(itemlist)
                                        End SyncLock
                                    End Sub
        Try
            matrix.OpenChannel(7, 0)
            Dim camera As FakeMJPEGParser = FakeCamera(timer, 7, folder, EncodeJpeg(64, 48))
            matrix.SetVideoParserReference(7, 0, camera)

            ' reason 2 (server motion): every frame of stream 0 decoded to a bitmap
            matrix.UpdateDecodeStreams(7, 2, {0, -1}, {0, -1}, {0, 0}, {0, 0}, DECODETYPE.BITMAP, -1, 0)
            ' The fake camera gives one JPEG a second, so two levels take about two seconds, well
            ' within WAIT.
            WaitFor(Function() levels.Count >= 2)
            Assert.True(levels.Count >= 2)
            Assert.IsType(Of ServerMotionItem)(levels(0)(0))

            ' unregistering the last reason closes the decode stream: no more levels
            matrix.UpdateDecodeStreams(7, 2, {-1, -1}, {-1, -1}, {0, 0}, {0, 0}, DECODETYPE.BITMAP, -1, 0)
            ' The 200 ms lets frames already being decoded report before the count is taken; the
            ' next 2500 ms span at least two more camera JPEGs, which would add levels if decoding
            ' had continued.
            Thread.Sleep(200)
            Dim count As Integer = levels.Count
            Thread.Sleep(2500)
            Assert.Equal(count, levels.Count)
            camera.Detach()
        Finally
            matrix.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Reads byte by byte up to the blank line so no body byte is consumed; it stops early if the
    ''' peer closes.
    ''' </summary>
    Private Shared Function ReadHeaders(socket As Socket) As String
        Dim text As New StringBuilder
        Dim one(0) As Byte
        socket.ReceiveTimeout = WAIT
        While Not text.ToString().EndsWith(vbCrLf & vbCrLf)
            If socket.Receive(one) = 0 Then Exit While
            text.Append(ChrW(one(0)))
        End While
        Return text.ToString()
    End Function

    <Fact>
    Public Sub UploadMatrixForwardsClientAudioToTheAxisCamera()
        Dim timer As New dalbemex.MainTimer(0)
        Dim upload As New cUploadMatrix(timer, Nothing)
        Dim camera As New TcpListener(IPAddress.Loopback, 0)
        camera.Start()
        Dim uploads As New TcpListener(IPAddress.Loopback, 0)
        uploads.Start()
        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            client.Connect(CType(uploads.LocalEndpoint, IPEndPoint))
            ' Like cMatrix.AddSocket, AddConnectionEx returns 0 and sends the 8-byte connection id
            ' to the client.
            Assert.Equal(0, upload.AddConnectionEx(uploads.AcceptSocket()))
            Dim id As Long = BitConverter.ToInt64(ReadExactly(client, 8), 0)

            Dim data As New MainServerDataSet()
            Dim device As MainServerDataSet.DEVICESRow = data.DEVICES.NewDEVICESRow()
            device.id = 9
            ' The device address points at the test's camera listener, so the upload matrix
            ' connects back into this test.
            device.address = "127.0.0.1:" & CType(camera.LocalEndpoint, IPEndPoint).Port
            device.username = "user"
            device.password = "pass"
            Dim devices As New List(Of MainServerDataSet.DEVICESRow) From {device}
            ' The brand in the type list and in the last argument leads to the POST to
            ' /axis-cgi/audio/transmit.cgi checked below.
            Dim types As New List(Of MainDeviceType) From {New MainDeviceType() With {.brandid = DEVICEBRANDS.AXIS}}

            ' an unknown connection attaches nothing
            Assert.Empty(upload.OpenChannel(id + 1, devices, New List(Of Integer) From {1}, types, Nothing, Nothing, 1, DEVICEBRANDS.AXIS))
            ' OpenChannel returns the ids of the devices now attached to the connection, here
            ' device 9.
            Assert.Equal(New Short() {9}, upload.OpenChannel(id, devices, New List(Of Integer) From {1}, types, Nothing, Nothing, 1, DEVICEBRANDS.AXIS).ToArray())
            ' the same device at the same priority stays with its holder
            Assert.Empty(upload.OpenChannel(id, devices, New List(Of Integer) From {1}, types, Nothing, Nothing, 1, DEVICEBRANDS.AXIS))

            ' On the first connection the matrix sends the POST head, and the camera answers 401
            ' with a Digest challenge naming realm and nonce.
            Dim first As Socket = camera.AcceptSocket()
            Assert.StartsWith("POST /axis-cgi/audio/transmit.cgi", ReadHeaders(first))
            first.Send(Encoding.ASCII.GetBytes("HTTP/1.1 401 Unauthorized" & vbCrLf & "WWW-Authenticate: Digest realm=""cam"", nonce=""n1""" & vbCrLf & vbCrLf))
            ' The pause gives the matrix time to read the 401 before audio starts flowing.
            Thread.Sleep(200)

            ' the client's bytes go to the camera in 480-byte blocks
            Dim audio(479) As Byte
            ' Marking the first and last bytes shows the block arrives whole and in order.
            audio(0) = 42
            audio(479) = 7
            client.Send(audio)
            ' After the challenge the matrix opens a second connection, whose head carries Digest
            ' credentials with the device's user name.
            Dim second As Socket = camera.AcceptSocket()
            Assert.Contains("Authorization: Digest username=""user""", ReadHeaders(second))
            ' Exactly 480 bytes follow that head, and they must equal what the client sent.
            Dim sent As Byte() = ReadExactly(second, 480)
            Assert.Equal(audio, sent)
        Finally
            client.Close()
            upload.Close()
            camera.Stop()
            uploads.Stop()
            timer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub UploadMatrixKeepsTheHolderWhenTheRequestingConnectionIsUnknown()
        Dim timer As New dalbemex.MainTimer(0)
        Dim upload As New cUploadMatrix(timer, Nothing)
        Dim camera As New TcpListener(IPAddress.Loopback, 0)
        camera.Start()
        Dim uploads As New TcpListener(IPAddress.Loopback, 0)
        uploads.Start()
        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            client.Connect(CType(uploads.LocalEndpoint, IPEndPoint))
            Assert.Equal(0, upload.AddConnectionEx(uploads.AcceptSocket()))
            Dim id As Long = BitConverter.ToInt64(ReadExactly(client, 8), 0)

            Dim data As New MainServerDataSet()
            Dim device As MainServerDataSet.DEVICESRow = data.DEVICES.NewDEVICESRow()
            device.id = 9
            device.address = "127.0.0.1:" & CType(camera.LocalEndpoint, IPEndPoint).Port
            device.username = "user"
            device.password = "pass"
            Dim devices As New List(Of MainServerDataSet.DEVICESRow) From {device}
            Dim types As New List(Of MainDeviceType) From {New MainDeviceType() With {.brandid = DEVICEBRANDS.AXIS}}

            ' The real connection id takes device 9 at priority 1.
            Assert.Equal(New Short() {9}, upload.OpenChannel(id, devices, New List(Of Integer) From {1}, types, Nothing, Nothing, 1, DEVICEBRANDS.AXIS).ToArray())
            ' a higher priority from an unknown connection must not take the device away
            Assert.Empty(upload.OpenChannel(id + 1, devices, New List(Of Integer) From {2}, types, Nothing, Nothing, 1, DEVICEBRANDS.AXIS))
            ' The holder asking again at priority 1 gets an empty list, just as in the previous
            ' test, so device 9 is still held by id.
            Assert.Empty(upload.OpenChannel(id, devices, New List(Of Integer) From {1}, types, Nothing, Nothing, 1, DEVICEBRANDS.AXIS))
        Finally
            client.Close()
            upload.Close()
            camera.Stop()
            uploads.Stop()
            timer.Close()
        End Try
    End Sub

    <Fact>
    Public Sub NeuralNetworkCountsTheInstalledEngineAndReportsAMissingModel()
        Dim timer As New dalbemex.MainTimer(0)
        Dim folder As String = TempFolder()
        Dim network As New NeuralNetwork(timer)
        Dim opened As New List(Of Integer)
        Dim done As New ManualResetEvent(False)
        AddHandler network.Opened, Sub(context, result)
                                       opened.Add(context)
                                       opened.Add(result)
                                       done.Set()
                                   End Sub
        Try
            ' the engine counts only with its library and a version file of 5.1.5 or later
            Assert.Equal(0, NeuralNetwork.GetInstallCount(folder & "dnn\"))
            Directory.CreateDirectory(folder & "dnn\lib")
            File.WriteAllBytes(folder & "dnn\lib\nortevio.neural.dll", New Byte() {})
            ' The library alone still counts 0.
            Assert.Equal(0, NeuralNetwork.GetInstallCount(folder & "dnn\"))
            File.WriteAllText(folder & "dnn\lib\version-25-2-1.txt", "")
            ' With both the library and the version file present, the count becomes 5.
            Assert.Equal(5, NeuralNetwork.GetInstallCount(folder & "dnn\"))

            ' without the model's data file the detector is not opened: code -10
            network.Open(3, 0, folder, 0, 0, 80, False, New AutoResetEvent(True), New AutoResetEvent(True))
            Assert.True(done.WaitOne(WAIT))
            ' Opened reports context 3 first, then result code -10.
            Assert.Equal(New Integer() {3, -10}, opened.ToArray())
        Finally
            network.Close()
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub DecoderCPUTestReportsMissingOrDamagedSampleFilesAsMinusOne()
        Dim timer As New dalbemex.MainTimer(0)
        Dim folder As String = TempFolder()
        ' an H.264 sample file whose first record header is not a sample header
        Directory.CreateDirectory(folder & "m-h264")
        ' 100 zero bytes, so the first record header is all zeros.
        File.WriteAllBytes(Path.Combine(folder & "m-h264", "vga.dat"), New Byte(99) {})
        Dim parts As New List(Of String)
        Dim result As Integer(,) = Nothing
        Dim done As New ManualResetEvent(False)
        Dim test As New DecoderCPUTest(timer, Nothing, folder)
        ' TestPart reports each format and resolution as its test starts; Tested delivers the
        ' result grid and releases the waiting thread.
        AddHandler test.TestPart, Sub(format, resolution) parts.Add(format & " " & resolution)
        AddHandler test.Tested, Sub(r)
                                    result = r
                                    done.Set()
                                End Sub
        Try
            test.Test()
            Assert.True(done.WaitOne(WAIT))
            ' 16 parts are four formats times four resolutions, with MJPG VGA first and AV1 4K
            ' last.
            Assert.Equal(16, parts.Count)
            Assert.Equal("MJPG VGA", parts(0))
            Assert.Equal("AV1 4K", parts(15))
            ' The grid is indexed by SAMPLEVIDEOTYPE and resolution 0 to 3; every cell is -1,
            ' because the H.264 file is damaged and the temp folder has no sample files for the
            ' other formats.
            For Each format As SAMPLEVIDEOTYPE In {SAMPLEVIDEOTYPE.MJPEG, SAMPLEVIDEOTYPE.H264, SAMPLEVIDEOTYPE.H265, SAMPLEVIDEOTYPE.AV1}
                For x As Integer = 0 To 3
                    Assert.Equal(-1, result(format, x))
                Next
            Next
        Finally
            timer.Close()
            Directory.Delete(folder, True)
        End Try
    End Sub

End Class
