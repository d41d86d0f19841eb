' Serves HTTP and HTTPS on two listening sockets, and also on outbound sockets opened by
' CloudConnect, keeping each connection's state in an HTTPState. Control runs from accept (plus
' TLS authentication for HTTPS) into receivecallback or readcallback, then incomingdatahandler,
' which calls parsehttprequest and preparehttpresponse; sendhttpresponse and sendcontent then
' chain asynchronous writes until closecore ends the connection. preparehttpresponse either raises
' an event for a handler to fill in, passes the connection to the attached websocket server, or
' maps the path to a file under the root folder. Requests registered through AsyncRegister wait in
' a locked dictionary until AsyncComplete sends them. Event-stream requests are kept in a second
' locked dictionary that SendSSEMessage writes to and a timer prunes.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports solrenor
Imports belnotec

Public Class ATEASHTTPServer

    ''' <summary>
    ''' Backlog passed to Listen for both the HTTP and the HTTPS socket.
    ''' </summary>
    Private Const PENDING As Integer = 2048

    ''' <summary>
    ''' Milliseconds a connection has to finish its TLS handshake and deliver a complete request;
    ''' confirmhandle must be set before then, or statetimercallback closes the socket.
    ''' </summary>
    Private Const CONFIRMTIME As Integer = 30000
    ''' <summary>
    ''' Limit, in characters, on the header text gathered before the blank line is found; ASCII
    ''' decoding gives one character per byte, so this is also 2 MiB of raw input.
    ''' </summary>
    Private Const MAXHEADERSIZE As Integer = 2097152
    ''' <summary>
    ''' Default upper bound for a POST body's Content-Length, in bytes.
    ''' </summary>
    Private Const DEFAULTPOSTDATASIZE As Integer = 10240
    ''' <summary>
    ''' Serves two purposes: the minimum decoded length of a Sec-WebSocket-Key, and the exact size
    ''' of the packet CloudConnect sends before serving HTTP on the outbound socket.
    ''' </summary>
    Private Const MASTERREADSIZE As Integer = 16

    ''' <summary>
    ''' Cap on simultaneous event-stream subscribers, checked in sendcontent; also passed to
    ''' CommonShared.GetInitialValue to seed both id counters.
    ''' </summary>
    Private Const MAXSSECONNECTIONS As Integer = 100
    Private Const MAXSSEDATACOUNT As Integer = 50

    ''' <summary>
    ''' Carries an outbound connection through DNS resolution, connect and the initial packet send;
    ''' once all MASTERREADSIZE bytes are sent, only its socket is passed on to the accept path.
    ''' </summary>
    Private Class CloudState

        Public id As Long
        Public port As Integer
        Public tls As Boolean
        Public socket As Socket
        Public address As IPAddress
        ''' <summary>
        ''' senddata is the initial packet, and sendcount is how many of its bytes EndSend has
        ''' confirmed so far, so partial sends resume at the right offset.
        ''' </summary>
        Public senddata As Byte()
        Public sendcount As Integer
    End Class

    Private httpport As Integer
    Private httpsport As Integer
    Private httpsocket As Socket
    Private httpssocket As Socket

    Private rootpath As String
    ''' <summary>
    ''' Fixed English names used by getdatestring, so the Date header does not depend on the current
    ''' culture.
    ''' </summary>
    Private days As String() = {"Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat"}
    Private months As String() = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
    ''' <summary>
    ''' Tried in this order when a directory is requested with a trailing slash; the first one that
    ''' exists is served.
    ''' </summary>
    Private defaultfiles As String() = {"default.htm", "index.htm", "run.ahtm"}

    Private websocketserver As NORTEVIOWebSocketServer
    Private htpreprocessor As HyperTextPreprocessor

    Private sslcertificate As X509Certificate2
    Private sslpath As String
    Private resourcemode As Boolean
    Private tlsprotocols As SslProtocols

    ''' <summary>
    ''' Incremented only while asyncrequesthandle is held; each registered request gets the new
    ''' value as its key and asyncid.
    ''' </summary>
    Private asyncrequestid As Long = CommonShared.GetInitialValue(MAXSSECONNECTIONS)
    ''' <summary>
    ''' An AutoResetEvent created signaled works as a non-reentrant lock here: WaitOne takes it and
    ''' Set releases it, so every path that waits must also Set, including early returns.
    ''' </summary>
    Private asyncrequesthandle As AutoResetEvent = New AutoResetEvent(True)
    Private asyncrequeststore As Dictionary(Of Long, HTTPState) = New Dictionary(Of Long, HTTPState)
    Private maxpostdatasize As Integer

    ''' <summary>
    ''' Counter and lock for event-stream subscribers, used the same way as the async request fields
    ''' above.
    ''' </summary>
    Private sserequestid As Long = CommonShared.GetInitialValue(MAXSSECONNECTIONS)
    Private sserequesthandle As AutoResetEvent = New AutoResetEvent(True)
    Private sserequeststore As Dictionary(Of Long, HTTPState) = New Dictionary(Of Long, HTTPState)
    Private ssetimer As Threading.Timer
    ''' <summary>
    ''' Set by Close while the SSE lock is held, so sendcontent turns away any event stream that
    ''' arrives after shutdown.
    ''' </summary>
    Private sseclosed As Boolean
    ''' <summary>
    ''' Counts timer ticks; the counter wraps at ten, and a keep-alive is sent at that point.
    ''' </summary>
    Private ssekeepalive As Integer

    ''' <summary>
    ''' Raised synchronously from preparehttpresponse on the receive thread; handlers report back
    ''' through the request, for example responsestatus, activehypertext, resourcedata or
    ''' iseventstream.
    ''' </summary>
    Public Event HandleResource(request As HTTPState)
    Public Event HandleFile(request As HTTPState)
    Public Event HandleAPI(request As HTTPState)
    Public Event HandleAuthMail(request As HTTPState)
    Public Event HandleAuthMobile(request As HTTPState)
    Public Event HandleSignMobile(request As HTTPState)
    Public Event HandleConfirmMobile(request As HTTPState)
    Public Event HandleCRM(request As HTTPState)

    ''' <summary>
    ''' Only stores settings and creates the sockets; nothing is bound until Listen runs.
    ''' </summary>
    Public Sub New(localhttpport As Integer, localhttpsport As Integer, localrootpath As String, certificate As X509Certificate2, localsslpath As String, resource As Boolean, protocols As SslProtocols, Optional postdatasize As Integer = DEFAULTPOSTDATASIZE)

        httpport = localhttpport
        httpsport = localhttpsport

        rootpath = localrootpath
        ' The request path always starts with "/" and becomes "\" before it is appended, so a
        ' trailing backslash here would double the separator.
        rootpath = rootpath.TrimEnd("\"c)

        sslcertificate = certificate
        sslpath = localsslpath
        resourcemode = resource
        tlsprotocols = protocols
        maxpostdatasize = postdatasize

        httpsocket = SocketHelper.CreateSocket(True, ProtocolType.Tcp)
        ' No HTTPS socket exists unless a port is given; listencore and Close both allow for it
        ' being Nothing.
        If localhttpsport > 0 Then httpssocket = SocketHelper.CreateSocket(True, ProtocolType.Tcp)

    End Sub

    Public Sub AttachWebSocketServer(server As NORTEVIOWebSocketServer)

        websocketserver = server

    End Sub

    Public Sub AttachPreprocessor(preprocessor As HyperTextPreprocessor)

        htpreprocessor = preprocessor

    End Sub

    ''' <summary>
    ''' Binding runs on a thread-pool thread, so this returns before the sockets are listening, and
    ''' a bind failure is not reported to the caller.
    ''' </summary>
    Public Sub Listen()

        ThreadPool.QueueUserWorkItem(AddressOf listencore)

    End Sub

    ''' <summary>
    ''' Called by an event handler during preparehttpresponse to defer the reply;
    ''' incomingdatahandler then sees asyncid &gt; 0 and leaves sending to AsyncComplete. The
    ''' completion handle starts unsignaled and is set when the response is finally sent.
    ''' </summary>
    Public Sub AsyncRegister(request As HTTPState)

        asyncrequesthandle.WaitOne()
        asyncrequestid += 1
        request.asyncid = asyncrequestid
        request.asynccompletehandle = New ManualResetEvent(False)
        asyncrequeststore.Add(asyncrequestid, request)
        asyncrequesthandle.Set()

    End Sub

    ''' <summary>
    ''' Sends only if the request is still registered, so a second call for the same request does
    ''' nothing. The completion handle is set before the send starts, and the entry is removed while
    ''' the lock is still held.
    ''' </summary>
    Public Sub AsyncComplete(request As HTTPState)

        asyncrequesthandle.WaitOne()

        If asyncrequeststore.ContainsKey(request.asyncid) Then

            request.asynccompletehandle.Set()

            sendhttpresponse(request)
            asyncrequeststore.Remove(request.asyncid)

        End If
        asyncrequesthandle.Set()

    End Sub

    ''' <summary>
    ''' Looks the request up by id, replaces its body with hypertext and fixes Content-Length in the
    ''' prepared header string through updatehypertext, then sends it the same way as the overload
    ''' above.
    ''' </summary>
    Public Sub AsyncComplete(asyncid As Long, hypertext As String)

        asyncrequesthandle.WaitOne()

        Dim request As HTTPState = Nothing

        If asyncrequeststore.TryGetValue(asyncid, request) Then

            request.asynccompletehandle.Set()

            updatehypertext(request, hypertext)
            sendhttpresponse(request)
            asyncrequeststore.Remove(request.asyncid)

        End If

        asyncrequesthandle.Set()

    End Sub

    Public Function IsSSESubscribed() As Boolean

        Dim ret As Boolean

        sserequesthandle.WaitOne()
        ret = sserequeststore.Count > 0
        sserequesthandle.Set()

        Return ret

    End Function

    ''' <summary>
    ''' Wraps the text as one event-stream event: a "data: " field ended by a blank line. It is
    ''' encoded once, and the same bytes are queued to every subscriber under the lock.
    ''' </summary>
    Public Sub SendSSEMessage(message As String)

        message = "data: " & message & vbLf & vbLf

        Dim messageblob As Byte() = Encoding.UTF8.GetBytes(message)

        sserequesthandle.WaitOne()
        For Each pair In sserequeststore
            pair.Value.ssesocketsender?.SendAsync(messageblob, messageblob.Length, MAXSSEDATACOUNT, 0, 0)
            pair.Value.ssestreamsender?.SendAsync(messageblob, messageblob.Length, MAXSSEDATACOUNT)
        Next
        sserequesthandle.Set()

    End Sub

    ''' <summary>
    ''' Ends every event-stream subscriber and stops the keep-alive timer under the SSE lock, then
    ''' closes the listening sockets so the accept loops end; other connections in progress are not
    ''' tracked here.
    ''' </summary>
    Public Sub Close()

        sserequesthandle.WaitOne()
        For Each pair In sserequeststore
            pair.Value.ssesocketsender?.Close()
            closecore(pair.Value)
        Next
        sserequeststore.Clear()
        ssetimer?.Dispose()
        sseclosed = True
        sserequesthandle.Set()

        httpsocket.Close()
        httpssocket?.Close()

    End Sub

    ''' <summary>
    ''' Opens an outbound TCP connection, sends a MASTERREADSIZE-byte packet, and then serves HTTP
    ''' or HTTPS on that socket as if it had been accepted. A literal IP skips DNS; any failure only
    ''' closes the socket.
    ''' </summary>
    Public Sub CloudConnect(name As String, port As Integer, id As Long, tls As Boolean)

        Dim state = New CloudState With {.id = id, .port = port, .tls = tls, .socket = SocketHelper.CreateSocket(True, ProtocolType.Tcp)}

        If IPAddress.TryParse(name, state.address) Then
            continueconnect(state)
            Return
        End If

        Dim failed As Boolean

        Try
            ' Resolution runs asynchronously and continues in resolvecallback; a synchronous throw
            ' means that callback will not run, so the state is cleaned up here.
            Dns.BeginGetHostEntry(name, AddressOf resolvecallback, state)
        Catch ex As Exception
            failed = True
        End Try

        If failed Then destroystate(state)

    End Sub

#Region "Initialization"

    ''' <summary>
    ''' Binds to the IPv6 wildcard first and falls back to the IPv4 wildcard if that throws. A
    ''' socket that cannot bind, listen or start accepting is closed and left alone. HTTPS starts
    ''' only when both a certificate and a socket exist.
    ''' </summary>
    Private Sub listencore(state As Object)

        ' --- HTTP ---

        Dim failed As Boolean

        Try
            httpsocket.Bind(New Net.IPEndPoint(Net.IPAddress.IPv6Any, httpport))
        Catch ex As Exception
            failed = True
        End Try

        If failed Then
            failed = False
            Try
                httpsocket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, httpport))
            Catch ex As Exception
                failed = True
            End Try
        End If

        If failed Then
            httpsocket.Close()
        Else
            Try
                httpsocket.Listen(PENDING)
                httpsocket.BeginAccept(AddressOf httpacceptcallback, httpsocket)
            Catch ex As Exception
                httpsocket.Close()
            End Try
        End If

        If sslcertificate IsNot Nothing AndAlso httpssocket IsNot Nothing Then

            ' --- HTTPS ---

            failed = False

            Try
                httpssocket.Bind(New Net.IPEndPoint(Net.IPAddress.IPv6Any, httpsport))
            Catch ex As Exception
                failed = True
            End Try

            If failed Then
                failed = False
                Try
                    httpssocket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, httpsport))
                Catch ex As Exception
                    failed = True
                End Try
            End If

            If failed Then

                httpssocket.Close()

            Else
                Try
                    httpssocket.Listen(PENDING)
                    httpssocket.BeginAccept(AddressOf httpsacceptcallback, httpssocket)
                Catch ex As Exception
                    httpssocket.Close()
                End Try
            End If

        End If

    End Sub

    ''' <summary>
    ''' Accepts are re-armed even when EndAccept throws, so one failed accept does not stop the
    ''' listener; the loop ends only when BeginAccept itself throws, as it does after Close.
    ''' </summary>
    Private Sub httpacceptcallback(ar As IAsyncResult)

        Dim temp As Socket

        Try
            temp = CType(ar.AsyncState, Socket).EndAccept(ar)
        Catch ex As Exception
            GoTo accept
        End Try

        httpacceptcallbackcore(temp)

accept:

        Try
            httpsocket.BeginAccept(AddressOf httpacceptcallback, httpsocket)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' HTTPState(False) marks the connection as unencrypted. The CONFIRMTIME one-shot wait is
    ''' registered only after the first receive has started, so a connection that fails at once is
    ''' not watched.
    ''' </summary>
    Private Sub httpacceptcallbackcore(socket As Socket)

        Dim request = New HTTPState(False) With {.socket = socket}

        Dim failed As Boolean

        Try
            socket.BeginReceive(request.receivedata, 0, HTTPState.RECEIVEDATASIZE, SocketFlags.None, AddressOf receivecallback, request)
        Catch ex As Exception
            closecore(request)
            failed = True
        End Try

        If Not failed Then ThreadPool.RegisterWaitForSingleObject(request.confirmhandle, AddressOf statetimercallback, request, CONFIRMTIME, True)

    End Sub

    ''' <summary>
    ''' Same re-arming accept loop as the HTTP one, for the HTTPS socket.
    ''' </summary>
    Private Sub httpsacceptcallback(ar As IAsyncResult)

        Dim temp As Socket

        Try
            temp = CType(ar.AsyncState, Socket).EndAccept(ar)
        Catch ex As Exception
            GoTo accept
        End Try

        httpsacceptcallbackcore(temp)

accept:

        Try
            httpssocket.BeginAccept(AddressOf httpsacceptcallback, httpssocket)
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Wraps the socket in a BaseSocketStream and an SslStream whose validation callback accepts
    ''' any remote certificate. The server side then authenticates with no client certificate
    ''' required, the configured protocols and revocation checking enabled. The timeout also covers
    ''' the handshake.
    ''' </summary>
    Private Sub httpsacceptcallbackcore(socket As Socket)

        Dim request = New HTTPState(True) With {.socket = socket, .socketstream = New BaseSocketStream(socket)}
        request.sslstream = New SslStream(request.socketstream, True, Function(sender, certificate, chain, sslpolicyerrors) True)

        Dim failed As Boolean

        Try
            request.sslstream.BeginAuthenticateAsServer(sslcertificate, False, tlsprotocols, True, AddressOf authenticatecallback, request)
        Catch ex As Exception
            closecore(request)
            failed = True
        End Try

        If Not failed Then ThreadPool.RegisterWaitForSingleObject(request.confirmhandle, AddressOf statetimercallback, request, CONFIRMTIME, True)

    End Sub

    ''' <summary>
    ''' timedout is True only if CONFIRMTIME passed before confirmhandle was set; the wait was
    ''' registered to run once.
    ''' </summary>
    Private Sub statetimercallback(state As Object, timedout As Boolean)

        If timedout Then closecore(CType(state, HTTPState))

    End Sub

    Private Sub fileclose(request As HTTPState)

        If request.filestream IsNot Nothing Then
            Try
                request.filestream.Close()
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' CompareExchange moves closecounter from 0 to 1 for the first caller only, so repeated or
    ''' concurrent closes from callbacks and the timer do nothing. ssetimercallback reads the same
    ''' counter to find closed event streams.
    ''' </summary>
    Private Sub closecore(request As HTTPState)

        If Interlocked.CompareExchange(request.closecounter, 1, 0) = 1 Then Return

        request.sslstream?.Close()

        Try
            request.socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try

        request.socket.Close()

    End Sub

    ''' <summary>
    ''' After a successful handshake the read loop starts, using the same receivedata buffer as the
    ''' plain-socket path.
    ''' </summary>
    Private Sub authenticatecallback(ar As IAsyncResult)

        Dim request = CType(ar.AsyncState, HTTPState)

        Try
            request.sslstream.EndAuthenticateAsServer(ar)
        Catch ex As Exception
            closecore(request)
            Return
        End Try

        Try
            request.sslstream.BeginRead(request.receivedata, 0, HTTPState.RECEIVEDATASIZE, AddressOf readcallback, request)
        Catch ex As Exception
            closecore(request)
        End Try

    End Sub

#End Region

#Region "Receive"

    ''' <summary>
    ''' Zero bytes means the peer has closed. After the response is prepared, reads go on so a close
    ''' is noticed, but incomingdatahandler ignores the data. Once the request has become a
    ''' websocket or a streaming socket, this loop stops re-arming.
    ''' </summary>
    Private Sub receivecallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)
        Dim bytesread As Integer

        Try
            bytesread = request.socket.EndReceive(ar)
        Catch ex As Exception
            closecore(request)
            Return
        End Try
        If bytesread > 0 Then

            If Not incomingdatahandler(request, bytesread) Then
                closecore(request)
                Return
            End If

        Else
            closecore(request)
            Return
        End If

        If request.iswebsocket OrElse request.isdlnastreamsocket Then Return

        Try
            request.socket.BeginReceive(request.receivedata, 0, HTTPState.RECEIVEDATASIZE, SocketFlags.None, AddressOf receivecallback, request)
        Catch ex As Exception
            closecore(request)
        End Try

    End Sub

    ''' <summary>
    ''' Same loop over the SslStream; here only the websocket flag stops further reads.
    ''' </summary>
    Private Sub readcallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)
        Dim bytesread As Integer

        Try
            bytesread = request.sslstream.EndRead(ar)
        Catch ex As Exception
            closecore(request)
            Return
        End Try
        If bytesread > 0 Then

            If Not incomingdatahandler(request, bytesread) Then
                closecore(request)
                Return
            End If

        Else
            closecore(request)
            Return
        End If

        If request.iswebsocket Then Return

        Try
            request.sslstream.BeginRead(request.receivedata, 0, HTTPState.RECEIVEDATASIZE, AddressOf readcallback, request)
        Catch ex As Exception
            closecore(request)
        End Try

    End Sub

    ''' <summary>
    ''' Returns False when the caller should close the connection. Every chunk goes into
    ''' receivememorystream so POST bodies can be sliced by byte offset, and into the header text
    ''' only until the header is parsed. parsehttprequest answers -1 to reject, 0 to wait for more,
    ''' 1 for a complete request, and 2 for a websocket upgrade.
    ''' </summary>
    Private Function incomingdatahandler(request As HTTPState, bytesread As Integer) As Boolean

        ' After a request is complete, extra bytes are discarded, which gives one request per
        ' connection.
        If request.receivefinished Then Return True

        request.receivememorystream.Write(request.receivedata, 0, bytesread)

        If Not request.receiveheaderparsed Then

            request.receiveheaderstring &= Encoding.ASCII.GetString(request.receivedata, 0, bytesread)
            If request.receiveheaderstring.Length > MAXHEADERSIZE Then Return False

        End If

        Dim result As Integer = parsehttprequest(request)

        If result < 0 Then Return False

        If result = 0 Then Return True

        If result = 1 Then

            request.receivefinished = True
            ' Signalling confirmhandle stops the CONFIRMTIME timeout for this connection.
            request.confirmhandle.Set()

            preparehttpresponse(request)

            ' A streaming-socket request or a deferred (async-registered) request is sent
            ' elsewhere, so nothing is written here.
            If request.isdlnastreamsocket Then Return True

            If request.asyncid > 0 Then Return True

            sendhttpresponse(request)

            Return True
        End If

        ' Result 2: the connection becomes a websocket and goes to the attached server; if there
        ' is no server, or it refuses the request, returning False closes the socket.
        request.confirmhandle.Set()

        request.iswebsocket = True

        If websocketserver Is Nothing Then Return False

        If Not websocketserver.AddRequest(request) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' First call that finds the blank line: parses the request line and headers. Later calls only
    ''' wait for the rest of a POST body. Example: for "GET / HTTP/1.1\r\nHost: a\r\n\r\n", the
    ''' blank line is at index 23, so requestpostoffset is 27, the total length.
    ''' </summary>
    Private Function parsehttprequest(request As HTTPState) As Integer

        ' Only reachable after a POST header was parsed with its body still incomplete; bytes
        ' beyond offset plus length are ignored.
        If request.receiveheaderparsed Then

            ' --- HTTP POST REQUEST ---

            If request.receivememorystream.Length < request.requestpostoffset + request.requestpostlength Then Return 0

            extractpostdata(request)

            Return 1

        End If

        Dim index As Integer = request.receiveheaderstring.IndexOf(vbCrLf & vbCrLf)
        If index = -1 Then Return 0

        request.receiveheaderparsed = True

        request.receiveheaderstring = request.receiveheaderstring.Substring(0, index)
        ' The character index is also a byte offset into receivememorystream, because the header
        ' was decoded as ASCII, one character per byte.
        request.requestpostoffset = index + 4

        Dim headers As String() = request.receiveheaderstring.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        If headers.Length = 0 Then Return -1

        ' FIRST LINE PARSING

        Dim fields As String() = headers(0).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        ' The request line needs at least three space-separated fields: method, target and a
        ' version beginning with "HTTP/".
        If UBound(fields) < 2 Then Return -1

        Select Case fields(0).ToUpperInvariant()
            Case "GET"
                request.requestmethod = HTTPMETHOD.GET
            Case "POST"
                request.requestmethod = HTTPMETHOD.POST
            Case "HEAD"
                request.requestmethod = HTTPMETHOD.HEAD
            Case Else
                Return -1
        End Select

        If Not fields(2).StartsWith("HTTP/", StringComparison.OrdinalIgnoreCase) Then Return -1

        ' The target is split at its first '?'; query pairs are parsed at once into
        ' requestqueries.
        index = fields(1).IndexOf("?"c)

        If index = -1 Then

            request.requestpath = fields(1)
            request.requestquery = ""

        Else

            request.requestpath = fields(1).Substring(0, index)
            request.requestquery = fields(1).Substring(index + 1)

            parserequestquery(request, 0)

        End If

        index = request.requestpath.IndexOf("://")
        If index > -1 Then

            index = request.requestpath.IndexOf("/"c, index + 3)
            If index = -1 Then
                request.requestpath = "/"
            Else
                request.requestpath = request.requestpath.Substring(index)
                index = request.requestpath.IndexOf(":"c)
                If index > -1 Then request.requestpath = request.requestpath.Substring(0, index)
            End If

        End If

        If Not request.requestpath.StartsWith("/") Then request.requestpath = "/" & request.requestpath

        ' OTHER HEADER PARSING

        Dim pair As String
        Dim token As String
        Dim value As String

        ' Lines without a colon or with an empty name are skipped, and the first occurrence of a
        ' name wins.
        For i As Integer = 1 To headers.Length - 1

            pair = headers(i)
            index = pair.IndexOf(":"c)
            If index = -1 Then Continue For

            token = pair.Substring(0, index).Trim()
            value = pair.Substring(index + 1).Trim()

            If token = "" OrElse request.requestheaderdictionary.ContainsKey(token) Then Continue For
            request.requestheaderdictionary.Add(token, value)

        Next

        ' A Host header is required. Its value is split at the first ':', so "site:8080" gives
        ' host "site" and port "8080"; with no colon the port is empty.
        If request.requestheaderdictionary.ContainsKey("Host") Then

            request.requesthost = request.requestheaderdictionary("Host")
            request.requestport = ""

            index = request.requesthost.IndexOf(":"c)

            If index > -1 Then
                request.requestport = request.requesthost.Substring(index + 1)
                request.requesthost = request.requesthost.Substring(0, index)
            End If

        Else
            Return -1
        End If

        request.requestheaderdictionary.TryGetValue("User-Agent", request.requestuseragent)

        ' Only "bytes=" ranges are read, and the numbers are just stored here. "bytes=100-200"
        ' gives start 100, end 200, and "bytes=100-" gives start 100, end 0.
        token = ""
        request.requestrangestart = 0L
        request.requestrangeend = 0L

        If request.requestheaderdictionary.TryGetValue("Range", token) Then
            If token.StartsWith("bytes=", StringComparison.OrdinalIgnoreCase) Then

                token = token.Substring(6)

                Dim range As String() = token.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim longtemp As Long

                If range.Length > 0 AndAlso Long.TryParse(range(0), longtemp) Then request.requestrangestart = longtemp
                If UBound(range) > 0 Then If Long.TryParse(range(1), longtemp) Then request.requestrangeend = longtemp

            End If
        End If

        ' Any request that passes the websocket checks returns 2. Otherwise GET and HEAD are
        ' complete once the header is parsed.
        If Not iswebsocketprotocol(request) Then

            Select Case request.requestmethod

                Case HTTPMETHOD.GET, HTTPMETHOD.HEAD

                    Return 1

                Case HTTPMETHOD.POST

                    ' A POST must send a Content-Length between 1 and maxpostdatasize. With the
                    ' default, 10240 is accepted while 0 and 10241 are rejected, and the
                    ' connection is closed.
                    value = ""
                    request.requestheaderdictionary.TryGetValue("Content-Length", value)
                    If value = "" Then Return -1

                    Dim temp As Integer
                    If Not Integer.TryParse(value, temp) Then Return -1
                    If temp < 1 OrElse temp > maxpostdatasize Then Return -1

                    request.requestpostlength = temp

                    If request.receivememorystream.Length < request.requestpostoffset + request.requestpostlength Then Return 0

                    extractpostdata(request)

                    Return 1

                Case Else

                    Return -1

            End Select

        End If

        Return 2

    End Function

    ''' <summary>
    ''' Requires an Origin header, an Upgrade list with a "websocket" token and a Connection list
    ''' with an "Upgrade" token (both matched without case), a Base64 key that decodes to at least
    ''' 16 bytes, and a Sec-WebSocket-Version header of any value. websocketorigin is stored even if
    ''' a later check fails.
    ''' </summary>
    Private Function iswebsocketprotocol(request As HTTPState) As Boolean

        If request.requestheaderdictionary.ContainsKey("Origin") Then
            request.websocketorigin = request.requestheaderdictionary("Origin")
        Else
            Return False
        End If

        Dim field As String = Nothing

        If Not request.requestheaderdictionary.TryGetValue("Upgrade", field) Then Return False

        Dim fields As String() = field.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        Dim valid As Boolean = False

        For i As Integer = 0 To fields.Length - 1
            If String.Compare(fields(i).Trim(), "websocket", True) = 0 Then
                valid = True
                Exit For
            End If
        Next

        If Not valid Then Return False

        If Not request.requestheaderdictionary.TryGetValue("Connection", field) Then Return False

        fields = field.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        valid = False

        For i As Integer = 0 To fields.Length - 1
            If String.Compare(fields(i).Trim(), "Upgrade", True) = 0 Then
                valid = True
                Exit For
            End If
        Next

        If Not valid Then Return False

        If Not request.requestheaderdictionary.TryGetValue("Sec-WebSocket-Key", field) Then Return False

        Dim decodeddata As Byte()

        Try
            decodeddata = Convert.FromBase64String(field)
        Catch ex As Exception
            Return False
        End Try

        If decodeddata.Length < MASTERREADSIZE Then Return False

        request.websocketkey = field

        If Not request.requestheaderdictionary.TryGetValue("Sec-WebSocket-Version", field) Then Return False

        Return True

    End Function

    ''' <summary>
    ''' source 0 reads the URL query and source 1 reads the POST body text; the dictionary is
    ''' cleared first, so parsing a body replaces the URL pairs. Values are trimmed but not
    ''' URL-decoded. "a=1&amp;b=&amp;a=2" gives a=1 and b="", and pieces without '=' are dropped.
    ''' </summary>
    Private Sub parserequestquery(request As HTTPState, source As Integer)

        request.requestqueries.Clear()

        Dim querystrings As String()

        Select Case source

            Case 0
                querystrings = request.requestquery.Split("&"c)
            Case 1
                querystrings = request.requestpostdatatext.Split("&"c)
            Case Else
                Return

        End Select

        For i As Integer = 0 To querystrings.Length - 1
            Dim index As Integer = querystrings(i).IndexOf("="c)
            If index = -1 Then Continue For

            Dim token As String = querystrings(i).Substring(0, index).Trim()
            Dim value As String = querystrings(i).Substring(index + 1).Trim()

            If token = "" OrElse request.requestqueries.ContainsKey(token) Then Continue For
            request.requestqueries.Add(token, value)
        Next

    End Sub

#End Region

#Region "Response"

    ''' <summary>
    ''' Maps the request to a status and headers and builds responsestring without its ending blank
    ''' line, so sendhttpresponse can still append extra headers. responseresource is the root path
    ''' plus the request path with "/" turned into "\".
    ''' </summary>
    Private Sub preparehttpresponse(request As HTTPState)

        request.responseresource = rootpath & request.requestpath.Replace("/"c, "\"c)
        request.responseclose = "Connection: Close" & vbCrLf

        ' Substitutes a different installer name. 19 and 28 are the lengths of
        ' "\observer_setup.msi" and "\camserver_service_setup.msi", so only the file name is cut
        ' off before the new one is appended.
        If request.responseresource.EndsWith("\observer_setup.msi") Then
            request.responseresource = request.responseresource.Substring(0, request.responseresource.Length - 19) & "\observer_setup_64.msi"
        End If

        If request.responseresource.EndsWith("\camserver_service_setup.msi") Then
            request.responseresource = request.responseresource.Substring(0, request.responseresource.Length - 28) & "\camserver_service_setup_64.msi"
        End If

        ' Checked after mapping and before any handler or file lookup, so a path with ".." gets
        ' forbidden in both modes.
        If request.responseresource.Contains("..") Then

            request.responsestatus = HTTPSTATUS.FORBIDDEN

        ElseIf resourcemode Then

            RaiseEvent HandleResource(request)

            If request.isdlnastreamsocket Then Return

            If request.resourcesize > 0 Then

                request.responsecontenttype = infercontenttype(request)
                request.responsecontentlength = "Content-Length: " & Converter.ToString(request.resourcesize) & vbCrLf
                request.responsestatus = HTTPSTATUS.OK

            Else

                request.responsestatus = HTTPSTATUS.NOTFOUND

            End If

        Else

            ' API requests: GET goes straight to the handler, while POST first turns the body into
            ' requestqueries. An OK result is sent as JSON, except an event stream, which has no
            ' length and no Connection: Close so sendcontent can keep it open.
            If request.requestpath.StartsWith("/api-base/", StringComparison.OrdinalIgnoreCase) Then

                Select Case request.requestmethod

                    Case HTTPMETHOD.GET

                        RaiseEvent HandleAPI(request)

                    Case HTTPMETHOD.POST

                        parserequestquery(request, 1)
                        RaiseEvent HandleAPI(request)

                    Case Else

                        request.responsestatus = HTTPSTATUS.METHODNOTALLOWED
                End Select

                If request.responsestatus = HTTPSTATUS.OK Then

                    request.activepage = True

                    If Not request.iseventstream Then

                        request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                        request.responsecontenttype = "Content-Type: application/json; charset=utf-8" & vbCrLf
                        request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf

                    Else

                        request.activedata = New Byte() {}
                        request.responseclose = ""

                        request.responsecontenttype = "Content-Type: text/event-stream" & vbCrLf
                    End If
                End If

            ElseIf request.requestpath.StartsWith("/authmail", StringComparison.OrdinalIgnoreCase) Then

                Select Case request.requestmethod

                    Case HTTPMETHOD.GET

                        RaiseEvent HandleAuthMail(request)

                    Case Else

                        request.responsestatus = HTTPSTATUS.METHODNOTALLOWED
                End Select
                If request.responsestatus = HTTPSTATUS.OK Then

                    request.activepage = True
                    request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                    request.responsecontenttype = "Content-Type: text/plain; charset=utf-8" & vbCrLf
                    request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf
                End If

            ElseIf request.requestpath.StartsWith("/authmobile", StringComparison.OrdinalIgnoreCase) Then

                ' These mobile endpoints accept only POST over TLS; anything else gets method not
                ' allowed before the handler runs.
                If Not request.isencrypted OrElse request.requestmethod <> HTTPMETHOD.POST Then

                    request.responsestatus = HTTPSTATUS.METHODNOTALLOWED
                Else
                    parserequestquery(request, 1)
                    RaiseEvent HandleAuthMobile(request)
                End If
                If request.responsestatus = HTTPSTATUS.OK Then

                    request.activepage = True
                    request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                    request.responsecontenttype = "Content-Type: text/plain; charset=utf-8" & vbCrLf
                    request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf
                End If

            ElseIf request.requestpath.StartsWith("/signmobile", StringComparison.OrdinalIgnoreCase) Then

                If Not request.isencrypted OrElse request.requestmethod <> HTTPMETHOD.POST Then

                    request.responsestatus = HTTPSTATUS.METHODNOTALLOWED
                Else
                    parserequestquery(request, 1)
                    RaiseEvent HandleSignMobile(request)
                End If
                If request.responsestatus = HTTPSTATUS.OK Then

                    request.activepage = True
                    request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                    request.responsecontenttype = "Content-Type: text/plain; charset=utf-8" & vbCrLf
                    request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf
                End If

            ElseIf request.requestpath.StartsWith("/confirmmobile", StringComparison.OrdinalIgnoreCase) Then

                If Not request.isencrypted OrElse request.requestmethod <> HTTPMETHOD.POST Then

                    request.responsestatus = HTTPSTATUS.METHODNOTALLOWED
                Else
                    parserequestquery(request, 1)
                    RaiseEvent HandleConfirmMobile(request)
                End If
                If request.responsestatus = HTTPSTATUS.OK Then

                    request.activepage = True
                    request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                    request.responsecontenttype = "Content-Type: text/plain; charset=utf-8" & vbCrLf
                    request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf
                End If

            ElseIf request.requestpath.StartsWith("/crm/", StringComparison.OrdinalIgnoreCase) Then

                RaiseEvent HandleCRM(request)
                If request.responsestatus = HTTPSTATUS.OK Then

                    request.activepage = True
                    request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                    request.responsecontenttype = "Content-Type: text/plain; charset=utf-8" & vbCrLf
                    request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf
                End If

            ElseIf Not File.Exists(request.responseresource) OrElse request.responseresource.EndsWith(".") Then

                request.responsestatus = HTTPSTATUS.NOTFOUND

                If Directory.Exists(request.responseresource) AndAlso request.responseresource.EndsWith("\") Then
                    For i As Integer = 0 To defaultfiles.Length - 1
                        If File.Exists(request.responseresource & defaultfiles(i)) Then
                            request.responseresource &= defaultfiles(i)
                            request.responsestatus = HTTPSTATUS.EMPTY
                            Exit For
                        End If
                    Next
                End If

            End If
        End If

        ' EMPTY means a file should be served; any branch above that leaves the status EMPTY ends
        ' up here.
        If request.responsestatus = HTTPSTATUS.EMPTY Then

            If Not request.isencrypted AndAlso sslpath <> "" AndAlso request.requestpath.StartsWith(sslpath, StringComparison.OrdinalIgnoreCase) Then

                request.responsestatus = HTTPSTATUS.FOUND
                request.responselocation = "Location: https://" & request.requesthost & If(httpsport = 443, "", ":" & Converter.ToString(httpsport)) & request.requestpath & If(request.requestquery = "", "", "?" & request.requestquery) & vbCrLf
            Else

                Dim sizefailed As Boolean
                Dim filesize As Long

                Try
                    filesize = FileLen(request.responseresource)
                Catch ex As Exception
                    sizefailed = True
                End Try
                ' A zero-length file counts as a failure, like a size lookup that throws; both
                ' leave INTERNALERROR.
                If filesize = 0 Then sizefailed = True

                request.responsestatus = HTTPSTATUS.INTERNALERROR

                If Not sizefailed Then

                    ' Only .ahtm files are size-limited, because they are read whole into memory;
                    ' a larger one keeps INTERNALERROR.
                    If Not request.responseresource.EndsWith(".ahtm", StringComparison.OrdinalIgnoreCase) OrElse filesize <= 1024000 Then

                        Dim contenttype As String
                        Dim filefailed As Boolean

                        Try
                            request.filestream = New FileStream(request.responseresource, FileMode.Open, FileAccess.Read, FileShare.Read)
                        Catch ex As Exception
                            filefailed = True
                        End Try

                        If Not filefailed Then

                            ' infercontenttype sets activepage for .ahtm, so it must run before
                            ' the activepage test below.
                            contenttype = infercontenttype(request)
                            request.filesize = filesize

                            ' Active pages are read in full, decoded as UTF-8 and rewritten by the
                            ' attached preprocessor. Content-Length is then taken from the
                            ' re-encoded result, since processing can change the size. The file is
                            ' closed right away.
                            If request.activepage Then

                                Dim filesizei As Integer = CType(filesize, Integer)
                                request.filedata = New Byte(filesizei - 1) {}
                                Try
                                    request.filestream.Read(request.filedata, 0, filesizei)
                                Catch ex As Exception
                                    filefailed = True
                                End Try

                                If Not filefailed Then

                                    request.activehypertext = Encoding.UTF8.GetString(request.filedata)
                                    htpreprocessor.Process(request)

                                    request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

                                    request.responsecontenttype = contenttype
                                    request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length) & vbCrLf

                                    request.responsestatus = HTTPSTATUS.OK
                                End If

                                fileclose(request)

                            Else

                                request.responsecontenttype = contenttype
                                request.responsecontentlength = "Content-Length: " & Converter.ToString(filesize) & vbCrLf

                                request.responsestatus = HTTPSTATUS.OK

                                RaiseEvent HandleFile(request)

                            End If

                        End If
                    End If
                End If
            End If
        End If

        ' Each optional piece is either empty or a complete line ending in CRLF, so joining them
        ' yields valid header lines in any combination.
        request.responsestring = "HTTP/1.1 " & HTTPHelper.GetResponseForStatus(request.responsestatus) & vbCrLf &
            "Server: NORTEVIO" & vbCrLf &
            "Date: " & getdatestring() & vbCrLf &
            "Cache-Control: no-cache" & vbCrLf &
            request.responseclose &
            request.responselocation &
            request.responsecontenttype &
            request.responsecontentlength &
            request.responsecontentdisposition

    End Sub

    ''' <summary>
    ''' resourceforcetype, if set, replaces the file extension and is used as given. Otherwise the
    ''' text after the last '.' is lower-cased, so "report.PDF" gives application/pdf; no dot, or an
    ''' unknown extension, gives application/octet-stream.
    ''' </summary>
    Private Function infercontenttype(request As HTTPState) As String

        Dim contenttype As String = "Content-Type: "
        Dim extension As String

        If request.resourceforcetype = "" Then
            Dim index As Integer = request.responseresource.LastIndexOf("."c)
            If index = -1 Then
                contenttype &= "application/octet-stream" & vbCrLf
                Return contenttype
            End If
            extension = request.responseresource.Substring(index + 1).ToLowerInvariant()
        Else
            extension = request.resourceforcetype
        End If

        Select Case extension
            Case "ahtm"
                request.activepage = True
                contenttype &= "text/html; charset=utf-8"
            Case "htm", "html"
                contenttype &= "text/html; charset=utf-8"
            Case "css"
                contenttype &= "text/css; charset=utf-8"
            Case "txt"
                contenttype &= "text/plain; charset=utf-8"
            Case "jpg", "jpeg"
                contenttype &= "image/jpeg"
            Case "gif"
                contenttype &= "image/gif"
            Case "png"
                contenttype &= "image/png"
            Case "ico"
                contenttype &= "image/vnd.microsoft.icon"
            Case "js"
                contenttype &= "application/javascript"
            Case "pdf"
                contenttype &= "application/pdf"
            Case "iso"
                contenttype &= "application/x-iso9660-image"
            Case "zip"
                contenttype &= "application/x-zip-compressed"
            Case "msi", "exe"
                contenttype &= "application/octet-stream"
            Case "xml"
                contenttype &= "text/xml; charset=utf-8"
            Case "mp4"
                contenttype &= "video/mp4"
            Case Else
                contenttype &= "application/octet-stream"
        End Select

        contenttype &= vbCrLf

        Return contenttype

    End Function

    ''' <summary>
    ''' Builds an HTTP date in UTC, such as "Sun, 5 Jan ...": the day of the month is not
    ''' zero-padded, but hours, minutes and seconds are padded to two digits.
    ''' </summary>
    Private Function getdatestring() As String

        Dim datetime As Date = Date.UtcNow

        Return days(CType(datetime.DayOfWeek, Integer)) & ", " & Converter.ToString(datetime.Day) & " " & months(datetime.Month - 1) & " " & Converter.ToString(datetime.Year) & " " & Converter.ToString(datetime.Hour).PadLeft(2, "0"c) & ":" & Converter.ToString(datetime.Minute).PadLeft(2, "0"c) & ":" & Converter.ToString(datetime.Second).PadLeft(2, "0"c) & " GMT"

    End Function

    ''' <summary>
    ''' Appends any extra headers and the blank line, encodes the header as ASCII and starts writing
    ''' it. Plain sockets may send partially and continue in responsesendcallback, while TLS writes
    ''' go through the SslStream. On failure only a static file's stream is closed.
    ''' </summary>
    Private Sub sendhttpresponse(request As HTTPState)

        If request.responseextraheaders IsNot Nothing Then
            For Each pair In request.responseextraheaders
                request.responsestring &= pair.Key & ": " & pair.Value & vbCrLf
            Next
        End If

        request.responsestring &= vbCrLf
        request.responsedata = Encoding.ASCII.GetBytes(request.responsestring)

        If Not request.isencrypted Then

            Try
                request.socket.BeginSend(request.responsedata, 0, request.responsedata.Length, SocketFlags.None, AddressOf responsesendcallback, request)
            Catch ex As Exception
                If Not request.activepage Then fileclose(request)
            End Try

        Else

            Try
                request.sslstream.BeginWrite(request.responsedata, 0, request.responsedata.Length, AddressOf responsewritecallback, request)
            Catch ex As Exception
                If Not request.activepage Then fileclose(request)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Resends the unsent tail until the whole header is out, then moves on to the body.
    ''' </summary>
    Private Sub responsesendcallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)

        Try
            request.responsedatasent += request.socket.EndSend(ar)
        Catch ex As Exception
            If Not request.activepage Then fileclose(request)
            Return
        End Try

        If request.responsedatasent < request.responsedata.Length Then

            Try
                request.socket.BeginSend(request.responsedata, request.responsedatasent, request.responsedata.Length - request.responsedatasent, SocketFlags.None, AddressOf responsesendcallback, request)
            Catch ex As Exception
                If Not request.activepage Then fileclose(request)
            End Try

        Else
            sendcontent(request)
        End If

    End Sub

    Private Sub responsewritecallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)

        Try
            request.sslstream.EndWrite(ar)
        Catch ex As Exception
            If Not request.activepage Then fileclose(request)
            Return
        End Try

        ' A completed SslStream write has taken the whole buffer, so the header counts as fully
        ' sent.
        request.responsedatasent = request.responsedata.Length

        sendcontent(request)

    End Sub

    ''' <summary>
    ''' Errors, redirects and HEAD requests close as soon as the header is sent. Static files go out
    ''' in chunks of at most FILEBUFFERSIZE, active and resource bodies in one write, and event
    ''' streams stay open as subscribers.
    ''' </summary>
    Private Sub sendcontent(request As HTTPState)

        If request.responsestatus <> HTTPSTATUS.OK OrElse request.requestmethod = HTTPMETHOD.HEAD Then
            closecore(request)
            Return
        End If

        If Not resourcemode Then

            If Not request.activepage Then

                Dim left As Long = request.filesize

                If left <= HTTPState.FILEBUFFERSIZE Then
                    request.filedatasize = CType(left, Integer)
                Else
                    request.filedatasize = HTTPState.FILEBUFFERSIZE
                End If
                ' Allocated at the size of the first chunk; later chunks are never larger, so
                ' filecontentcallback reuses this buffer.
                request.filedata = New Byte(request.filedatasize - 1) {}
                Try
                    request.filestream.Read(request.filedata, 0, request.filedatasize)
                Catch ex As Exception
                    fileclose(request)
                    closecore(request)
                    Return
                End Try

                If Not request.isencrypted Then

                    Try
                        request.socket.BeginSend(request.filedata, 0, request.filedatasize, SocketFlags.None, AddressOf filecontentcallback, request)
                    Catch ex As Exception
                        fileclose(request)
                    End Try

                Else

                    Try
                        request.sslstream.BeginWrite(request.filedata, 0, request.filedatasize, AddressOf filecontentcallback, request)
                    Catch ex As Exception
                        fileclose(request)
                    End Try
                End If

            Else

                ' Registers the connection as an event-stream subscriber under the SSE lock. It is
                ' refused once MAXSSECONNECTIONS are open or after Close. The 6000 ms pruning
                ' timer is created with the first subscriber, and a "sse-started" event is queued
                ' at once.
                If request.iseventstream Then

                    ' --- SERVER SENT EVENTS ---

                    sserequesthandle.WaitOne()

                    If sserequeststore.Count = MAXSSECONNECTIONS OrElse sseclosed Then
                        sserequesthandle.Set()
                        closecore(request)
                        Return
                    End If

                    If ssetimer Is Nothing Then ssetimer = New Threading.Timer(AddressOf ssetimercallback, Nothing, 6000, 6000)

                    sserequestid += 1
                    request.sseid = sserequestid

                    If Not request.isencrypted Then
                        request.ssesocketsender = New BaseSocketSender(request.socket, SocketType.Stream)
                    Else
                        request.ssestreamsender = New BaseStreamSender(request.sslstream)
                    End If
                    sserequeststore.Add(sserequestid, request)

                    Dim message As String = "data: sse-started" & vbLf & vbLf
                    Dim messageblob As Byte() = Encoding.UTF8.GetBytes(message)

                    request.ssesocketsender?.SendAsync(messageblob, messageblob.Length, MAXSSEDATACOUNT, 0, 0)
                    request.ssestreamsender?.SendAsync(messageblob, messageblob.Length, MAXSSEDATACOUNT)

                    sserequesthandle.Set()

                    Return
                End If

                ' An OK active response with an empty body has nothing left to send, so the
                ' connection is closed.
                If request.activedata.Length = 0 Then
                    closecore(request)
                    Return
                End If

                If Not request.isencrypted Then

                    Try
                        request.socket.BeginSend(request.activedata, 0, request.activedata.Length, SocketFlags.None, AddressOf activecontentcallback, request)
                    Catch ex As Exception
                    End Try

                Else

                    Try
                        request.sslstream.BeginWrite(request.activedata, 0, request.activedata.Length, AddressOf activecontentcallback, request)
                    Catch ex As Exception
                    End Try
                End If

            End If

        Else

            ' Resource mode sends the handler's resourcedata in one write; resourcecontentcallback
            ' closes once it is all sent.
            If Not request.isencrypted Then

                Try
                    request.socket.BeginSend(request.resourcedata, 0, request.resourcedata.Length, SocketFlags.None, AddressOf resourcecontentcallback, request)
                Catch ex As Exception
                End Try

            Else

                Try
                    request.sslstream.BeginWrite(request.resourcedata, 0, request.resourcedata.Length, AddressOf resourcecontentcallback, request)
                Catch ex As Exception
                End Try

            End If
        End If

    End Sub

    ''' <summary>
    ''' Continues a partly sent plain-socket chunk. TLS writes set filedatasent to the chunk size,
    ''' so they never take the resend path. After each full chunk, fileoffset advances and the next
    ''' chunk is read, until fileoffset reaches filesize; then the file and the connection are
    ''' closed.
    ''' </summary>
    Private Sub filecontentcallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)

        If Not request.isencrypted Then

            Try
                request.filedatasent += request.socket.EndSend(ar)
            Catch ex As Exception
                fileclose(request)
                Return
            End Try

        Else

            Try
                request.sslstream.EndWrite(ar)
            Catch ex As Exception
                fileclose(request)
                Return
            End Try

            request.filedatasent = request.filedatasize
        End If

        If request.filedatasent < request.filedatasize Then

            Try
                request.socket.BeginSend(request.filedata, request.filedatasent, request.filedatasize - request.filedatasent, SocketFlags.None, AddressOf filecontentcallback, request)
            Catch ex As Exception
                fileclose(request)
            End Try

        Else

            request.fileoffset += request.filedatasize

            If request.fileoffset < request.filesize Then

                ' With a file of 2.5 buffers, the chunks are one full buffer, another full buffer,
                ' then half a buffer.
                Dim left As Long = request.filesize - request.fileoffset

                If left <= HTTPState.FILEBUFFERSIZE Then
                    request.filedatasize = CType(left, Integer)
                Else
                    request.filedatasize = HTTPState.FILEBUFFERSIZE
                End If
                Try
                    request.filestream.Read(request.filedata, 0, request.filedatasize)
                Catch ex As Exception
                    fileclose(request)
                    closecore(request)
                    Return
                End Try
                request.filedatasent = 0

                If Not request.isencrypted Then

                    Try
                        request.socket.BeginSend(request.filedata, 0, request.filedatasize, SocketFlags.None, AddressOf filecontentcallback, request)
                    Catch ex As Exception
                        fileclose(request)
                    End Try

                Else

                    Try
                        request.sslstream.BeginWrite(request.filedata, 0, request.filedatasize, AddressOf filecontentcallback, request)
                    Catch ex As Exception
                        fileclose(request)
                    End Try

                End If

            Else

                fileclose(request)
                closecore(request)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Finishes the active body, resuming partial plain-socket sends, and closes the connection
    ''' once every byte has been written.
    ''' </summary>
    Private Sub activecontentcallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)

        If Not request.isencrypted Then

            Try
                request.activedatasent += request.socket.EndSend(ar)
            Catch ex As Exception
                Return
            End Try

        Else

            Try
                request.sslstream.EndWrite(ar)
            Catch ex As Exception
                Return
            End Try

            request.activedatasent = request.activedata.Length
        End If

        If request.activedatasent < request.activedata.Length Then

            Try
                request.socket.BeginSend(request.activedata, request.activedatasent, request.activedata.Length - request.activedatasent, SocketFlags.None, AddressOf activecontentcallback, request)
            Catch ex As Exception
                Return
            End Try

        Else
            closecore(request)
        End If

    End Sub

    ''' <summary>
    ''' Same completion loop as activecontentcallback, for resourcedata.
    ''' </summary>
    Private Sub resourcecontentcallback(ar As IAsyncResult)

        Dim request As HTTPState = CType(ar.AsyncState, HTTPState)

        If Not request.isencrypted Then

            Try
                request.resourcedatasent += request.socket.EndSend(ar)
            Catch ex As Exception
                Return
            End Try

        Else

            Try
                request.sslstream.EndWrite(ar)
            Catch ex As Exception
                Return
            End Try

            request.resourcedatasent = request.resourcedata.Length
        End If

        If request.resourcedatasent < request.resourcedata.Length Then

            Try
                request.socket.BeginSend(request.resourcedata, request.resourcedatasent, request.resourcedata.Length - request.resourcedatasent, SocketFlags.None, AddressOf resourcecontentcallback, request)
            Catch ex As Exception
                Return

            End Try

        Else
            closecore(request)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Copies exactly requestpostlength bytes from requestpostoffset out of everything received;
    ''' anything after them is ignored. The UTF-8 text is what parserequestquery reads as source 1.
    ''' </summary>
    Private Sub extractpostdata(request As HTTPState)

        request.requestpostdata = New Byte(request.requestpostlength - 1) {}
        request.receivememorystream.Position = request.requestpostoffset
        request.receivememorystream.Read(request.requestpostdata, 0, request.requestpostlength)
        request.requestpostdatatext = Encoding.UTF8.GetString(request.requestpostdata)

    End Sub

    Private Sub destroystate(state As CloudState)

        If state.socket IsNot Nothing Then

            Try
                state.socket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try

            state.socket.Close()
        End If

    End Sub

    ''' <summary>
    ''' A failed lookup, or one with no addresses, closes the socket. Otherwise one address is
    ''' chosen and the connect continues.
    ''' </summary>
    Private Sub resolvecallback(ar As IAsyncResult)

        Dim state = CType(ar.AsyncState, CloudState)
        Dim entry As IPHostEntry = Nothing
        Dim failed As Boolean

        Try
            entry = Dns.EndGetHostEntry(ar)
        Catch ex As Exception
            failed = True
        End Try

        If Not failed Then
            If entry.AddressList Is Nothing OrElse entry.AddressList.Length = 0 Then failed = True
        End If

        If failed Then
            destroystate(state)
            Return
        End If

        state.address = selectipaddress(entry.AddressList)
        continueconnect(state)

    End Sub

    ''' <summary>
    ''' Returns the first IPv6 address if there is one, otherwise the first entry; resolvecallback
    ''' has already rejected empty lists.
    ''' </summary>
    Private Function selectipaddress(list As IPAddress()) As IPAddress

        For i As Integer = 0 To list.Length - 1
            If list(i).AddressFamily = AddressFamily.InterNetworkV6 Then Return list(i)
        Next

        Return list(0)

    End Function

    ''' <summary>
    ''' An IPv4 address is mapped to IPv6 when the socket's family is IPv6, so the endpoint matches
    ''' the socket. A failure to set the Debug option is ignored.
    ''' </summary>
    Private Sub continueconnect(state As CloudState)

        If state.socket.AddressFamily = AddressFamily.InterNetworkV6 AndAlso state.address.AddressFamily = AddressFamily.InterNetwork Then
            state.address = SocketHelper.MapToIPv6(state.address)
        End If

        Try
            state.socket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, 1)
        Catch ex As Exception
        End Try

        Dim failed As Boolean

        Try
            state.socket.BeginConnect(New IPEndPoint(state.address, state.port), AddressOf connectcallback, state)
        Catch ex As Exception
            failed = True
        End Try

        If failed Then destroystate(state)

    End Sub

    ''' <summary>
    ''' Builds the MASTERREADSIZE-byte packet: byte 0 is 2, bytes 8 to 15 hold id in BitConverter's
    ''' byte order, and the rest are zero.
    ''' </summary>
    Private Sub connectcallback(ar As IAsyncResult)

        Dim state As CloudState = CType(ar.AsyncState, CloudState)
        Dim failed As Boolean

        Try
            state.socket.EndConnect(ar)
        Catch ex As Exception
            failed = True
        End Try

        If failed Then
            destroystate(state)
            Return
        End If

        Dim data = New Byte(MASTERREADSIZE - 1) {}
        data(0) = 2

        Buffer.BlockCopy(BitConverter.GetBytes(state.id), 0, data, 8, 8)

        state.senddata = data

        Try
            state.socket.BeginSend(data, 0, MASTERREADSIZE, SocketFlags.None, AddressOf cloudsendcallback, state)
        Catch ex As Exception
            destroystate(state)
        End Try

    End Sub

    ''' <summary>
    ''' Resends until all MASTERREADSIZE bytes are confirmed. The socket then goes through the same
    ''' setup as an accepted one, so this side waits for the remote end to send an HTTP request or a
    ''' TLS handshake.
    ''' </summary>
    Private Sub cloudsendcallback(ar As IAsyncResult)

        Dim state As CloudState = CType(ar.AsyncState, CloudState)

        Try
            state.sendcount += state.socket.EndSend(ar)
        Catch ex As Exception
            destroystate(state)
            Return
        End Try

        If state.sendcount < MASTERREADSIZE Then

            Try
                state.socket.BeginSend(state.senddata, state.sendcount, MASTERREADSIZE - state.sendcount, SocketFlags.None, AddressOf cloudsendcallback, state)
            Catch ex As Exception
                destroystate(state)
            End Try

        Else

            If Not state.tls Then
                httpacceptcallbackcore(state.socket)
            Else
                httpsacceptcallbackcore(state.socket)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Swaps in the new body and rewrites the Content-Length line in place. The new text has no
    ''' CRLF because the old CRLF is kept from index2: "Content-Length: 5\r\n" with a 12-byte body
    ''' becomes "Content-Length: 12\r\n". A header string without Content-Length is left as it is.
    ''' </summary>
    Private Sub updatehypertext(request As HTTPState, hypertext As String)

        request.activehypertext = hypertext
        request.activedata = Encoding.UTF8.GetBytes(request.activehypertext)

        request.responsecontentlength = "Content-Length: " & Converter.ToString(request.activedata.Length)

        Dim index As Integer = request.responsestring.IndexOf("Content-Length: ")
        If index = -1 Then Return

        Dim index2 As Integer = request.responsestring.IndexOf(vbCrLf, index)
        If index2 = -1 Then Return

        request.responsestring = request.responsestring.Substring(0, index) & request.responsecontentlength & request.responsestring.Substring(index2)

    End Sub

    ''' <summary>
    ''' Runs every 6000 ms. It drops subscribers whose closecounter shows closecore has run, and
    ''' every tenth tick, about once a minute, sends a keep-alive to the rest.
    ''' </summary>
    Private Sub ssetimercallback(state As Object)

        Dim deadconnections As List(Of Long) = New List(Of Long)
        Dim keepalive As Boolean

        sserequesthandle.WaitOne()

        For Each node In sserequeststore

            If node.Value.closecounter <> 1 Then Continue For

            node.Value.ssesocketsender?.Close()
            deadconnections.Add(node.Key)

        Next

        ' Keys are collected first and removed afterwards, because a Dictionary cannot be changed
        ' while it is being enumerated.
        deadconnections.ForEach(Sub(id) sserequeststore.Remove(id))

        ssekeepalive += 1
        If ssekeepalive = 10 Then

            ssekeepalive = 0
            keepalive = True

        End If

        sserequesthandle.Set()

        ' Sent after the lock is released, because SendSSEMessage takes the same non-reentrant
        ' lock and would block if called while it was held.
        If keepalive Then SendSSEMessage("sse-keep-alive")

    End Sub

End Class
