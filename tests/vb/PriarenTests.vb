Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports belnotec
Imports priraren

Public Class PriarenTests

    ''' <summary>
    ''' WAIT is both the longest WaitFor polls and how long stream handlers keep the connection
    ''' open, so parsers see a stream that stays open rather than ending.
    ''' </summary>
    Private Const WAIT As Integer = 10000

    ''' <summary>
    ''' Answers True for every device certificate, so no certificate check stops the tests.
    ''' </summary>
    Private Shared ReadOnly Trust As DeviceCertificateCallback = Function(id, certificate, chain, errors) True

    ' A camera on 127.0.0.1: each request goes to the handler on its own thread, so long-lived
    ' streams and commands are served side by side.
    Private Class Camera
        Implements IDisposable

        Private listener As New HttpListener
        Private handler As Action(Of HttpListenerContext)
        Public Address As String
        ''' <summary>
        ''' RawUrl of every request in arrival order. It is written on the Serve thread, so writes
        ''' take a lock.
        ''' </summary>
        Public Requests As New List(Of String)

        Public Sub New(handler As Action(Of HttpListenerContext))
            Me.handler = handler
            ' Binding a TcpListener to port 0 lets the system pick a free port. It is stopped at
            ' once so the HttpListener can take that port.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            Address = "127.0.0.1:" & port
            ' HttpListener prefixes must end with "/".
            listener.Prefixes.Add("http://" & Address & "/")
            listener.Start()
            ' A background thread cannot keep the test process alive while it blocks in
            ' GetContext.
            Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
            thread.Start()
        End Sub

        Private Sub Serve()
            Do
                Dim context As HttpListenerContext
                Try
                    ' GetContext throws once Dispose has closed the listener, and that ends the
                    ' loop.
                    context = listener.GetContext()
                Catch ex As Exception
                    Return
                End Try
                SyncLock Requests
                    ' The URL is recorded before the handler starts, so Requests keeps arrival
                    ' order even when handlers finish out of order.
                    Requests.Add(context.Request.RawUrl)
                End SyncLock
                Dim worker As New Thread(Sub()
                                             Try
                                                 ' Handler exceptions are swallowed, for example
                                                 ' writes that fail after a parser's Detach has
                                                 ' dropped the connection.
                                                 handler(context)
                                             Catch ex As Exception
                                             End Try
                                         End Sub) With {.IsBackground = True}
                worker.Start()
            Loop
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Try
                listener.Close()
            Catch ex As Exception
            End Try
        End Sub
    End Class

    ''' <summary>
    ''' ContentLength64 is set before the first write, because HttpListener fixes the headers then.
    ''' Close completes the response so a request/response client gets its answer.
    ''' </summary>
    Private Shared Sub Reply(context As HttpListenerContext, text As String, Optional contenttype As String = "text/plain", Optional status As Integer = 200)
        Dim data As Byte() = Encoding.UTF8.GetBytes(text)
        context.Response.StatusCode = status
        context.Response.ContentType = contenttype
        context.Response.ContentLength64 = data.Length
        context.Response.OutputStream.Write(data, 0, data.Length)
        context.Response.Close()
    End Sub

    ''' <summary>
    ''' Writes and flushes without a length or Close, so the response stays open and the client sees
    ''' a continuing stream.
    ''' </summary>
    Private Shared Sub Send(context As HttpListenerContext, data As Byte())
        context.Response.OutputStream.Write(data, 0, data.Length)
        context.Response.OutputStream.Flush()
    End Sub

    ''' <summary>
    ''' Builds a fake JPEG: FF D8 at the start, FF D9 at the end, and filler made from the seed so
    ''' frames differ. The filler is a value Mod 200, always below 200, so no FF byte appears inside
    ''' to look like a marker. Size must be at least 4.
    ''' </summary>
    Private Shared Function Jpeg(seed As Integer, size As Integer) As Byte()
        Dim data(size - 1) As Byte
        data(0) = &HFF : data(1) = &HD8
        For i As Integer = 2 To size - 3
            data(i) = CByte((seed * 31 + i) Mod 200)
        Next
        data(size - 2) = &HFF : data(size - 1) = &HD9
        Return data
    End Function

    Private Shared Function Payload(sample As MediaSample) As Byte()
        ' datasize counts header plus payload, so the payload is what follows
        ' MediaSample.HEADERSIZE.
        Dim data(sample.datasize - MediaSample.HEADERSIZE - 1) As Byte
        Buffer.BlockCopy(sample.samplebuffer, MediaSample.HEADERSIZE, data, 0, data.Length)
        Return data
    End Function

    ' Waits until the list holds count entries or the time is up.
    Private Shared Sub WaitFor(Of T)(list As List(Of T), count As Integer)
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            SyncLock list
                If list.Count >= count Then Return
            End SyncLock
            Thread.Sleep(20)
        Loop While watch.ElapsedMilliseconds < WAIT
    End Sub

    ''' <summary>
    ''' One part: boundary line, headers, blank line, the frame, then CRLF. The array's upper bound
    ''' of head+frame+1 gives head+frame+2 elements, and the last two hold the CR and LF.
    ''' </summary>
    Private Shared Function MultipartJpeg(frame As Byte()) As Byte()
        Dim head As Byte() = Encoding.ASCII.GetBytes("--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: " & frame.Length & vbCrLf & vbCrLf)
        Dim part(head.Length + frame.Length + 1) As Byte
        Buffer.BlockCopy(head, 0, part, 0, head.Length)
        Buffer.BlockCopy(frame, 0, part, head.Length, frame.Length)
        part(part.Length - 2) = 13 : part(part.Length - 1) = 10
        Return part
    End Function

    <Fact>
    Public Sub AxisMJPEGParserRaisesEachJPEGOfTheMultipartStream()
        ' The frame sizes differ widely, and the largest is over 64 KiB.
        Dim frames As Byte()() = {Jpeg(1, 3000), Jpeg(2, 70000), Jpeg(3, 500)}
        Using camera As New Camera(Sub(context)
                                       context.Response.ContentType = "multipart/x-mixed-replace; boundary=myboundary"
                                       For Each frame As Byte() In frames
                                           Send(context, MultipartJpeg(frame))
                                           ' The pause between writes makes each frame arrive in
                                           ' separate reads.
                                           Thread.Sleep(20)
                                       Next
                                       ' A closing boundary follows the last frame; all three
                                       ' frames must still arrive as samples.
                                       Send(context, Encoding.ASCII.GetBytes("--myboundary" & vbCrLf))
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            ' The test expects the sample events to carry deviceid 4 and stream index 1, matching
            ' the 4 and 1 given here.
            Dim parser As New cAxisMJPEGParser2(camera.Address, "", "", 5000, 0, 4, 1, Trust, timer, 0, 0)
            parser.InjectCustomParams(0, 0, 0, 0, 0)
            Dim samples As New List(Of MediaSample)
            ' The event runs on the parser's thread, hence the lock around the list the test
            ' thread reads.
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  Assert.Equal(4S, deviceid)
                                                  Assert.Equal(1, streamindex)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            WaitFor(samples, 3)
            ' Detach comes before the assertions so no more samples arrive while they run.
            parser.Detach()

            Assert.Equal(3, samples.Count)
            ' With all-zero custom parameters the request goes to this plain stream path.
            Assert.Equal("/mjpg/video.mjpg", camera.Requests(0))
            For i As Integer = 0 To 2
                Assert.Equal(CShort(SAMPLEMEDIATYPE.VIDEO), samples(i).mediatype)
                Assert.Equal(CShort(SAMPLEVIDEOSUBTYPE.MJPEG), samples(i).mediasubtype)
                Assert.Equal(frames(i), Payload(samples(i)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TolerantAxisMJPEGParserCutsFramesFollowedByABlankLine()
        ' each frame ends with CRLF and the boundary brings its own CRLF; the frames come in one
        ' write, so several boundaries are cut from one buffer
        Dim frames As Byte()() = {Jpeg(1, 3000), Jpeg(2, 4000), Jpeg(3, 500)}
        Using camera As New Camera(Sub(context)
                                       context.Response.ContentType = "multipart/x-mixed-replace; boundary=myboundary"
                                       Dim data As New List(Of Byte)
                                       For Each frame As Byte() In frames
                                           ' Frames and their extra CRLFs are packed into one
                                           ' buffer and sent in a single write.
                                           data.AddRange(MultipartJpeg(frame))
                                           data.AddRange(Encoding.ASCII.GetBytes(vbCrLf))
                                       Next
                                       data.AddRange(Encoding.ASCII.GetBytes("--myboundary" & vbCrLf))
                                       Send(context, data.ToArray())
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            Dim parser As New cAxisMJPEGParser2(camera.Address, "", "", 5000, 0, 4, 1, Trust, timer, 0, 0)
            parser.InjectCustomParams(0, 0, 0, 0, 0)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            WaitFor(samples, 3)
            parser.Detach()

            ' Exactly three: the extra blank lines must not produce empty or shifted frames.
            Assert.Equal(3, samples.Count)
            For i As Integer = 0 To 2
                Assert.Equal(frames(i), Payload(samples(i)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub StrictAxisMJPEGParserStopsAtABrokenPart()
        ' a part with Content-Length 0 breaks the fixed layout: the frame after it is not read
        Using camera As New Camera(Sub(context)
                                       context.Response.ContentType = "multipart/x-mixed-replace; boundary=myboundary"
                                       Send(context, MultipartJpeg(Jpeg(1, 2000)))
                                       ' The second part declares Content-Length 0 and then
                                       ' carries an extra CRLF.
                                       Send(context, Encoding.ASCII.GetBytes("--myboundary" & vbCrLf & "Content-Type: image/jpeg" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf & vbCrLf))
                                       Send(context, MultipartJpeg(Jpeg(3, 2000)))
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            ' This is the strict parser class, not the tolerant one used above.
            Dim parser As New cAxisMJPEGParser(camera.Address, "", "", 5000, 0, 4, 0, Trust, timer, 1, 2)
            parser.InjectCustomParams(640, 480, 10, 0, 1)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            ' After the first sample, another 500 ms gives the parser time to wrongly deliver the
            ' third frame; Assert.Single checks that it does not.
            WaitFor(samples, 1)
            Thread.Sleep(500)
            parser.Detach()

            ' The expected URL carries camera=2, resolution=640x480, fps=10 and rotation=0, while
            ' the test passes 640, 480 and 10 to InjectCustomParams.
            Assert.Equal("/axis-cgi/mjpg/video.cgi?camera=2&resolution=640x480&fps=10&rotation=0", camera.Requests(0))
            Assert.Single(samples)
            Assert.Equal(Jpeg(1, 2000), Payload(samples(0)))
        End Using
    End Sub

    <Fact>
    Public Sub SanyoMJPEGParserReconnectsToTheStreamWithTheSessionCookie()
        ' the first page only hands out the session cookie; the parser then rebuilds its connection
        ' on the server-push page and sends the cookie back
        Dim cookies As New List(Of String)
        Using camera As New Camera(Sub(context)
                                       ' The first page only sets the session cookie; every other
                                       ' path is the stream, which records the Cookie header it
                                       ' receives.
                                       If context.Request.RawUrl = "/index.html" Then
                                           context.Response.AddHeader("Set-Cookie", "NOBSESS=s3ss10n; path=/")
                                           Reply(context, "<html>camera</html>", "text/html")
                                           Return
                                       End If
                                       SyncLock cookies
                                           cookies.Add(context.Request.Headers("Cookie"))
                                       End SyncLock
                                       context.Response.ContentType = "multipart/x-mixed-replace; boundary=myboundary"
                                       Send(context, MultipartJpeg(Jpeg(5, 4000)))
                                       Send(context, MultipartJpeg(Jpeg(6, 100)))
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            Dim parser As New cSanyoMJPEGParser(camera.Address, "", "", 5000, 0, 4, 0, Trust, timer, 0, 0)
            ' The 5 given here shows up as framerate=5 in the stream URL.
            parser.InjectCustomParams(0, 0, 5, 0, 0)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            WaitFor(samples, 2)
            parser.Detach()

            ' Exactly two requests, in this order: the cookie page, then the stream.
            Assert.Equal({"/index.html", "/liveimg.cgi?serverpush=1&framerate=5"}, camera.Requests.ToArray())
            ' The cookie goes back as name=value followed by a semicolon, without the path
            ' attribute.
            Assert.Equal("NOBSESS=s3ss10n;", cookies(0))
            Assert.Equal(2, samples.Count)
            Assert.Equal(Jpeg(5, 4000), Payload(samples(0)))
            Assert.Equal(Jpeg(6, 100), Payload(samples(1)))
        End Using
    End Sub

    <Fact>
    Public Sub FakeMJPEGParserSendsTheDevicesOwnPictureEachSecond()
        ' A trailing separator is added because files are named by appending to the folder string.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "priraren-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(folder)
        File.WriteAllBytes(folder & "fake.jpg", Jpeg(1, 800))
        ' Device 7's own picture; the test expects its bytes, not fake.jpg's, in the first sample.
        File.WriteAllBytes(folder & "7.jpg", Jpeg(7, 1200))
        Dim timer As New dalbemex.MainTimer(0)
        ' 7 is the device id that selects 7.jpg.
        Dim parser As New FakeMJPEGParser("", "", "", 0, 0, 7, 0, timer, 0, folder)
        parser.InjectCustomParams(0, 0, 0, 0, 0)
        Dim samples As New List(Of MediaSample)
        AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                              SyncLock samples
                                                  samples.Add(sample)
                                              End SyncLock
                                          End Sub
        parser.Attach()
        WaitFor(samples, 1)
        parser.Detach()
        ' The folder goes away before the assertions, which then use only the samples already
        ' received.
        Directory.Delete(folder, True)

        Assert.Equal(Jpeg(7, 1200), Payload(samples(0)))
    End Sub

    <Fact>
    Public Sub AxisAudioParserCutsG711IntoSamplesByContentType()
        Dim audio(599) As Byte
        For i As Integer = 0 To audio.Length - 1
            ' The pattern i Mod 251 makes the two 240-byte blocks differ, so a shifted cut would
            ' show.
            audio(i) = CByte(i Mod 251)
        Next
        Using camera As New Camera(Sub(context)
                                       ' The audio/basic content type is what the test expects to
                                       ' give the G711_64 subtype.
                                       context.Response.ContentType = "audio/basic"
                                       Send(context, audio)
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            Dim parser As New cAxisAudioParser(camera.Address, "", "", 5000, 0, 6, 0, Trust, timer)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            WaitFor(samples, 2)
            ' The extra 200 ms leaves room for a wrong third sample to show up before the count
            ' check.
            Thread.Sleep(200)
            parser.Detach()

            Assert.Equal("/axis-cgi/audio/receive.cgi?httptype=singlepart", camera.Requests(0))
            ' 600 bytes make two whole 240-byte samples; the last 120 wait for more data
            Assert.Equal(2, samples.Count)
            For i As Integer = 0 To 1
                Assert.Equal(CShort(SAMPLEMEDIATYPE.AUDIO), samples(i).mediatype)
                Assert.Equal(CShort(SAMPLEAUDIOSUBTYPE.G711_64), samples(i).mediasubtype)
                Dim expected(239) As Byte
                ' Sample i must be bytes 240*i to 240*i+239 of the stream.
                Buffer.BlockCopy(audio, 240 * i, expected, 0, 240)
                Assert.Equal(expected, Payload(samples(i)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub AxisAudioParserFramesAACAccessUnitsWithTheirConfig()
        ' AAC-LC 16 kHz at 32 kbit/s: each access unit comes behind a 16-bit AU-header section
        ' whose top 13 bits give its size
        Dim units As Byte()() = {New Byte(40) {}, New Byte(99) {}}
        For u As Integer = 0 To 1
            For i As Integer = 0 To units(u).Length - 1
                units(u)(i) = CByte((u * 50 + i) Mod 256)
            Next
        Next
        Using camera As New Camera(Sub(context)
                                       context.Response.ContentType = "audio/mpeg4-generic; config=1408; sizeLength=13; bitrate=32000"
                                       For Each unit As Byte() In units
                                           ' The size is shifted into bits 3 and up of a 16-bit
                                           ' field. For 41 bytes, 41 << 3 = 328 is sent as bytes 1
                                           ' and 72, and 328 >> 3 gives back 41.
                                           Dim size As Integer = unit.Length << 3
                                           ' The leading 0 and 16 give the length of the AU-header
                                           ' section in bits, one 16-bit header per unit.
                                           Send(context, New Byte() {0, 16, CByte(size >> 8), CByte(size And 255)})
                                           Send(context, unit)
                                       Next
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            Dim parser As New cAxisAudioParser(camera.Address, "", "", 5000, 0, 6, 0, Trust, timer)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            WaitFor(samples, 2)
            parser.Detach()

            Assert.Equal(2, samples.Count)
            For u As Integer = 0 To 1
                Assert.Equal(CShort(SAMPLEAUDIOSUBTYPE.SAAC_16_32), samples(u).mediasubtype)
                Dim data As Byte() = Payload(samples(u))
                ' Each sample has three bytes in front of the unit, and the unit itself follows
                ' unchanged.
                Assert.Equal({CByte(2), CByte(&H14), CByte(&H8)}, data.Take(3).ToArray())
                Assert.Equal(units(u), data.Skip(3).ToArray())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub PanasonicAudioParser2KeepsPayloadBytesThatLookLikeLineBreaks()
        ' each part's audio begins with a CR or LF byte, right after the blank line ending its header
        Dim audio As Byte()() = {New Byte() {13, 10, 1, 2}, New Byte() {10, 5, 6, 7}}
        Using camera As New Camera(Sub(context)
                                       For Each part As Byte() In audio
                                           ' The header names use lower case ("Content-length",
                                           ' "Content-type").
                                           Send(context, Encoding.ASCII.GetBytes("--myboundary" & vbCrLf & "Content-length: " & part.Length & vbCrLf & "Content-type: audio/g726" & vbCrLf & vbCrLf))
                                           Send(context, part)
                                           ' Each part ends with CRLF before the next boundary.
                                           Send(context, Encoding.ASCII.GetBytes(vbCrLf))
                                       Next
                                       Thread.Sleep(WAIT)
                                   End Sub)
            Dim timer As New dalbemex.MainTimer(0)
            Dim parser As New cPanasonicAudioParser2(camera.Address, "", "", 5000, 0, 6, 0, Trust, timer)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                                  SyncLock samples
                                                      samples.Add(sample)
                                                  End SyncLock
                                              End Sub
            parser.Attach()
            parser.SetUID("abc")
            WaitFor(samples, 2)
            parser.Detach()

            Assert.Equal(2, samples.Count)
            For i As Integer = 0 To 1
                ' the first sample too carries the codec of its part's Content-type
                Assert.Equal(CShort(SAMPLEAUDIOSUBTYPE.G726_24), samples(i).mediasubtype)
                Assert.Equal(audio(i), Payload(samples(i)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SimpleHTTPParserReportsGetAndPostResults()
        Dim posted As String = Nothing
        ' POST stores the body and answers OK; the media page answers a profile line; any other
        ' path gets 404.
        Using camera As New Camera(Sub(context)
                                       If context.Request.HttpMethod = "POST" Then
                                           posted = New StreamReader(context.Request.InputStream).ReadToEnd()
                                           Reply(context, "OK")
                                       ElseIf context.Request.RawUrl.StartsWith("/stw-cgi/media.cgi") Then
                                           Reply(context, "Profiles.1.Name=H264")
                                       Else
                                           Reply(context, "missing", status:=404)
                                       End If
                                   End Sub)
            Dim parser As New SimpleHTTPParser(camera.Address, "", "", 0, 0, 2, Trust)
            Dim results As New List(Of String)
            Dim pages As New List(Of String)
            ' PageResult reports client context, command, result code and user data, and the
            ' handler joins them with spaces.
            AddHandler parser.PageResult, Sub(clientcontext, command, result, userdata)
                                              SyncLock results
                                                  results.Add(clientcontext & " " & command & " " & result & " " & CStr(userdata))
                                              End SyncLock
                                          End Sub
            AddHandler parser.PageData, Sub(clientcontext, command, data, datasize, userdata)
                                            SyncLock pages
                                                pages.Add(command & " " & Encoding.ASCII.GetString(data, 0, datasize))
                                            End SyncLock
                                        End Sub

            ' The expected result line is "5 VIEW 0 u1": context 5, command VIEW, result 0 for
            ' success, user data u1.
            parser.GetURL(5, "/stw-cgi/media.cgi?msubmenu=videoprofile&action=view", "VIEW", True, "u1", False)
            ' The wait is on pages, and PageData carries the response body.
            WaitFor(pages, 1)
            Assert.Equal("5 VIEW 0 u1", results(0))
            Assert.Equal("VIEW Profiles.1.Name=H264", pages(0))

            parser.PostURL("/axis-cgi/record/remove.cgi", "", "", "recordingid=12", False)
            WaitFor(results, 2)
            ' A post reports context -2, an empty command (hence the double space), result 0 and
            ' empty user data.
            Assert.Equal("-2  0 ", results(1))
            Assert.Equal("recordingid=12", posted)

            ' an error status reports HTTPError and no data
            parser.GetURL(6, "/axis-cgi/record/list.cgi?recordingid=all", "LIST", True, Nothing, False)
            WaitFor(results, 3)
            ' The 404 gives result -2. CStr(Nothing) turns the missing user data into an empty
            ' string, which leaves the trailing space.
            Assert.Equal("6 LIST -2 ", results(2))
            ' The 100 ms pause lets any stray PageData arrive before Assert.Single checks there is
            ' none for the 404.
            Thread.Sleep(100)
            Assert.Single(pages)
        End Using
    End Sub

    <Fact>
    Public Sub SimpleHTTPParserAnswersADigestChallenge()
        ' the camera asks for Digest (RFC 2617, qop auth) and checks the response hash
        Dim md5hex As Func(Of String, String) = Function(text)
                                                     Using md5 As MD5 = MD5.Create()
                                                         Return BitConverter.ToString(md5.ComputeHash(Encoding.ASCII.GetBytes(text))).Replace("-", "").ToLowerInvariant()
                                                     End Using
                                                 End Function
        Using camera As New Camera(Sub(context)
                                       Dim authorization As String = context.Request.Headers("Authorization")
                                       If authorization IsNot Nothing AndAlso authorization.StartsWith("Digest ") Then
                                           Dim fields As New Dictionary(Of String, String)
                                           ' Splits on commas and then on the first "=", so values
                                           ' may contain "=". Surrounding quotes are trimmed off.
                                           For Each item As String In authorization.Substring(7).Split(","c)
                                               Dim pair As String() = item.Trim().Split(New Char() {"="c}, 2)
                                               fields(pair(0)) = pair(1).Trim(""""c)
                                           Next
                                           ' HA1 is the hash of username, realm "cam" and the
                                           ' password "secret". HA2 is the hash of method and URI.
                                           ' The expected response hashes HA1, nonce, nc, cnonce,
                                           ' qop and HA2, joined by colons.
                                           Dim ha1 As String = md5hex(fields("username") & ":cam:secret")
                                           Dim ha2 As String = md5hex(context.Request.HttpMethod & ":" & fields("uri"))
                                           Dim expected As String = md5hex(ha1 & ":" & fields("nonce") & ":" & fields("nc") & ":" & fields("cnonce") & ":" & fields("qop") & ":" & ha2)
                                           If fields("username") = "admin" AndAlso fields("response") = expected Then
                                               Reply(context, "root.IOPort.I0.Direction=input")
                                               Return
                                           End If
                                       End If
                                       ' A missing or wrong answer gets the challenge again with
                                       ' status 401.
                                       context.Response.AddHeader("WWW-Authenticate", "Digest realm=""cam"", nonce=""5f2a"", qop=""auth""")
                                       Reply(context, "unauthorized", status:=401)
                                   End Sub)
            Dim results As New List(Of String)
            Dim pages As New List(Of String)
            ' The right password, so the second round's hash matches and the page is returned.
            Dim good As New SimpleHTTPParser(camera.Address, "admin", "secret", 0, 0, 2, Trust)
            AddHandler good.PageResult, Sub(clientcontext, command, result, userdata)
                                            SyncLock results
                                                results.Add(command & " " & result)
                                            End SyncLock
                                        End Sub
            AddHandler good.PageData, Sub(clientcontext, command, data, datasize, userdata)
                                          SyncLock pages
                                              pages.Add(Encoding.ASCII.GetString(data, 0, datasize))
                                          End SyncLock
                                      End Sub
            good.GetURL(1, "/axis-cgi/param.cgi?action=list&group=IOPort", "GOOD", True, Nothing, False)
            WaitFor(pages, 1)
            Assert.Equal("GOOD 0", results(0))
            Assert.Equal("root.IOPort.I0.Direction=input", pages(0))

            ' With a wrong password the hash never matches, the server keeps answering 401, and
            ' the result is -2.
            Dim bad As New SimpleHTTPParser(camera.Address, "admin", "wrong", 0, 0, 2, Trust)
            AddHandler bad.PageResult, Sub(clientcontext, command, result, userdata)
                                           SyncLock results
                                               results.Add(command & " " & result)
                                           End SyncLock
                                       End Sub
            bad.GetURL(1, "/axis-cgi/param.cgi?action=list&group=IOPort", "BAD", True, Nothing, False)
            WaitFor(results, 2)
            Assert.Equal("BAD -2", results(1))
        End Using
    End Sub

    <Fact>
    Public Sub AxisPullIOParserPollsInputsAndSwitchesOutputs()
        Using camera As New Camera(Sub(context)
                                       If context.Request.RawUrl.StartsWith("/axis-cgi/io/input.cgi") Then
                                           ' The input poll always answers input 1 on and input 2
                                           ' off; any other request, such as the output switch,
                                           ' gets OK.
                                           Reply(context, "input1=1" & vbCrLf & "input2=0" & vbCrLf)
                                       Else
                                           Reply(context, "OK")
                                       End If
                                   End Sub)
            ' The test expects metadata items prefixed with device id 3, the 3 given here.
            Dim parser As New AxisPullIOParser(camera.Address, "", "", 5000, 0, 3, Trust, 50, 0)
            Dim items As New List(Of String)
            parser.ProvideMetaData(Sub(context, deviceid, itemlist)
                                       SyncLock items
                                           For Each item As MetaItem In itemlist
                                               items.Add(deviceid & ":" & item.ToString())
                                           Next
                                       End SyncLock
                                   End Sub)
            parser.Attach()
            ' Inputs 1 and 2 are polled; no outputs are listed.
            parser.UpdateInputs(New List(Of Integer) From {1, 2}, New List(Of Integer))
            ' polling goes on: the second answer comes from a second request
            WaitFor(items, 4)
            ' The test expects a request with action=2:/500%5C for this call.
            parser.Activate(2, 500)
            ' The pause lets the output request reach the camera before Detach.
            Thread.Sleep(300)
            parser.Detach()

            ' Items read "I", port, state: the first poll gives 1 1 and 2 0, and the second poll
            ' repeats input 1.
            Assert.Equal("3:I 1 1", items(0))
            Assert.Equal("3:I 2 0", items(1))
            Assert.Equal("3:I 1 1", items(2))
            Assert.Contains("/axis-cgi/io/input.cgi?check=1,2", camera.Requests)
            Assert.Contains("/axis-cgi/io/output.cgi?action=2:/500%5C", camera.Requests)
        End Using
    End Sub

    ''' <summary>
    ''' Namespace URIs used to find the SOAP body and the WS-Security Password element, and to check
    ''' its Type attribute.
    ''' </summary>
    Private Const Env As String = "http://www.w3.org/2003/05/soap-envelope"
    Private Const Wsse As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-wssecurity-secext-1.0.xsd"
    Private Const Profile As String = "http://docs.oasis-open.org/wss/2004/01/oasis-200401-wss-username-token-profile-1.0"

    ''' <summary>
    ''' Wraps an answer in a SOAP 1.2 envelope declaring every prefix the canned answers use.
    ''' </summary>
    Private Shared Function Soap(body As String) As String
        Return "<env:Envelope xmlns:env=""" & Env & """ xmlns:tev=""http://www.onvif.org/ver10/events/wsdl"" xmlns:wsnt=""http://docs.oasis-open.org/wsn/b-2"" " &
               "xmlns:wstop=""http://docs.oasis-open.org/wsn/t-1"" xmlns:wsa=""http://www.w3.org/2005/08/addressing"" xmlns:tt=""http://www.onvif.org/ver10/schema"" " &
               "xmlns:tns1=""http://www.onvif.org/ver10/topics""><env:Body>" & body & "</env:Body></env:Envelope>"
    End Function

    <Fact>
    Public Sub ONVIFEventParserPullsAnEventOfADiscoveredTopic()
        Dim pulls As Integer
        Dim headers As New List(Of String)
        ' The variable is declared first so the handler can read camera.Address when building the
        ' pull-point URL. It is assigned before any request can come in.
        Dim camera As Camera = Nothing
        camera = New Camera(Sub(context)
                                Dim request As New Xml.XmlDocument
                                ' The request is parsed as XML, and the local name of the Body's
                                ' first child picks the operation.
                                request.Load(context.Request.InputStream)
                                Dim body As Xml.XmlNode = request.GetElementsByTagName("Body", Env)(0).FirstChild
                                Dim answer As String = ""
                                Select Case body.LocalName
                                    Case "GetEventProperties"
                                        ' Offers one topic, RuleEngine/CellMotionDetector/Motion,
                                        ' with a VideoSourceConfigurationToken source item and an
                                        ' IsMotion data item.
                                        answer = "<tev:GetEventPropertiesResponse><tev:TopicNamespaceLocation>http://www.onvif.org/onvif/ver10/topics/topicns.xml</tev:TopicNamespaceLocation>" &
                                                 "<wsnt:FixedTopicSet>true</wsnt:FixedTopicSet><wstop:TopicSet><tns1:RuleEngine><CellMotionDetector><Motion wstop:topic=""true"">" &
                                                 "<tt:MessageDescription IsProperty=""true""><tt:Source><tt:SimpleItemDescription Name=""VideoSourceConfigurationToken"" Type=""tt:ReferenceToken""/></tt:Source>" &
                                                 "<tt:Data><tt:SimpleItemDescription Name=""IsMotion"" Type=""xs:boolean""/></tt:Data></tt:MessageDescription>" &
                                                 "</Motion></CellMotionDetector></tns1:RuleEngine></wstop:TopicSet></tev:GetEventPropertiesResponse>"
                                    Case "CreatePullPointSubscription"
                                        ' The subscription address is on the same server, and a
                                        ' SubscriptionId reference parameter in namespace urn:test
                                        ' must be echoed back on each pull.
                                        answer = "<tev:CreatePullPointSubscriptionResponse><tev:SubscriptionReference><wsa:Address>http://" & camera.Address & "/onvif/pullpoint/7</wsa:Address>" &
                                                 "<wsa:ReferenceParameters><x:SubscriptionId xmlns:x=""urn:test"">7</x:SubscriptionId></wsa:ReferenceParameters></tev:SubscriptionReference>" &
                                                 "<wsnt:CurrentTime>2024-01-01T00:00:00Z</wsnt:CurrentTime><wsnt:TerminationTime>2024-01-01T00:01:00Z</wsnt:TerminationTime></tev:CreatePullPointSubscriptionResponse>"
                                    Case "PullMessages"
                                        SyncLock headers
                                            ' Records the pull's path, how many SubscriptionId
                                            ' elements it carried, and the Type of its Password
                                            ' element.
                                            headers.Add(context.Request.RawUrl & " " & request.GetElementsByTagName("SubscriptionId", "urn:test").Count & " " & request.GetElementsByTagName("Password", Wsse)(0).Attributes("Type").Value)
                                        End SyncLock
                                        Dim message As String = ""
                                        ' Only the first pull returns a message. Later pulls wait
                                        ' 200 ms and answer empty, like a long poll with no news,
                                        ' so the parser's loop does not spin.
                                        If Interlocked.Increment(pulls) = 1 Then
                                            message = "<wsnt:NotificationMessage><wsnt:Topic Dialect=""http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet"">tns1:RuleEngine/CellMotionDetector/Motion</wsnt:Topic>" &
                                                      "<wsnt:Message><tt:Message UtcTime=""2024-01-01T00:00:01Z"" PropertyOperation=""Changed""><tt:Source><tt:SimpleItem Name=""VideoSourceConfigurationToken"" Value=""VSC1""/></tt:Source>" &
                                                      "<tt:Data><tt:SimpleItem Name=""IsMotion"" Value=""true""/></tt:Data></tt:Message></wsnt:Message></wsnt:NotificationMessage>"
                                        Else
                                            Thread.Sleep(200)
                                        End If
                                        answer = "<tev:PullMessagesResponse><tev:CurrentTime>2024-01-01T00:00:01Z</tev:CurrentTime><tev:TerminationTime>2024-01-01T00:01:00Z</tev:TerminationTime>" & message & "</tev:PullMessagesResponse>"
                                    Case "Unsubscribe"
                                        answer = "<wsnt:UnsubscribeResponse/>"
                                End Select
                                Reply(context, Soap(answer), "application/soap+xml; charset=utf-8")
                            End Sub)
        Using camera
            ' The final 2 selects the digest password form checked below; 8 is the device id
            ' asserted in the event handler.
            Dim parser As New ONVIFEventParser(camera.Address, "admin", "pw", 5000, 0, 8, Trust, 0, "/onvif/event_service", 2)
            Dim events As New List(Of DynamicEventSource)
            AddHandler parser.NotifyEvent, Sub(deviceid, source)
                                               Assert.Equal(8S, deviceid)
                                               SyncLock events
                                                   events.Add(source)
                                               End SyncLock
                                           End Sub
            parser.Attach()
            WaitFor(events, 1)
            parser.Detach()

            Assert.Single(events)
            ' The topic comes back as a path joined with backslashes, without the tns1 prefix.
            Assert.Equal("RuleEngine\CellMotionDetector\Motion", events(0).realname)
            ' Data and source items are stored by their Name attribute.
            Assert.Equal("true", events(0).datastore("IsMotion").dynamicvalue)
            Assert.Equal("VSC1", events(0).sourcestore("VideoSourceConfigurationToken").dynamicvalue)
            ' The discovered topic is also listed by GetDynamicSources.
            Assert.Equal("RuleEngine\CellMotionDetector\Motion", parser.GetDynamicSources()(0).realname)
            ' pulls go to the subscription's address, carry its reference parameters and the
            ' UsernameToken with a digest password (authtype 2)
            Assert.Equal("/onvif/pullpoint/7 1 " & Profile & "#PasswordDigest", headers(0))
            ' The first request goes to the event service path given to the constructor.
            Assert.Equal("/onvif/event_service", camera.Requests(0))
        End Using
    End Sub

    <Fact>
    Public Sub ONVIFEventParserPullsALongSubscriptionAddressWithoutCredentials()
        ' without credentials the pulls still carry the reference parameters, and an address past
        ' 100 characters is kept whole
        Dim pullpoint As String = "/onvif/pullpoint/" & New String("a"c, 120)
        Dim pulls As New List(Of String)
        Dim camera As Camera = Nothing
        camera = New Camera(Sub(context)
                                Dim request As New Xml.XmlDocument
                                request.Load(context.Request.InputStream)
                                Dim answer As String = ""
                                Select Case request.GetElementsByTagName("Body", Env)(0).FirstChild.LocalName
                                    Case "GetEventProperties"
                                        answer = "<tev:GetEventPropertiesResponse><wstop:TopicSet><tns1:Device><Trigger wstop:topic=""true""><tt:MessageDescription>" &
                                                 "<tt:Data><tt:SimpleItemDescription Name=""State"" Type=""xs:boolean""/></tt:Data></tt:MessageDescription></Trigger></tns1:Device></wstop:TopicSet></tev:GetEventPropertiesResponse>"
                                    Case "CreatePullPointSubscription"
                                        answer = "<tev:CreatePullPointSubscriptionResponse><tev:SubscriptionReference><wsa:Address>http://" & camera.Address & pullpoint & "</wsa:Address>" &
                                                 "<wsa:ReferenceParameters><x:SubscriptionId xmlns:x=""urn:test"">7</x:SubscriptionId></wsa:ReferenceParameters></tev:SubscriptionReference>" &
                                                 "<wsnt:CurrentTime>2024-01-01T00:00:00Z</wsnt:CurrentTime><wsnt:TerminationTime>2024-01-01T00:01:00Z</wsnt:TerminationTime></tev:CreatePullPointSubscriptionResponse>"
                                    Case "PullMessages"
                                        SyncLock pulls
                                            pulls.Add(context.Request.RawUrl & " " & request.GetElementsByTagName("SubscriptionId", "urn:test").Count)
                                        End SyncLock
                                        ' The 200 ms delay on every pull keeps the parser's
                                        ' polling loop from running hot.
                                        Thread.Sleep(200)
                                        answer = "<tev:PullMessagesResponse><tev:CurrentTime>2024-01-01T00:00:01Z</tev:CurrentTime><tev:TerminationTime>2024-01-01T00:01:00Z</tev:TerminationTime></tev:PullMessagesResponse>"
                                    Case "Unsubscribe"
                                        answer = "<wsnt:UnsubscribeResponse/>"
                                End Select
                                Reply(context, Soap(answer), "application/soap+xml; charset=utf-8")
                            End Sub)
        Using camera
            Dim parser As New ONVIFEventParser(camera.Address, "", "", 5000, 0, 8, Trust, 0, "/onvif/event_service", 2)
            parser.Attach()
            WaitFor(pulls, 1)
            parser.Detach()

            Assert.NotEmpty(pulls)
            ' The full long path arrives unshortened, and the reference parameter is present
            ' without any security header.
            Assert.Equal(pullpoint & " 1", pulls(0))
        End Using
    End Sub

    ''' <summary>
    ''' One multipart part whose XML holds a 640x480 processing size, one tracked object with a
    ''' variable left edge, one path point and one alert name.
    ''' </summary>
    Private Shared Function VTrackPart(left As Integer, alert As String) As Byte()
        Dim xml As String = "<VTrackData><TimeStampUSec>1700000000000000</TimeStampUSec><ProcessingSize><Width>640</Width><Height>480</Height></ProcessingSize>" &
                            "<TrackedObjects size=""1""><Object><Size>12</Size><BoundingBox><Left>" & left & "</Left><Top>120</Top><Right>320</Right><Bottom>360</Bottom></BoundingBox>" &
                            "<Motion><Path><Point><X>320</X><Y>240</Y></Point></Path></Motion></Object></TrackedObjects>" &
                            "<ActiveEvents><Alert><Name>" & alert & "</Name></Alert></ActiveEvents></VTrackData>"
        Dim body As Byte() = Encoding.UTF8.GetBytes(xml)
        Return Encoding.ASCII.GetBytes("--vtrackboundary" & vbCrLf & "Content-Type: text/xml" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & vbCrLf & xml & vbCrLf)
    End Function

    <Fact>
    Public Sub VTrackObjectParserTurnsMetadataPartsIntoObjectData()
        Using camera As New Camera(Sub(context)
                                       context.Response.ContentType = "multipart/mixed; boundary=vtrackboundary"
                                       Send(context, VTrackPart(160, "Intrusion"))
                                       Thread.Sleep(WAIT)
                                   End Sub)
            ' The empty path and "2" lead to the expected /video.cgi URL with source=2; 5 is the
            ' device id.
            Dim parser As New VTrackObjectParser(camera.Address, "", "", 5000, 0, 5, Trust, 1, "", "2")
            Dim data As New List(Of ObjectData)
            Dim alerts As New List(Of String)
            AddHandler parser.ObjectData, Sub(deviceid, streamid, objectdata)
                                              SyncLock data
                                                  data.Add(objectdata)
                                              End SyncLock
                                          End Sub
            AddHandler parser.ObjectEvent, Sub(deviceid, streamid, names)
                                               SyncLock alerts
                                                   alerts.AddRange(names)
                                               End SyncLock
                                           End Sub
            parser.Attach()
            ' The wait is on the alert because object data and alert come from the same part.
            WaitFor(alerts, 1)
            parser.Detach()

            Assert.Single(data)
            ' The timestamp is taken over unchanged, in microseconds.
            Assert.Equal(1700000000000000L, data(0).absolutetimestamp)
            Dim tracked As TrackedObject = data(0).trackedobjects(0)
            ' Pixel values are scaled to 0..100000 of the processing size: left 160/640 gives
            ' 25000, top 120/480 gives 25000, width (320-160)/640 gives 25000, height
            ' (360-120)/480 gives 50000.
            Assert.Equal(25000, tracked.boundingbox.left)
            Assert.Equal(25000, tracked.boundingbox.top)
            Assert.Equal(25000, tracked.boundingbox.width)
            Assert.Equal(50000, tracked.boundingbox.height)
            Assert.Equal(12, tracked.size)
            ' Path point x 320 of 640 gives 50000.
            Assert.Equal(50000, tracked.pathlist(0).pointpoint.x)
            Assert.Equal({"Intrusion"}, alerts.ToArray())
            Assert.StartsWith("/video.cgi?source=2&tags=vtrack%20", camera.Requests(0))
        End Using
    End Sub

    <Fact>
    Public Sub MultipartParserStopsAtAPartWithoutContentLength()
        ' the second part has no Content-Length: the parser marks the stream bad and reads no further
        ' part until the connection is rebuilt
        Using camera As New Camera(Sub(context)
                                       context.Response.ContentType = "multipart/mixed; boundary=vtrackboundary"
                                       Send(context, VTrackPart(160, "First"))
                                       ' This part has no Content-Length.
                                       Send(context, Encoding.ASCII.GetBytes("--vtrackboundary" & vbCrLf & "Content-Type: text/xml" & vbCrLf & vbCrLf & "<VTrackData/>" & vbCrLf))
                                       ' The third part is well formed, but the test expects it
                                       ' never to be delivered.
                                       Send(context, VTrackPart(0, "Third"))
                                       Thread.Sleep(WAIT)
                                   End Sub)
            ' Given an explicit path, the parser requests it as-is instead of building the
            ' /video.cgi URL.
            Dim parser As New VTrackObjectParser(camera.Address, "", "", 5000, 0, 5, Trust, 1, "/vtrack", "")
            Dim alerts As New List(Of String)
            AddHandler parser.ObjectEvent, Sub(deviceid, streamid, names)
                                               SyncLock alerts
                                                   alerts.AddRange(names)
                                               End SyncLock
                                           End Sub
            parser.Attach()
            WaitFor(alerts, 1)
            ' The extra 500 ms gives the third part time to show up wrongly.
            Thread.Sleep(500)
            parser.Detach()

            Assert.Equal({"First"}, alerts.ToArray())
            Assert.Equal("/vtrack", camera.Requests(0))
        End Using
    End Sub

    ''' <summary>
    ''' One metadata frame with one object. Its box runs from left (variable) to 0.5, with top 0.5
    ''' and bottom -0.5, and its type carries likelihood 0.8.
    ''' </summary>
    Private Shared Function MetadataFrame(objectid As String, left As String, typename As String) As String
        Return "<tt:MetadataStream xmlns:tt=""http://www.onvif.org/ver10/schema""><tt:VideoAnalytics><tt:Frame UtcTime=""2024-01-01T00:00:00Z"">" &
               "<tt:Object ObjectId=""" & objectid & """><tt:Appearance><tt:Shape><tt:BoundingBox left=""" & left & """ top=""0.5"" right=""0.5"" bottom=""-0.5""/>" &
               "<tt:CenterOfGravity x=""0"" y=""0""/></tt:Shape><tt:Class><tt:Type Likelihood=""0.8"">" & typename & "</tt:Type></tt:Class></tt:Appearance></tt:Object>" &
               "</tt:Frame></tt:VideoAnalytics></tt:MetadataStream>"
    End Function

    <Fact>
    Public Sub ONVIFObjectParserTracksObjectsOfTheMetadataStream()
        Dim timer As New dalbemex.MainTimer(0)
        ' No network is used; frames are fed directly with ProvideData, and 7 is the device id
        ' asserted in the handler.
        Dim parser As New ONVIFObjectParser(7, timer)
        Dim data As New List(Of ObjectData)
        AddHandler parser.ObjectData, Sub(context, usertype, userid, deviceid, streamid, objectdata, external)
                                          Assert.Equal(7S, deviceid)
                                          ' The test expects object data on stream 101.
                                          Assert.Equal(101, streamid)
                                          data.Add(objectdata)
                                      End Sub
        ' The custom store maps "forklift" to 3, and the type "Forklift" below still matches it.
        parser.SetCustomObjectStore({New Dictionary(Of String, Integer) From {{"forklift", 3}}})
        parser.ProvideData(MetadataFrame("ext-9", "-0.5", "Human"))
        ' Same external id as before, with the left edge moved from -0.5 to -0.4.
        parser.ProvideData(MetadataFrame("ext-9", "-0.4", "Human"))
        parser.ProvideData(MetadataFrame("ext-4", "-0.5", "Forklift"))
        ' Malformed XML raises no object data and no exception; the count stays 3.
        parser.ProvideData("<not xml")
        parser.Close()

        Assert.Equal(3, data.Count)
        Dim first As TrackedObject = data(0).trackedobjects(0)
        Assert.Equal(1, first.id)
        ' The type "Human" gives class 1.
        Assert.Equal(1, first.classid)
        Assert.Equal(0.8F, first.confidencefloat)
        ' Coordinates from -1..1 map to 0..100000 with y flipped. Left -0.5 gives 25000, top 0.5
        ' gives 25000, and the span of 1.0 gives width and height 50000.
        Assert.Equal(New IntRectangle(25000, 25000, 50000, 50000), first.boundingbox)
        ' the same external id keeps its local id and grows its path
        Dim second As TrackedObject = data(1).trackedobjects(0)
        Assert.Equal(1, second.id)
        Assert.Equal(2, second.pathlist.Count)
        ' custom classes count from 500
        Dim third As TrackedObject = data(2).trackedobjects(0)
        Assert.Equal(2, third.id)
        Assert.Equal(503, third.classid)
    End Sub

    <Fact>
    Public Sub ONVIFObjectParserSkipsAnEmptyVideoAnalyticsElement()
        ' an empty VideoAnalytics element before the one with the frame must not lose the frame
        Dim timer As New dalbemex.MainTimer(0)
        Dim parser As New ONVIFObjectParser(7, timer)
        Dim data As New List(Of ObjectData)
        AddHandler parser.ObjectData, Sub(context, usertype, userid, deviceid, streamid, objectdata, external)
                                          data.Add(objectdata)
                                      End Sub
        ' An empty self-closing VideoAnalytics element is inserted in front of the real one.
        parser.ProvideData(MetadataFrame("ext-1", "-0.5", "Human").Replace("<tt:VideoAnalytics>", "<tt:VideoAnalytics/><tt:VideoAnalytics>"))
        parser.Close()

        Assert.Single(data)
        Assert.Equal(1, data(0).trackedobjects(0).classid)
    End Sub

    <Fact>
    Public Sub FileParserReplaysTheRecordingsOfAFolder()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "priraren-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Using stream As New FileStream(Path.Combine(folder, "a.ats"), FileMode.Create)
            ' A 16-byte file header. BitConverter writes the Int32 3 into bytes 4 to 7, the same
            ' as the number of samples written after it.
            Dim header(15) As Byte
            header(0) = 10 : header(1) = 10 : header(2) = 10 : header(3) = 11
            Buffer.BlockCopy(BitConverter.GetBytes(3), 0, header, 4, 4)
            stream.Write(header, 0, 16)
            For i As Integer = 0 To 2
                ' Recorded stamps are 10000 apart: 1000000, 1010000, 1020000.
                Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.MJPEG, 1, 64, 1000000L + i * 10000L, 100L * i)
                ' Byte 40 marks each sample with 1, 2 or 3 so their order can be checked.
                sample.samplebuffer(40) = CByte(i + 1)
                stream.Write(sample.samplebuffer, 0, sample.datasize)
            Next
        End Using
        ' A non-recording file in the same folder must not stop the replay.
        File.WriteAllText(Path.Combine(folder, "notes.txt"), "not a recording")

        Dim timer As New dalbemex.MainTimer(0)
        Dim parser As New FileParser(timer, 9, 0, "file://" & folder, 0, "", False)
        Dim samples As New List(Of MediaSample)
        AddHandler parser.SampleReceived, Sub(deviceid, streamindex, sample)
                                              Assert.Equal(9S, deviceid)
                                              SyncLock samples
                                                  samples.Add(sample)
                                              End SyncLock
                                          End Sub
        parser.Attach()
        WaitFor(samples, 3)
        parser.Detach()
        Directory.Delete(folder, True)

        ' At least three, since more samples can arrive before Detach takes effect.
        Assert.True(samples.Count >= 3)
        For i As Integer = 0 To 2
            Assert.Equal(CByte(i + 1), samples(i).samplebuffer(40))
        Next
        ' replayed samples are stamped on this machine's clock, keeping the recorded spacing
        Assert.Equal(10000L, samples(1).absolutetimestamp - samples(0).absolutetimestamp)
    End Sub

End Class
