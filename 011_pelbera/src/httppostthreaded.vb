' Streams fixed-size audio chunks from a worker thread to a device as the body of one long HTTP
' POST. AudioData filters chunks by size, lets the subclass alter each one, queues a bounded
' number, and starts the worker on first use. The worker resolves the host, runs the
' customgetoperation hook, opens the POST connection and drains the queue. Meanwhile an
' asynchronous receive on the POST socket reads the reply and, after one 401, flags a single
' reconnect with Basic or Digest credentials. AudioClose closes the sockets, signals stop and
' joins the worker.
Imports System.Net
Imports System.Net.Sockets
Imports belnotec.CommonShared
Imports belnotec.BitHelper
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading
Imports solrenor.cConvert

Public MustInherit Class cSimpleHTTPSender
    Implements IAudioUpload

    Protected Const BUFFERSIZE As Integer = 1024

    ''' <summary>
    ''' Exact byte length every accepted chunk must have, and how many chunks the queue may hold;
    ''' both are set by the subclass constructor, and AudioData drops a chunk of any other length.
    ''' </summary>
    Protected initialdatasize As Integer
    Protected initialdatacount As Integer

    Private Const DEFAULTHTTPPORT As Integer = 80
    ''' <summary>
    ''' Cap on the accumulated POST reply text: 10 * 1024 = 10240 characters; once passed, further
    ''' replies are still read but discarded.
    ''' </summary>
    Private Const MAXRESPONSE As Integer = 10 * BUFFERSIZE

    Private DELIMITERS() As Char = {ControlChars.Cr, ControlChars.Lf}
    Private SPACER() As Char = {" "c}

    Private internalthread As Thread
    ''' <summary>
    ''' datahandle is set exactly while the queue holds data, and threadhandle is the stop signal;
    ''' both change only under lockhandle, so the worker never wakes to an empty queue.
    ''' </summary>
    Private datahandle As New ManualResetEvent(False)
    Private threadhandle As New ManualResetEvent(False)
    Private closecounter As Integer
    ''' <summary>
    ''' Raised by the receive callback when a 401 yields usable challenge data, and read by the
    ''' worker, which then reconnects once.
    ''' </summary>
    Private resendflag As Boolean

    Protected httpgetsocket As Socket
    Protected httppostsocket As Socket
    Protected postreceivebuffer(BUFFERSIZE - 1) As Byte
    Protected getreceivebuffer(BUFFERSIZE - 1) As Byte

    Private httpport As Integer
    Private dataqueue As Queue(Of Byte())
    ''' <summary>
    ''' Auto-reset event that starts signaled and serves as a mutex: WaitOne takes it and Set
    ''' releases it, guarding the queue, datahandle and thread start.
    ''' </summary>
    Private lockhandle As New AutoResetEvent(True)

    Private hostaddress As IPAddress
    'For HEAD and GET POST and Authentication
    Private httpresponse As String
    Private httpiscomplete As Boolean
    Private httpresponsecode As Integer
    ''' <summary>
    ''' authneeded is fixed by the constructor; authset makes sure only the first 401 leads to
    ''' challenge parsing.
    ''' </summary>
    Private authneeded, authset As Boolean
    Private basicauth As Boolean
    Private digestnonce, digestrealm As String
    Private digestauth As Boolean
    Private digesthttpuri As String
    Private digestopaque As String
    'Client information
    Protected address, page As String
    Protected username, password As String
    Protected customheaders As String
    ''' <summary>
    ''' Set by the subclass: presumebasic sends Basic credentials up front and skips parsing the
    ''' reply, oldversion chooses HTTP/1.0 without a Host header, and continueheader adds Expect:
    ''' 100-continue.
    ''' </summary>
    Protected httpauthpresumebasic As Boolean
    Protected httpuseoldversion As Boolean
    Protected httpusecontinueheader As Boolean
    Private startdelayinterval As Integer

    ''' <summary>
    ''' Called on each accepted chunk with its length just before it is queued, so the subclass can
    ''' alter the chunk before it is sent.
    ''' </summary>
    Protected MustOverride Sub fillspecialheader(ByVal data() As Byte, _
                                                 ByVal size As Integer)


    Sub New(ByVal address As String, _
            ByVal page As String, _
            ByVal username As String, _
            ByVal password As String, _
            Optional ByVal delayinterval As Integer = 0)
        Dim addressonly As String = ""
        Me.address = address
        Me.page = page
        Me.username = username
        Me.password = password

        'address updated to match family address plus port added to port var
        httpport = GetNetworkPort(address, addressonly)
        Me.address = addressonly
        If (httpport = 0) Then
            httpport = DEFAULTHTTPPORT
        End If

        ' Credentials count as present when either the user name or the password is non-empty.
        authneeded = If(username = "" AndAlso password = "", False, True)
        authset = False
        dataqueue = New Queue(Of Byte())
        startdelayinterval = delayinterval
    End Sub

    Public Sub AudioClose() Implements IAudioUpload.AudioClose
        stopthread()
    End Sub

    ''' <summary>
    ''' Only chunks whose length equals initialdatasize are taken. Under the lock, the worker is
    ''' started on the first call unless AudioClose has already signaled stop. When the queue
    ''' already holds initialdatacount chunks, the new one is dropped rather than blocking the
    ''' caller; with a count of 2, a third chunk that arrives before the worker drains any is lost.
    ''' </summary>
    Public Sub AudioData(ByVal data() As Byte, ByVal datasize As Integer) Implements IAudioUpload.AudioData
        If (datasize <> initialdatasize) Then
            Return
        End If

        lockhandle.WaitOne()
        If (internalthread Is Nothing) AndAlso Not threadhandle.WaitOne(0) Then
            startthread()
        End If
        If (dataqueue.Count = initialdatacount) Then
            lockhandle.Set()
            Return
        End If

        fillspecialheader(data, datasize)
        ' The array itself is queued, not a copy, so the worker sends its contents as they stand
        ' when dequeued.
        dataqueue.Enqueue(data)
        datahandle.Set()

        lockhandle.Set()
    End Sub

    ''' <summary>
    ''' Hook run with the resolved endpoint before the POST connection is opened; a negative result
    ''' ends the worker. The base does nothing and returns 0.
    ''' </summary>
    Protected Overridable Function customgetoperation(ByVal remotepoint As IPEndPoint) As Integer
        Return 0
    End Function

    Protected Sub closecore(ByVal getsocket As Socket, _
                            ByVal postsocket As Socket)
        closesocket(getsocket)
        closesocket(postsocket)
    End Sub

    Private Sub startthread()
        threadhandle.Reset()

        internalthread = New Thread(AddressOf sendthreadwork)
        internalthread.Start()
    End Sub

    ''' <summary>
    ''' Sockets are closed first so pending socket operations end with an error. Stop is then
    ''' signaled under the lock so AudioData cannot start a worker afterwards, and Join waits for
    ''' the worker to exit.
    ''' </summary>
    Private Sub stopthread()
        'check to see if an extra sockets left open
        closecore(httpgetsocket, httppostsocket)


        lockhandle.WaitOne()
        threadhandle.Set()
        lockhandle.Set()
        If (internalthread IsNot Nothing) Then
            internalthread.Join()
        End If
    End Sub

    Private Sub closesocket(ByVal socket As Socket)
        If (socket Is Nothing) Then
            Return
        End If

        ' Shutdown can throw on a socket that never connected or is already closed; that is
        ' ignored so Close still runs.
        Try
            socket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        socket.Close()
    End Sub

    ''' <summary>
    ''' A literal IP address is used as is; otherwise DNS is queried and the first IPv4 address in
    ''' the list is kept. Returns -1 when the lookup fails or finds no IPv4 address, and otherwise
    ''' passes the endpoint to customgetoperation.
    ''' </summary>
    Private Function attachcore1() As Integer
        If Not IPAddress.TryParse(address, hostaddress) Then
            Dim entry As IPHostEntry
            Try
                entry = Dns.GetHostEntry(address)
            Catch ex As Exception
                Return -1
            End Try

            If (entry.AddressList Is Nothing) OrElse (UBound(entry.AddressList) = -1) Then
                Return -1
            End If

            Dim AddressList() As IPAddress = entry.AddressList
            Dim ipaddr As IPAddress
            Dim foundipv4 As Boolean

            For Each ipaddr In AddressList

                hostaddress = ipaddr

                If (hostaddress.AddressFamily = AddressFamily.InterNetwork) Then
                    foundipv4 = True
                    Exit For
                End If

            Next
            If (foundipv4 = False) Then
                Return -1
            End If

        End If

        Dim remotepoint As New IPEndPoint(hostaddress, httpport)
        Dim result = customgetoperation(remotepoint)
        If result < 0 Then
            Return -1
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Opens a fresh POST connection and sends only the request header; the worker then streams the
    ''' chunks as the body. Called once at start and at most once more after a 401, and returns -1
    ''' on any failure.
    ''' </summary>
    Private Function attachcore2() As Integer
        Dim postrequest As String
        'Post

        httpresponse = ""
        httpiscomplete = False
        httpresponsecode = 0

        httppostsocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            httppostsocket.SendTimeout = 60000 '1 minute
        Catch ex As Exception
        End Try

        Dim remotepoint As New IPEndPoint(hostaddress, httpport)
        Try
            httppostsocket.Connect(remotepoint)
        Catch ex As Exception
            httppostsocket.Close()
            Return -1
        End Try

        If httpuseoldversion Then
            postrequest = "POST /" & page & " HTTP/1.0" & ControlChars.CrLf
        Else
            postrequest = "POST /" & page & " HTTP/1.1" & ControlChars.CrLf
            ' The port is appended to Host only when it is not 80, e.g. port 8080 gives "Host:
            ' cam:8080".
            postrequest &= "Host: " & address &
                If(httpport <> DEFAULTHTTPPORT, ":" & solrenor.cConvert.ToString(httpport), "") & ControlChars.CrLf
        End If

        postrequest &= "Content-Type: audio/basic" & ControlChars.CrLf
        ' A fixed, large Content-Length lets the connection carry an open-ended stream of chunks
        ' as one body.
        postrequest &= "Content-Length: 9999999" & ControlChars.CrLf
        postrequest &= "Connection: Keep-Alive" & ControlChars.CrLf
        postrequest &= "Cache-control: no-cache" & ControlChars.CrLf
        If httpusecontinueheader Then
            postrequest &= "Expect: 100-continue" & ControlChars.CrLf
        End If

        Dim authstring As String = ""
        If authneeded Then
            ' Precedence is presumed Basic, then Digest, then challenged Basic. digestauth and
            ' basicauth are set only by parseauthenticationheaders after a 401, so a first attempt
            ' without presumed Basic carries no credentials.
            If httpauthpresumebasic Then
                Dim prepassword As String
                prepassword = username & ":" & password
                authstring = "Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(prepassword))
            ElseIf digestauth Then
                Dim v1, v2, v3, v4 As String
                Dim b1, b2, b3 As Byte()
                Dim m As MD5 = New MD5CryptoServiceProvider()

                ' Digest response without qop: MD5 of hex(MD5(user:realm:password)) + ":" + nonce
                ' + ":" + hex(MD5("POST:" + uri)).
                v1 = username & ":" & digestrealm & ":" & password
                v2 = "POST:" & digesthttpuri

                b1 = m.ComputeHash(Encoding.UTF8.GetBytes(v1))
                b2 = m.ComputeHash(Encoding.UTF8.GetBytes(v2))

                v3 = tohexstring(b1) & ":" & digestnonce & ":" & tohexstring(b2)

                b3 = m.ComputeHash(Encoding.UTF8.GetBytes(v3))

                m.Clear()
                v4 = tohexstring(b3)

                authstring = "Authorization: Digest username=""" & username & """, realm=""" & digestrealm & """, nonce=""" & digestnonce & """, uri=""" & digesthttpuri & """, response=""" & v4 & """"

                If digestopaque <> "" Then
                    authstring &= ", opaque=""" & digestopaque & """"
                End If

            ElseIf basicauth Then
                Dim prepassword As String
                prepassword = username & ":" & password
                authstring = "Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(prepassword))
            End If
        End If

        If authstring <> "" Then
            postrequest &= authstring & ControlChars.CrLf
        End If


        If (customheaders <> "") Then
            ' customheaders is appended verbatim, so it must end with its own CRLF; the next line
            ' adds the blank line that ends the header.
            postrequest &= customheaders
        End If
        postrequest &= ControlChars.CrLf

        Dim xdata() As Byte = Encoding.ASCII.GetBytes(postrequest)

        'start receiving on post socket
        Try
            ' Receiving starts before the header is sent so that the reply, such as a 401, is
            ' caught by postreceivecallback.
            httppostsocket.BeginReceive(postreceivebuffer, 0, BUFFERSIZE, SocketFlags.None, _
                    AddressOf postreceivecallback, httppostsocket)
        Catch ex As Exception
            closecore(httpgetsocket, httppostsocket)
            Return -1
        End Try

        Try
            httppostsocket.Send(xdata, xdata.Length, SocketFlags.None)
        Catch ex As Exception
            closecore(httpgetsocket, httppostsocket)

            Return -1
        End Try

        Return 0

    End Function

    'Though this is a callback, it is executed in threaded sending
    Private Sub postreceivecallback(ByVal ar As IAsyncResult)
        ' Runs for each completed receive on the POST socket and re-arms itself until the socket
        ' errors or the peer closes with zero bytes; either case closes both sockets.
        Dim socket As Socket = CType(ar.AsyncState, Socket)
        Dim rcvnum, i As Integer
        Try
            rcvnum = socket.EndReceive(ar)
        Catch ex As Exception
            closecore(httpgetsocket, socket)
            Return
        End Try

        If rcvnum > 0 Then
            ' With presumed Basic the reply is not parsed; its bytes are only drained.
            If httpauthpresumebasic Then

            Else
                If httpresponse.Length > MAXRESPONSE Then
                    'Response too large, ignore the rest
                Else
                    httpresponse &= Encoding.ASCII.GetString(postreceivebuffer, 0, rcvnum)

                    'wait for all responses with headers and body

                    i = httpresponse.IndexOf(ControlChars.Lf & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                    If (i > -1) Then
                        ' remember you have a start line of at least 12 characters
                        httpresponse = httpresponse.Substring(0, i + 3)
                        httpiscomplete = True
                    End If

                    If httpiscomplete Then
                        If parsestatusline(httpresponse, "HTTP", httpresponsecode) Then
                            Select Case httpresponsecode
                                Case 200
                                    ' 1 2 3 4 5 all ok - busy, connection maxed, already connected, etc..

                                Case 401
                                    'very unlikely but we will try just one more time, in basic or digest
                                    If (authneeded) And (Not authset) Then
                                        authset = True
                                        If parseauthenticationheaders() Then
                                            resendflag = True
                                        End If
                                    End If
                            End Select
                        End If
                    End If
                End If
            End If
        Else
            closecore(httpgetsocket, socket)
            Return
        End If

        Try
            socket.BeginReceive(postreceivebuffer, 0, BUFFERSIZE, SocketFlags.None, _
                    AddressOf postreceivecallback, socket)
        Catch ex As Exception
            closecore(httpgetsocket, socket)
        End Try
    End Sub

    ''' <summary>
    ''' After the optional start delay, the worker resolves and connects and ends silently on
    ''' failure. internalthread stays assigned in that case, so AudioData starts no other worker and
    ''' drops later chunks once the queue is full.
    ''' </summary>
    Private Sub sendthreadwork()
        ' simplistic way,
        '  left us connect results instead of in the method
        '  then get more request things
        '  eventually back in here
        If (startdelayinterval > 0) Then
            Thread.Sleep(startdelayinterval)
        End If

        If (attachcore1() < 0) Then
            Return
        End If


        If (attachcore2() < 0) Then
            Return
        End If

        ' now we deal with the sending
        Dim waitHandleArray(1) As WaitHandle, waitindex As Integer
        Dim xdata() As Byte
        Dim oncefailed As Boolean, failed As Boolean
        waitHandleArray(0) = threadhandle
        waitHandleArray(1) = datahandle

        While True
            ' WaitAny returns the lowest signaled index, so a stop request wins over pending data
            ' and any queued chunks are abandoned.
            waitindex = WaitHandle.WaitAny(waitHandleArray, -1, False)
            If waitindex = 0 Then
                Exit While
            Else

                ' Reconnection happens at most once per worker, on the first chunk after the
                ' callback raised resendflag, and it clears an earlier send failure.
                If (oncefailed = False) AndAlso resendflag Then
                    oncefailed = True
                    closecore(httpgetsocket, httppostsocket)
                    If attachcore2() < 0 Then
                        Return
                    End If
                    failed = False
                End If


                lockhandle.WaitOne()
                xdata = dataqueue.Dequeue
                ' Resetting only when the queue is empty keeps datahandle in step with the queue.
                If (dataqueue.Count = 0) Then
                    datahandle.Reset()
                End If
                lockhandle.Set()

                ' After a send error, chunks are still dequeued but discarded, so the queue keeps
                ' draining until stop or the single reconnect.
                If Not failed Then
                    Try
                        ' Sends initialdatasize bytes, which AudioData guarantees is the chunk's
                        ' length.
                        httppostsocket.Send(xdata, initialdatasize, SocketFlags.None)
                    Catch ex As Exception
                        failed = True
                    End Try
                End If
            End If
        End While

        closecore(httpgetsocket, httppostsocket)
    End Sub

    ''' <summary>
    ''' Scans every WWW-Authenticate header in the reply, splitting each line on spaces so that
    ''' parts(1) is the scheme and parts(2) the first parameter. Basic is accepted only when its
    ''' first parameter starts with realm=. Digest needs a quoted nonce and realm, while opaque is
    ''' optional. Returns True when any header was accepted; a malformed header ends the scan and
    ''' keeps earlier results.
    ''' </summary>
    Private Function parseauthenticationheaders() As Boolean
        'Given strings:
        'Basic realm="Camera Web Server"
        'Digest realm="Camera Web Server", nonce="728d4b255cccf4d5a1e0bb72b047f351"

        Dim hindex, eindex As Integer
        Dim headeronly As String
        Dim parts() As String
        Dim result As Boolean
        hindex = httpresponse.IndexOf("WWW-Authenticate:", StringComparison.OrdinalIgnoreCase)
        Do While (hindex > -1)
            eindex = httpresponse.IndexOfAny(DELIMITERS, hindex)
            If eindex = -1 Then
                Return result
            End If

            headeronly = httpresponse.Substring(hindex, eindex - hindex)

            parts = headeronly.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
            If (UBound(parts) < 1) Then
                Return result
            End If

            Select Case parts(1).ToUpperInvariant()
                Case "BASIC"
                    If (UBound(parts) < 2) Then
                        Return result
                    End If
                    If Not parts(2).StartsWith("realm=", StringComparison.OrdinalIgnoreCase) Then
                        Return result
                    End If
                    basicauth = True
                    result = True

                Case "DIGEST"
                    Dim f, t As Integer
                    ' 7 is the length of nonce=" including the quote: in nonce="abc" the value
                    ' starts at f+7, and t-f-7 = 3 characters are taken.
                    f = headeronly.IndexOf("nonce=""", StringComparison.OrdinalIgnoreCase)
                    If (f = -1) Then
                        Return result
                    End If
                    t = headeronly.IndexOf("""", f + 7)
                    If (t = -1) Then
                        Return result
                    End If
                    digestnonce = headeronly.Substring(f + 7, t - f - 7)

                    f = headeronly.IndexOf("realm=""", StringComparison.OrdinalIgnoreCase)
                    If (f = -1) Then
                        Return result
                    End If
                    t = headeronly.IndexOf("""", f + 7)
                    If (t = -1) Then
                        Return result
                    End If

                    digestrealm = headeronly.Substring(f + 7, t - f - 7)
                    digestauth = True

                    ' The digest uri is built from the same page as the POST request line, so the
                    ' two paths match.
                    digesthttpuri = "/" & page

                    result = True


                    f = headeronly.IndexOf("opaque=""", StringComparison.OrdinalIgnoreCase)
                    'see if no other attributes besides nonce and realm have no ", "
                    'some attributes have not quotes, value = token
                    'can't put superset here ", "
                    If f > -1 Then
                        ' 8 is the length of opaque=" including the quote.
                        t = headeronly.IndexOf("""", f + 8)
                        If (t > -1) Then
                            digestopaque = headeronly.Substring(f + 8, t - f - 8)
                        End If
                    End If
            End Select

            ' The search resumes from the end of the current header line.
            hindex = httpresponse.IndexOf("WWW-Authenticate:", eindex, StringComparison.OrdinalIgnoreCase)
        Loop

        Return result
    End Function

    ''' <summary>
    ''' Parses the first line, e.g. "HTTP/1.0 401 Unauthorized" gives 401. It returns False unless
    ''' there are at least three space-separated fields, the first starts with protocol/ and
    ''' ParseValue accepts the second as a 16-bit value.
    ''' </summary>
    Private Function parsestatusline(ByVal response As String, ByVal protocol As String, ByRef responsecode As Integer) As Boolean

        Dim index As Integer
        index = response.IndexOfAny(DELIMITERS)
        If index = -1 Then
            Return False
        End If

        Dim headeronly As String, parts() As String
        Dim parsedcode As Int16
        headeronly = response.Substring(0, index)
        parts = headeronly.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)

        If (UBound(parts) < 2) Then
            Return False
        End If

        If Not (parts(0).StartsWith(protocol & "/", StringComparison.OrdinalIgnoreCase)) Then
            Return False
        End If

        If Not (ParseValue(parts(1), parsedcode)) Then
            Return False
        End If

        responsecode = parsedcode
        Return True

    End Function

    ''' <summary>
    ''' Builds two lowercase hex digits per byte: a byte of 10 becomes "0a", and a 16-byte MD5 hash
    ''' yields 32 characters.
    ''' </summary>
    Private Function tohexstring(ByVal data() As Byte) As String
        Dim result As String = ""
        Dim i As Integer
        For i = 0 To UBound(data)
            result &= data(i).ToString("x2")
        Next i

        Return result
    End Function

End Class

''' <summary>
''' Chunks must be exactly 20 + 2950 = 2970 bytes, with at most 2 queued. This sender presumes Basic
''' auth over HTTP/1.0 and fetches the NOBSESS session cookie before posting.
''' </summary>
Public Class cSanyoAudioSender
    Inherits cSimpleHTTPSender


    Public Const SANYOPAGE As String = "cgi-bin/post_audio.cgi"
    Public Const SANYODATASIZE As Integer = 2950 '106020 without parsing
    Public Const SANYODATACOUNT As Integer = 2
    Public Const SANYOHEADERSIZE As Integer = 20 ' this is content type bytes and total and maybe something else - has up 2992 though

    'For HEAD and GET POST and Authentication
    Private httpheaderstring As String
    Private nobsessvalue As String


    Sub New(ByVal address As String, _
            ByVal username As String, _
            ByVal password As String, _
            Optional ByVal delayinterval As Integer = 0)
        MyBase.New(address, SANYOPAGE, username, password, delayinterval)
        initialdatasize = SANYOHEADERSIZE + SANYODATASIZE
        initialdatacount = SANYODATACOUNT


        httpauthpresumebasic = True
        httpuseoldversion = True
        httpusecontinueheader = False
        httpheaderstring = ""
    End Sub

    ''' <summary>
    ''' Runs on each 2970-byte chunk before it is queued, passing the header size at offset 0 and
    ''' the data size at offset 18 to ConvertBack2.
    ''' </summary>
    Protected Overrides Sub fillspecialheader(ByVal data() As Byte, ByVal size As Integer)

        ConvertBack2(data, 0, SANYOHEADERSIZE)
        ConvertBack2(data, 18, SANYODATASIZE)
    End Sub

    ' Most cameras use the same home port for the GET and POST
    '
    ' Sanyo (and the Sharp brand) cameras need a valid session cookie,
    '  obtained by a GET on the home port, before the POST is accepted.
    '
    '  MOSTLY IMPORTANT: the session is sent back as a cookie with the POST.
    '  DO NOT attempt to standardize this implementation or generalize it
    '  to common use.
    Protected Overrides Function customgetoperation(ByVal remotepoint As IPEndPoint) As Integer
        ' Sends one HTTP/1.0 GET for /index.html, with Basic credentials when any are given, and
        ' reads until the header block ends. The NOBSESS value then goes into customheaders for
        ' the POST. Any send, receive, size or cookie failure returns -1, which makes attachcore1
        ' fail.
        Dim getrequest As String
        '  prepare cause we are going to do some GET ourselves
        httpgetsocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            httpgetsocket.SendTimeout = 60000 '1 minute
        Catch ex As Exception

        End Try
        ' 2 operations on same socket:
        Try
            httpgetsocket.Connect(remotepoint)
        Catch ex As Exception
            httpgetsocket.Close()
            Return -1
        End Try


        getrequest = "GET /index.html HTTP/1.0" & ControlChars.CrLf
        getrequest &= "Cache-control: no-cache" & ControlChars.CrLf

        If (username <> "") Or (password <> "") Then
            Dim authstring As String
            authstring = username & ":" & password
            getrequest &= "Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(authstring)) & ControlChars.CrLf
        End If
        getrequest &= ControlChars.CrLf

        Dim xdata() As Byte = Encoding.ASCII.GetBytes(getrequest)

        Try
            httpgetsocket.Send(xdata, xdata.Length, SocketFlags.None)
        Catch ex As Exception
            closecore(httpgetsocket, httppostsocket)

            Return -1
        End Try


        Dim str As String, ecv As Integer
        While True
            Try
                ecv = httpgetsocket.Receive(getreceivebuffer, BUFFERSIZE, SocketFlags.None)
            Catch ex As Exception
                ecv = 0
            End Try

            ' Zero means the peer closed, or a receive error mapped to zero, before the header
            ' block was complete.
            If (ecv = 0) Then
                closecore(httpgetsocket, httppostsocket)

                Return -1
            End If
            str = Encoding.ASCII.GetString(getreceivebuffer, 0, ecv)
            ' The limit is checked before appending, so the text can reach about 4096 + 1024
            ' characters.
            If (httpheaderstring.Length > 4096) Then
                closecore(httpgetsocket, httppostsocket)
                Return -1
            End If
            httpheaderstring &= str
            If (isheadercomplete()) Then

                If extractnobsess() Then
                    Exit While
                Else
                    closecore(httpgetsocket, httppostsocket)

                    Return -1
                End If
            End If

        End While

        'stuff it into the custom header for the POST
        customheaders = "Cookie: NOBSESS=" & nobsessvalue & ";" & ControlChars.CrLf
        ' The cookie line ends in CRLF as attachcore2 requires; the GET socket is then closed
        ' because the POST uses its own connection.
        Try
            httpgetsocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
        httpgetsocket.Close()
        Return 0
    End Function

    Private Function isheadercomplete() As Boolean
        ' The header block ends at the first blank line, CRLF CRLF.
        Return httpheaderstring.IndexOf(ControlChars.CrLf & ControlChars.CrLf) > 0
    End Function

    ''' <summary>
    ''' Only the first Set-Cookie header is examined; 11 is the length of Set-Cookie: and 8 the
    ''' length of NOBSESS=. For Set-Cookie: NOBSESS=xyz; path=/ the trimmed line is NOBSESS=xyz;
    ''' path=/, the ';' sits at 11, and Substring(8, 3) gives xyz. A missing ';' or an empty value
    ''' fails.
    ''' </summary>
    Private Function extractnobsess() As Boolean
        Dim index As Integer, line As String
        index = httpheaderstring.IndexOf("Set-Cookie:", StringComparison.OrdinalIgnoreCase)
        If (index = -1) Then
            Return False
        End If
        Dim s1 As Integer
        s1 = httpheaderstring.IndexOf(ControlChars.Cr & ControlChars.Lf, index, StringComparison.OrdinalIgnoreCase)
        If (s1 = -1) Then
            Return False
        End If

        line = httpheaderstring.Substring(index + 11, s1 - index - 11).Trim
        If line.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
            index = line.IndexOf(";"c)
            If (index = -1) Then
                Return False
            End If
            line = line.Substring(8, index - 8).Trim
        Else
            Return False 'Unexpected Cookie format
        End If

        If (line = "") Then
            Return False
        End If

        nobsessvalue = line
        Return True
    End Function
End Class
