' Runs a minimal HTTP/1.1 server that trades a user and key for a token and maps
' /version/account/container/object paths onto directories under swiftpath. Listen binds and
' starts accepting; each connection becomes a SwiftRequest kept in a shared map, and
' receivecallback feeds its bytes to incomingdatahandler, a state machine over header, POST body,
' chunk-size line and chunk data. parsehttprequest and processswiftrequest fill in the request's
' response fields, which preparehttpresponse and sendhttpresponse turn into bytes on the socket.
' Metadata values are stored as empty files named after the value, and chunked .mp4 uploads stream
' to disk and raise UploadMedia when they finish. The map is guarded by an AutoResetEvent used as
' a lock, and a timer shuts down idle connections. SetTimer must be called before Listen, because
' the accept path and the timer both read globaltimer.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports solrenor
Imports quavetra
Imports dalbemex
Imports System.Security.Cryptography

Public Class SwiftServer
    ''' <summary>
    ''' Raised while handling a PUT of a user object. deviceid comes from the Userid header, uid
    ''' receives the container name, and a handler that leaves result below zero makes the request
    ''' fail with 400.
    ''' </summary>
    Public Event CreateDevice(deviceid As Short, name As String, uid As String, ByRef result As Integer)
    ''' <summary>
    ''' Raised after the zero-length final chunk of an .mp4 upload, once the "complete" marker file
    ''' has been written in that container.
    ''' </summary>
    Public Event UploadMedia(maincontainer As String, subcontainer As String)
    ''' <summary>
    ''' Backlog passed to Socket.Listen.
    ''' </summary>
    Private Const PENDING As Integer = 2048
    ''' <summary>
    ''' Idle limit compared against differences of globaltimer relative timestamps by
    ''' closetimercallback.
    ''' </summary>
    Private Const MAXINACTIVITYTIME As Long = 20 * 60000000
    ''' <summary>
    ''' Limit on the accumulated header text in characters (20480); it is checked after each
    ''' completed read, so the text can exceed it by at most one read before the request is dropped.
    ''' </summary>
    Private Const MAXHEADERSIZE As Integer = 1024 * 20
    ''' <summary>
    ''' Largest accepted POST Content-Length, 20480 bytes; the body is buffered whole in
    ''' parserbuffer.
    ''' </summary>
    Private Const MAXPOSTDATASIZE As Integer = 1024 * 20
    ''' <summary>
    ''' Largest single chunk a chunked upload may declare, 41943040 bytes.
    ''' </summary>
    Private Const MAXCHUNKSIZE As Integer = 1024 * 1024 * 40
    ''' <summary>
    ''' Cap on the running total of chunk payload bytes for one upload, 4294967295.
    ''' </summary>
    Private Const MAXFILESIZE As Long = &HFFFFFFFFL
    ''' <summary>
    ''' Blank line that ends an HTTP header block.
    ''' </summary>
    Private Const HEADEREND As String = vbCrLf + vbCrLf
    ''' <summary>
    ''' Root storage folder. Container names are appended to it with no separator, so it must end
    ''' with a backslash.
    ''' </summary>
    Private swiftpath As String
    Private swifthttpport As Integer
    Private swifthttpsocket As Socket
    Private swiftversion As String
    Private swiftusername As String
    Private swiftpassword As String
    ''' <summary>
    ''' SHA-256 based token that clients must send back in X-Auth-Token. It is derived once from the
    ''' configured credentials, so it stays the same for the life of the instance.
    ''' </summary>
    Private swiftauthtoken As String
    ''' <summary>
    ''' The only account segment accepted in the second part of a storage path.
    ''' </summary>
    Private swiftaccount As String
    ''' <summary>
    ''' Indexed by DayOfWeek, where Sunday is 0, to build the Date header.
    ''' </summary>
    Private days() As String = {"Sun", "Mon", "Tue", "Wed", "Thu", "Fri", "Sat"}
    Private months() As String = {"Jan", "Feb", "Mar", "Apr", "May", "Jun", "Jul", "Aug", "Sep", "Oct", "Nov", "Dec"}
    ''' <summary>
    ''' Fires every 20000 ms, starting 20000 ms after construction, to shut down idle connections.
    ''' </summary>
    Private closetimer As Timer = New Timer(AddressOf closetimercallback, Nothing, 20000, 20000)
    ''' <summary>
    ''' Incremented for each accepted connection and used as the key in swiftrequestmap.
    ''' </summary>
    Private swiftrequestid As Long
    ''' <summary>
    ''' Live connections by id. All reads and writes happen between WaitOne and Set on
    ''' swiftrequesthandle.
    ''' </summary>
    Private swiftrequestmap As New Dictionary(Of Long, SwiftRequest)
    ''' <summary>
    ''' Used as a mutex: it starts signalled, WaitOne takes it and resets it automatically, and Set
    ''' releases it to one waiter.
    ''' </summary>
    Private swiftrequesthandle As New AutoResetEvent(True)
    Private globaltimer As MainTimer
    ''' <summary>
    ''' These three containers are handled by their own routines. They are left out of
    ''' GetMediaFolders and are never split on underscore.
    ''' </summary>
    Private namedcontainers As New List(Of String) From {"System", "Devices", "Users"}
    ''' <summary>
    ''' Only stores settings and creates the listening socket; nothing is bound until Listen runs.
    ''' </summary>
    Public Sub New(path As String, localhttpport As Integer, version As String, username As String, password As String)
        swiftpath = path
        swifthttpport = localhttpport
        swifthttpsocket = SocketHelper.CreateSocket(True, ProtocolType.Tcp)
        swiftversion = "v" + version
        swiftusername = username
        swiftpassword = password
        swiftauthtoken = generateauthtoken(username, password)
        swiftaccount = "abc"
    End Sub
    ''' <summary>
    ''' Returns each media container name mapped to its subfolder names, reading the directory tree
    ''' under swiftpath rather than any cached state.
    ''' </summary>
    Public Function GetMediaFolders() As Dictionary(Of String, List(Of String))
        Dim mediafolders As New Dictionary(Of String, List(Of String))
        Dim foldermaincontainers() As String
        Dim foldersubcontainers() As String
        Try
            foldermaincontainers = Directory.GetDirectories(swiftpath)
        Catch ex As Exception
            ' An unreadable or missing root gives an empty dictionary rather than an error.
            Return mediafolders
        End Try
        For i As Integer = 0 To foldermaincontainers.Length - 1
            foldermaincontainers(i) = getfoldernamefrompath(foldermaincontainers(i))
            ' Named containers hold system, device and user metadata, not media, so they are
            ' skipped.
            If namedcontainers.IndexOf(foldermaincontainers(i)) > -1 Then Continue For
            Dim subcontainerlist As New List(Of String)
            ' The entry is added before its subfolders are read, so a container whose listing
            ' fails still appears with an empty list.
            mediafolders.Add(foldermaincontainers(i), subcontainerlist)
            Try
                foldersubcontainers = Directory.GetDirectories(swiftpath + foldermaincontainers(i))
            Catch ex As Exception
                Continue For
            End Try
            For j As Integer = 0 To UBound(foldersubcontainers)
                subcontainerlist.Add(getfoldernamefrompath(foldersubcontainers(j)))
            Next
        Next
        Return mediafolders
    End Function
    Public Sub SetTimer(timer As MainTimer)
        globaltimer = timer
    End Sub
    Public Sub Listen()
        ThreadPool.QueueUserWorkItem(AddressOf listencore, Nothing)
    End Sub
    ''' <summary>
    ''' The listening socket is closed first so no new request enters the map while it is being
    ''' snapshotted.
    ''' </summary>
    Public Sub Close()
        swifthttpsocket.Close()
        closetimer.Change(Timeout.Infinite, Timeout.Infinite)
        closetimer.Dispose()
        swiftrequesthandle.WaitOne()
        ' The values are copied under the lock and the lock is released before the sockets are
        ' closed, because closing triggers callbacks that may wait on the same lock.
        Dim closelist As New List(Of SwiftRequest)(swiftrequestmap.Values)
        swiftrequesthandle.Set()
        For Each item In closelist
            closecore(item, False)
        Next
    End Sub
    ''' <summary>
    ''' Hashes the UTF-8 bytes of "username:password" with SHA-256 and Base64-encodes the 32-byte
    ''' digest into a 44-character string. The same credentials always give the same token.
    ''' </summary>
    Private Function generateauthtoken(username As String, password As String) As String
        Dim sha As New SHA256Managed
        Dim authtext As String = username + ":" + password
        Dim tokenbytes() As Byte = Encoding.UTF8.GetBytes(authtext)
        Dim hashbytes() As Byte = sha.ComputeHash(tokenbytes)
        sha.Clear()
        Return Convert.ToBase64String(hashbytes)
    End Function
    ''' <summary>
    ''' Runs on a pool thread. It tries the IPv6 wildcard address first and falls back to the IPv4
    ''' wildcard on the same port. If both binds or the listen fail, the socket is closed and the
    ''' server quietly never accepts.
    ''' </summary>
    Private Sub listencore(state As Object)
        Dim errstatus As Boolean
        Try
            swifthttpsocket.Bind(New IPEndPoint(IPAddress.IPv6Any, swifthttpport))
        Catch ex As Exception
            errstatus = True
        End Try
        If errstatus Then
            errstatus = False
            Try
                swifthttpsocket.Bind(New IPEndPoint(IPAddress.Any, swifthttpport))
            Catch ex As Exception
                errstatus = True
            End Try
        End If
        If errstatus Then
            swifthttpsocket.Close()
            Return
        End If
        Try
            swifthttpsocket.Listen(PENDING)
            swifthttpsocket.BeginAccept(AddressOf httpacceptcallback, swifthttpsocket)
        Catch ex As Exception
            swifthttpsocket.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Each completion sets up the accepted connection and then re-arms BeginAccept, so only one
    ''' accept is pending at a time. Once the listener is closed, EndAccept and the re-arm both
    ''' throw and are swallowed, which ends the loop.
    ''' </summary>
    Private Sub httpacceptcallback(ar As IAsyncResult)
        Dim httpsocket As Socket = Nothing
        Try
            httpsocket = DirectCast(ar.AsyncState, Socket).EndAccept(ar)
        Catch ex As Exception
        End Try
        If httpsocket IsNot Nothing Then httpacceptcallbackcore(httpsocket)
        Try
            swifthttpsocket.BeginAccept(AddressOf httpacceptcallback, swifthttpsocket)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub httpacceptcallbackcore(socket As Socket)
        ' Only the accept callback increments this, and the next accept is not armed until this
        ' method returns.
        swiftrequestid += 1
        ' Stamping activity now gives a connection that never sends data a starting point for the
        ' inactivity check.
        Dim request = New SwiftRequest With {.id = swiftrequestid, .socket = socket, .activitytimestamp = globaltimer.GetRelativeTimeStamp}
        Try
            ' Socket.SendTimeout is in milliseconds, so a blocking Send in sendhttpresponse gives
            ' up after 20 seconds.
            request.socket.SendTimeout = 20000
        Catch ex As Exception
        End Try
        swiftrequesthandle.WaitOne()
        ' The request is registered before the first receive is posted, so the inactivity timer
        ' and Close can always find it.
        swiftrequestmap(swiftrequestid) = request
        swiftrequesthandle.Set()
        Try
            socket.BeginReceive(request.receivedata, 0, SwiftRequest.RECEIVEDATASIZE, SocketFlags.None, AddressOf receivecallback, request)
        Catch ex As Exception
            closecore(request)
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Releases the connection and its upload file. The CompareExchange lets only the first caller
    ''' run the body, so Close, receive failures and parse failures can all call it for the same
    ''' request without closing twice.
    ''' </summary>
    Private Sub closecore(request As SwiftRequest, Optional remove As Boolean = True)
        If Interlocked.CompareExchange(request.closecounter, 1, 0) = 1 Then Return
        Try
            request.socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        request.socket.Close()
        Try
            ' An upload cut off mid-stream still has its file handle closed here.
            request.uploadstream?.Close()
        Catch ex As Exception
        End Try
        ' Close passes False because it closes every entry at once and leaves the map as it
        ' is.
        If remove Then
            swiftrequesthandle.WaitOne()
            swiftrequestmap.Remove(request.id)
            swiftrequesthandle.Set()
        End If
    End Sub
    ''' <summary>
    ''' Drives the per-connection receive loop. Zero bytes means the peer finished sending, and an
    ''' exception or a False from incomingdatahandler also ends the connection. Otherwise the next
    ''' receive is posted into the same receivedata buffer.
    ''' </summary>
    Private Sub receivecallback(ar As IAsyncResult)
        Dim request As SwiftRequest = DirectCast(ar.AsyncState, SwiftRequest)
        Dim bytesread As Integer
        Try
            bytesread = request.socket.EndReceive(ar)
        Catch ex As Exception
            closecore(request)
            Return
        End Try
        If bytesread > 0 Then
            If incomingdatahandler(request, bytesread) = False Then
                closecore(request)
                Return
            End If
        Else
            closecore(request)
            Return
        End If
        Try
            request.socket.BeginReceive(request.receivedata, 0, SwiftRequest.RECEIVEDATASIZE, SocketFlags.None, AddressOf receivecallback, request)
        Catch ex As Exception
            closecore(request)
        End Try
    End Sub
    ''' <summary>
    ''' Copies each received block into parserbuffer until the current state's expected byte count
    ''' (parsercount) is reached, then acts on that state. Returns False to make the caller close
    ''' the connection. One receive can complete several states, for example a header followed by a
    ''' chunk-size line.
    ''' </summary>
    Private Function incomingdatahandler(request As SwiftRequest, bytesread As Integer) As Boolean
        ' Every received block resets the idle clock that closetimercallback checks.
        request.activitytimestamp = globaltimer.GetRelativeTimeStamp
        Dim bytesconsumed As Integer
        ' In a Do...Loop Until, Continue Do jumps to the Until test. After a state change the loop
        ' ends if every received byte has been used, and the rest waits for the next receive.
        Do
            'copy from receive to parser buffer
            Dim parserbytesleft As Integer = request.parsercount - request.parseroffset
            Dim receivebytesleft As Integer = bytesread - bytesconsumed
            Dim copycount As Integer = Math.Min(parserbytesleft, receivebytesleft)
            ' Only as many bytes as the current state still needs are taken. Leftover receive
            ' bytes are copied into the buffer of the next state on the next pass.
            Buffer.BlockCopy(request.receivedata, bytesconsumed, request.parserbuffer, request.parseroffset, copycount)
            request.parseroffset += copycount
            bytesconsumed += copycount
            'see if the copy is for the expected parser count if not continue loop
            If request.parseroffset <> request.parsercount Then Continue Do
            'copy has completed by parser count
            Select Case request.parserstate
                ' In the header state each completed read is appended to the header text. The read
                ' sizes chosen in the Else branch below never reach past a possible CRLFCRLF, so
                ' body bytes after the blank line are not pulled into the header string.
                Case 0
                    'this is the header state
                    request.receiveheaderstring += Encoding.ASCII.GetString(request.parserbuffer, 0, request.parserbuffer.Length)
                    'abort the request if the header is too big
                    If request.receiveheaderstring.Length > MAXHEADERSIZE Then Return False
                    'check header termination
                    If request.receiveheaderstring.EndsWith(HEADEREND) Then
                        'remove the trailing CR, LF
                        request.receiveheaderstring = request.receiveheaderstring.TrimEnd(vbCrLf.ToCharArray)
                        'parse the http request into the request object
                        If parsehttprequest(request) = False Then Return False
                        'check if there is post data
                        If request.requestpostlength > 0 Then
                            'change to the post data reading state
                            request.NextState(1, request.requestpostlength)
                            Continue Do
                        End If
                        ' A request without a body is answered at once. preparehttpresponse also
                        ' runs the routing that may answer 100 Continue.
                        preparehttpresponse(request)
                        sendhttpresponse(request)
                        ' Only a chunked media PUT gets 100 Continue. The client then sends
                        ' chunks, and the first chunk-size line is read two bytes at a time.
                        If request.responsestatus = HTTPSTATUS.CONTINUE Then
                            'change to the chunk size reading sate
                            request.NextState(2, 2)
                            Continue Do
                        End If
                        'go into the start of the header
                        request.ResetState()
                        Continue Do
                    Else
                        'check if the termination section is split over a packet boundary
                        Dim readcount As Integer = 4
                        If request.receiveheaderstring.EndsWith(vbCrLf + vbCr) Then
                            readcount = 1
                        ElseIf request.receiveheaderstring.EndsWith(vbCrLf) Then
                            readcount = 2
                        ElseIf request.receiveheaderstring.EndsWith(vbCr) Then
                            readcount = 3
                        End If
                        'set the read count to the length of the left over terminator data and continue receiving
                        request.NextState(0, readcount)
                        Continue Do
                    End If
                Case 1
                    'this is the post data state
                    request.requestpostdata = New Byte(request.requestpostlength - 1) {}
                    ' parserbuffer was sized to requestpostlength by NextState, so the whole body
                    ' is copied in one step.
                    Buffer.BlockCopy(request.parserbuffer, 0, request.requestpostdata, 0, request.requestpostlength)
                    preparehttpresponse(request)
                    sendhttpresponse(request)
                    ' After a POST the connection goes back to reading the next request header.
                    request.ResetState()
                    Continue Do
                Case 2
                    'this is the chunk size state
                    request.chunkedtext += Encoding.ASCII.GetString(request.parserbuffer, 0, request.parserbuffer.Length)
                    'abort the request if the chunked size string is too long
                    If request.chunkedtext.Length > 10 Then Return False
                    ' A size line is read two bytes at a time, or one byte when the text ends in
                    ' CR, so the text can end exactly on its CRLF.
                    If request.chunkedtext.EndsWith(vbCrLf) Then
                        'first remove trailing CR, LF
                        request.chunkedtext = request.chunkedtext.TrimEnd(vbCrLf.ToCharArray)
                        'read the chunk size from the string
                        Dim size As Integer
                        'parse the text for a hex string of digits
                        If Int32.TryParse(request.chunkedtext, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, size) = False OrElse size < 0 OrElse size > MAXCHUNKSIZE Then Return False
                        'set the chunk size
                        request.chunkedsize = size
                        'change to chunk data read state
                        request.NextState(3, request.chunkedsize + 2)
                        Continue Do
                    Else
                        'check if the termination section is split over a packet boundary
                        Dim readcount As Integer = 2
                        If request.chunkedtext.EndsWith(vbCr) Then
                            readcount = 1
                        End If
                        'set the read count to the length of the left over terminator data and continue receiving
                        request.NextState(2, readcount)
                        Continue Do
                    End If
                Case 3
                    'this is the chunk data state
                    'checking the chunk has been terminated properly
                    If request.parserbuffer(request.parsercount - 2) <> 13 OrElse
                       request.parserbuffer(request.parsercount - 1) <> 10 Then
                        Return False
                    End If
                    'a chunk size of zero ends the upload
                    If request.chunkedsize > 0 Then
                        'ignore stream write errors, still need to continue to read the input stream
                        If request.uploadconsumed Then
                            Try
                                request.uploadstream?.Write(request.parserbuffer, 0, request.parsercount - 2)
                            Catch ex As Exception
                            End Try
                        End If
                        ' The total counts payload bytes only, without the CRLF, whether or not
                        ' they were written.
                        request.chunkedtotal += request.parsercount - 2
                        'check if we have exceeded the limit
                        If request.chunkedtotal > MAXFILESIZE Then Return False
                        'reset state back to start of chunk loop
                        request.ResetChunk()
                        ' Goes back to reading the next size line, two bytes at a time.
                        request.NextState(2, 2)
                        Continue Do
                    Else
                        Try
                            request.uploadstream?.Close()
                        Catch ex As Exception
                        End Try
                        ' Clears the 100 Continue response fields so the final answer is built
                        ' fresh. chunkcompleted makes preparehttpresponse answer 201 without
                        ' routing the path again.
                        request.ResetResponse()
                        request.chunkcompleted = True
                        preparehttpresponse(request)
                        sendhttpresponse(request)
                        request.ResetState()
                        Continue Do
                    End If
            End Select
        Loop Until bytesconsumed = bytesread
        Return True
    End Function
    ''' <summary>
    ''' Fills the request fields from the raw header text and returns False for anything malformed.
    ''' A False return leads to connection close, not a 400 response. It needs a request line of at
    ''' least three tokens with a known method, a Host header, and for POST a valid Content-Length.
    ''' </summary>
    Private Function parsehttprequest(request As SwiftRequest) As Boolean
        Dim parts() As String = request.receiveheaderstring.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(parts) = -1 Then Return False
        ' Splits on spaces, with empty entries removed, into method, target and HTTP version.
        Dim requestline() As String = parts(0).Split({" "(0)}, StringSplitOptions.RemoveEmptyEntries)
        'check the number of parts of the request line
        If UBound(requestline) < 2 Then Return False
        'convert the http request method to the enumerated integer value
        Select Case requestline(0).ToUpperInvariant
            Case "GET"
                request.requestmethod = HTTPMETHOD.GET
            Case "POST"
                request.requestmethod = HTTPMETHOD.POST
            Case "HEAD"
                request.requestmethod = HTTPMETHOD.HEAD
            Case "PUT"
                request.requestmethod = HTTPMETHOD.PUT
            Case Else
                Return False
        End Select
        If requestline(2).StartsWith("HTTP/", StringComparison.OrdinalIgnoreCase) = False Then Return False
        'access the requested path and check for a query string
        Dim pos As Integer = requestline(1).IndexOf("?"c)
        request.requestheaders = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        request.requestqueries = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        If pos = -1 Then
            request.requestpath = requestline(1)
            request.requestquery = ""
        Else
            request.requestpath = requestline(1).Substring(0, pos)
            request.requestquery = requestline(1).Substring(pos + 1)
            parserequestquery(request)
        End If
        'trim any reference to the host name and port from the requestpath
        'just get the part after the slashes
        pos = request.requestpath.IndexOf("://")
        If pos > -1 Then
            pos = request.requestpath.IndexOf("/"c, pos + 3)
            If pos = -1 Then
                request.requestpath = "/"
            Else
                ' The host and any port lie before this slash, so they are dropped here.
                request.requestpath = request.requestpath.Substring(pos)
            End If
        End If
        'add a leading slash for normalisation
        If request.requestpath.StartsWith("/") = False Then request.requestpath = "/" + request.requestpath
        'read the rest of the header parts
        For i As Integer = 1 To parts.Length - 1
            Dim part As String = parts(i)
            pos = part.IndexOf(":"c)
            'if there is no colon then skip this header
            If pos = -1 Then Continue For
            Dim key As String = part.Substring(0, pos).Trim
            Dim value As String = part.Substring(pos + 1).Trim
            'if the key is an empty string then skip this header
            If key = "" Then Continue For
            'add the key and value duplicates will be ignored
            If request.requestheaders.ContainsKey(key) Then Continue For
            request.requestheaders.Add(key, value)
        Next
        'access some common values from the request headers
        'if the host key is missing then this is a malformed http request
        If request.requestheaders.ContainsKey("Host") Then
            request.requesthost = request.requestheaders("Host")
            request.requestport = ""
            'if the port number is specifed in the host then split it out
            pos = request.requesthost.IndexOf(":"c)
            If pos > -1 Then
                request.requestport = request.requesthost.Substring(pos + 1)
                request.requesthost = request.requesthost.Substring(0, pos)
            End If
        Else
            Return False
        End If
        ' If there is no User-Agent header, requestuseragent is set to Nothing.
        request.requestheaders.TryGetValue("User-Agent", request.requestuseragent)
        'check if there is a Range header present
        Dim rangetext As String = ""
        request.requestrangestart = 0
        request.requestrangeend = 0
        ' "bytes=100-199" gives start 100 and end 199. Values that are missing or not numeric
        ' leave 0.
        If request.requestheaders.TryGetValue("Range", rangetext) AndAlso rangetext.StartsWith("bytes=", StringComparison.OrdinalIgnoreCase) Then
            'cut-off the prefix
            rangetext = rangetext.Substring(6)
            'split into the ranged byte values
            Dim parts2() As String = rangetext.Split({"-"c}, StringSplitOptions.RemoveEmptyEntries)
            'check for the start of range
            Dim value As Long
            If parts2.Length > 0 AndAlso Long.TryParse(parts2(0), value) = True Then request.requestrangestart = value
            'check for the end of range
            If parts2.Length > 1 AndAlso Long.TryParse(parts2(1), value) = True Then request.requestrangeend = value
        End If
        'do further checks based on specfic http request methods
        Select Case request.requestmethod
            ' PUT is accepted without any Content-Length check; its body is read only as chunks
            ' after a 100 Continue.
            Case HTTPMETHOD.GET, HTTPMETHOD.HEAD, HTTPMETHOD.PUT
                Return True
            Case HTTPMETHOD.POST
                'check if there is post data present
                Dim postlengthstring As String = ""
                request.requestheaders.TryGetValue("Content-Length", postlengthstring)
                If postlengthstring = "" Then Return False
                Dim postlength As Integer
                If Int32.TryParse(postlengthstring, postlength) = False Then Return False
                ' A Content-Length of 0 passes, and with no body to read the request is answered
                ' straight from the header state.
                If postlength < 0 OrElse postlength > MAXPOSTDATASIZE Then Return False
                request.requestpostlength = postlength
                Return True
        End Select
        Return False
    End Function
    ''' <summary>
    ''' "a=1&amp;b=&amp;c" gives a="1" and b="". c has no equals sign and is skipped. Keys and
    ''' values are trimmed but not URL-decoded.
    ''' </summary>
    Private Sub parserequestquery(request As SwiftRequest)
        Dim queryparts() As String = request.requestquery.Split({"&"c})
        For i As Integer = 0 To queryparts.Length - 1
            Dim pos As Integer = queryparts(i).IndexOf("="c)
            'if there is no equals then skip this query
            If pos = -1 Then Continue For
            Dim key As String = queryparts(i).Substring(0, pos).Trim
            Dim value As String = queryparts(i).Substring(pos + 1).Trim
            'if the key is an empty string then skip this query
            If key = "" Then Continue For
            'add the key and value duplicates will be ignored
            If request.requestqueries.ContainsKey(key) Then Continue For
            request.requestqueries.Add(key, value)
        Next
    End Sub
    ''' <summary>
    ''' Sets the status either from the upload-finished path or from routing, then builds the full
    ''' header block into responsestring. A routing failure becomes 400 with Connection: Close.
    ''' </summary>
    Private Sub preparehttpresponse(request As SwiftRequest)
        If request.chunkcompleted Then
            request.responsestatus = HTTPSTATUS.CREATED
            If request.uploadconsumed Then
                ' Records completion as an empty "complete.sid" file in the upload's container
                ' before telling listeners.
                writecontainerdata(request.swiftmaincontainer, request.swiftsubcontainer, "sid", "complete")
                RaiseEvent UploadMedia(request.swiftmaincontainer, request.swiftsubcontainer)
            End If
        Else
            If processswiftrequest(request) = False Then
                request.responsestatus = HTTPSTATUS.BADREQUEST
                request.responseclose = True
            End If
        End If
        Dim connectionheader As String = ""
        If request.responseclose Then connectionheader = "Connection: Close" + vbCrLf
        Dim contenttypeheader As String = ""
        If request.responsecontenttype <> "" Then contenttypeheader = "Content-Type: " + request.responsecontenttype + vbCrLf
        Dim contentlength As Integer
        ' Content-Length counts the ASCII bytes of the body. responsebodydata is set only when
        ' there is a body, and sendhttpresponse relies on that.
        If request.responsebody <> "" Then
            request.responsebodydata = Encoding.ASCII.GetBytes(request.responsebody)
            contentlength = request.responsebodydata.Length
        End If
        Dim contentlengthheader As String = ""
        ' Every status except 204 carries Content-Length, including 0 when there is no body.
        If request.responsestatus <> HTTPSTATUS.NOCONTENT Then contentlengthheader = "Content-Length: " + Converter.ToString(contentlength) + vbCrLf
        request.responsestring = "HTTP/1.1 " + HTTPHelper.GetResponseForStatus(request.responsestatus) + vbCrLf +
                                 "Server: NORTEVIO" + vbCrLf +
                                 "Date: " + getdatestring() + vbCrLf +
                                 connectionheader +
                                 contenttypeheader +
                                 contentlengthheader
        For Each kvp In request.responseextraheaders
            request.responsestring += kvp.Key + ": " + kvp.Value + vbCrLf
        Next
        ' The extra CRLF ends the header block.
        request.responsestring += vbCrLf
    End Sub
    ''' <summary>
    ''' Builds the Date header in the day-name, day, month, year, time, GMT layout from UTC time.
    ''' Hour, minute and second are padded to two digits, for example 7 becomes "07"; the day of
    ''' month is not padded.
    ''' </summary>
    Private Function getdatestring() As String
        Dim t = DateTime.UtcNow
        Return days(t.DayOfWeek) + ", " + Converter.ToString(t.Day) + " " + months(t.Month - 1) + " " + Converter.ToString(t.Year) + " " + Converter.ToString(t.Hour).PadLeft(2, "0"c) + ":" + Converter.ToString(t.Minute).PadLeft(2, "0"c) + ":" + Converter.ToString(t.Second).PadLeft(2, "0"c) + " GMT"
    End Function
    ''' <summary>
    ''' Sends the header and then any body, blocking on the receive-callback thread. On a send
    ''' failure it just returns, and the next receive on the broken socket closes the request.
    ''' </summary>
    Private Sub sendhttpresponse(request As SwiftRequest)
        request.responsedata = Encoding.ASCII.GetBytes(request.responsestring)
        Try
            request.socket.Send(request.responsedata, 0, request.responsedata.Length, SocketFlags.None)
        Catch ex As Exception
            Return
        End Try
        'check if there is more data to send, if not then close
        If request.responsestatus >= HTTPSTATUS.SERVERERROR OrElse request.responsebodydata Is Nothing Then
            If request.responseclose = True OrElse request.responsestatus >= HTTPSTATUS.SERVERERROR Then
                shutdownsocket(request.socket)
            End If
        Else
            Try
                request.socket.Send(request.responsebodydata, 0, request.responsebodydata.Length, SocketFlags.None)
            Catch ex As Exception
                Return
            End Try
            ' Shutting down, rather than closing, lets the pending receive end, and its callback
            ' then calls closecore to remove the request.
            If request.responseclose = True Then shutdownsocket(request.socket)
        End If
    End Sub
    ''' <summary>
    ''' Collects idle requests under the lock and shuts their sockets down afterwards. It only shuts
    ''' down; each entry leaves the map through closecore once its receive callback sees the
    ''' connection end.
    ''' </summary>
    Private Sub closetimercallback(state As Object)
        Dim timenow As Long = globaltimer.GetRelativeTimeStamp
        Dim closelist As New List(Of SwiftRequest)
        swiftrequesthandle.WaitOne()
        For Each kvp In swiftrequestmap
            If timenow - kvp.Value.activitytimestamp > MAXINACTIVITYTIME Then closelist.Add(kvp.Value)
        Next
        swiftrequesthandle.Set()
        If closelist.Count > 0 Then
            closelist.ForEach(Sub(item As SwiftRequest)
                                  shutdownsocket(item.socket)
                              End Sub)
        End If
    End Sub
    ''' <summary>
    ''' Routes the path segments and sets the response status. Returning True means a response was
    ''' decided, including 401; False means 400 and close. Example: "/v1/abc/cam_front/clip.mp4"
    ''' gives main container "cam", subcontainer "front_clip" and extension "mp4".
    ''' </summary>
    Private Function processswiftrequest(request As SwiftRequest) As Boolean
        ' "/auth/v1.0" gives ["auth","v1.0"]. Storage paths give [version, account, container,
        ' object].
        request.swiftparts = request.requestpath.Split({"/"(0)}, StringSplitOptions.RemoveEmptyEntries)
        'if there are less than 2 parts then its an invalid path so return bad request
        If request.swiftparts.Length < 2 Then Return False
        'if the version is auth then jump to the authetication handler routine
        If request.swiftparts(0) = "auth" Then Return processauthrequest(request)
        'if the option is not /v1/ then unknown method of request so return bad request
        If request.swiftparts(0) <> swiftversion Then Return False
        'if the account is not abc then return bad request
        If request.swiftparts(1) <> swiftaccount Then Return False
        'everything past here requires a valid authentication token
        Dim requesttoken As String = ""
        request.requestheaders.TryGetValue("X-Auth-Token", requesttoken)
        ' A missing header leaves requesttoken empty. Because the token is never empty, an absent
        ' header also gets 401.
        If requesttoken <> swiftauthtoken Then
            request.responsestatus = HTTPSTATUS.UNAUTHORIZED
            request.responsecontenttype = "text/plain; charset=utf-8"
            ' A HEAD response gets no body, so Content-Length stays 0.
            If request.requestmethod <> HTTPMETHOD.HEAD Then request.responsebody = "Unauthorized"
            Return True
        End If
        If request.swiftparts.Length < 3 Then Return False
        Dim maincontainer As String = request.swiftparts(2)
        Dim subcontainer As String = ""
        Dim extension As String = ""
        If request.swiftparts.Length > 3 Then
            subcontainer = request.swiftparts(3)
        End If
        Dim isnamed As Boolean = namedcontainers.IndexOf(maincontainer) > -1
        If isnamed = False Then
            'check if sub container is combined in main so for file wals
            Dim containersplit() As String = maincontainer.Split({"_"c}, 2)
            ' In this single-line If, the code after the colon also runs only when an underscore
            ' was found. With no object segment the container name is still cut at the first
            ' underscore and its suffix is dropped.
            If containersplit.Length = 2 Then maincontainer = containersplit(0) : If subcontainer <> "" Then subcontainer = containersplit(1) + "_" + subcontainer
            ' ".mp4" is removed only when something remains before it. The extension then selects
            ' the upload path in processmediacontainer.
            If subcontainer.Length > 4 AndAlso subcontainer.EndsWith(".mp4", StringComparison.OrdinalIgnoreCase) Then subcontainer = subcontainer.Substring(0, subcontainer.Length - 4) : extension = "mp4"
        End If
        ' An empty name passes this check, which lets container-level requests with no
        ' subcontainer through.
        If isplainname(maincontainer) = False OrElse isplainname(subcontainer) = False Then Return False
        request.swiftmaincontainer = maincontainer
        request.swiftsubcontainer = subcontainer
        request.swiftextension = extension
        ' With no object segment the request acts on the main container itself.
        If subcontainer = "" Then
            Select Case request.requestmethod
                Case HTTPMETHOD.HEAD
                    Dim exists As Boolean = containerexists(maincontainer, "")
                    request.responsestatus = If(exists = True, HTTPSTATUS.OK, HTTPSTATUS.NOTFOUND)
                Case HTTPMETHOD.PUT
                    preparecontainer(maincontainer, "")
                    If isnamed = True Then
                        request.responsestatus = HTTPSTATUS.ACCEPTED
                    Else
                        Dim uid As String = ""
                        request.requestheaders.TryGetValue("X-Container-Meta-Userid", uid)
                        ' For media containers, the Userid header value is stored as an empty
                        ' "<value>.uid" file inside the container.
                        If uid <> "" Then writecontainerdata(maincontainer, "", "uid", uid)
                        request.responsestatus = HTTPSTATUS.CREATED
                    End If
                Case HTTPMETHOD.POST
                    request.responsestatus = If(isnamed = True, HTTPSTATUS.ACCEPTED, HTTPSTATUS.NOCONTENT)
                Case HTTPMETHOD.GET
                    Return False
            End Select
            Return True
        Else
            ' Object requests in the named containers go to their own handlers; every other
            ' container is treated as media.
            Select Case maincontainer
                Case "System"
                    Return processsystemcontainer(request, subcontainer)
                Case "Devices"
                    Return processdevicescontainer(request, subcontainer)
                Case "Users"
                    Return processuserscontainer(request, subcontainer)
            End Select
            Return processmediacontainer(request, maincontainer, subcontainer, extension)
        End If
    End Function
    Private Function processauthrequest(request As SwiftRequest) As Boolean
        If request.requestmethod <> HTTPMETHOD.GET Then Return False
        If request.swiftparts(1) <> swiftversion Then Return False
        Dim reqauthuser As String = ""
        Dim reqauthkey As String = ""
        request.requestheaders.TryGetValue("X-Auth-User", reqauthuser)
        request.requestheaders.TryGetValue("X-Auth-Key", reqauthkey)
        'if either are missing then its an invalid request
        If reqauthuser = "" OrElse reqauthkey = "" Then
            request.responsestatus = HTTPSTATUS.UNAUTHORIZED
            request.responsecontenttype = "text/plain; charset=utf-8"
            request.responsebody = "Unauthorized"
            Return True
        End If
        'check credentials
        If reqauthuser <> swiftusername OrElse reqauthkey <> swiftpassword Then
            request.responsestatus = HTTPSTATUS.UNAUTHORIZED
            request.responsecontenttype = "text/plain; charset=utf-8"
            request.responsebody = "Unauthorized"
            Return True
        End If
        Dim storageurl As String = "http://" + request.requesthost + If(request.requestport = "", "", ":" + request.requestport) + "/" + swiftversion + "/" + swiftaccount
        request.responsestatus = HTTPSTATUS.OK
        request.responseextraheaders.Add("X-Auth-Token", swiftauthtoken)
        request.responseextraheaders.Add("X-Storage-Url", storageurl)
        Return True
    End Function
    ''' <summary>
    ''' Capabilities.json returns a generated JSON document. Any other object name is a connection
    ''' record whose id is stored as an empty "&lt;id&gt;.cid" file.
    ''' </summary>
    Private Function processsystemcontainer(request As SwiftRequest, subcontainer As String) As Boolean
        Select Case subcontainer
            Case "Capabilities.json"
                If request.requestmethod <> HTTPMETHOD.GET Then Return False
                Dim server As New AxisBWSCaps
                server.StoreAndRead.StoreBookmarks = False
                server.StoreAndRead.StoreReadSystemID = True
                server.StoreAndRead.StoreUserIDKey = True
                'generate a json body and md5 etag for the file
                Dim jsonbody As String = server.ToJSON()
                ' The Etag is the lowercase hex MD5 of the JSON text, so it changes only when the
                ' generated document does.
                Dim contentmd5 As String = getmd5checksum(jsonbody)
                request.responsestatus = HTTPSTATUS.OK
                request.responsecontenttype = "application/json"
                request.responseextraheaders.Add("Accept-Ranges", "bytes")
                request.responseextraheaders.Add("Etag", contentmd5)
                request.responsebody = jsonbody
            Case Else
                Dim cid As String = ""
                Select Case request.requestmethod
                    Case HTTPMETHOD.HEAD
                        Dim exists As Boolean = containerexists("System", subcontainer)
                        If exists Then
                            cid = readcontainerdata("System", subcontainer, "cid")
                            ' The directory alone does not count; HEAD succeeds only if a .cid
                            ' file is present, and its name is returned in the header.
                            exists = cid <> ""
                        End If
                        request.responsestatus = If(exists = True, HTTPSTATUS.OK, HTTPSTATUS.NOTFOUND)
                        If exists Then request.responseextraheaders.Add("X-Object-Meta-Connectionid", cid)
                    Case HTTPMETHOD.PUT
                        request.requestheaders.TryGetValue("X-Object-Meta-Connectionid", cid)
                        ' PUT needs the Connectionid header. writecontainerdata then replaces any
                        ' earlier .cid file with the new one.
                        If cid = "" Then Return False
                        preparecontainer("System", subcontainer)
                        writecontainerdata("System", subcontainer, "cid", cid)
                        request.responsestatus = HTTPSTATUS.CREATED
                    Case HTTPMETHOD.POST
                        request.responsestatus = HTTPSTATUS.ACCEPTED
                    Case HTTPMETHOD.GET
                        Return False
                End Select
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Hashes the ASCII bytes of body with MD5 and returns 32 lowercase hex characters.
    ''' </summary>
    Private Function getmd5checksum(body As String) As String
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(body)
        Dim provider As New MD5CryptoServiceProvider
        Dim md5bytes() As Byte = provider.ComputeHash(bytes)
        provider.Clear()
        Return tohexstring(md5bytes)
    End Function
    Private Function tohexstring(data() As Byte) As String
        Dim t As String = ""
        For i As Integer = 0 To data.Length - 1
            ' "x2" writes two lowercase hex digits per byte, for example 10 becomes "0a".
            t += data(i).ToString("x2")
        Next
        Return t
    End Function
    ''' <summary>
    ''' Creates the main folder and then, if given, the subfolder. Failures are swallowed, so later
    ''' steps must check that the directory exists, as writecontainerdata does.
    ''' </summary>
    Private Sub preparecontainer(maincontainer As String, subcontainer As String)
        Dim path As String = swiftpath + maincontainer
        If Directory.Exists(path) = False Then
            Try
                Directory.CreateDirectory(path)
            Catch ex As Exception
            End Try
        End If
        If subcontainer <> "" Then
            path = swiftpath + maincontainer + "\" + subcontainer
            If Directory.Exists(path) = False Then
                Try
                    Directory.CreateDirectory(path)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub
    Private Function containerexists(maincontainer As String, subcontainer As String) As Boolean
        ' An empty subcontainer checks the main container folder itself.
        Return Directory.Exists(swiftpath + maincontainer + "\" + subcontainer)
    End Function
    ''' <summary>
    ''' Stores data as the name of an empty file "&lt;data&gt;.&lt;extension&gt;" and deletes every
    ''' other file with that extension first, so at most one value per extension remains. Nothing
    ''' happens if the container is missing, the value is not a plain file name, or the same value
    ''' is already stored.
    ''' </summary>
    Private Sub writecontainerdata(maincontainer As String, subcontainer As String, extension As String, data As String)
        Dim containerpath As String = getcontainerpath(maincontainer, subcontainer)
        If Directory.Exists(containerpath) = False Then Return
        If isplainname(data) = False Then Return
        Dim filepath As String = containerpath + data + "." + extension
        If File.Exists(filepath) = True Then Return
        'delete old versions of the file
        Dim fileentries() As String
        Try
            fileentries = Directory.GetFiles(containerpath, "*." + extension)
        Catch ex As Exception
            ReDim fileentries(-1)
        End Try
        For i As Integer = 0 To fileentries.Length - 1
            Try
                File.Delete(fileentries(i))
            Catch ex As Exception
            End Try
        Next
        'create new file
        Try
            Dim stream As New FileStream(filepath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
            stream.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the stored value written by writecontainerdata: the name of the first file with the
    ''' extension, up to its last dot. "42.uid" gives "42" and "1.5.cid" gives "1.5". Returns ""
    ''' when there is none.
    ''' </summary>
    Private Function readcontainerdata(maincontainer As String, subcontainer As String, extension As String) As String
        Dim containerpath As String = getcontainerpath(maincontainer, subcontainer)
        If Directory.Exists(containerpath) = False Then Return ""
        Dim fileentries() As String
        Try
            fileentries = Directory.GetFiles(containerpath, "*." + extension)
        Catch ex As Exception
            Return ""
        End Try
        If fileentries.Length = 0 Then Return ""
        Dim filepath As String = fileentries(0)
        Dim index As Integer = filepath.LastIndexOf("\"c)
        If index = -1 Then Return ""
        Dim filename As String = filepath.Substring(index + 1)
        index = filename.LastIndexOf("."c)
        If index > -1 Then filename = filename.Substring(0, index)
        Return filename
    End Function
    ''' <summary>
    ''' Accepts only names without the characters Path.GetInvalidFileNameChars reports and rejects
    ''' "." and "..". Each accepted name is therefore a single path segment. An empty name passes.
    ''' </summary>
    Private Function isplainname(name As String) As Boolean
        If name = "." OrElse name = ".." Then Return False
        Return name.IndexOfAny(Path.GetInvalidFileNameChars()) = -1
    End Function
    Private Function getcontainerpath(maincontainer As String, subcontainer As String) As String
        Return swiftpath + maincontainer + "\" + subcontainer + If(subcontainer = "", "", "\")
    End Function
    ''' <summary>
    ''' Devices objects are bare folders. HEAD checks for the folder, PUT creates it, POST is
    ''' accepted with no effect, and GET is refused.
    ''' </summary>
    Private Function processdevicescontainer(request As SwiftRequest, subcontainer As String) As Boolean
        Select Case request.requestmethod
            Case HTTPMETHOD.HEAD
                Dim exists As Boolean = containerexists("Devices", subcontainer)
                request.responsestatus = If(exists = True, HTTPSTATUS.OK, HTTPSTATUS.NOTFOUND)
            Case HTTPMETHOD.PUT
                preparecontainer("Devices", subcontainer)
                request.responsestatus = HTTPSTATUS.CREATED
            Case HTTPMETHOD.POST
                request.responsestatus = HTTPSTATUS.ACCEPTED
            Case HTTPMETHOD.GET
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' PUT registers a user. It needs name and Userid headers; the Userid must parse as a Short
    ''' from 1 to 999. The name is URL-decoded and cut to 60 characters. Listeners can veto the
    ''' registration through result, and with no handler result stays 0 and the PUT goes ahead.
    ''' </summary>
    Private Function processuserscontainer(request As SwiftRequest, subcontainer As String) As Boolean
        Select Case request.requestmethod
            Case HTTPMETHOD.HEAD
                Dim exists As Boolean = containerexists("Users", subcontainer)
                request.responsestatus = If(exists = True, HTTPSTATUS.OK, HTTPSTATUS.NOTFOUND)
            Case HTTPMETHOD.PUT
                Dim uname As String = ""
                Dim uid As String = ""
                request.requestheaders.TryGetValue("X-Object-Meta-Name", uname)
                request.requestheaders.TryGetValue("X-Object-Meta-Userid", uid)
                If uname = "" OrElse uid = "" Then Return False
                Dim deviceid As Short
                If Short.TryParse(uid, deviceid) = False Then Return False
                If deviceid < 1 OrElse deviceid > 999 Then Return False
                uname = WebUtility.UrlDecode(uname)
                If uname.Length > 60 Then uname = uname.Substring(0, 60)
                Dim result As Integer
                RaiseEvent CreateDevice(deviceid, uname, subcontainer, result)
                If result < 0 Then Return False
                ' The folder and the "<uid>.uid" file are written only after CreateDevice has
                ' accepted the registration.
                preparecontainer("Users", subcontainer)
                writecontainerdata("Users", subcontainer, "uid", uid)
                request.responsestatus = HTTPSTATUS.CREATED
            Case HTTPMETHOD.POST
                request.responsestatus = HTTPSTATUS.ACCEPTED
            Case HTTPMETHOD.GET
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' A media PUT must ask for 100-continue with chunked encoding. For .mp4 it also needs a start
    ''' time of at least 1, which it stores as a .tid file, and it opens "mediacontainer.mp4" for
    ''' writing, replacing any earlier file. Other extensions are accepted but their chunks are
    ''' discarded.
    ''' </summary>
    Private Function processmediacontainer(request As SwiftRequest, maincontainer As String, subcontainer As String, extension As String) As Boolean
        Select Case request.requestmethod
            Case HTTPMETHOD.PUT
                Dim expecttext As String = ""
                Dim transferencodingtext As String = ""
                request.requestheaders.TryGetValue("Expect", expecttext)
                request.requestheaders.TryGetValue("Transfer-Encoding", transferencodingtext)
                If expecttext <> "100-continue" Then Return False
                If transferencodingtext <> "chunked" Then Return False
                If extension = "mp4" Then
                    Dim startimetext As String = ""
                    request.requestheaders.TryGetValue("X-Object-Meta-Starttime", startimetext)
                    If startimetext = "" Then Return False
                    Dim starttime As Long
                    If Long.TryParse(startimetext, starttime) = False OrElse starttime < 1 Then Return False
                    'create the container and the timestamp file
                    preparecontainer(maincontainer, subcontainer)
                    writecontainerdata(maincontainer, subcontainer, "tid", startimetext)
                    'prepare chunk upload
                    request.uploadconsumed = True
                    request.uploadpath = getcontainerpath(maincontainer, subcontainer) + "mediacontainer." + extension
                    Try
                        request.uploadstream = New FileStream(request.uploadpath, FileMode.Create, FileAccess.ReadWrite, FileShare.None)
                    Catch ex As Exception
                        ' If the upload file cannot be opened the request gets 400 and close
                        ' instead of 100 Continue.
                        Return False
                    End Try
                Else
                    request.uploadconsumed = False
                    request.uploadpath = ""
                    request.uploadstream = Nothing
                End If
                request.responsestatus = HTTPSTATUS.CONTINUE
            Case HTTPMETHOD.POST
                request.responsestatus = HTTPSTATUS.ACCEPTED
            Case HTTPMETHOD.GET, HTTPMETHOD.HEAD
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Only shuts the socket down. The receive loop and closecore then release it.
    ''' </summary>
    Private Sub shutdownsocket(socket As Socket)
        Try
            socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Returns the last path segment after trimming trailing backslashes, for example
    ''' "C:\store\cam\" gives "cam".
    ''' </summary>
    Private Function getfoldernamefrompath(path As String) As String
        path = path.TrimEnd("\"c)
        Dim pos As Integer = path.LastIndexOf("\"c)
        Return path.Substring(pos + 1)
    End Function
End Class
