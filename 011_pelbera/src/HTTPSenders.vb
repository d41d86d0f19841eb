Imports belnotec
Imports solrenor
Imports System.Threading
Imports System.Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Convert
Imports System.Security.Cryptography

Public Class SanyoAudioSender
    Inherits SimpleHTTPSender

    ''' <summary>
    ''' Relative page for the audio POST; attachcore2 prefixes it with "/" in the request line.
    ''' </summary>
    Public Const SANYOPAGE As String = "cgi-bin/post_audio.cgi"
    ''' <summary>
    ''' Audio payload bytes per chunk. The full chunk passed in is this plus SANYOHEADERSIZE, so
    ''' 2950 + 20 = 2970 bytes, which is what initialdatasize becomes.
    ''' </summary>
    Public Const SANYODATASIZE As Integer = 2950
    ''' <summary>
    ''' At most this many chunks may wait in the send queue before PassData starts rejecting new
    ''' ones.
    ''' </summary>
    Public Const SANYODATACOUNT As Integer = 2
    Public Const SANYOHEADERSIZE As Integer = 20

    ''' <summary>
    ''' Accumulates the raw GET response text across Receive calls until isheadercomplete finds the
    ''' blank line ending the headers.
    ''' </summary>
    Private httpheaderstring As String = ""

    ''' <summary>
    ''' Session cookie value taken from the GET response; customgetoperation turns it into the
    ''' Cookie header sent with the POST.
    ''' </summary>
    Private nobsessvalue As String

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal delayinterval As Integer)

        MyBase.New(address, SANYOPAGE, username, password, delayinterval)

        ' The base class compares incoming chunk sizes against this total and sends exactly this
        ' many bytes per chunk, so header and payload must both be counted.
        initialdatasize = SANYODATASIZE + SANYOHEADERSIZE
        initialdatacount = SANYODATACOUNT

        ' Sends Basic credentials on the first POST. This also makes postreceivecallback skip
        ' response parsing, so no 401 retry happens for this sender.
        httpauthpresumebasic = True

        ' HTTP/1.0 means attachcore2 adds no Host line, and the Expect: 100-continue header stays
        ' off.
        httpuseoldversion = True
        httpusecontinueheader = False

    End Sub

    ''' <summary>
    ''' Called by PassData on every accepted chunk before it is queued. It passes the header length
    ''' (20) at offset 0 and the payload length (2950) at offset 18 to BitHelper.ConvertBack2, so
    ''' both fields fall inside the 20-byte prefix of the chunk.
    ''' </summary>
    Protected Overrides Sub fillspecialheader(ByVal data() As Byte)

        BitHelper.ConvertBack2(data, 0, SANYOHEADERSIZE)

        BitHelper.ConvertBack2(data, 18, SANYODATASIZE)

    End Sub

    ''' <summary>
    ''' Runs before the POST connection is opened. It fetches /index.html on a separate socket only
    ''' to obtain the NOBSESS cookie, and stores it in customheaders for attachcore2 to append.
    ''' Returns -1 on any failure, which makes attachcore1 fail and the send thread mark itself in
    ''' error.
    ''' </summary>
    Protected Overrides Function customgetoperation(ByVal remotepoint As System.Net.IPEndPoint) As Integer

        httpgetsocket = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            ' A failure to set the timeout is ignored; the connection attempt still goes ahead.
            httpgetsocket.SendTimeout = 60000
        Catch ex As Exception
        End Try

        Try
            httpgetsocket.Connect(remotepoint)
        Catch ex As Exception
            httpgetsocket.Close()

            Return -1
        End Try

        Dim getrequest As String = "GET /index.html HTTP/1.0" & vbCrLf
        getrequest &= "Cache-control: no-cache" & vbCrLf

        ' Credentials go into the GET only when at least one of them is non-empty. Basic auth is
        ' base64 of "user:pass" in UTF-8.
        If username <> "" OrElse password <> "" Then
            Dim basicauthtext As String = "" & username & ":" & password

            getrequest &= "Authorization: Basic " & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(basicauthtext)) & vbCrLf
        End If

        ' The empty line ends the request headers; a GET carries no body.
        getrequest &= vbCrLf

        Dim getrequestdata() As Byte = System.Text.Encoding.ASCII.GetBytes(getrequest)

        Try
            httpgetsocket.Send(getrequestdata, getrequestdata.Length, SocketFlags.None)
        Catch ex As Exception
            closecore(httpgetsocket, httppostsocket)

            Return -1
        End Try

        Dim receivedsize As Integer

        ' Reads until the header block is complete. A zero-length read or a socket error both
        ' count as the peer closing the connection, and the method gives up.
        Do

            Try
                receivedsize = httpgetsocket.Receive(getreceivebuffer, BUFFERSIZE, SocketFlags.None)
            Catch ex As Exception
                receivedsize = 0
            End Try

            If receivedsize = 0 Then
                closecore(httpgetsocket, httppostsocket)

                Return -1
            End If

            Dim responsestringdata As String = System.Text.Encoding.ASCII.GetString(getreceivebuffer, 0, receivedsize)

            ' Stops collecting once more than 4096 characters have gathered without a header
            ' terminator. The check runs before the append, so one final buffer of up to 1024
            ' bytes can push the text past the limit.
            If httpheaderstring.Length > 4096 Then
                closecore(httpgetsocket, httppostsocket)

                Return -1
            End If

            httpheaderstring &= responsestringdata
        Loop While isheadercomplete() = False

        ' Without a usable NOBSESS cookie the POST is never attempted.
        If extractnobsess() = False Then
            closecore(httpgetsocket, httppostsocket)
            Return -1
        End If

        ' The trailing CRLF matters: attachcore2 appends customheaders verbatim, just before the
        ' blank line that ends the POST headers.
        customheaders = "Cookie: NOBSESS=" + nobsessvalue + ";" & vbCrLf

        Try
            httpgetsocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try

        httpgetsocket.Close()

        Return 0

    End Function

    ''' <summary>
    ''' Requires the double CRLF at index greater than zero; text that starts with a blank line does
    ''' not count as a complete header block.
    ''' </summary>
    Private Function isheadercomplete() As Boolean

        Dim endoffsetvalue As Integer = httpheaderstring.IndexOf(vbCrLf & vbCrLf)

        isheadercomplete = endoffsetvalue > 0

    End Function

    ''' <summary>
    ''' Reads only the first Set-Cookie header and only accepts it when it begins with NOBSESS= and
    ''' the value is followed by a ';'. For example, "Set-Cookie: NOBSESS=abc; path=/" trims to
    ''' "NOBSESS=abc; path=/", the ';' is at 11, and Substring(8, 3) gives "abc".
    ''' </summary>
    Private Function extractnobsess() As Boolean

        Dim setcookieoffset As Integer = httpheaderstring.IndexOf("Set-Cookie:", StringComparison.OrdinalIgnoreCase)

        If setcookieoffset = -1 Then
            Return False
        End If

        Dim newlineoffset As Integer = httpheaderstring.IndexOf(vbCrLf, setcookieoffset, StringComparison.OrdinalIgnoreCase)

        If newlineoffset = -1 Then
            Return False
        End If

        ' The offset 11 is the length of "Set-Cookie:", so this takes the rest of that header
        ' line.
        Dim cookievalue As String = httpheaderstring.Substring(setcookieoffset + 11, newlineoffset - setcookieoffset - 11).Trim

        If cookievalue.StartsWith("NOBSESS=", StringComparison.OrdinalIgnoreCase) Then
            setcookieoffset = cookievalue.IndexOf(";"c)

            If setcookieoffset = -1 Then
                Return False
            End If

            cookievalue = cookievalue.Substring(8, setcookieoffset - 8).Trim
        Else
            Return False
        End If

        If cookievalue = "" Then
            Return False
        End If

        nobsessvalue = cookievalue

        Return True

    End Function

End Class

''' <summary>
''' Base class for streaming audio over one long-lived HTTP POST. Start launches a worker thread
''' that resolves the host, runs an optional pre-request hook, and opens the POST. Fixed-size chunks
''' are then queued through PassData and written one after another into the request body. Subclasses
''' stamp each chunk via fillspecialheader and may override customgetoperation.
''' </summary>
Public MustInherit Class SimpleHTTPSender
    Implements IAudioUpload

    Protected Const BUFFERSIZE As Integer = 1024
    Private Const DEFAULTHTTPPORT As Integer = 80

    ''' <summary>
    ''' Cap on how much POST response text postreceivecallback will keep appending while it waits
    ''' for the end of the headers.
    ''' </summary>
    Private Const MAXRESPONSE As Integer = 10240

    Private DELIMITERS As Char() = New Char() {ControlChars.Cr, ControlChars.Lf}
    Private SPACER As Char() = New Char() {" "c}

    ''' <summary>
    ''' Exact chunk length accepted by AudioData and sent per queue item; zero makes the send loop
    ''' use each array's own length.
    ''' </summary>
    Protected initialdatasize As Integer
    ''' <summary>
    ''' Queue capacity; PassData rejects data when the queue already holds this many chunks.
    ''' </summary>
    Protected initialdatacount As Integer

    ''' <summary>
    ''' Set by postreceivecallback after a 401 with usable auth challenge; the send thread
    ''' reconnects once in response.
    ''' </summary>
    Private resendflag As Boolean

    Private httpport As Integer
    Private dataqueue As Queue(Of Byte()) = New Queue(Of Byte())()

    ''' <summary>
    ''' Used as a mutex around dataqueue: it starts signalled, WaitOne takes it, and Set releases
    ''' it. Every exit path of PassData and the dequeue step must release it, or later callers block
    ''' forever.
    ''' </summary>
    Private lockhandle As AutoResetEvent = New AutoResetEvent(True)

    Private hostaddress As IPAddress
    Private httpresponse As String
    Private httpiscomplete As Boolean
    Private httpresponsecode As Integer
    ''' <summary>
    ''' Set when connecting or sending fails. While set, queued chunks are still dequeued but thrown
    ''' away instead of sent.
    ''' </summary>
    Private httpsenderror As Boolean

    Private authneeded As Boolean
    ''' <summary>
    ''' Ensures a 401 challenge is acted on at most once per sender.
    ''' </summary>
    Private authset As Boolean

    Private basicauth As Boolean

    Private digestnonce As String
    Private digestrealm As String
    Private digestauth As Boolean
    Private digesthttpuri As String
    Private digestopaque As String

    Private startdelayinterval As Integer

    Private keepaliveinterval As Integer
    Private keepalivetext As String
    Private keepalivedata As Byte()
    Private keepalivetimer As System.Threading.Timer
    ''' <summary>
    ''' Becomes 1 after the first keepalive attempt; IsDead only reports true after that.
    ''' </summary>
    Private keepalivesent As Integer

    Protected address As String
    Protected page As String
    Protected username As String
    Protected password As String
    Protected customheaders As String

    Protected postreceivebuffer As Byte() = New Byte(BUFFERSIZE - 1) {}
    Protected getreceivebuffer As Byte() = New Byte(BUFFERSIZE - 1) {}

    ''' <summary>
    ''' When true, Basic credentials are sent up front and server responses to the POST are not
    ''' parsed.
    ''' </summary>
    Protected httpauthpresumebasic As Boolean
    Protected httpuseoldversion As Boolean
    Protected httpusecontinueheader As Boolean

    Private internalthread As Thread

    ''' <summary>
    ''' Signalled while the queue holds data; the send thread resets it after taking the last item.
    ''' </summary>
    Private datahandle As ManualResetEvent = New ManualResetEvent(False)
    ''' <summary>
    ''' Signalled by stopthread to make the send thread leave its loop.
    ''' </summary>
    Private threadhandle As ManualResetEvent = New ManualResetEvent(False)

    Protected contenttype As String = "audio/basic"

    Protected httpgetsocket As Socket
    Protected httppostsocket As Socket

    ''' <summary>
    ''' Only consulted in attachcore2 when the POST socket is created.
    ''' </summary>
    Protected lowlatency As Boolean

    Protected MustOverride Sub fillspecialheader(ByVal data As Byte())

    Public Sub New(ByVal address As String, ByVal page As String, ByVal username As String, ByVal password As String, ByVal delayinterval As Integer)
        Dim ipaddressless As String = ""

        Me.address = address
        Me.page = page
        Me.username = username
        Me.password = password

        ' CommonShared.GetNetworkPort returns the port and also yields the address text that
        ' replaces Me.address. A returned 0 falls back to port 80.
        httpport = CommonShared.GetNetworkPort(address, ipaddressless)

        Me.address = ipaddressless

        If httpport = 0 Then
            httpport = DEFAULTHTTPPORT
        End If

        ' Authentication is attempted only when a username or password is given.
        authneeded = username <> "" OrElse password <> ""
        authset = False

        startdelayinterval = delayinterval

    End Sub

    Public Sub Start()

        startthread()

    End Sub

    ''' <summary>
    ''' Call after construction, because the padding uses initialdatasize. The text is zero-padded
    ''' up to one chunk length so the send loop, which writes initialdatasize bytes, can send it
    ''' like audio. The timer first fires after one interval and then repeats.
    ''' </summary>
    Public Sub ActivateKeepAlive(ByVal interval As Integer, ByVal text As String)

        keepaliveinterval = interval
        keepalivetext = text
        keepalivedata = System.Text.Encoding.UTF8.GetBytes(keepalivetext)
        If keepalivedata.Length < initialdatasize Then
            Array.Resize(keepalivedata, initialdatasize)
        End If
        keepalivetimer = New System.Threading.Timer(AddressOf keepalivecallback, Nothing, keepaliveinterval, keepaliveinterval)

    End Sub

    ''' <summary>
    ''' Returns False without queuing when the queue is full or, with nowait, when anything is
    ''' already queued. Accepted data is passed to fillspecialheader in place before queuing, so the
    ''' caller's array is changed. Setting datahandle wakes the send thread.
    ''' </summary>
    Public Function PassData(ByVal data As Byte(), Optional ByVal nowait As Boolean = False) As Boolean

        lockhandle.WaitOne()

        If nowait AndAlso dataqueue.Count > 0 Then

            lockhandle.Set()

            Return False
        End If

        If dataqueue.Count = initialdatacount Then

            lockhandle.Set()

            Return False
        End If

        fillspecialheader(data)

        dataqueue.Enqueue(data)

        datahandle.Set()

        lockhandle.Set()

        Return True
    End Function

    ''' <summary>
    ''' Stops the worker first (optionally joining it), then halts and disposes the keepalive timer
    ''' if ActivateKeepAlive was used.
    ''' </summary>
    Public Sub Close(ByVal wait As Boolean)
        stopthread(wait)

        If keepaliveinterval > 0 Then
            keepalivetimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
            keepalivetimer.Dispose()
            keepaliveinterval = 0
        End If

    End Sub

    Public ReadOnly Property IsDead As Boolean
        Get
            ' Reports failure only once a keepalive attempt has happened, so an error before any
            ' keepalive tick does not yet count as dead.
            Return httpsenderror AndAlso keepalivesent = 1
        End Get
    End Property

    Public Sub AudioClose() Implements IAudioUpload.AudioClose
        Close(True)
    End Sub

    Public Sub AudioData(ByVal data() As Byte, ByVal datasize As Integer) Implements IAudioUpload.AudioData
        ' Chunks of any other size are silently dropped, and a full queue also drops them, since
        ' PassData's result is ignored.
        If datasize = initialdatasize Then
            PassData(data)
        End If
    End Sub

    ''' <summary>
    ''' Hook run on the resolved endpoint before the POST connection; a negative result aborts the
    ''' start.
    ''' </summary>
    Protected Overridable Function customgetoperation(ByVal remotepoint As IPEndPoint) As Integer

        Return 0

    End Function

    Protected Sub closecore(ByVal getsocket As Socket, ByVal postsocket As Socket)

        closesocket(getsocket)

        closesocket(postsocket)

    End Sub

    Private Sub startthread()

        threadhandle.Reset()

        internalthread = New Thread(AddressOf sendthreadwork)
        internalthread.Start()
    End Sub

    Private Sub stopthread(ByVal wait As Boolean)

        ' Closing the sockets first unblocks any pending Send or Receive in the worker or the
        ' receive callback before the stop signal is raised.
        closecore(httpgetsocket, httppostsocket)

        threadhandle.Set()

        If wait Then
            internalthread.Join()
        End If
    End Sub

    Private Sub closesocket(ByVal socket As Socket)
        ' Nothing is allowed because the GET socket is only created by overrides, and both sockets
        ' are Nothing until used. A Shutdown failure, for example on an unconnected socket, does
        ' not prevent Close.
        If socket Is Nothing = False Then
            Try
                socket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try

            socket.Close()
        End If
    End Sub

    Private Function attachcore1() As Integer

        ' A literal IP address is used as is; otherwise DNS is queried.
        Dim tryhostaddress As Boolean = IPAddress.TryParse(address, hostaddress)

        If tryhostaddress = False Then

            Dim hostnamehandle As IPHostEntry

            Try
                hostnamehandle = Dns.GetHostEntry(address)
            Catch ex As Exception
                Return -1
            End Try

            If hostnamehandle.AddressList Is Nothing OrElse UBound(hostnamehandle.AddressList) = -1 Then

                Return -1
            End If

            Dim tryhostnameresolve As Boolean

            ' Picks the first IPv4 address, because the POST socket is always created for
            ' InterNetwork. If the list holds only IPv6 addresses, the start fails.
            For Each nextaddress As IPAddress In hostnamehandle.AddressList

                hostaddress = nextaddress

                If hostaddress.AddressFamily = Sockets.AddressFamily.InterNetwork Then
                    tryhostnameresolve = True
                    Exit For
                End If

            Next

            If tryhostnameresolve = False Then
                Return -1
            End If
        End If

        Dim remotepoint As IPEndPoint = New IPEndPoint(hostaddress, httpport)

        If customgetoperation(remotepoint) < 0 Then

            Return -1
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Opens a fresh POST connection and sends only the request headers; the body is written later
    ''' by the send loop. Clearing the response fields first lets a reconnect after a 401 parse its
    ''' new reply from scratch.
    ''' </summary>
    Private Function attachcore2() As Integer

        httpresponse = ""
        httpiscomplete = False
        httpresponsecode = 0

        httppostsocket = New Socket(System.Net.Sockets.AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

        Try
            httppostsocket.SendTimeout = 60000
        Catch ex As Exception
        End Try

        If lowlatency Then

            Try
                httppostsocket.SetSocketOption(SocketOptionLevel.Tcp, SocketOptionName.Debug, 1)
            Catch ex As Exception
            End Try

        End If

        Dim remotepoint As IPEndPoint = New IPEndPoint(hostaddress, httpport)

        Try
            httppostsocket.Connect(remotepoint)
        Catch ex As Exception
            httppostsocket.Close()

            Return -1
        End Try

        Dim postrequest As String

        If httpuseoldversion Then
            postrequest = "POST /" & page & " HTTP/1.0" & vbCrLf

        Else
            postrequest = "POST /" & page & " HTTP/1.1" & vbCrLf
            postrequest &= "Host: " & address & If(httpport <> DEFAULTHTTPPORT, ":" & solrenor.Converter.ToString(httpport), "") & vbCrLf
        End If

        postrequest &= "Content-Type: " & contenttype & vbCrLf

        ' A large fixed length is declared so the body can keep streaming chunks for a long time
        ' without a chunked encoding.
        postrequest &= "Content-Length: 9999999" & vbCrLf
        postrequest &= "Connection: Keep-Alive" & vbCrLf
        postrequest &= "Cache-control: no-cache" & vbCrLf


        If httpusecontinueheader Then
            postrequest &= "Expect: 100-continue" & vbCrLf
        End If


        Dim authline As String = ""

        If authneeded Then

            If httpauthpresumebasic Then
                Dim basicauthtext As String = "" & username & ":" & password

                authline = "Authorization: Basic " & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(basicauthtext))

            Else
                ' Digest is used only after a 401 challenge was parsed. The response is
                ' MD5(MD5(user:realm:pass) ":" nonce ":" MD5("POST:" uri)) in lowercase hex, with
                ' no qop or cnonce fields.
                If digestauth Then
                    Dim md5crypto As MD5 = New MD5CryptoServiceProvider()

                    Dim A1 As String = username & ":" & digestrealm & ":" & password
                    Dim A2 As String = "POST" & ":" & digesthttpuri

                    Dim hasha1 As Byte() = md5crypto.ComputeHash(Encoding.UTF8.GetBytes(A1))
                    Dim hasha2 As Byte() = md5crypto.ComputeHash(Encoding.UTF8.GetBytes(A2))

                    Dim finaldigest As String = tohexstring(hasha1) & ":" & digestnonce & ":" & tohexstring(hasha2)

                    Dim result As Byte() = md5crypto.ComputeHash(Encoding.UTF8.GetBytes(finaldigest))

                    md5crypto.Clear()

                    Dim responsetext As String = tohexstring(result)

                    authline = "Authorization: Digest username=""" & username & """, realm=""" & digestrealm & """, nonce=""" & digestnonce & """, uri=""" & digesthttpuri & """, response=""" & responsetext & """"

                    If digestopaque <> "" Then
                        authline &= ", opaque=""" & digestopaque & """"
                    End If

                Else
                    ' If no challenge has been parsed yet, no Authorization line is sent, which is
                    ' how the first request provokes the 401.
                    If basicauth Then
                        Dim basicauthtext As String = "" & username & ":" & password

                        authline = "Authorization: Basic " & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(basicauthtext))
                    End If
                End If
            End If
        End If

        If authline <> "" Then
            postrequest &= authline & vbCrLf
        End If

        If customheaders <> "" Then
            postrequest &= customheaders
        End If

        postrequest &= vbCrLf

        Dim postrequestdata() As Byte = System.Text.Encoding.ASCII.GetBytes(postrequest)

        Try
            ' Receiving starts before the request is sent, so an early reply such as a 401 is
            ' captured.
            httppostsocket.BeginReceive(postreceivebuffer, 0, BUFFERSIZE, SocketFlags.None, New AsyncCallback(AddressOf postreceivecallback), httppostsocket)
        Catch ex As Exception
            closecore(httpgetsocket, httppostsocket)

            Return -1
        End Try

        Try
            httppostsocket.Send(postrequestdata, postrequestdata.Length, SocketFlags.None)
        Catch ex As Exception
            closecore(httpgetsocket, httppostsocket)

            Return -1
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Receive loop for the POST connection that keeps re-arming itself. An error or zero-byte read
    ''' closes both sockets and ends the loop. Otherwise, unless Basic is presumed, it collects the
    ''' response header, and on a 401 it parses the challenge and flags one reconnect.
    ''' </summary>
    Private Sub postreceivecallback(ByVal ar As IAsyncResult)
        Dim targetsocket As Socket = CType(ar.AsyncState, Socket)

        Dim receivedsize As Integer

        Try
            receivedsize = targetsocket.EndReceive(ar)
        Catch ex As Exception
            closecore(httpgetsocket, targetsocket)

            Return
        End Try

        If receivedsize > 0 Then

            If Not httpauthpresumebasic AndAlso httpresponse.Length <= MAXRESPONSE Then

                Dim offsetvalue As Integer

                httpresponse &= System.Text.Encoding.ASCII.GetString(postreceivebuffer, 0, receivedsize)


                ' Searches for LF CR LF, the tail of the blank line after the headers; adding 3
                ' keeps the text up to and including that final LF.
                offsetvalue = httpresponse.IndexOf(vbLf & vbCrLf, StringComparison.OrdinalIgnoreCase)


                If offsetvalue > -1 Then
                    httpresponse = httpresponse.Substring(0, offsetvalue + 3)

                    httpiscomplete = True

                End If

                If httpiscomplete Then

                    If parsestatusline(httpresponse, "HTTP", httpresponsecode) Then

                        Select Case httpresponsecode
                            Case 200
                                'ok, nop 

                            Case 401

                                ' Only the first 401 is acted on; a second 401 after retrying
                                ' leaves resendflag as it is.
                                If authneeded And authset = False Then
                                    authset = True

                                    If parseauthenticationheaders() Then
                                        resendflag = True

                                    End If
                                End If
                        End Select

                    Else
                        'protocol error

                    End If
                End If
            End If
        Else
            closecore(httpgetsocket, targetsocket)
            Return
        End If

        Try
            targetsocket.BeginReceive(postreceivebuffer, 0, BUFFERSIZE, SocketFlags.None, New AsyncCallback(AddressOf postreceivecallback), targetsocket)
        Catch ex As Exception
            closecore(httpgetsocket, targetsocket)
        End Try

    End Sub

    ''' <summary>
    ''' Worker thread body. It waits out the start delay, connects, and then loops. The stop handle
    ''' is at index 0, so when both handles are signalled WaitAny returns 0 and stopping wins over
    ''' pending data.
    ''' </summary>
    Private Sub sendthreadwork()

        If startdelayinterval > 0 Then
            System.Threading.Thread.Sleep(startdelayinterval)
        End If

        If attachcore1() < 0 Then

            httpsenderror = True

            Return
        End If

        If attachcore2() < 0 Then

            httpsenderror = True

            Return
        End If

        Dim headers(1) As WaitHandle

        headers(0) = threadhandle
        headers(1) = datahandle

        Dim resendhandled As Boolean

        Do

            If WaitHandle.WaitAny(headers) = 0 Then
                Exit Do

            End If

            ' The reconnect after a 401 happens here, on the worker thread, the next time data
            ' arrives, and at most once. If it fails, the thread exits without setting
            ' httpsenderror.
            If resendhandled = False AndAlso resendflag Then
                resendhandled = True

                closecore(httpgetsocket, httppostsocket)

                If attachcore2() < 0 Then
                    Return
                End If

                httpsenderror = False

            End If

            lockhandle.WaitOne()

            Dim data As Byte() = dataqueue.Dequeue()

            ' datahandle stays set while items remain, so the loop keeps draining without waiting
            ' again.
            If dataqueue.Count = 0 Then
                datahandle.Reset()
            End If

            lockhandle.Set()

            ' The chunk has already been removed, so in error mode queued data is drained and
            ' discarded. This keeps PassData accepting new chunks.
            If httpsenderror Then
                Continue Do
            End If

            Try
                ' Sends exactly initialdatasize bytes, so a longer array is cut off and a shorter
                ' one would fail the send.
                httppostsocket.Send(data, If(initialdatasize > 0, initialdatasize, data.Length), SocketFlags.None)
            Catch ex As Exception
                httpsenderror = True
            End Try

        Loop

        closecore(httpgetsocket, httppostsocket)

    End Sub

    ''' <summary>
    ''' Scans every WWW-Authenticate line and returns True if any one yields Basic or Digest
    ''' settings. A malformed line stops the scan but keeps earlier successes.
    ''' </summary>
    Private Function parseauthenticationheaders() As Boolean

        Dim tempoffsetvalue As Integer = httpresponse.IndexOf("WWW-Authenticate:", StringComparison.OrdinalIgnoreCase)
        Dim endoffsetvalue As Integer

        Dim succeed As Boolean

        Do While tempoffsetvalue > -1

            endoffsetvalue = httpresponse.IndexOfAny(DELIMITERS, tempoffsetvalue)

            If endoffsetvalue = -1 Then
                Return succeed
            End If

            Dim headerline As String = httpresponse.Substring(tempoffsetvalue, endoffsetvalue - tempoffsetvalue)

            ' After the split, index 0 is "WWW-Authenticate:" and index 1 is the scheme name.
            Dim values() As String = headerline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)

            If UBound(values) < 1 Then
                Return succeed
            End If

            Select Case values(1).ToUpperInvariant

                Case "BASIC"
                    If UBound(values) < 2 Then
                        Return succeed
                    End If

                    If values(2).StartsWith("realm=", StringComparison.OrdinalIgnoreCase) = False Then
                        Return succeed
                    End If

                    'we do not validate the realm

                    basicauth = True

                    succeed = True

                Case "DIGEST"
                    ' The offset 7 is the length of `nonce="` and of `realm="`. For `Digest
                    ' realm="cam", nonce="abc"`, the value starts 7 characters after the match and
                    ' runs to the next quote, giving "abc".
                    Dim noncevalue As Integer = headerline.IndexOf("nonce=""", StringComparison.OrdinalIgnoreCase)

                    If noncevalue = -1 Then
                        Return succeed
                    End If

                    Dim noncestart As Integer = headerline.IndexOf("""", noncevalue + 7)

                    If noncestart = -1 Then
                        Return succeed
                    End If

                    digestnonce = headerline.Substring(noncevalue + 7, noncestart - noncevalue - 7)

                    noncevalue = headerline.IndexOf("realm=""", StringComparison.OrdinalIgnoreCase)

                    If noncevalue = -1 Then
                        Return succeed
                    End If

                    noncestart = headerline.IndexOf("""", noncevalue + 7)

                    If noncestart = -1 Then
                        Return succeed
                    End If

                    digestrealm = headerline.Substring(noncevalue + 7, noncestart - noncevalue - 7)

                    digestauth = True

                    ' The digest uri must match the path in the POST request line, which is "/"
                    ' followed by the page.
                    digesthttpuri = "/" & page
                    noncevalue = headerline.IndexOf("opaque=""", StringComparison.OrdinalIgnoreCase)

                    If noncevalue > -1 Then
                        ' The offset 8 is the length of `opaque="`. The opaque value is optional,
                        ' and it is only echoed back when present.
                        noncestart = headerline.IndexOf("""", noncevalue + 8)

                        If noncestart > -1 Then
                            digestopaque = headerline.Substring(noncevalue + 8, noncestart - noncevalue - 8)
                        End If
                    End If

                    succeed = True

            End Select

            tempoffsetvalue = httpresponse.IndexOf("WWW-Authenticate:", endoffsetvalue, StringComparison.OrdinalIgnoreCase)
        Loop

        Return succeed

    End Function

    ''' <summary>
    ''' Needs at least three space-separated tokens on the first line. For "HTTP/1.0 401
    ''' Unauthorized" the tokens are the protocol, "401" and the reason, so responsecode becomes
    ''' 401. A status line with no reason phrase is rejected.
    ''' </summary>
    Private Function parsestatusline(ByVal response As String, ByVal protocol As String, ByRef responsecode As Integer) As Boolean

        Dim endoffsetvalue As Integer = response.IndexOfAny(DELIMITERS)

        If endoffsetvalue = -1 Then
            Return False

        End If

        Dim firstline As String = response.Substring(0, endoffsetvalue)

        Dim fields() As String = firstline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)

        If UBound(fields) < 2 Then
            Return False

        End If

        If fields(0).StartsWith(protocol & "/", StringComparison.OrdinalIgnoreCase) = False Then
            Return False

        End If

        Dim readcodevalue As Short

        If CommonShared.ParseValue(fields(1), readcodevalue) = False Then

            Return False
        End If

        responsecode = readcodevalue

        Return True

    End Function

    ''' <summary>
    ''' Lowercase two-digit hex per byte, so a 16-byte MD5 digest becomes 32 characters, as Digest
    ''' auth requires.
    ''' </summary>
    Private Function tohexstring(ByVal data As Byte()) As String

        Dim result As String = ""

        Dim index As Integer = data.Length - 1

        For tempindex As Integer = 0 To index
            result &= data(tempindex).ToString("x2")
        Next

        Return result

    End Function

    ''' <summary>
    ''' Runs on a timer thread. It queues the padded keepalive only when the queue is empty, and
    ''' records the attempt whether or not it was queued.
    ''' </summary>
    Private Sub keepalivecallback(ByVal state As Object)

        PassData(keepalivedata, True)

        keepalivesent = 1

    End Sub

End Class
