Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Security.Cryptography
Imports belnotec
Imports solrenor
Imports dalbemex

''' <summary>
''' Lifecycle: construct once per device, optionally call Report, the Provide*MetaData setters,
''' SetRangeTimes and WatchQuality, then Attach; Detach ends the session and Attach may follow
''' again. Everything after Attach runs on socket, DNS, HTTP and timer callbacks, so state shared
''' between them is guarded by wait handles rather than by locks.
''' </summary>
Public Class cRTSPParser

    ''' <summary>
    ''' Raised from mediasamplehandler after the device id has been written into the sample, on
    ''' whatever thread the receiver delivers on.
    ''' </summary>
    Public Event MediaSample(ByVal deviceid As Short, ByVal sample As cSample)
    Public Event TextDocument(ByVal deviceid As Short, ByVal text As String)
    Public Event Info(ByVal data As String)
    ''' <summary>
    ''' Raised instead of rearming the standard reconnect timer when customreconnect is set, so the
    ''' owner supervises the connection itself.
    ''' </summary>
    Public Event Reset()

    Private Const RTSPPROTOCOL As String = "rtsp://"
    Private Const HTTPPROTOCOL As String = "http://"
    Private Const RTSPVER As String = "RTSP/1.0"

    ''' <summary>
    ''' Receive buffer when media goes over UDP; in that mode only control replies arrive on the TCP
    ''' socket.
    ''' </summary>
    Private Const RTSPBUFFERSIZE1 As Integer = 5120
    ''' <summary>
    ''' Larger receive buffer for TCP transports, where interleaved RTP and RTCP frames share the
    ''' control socket with the replies.
    ''' </summary>
    Private Const RTSPBUFFERSIZE2 As Integer = 40960
    ''' <summary>
    ''' Cap on accumulated header text. A header still growing past this many characters sets
    ''' parseerror, which stops the parser for that state.
    ''' </summary>
    Private Const MAXRESPONSE As Integer = 102400

    Private Const HTTPVER As String = "HTTP/1.0"

    ''' <summary>
    ''' All intervals are in milliseconds except QUALITYINTERVAL. The standard reconnect fires when
    ''' no qualifying sample arrives for 60 s; the forced one fires after 21,600,000 ms (6 h) plus a
    ''' random extra, see attachcore.
    ''' </summary>
    Private Const STANDARDRECONNECTINTERVAL As Integer = 60000
    Private Const FORCEDRECONNECTINTERVALBASE As Integer = 21600000
    Private Const DEFAULTRTSPKEEPALIVEINTERVAL As Integer = 50000
    ''' <summary>
    ''' Ping metadata period; each tick reports whether a sample of mediatype 0 arrived since the
    ''' previous tick.
    ''' </summary>
    Private Const PINGINTERVAL As Integer = 12000
    ''' <summary>
    ''' In seconds. It sets the quality timer period (times 1000) and is also the divisor that turns
    ''' the sample count into samples per second.
    ''' </summary>
    Private Const QUALITYINTERVAL As Integer = 4

    Private Const RTPHEADERSIZE As Integer = 12
    ''' <summary>
    ''' Back-channel queue limit. AudioData drops new packets while more than 40 are waiting, so at
    ''' most 41 can be queued.
    ''' </summary>
    Private Const MAXBACKPACKETCOUNT As Integer = 40

    ''' <summary>
    ''' Header values are cut at the first CR or LF after the header name.
    ''' </summary>
    Private DELIMITERS() As Char = {ControlChars.Cr, ControlChars.Lf}
    Private SPACER() As Char = {" "c}

    ''' <summary>
    ''' Carries one interleaved RTCP report through a chain of partial BeginSend calls; reportoffset
    ''' counts the bytes the socket has already accepted.
    ''' </summary>
    Private Class cRTCPSendState
        Public rtspstate As cRTSPState
        Public socket As Socket
        Public report() As Byte
        Public reportsize As Integer
        Public reportoffset As Integer
    End Class

    Private rtspbrand As Integer
    Private rtspserverid As Short

    Private rtspdeviceid As Short
    Private rtspaddress1 As String
    Private rtspport As Integer
    Private rtspusername As String
    Private rtsppassword As String
    Private rtsptransport As RTPTransport
    ''' <summary>
    ''' Six consecutive local UDP ports starting at startrtpport: 0 and 1 for video RTP/RTCP (also
    ''' used for application data), 2 and 3 for audio, 4 and 5 for the back channel. Example:
    ''' startrtpport 5000 gives ports 5000 to 5005.
    ''' </summary>
    Private rtsprtpports(5) As Integer
    Private rtspuseaudio As Boolean
    Private rtspcustomreconnect As Boolean
    Private rtsphttpport As Integer
    Private rtsphttpsport As Integer
    ''' <summary>
    ''' Name of the RTSP method used as keepalive (SET_PARAMETER or GET_PARAMETER). Any other
    ''' non-empty value starts the timer but sends nothing; an empty value disables it.
    ''' </summary>
    Private rtspkeepalive As String
    Private rtspaddress2 As String
    Private rtspparsertpextension As Boolean
    Private rtspusertcpwithhttp As Boolean
    Private rtspnoaspect As Integer
    ''' <summary>
    ''' 0 selects video/audio handling; any other value selects the application (metadata) stream
    ''' only. The value 1 also shortens the keepalive and makes the standard reconnect timer
    ''' periodic.
    ''' </summary>
    Private rtspcontents As Integer
    Private rtspbackchannel As Boolean

    ''' <summary>
    ''' Playback range as Windows file times (100 ns ticks since 1601, UTC). A start of 0 requests
    ''' live play from npt=0; a stop of 0 leaves the range open.
    ''' </summary>
    Private rtsprangestartstamp As Long
    Private rtsprangestopstamp As Long

    ''' <summary>
    ''' Host part taken from address1 after the scheme. It may be replaced by cCommon.GetNetworkPort
    ''' or stripped of a [proxy] prefix, and is reused for every request URL, including the fallback
    ''' path.
    ''' </summary>
    Private rtsphost As String
    Private rtsppath1 As String
    Private rtsppath2 As String

    Private timer As cTimer
    Private standardreconnecttimer As System.Threading.Timer
    Private forcedreconnecttimer As System.Threading.Timer
    Private parametertimer As System.Threading.Timer
    Private pingtimer As System.Threading.Timer
    ''' <summary>
    ''' Current session state. attachcore replaces it with a new cRTSPState every time, so late
    ''' callbacks still holding the old object never touch the new session.
    ''' </summary>
    Private mainstate As cRTSPState

    ''' <summary>
    ''' Enables the Info event. With it off, tryreport does nothing and closereceivers skips the
    ''' statistics.
    ''' </summary>
    Private reportflag As Boolean
    Private detachedflag As Boolean
    ''' <summary>
    ''' Held while parsertspbuffer runs, so chunks from the TCP receive callbacks and the HTTPS read
    ''' callback are parsed one at a time. It starts signalled, so it acts as a lock.
    ''' </summary>
    Private datahandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Guards the reconnect timer references between detachcore, which disposes them, and
    ''' mediasamplehandler, which rearms the standard one.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)
    Private sharedmutex As New cSharedMutex
    ''' <summary>
    ''' Serializes reconnectcore so the detachcore and attachcore of one reconnect cannot interleave
    ''' with another reconnect.
    ''' </summary>
    Private reconnecthandle As New AutoResetEvent(True)

    Private metadatacallback As MetaDataCallback
    Private metadatapingcallback As MetaDataCallback
    Private metadataqualitycallback As MetaDataCallback

    ''' <summary>
    ''' Set to 1 by mediasamplehandler for mediatype 0 samples and cleared on each ping tick.
    ''' </summary>
    Private samplecounter As Integer

    Private proxy As cProxy

    ''' <summary>
    ''' Period of the keepalive timer: DEFAULTRTSPKEEPALIVEINTERVAL, or 25 s when rtspcontents is 1.
    ''' </summary>
    Private keepaliveinterval As Integer
    ''' <summary>
    ''' Set to 1 when a 200 reply to SET_PARAMETER arrives. In application mode each periodic
    ''' reconnect tick checks and clears it, reconnecting if it is still 0.
    ''' </summary>
    Private keepaliveanswer As Integer

    ''' <summary>
    ''' Back-channel sender thread, plus its events and queue. They are created only for
    ''' back-channel sessions over TCP without HTTPS, which is why AudioData and Attach check for
    ''' Nothing.
    ''' </summary>
    Private backthread As Thread
    Private backclosehandle As ManualResetEvent
    Private backdatahandle As ManualResetEvent
    Private backqueuehandle As AutoResetEvent
    Private backpacketqueue As Queue(Of Byte())
    ''' <summary>
    ''' Set by the back thread when a socket send fails; AudioData then stops producing packets for
    ''' the rest of this parser's life.
    ''' </summary>
    Private backchannelerror As Boolean

    Private qualitytimer As System.Threading.Timer
    ''' <summary>
    ''' Count of mediatype 0 samples since the last quality tick; mediasamplehandler caps it below
    ''' Integer.MaxValue.
    ''' </summary>
    Private qualitycounter As Integer
    Private qualitywatchlevel As Integer

    ''' <summary>
    ''' Stores the configuration and derives host, paths and ports; nothing is connected until
    ''' Attach. transport is a flag set tested with And against RTPTransport values. An httpsport
    ''' above 0 switches the whole session to HTTPS request objects.
    ''' </summary>
    Public Sub New(ByVal brand As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal address1 As String, ByVal port As Integer, ByVal username As String, ByVal password As String, ByVal transport As RTPTransport, ByVal startrtpport As Integer, ByVal useaudio As Boolean, ByVal timer As cTimer, ByVal customreconnect As Boolean, ByVal httpport As Integer, ByVal httpsport As Integer, ByVal keepalive As String, ByVal address2 As String, ByVal parsertpextension As Boolean, ByVal usertcpwithhttp As Boolean, ByVal noaspect As Integer, ByVal contents As Integer, Optional ByVal backchannel As Boolean = False)
        rtspbrand = brand
        rtspserverid = serverid
        rtspdeviceid = deviceid
        rtspaddress1 = address1
        rtspport = port
        rtspusername = username
        rtsppassword = password
        rtsptransport = transport
        rtsprtpports(0) = startrtpport
        rtsprtpports(1) = startrtpport + 1
        rtsprtpports(2) = startrtpport + 2
        rtsprtpports(3) = startrtpport + 3
        rtsprtpports(4) = startrtpport + 4
        rtsprtpports(5) = startrtpport + 5
        rtspuseaudio = useaudio
        rtspcustomreconnect = customreconnect
        rtsphttpport = httpport
        rtsphttpsport = httpsport
        rtspkeepalive = keepalive
        rtspaddress2 = address2
        rtspparsertpextension = parsertpextension
        rtspusertcpwithhttp = usertcpwithhttp
        rtspnoaspect = noaspect
        rtspcontents = contents
        rtspbackchannel = backchannel
        keepaliveinterval = DEFAULTRTSPKEEPALIVEINTERVAL
        If rtspcontents = 1 Then
            keepaliveinterval = 25000
        End If
        Me.timer = timer
        parseaddress1(address1)
        parseaddress2(address2)
        ' A clear RTPOVERUDP bit means media is interleaved on the TCP control socket, the only
        ' mode in which the back channel has a thread to send through.
        Dim tcp As Boolean = (rtsptransport And RTPTransport.RTPOVERUDP) = 0
        If rtspbackchannel Then
            If tcp Then
                ' Over HTTPS there is no raw socket to write interleaved frames to, so no back
                ' thread is started and AudioData later queues nothing.
                If Not ishttpsused() Then
                    backthread = New Thread(AddressOf backthreadwork)
                    backclosehandle = New ManualResetEvent(False)
                    backdatahandle = New ManualResetEvent(False)
                    backqueuehandle = New AutoResetEvent(True)
                    backpacketqueue = New Queue(Of Byte())
                    backthread.Start()
                End If
            End If
        End If
    End Sub

    Public Sub Report(ByVal value As Boolean)
        reportflag = value
    End Sub

    ''' <summary>
    ''' Starts or restarts the session on the primary address. sharedmutex is reset and detachedflag
    ''' cleared before any callback can try a reconnect. A finished back thread is replaced, because
    ''' a .NET Thread cannot be started again after Detach has joined it.
    ''' </summary>
    Public Sub Attach()
        sharedmutex.Reset()
        detachedflag = False
        If Not backthread Is Nothing AndAlso Not backthread.IsAlive Then
            ' Clears the close signal that Detach left set; otherwise the new thread would see it
            ' and exit at once.
            backclosehandle.Reset()
            backthread = New Thread(AddressOf backthreadwork)
            backthread.Start()
        End If
        ' The ping timer only runs when this class supervises reconnects itself.
        If Not rtspcustomreconnect Then
            pingtimer = New System.Threading.Timer(AddressOf pingcallback, Nothing, PINGINTERVAL, PINGINTERVAL)
        End If
        attachcore(rtspaddress1, rtsppath1)
    End Sub

    ''' <summary>
    ''' Ends the session; repeated calls return at once until Attach runs again. The timers are
    ''' stopped first so no ping or quality callback reports during teardown. detachcore then closes
    ''' the session, and the back thread is signalled and joined. With finalclose False and brand 3,
    ''' a 250 ms pause follows the close.
    ''' </summary>
    Public Sub Detach(ByVal finalclose As Boolean)
        If detachedflag Then Return
        If Not pingtimer Is Nothing Then
            pingtimer.Change(Timeout.Infinite, Timeout.Infinite)
            pingtimer.Dispose()
            pingtimer = Nothing
        End If
        If Not qualitytimer Is Nothing Then
            qualitytimer.Change(Timeout.Infinite, Timeout.Infinite)
            qualitytimer.Dispose()
            qualitytimer = Nothing
        End If
        sharedmutex.ReleaseWait()
        detachcore()
        ' backclosehandle is index 0 of the back thread's WaitAny, so it wins even when packets
        ' are still queued. Join waits until the thread's current send has finished.
        If Not backthread Is Nothing Then
            backclosehandle.Set()
            backthread.Join()
        End If
        If Not finalclose Then
            If rtspbrand = 3 Then
                Thread.Sleep(250)
            End If
        End If
        detachedflag = True
    End Sub

    ''' <summary>
    ''' Used only by extensionhandler, for brand 5 extension data.
    ''' </summary>
    Public Sub ProvideMetaData(ByVal datacallback As MetaDataCallback)
        metadatacallback = datacallback
    End Sub

    ''' <summary>
    ''' Used by pingcallback. With Nothing, the ping ticks still clear samplecounter but report
    ''' nothing.
    ''' </summary>
    Public Sub ProvidePingMetaData(ByVal datacallback As MetaDataCallback)
        metadatapingcallback = datacallback
    End Sub

    ''' <summary>
    ''' Used by qualitycallback. With Nothing, the report is suppressed but the counter is still
    ''' reset.
    ''' </summary>
    Public Sub ProvideQualityMetaData(ByVal datacallback As MetaDataCallback)
        metadataqualitycallback = datacallback
    End Sub

    ''' <summary>
    ''' level is the threshold in samples per second. A positive level starts a 4 s periodic timer
    ''' once; a second call only updates the level. Zero or a negative level stops and disposes the
    ''' timer.
    ''' </summary>
    Public Sub WatchQuality(ByVal level As Integer)
        qualitywatchlevel = level
        If level > 0 Then
            If qualitytimer Is Nothing Then
                qualitytimer = New System.Threading.Timer(AddressOf qualitycallback, Nothing, QUALITYINTERVAL * 1000, QUALITYINTERVAL * 1000)
            End If
        Else
            If Not qualitytimer Is Nothing Then
                qualitytimer.Change(Timeout.Infinite, Timeout.Infinite)
                qualitytimer.Dispose()
                qualitytimer = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Read when PLAY is composed and when receivers are created, so call it before Attach or
    ''' before a reconnect for it to take effect.
    ''' </summary>
    Public Sub SetRangeTimes(ByVal starttimestamp As Long, ByVal stoptimestamp As Long)
        rtsprangestartstamp = starttimestamp
        rtsprangestopstamp = stoptimestamp
    End Sub

    ''' <summary>
    ''' Sends one back-channel audio buffer. It does nothing unless PLAY succeeded, no back send has
    ''' failed and installsenders created an RTP sender. Over TCP the RTP packet is wrapped in a
    ''' 4-byte interleaved header and queued for backthreadwork; example: a 172-byte RTP packet
    ''' becomes a 176-byte frame.
    ''' </summary>
    Public Sub AudioData(ByVal data() As Byte, ByVal datasize As Integer)
        Dim lstate As cRTSPState = mainstate
        If lstate Is Nothing Then Return
        If Not lstate.isplaying Then Return
        If backchannelerror Then Return
        If lstate.audiortpsender Is Nothing Then Return
        Dim packet() As Byte = lstate.audiortpsender.SendSimplePacket(data, datasize)
        ' Over UDP the sender's packet is not queued here; the interleaved path below applies only
        ' to TCP transports.
        If (rtsptransport And RTPTransport.RTPOVERUDP) = 0 Then
            Dim packetsize As Integer = packet.Length
            Dim backpacket(4 + packetsize - 1) As Byte
            ' 36 is the '$' marker of an interleaved frame. Byte 1 holds the channel from the
            ' SETUP reply, and bytes 2-3 hold the packet size written by cBit.ConvertBack2.
            backpacket(0) = 36
            backpacket(1) = lstate.audiortpchannel
            cBit.ConvertBack2(backpacket, 2, packetsize)
            Buffer.BlockCopy(packet, 0, backpacket, 4, packetsize)
            If Not ishttpsused() Then
                ' backqueuehandle is an AutoResetEvent used as a lock around the queue. Both
                ' branches must Set it again, or AudioData and the back thread would block
                ' forever.
                backqueuehandle.WaitOne()
                ' When the queue is full, the packet is dropped instead of blocking the caller.
                If backpacketqueue.Count > MAXBACKPACKETCOUNT Then
                    backqueuehandle.Set()
                Else
                    backpacketqueue.Enqueue(backpacket)
                    ' Wakes the back thread; the thread resets this event itself once the queue is
                    ' empty.
                    backdatahandle.Set()
                    backqueuehandle.Set()
                End If
            End If
        End If
    End Sub

#Region "Core routines"
    Private Sub parseaddress1(ByVal address As String)
        Dim proxyname As String = ""
        Dim netport As Integer
        Dim index1 As Integer = address.IndexOf("/"c, RTSPPROTOCOL.Length)
        If index1 = -1 Then
            rtsphost = address.Substring(RTSPPROTOCOL.Length)
            rtsppath1 = ""
        Else
            rtsphost = address.Substring(RTSPPROTOCOL.Length, index1 - RTSPPROTOCOL.Length)
            rtsppath1 = address.Substring(index1)
        End If
        netport = cCommon.GetNetworkPort(rtsphost, proxyname)
        If netport > 0 Then
            rtsphost = proxyname
            If rtspaddress1.StartsWith(HTTPPROTOCOL, StringComparison.OrdinalIgnoreCase) Then
            Else
                rtspport = netport
            End If
        End If
        ' A [proxy] prefix (7 characters) is stripped and the shared mProxy.proxy is used.
        ' attachcore then connects to the proxy host, and sendhttpget/sendhttppost put absolute
        ' http URLs in their request lines.
        If rtsphost.StartsWith("[proxy]", StringComparison.OrdinalIgnoreCase) Then
            rtsphost = rtsphost.Substring(7)
            proxy = mProxy.proxy
        End If
    End Sub

    ''' <summary>
    ''' Keeps only the path of the fallback address; host and port always come from address1. An
    ''' empty fallback yields an empty rtsppath2, which turns off every fallback reconnect, since
    ''' those require a non-empty path different from the current one.
    ''' </summary>
    Private Sub parseaddress2(ByVal address As String)
        If address = "" Then
            rtsppath2 = ""
            Return
        End If
        Dim index1 As Integer = address.IndexOf("/"c, RTSPPROTOCOL.Length)
        If index1 = -1 Then
            rtsppath2 = ""
        Else
            rtsppath2 = address.Substring(index1)
        End If
    End Sub

    ''' <summary>
    ''' Tears down mainstate. The old state's handles taken here (udphandle, keepalivehandle,
    ''' connectionhandle) are never released. Callbacks still running on that state therefore find
    ''' them busy and give up instead of installing receivers, sending keepalives or opening
    ''' sockets. TEARDOWN is sent only after a successful PLAY, and the reply gets 50 ms to arrive.
    ''' </summary>
    Private Sub detachcore()
        If mainstate Is Nothing Then Return
        ' Waits out an installreceivers or installsenders call already running, and makes the
        ' SETUP path skip installing afterwards.
        mainstate.udphandle.WaitOne()
        If Not rtspbackchannel Then
            closereceivers(mainstate)
        Else
            closesenders(mainstate)
        End If
        ' Blocks new keepalive sends and waits for one in progress, so TEARDOWN does not overlap a
        ' SET_PARAMETER or GET_PARAMETER on the socket.
        mainstate.keepalivehandle.WaitOne()
        Dim teardownsigalled As Boolean
        ' teardown is set to 1 only by a 200 reply to PLAY.
        If mainstate.teardown = 1 Then
            mainstate.cseq += 1
            mainstate.maincommand = "TEARDOWN"
            ' Clearing reconnected lets a failed TEARDOWN send try one new connection, like any
            ' other command.
            mainstate.reconnected = False
            sendcontrolcommand(mainstate)
            ' teardownhandle is set by parsertspresponsestring on a 200 TEARDOWN reply; the result
            ' feeds only the close report.
            teardownsigalled = mainstate.teardownhandle.WaitOne(50, False)
        End If
        ' Taking connectionhandle stops creatertspconnection and the HTTPS request builders from
        ' creating new sockets or requests for this state.
        mainstate.connectionhandle.WaitOne()
        If Not ishttpsused() Then
            ' Both slots are closed: slot 0 carries RTSP (or the HTTP GET), slot 1 the HTTP POST.
            ' closesocket ignores empty slots.
            closesocket(mainstate, 0)
            closesocket(mainstate, 1)
        Else
            closehttppostobjects(mainstate)
            closehttpgetobjects(mainstate)
        End If
        tryreport("Closed, teardown sent: " & mainstate.teardownused & ", teardown signalled: " & teardownsigalled & ".")
        ' Held under timerhandle so mediasamplehandler cannot rearm a timer while it is being
        ' disposed.
        timerhandle.WaitOne()
        If Not standardreconnecttimer Is Nothing Then
            standardreconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)
            standardreconnecttimer.Dispose()
            standardreconnecttimer = Nothing
        End If
        If Not forcedreconnecttimer Is Nothing Then
            forcedreconnecttimer.Change(Timeout.Infinite, Timeout.Infinite)
            forcedreconnecttimer.Dispose()
            forcedreconnecttimer = Nothing
        End If
        timerhandle.Set()
        ' attachcore creates the keepalive timer with mainstate as its state object, so the timer
        ' has to go with the session.
        If Not parametertimer Is Nothing Then
            parametertimer.Change(Timeout.Infinite, Timeout.Infinite)
            parametertimer.Dispose()
            parametertimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Ends the HTTPS POST. An open request stream is closed, and the response is then fetched and
    ''' discarded so the request completes. A request that never got its stream is aborted instead.
    ''' </summary>
    Private Sub closehttppostobjects(ByVal rtspstate As cRTSPState)
        If Not rtspstate.httppostrequeststream Is Nothing Then
            Try
                rtspstate.httppostrequeststream.Close()
            Catch ex As Exception
            End Try
            readresponseasync(rtspstate.httppostrequest)
            Return
        End If
        If Not rtspstate.httppostrequest Is Nothing Then
            Try
                rtspstate.httppostrequest.Abort()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Ends the HTTPS GET. If a response arrived, its stream and the response are closed; otherwise
    ''' the pending request is aborted. Closing the stream also ends the httpsgetreadcallback loop
    ''' through a failed read.
    ''' </summary>
    Private Sub closehttpgetobjects(ByVal rtspstate As cRTSPState)
        If Not rtspstate.httpgetresponse Is Nothing Then
            If Not rtspstate.httpgetresponsestream Is Nothing Then
                Try
                    rtspstate.httpgetresponsestream.Close()
                Catch ex As Exception
                End Try
            End If
            Try
                rtspstate.httpgetresponse.Close()
            Catch ex As Exception
            End Try
            Return
        End If
        If Not rtspstate.httpgetrequest Is Nothing Then
            Try
                rtspstate.httpgetrequest.Abort()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Shutdown throws on a socket that never connected, and that is ignored; Close always runs.
    ''' The slot keeps its closed socket until creatertspconnection replaces it.
    ''' </summary>
    Private Sub closesocket(ByVal rtspstate As cRTSPState, ByVal index As Integer)
        If Not rtspstate.rtspsockets(index) Is Nothing Then
            Try
                rtspstate.rtspsockets(index).Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
            rtspstate.rtspsockets(index).Close()
        End If
    End Sub

    ''' <summary>
    ''' Builds a fresh mainstate and starts the first step of the handshake for the given address
    ''' and path, plus the reconnect and keepalive timers. HTTPS is accepted only together with the
    ''' RTSPOVERHTTP flag; with HTTPS alone nothing is started.
    ''' </summary>
    Private Sub attachcore(ByVal address As String, ByVal path As String)
        Dim ip As IPAddress = Nothing
        If ishttpsused() Then
            If Not ishttpused() Then
                Return
            End If
        End If
        ' With UDP media only control replies arrive on the socket, so the smaller buffer is
        ' enough.
        If (rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            mainstate = New cRTSPState(RTSPBUFFERSIZE1)
        Else
            mainstate = New cRTSPState(RTSPBUFFERSIZE2)
        End If
        mainstate.rtspaddress = address
        mainstate.rtsppath = path
        mainstate.cseq = 1
        ' Over HTTPS the HttpWebRequest consumes the HTTP headers, so the parser starts directly
        ' on RTSP text (type 0). Over plain HTTP it must first read the GET reply headers itself
        ' (type 100).
        If ishttpsused() Then
            mainstate.maincommand = "GET"
            mainstate.receivetype = 0
        ElseIf ishttpused() Then
            mainstate.maincommand = "GET"
            mainstate.receivetype = 100
        Else
            mainstate.maincommand = "OPTIONS"
            mainstate.receivetype = 0
        End If
        ' Without custom reconnect, two timers start. One is a one-shot 60 s watchdog that
        ' mediasamplehandler keeps pushing back; it is skipped in application mode. The other is a
        ' one-shot forced reconnect after 6 h plus a random extra.
        If Not rtspcustomreconnect Then
            If rtspcontents <> 1 Then
                standardreconnecttimer = New System.Threading.Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, Timeout.Infinite)
            End If
            ' Example: a random value of 500,000 gives 21,600,000 + 5,000,000 = 26,600,000 ms.
            Dim forcedreconnectinterval As Integer = cCommon.RandomNextInt(1, 1000000)
            forcedreconnecttimer = New System.Threading.Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVALBASE + forcedreconnectinterval * 10, Timeout.Infinite)
        End If
        ' Application mode gets a periodic 60 s tick even with custom reconnect. reconnectcallback
        ' uses it to check keepalive answers and CSeq, not only to reconnect.
        If rtspcontents = 1 Then
            standardreconnecttimer = New System.Threading.Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, STANDARDRECONNECTINTERVAL)
        End If
        If ishttpsused() Then
            Dim requesturl As String
            Dim requesturi As System.Uri
            requesturl = "https://" & rtsphost & (If(rtsphttpsport = 443, "", ":" & cConvert.ToString(rtsphttpsport))) & mainstate.rtsppath
            Try
                requesturi = New Uri(requesturl)
            Catch ex As UriFormatException
                ' An unparsable URL leaves the session unconnected; the timers created above keep
                ' running.
                Return
            End Try
            mainstate.mainresponsestring = ""
            mainstate.rtspdatastring = ""
            createhttpgetrequest(mainstate, requesturi, False)
            tryreport("Connecting on HTTPS level...")
            sendcontrolcommand(mainstate)
        Else
            Dim idest As String
            ' With a proxy the TCP connection goes to the proxy host. The RTSP endpoint still uses
            ' rtspport, but the HTTP endpoint uses the proxy port.
            If proxy Is Nothing Then
                idest = rtsphost
            Else
                idest = proxy.host
            End If
            ' A literal address connects at once. A name is resolved asynchronously, and
            ' dnsrequestcallback then builds the same endpoints.
            If IPAddress.TryParse(idest, ip) Then
                mainstate.rtspendpoint = New IPEndPoint(ip, rtspport)
                If proxy Is Nothing Then
                    mainstate.httpendpoint = New IPEndPoint(ip, rtsphttpport)
                Else
                    mainstate.httpendpoint = New IPEndPoint(ip, proxy.port)
                End If
                creatertspconnection(mainstate)
            Else
                Try
                    Dns.BeginGetHostEntry(idest, AddressOf dnsrequestcallback, mainstate)
                Catch ex As Exception
                End Try
            End If
        End If
        ' The keepalive timer is bound to this mainstate; parametertimercallback skips its ticks
        ' until PLAY has succeeded.
        If rtspkeepalive <> "" Then
            parametertimer = New System.Threading.Timer(AddressOf parametertimercallback, mainstate, keepaliveinterval, keepaliveinterval)
        End If
    End Sub

    ''' <summary>
    ''' Prepares, but does not send, the HTTPS GET that receives the tunnelled RTSP replies.
    ''' connectionhandle is taken with a zero timeout as a try-lock, so nothing is built once
    ''' detachcore holds it. Credentials are attached only when usecredentials is set and a user
    ''' name or password is non-empty.
    ''' </summary>
    Private Sub createhttpgetrequest(ByVal rtspstate As cRTSPState, ByVal source As System.Uri, ByVal usecredentials As Boolean)
        If Not rtspstate.connectionhandle.WaitOne(0, False) Then Return
        Dim request As HttpWebRequest
        Try
            request = DirectCast(HttpWebRequest.Create(source), HttpWebRequest)
        Catch ex As Exception
            Return
        End Try
        request.ProtocolVersion = HttpVersion.Version10
        request.UserAgent = "NORTEVIO"
        request.Accept = "application/x-rtsp-tunnelled"
        request.Proxy = Nothing
        request.Headers.Add("Pragma", "no-cache")
        request.Headers.Add("Cache-Control", "no-cache")
        ' Raising the per-host connection limit keeps the long-lived GET and POST requests of many
        ' sessions to one host from queuing behind the default limit.
        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000
        If usecredentials Then
            If Not ((rtspusername = "") And (rtsppassword = "")) Then
                Dim credentials As New NetworkCredential(rtspusername, rtsppassword)
                request.Credentials = credentials
                request.PreAuthenticate = True
            End If
        End If
        rtspstate.httpgetrequest = request
        rtspstate.connectionhandle.Set()
    End Sub

    ''' <summary>
    ''' Prepares the HTTPS POST that carries the base64 RTSP requests. The large fixed
    ''' Content-Length keeps one request stream open for all commands. x-sessioncookie repeats the
    ''' cookie that sendhttpsget put on the GET, so the server can pair both halves of the tunnel.
    ''' </summary>
    Private Sub createhttppostrequest(ByVal rtspstate As cRTSPState, ByVal source As System.Uri, ByVal usecredentials As Boolean)
        If Not rtspstate.connectionhandle.WaitOne(0, False) Then Return
        Dim request As HttpWebRequest
        Try
            request = DirectCast(HttpWebRequest.Create(source), HttpWebRequest)
        Catch ex As Exception
            Return
        End Try
        request.ProtocolVersion = HttpVersion.Version10
        request.UserAgent = "NORTEVIO"
        request.ContentType = "application/x-rtsp-tunnelled"
        request.ContentLength = 32767
        request.Method = "POST"
        request.Proxy = Nothing
        request.Headers.Add("Pragma", "no-cache")
        request.Headers.Add("Cache-Control", "no-cache")
        request.Headers.Add("Expires", "Sun, 9 Jan 1972 00:00:00 GMT")
        request.Headers.Add("x-sessioncookie", rtspstate.httpguid)
        If request.ServicePoint.ConnectionLimit <> 1000 Then request.ServicePoint.ConnectionLimit = 1000
        If usecredentials Then
            If Not ((rtspusername = "") And (rtsppassword = "")) Then
                Dim credentials As New NetworkCredential(rtspusername, rtsppassword)
                request.Credentials = credentials
                request.PreAuthenticate = True
            End If
        End If
        rtspstate.httppostrequest = request
        rtspstate.connectionhandle.Set()
    End Sub

    ''' <summary>
    ''' Continues attachcore after a name lookup: the first IPv4 address becomes both endpoints. A
    ''' failed lookup, an empty list or no IPv4 address returns without connecting.
    ''' </summary>
    Private Sub dnsrequestcallback(ByVal ar As IAsyncResult)
        Dim ipaddressok As Boolean
        Dim ipaddress As IPAddress = Nothing
        Dim hostentry As IPHostEntry
        Dim rtspstate As cRTSPState = DirectCast(ar.AsyncState, cRTSPState)
        Try
            hostentry = Dns.EndGetHostEntry(ar)
        Catch ex As Exception
            Return
        End Try
        If hostentry.AddressList IsNot Nothing Then
            If UBound(hostentry.AddressList) = -1 Then Return
            For Each ipaddress In hostentry.AddressList
                If ipaddress.AddressFamily = AddressFamily.InterNetwork Then
                    ipaddressok = True
                    Exit For
                End If
            Next
            If Not ipaddressok Then Return
            rtspstate.rtspendpoint = New IPEndPoint(ipaddress, rtspport)
            If proxy Is Nothing Then
                rtspstate.httpendpoint = New IPEndPoint(ipaddress, rtsphttpport)
            Else
                rtspstate.httpendpoint = New IPEndPoint(ipaddress, proxy.port)
            End If
            creatertspconnection(rtspstate)
        End If
    End Sub

    ''' <summary>
    ''' Opens a new TCP socket in the slot the current command needs and connects it asynchronously;
    ''' rtspconnectcallback then sends maincommand. Over HTTP, any command other than GET needs the
    ''' POST socket (slot 1). A pending RTSP command is remembered and replaced by POST, so the POST
    ''' header goes first. Example: a DESCRIBE retry becomes POST, and rtspsendcallback restores
    ''' DESCRIBE once the POST header is sent.
    ''' </summary>
    Private Sub creatertspconnection(ByVal rtspstate As cRTSPState)
        If Not rtspstate.connectionhandle.WaitOne(0, False) Then Return
        Dim remote As System.Net.IPEndPoint
        Dim socketindex As Integer
        If ishttpused() Then
            If rtspstate.maincommand = "GET" Then
                socketindex = 0
            Else
                socketindex = 1
                If rtspstate.maincommand <> "POST" Then
                    rtspstate.mainrtspcommand = rtspstate.maincommand
                    rtspstate.maincommand = "POST"
                End If
            End If
        Else
            socketindex = 0
        End If
        ' The old socket in the slot is closed and all partial-parse counters are reset, because
        ' anything half-read belongs to the previous connection.
        closesocket(rtspstate, socketindex)
        rtspstate.mainresponsestring = ""
        rtspstate.rtspdatastring = ""
        rtspstate.rtspdatasize = 0
        rtspstate.rtspdataread = 0
        rtspstate.httpdatasize = 0
        rtspstate.httpdataread = 0
        rtspstate.rtspsockets(socketindex) = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        rtspstate.rtspsocketindex = socketindex
        ' Released before connecting, so a detachcore running at this point can still close the
        ' new socket.
        rtspstate.connectionhandle.Set()
        If Not ishttpused() Then
            tryreport("Connecting on RTSP level...")
            remote = rtspstate.rtspendpoint
        Else
            tryreport("Connecting on HTTP level...")
            remote = rtspstate.httpendpoint
        End If
        Dim state As New cState(rtspstate, rtspstate.rtspsockets(socketindex))
        Try
            ' Connect errors thrown here are ignored, and the session then stays unconnected.
            rtspstate.rtspsockets(socketindex).BeginConnect(remote, AddressOf rtspconnectcallback, state)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs once the connection is established. Slot 0 starts the receive loop that feeds the
    ''' parser; slot 1 (HTTP POST) only drains whatever the server sends into a 256-byte scratch
    ''' buffer. A failed connect returns silently without sending.
    ''' </summary>
    Private Sub rtspconnectcallback(ByVal ar As IAsyncResult)
        Dim rtspstate As cRTSPState
        Dim socketstate As Socket
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        socketstate = state.socketstate
        Try
            socketstate.EndConnect(ar)
        Catch ex As Exception
            Return
        End Try
        If rtspstate.rtspsocketindex = 0 Then
            Try
                socketstate.BeginReceive(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, SocketFlags.None, AddressOf rtspreceivecallback0, state)
            Catch ex As Exception
            End Try
        Else
            Try
                socketstate.BeginReceive(rtspstate.uselessbuffer, 0, 256, SocketFlags.None, AddressOf rtspreceivecallback1, state)
            Catch ex As Exception
            End Try
        End If
        sendcontrolcommand(rtspstate)
    End Sub

    ''' <summary>
    ''' Sends the HTTP GET half of the tunnel on socket index. Each GET gets a new session cookie:
    ''' the 16 GUID bytes in base64 are 24 characters, 22 after the '=' padding is trimmed.
    ''' sendhttppost reuses this cookie, so the GET must go first. A send that throws triggers one
    ''' new connection attempt, guarded by reconnected.
    ''' </summary>
    Private Sub sendhttpget(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim source As String
        Dim result As String
        Dim guid As Guid = Guid.NewGuid()
        rtspstate.httpguid = Convert.ToBase64String(guid.ToByteArray()).TrimEnd("="c)
        If proxy Is Nothing Then
            source = rtspstate.rtsppath
        Else
            ' Through a proxy, the request line carries the absolute http URL instead of just the
            ' path.
            source = HTTPPROTOCOL & rtsphost & rtspstate.rtsppath
        End If
        result = "GET " & source & " HTTP/1.0" & ControlChars.CrLf & _
                         authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                         "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                         "x-sessioncookie: " & rtspstate.httpguid & ControlChars.CrLf & _
                         "Accept: application/x-rtsp-tunnelled" & ControlChars.CrLf & _
                         "Pragma: no-cache" & ControlChars.CrLf & _
                         "Cache-Control: no-cache" & ControlChars.CrLf & _
                         ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        ' Only GET and OPTIONS set awaitingdata; parsertspbuffer ignores all data until it is
        ' True.
        rtspstate.awaitingdata = True
        Dim seconderror As Boolean
        Dim state As New cState(rtspstate, rtspstate.rtspsockets(index))
        Try
            rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
        Catch ex As Exception
            seconderror = True
        End Try
        If seconderror Then
            If Not rtspstate.reconnected Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        End If
    End Sub

    ''' <summary>
    ''' HTTPS counterpart of sendhttpget: stores a new cookie on the prepared request and starts it,
    ''' and httpsgetresponsecallback continues. A synchronous WebException only has its response
    ''' closed; no retry starts here.
    ''' </summary>
    Private Sub sendhttpsget(ByVal rtspstate As cRTSPState)
        Dim guid As Guid = Guid.NewGuid()
        rtspstate.httpguid = Convert.ToBase64String(guid.ToByteArray()).TrimEnd("="c)
        rtspstate.httpgetrequest.Headers.Add("x-sessioncookie", rtspstate.httpguid)
        rtspstate.awaitingdata = True
        Dim state As New cState(rtspstate, rtspstate.httpgetrequest)
        Try
            rtspstate.httpgetrequest.BeginGetResponse(AddressOf httpsgetresponsecallback, state)
        Catch ex1 As WebException
            If Not ex1.Response Is Nothing Then
                Try
                    ex1.Response.Close()
                Catch ex2 As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Asks for the POST request stream. On a synchronous failure the response is read and
    ''' discarded so the request finishes.
    ''' </summary>
    Private Sub sendhttpspost(ByVal rtspstate As cRTSPState)
        Dim state As New cState(rtspstate, rtspstate.httppostrequest)
        Try
            rtspstate.httppostrequest.BeginGetRequestStream(AddressOf httpspostrequestcallback, state)
        Catch ex As Exception
            readresponseasync(rtspstate.httppostrequest)
        End Try
    End Sub

    ''' <summary>
    ''' Once the POST stream is open, the RTSP handshake starts with OPTIONS written to that stream.
    ''' </summary>
    Private Sub httpspostrequestcallback(ByVal ar As IAsyncResult)
        Dim requeststate As HttpWebRequest
        Dim rtspstate As cRTSPState
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        requeststate = state.requeststate
        Try
            rtspstate.httppostrequeststream = requeststate.EndGetRequestStream(ar)
        Catch ex As Exception
            readresponseasync(requeststate)
            Return
        End Try
        rtspstate.maincommand = "OPTIONS"
        sendcontrolcommand(rtspstate)
    End Sub

    ''' <summary>
    ''' Handles the HTTPS GET reply. A 401 on a request sent without credentials, when a user name
    ''' or password is set, rebuilds the GET with credentials and resends it. Any other error on the
    ''' GET switches to the fallback path when one differs from the current path. On success the
    ''' response stream feeds the receive loop, the content type must name the RTSP tunnel, and the
    ''' POST half is then prepared and sent.
    ''' </summary>
    Private Sub httpsgetresponsecallback(ByVal ar As IAsyncResult)
        Dim exception2 As Boolean
        Dim exception3 As Boolean
        Dim streamexception As Boolean
        Dim credentials As Boolean
        Dim contenttype As String
        Dim requeststate As HttpWebRequest
        Dim responsestate As HttpWebResponse = Nothing
        Dim streamstate As IO.Stream
        Dim rtspstate As cRTSPState
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        requeststate = state.requeststate
        Dim requesturi As System.Uri
        Dim requesturl As String = "https://" & rtsphost & (If(rtsphttpsport = 443, "", ":" & cConvert.ToString(rtsphttpsport))) & rtspstate.rtsppath
        Try
            requesturi = New Uri(requesturl)
        Catch ex As UriFormatException
            Return
        End Try
        Try
            responsestate = DirectCast(requeststate.EndGetResponse(ar), HttpWebResponse)
        Catch ex1 As WebException
            exception2 = True
            If Not ex1.Response Is Nothing Then
                Dim webresponse2 As HttpWebResponse = DirectCast(ex1.Response, HttpWebResponse)
                If webresponse2.StatusCode = HttpStatusCode.Unauthorized AndAlso requeststate.Credentials Is Nothing Then
                    If Not ((rtspusername = "") And (rtsppassword = "")) Then
                        credentials = True
                    End If
                    Try
                        webresponse2.Close()
                    Catch ex2 As Exception
                    End Try
                Else
                    Try
                        webresponse2.Close()
                    Catch ex2 As Exception
                    End Try
                    ' State 1 tells reconnectcallback to use address2 and rtsppath2.
                    If rtspstate.maincommand = "GET" AndAlso rtsppath2 <> "" AndAlso rtsppath2 <> rtspstate.rtsppath Then
                        ThreadPool.QueueUserWorkItem(AddressOf reconnectcallback, 1)
                        Return
                    End If
                End If
            End If
        Catch ex As Exception
            exception2 = True
        End Try
        If exception2 Then
            If credentials Then
                ' The rebuild happens under connectionhandle, so no retry occurs once detachcore
                ' has started.
                createhttpgetrequest(rtspstate, requesturi, True)
                sendcontrolcommand(rtspstate)
            End If
            Return
        End If
        rtspstate.httpgetresponse = responsestate
        Try
            streamstate = responsestate.GetResponseStream()
        Catch ex As Exception
            streamstate = Nothing
            streamexception = True
        End Try
        If Not streamexception Then
            rtspstate.httpgetresponsestream = streamstate
            state.streamstate = streamstate
            Try
                ' Reading starts before the content type is checked. If the check then fails,
                ' parseerror makes parsertspbuffer drop everything read.
                streamstate.BeginRead(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, AddressOf httpsgetreadcallback, state)
            Catch ex As Exception
                exception3 = True
            End Try
        End If
        If streamexception Or exception3 Then
            Try
                responsestate.Close()
            Catch ex As Exception
            End Try
        Else
            Try
                contenttype = responsestate.ContentType
            Catch ex As Exception
                contenttype = ""
            End Try
            If contenttype = "" Then
                rtspstate.parseerror = True
                Return
            End If
            If contenttype.IndexOf("application/x-rtsp-tunnel", StringComparison.OrdinalIgnoreCase) = -1 Then
                rtspstate.parseerror = True
                Return
            End If
            ' The POST always carries credentials when a user name or password is configured.
            createhttppostrequest(rtspstate, requesturi, True)
            tryreport("Connecting on HTTPS level...")
            rtspstate.maincommand = "POST"
            sendcontrolcommand(rtspstate)
        End If
    End Sub

    ''' <summary>
    ''' Receive loop for the HTTPS GET stream: each chunk is parsed under datahandle, then the next
    ''' read is posted. A zero-length or failed read closes the stream and ends the loop; only a new
    ''' attach starts another.
    ''' </summary>
    Private Sub httpsgetreadcallback(ByVal ar As IAsyncResult)
        Dim readingerror As Boolean
        Dim count As Integer
        Dim streamstate As IO.Stream
        Dim rtspstate As cRTSPState
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        streamstate = state.streamstate
        Try
            count = streamstate.EndRead(ar)
        Catch ex As Exception
            count = 0
        End Try
        If count > 0 Then
            datahandle.WaitOne()
            parsertspbuffer(rtspstate, rtspstate.receivebuffer, count)
            datahandle.Set()
        Else
            Try
                streamstate.Close()
            Catch ex As Exception
            End Try
            Exit Sub
        End If
        Try
            streamstate.BeginRead(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, AddressOf httpsgetreadcallback, state)
        Catch ex As Exception
            readingerror = True
        End Try
        If readingerror Then
            Try
                streamstate.Close()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Completes a write to the HTTPS POST stream. The send lock is released whether or not the
    ''' write worked. On failure the stream is closed and the response drained.
    ''' </summary>
    Private Sub httpspostrequestwritecallback(ByVal ar As IAsyncResult)
        Dim writingerror As Boolean
        Dim rtspstate As cRTSPState
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        Dim streamstate As IO.Stream = state.streamstate
        Try
            streamstate.EndWrite(ar)
        Catch ex As Exception
            writingerror = True
        End Try
        If state.sendlock Then rtspstate.sendsynchandle.Set()
        If writingerror Then
            Try
                streamstate.Close()
            Catch ex As Exception
            End Try
            readresponseasync(rtspstate.httppostrequest)
        End If
    End Sub

    ''' <summary>
    ''' Sends the HTTP POST header on socket index. The cookie is the one sendhttpget created, so
    ''' the POST must follow the GET. After the header, rtspsendcallback sends the pending RTSP
    ''' command on the same socket.
    ''' </summary>
    Private Sub sendhttppost(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim result As String
        Dim source As String
        If proxy Is Nothing Then
            source = rtspstate.rtsppath
        Else
            source = HTTPPROTOCOL & rtsphost & rtspstate.rtsppath
        End If
        result = "POST " & source & " HTTP/1.0" & ControlChars.CrLf & _
                         authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                         "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                         "x-sessioncookie: " & rtspstate.httpguid & ControlChars.CrLf & _
                         "Content-Type: application/x-rtsp-tunnelled" & ControlChars.CrLf & _
                         "Pragma: no-cache" & ControlChars.CrLf & _
                         "Cache-Control: no-cache" & ControlChars.CrLf & _
                         "Content-Length: 32767" & ControlChars.CrLf & _
                         "Expires: Sun, 9 Jan 1972 00:00:00 GMT" & ControlChars.CrLf & _
                         ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        Dim seconderror As Boolean
        Dim state As New cState(rtspstate, rtspstate.rtspsockets(index))
        Try
            rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
        Catch ex As Exception
            seconderror = True
        End Try
        If seconderror Then
            If Not rtspstate.reconnected Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the Authorization header for the current command and dispatches to the sender for
    ''' maincommand; an unlisted name sends nothing. Digest wins over Basic when both were offered.
    ''' Socket index follows the same rule as creatertspconnection: over HTTP, GET uses slot 0 and
    ''' everything else slot 1.
    ''' </summary>
    Private Sub sendcontrolcommand(ByVal rtspstate As cRTSPState)
        Dim authenticationstring As String
        Dim socketindex As Integer
        If ishttpused() Then
            If rtspstate.maincommand = "GET" Then
                socketindex = 0
            Else
                socketindex = 1
            End If
        Else
            socketindex = 0
        End If
        If rtspstate.digestauth Then
            Dim md5provider As New MD5CryptoServiceProvider
            Dim hasha1 As Byte()
            Dim hasha2 As Byte()
            Dim hasha3 As Byte()
            Dim matrixa1 As String
            Dim matrixa2 As String
            Dim matrixa3 As String
            Dim digesturi As String
            Select Case rtspstate.maincommand
                Case "GET", "POST"
                    digesturi = rtspstate.digesthttpuri
                Case Else
                    digesturi = rtspstate.digestrtspuri
            End Select
            matrixa1 = rtspusername & ":" & rtspstate.digestrealm & ":" & rtsppassword
            matrixa2 = rtspstate.maincommand & ":" & digesturi
            hasha1 = md5provider.ComputeHash(Encoding.UTF8.GetBytes(matrixa1))
            hasha2 = md5provider.ComputeHash(Encoding.UTF8.GetBytes(matrixa2))
            matrixa3 = tohexstring(hasha1) & ":" & rtspstate.digestnonce & ":" & tohexstring(hasha2)
            hasha3 = md5provider.ComputeHash(Encoding.UTF8.GetBytes(matrixa3))
            md5provider.Clear()
            Dim hasha3hex As String = tohexstring(hasha3)
            authenticationstring = "Authorization: Digest username=" & """" & rtspusername & """" & ", realm=" & """" & rtspstate.digestrealm & """" & ", nonce=" & """" & rtspstate.digestnonce & """" & ", uri=" & """" & digesturi & """" & ", response=" & """" & hasha3hex & """"
            ' opaque is echoed only if the challenge carried one.
            If rtspstate.digestopaque <> "" Then
                authenticationstring = authenticationstring & ", opaque=" & """" & rtspstate.digestopaque & """"
            End If
        ElseIf rtspstate.basicauth Then
            Dim matrix As String = rtspusername & ":" & rtsppassword
            ' Basic: base64 of user:password in UTF-8.
            authenticationstring = "Authorization: Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(matrix))
        Else
            authenticationstring = ""
        End If
        Select Case rtspstate.maincommand
            Case "GET"
                If ishttpsused() Then
                    sendhttpsget(rtspstate)
                Else
                    sendhttpget(rtspstate, authenticationstring, socketindex)
                End If
            Case "POST"
                If ishttpsused() Then
                    sendhttpspost(rtspstate)
                Else
                    sendhttppost(rtspstate, authenticationstring, socketindex)
                End If
            Case "OPTIONS"
                sendrtspoptions(rtspstate, authenticationstring, socketindex)
            Case "DESCRIBE"
                sendrtspdescribe(rtspstate, authenticationstring, socketindex)
            Case "SETUP"
                sendrtspsetup(rtspstate, authenticationstring, socketindex)
            Case "PLAY"
                sendrtspplay(rtspstate, authenticationstring, socketindex)
            Case "SET_PARAMETER"
                sendrtspsetparameter(rtspstate, authenticationstring, socketindex)
            Case "GET_PARAMETER"
                sendrtspgetparameter(rtspstate, authenticationstring, socketindex)
            Case "TEARDOWN"
                sendrtspteardown(rtspstate, authenticationstring, socketindex)
        End Select
    End Sub

    ''' <summary>
    ''' Receive loop for socket slot 0. A zero count, which also covers a failed EndReceive, ends
    ''' the loop; no reconnect is started from here.
    ''' </summary>
    Private Sub rtspreceivecallback0(ByVal ar As IAsyncResult)
        Dim count As Integer
        Dim rtspstate As cRTSPState
        Dim socketstate As Socket
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        socketstate = state.socketstate
        Try
            count = socketstate.EndReceive(ar)
        Catch ex As Exception
        End Try
        If count > 0 Then
            ' datahandle keeps parsing single-threaded across all receive paths. The next receive
            ' is posted only after this chunk is fully parsed, since it reuses the same buffer.
            datahandle.WaitOne()
            parsertspbuffer(rtspstate, rtspstate.receivebuffer, count)
            datahandle.Set()
            Try
                socketstate.BeginReceive(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, SocketFlags.None, AddressOf rtspreceivecallback0, state)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Drains the POST socket of the HTTP tunnel. Replies arrive on the GET socket, so this data is
    ''' discarded. The loop stops when the socket closes or fails.
    ''' </summary>
    Private Sub rtspreceivecallback1(ByVal ar As IAsyncResult)
        Dim count As Integer
        Dim rtspstate As cRTSPState
        Dim socketstate As Socket
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        socketstate = state.socketstate
        Try
            count = socketstate.EndReceive(ar)
        Catch ex As Exception
        End Try
        If count = 0 Then
            Return
        End If
        Try
            socketstate.BeginReceive(rtspstate.uselessbuffer, 0, 256, SocketFlags.None, AddressOf rtspreceivecallback1, state)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Completes sends of sendbuffer; partial sends continue from sendbufferoffset. On failure it
    ''' releases the send lock if this send held it, and starts one new connection unless
    ''' reconnected is already set. When a POST header has gone out completely, the RTSP side of the
    ''' tunnel begins: OPTIONS, or the command that creatertspconnection set aside.
    ''' </summary>
    Private Sub rtspsendcallback(ByVal ar As IAsyncResult)
        Dim early As Boolean
        Dim count As Integer
        Dim rtspstate As cRTSPState
        Dim socketstate As Socket
        Dim state As cState = DirectCast(ar.AsyncState, cState)
        rtspstate = state.rtspstate
        socketstate = state.socketstate
        Try
            count = socketstate.EndSend(ar)
        Catch ex As Exception
            early = True
            If state.sendlock Then rtspstate.sendsynchandle.Set()
        End Try
        If early Then
            If Not rtspstate.reconnected Then
                rtspstate.reconnected = True
                creatertspconnection(rtspstate)
            End If
            Return
        End If
        rtspstate.sendbufferoffset += count
        If rtspstate.sendbufferoffset < rtspstate.sendbufferlength Then
            Dim seconderror As Boolean
            Try
                socketstate.BeginSend(rtspstate.sendbuffer, rtspstate.sendbufferoffset, rtspstate.sendbufferlength - rtspstate.sendbufferoffset, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                seconderror = True
                If state.sendlock Then rtspstate.sendsynchandle.Set()
            End Try
            If seconderror Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
                Return
            End If
        Else
            If state.sendlock Then rtspstate.sendsynchandle.Set()
            If (rtspstate.maincommand = "POST") Then
                rtspstate.maincommand = "OPTIONS"
                If rtspstate.mainrtspcommand <> "" Then
                    rtspstate.maincommand = rtspstate.mainrtspcommand
                    rtspstate.mainrtspcommand = ""
                End If
                ' Cleared so that a failure of the follow-up command may reconnect once more.
                rtspstate.reconnected = False
                sendcontrolcommand(rtspstate)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends OPTIONS, the first RTSP step. On socket slot 1 (HTTP POST) the whole request is
    ''' base64-encoded, as the tunnel requires. The encoded form is logged only when there is no
    ''' Authorization header, since hideauthenticator cannot mask it inside base64. Over HTTPS the
    ''' bytes go to the POST request stream instead of a socket.
    ''' </summary>
    Private Sub sendrtspoptions(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim result As String
        result = "OPTIONS rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                 "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                 authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                 "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                 ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        ' Arms the parser for the reply; the later commands rely on it staying True.
        rtspstate.awaitingdata = True
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends DESCRIBE, asking for SDP. With the back channel, the Require header asks the server to
    ''' describe its back-channel audio. parsertspbuffer type 1 reads the reply body, and
    ''' parsesdpdescription parses it.
    ''' </summary>
    Private Sub sendrtspdescribe(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim result As String
        result = "DESCRIBE rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                 "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                 "Accept: application/sdp" & ControlChars.CrLf & _
                 If(rtspbackchannel, "Require: www.onvif.org/ver20/backchannel" & ControlChars.CrLf, "") & _
                 authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                 "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                 ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends SETUP for rtspstate.setupmedia, using the URL from composesubsessionurl and the
    ''' Transport line from composetransportline. The Session header is added once the first SETUP
    ''' reply has assigned one. Brand 1 over interleaved TCP adds a Blocksize header for video once
    ''' H.264 or H.265 parameters were parsed.
    ''' </summary>
    Private Sub sendrtspsetup(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim additionalheader As String = ""
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim subsessionurl As String = composesubsessionurl(rtspstate)
        Dim transportline As String = composetransportline(rtspstate)
        If rtspbrand = 1 Then
            If rtspstate.setupmedia = "VIDEO" Then
                ' videoh265vpslist is non-Nothing as soon as verifyvideoh265payload has run, even
                ' if it then rejected the stream.
                If rtspstate.videoh264configuration IsNot Nothing OrElse rtspstate.videoh265vpslist IsNot Nothing Then
                    If (rtsptransport And RTPTransport.RTPOVERRTSP) = RTPTransport.RTPOVERRTSP Then
                        additionalheader = "Blocksize: 64000" & ControlChars.CrLf
                    End If
                End If
            End If
        End If
        Dim result As String
        result = "SETUP " & subsessionurl & " RTSP/1.0" & ControlChars.CrLf & _
                 "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                 transportline & ControlChars.CrLf & _
                 If(rtspstate.rtspsession = "", "", "Session: " & rtspstate.rtspsession & ControlChars.CrLf) & _
                 If(rtspbackchannel, "Require: www.onvif.org/ver20/backchannel" & ControlChars.CrLf, "") & _
                 authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                 "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                 additionalheader & _
                 ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends PLAY. Without a start stamp it asks for live play from npt=0.000. Otherwise it sends
    ''' an absolute clock range, clock=&lt;start&gt;-&lt;stop&gt;, with an open end when the stop
    ''' stamp is 0; convertiso8601 formats each time.
    ''' </summary>
    Private Sub sendrtspplay(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim result As String
        If rtsprangestartstamp = 0 Then
            result = "PLAY rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                     "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                     "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                     "Range: npt=0.000-" & ControlChars.CrLf & _
                     authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                     "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                     ControlChars.CrLf
        Else
            result = "PLAY rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                     "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                     "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                     "Range: clock=" & convertiso8601(rtsprangestartstamp) & "-" & If(rtsprangestopstamp > 0, convertiso8601(rtsprangestopstamp), "") & ControlChars.CrLf & _
                     authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                     "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                     ControlChars.CrLf
        End If
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Formats a file time as a compact UTC ISO 8601 stamp, yyyyMMddTHHmmssZ; fractions of a second
    ''' are dropped.
    ''' </summary>
    Private Function convertiso8601(ByVal timestamp As Long) As String
        Dim datestring As String
        Dim timestring As String
        Dim datetime As DateTime = DateTime.FromFileTimeUtc(timestamp)
        datestring = cConvert.ToString(datetime.Year) & cConvert.ToString(datetime.Month).PadLeft(2, "0"c) & cConvert.ToString(datetime.Day).PadLeft(2, "0"c)
        timestring = cConvert.ToString(datetime.Hour).PadLeft(2, "0"c) & cConvert.ToString(datetime.Minute).PadLeft(2, "0"c) & cConvert.ToString(datetime.Second).PadLeft(2, "0"c)
        convertiso8601 = datestring & "T" & timestring & "Z"
    End Function

    ''' <summary>
    ''' Sends the SET_PARAMETER keepalive. Unlike the handshake commands, it takes sendsynchandle
    ''' before writing, because it runs on the keepalive timer while RTCP reports and back-channel
    ''' frames may be using the same socket. state.sendlock tells the completion callback to release
    ''' the lock.
    ''' </summary>
    Private Sub sendrtspsetparameter(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim result As String
        result = "SET_PARAMETER rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                 "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                 "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                 authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                 "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                 ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            state.sendlock = True
            rtspstate.sendsynchandle.WaitOne()
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
                rtspstate.sendsynchandle.Set()
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            state.sendlock = True
            rtspstate.sendsynchandle.WaitOne()
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
                rtspstate.sendsynchandle.Set()
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' GET_PARAMETER keepalive, with the same send locking as sendrtspsetparameter.
    ''' </summary>
    Private Sub sendrtspgetparameter(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim result As String
        result = "GET_PARAMETER rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                 "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                 "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                 authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                 "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                 ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            state.sendlock = True
            rtspstate.sendsynchandle.WaitOne()
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
                rtspstate.sendsynchandle.Set()
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            state.sendlock = True
            rtspstate.sendsynchandle.WaitOne()
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
                rtspstate.sendsynchandle.Set()
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends TEARDOWN for the session; teardownused only feeds the close report in detachcore.
    ''' </summary>
    Private Sub sendrtspteardown(ByVal rtspstate As cRTSPState, ByVal authenticator As String, ByVal index As Integer)
        Dim early As Boolean
        Dim state As cState
        Dim earlyhttp As Boolean
        Dim result As String
        result = "TEARDOWN rtsp://" & rtsphost & rtspstate.rtsppath & " RTSP/1.0" & ControlChars.CrLf & _
                 "CSeq: " & cConvert.ToString(rtspstate.cseq) & ControlChars.CrLf & _
                 "Session: " & rtspstate.rtspsession & ControlChars.CrLf & _
                 If(rtspbackchannel, "Require: www.onvif.org/ver20/backchannel" & ControlChars.CrLf, "") & _
                 authenticator & If(authenticator <> "", ControlChars.CrLf, "") & _
                 "User-Agent: NORTEVIO" & ControlChars.CrLf & _
                 ControlChars.CrLf
        tryreport(hideauthenticator(result, authenticator))
        rtspstate.sendbuffer = Encoding.UTF8.GetBytes(result)
        If index = 1 Then
            result = Convert.ToBase64String(rtspstate.sendbuffer)
            rtspstate.sendbuffer = Encoding.ASCII.GetBytes(result)
            If authenticator = "" Then tryreport(result & ControlChars.CrLf)
        End If
        rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
        rtspstate.sendbufferoffset = 0
        rtspstate.teardownused = True
        If Not ishttpsused() Then
            state = New cState(rtspstate, rtspstate.rtspsockets(index))
            Try
                rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, AddressOf rtspsendcallback, state)
            Catch ex As Exception
                early = True
            End Try
            If early Then
                If Not rtspstate.reconnected Then
                    rtspstate.reconnected = True
                    creatertspconnection(rtspstate)
                End If
            End If
        Else
            state = New cState(rtspstate, rtspstate.httppostrequeststream)
            Try
                rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, AddressOf httpspostrequestwritecallback, state)
            Catch ex As Exception
                earlyhttp = True
            End Try
            If earlyhttp Then
                Try
                    rtspstate.httppostrequeststream.Close()
                Catch ex As Exception
                End Try
                readresponseasync(rtspstate.httppostrequest)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Masks the Authorization header in logged text; a request containing Authorization: Basic …
    ''' is logged with Authorization: *** instead.
    ''' </summary>
    Private Function hideauthenticator(ByVal text As String, ByVal authenticator As String) As String
        If authenticator = "" Then Return text
        Return text.Replace(authenticator, "Authorization: ***")
    End Function

    ''' <summary>
    ''' Consumes one received chunk, possibly over several loop passes, driven by
    ''' rtspstate.receivetype: 100 is HTTP reply headers, 101 an HTTP body skipped after a 401, 0
    ''' RTSP reply headers or a '$' frame start, 1 the RTSP body (SDP), 2 the 3 bytes after '$', and
    ''' 3 the frame payload. The state persists in rtspstate, so headers, bodies and frames split
    ''' across reads continue on the next call. parseerror stops parsing for good.
    ''' </summary>
    Private Sub parsertspbuffer(ByVal rtspstate As cRTSPState, ByVal data() As Byte, ByVal datasize As Integer)
        Dim offset As Integer
        Dim reconnectflag As Boolean
        If rtspstate.parseerror Then Return
        If Not rtspstate.awaitingdata Then Return
        Do
            Select Case rtspstate.receivetype
                Case 100
                    ' ASCII decoding yields exactly one character per byte, so string positions
                    ' map back to byte offsets in data.
                    Dim tempchar As String = Encoding.ASCII.GetString(data, offset, datasize - offset)
                    Dim i100 As Integer = rtspstate.mainresponsestring.Length
                    ' i100 is the text length before this chunk is appended; beyond MAXRESPONSE
                    ' the state is marked failed.
                    If i100 > MAXRESPONSE Then
                        rtspstate.mainresponsestring = ""
                        rtspstate.parseerror = True
                    End If
                    If Not rtspstate.parseerror Then
                        rtspstate.mainresponsestring += tempchar
                        ' The end of the headers is found by LF CR LF, the tail of a CRLF CRLF
                        ' pair.
                        Dim resultindex As Integer = rtspstate.mainresponsestring.IndexOf(ControlChars.Lf & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                        If resultindex > -1 Then
                            ' Only bytes of this chunk belong to the header, so the previous
                            ' length is subtracted. Example: 50 characters held from before, a
                            ' 100-byte chunk, terminator at 120. The header ends at 123, offset
                            ' moves by 73, and 27 bytes remain for the next pass.
                            offset += resultindex + 3 - i100
                            rtspstate.mainresponsestring = rtspstate.mainresponsestring.Substring(0, resultindex + 3)
                            parsehttpresponsestring(rtspstate, reconnectflag)
                            rtspstate.mainresponsestring = ""
                            ' After a reconnect the rest of the chunk belongs to the old
                            ' connection and is dropped.
                            If reconnectflag Then Exit Do
                        Else
                            offset = datasize
                        End If
                    End If
                Case 101
                    ' Skips the body announced by the Content-Length of a 401 reply; the GET is
                    ' then sent again on a new socket, this time authenticated.
                    Dim index101 As Integer = rtspstate.httpdatasize - rtspstate.httpdataread
                    If index101 > datasize - offset Then index101 = datasize - offset
                    offset += index101
                    rtspstate.httpdataread += index101
                    If rtspstate.httpdataread = rtspstate.httpdatasize Then
                        Select Case rtspstate.maincommand
                            Case "GET"
                                rtspstate.httpdatasize = 0
                                rtspstate.httpdataread = 0
                                rtspstate.receivetype = 100
                                creatertspconnection(rtspstate)
                                Exit Do
                        End Select
                    End If
                Case 0
                    Dim isbinary As Boolean
                    ' Only with interleaved transport can a '$' byte start a binary frame instead
                    ' of reply text.
                    If (rtsptransport And RTPTransport.RTPOVERRTSP) = RTPTransport.RTPOVERRTSP Then
                        If data(offset) = 36 Then
                            offset += 1
                            isbinary = True
                            rtspstate.receivetype = 2
                            rtspstate.binarydataoffset = 0
                        Else
                            isbinary = False
                        End If
                    End If
                    If Not isbinary Then
                        Dim tempchar As String = Encoding.ASCII.GetString(data, offset, datasize - offset)
                        Dim i100 As Integer = rtspstate.mainresponsestring.Length
                        If i100 > MAXRESPONSE Then
                            rtspstate.mainresponsestring = ""
                            rtspstate.parseerror = True
                        End If
                        If Not rtspstate.parseerror Then
                            rtspstate.mainresponsestring += tempchar
                            Dim resultindex As Integer = rtspstate.mainresponsestring.IndexOf(ControlChars.Lf & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                            If resultindex = -1 Then
                                ' CR CR LF is also accepted as a header end.
                                resultindex = rtspstate.mainresponsestring.IndexOf(ControlChars.Cr & ControlChars.Cr & ControlChars.Lf, StringComparison.OrdinalIgnoreCase)
                            End If
                            If resultindex > -1 Then
                                offset += resultindex + 3 - i100
                                rtspstate.mainresponsestring = rtspstate.mainresponsestring.Substring(0, resultindex + 3)
                                parsertspresponsestring(rtspstate)
                                rtspstate.mainresponsestring = ""
                                If reconnectflag Then Exit Do
                            Else
                                offset = datasize
                            End If
                        End If
                    End If
                Case 1
                    Dim index1 As Integer = rtspstate.rtspdatasize - rtspstate.rtspdataread
                    If index1 > datasize - offset Then index1 = datasize - offset
                    ' The body is decoded as UTF-8 piece by piece; rtspdataread counts bytes, not
                    ' characters.
                    rtspstate.rtspdatastring += Encoding.UTF8.GetString(data, offset, index1)
                    offset += index1
                    rtspstate.rtspdataread += index1
                    If rtspstate.rtspdataread = rtspstate.rtspdatasize Then
                        Select Case rtspstate.maincommand
                            Case "DESCRIBE"
                                ' A failed SDP parse still resets the body counters, but it sets
                                ' parseerror, so no SETUP is sent.
                                If Not parsesdpdescription(rtspstate, rtspstate.rtspdatastring) Then
                                    rtspstate.parseerror = True
                                End If
                                rtspstate.rtspdatastring = ""
                                rtspstate.rtspdatasize = 0
                                rtspstate.rtspdataread = 0
                                rtspstate.receivetype = 0
                                If Not rtspstate.parseerror Then
                                    rtspstate.cseq += 1
                                    rtspstate.maincommand = "SETUP"
                                    rtspstate.reconnected = False
                                    ' SETUP starts with the first subsession present, in the order
                                    ' video, audio, application; parsesdpdescription guarantees at
                                    ' least one exists.
                                    If rtspstate.videosubsessionexists Then
                                        rtspstate.setupmedia = "VIDEO"
                                    ElseIf rtspstate.audiosubsessionexists Then
                                        rtspstate.setupmedia = "AUDIO"
                                    ElseIf rtspstate.applicationsubsessionexists Then
                                        rtspstate.setupmedia = "APPLICATION"
                                    End If
                                    sendcontrolcommand(rtspstate)
                                End If
                        End Select
                    End If
                Case 2
                    ' Collects the channel (1 byte) and length (2 bytes). They may be split over
                    ' chunks, so binarydataoffset counts how many are already held.
                    Dim index2 As Integer = 3 - rtspstate.binarydataoffset
                    If index2 > datasize - offset Then index2 = datasize - offset
                    Buffer.BlockCopy(data, offset, rtspstate.binaryheader, rtspstate.binarydataoffset, index2)
                    offset += index2
                    rtspstate.binarydataoffset += index2
                    If rtspstate.binarydataoffset = 3 Then
                        rtspstate.binarychannel = rtspstate.binaryheader(0)
                        rtspstate.binarydatasize = cBit.Convert2(rtspstate.binaryheader, 1)
                        rtspstate.binarydataoffset = 0
                        ReDim rtspstate.binarydata(rtspstate.binarydatasize - 1)
                        ' Frames are accepted only on channels of subsessions already set up. Any
                        ' other channel sets parseerror, which stops all further parsing of this
                        ' state.
                        If rtspcontents = 0 Then
                            Select Case rtspstate.binarychannel
                                Case rtspstate.videortpchannel, rtspstate.videortcpchannel
                                    If rtspstate.videosubsessionsetup Then
                                        rtspstate.receivetype = 3
                                    Else
                                        rtspstate.parseerror = True
                                    End If
                                Case rtspstate.audiortpchannel, rtspstate.audiortcpchannel
                                    If rtspstate.audiosubsessionsetup Then
                                        rtspstate.receivetype = 3
                                    Else
                                        rtspstate.parseerror = True
                                    End If
                                Case Else
                                    rtspstate.parseerror = True
                            End Select
                        Else
                            Select Case rtspstate.binarychannel
                                Case rtspstate.applicationrtpchannel, rtspstate.applicationrtcpchannel
                                    If rtspstate.applicationsubsessionsetup Then
                                        rtspstate.receivetype = 3
                                    Else
                                        rtspstate.parseerror = True
                                    End If
                                Case Else
                                    rtspstate.parseerror = True
                            End Select
                        End If
                    End If
                Case 3
                    ' Copies payload until binarydatasize bytes are held. Example: a 1400-byte
                    ' frame split as 1000 + 400 bytes stays in type 3 across two calls and is
                    ' dispatched once complete.
                    Dim index3 As Integer = rtspstate.binarydatasize - rtspstate.binarydataoffset
                    If index3 > datasize - offset Then index3 = datasize - offset
                    Buffer.BlockCopy(data, offset, rtspstate.binarydata, rtspstate.binarydataoffset, index3)
                    offset += index3
                    rtspstate.binarydataoffset += index3
                    If rtspstate.binarydataoffset = rtspstate.binarydatasize Then
                        ' RTP channels go to the receiver and RTCP channels to the RTCP object;
                        ' frames for a channel whose object is Nothing are discarded.
                        If rtspcontents = 0 Then
                            Select Case rtspstate.binarychannel
                                Case rtspstate.videortpchannel
                                    If Not rtspstate.videortpreceiver Is Nothing Then rtspstate.videortpreceiver.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                Case rtspstate.videortcpchannel
                                    If Not rtspstate.videortcp Is Nothing Then rtspstate.videortcp.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                Case rtspstate.audiortpchannel
                                    If Not rtspstate.audiortpreceiver Is Nothing Then rtspstate.audiortpreceiver.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                Case rtspstate.audiortcpchannel
                                    If Not rtspstate.audiortcp Is Nothing Then rtspstate.audiortcp.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                            End Select
                        Else
                            Select Case rtspstate.binarychannel
                                Case rtspstate.applicationrtpchannel
                                    If Not rtspstate.applicationrtpreceiver Is Nothing Then rtspstate.applicationrtpreceiver.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                                Case rtspstate.applicationrtcpchannel
                                    If Not rtspstate.applicationrtcp Is Nothing Then rtspstate.applicationrtcp.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
                            End Select
                        End If
                        ' Back to type 0 for the next reply or '$' frame.
                        rtspstate.receivetype = 0
                    End If
            End Select
            If rtspstate.parseerror Then
                Exit Do
            End If
        Loop Until offset = datasize
    End Sub

    ''' <summary>
    ''' Handles one complete RTSP reply header for maincommand and advances the handshake. A status
    ''' other than 200, 401 or 407 on OPTIONS or DESCRIBE switches to the fallback path when it
    ''' differs. The CSeq must match, except for keepalive replies. A 407 is accepted but not acted
    ''' on.
    ''' </summary>
    Private Sub parsertspresponsestring(ByVal rtspstate As cRTSPState)
        Dim responsecode As Integer
        Dim cseqcode As Integer
        tryreport(rtspstate.mainresponsestring)
        If Not parsestatusline(rtspstate.mainresponsestring, "RTSP", responsecode) Then
            rtspstate.parseerror = True
            Return
        End If
        Select Case responsecode
            Case 200
            Case 401
            Case 407
            Case Else
                If rtspstate.maincommand = "OPTIONS" OrElse rtspstate.maincommand = "DESCRIBE" Then
                    If rtsppath2 <> "" AndAlso rtsppath2 <> rtspstate.rtsppath Then
                        ThreadPool.QueueUserWorkItem(AddressOf reconnectcallback, 1)
                        Exit Sub
                    End If
                End If
        End Select
        If Not parsecseqline(rtspstate.mainresponsestring, cseqcode) Then
            rtspstate.parseerror = True
            Return
        End If
        Select Case rtspstate.maincommand
            Case "SET_PARAMETER", "GET_PARAMETER"
            Case Else
                If cseqcode <> rtspstate.cseq Then
                    rtspstate.parseerror = True
                    Return
                End If
        End Select
        Select Case responsecode
            Case 200
                Select Case rtspstate.maincommand
                    Case "OPTIONS"
                        rtspstate.cseq += 1
                        rtspstate.maincommand = "DESCRIBE"
                        rtspstate.setparameterflag = False
                        rtspstate.getparameterflag = False
                        ' The method names are searched for anywhere in the reply. The result
                        ' decides whether parametertimercallback may send them later.
                        If rtspstate.mainresponsestring.IndexOf("SET_PARAMETER", StringComparison.OrdinalIgnoreCase) > -1 Then
                            rtspstate.setparameterflag = True
                        End If
                        If rtspstate.mainresponsestring.IndexOf("GET_PARAMETER", StringComparison.OrdinalIgnoreCase) > -1 Then
                            rtspstate.getparameterflag = True
                        End If
                        rtspstate.reconnected = False
                        sendcontrolcommand(rtspstate)
                    Case "DESCRIBE"
                        ' DESCRIBE must announce an SDP body with a non-zero Content-Length; the
                        ' parser then switches to type 1 to read exactly that many bytes.
                        If Not parsertspcontenttype(rtspstate, rtspstate.mainresponsestring) Then
                            rtspstate.parseerror = True
                            Return
                        End If
                        If Not parsecontentlength(rtspstate, rtspstate.mainresponsestring, "RTSP") Then
                            rtspstate.parseerror = True
                            Return
                        End If
                        parsecontentbase(rtspstate, rtspstate.mainresponsestring)
                        rtspstate.rtspdatasize = rtspstate.contentrtsplength
                        rtspstate.receivetype = 1
                    Case "SETUP"
                        Dim rtspsession As String = ""
                        ' The first SETUP stores the session id; later SETUPs must return the same
                        ' one.
                        If Not parsertspsession(rtspstate.mainresponsestring, rtspsession) Then
                            rtspstate.parseerror = True
                            Return
                        End If
                        If rtspstate.rtspsession = "" Then
                            rtspstate.rtspsession = rtspsession
                        Else
                            If rtspstate.rtspsession <> rtspsession Then
                                rtspstate.parseerror = True
                                Return
                            End If
                        End If
                        If Not parsetransport(rtspstate, rtspstate.mainresponsestring) Then
                            rtspstate.parseerror = True
                            Return
                        End If
                        If rtspcontents = 0 Then
                            If rtspstate.setupmedia = "VIDEO" Then
                                rtspstate.videosubsessionsetup = True
                            Else
                                rtspstate.audiosubsessionsetup = True
                            End If
                        Else
                            rtspstate.applicationsubsessionsetup = True
                        End If
                        ' If video is done and audio is present, SETUP for audio comes next. Exit
                        ' Select leaves only the command Select, so receiver installation waits
                        ' until the last SETUP.
                        If rtspstate.setupmedia = "VIDEO" Then
                            If rtspstate.audiosubsessionexists Then
                                rtspstate.cseq += 1
                                rtspstate.maincommand = "SETUP"
                                rtspstate.reconnected = False
                                rtspstate.setupmedia = "AUDIO"
                                sendcontrolcommand(rtspstate)
                                Exit Select
                            End If
                        End If
                        ' udphandle is taken with zero timeout. If detachcore holds it, nothing is
                        ' installed and PLAY is not sent. It is released afterwards so detachcore
                        ' can later take it.
                        If Not rtspstate.udphandle.WaitOne(0, False) Then Return
                        If Not rtspbackchannel Then
                            installreceivers(rtspstate)
                        Else
                            installsenders(rtspstate)
                        End If
                        rtspstate.udphandle.Set()
                        rtspstate.cseq += 1
                        rtspstate.maincommand = "PLAY"
                        rtspstate.reconnected = False
                        sendcontrolcommand(rtspstate)
                    Case "PLAY"
                        ' The interlocked store makes teardown visible to detachcore and the
                        ' keepalive timer on other threads. From now on, TEARDOWN is sent on close
                        ' and keepalives may go out.
                        Interlocked.Exchange(rtspstate.teardown, 1)
                        parsertpinfo(rtspstate, rtspstate.mainresponsestring)
                        rtspstate.isplaying = True
                    Case "TEARDOWN"
                        rtspstate.teardownhandle.Set()
                    Case "SET_PARAMETER"
                        ' reconnectcallback reads this in application mode as proof that the
                        ' session is alive.
                        keepaliveanswer = 1
                End Select
            Case 401
                ' One authentication retry per state: authset blocks a second one, so a wrong
                ' password leaves the session waiting instead of looping.
                If rtspusername <> "" Then
                    If Not rtspstate.authset Then
                        rtspstate.authset = True
                        If parseauthenticationheaders(rtspstate, rtspstate.mainresponsestring) Then
                            rtspstate.cseq += 1
                            rtspstate.reconnected = False
                            sendcontrolcommand(rtspstate)
                        Else
                            rtspstate.parseerror = True
                        End If
                    End If
                End If
            Case 407
        End Select
    End Sub

    ''' <summary>
    ''' Handles the HTTP GET reply of the plain-HTTP tunnel. A 200 with the tunnel content type
    ''' keeps socket 0 for RTSP replies and opens the POST socket; reconnectflag tells
    ''' parsertspbuffer to stop on this chunk. A 401 stores the challenge and reopens the GET, first
    ''' skipping the reply body when a Content-Length is given. Other statuses switch to the
    ''' fallback path when it differs.
    ''' </summary>
    Private Sub parsehttpresponsestring(ByVal rtspstate As cRTSPState, ByRef reconnectflag As Boolean)
        Dim responsecode As Integer
        tryreport(rtspstate.mainresponsestring)
        reconnectflag = False
        If Not parsestatusline(rtspstate.mainresponsestring, "HTTP", responsecode) Then
            rtspstate.parseerror = True
            Return
        End If
        Select Case responsecode
            Case 200
                Select Case rtspstate.maincommand
                    Case "GET"
                        If Not parsehttpcontenttype(rtspstate.mainresponsestring) Then
                            rtspstate.parseerror = True
                            Exit Select
                        End If
                        rtspstate.receivetype = 0
                        rtspstate.maincommand = "POST"
                        reconnectflag = True
                        creatertspconnection(rtspstate)
                    Case "POST"
                End Select
            Case 401
                If rtspusername <> "" Then
                    If Not rtspstate.authset Then
                        rtspstate.authset = True
                        If parseauthenticationheaders(rtspstate, rtspstate.mainresponsestring) Then
                            If parsecontentlength(rtspstate, rtspstate.mainresponsestring, "HTTP") Then
                                rtspstate.httpdatasize = rtspstate.contenthttplength
                                rtspstate.receivetype = 101
                            Else
                                reconnectflag = True
                                creatertspconnection(rtspstate)
                            End If
                        Else
                            rtspstate.parseerror = True
                        End If
                    End If
                End If
            Case Else
                If rtspstate.maincommand = "GET" Then
                    If rtsppath2 <> "" AndAlso rtsppath2 <> rtspstate.rtsppath Then
                        ThreadPool.QueueUserWorkItem(AddressOf reconnectcallback, 1)
                        Exit Sub
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Takes the first Content-Type header; 13 is the length of Content-Type:. Example:
    ''' Content-Type: application/sdp passes, while a value without application/sdp fails the
    ''' DESCRIBE.
    ''' </summary>
    Private Function parsertspcontenttype(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim contenttype As String

        resultindex1 = response.IndexOf("Content-Type:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If

        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If

        contenttype = response.Substring(resultindex1, resultindex2 - resultindex1)
        contenttype = contenttype.Substring(13).Trim()
        If contenttype.IndexOf("application/sdp", StringComparison.OrdinalIgnoreCase) = -1 Then
            Return False
        End If

        rtspstate.contenttype = contenttype
        Return True
    End Function

    ''' <summary>
    ''' Same extraction; any value containing application/x-rtsp-tunnel passes, which covers the
    ''' tunnelled type.
    ''' </summary>
    Private Function parsehttpcontenttype(ByVal response As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim contenttype As String

        resultindex1 = response.IndexOf("Content-Type:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If

        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If

        contenttype = response.Substring(resultindex1, resultindex2 - resultindex1)
        contenttype = contenttype.Substring(13).Trim()
        If contenttype.IndexOf("application/x-rtsp-tunnel", StringComparison.OrdinalIgnoreCase) = -1 Then
            Return False
        End If

        Return True
    End Function

    Private Function parsecontentbase(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim contentbase As String

        rtspstate.contentbase = ""

        resultindex1 = response.IndexOf("Content-Base:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If

        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If

        contentbase = response.Substring(resultindex1, resultindex2 - resultindex1)
        contentbase = contentbase.Substring(13).Trim()
        If contentbase <> "" AndAlso Not contentbase.EndsWith("/") Then
            contentbase &= "/"
        End If

        rtspstate.contentbase = contentbase
        Return True
    End Function

    ''' <summary>
    ''' Reads the second space-separated token of the first Content-Length header into a Short.
    ''' Example: Content-Length: 512 gives 512. Zero, a missing value or one that cCommon.ParseValue
    ''' rejects fails. protocol picks which length field is written.
    ''' </summary>
    Private Function parsecontentlength(ByVal rtspstate As cRTSPState, ByVal response As String, ByVal protocol As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim contentlength As String
        Dim stringparts() As String
        Dim length As Short

        resultindex1 = response.IndexOf("Content-Length:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If

        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If

        contentlength = response.Substring(resultindex1, resultindex2 - resultindex1)
        stringparts = contentlength.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 1 Then
            Return False
        End If

        If Not cCommon.ParseValue(stringparts(1), length) Then
            Return False
        End If
        If length = 0 Then
            Return False
        End If

        If protocol = "RTSP" Then
            rtspstate.contentrtsplength = length
        End If
        If protocol = "HTTP" Then
            rtspstate.contenthttplength = length
        End If
        Return True
    End Function

    ''' <summary>
    ''' Scans every WWW-Authenticate header. Basic needs a realm= token. Digest needs a quoted nonce
    ''' and realm, with opaque optional, and also sets the two digest URIs. Returns True if any
    ''' header was accepted; a malformed header returns the result so far. Later headers of a type
    ''' overwrite earlier ones. Example: Digest realm="cam", nonce="abc" gives realm cam and nonce
    ''' abc.
    ''' </summary>
    Private Function parseauthenticationheaders(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        Dim stringparts() As String
        Dim authenticationline As String
        Dim authenticationtype As String
        Dim resultindex1 As Integer
        Dim resultindex2 As Integer
        Dim result As Boolean
        resultindex1 = response.IndexOf("WWW-Authenticate:", StringComparison.OrdinalIgnoreCase)
        Do While resultindex1 > -1
            resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
            If resultindex2 = -1 Then
                Return result
            End If
            authenticationline = response.Substring(resultindex1, resultindex2 - resultindex1)
            stringparts = authenticationline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
            If UBound(stringparts) < 1 Then
                Return result
            End If
            authenticationtype = stringparts(1).ToUpperInvariant()
            Select Case authenticationtype
                Case "BASIC"
                    If UBound(stringparts) < 2 Then Return result
                    If Not stringparts(2).StartsWith("realm=", StringComparison.OrdinalIgnoreCase) Then Return result
                    rtspstate.basicauth = True
                    result = True
                Case "DIGEST"
                    Dim nonceindex1, nonceindex2 As Integer
                    Dim realmindex1, realmindex2 As Integer
                    nonceindex1 = authenticationline.IndexOf("nonce=" & """", StringComparison.OrdinalIgnoreCase)
                    If nonceindex1 = -1 Then
                        Return result
                    End If
                    nonceindex2 = authenticationline.IndexOf("""", nonceindex1 + 7)
                    If nonceindex2 = -1 Then
                        Return result
                    End If
                    ' 7 is the length of nonce=" including the opening quote; the value runs to
                    ' the next quote.
                    rtspstate.digestnonce = authenticationline.Substring(nonceindex1 + 7, nonceindex2 - nonceindex1 - 7)
                    realmindex1 = authenticationline.IndexOf("realm=" & """", StringComparison.OrdinalIgnoreCase)
                    If realmindex1 = -1 Then
                        Return result
                    End If
                    realmindex2 = authenticationline.IndexOf("""", realmindex1 + 7)
                    If realmindex2 = -1 Then
                        Return result
                    End If
                    rtspstate.digestrealm = authenticationline.Substring(realmindex1 + 7, realmindex2 - realmindex1 - 7)
                    rtspstate.digestauth = True
                    rtspstate.digestrtspuri = RTSPPROTOCOL & rtsphost & rtspstate.rtsppath
                    rtspstate.digesthttpuri = HTTPPROTOCOL & rtsphost & rtspstate.rtsppath
                    result = True
                    Dim opaquestringindex1, opaquestringindex2 As Integer
                    opaquestringindex1 = authenticationline.IndexOf("opaque=" & """", StringComparison.OrdinalIgnoreCase)
                    If Not opaquestringindex1 = -1 Then
                        opaquestringindex2 = authenticationline.IndexOf("""", opaquestringindex1 + 8)
                        If Not opaquestringindex2 = -1 Then
                            ' 8 is the length of opaque=" with its quote.
                            rtspstate.digestopaque = authenticationline.Substring(opaquestringindex1 + 8, opaquestringindex2 - opaquestringindex1 - 8)
                        End If
                    End If
            End Select
            resultindex1 = response.IndexOf("WWW-Authenticate:", resultindex2, StringComparison.OrdinalIgnoreCase)
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Checks the first line: it needs at least three tokens, the first starting with the protocol
    ''' and a slash, the second a number. Example: HTTP/1.0 401 Unauthorized with protocol HTTP
    ''' gives 401.
    ''' </summary>
    Private Function parsestatusline(ByVal response As String, ByVal protocol As String, ByRef responsecode As Integer) As Boolean
        Dim resultindex As Integer
        Dim statusline As String
        Dim status As Short
        Dim stringparts() As String

        resultindex = response.IndexOfAny(DELIMITERS)
        If resultindex = -1 Then
            Return False
        End If
        statusline = response.Substring(0, resultindex)
        stringparts = statusline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 2 Then
            Return False
        End If
        If Not stringparts(0).StartsWith(protocol & "/", StringComparison.OrdinalIgnoreCase) Then
            Return False
        End If
        If Not cCommon.ParseValue(stringparts(1), status) Then
            Return False
        End If
        responsecode = status
        Return True
    End Function

    ''' <summary>
    ''' Reads the number after the first CSeq: header; CSeq: 3 gives 3.
    ''' </summary>
    Private Function parsecseqline(ByVal response As String, ByRef cseqcode As Integer) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim cseqline As String
        Dim stringparts() As String
        Dim cseq As Integer
        resultindex1 = response.IndexOf("CSeq:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If
        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If
        cseqline = response.Substring(resultindex1, resultindex2 - resultindex1)
        stringparts = cseqline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 1 Then
            Return False
        End If
        If Not cCommon.ParseValue(stringparts(1), cseq) Then
            Return False
        End If
        cseqcode = cseq
        Return True
    End Function

    ''' <summary>
    ''' Two lowercase hex digits per byte, as digest authentication expects; a 16-byte MD5 gives 32
    ''' characters.
    ''' </summary>
    Private Function tohexstring(ByVal data() As Byte) As String
        Dim result As String = ""
        For index As Integer = 0 To UBound(data)
            result &= data(index).ToString("x2")
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads the DESCRIBE body into per-media payload, rtpmap, fmtp and control values, and the
    ''' first line must be v=. Normally the first parseable m=video, m=audio and m=application lines
    ''' are used. In back-channel mode video and application are ignored and every m=audio line is
    ''' collected. Each media's attributes are read up to the next m= line, keeping the first
    ''' rtpmap, fmtp and control. A media its verify function rejects is dropped, and the method
    ''' fails if none is left.
    ''' </summary>
    Private Function parsesdpdescription(ByVal rtspstate As cRTSPState, ByVal sdpdescription As String) As Boolean
        Dim videopayload As Integer
        Dim audiopayload As Integer
        Dim applicationpayload As Integer
        Dim sendonly As Boolean

        Dim resultindex As Integer = -1
        Dim originindex As Integer = -1
        Dim sessionindex As Integer = -1
        Dim timeindex As Integer = -1
        Dim videoindex As Integer = -1
        Dim audioindex As Integer = -1
        Dim applicationindex As Integer = -1
        Dim audiotrackinfo As Dictionary(Of Integer, Integer) = Nothing
        If rtspbackchannel Then
            audiotrackinfo = New Dictionary(Of Integer, Integer)
        End If

        Dim videortpmap As String = ""
        Dim videofmtp As String = ""
        Dim videocontrol As String = ""
        Dim audiortpmap As String = ""
        Dim audiofmtp As String = ""
        Dim audiocontrol As String = ""
        Dim applicationrtpmap As String = ""
        Dim applicationfmtp As String = ""
        Dim applicationcontrol As String = ""

        tryreport("Received SDP description." & ControlChars.CrLf & sdpdescription)

        ' Splitting on CR and LF with empty entries removed handles CRLF, LF and CR line ends
        ' alike; leading blanks are then trimmed.
        Dim stringparts() As String = sdpdescription.Split(DELIMITERS, StringSplitOptions.RemoveEmptyEntries)
        Dim sdpdescriptionlines As New List(Of String)
        For index As Integer = 0 To UBound(stringparts)
            stringparts(index) = stringparts(index).TrimStart
            If stringparts(index) <> "" Then sdpdescriptionlines.Add(stringparts(index))
        Next

        For index As Integer = 0 To sdpdescriptionlines.Count - 1
            If sdpdescriptionlines(index).StartsWith("v=") Then
                If resultindex = -1 Then resultindex = index
                Continue For
            End If
            If sdpdescriptionlines(index).StartsWith("o=") Then
                If originindex = -1 Then originindex = index
                Continue For
            End If
            If sdpdescriptionlines(index).StartsWith("s=") Then
                If sessionindex = -1 Then sessionindex = index
                Continue For
            End If
            If sdpdescriptionlines(index).StartsWith("t=") Then
                If timeindex = -1 Then timeindex = index
                Continue For
            End If
            If sdpdescriptionlines(index).StartsWith("m=video") Then
                If videoindex = -1 Then
                    If Not rtspbackchannel Then
                        If parsesdpmvideoline(sdpdescriptionlines(index), videopayload) Then
                            videoindex = index
                            Continue For
                        End If
                    End If
                End If
            End If
            If sdpdescriptionlines(index).StartsWith("m=audio") Then
                If rtspbackchannel Then
                    If parsesdpmaudioline(sdpdescriptionlines(index), audiopayload) Then
                        audioindex = index
                        ' Keyed by line index, so each audio track's attributes can be scanned
                        ' from its own m= line.
                        audiotrackinfo.Add(index, audiopayload)
                        Continue For
                    End If
                Else
                    If audioindex = -1 Then
                        If parsesdpmaudioline(sdpdescriptionlines(index), audiopayload) Then
                            audioindex = index
                            Continue For
                        End If
                    End If
                End If
            End If
            If sdpdescriptionlines(index).StartsWith("m=application") Then
                If applicationindex = -1 Then
                    If Not rtspbackchannel Then
                        If parsesdpmapplicationline(sdpdescriptionlines(index), applicationpayload) Then
                            applicationindex = index
                            Continue For
                        End If
                    End If
                End If
            End If
        Next

        If audioindex > -1 Then
            ' Audio turned off by configuration is dropped before the checks, so a stream with
            ' only audio then fails.
            If rtspuseaudio = False Then audioindex = -1
        End If

        ' resultindex 0 means the very first line is v=.
        If resultindex = 0 Then
            If rtspcontents = 0 Then
                'Normal case
                If videoindex = -1 AndAlso audioindex = -1 Then
                    Return False
                End If
            Else
                If applicationindex = -1 Then
                    Return False
                End If
            End If
        Else
            Return False
        End If

        If videoindex > -1 Then
            For index As Integer = videoindex + 1 To sdpdescriptionlines.Count - 1
                If sdpdescriptionlines(index).StartsWith("m=") Then
                    Exit For
                End If
                Dim matchstring As String = "a=rtpmap:" & cConvert.ToString(videopayload)
                If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                    If videortpmap = "" Then
                        videortpmap = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                    End If
                    Continue For
                End If
                matchstring = "a=fmtp:" & cConvert.ToString(videopayload)
                If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                    If videofmtp = "" Then
                        videofmtp = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                    End If
                    Continue For
                End If
                matchstring = "a=control:"
                If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                    If videocontrol = "" Then
                        videocontrol = sdpdescriptionlines(index).Substring(matchstring.Length).Trim
                    End If
                    Continue For
                End If
            Next
        End If

        If audioindex > -1 Then
            If Not rtspbackchannel Then
                For index As Integer = audioindex + 1 To sdpdescriptionlines.Count - 1
                    If sdpdescriptionlines(index).StartsWith("m=") Then
                        Exit For
                    End If
                    Dim matchstring As String = "a=rtpmap:" & cConvert.ToString(audiopayload)
                    If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                        If audiortpmap = "" Then
                            audiortpmap = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                        End If
                        Continue For
                    End If
                    matchstring = "a=fmtp:" & cConvert.ToString(audiopayload)
                    If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                        If audiofmtp = "" Then
                            audiofmtp = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                        End If
                        Continue For
                    End If
                    matchstring = "a=control:"
                    If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                        If audiocontrol = "" Then
                            audiocontrol = sdpdescriptionlines(index).Substring(matchstring.Length).Trim
                        End If
                        Continue For
                    End If
                Next
            Else
                For Each audiotrack As KeyValuePair(Of Integer, Integer) In audiotrackinfo
                    audiortpmap = ""
                    audiofmtp = ""
                    audiocontrol = ""
                    Dim trackindex As Integer = audiotrack.Key
                    audiopayload = audiotrack.Value
                    ' Only PCMU tracks (payload 0) are considered. The first one marked a=sendonly
                    ' is taken and the loop stops, so the attribute values left over are those of
                    ' that track.
                    If audiopayload = 0 Then
                        For index As Integer = trackindex + 1 To sdpdescriptionlines.Count - 1
                            If sdpdescriptionlines(index).StartsWith("m=") Then
                                Exit For
                            End If
                            Dim matchstring As String = "a=rtpmap:" & cConvert.ToString(audiopayload)
                            If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                                If audiortpmap = "" Then
                                    audiortpmap = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                                End If
                                Continue For
                            End If
                            matchstring = "a=fmtp:" & cConvert.ToString(audiopayload)
                            If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                                If audiofmtp = "" Then
                                    audiofmtp = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                                End If
                                Continue For
                            End If
                            matchstring = "a=control:"
                            If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                                If audiocontrol = "" Then
                                    audiocontrol = sdpdescriptionlines(index).Substring(matchstring.Length).Trim
                                End If
                                Continue For
                            End If
                            matchstring = "a=sendonly"
                            If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                                sendonly = True
                            End If
                        Next
                        If sendonly Then
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        If applicationindex > -1 Then
            For index As Integer = applicationindex + 1 To sdpdescriptionlines.Count - 1
                If sdpdescriptionlines(index).StartsWith("m=") Then
                    Exit For
                End If
                Dim matchstring As String = "a=rtpmap:" & cConvert.ToString(applicationpayload)
                If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                    If applicationrtpmap = "" Then
                        applicationrtpmap = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                    End If
                    Continue For
                End If
                matchstring = "a=fmtp:" & cConvert.ToString(applicationpayload)
                If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                    If applicationfmtp = "" Then
                        applicationfmtp = sdpdescriptionlines(index).Substring(matchstring.Length).TrimStart
                    End If
                    Continue For
                End If
                matchstring = "a=control:"
                If sdpdescriptionlines(index).StartsWith(matchstring, StringComparison.OrdinalIgnoreCase) Then
                    If applicationcontrol = "" Then
                        applicationcontrol = sdpdescriptionlines(index).Substring(matchstring.Length).Trim
                    End If
                    Continue For
                End If
            Next
        End If

        If rtspcontents = 0 Then
            'Normal case
            If videoindex > -1 Then
                If audioindex > -1 Then
                    ' When both video and audio are present, at least one of them must carry a
                    ' control attribute.
                    If videocontrol = "" AndAlso audiocontrol = "" Then
                        Return False
                    End If
                End If
            End If
        Else
            If applicationcontrol = "" Then
                Return False
            End If
        End If

        If videoindex > -1 Then
            rtspstate.videosubsessionexists = True
            rtspstate.videopayload = videopayload
            rtspstate.videortpmap = videortpmap
            rtspstate.videofmtp = videofmtp
            rtspstate.videocontrol = videocontrol
        End If
        Dim audiooperational As Boolean
        If Not rtspbackchannel Then
            audiooperational = (audioindex > -1)
        Else
            audiooperational = sendonly
        End If
        If audiooperational Then
            rtspstate.audiosubsessionexists = True
            rtspstate.audiopayload = audiopayload
            rtspstate.audiortpmap = audiortpmap
            rtspstate.audiofmtp = audiofmtp
            rtspstate.audiocontrol = audiocontrol
        End If
        If applicationindex > -1 Then
            rtspstate.applicationsubsessionexists = True
            rtspstate.applicationpayload = applicationpayload
            rtspstate.applicationrtpmap = applicationrtpmap
            rtspstate.applicationfmtp = applicationfmtp
            rtspstate.applicationcontrol = applicationcontrol
        End If
        rtspstate.sdpdescription = sdpdescription
        If rtspstate.videosubsessionexists Then
            If Not verifyvideopayload(rtspstate) Then
                rtspstate.videosubsessionexists = False
            End If
        End If
        If rtspstate.audiosubsessionexists Then
            If Not verifyaudiopayload(rtspstate) Then
                rtspstate.audiosubsessionexists = False
            End If
        End If
        If rtspstate.applicationsubsessionexists Then
            If Not verifyapplicationpayload(rtspstate) Then
                rtspstate.applicationsubsessionexists = False
            End If
        End If
        If Not rtspstate.videosubsessionexists AndAlso Not rtspstate.audiosubsessionexists AndAlso Not rtspstate.applicationsubsessionexists Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Parses lines such as m=video 0 RTP/AVP 96: four tokens, profile RTP/AVP, and the first
    ''' format number, 96, becomes the payload. Further formats are ignored.
    ''' </summary>
    Private Function parsesdpmvideoline(ByVal sdpline As String, ByRef payload As Integer) As Boolean
        Dim stringparts() As String
        Dim payloadnumber As Integer
        stringparts = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 3 Then Return False
        If stringparts(2).ToUpperInvariant() <> "RTP/AVP" Then Return False
        If Not cCommon.ParseValue(stringparts(3), payloadnumber) Then Return False
        payload = payloadnumber
        Return True
    End Function

    ''' <summary>
    ''' Same rules for m=audio; m=audio 0 RTP/AVP 0 gives payload 0.
    ''' </summary>
    Private Function parsesdpmaudioline(ByVal sdpline As String, ByRef payload As Integer) As Boolean
        Dim stringparts() As String
        Dim payloadnumber As Integer
        stringparts = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 3 Then Return False
        If stringparts(2).ToUpperInvariant() <> "RTP/AVP" Then Return False
        If Not cCommon.ParseValue(stringparts(3), payloadnumber) Then Return False
        payload = payloadnumber
        Return True
    End Function

    ''' <summary>
    ''' Same rules for m=application.
    ''' </summary>
    Private Function parsesdpmapplicationline(ByVal sdpline As String, ByRef payload As Integer) As Boolean
        Dim stringparts() As String
        Dim payloadnumber As Integer
        stringparts = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 3 Then Return False
        If stringparts(2).ToUpperInvariant() <> "RTP/AVP" Then Return False
        If Not cCommon.ParseValue(stringparts(3), payloadnumber) Then Return False
        payload = payloadnumber
        Return True
    End Function

    Private Function composesubsessionurl(ByVal rtspstate As cRTSPState) As String
        Select Case rtspstate.setupmedia
            Case "VIDEO"
                If rtspstate.videocontrol = "" Then
                    Return rtspstate.rtspaddress
                ElseIf rtspstate.videocontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
                    Return rtspstate.videocontrol
                ElseIf rtspstate.contentbase <> "" Then
                    Return rtspstate.contentbase & rtspstate.videocontrol.TrimStart("/"c)
                Else
                    Dim questionmarkindex As Integer = rtspstate.rtspaddress.LastIndexOf("?"c)
                    If questionmarkindex = -1 Then
                        Return rtspstate.rtspaddress.TrimEnd("/"c) & "/" & rtspstate.videocontrol.TrimStart("/"c)
                    Else
                        Return rtspstate.rtspaddress.Insert(questionmarkindex, "/" & rtspstate.videocontrol.TrimStart("/"c))
                    End If
                End If
            Case "AUDIO"
                If rtspstate.audiocontrol = "" Then
                    Return rtspstate.rtspaddress
                ElseIf rtspstate.audiocontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
                    Return rtspstate.audiocontrol
                ElseIf rtspstate.contentbase <> "" Then
                    Return rtspstate.contentbase & rtspstate.audiocontrol.TrimStart("/"c)
                Else
                    Dim questionmarkindex As Integer = rtspstate.rtspaddress.LastIndexOf("?"c)
                    If questionmarkindex = -1 Then
                        Return rtspstate.rtspaddress.TrimEnd("/"c) & "/" & rtspstate.audiocontrol.TrimStart("/"c)
                    Else
                        Return rtspstate.rtspaddress.Insert(questionmarkindex, "/" & rtspstate.audiocontrol.TrimStart("/"c))
                    End If
                End If
            Case "APPLICATION"
                If rtspstate.applicationcontrol = "" Then
                    Return rtspstate.rtspaddress
                ElseIf rtspstate.applicationcontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
                    Return rtspstate.applicationcontrol
                ElseIf rtspstate.contentbase <> "" Then
                    Return rtspstate.contentbase & rtspstate.applicationcontrol.TrimStart("/"c)
                Else
                    Dim questionmarkindex As Integer = rtspstate.rtspaddress.LastIndexOf("?"c)
                    If questionmarkindex = -1 Then
                        Return rtspstate.rtspaddress.TrimEnd("/"c) & "/" & rtspstate.applicationcontrol.TrimStart("/"c)
                    Else
                        Return rtspstate.rtspaddress.Insert(questionmarkindex, "/" & rtspstate.applicationcontrol.TrimStart("/"c))
                    End If
                End If
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' Builds the Transport header. UDP asks for a client port pair from rtsprtpports: 0-1 for
    ''' video and application, 2-3 for audio, 4-5 for the back channel. Example: start port 5000 and
    ''' audio give client_port=5002-5003. TCP asks for interleaved channels 0-1 for video, the back
    ''' channel and application, and 2-3 for audio.
    ''' </summary>
    Private Function composetransportline(ByVal rtpsstate As cRTSPState) As String
        Dim portindex As Integer
        Dim transportstring As String = "Transport: "
        If (rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            If rtspcontents = 0 Then
                If rtpsstate.setupmedia = "VIDEO" Then
                    portindex = 0
                Else
                    portindex = 2
                End If
                If rtspbackchannel Then
                    portindex = 4
                End If
            Else
                portindex = 0
            End If
            transportstring &= "RTP/AVP;unicast;client_port="
            transportstring &= cConvert.ToString(rtsprtpports(portindex)) & "-" & cConvert.ToString(rtsprtpports(portindex + 1))
        Else
            transportstring &= "RTP/AVP/TCP;unicast;interleaved="
            If rtspcontents = 0 Then
                If Not rtspbackchannel Then
                    If rtpsstate.setupmedia = "VIDEO" Then
                        transportstring &= "0-1"
                    Else
                        transportstring &= "2-3"
                    End If
                Else
                    transportstring &= "0-1"
                End If
            Else
                transportstring &= "0-1"
            End If
        End If
        Return transportstring
    End Function

    ''' <summary>
    ''' Extracts the session id without its parameters: Session: 47112344;timeout=60 gives 47112344.
    ''' 8 is the length of Session:. An empty id fails.
    ''' </summary>
    Private Function parsertspsession(ByVal response As String, ByRef session As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim sessionline As String

        resultindex1 = response.IndexOf("Session:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If

        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If

        sessionline = response.Substring(resultindex1, resultindex2 - resultindex1)
        sessionline = sessionline.Substring(8).Trim()
        resultindex1 = sessionline.IndexOf(";"c)
        If resultindex1 > -1 Then
            sessionline = sessionline.Substring(0, resultindex1).TrimEnd()
        End If
        If sessionline = "" Then
            Return False
        End If
        session = sessionline
        Return True
    End Function

    ''' <summary>
    ''' Checks the Transport header of the SETUP reply against the requested mode and stores ports,
    ''' channels and SSRC for setupmedia. UDP needs an RTP/AVP or RTP/AVP/UDP unicast line whose
    ''' server_port is one port or a range within 1..65535. TCP needs RTP/AVP/TCP with two different
    ''' interleaved channels up to 255. The values of the unused mode stay 0.
    ''' </summary>
    Private Function parsetransport(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim transportline As String
        Dim serverportstring1 As String
        Dim serverportstringparts() As String
        Dim serverportnumber1, serverportnumber2 As Integer
        Dim channelstring As String
        Dim channelstringparts() As String
        Dim channelnumber1, channelnumber2 As Short
        Dim ssrc As String
        Dim nossrc As Boolean

        resultindex1 = response.IndexOf("Transport:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If
        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If
        transportline = response.Substring(resultindex1, resultindex2 - resultindex1)
        transportline = transportline.Substring(10).Trim()
        If transportline = "" Then
            Return False
        End If
        If (rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            If transportline.StartsWith("RTP/AVP;", StringComparison.OrdinalIgnoreCase) _
            Or transportline.StartsWith("RTP/AVP/UDP;", StringComparison.OrdinalIgnoreCase) Then
                'OK
            Else
                Return False
            End If
            If transportline.IndexOf("unicast", StringComparison.OrdinalIgnoreCase) = -1 Then
                Return False
            End If
            serverportstring1 = ""
            If Not parseparameter(transportline, "server_port", serverportstring1) Then
                Return False
            End If
            ' A single server port leaves the RTCP port at 0. Example: server_port=6970-6971 gives
            ' 6970 and 6971.
            If serverportstring1.IndexOf("-"c) = -1 Then
                If Not cCommon.ParseValue(serverportstring1, serverportnumber1) Then
                    Return False
                End If
                If serverportnumber1 = 0 Or serverportnumber1 > 65535 Then
                    Return False
                End If
                serverportnumber2 = 0
            Else
                serverportstringparts = serverportstring1.Split(New [Char]() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
                If UBound(serverportstringparts) <> 1 Then
                    Return False
                End If
                If Not cCommon.ParseValue(serverportstringparts(0), serverportnumber1) Then
                    Return False
                End If
                If Not cCommon.ParseValue(serverportstringparts(1), serverportnumber2) Then
                    Return False
                End If
                If serverportnumber1 = 0 Or serverportnumber1 > 65535 Then
                    Return False
                End If
                If serverportnumber2 = 0 Or serverportnumber2 > 65535 Then
                    Return False
                End If
            End If
        Else
            If transportline.StartsWith("RTP/AVP/TCP;", StringComparison.OrdinalIgnoreCase) Then
                'OK
            Else
                Return False
            End If
            channelstring = ""
            If Not parseparameter(transportline, "interleaved", channelstring) Then
                Return False
            End If
            channelstringparts = channelstring.Split(New [Char]() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
            If UBound(channelstringparts) <> 1 Then
                Return False
            End If
            If Not cCommon.ParseValue(channelstringparts(0), channelnumber1) Then
                Return False
            End If
            If Not cCommon.ParseValue(channelstringparts(1), channelnumber2) Then
                Return False
            End If
            If channelnumber1 > 255 Or channelnumber2 > 255 Then
                Return False
            End If
            If channelnumber1 = channelnumber2 Then
                Return False
            End If
        End If
        ssrc = ""
        ' ssrc is optional. A value not exactly 8 characters long is kept as empty; an 8-character
        ' value must be hex, or the SETUP fails.
        If Not parseparameter(transportline, "ssrc", ssrc) Then
            nossrc = True
        End If
        If Not nossrc Then
            If ssrc.Length <> 8 Then
                ssrc = ""
            End If
            If ssrc <> "" Then
                If Not cCommon.IsHex(ssrc) Then
                    Return False
                End If
            End If
        End If
        If rtspcontents = 0 Then
            If rtspstate.setupmedia = "VIDEO" Then
                rtspstate.videotransportssrc = ssrc
                rtspstate.videoserverports(0) = serverportnumber1
                rtspstate.videoserverports(1) = serverportnumber2
                rtspstate.videortpchannel = CByte(channelnumber1)
                rtspstate.videortcpchannel = CByte(channelnumber2)
            Else
                rtspstate.audiotransportssrc = ssrc
                rtspstate.audioserverports(0) = serverportnumber1
                rtspstate.audioserverports(1) = serverportnumber2
                rtspstate.audiortpchannel = CByte(channelnumber1)
                rtspstate.audiortcpchannel = CByte(channelnumber2)
            End If
        Else
            rtspstate.applicationtransportssrc = ssrc
            rtspstate.applicationserverports(0) = serverportnumber1
            rtspstate.applicationserverports(1) = serverportnumber2
            rtspstate.applicationrtpchannel = CByte(channelnumber1)
            rtspstate.applicationrtcpchannel = CByte(channelnumber2)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Keeps the raw RTP-Info value after the 9-character header name; the PLAY handler ignores
    ''' whether it was found.
    ''' </summary>
    Private Function parsertpinfo(ByVal rtspstate As cRTSPState, ByVal response As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim rtpinfoline As String

        resultindex1 = response.IndexOf("RTP-Info:", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If

        resultindex2 = response.IndexOfAny(DELIMITERS, resultindex1)
        If resultindex2 = -1 Then
            Return False
        End If

        rtpinfoline = response.Substring(resultindex1, resultindex2 - resultindex1)
        rtpinfoline = rtpinfoline.Substring(9).Trim()
        If rtpinfoline = "" Then
            Return False
        End If

        rtspstate.rtpinfo = rtpinfoline
        Return True
    End Function

    ''' <summary>
    ''' H.264 and H.265 are accepted only with a 90000 clock (rtpmap compared whole, trailing blanks
    ''' ignored). MP4V-ES is matched by prefix, and anything else passes only as static payload 26
    ''' (JPEG). Each codec check also pulls the decoder configuration into the state.
    ''' </summary>
    Private Function verifyvideopayload(ByVal rtspstate As cRTSPState) As Boolean
        If Not rtspstate.videosubsessionexists Then Return False
        If rtspstate.videortpmap.TrimEnd.ToUpperInvariant = "H264/90000" Then
            Return verifyvideoh264payload(rtspstate)
        End If
        If rtspstate.videortpmap.TrimEnd.ToUpperInvariant = "H265/90000" Then
            Return verifyvideoh265payload(rtspstate)
        End If
        If rtspstate.videortpmap.StartsWith("MP4V-ES", StringComparison.OrdinalIgnoreCase) Then
            Return verifyvideompeg4visualpayload(rtspstate)
        End If
        Select Case rtspstate.videopayload
            Case 26
                'JPEG
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Decides which audio formats can be received. In back-channel mode only static payload 0
    ''' (PCMU) passes, matching the one sender installsenders can create.
    ''' </summary>
    Private Function verifyaudiopayload(ByVal rtspstate As cRTSPState) As Boolean
        If Not rtspstate.audiosubsessionexists Then Return False
        If rtspstate.audiortpmap.StartsWith("mpeg4-generic", StringComparison.OrdinalIgnoreCase) Then
            If rtspbackchannel Then Return False
            Return verifyaudiompeg4genericpayload(rtspstate)
        End If
        If rtspstate.audiortpmap.StartsWith("G726-32", StringComparison.OrdinalIgnoreCase) Then
            If rtspbackchannel Then Return False
            Return True
        End If
        If rtspstate.audiortpmap.StartsWith("G726-24", StringComparison.OrdinalIgnoreCase) Then
            If rtspbackchannel Then Return False
            Return True
        End If
        Select Case rtspstate.audiopayload
            Case 0
                'PCMU
                Return True
            Case 5
                'DVI4
                If rtspbackchannel Then Return False
                Return True
            Case 8
                'PCMA
                If rtspbackchannel Then Return False
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Accepts uncompressed metadata only; the gzip form is rejected first, by a case-sensitive
    ''' prefix check. Example: vnd.onvif.metadata/90000 sets applicationrate to 90000; without a
    ''' second part the rate stays 0.
    ''' </summary>
    Private Function verifyapplicationpayload(ByVal rtspstate As cRTSPState) As Boolean
        Dim rate As Integer
        If Not rtspstate.applicationsubsessionexists Then Return False
        If rtspstate.applicationrtpmap.StartsWith("vnd.onvif.metadata.gzip") Then
            Return False
        End If
        If rtspstate.applicationrtpmap.StartsWith("vnd.onvif.metadata", StringComparison.OrdinalIgnoreCase) Then
            Dim stringparts() As String
            stringparts = rtspstate.applicationrtpmap.Split(New [Char]() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
            If UBound(stringparts) >= 1 Then
                If cCommon.ParseValue(stringparts(1), rate) Then
                End If
            End If
            rtspstate.applicationrate = rate
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Accepts AAC in hbr mode only. Example: rtpmap mpeg4-generic/16000/2 gives rate 16000. fmtp
    ''' must give mode=AAC-hbr (any case), a config equal to one of the listed strings, a sizeLength
    ''' of 1..16 and a numeric indexLength. bitrate is optional (0 if absent) but must be one of the
    ''' listed values.
    ''' </summary>
    Private Function verifyaudiompeg4genericpayload(ByVal rtspstate As cRTSPState) As Boolean
        Dim mode As String = ""
        Dim config As String = ""
        Dim sizelength As String = ""
        Dim indexlength As String = ""
        Dim bitrate As String = ""

        Dim stringparts() As String
        stringparts = rtspstate.audiortpmap.Split(New [Char]() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) < 1 Then
            Return False
        End If
        Dim rate As Integer
        If Not cCommon.ParseValue(stringparts(1), rate) Then
            Return False
        End If
        If rate = 0 Then
            Return False
        End If

        If Not parseparameter(rtspstate.audiofmtp, "mode", mode) Then
            Return False
        End If
        Select Case mode.ToLowerInvariant
            Case "aac-hbr"
            Case Else
                Return False
        End Select

        If Not parseparameter(rtspstate.audiofmtp, "config", config) Then
            Return False
        End If
        Select Case config
            Case "1588"
                'RR
            Case "1408", "1288", "1208", "1188"
                'LC
            Case Else
                Return False
        End Select

        Dim psizelength As Short
        If Not parseparameter(rtspstate.audiofmtp, "sizeLength", sizelength) Then
            Return False
        End If
        If Not cCommon.ParseValue(sizelength, psizelength) Then
            Return False
        End If
        If psizelength < 1 Or psizelength > 16 Then
            Return False
        End If

        Dim pindexlength As Short
        If Not parseparameter(rtspstate.audiofmtp, "indexLength", indexlength) Then
            Return False
        End If
        If Not cCommon.ParseValue(indexlength, pindexlength) Then
            Return False
        End If

        If Not parseparameter(rtspstate.audiofmtp, "bitrate", bitrate) Then
            bitrate = "0"
        End If
        Dim pbitrate As Integer
        If Not cCommon.ParseValue(bitrate, pbitrate) Then
            Return False
        End If
        Select Case pbitrate
            Case 0, 8000, 12000, 16000, 24000, 32000, 48000, 64000, 128000
            Case Else
                Return False
        End Select

        With rtspstate
            .audiompeg4genericrate = rate
            .audiompeg4genericmode = mode.ToLowerInvariant
            .audiompeg4genericconfig = config
            .audiompeg4genericsizelength = psizelength
            .audiompeg4genericindexlength = pindexlength
            .audiompeg4genericbitrate = pbitrate
        End With
        Return True
    End Function

    ''' <summary>
    ''' Finds name= case-insensitively and returns the trimmed text up to the next ';' or the end.
    ''' Example: source mode=AAC-hbr; sizeLength=13 with parameter sizeLength gives 13. An empty
    ''' value counts as not found and leaves value unchanged.
    ''' </summary>
    Private Function parseparameter(ByVal source As String, ByVal parameter As String, ByRef value As String) As Boolean
        Dim resultindex1, resultindex2 As Integer
        Dim parametervalue As String
        resultindex1 = source.IndexOf(parameter & "=", StringComparison.OrdinalIgnoreCase)
        If resultindex1 = -1 Then
            Return False
        End If
        resultindex2 = source.IndexOf(";"c, resultindex1)
        If resultindex2 = -1 Then
            parametervalue = source.Substring(resultindex1 + parameter.Length + 1).Trim()
        Else
            parametervalue = source.Substring(resultindex1 + parameter.Length + 1, resultindex2 - resultindex1 - parameter.Length - 1).Trim()
        End If
        If parametervalue = "" Then
            Return False
        End If
        value = parametervalue
        Return True
    End Function

    ''' <summary>
    ''' Builds the H.264 decoder configuration from sprop-parameter-sets, prefixing each base64 item
    ''' with a 00 00 01 start code. It needs at least two comma-separated entries and two decoded
    ''' items, and a bad base64 item ends decoding. Example: items of 10 and 4 bytes give 3+10+3+4 =
    ''' 20 bytes. The decoder must report a positive size.
    ''' </summary>
    Private Function verifyvideoh264payload(ByVal rtspstate As cRTSPState) As Boolean
        Dim configurationstring As String = ""
        Dim resultindex As Integer
        Dim configurationdata() As Byte
        Dim configurationsize As Integer
        Dim width, height As Integer
        Dim packetization As Integer
        Dim encodedvalue As Boolean
        Dim parsereturn As Integer
        If Not parseparameter(rtspstate.videofmtp, "sprop-parameter-sets", configurationstring) Then
            Return False
        End If
        resultindex = configurationstring.IndexOf(","c)
        Dim encodedvalues() As String = configurationstring.Split(","c)
        If UBound(encodedvalues) < 1 Then Return False
        Dim configitems As New List(Of Byte())
        For index As Integer = 0 To UBound(encodedvalues)
            Dim configitem() As Byte
            Try
                configitem = Convert.FromBase64String(encodedvalues(index))
            Catch ex As FormatException
                encodedvalue = False
                Exit For
            End Try
            If configitem.Length = 0 Then Continue For
            configitems.Add(configitem)
            configurationsize += 3 + configitem.Length
        Next
        If configitems.Count < 2 Then Return False
        ReDim configurationdata(configurationsize - 1)
        For index As Integer = 0 To configitems.Count - 1
            ' width and height serve here as the write cursor and the item length before the
            ' decoder call.
            configurationdata(width) = 0
            configurationdata(width + 1) = 0
            configurationdata(width + 2) = 1
            width += 3
            height = configitems(index).Length
            Buffer.BlockCopy(configitems(index), 0, configurationdata, width, height)
            width += height
        Next
        Dim packetizationstring As String = ""
        ' packetization-mode defaults to 0. Values 0 and 1 are accepted; 2 and anything higher
        ' fail.
        If Not parseparameter(rtspstate.videofmtp, "packetization-mode", packetizationstring) Then
            packetization = 0
        Else
            If Not cCommon.ParseValue(packetizationstring, packetization) Then
                Return False
            End If
            If packetization > 2 Then Return False
            If packetization = 2 Then
                Return False
            End If
        End If
        Dim h264decoder As New priroZa.h264decoderClass()
        parsereturn = h264decoder.ParseSize2(configurationdata, configurationsize, rtspnoaspect, width, height)
        ' KeepAlive holds the buffer and the decoder object until the ParseSize2 call has
        ' returned.
        GC.KeepAlive(configurationdata)
        GC.KeepAlive(h264decoder)
        If width <= 0 OrElse height <= 0 Then
            Return False
        End If
        With rtspstate
            .videoh264configuration = configurationdata
            .videoh264configurationsize = configurationsize
            .videoh264width = width
            .videoh264height = height
            .videoh264packetization = packetization
        End With
        Return True
    End Function

    ''' <summary>
    ''' Collects H.265 parameter sets from sprop-vps, sprop-sps and sprop-pps; a bad base64 item
    ''' ends its own list. Only tx-mode SRST (or none) and no positive sprop-max-don-diff are
    ''' accepted, and a value above 32767 is treated as 0. At least one VPS and one SPS are needed,
    ''' and the first SPS must parse to a positive size; PPS may be absent.
    ''' </summary>
    Private Function verifyvideoh265payload(ByVal rtspstate As cRTSPState) As Boolean
        rtspstate.videoh265vpslist = New List(Of Byte())
        rtspstate.videoh265spslist = New List(Of Byte())
        rtspstate.videoh265ppslist = New List(Of Byte())
        Dim vpsstring As String = ""
        Dim spsstring As String = ""
        Dim ppsstring As String = ""
        Dim transmissionstring As String = ""
        parseparameter(rtspstate.videofmtp, "sprop-vps", vpsstring)
        parseparameter(rtspstate.videofmtp, "sprop-sps", spsstring)
        parseparameter(rtspstate.videofmtp, "sprop-pps", ppsstring)
        If vpsstring <> "" Then
            Dim encodedvps() As String = vpsstring.Split(","c)
            For index As Integer = 0 To UBound(encodedvps)
                Dim vpsitem() As Byte
                Try
                    vpsitem = Convert.FromBase64String(encodedvps(index))
                Catch ex As FormatException
                    Exit For
                End Try
                rtspstate.videoh265vpslist.Add(vpsitem)
            Next
        End If
        If spsstring <> "" Then
            Dim encodedsps() As String = spsstring.Split(","c)
            For index As Integer = 0 To UBound(encodedsps)
                Dim spsitem() As Byte
                Try
                    spsitem = Convert.FromBase64String(encodedsps(index))
                Catch ex As FormatException
                    Exit For
                End Try
                rtspstate.videoh265spslist.Add(spsitem)
            Next
        End If
        If ppsstring <> "" Then
            Dim encodedpps() As String = ppsstring.Split(","c)
            For index As Integer = 0 To UBound(encodedpps)
                Dim ppsitem() As Byte
                Try
                    ppsitem = Convert.FromBase64String(encodedpps(index))
                Catch ex As FormatException
                    Exit For
                End Try
                rtspstate.videoh265ppslist.Add(ppsitem)
            Next
        End If
        parseparameter(rtspstate.videofmtp, "tx-mode", transmissionstring)
        Select Case transmissionstring
            Case "SRST"
                rtspstate.videoh265transmissionmode = 0
            Case "MRST"
                rtspstate.videoh265transmissionmode = 1
            Case "MRMT"
                rtspstate.videoh265transmissionmode = 2
            Case Else
                rtspstate.videoh265transmissionmode = 0
        End Select
        If rtspstate.videoh265transmissionmode > 0 Then
            Return False
        End If
        Dim maxdondiffstring As String = ""
        parseparameter(rtspstate.videofmtp, "sprop-max-don-diff", maxdondiffstring)
        rtspstate.videoh265maxdondiff = 0
        If maxdondiffstring <> "" Then
            Dim maxdondiff As Integer
            If cCommon.ParseValue(maxdondiffstring, maxdondiff) Then
                If maxdondiff <= 32767 Then
                    rtspstate.videoh265maxdondiff = maxdondiff
                End If
            End If
        End If
        If rtspstate.videoh265maxdondiff > 0 Then
            Return False
        End If
        If rtspstate.videoh265vpslist.Count = 0 Then
            Return False
        End If
        If rtspstate.videoh265spslist.Count = 0 Then
            Return False
        End If
        ' Width and height come from the first SPS only.
        Dim sps As New cH265SPS(rtspstate.videoh265spslist(0))
        Try
            sps.Parse()
        Catch ex As FormatException
            Return False
        End Try
        Dim width As Integer = sps.GetVideoWidth()
        Dim height As Integer = sps.GetVideoHeight()
        If width <= 0 OrElse height <= 0 Then
            Return False
        End If
        rtspstate.videoh265width = width
        rtspstate.videoh265height = height
        Return True
    End Function

    ''' <summary>
    ''' Accepts MP4V-ES when the fmtp config is an even-length hex string from which the decoder
    ''' reads a positive size; a 20-character config gives 10 bytes. The clock rate is the second
    ''' part of the rtpmap, 0 if missing.
    ''' </summary>
    Private Function verifyvideompeg4visualpayload(ByVal rtspstate As cRTSPState) As Boolean
        Dim stringparts() As String
        Dim configurationstring As String
        Dim configurationdata() As Byte
        Dim configurationsize As Integer
        Dim rate As Integer
        Dim width, height As Integer
        Dim parsereturn As Integer
        stringparts = rtspstate.videortpmap.Split(New [Char]() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(stringparts) >= 1 Then
            If cCommon.ParseValue(stringparts(1), rate) Then
            End If
        End If
        configurationstring = ""
        If Not parseparameter(rtspstate.videofmtp, "config", configurationstring) Then
            Return False
        End If
        If configurationstring = "" Then
            Return False
        End If
        If Not cCommon.IsHex(configurationstring) Then
            Return False
        End If
        If configurationstring.Length Mod 2 > 0 Then
            Return False
        End If
        configurationsize = CInt(configurationstring.Length / 2)
        ReDim configurationdata(configurationsize - 1)
        For index As Integer = 0 To configurationsize - 1
            configurationdata(index) = cCommon.FromHex(configurationstring, index * 2)
        Next
        Dim mpeg4decoder As New belviVan.mpeg4decoderClass()
        parsereturn = mpeg4decoder.ParseSize(configurationdata, configurationsize, width, height)
        GC.KeepAlive(configurationdata)
        GC.KeepAlive(mpeg4decoder)
        If width <= 0 OrElse height <= 0 Then
            Return False
        End If
        With rtspstate
            .videompeg4visualrate = rate
            .videompeg4visualconfiguration = configurationdata
            .videompeg4visualconfigurationsize = configurationsize
            .videompeg4visualwidth = width
            .videompeg4visualheight = height
        End With
        Return True
    End Function

    ''' <summary>
    ''' Creates a receiver and its RTCP for each subsession set up. Handlers are added before Start,
    ''' so the first sample is delivered. Ports: video RTP 0 and RTCP 1, audio 2 and 3, application
    ''' 0 and 1.
    ''' </summary>
    Private Sub installreceivers(ByVal rtspstate As cRTSPState)
        Dim installed As Boolean
        Dim sourceip As IPAddress
        Dim transportdestination As IPAddress
        Dim applicationtransportdestination As IPAddress
        If rtspstate.videosubsessionsetup Then
            installed = False
            ' Static payload numbers pick the JPEG receiver; dynamic ones are matched by rtpmap
            ' prefix, and a payload matching none is not installed.
            Select Case rtspstate.videopayload
                Case 26
                    'JPEG
                    installed = True
                    rtspstate.videortpreceiver = New cVideoJPEGReceiver(timer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtsprangestartstamp)
                    tryreport("Created video receiver for static payload 26 (JPEG).")
                Case Else
                    If rtspstate.videortpmap.StartsWith("MP4V-ES", StringComparison.OrdinalIgnoreCase) Then
                        'MPEG4
                        installed = True
                        rtspstate.videortpreceiver = New cVideoMP4VESReceiver(timer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtspstate.videompeg4visualrate, rtspstate.videompeg4visualconfiguration, rtspstate.videompeg4visualconfigurationsize, rtspstate.videompeg4visualwidth, rtspstate.videompeg4visualheight, rtspparsertpextension, rtsprangestartstamp)
                        tryreport("Created video receiver for dynamic payload " & rtspstate.videopayload & " (MP4V-ES).")
                    End If
                    If rtspstate.videortpmap.StartsWith("H264/90000", StringComparison.OrdinalIgnoreCase) Then
                        'H264
                        installed = True
                        rtspstate.videortpreceiver = New cVideoH264Receiver(timer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtspstate.videoh264configuration, rtspstate.videoh264configurationsize, rtspstate.videoh264width, rtspstate.videoh264height, rtspstate.videoh264packetization, rtspparsertpextension, rtsprangestartstamp)
                        tryreport("Created video receiver for dynamic payload " & rtspstate.videopayload & " (H264).")
                    End If
                    If rtspstate.videortpmap.StartsWith("H265/90000", StringComparison.OrdinalIgnoreCase) Then
                        'H265
                        installed = True
                        rtspstate.videortpreceiver = New cVideoH265Receiver(timer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtspstate.videoh265vpslist, rtspstate.videoh265spslist, rtspstate.videoh265ppslist, rtspstate.videoh265width, rtspstate.videoh265height, rtsprangestartstamp, rtspstate.videoh265maxdondiff)
                        tryreport("Created video receiver for dynamic payload " & rtspstate.videopayload & " (H265).")
                    End If
            End Select
            If installed Then
                sourceip = Nothing
                AddHandler rtspstate.videortpreceiver.MediaSample, AddressOf mediasamplehandler
                AddHandler rtspstate.videortpreceiver.Extension, AddressOf extensionhandler
                rtspstate.videortpreceiver.Start()
                ' Over HTTPS there is no endpoint, so the RTCP object gets Nothing as the source
                ' address.
                If Not ishttpsused() Then
                    sourceip = rtspstate.rtspendpoint.Address
                End If
                ' RTCP uses the next local port and the server's second port from SETUP.
                rtspstate.videortcp = New cRTCP(timer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtspstate.videortpreceiver, rtsprtpports(1), rtspstate.videoserverports(1), sourceip, rtspserverid)
                AddHandler rtspstate.videortcp.ReportPacket, AddressOf videortcpreportpackethandler
            End If
        End If
        If rtspstate.audiosubsessionsetup Then
            installed = False
            Select Case rtspstate.audiopayload
                Case 0
                    'PCMU
                    installed = True
                    rtspstate.audiortpreceiver = New cAudioPCMUReceiver(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtsprtpports(2), rtsprangestartstamp)
                    tryreport("Created audio receiver for static payload 0 (PCMU).")
                Case 5
                    'DVI4 (8000 Hz, 1 channels)
                    installed = True
                    rtspstate.audiortpreceiver = New cAudioDVI4Receiver(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtsprtpports(2), rtsprangestartstamp)
                    tryreport("Created audio receiver for static payload 5 (DVI4).")
                Case 8
                    'PCMA
                    installed = True
                    rtspstate.audiortpreceiver = New cAudioPCMAReceiver(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtsprtpports(2), rtsprangestartstamp)
                    tryreport("Created audio receiver for static payload 8 (PCMA).")
                Case Else
                    If rtspstate.audiortpmap.StartsWith("G726-32", StringComparison.OrdinalIgnoreCase) Then
                        'G726-32
                        installed = True
                        rtspstate.audiortpreceiver = New cAudioG726Receiver(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtsprtpports(2), rtspstate.audiopayload, 32000, rtsprangestartstamp)
                        tryreport("Created audio receiver for dynamic payload " & rtspstate.audiopayload & " (G726-32).")
                    End If
                    If rtspstate.audiortpmap.StartsWith("G726-24", StringComparison.OrdinalIgnoreCase) Then
                        'G726-24
                        installed = True
                        rtspstate.audiortpreceiver = New cAudioG726Receiver(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtsprtpports(2), rtspstate.audiopayload, 24000, rtsprangestartstamp)
                        tryreport("Created audio receiver for dynamic payload " & rtspstate.audiopayload & " (G726-24).")
                    End If
                    If rtspstate.audiortpmap.StartsWith("mpeg4-generic", StringComparison.OrdinalIgnoreCase) Then
                        Select Case rtspstate.audiompeg4genericmode
                            Case "aac-hbr"
                                installed = True
                                rtspstate.audiortpreceiver = New cAudioAAChbrReceiver(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtsprtpports(2), rtspstate.audiopayload, rtspstate.audiompeg4genericrate, rtspstate.audiompeg4genericconfig, rtspstate.audiompeg4genericsizelength, rtspstate.audiompeg4genericindexlength, rtspstate.audiompeg4genericbitrate, rtsprangestartstamp)
                        End Select
                        tryreport("Created audio receiver for dynamic payload " & rtspstate.audiopayload & " (mpeg4 generic audio - " & rtspstate.audiompeg4genericmode.ToUpperInvariant & ").")
                    End If
            End Select
            If installed Then
                transportdestination = Nothing
                AddHandler rtspstate.audiortpreceiver.MediaSample, AddressOf mediasamplehandler
                rtspstate.audiortpreceiver.Start()
                If Not ishttpsused() Then
                    transportdestination = rtspstate.rtspendpoint.Address
                End If
                rtspstate.audiortcp = New cRTCP(timer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.audiortpreceiver, rtsprtpports(3), rtspstate.audioserverports(1), transportdestination, rtspserverid)
                AddHandler rtspstate.audiortcp.ReportPacket, AddressOf audiortcpreportpackethandler
            End If
        End If
        If rtspstate.applicationsubsessionsetup Then
            installed = False
            If rtspstate.applicationrtpmap.StartsWith("vnd.onvif.metadata", StringComparison.OrdinalIgnoreCase) Then
                'Meta Data
                installed = True
                ' The text receiver uses the same local port 0 as video. In application mode only
                ' applicationsubsessionsetup is ever set, so the two are never installed together.
                rtspstate.applicationrtpreceiver = New cTextReceiver(timer, rtspstate, rtspstate.applicationtransportssrc, rtsptransport, rtsprtpports(0), rtspstate.applicationpayload, rtspstate.applicationrate, rtsprangestartstamp)
                tryreport("Created application receiver for dynamic payload " & rtspstate.applicationpayload & " (vnd.onvif.metadata).")
            End If
            If installed Then
                applicationtransportdestination = Nothing
                AddHandler rtspstate.applicationrtpreceiver.TextDocument, AddressOf textdocumenthandler
                rtspstate.applicationrtpreceiver.Start()
                If Not ishttpsused() Then
                    applicationtransportdestination = rtspstate.rtspendpoint.Address
                End If
                rtspstate.applicationrtcp = New cRTCP(timer, rtspstate, rtspstate.applicationtransportssrc, rtsptransport, rtspstate.applicationrtpreceiver, rtsprtpports(1), rtspstate.applicationserverports(1), applicationtransportdestination, rtspserverid)
                AddHandler rtspstate.applicationrtcp.ReportPacket, AddressOf applicationrtcpreportpackethandler
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the back-channel RTP sender. Only PCMU (payload 0) is handled; it sends to the
    ''' server's RTP port from SETUP, or gets Nothing as the address over HTTPS.
    ''' </summary>
    Private Sub installsenders(ByVal rtspstate As cRTSPState)
        If rtspstate.audiosubsessionsetup Then
            Dim destination As IPAddress
            destination = Nothing
            If Not ishttpsused() Then
                destination = rtspstate.rtspendpoint.Address
            End If
            Select Case rtspstate.audiopayload
                Case 0
                    'PCMU
                    rtspstate.audiortpsender = New cRTPSender(timer, rtspstate, rtspstate.audiotransportssrc, 0, rtsptransport, rtspstate.audioserverports(0), destination, 8000)
                    tryreport("Created audio sender for static payload 0 (PCMU).")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Removes the handlers before Close so no sample or report reaches this class during shutdown.
    ''' The RTCP object is expected to exist whenever its receiver does, as installreceivers creates
    ''' both together. With reporting on, loss is 1 - received/expected: 990 of 1000 gives 1.00.
    ''' </summary>
    Private Sub closereceivers(ByVal rtspstate As cRTSPState)
        If Not rtspstate.videortpreceiver Is Nothing Then
            RemoveHandler rtspstate.videortpreceiver.MediaSample, AddressOf mediasamplehandler
            RemoveHandler rtspstate.videortpreceiver.Extension, AddressOf extensionhandler
            RemoveHandler rtspstate.videortcp.ReportPacket, AddressOf videortcpreportpackethandler
            rtspstate.videortpreceiver.Close()
            rtspstate.videortcp.Close()
            If reportflag Then
                tryreport("Video RTP receiver data:")
                Dim rtpstatistics As mCommon.cRTPStats = rtspstate.videortpreceiver.GetRTPStatistics()
                tryreport("Highest extended sequence: " & rtpstatistics.highestsequenceex)
                tryreport("Total packets received: " & rtpstatistics.packetsreceived)
                tryreport("Total packets expected: " & rtpstatistics.packetsexpected)
                If rtpstatistics.packetsexpected > 0 Then
                    tryreport("Packet loss in percent: " & Format((1 - (rtpstatistics.packetsreceived / rtpstatistics.packetsexpected)) * 100, "0.00"))
                Else
                    tryreport("Packet loss in percent: NA")
                End If
                tryreport("Interarrival jitter: " & rtpstatistics.jitter & ControlChars.CrLf)
            End If
        End If
        If Not rtspstate.audiortpreceiver Is Nothing Then
            RemoveHandler rtspstate.audiortpreceiver.MediaSample, AddressOf mediasamplehandler
            RemoveHandler rtspstate.audiortcp.ReportPacket, AddressOf audiortcpreportpackethandler
            rtspstate.audiortpreceiver.Close()
            rtspstate.audiortcp.Close()
            If reportflag Then
                tryreport("Audio RTP receiver data:")
                Dim rtpstatistics As mCommon.cRTPStats = rtspstate.audiortpreceiver.GetRTPStatistics()
                tryreport("Highest extended sequence: " & rtpstatistics.highestsequenceex)
                tryreport("Total packets received: " & rtpstatistics.packetsreceived)
                tryreport("Total packets expected: " & rtpstatistics.packetsexpected)
                If rtpstatistics.packetsexpected > 0 Then
                    tryreport("Packet loss in percent: " & Format((1 - (rtpstatistics.packetsreceived / rtpstatistics.packetsexpected)) * 100, "0.00"))
                Else
                    tryreport("Packet loss in percent: NA")
                End If
                tryreport("Interarrival jitter: " & rtpstatistics.jitter & ControlChars.CrLf)
            End If
        End If
        If Not rtspstate.applicationrtpreceiver Is Nothing Then
            RemoveHandler rtspstate.applicationrtpreceiver.TextDocument, AddressOf textdocumenthandler
            RemoveHandler rtspstate.applicationrtcp.ReportPacket, AddressOf applicationrtcpreportpackethandler
            rtspstate.applicationrtpreceiver.Close()
            rtspstate.applicationrtcp.Close()
        End If
    End Sub

    Private Sub closesenders(ByVal rtspstate As cRTSPState)
        If Not rtspstate.audiortpsender Is Nothing Then
            rtspstate.audiortpsender.Close()
        End If
    End Sub


    ''' <summary>
    ''' Forwards a video RTCP report interleaved on the control socket as '$', channel, 2-byte
    ''' length and payload; a 52-byte report becomes 56 bytes. Over HTTP it is sent only when
    ''' usertcpwithhttp is set; over HTTPS the frame is built but not sent. Reports above 65535
    ''' bytes cannot fit the 2-byte length and are skipped. After the first failure no more reports
    ''' go out for this state.
    ''' </summary>
    Private Sub videortcpreportpackethandler(ByVal rtspstate As cRTSPState, ByVal packet() As Byte, ByVal packetsize As Integer)
        If ishttpused() Then
            If Not rtspusertcpwithhttp Then
                Return
            End If
        End If
        If rtspstate.videortcpsenderror Then Return
        If packetsize > 65535 Then Return
        Dim RTCPSendState As New cRTCPSendState
        RTCPSendState.rtspstate = rtspstate
        RTCPSendState.socket = rtspstate.rtspsockets(0)
        RTCPSendState.reportsize = 4 + packetsize
        RTCPSendState.reportoffset = 0
        ReDim RTCPSendState.report(RTCPSendState.reportsize - 1)
        RTCPSendState.report(0) = 36
        RTCPSendState.report(1) = rtspstate.videortcpchannel
        cBit.ConvertBack2(RTCPSendState.report, 2, packetsize)
        Buffer.BlockCopy(packet, 0, RTCPSendState.report, 4, packetsize)
        If Not ishttpsused() Then
            ' The lock is held until the completion callback has sent the whole frame, so
            ' keepalives and back-channel frames cannot be written into the middle of it.
            rtspstate.sendsynchandle.WaitOne()
            Try
                RTCPSendState.socket.BeginSend(RTCPSendState.report, 0, RTCPSendState.reportsize, SocketFlags.None, AddressOf rtspvideortcpreportsendcallback, RTCPSendState)
            Catch ex As Exception
                rtspstate.videortcpsenderror = True
                rtspstate.sendsynchandle.Set()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same framing and locking as the video handler, on the audio RTCP channel.
    ''' </summary>
    Private Sub audiortcpreportpackethandler(ByVal rtspstate As cRTSPState, ByVal packet() As Byte, ByVal packetsize As Integer)
        If ishttpused() Then
            If Not rtspusertcpwithhttp Then
                Return
            End If
        End If
        If rtspstate.audiortcpsenderror Then Return
        If packetsize > 65535 Then Return
        Dim RTCPSendState As New cRTCPSendState
        RTCPSendState.rtspstate = rtspstate
        RTCPSendState.socket = rtspstate.rtspsockets(0)
        RTCPSendState.reportsize = 4 + packetsize
        RTCPSendState.reportoffset = 0
        ReDim RTCPSendState.report(RTCPSendState.reportsize - 1)
        RTCPSendState.report(0) = 36
        RTCPSendState.report(1) = rtspstate.audiortcpchannel
        cBit.ConvertBack2(RTCPSendState.report, 2, packetsize)
        Buffer.BlockCopy(packet, 0, RTCPSendState.report, 4, packetsize)
        If Not ishttpsused() Then
            rtspstate.sendsynchandle.WaitOne()
            Try
                RTCPSendState.socket.BeginSend(RTCPSendState.report, 0, RTCPSendState.reportsize, SocketFlags.None, AddressOf rtspaudiortcpreportsendcallback, RTCPSendState)
            Catch ex As Exception
                rtspstate.audiortcpsenderror = True
                rtspstate.sendsynchandle.Set()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same framing and locking as the video handler, on the application RTCP channel.
    ''' </summary>
    Private Sub applicationrtcpreportpackethandler(ByVal rtspstate As cRTSPState, ByVal packet() As Byte, ByVal packetsize As Integer)
        If ishttpused() Then
            If Not rtspusertcpwithhttp Then
                Return
            End If
        End If
        If rtspstate.applicationrtcpsenderror Then Return
        If packetsize > 65535 Then Return
        Dim RTCPSendState As New cRTCPSendState
        RTCPSendState.rtspstate = rtspstate
        RTCPSendState.socket = rtspstate.rtspsockets(0)
        RTCPSendState.reportsize = 4 + packetsize
        RTCPSendState.reportoffset = 0
        ReDim RTCPSendState.report(RTCPSendState.reportsize - 1)
        RTCPSendState.report(0) = 36
        RTCPSendState.report(1) = rtspstate.applicationrtcpchannel
        cBit.ConvertBack2(RTCPSendState.report, 2, packetsize)
        Buffer.BlockCopy(packet, 0, RTCPSendState.report, 4, packetsize)
        If Not ishttpsused() Then
            rtspstate.sendsynchandle.WaitOne()
            Try
                RTCPSendState.socket.BeginSend(RTCPSendState.report, 0, RTCPSendState.reportsize, SocketFlags.None, AddressOf rtspapplicationrtcpreportsendcallback, RTCPSendState)
            Catch ex As Exception
                rtspstate.applicationrtcpsenderror = True
                rtspstate.sendsynchandle.Set()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Completes a report send. Partial sends continue from reportoffset, and each callback chain
    ''' releases sendsynchandle exactly once, whether it finishes or fails.
    ''' </summary>
    Private Sub rtspvideortcpreportsendcallback(ByVal ar As IAsyncResult)
        Dim count As Integer
        Dim rtspstate As cRTSPState
        Dim rtcpstate As cRTCPSendState = DirectCast(ar.AsyncState, cRTCPSendState)
        rtspstate = rtcpstate.rtspstate
        Try
            count = rtcpstate.socket.EndSend(ar)
        Catch ex As Exception
            rtspstate.videortcpsenderror = True
            rtspstate.sendsynchandle.Set()
            Return
        End Try
        rtcpstate.reportoffset += count
        If rtcpstate.reportoffset < rtcpstate.reportsize Then
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, rtcpstate.reportoffset, rtcpstate.reportsize - rtcpstate.reportoffset, SocketFlags.None, AddressOf rtspvideortcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.videortcpsenderror = True
                rtspstate.sendsynchandle.Set()
            End Try
        Else
            rtspstate.sendsynchandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Audio counterpart of rtspvideortcpreportsendcallback, with the same release rule for
    ''' sendsynchandle.
    ''' </summary>
    Private Sub rtspaudiortcpreportsendcallback(ByVal ar As IAsyncResult)
        Dim count As Integer
        Dim rtspstate As cRTSPState
        Dim rtcpstate As cRTCPSendState = DirectCast(ar.AsyncState, cRTCPSendState)
        rtspstate = rtcpstate.rtspstate
        Try
            count = rtcpstate.socket.EndSend(ar)
        Catch ex As Exception
            rtspstate.audiortcpsenderror = True
            rtspstate.sendsynchandle.Set()
            Return
        End Try
        rtcpstate.reportoffset += count
        If rtcpstate.reportoffset < rtcpstate.reportsize Then
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, rtcpstate.reportoffset, rtcpstate.reportsize - rtcpstate.reportoffset, SocketFlags.None, AddressOf rtspaudiortcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.audiortcpsenderror = True
                rtspstate.sendsynchandle.Set()
            End Try
        Else
            rtspstate.sendsynchandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Application counterpart of rtspvideortcpreportsendcallback, with the same release rule for
    ''' sendsynchandle.
    ''' </summary>
    Private Sub rtspapplicationrtcpreportsendcallback(ByVal ar As IAsyncResult)
        Dim count As Integer
        Dim rtspstate As cRTSPState
        Dim rtcpstate As cRTCPSendState = DirectCast(ar.AsyncState, cRTCPSendState)
        rtspstate = rtcpstate.rtspstate
        Try
            count = rtcpstate.socket.EndSend(ar)
        Catch ex As Exception
            rtspstate.applicationrtcpsenderror = True
            rtspstate.sendsynchandle.Set()
            Return
        End Try
        rtcpstate.reportoffset += count
        If rtcpstate.reportoffset < rtcpstate.reportsize Then
            Try
                rtcpstate.socket.BeginSend(rtcpstate.report, rtcpstate.reportoffset, rtcpstate.reportsize - rtcpstate.reportoffset, SocketFlags.None, AddressOf rtspapplicationrtcpreportsendcallback, rtcpstate)
            Catch ex As Exception
                rtspstate.applicationrtcpsenderror = True
                rtspstate.sendsynchandle.Set()
            End Try
        Else
            rtspstate.sendsynchandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' True when the RTSPOVERHTTP flag is set; it selects the two-socket tunnel and drives the
    ''' socket slot choice.
    ''' </summary>
    Private Function ishttpused() As Boolean
        Return (rtsptransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP
    End Function

    ''' <summary>
    ''' HTTPS is selected by a positive HTTPS port alone; attachcore additionally requires the HTTP
    ''' flag.
    ''' </summary>
    Private Function ishttpsused() As Boolean
        Return rtsphttpsport > 0
    End Function

    Private Sub tryreport(ByVal data As String)
        If reportflag Then
            RaiseEvent Info(data)
        End If
    End Sub

    ''' <summary>
    ''' Stamps and forwards a decoded sample, and keeps the connection watchdog alive. Every sample
    ''' counts as a sign of life except mediatype 1 while video is set up, so with video present
    ''' only the other samples push the standard reconnect timer back by 60 s. With custom reconnect
    ''' the Reset event is raised instead.
    ''' </summary>
    Private Sub mediasamplehandler(ByVal sample As cSample, ByVal state As cRTSPState)
        Dim resethandler As Boolean = True
        If sample.mediatype = 1 Then
            If state.videosubsessionsetup Then
                resethandler = False
            End If
        End If
        If resethandler Then
            If Not rtspcustomreconnect Then
                timerhandle.WaitOne()
                If Not standardreconnecttimer Is Nothing Then
                    standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, Timeout.Infinite)
                End If
                timerhandle.Set()
            Else
                RaiseEvent Reset()
            End If
        End If
        If sample.mediatype = 0 Then
            samplecounter = 1
            ' Counting stops 1000 below Integer.MaxValue, so the increment can never overflow;
            ' qualitycallback resets the counter every 4 s.
            If qualitycounter < 2147482647 Then
                qualitycounter += 1
            End If
        End If
        sample.deviceid = rtspdeviceid
        ' The device id also goes into bytes 4-5 of samplebuffer, in BitConverter's machine byte
        ' order.
        Buffer.BlockCopy(System.BitConverter.GetBytes(rtspdeviceid), 0, sample.samplebuffer, 4, 2)
        RaiseEvent MediaSample(rtspdeviceid, sample)
    End Sub

    Private Sub textdocumenthandler(ByVal text As String, ByVal state As cRTSPState)
        RaiseEvent TextDocument(rtspdeviceid, text)
    End Sub

    ''' <summary>
    ''' Timer ticks pass Nothing and reconnect to the primary address; a queued fallback passes 1
    ''' and uses address2 and rtsppath2. In application mode the periodic tick reconnects only if no
    ''' SET_PARAMETER 200 arrived since the last tick or CSeq is within 100 of Integer.MaxValue.
    ''' Otherwise it just clears the answer flag.
    ''' </summary>
    Private Sub reconnectcallback(ByVal state As Object)
        If rtspcontents = 0 Then
            If state Is Nothing Then
                reconnectcore(rtspaddress1, rtsppath1)
            Else
                reconnectcore(rtspaddress2, rtsppath2)
            End If
        Else
            If state IsNot Nothing Then
                reconnectcore(rtspaddress2, rtsppath2)
            ElseIf keepaliveanswer = 0 Then
                reconnectcore(rtspaddress1, rtsppath1)
            ElseIf mainstate.cseq > 2147483547 Then
                reconnectcore(rtspaddress1, rtsppath1)
            Else
                keepaliveanswer = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces the session with one on the given address. TryEnter fails while Detach or another
    ''' reconnect holds sharedmutex, and the reconnect is then skipped rather than queued.
    ''' </summary>
    Private Sub reconnectcore(ByVal address As String, ByVal path As String)
        If Not sharedmutex.TryEnter() Then Return
        reconnecthandle.WaitOne()
        detachcore()
        attachcore(address, path)
        reconnecthandle.Set()
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Completes an HTTPS request by fetching and discarding its response, so the request and its
    ''' connection are finished; every error is swallowed.
    ''' </summary>
    Private Sub readresponseasync(ByVal request As HttpWebRequest)
        Try
            request.BeginGetResponse(AddressOf fakeresponsecallback, request)
        Catch ex1 As WebException
            If Not ex1.Response Is Nothing Then
                Try
                    ex1.Response.Close()
                Catch ex2 As Exception
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes whatever response or error response arrives.
    ''' </summary>
    Private Sub fakeresponsecallback(ByVal ar As IAsyncResult)
        Dim response As HttpWebResponse
        Dim request As HttpWebRequest = DirectCast(ar.AsyncState, HttpWebRequest)
        Try
            response = DirectCast(request.EndGetResponse(ar), HttpWebResponse)
        Catch ex1 As WebException
            If Not ex1.Response Is Nothing Then
                Try
                    ex1.Response.Close()
                Catch ex2 As Exception
                End Try
            End If
            Return
        Catch ex As Exception
            Return
        End Try
        Try
            response.Close()
        Catch ex2 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Keepalive tick. It does nothing when another tick or detachcore holds keepalivehandle,
    ''' before PLAY has succeeded, or when the server's OPTIONS reply did not list the configured
    ''' method. reconnected is set so a failed keepalive send does not open a new connection, and
    ''' the reply is accepted without a CSeq check.
    ''' </summary>
    Private Sub parametertimercallback(ByVal state As Object)
        Dim rtspstate As cRTSPState = DirectCast(state, cRTSPState)
        If Not rtspstate.keepalivehandle.WaitOne(0, False) Then Return
        If rtspstate.teardown = 1 Then
            Select Case rtspkeepalive
                Case "SET_PARAMETER"
                    If Not rtspstate.setparameterflag Then
                        rtspstate.keepalivehandle.Set()
                        Exit Sub
                    End If
                Case "GET_PARAMETER"
                    If Not rtspstate.getparameterflag Then
                        rtspstate.keepalivehandle.Set()
                        Exit Sub
                    End If
                Case Else
                    rtspstate.keepalivehandle.Set()
                    Exit Sub
            End Select
            rtspstate.cseq += 1
            rtspstate.maincommand = rtspkeepalive
            rtspstate.reconnected = True
            sendcontrolcommand(rtspstate)
        End If
        rtspstate.keepalivehandle.Set()
    End Sub

    ''' <summary>
    ''' For brand 5 only, walks extension records made of a type (2 bytes) and a size (2 bytes,
    ''' counting the 4-byte head). A type 16 record of at least 20 bytes carries an item length at
    ''' offset 8 and items from offset 20. Any non-zero item byte reports the device input as active
    ''' through metadatacallback, and the walk then stops. Example: size 24 with item length 4
    ''' checks bytes 20..23.
    ''' </summary>
    Private Sub extensionhandler(ByVal data() As Byte, ByVal size As Integer)
        If rtspbrand <> 5 Then
            Return
        End If
        Dim index As Integer = 0
        Dim packettype As Integer
        Dim packetsize As Integer
        Do
            If index + 4 > size Then
                Exit Do
            End If
            packettype = cBit.Convert2(data, index)
            packetsize = cBit.Convert2(data, index + 2)
            If packetsize = 0 OrElse index + packetsize > size Then
                Exit Do
            End If
            Select Case packettype
                Case 16
                    If packetsize < 20 Then
                        Exit Do
                    End If
                    Dim itemlength As Integer = cBit.Convert2(data, index + 8)
                    If 20 + itemlength > packetsize Then
                        Exit Do
                    End If
                    Dim deviceinputstatus As Boolean = False
                    For item As Integer = index + 20 To index + 20 + itemlength - 1
                        If data(item) > 0 Then
                            deviceinputstatus = True
                            Exit For
                        End If
                    Next
                    Dim deviceinputitem As DeviceMotionItem = MetaItem.FromDeviceMotionData(1, If(deviceinputstatus, 1, 0), 1)
                    Dim itemlist As New MetaItemList
                    itemlist.Add(deviceinputitem)
                    metadatacallback(-1, rtspdeviceid, itemlist, Nothing)
                    Exit Do
            End Select
            index += packetsize
        Loop
    End Sub

    ''' <summary>
    ''' Back-channel sender loop. WaitAny returns the lowest signalled index, so a close request
    ''' wins over queued data. Each frame is dequeued under backqueuehandle and written
    ''' synchronously on socket 0 of the current mainstate while holding sendsynchandle, so it never
    ''' interleaves with RTCP reports or keepalives. A send failure sets backchannelerror, which
    ''' makes AudioData stop queueing.
    ''' </summary>
    Private Sub backthreadwork()
        Dim datachunk() As Byte
        Dim rtspstate As cRTSPState
        Dim events(1) As ManualResetEvent
        events(0) = backclosehandle
        events(1) = backdatahandle
        Do
            Dim handle As Integer = WaitHandle.WaitAny(events)
            If handle = 0 Then Exit Do
            backqueuehandle.WaitOne()
            datachunk = backpacketqueue.Dequeue()
            If backpacketqueue.Count = 0 Then backdatahandle.Reset()
            backqueuehandle.Set()
            rtspstate = mainstate
            If rtspstate IsNot Nothing Then
                rtspstate.sendsynchandle.WaitOne()
                Try
                    rtspstate.rtspsockets(0).Send(datachunk)
                Catch ex As Exception
                    backchannelerror = True
                End Try
                rtspstate.sendsynchandle.Set()
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Reports every 12 s whether a mediatype 0 sample arrived since the previous tick
    ''' (samplecounter), then clears the flag.
    ''' </summary>
    Private Sub pingcallback(ByVal state As Object)
        Dim deviceMotion As PingItem

        If samplecounter = 0 Then
            deviceMotion = MetaItem.FromPingData(1, 0, 2)
        Else
            deviceMotion = MetaItem.FromPingData(1, 1, 2)
        End If
        Dim itemlist As New MetaItemList
        itemlist.Add(deviceMotion)
        If Not metadatapingcallback Is Nothing Then
            metadatapingcallback(-1, rtspdeviceid, itemlist, Nothing)
        End If
        samplecounter = 0
    End Sub

    ''' <summary>
    ''' Compares the average samples per second over the last 4 s with the watch level. At level 10,
    ''' 48 samples give 12, reported as 1; 36 samples give 9, reported as 0.
    ''' </summary>
    Private Sub qualitycallback(ByVal state As Object)
        Dim qualityamount As Double = qualitycounter / QUALITYINTERVAL
        Dim quality As QualityItem
        If qualityamount >= qualitywatchlevel Then
            quality = MetaItem.FromQualityData(1, qualitywatchlevel)
        Else
            quality = MetaItem.FromQualityData(0, qualitywatchlevel)
        End If
        Dim itemlist As New MetaItemList
        itemlist.Add(quality)
        If Not metadataqualitycallback Is Nothing Then
            metadataqualitycallback(-1, rtspdeviceid, itemlist, Nothing)
        End If
        qualitycounter = 0
    End Sub
#End Region

End Class
