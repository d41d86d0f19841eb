Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Array
Imports System.Threading
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports belnotec

''' <summary>
''' Base for device parsers. One long-lived GET (client context -1) feeds attachdatacallback, and
''' one-off GET and POST commands report through onexecuteresult and executedatacallback. A stall
''' timer and an optional scheduled timer rebuild the long-lived connection.
''' </summary>
Public MustInherit Class HTTPParser

    '' HTTP and HTTPS strings
    Private Const HTTP As String = "http://"

    Private Const HTTPS As String = "https://"

    '' standard and forced reconnect intervals
    Protected Const STANDARDRECONNECTINTERVAL As Integer = 60000

    Protected Const FORCEDRECONNECTINTERVALBASE As Integer = 21600000

    '' default values for timeout and cache size
    Private Const DEFAULTTIMEOUT As Integer = 15000

    Private Const DEFAULTCACHESIZE As Integer = 8192

    ''' <summary>
    ''' 10 MiB, or 10,485,760 bytes. This caps how far a command's response buffer may grow.
    ''' </summary>
    Private Const MAXCACHESIZE As Integer = 1024 * 1024 * 10

    '' stores metadata id
    Protected metadataidproperty As Integer

    '' parser properties
    Protected parseraddress As String

    Protected parserusername As String

    Protected parserpassword As String

    Protected parsertimeout As Integer

    Protected parsercachesize As Integer

    Protected parserkeepalive As Boolean

    Protected parserusessl As Integer

    Protected parserforcereconnect As Boolean

    Protected parserdeviceid As Short

    Protected parsercertificatecallback As DeviceCertificateCallback

    '' stores parser page status and content
    Protected parserpagestatus As Integer

    Protected parserfirstpage As String

    Protected parsernextpage As String

    Protected parseerrorflag As Boolean

    '' parser attach flag
    Protected parserstartflag As Boolean

    '' holds utility objects and variables
    Private mainstate As HTTPParserState

    Private datahandle As AutoResetEvent = New AutoResetEvent(True)

    Private timerhandle As AutoResetEvent = New AutoResetEvent(True)

    Private reconnecthandle As AutoResetEvent = New AutoResetEvent(True)

    Private standardreconnecttimer As Timer

    Private forcedreconnecttimer As Timer

    Private allowpreauthenticate As Boolean

    '' holds callbacks
    Protected metadatacallback As MetaDataCallback

    ''Dictate sharing events to avoid concurrent access of http parser
    Protected sharedmutex As New CommonSharedMutex

    Protected MustOverride Sub attachdatacallback(ByVal state As HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)

    Protected MustOverride Sub executedatacallback(ByVal state As HTTPParserState, ByVal clientcontext As Short, ByVal command As String, _
                                                   ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

    ''' <summary>
    ''' Per-request state. The long-lived stream always uses mainstate, while every command gets its
    ''' own instance, so their buffers never overlap.
    ''' </summary>
    Protected class HTTPParserState

        '' how large to make buffers
        Public datasize As Integer

        '' how much data stream has been read
        Public dataread As Integer

        '' does code wait for data
        Public datawaitflag As Boolean

        '' what data is read into
        Public readdata() As Byte

        '' cached response that combine HTTP response and read data
        Public responsedata() As Byte

        '' metadata control object client context
        Public clientcontext As Short

        '' what url was called
        Public httpurl As String

        '' what command is being processed
        Public httpcommand As String

        '' web request and web response
        Public httprequest As HttpWebRequest

        Public httpresponse As HttpWebResponse

        '' web response stream and web request stream 
        Public httpresponsestream As Stream

        Public httprequeststream As Stream

        '' contains POST data for non-binary requests
        Public postdatatext As String

        '' user data
        Public userdata As Object

        ''' <summary>
        ''' Both buffers start at the same size. readdata holds one read, and responsedata is the
        ''' growing store for command responses.
        ''' </summary>
        Public Sub New(ByVal size As Integer)
            datasize = size
            ReDim readdata(datasize - 1)
            ReDim responsedata(datasize - 1)
        End Sub

    End Class

    '' creates an HTTP parser
    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, _
                   ByVal timeout As Integer, ByVal cachesize As Integer, ByVal keepalive As Boolean, _
                   ByVal usessl As Integer, ByVal forcereconnect As Boolean, ByVal deviceid As Short, _
                   ByVal callback As DeviceCertificateCallback)

        '' save information
        parseraddress = address
        parserusername = username
        parserpassword = password
        parsertimeout = timeout
        parsercachesize = cachesize
        parserkeepalive = keepalive
        parserusessl = usessl
        parserforcereconnect = forcereconnect
        parserdeviceid = deviceid
        parsercertificatecallback = callback

        '' assign default properties if not assigned
        If (parsertimeout = 0) Then parsertimeout = DEFAULTTIMEOUT
        If (parsercachesize = 0) Then parsercachesize = DEFAULTCACHESIZE

    End Sub

    '' readwrite property to set and get unique metadata identifier
    Public Property MetaDataID() As Integer

        ''' gets a value indicating the unique metadata identifier 
        Get
            Return metadataidproperty
        End Get

        ''' sets a value indicating the unique metadata identifier 
        Set(value As Integer)
            metadataidproperty = value
        End Set

    End Property

    ''' <summary>
    ''' attaches and starts http parser
    ''' </summary>
    Public Overridable Sub Attach()
        sharedmutex.Reset()
        attachcore(0, parserfirstpage, Nothing)

    End Sub

    ''' <summary>
    ''' detaches and stops http parser
    ''' </summary>
    Public Overridable Sub Detach()
        sharedmutex.ReleaseWait()
        detachcore()

    End Sub

    ''' <summary>
    ''' the parser providemetadata override sets the metadata callback
    ''' </summary>
    ''' <param name="datacallback">called when the parser receives metadata</param>
    Public Sub ProvideMetaData(ByVal datacallback As MetaDataCallback)
        Me.metadatacallback = datacallback
    End Sub

    '' core attach function to begin HTTP GET parsing
    Protected Sub attachcore(ByVal status As Integer, ByVal page As String, ByVal customheaders As WebHeaderCollection)

        '' assign page status and callback, reset error flag, setup timer
        parserpagestatus = status
        parseerrorflag = False

        ' One-shot 60,000 ms stall timer. readcallback pushes it back on every chunk of
        ' main-stream data, so it only fires after 60 s with no data.
        standardreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, System.Threading.Timeout.Infinite)

        If (parserforcereconnect = True) Then

            ' The scheduled delay is 21,600,000 ms (six hours) plus 20 ms per unit of
            ' RandomGetInt2. For example, a value of 1,000 adds 20,000 ms.
            Dim forcedreconnectrandom As Integer = 2 * CommonShared.RandomGetInt2()
            forcedreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVALBASE + (forcedreconnectrandom * 10), System.Threading.Timeout.Infinite)

        End If

        '' initialize parser state
        mainstate = New HTTPParserState(parsercachesize)

        '' open get url
        Dim url As String = composeurl(parserusessl, parseraddress, page)
        ' Context -1 marks the long-lived stream. The wait flag is True so its body is read, and
        ' the device id is never zeroed.
        openurlget(-1, url, "", parserusername, parserpassword, True, Nothing, customheaders, False)

    End Sub

    '' core detach function to stop http-related processing
    Protected Sub detachcore()

        '' get mainstate and abort request, hard close stream and response
        If (mainstate IsNot Nothing) Then
            If (mainstate.httpresponse IsNot Nothing) Then
                '' if stream has not closed, close stream
                If Not (mainstate.httpresponsestream Is Nothing) Then
                    safestreamclose(mainstate.httpresponsestream)
                End If
                '' now close response
                saferesponseclose(mainstate.httpresponse)
            ElseIf (mainstate.httprequest IsNot Nothing) Then
                Try
                    mainstate.httprequest.Abort()
                Catch ex As Exception
                End Try
            End If
        End If

        ' Taken so readcallback cannot call Change on a timer that is being disposed here.
        timerhandle.WaitOne()

        If Not (standardreconnecttimer Is Nothing) Then
            '' turn off and dispose reconnect timer
            standardreconnecttimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            standardreconnecttimer.Dispose()
            standardreconnecttimer = Nothing
        End If

        If ((parserforcereconnect = True) AndAlso Not (forcedreconnecttimer Is Nothing)) Then
            '' turn off and dispose force reconnect timer
            forcedreconnecttimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            forcedreconnecttimer.Dispose()
            forcedreconnecttimer = Nothing
        End If

        timerhandle.Set()

    End Sub

    '' core detach/attach function to effect reconnection
    Protected Sub internalreconnect(ByVal state As HTTPParserState, _
                                    ByVal status As Integer, ByVal page As String, ByVal customheaders As WebHeaderCollection)

        '' detach from current parsing state, then attach to start a new parsing activity
        If (sharedmutex.TryEnter() = True) Then
            ' If TryEnter fails, this reconnect is skipped, not retried. The handle keeps
            ' timer-driven and subclass-driven reconnects from overlapping.
            reconnecthandle.WaitOne()
            ' A state from a connection that was already replaced is ignored, so a late callback
            ' cannot tear down the newer connection. Nothing means reconnect unconditionally.
            If ((state Is mainstate) OrElse (state Is Nothing)) Then
                detachcore()
                attachcore(status, page, customheaders)
            End If
            reconnecthandle.Set()
            sharedmutex.Leave()
        End If

    End Sub

    '' execute get request for information from a network server over HTTP/HTTPS, can indicate if data is to be cached or forwarded to a callback
    Protected Sub executeget(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal waitflag As Boolean, ByVal userdata As Object, ByVal customheaders As WebHeaderCollection, ByVal canzerodeviceid As Boolean, Optional ByVal username As String = "", Optional ByVal password As String = "")

        '' compose url based on page
        Dim url As String
        Dim userstring As String
        Dim passwordstring As String

        ' An absolute URL uses only the credentials passed in. If they are empty, no credentials
        ' are sent, and the parser's own are not used.
        If ((page.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) = True) OrElse (page.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) = True)) Then

            url = page
            userstring = username
            passwordstring = password

        Else

            ' Relative pages always target this parser's device, so the certificate check always
            ' receives parserdeviceid.
            canzerodeviceid = False
            ' For a custom-protocol address, relative GETs return here without any result
            ' callback.
            If (CommonShared.IsCustomProtocol(parseraddress) > 0) Then Return
            ' composeurl appends the page directly after the host, so it must start with "/".
            If (page.StartsWith(("/"), StringComparison.OrdinalIgnoreCase) = False) Then page = "/" + page '' in case the relative url is malformed
            url = composeurl(parserusessl, parseraddress, page)

            If Not (username = "") Then
                userstring = username
                passwordstring = password
            Else
                userstring = parserusername
                passwordstring = parserpassword
            End If

        End If

        '' open get url
        openurlget(clientcontext, url, command, userstring, passwordstring, waitflag, userdata, customheaders, canzerodeviceid)

    End Sub

    '' execute post request for information from a network server over HTTP/HTTPS, data is not cached or forwarded to a callback
    Protected Sub executepost(ByVal clientcontext As Short, ByVal page As String, ByVal command As String, ByVal postdata As String, ByVal canzerodeviceid As Boolean, Optional ByVal username As String = "", Optional ByVal password As String = "")

        '' compose url based on page
        Dim url As String
        Dim userstring As String
        Dim passwordstring As String

        If ((page.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) = True) OrElse (page.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) = True)) Then

            url = page
            userstring = username
            passwordstring = password

        Else

            canzerodeviceid = False
            If (page.StartsWith(("/"), StringComparison.OrdinalIgnoreCase) = False) Then page = "/" + page '' in case the relative url is malformed
            url = composeurl(parserusessl, parseraddress, page)

            If Not (username = "") Then
                userstring = username
                passwordstring = password
            Else
                userstring = parserusername
                passwordstring = parserpassword
            End If

        End If

        '' open post url
        openurlpost(clientcontext, url, command, userstring, passwordstring, postdata, canzerodeviceid)

    End Sub

    '' allows sub-class parsers to customize the http get request before use
    Protected Overridable Sub onbeforegetrequest(ByVal request As HttpWebRequest)
        '' default do nothing

    End Sub

    '' allows sub-class parsers to retrieve HTTP headers from the initial HTTP GET response
    Protected Overridable Sub onresponseheaders(ByVal response As HttpWebResponse)
        '' default do nothing

    End Sub

    '' notifies sub-class parsers of the network response to executing a command
    Protected Overridable Sub onexecuteresult(ByVal clientcontext As Short, ByVal command As String, ByVal result As Integer, _
                                              ByVal userdata As Object, ByVal httpstatus As Integer, ByVal response As HttpWebResponse)

        ''default do nothing

    End Sub

    '' core get executing function
    Private Sub openurlget(ByVal clientcontext As Short, ByVal url As String, ByVal command As String, ByVal username As String, _
                           ByVal password As String, ByVal waitflag As Boolean, ByVal userdata As Object, _
                           ByVal customheaders As WebHeaderCollection, ByVal zerodeviceid As Boolean)

        '' create Uri, don't worry about stripping username and pw out of url for now, but keep in mind change may break some servers

        Dim urihttp As System.Uri

        Try
            urihttp = New System.Uri(url)
        Catch ex As UriFormatException
            If (clientcontext <> -1) Then
                onexecuteresult(clientcontext, command, ParserResultType.HTTPError, userdata, 0, Nothing)
            End If
            Return
        End Try

        '' create http webrequest

        Dim httprequest As System.Net.HttpWebRequest

        Try
            httprequest = CType(WebRequest.Create(urihttp), HttpWebRequest)
        Catch ex As Exception
            If (clientcontext <> -1) Then
                onexecuteresult(clientcontext, command, ParserResultType.HTTPError, userdata, 0, Nothing)
            End If
            Return
        End Try

        '' set request parameters
        httprequest.PreAuthenticate = allowpreauthenticate
        httprequest.KeepAlive = parserkeepalive
        httprequest.Headers.Add(("Cache-Control"), ("no-cache"))

        '' allow preauthenticate after first time
        allowpreauthenticate = True

        '' if username and password are provided, authenticate
        If (username <> "") Then
            Dim credentials As System.Net.NetworkCredential = New NetworkCredential(username, password)
            httprequest.Credentials = credentials
        End If

        '' add custom headers if provided
        If (customheaders IsNot Nothing) Then
            httprequest.Headers.Add(customheaders)
        End If

        '' set connection limit high
        If (httprequest.ServicePoint.ConnectionLimit <> 1000) Then httprequest.ServicePoint.ConnectionLimit = 1000

        '' set ssl certificate handler
        httprequest.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslpolicyerrors As SslPolicyErrors) (parsercertificatecallback.Invoke(If(zerodeviceid = True, CShort(0), parserdeviceid), certificate, chain, sslpolicyerrors)))

        '' get state object to pass along
        Dim state As HTTPParserState

        '' if not an event then can use mainstate, otherwise have to use a new one
        If (clientcontext = -1) Then
            state = mainstate
        Else
            state = New HTTPParserState(parsercachesize)
        End If

        '' initialize state
        state.clientcontext = clientcontext
        state.httpurl = url
        state.httpcommand = command
        state.datawaitflag = waitflag
        state.userdata = userdata
        state.httprequest = httprequest

        '' customize request before use
        onbeforegetrequest(httprequest)

        '' perform async request and get request
        System.Threading.ThreadPool.QueueUserWorkItem(AddressOf openurlgetcore, state)

    End Sub

    Private Sub openurlgetcore(ByVal state As Object)

        '' get state data
        Dim httpstate As HTTPParserState = CType(state, HTTPParserState)
        Dim ar As IAsyncResult = Nothing
        Dim errflag As Boolean

        '' perform async http request, safe abort any streams if web exception
        Try
            ar = httpstate.httprequest.BeginGetResponse(New AsyncCallback(AddressOf responsecallback), httpstate)
        Catch ex As WebException
            If Not (ex.Response Is Nothing) Then
                saferesponseclose(ex.Response)
            End If
            errflag = True
        Catch ex As Exception
            errflag = True
        End Try

        '' run event result callback
        If (errflag = True) Then
            If (httpstate.clientcontext <> -1) Then
                onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, ParserResultType.HTTPError, httpstate.userdata, 0, Nothing)
            End If
            Return
        End If

        '' setup async timeout
        ThreadPool.RegisterWaitForSingleObject(ar.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf requesttimeoutcallback), httpstate, parsertimeout, True)

    End Sub

    '' core post executing function
    Private Sub openurlpost(ByVal clientcontext As Short, ByVal url As String, ByVal command As String, ByVal username As String, _
                           ByVal password As String, ByVal postdatatext As String, ByVal zerodeviceid As Boolean)

        '' create Uri, don't worry about stripping username and pw out of url for now, but keep in mind change may break some servers

        Dim urihttp As System.Uri

        Try
            urihttp = New System.Uri(url)
        Catch ex As UriFormatException
            If (clientcontext <> -1) Then
                onexecuteresult(clientcontext, command, ParserResultType.HTTPError, Nothing, 0, Nothing)
            End If
            Return
        End Try

        '' create http webrequest

        Dim httprequest As System.Net.HttpWebRequest

        Try
            httprequest = CType(WebRequest.Create(urihttp), HttpWebRequest)
        Catch ex As Exception
            If (clientcontext <> -1) Then
                onexecuteresult(clientcontext, command, ParserResultType.HTTPError, Nothing, 0, Nothing)
            End If
            Return
        End Try

        '' set request parameters
        httprequest.PreAuthenticate = allowpreauthenticate
        httprequest.KeepAlive = parserkeepalive
        httprequest.Method = "POST"
        httprequest.Headers.Add(("Cache-Control"), ("no-cache"))

        '' allow preauthenticate after first time
        allowpreauthenticate = True

        '' if username and password are provided, authenticate
        If (username <> "") Then
            Dim credentials As System.Net.NetworkCredential = New NetworkCredential(username, password)
            httprequest.Credentials = credentials
        End If

        '' set connection limit high
        If (httprequest.ServicePoint.ConnectionLimit <> 1000) Then httprequest.ServicePoint.ConnectionLimit = 1000

        '' set ssl certificate handler
        httprequest.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslpolicyerrors As SslPolicyErrors) (parsercertificatecallback.Invoke(If(zerodeviceid = True, CShort(0), parserdeviceid), certificate, chain, sslpolicyerrors)))

        '' get state object to pass along
        Dim state As HTTPParserState

        '' initialize state
        state = New HTTPParserState(parsercachesize)
        state.clientcontext = clientcontext
        state.httpurl = url
        state.httpcommand = command
        state.postdatatext = postdatatext
        ' readdata is replaced by the UTF-8 body, while datasize keeps the cache size.
        ' ContentLength therefore uses the byte count, which differs from the string length for
        ' non-ASCII text.
        state.readdata = Encoding.UTF8.GetBytes(postdatatext)
        state.httprequest = httprequest

        '' have to set content length
        httprequest.ContentLength = state.readdata.Length

        '' perform async request and try to get response
        Dim ar As IAsyncResult

        Try
            ar = httprequest.BeginGetRequestStream(New AsyncCallback(AddressOf requeststreamcallback), state)
        Catch ex As Exception
            '' normally exception shouldn't occur, just in case
            readresponseasync(state)
            Return
        End Try

        '' setup async timeout
        ThreadPool.RegisterWaitForSingleObject(ar.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf requesttimeoutcallback), state, parsertimeout, True)

    End Sub

    '' callback from getting a response from a request
    Private Sub responsecallback(ByVal ar As IAsyncResult)

        '' get state object and get response (takes a while)
        Dim httpstate As HTTPParserState = CType(ar.AsyncState, HTTPParserState)
        Dim httpresponse As HttpWebResponse = Nothing
        Dim errflag As Boolean
        Dim httpstatus As Integer

        '' get response, safe abort any streams if webexception
        Try
            httpresponse = CType(httpstate.httprequest.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            If Not (ex.Response Is Nothing) Then
                ' The status code from an error response is passed on. Failures without a response
                ' report 0.
                httpstatus = CType(ex.Response, HttpWebResponse).StatusCode
                saferesponseclose(ex.Response)
            End If
            errflag = True
        Catch ex As Exception
            errflag = True
        End Try

        '' run event result callback
        If (errflag = True) Then
            If (httpstate.clientcontext <> -1) Then
                onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, ParserResultType.HTTPError, httpstate.userdata, httpstatus, Nothing)
            End If
            Return
        End If

        '' assign response and extract http status code
        httpstate.httpresponse = httpresponse
        httpstatus = CType(httpresponse.StatusCode, Integer)

        If (httpstate.clientcontext = -1) Then

            '' if response arrives on the same time as reconnect reset, then get ready for parser start
            parserstartflag = True

            '' retrieve response headers
            onresponseheaders(httpresponse)

        Else
            '' if once is executed
            '' notify callback of success
            onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, ParserResultType.Normal, httpstate.userdata, httpstatus, httpresponse)

        End If

        '' check if not returning data
        If (httpstate.datawaitflag = False) Then

            '' if persisted and not continuing, close response
            saferesponseclose(httpresponse)
            Return
        End If

        '' read response stream
        Dim responsestream As Stream = Nothing
        Dim errflag1 As Boolean

        Try
            responsestream = httpresponse.GetResponseStream()
        Catch ex As Exception
            errflag1 = True
        End Try

        '' perform async stream read
        Dim ar1 As IAsyncResult
        Dim errflag2 As Boolean

        If (errflag1 <> True) Then
            httpstate.httpresponsestream = responsestream

            Try
                ar1 = responsestream.BeginRead(httpstate.readdata, 0, httpstate.datasize, New AsyncCallback(AddressOf readcallback), httpstate)
            Catch ex As Exception
                errflag2 = True
            End Try

            '' setup async timeout
            If (errflag2 <> True) Then
                ' A 65,000 ms one-shot wait that closes the stream if a read hangs. This is longer
                ' than the 60,000 ms stall timer.
                ThreadPool.RegisterWaitForSingleObject(ar1.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf streamtimeoutcallback), httpstate.httpresponsestream, 65000, True)
            End If

        End If

        '' if either async stream read or async timeout fails, then close stream and response
        If ((errflag1 = True) OrElse (errflag2 = True)) Then
            saferesponseclose(httpresponse)

            '' call event
            If (httpstate.clientcontext <> -1) Then
                ' Commands whose read could not start still get a data callback, with size 0.
                executedatacallback(httpstate, httpstate.clientcontext, httpstate.httpcommand, httpstate.responsedata, 0, httpstate.userdata)
            End If
        End If

    End Sub

    '' callback from reading from a network stream
    Private Sub readcallback(ByVal ar As IAsyncResult)

        '' get state object and async result
        Dim httpstate As HTTPParserState = CType(ar.AsyncState, HTTPParserState)
        Dim bytesread As Integer

        '' end async read, safe abort of stream on exception
        Try
            ' If EndRead throws, bytesread stays 0 and the stream is handled as ended.
            bytesread = httpstate.httpresponsestream.EndRead(ar)
        Catch ex As Exception
        End Try

        '' if data is available
        If (bytesread > 0) Then

            If (httpstate.clientcontext = -1) Then
                '' pass data to parser and parse if no error condition
                If (parseerrorflag = False) Then
                    timerhandle.WaitOne()
                    If Not (standardreconnecttimer Is Nothing) Then
                        standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)
                    End If
                    timerhandle.Set()
                    ' Serializes attachdatacallback, so a subclass never parses two chunks at
                    ' once.
                    datahandle.WaitOne()
                    attachdatacallback(httpstate, httpstate.readdata, bytesread)
                    datahandle.Set()
                End If
            Else

                '' extend array if we run out of space. preventing cache overflow
                If (httpstate.responsedata.Length >= MAXCACHESIZE) Then
                    bytesread = 0
                ElseIf ((httpstate.dataread + bytesread) > httpstate.responsedata.Length) Then
                    ReDim Preserve httpstate.responsedata(httpstate.responsedata.Length + httpstate.readdata.Length - 1)
                End If
                '' buffer data from stream
                If (bytesread > 0) Then
                    Buffer.BlockCopy(httpstate.readdata, 0, httpstate.responsedata, httpstate.dataread, bytesread)
                    httpstate.dataread += bytesread
                End If

            End If

        Else '' if end of stream

            '' close stream and if parser is blocking, then unblock
            safestreamclose(httpstate.httpresponsestream)

            ' The end of the main stream triggers no reconnect here. The stall timer, last pushed
            ' back on the final data, handles it within 60 s.
            If (httpstate.clientcontext = -1) Then
                Return
            Else
                '' call event
                executedatacallback(httpstate, httpstate.clientcontext, httpstate.httpcommand, httpstate.responsedata, httpstate.dataread, httpstate.userdata)
                Return
            End If

        End If

        ' Issues the next read with the same callback. This chain continues until the stream ends
        ' or a read fails.
        Dim ar1 As IAsyncResult = Nothing
        Dim errflag As Boolean

        '' perform async stream read
        Try
            ar1 = httpstate.httpresponsestream.BeginRead(httpstate.readdata, 0, httpstate.datasize, New AsyncCallback(AddressOf readcallback), httpstate)
        Catch ex As Exception
            errflag = True
        End Try

        '' setup async timeout
        If (errflag <> True) Then
            ThreadPool.RegisterWaitForSingleObject(ar1.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf streamtimeoutcallback), httpstate.httpresponsestream, 65000, True)
        End If

        '' if async read fails then close stream and if parser is blocking then unblock
        If (errflag = True) Then
            safestreamclose(httpstate.httpresponsestream)
            ' The main stream only closes here. Commands receive whatever was buffered so far.
            If (httpstate.clientcontext <> -1) Then
                executedatacallback(httpstate, httpstate.clientcontext, httpstate.httpcommand, httpstate.responsedata, httpstate.dataread, httpstate.userdata)
            End If

        End If

    End Sub

    '' timer callback when the parser stalls or a forced reconnect is due
    Private Sub reconnectcallback(ByVal state As Object)

        '' force reconnect due to stall or scheduled reconnect
        internalreconnect(mainstate, 0, parserfirstpage, Nothing)

    End Sub

    '' callback from getting a request stream
    Private Sub requeststreamcallback(ByVal ar As IAsyncResult)

        '' get state object and get request stream and write data
        Dim httpstate As HTTPParserState = CType(ar.AsyncState, HTTPParserState)
        Dim ar1 As IAsyncResult = Nothing
        Dim errflag As Boolean

        '' get request stream
        Try
            httpstate.httprequeststream = httpstate.httprequest.EndGetRequestStream(ar)
        Catch ex As Exception
            '' normally exception shouldn't occur, just in case
            readresponseasync(httpstate)
            Return
        End Try

        '' perform async write to stream
        Try
            ar1 = httpstate.httprequeststream.BeginWrite(httpstate.readdata, 0, httpstate.readdata.Length, New AsyncCallback(AddressOf writecallback), httpstate)
        Catch ex As Exception
            errflag = True
        End Try

        '' close stream and read response
        If (errflag = True) Then
            safestreamclose(httpstate.httprequeststream)
            readresponseasync(httpstate)
            Return
        End If

        '' setup async timeout
        ThreadPool.RegisterWaitForSingleObject(ar1.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf streamtimeoutcallback), httpstate.httprequeststream, parsertimeout, True)

    End Sub

    '' callback from writing to a request stream
    Private Sub writecallback(ByVal ar As IAsyncResult)

        '' get state object end write async, no matter happens just end write
        Dim httpstate As HTTPParserState = CType(ar.AsyncState, HTTPParserState)

        '' end async write, safe abort of stream on exception
        Try
            ' Errors are ignored. The stream is closed and the response read whatever the outcome,
            ' so the command always reports.
            httpstate.httprequeststream.EndWrite(ar)
        Catch ex As Exception
        End Try

        '' close stream
        safestreamclose(httpstate.httprequeststream)

        '' read response
        readresponseasync(httpstate)

    End Sub

    '' read response from post
    Private Sub readresponseasync(ByVal httpstate As HTTPParserState)

        '' begin async read of response
        Dim ar As IAsyncResult = Nothing
        Dim errflag As Boolean

        '' begin async get response
        Try
            ' POST responses go to fakeresponsecallback, which never reads the body.
            ar = httpstate.httprequest.BeginGetResponse(New AsyncCallback(AddressOf fakeresponsecallback), httpstate)
        Catch ex As WebException
            If Not (ex.Response Is Nothing) Then
                saferesponseclose(ex.Response)
            End If
            errflag = True
        Catch ex As Exception
            errflag = True
        End Try

        '' if error then run result callback
        If (errflag = True) Then
            If (httpstate.clientcontext <> -1) Then
                onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, ParserResultType.HTTPError, httpstate.userdata, 0, Nothing)
            End If
            Return
        End If

        '' setup async timeout
        ThreadPool.RegisterWaitForSingleObject(ar.AsyncWaitHandle, New WaitOrTimerCallback(AddressOf requesttimeoutcallback), httpstate, parsertimeout, True)

    End Sub

    '' callback from reading a response from a post
    Private Sub fakeresponsecallback(ByVal ar As IAsyncResult)

        '' get state object and get response
        Dim httpstate As HTTPParserState = CType(ar.AsyncState, HTTPParserState)
        Dim httpresponse As HttpWebResponse = Nothing
        Dim errflag As Boolean

        '' get response, safe abort any streams if webexception
        Try
            httpresponse = CType(httpstate.httprequest.EndGetResponse(ar), HttpWebResponse)
        Catch ex As WebException
            If Not (ex.Response Is Nothing) Then
                saferesponseclose(ex.Response)
            End If
            errflag = True
        Catch ex As Exception
            errflag = True
        End Try

        '' run event result callback
        If (errflag = True) Then
            If (httpstate.clientcontext <> -1) Then
                onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, ParserResultType.HTTPError, httpstate.userdata, 0, Nothing)
            End If
            Return
        End If

        '' notify callback of success
        If (httpstate.clientcontext <> -1) Then
            ' The response is closed as soon as this returns, so handlers must finish with it
            ' inside the call.
            onexecuteresult(httpstate.clientcontext, httpstate.httpcommand, ParserResultType.Normal, httpstate.userdata, CType(httpresponse.StatusCode, Integer), httpresponse)
        End If

        '' close response
        saferesponseclose(httpresponse)

    End Sub

    '' call back to abort request if exceeds response timeout
    Private Sub requesttimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

        ' Only a real timeout aborts. A completed request signals the handle with timedout False.
        If (timedout = True) Then
            Dim httpstate As HTTPParserState = CType(state, HTTPParserState)
            Try
                httpstate.httprequest.Abort()
            Catch ex As Exception
            End Try
        End If

    End Sub

    '' call back to close stream if the closing of the response timed out
    Private Sub streamtimeoutcallback(ByVal state As Object, ByVal timedout As Boolean)

        If (timedout = True) Then
            Dim httpstream As Stream = CType(state, Stream)
            safestreamclose(httpstream)
        End If

    End Sub

    '' closes a response object and ignores any exceptions
    Private Sub saferesponseclose(ByVal response As WebResponse)

        Try
            ' Errors from an already closed or aborted response are swallowed.
            response.Close()
        Catch ex As Exception
        End Try

    End Sub

    '' closes a stream object and ignores any exceptions
    Private Sub safestreamclose(ByVal stream As Stream)

        Try
            stream.Close()
        Catch ex As Exception
        End Try

    End Sub

    '' composes an HTTP url
    Private Function composeurl(ByVal usessl As Integer, ByVal address As String, ByVal page As String) As String

        '' track address without port number
        Dim addressnoport = address
        ' Any port in the address is dropped only for HTTPS, where usessl itself is the port.
        Dim colonindex = address.IndexOf(":"c)
        If (colonindex > -1) Then
            addressnoport = address.Substring(0, colonindex)
        End If

        '' determine http or https url
        Dim url As String
        If (usessl = 0) Then

            '' do not redirect to ssl, plain address will be http and do not add a port number
            url = HTTP + address + page

        Else

            '' always redirect to ssl, plain address will be https and always add port number
            url = HTTPS + addressnoport + ":" + solrenor.Converter.ToString(usessl) + page

        End If

        Return url

    End Function

End Class
