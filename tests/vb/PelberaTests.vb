Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports belnotec
Imports pelbera

Public Class PelberaTests

    ''' <summary>
    ''' Timeout in milliseconds shared by socket receives, event waits and polling loops throughout
    ''' these tests.
    ''' </summary>
    Private Const WAIT As Integer = 5000

    ''' <summary>
    ''' Binds port 0 so the OS picks a free loopback port, reads the port back and releases it. The
    ''' port is only likely to stay free until someone binds it; tests also use it as an address
    ''' where nothing listens.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Receives until count bytes have arrived or the peer closes (Receive returns 0). A receive
    ''' that outlasts WAIT throws instead. On a close, the array is cut to what arrived, so a
    ''' zero-length result means the peer closed before sending anything; tests use that to see a
    ''' connection was ended.
    ''' </summary>
    Private Shared Function ReadExactly(socket As Socket, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer
        socket.ReceiveTimeout = WAIT
        While offset < count
            Dim n As Integer = socket.Receive(data, offset, count - offset, SocketFlags.None)
            If n = 0 Then Exit While
            offset += n
        End While
        ' With offset 0 this ReDim gives an empty array; otherwise it keeps the offset bytes
        ' already read.
        If offset < count Then ReDim Preserve data(offset - 1)
        Return data
    End Function

    ''' <summary>
    ''' Builds an audio sample with subtype 1 and device id 3, whose payload is the ASCII text
    ''' copied right after the header. Both timestamp arguments get the same value.
    ''' </summary>
    Private Shared Function TextSample(text As String, timestamp As Long) As MediaSample
        Dim payload As Byte() = Encoding.ASCII.GetBytes(text)
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, 1, 3, payload.Length, timestamp, timestamp)
        Buffer.BlockCopy(payload, 0, sample.samplebuffer, MediaSample.HEADERSIZE, payload.Length)
        Return sample
    End Function

    ''' <summary>
    ''' Reverses TextSample: datasize includes the header, so the text spans datasize - HEADERSIZE
    ''' bytes starting at HEADERSIZE.
    ''' </summary>
    Private Shared Function Payload(sample As MediaSample) As String
        Return Encoding.ASCII.GetString(sample.samplebuffer, MediaSample.HEADERSIZE, sample.datasize - MediaSample.HEADERSIZE)
    End Function

    ' A server side as the matrix streams have it: accepts the receiver, answers its 17-byte request
    ' with the 40-byte reply that carries the connection id at bytes 32..39.
    Private Class MediaServer
        ''' <summary>
        ''' Bound to port 0 so the OS picks a free port, which Port reads back for the receiver to
        ''' connect to.
        ''' </summary>
        Public listener As New TcpListener(IPAddress.Loopback, 0)
        Public accepted As Socket
        Public request As Byte()

        Public Sub New()
            listener.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Blocks until the receiver connects and keeps its socket and its 17-byte request for the
        ''' test. The reply is 40 bytes, all zero apart from the connection id, which is written in
        ''' BitConverter's machine byte order.
        ''' </summary>
        Public Sub AcceptAndReply(connectionid As Long)
            accepted = listener.AcceptSocket()
            request = ReadExactly(accepted, 17)
            Dim reply(39) As Byte
            Buffer.BlockCopy(BitConverter.GetBytes(connectionid), 0, reply, 32, 8)
            accepted.Send(reply)
        End Sub
    End Class

    <Fact>
    Public Sub TCPSenderPassesSamplesToTheTCPReceiverThroughTheNetManager()
        Dim timer As New dalbemex.MainTimer(0)
        Dim manager As New cNetManager
        ' Before Open, the manager creates no receiver and returns Nothing.
        Assert.Null(manager.CreateTCPReceiver(IPAddress.Loopback, 1, 0))
        manager.Open(timer)

        Dim server As New MediaServer
        Dim receiver As cMediaReceiver = manager.CreateTCPReceiver(IPAddress.Loopback, server.Port, 0)
        Dim connected As Long = -1
        Dim samples As New List(Of MediaSample)
        Dim arrived As New ManualResetEvent(False)
        ' The first handler keeps the connection id reported from the reply. The second collects
        ' samples under a lock and releases the test thread once both have arrived.
        receiver.RegisterEventHandlers(Sub(id, u) connected = id,
                                       Sub(s, u)
                                           SyncLock samples
                                               samples.Add(s)
                                               If samples.Count = 2 Then arrived.Set()
                                           End SyncLock
                                       End Sub, Nothing, Nothing)
        ' The request byte at index 16 must echo the 7 passed to Connect. The 4242 in the reply is
        ' what the connected handler has to report.
        receiver.Connect(7)
        server.AcceptAndReply(4242)
        Assert.Equal(CByte(7), server.request(16))

        Dim disconnected As Long = -1
        ' The sender writes on the server's end of the same connection, so its samples flow back
        ' to the receiver. 4242 is the id it must report to the disconnect callback.
        Dim sender As cMediaSender = manager.CreateTCPSender(server.accepted, False, 4242, Sub(s, id) disconnected = id)
        ' A buffer level has to be set before sending, or SendSample refuses the sample, as the
        ' UDP test below shows.
        sender.SetBufferLevel(8, 0)
        Dim first As MediaSample = TextSample("first sample", 637000000000000000L)
        Assert.True(sender.SendSample(first))
        ' A 300000-byte payload checks that a large sample arrives whole after the small one, not
        ' cut at some read boundary.
        Assert.True(sender.SendSample(TextSample(New String("x"c, 300000), 637000000000000001L)))

        Assert.True(arrived.WaitOne(WAIT))
        Assert.Equal(4242L, connected)
        Assert.Equal("first sample", Payload(samples(0)))
        ' The timestamp and the device id must pass through the stream unchanged.
        Assert.Equal(first.absolutetimestamp, samples(0).absolutetimestamp)
        Assert.Equal(CShort(3), samples(0).deviceid)
        ' datasize counts the header, so the large sample comes out as 300000 + HEADERSIZE.
        Assert.Equal(300000 + MediaSample.HEADERSIZE, samples(1).datasize)

        ' The receiver going away closes the sender, which reports its connection id.
        receiver.Close()
        ' The disconnect callback sets no event, so the test polls the variable every 10 ms until
        ' it changes or WAIT runs out.
        Dim until As Date = Date.Now.AddMilliseconds(WAIT)
        While disconnected = -1 AndAlso Date.Now < until
            Thread.Sleep(10)
        End While
        Assert.Equal(4242L, disconnected)
        Assert.False(sender.Connected)
        ' Once its connection is gone, the sender refuses further samples instead of queueing
        ' them.
        Assert.False(sender.SendSample(first))

        manager.Close()
        ' After Close, the manager creates no sender, just as it created no receiver before Open.
        Assert.Null(manager.CreateTCPSender(server.accepted, False, 1, Nothing))
        server.listener.Stop()
        timer.Close()
    End Sub

    <Fact>
    Public Sub TCPReceiverDropsAStreamWithABadSampleHeader()
        Dim timer As New dalbemex.MainTimer(0)
        Dim manager As New cNetManager
        manager.Open(timer)
        Dim server As New MediaServer
        ' Unlike the other TCP tests, the third argument is 12 here, which changes the request the
        ' server reads below.
        Dim receiver As cMediaReceiver = manager.CreateTCPReceiver(IPAddress.Loopback, server.Port, 12)
        Dim status As Integer = -1
        Dim statusevent As New ManualResetEvent(False)
        Dim samples As Integer
        Dim connected As Boolean
        ' Handlers in order are connected, sample, status and one left as Nothing. The status
        ' handler records the state as an integer and releases the wait.
        receiver.RegisterEventHandlers(Sub(id, u) connected = True, Sub(s, u) samples += 1, Sub(id, u)
                                                                             status = id
                                                                             statusevent.Set()
                                                                         End Sub, Nothing)
        receiver.Connect(3)

        ' With a cloud server id the request grows to 33 bytes: 1, the id at 4..5, the group at 32.
        server.accepted = server.listener.AcceptSocket()
        Dim request As Byte() = ReadExactly(server.accepted, 33)
        Assert.Equal(CByte(1), request(0))
        Assert.Equal(CShort(12), BitConverter.ToInt16(request, 4))
        Assert.Equal(CByte(3), request(32))
        ' The reply, a special sample and then a header with an unknown marker, all in one send:
        ' the special sample passes, the bad header ends the connection.
        Dim bad As Byte() = TextSample("bad", 637000000000000000L).samplebuffer
        ' Only the first header byte is changed; the size and payload stay valid, so the drop must
        ' come from that byte alone.
        bad(0) = &H11
        ' New Byte(39) {} is a 40-byte reply with connection id 0. Special(5, 9) is the sample
        ' that must still be delivered, which makes samples equal 1.
        server.accepted.Send(New Byte(39) {}.Concat(MediaSample.Special(5, 9).samplebuffer).Concat(bad).ToArray())

        Assert.True(statusevent.WaitOne(WAIT))
        ' The status handler receives the Disconnect state as its id argument.
        Assert.Equal(CInt(MediaReceiverStates.Disconnect), status)
        Assert.True(connected)
        Assert.Equal(1, samples)
        Assert.False(receiver.Connected)
        ' The receiver has closed its end, so the server's next read returns no bytes.
        Assert.Equal(0, ReadExactly(server.accepted, 1).Length)

        receiver.Close()
        server.listener.Stop()
        timer.Close()
    End Sub

    <Fact>
    Public Sub TCPReceiverReadsSamplesAgainAfterReconnectingFromABadStream()
        Dim timer As New dalbemex.MainTimer(0)
        Dim manager As New cNetManager
        manager.Open(timer)
        Dim server As New MediaServer
        Dim receiver As cMediaReceiver = manager.CreateTCPReceiver(IPAddress.Loopback, server.Port, 0)
        ' AutoResetEvent makes each WaitOne take one Set, so a wait after the reconnect is not
        ' satisfied by a signal from the first connection.
        Dim statusevent As New AutoResetEvent(False)
        Dim arrived As New AutoResetEvent(False)
        Dim samples As New List(Of String)
        receiver.RegisterEventHandlers(Nothing, Sub(s, u)
                                                    SyncLock samples
                                                        samples.Add(Payload(s))
                                                    End SyncLock
                                                    arrived.Set()
                                                End Sub, Sub(id, u) statusevent.Set(), Nothing)
        ' A bad sample header ends the first connection.
        receiver.Connect(1)
        server.AcceptAndReply(1)
        Dim bad As Byte() = TextSample("bad", 637000000000000000L).samplebuffer
        bad(0) = &H11
        ' AcceptAndReply has already sent the reply, so the bad sample arrives on its own.
        server.accepted.Send(bad)
        Assert.True(statusevent.WaitOne(WAIT))

        ' After a reconnect, a good sample in the same send as the reply arrives, and only once.
        receiver.Connect(1)
        server.accepted = server.listener.AcceptSocket()
        ' The request is read and thrown away. The reply then goes out in the same send as the
        ' sample, so the receiver must keep the bytes that follow the 40-byte reply in one read.
        ReadExactly(server.accepted, 17)
        server.accepted.Send(New Byte(39) {}.Concat(TextSample("good", 637000000000000001L).samplebuffer).ToArray())
        Assert.True(arrived.WaitOne(WAIT))
        ' The pause gives a duplicate delivery time to show up before the list is compared with a
        ' single "good".
        Thread.Sleep(200)
        Assert.Equal(New String() {"good"}, samples.ToArray())
        Assert.True(receiver.Connected)

        receiver.Close()
        server.listener.Stop()
        timer.Close()
    End Sub

    <Fact>
    Public Sub UDPSenderPassesSamplesToTheUDPReceiver()
        Dim timer As New dalbemex.MainTimer(0)
        Dim manager As New cNetManager
        manager.Open(timer)

        ' The receiver joins a multicast group on the loopback interface; the sender sends to the
        ' receiver's loopback address, which the receiver takes as well.
        Dim port As Integer = FreePort()
        ' The receiver gets a loopback endpoint and a multicast group on the same port; the sender
        ' below only ever targets the loopback endpoint.
        Dim receiver As cMediaReceiver = manager.CreateUDPReceiver(New IPEndPoint(IPAddress.Loopback, port), New IPEndPoint(IPAddress.Parse("239.255.11.11"), port))
        Dim samples As New List(Of MediaSample)
        Dim arrived As New ManualResetEvent(False)
        receiver.RegisterEventHandlers(Nothing, Sub(s, u)
                                                    SyncLock samples
                                                        samples.Add(s)
                                                        If samples.Count = 2 Then arrived.Set()
                                                    End SyncLock
                                                End Sub, Nothing, Nothing)
        ' For UDP, Connect involves no handshake, so the receiver counts as connected as soon as
        ' it returns.
        receiver.Connect(0)
        Assert.True(receiver.Connected)

        ' A connected UDP socket fixes the destination, so the sender can write datagrams without
        ' naming an address.
        Dim socket As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        socket.Connect(New IPEndPoint(IPAddress.Loopback, port))
        Dim sender As cMediaSender = manager.CreateUDPSender(socket)
        ' Without a buffer level the queue counts as full.
        Dim now As Long = timer.GetRelativeTimeStamp()
        Assert.False(sender.SendSample(TextSample("none", now)))
        sender.SetBufferLevel(8, 0)

        ' The second sample spans three packets of at most 8192 bytes.
        Assert.True(sender.SendSample(TextSample("small", now)))
        ' 20000 text bytes are more than the 16384 that two 8192-byte packets could carry, which
        ' forces a third packet that the receiver must join back together.
        Assert.True(sender.SendSample(TextSample(New String("y"c, 20000), now + 1)))

        Assert.True(arrived.WaitOne(WAIT))
        Assert.Equal("small", Payload(samples(0)))
        ' Comparing the whole 20000-character payload checks both the order and the completeness
        ' of the reassembled packets.
        Assert.Equal(New String("y"c, 20000), Payload(samples(1)))

        ' Sender and receiver close before the manager, and the timer they were given closes last.
        sender.Close()
        receiver.Close()
        manager.Close()
        timer.Close()
    End Sub

    <Fact>
    Public Sub TCPServerReceiverGroupsUploadedBytesIntoBlocks()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' A client socket and its accepted peer over loopback give the receiver a live connection
        ' with no protocol handshake.
        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        client.Connect(CType(listener.LocalEndpoint, IPEndPoint))
        Dim accepted As Socket = listener.AcceptSocket()

        Dim disconnected As Long = -1
        ' 55 is the connection id that the disconnect callback must report.
        Dim receiver As New cTCPServerReceiver(Of String)("upload", accepted, 55, Sub(s, id) disconnected = id)
        Dim blocks As New List(Of Byte())
        Dim done As New ManualResetEvent(False)
        ' With Setup(10, 4), each block reaches the handler as 14 bytes, with the 10 data bytes
        ' starting at index 4; the reads below skip those first 4 bytes.
        AddHandler receiver.SampleData, Sub(context, data, size)
                                            Assert.Equal("upload", context)
                                            blocks.Add(data)
                                            Assert.Equal(14, size)
                                            If blocks.Count = 2 Then done.Set()
                                        End Sub
        receiver.Setup(10, 4)
        ' 23 bytes are sent: two full blocks of 10 bytes, and the 3 bytes KLM, which do not fill a
        ' block, so only two are expected.
        client.Send(Encoding.ASCII.GetBytes("0123456789abcdefghijKLM"))

        Assert.True(done.WaitOne(WAIT))
        Assert.Equal("0123456789", Encoding.ASCII.GetString(blocks(0), 4, 10))
        Assert.Equal("abcdefghij", Encoding.ASCII.GetString(blocks(1), 4, 10))
        ' This receiver only takes data in; SendSample throws NotImplementedException.
        Assert.Throws(Of NotImplementedException)(Function() receiver.SendSample(TextSample("x", 1)))

        ' The client closing ends the receiver, which reports its connection id.
        client.Close()
        ' The check right after Close has no wait, so the disconnect callback must have run by the
        ' time Close returns.
        receiver.Close()
        Assert.Equal(55L, disconnected)
        Assert.False(receiver.Connected)
        listener.Stop()
    End Sub

    <Fact>
    Public Sub RemoteControlSenderPostsDataToTheControlPage()
        Dim port As Integer = FreePort()
        Dim http As New HttpListener
        http.Prefixes.Add("http://127.0.0.1:" & port & "/")
        http.Start()
        ' The context is requested before the sender starts, so the test can wait for the first
        ' request afterwards.
        Dim pending = http.GetContextAsync()

        Dim sender As New RemoteControlSender("127.0.0.1:" & port, "", "se cret", 0)
        sender.Start()
        ' Both PassData calls have to end up in one POST body of 17 bytes (9 + 8), which is why
        ' body is declared as body(16).
        Assert.True(sender.PassData(Encoding.ASCII.GetBytes("PAN LEFT;")))
        Assert.True(sender.PassData(Encoding.ASCII.GetBytes("ZOOM IN;")))

        Assert.True(pending.Wait(WAIT))
        Dim request As HttpListenerRequest = pending.Result.Request
        Assert.Equal("POST", request.HttpMethod)
        Assert.Equal("/ateascontrol", request.Url.AbsolutePath)
        ' The password travels as the Base64 of its UTF-8 bytes in the hash parameter; its space
        ' never shows up raw in the query.
        Assert.Equal("?hash=" & Convert.ToBase64String(Encoding.UTF8.GetBytes("se cret")), request.Url.Query)
        Assert.Equal("application/control", request.ContentType)
        Dim body(16) As Byte
        Dim offset As Integer
        ' One Read may return fewer bytes than asked, so the loop runs until 17 bytes arrive or
        ' the stream ends.
        While offset < body.Length
            Dim n As Integer = request.InputStream.Read(body, offset, body.Length - offset)
            If n = 0 Then Exit While
            offset += n
        End While
        Assert.Equal("PAN LEFT;ZOOM IN;", Encoding.ASCII.GetString(body, 0, offset))
        ' The sender reached the page, so it must not count as dead even though no response was
        ' written.
        Assert.False(sender.IsDead)

        sender.Close(True)
        http.Close()
    End Sub

    <Fact>
    Public Sub HTTPSendersAnswerDigestAuthenticationAndReportADeadCamera()
        ' The Axis sender sends fixed 480-byte buffers; a 401 with a digest challenge makes it post
        ' again with the digest answer.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim sender As New AxisAudioSender("127.0.0.1:" & port, "user", "pass", 0)
        sender.Start()

        Dim first As Socket = listener.AcceptSocket()
        ' ReadHeaders reads byte by byte, so nothing beyond the blank line is taken from the
        ' socket.
        Dim firstheaders As String = ReadHeaders(first)
        Assert.StartsWith("POST /axis-cgi/audio/transmit.cgi HTTP/1.1", firstheaders)
        Assert.Contains("Expect: 100-continue", firstheaders)
        Assert.DoesNotContain("Authorization", firstheaders)
        ' Only the 401 headers are sent, with realm cam and nonce abc123; the second request has
        ' to echo both.
        first.Send(Encoding.ASCII.GetBytes("HTTP/1.1 401 Unauthorized" & vbCrLf &
                                           "WWW-Authenticate: Digest realm=""cam"", nonce=""abc123""" & vbCrLf & vbCrLf))
        Dim audio(479) As Byte
        audio(0) = 42
        sender.AudioData(New Byte(99) {}, 100) ' other sizes are not sent
        ' the sender reconnects with the answer at the first buffer after it has read the 401
        Dim waituntil As Date = Date.Now.AddMilliseconds(WAIT)
        ' The loop feeds 480-byte buffers and polls Pending. It neither accepts too early nor
        ' blocks forever, and after WAIT the assert below fails.
        While Not listener.Pending() AndAlso Date.Now < waituntil
            sender.AudioData(audio, 480)
            Thread.Sleep(50)
        End While
        Assert.True(listener.Pending())

        Dim second As Socket = listener.AcceptSocket()
        Dim secondheaders As String = ReadHeaders(second)
        Dim uri As String = "/axis-cgi/audio/transmit.cgi"
        Dim md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
        ' Gives the lowercase hex MD5 of a string's UTF-8 bytes, the form a digest answer uses.
        Dim hex As Func(Of String, String) = Function(text) BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        ' Without qop, the answer is MD5(HA1:nonce:HA2), where HA1 = MD5(user:realm:password) and
        ' HA2 = MD5(method:uri). Here those are user:cam:pass and POST plus the transmit path.
        Dim expected As String = hex(hex("user:cam:pass") & ":abc123:" & hex("POST:" & uri))
        Assert.Contains("Authorization: Digest username=""user"", realm=""cam"", nonce=""abc123"", uri=""" & uri & """, response=""" & expected & """", secondheaders)
        Dim data As Byte() = ReadExactly(second, 480)
        Assert.Equal(480, data.Length)
        ' 42 at index 0 shows that the posted bytes are the audio buffer, not the all-zero
        ' 100-byte buffer given earlier.
        Assert.Equal(CByte(42), data(0))
        sender.AudioClose()
        listener.Stop()

        ' A camera that cannot be reached is dead once the keep-alive has fired.
        Dim dead As New RemoteControlSender("127.0.0.1:" & FreePort(), "", "", 0)
        dead.ActivateKeepAlive(20, "ping")
        dead.Start()
        ' Polls IsDead every 10 ms for up to WAIT, since the sender raises no event when it gives
        ' up.
        Dim until As Date = Date.Now.AddMilliseconds(WAIT)
        While Not dead.IsDead AndAlso Date.Now < until
            Thread.Sleep(10)
        End While
        Assert.True(dead.IsDead)
        dead.Close(True)
    End Sub

    <Fact>
    Public Sub SanyoAudioSenderTakesTheSessionCookieAndPostsBlocksWithTheirHeader()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim sender As New SanyoAudioSender("127.0.0.1:" & port, "admin", "pw", 0)
        sender.Start()

        ' The session cookie comes from a GET of the index page.
        Dim getsocket As Socket = listener.AcceptSocket()
        ' Basic credentials are the Base64 of user:password; both the GET and the POST must carry
        ' them.
        Dim basic As String = "Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes("admin:pw"))
        Dim getheaders As String = ReadHeaders(getsocket)
        Assert.StartsWith("GET /index.html HTTP/1.0", getheaders)
        Assert.Contains(basic, getheaders)
        ' The reply sets NOBSESS=s77, which the POST has to send back as a cookie. Closing the
        ' socket ends the GET so the sender can go on to its POST.
        getsocket.Send(Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Set-Cookie: NOBSESS=s77; path=/" & vbCrLf & vbCrLf))
        getsocket.Close()

        Dim post As Socket = listener.AcceptSocket()
        Dim postheaders As String = ReadHeaders(post)
        Assert.StartsWith("POST /cgi-bin/post_audio.cgi HTTP/1.0", postheaders)
        Assert.Contains(basic, postheaders)
        Assert.Contains("Cookie: NOBSESS=s77;", postheaders)

        ' Blocks of 20 header bytes and 2950 audio bytes; the header carries both sizes big-endian.
        Dim block(2969) As Byte
        ' 5 marks the first audio byte, to show that the audio follows the 20-byte header
        ' unchanged.
        block(20) = 5
        sender.AudioData(block, 2970)
        Dim data As Byte() = ReadExactly(post, 2970)
        Assert.Equal(2970, data.Length)
        Assert.Equal(New Byte() {0, 20}, data.Take(2).ToArray())
        ' &H0B86 is 2950 = 2970 - 20. The test left both size fields zero, so the sender must have
        ' written them.
        Assert.Equal(New Byte() {&HB, &H86}, data.Skip(18).Take(2).ToArray())
        Assert.Equal(CByte(5), data(20))

        sender.AudioClose()
        listener.Stop()
    End Sub

    ''' <summary>
    ''' Reads one byte at a time until the text ends with CRLF CRLF, so body bytes stay in the
    ''' socket for ReadExactly. It stops early if the peer closes, and each byte becomes one
    ''' character, which fits ASCII headers.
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

    ' A minimal SMTP server: takes one connection at a time and keeps each message's DATA text.
    Private Class SmtpSink
        Public listener As New TcpListener(IPAddress.Loopback, 0)
        Public messages As New List(Of String)
        ''' <summary>
        ''' Set once per stored message; as an AutoResetEvent, each WaitOne takes one signal.
        ''' </summary>
        Public received As New AutoResetEvent(False)

        Public Sub New()
            listener.Start()
            ' A background thread, so the serve loop does not keep the test process alive.
            Dim t As New Thread(AddressOf serve) With {.IsBackground = True}
            t.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Serves connections one after another. It greets with 220, answers DATA with 354 and
        ''' collects lines up to a lone dot, answers QUIT with 221, and answers every other command
        ''' with 250, so each greeting, sender and recipient command succeeds. Any exception, such
        ''' as AcceptTcpClient failing once the listener is stopped, ends the loop.
        ''' </summary>
        Private Sub serve()
            Try
                While True
                    Using client As TcpClient = listener.AcceptTcpClient()
                        Dim stream As NetworkStream = client.GetStream()
                        Dim reader As New StreamReader(stream, Encoding.ASCII)
                        Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.AutoFlush = True, .NewLine = vbCrLf}
                        writer.WriteLine("220 sink")
                        Do
                            Dim line As String = reader.ReadLine()
                            If line Is Nothing Then Exit Do
                            Dim command As String = line.ToUpperInvariant()
                            If command.StartsWith("DATA") Then
                                writer.WriteLine("354 go")
                                Dim data As New StringBuilder
                                Do
                                    line = reader.ReadLine()
                                    ' A lone dot ends the message text; other lines, including
                                    ' those starting with a dot, are stored exactly as read.
                                    If line Is Nothing OrElse line = "." Then Exit Do
                                    data.AppendLine(line)
                                Loop
                                writer.WriteLine("250 queued")
                                SyncLock messages
                                    ' The message is stored before the event is set, so a test
                                    ' that wakes on received already finds it in the list.
                                    messages.Add(data.ToString())
                                End SyncLock
                                received.Set()
                            ElseIf command.StartsWith("QUIT") Then
                                writer.WriteLine("221 bye")
                                Exit Do
                            Else
                                writer.WriteLine("250 ok")
                            End If
                        Loop
                    End Using
                End While
            Catch ex As Exception
                ' the listener was stopped
            End Try
        End Sub
    End Class

    <Fact>
    Public Sub EMailSenderDeliversQueuedMessagesWithTheFolderAttachedAndGoesOnAfterAFailure()
        Dim sink As New SmtpSink
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pelbera-mail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        ' b.jpg is written before a.txt, so the order checked below has to come from sorting and
        ' not from creation order.
        File.WriteAllBytes(Path.Combine(folder, "b.jpg"), {&HFF, &HD8, &HFF, &HD9})
        File.WriteAllText(Path.Combine(folder, "a.txt"), "note")

        Dim mail As New EMailSender
        ' A server that refuses the connection: the message is dropped and the queue goes on.
        mail.QueueMessage("to@example.org", "lost", "<p>lost</p>", "127.0.0.1:" & FreePort(), "from@example.org", "", "", "", False, 0)
        ' This message names the folder whose files are attached, with True as the flag before the
        ' last argument; the last assert expects the folder to be deleted after sending.
        mail.QueueMessage("to@example.org", "Alarm 7", "<p>motion</p>", "127.0.0.1:" & sink.Port, "from@example.org", "", "", folder, True, 0)

        ' 15 seconds leave room for the refused first message to fail before the second one is
        ' sent.
        Assert.True(sink.received.WaitOne(15000))
        mail.Close()
        sink.listener.Stop()

        ' Only the second message reached the sink; the refused one did not arrive there.
        Assert.Equal(1, sink.messages.Count)
        Dim message As String = sink.messages(0)
        Assert.Contains("Alarm 7", message)
        Assert.Contains("to@example.org", message)
        Assert.Contains("text/html", message)
        ' Files go in sorted order, the .jpg as image/jpeg.
        Dim txt As Integer = message.IndexOf("a.txt")
        Dim jpg As Integer = message.IndexOf("b.jpg")
        ' txt > 0 also proves a.txt is in the message at all, since IndexOf gives -1 when the text
        ' is missing.
        Assert.True(txt > 0 AndAlso jpg > txt)
        Assert.Contains("image/jpeg", message)
        Assert.False(Directory.Exists(folder))
    End Sub

    <Fact>
    Public Sub EMailSenderGoesOnAfterAMessageWithABadAddress()
        Dim sink As New SmtpSink
        Dim folder As String = Path.Combine(Path.GetTempPath(), "pelbera-mail-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "a.txt"), "note")

        Dim mail As New EMailSender
        ' The message cannot be built: it is dropped, its folder still deleted, and the queue goes on.
        mail.QueueMessage("not an address", "lost", "<p>lost</p>", "127.0.0.1:" & sink.Port, "from@example.org", "", "", folder, True, 0)
        ' The second message has no folder, so only the first one can be the source of the
        ' deletion checked below.
        mail.QueueMessage("to@example.org", "Alarm 8", "<p>motion</p>", "127.0.0.1:" & sink.Port, "from@example.org", "", "", "", False, 0)

        Assert.True(sink.received.WaitOne(15000))
        mail.Close()
        sink.listener.Stop()

        Assert.Equal(1, sink.messages.Count)
        Assert.Contains("Alarm 8", sink.messages(0))
        Assert.False(Directory.Exists(folder))
    End Sub

    <Fact>
    Public Sub PortForwarderCopiesBytesBothWaysAndDropsClientsItCannotForward()
        Dim target As New TcpListener(IPAddress.Loopback, 0)
        target.Start()
        Dim forwarder As New cTCPPortForwarder
        ' The forwarder listens on a port picked by FreePort, while the target listener uses a
        ' port chosen by the OS.
        Dim localport As Integer = FreePort()
        forwarder.Forward(localport, "127.0.0.1", CType(target.LocalEndpoint, IPEndPoint).Port)

        Dim client As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        client.Connect(New IPEndPoint(IPAddress.Loopback, localport))
        ' The target accepts right after the client connects, so the forwarder must open its
        ' outgoing connection as soon as it accepts a client.
        Dim remote As Socket = target.AcceptSocket()
        client.Send(Encoding.ASCII.GetBytes("hello"))
        ' 5 bytes go from client to target and 6 bytes come back, checking each direction on its
        ' own.
        Assert.Equal("hello", Encoding.ASCII.GetString(ReadExactly(remote, 5)))
        remote.Send(Encoding.ASCII.GetBytes("world!"))
        Assert.Equal("world!", Encoding.ASCII.GetString(ReadExactly(client, 6)))

        ' The remote side closing closes the client's side too.
        remote.Close()
        ' Zero bytes mean the forwarder closed the client's side after the remote side closed.
        Assert.Equal(0, ReadExactly(client, 1).Length)
        client.Close()

        ' With the target gone, a new client is accepted and closed at once.
        target.Stop()
        Dim orphan As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        orphan.Connect(New IPEndPoint(IPAddress.Loopback, localport))
        Assert.Equal(0, ReadExactly(orphan, 1).Length)
        orphan.Close()

        ' After Close, nothing listens on the local port, so a new connect is refused with a
        ' SocketException.
        forwarder.Close()
        Dim late As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Assert.ThrowsAny(Of SocketException)(Sub() late.Connect(New IPEndPoint(IPAddress.Loopback, localport)))
        late.Close()
    End Sub

    <Fact>
    Public Sub IPPingReportsReachabilityAndOnlyRepeatedFailures()
        Dim target As New TcpListener(IPAddress.Loopback, 0)
        target.Start()
        Dim results As New List(Of PingItem)
        Dim devices As New List(Of Short)
        Dim reported As New AutoResetEvent(False)
        ' Keeps the device id and the first item, which must be a PingItem, under one lock, and
        ' signals once per report.
        Dim callback As MetaDataCallback = Sub(context, deviceid, items)
                                               SyncLock results
                                                   devices.Add(deviceid)
                                                   results.Add(CType(items(0), PingItem))
                                               End SyncLock
                                               reported.Set()
                                           End Sub

        ' 9 is the device id that the report must carry back.
        Dim ping As New IPPing("127.0.0.1:" & CType(target.LocalEndpoint, IPEndPoint).Port, 0, 9)
        ping.ProvideMetaData(callback)
        ping.Start()
        Assert.True(reported.WaitOne(WAIT))
        Assert.Equal(CShort(9), devices(0))
        ' pingstatus is 1 for a port that accepts, and 0 for the refused port below.
        Assert.Equal(1, results(0).pingstatus)
        ping.Close()
        target.Stop()

        ' One refused connect is not reported; the second in a row is.
        Dim closed As New IPPing("127.0.0.1:" & FreePort(), 0, 4)
        closed.ProvideMetaData(callback)
        closed.Start()
        Assert.False(reported.WaitOne(500))
        closed.Start()
        Assert.True(reported.WaitOne(WAIT))
        Assert.Equal(CShort(4), devices(1))
        Assert.Equal(0, results(1).pingstatus)
        closed.Close()
    End Sub

    ' Boxes of an MP4 buffer at one level: type, start of the box and size.
    Private Shared Function Boxes(data As Byte(), start As Integer, [end] As Integer) As List(Of Tuple(Of String, Integer, Integer))
        Dim result As New List(Of Tuple(Of String, Integer, Integer))
        Dim offset As Integer = start
        ' The loop runs while a full 8-byte header fits. The size is big-endian and includes the
        ' header, so a size below 8 (including 0 or 1) or one that runs past the end fails the
        ' assert.
        While offset + 8 <= [end]
            Dim size As Integer = (CInt(data(offset)) << 24) Or (CInt(data(offset + 1)) << 16) Or (CInt(data(offset + 2)) << 8) Or data(offset + 3)
            Assert.True(size >= 8 AndAlso offset + size <= [end])
            result.Add(Tuple.Create(Encoding.ASCII.GetString(data, offset + 4, 4), offset, size))
            offset += size
        End While
        ' Ending exactly at the end shows that the boxes tile the range with no trailing bytes.
        Assert.Equal([end], offset)
        Return result
    End Function

    ''' <summary>
    ''' Lists the boxes between the end of the parent's 8-byte header plus skip bytes of the
    ''' parent's own fields and the parent's end, then returns the first one of the given type, or
    ''' Nothing if none has it.
    ''' </summary>
    Private Shared Function Child(data As Byte(), parent As Tuple(Of String, Integer, Integer), type As String, Optional skip As Integer = 0) As Tuple(Of String, Integer, Integer)
        Return Boxes(data, parent.Item2 + 8 + skip, parent.Item2 + parent.Item3).Find(Function(b) b.Item1 = type)
    End Function

    ''' <summary>
    ''' For a key sample, the buffer starts with a sync header carrying H264 320x240 media type data
    ''' and the config, sized 4 + mediasize + 2 + config bytes. Every sample then has the 4-byte
    ''' delimiter, a 3-byte start code and the slice, which is the 4 + 3 + slice length in the size.
    ''' </summary>
    Private Shared Function H264Sample(subtype As SAMPLEVIDEOSUBTYPE, slice As Byte(), timestamp As Long) As MediaSample
        ' Baseline SPS of a 320x240 picture (profile 66, constraint flags C0, level 30) and a PPS.
        Dim sps As Byte() = {&H67, &H42, &HC0, &H1E, &HF4, &HA, &HF, &HC8}
        Dim pps As Byte() = {&H68, &HCE, &H3C, &H80}
        ' config is the SPS and the PPS above, each preceded by a start code, as the sync header
        ' carries them.
        Dim config As Byte() = {0, 0, 1, &H67, &H42, &HC0, &H1E, &HF4, &HA, &HF, &HC8, 0, 0, 0, 1, &H68, &HCE, &H3C, &H80}
        Dim mediadata As Byte() = Nothing
        Dim mediasize As Integer = CommonShared.CreateShortMediaTypeData(mediadata, SAMPLEVIDEOTYPE.H264, 320, 240)
        Dim key As Boolean = subtype = SAMPLEVIDEOSUBTYPE.H264KEY
        Dim size As Integer = If(key, 4 + mediasize + 2 + config.Length, 0) + 4 + 3 + slice.Length
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, subtype, 1, size, timestamp, timestamp)
        Dim offset As Integer = MediaSample.HEADERSIZE
        If key Then sample.InsertSyncHeader(offset, mediasize, mediadata, config.Length, config)
        ' An access unit delimiter with a 4-byte start code, then the slice.
        Buffer.BlockCopy(New Byte() {0, 0, 1, 9}, 0, sample.samplebuffer, offset, 4)
        Buffer.BlockCopy(New Byte() {0, 0, 1}, 0, sample.samplebuffer, offset + 4, 3)
        Buffer.BlockCopy(slice, 0, sample.samplebuffer, offset + 7, slice.Length)
        Return sample
    End Function

    <Fact>
    Public Sub MP4SinkWritesAnInitSegmentAndOneFragmentPerH264Sample()
        Dim sink As New MediaMP4Sink(MP4SINKMODES.LIVE)
        Dim idr As Byte() = {&H65, &H88, &H84, 0, &H33, &H21}
        Dim keysample As MediaSample = H264Sample(SAMPLEVIDEOSUBTYPE.H264KEY, idr, 637000000000000000L)

        ' Before a key sample there is no stream: other samples give Nothing.
        Dim other As MediaSample = H264Sample(SAMPLEVIDEOSUBTYPE.H264OTHER, {&H41, &H9A, 1}, 637000000000400000L)
        ' Before any key sample, a non-key sample cannot start a stream, so no header fragment is
        ' built.
        Assert.Null(sink.GetMediaHeaderFragment(other, Nothing))
        Dim ts As Long
        ' Even the key sample gives no data fragment until a header fragment has been built from
        ' it.
        Assert.Null(sink.GetVideoDataFragment(keysample, ts, -1, -1))

        Dim init As Byte() = sink.GetMediaHeaderFragment(keysample, Nothing)
        Assert.Equal("avc1.42c01e", Encoding.ASCII.GetString(sink.configdata))
        Dim top = Boxes(init, 0, init.Length)
        ' The init segment holds exactly ftyp and moov at top level; the check on mvex inside moov
        ' confirms it is set up for fragments.
        Assert.Equal({"ftyp", "moov"}, top.ConvertAll(Function(b) b.Item1).ToArray())
        Dim moov = top(1)
        Assert.NotNull(Child(init, moov, "mvex"))
        Dim trak = Child(init, moov, "trak")
        Dim tkhd = Child(init, trak, "tkhd")
        ' Width and height are the integer halves of tkhd's last two 16.16 fixed-point fields,
        ' read as big-endian 16-bit values.
        Assert.Equal(320, init(tkhd.Item2 + tkhd.Item3 - 8) * 256 + init(tkhd.Item2 + tkhd.Item3 - 7))
        Assert.Equal(240, init(tkhd.Item2 + tkhd.Item3 - 4) * 256 + init(tkhd.Item2 + tkhd.Item3 - 3))
        Dim stbl = Child(init, Child(init, Child(init, trak, "mdia"), "minf"), "stbl")
        Dim stsd = Child(init, stbl, "stsd")
        ' Skip 8 passes stsd's version/flags and entry count; skip 78 passes the visual sample
        ' entry fields that come before its child boxes.
        Dim avc1 = Child(init, stsd, "avc1", 8)
        Dim avcc = Child(init, avc1, "avcC", 78)
        ' version 1, profile, constraints, level, 4-byte lengths, one SPS (8 bytes), one PPS (4 bytes)
        Dim config As Byte() = New Byte(avcc.Item3 - 9) {}
        Buffer.BlockCopy(init, avcc.Item2 + 8, config, 0, config.Length)
        Assert.Equal(New Byte() {1, &H42, &HC0, &H1E, &HFF, &HE1, 0, 8, &H67, &H42, &HC0, &H1E, &HF4, &HA, &HF, &HC8, 1, 0, 4, &H68, &HCE, &H3C, &H80}, config)

        ' ts is written by the call and must equal the sample's absolute timestamp.
        Dim fragment As Byte() = sink.GetVideoDataFragment(keysample, ts, -1, -1)
        Assert.Equal(keysample.absolutetimestamp, ts)
        Dim parts = Boxes(fragment, 0, fragment.Length)
        Assert.Equal({"moof", "mdat"}, parts.ConvertAll(Function(b) b.Item1).ToArray())
        Dim traf = Child(fragment, parts(0), "traf")
        Assert.NotNull(Child(fragment, parts(0), "mfhd"))
        ' traf must hold exactly these three boxes, in this order.
        Assert.Equal({"tfhd", "tfdt", "trun"}, Boxes(fragment, traf.Item2 + 8, traf.Item2 + traf.Item3).ConvertAll(Function(b) b.Item1).ToArray())
        ' mdat holds the slice alone (the delimiter is dropped) behind its 4-byte length.
        Dim mdat = parts(1)
        ' 8 bytes of box header, a 4-byte length and 6 slice bytes give 18.
        Assert.Equal(8 + 4 + idr.Length, mdat.Item3)
        Assert.Equal(New Byte() {0, 0, 0, 6, &H65, &H88, &H84, 0, &H33, &H21}, fragment.Skip(mdat.Item2 + 8).ToArray())
        ' trun: one sample whose data offset points at the mdat payload and whose size is the payload's.
        Dim trun = Child(fragment, traf, "trun")
        ' Reads a big-endian 32-bit value at offset i from the start of the trun box. Past the
        ' 8-byte header and 4-byte version/flags, offset 12 is the sample count, 16 the data
        ' offset, 20 the duration, 24 the size and 28 the flags.
        Dim field As Func(Of Integer, Integer) = Function(i) (CInt(fragment(trun.Item2 + i)) << 24) Or (CInt(fragment(trun.Item2 + i + 1)) << 16) Or (CInt(fragment(trun.Item2 + i + 2)) << 8) Or fragment(trun.Item2 + i + 3)
        Assert.Equal(1, field(12))
        ' The data offset counts from the start of moof, which sits at 0, so it equals mdat's
        ' start plus its 8-byte header.
        Assert.Equal(mdat.Item2 + 8, field(16))
        Assert.Equal(10, field(24))
        Assert.Equal(&H2000000, field(28))

        ' The next sample follows 40 ms later on the 90 kHz timeline and is no sync sample.
        Dim second As Byte() = sink.GetVideoDataFragment(other, ts, -1, -1)
        Dim secondtraf = Child(second, Boxes(second, 0, second.Length)(0), "traf")
        Dim tfdt = Child(second, secondtraf, "tfdt")
        ' Version 1 means the decode time is 64-bit at offset 12; it is stored big-endian and
        ' reversed for BitConverter, which reads machine order.
        Assert.Equal(CByte(1), second(tfdt.Item2 + 8))
        Assert.Equal(3600L, BitConverter.ToInt64(second.Skip(tfdt.Item2 + 12).Take(8).Reverse().ToArray(), 0))
        trun = Child(second, secondtraf, "trun")
        ' field reads from fragment, so fragment is pointed at the second buffer before field is
        ' used again.
        fragment = second
        Assert.Equal(3600, field(20))
        Assert.Equal(&H1010000, field(28))
        ' Bytes 20..23 are mfhd's sequence number (8 moof header + 8 mfhd header + 4
        ' version/flags), which is 2 for the second fragment.
        Assert.Equal(2, (CInt(second(20)) << 24) Or (CInt(second(21)) << 16) Or (CInt(second(22)) << 8) Or second(23))

        ' Audio and other codecs are not packed.
        Assert.Null(sink.GetVideoDataFragment(TextSample("audio", 1), ts, -1, -1))
    End Sub

    ''' <summary>
    ''' Builds a key sample for any codec: media type data with width and height 0, then the sync
    ''' header with the given config, and the data right after it. Both timestamps are 1.
    ''' </summary>
    Private Shared Function KeyFrameSample(subtype As SAMPLEVIDEOSUBTYPE, videotype As SAMPLEVIDEOTYPE, config As Byte(), data As Byte()) As MediaSample
        Dim mediadata As Byte() = Nothing
        Dim mediasize As Integer = CommonShared.CreateShortMediaTypeData(mediadata, videotype, 0, 0)
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, subtype, 1, 4 + mediasize + 2 + config.Length + data.Length, 1, 1)
        Dim offset As Integer = MediaSample.HEADERSIZE
        sample.InsertSyncHeader(offset, mediasize, mediadata, config.Length, config)
        Buffer.BlockCopy(data, 0, sample.samplebuffer, offset, data.Length)
        Return sample
    End Function

    ''' <summary>
    ''' Walks trak, mdia, minf, stbl and stsd down to the sample entry and checks that tkhd reports
    ''' 352x288. It returns the payload of the named configuration box without its header.
    ''' KeyFrameSample writes 0x0 into the media type data, so the sink has to take the size from
    ''' the parameter sets or the sequence header.
    ''' </summary>
    Private Shared Function ConfigBox(init As Byte(), entry As String, config As String) As Byte()
        Dim trak = Child(init, Boxes(init, 0, init.Length)(1), "trak")
        Dim stsd = Child(init, Child(init, Child(init, Child(init, trak, "mdia"), "minf"), "stbl"), "stsd")
        Dim sampleentry = Child(init, stsd, entry, 8)
        Dim tkhd = Child(init, trak, "tkhd")
        Assert.Equal(352, init(tkhd.Item2 + tkhd.Item3 - 8) * 256 + init(tkhd.Item2 + tkhd.Item3 - 7))
        Assert.Equal(288, init(tkhd.Item2 + tkhd.Item3 - 4) * 256 + init(tkhd.Item2 + tkhd.Item3 - 3))
        Dim box = Child(init, sampleentry, config, 78)
        Return init.Skip(box.Item2 + 8).Take(box.Item3 - 8).ToArray()
    End Function

    <Fact>
    Public Sub MP4SinkDescribesH265AndAV1Streams()
        ' Parameter sets and a sequence header of a 352x288 4:2:0 8-bit stream as x265 and libaom write them.
        Dim hevc As String = "0000000140010c01ffff01600000030090000003000003003c928090" &
                             "0000000142010101600000030090000003000003003ca00b080485964a924caf016808000003000800000300c840" &
                             "000000014401c172b46240"
        ' Turns a hex string into bytes, two digits per byte; an odd last digit is ignored by the
        ' integer division.
        Dim hex As Func(Of String, Byte()) = Function(text) Enumerable.Range(0, text.Length \ 2).Select(Function(i) Convert.ToByte(text.Substring(i * 2, 2), 16)).ToArray()
        Dim sink As New MediaMP4Sink(MP4SINKMODES.LIVE)
        Dim init As Byte() = sink.GetMediaHeaderFragment(KeyFrameSample(SAMPLEVIDEOSUBTYPE.H265KEY, SAMPLEVIDEOTYPE.H265, hex(hevc), {0, 0, 1, &H26, 1, &HAF}), Nothing)
        Assert.Equal("hvc1.1.6.L60.90", Encoding.ASCII.GetString(sink.configdata))
        ' version, profile/tier/level, 4:2:0, 8 bits, one temporal layer nested, 4-byte lengths, VPS, SPS and PPS arrays
        Assert.Equal(hex("01" & "01600000009000000000003c" & "f000fcfdf8f80000" & "0f03a0"), ConfigBox(init, "hvc1", "hvcC").Take(24).ToArray())

        Dim sequenceheader As Byte() = hex("0a0b00000004457e3e6d7c8020")
        ' A fresh sink, so nothing from the H265 stream is left in it.
        sink = New MediaMP4Sink(MP4SINKMODES.LIVE)
        ' AV1 gets an empty config array, so the sink has to find the sequence header inside the
        ' sample data itself.
        Dim keysample As MediaSample = KeyFrameSample(SAMPLEVIDEOSUBTYPE.AV1KEY, SAMPLEVIDEOTYPE.AV1, {}, hex("1200").Concat(sequenceheader).Concat(hex("320312ab00")).ToArray())
        init = sink.GetMediaHeaderFragment(keysample, Nothing)
        Assert.Equal("av01.0.00M.08", Encoding.ASCII.GetString(sink.configdata))
        ' The av1C payload is four fixed bytes followed by the sequence header exactly as it
        ' appears in the data.
        Assert.Equal(hex("81000c00").Concat(sequenceheader).ToArray(), ConfigBox(init, "av01", "av1C"))
        ' The temporal delimiter is dropped from the sample data.
        Dim fragment As Byte() = sink.GetVideoDataFragment(keysample, 0, -1, -1)
        Dim mdat = Boxes(fragment, 0, fragment.Length)(1)
        ' mdat holds the sample data without its first two bytes: the sequence header and the rest
        ' follow directly.
        Assert.Equal(sequenceheader.Concat(hex("320312ab00")).ToArray(), fragment.Skip(mdat.Item2 + 8).ToArray())

        ' A key sample without parameter sets gives no header.
        Assert.Null(New MediaMP4Sink(MP4SINKMODES.LIVE).GetMediaHeaderFragment(KeyFrameSample(SAMPLEVIDEOSUBTYPE.H265KEY, SAMPLEVIDEOTYPE.H265, {}, {0, 0, 1, &H26, 1, &HAF}), Nothing))
    End Sub

End Class
