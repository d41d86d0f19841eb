Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports belnotec
Imports belsarel

Public Class BelsarelTests

    Private Shared Function FreePort() As Integer
        ' Binding to port 0 lets the system choose a free port; the listener is stopped so that
        ' the server being checked can bind that port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' connects once the server listens (Listen binds on the thread pool)
    ''' </summary>
    Private Shared Function Connect(port As Integer) As TcpClient
        ' Attempts are retried every 50 ms, and after 5 seconds the last SocketException is
        ' rethrown.
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            Dim client As New TcpClient()
            Try
                client.Connect(IPAddress.Loopback, port)
                ' A 5-second receive timeout keeps a silent server from blocking a read forever.
                client.ReceiveTimeout = 5000
                Return client
            Catch ex As SocketException
                ' A failed TcpClient is closed and a new one is made on each try.
                client.Close()
                If watch.ElapsedMilliseconds > 5000 Then Throw
                Thread.Sleep(50)
            End Try
        Loop
    End Function

    ''' <summary>
    ''' sends each part as its own write and reads the answer until the server closes
    ''' </summary>
    Private Shared Function Exchange(port As Integer, ParamArray parts() As String) As String
        Using client As TcpClient = Connect(port)
            Dim stream As NetworkStream = client.GetStream()
            For Each part As String In parts
                Dim data() As Byte = Encoding.ASCII.GetBytes(part)
                stream.Write(data, 0, data.Length)
                ' The pause lets each part reach the server on its own, so a body can arrive after
                ' its header.
                Thread.Sleep(100)
            Next
            Dim answer As New MemoryStream
            ' CopyTo reads until the server closes the connection, so a connection closed without
            ' an answer gives "".
            stream.CopyTo(answer)
            Return Encoding.ASCII.GetString(answer.ToArray())
        End Using
    End Function

    ''' <summary>
    ''' the DLNA server's use: resource mode, HTTP only, every path to HandleResource
    ''' </summary>
    Private Shared Function ResourceServer(port As Integer, handler As ATEASHTTPServer.HandleResourceEventHandler) As ATEASHTTPServer
        ' The last argument, 10240, is the POST size limit that the 10241-byte request below
        ' exceeds.
        Dim server As New ATEASHTTPServer(port, 0, "\", Nothing, "", True, SslProtocols.None, 10240)
        AddHandler server.HandleResource, handler
        server.Listen()
        Return server
    End Function

    Private Shared Sub ServeDescription(request As HTTPState)
        request.resourcesize = 0
        ' The resource name is what follows the last backslash; resourcesize stays 0 for other
        ' names, which the server answers with 404.
        Dim name As String = request.responseresource.Substring(request.responseresource.LastIndexOf("\") + 1)
        Select Case name
            Case "description.xml"
                ' The method goes into the body, so GET gives the 16 characters of
                ' "<root>GET</root>" and HEAD the 17 of "<root>HEAD</root>".
                request.resourcedata = Encoding.UTF8.GetBytes("<root>" & request.requestmethod.ToString() & "</root>")
                request.resourcesize = request.resourcedata.Length
            Case "control"
                ' The posted body is sent back, which shows that it reached the handler whole.
                request.resourcedata = Encoding.UTF8.GetBytes(request.requestpostdatatext)
                request.resourcesize = request.resourcedata.Length
        End Select
    End Sub

    <Fact>
    Public Sub ResourceRequestIsAnsweredThroughHandleResource()
        Dim port As Integer = FreePort()
        Dim server As ATEASHTTPServer = ResourceServer(port, AddressOf ServeDescription)
        Try
            Dim answer As String = Exchange(port, "GET /dev/description.xml HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf & vbCrLf)
            Assert.StartsWith("HTTP/1.1 200 OK" & vbCrLf, answer)
            Assert.Contains("Content-Type: text/xml; charset=utf-8" & vbCrLf, answer)
            Assert.Contains("Content-Length: 16" & vbCrLf, answer)
            Assert.EndsWith(vbCrLf & vbCrLf & "<root>GET</root>", answer)

            ' HEAD gets the header alone, an unknown resource 404
            answer = Exchange(port, "HEAD /description.xml HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf)
            Assert.StartsWith("HTTP/1.1 200 OK", answer)
            ' The HEAD answer ends right after the blank line, yet it still announces the 17-byte
            ' length of the body.
            Assert.EndsWith("Content-Length: 17" & vbCrLf & vbCrLf, answer)
            Assert.StartsWith("HTTP/1.1 404 Not Found", Exchange(port, "GET /other.xml HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf))
        Finally
            server.Close()
        End Try
    End Sub

    <Fact>
    Public Sub BadOversizeOrEscapingRequestsAreRefused()
        Dim port As Integer = FreePort()
        Dim server As ATEASHTTPServer = ResourceServer(port, AddressOf ServeDescription)
        Try
            ' no Host, an unknown method, a POST beyond postdatasize: closed without an answer
            Assert.Equal("", Exchange(port, "GET /description.xml HTTP/1.1" & vbCrLf & vbCrLf))
            Assert.Equal("", Exchange(port, "PUT /description.xml HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf))
            Assert.Equal("", Exchange(port, "POST /control HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & "Content-Length: 10241" & vbCrLf & vbCrLf))
            ' A path that steps up with ".." gets 403 instead of being resolved.
            Assert.StartsWith("HTTP/1.1 403 Forbidden", Exchange(port, "GET /a/../description.xml HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & vbCrLf))

            ' a SOAP body arriving after its header still reaches the handler whole
            Dim answer As String = Exchange(port, "POST /control HTTP/1.1" & vbCrLf & "Host: x" & vbCrLf & "Content-Length: 9" & vbCrLf & vbCrLf & "<s:", "Body/>")
            Assert.StartsWith("HTTP/1.1 200 OK", answer)
            Assert.EndsWith(vbCrLf & vbCrLf & "<s:Body/>", answer)
        Finally
            server.Close()
        End Try
    End Sub

    Private Shared Function MaskedFrame(opcode As Integer, text As String) As Byte()
        Dim payload() As Byte = Encoding.UTF8.GetBytes(text)
        ' Two header bytes, four mask bytes and the payload: the bound 5 + length gives 6 + length
        ' bytes. The payload must stay under 126 bytes, because its length has to fit in the
        ' second byte.
        Dim frame(5 + payload.Length) As Byte
        ' FIN set, plus the opcode.
        frame(0) = CByte(&H80 Or opcode)
        frame(1) = CByte(&H80 Or payload.Length)
        Dim mask() As Byte = {1, 2, 3, 4}
        Buffer.BlockCopy(mask, 0, frame, 2, 4)
        For i As Integer = 0 To payload.Length - 1
            frame(6 + i) = payload(i) Xor mask(i Mod 4)
        Next
        Return frame
    End Function

    Private Shared Function ReadExactly(stream As Stream, count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim offset As Integer
        While offset < count
            Dim read As Integer = stream.Read(data, offset, count - offset)
            If read = 0 Then Throw New EndOfStreamException()
            offset += read
        End While
        Return data
    End Function

    ''' <summary>
    ''' reads one unmasked server frame: its opcode and its payload as text
    ''' </summary>
    Private Shared Function ReadFrame(stream As Stream, ByRef text As String) As Integer
        Dim header() As Byte = ReadExactly(stream, 2)
        Dim size As Integer = header(1) And &H7F
        ' 126 announces a 16-bit big-endian length in the next two bytes; server frames are read
        ' without a mask.
        If size = 126 Then
            Dim ext() As Byte = ReadExactly(stream, 2)
            size = ext(0) * 256 + ext(1)
        End If
        text = Encoding.UTF8.GetString(ReadExactly(stream, size))
        ' The opcode is taken from the low four bits of the first byte.
        Return header(0) And &HF
    End Function

    Private Shared Function Upgrade(client As TcpClient, path As String, key As String, Optional origin As String = "http://127.0.0.1") As String
        Dim request As String = "GET " & path & " HTTP/1.1" & vbCrLf & "Host: 127.0.0.1" & vbCrLf &
            If(origin = "", "", "Origin: " & origin & vbCrLf) &
            "Upgrade: websocket" & vbCrLf & "Connection: keep-alive, Upgrade" & vbCrLf &
            "Sec-WebSocket-Key: " & key & vbCrLf & "Sec-WebSocket-Version: 13" & vbCrLf & vbCrLf
        Dim data() As Byte = Encoding.ASCII.GetBytes(request)
        client.GetStream().Write(data, 0, data.Length)
        Dim answer As String = ""
        Do
            Dim one(0) As Byte
            ' One byte at a time, so nothing past the blank line that could belong to a frame is
            ' consumed; a closed connection ends the loop and returns what was read, possibly "".
            If client.GetStream().Read(one, 0, 1) = 0 Then Exit Do
            answer &= ChrW(one(0))
        Loop Until answer.EndsWith(vbCrLf & vbCrLf)
        Return answer
    End Function

    ''' <summary>
    ''' the web client's use: file mode with the command server attached
    ''' </summary>
    Private Class WebClientServer
        Implements IDisposable
        ''' <summary>
        ''' Each instance gets its own port and its own temporary root folder, which Dispose
        ''' deletes.
        ''' </summary>
        Public port As Integer = FreePort()
        Public root As String = Path.Combine(Path.GetTempPath(), "belsarel" & Guid.NewGuid().ToString("N"))
        Public http As ATEASHTTPServer
        ''' <summary>
        ''' WithEvents lets the Handles clauses below subscribe to the command server's events.
        ''' </summary>
        Public WithEvents commands As New NORTEVIOWebSocketServer
        Public opened As New List(Of StateWebSocket)
        Public closed As New ManualResetEvent(False)
        Public received As New List(Of String())

        Public Sub New()
            Directory.CreateDirectory(root)
            http = New ATEASHTTPServer(port, 0, root, Nothing, "", False, SslProtocols.None)
            http.AttachWebSocketServer(commands)
            http.Listen()
        End Sub

        Private Sub commands_Status1(websocket As StateWebSocket) Handles commands.Status1
            ' The lists are locked, since the event handlers and the test both use them.
            SyncLock opened
                opened.Add(websocket)
            End SyncLock
        End Sub

        Private Sub commands_Status2(websocket As StateWebSocket) Handles commands.Status2
            ' The test waits on this event to see the server end a connection.
            closed.Set()
        End Sub

        ' as the service answers: after login the connection takes any command
        Private Sub commands_Command(websocket As StateWebSocket, values() As String) Handles commands.Command
            SyncLock received
                received.Add(values)
            End SyncLock
            ' values(2) is the command name; login clears expectedcommand so later commands are
            ' taken, and the reply echoes values(3).
            If values(2) = "login" Then
                websocket.expectedcommand = ""
                commands.QueueCommand(websocket, {"login", "ok", values(3)})
            End If
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            http.Close()
            Directory.Delete(root, True)
        End Sub
    End Class

    <Fact>
    Public Sub WebSocketUpgradeCarriesCommandsBothWays()
        Using server As New WebClientServer
            Using client As TcpClient = Connect(server.port)
                Dim key As String = "dGhlIHNhbXBsZSBub25jZQ=="
                Dim answer As String = Upgrade(client, "/control", key)
                Assert.StartsWith("HTTP/1.1 101 Switching Protocols" & vbCrLf, answer)
                ' The accept value is the base64 SHA-1 of the key joined with the fixed WebSocket
                ' GUID, as the handshake requires.
                Dim accept As String = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
                Assert.Contains("Sec-WebSocket-Accept: " & accept & vbCrLf, answer)

                Dim stream As NetworkStream = client.GetStream()
                ' Inside a value, "<webesc>|>" stands for "<|>", so the separator can appear in
                ' data.
                Dim frame() As Byte = MaskedFrame(1, "<web>nortevio<|>observer<|>login<|>a<webesc>|>b</web>")
                stream.Write(frame, 0, frame.Length)
                Dim text As String = Nothing
                Assert.Equal(1, ReadFrame(stream, text))
                ' the "<|>" inside the value went both ways escaped
                Assert.Equal("<web>nortevio<|>observer<|>login<|>ok<|>a<webesc>|>b</web>", text)
                ' The handler gets four values, with the escape already turned back into "<|>".
                Assert.Equal(New String() {"nortevio", "observer", "login", "a<|>b"}, server.received(0))
                Assert.Equal("/control", server.opened(0).path)

                ' a ping is answered with a pong; a pong from the client stamps the keep-alive
                frame = MaskedFrame(9, "")
                stream.Write(frame, 0, frame.Length)
                ' Opcode 9 is a ping, and 10 is the pong that answers it.
                Assert.Equal(10, ReadFrame(stream, text))
                frame = MaskedFrame(10, "")
                stream.Write(frame, 0, frame.Length)
                Dim watch As Stopwatch = Stopwatch.StartNew()
                ' The keep-alive stamp is polled for up to 5 seconds before the check.
                While server.opened(0).keepalivetickcount = 0UL AndAlso watch.ElapsedMilliseconds < 5000
                    Thread.Sleep(20)
                End While
                Assert.NotEqual(0UL, server.opened(0).keepalivetickcount)
            End Using
            ' the client going away ends the connection on the server
            Assert.True(server.closed.WaitOne(5000))
        End Using
    End Sub

    <Fact>
    Public Sub WebSocketRefusedOrClosedOnBadRequests()
        Using server As New WebClientServer
            ' a command before login gets a close frame and the connection ends
            Using client As TcpClient = Connect(server.port)
                Assert.StartsWith("HTTP/1.1 101", Upgrade(client, "/control", "AAECAwQFBgcICQoLDA0ODw=="))
                Dim frame() As Byte = MaskedFrame(1, "<web>nortevio<|>observer<|>dataset<|>get</web>")
                client.GetStream().Write(frame, 0, frame.Length)
                Dim text As String = Nothing
                ' The server answers with opcode 8, a close frame, and the command never reaches
                ' the handler.
                Assert.Equal(8, ReadFrame(client.GetStream(), text))
                Assert.True(server.closed.WaitOne(5000))
                Assert.Empty(server.received)
            End Using

            ' an unmasked client frame ends the connection without a close frame
            server.closed.Reset()
            Using client As TcpClient = Connect(server.port)
                Assert.StartsWith("HTTP/1.1 101", Upgrade(client, "/control", "AAECAwQFBgcICQoLDA0ODw=="))
                ' &H81 is a final text frame; the second byte, 0, has the mask bit clear and a
                ' length of 0.
                client.GetStream().Write(New Byte() {&H81, 0}, 0, 2)
                Assert.True(server.closed.WaitOne(5000))
                ' A read that returns 0 shows the server closed without sending a close frame.
                Assert.Equal(0, client.GetStream().Read(New Byte(1) {}, 0, 2))
            End Using

            ' a key shorter than 16 bytes is no upgrade, and while the service takes no web
            ' clients an upgrade is closed unanswered
            Using client As TcpClient = Connect(server.port)
                Assert.StartsWith("HTTP/1.1 404 Not Found", Upgrade(client, "/control", "c2hvcnQ="))
            End Using
            ' AcceptConnections(False) stops web clients, so the upgrade below gets no answer at
            ' all.
            server.commands.AcceptConnections(False)
            Using client As TcpClient = Connect(server.port)
                Assert.Equal("", Upgrade(client, "/control", "AAECAwQFBgcICQoLDA0ODw=="))
            End Using
        End Using
    End Sub

End Class
