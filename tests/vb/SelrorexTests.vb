Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports belnotec
Imports dalbemex
Imports selrorex

' RTSP client (005): sessions against a camera stand-in on 127.0.0.1, the payload receivers fed with
' RTP packets directly, the URL builders and the ONVIF stream URI.
Public Class SelrorexTests

    ''' <summary>
    ''' The camera's packets carry only slices, so these Base64 parameter sets in the SDP's
    ''' sprop-parameter-sets are the only ones the session sees.
    ''' </summary>
    Friend Const SPS As String = "Z0LAHtoFB+Q="
    Friend Const PPS As String = "aM48gA=="

    ''' <summary>
    ''' One timer shared by every parser and receiver in these test classes; the reconnect and
    ''' receiver tests reach it through SelrorexTests.timer.
    ''' </summary>
    Friend Shared ReadOnly timer As New MainTimer(0)

    ''' <summary>
    ''' Builds a 12-byte RTP header plus payload: version 2 with no padding, extension or CSRCs,
    ''' then marker and payload type, a 16-bit sequence and 32-bit timestamp both big-endian, and a
    ''' fixed SSRC.
    ''' </summary>
    Friend Shared Function Rtp(payloadtype As Integer, sequence As Integer, timestamp As UInteger, marker As Boolean, payload As Byte()) As Byte()
        Dim packet(12 + payload.Length - 1) As Byte
        packet(0) = &H80
        ' The marker is the top bit of the second byte: payload type 96 with the marker set gives
        ' &HE0 (224), without it &H60.
        packet(1) = CByte(payloadtype Or If(marker, &H80, 0))
        packet(2) = CByte(sequence >> 8) : packet(3) = CByte(sequence And &HFF)
        packet(4) = CByte(timestamp >> 24) : packet(5) = CByte((timestamp >> 16) And &HFF)
        packet(6) = CByte((timestamp >> 8) And &HFF) : packet(7) = CByte(timestamp And &HFF)
        packet(8) = &H12 : packet(9) = &H34 : packet(10) = &H56 : packet(11) = &H78
        Buffer.BlockCopy(payload, 0, packet, 12, payload.Length)
        Return packet
    End Function

    ''' <summary>
    ''' Frames a packet the way RTSP interleaves it on the TCP connection: a '$' byte (36), the
    ''' channel, then the packet length in two big-endian bytes, so a 1012-byte packet gets 3 and
    ''' 244.
    ''' </summary>
    Friend Shared Function Interleaved(channel As Integer, packet As Byte()) As Byte()
        Dim frame(4 + packet.Length - 1) As Byte
        frame(0) = 36 : frame(1) = CByte(channel)
        frame(2) = CByte(packet.Length >> 8) : frame(3) = CByte(packet.Length And &HFF)
        Buffer.BlockCopy(packet, 0, frame, 4, packet.Length)
        Return frame
    End Function

    ''' <summary>
    ''' Reads two hex digits per byte; the integer division drops a trailing odd digit.
    ''' </summary>
    Friend Shared Function Hex(text As String) As Byte()
        Return Enumerable.Range(0, text.Length \ 2).Select(Function(i) Convert.ToByte(text.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Friend Shared Function Concat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray()
    End Function

    ''' <summary>
    ''' The first 28 bytes of samplebuffer precede the media data and datasize counts them, so only
    ''' the bytes after them are returned.
    ''' </summary>
    Friend Shared Function Payload(sample As MediaSample) As Byte()
        Dim data(sample.datasize - 28 - 1) As Byte
        Buffer.BlockCopy(sample.samplebuffer, 28, data, 0, data.Length)
        Return data
    End Function

    ''' <summary>
    ''' Tests compare tails because a sample may carry further bytes in front of the media data,
    ''' such as start codes or a sync header.
    ''' </summary>
    Friend Shared Function EndsWith(data As Byte(), tail As Byte()) As Boolean
        Return data.Length >= tail.Length AndAlso data.Skip(data.Length - tail.Length).SequenceEqual(tail)
    End Function

    ''' <summary>
    ''' Polls every 20 ms until the deadline, then checks once more so a condition met during the
    ''' last sleep still passes; the condition runs on the test thread while the parser fills lists
    ''' from its own.
    ''' </summary>
    Friend Shared Function WaitFor(condition As Func(Of Boolean), milliseconds As Integer) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds
            If condition() Then Return True
            Thread.Sleep(20)
        End While
        Return condition()
    End Function

    ' The IDR slice (FU-A in three fragments), then a P slice in one packet, then 160 bytes of PCMU.
    Friend Shared ReadOnly idrbody As Byte() = Enumerable.Range(0, 3000).Select(Function(i) CByte((i * 7 + 1) And &HFF)).ToArray()
    ''' <summary>
    ''' 160 PCMU bytes are 20 ms of audio at 8000 one-byte samples per second.
    ''' </summary>
    Friend Shared ReadOnly pcmu As Byte() = Enumerable.Range(0, 160).Select(Function(i) CByte(i)).ToArray()

    ''' <summary>
    ''' In the H.264 FU-A format &amp;H7C is the fragment indicator (NRI 3, type 28), and the three
    ''' FU headers carry NAL type 5 with the start bit (&amp;H85), no flag (&amp;H05) and the end
    ''' bit (&amp;H45); all share timestamp 9000 and only the last has the marker.
    ''' </summary>
    Friend Shared Function CameraPackets() As List(Of Byte())
        Dim frames As New List(Of Byte())
        Dim parts As Byte()() = {idrbody.Take(1000).ToArray(), idrbody.Skip(1000).Take(1000).ToArray(), idrbody.Skip(2000).ToArray()}
        Dim headers As Byte() = {&H85, &H5, &H45}
        For k As Integer = 0 To 2
            frames.Add(Interleaved(0, Rtp(96, 100 + k, 9000, k = 2, Concat(New Byte() {&H7C, headers(k)}, parts(k)))))
        Next
        ' A single-NAL packet with header &H41 (type 1), 3600 ticks after the IDR: 12600 - 9000 at
        ' 90 kHz is 40 ms.
        frames.Add(Interleaved(0, Rtp(96, 103, 12600, True, New Byte() {&H41, &H9A, 1, 2, 3})))
        ' Audio goes on channel 2, the first channel of the second SETUP, with payload type 0 as
        ' the SDP's audio line declares.
        frames.Add(Interleaved(2, Rtp(0, 500, 800, False, pcmu)))
        Return frames
    End Function

    ''' <summary>
    ''' Two media lines, so the parser issues two SETUPs; each control attribute gives its track URL
    ''' relative to the Content-Base that DESCRIBE returns.
    ''' </summary>
    Friend Const CAMERASDP As String =
        "v=0" & vbCrLf & "o=- 1 1 IN IP4 127.0.0.1" & vbCrLf & "s=cam" & vbCrLf & "t=0 0" & vbCrLf &
        "m=video 0 RTP/AVP 96" & vbCrLf & "a=rtpmap:96 H264/90000" & vbCrLf &
        "a=fmtp:96 packetization-mode=1;sprop-parameter-sets=" & SPS & "," & PPS & vbCrLf & "a=control:trackID=1" & vbCrLf &
        "m=audio 0 RTP/AVP 0" & vbCrLf & "a=rtpmap:0 PCMU/8000" & vbCrLf & "a=control:trackID=2" & vbCrLf

    ' A camera's RTSP service on 127.0.0.1: OPTIONS, DESCRIBE, SETUP (interleaved), PLAY (then the
    ' given frames), GET_PARAMETER, TEARDOWN; optionally Digest authentication, and closing the
    ' connection after PLAY. It keeps every request it got.
    Friend Class Camera
        Implements IDisposable

        ''' <summary>
        ''' Port 0 lets the system pick a free port; Port and Url read it back after Start.
        ''' </summary>
        Public ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' Every request as received, headers and closing blank line included; SOAP POSTs also get
        ''' their body appended. Locked because each connection runs on its own thread.
        ''' </summary>
        Public ReadOnly requests As New List(Of String)
        Public sdp As String = CAMERASDP
        Public frames As List(Of Byte()) = CameraPackets()
        Public digestuser As String
        Public digestpassword As String
        Public closeafterplay As Boolean
        ''' <summary>
        ''' Counts accepted connections; incremented with Interlocked from the accept thread.
        ''' </summary>
        Public connections As Integer
        Public soapanswer As String = ""
        ''' <summary>
        ''' When set, SETUP answers with server ports and PLAY sends the RTP packets by UDP instead
        ''' of on the connection.
        ''' </summary>
        Public udp As Boolean
        ''' <summary>
        ''' Interleaved frames the client sent, each still with its 4-byte prefix.
        ''' </summary>
        Public ReadOnly received As New List(Of Byte())
        ''' <summary>
        ''' First client port of each SETUP in SETUP order, so the index equals the interleaved
        ''' channel divided by 2.
        ''' </summary>
        Private ReadOnly clientports As New List(Of Integer)
        ''' <summary>
        ''' ISO-8859-1 maps each byte to one char and back, so binary interleaved data survives the
        ''' string buffer and char counts equal byte counts.
        ''' </summary>
        Private Shared ReadOnly latin1 As Encoding = Encoding.GetEncoding(28591)
        ''' <summary>
        ''' Maps each x-sessioncookie to the socket of its tunnel GET, where the replies to the
        ''' matching POST must go.
        ''' </summary>
        Private ReadOnly tunnels As New Dictionary(Of String, Socket)

        ''' <summary>
        ''' The listener starts before the accept thread, so Port and Url are valid as soon as the
        ''' constructor returns.
        ''' </summary>
        Public Sub New()
            listener.Start()
            Dim thread As New Thread(AddressOf accept) With {.IsBackground = True}
            thread.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        Public ReadOnly Property Url As String
            Get
                Return "rtsp://127.0.0.1:" & Port.ToString() & "/test"
            End Get
        End Property

        ' the HTTP requests it got (tunnel GET and POST, SOAP calls)
        Public Function HttpRequests() As String()
            ' A request counts as HTTP when its first line names HTTP/1.x; RTSP request lines end
            ' in RTSP/1.0 instead.
            SyncLock requests
                Return requests.Where(Function(r) r.Split(New String() {vbCrLf}, StringSplitOptions.None)(0).Contains("HTTP/1.")).ToArray()
            End SyncLock
        End Function

        Public Function Methods() As String()
            SyncLock requests
                ' Skips any request containing "HTTP/1." anywhere and returns the first word of
                ' the rest, so a tunnelled RTSP request appears here once its Base64 is decoded.
                Return requests.Where(Function(r) Not r.Contains("HTTP/1.")).Select(Function(r) r.Split(" "c)(0)).ToArray()
            End SyncLock
        End Function

        ''' <summary>
        ''' Each connection gets its own thread, since a tunnel holds a GET and a POST connection at
        ''' once; AcceptSocket throws after Dispose stops the listener, which ends the loop.
        ''' </summary>
        Private Sub accept()
            Do
                Dim client As Socket
                Try
                    client = listener.AcceptSocket()
                Catch ex As Exception
                    Return
                End Try
                Interlocked.Increment(connections)
                Dim thread As New Thread(Sub() serve(client)) With {.IsBackground = True}
                thread.Start()
            Loop
        End Sub

        ''' <summary>
        ''' Matches the name case-insensitively at the start of a line and returns the trimmed value
        ''' after the colon, or an empty string when no line matches; the first match wins.
        ''' </summary>
        Private Shared Function header(request As String, name As String) As String
            For Each line As String In request.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                If line.StartsWith(name & ":", StringComparison.OrdinalIgnoreCase) Then Return line.Substring(name.Length + 1).Trim()
            Next
            Return ""
        End Function

        ''' <summary>
        ''' Lower-case hex MD5 of the UTF-8 text, the form the Digest response is compared in.
        ''' </summary>
        Private Shared Function md5hex(text As String) As String
            Using md As MD5 = MD5.Create()
                Return String.Concat(md.ComputeHash(Encoding.UTF8.GetBytes(text)).Select(Function(b) b.ToString("x2")))
            End Using
        End Function

        ''' <summary>
        ''' Without a configured user every request passes; otherwise it recomputes the Digest
        ''' response without qop, MD5 over MD5(user:cam:password), the nonce and MD5(method:uri),
        ''' with realm and nonce fixed to those of the challenge in answer.
        ''' </summary>
        Private Function authorized(request As String, method As String) As Boolean
            If digestuser Is Nothing Then Return True
            Dim auth As String = header(request, "Authorization")
            If Not auth.StartsWith("Digest ") Then Return False
            Dim fields As New Dictionary(Of String, String)
            For Each part As String In auth.Substring(7).Split(","c)
                ' Splitting at the first "=" only keeps any "=" inside a value; the surrounding
                ' quotes are stripped.
                Dim kv As String() = part.Trim().Split(New Char() {"="c}, 2)
                fields(kv(0)) = kv(1).Trim(""""c)
            Next
            Dim expected As String = md5hex(md5hex(digestuser & ":cam:" & digestpassword) & ":n0nce:" & md5hex(method & ":" & fields("uri")))
            Return fields("username") = digestuser AndAlso fields("nonce") = "n0nce" AndAlso fields("response") = expected
        End Function

        ' A plain connection carries RTSP. In the HTTP tunnel a GET keeps the reply channel open
        ' and the POST with the same x-sessioncookie carries the requests in Base64; a POST to
        ' /vapix/services is the event service's SOAP call.
        Private Sub serve(client As Socket)
            ' text holds received data not yet consumed, pending keeps Base64 characters that do
            ' not yet form a whole group, and output is where RTSP replies go, the GET socket once
            ' tunnelled.
            Dim text As String = ""
            Dim pending As String = ""
            Dim tunnelled As Boolean
            Dim output As Socket = client
            Dim buffer(65535) As Byte
            Try
                Do
                    Dim count As Integer = client.Receive(buffer)
                    If count = 0 Then Exit Do
                    If tunnelled Then
                        ' Base64 groups of four decode on their own, so every whole group is used
                        pending &= Encoding.ASCII.GetString(buffer, 0, count)
                        ' Example: with 10 characters buffered, 8 are decoded and 2 wait for the
                        ' next receive.
                        Dim usable As Integer = (pending.Length \ 4) * 4
                        text &= Encoding.ASCII.GetString(Convert.FromBase64String(pending.Substring(0, usable)))
                        pending = pending.Substring(usable)
                    Else
                        text &= latin1.GetString(buffer, 0, count)
                    End If
                    ' interleaved frames the client sends (back channel audio, RTCP)
                    While text.StartsWith("$", StringComparison.Ordinal) AndAlso text.Length >= 4 AndAlso text.Length >= 4 + (AscW(text(2)) << 8) + AscW(text(3))
                        Dim size As Integer = 4 + (AscW(text(2)) << 8) + AscW(text(3))
                        SyncLock received
                            received.Add(latin1.GetBytes(text.Substring(0, size)))
                        End SyncLock
                        text = text.Substring(size)
                    End While
                    ' A request ends at the first blank line; RTSP bodies are not read here, only
                    ' the SOAP POST body below.
                    Dim ending As Integer = text.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
                    While ending > -1
                        Dim request As String = text.Substring(0, ending + 4)
                        text = text.Substring(ending + 4)
                        SyncLock requests
                            requests.Add(request)
                        End SyncLock
                        ' The tunnel's GET: its socket is stored under the session cookie and
                        ' answered with a header that has no length, so the reply channel stays
                        ' open for the RTSP replies.
                        If Not tunnelled AndAlso request.StartsWith("GET ") Then
                            SyncLock tunnels
                                tunnels(header(request, "x-sessioncookie")) = client
                            End SyncLock
                            client.Send(Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Type: application/x-rtsp-tunnelled" & vbCrLf & vbCrLf))
                        ElseIf Not tunnelled AndAlso request.StartsWith("POST /vapix/services") Then
                            ' A client that sent Expect waits for 100 Continue before sending the
                            ' body, so it has to go out before the body is read.
                            If header(request, "Expect") <> "" Then client.Send(Encoding.ASCII.GetBytes("HTTP/1.1 100 Continue" & vbCrLf & vbCrLf))
                            Dim length As Integer = Integer.Parse(header(request, "Content-Length"))
                            ' Reads until Content-Length is reached, counting the text as UTF-8
                            ' bytes; the body is then appended to the stored request so tests can
                            ' search it.
                            While Encoding.UTF8.GetByteCount(text) < length
                                count = client.Receive(buffer)
                                If count = 0 Then Exit While
                                text &= Encoding.UTF8.GetString(buffer, 0, count)
                            End While
                            SyncLock requests
                                requests(requests.Count - 1) &= text
                            End SyncLock
                            Dim body As Byte() = Encoding.UTF8.GetBytes(soapanswer)
                            client.Send(Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/soap+xml; charset=utf-8" & vbCrLf &
                                                                "Content-Length: " & body.Length.ToString() & vbCrLf & "Connection: close" & vbCrLf & vbCrLf))
                            client.Send(body)
                            ' The reply announces Connection: close, so the loop ends and the
                            ' socket is closed after the one SOAP exchange.
                            Exit Do
                        ElseIf Not tunnelled AndAlso request.StartsWith("POST ") Then
                            SyncLock tunnels
                                output = tunnels(header(request, "x-sessioncookie"))
                            End SyncLock
                            tunnelled = True
                            Dim usable As Integer = (text.Length \ 4) * 4
                            pending = text.Substring(usable)
                            text = Encoding.ASCII.GetString(Convert.FromBase64String(text.Substring(0, usable)))
                        ElseIf Not answer(output, request) Then
                            client.Close()
                            Return
                        End If
                        ending = text.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
                    End While
                Loop
            Catch ex As Exception
            End Try
            client.Close()
        End Sub

        Private Function answer(client As Socket, request As String) As Boolean
            ' The method is the first word of the request line; CSeq is echoed so the client can
            ' pair reply and request.
            Dim method As String = request.Split(" "c)(0)
            Dim reply As String = "RTSP/1.0 200 OK" & vbCrLf & "CSeq: " & header(request, "CSeq") & vbCrLf
            Dim body As String = ""
            ' The 401 carries the fixed realm and nonce that authorized expects; returning True
            ' keeps the connection open for the retry with credentials.
            If Not authorized(request, method) Then
                reply = "RTSP/1.0 401 Unauthorized" & vbCrLf & "CSeq: " & header(request, "CSeq") & vbCrLf &
                        "WWW-Authenticate: Digest realm=""cam"", nonce=""n0nce""" & vbCrLf
                client.Send(Encoding.ASCII.GetBytes(reply & vbCrLf))
                Return True
            End If
            Select Case method
                Case "OPTIONS"
                    reply &= "Public: OPTIONS, DESCRIBE, SETUP, PLAY, GET_PARAMETER, TEARDOWN" & vbCrLf
                Case "DESCRIBE"
                    body = sdp
                    reply &= "Content-Type: application/sdp" & vbCrLf & "Content-Base: " & Url & "/" & vbCrLf &
                             "Content-Length: " & Encoding.ASCII.GetByteCount(body).ToString() & vbCrLf
                Case "SETUP"
                    Dim transport As String = header(request, "Transport")
                    If udp Then
                        ' Takes the number after client_port= up to the hyphen:
                        ' "client_port=50000-50001" records 50000, the RTP port of that
                        ' subsession.
                        Dim ports As String = transport.Substring(transport.IndexOf("client_port=", StringComparison.Ordinal) + 12)
                        clientports.Add(Integer.Parse(ports.Split("-"c)(0)))
                        transport &= ";server_port=6970-6971"
                    End If
                    ' The client's Transport is echoed, so the interleaved channels it asked for
                    ' are the ones used; the session is 4711 with a 60 s timeout.
                    reply &= "Session: 4711;timeout=60" & vbCrLf & "Transport: " & transport & vbCrLf
                Case "PLAY", "GET_PARAMETER", "TEARDOWN"
                    reply &= "Session: 4711" & vbCrLf
            End Select
            ' Header, blank line, then body; Content-Length was counted in ASCII bytes, which
            ' matches the SDP text.
            client.Send(Encoding.ASCII.GetBytes(reply & vbCrLf & body))
            ' Frames go out only after the PLAY reply. In UDP mode the 4-byte prefix is dropped
            ' and the channel picks the port: channel 0 goes to the first SETUP's port, channel 2
            ' to the second's.
            If method = "PLAY" Then
                For Each frame As Byte() In frames
                    If udp Then
                        ' the RTP packet of the frame to the client port of its subsession
                        Using sender As New UdpClient()
                            sender.Send(frame.Skip(4).ToArray(), frame.Length - 4, "127.0.0.1", clientports(frame(1) \ 2))
                        End Using
                    Else
                        client.Send(frame)
                    End If
                Next
                ' Returning False makes serve close the connection right after the frames.
                If closeafterplay Then Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Stopping the listener ends the accept loop; connections already open keep their
        ''' background threads until the client closes.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' The camera's real port comes from camera.Url, and the parser connects there rather than to
    ''' the 554 given as port; only the last argument differs from the back-channel test, which
    ''' passes True.
    ''' </summary>
    Friend Shared Function NewParser(camera As Camera, transport As RTPTransport, username As String, password As String, customreconnect As Boolean) As BaseRTSPParser
        ' As 019 creates the first stream's parser: brand, server, device 3, stream 0, address, URL,
        ' port, credentials, transport, UDP start port, audio, timer, reconnect mode, HTTP/HTTPS
        ' ports, keepalive, RTSP-over-HTTP flag, filter, certificate callback, back channel.
        Return New BaseRTSPParser(1, 1, 3, 0, "127.0.0.1", camera.Url, 554, username, password, transport, 0, True, timer, customreconnect, 80, 0, "GET_PARAMETER", False, 0, Nothing, False)
    End Function

    <Fact>
    Public Sub SessionOverInterleavedTcpDeliversH264AndPCMU()
        Using camera As New Camera()
            Dim parser As BaseRTSPParser = NewParser(camera, RTPTransport.RTPOVERRTSP, "", "", False)
            Dim samples As New List(Of MediaSample)
            ' Samples arrive on the parser's thread, hence the lock.
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample)
                                                   SyncLock samples
                                                       samples.Add(sample)
                                                   End SyncLock
                                               End Sub
            parser.Attach()
            ' Three samples: the IDR frame, the P frame and the audio block.
            Assert.True(WaitFor(Function() samples.Count >= 3, 5000), "samples: " & samples.Count.ToString() & ", requests: " & String.Join(" ", camera.Methods()))
            parser.Detach()

            ' One SETUP for each media line of the SDP, both before PLAY.
            Assert.Equal({"OPTIONS", "DESCRIBE", "SETUP", "SETUP", "PLAY"}, camera.Methods().Take(5).ToArray())
            ' Single fails if the three fragments were delivered as more than one key sample.
            Dim idr As MediaSample = samples.Single(Function(s) s.mediatype = SAMPLEMEDIATYPE.VIDEO AndAlso s.mediasubtype = SAMPLEVIDEOSUBTYPE.H264KEY)
            Assert.True(idr.videokeyframe)
            Assert.Equal(CShort(3), idr.deviceid)
            ' the three fragments joined behind a start code and the rebuilt NAL header (0x7C → 0x65)
            Assert.True(EndsWith(Payload(idr), Concat(New Byte() {0, 0, 1, &H65}, idrbody)))
            Dim other As MediaSample = samples.Single(Function(s) s.mediatype = SAMPLEMEDIATYPE.VIDEO AndAlso s.mediasubtype = SAMPLEVIDEOSUBTYPE.H264OTHER)
            Assert.True(EndsWith(Payload(other), {0, 0, 1, &H41, &H9A, 1, 2, 3}))
            Dim audio As MediaSample = samples.Single(Function(s) s.mediatype = SAMPLEMEDIATYPE.AUDIO)
            Assert.Equal(CShort(10), audio.mediasubtype)
            Assert.Equal(pcmu, Payload(audio))
            ' Detach sends TEARDOWN, which may reach the camera after Detach returns, so the test
            ' waits for it.
            Assert.True(WaitFor(Function() camera.Methods().Contains("TEARDOWN"), 2000))
        End Using
    End Sub

    <Fact>
    Public Sub SessionThroughTheHttpTunnelDeliversSamples()
        ' RTSP over HTTP with interleaved RTP: the HTTP port carries a GET for the replies and a POST
        ' with the Base64 requests
        Using camera As New Camera()
            ' The URL has no port; the connection goes to camera.Port, passed as the HTTP port,
            ' and both tunnel requests arrive on that one listener.
            Dim parser As New BaseRTSPParser(1, 1, 3, 0, "127.0.0.1", "rtsp://127.0.0.1/test", 554, "", "", RTPTransport.RTSPOVERHTTP Or RTPTransport.RTPOVERRTSP, 0, True, timer, False, camera.Port, 0, "GET_PARAMETER", False, 0, Nothing, False)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample)
                                                   SyncLock samples
                                                       samples.Add(sample)
                                                   End SyncLock
                                               End Sub
            parser.Attach()
            Assert.True(WaitFor(Function() samples.Count >= 3, 5000), "requests: " & String.Join(" ", camera.Methods()))
            parser.Detach()
            Dim http As String() = camera.HttpRequests()
            ' The reply-channel GET comes before the POST, and both use the URL's path /test with
            ' HTTP/1.0.
            Assert.StartsWith("GET /test HTTP/1.0", http(0))
            Assert.StartsWith("POST /test HTTP/1.0", http(1))
            Assert.Equal({"OPTIONS", "DESCRIBE", "SETUP", "SETUP", "PLAY"}, camera.Methods().Take(5).ToArray())
            Assert.Contains(samples, Function(s) s.mediasubtype = SAMPLEVIDEOSUBTYPE.H264KEY AndAlso EndsWith(Payload(s), idrbody))
        End Using
    End Sub

    <Fact>
    Public Sub AxisEventsArePolledAndTheSubscribedTopicIsReported()
        ' The metadata document is split across two RTP packets of one timestamp with the marker
        ' on the second, so the receiver must join them before parsing.
        Dim eventxml As String = "<?xml version=""1.0"" encoding=""UTF-8""?><tt:MetadataStream xmlns:tt=""http://www.onvif.org/ver10/schema"" xmlns:wsnt=""http://docs.oasis-open.org/wsn/b-2"">" &
            "<tt:Event><wsnt:NotificationMessage><wsnt:Topic Dialect=""http://www.onvif.org/ver10/tev/topicExpression/ConcreteSet"">tns1:Device/tnsaxis:IO/tnsaxis:Port</wsnt:Topic>" &
            "<wsnt:Message><tt:Message UtcTime=""2024-01-01T00:00:00Z"" PropertyOperation=""Changed""><tt:Source><tt:SimpleItem Name=""port"" Value=""1""/></tt:Source>" &
            "<tt:Data><tt:SimpleItem Name=""state"" Value=""1""/></tt:Data></tt:Message></wsnt:Message></wsnt:NotificationMessage></tt:Event></tt:MetadataStream>"
        Dim payload As Byte() = Encoding.UTF8.GetBytes(eventxml)
        ' The SOAP answer lists one topic with one source item and one data item, which the parser
        ' reports as one dynamic source.
        Using camera As New Camera() With {
            .sdp = "v=0" & vbCrLf & "m=application 0 RTP/AVP 98" & vbCrLf & "a=rtpmap:98 vnd.onvif.metadata/90000" & vbCrLf & "a=control:trackID=3" & vbCrLf,
            .frames = New List(Of Byte()) From {Interleaved(0, Rtp(98, 1, 9000, False, payload.Take(300).ToArray())), Interleaved(0, Rtp(98, 2, 9000, True, payload.Skip(300).ToArray()))},
            .soapanswer = "<?xml version=""1.0"" encoding=""UTF-8""?><SOAP-ENV:Envelope xmlns:SOAP-ENV=""http://www.w3.org/2003/05/soap-envelope"" xmlns:wstop=""http://docs.oasis-open.org/wsn/t-1"" " &
                "xmlns:aev=""http://www.axis.com/vapix/ws/event1"" xmlns:tns1=""http://www.onvif.org/ver10/topics"" xmlns:tnsaxis=""http://www.axis.com/2009/event/topics"" xmlns:wsnt=""http://docs.oasis-open.org/wsn/b-2"">" &
                "<SOAP-ENV:Body><aev:GetEventInstancesResponse><wstop:TopicSet><tns1:Device aev:NiceName=""Device""><tnsaxis:IO aev:NiceName=""I/O""><tnsaxis:Port wstop:topic=""true"" aev:NiceName=""Digital port"">" &
                "<aev:MessageInstance aev:isProperty=""true""><aev:SourceInstance><aev:SimpleItemInstance Type=""xsd:int"" Name=""port"" aev:NiceName=""Port""/></aev:SourceInstance>" &
                "<aev:DataInstance><aev:SimpleItemInstance Type=""xsd:boolean"" Name=""state"" aev:NiceName=""Active""/></aev:DataInstance></aev:MessageInstance>" &
                "</tnsaxis:Port></tnsaxis:IO></tns1:Device></wstop:TopicSet></aev:GetEventInstancesResponse></SOAP-ENV:Body></SOAP-ENV:Envelope>"}
            ' As 019 sets it up: device address with its HTTP port, no SSL, the RTSP settings
            Dim parser As New DynamicEventParser("127.0.0.1:" & camera.Port.ToString(), "", "", 0, 4, Nothing, timer)
            parser.SetRTSP(1, 1, RTPTransport.RTSPOVERHTTP Or RTPTransport.RTPOVERRTSP, 0)
            Dim events As New List(Of DynamicEventSource)
            AddHandler parser.NotifyEvent, Sub(deviceid As Short, source As DynamicEventSource)
                                                SyncLock events
                                                    events.Add(source)
                                                End SyncLock
                                            End Sub
            ' The sources come from the GetEventInstances call, the first HTTP request the camera
            ' sees.
            Assert.True(WaitFor(Function() parser.GetDynamicSources().Count = 1, 5000))
            Dim topic As DynamicEventSource = parser.GetDynamicSources()(0)
            Assert.Equal("tns1:Device/tnsaxis:IO/tnsaxis:Port", topic.namespacename)
            ' realname drops the namespace prefixes and joins the parts with backslashes; nicename
            ' joins the NiceName attributes with " - ".
            Assert.Equal("Device\IO\Port", topic.realname)
            Assert.Equal("Device - I/O - Digital port", topic.nicename)
            Assert.Equal({"port"}, topic.sourcestore.Keys.ToArray())
            Assert.Equal({"state"}, topic.datastore.Keys.ToArray())
            Assert.Contains("GetEventInstances", camera.HttpRequests()(0))

            ' Subscribing opens an RTSP-over-HTTP session whose GET asks for the topic; the
            ' metadata frames then arrive through that tunnel.
            parser.Subscribe({topic.namespacename})
            Assert.True(WaitFor(Function() events.Count >= 1, 5000), "requests: " & String.Join(" ", camera.HttpRequests().Select(Function(r) r.Split(ChrW(13))(0))) & " " & String.Join(" ", camera.Methods()))
            parser.Detach()
            ' The topic's prefixes are rewritten for the event URL, and the topic ends in "//.".
            Assert.Contains(camera.HttpRequests(), Function(r) r.StartsWith("GET /axis-media/media.amp?video=0&audio=0&event=on&eventtopic=onvif:Device/axis:IO/axis:Port//. HTTP/1.0"))
            Dim reported As DynamicEventSource = events(0)
            Assert.Equal(topic.namespacename, reported.namespacename)
            ' Each SimpleItem Value in the event fills the dynamicvalue of the item with the same
            ' Name.
            Assert.Equal("1", reported.sourcestore("port").dynamicvalue)
            Assert.Equal("1", reported.datastore("state").dynamicvalue)
        End Using
    End Sub

    <Fact>
    Public Sub SessionOverUdpDeliversH264AndPCMU()
        Using camera As New Camera() With {.udp = True}
            ' eight client ports from a free one, as 019 gives each device its block
            Dim probe As New UdpClient(0)
            Dim startport As Integer = CType(probe.Client.LocalEndPoint, IPEndPoint).Port
            probe.Close()
            Dim parser As New BaseRTSPParser(1, 1, 3, 0, "127.0.0.1", camera.Url, 554, "", "", RTPTransport.RTPOVERUDP, startport, True, timer, False, 80, 0, "GET_PARAMETER", False, 0, Nothing, False)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample)
                                                   SyncLock samples
                                                       samples.Add(sample)
                                                   End SyncLock
                                               End Sub
            parser.Attach()
            Assert.True(WaitFor(Function() samples.Count >= 3, 5000), "samples: " & samples.Count.ToString() & ", requests: " & String.Join(" ", camera.Methods()))
            parser.Detach()
            Dim setups As String() = camera.requests.Where(Function(r) r.StartsWith("SETUP")).ToArray()
            ' Each subsession takes two consecutive ports, RTP then RTCP, so the second SETUP
            ' starts at startport + 2.
            Assert.Contains("client_port=" & startport.ToString() & "-" & (startport + 1).ToString(), setups(0))
            Assert.Contains("client_port=" & (startport + 2).ToString() & "-" & (startport + 3).ToString(), setups(1))
            Assert.Contains(samples, Function(s) s.mediasubtype = SAMPLEVIDEOSUBTYPE.H264KEY AndAlso EndsWith(Payload(s), idrbody))
            Assert.Contains(samples, Function(s) s.mediatype = SAMPLEMEDIATYPE.AUDIO AndAlso Payload(s).SequenceEqual(pcmu))
        End Using
    End Sub

    <Fact>
    Public Sub Mpeg4VisualSessionTakesItsSizeFromTheConfig()
        ' the VOL header (352 x 288) is read by the MPEG video library stand-in; without a size the
        ' video subsession is dropped
        Dim vop As Byte() = {0, 0, 1, &HB6, &H10, &H20, &H30, &H40}
        Using camera As New Camera() With {
            .sdp = "v=0" & vbCrLf & "m=video 0 RTP/AVP 96" & vbCrLf & "a=rtpmap:96 MP4V-ES/90000" & vbCrLf &
                   "a=fmtp:96 profile-level-id=1;config=000001B001000001B58913000001000000012000C48D8800CD0B04241443" & vbCrLf & "a=control:trackID=1" & vbCrLf,
            .frames = New List(Of Byte()) From {Interleaved(0, Rtp(96, 1, 3000, True, vop))}}
            Dim parser As BaseRTSPParser = NewParser(camera, RTPTransport.RTPOVERRTSP, "", "", False)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample)
                                                   SyncLock samples
                                                       samples.Add(sample)
                                                   End SyncLock
                                               End Sub
            parser.Attach()
            Assert.True(WaitFor(Function() samples.Count >= 1, 5000), "requests: " & String.Join(" ", camera.Methods()))
            parser.Detach()
            Dim key As MediaSample = samples(0)
            Assert.Equal(CShort(SAMPLEVIDEOSUBTYPE.MPEGKEY), key.mediasubtype)
            Assert.True(EndsWith(Payload(key), vop))
            ' the sync header carries the size taken from the config
            Dim mediadata As Byte() = Nothing
            ' CreateShortMediaTypeData fills mediadata and returns the length used; the test looks
            ' for that block at every offset of the payload.
            Dim mediasize As Integer = CommonShared.CreateShortMediaTypeData(mediadata, SAMPLEVIDEOTYPE.MPEG, 352, 288)
            Dim data As Byte() = Payload(key)
            Assert.True(Enumerable.Range(0, data.Length - mediasize).Any(Function(i) data.Skip(i).Take(mediasize).SequenceEqual(mediadata.Take(mediasize))))
        End Using
    End Sub

    <Fact>
    Public Sub BackChannelSendsTalkDownAudioInterleaved()
        ' a=sendonly marks the only audio track as the one the client sends on, which the
        ' back-channel flag makes the parser set up.
        Dim sdp As String = "v=0" & vbCrLf & "m=audio 0 RTP/AVP 0" & vbCrLf & "a=rtpmap:0 PCMU/8000" & vbCrLf & "a=control:trackID=5" & vbCrLf & "a=sendonly" & vbCrLf
        Using camera As New Camera() With {.sdp = sdp, .frames = New List(Of Byte())}
            Dim parser As New BaseRTSPParser(1, 1, 3, 0, "127.0.0.1", camera.Url, 554, "", "", RTPTransport.RTPOVERRTSP, 0, True, timer, False, 80, 0, "GET_PARAMETER", False, 0, Nothing, True)
            ' The parser itself takes the talk-down audio through this interface.
            Dim upload As pelbera.IAudioUpload = parser
            Dim audio As Byte() = Enumerable.Range(0, 160).Select(Function(i) CByte(255 - i)).ToArray()
            parser.Attach()
            Try
                ' blocks given before the PLAY reply is read are dropped
                Assert.True(WaitFor(Function()
                                        upload.AudioData(audio, audio.Length)
                                        Return camera.received.Count >= 2
                                    End Function, 5000))
            Finally
                ' stops the sending thread
                upload.AudioClose()
            End Try
            ' DESCRIBE asks for the back channel with the ONVIF Require header.
            Assert.Contains("Require: www.onvif.org/ver20/backchannel", camera.requests.First(Function(r) r.StartsWith("DESCRIBE")))
            Assert.Contains("interleaved=0-1", camera.requests.First(Function(r) r.StartsWith("SETUP")))
            Dim first As Byte() = camera.received(0)
            Dim second As Byte() = camera.received(1)
            ' channel 0, PCMU payload type, consecutive sequence numbers, the audio unchanged
            Assert.Equal(0, CInt(first(1)))
            Assert.Equal(0, first(5) And &H7F)
            Assert.Equal(((first(6) * 256 + first(7)) + 1) Mod 65536, second(6) * 256 + second(7))
            ' Four bytes of prefix and twelve of RTP header come before the audio.
            Assert.Equal(audio, first.Skip(16).ToArray())
            Assert.True(WaitFor(Function() camera.Methods().Contains("TEARDOWN"), 2000))
        End Using
    End Sub

    <Fact>
    Public Sub WisenetProfileIsCreatedForTheStreamAndRemovedOnCleanup()
        ' brand 6: the stream's own profile on the device, read, created or updated over HTTP
        Using camera As New Camera()
            ' The HTTP side answers view with one existing profile, add with the new profile
            ' number 7, and anything else with OK.
            Dim listener As New HttpListener()
            ' The probe listener only finds a free port for HttpListener.
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            listener.Prefixes.Add("http://127.0.0.1:" & port.ToString() & "/")
            listener.Start()
            Dim pages As New List(Of String)
            Dim server As New Thread(Sub()
                                         Do
                                             Try
                                                 Dim context As HttpListenerContext = listener.GetContext()
                                                 Dim page As String = context.Request.RawUrl
                                                 SyncLock pages
                                                     pages.Add(page)
                                                 End SyncLock
                                                 Dim answer As String = "OK" & vbCrLf
                                                 If page.Contains("action=view") Then answer = "Channel.0.Profile.1.Name=MJPEG" & vbCrLf & "Channel.0.Profile.1.EncodingType=MJPEG" & vbCrLf
                                                 If page.Contains("action=add") Then answer = "Profile=7" & vbCrLf & "OK" & vbCrLf
                                                 Dim data As Byte() = Encoding.ASCII.GetBytes(answer)
                                                 context.Response.ContentLength64 = data.Length
                                                 context.Response.OutputStream.Write(data, 0, data.Length)
                                                 context.Response.Close()
                                             Catch ex As Exception
                                                 Return
                                             End Try
                                         Loop
                                     End Sub) With {.IsBackground = True}
            server.Start()

            Dim parser As New BaseRTSPParser(6, 1, 3, 0, "127.0.0.1:" & port.ToString(), camera.Url, 554, "", "", RTPTransport.RTPOVERRTSP, 0, True, timer, False, 80, 0, "GET_PARAMETER", False, 0, Nothing, False)
            ' The add request carries these values: 1920x1080, 25 fps, compression level 5 and
            ' bitrate 4000.
            parser.InjectCustomParams(1, 1, 3, 1920, 1080, 25, 0, 5, 4000)
            parser.Attach()
            ' after the profile is made, the stream is started again on it
            Assert.True(WaitFor(Function() camera.Methods().Count(Function(m) m = "PLAY") >= 2, 8000), "pages: " & String.Join(" ", pages))
            ' Detach(True) also removes the profile; the remove names profile 7, the number the
            ' add returned.
            parser.Detach(True)
            ' The remove request may arrive after Detach returns.
            Assert.True(WaitFor(Function() pages.Count >= 3, 3000))
            listener.Close()
            Assert.Equal("/stw-cgi/media.cgi?msubmenu=videoprofile&action=view", pages(0))
            Assert.Equal("/stw-cgi/media.cgi?msubmenu=videoprofile&action=add&Channel=0&Name=NORTEVIO3C&EncodingType=H264&Resolution=1920x1080&FrameRate=25&CompressionLevel=5&Bitrate=4000", pages(1))
            Assert.Equal("/stw-cgi/media.cgi?msubmenu=videoprofile&action=remove&Channel=0&Profile=7", pages(2))
        End Using
    End Sub

    <Fact>
    Public Sub DigestChallengeIsAnsweredWithTheCredentials()
        Using camera As New Camera() With {.digestuser = "admin", .digestpassword = "s3cret"}
            ' The first OPTIONS goes without credentials and draws the 401 challenge.
            Dim parser As BaseRTSPParser = NewParser(camera, RTPTransport.RTPOVERRTSP, "admin", "s3cret", False)
            Dim count As Integer
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample) Interlocked.Increment(count)
            parser.Attach()
            Assert.True(WaitFor(Function() count >= 3, 5000), "requests: " & String.Join(" ", camera.Methods()))
            parser.Detach()
            ' the first OPTIONS is refused, every later request carries a valid Digest response
            Assert.Equal({"OPTIONS", "OPTIONS", "DESCRIBE", "SETUP", "SETUP", "PLAY"}, camera.Methods().Take(6).ToArray())
        End Using

        ' wrong password: the second 401 ends the attempt
        Using camera As New Camera() With {.digestuser = "admin", .digestpassword = "s3cret"}
            Dim parser As BaseRTSPParser = NewParser(camera, RTPTransport.RTPOVERRTSP, "admin", "wrong", False)
            parser.Attach()
            ' Gives the parser time to try again; the camera still sees only the two OPTIONS.
            Thread.Sleep(1000)
            parser.Detach()
            Assert.Equal({"OPTIONS", "OPTIONS"}, camera.Methods())
        End Using
    End Sub

    <Fact>
    Public Sub SessionStopsOnAnUnusableDescription()
        ' first line not v=, and a description whose only stream has no receiver
        For Each sdp As String In {"o=- 1 1 IN IP4 127.0.0.1" & vbCrLf & "v=0" & vbCrLf & "m=video 0 RTP/AVP 96" & vbCrLf & "a=rtpmap:96 H264/90000" & vbCrLf,
                                   "v=0" & vbCrLf & "m=video 0 RTP/AVP 97" & vbCrLf & "a=rtpmap:97 VP8/90000" & vbCrLf}
            Using camera As New Camera() With {.sdp = sdp}
                Dim parser As BaseRTSPParser = NewParser(camera, RTPTransport.RTPOVERRTSP, "", "", False)
                parser.Attach()
                Assert.True(WaitFor(Function() camera.Methods().Contains("DESCRIBE"), 3000))
                ' The pause gives the parser time to send a SETUP if it would; none arrives.
                Thread.Sleep(500)
                parser.Detach()
                Assert.Equal({"OPTIONS", "DESCRIBE"}, camera.Methods())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CustomReconnectRaisesResetForEverySample()
        ' the mode ONVIFRTSPParser runs its parser in: no timers of its own, a Reset per sample
        Using camera As New Camera()
            Dim parser As BaseRTSPParser = NewParser(camera, RTPTransport.RTPOVERRTSP, "", "", True)
            Dim samples, resets As Integer
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample) Interlocked.Increment(samples)
            AddHandler parser.Reset, Sub() Interlocked.Increment(resets)
            parser.Attach()
            Assert.True(WaitFor(Function() samples >= 3, 5000))
            parser.Detach()
            ' the PCMU sample does not count while video is set up
            Assert.Equal(2, resets)
        End Using
    End Sub

    <Fact>
    Public Sub UrlBuildersComposeTheBrandPaths()
        ' Each expectation pins one outcome of ComposeAxis from its arguments: a query URL with
        ' codec, camera, size, frame rate and bitrate, a fixed media.amp path, or the base URL
        ' unchanged.
        Assert.Equal("rtsp://cam/axis-media/media.amp?videocodec=h264&camera=3&resolution=1920x1080&fps=25&videobitratemode=mbr&videomaxbitrate=4000&videobitratepriority=framerate&rotation=0&audio=1&analytics=polygon",
                     URLHelper.ComposeAxis("rtsp://cam", 1, 3, 3, 1920, 1080, 25, 0, 0, 4000, 2, 1, True, True))
        Assert.Equal("rtsp://cam/mpeg4/2/media.amp", URLHelper.ComposeAxis("rtsp://cam", 2, 0, 2, 640, 480, 10, 30, 0, 0, 0, 0, True, False))
        Assert.Equal("rtsp://cam/axis-media/media.amp?videocodec=av1&camera=1&videobitrate=0&audio=0", URLHelper.ComposeAxis("rtsp://cam", 1, 0, 5, 0, 0, 0, 0, 1, 0, 0, 0, False, False))
        Assert.Equal("rtsp://cam", URLHelper.ComposeAxis("rtsp://cam", 1, 0, 1, 640, 480, 10, 30, 0, 0, 0, 0, True, False))
        ' The recording overload builds a playback query from the recording id with pull=1.
        Assert.Equal("rtsp://cam/axis-media/media.amp?recordingid=20240101_1&pull=1", URLHelper.ComposeAxis("rtsp://cam", "20240101_1", True))
        Assert.Equal("rtsp://cam/ioImage/2", URLHelper.ComposeioImage("rtsp://cam", 2))
        Assert.Equal("rtsp://cam/rtsp/now.mp4?mm=v", URLHelper.ComposeIQeye("rtsp://cam", 0, True))
        Assert.Equal("rtsp://cam/VideoInput/1/h264/1", URLHelper.ComposeSanyo("rtsp://cam", 1, 99))
        Assert.Equal("rtsp://cam/Src/MediaInput/h264/ch_2", URLHelper.ComposePanasonic("rtsp://cam", 2, 3, True))
        Assert.Equal("rtsp://cam/1/NORTEVIO5S/media.smp", URLHelper.ComposeWisenet("rtsp://cam", 4, 2, 5, 1))
        Assert.Equal("rtsp://cam/ProfileG/Recording-2/recording/play.smp", URLHelper.ComposeWisenet("rtsp://cam", 1, 2))
        Assert.Equal("rtsp://cam/BackChannel", URLHelper.ComposeWisenetAux("rtsp://cam"))
    End Sub

    <Fact>
    Public Sub OnvifParserPlaysTheStreamUriTheMediaServiceGives()
        Using camera As New Camera()
            Dim listener As New HttpListener()
            Dim probe As New TcpListener(IPAddress.Loopback, 0)
            probe.Start()
            Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
            probe.Stop()
            listener.Prefixes.Add("http://127.0.0.1:" & port.ToString() & "/")
            listener.Start()
            Dim request As String = ""
            ' The thread answers a single request, the GetStreamUri call, with camera.Url as the
            ' stream URI; the parser then opens RTSP there.
            Dim server As New Thread(Sub()
                                         Try
                                             Dim context As HttpListenerContext = listener.GetContext()
                                             request = New StreamReader(context.Request.InputStream).ReadToEnd()
                                             Dim data As Byte() = Encoding.UTF8.GetBytes(
                                                 "<env:Envelope xmlns:env=""http://www.w3.org/2003/05/soap-envelope"" xmlns:trt=""http://www.onvif.org/ver10/media/wsdl"" xmlns:tt=""http://www.onvif.org/ver10/schema""><env:Body>" &
                                                 "<trt:GetStreamUriResponse><trt:MediaUri><tt:Uri>" & camera.Url & "</tt:Uri><tt:InvalidAfterConnect>false</tt:InvalidAfterConnect>" &
                                                 "<tt:InvalidAfterReboot>false</tt:InvalidAfterReboot><tt:Timeout>PT0S</tt:Timeout></trt:MediaUri></trt:GetStreamUriResponse></env:Body></env:Envelope>")
                                             context.Response.ContentType = "application/soap+xml; charset=utf-8"
                                             context.Response.ContentLength64 = data.Length
                                             context.Response.OutputStream.Write(data, 0, data.Length)
                                             context.Response.Close()
                                         Catch ex As Exception
                                         End Try
                                     End Sub) With {.IsBackground = True}
            server.Start()

            ' As 019 creates it: the device's ONVIF address and media service path, profile token, Media v1
            Dim parser As New ONVIFRTSPParser(0, 1, 3, 0, "127.0.0.1:" & port.ToString(), 554, "profile_1", "", "", RTPTransport.RTPOVERRTSP, 0, True, timer, 0, 0, "/onvif/media_service", "", 0, 0, 0, Nothing, False)
            Dim samples As New List(Of MediaSample)
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample)
                                                   SyncLock samples
                                                       samples.Add(sample)
                                                   End SyncLock
                                               End Sub
            parser.Attach()
            Assert.True(WaitFor(Function() samples.Count >= 3, 8000), "request: " & request & " rtsp: " & String.Join(" ", camera.Methods()))
            parser.Detach()
            listener.Close()

            ' The request asks for the profile's unicast RTP over RTSP URI.
            Assert.Contains("<ProfileToken>profile_1</ProfileToken>", request)
            Assert.Contains("RTP-Unicast", request)
            Assert.Contains(">RTSP<", request)
            ' The device number passed to the constructor is stamped on each sample.
            Assert.Equal(CShort(3), samples(0).deviceid)
            Assert.Contains(samples, Function(s) s.mediasubtype = SAMPLEVIDEOSUBTYPE.H264KEY)
        End Using
    End Sub

End Class

' Server drops the connection after PLAY: once no sample came for 60 s, the parser connects again
' and plays anew. Its own class so that it runs beside the others.
Public Class SelrorexReconnectTests

    <Fact>
    Public Sub ParserReconnectsAfterTheCameraDropsTheConnection()
        ' closeafterplay drops the connection right after the first PLAY's frames.
        Using camera As New SelrorexTests.Camera() With {.closeafterplay = True}
            Dim parser As BaseRTSPParser = SelrorexTests.NewParser(camera, RTPTransport.RTPOVERRTSP, "", "", False)
            Dim count As Integer
            AddHandler parser.SampleReceived, Sub(deviceid As Short, streamindex As Integer, sample As MediaSample) Interlocked.Increment(count)
            parser.Attach()
            Assert.True(SelrorexTests.WaitFor(Function() count >= 3, 5000))
            ' 70 s covers the 60 s without samples before the parser reconnects, plus the new
            ' session.
            Assert.True(SelrorexTests.WaitFor(Function() count >= 6, 70000), "samples: " & count.ToString() & ", requests: " & String.Join(" ", camera.Methods()))
            parser.Detach()
            ' Exactly two PLAYs, one per connection.
            Assert.Equal(2, camera.Methods().Count(Function(m) m = "PLAY"))
        End Using
    End Sub

End Class

' The payload receivers, fed RTP packets as the interleaved transport hands them over.
Public Class SelrorexReceiverTests

    ''' <summary>
    ''' Samples are raised during PassPacket on the calling thread, which is why the tests read the
    ''' list right after.
    ''' </summary>
    Private Shared Function Collect(receiver As RTPReceiver) As List(Of MediaSample)
        Dim samples As New List(Of MediaSample)
        AddHandler receiver.SampleReceived, Sub(sample As MediaSample, state As MainRTSPState) samples.Add(sample)
        Return samples
    End Function

    Private Shared Function NewState() As MainRTSPState
        Return New MainRTSPState(40960)
    End Function

    <Fact>
    Public Sub H265AggregatedParameterSetsAndFragmentedIdrMakeOneKeySample()
        ' The aggregation header &H60 &H01 is H.265 NAL type 48; each parameter set follows its
        ' length in two big-endian bytes.
        Dim vps As Byte() = SelrorexTests.Hex("40010c01ffff0408000003009fa800000300001eba0240")
        Dim sps As Byte() = SelrorexTests.Hex("4201010408000003009fa800000300001ea020810596ea4932bc05a02000000300200000030321")
        Dim pps As Byte() = SelrorexTests.Hex("4401c172b02240")
        Dim idr As Byte() = SelrorexTests.Hex("2801af78ebaefbfe7557cb4f")
        Dim receiver As New VideoH265Receiver(SelrorexTests.timer, NewState(), "", RTPTransport.RTPOVERRTSP, 0, 96, Nothing, Nothing, Nothing, 0, 0, 0)
        Dim samples As List(Of MediaSample) = Collect(receiver)
        Dim ap As New List(Of Byte) From {&H60, &H1}
        For Each nal As Byte() In {vps, sps, pps}
            ap.Add(CByte(nal.Length >> 8)) : ap.Add(CByte(nal.Length And &HFF)) : ap.AddRange(nal)
        Next
        ' Fragments use type 49 (&H62 &H01); the FU header &H94 sets the start bit and &H54 the
        ' end bit with the same type, and the fragments skip idr's two-byte NAL header, which the
        ' receiver rebuilds from the FU headers.
        Dim packets As Byte()() = {
            SelrorexTests.Rtp(96, 1, 3000, False, ap.ToArray()),
            SelrorexTests.Rtp(96, 2, 3000, False, SelrorexTests.Concat(New Byte() {&H62, &H1, &H94}, idr.Skip(2).Take(5).ToArray())),
            SelrorexTests.Rtp(96, 3, 3000, True, SelrorexTests.Concat(New Byte() {&H62, &H1, &H54}, idr.Skip(7).ToArray()))}
        For Each packet As Byte() In packets
            receiver.PassPacket(packet, packet.Length)
        Next
        Dim sample As MediaSample = Assert.Single(samples)
        Assert.Equal(CShort(SAMPLEVIDEOSUBTYPE.H265KEY), sample.mediasubtype)
        Dim data As Byte() = SelrorexTests.Payload(sample)
        ' Each NAL unit gets a three-byte start code, parameter sets first, all in the one key
        ' sample.
        Assert.True(SelrorexTests.EndsWith(data, SelrorexTests.Concat(New Byte() {0, 0, 1}, vps, New Byte() {0, 0, 1}, sps, New Byte() {0, 0, 1}, pps, New Byte() {0, 0, 1}, idr)))

        ' a continuation fragment after a gap in the sequence is dropped with its frame
        Dim gap As Byte()() = {
            SelrorexTests.Rtp(96, 4, 6000, False, SelrorexTests.Concat(New Byte() {&H62, &H1, &H81}, New Byte() {1, 2, 3})),
            SelrorexTests.Rtp(96, 6, 6000, True, SelrorexTests.Concat(New Byte() {&H62, &H1, &H41}, New Byte() {4, 5, 6}))}
        ' Sequence 5 is missing between the start fragment (4) and the end fragment (6), so no
        ' second sample appears.
        For Each packet As Byte() In gap
            receiver.PassPacket(packet, packet.Length)
        Next
        Assert.Single(samples)
    End Sub

    <Fact>
    Public Sub AV1SequenceHeaderAndFrameMakeAKeySample()
        ' aggregation header Z=0 Y=0 W=2 N=1; the first OBU carries its length, the last does not
        Dim sequenceheader As Byte() = SelrorexTests.Hex("0800000002afff9b5f2008")
        Dim frame As Byte() = SelrorexTests.Hex("301000c000000280000009ac")
        Dim receiver As New VideoAV1Receiver(SelrorexTests.timer, NewState(), "", RTPTransport.RTPOVERRTSP, 0, 98, 0)
        Dim samples As List(Of MediaSample) = Collect(receiver)
        ' The first OBU's length fits in one byte because it is under 128.
        Dim packet As Byte() = SelrorexTests.Rtp(98, 1, 3000, True, SelrorexTests.Concat(New Byte() {&H28, CByte(sequenceheader.Length)}, sequenceheader, frame))
        receiver.PassPacket(packet, packet.Length)
        Dim sample As MediaSample = Assert.Single(samples)
        Assert.Equal(CShort(SAMPLEVIDEOSUBTYPE.AV1KEY), sample.mediasubtype)
        ' both OBUs get their size field back
        Assert.True(SelrorexTests.EndsWith(SelrorexTests.Payload(sample), SelrorexTests.Hex("0a0a00000002afff9b5f2008320b1000c000000280000009ac")))
    End Sub

    <Fact>
    Public Sub JpegFragmentsWithInBandTablesRebuildADecodablePicture()
        Dim table As Byte() = SelrorexTests.Hex("0828282f282f373737373737413c414343434141414143434348484855555548484843434848505055555c5f5c575755575f5f646464787873738c8c91acaccf")
        Dim scan As Byte() = SelrorexTests.Hex("e02c94339cf6c1a74ffc3f8ff4ae9ece34524f98a72318e3fc69b2448c466451f97f8d7bd86ad4e326b5bdff00965dbd0e9949d38d453bdad051eab4949bdae7aa4ffc3f8ff4aa960c48707b63fad635c4ae08fddb7ebfe154ed5de20c446cfbb1d33c633ec6bf3fa146a415ddade528bfc999518aa9ed9e9aba7c97d3549df7db43")
        Dim receiver As New VideoJPEGReceiver(SelrorexTests.timer, NewState(), "", RTPTransport.RTPOVERRTSP, 0, 0)
        Dim samples As List(Of MediaSample) = Collect(receiver)
        ' type 1 (4:2:0), Q 255 (tables in band, 8-bit, 128 bytes), 32 x 16 in units of 8
        Dim first As Byte() = SelrorexTests.Concat(New Byte() {0, 0, 0, 0, 1, 255, 4, 2, 0, 0, 0, 128}, table, table, scan.Take(60).ToArray())
        ' The second fragment's offset of 60 counts only scan bytes; the quantization table header
        ' in the first packet is not part of the offset.
        Dim second As Byte() = SelrorexTests.Concat(New Byte() {0, 0, 0, 60, 1, 255, 4, 2}, scan.Skip(60).ToArray())
        receiver.PassPacket(SelrorexTests.Rtp(26, 1, 3000, False, first), first.Length + 12)
        receiver.PassPacket(SelrorexTests.Rtp(26, 2, 3000, True, second), second.Length + 12)
        Dim sample As MediaSample = Assert.Single(samples)
        Assert.Equal(SAMPLEMEDIATYPE.VIDEO, CType(sample.mediatype, SAMPLEMEDIATYPE))
        Assert.True(sample.videokeyframe)
        ' Decoding with Bitmap shows the receiver wrote the headers and tables a JPEG decoder
        ' needs.
        Using picture As New System.Drawing.Bitmap(New MemoryStream(SelrorexTests.Payload(sample)))
            Assert.Equal(32, picture.Width)
            Assert.Equal(16, picture.Height)
        End Using

        ' a fragment whose offset does not follow on is dropped, so no picture is made
        receiver.PassPacket(SelrorexTests.Rtp(26, 3, 6000, False, first), first.Length + 12)
        ' A new timestamp starts a frame, but the next fragment has offset 61 instead of 60 and a
        ' skipped sequence number.
        Dim stray As Byte() = SelrorexTests.Concat(New Byte() {0, 0, 0, 61, 1, 255, 4, 2}, scan.Skip(61).ToArray())
        receiver.PassPacket(SelrorexTests.Rtp(26, 5, 6000, True, stray), stray.Length + 12)
        Assert.Single(samples)
    End Sub

    <Fact>
    Public Sub JpegFrameAfterALostLastPacketIsRebuilt()
        Dim table As Byte() = SelrorexTests.Hex("0828282f282f373737373737413c414343434141414143434348484855555548484843434848505055555c5f5c575755575f5f646464787873738c8c91acaccf")
        Dim scan As Byte() = SelrorexTests.Hex("e02c94339cf6c1a74ffc3f8ff4ae9ece34524f98a72318e3fc69b2448c466451f97f8d7bd86ad4e326b5bdff00965dbd0e9949d38d453bdad051eab4949bdae7aa4ffc3f8ff4aa960c48707b63fad635c4ae08fddb7ebfe154ed5de20c446cfbb1d33c633ec6bf3fa146a415ddade528bfc999518aa9ed9e9aba7c97d3549df7db43")
        Dim receiver As New VideoJPEGReceiver(SelrorexTests.timer, NewState(), "", RTPTransport.RTPOVERRTSP, 0, 0)
        Dim samples As List(Of MediaSample) = Collect(receiver)
        Dim first As Byte() = SelrorexTests.Concat(New Byte() {0, 0, 0, 0, 1, 255, 4, 2, 0, 0, 0, 128}, table, table, scan.Take(60).ToArray())
        Dim second As Byte() = SelrorexTests.Concat(New Byte() {0, 0, 0, 60, 1, 255, 4, 2}, scan.Skip(60).ToArray())
        ' the first frame loses its last packet (sequence 2); the next frame comes whole
        receiver.PassPacket(SelrorexTests.Rtp(26, 1, 3000, False, first), first.Length + 12)
        receiver.PassPacket(SelrorexTests.Rtp(26, 3, 6000, False, first), first.Length + 12)
        receiver.PassPacket(SelrorexTests.Rtp(26, 4, 6000, True, second), second.Length + 12)
        Dim sample As MediaSample = Assert.Single(samples)
        Using picture As New System.Drawing.Bitmap(New MemoryStream(SelrorexTests.Payload(sample)))
            Assert.Equal(32, picture.Width)
        End Using
    End Sub

    <Fact>
    Public Sub PlaybackTimesRunOnAcrossTheRtpTimestampWrap()
        ' playback from a given clock: 4294967000 then 200 is 496 ticks later at 8 kHz, 62 ms
        Dim receiver As New AudioPCMAReceiver(SelrorexTests.timer, NewState(), "", RTPTransport.RTPOVERRTSP, 0, 637000000000000000L)
        Dim samples As List(Of MediaSample) = Collect(receiver)
        Dim audio As Byte() = Enumerable.Range(0, 160).Select(Function(i) CByte(i)).ToArray()
        receiver.PassPacket(SelrorexTests.Rtp(8, 1, 4294967000UI, False, audio), audio.Length + 12)
        receiver.PassPacket(SelrorexTests.Rtp(8, 2, 200UI, False, audio), audio.Length + 12)
        Assert.Equal(2, samples.Count)
        ' Across the wrap, 4294967296 - 4294967000 = 296 plus 200 gives 496 ticks; 496 / 8000 s is
        ' 62 ms, or 620000 units of 100 ns.
        Assert.Equal(620000L, samples(1).absolutetimestamp - samples(0).absolutetimestamp)
    End Sub

    <Fact>
    Public Sub AacHbrSplitsAggregatedFramesAndJoinsFragments()
        ' The config "1408" and the AU size and index lengths 13 and 3 match the headers below.
        Dim receiver As New AudioAAChbrReceiver(SelrorexTests.timer, NewState(), "", RTPTransport.RTPOVERRTSP, 0, 97, 16000, "1408", 13, 3, 32000, 0)
        Dim samples As List(Of MediaSample) = Collect(receiver)
        ' two AU headers (32 bits): frames of 3 and 4 bytes
        Dim aggregated As Byte() = {0, 32, 0, 3 << 3, 0, 4 << 3, 1, 2, 3, 4, 5, 6, 7}
        ' Each AU header is 16 bits, a 13-bit size then a 3-bit index, so 3 << 3 is size 3 with
        ' index 0.
        receiver.PassPacket(SelrorexTests.Rtp(97, 1, 1024, True, aggregated), aggregated.Length + 12)
        ' one 9-byte frame over three packets, marker on the last
        For k As Integer = 0 To 2
            ' AU-headers-length 16 means one header; each packet repeats size 9 and carries 3
            ' bytes, and the receiver joins them until the marker.
            Dim fragment As Byte() = {0, 16, 0, 9 << 3, CByte(10 + k * 3), CByte(11 + k * 3), CByte(12 + k * 3)}
            receiver.PassPacket(SelrorexTests.Rtp(97, 2 + k, 2048, k = 2, fragment), fragment.Length + 12)
        Next
        Assert.Equal(3, samples.Count)
        Assert.All(samples, Sub(s) Assert.Equal(CShort(28), s.mediasubtype))
        ' each frame is led by 2 and the two config bytes
        Assert.Equal(New Byte() {2, &H14, &H8, 1, 2, 3}, SelrorexTests.Payload(samples(0)))
        Assert.Equal(New Byte() {2, &H14, &H8, 4, 5, 6, 7}, SelrorexTests.Payload(samples(1)))
        Assert.Equal(New Byte() {2, &H14, &H8, 10, 11, 12, 13, 14, 15, 16, 17, 18}, SelrorexTests.Payload(samples(2)))

        ' a payload whose length disagrees with its AU headers is dropped
        Dim bad As Byte() = {0, 16, 0, 5 << 3, 1, 2, 3}
        ' The header promises 5 bytes but only 3 follow.
        receiver.PassPacket(SelrorexTests.Rtp(97, 5, 3072, True, bad), bad.Length + 12)
        Assert.Equal(3, samples.Count)
    End Sub

End Class
