' Runs HTTP requests against a device address on thread-pool callbacks, keeping one long-lived
' main GET stream open and issuing one-off GET and POST requests beside it. Attach builds the main
' request through attachcore, and chunks read from it go through responsecallback and readcallback
' to attachdatacallback. One-off GETs report through onexecuteresult and then executedatacallback
' with the whole body. A clientcontext of -1 marks the main stream, which shares mainstate and the
' reconnect timers, while any other value gets its own cHTTPState. Pending asynchronous steps are
' paired with thread-pool waits that abort the request or close the stream when it stalls, and a
' one-shot timer reattaches the main stream when no data has arrived for a minute.
Imports System.Text
Imports System.IO
Imports System.Net
Imports System.Threading
Imports belnotec

Public MustInherit Class cHTTPParser
    ''' <summary>
    ''' Per-request state carried through the asynchronous callbacks as AsyncState. data1 is the
    ''' buffer each BeginRead fills, or the UTF-8 body for a POST. data2 collects a one-off GET body
    ''' from offset 0 up to dataread, and datasize is the read length passed to BeginRead.
    ''' </summary>
    Private Class cHTTPState
        Public datasize As Integer
        Public dataread As Integer
        Public datawaitflag As Boolean
        Public data1() As Byte
        Public data2() As Byte
        Public clientcontext As Short
        Public httpurl As String
        Public httpcommand As String
        Public httprequest As HttpWebRequest
        Public httpresponse As HttpWebResponse
        Public httpresponsestream As Stream
        Public httprequeststream As Stream
        Public postdatatext As String
        Public userdata As Object

        ''' <summary>
        ''' Both buffers start at size bytes. readcallback later grows data2, and openurlpost
        ''' replaces data1 while datasize keeps the original size.
        ''' </summary>
        Public Sub New(ByVal size As Integer)
            datasize = size

            ReDim data1(datasize - 1)
            ReDim data2(datasize - 1)
        End Sub
    End Class

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"

    ''' <summary>
    ''' Milliseconds. The standard timer fires once after a minute unless readcallback pushes it
    ''' back on each main-stream chunk, so a silent main stream gets reattached; the forced base is
    ''' six hours.
    ''' </summary>
    Protected Const STANDARDRECONNECTINTERVAL As Integer = 60000
    Protected Const FORCEDRECONNECTINTERVALBASE As Integer = 21600000
    ''' <summary>
    ''' Used when the constructor receives 0. The timeout bounds the wait for a response or request
    ''' stream, and the cache size is the per-read buffer length.
    ''' </summary>
    Private Const DEFAULTTIMEOUT As Integer = 15000
    Private Const DEFAULTCACHESIZE As Integer = 8192
    ''' <summary>
    ''' One-off GET bodies stop growing once data2 reaches 10,485,760 bytes; later chunks are read
    ''' and dropped.
    ''' </summary>
    Private Const MAXCACHESIZE As Integer = 10485760

    Protected metadataidproperty As Integer

    Protected parseraddress As String
    Protected parserusername As String
    Protected parserpassword As String
    Protected parsertimeout As Integer
    Protected parsercachesize As Integer
    Protected parserkeepalive As Boolean
    Protected parserusessl As Integer
    Protected parserforcereconnect As Boolean

    Protected page1 As String
    Protected page2 As String

    ''' <summary>
    ''' attachcore picks page1 or page2 from this value, and any other value makes it return without
    ''' opening a request; reconnectcallback sets it back to 0.
    ''' </summary>
    Protected pagestatus As Integer '0 = page1 - 1 = page2

    Protected startflag As Boolean
    Protected firstattachedflag As Boolean
    Protected parseerrorflag As Boolean

    Protected metadatacallback As MetaDataCallback

    ''' <summary>
    ''' Replaced on every attachcore and read by detachcore to close or abort the current main
    ''' request.
    ''' </summary>
    Private mainstate As cHTTPState

    ''' <summary>
    ''' All three handles start signaled, so the first WaitOne passes. datahandle keeps
    ''' attachdatacallback calls from running at once, timerhandle guards the timers between
    ''' readcallback and detachcore, and reconnecthandle keeps detach/attach pairs from
    ''' interleaving.
    ''' </summary>
    Protected sharedmutex As New cSharedMutex
    Private datahandle As New AutoResetEvent(True)
    Private timerhandle As New AutoResetEvent(True)
    Private reconnecthandle As New AutoResetEvent(True)

    Private standardreconnecttimer As Timer
    Private forcedreconnecttimer As Timer
    ''' <summary>
    ''' Read before it is set, so only the first request this instance builds goes out without
    ''' PreAuthenticate; both the GET and POST paths set it to True afterwards.
    ''' </summary>
    Private allowpreauthenticate As Boolean

    Protected MustOverride Sub attachdatacallback(ByVal data() As Byte, ByVal datasize As Integer)
    Protected MustOverride Sub executedatacallback(ByVal clientcontext As Short, ByVal command As String, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    ''' <summary>
    ''' Stores the settings as given, except that a zero timeout or cache size falls back to the
    ''' defaults; nothing connects until Attach.
    ''' </summary>
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal cachesize As Integer, ByVal keepalive As Boolean, ByVal usessl As Integer, ByVal forcereconnect As Boolean)
        parseraddress = address
        parserusername = username
        parserpassword = password
        parsertimeout = timeout
        parsercachesize = cachesize
        parserkeepalive = keepalive
        parserusessl = usessl
        parserforcereconnect = forcereconnect

        If parsertimeout = 0 Then parsertimeout = DEFAULTTIMEOUT
        If parsercachesize = 0 Then parsercachesize = DEFAULTCACHESIZE
    End Sub

    Public Property MetaDataID() As Integer
        Get
            Return metadataidproperty
        End Get

        Set(ByVal value As Integer)
            metadataidproperty = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the shared mutex, then opens the main stream with no custom headers before setting
    ''' firstattachedflag.
    ''' </summary>
    Public Overridable Sub Attach()
        sharedmutex.Reset()

        attachcore(Nothing)

        firstattachedflag = True
    End Sub

    ''' <summary>
    ''' ReleaseWait on the shared mutex comes before detachcore tears down the main stream and
    ''' timers.
    ''' </summary>
    Public Overridable Sub Detach()
        sharedmutex.ReleaseWait()

        detachcore()

        firstattachedflag = False
    End Sub

    Public Sub ProvideMetaData(ByVal datacallback As MetaDataCallback)
        metadatacallback = datacallback
    End Sub

    ''' <summary>
    ''' The timers start before mainstate and the request exist, so a main request that never opens
    ''' is still retried after a minute. For example, when pagestatus is neither 0 nor 1 this
    ''' returns early, and the timer's reconnectcallback then sets pagestatus to 0. Forced delay
    ''' example: c = 500000 gives 21,600,000 + 5,000,000 = 26,600,000 ms. A "[proxy]" prefix is
    ''' stripped from the address and routes the request through the shared web proxy.
    ''' </summary>
    Protected Sub attachcore(ByVal customheaders As WebHeaderCollection)
        parseerrorflag = False

        standardreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, -1)

        If parserforcereconnect = True Then
            Dim c As Integer
            c = cCommon.RandomNextInt(1, 1000000)
            forcedreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVALBASE + c * 10, -1)
        End If

        mainstate = New cHTTPState(parsercachesize)

        Dim url As String
        Dim proxy As WebProxy
        Dim address As String

        address = parseraddress
        proxy = Nothing

        If parseraddress.StartsWith("[proxy]", StringComparison.OrdinalIgnoreCase) = True Then
            address = parseraddress.Substring("[proxy]".Length)
            proxy = belnotec.mProxy.webproxy
        End If

        Select Case pagestatus
            Case 0
                url = composeurl(parserusessl, address, page1)
            Case 1
                url = composeurl(parserusessl, address, page2)
            Case Else
                Return
        End Select

        ' Passing -1 selects mainstate, and waitflag True keeps the body streaming into
        ' readcallback.
        openurlget(-1, url, "", parserusername, parserpassword, True, Nothing, customheaders, proxy)
    End Sub

    ''' <summary>
    ''' If the main response has arrived, its stream and response are closed; otherwise the pending
    ''' request is aborted, so its EndGetResponse throws. The timers are then stopped and disposed
    ''' under timerhandle, so readcallback cannot call Change on a timer that is being disposed.
    ''' </summary>
    Protected Sub detachcore()
        If mainstate IsNot Nothing Then
            If mainstate.httpresponse IsNot Nothing Then
                If mainstate.httpresponsestream IsNot Nothing Then safestreamclose(mainstate.httpresponsestream)
                saferesponseclose(mainstate.httpresponse)
            Else
                If mainstate.httprequest IsNot Nothing Then
                    Try
                        mainstate.httprequest.Abort()
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If

        timerhandle.WaitOne()

        If standardreconnecttimer IsNot Nothing Then
            standardreconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)
            standardreconnecttimer.Dispose()
            standardreconnecttimer = Nothing
        End If

        If parserforcereconnect = True Then
            If forcedreconnecttimer IsNot Nothing Then
                forcedreconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)
                forcedreconnecttimer.Dispose()
                forcedreconnecttimer = Nothing
            End If
        End If

        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Reattaches while keeping the current pagestatus and applying the given headers. It returns
    ''' at once when sharedmutex.TryEnter is False, and reconnecthandle keeps it from interleaving
    ''' with reconnectcallback.
    ''' </summary>
    Protected Sub internalreconnect(ByVal customheaders As WebHeaderCollection)
        If sharedmutex.TryEnter() = False Then Return
        reconnecthandle.WaitOne()
        detachcore()
        attachcore(customheaders)
        reconnecthandle.Set()
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Absolute http or https pages are used as given, with the passed credentials, which may be
    ''' empty. Relative pages are built from parseraddress, so "status.cgi" becomes "/status.cgi",
    ''' and the parser's credentials apply when username is empty.
    ''' </summary>
    Protected Sub executeget(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal waitflag As Boolean, ByVal userdata As Object, ByVal customheaders As WebHeaderCollection, Optional ByVal username As String = "", Optional ByVal password As String = "")
        Dim proxy As WebProxy
        Dim url As String
        Dim user As String
        Dim pwd As String

        proxy = Nothing

        If page.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) = True OrElse page.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) = True Then
            url = page
            user = username
            pwd = password
        Else
            Dim address As String

            address = parseraddress

            ' For these address forms the call returns with no callback at all, so a caller
            ' waiting on onexecuteresult gets nothing.
            If parseraddress.StartsWith("[atsm]", StringComparison.OrdinalIgnoreCase) = True Then
                Return
            Else
                If parseraddress.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) = True Then
                    Return
                End If
            End If

            If parseraddress.StartsWith("[proxy]", StringComparison.OrdinalIgnoreCase) = True Then
                address = parseraddress.Substring("[proxy]".Length)
                proxy = belnotec.mProxy.webproxy
            End If

            If page.StartsWith("/", StringComparison.OrdinalIgnoreCase) = False Then page = "/" & page

            url = composeurl(parserusessl, address, page)

            If username = "" Then
                user = parserusername
                pwd = parserpassword
            Else
                user = username
                pwd = password
            End If
        End If

        openurlget(clientcontext, url, command, user, pwd, waitflag, userdata, customheaders, proxy)
    End Sub

    ''' <summary>
    ''' Unlike executeget, page is appended as given, with no leading "/" added and no absolute-URL
    ''' check. Only the parser's credentials are used, and since there is no userdata, failures
    ''' report Nothing.
    ''' </summary>
    Protected Sub executepost(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal postdata As String)
        Dim proxy As WebProxy
        Dim url As String
        Dim address As String

        proxy = Nothing

        address = parseraddress
        If parseraddress.StartsWith("[proxy]", StringComparison.OrdinalIgnoreCase) = True Then
            address = parseraddress.Substring("[proxy]".Length)
            proxy = belnotec.mProxy.webproxy
        End If

        url = composeurl(parserusessl, address, page)

        openurlpost(clientcontext, url, command, postdata, proxy)
    End Sub

    ''' <summary>
    ''' Hooks. onbeforegetrequest runs on each GET just before it is queued, and onresponseheaders
    ''' runs on main-stream responses. onexecuteresult runs for one-off request outcomes, with
    ''' result 0 for a response and -2 for a failure; httpstatus is 0 when no status was available.
    ''' </summary>
    Protected Overridable Sub onbeforegetrequest(ByVal request As HttpWebRequest)

    End Sub

    Protected Overridable Sub onresponseheaders(ByVal response As HttpWebResponse)

    End Sub

    Protected Overridable Sub onexecuteresult(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As HttpWebResponse)

    End Sub

    ''' <summary>
    ''' Builds the request on the caller's thread and reports URI or creation errors at once with
    ''' -2. For clientcontext -1 these errors are silent, and the reconnect timer is the only retry.
    ''' </summary>
    Private Sub openurlget(ByVal clientcontext As Short, ByVal url As String, ByVal command As String, ByVal username As String, ByVal password As String, ByVal waitflag As Boolean, ByVal userdata As Object, ByVal customheaders As WebHeaderCollection, ByVal proxy As WebProxy)
        Dim request As HttpWebRequest
        Dim httpstate As cHTTPState
        Dim uri As Uri

        Try
            uri = New Uri(url)
        Catch ex As UriFormatException
            If clientcontext <> -1 Then
                onexecuteresult(clientcontext, command, -2, userdata, 0, Nothing)
            End If
            Return
        End Try

        Try
            request = WebRequest.Create(uri)
        Catch ex As Exception
            If clientcontext <> -1 Then
                onexecuteresult(clientcontext, command, -2, userdata, 0, Nothing)
            End If
            Return
        End Try

        request.PreAuthenticate = allowpreauthenticate
        request.KeepAlive = parserkeepalive

        request.Headers.Add("Cache-Control", "no-cache")

        allowpreauthenticate = True

        If username <> "" Then
            Dim credential As NetworkCredential

            credential = New NetworkCredential(username, password)

            request.Credentials = credential
        End If

        If customheaders IsNot Nothing Then request.Headers.Add(customheaders)

        If proxy IsNot Nothing Then request.Proxy = proxy

        ' Raises the per-host connection limit so the long-lived main stream and concurrent
        ' one-off requests do not queue behind one another.
        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000

        ' The main stream reuses the mainstate built in attachcore; other requests get a fresh
        ' state sized by parsercachesize.
        If clientcontext = -1 Then
            httpstate = mainstate
        Else
            httpstate = New cHTTPState(parsercachesize)
        End If

        httpstate.clientcontext = clientcontext
        httpstate.httpurl = url
        httpstate.httpcommand = command
        httpstate.datawaitflag = waitflag
        httpstate.userdata = userdata
        httpstate.httprequest = request

        onbeforegetrequest(request)

        ' BeginGetResponse runs on a pool thread, so the caller returns before any connection work
        ' starts.
        ThreadPool.QueueUserWorkItem(AddressOf openurlgetcore, httpstate)
    End Sub

    ''' <summary>
    ''' Starts the response. On success, a single-shot wait aborts the request if no response
    ''' arrives within parsertimeout ms, which is 15,000 with the default.
    ''' </summary>
    Private Sub openurlgetcore(ByVal state As Object)
        Dim result As IAsyncResult = Nothing
        Dim httpstate As cHTTPState
        Dim fail As Boolean

        httpstate = state

        Try
            result = httpstate.httprequest.BeginGetResponse(AddressOf responsecallback, httpstate)
        Catch ex1 As WebException
            ' Closing any response attached to the exception releases its connection.
            If ex1.Response IsNot Nothing Then
                saferesponseclose(ex1.Response)
            End If

            fail = True
        Catch ex As Exception
            fail = True
        End Try

        If fail = True Then
            If httpstate.clientcontext <> -1 Then
                onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, -2, httpstate.userdata, 0, Nothing)
            End If
        Else
            ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle(), AddressOf requesttimeoutcallback, httpstate, parsertimeout, True)
        End If
    End Sub

    ''' <summary>
    ''' Sends postdatatext as a UTF-8 body through requeststreamcallback and writecallback, then
    ''' fetches and closes the response through readresponseasync and fakeresponsecallback. Neither
    ''' the status nor the body is reported back; only URI or creation failures reach
    ''' onexecuteresult.
    ''' </summary>
    Private Sub openurlpost(ByVal clientcontext As Short, ByVal url As String, ByVal command As String, ByVal postdatatext As String, ByVal proxy As WebProxy)
        Dim result As IAsyncResult
        Dim httpstate As cHTTPState
        Dim credential As NetworkCredential
        Dim request As HttpWebRequest
        Dim uri As Uri

        Try
            uri = New Uri(url)
        Catch ex As UriFormatException
            If clientcontext <> -1 Then
                onexecuteresult(clientcontext, command, -2, Nothing, 0, Nothing)
            End If
            Return
        End Try

        Try
            request = WebRequest.Create(uri)
        Catch ex As Exception
            If clientcontext <> -1 Then
                onexecuteresult(clientcontext, command, -2, Nothing, 0, Nothing)
            End If
            Return
        End Try

        request.PreAuthenticate = allowpreauthenticate
        request.KeepAlive = parserkeepalive
        request.Method = "POST"

        request.Headers.Add("Cache-Control", "no-cache")

        allowpreauthenticate = True

        If parserusername <> "" Then
            credential = New NetworkCredential(parserusername, parserpassword)
            request.Credentials = credential
        End If

        If proxy IsNot Nothing Then request.Proxy = proxy

        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000

        httpstate = New cHTTPState(parsercachesize)
        httpstate.clientcontext = clientcontext
        httpstate.httpurl = url
        httpstate.httpcommand = command
        httpstate.postdatatext = postdatatext
        ' ContentLength must be the UTF-8 byte count, not the character count: "x=ä" is 3
        ' characters but 4 bytes.
        httpstate.data1 = Encoding.UTF8.GetBytes(postdatatext)
        httpstate.httprequest = request

        request.ContentLength = httpstate.data1.Length

        Try
            ' Even if the request stream cannot be started, the response path is still taken, and
            ' it ends by closing whatever response arrives.
            result = request.BeginGetRequestStream(AddressOf requeststreamcallback, httpstate)
        Catch ex As Exception
            readresponseasync(httpstate)
            Return
        End Try

        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle(), AddressOf requesttimeoutcallback, httpstate, parsertimeout, True)
    End Sub

    ''' <summary>
    ''' Handles the arrival of a response. A failure reports -2 to a one-off request, along with any
    ''' HTTP status the exception carries, such as 401; the main stream reports nothing and relies
    ''' on the reconnect timer. A success sets startflag for the main stream, or reports 0 with the
    ''' live response for a one-off request, before any body is read.
    ''' </summary>
    Private Sub responsecallback(ByVal ar As IAsyncResult)
        Dim httpstate As cHTTPState
        Dim fail As Boolean
        Dim response As HttpWebResponse = Nothing
        Dim fakeresponse As Boolean
        Dim httpstatus As Integer

        httpstate = ar.AsyncState

        Try
            response = httpstate.httprequest.EndGetResponse(ar)
        Catch ex1 As WebException
            If ex1.Response IsNot Nothing Then
                Dim httpresponse As HttpWebResponse

                httpresponse = ex1.Response
                httpstatus = httpresponse.StatusCode

                saferesponseclose(ex1.Response)
            End If

            fakeresponse = True
        Catch ex As Exception
            fakeresponse = True
        End Try

        If fakeresponse = True Then
            If httpstate.clientcontext <> -1 Then
                onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, -2, httpstate.userdata, httpstatus, Nothing)
            End If

            Return
        End If

        httpstate.httpresponse = response

        httpstatus = response.StatusCode

        If httpstate.clientcontext = -1 Then
            startflag = True

            onresponseheaders(response)
        Else
            onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, 0, httpstate.userdata, httpstatus, response)
        End If

        ' Without datawaitflag the body is skipped: the response closes here and
        ' executedatacallback is not called. attachcore always passes True for the main stream.
        If httpstate.datawaitflag = False Then
            saferesponseclose(response)

            Return
        End If

        Dim responsestream As Stream

        responsestream = Nothing

        Try
            responsestream = response.GetResponseStream()
        Catch ex As Exception
            fail = True
        End Try

        If fail = False Then
            Dim result As IAsyncResult = Nothing
            httpstate.httpresponsestream = responsestream

            Try
                result = responsestream.BeginRead(httpstate.data1, 0, httpstate.datasize, AddressOf readcallback, httpstate)
            Catch ex As Exception
                fail = True
            End Try

            If fail = False Then
                ' Each read gets its own single-shot 65,000 ms wait that closes the stream if the
                ' read stalls, which makes EndRead fail and ends the reading.
                ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle(), AddressOf streamtimeoutcallback, httpstate.httpresponsestream, 65000, True)
            End If
        End If

        ' On this failure a one-off request still receives executedatacallback, with length 0.
        If fail = True Then
            saferesponseclose(response)
            If httpstate.clientcontext <> -1 Then executedatacallback(httpstate.clientcontext, httpstate.httpcommand, httpstate.data2, 0, httpstate.userdata)
        End If
    End Sub

    ''' <summary>
    ''' Handles each chunk. An EndRead exception leaves readbytes at 0, so it ends the stream just
    ''' like a normal end of body.
    ''' </summary>
    Private Sub readcallback(ByVal ar As IAsyncResult)
        Dim httpstate As cHTTPState
        Dim readbytes As Integer
        Dim fail As Boolean

        httpstate = ar.AsyncState

        Try
            readbytes = httpstate.httpresponsestream.EndRead(ar)
        Catch ex As Exception
        End Try

        If readbytes > 0 Then
            ' A main-stream chunk pushes the standard reconnect timer back a full minute and goes
            ' to attachdatacallback. While parseerrorflag is set, chunks are dropped but reading
            ' continues. The next BeginRead reuses data1 as soon as attachdatacallback returns, so
            ' the callee must copy anything it keeps.
            If httpstate.clientcontext = -1 Then
                If parseerrorflag = False Then
                    timerhandle.WaitOne()
                    If standardreconnecttimer IsNot Nothing Then standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)
                    timerhandle.Set()

                    datahandle.WaitOne()
                    attachdatacallback(httpstate.data1, readbytes)
                    datahandle.Set()
                End If
            Else
                ' data2 grows by one buffer length whenever the next chunk would overflow it,
                ' which is enough since readbytes never exceeds that length. With 8192-byte
                ' buffers, dataread 8000 and readbytes 500 give 8500 > 8192, so data2 becomes
                ' 16384. Once data2 reaches MAXCACHESIZE, readbytes is zeroed and the chunk is
                ' dropped, yet the next read is still issued, draining the body.
                If httpstate.data2.Length >= MAXCACHESIZE Then
                    readbytes = 0
                Else
                    If httpstate.dataread + readbytes > httpstate.data2.Length Then
                        ReDim Preserve httpstate.data2(httpstate.data2.Length + httpstate.data1.Length - 1)
                    End If
                End If

                If readbytes > 0 Then
                    Buffer.BlockCopy(httpstate.data1, 0, httpstate.data2, httpstate.dataread, readbytes)
                    httpstate.dataread += readbytes
                End If
            End If
        Else
            ' At the end of the body or after a failed read, the stream is closed and a one-off
            ' request gets data2 with dataread valid bytes. The main stream stops here, and the
            ' reconnect timer reattaches it within a minute of its last chunk.
            safestreamclose(httpstate.httpresponsestream)

            If httpstate.clientcontext <> -1 Then executedatacallback(httpstate.clientcontext, httpstate.httpcommand, httpstate.data2, httpstate.dataread, httpstate.userdata)

            Return
        End If

        Dim result As IAsyncResult = Nothing

        Try
            result = httpstate.httpresponsestream.BeginRead(httpstate.data1, 0, httpstate.datasize, AddressOf readcallback, httpstate)
        Catch ex As Exception
            fail = True
        End Try

        If fail = False Then
            ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle(), AddressOf streamtimeoutcallback, httpstate.httpresponsestream, 65000, True)
        End If

        If fail = True Then
            safestreamclose(httpstate.httpresponsestream)
            If httpstate.clientcontext <> -1 Then executedatacallback(httpstate.clientcontext, httpstate.httpcommand, httpstate.data2, httpstate.dataread, httpstate.userdata)
        End If
    End Sub

    ''' <summary>
    ''' Timer callback for both reconnect timers. It reattaches from page1 without custom headers,
    ''' and skips the run when sharedmutex.TryEnter is False. detachcore disposes the timer that
    ''' fired, and attachcore creates new ones.
    ''' </summary>
    Private Sub reconnectcallback(ByVal state As Object)
        If sharedmutex.TryEnter() = False Then Return
        reconnecthandle.WaitOne()
        pagestatus = 0
        detachcore()
        attachcore(Nothing)
        reconnecthandle.Set()
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' First step of a POST. Failing to get or write the request stream still moves on to
    ''' readresponseasync; the write is given a 65,000 ms wait.
    ''' </summary>
    Private Sub requeststreamcallback(ByVal ar As IAsyncResult)
        Dim result As IAsyncResult = Nothing
        Dim httpstate As cHTTPState
        Dim fail As Boolean

        httpstate = ar.AsyncState

        Try
            httpstate.httprequeststream = httpstate.httprequest.EndGetRequestStream(ar)
        Catch ex As Exception
            readresponseasync(httpstate)
            Return
        End Try

        Try
            result = httpstate.httprequeststream.BeginWrite(httpstate.data1, 0, httpstate.data1.Length, AddressOf writecallback, httpstate)
        Catch ex As Exception
            fail = True
        End Try

        If fail = True Then
            safestreamclose(httpstate.httprequeststream)
            readresponseasync(httpstate)
        Else
            ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle(), AddressOf streamtimeoutcallback, httpstate.httprequeststream, 65000, True)
        End If
    End Sub

    ''' <summary>
    ''' Write errors are ignored: the stream is closed either way before the response is requested.
    ''' </summary>
    Private Sub writecallback(ByVal ar As IAsyncResult)
        Dim httpstate As cHTTPState

        httpstate = ar.AsyncState

        Try
            httpstate.httprequeststream.EndWrite(ar)
        Catch ex As Exception
        End Try

        safestreamclose(httpstate.httprequeststream)
        readresponseasync(httpstate)
    End Sub

    ''' <summary>
    ''' Requests the POST response. If it cannot start, the POST ends quietly; otherwise the usual
    ''' parsertimeout wait applies.
    ''' </summary>
    Private Sub readresponseasync(ByVal httpstate As cHTTPState)
        Dim result As IAsyncResult

        Try
            result = httpstate.httprequest.BeginGetResponse(AddressOf fakeresponsecallback, httpstate)
        Catch ex1 As WebException
            If ex1.Response IsNot Nothing Then saferesponseclose(ex1.Response)
            Return
        Catch ex As Exception
            Return
        End Try

        ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle(), AddressOf requesttimeoutcallback, httpstate, parsertimeout, True)
    End Sub

    ''' <summary>
    ''' Only closes the response, or the exception's response, to free the connection; nothing is
    ''' reported.
    ''' </summary>
    Private Sub fakeresponsecallback(ByVal ar As IAsyncResult)
        Dim httpstate As cHTTPState
        Dim response As HttpWebResponse

        httpstate = ar.AsyncState

        Try
            response = httpstate.httprequest.EndGetResponse(ar)
        Catch ex1 As WebException
            If ex1.Response IsNot Nothing Then saferesponseclose(ex1.Response)
            Return
        Catch ex As Exception
            Return
        End Try

        saferesponseclose(response)
    End Sub

    ''' <summary>
    ''' Registered waits also call this when the handle is signaled, and timedout False means the
    ''' operation finished in time. On a timeout, Abort makes the pending EndGetResponse or
    ''' EndGetRequestStream throw, which routes into the failure paths above.
    ''' </summary>
    Private Sub requesttimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
        If timedout = False Then Return

        Dim httpstate As cHTTPState = state
        Try
            httpstate.httprequest.Abort()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closing a stalled stream makes the pending EndRead or EndWrite throw, ending that read or
    ''' write chain.
    ''' </summary>
    Private Sub streamtimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)
        If timedout = False Then Return

        Dim stream As Stream
        stream = state
        safestreamclose(stream)
    End Sub

    ''' <summary>
    ''' Close errors, including a missing response, are caught so cleanup on failure paths does not
    ''' throw inside a callback.
    ''' </summary>
    Private Sub saferesponseclose(ByVal response As WebResponse)
        Try
            response.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub safestreamclose(ByVal stream As Stream)
        Try
            stream.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Function composeurl(ByVal usessl As Integer, ByVal address As String, ByVal page As String) As String
        Dim host As String = address

        Dim index As Integer = address.IndexOf(":"c)
        If index > (-1) Then host = address.Substring(0, index)

        Dim url As String
        If usessl = 0 Then
            url = HTTP & address & page
        Else
            url = HTTPS & host & ":" & solrenor.cConvert.ToString(usessl) & page
        End If

        Return url
    End Function
End Class
