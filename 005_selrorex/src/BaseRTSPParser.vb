' Runs an RTSP client session against a network camera and turns what it receives into sample and
' text events. The session can travel over plain TCP, over a pair of HTTP GET/POST sockets, or
' over HTTPS web requests. sendcontrolcommand builds the authorization header and sends whatever
' mainstate.maincommand names. parsertspbuffer reads the replies, and its success branches set the
' next command and call sendcontrolcommand again, walking OPTIONS, DESCRIBE, SETUP and PLAY before
' handing interleaved or UDP media to per-codec RTP receivers. All connection state lives in one
' MainRTSPState: attachcore creates it, detachcore tears it down, and reconnectcore runs the two
' in that order, driven by watchdog, keepalive, ping, quality and custom-profile timers. In
' backchannel mode it installs an audio RTP sender instead of receivers, and a worker thread
' writes queued audio frames onto the RTSP socket.
Imports System.Buffer
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports solrenor
Imports belnotec
Imports pelbera
Imports priraren
Imports dalbemex

Public Class BaseRTSPParser
	Implements IAudioUpload

	''' <summary>
	''' Raised from samplereceivedhandler for every sample any installed receiver produces, after
	''' the sample has been stamped with rtspdeviceid; rtspstreamindex tells the listener which
	''' configured stream of the device it came from.
	''' </summary>
	Public Event SampleReceived(deviceid As Short, streamindex As Integer, sample As MediaSample)
	''' <summary>
	''' Raised from textreceivedhandler with text from the application subsession receiver, so it
	''' only fires when an application subsession with a "vnd.onvif.metadata" rtpmap was set up.
	''' </summary>
	Public Event TextReceived(deviceid As Short, text As String)
	''' <summary>
	''' Raised by samplereceivedhandler instead of restarting standardreconnecttimer when
	''' rtspcustomreconnect is set, once per sample that counts as a sign of life, so the owner can
	''' run its own reconnect watchdog.
	''' </summary>
	Public Event Reset()

	''' <summary>
	''' Native helper that reads the picture width and height out of MPEG-4 visual configuration
	''' bytes; verifyvideompeg4visualpayload treats any result below 1 as an unusable stream.
	''' </summary>
	<DllImport("nortevio.video.mpeg.dll", EntryPoint:="ParseSizeMPEG4", CallingConvention:=CallingConvention.Cdecl)>
	Private Shared Sub ParseSizeMPEG4(configdata As Byte(), configsize As Integer, ByRef width As Integer, ByRef height As Integer)
	End Sub


	''' <summary>
	''' Carries one asynchronous socket, web request or stream operation through its callback;
	''' exactly one of the three handles is filled, depending on which constructor was used.
	''' </summary>
	Private Class SendState
		Public sendrtspstate As MainRTSPState
		Public sendsocketstate As Socket
		Public sendrequeststate As HttpWebRequest
		Public sendstreamstate As Stream
		Public sendcount As Integer
		''' <summary>
		''' True for keepalive sends that took rtspstate.sendsynchandle before starting; every
		''' completion path of such a send must set that handle again, or RTCP reports and
		''' backchannel frames on the same socket block for good.
		''' </summary>
		Public sendlock As Boolean
		Public sendbuffer As Byte()

		Public Sub New(rtspstate As MainRTSPState, socketstate As Socket)
			sendrtspstate = rtspstate
			sendsocketstate = socketstate
			' The send methods assign rtspstate.sendbuffer before they build this object, so this
			' captures the buffer of the command being sent; rtspsendcallback compares it with the
			' current buffer to spot completions of a command that has since been replaced.
			sendbuffer = rtspstate.sendbuffer
		End Sub

		Public Sub New(rtspstate As MainRTSPState, requeststate As HttpWebRequest)
			sendrtspstate = rtspstate
			sendrequeststate = requeststate
		End Sub

		''' <summary>
		''' The byte count is kept so httpspostrequestwritecallback can add it to httpspostdatasent
		''' once the write to the HTTPS POST stream has finished.
		''' </summary>
		Public Sub New(rtspstate As MainRTSPState, streamstate As Stream, count As Integer)
			sendrtspstate = rtspstate
			sendstreamstate = streamstate
			sendcount = count
		End Sub
	End Class

	''' <summary>
	''' One interleaved RTCP report frame on its way out, with reportoffset tracking how much of it
	''' partial socket sends have already written.
	''' </summary>
	Private Class RTCPSendState
		Public rtspstate As MainRTSPState
		Public socket As Socket
		Public report As Byte()
		Public reportsize As Integer
		Public reportoffset As Integer
	End Class

	Private Const RTSPPROTOCOL As String = "rtsp://"
	Private Const HTTPPROTOCOL As String = "http://"
	Private Const RTSPVER As String = "RTSP/1.0"
	''' <summary>
	''' Receive buffer sizes for MainRTSPState: 5120 bytes when RTP goes over UDP and the socket
	''' carries only control text, 40960 when interleaved media frames share the RTSP socket.
	''' </summary>
	Private Const RTSPBUFFERSIZE1 As Integer = 5120
	Private Const RTSPBUFFERSIZE2 As Integer = 40960
	''' <summary>
	''' Upper bound on the characters accumulated while looking for the end of a reply header; once
	''' the stored header is longer, parsertspbuffer sets parseerror and the session ignores all
	''' further data until a reconnect.
	''' </summary>
	Private Const MAXRESPONSE As Integer = 102400
	Private Const HTTPVER As String = "HTTP/1.0"
	''' <summary>
	''' One-shot watchdog in milliseconds; samplereceivedhandler pushes it back by this amount on
	''' every qualifying sample, so 60 seconds without samples triggers reconnectcallback.
	''' </summary>
	Private Const STANDARDRECONNECTINTERVAL As Integer = 60000
	''' <summary>
	''' Base of the one-shot forced reconnect, 21600000 ms = 6 hours; attachcore adds 20 times
	''' CommonShared.RandomGetInt2() milliseconds on top.
	''' </summary>
	Private Const FORCEDRECONNECTINTERVALBASE As Integer = 21600000
	''' <summary>
	''' Default keepalive period in milliseconds for parametertimer; the constructor halves it to
	''' 25000 when rtspfilter is 2.
	''' </summary>
	Private Const DEFAULTRTSPKEEPALIVEINTERVAL As Integer = 50000
	''' <summary>
	''' Period in milliseconds of pingcallback, which reports whether any mediatype-0 sample arrived
	''' since its last tick.
	''' </summary>
	Private Const PINGINTERVAL As Integer = 12000
	''' <summary>
	''' Quality window in seconds: qualitytimer fires every 4000 ms and qualitycallback divides the
	''' samples counted in that window by 4 to get a per-second rate.
	''' </summary>
	Private Const QUALITYINTERVAL As Integer = 4
	Private Const RTPHEADERSIZE As Integer = 12
	''' <summary>
	''' Cap on queued backchannel frames; AudioData drops new frames once more than 40 are waiting.
	''' detachcore also uses it as a 40 ms wait for the TEARDOWN reply.
	''' </summary>
	Private Const MAXBACKPACKETCOUNT As Integer = 40

	''' <summary>
	''' CR and LF, used by every header parser to find where a header line ends.
	''' </summary>
	Private DELIMITERS As Char() = New [Char]() {ChrW(13), ChrW(10)}
	Private SPACER As Char() = New [Char]() {ChrW(32)}

	'rtsp control
	Private rtspbrandid As Integer
	Private rtspserverid As Short
	Private rtspdeviceid As Short
	Private rtspstreamindex As Integer
	Private rtspdeviceaddress As String
	Private rtspstreamaddress As String
	Private rtspport As Integer
	Private rtspusername As String
	Private rtsppassword As String
	Private rtsptransport As RTPTransport
	''' <summary>
	''' Eight consecutive local ports from startrtpport, used in pairs by composetransportline: 0-1
	''' video, 2-3 audio, 4-5 application, 6-7 backchannel audio. They stay 0 when startrtpport is
	''' not positive.
	''' </summary>
	Private rtsprtpports(7) As Integer
	Private rtspuseaudio As Boolean
	Private rtspcustomreconnect As Boolean
	Private rtsphttpport As Integer
	Private rtsphttpsport As Integer
	Private rtspkeepalive As String
	Private rtspusertcpwithhttp As Boolean
	Private rtspfilter As Integer
	''' <summary>
	''' Decides HTTPS certificate validity; the web request lambdas forward each check to it
	''' together with rtspdeviceid.
	''' </summary>
	Private rtspcertificatecallback As DeviceCertificateCallback
	Private rtspbackchannel As Boolean
	''' <summary>
	''' Windows file times in UTC (convertiso8601 reads them with FromFileTimeUtc); a start of 0
	''' makes PLAY ask for a live range, and a stop of 0 leaves the clock range open-ended.
	''' </summary>
	Private rtsprangestartstamp As Long
	Private rtsprangestopstamp As Long
	Private rtsphost As String
	Private rtsppath As String
	Private globaltimer As MainTimer
	Private standardreconnecttimer As Threading.Timer
	Private forcedreconnecttimer As Threading.Timer
	Private parametertimer As Threading.Timer
	Private pingtimer As Threading.Timer
	''' <summary>
	''' Replaced on every attachcore; callers on other threads (AudioData, backthreadwork) copy it
	''' into a local first so one call works on one state even if a reconnect swaps it meanwhile.
	''' </summary>
	Private mainstate As MainRTSPState
	''' <summary>
	''' Makes Detach do its work once; Attach clears it again.
	''' </summary>
	Private detachedflag As Boolean
	''' <summary>
	''' Auto-reset event created signaled and used as a lock: only one receive callback at a time
	''' may run parsertspbuffer, because the parse state in MainRTSPState is not split per thread.
	''' </summary>
	Private datahandle As AutoResetEvent = New AutoResetEvent(True)
	''' <summary>
	''' Lock around the reconnect and custom timer fields, shared by detachcore,
	''' samplereceivedhandler and pageviewcommandhandler so none of them touches a timer another
	''' thread is disposing.
	''' </summary>
	Private timerhandle As AutoResetEvent = New AutoResetEvent(True)
	''' <summary>
	''' reconnectcore only goes ahead when TryEnter succeeds; Attach resets this object and Detach
	''' calls ReleaseWait on it before tearing the session down.
	''' </summary>
	Private sharedmutex As CommonSharedMutex = New CommonSharedMutex()
	''' <summary>
	''' Serializes reconnectcore with customtimercallback and pageviewcommandhandler, so their
	''' comparison against customid happens while no reconnect is replacing it.
	''' </summary>
	Private reconnecthandle As AutoResetEvent = New AutoResetEvent(True)

	' RTCP report handling
	Private metadatapingcallback As MetaDataCallback
	Private metadataqualitycallback As MetaDataCallback
	''' <summary>
	''' Set to 1 by each mediatype-0 sample and cleared by pingcallback, so each ping reports
	''' activity for its own 12-second window only.
	''' </summary>
	Private samplecounter As Integer
	Private keepaliveinterval As Integer
	''' <summary>
	''' Set to 1 when a SET_PARAMETER reply is 200; with rtspfilter 2, reconnectcallback reconnects
	''' whenever it finds this still 0 and otherwise clears it for the next period.
	''' </summary>
	Private keepaliveanswer As Integer

	' backchannel
	Private backthread As Thread
	''' <summary>
	''' Manual-reset event at index 0 of the worker's WaitAny; once set it stays set until Attach
	''' resets it, so the worker exits even when data is also pending.
	''' </summary>
	Private backclosehandle As ManualResetEvent
	''' <summary>
	''' Stays set while backpacketqueue holds frames; the worker resets it when it empties the
	''' queue.
	''' </summary>
	Private backdatahandle As ManualResetEvent
	''' <summary>
	''' Auto-reset event created signaled and used as the lock on backpacketqueue between AudioData
	''' and backthreadwork.
	''' </summary>
	Private backqueuehandle As AutoResetEvent
	Private backpacketqueue As Queue(Of Byte())
	''' <summary>
	''' Latched when a synchronous send by the worker throws; from then on AudioData drops every
	''' frame.
	''' </summary>
	Private backchannelerror As Boolean

	'quality watch
	Private qualitytimer As Threading.Timer
	''' <summary>
	''' Counts mediatype-0 samples between qualitycallback ticks; samplereceivedhandler stops
	''' incrementing just under Integer.MaxValue so it cannot overflow.
	''' </summary>
	Private qualitycounter As Integer
	Private qualitywatchlevel As Integer

	''' <summary>
	''' Set by InjectCustomParams; only then does attachcore run the brand-6 profile maintenance and
	''' Detach(cleanup) remove the profile.
	''' </summary>
	Private customset As Boolean
	Private customdeviceports As Integer
	Private customdeviceport As Integer
	Private custommediatypeid As Integer
	Private customresolutionwidth As Integer
	Private customresolutionheight As Integer
	Private customframerate As Integer
	Private customaudiomode As Short
	Private customcompression As Integer
	Private custommaxbitrate As Integer
	''' <summary>
	''' Device profile number learned from VIEW or CREATE replies; customwisenetcleanup only sends a
	''' remove request when it is not 0.
	''' </summary>
	Private customprofilenumber As Integer
	''' <summary>
	''' Generation number raised on each attachcore that runs custom actions; timer callbacks and
	''' page replies carry their own copy and are ignored once it no longer matches.
	''' </summary>
	Private customid As Long
	Private customtimer As Threading.Timer

	''' <summary>
	''' Only created for brand id 6; its PageData replies drive the custom profile handlers near the
	''' end of the class.
	''' </summary>
	Private simpleparser As SimpleHTTPParser

	''' <summary>
	''' Stores the configuration and starts nothing on the network; Attach opens the session.
	''' Optional helpers (the page parser, the backchannel worker) are created here because they
	''' depend only on the configuration.
	''' </summary>
	Public Sub New(brandid As Integer, serverid As Short, deviceid As Short, streamindex As Integer, deviceaddress As String, streamaddress As String, port As Integer, username As String, password As String, transport As RTPTransport, startrtpport As Integer, useaudio As Boolean, timer As MainTimer, customreconnect As Boolean, httpport As Integer, httpsport As Integer, keepalive As String, usertcpwithhttp As Boolean, filter As Integer, callback As DeviceCertificateCallback, Optional backchannel As Boolean = False)
		rtspbrandid = brandid
		rtspserverid = serverid
		rtspdeviceid = deviceid
		rtspstreamindex = streamindex
		rtspdeviceaddress = deviceaddress
		rtspstreamaddress = streamaddress
		rtspport = port
		rtspusername = username
		rtsppassword = password
		rtsptransport = transport
		' For example startrtpport 5000 fills the array with 5000 through 5007.
		If startrtpport > 0 Then
			For k As Integer = 0 To rtsprtpports.Length - 1
				rtsprtpports(k) = startrtpport + k
			Next
		End If
		rtspuseaudio = useaudio
		rtspcustomreconnect = customreconnect
		rtsphttpport = httpport
		rtsphttpsport = httpsport
		rtspkeepalive = keepalive
		rtspusertcpwithhttp = usertcpwithhttp
		rtspfilter = filter
		rtspcertificatecallback = callback
		rtspbackchannel = backchannel
		keepaliveinterval = DEFAULTRTSPKEEPALIVEINTERVAL
		' With rtspfilter 2 keepalives run every 25000 ms, and attachcore also makes the standard
		' reconnect timer periodic so keepalive answers can be checked each minute.
		If rtspfilter = 2 Then
			keepaliveinterval = 25000
		End If

		globaltimer = timer

		' Fills rtsphost and rtsppath, which every RTSP request line and digest URI is built from.
		parseaddress(streamaddress)

		If rtspbrandid = 6 Then
			simpleparser = New SimpleHTTPParser(deviceaddress, username, password, 0, httpsport, deviceid, callback)
			AddHandler simpleparser.PageResult, AddressOf pageresulthandler
			AddHandler simpleparser.PageData, AddressOf pagedatahandler
		End If

		' True when RTP is not carried over UDP; only then do backchannel frames go onto the RTSP
		' TCP socket, which is what backthreadwork writes to.
		Dim rtspdirect As Boolean = ((rtsptransport And RTPTransport.RTPOVERUDP) = 0)

		If rtspbackchannel Then
			' No worker is started for HTTPS, because frames would have no socket to go to;
			' AudioData also returns before touching the queue in that case.
			If rtspdirect AndAlso Not ishttpsused() Then
				backthread = New Thread(AddressOf backthreadwork)
				backclosehandle = New ManualResetEvent(False)
				backdatahandle = New ManualResetEvent(False)
				backqueuehandle = New AutoResetEvent(True)
				backpacketqueue = New Queue(Of Byte())
				backthread.Start()
			End If
		End If
	End Sub

	''' <summary>
	''' Must be called before Attach for the values to reach the custom profile handlers. Zero in
	''' any numeric setting means "leave the device value alone" in the create and update URLs.
	''' </summary>
	Public Sub InjectCustomParams(deviceports As Integer, deviceport As Integer, mediatypeid As Integer, resolutionwidth As Integer, resolutionheight As Integer, framerate As Integer, audiomode As Short, compression As Integer, maxbitrate As Integer)
		customset = True
		customdeviceports = deviceports
		customdeviceport = deviceport
		custommediatypeid = mediatypeid
		customresolutionwidth = resolutionwidth
		customresolutionheight = resolutionheight
		customframerate = framerate
		customaudiomode = audiomode
		customcompression = compression
		custommaxbitrate = maxbitrate
		' Cleared so a later cleanup cannot remove a profile number learned under an earlier
		' configuration.
		customprofilenumber = 0
	End Sub

	''' <summary>
	''' Starts a session; must be paired with Detach. Calling it again after Detach builds a fresh
	''' MainRTSPState.
	''' </summary>
	Public Sub Attach()
		sharedmutex.Reset()
		detachedflag = False

		If Not rtspcustomreconnect Then
			' With rtspcustomreconnect the owner supplies its own liveness handling, so the ping
			' metadata timer is not started.
			pingtimer = New Threading.Timer(AddressOf pingcallback, Nothing, PINGINTERVAL, PINGINTERVAL)
		End If

		' A thread that Detach has joined cannot be started again, so a new Thread object is made
		' and the close event cleared before it starts.
		If backthread IsNot Nothing AndAlso Not backthread.IsAlive Then
			backclosehandle.Reset()
			backthread = New Thread(AddressOf backthreadwork)
			backthread.Start()
		End If

		' customrun True so the first attach also runs the custom profile actions when customset
		' is on.
		attachcore(rtspstreamaddress, rtsppath, True)
	End Sub

	''' <summary>
	''' Stops everything Attach started: timers first so none of them fires into a half-closed
	''' state, then the session, then the backchannel worker.
	''' </summary>
	Public Sub Detach(Optional cleanup As Boolean = False)
		' A second Detach, or an AudioClose after a Detach, does nothing.
		If detachedflag Then Return

		If pingtimer IsNot Nothing Then
			pingtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			pingtimer.Dispose()
			pingtimer = Nothing
		End If

		If qualitytimer IsNot Nothing Then
			qualitytimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			qualitytimer.Dispose()
			qualitytimer = Nothing
		End If

		' Called before detachcore so the shared mutex no longer holds back the teardown.
		sharedmutex.ReleaseWait()

		detachcore()

		' Cleanup only applies when custom parameters were injected; for brand 6 it removes the
		' device profile this class created or found.
		If cleanup AndAlso customset Then
			Select Case rtspbrandid
				Case 6
					customwisenetcleanup()
			End Select
		End If

		' Setting the close event makes WaitAny in backthreadwork return index 0 even if data is
		' pending, and Join waits until the worker has left its loop.
		If backthread IsNot Nothing Then
			backclosehandle.Set()
			backthread.Join()
		End If

		detachedflag = True
	End Sub

	Public Sub ProvidePingMetaData(datacallback As MetaDataCallback)
		metadatapingcallback = datacallback
	End Sub

	Public Sub ProvideQualityMetaData(datacallback As MetaDataCallback)
		metadataqualitycallback = datacallback
	End Sub

	''' <summary>
	''' A level above 0 starts the 4-second quality timer once and later calls only change the
	''' threshold; 0 or less stops and disposes it.
	''' </summary>
	Public Sub WatchQuality(level As Integer)
		qualitywatchlevel = level
		If level > 0 Then
			If qualitytimer Is Nothing Then
				qualitytimer = New Threading.Timer(AddressOf qualitycallback, Nothing, QUALITYINTERVAL * 1000, QUALITYINTERVAL * 1000)
			End If
		Else
			If qualitytimer IsNot Nothing Then
				qualitytimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
				qualitytimer.Dispose()
				qualitytimer = Nothing
			End If
		End If
	End Sub

	''' <summary>
	''' Read by sendrtspplay and passed into every receiver when it is installed, so it must be set
	''' before Attach (or before a reconnect) to take effect.
	''' </summary>
	Public Sub SetRangeTimes(starttimestamp As Long, stoptimestamp As Long)
		rtsprangestartstamp = starttimestamp
		rtsprangestopstamp = stoptimestamp
	End Sub

	''' <summary>
	''' Closing the audio upload closes the whole session, since the backchannel shares it.
	''' </summary>
	Public Sub AudioClose() Implements IAudioUpload.AudioClose
		Detach()
	End Sub

	''' <summary>
	''' Turns one block of audio into an RTP packet and, for interleaved transport, queues it as a
	''' framed packet for backthreadwork. Data is dropped without error before PLAY has succeeded,
	''' after a send failure, or when no sender was installed.
	''' </summary>
	Public Sub AudioData(data As Byte(), datasize As Integer) Implements IAudioUpload.AudioData
		Dim rtspstate As MainRTSPState = mainstate

		If rtspstate Is Nothing Then Return
		If Not rtspstate.isplaying Then Return
		If backchannelerror Then Return
		If rtspstate.audiortpsender Is Nothing Then Return

		' The sender builds the RTP packet; over UDP nothing further happens here.
		Dim packet As Byte() = rtspstate.audiortpsender.SendSimplePacket(data, datasize)

		' Frames are only queued when RTP travels inside the RTSP TCP connection.
		Dim rtpdirect As Boolean = ((rtsptransport And RTPTransport.RTPOVERUDP) = 0)

		If rtpdirect Then
			Dim packetlen As Integer = packet.Length
			' Interleaved frame: byte 36 ('$'), the audio RTP channel, a 2-byte length at offset 2
			' written by BitHelper.ConvertBack2, then the packet. A 172-byte RTP packet gives a
			' 176-byte frame.
			Dim bypacket(4 + packetlen - 1) As Byte
			bypacket(0) = 36
			bypacket(1) = rtspstate.audiortpchannel
			BitHelper.ConvertBack2(bypacket, 2, packetlen)
			System.Buffer.BlockCopy(packet, 0, bypacket, 4, packetlen)

			' Over HTTPS no backchannel queue exists, so the frame is discarded here.
			If ishttpsused() Then Return
			backqueuehandle.WaitOne()
			' Count > 40 lets the queue reach 41 frames; after that new frames are dropped rather
			' than delaying audio without limit.
			If backpacketqueue.Count > MAXBACKPACKETCOUNT Then
				backqueuehandle.Set()
				Return
			End If
			backpacketqueue.Enqueue(bypacket)
			backdatahandle.Set()
			backqueuehandle.Set()
		End If
	End Sub

	Private Sub parseaddress(address As String)
		Dim urlstring As String = ""

		' The search for the path starts after the scheme so the slashes of "//" are skipped.
		Dim located As Integer = address.IndexOf("/"c, RTSPPROTOCOL.Length)
		If located = -1 Then
			rtsphost = address.Substring(RTSPPROTOCOL.Length)
			rtsppath = ""
		Else
			rtsphost = address.Substring(RTSPPROTOCOL.Length, located - RTSPPROTOCOL.Length)
			rtsppath = address.Substring(located)
		End If

		' When CommonShared.GetNetworkPort finds a port in the host part, urlstring replaces
		' rtsphost and the port replaces rtspport, except for http addresses, which keep the
		' configured port.
		Dim netport As Integer = CommonShared.GetNetworkPort(rtsphost, urlstring)
		If netport > 0 Then
			rtsphost = urlstring
			If Not rtspstreamaddress.StartsWith(HTTPPROTOCOL, StringComparison.OrdinalIgnoreCase) Then
				rtspport = netport
			End If
		End If
	End Sub

	''' <summary>
	''' Tears down the current MainRTSPState in a fixed order. Each of udphandle, keepalivehandle
	''' and connectionhandle is waited on and not set again, so callbacks still running on this
	''' abandoned state find them held and back off instead of reopening anything.
	''' </summary>
	Private Sub detachcore()
		If mainstate Is Nothing Then Return

		' Holding udphandle here keeps the SETUP branch of parsertspresponsestring from installing
		' receivers while they are being closed.
		mainstate.udphandle.WaitOne()
		If Not rtspbackchannel Then
			closereceivers(mainstate)
		Else
			closesenders(mainstate)
		End If

		' Waiting on keepalivehandle lets a keepalive already being sent finish and blocks new
		' ones, so TEARDOWN does not share the socket with one.
		mainstate.keepalivehandle.WaitOne()
		' teardown becomes 1 only when a PLAY reply was 200, so TEARDOWN is only sent for a
		' session the server actually started.
		If mainstate.teardown = 1 Then
			mainstate.cseq += 1
			mainstate.maincommand = "TEARDOWN"
			mainstate.reconnected = False
			sendcontrolcommand(mainstate)
			' Waits at most 40 ms for the TEARDOWN reply to set teardownhandle; the sockets are
			' closed below whether it came or not.
			mainstate.teardownhandle.WaitOne(MAXBACKPACKETCOUNT, False)
		End If

		' Holding connectionhandle makes creatertspconnection and the create-request methods
		' return at once, so no callback can open a new socket on this state after it has been
		' closed.
		mainstate.connectionhandle.WaitOne()
		If Not ishttpsused() Then
			closesocket(mainstate, 0)
			closesocket(mainstate, 1)
		Else
			closehttppostobjects(mainstate)
			closehttpgetobjects(mainstate)
		End If

		' The reconnect and custom timers are disposed under timerhandle because
		' samplereceivedhandler and pageviewcommandhandler call Change on them from other threads.
		timerhandle.WaitOne()
		If standardreconnecttimer IsNot Nothing Then
			standardreconnecttimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			standardreconnecttimer.Dispose()
			standardreconnecttimer = Nothing
		End If

		If forcedreconnecttimer IsNot Nothing Then
			forcedreconnecttimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			forcedreconnecttimer.Dispose()
			forcedreconnecttimer = Nothing
		End If

		If customtimer IsNot Nothing Then
			customtimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			customtimer.Dispose()
			customtimer = Nothing
		End If

		timerhandle.Set()

		If parametertimer IsNot Nothing Then
			parametertimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			parametertimer.Dispose()
			parametertimer = Nothing
		End If
	End Sub

	''' <summary>
	''' Closing the request stream alone leaves the POST request pending; readresponseasync then
	''' fetches and closes its response so the connection is released. Without an open stream, Abort
	''' cancels the request.
	''' </summary>
	Private Sub closehttppostobjects(rtspstate As MainRTSPState)
		If rtspstate.httppostrequeststream IsNot Nothing Then
			Try
				rtspstate.httppostrequeststream.Close()
			Catch ex As Exception
				'do nothing (timeout)
			End Try
			' Finishes the request by reading and closing its response.
			readresponseasync(rtspstate.httppostrequest)
		Else
			If rtspstate.httppostrequest IsNot Nothing Then
				Try
					rtspstate.httppostrequest.Abort()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' If a response exists, its stream and the response itself are closed; otherwise the
	''' still-pending GET is aborted so its callback stops waiting.
	''' </summary>
	Private Sub closehttpgetobjects(rtspstate As MainRTSPState)
		If rtspstate.httpgetresponse IsNot Nothing Then
			If rtspstate.httpgetresponsestream IsNot Nothing Then
				Try
					rtspstate.httpgetresponsestream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
			End If

			Try
				rtspstate.httpgetresponse.Close()
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		Else
			If rtspstate.httpgetrequest IsNot Nothing Then
				Try
					rtspstate.httpgetrequest.Abort()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Shutdown can throw on a socket that never connected, so it is guarded; Close runs either
	''' way.
	''' </summary>
	Private Sub closesocket(rtspstate As MainRTSPState, index As Integer)
		If rtspstate.rtspsockets(index) Is Nothing Then Return

		Try
			rtspstate.rtspsockets(index).Shutdown(SocketShutdown.Both)
		Catch ex As Exception
			'do nothing (timeout)
		End Try

		rtspstate.rtspsockets(index).Close()
	End Sub

	''' <summary>
	''' Builds a fresh MainRTSPState and starts the first step of the session for whichever
	''' transport is configured, then arms the timers. customrun controls whether the brand-specific
	''' profile work runs too.
	''' </summary>
	Private Sub attachcore(address As String, path As String, customrun As Boolean)
		' The HTTPS path also needs the RTSPOVERHTTP flag; with only an HTTPS port configured
		' nothing is started.
		If ishttpsused() AndAlso Not ishttpused() Then Return

		' A smaller buffer is enough when the TCP connection carries only control text.
		If (rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
			mainstate = New MainRTSPState(RTSPBUFFERSIZE1)
		Else
			mainstate = New MainRTSPState(RTSPBUFFERSIZE2)
		End If
		mainstate.rtspaddress = address
		mainstate.rtsppath = path
		mainstate.cseq = 1
		' HTTPS replies come through HttpWebRequest, which has already consumed the HTTP header,
		' so parsing starts at RTSP (type 0); the raw HTTP tunnel starts at type 100 to parse the
		' GET reply header itself.
		If ishttpsused() Then
			mainstate.maincommand = "GET"
			mainstate.receivetype = 0
		Else
			If ishttpused() Then
				mainstate.maincommand = "GET"
				mainstate.receivetype = 100
			Else
				mainstate.maincommand = "OPTIONS"
				mainstate.receivetype = 0
			End If
		End If

		' Both reconnect timers are one-shot. The standard one is pushed back by each sample; the
		' forced one ends a session after about six hours no matter what. State 1 makes
		' reconnectcallback pass customrun True.
		If Not rtspcustomreconnect Then
			standardreconnecttimer = New Threading.Timer(AddressOf reconnectcallback, 1, STANDARDRECONNECTINTERVAL, Threading.Timeout.Infinite)
			' Jitter so that many streams started together do not all reconnect at the same
			' moment: 20 times the random value in milliseconds, e.g. 20000 ms for a value of
			' 1000.
			Dim additional As Integer = 2 * CommonShared.RandomGetInt2()
			forcedreconnecttimer = New Threading.Timer(AddressOf reconnectcallback, 1, FORCEDRECONNECTINTERVALBASE + additional * 10, Threading.Timeout.Infinite)
		End If

		' For rtspfilter 2 the standard timer fires every minute instead of once, and
		' reconnectcallback decides from keepaliveanswer whether a reconnect is needed.
		If rtspfilter = 2 Then
			standardreconnecttimer?.Dispose()
			standardreconnecttimer = New Threading.Timer(AddressOf reconnectcallback, 1, STANDARDRECONNECTINTERVAL, STANDARDRECONNECTINTERVAL)
		End If

		' The port is left out of the URL when it is 443, the HTTPS default; an address that does
		' not form a valid Uri leaves the new state idle until a reconnect timer fires.
		If ishttpsused() Then
			Dim urlstring As String = "https://" + rtsphost + If(rtsphttpsport = 443, "", ":" + Converter.ToString(rtsphttpsport)) + mainstate.rtsppath
			Dim uristring As Uri
			Try
				uristring = New Uri(urlstring)
			Catch ex As UriFormatException
				Return
			End Try

			mainstate.mainresponsestring = ""
			mainstate.rtspdatastring = ""
			createhttpgetrequest(mainstate, uristring, False)
			sendcontrolcommand(mainstate)
		Else
			Dim parsedaddress As IPAddress = Nothing
			' A literal IP connects at once; a host name goes through an asynchronous DNS lookup,
			' and a lookup that fails to start leaves the session idle until a reconnect timer
			' fires.
			If IPAddress.TryParse(rtsphost, parsedaddress) Then
				'direct IP
				mainstate.rtspendpoint = New IPEndPoint(parsedaddress, rtspport)
				mainstate.httpendpoint = New IPEndPoint(parsedaddress, rtsphttpport)
				creatertspconnection(mainstate)
			Else
				' Both endpoints are filled from the resolved address so creatertspconnection can
				' pick the RTSP or HTTP port later.
				Try
					Dns.BeginGetHostEntry(rtsphost, New AsyncCallback(AddressOf dnsrequestcallback), mainstate)
				Catch ex As Exception
					'do nothing (I assume that a resolution timeout)
				End Try
			End If
		End If

		' The keepalive timer is given this state object, so ticks after a reconnect act on the
		' state they were created for; detachcore disposes it first.
		If rtspkeepalive <> "" Then
			parametertimer = New Threading.Timer(AddressOf parametertimercallback, mainstate, keepaliveinterval, keepaliveinterval)
		End If

		' A new customid makes replies and timer ticks from earlier runs stale. The 35-second
		' timer repeats the profile check until pageviewcommandhandler finds the profile matches
		' and stops the timer.
		If customrun AndAlso customset Then
			customid += 1
			Select Case rtspbrandid
				Case 6
					customtimer = New Threading.Timer(AddressOf customtimercallback, customid, 35000, 35000)
			End Select

			Select Case rtspbrandid
				Case 6
					customwisenetactions(customid)
			End Select
		End If
	End Sub

	''' <summary>
	''' Prepares the HTTPS GET request that carries server-to-client data of the tunnel;
	''' sendhttpsget adds the session cookie and starts it. Credentials are only attached on the
	''' retry after a 401.
	''' </summary>
	Private Sub createhttpgetrequest(rtspstate As MainRTSPState, source As Uri, usecredentials As Boolean)
		Dim requeststate As HttpWebRequest
		Try
			requeststate = CType(WebRequest.Create(source), HttpWebRequest)
		Catch ex As Exception
			Return
		End Try

		' Returns without storing the request when detachcore holds connectionhandle, so a
		' torn-down state never gets a new request.
		If Not rtspstate.connectionhandle.WaitOne(0, False) Then Return

		requeststate.ProtocolVersion = HttpVersion.Version10
		requeststate.UserAgent = "NORTEVIO"
		requeststate.Accept = "application/x-rtsp-tunnelled"
		requeststate.Proxy = Nothing
		requeststate.Headers.Add("Pragma", "no-cache")
		requeststate.Headers.Add("Cache-Control", "no-cache")
		' Credentials are only set when a user name or password exists; PreAuthenticate sends them
		' with the request instead of waiting for another challenge.
		If usecredentials Then
			If rtspusername <> "" OrElse rtsppassword <> "" Then
				Dim credentials As NetworkCredential = New NetworkCredential(rtspusername, rtsppassword)
				requeststate.Credentials = credentials
				requeststate.PreAuthenticate = True
			End If
		End If
		' Raises the per-host connection limit of the .NET ServicePoint so the parallel GET and
		' POST requests of many cameras on the same host are not queued behind each other.
		If requeststate.ServicePoint.ConnectionLimit <> 1000 Then
			requeststate.ServicePoint.ConnectionLimit = 1000
		End If
		' Certificate checks are decided by the owner's callback with the device id, not by
		' default .NET validation.
		requeststate.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslpolicyerrors As SslPolicyErrors) rtspcertificatecallback.Invoke(rtspdeviceid, certificate, chain, sslpolicyerrors)

		rtspstate.httpgetrequest = requeststate
		rtspstate.connectionhandle.Set()
	End Sub

	''' <summary>
	''' Prepares the HTTPS POST request whose body carries base64 RTSP commands to the server for
	''' the rest of its life.
	''' </summary>
	Private Sub createhttppostrequest(rtspstate As MainRTSPState, source As Uri, usecredentials As Boolean)
		Dim requeststate As HttpWebRequest
		Try
			requeststate = CType(WebRequest.Create(source), HttpWebRequest)
		Catch ex As Exception
			Return
		End Try

		If Not rtspstate.connectionhandle.WaitOne(0, False) Then Return

		requeststate.ProtocolVersion = HttpVersion.Version10
		requeststate.UserAgent = "NORTEVIO"
		requeststate.ContentType = "application/x-rtsp-tunnelled"
		' The declared body length is fixed at 32767, so only that many bytes can be written;
		' parametertimercallback replaces the request once more than 31000 bytes have been sent.
		requeststate.ContentLength = 32767
		requeststate.Method = "POST"
		requeststate.Proxy = Nothing
		requeststate.Headers.Add("Pragma", "no-cache")
		requeststate.Headers.Add("Cache-Control", "no-cache")
		requeststate.Headers.Add("Expires", "Sun, 9 Jan 1972 00:00:00 GMT")
		' The cookie generated for the GET ties this POST to the same tunnel on the server.
		requeststate.Headers.Add("x-sessioncookie", rtspstate.httpguid)
		If usecredentials Then
			If rtspusername <> "" OrElse rtsppassword <> "" Then
				Dim credentials As NetworkCredential = New NetworkCredential(rtspusername, rtsppassword)
				requeststate.Credentials = credentials
				requeststate.PreAuthenticate = True
			End If
		End If
		If requeststate.ServicePoint.ConnectionLimit <> 1000 Then
			requeststate.ServicePoint.ConnectionLimit = 1000
		End If
		requeststate.ServerCertificateValidationCallback = Function(sender As Object, certificate As X509Certificate, chain As X509Chain, sslpolicyerrors As SslPolicyErrors) rtspcertificatecallback.Invoke(rtspdeviceid, certificate, chain, sslpolicyerrors)

		rtspstate.httppostrequest = requeststate
		rtspstate.connectionhandle.Set()
	End Sub

	''' <summary>
	''' Completes the name lookup and connects to the first IPv4 address; a failed lookup or one
	''' without IPv4 results leaves the session idle until a reconnect timer fires.
	''' </summary>
	Private Sub dnsrequestcallback(ar As IAsyncResult)
		Dim rtspstate As MainRTSPState = CType(ar.AsyncState, MainRTSPState)

		Dim dnsanswer As IPHostEntry
		Try
			dnsanswer = Dns.EndGetHostEntry(ar)
		Catch ex As Exception
			Return
		End Try

		If dnsanswer.AddressList Is Nothing Then Return
		If UBound(dnsanswer.AddressList) = -1 Then Return

		Dim sortaddress As IPAddress = Nothing
		Dim sortfound As Boolean
		' Only IPv4 is used because creatertspconnection always creates InterNetwork sockets.
		For Each item In dnsanswer.AddressList
			sortaddress = item
			If sortaddress.AddressFamily = AddressFamily.InterNetwork Then
				sortfound = True
				Exit For
			End If
		Next

		If sortfound Then
			rtspstate.rtspendpoint = New IPEndPoint(sortaddress, rtspport)
			rtspstate.httpendpoint = New IPEndPoint(sortaddress, rtsphttpport)
			creatertspconnection(rtspstate)
		End If
	End Sub

	''' <summary>
	''' Opens the TCP connection for the next command, replacing any old socket at the same index.
	''' Over the HTTP tunnel, socket 0 carries the GET (replies flow back on it) and socket 1
	''' carries the POST that commands are written to.
	''' </summary>
	Private Sub creatertspconnection(rtspstate As MainRTSPState)
		' Returns when detachcore holds connectionhandle; the handle is set again below once the
		' socket fields are updated.
		If Not rtspstate.connectionhandle.WaitOne(0, False) Then Return

		Dim socketindex As Integer
		' A pending RTSP command cannot go out before the POST header has been sent, so it is
		' parked in mainrtspcommand and POST is sent first; rtspsendcallback restores it
		' afterwards.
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

		closesocket(rtspstate, socketindex)

		' The new connection starts with empty parse state so leftovers of the old reply cannot be
		' mixed into the next one.
		rtspstate.mainresponsestring = ""
		rtspstate.rtspdatastring = ""
		rtspstate.rtspdatasize = 0
		rtspstate.rtspdataread = 0
		rtspstate.httpdatasize = 0
		rtspstate.httpdataread = 0
		rtspstate.rtspsockets(socketindex) = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
		rtspstate.rtspsocketindex = socketindex
		rtspstate.connectionhandle.Set()

		' Tunnelled sessions connect to the HTTP port, all others to the RTSP port.
		Dim usedendpoint As IPEndPoint
		If Not ishttpused() Then
			usedendpoint = rtspstate.rtspendpoint
		Else
			usedendpoint = rtspstate.httpendpoint
		End If

		' Connect failures are ignored; the reconnect timers take care of recovery.
		Dim state As New SendState(rtspstate, rtspstate.rtspsockets(socketindex))

		Try
			rtspstate.rtspsockets(socketindex).BeginConnect(usedendpoint, New AsyncCallback(AddressOf rtspconnectcallback), state)
		Catch ex As Exception
			'do nothing (timeout)
		End Try
	End Sub

	''' <summary>
	''' Once connected, starts the receive loop for this socket and then sends the pending command,
	''' so the reply can never arrive before a read is posted.
	''' </summary>
	Private Sub rtspconnectcallback(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim socketstate As Socket = state.sendsocketstate

		Try
			socketstate.EndConnect(ar)
		Catch ex As Exception
			'do nothing (timeout)
			Return
		End Try

		' Socket 0 replies are parsed; the POST socket carries no useful replies, so its data is
		' read into a 256-byte scratch buffer and dropped, which keeps the connection draining.
		If rtspstate.rtspsocketindex = 0 Then
			Try
				socketstate.BeginReceive(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, SocketFlags.None, New AsyncCallback(AddressOf rtspreceivecallback0), state)
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		Else
			Try
				socketstate.BeginReceive(rtspstate.uselessbuffer, 0, 256, SocketFlags.None, New AsyncCallback(AddressOf rtspreceivecallback1), state)
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		End If

		' Sends whatever maincommand currently names on this state.
		sendcontrolcommand(rtspstate)
	End Sub

	''' <summary>
	''' Sends the tunnel GET on the raw HTTP socket. The reply header is parsed in state 100; a 200
	''' with the tunnel content type moves on to opening the POST socket.
	''' </summary>
	Private Sub sendhttpget(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim newguid As Guid = Guid.NewGuid()
		' Each GET gets a new cookie: 16 GUID bytes in base64 give 24 characters, and dropping the
		' two "=" padding characters leaves 22.
		rtspstate.httpguid = Convert.ToBase64String(newguid.ToByteArray()).TrimEnd("="c)

		Dim rtspcommand As String = "GET " + rtspstate.rtsppath + " " + HTTPVER + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									"x-sessioncookie: " + rtspstate.httpguid + ChrW(13) + ChrW(10) +
									"Accept: application/x-rtsp-tunnelled" + ChrW(13) + ChrW(10) +
									"Pragma: no-cache" + ChrW(13) + ChrW(10) +
									"Cache-Control: no-cache" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)

		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0
		' Turns on parsertspbuffer, which ignores incoming data until a command expecting a reply
		' has been sent.
		rtspstate.awaitingdata = True

		Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

		Dim reconnect As Boolean
		Try
			rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
		Catch ex As Exception
			'do nothing (timeout)
			reconnect = True
		End Try

		' One immediate reconnect is allowed per step; reconnected stays true until a reply moves
		' the session to its next step, so repeated failures fall back to the reconnect timers.
		If reconnect Then
			If Not rtspstate.reconnected Then
				rtspstate.reconnected = True
				creatertspconnection(rtspstate)
			End If
		End If
	End Sub

	''' <summary>
	''' Adds the new session cookie to the prepared HTTPS GET and starts it;
	''' httpsgetresponsecallback continues the tunnel setup.
	''' </summary>
	Private Sub sendhttpsget(rtspstate As MainRTSPState)
		Dim newguid As Guid = Guid.NewGuid()
		rtspstate.httpguid = Convert.ToBase64String(newguid.ToByteArray()).TrimEnd("="c)
		' The cookie is created here because the POST request made after this GET's response must
		' carry the same value.
		rtspstate.httpgetrequest.Headers.Add("x-sessioncookie", rtspstate.httpguid)

		rtspstate.awaitingdata = True

		Dim state As New SendState(rtspstate, rtspstate.httpgetrequest)

		Try
			rtspstate.httpgetrequest.BeginGetResponse(New AsyncCallback(AddressOf httpsgetresponsecallback), state)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then
				Try
					ex.Response.Close()
				Catch ex2 As Exception
					'do nothing (timeout)
				End Try
			End If
		Catch ex As Exception
			'do nothing (timeout)
		End Try
	End Sub

	''' <summary>
	''' Asks for the POST request stream; on failure the request is completed through
	''' readresponseasync so it does not stay pending.
	''' </summary>
	Private Sub sendhttpspost(rtspstate As MainRTSPState)
		Dim state As New SendState(rtspstate, rtspstate.httppostrequest)

		Try
			rtspstate.httppostrequest.BeginGetRequestStream(New AsyncCallback(AddressOf httpspostrequestcallback), state)
		Catch ex As Exception
			readresponseasync(rtspstate.httppostrequest)
		End Try
	End Sub

	''' <summary>
	''' Stores the POST request stream that every later command is written to.
	''' </summary>
	Private Sub httpspostrequestcallback(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim requeststate As HttpWebRequest = state.sendrequeststate

		Try
			rtspstate.httppostrequeststream = requeststate.EndGetRequestStream(ar)
		Catch ex As Exception
			readresponseasync(requeststate)
			Return
		End Try

		' On a fresh tunnel (no PLAY yet) the RTSP session starts with OPTIONS. Otherwise this
		' POST replaced a full one during keepalive, and the keepalive is sent 4 seconds later.
		If rtspstate.teardown = 0 Then
			rtspstate.maincommand = "OPTIONS"
			sendcontrolcommand(rtspstate)
		Else
			' The event is never set, so RegisterWaitForSingleObject simply times out after 4000
			' ms and runs parametertimercallback once, as a one-shot delay.
			Dim holder As New ManualResetEvent(False)
			ThreadPool.RegisterWaitForSingleObject(holder, Sub(tempstate As Object, timedout As Boolean) parametertimercallback(tempstate), rtspstate, 4000, True)
		End If
	End Sub

	''' <summary>
	''' Handles the HTTPS GET response: retries once with credentials on 401, checks that the reply
	''' is an RTSP tunnel, starts reading it, and then opens the POST side.
	''' </summary>
	Private Sub httpsgetresponsecallback(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim requeststate As HttpWebRequest = state.sendrequeststate

		' The URL is rebuilt here because the retry and the POST requests need a Uri, in the same
		' form attachcore used.
		Dim urlstring As String = "https://" + rtsphost + If(rtsphttpsport = 443, "", ":" + Converter.ToString(rtsphttpsport)) + rtspstate.rtsppath
		Dim uristring As Uri
		Try
			uristring = New Uri(urlstring)
		Catch ex As UriFormatException
			Return
		End Try

		Dim responsestate As HttpWebResponse = Nothing
		Dim reconnect As Boolean
		Dim authneeded As Boolean
		Try
			responsestate = CType(requeststate.EndGetResponse(ar), HttpWebResponse)
		Catch ex As WebException
			reconnect = True

			If Not ex.Response Is Nothing Then
				Dim exresponsestate As HttpWebResponse = CType(ex.Response, HttpWebResponse)
				' The retry happens only once: the second request already has Credentials, so a
				' second 401 ends in the plain return below.
				If exresponsestate.StatusCode = HttpStatusCode.Unauthorized Then
					If requeststate.Credentials Is Nothing Then
						If rtspusername <> "" OrElse rtsppassword <> "" Then
							authneeded = True
						End If
					End If
				End If

				safeclose(exresponsestate)
			End If
		Catch ex As Exception
			reconnect = True
		End Try

		If reconnect Then
			' Any other failure returns without action and the session waits for a reconnect
			' timer.
			If authneeded Then
				createhttpgetrequest(rtspstate, uristring, True)
				sendcontrolcommand(rtspstate)
			End If
			Return
		End If

		rtspstate.httpgetresponse = responsestate

		Dim responsestream As Stream
		Dim reconnect2, reconnect3 As Boolean
		Try
			responsestream = responsestate.GetResponseStream()
		Catch ex As Exception
			responsestream = Nothing
			reconnect2 = True
		End Try

		If Not reconnect2 Then
			rtspstate.httpgetresponsestream = responsestream
			state.sendstreamstate = responsestream
			' The read loop starts before the content type is checked; if the check fails,
			' parseerror makes the parser drop what the loop reads.
			Try
				responsestream.BeginRead(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, New AsyncCallback(AddressOf httpsgetreadcallback), state)
			Catch ex As Exception
				reconnect3 = True
			End Try
		End If

		If reconnect2 OrElse reconnect3 Then
			Try
				responsestate.Close()
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		Else
			Dim contentstring As String
			Try
				contentstring = responsestate.ContentType
			Catch ex As Exception
				contentstring = ""
			End Try

			' Without the tunnel content type this is not an RTSP tunnel; parseerror stops parsing
			' and the POST side is never opened.
			If contentstring = "" Then
				rtspstate.parseerror = True
				Return
			End If

			If contentstring.IndexOf("application/x-rtsp-tunnel", StringComparison.OrdinalIgnoreCase) = -1 Then
				rtspstate.parseerror = True
				Return
			End If

			' The POST must be created after this response because it reuses the cookie
			' sendhttpsget put into httpguid; httpsposturi is kept so keepalives can replace the
			' POST later.
			createhttppostrequest(rtspstate, uristring, True)
			rtspstate.httpsposturi = uristring
			rtspstate.maincommand = "POST"
			sendcontrolcommand(rtspstate)
		End If
	End Sub

	''' <summary>
	''' Reads the HTTPS GET stream in a loop and feeds each chunk to parsertspbuffer under
	''' datahandle; a zero-length read or a failure closes the stream and ends the loop.
	''' </summary>
	Private Sub httpsgetreadcallback(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim streamstate As Stream = state.sendstreamstate

		Dim readcount As Integer
		Try
			readcount = streamstate.EndRead(ar)
		Catch ex As Exception
			readcount = 0
		End Try

		' The receive buffer is shared with the socket path, but only one transport is active per
		' session.
		If readcount > 0 Then
			datahandle.WaitOne()
			parsertspbuffer(rtspstate, rtspstate.receivebuffer, readcount)
			datahandle.Set()
		Else
			' End of stream or a read error closes the stream; recovery is left to the reconnect
			' timers.
			Try
				streamstate.Close()
			Catch ex As Exception
				'do nothing (timeout)
			End Try
			Return
		End If

		Dim reconnect As Boolean
		Try
			streamstate.BeginRead(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, New AsyncCallback(AddressOf httpsgetreadcallback), state)
		Catch ex As Exception
			reconnect = True
		End Try

		If reconnect Then
			Try
				streamstate.Close()
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		End If
	End Sub

	''' <summary>
	''' Completes one write of a command to the HTTPS POST stream and counts its bytes toward the
	''' 32767-byte body limit.
	''' </summary>
	Private Sub httpspostrequestwritecallback(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim streamstate As Stream = state.sendstreamstate
		Dim sendedcount As Integer = state.sendcount

		Dim reconnect As Boolean
		Try
			streamstate.EndWrite(ar)
		Catch ex As Exception
			reconnect = True
		End Try

		' Keepalive writes hold sendsynchandle, and the handle is set whether the write succeeded
		' or not.
		If state.sendlock Then
			rtspstate.sendsynchandle.Set()
		End If

		If reconnect Then
			Try
				streamstate.Close()
			Catch ex As Exception
				'do nothing (timeout)
			End Try
			readresponseasync(rtspstate.httppostrequest)
		Else
			' Interlocked because write completions run on pool threads while
			' parametertimercallback reads and resets the total.
			Interlocked.Add(rtspstate.httpspostdatasent, sendedcount)
		End If
	End Sub

	''' <summary>
	''' Sends the POST header on socket 1 with the cookie of the preceding GET, which makes the
	''' server pair the two sockets. rtspsendcallback sends the parked RTSP command once this header
	''' is out.
	''' </summary>
	Private Sub sendhttppost(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String = "POST " + rtspstate.rtsppath + " " + HTTPVER + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									"x-sessioncookie: " + rtspstate.httpguid + ChrW(13) + ChrW(10) +
									"Content-Type: application/x-rtsp-tunnelled" + ChrW(13) + ChrW(10) +
									"Pragma: no-cache" + ChrW(13) + ChrW(10) +
									"Cache-Control: no-cache" + ChrW(13) + ChrW(10) +
									"Content-Length: 32767" + ChrW(13) + ChrW(10) +
									"Expires: Sun, 9 Jan 1972 00:00:00 GMT" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

		Dim reconnect As Boolean
		Try
			rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
		Catch ex As Exception
			'do nothing (timeout)
			reconnect = True
		End Try

		If reconnect Then
			If Not rtspstate.reconnected Then
				rtspstate.reconnected = True
				creatertspconnection(rtspstate)
			End If
		End If
	End Sub

	''' <summary>
	''' Builds the Authorization header (if any) and sends the current maincommand. Socket index 1
	''' is used only for tunnelled commands other than GET, which go through the POST socket.
	''' </summary>
	Private Sub sendcontrolcommand(rtspstate As MainRTSPState)
		Dim index As Integer
		If ishttpused() Then
			If rtspstate.maincommand = "GET" Then
				index = 0
			Else
				index = 1
			End If
		Else
			index = 0
		End If

		Dim authenticator As String
		' Digest is used when set, even if Basic was also offered. The response is MD5(HA1hex ":"
		' nonce ":" HA2hex) with HA1 = MD5(user:realm:password) and HA2 = MD5(method:uri), without
		' qop.
		If rtspstate.digestauth Then
			Dim uri As String
			Select Case rtspstate.maincommand
				Case "GET", "POST"
					uri = rtspstate.digesthttpuri
				Case Else
					uri = rtspstate.digestrtspuri
			End Select
			' A new MD5 object per command, cleared after use.
			Dim md As New MD5CryptoServiceProvider()
			Dim ha1source As String = rtspusername + ":" + rtspstate.digestrealm + ":" + rtsppassword
			Dim ha2source As String = rtspstate.maincommand + ":" + uri
			Dim ha1data() As Byte = md.ComputeHash(Encoding.UTF8.GetBytes(ha1source))
			Dim ha2data() As Byte = md.ComputeHash(Encoding.UTF8.GetBytes(ha2source))
			Dim respsource As String = tohexstring(ha1data) + ":" + rtspstate.digestnonce + ":" + tohexstring(ha2data)
			Dim respdata() As Byte = md.ComputeHash(Encoding.UTF8.GetBytes(respsource))
			md.Clear()
			Dim respstring As String = tohexstring(respdata)
			' The quoted uri must match the one hashed into HA2, which is why the HTTP and RTSP
			' commands use different stored URIs.
			authenticator = "Authorization: Digest username=" + ChrW(34) + rtspusername + ChrW(34) + ", realm=" + ChrW(34) + rtspstate.digestrealm + ChrW(34) + ", nonce=" + ChrW(34) + rtspstate.digestnonce + ChrW(34) + ", uri=" + ChrW(34) + uri + ChrW(34) + ", response=" + ChrW(34) + respstring + ChrW(34)
			If rtspstate.digestopaque <> "" Then
				authenticator = authenticator + ", opaque=" + ChrW(34) + rtspstate.digestopaque + ChrW(34)
			End If
		Else
			' Basic sends base64 of "user:password"; for user "a" and password "b" that is "YTpi".
			If rtspstate.basicauth Then
				Dim authsource As String = rtspusername + ":" + rtsppassword
				authenticator = "Authorization: Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(authsource))
			Else
				authenticator = ""
			End If
		End If

		Select Case rtspstate.maincommand
			Case "GET"
				If ishttpsused() Then
					sendhttpsget(rtspstate)
				Else
					sendhttpget(rtspstate, authenticator, index)
				End If
			Case "POST"
				If ishttpsused() Then
					sendhttpspost(rtspstate)
				Else
					sendhttppost(rtspstate, authenticator, index)
				End If

			Case "OPTIONS"
				sendrtspoptions(rtspstate, authenticator, index)

			Case "DESCRIBE"
				sendrtspdescribe(rtspstate, authenticator, index)

			Case "SETUP"
				sendrtspsetup(rtspstate, authenticator, index)

			Case "PLAY"
				sendrtspplay(rtspstate, authenticator, index)

			Case "SET_PARAMETER"
				sendrtspsetparameter(rtspstate, authenticator, index)

			Case "GET_PARAMETER"
				sendrtspgetparameter(rtspstate, authenticator, index)

			Case "TEARDOWN"
				sendrtspteardown(rtspstate, authenticator, index)
		End Select
	End Sub

	''' <summary>
	''' Receive loop of socket 0: each chunk is parsed under datahandle and a new read is posted. A
	''' zero-byte read (peer closed) or an exception, which leaves the count at 0, ends the loop
	''' without reconnecting; the timers handle that.
	''' </summary>
	Private Sub rtspreceivecallback0(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim socketstate As Socket = state.sendsocketstate

		Dim receiveedcount As Integer
		Try
			receiveedcount = socketstate.EndReceive(ar)
		Catch ex As Exception
			'do nothing (timeout)
		End Try

		' The next read is only posted after parsing, so chunks of one socket are always parsed in
		' order.
		If receiveedcount > 0 Then
			datahandle.WaitOne()
			parsertspbuffer(rtspstate, rtspstate.receivebuffer, receiveedcount)
			datahandle.Set()

			Try
				socketstate.BeginReceive(rtspstate.receivebuffer, 0, rtspstate.receivebuffersize, SocketFlags.None, New AsyncCallback(AddressOf rtspreceivecallback0), state)
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		End If
	End Sub

	''' <summary>
	''' Keeps the POST socket drained so the server's writes on it never block; the data itself has
	''' no use.
	''' </summary>
	Private Sub rtspreceivecallback1(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim socketstate As Socket = state.sendsocketstate

		Dim receiveedcount As Integer
		Try
			receiveedcount = socketstate.EndReceive(ar)
		Catch ex As Exception
			'do nothing (timeout)
		End Try

		If receiveedcount <> 0 Then
			Try
				socketstate.BeginReceive(rtspstate.uselessbuffer, 0, 256, SocketFlags.None, New AsyncCallback(AddressOf rtspreceivecallback1), state)
			Catch ex As Exception
				'do nothing (timeout)
			End Try
		End If
	End Sub

	''' <summary>
	''' Completes a command send, continues partial sends until the whole buffer is out, and after a
	''' tunnel POST header sends the RTSP command that was waiting for it.
	''' </summary>
	Private Sub rtspsendcallback(ar As IAsyncResult)
		Dim state As SendState = CType(ar.AsyncState, SendState)
		Dim rtspstate As MainRTSPState = state.sendrtspstate
		Dim socketstate As Socket = state.sendsocketstate

		Dim sendedcount As Integer
		Dim reconnect As Boolean
		Try
			sendedcount = socketstate.EndSend(ar)
		Catch ex As Exception
			reconnect = True
			If state.sendlock Then
				rtspstate.sendsynchandle.Set()
			End If
		End Try

		' A failed send gets one immediate reconnect per step, the same as a failed BeginSend.
		If reconnect Then
			If Not rtspstate.reconnected Then
				rtspstate.reconnected = True
				creatertspconnection(rtspstate)
			End If

			Return
		End If

		' A completion that comes after the next command has replaced the buffer belongs to a send
		' that is over; it must not move the offset of the new command.
		If state.sendbuffer IsNot rtspstate.sendbuffer Then
			If state.sendlock Then rtspstate.sendsynchandle.Set()
			Return
		End If

		' Socket sends can be partial: for a 300-byte command where EndSend reports 200, the
		' offset becomes 200 and the remaining 100 bytes are sent from there.
		rtspstate.sendbufferoffset += sendedcount
		If rtspstate.sendbufferoffset < rtspstate.sendbufferlength Then
			Try
				socketstate.BeginSend(rtspstate.sendbuffer, rtspstate.sendbufferoffset, rtspstate.sendbufferlength - rtspstate.sendbufferoffset, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				reconnect = True
				If state.sendlock Then
					rtspstate.sendsynchandle.Set()
				End If
			End Try
		Else
			If state.sendlock Then
				rtspstate.sendsynchandle.Set()
			End If

			' Once the POST header is fully sent, the parked command is restored, or OPTIONS if
			' none was parked (a fresh tunnel), and sent on the same socket.
			If rtspstate.maincommand = "POST" Then
				rtspstate.maincommand = "OPTIONS"
				If rtspstate.mainrtspcommand <> "" Then
					rtspstate.maincommand = rtspstate.mainrtspcommand
					rtspstate.mainrtspcommand = ""
				End If
				rtspstate.reconnected = False
				sendcontrolcommand(rtspstate)
			End If
		End If

		If reconnect Then
			If Not rtspstate.reconnected Then
				rtspstate.reconnected = True
				creatertspconnection(rtspstate)
			End If
		End If
	End Sub

	''' <summary>
	''' Sends OPTIONS, the first RTSP step; a 200 reply makes parsertspresponsestring move on to
	''' DESCRIBE and record whether keepalive methods are supported.
	''' </summary>
	Private Sub sendrtspoptions(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String = "OPTIONS rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		' On the tunnel POST socket every RTSP command is sent as base64 text of the whole
		' request, so an RTSP request of 90 bytes becomes 120 ASCII bytes.
		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0
		' Turns on parsing for this state, which ignores data until the first reply is expected.
		rtspstate.awaitingdata = True

		' HTTPS sessions write to the POST request stream instead of a socket; a failed write
		' closes the stream and completes the request, and the reconnect timers take over.
		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			' The byte count goes with the write so its completion can add it to
			' httpspostdatasent.
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)

			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Asks for the SDP; a 200 reply switches the parser to body mode until Content-Length bytes
	''' have arrived. In backchannel mode the Require header asks the server for its audio
	''' backchannel.
	''' </summary>
	Private Sub sendrtspdescribe(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String = "DESCRIBE rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									"Accept: application/sdp" + ChrW(13) + ChrW(10) + If(rtspbackchannel, "Require: www.onvif.org/ver20/backchannel" + ChrW(13) + ChrW(10), "") +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)

			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Sets up the media named in setupmedia at the URL taken from its control attribute; the
	''' reply's Transport header decides ports or channels, and the next SETUP or PLAY is chosen
	''' from it.
	''' </summary>
	Private Sub sendrtspsetup(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim subsessionurl As String = composesubsessionurl(rtspstate)
		Dim transportline As String = composetransportline(rtspstate)
		Dim headerline As String = ""
		' For brand 1, once H.264, H.265 or AV1 video has been verified and RTP is interleaved on
		' the RTSP socket, a Blocksize header is added to the video SETUP.
		If rtspbrandid = 1 Then
			If rtspstate.setupmedia = "VIDEO" Then
				If rtspstate.videoh264spslist IsNot Nothing OrElse rtspstate.videoh265vpslist IsNot Nothing OrElse rtspstate.videoav1levelidx > 0 Then
					If (rtsptransport And RTPTransport.RTPOVERRTSP) = RTPTransport.RTPOVERRTSP Then
						headerline = "Blocksize: 64000" + ChrW(13) + ChrW(10)
					End If
				End If
			End If
		End If
		' The Session header is only sent once the first SETUP reply has provided a session id.
		Dim rtspcommand As String = "SETUP " + subsessionurl + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									transportline + ChrW(13) + ChrW(10) +
									If(rtspstate.rtspsession = "", "", "Session: " + rtspstate.rtspsession + ChrW(13) + ChrW(10)) +
									If(rtspbackchannel, "Require: www.onvif.org/ver20/backchannel" + ChrW(13) + ChrW(10), "") +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									headerline +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)

			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Starts streaming for the session id from SETUP; a 200 reply sets teardown to 1 and
	''' isplaying.
	''' </summary>
	Private Sub sendrtspplay(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String
		' A start stamp of 0 asks for live data from now on.
		If rtsprangestartstamp = 0 Then
			rtspcommand = "PLAY rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									"Session: " + rtspstate.rtspsession + ChrW(13) + ChrW(10) +
									"Range: npt=0.000-" + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		Else
			' Replay of recorded data as a clock range; when a stop stamp is given, the replay
			' Require header and "Rate-Control: no" are also sent, otherwise the range is open at
			' its end.
			rtspcommand = "PLAY rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									"Session: " + rtspstate.rtspsession + ChrW(13) + ChrW(10) +
									If(rtsprangestopstamp > 0, "Require: onvif-replay" + ChrW(13) + ChrW(10), "") +
									If(rtsprangestopstamp > 0, "Rate-Control: no" + ChrW(13) + ChrW(10), "") +
									"Range: clock=" + convertiso8601(rtsprangestartstamp) + "-" + If(rtsprangestopstamp > 0, convertiso8601(rtsprangestopstamp), "") + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		End If
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)

			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Formats a UTC file time as the compact form YYYYMMDDThhmmssZ used in the clock range;
	''' fractions of seconds are dropped.
	''' </summary>
	Private Function convertiso8601(timestamp As Long) As String
		Dim dt As DateTime = DateTime.FromFileTimeUtc(timestamp)

		Dim datepart As String = Converter.ToString(dt.Year) + Converter.ToString(dt.Month).PadLeft(2, "0"c) + Converter.ToString(dt.Day).PadLeft(2, "0"c)
		Dim timepart As String = Converter.ToString(dt.Hour).PadLeft(2, "0"c) + Converter.ToString(dt.Minute).PadLeft(2, "0"c) + Converter.ToString(dt.Second).PadLeft(2, "0"c)

		Return (datepart + "T" + timepart + "Z")
	End Function

	''' <summary>
	''' Keepalive sent from parametertimercallback. It takes sendsynchandle first because RTCP
	''' report frames and backchannel frames are written to the same socket from other threads, and
	''' half-written frames would corrupt the stream.
	''' </summary>
	Private Sub sendrtspsetparameter(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String = "SET_PARAMETER rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									"Session: " + rtspstate.rtspsession + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))
			state.sendlock = True

			' Released by rtspsendcallback or httpspostrequestwritecallback through sendlock, or
			' here when starting the send throws.
			rtspstate.sendsynchandle.WaitOne()
			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
				rtspstate.sendsynchandle.Set()
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)
			state.sendlock = True

			rtspstate.sendsynchandle.WaitOne()
			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
				rtspstate.sendsynchandle.Set()
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Same as sendrtspsetparameter with GET_PARAMETER, used when rtspkeepalive names that method
	''' and the server listed it in its OPTIONS reply.
	''' </summary>
	Private Sub sendrtspgetparameter(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String = "GET_PARAMETER rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									"Session: " + rtspstate.rtspsession + ChrW(13) + ChrW(10) +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))
			state.sendlock = True

			rtspstate.sendsynchandle.WaitOne()
			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
				rtspstate.sendsynchandle.Set()
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)
			state.sendlock = True

			rtspstate.sendsynchandle.WaitOne()
			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
				rtspstate.sendsynchandle.Set()
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Ends the session; detachcore sends it only after PLAY succeeded, and a 200 reply sets
	''' teardownhandle so detachcore can stop waiting.
	''' </summary>
	Private Sub sendrtspteardown(rtspstate As MainRTSPState, authenticator As String, index As Integer)
		Dim rtspcommand As String = "TEARDOWN rtsp://" + rtsphost + rtspstate.rtsppath + " " + RTSPVER + ChrW(13) + ChrW(10) +
									"CSeq: " + Converter.ToString(rtspstate.cseq) + ChrW(13) + ChrW(10) +
									"Session: " + rtspstate.rtspsession + ChrW(13) + ChrW(10) +
									If(rtspbackchannel, "Require: www.onvif.org/ver20/backchannel" + ChrW(13) + ChrW(10), "") +
									authenticator + If(authenticator <> "", ChrW(13) + ChrW(10), "") +
									"User-Agent: NORTEVIO" + ChrW(13) + ChrW(10) +
									ChrW(13) + ChrW(10)
		rtspstate.sendbuffer = Encoding.UTF8.GetBytes(rtspcommand)

		If index = 1 Then
			rtspcommand = Convert.ToBase64String(rtspstate.sendbuffer)
			rtspstate.sendbuffer = Encoding.ASCII.GetBytes(rtspcommand)
		End If
		rtspstate.sendbufferlength = rtspstate.sendbuffer.Length
		rtspstate.sendbufferoffset = 0

		' Set before sending, so the flag records that TEARDOWN was started even if the send
		' fails.
		rtspstate.teardownused = True
		If Not ishttpsused() Then
			Dim state As New SendState(rtspstate, rtspstate.rtspsockets(index))

			Dim reconnect As Boolean
			Try
				rtspstate.rtspsockets(index).BeginSend(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, SocketFlags.None, New AsyncCallback(AddressOf rtspsendcallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				If Not rtspstate.reconnected Then
					rtspstate.reconnected = True
					creatertspconnection(rtspstate)
				End If
			End If
		Else
			Dim state As New SendState(rtspstate, rtspstate.httppostrequeststream, rtspstate.sendbufferlength)

			Dim reconnect As Boolean
			Try
				rtspstate.httppostrequeststream.BeginWrite(rtspstate.sendbuffer, 0, rtspstate.sendbufferlength, New AsyncCallback(AddressOf httpspostrequestwritecallback), state)
			Catch ex As Exception
				'do nothing (timeout)
				reconnect = True
			End Try

			If reconnect Then
				Try
					rtspstate.httppostrequeststream.Close()
				Catch ex As Exception
					'do nothing (timeout)
				End Try
				readresponseasync(rtspstate.httppostrequest)
			End If
		End If
	End Sub

	''' <summary>
	''' Incremental parser for everything read from the control connection; a chunk may hold part of
	''' a reply, several replies, or replies mixed with interleaved media frames. receivetype keeps
	''' the position between calls: 100 HTTP reply header, 101 HTTP body to skip, 0 RTSP header or
	''' frame start, 1 RTSP body, 2 frame header, 3 frame payload.
	''' </summary>
	Private Sub parsertspbuffer(rtspstate As MainRTSPState, data As Byte(), datasize As Integer)
		' Once parseerror is set, the state ignores everything until a reconnect replaces it.
		If rtspstate.parseerror OrElse Not rtspstate.awaitingdata Then Return

		Dim parsecounter, newresponselen As Integer
		Dim reconnectflag As Boolean
		Dim responsesize As Integer
		Dim responseindex As Integer
		Dim rtspnewdatalen As Integer
		Dim leftheaderbytes As Integer
		Dim leftdatabytes As Integer
		Dim examination1, examination2, examination3 As String
		Dim binarymessageflag As Boolean
		Dim leftbinaryheaderbytes As Integer
		Dim leftbinarydatabytes As Integer
		Dim binaryindicator As Integer

		' Each branch consumes part of the chunk and advances parsecounter; the loop ends when the
		' chunk is used up or an error is set.
		Do
			Select Case rtspstate.receivetype
				' HTTP header of the tunnel GET reply; text is accumulated across chunks until the
				' blank line that ends it.
				Case 100
					examination1 = Encoding.ASCII.GetString(data, parsecounter, datasize - parsecounter)
					responsesize = rtspstate.mainresponsestring.Length
					' The length checked is the text stored before this chunk, so the header can
					' grow to MAXRESPONSE plus one chunk before parsing gives up.
					If responsesize > MAXRESPONSE Then
						rtspstate.mainresponsestring = ""
						rtspstate.parseerror = True
					End If
					If Not rtspstate.parseerror Then
						rtspstate.mainresponsestring += examination1
						responseindex = rtspstate.mainresponsestring.IndexOf(ChrW(10) + ChrW(13) + ChrW(10), StringComparison.OrdinalIgnoreCase)
						If responseindex > -1 Then
							' ASCII decoding maps one byte to one character, so character
							' positions equal byte positions. With 50 characters stored and the
							' header end found at index 120, the header is 123 characters long and
							' 73 bytes of this chunk belong to it; parsecounter moves by 73 and
							' the rest is parsed next.
							newresponselen = responseindex + 3 - responsesize
							parsecounter += newresponselen
							rtspstate.mainresponsestring = rtspstate.mainresponsestring.Substring(0, responseindex + 3)
							parsehttpresponsestring(rtspstate, reconnectflag)
							rtspstate.mainresponsestring = ""
							If reconnectflag Then Return
						Else
							parsecounter = datasize
						End If
					End If

				' Skips the body of an HTTP 401 reply; once all of it is read, a GET is reopened
				' on a fresh connection, now sent with the credentials learned from the challenge.
				Case 101
					leftheaderbytes = rtspstate.httpdatasize - rtspstate.httpdataread
					If leftheaderbytes > datasize - parsecounter Then
						leftheaderbytes = datasize - parsecounter
					End If
					parsecounter += leftheaderbytes
					rtspstate.httpdataread += leftheaderbytes
					If rtspstate.httpdataread = rtspstate.httpdatasize Then
						Select Case rtspstate.maincommand
							Case "GET"
								rtspstate.httpdatasize = 0
								rtspstate.httpdataread = 0
								rtspstate.receivetype = 100
								creatertspconnection(rtspstate)
								Return
						End Select
					End If

				' RTSP reply header, unless interleaved RTP is configured and the next byte is 36
				' ('$'), which starts a binary frame.
				Case 0
					If (rtsptransport And RTPTransport.RTPOVERRTSP) = RTPTransport.RTPOVERRTSP Then
						' The '$' byte is consumed here and the next three bytes are read as the
						' frame header in state 2.
						If data(parsecounter) = 36 Then
							parsecounter += 1
							binarymessageflag = True
							rtspstate.receivetype = 2
							rtspstate.binarydataoffset = 0
						Else
							binarymessageflag = False
						End If
					End If

					If Not binarymessageflag Then
						examination2 = Encoding.ASCII.GetString(data, parsecounter, datasize - parsecounter)
						responsesize = rtspstate.mainresponsestring.Length
						If responsesize > MAXRESPONSE Then
							rtspstate.mainresponsestring = ""
							rtspstate.parseerror = True
						End If
						If Not rtspstate.parseerror Then
							rtspstate.mainresponsestring += examination2
							responseindex = rtspstate.mainresponsestring.IndexOf(ChrW(10) + ChrW(13) + ChrW(10), StringComparison.OrdinalIgnoreCase)
							If responseindex = -1 Then
								' Also accepts a header that ends in CR CR LF.
								responseindex = rtspstate.mainresponsestring.IndexOf(ChrW(13) + ChrW(13) + ChrW(10), StringComparison.OrdinalIgnoreCase)
							End If
							If responseindex > -1 Then
								newresponselen = responseindex + 3 - responsesize
								parsecounter += newresponselen
								rtspstate.mainresponsestring = rtspstate.mainresponsestring.Substring(0, responseindex + 3)
								parsertspresponsestring(rtspstate)
								rtspstate.mainresponsestring = ""
								If reconnectflag Then Return
							Else
								parsecounter = datasize
							End If
						End If
					End If

				' Reads the RTSP body (the SDP from DESCRIBE) until Content-Length bytes have
				' arrived, which may take several chunks.
				Case 1
					rtspnewdatalen = rtspstate.rtspdatasize - rtspstate.rtspdataread
					If rtspnewdatalen > datasize - parsecounter Then
						rtspnewdatalen = datasize - parsecounter
					End If
					rtspstate.rtspdatastring += Encoding.UTF8.GetString(data, parsecounter, rtspnewdatalen)
					parsecounter += rtspnewdatalen
					rtspstate.rtspdataread += rtspnewdatalen
					' Only a DESCRIBE body is acted on: the SDP is parsed, counters reset, and
					' SETUP starts with the first media present in the order video, audio,
					' application.
					If rtspstate.rtspdataread = rtspstate.rtspdatasize Then
						Select Case rtspstate.maincommand
							Case "DESCRIBE"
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
									' parsesdpdescription returns true only when at least one
									' subsession survived, so one of these branches always picks a
									' media.
									If rtspstate.videosubsessionexists Then
										rtspstate.setupmedia = "VIDEO"
									Else
										If rtspstate.audiosubsessionexists Then
											rtspstate.setupmedia = "AUDIO"
										Else
											If rtspstate.applicationsubsessionexists Then
												rtspstate.setupmedia = "APPLICATION"
											End If
										End If
									End If
									sendcontrolcommand(rtspstate)
								End If
						End Select
					End If

				' Collects the 3-byte frame header (channel and 2-byte length), which may also be
				' split across chunks.
				Case 2
					leftbinaryheaderbytes = 3 - rtspstate.binarydataoffset
					If leftbinaryheaderbytes > datasize - parsecounter Then
						leftbinaryheaderbytes = datasize - parsecounter
					End If
					System.Buffer.BlockCopy(data, parsecounter, rtspstate.binaryheader, rtspstate.binarydataoffset, leftbinaryheaderbytes)
					parsecounter += leftbinaryheaderbytes
					rtspstate.binarydataoffset += leftbinaryheaderbytes
					' The header is complete: the frame is accepted for a channel of a set-up
					' subsession, or for a channel that matches none of them, whose payload is
					' read and dropped; a channel of a subsession that was not set up sets
					' parseerror.
					If rtspstate.binarydataoffset = 3 Then
						rtspstate.binarychannel = rtspstate.binaryheader(0)
						rtspstate.binarydatasize = BitHelper.Convert2(rtspstate.binaryheader, 1)
						rtspstate.binarydataoffset = 0
						rtspstate.binarydata = New Byte(rtspstate.binarydatasize - 1) {}

						binaryindicator = rtspstate.binarychannel
						' Video RTP and RTCP share the subsession check, and so do the audio and
						' application pairs.
						If binaryindicator = rtspstate.videortpchannel OrElse binaryindicator = rtspstate.videortcpchannel Then
							If rtspstate.videosubsessionsetup Then
								rtspstate.receivetype = 3
							Else
								rtspstate.parseerror = True
							End If
						Else
							If binaryindicator = rtspstate.audiortpchannel OrElse binaryindicator = rtspstate.audiortcpchannel Then
								If rtspstate.audiosubsessionsetup Then
									rtspstate.receivetype = 3
								Else
									rtspstate.parseerror = True
								End If
							Else
								If binaryindicator = rtspstate.applicationrtpchannel OrElse binaryindicator = rtspstate.applicationrtcpchannel Then
									If rtspstate.applicationsubsessionsetup Then
										rtspstate.receivetype = 3
									Else
										rtspstate.parseerror = True
									End If
								Else
									' Frames on unknown channels are still read completely so the
									' stream stays aligned on frame boundaries.
									rtspstate.receivetype = 3
								End If
							End If
						End If
					End If

				' Copies frame payload until the announced length is reached, then routes the
				' frame by channel to the RTP receiver or RTCP handler of that subsession.
				Case 3
					leftbinarydatabytes = rtspstate.binarydatasize - rtspstate.binarydataoffset
					If leftbinarydatabytes > datasize - parsecounter Then
						leftbinarydatabytes = datasize - parsecounter
					End If
					System.Buffer.BlockCopy(data, parsecounter, rtspstate.binarydata, rtspstate.binarydataoffset, leftbinarydatabytes)
					parsecounter += leftbinarydatabytes
					rtspstate.binarydataoffset += leftbinarydatabytes

					If rtspstate.binarydataoffset = rtspstate.binarydatasize Then
						binaryindicator = rtspstate.binarychannel
						If binaryindicator = rtspstate.videortpchannel Then
							rtspstate.videortpreceiver?.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
						Else
							If binaryindicator = rtspstate.videortcpchannel Then
								rtspstate.videortcp?.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
							Else
								If binaryindicator = rtspstate.audiortpchannel Then
									rtspstate.audiortpreceiver?.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
								Else
									If binaryindicator = rtspstate.audiortcpchannel Then
										rtspstate.audiortcp?.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
									Else
										If binaryindicator = rtspstate.applicationrtpchannel Then
											rtspstate.applicationrtpreceiver?.PassPacket(rtspstate.binarydata, rtspstate.binarydatasize)
										Else
											If binaryindicator = rtspstate.applicationrtcpchannel Then
												rtspstate.applicationrtcp?.PassCompoundPacket(rtspstate.binarydata, rtspstate.binarydatasize)
											End If
										End If
									End If
								End If
							End If
						End If
						' After each frame the parser expects either another '$' or an RTSP reply
						' header.
						rtspstate.receivetype = 0
					End If
			End Select
		Loop While Not rtspstate.parseerror AndAlso Not parsecounter = datasize
	End Sub

	''' <summary>
	''' Checks the status line and CSeq of a complete RTSP reply header and moves the session to its
	''' next step; codes other than 200 and 401 change nothing, and the session waits for a
	''' reconnect timer.
	''' </summary>
	Private Sub parsertspresponsestring(rtspstate As MainRTSPState)
		Dim responsecode As Integer
		If Not parsestatusline(rtspstate.mainresponsestring, "RTSP", responsecode) Then
			rtspstate.parseerror = True
			Return
		End If

		Dim cseqreceived As Integer
		If Not parsecseqline(rtspstate.mainresponsestring, cseqreceived) Then
			rtspstate.parseerror = True
			Return
		End If

		' Keepalive replies are not matched by CSeq; every other reply must carry the CSeq of the
		' command last sent.
		Select Case rtspstate.maincommand
			Case "SET_PARAMETER", "GET_PARAMETER"
			Case Else
				If cseqreceived <> rtspstate.cseq Then
					rtspstate.parseerror = True
					Return
				End If
		End Select

		Select Case responsecode
			Case 200
				Select Case rtspstate.maincommand
					' OPTIONS succeeded: the whole reply text is searched for the keepalive method
					' names, so parametertimercallback only sends methods the server mentioned.
					Case "OPTIONS"
						rtspstate.cseq += 1
						rtspstate.maincommand = "DESCRIBE"
						rtspstate.setparameterflag = False
						rtspstate.getparameterflag = False
						' For example a Public header listing GET_PARAMETER but not SET_PARAMETER
						' sets only getparameterflag.
						If rtspstate.mainresponsestring.IndexOf("SET_PARAMETER", StringComparison.OrdinalIgnoreCase) > -1 Then
							rtspstate.setparameterflag = True
						End If
						If rtspstate.mainresponsestring.IndexOf("GET_PARAMETER", StringComparison.OrdinalIgnoreCase) > -1 Then
							rtspstate.getparameterflag = True
						End If
						rtspstate.reconnected = False
						sendcontrolcommand(rtspstate)

					' DESCRIBE succeeded: the body must be SDP with a positive Content-Length; the
					' parser then switches to body mode and the SDP is handled in state 1.
					Case "DESCRIBE"
						If Not parsertspcontenttype(rtspstate, rtspstate.mainresponsestring) Then
							rtspstate.parseerror = True
							Return
						End If
						If Not parsecontentlength(rtspstate, rtspstate.mainresponsestring, "RTSP") Then
							rtspstate.parseerror = True
							Return
						End If

						' Content-Base is optional; without it composesubsessionurl builds SETUP
						' URLs from the stream address.
						parsecontentbase(rtspstate, rtspstate.mainresponsestring)
						rtspstate.rtspdatasize = rtspstate.contentrtsplength
						rtspstate.receivetype = 1

					' SETUP succeeded: the session id must stay the same across SETUPs, and the
					' Transport reply fills in ports or channels for the media just set up.
					Case "SETUP"
						Dim sessionreceived As String = ""
						If Not parsertspsession(rtspstate.mainresponsestring, sessionreceived) Then
							rtspstate.parseerror = True
							Return
						End If
						' The first SETUP reply defines the session id sent with every later
						' command.
						If rtspstate.rtspsession = "" Then
							rtspstate.rtspsession = sessionreceived
						Else
							If Not rtspstate.rtspsession = sessionreceived Then
								rtspstate.parseerror = True
								Return
							End If
						End If
						If Not parsetransport(rtspstate, rtspstate.mainresponsestring) Then
							rtspstate.parseerror = True
							Return
						End If

						Select Case rtspstate.setupmedia
							Case "VIDEO"
								rtspstate.videosubsessionsetup = True
							Case "AUDIO"
								rtspstate.audiosubsessionsetup = True
							Case "APPLICATION"
								rtspstate.applicationsubsessionsetup = True
						End Select

						' Media are set up in the order video, audio, application, each only if it
						' exists in the SDP.
						Dim newmedia As String = ""
						If rtspstate.setupmedia = "VIDEO" Then
							If rtspstate.audiosubsessionexists Then
								newmedia = "AUDIO"
							Else
								If rtspstate.applicationsubsessionexists Then
									newmedia = "APPLICATION"
								End If
							End If
						Else
							If rtspstate.setupmedia = "AUDIO" AndAlso rtspstate.applicationsubsessionexists Then
								newmedia = "APPLICATION"
							End If
						End If

						If newmedia <> "" Then
							rtspstate.cseq += 1
							rtspstate.maincommand = "SETUP"
							rtspstate.reconnected = False
							rtspstate.setupmedia = newmedia
							sendcontrolcommand(rtspstate)
							Return
						End If

						' Receivers or senders are installed only while udphandle can be taken at
						' once; if detachcore holds it, the session is being closed and PLAY is
						' not sent.
						If rtspstate.udphandle.WaitOne(0, False) Then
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
						End If

					' PLAY succeeded: teardown is set to 1 so detachcore sends TEARDOWN and
					' keepalives start.
					Case "PLAY"
						' Interlocked because detachcore and parametertimercallback read the value
						' on other threads.
						Interlocked.Exchange(rtspstate.teardown, 1)

						parsertpinfo(rtspstate, rtspstate.mainresponsestring)
						rtspstate.isplaying = True

					Case "TEARDOWN"
						rtspstate.teardownhandle.Set()

					Case "SET_PARAMETER"
						keepaliveanswer = 1
				End Select

			' 401 is answered once per state: authset blocks a second retry, and without a user
			' name nothing happens.
			Case 401
				If rtspusername <> "" Then
					' The same command is resent with a higher CSeq and the Authorization header
					' built from the challenge.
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
		End Select
	End Sub

	''' <summary>
	''' Handles the HTTP reply to the tunnel GET. reconnectflag tells parsertspbuffer to stop,
	''' because the rest of the chunk belongs to a connection that is being replaced.
	''' </summary>
	Private Sub parsehttpresponsestring(rtspstate As MainRTSPState, ByRef reconnectflag As Boolean)
		reconnectflag = False

		Dim responsecode As Integer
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
							Return
						End If

						' The GET socket now carries RTSP replies (state 0) and the POST socket is
						' opened next; its connect callback sends the POST header.
						rtspstate.receivetype = 0
						rtspstate.maincommand = "POST"
						reconnectflag = True
						creatertspconnection(rtspstate)

					Case "POST"
						'nothing to do
				End Select

			' On 401 the challenge is stored once; if the reply has a body, it is skipped in state
			' 101 first, otherwise the GET is reopened right away.
			Case 401
				If rtspusername <> "" Then
					If Not rtspstate.authset Then
						rtspstate.authset = True
						If parseauthenticationheaders(rtspstate, rtspstate.mainresponsestring) Then
							' State 101 reopens the connection after the body, so the GET is
							' resent with credentials.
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
		End Select
	End Sub

	''' <summary>
	''' Accepts the reply only if its Content-Type names SDP and stores the header value; 13 is the
	''' length of "Content-Type:", e.g. "Content-Type: application/sdp" leaves "application/sdp".
	''' </summary>
	Private Function parsertspcontenttype(rtspstate As MainRTSPState, response As String) As Boolean
		Dim located As Integer = response.IndexOf("Content-Type:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		' The value runs to the first CR or LF after the header name.
		headerline = headerline.Substring(13).Trim()
		If headerline.IndexOf("application/sdp", StringComparison.OrdinalIgnoreCase) = -1 Then Return False
		rtspstate.contenttype = headerline
		Return True
	End Function

	''' <summary>
	''' Same header extraction as parsertspcontenttype, checking for the tunnel type of an HTTP GET
	''' reply; nothing is stored.
	''' </summary>
	Private Function parsehttpcontenttype(response As String) As Boolean
		Dim located As Integer = response.IndexOf("Content-Type:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		headerline = headerline.Substring(13).Trim()
		If headerline.IndexOf("application/x-rtsp-tunnel", StringComparison.OrdinalIgnoreCase) = -1 Then Return False
		Return True
	End Function

	Private Function parsecontentbase(rtspstate As MainRTSPState, response As String) As Boolean
		rtspstate.contentbase = ""
		Dim located As Integer = response.IndexOf("Content-Base:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		headerline = headerline.Substring(13).Trim()
		' An empty value stays empty, which makes composesubsessionurl fall back to the stream
		' address.
		If headerline <> "" AndAlso Not headerline.EndsWith("/") Then
			headerline += "/"
		End If
		rtspstate.contentbase = headerline
		Return True
	End Function

	''' <summary>
	''' Reads the first Content-Length header into the RTSP or HTTP length field chosen by protocol;
	''' zero or negative lengths are rejected.
	''' </summary>
	Private Function parsecontentlength(rtspstate As MainRTSPState, response As String, protocol As String) As Boolean
		Dim located As Integer = response.IndexOf("Content-Length:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		' Splitting on spaces needs a space after the colon: "Content-Length: 512" gives two parts
		' and the value 512, while "Content-Length:512" gives one part and fails.
		Dim headerparts As String() = headerline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
		If UBound(headerparts) < 1 Then Return False
		' The length is held in a Short.
		Dim contentlength As Short
		If Not CommonShared.ParseValue(headerparts(1), contentlength) Then Return False
		If contentlength <= 0 Then Return False

		If protocol = "RTSP" Then
			rtspstate.contentrtsplength = contentlength
		End If
		If protocol = "HTTP" Then
			rtspstate.contenthttplength = contentlength
		End If
		Return True
	End Function

	''' <summary>
	''' Walks every WWW-Authenticate header and records what it accepts: Basic needs a realm token,
	''' Digest needs a quoted nonce and realm and may carry an opaque. Returns true if any scheme
	''' was accepted; a malformed header ends the scan early.
	''' </summary>
	Private Function parseauthenticationheaders(rtspstate As MainRTSPState, response As String) As Boolean
		Dim result As Boolean
		Dim located As Integer = response.IndexOf("WWW-Authenticate:", StringComparison.OrdinalIgnoreCase)
		' Each pass looks again from the end of the previous header line, so servers offering both
		' schemes set both flags.
		While located > -1
			Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
			If delimited = -1 Then Return result
			Dim headerline As String = response.Substring(located, delimited - located)
			Dim headerparts As String() = headerline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
			If UBound(headerparts) < 1 Then Return result
			Select Case headerparts(1).ToUpperInvariant()
				' "WWW-Authenticate: Basic realm=\"cam\"" splits into three tokens, and the third
				' must start with realm=.
				Case "BASIC"
					If UBound(headerparts) < 2 Then Return result
					If Not headerparts(2).StartsWith("realm=", StringComparison.OrdinalIgnoreCase) Then Return result
					rtspstate.basicauth = True
					result = True
				Case "DIGEST"
					Dim keyindex As Integer = 0
					Dim quoteindex As Integer = 0
					' 7 is the length of nonce=" and realm=", so the value starts right after the
					' opening quote and ends at the next quote.
					keyindex = headerline.IndexOf("nonce=" + ChrW(34), StringComparison.OrdinalIgnoreCase)
					If keyindex = -1 Then Return result
					quoteindex = headerline.IndexOf(ChrW(34), keyindex + 7)
					If quoteindex = -1 Then Return result
					rtspstate.digestnonce = headerline.Substring(keyindex + 7, quoteindex - keyindex - 7)
					keyindex = headerline.IndexOf("realm=" + ChrW(34), StringComparison.OrdinalIgnoreCase)
					If keyindex = -1 Then Return result
					quoteindex = headerline.IndexOf(ChrW(34), keyindex + 7)
					If quoteindex = -1 Then Return result
					rtspstate.digestrealm = headerline.Substring(keyindex + 7, quoteindex - keyindex - 7)
					rtspstate.digestauth = True
					' Both digest URIs are fixed here from rtsphost and the path, and
					' sendcontrolcommand hashes whichever one matches the method.
					rtspstate.digestrtspuri = RTSPPROTOCOL + rtsphost + rtspstate.rtsppath
					rtspstate.digesthttpuri = HTTPPROTOCOL + rtsphost + rtspstate.rtsppath
					result = True
					keyindex = headerline.IndexOf("opaque=" + ChrW(34), StringComparison.OrdinalIgnoreCase)
					If keyindex > -1 Then
						quoteindex = headerline.IndexOf(ChrW(34), keyindex + 8)
						If quoteindex > -1 Then
							rtspstate.digestopaque = headerline.Substring(keyindex + 8, quoteindex - keyindex - 8)
						End If
					End If
			End Select
			' The next search starts at this header's line end, so the same header is not read
			' twice.
			located = response.IndexOf("WWW-Authenticate:", delimited, StringComparison.OrdinalIgnoreCase)
		End While

		Return result
	End Function

	''' <summary>
	''' Splits the first line, e.g. "RTSP/1.0 200 OK" into three tokens, checks the protocol prefix,
	''' and returns the code 200. A status line without a reason phrase has only two tokens and
	''' fails.
	''' </summary>
	Private Function parsestatusline(response As String, protocol As String, ByRef responsecode As Integer) As Boolean
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(0, delimited)
		Dim headerparts As String() = headerline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
		' At least three tokens are needed.
		If UBound(headerparts) < 2 Then Return False
		If Not headerparts(0).StartsWith(protocol + "/", StringComparison.OrdinalIgnoreCase) Then Return False
		Dim resultcode As Short
		If Not CommonShared.ParseValue(headerparts(1), resultcode) Then Return False
		responsecode = resultcode
		Return True
	End Function

	''' <summary>
	''' Reads the number after the first "CSeq:" header; like parsecontentlength it needs a space
	''' after the colon.
	''' </summary>
	Private Function parsecseqline(response As String, ByRef cseqcode As Integer) As Boolean
		Dim located As Integer = response.IndexOf("CSeq:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		Dim headerparts As String() = headerline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
		If UBound(headerparts) < 1 Then Return False
		Dim resultcode As Integer
		If Not CommonShared.ParseValue(headerparts(1), resultcode) Then Return False
		cseqcode = resultcode
		Return True
	End Function

	''' <summary>
	''' Lower-case two-digit hex per byte, the form digest hashes are written in; a 16-byte MD5
	''' value gives 32 characters.
	''' </summary>
	Private Function tohexstring(data As Byte()) As String
		Dim result As String = ""
		For k As Integer = 0 To data.Length - 1
			result += data(k).ToString("x2")
		Next
		Return result
	End Function

	''' <summary>
	''' Reads the SDP: checks that v= comes first, picks the media sections to use and their rtpmap,
	''' fmtp and control attributes, and stores them in the state. The result is true only when at
	''' least one subsession remains after the codec checks.
	''' </summary>
	Private Function parsesdpdescription(rtspstate As MainRTSPState, sdpdescription As String) As Boolean
		Dim vindex As Integer = -1
		Dim sindex As Integer = -1
		Dim lindex As Integer = -1
		Dim tindex As Integer = -1
		Dim videoindex As Integer = -1
		Dim audioindex As Integer = -1
		Dim applicationindex As Integer = -1

		Dim videopayloadtype As Integer
		Dim audiopayloadtype As Integer
		Dim applicationpayloadtype As Integer

		' In backchannel mode every audio section is remembered by its line index with its payload
		' type, because the backchannel is chosen among them later.
		Dim audiopayloadlist As Dictionary(Of Integer, Integer) = Nothing
		If rtspbackchannel Then
			audiopayloadlist = New Dictionary(Of Integer, Integer)
		End If

		' Blank lines and leading whitespace are removed so every line can be matched by its
		' prefix.
		Dim stringlines As String() = sdpdescription.Split(DELIMITERS, StringSplitOptions.RemoveEmptyEntries)
		Dim linelist As New List(Of String)
		For k As Integer = 0 To stringlines.Length - 1
			stringlines(k) = stringlines(k).TrimStart()
			If stringlines(k) <> "" Then
				linelist.Add(stringlines(k))
			End If
		Next

		' Only the first v=, o=, s= and t= lines are recorded, by their position in the list.
		For k As Integer = 0 To linelist.Count - 1
			If linelist(k).StartsWith("v=") Then
				If vindex = -1 Then
					vindex = k
				End If
			Else
				If linelist(k).StartsWith("o=") Then
					If sindex = -1 Then
						sindex = k
					End If
				Else
					If linelist(k).StartsWith("s=") Then
						If lindex = -1 Then
							lindex = k
						End If
					Else
						If linelist(k).StartsWith("t=") Then
							If tindex = -1 Then
								tindex = k
							End If
						Else
							' Video and application sections are ignored in backchannel mode; in
							' normal mode only the first parsable section of each media type is
							' used.
							If linelist(k).StartsWith("m=video") Then
								If videoindex = -1 Then
									If Not rtspbackchannel Then
										If parsesdpmvideoline(linelist(k), videopayloadtype) Then
											videoindex = k
										End If
									End If
								End If
							Else
								If linelist(k).StartsWith("m=audio") Then
									If Not rtspbackchannel Then
										If audioindex = -1 Then
											If parsesdpmaudioline(linelist(k), audiopayloadtype) Then
												audioindex = k
											End If
										End If
									Else
										' Here every parsable audio section is collected, and
										' audioindex ends at the last one.
										If parsesdpmaudioline(linelist(k), audiopayloadtype) Then
											audioindex = k
											audiopayloadlist.Add(k, audiopayloadtype)
										End If
									End If
								Else
									If linelist(k).StartsWith("m=application") Then
										If applicationindex = -1 Then
											If Not rtspbackchannel Then
												If parsesdpmapplicationline(linelist(k), applicationpayloadtype) Then
													applicationindex = k
												End If
											End If
										End If
									End If
								End If
							End If
						End If
					End If
				End If
			End If
		Next

		' Audio is dropped unless audio is enabled, and application data is dropped when
		' rtspfilter is 0.
		If audioindex > -1 Then
			If Not rtspuseaudio Then
				audioindex = -1
			End If
		End If
		' With rtspfilter 0 metadata is never requested.
		If applicationindex > -1 Then
			If rtspfilter = 0 Then
				applicationindex = -1
			End If
		End If

		If vindex <> 0 Then Return False 'first line in SDP must be v
		' With rtspfilter below 2 a video or audio section is required; with 2 or more only the
		' application section counts.
		If rtspfilter < 2 Then
			If videoindex = -1 AndAlso audioindex = -1 Then Return False 'at least audio or video must be present
		Else
			If applicationindex = -1 Then Return False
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

		' Attributes are read from the lines after the m= line up to the next m= line, and only
		' the first match of each kind is kept.
		If videoindex > -1 Then
			Dim payloadmatch As String
			Dim k As Integer = videoindex
			Do
				k += 1
				If k = linelist.Count OrElse linelist(k).StartsWith("m=") Then Exit Do
				payloadmatch = "a=rtpmap:" + Converter.ToString(videopayloadtype)
				If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso videortpmap = "" Then
					videortpmap = linelist(k).Substring(payloadmatch.Length).TrimStart()
				End If
				payloadmatch = "a=fmtp:" + Converter.ToString(videopayloadtype)
				If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso videofmtp = "" Then
					videofmtp = linelist(k).Substring(payloadmatch.Length).TrimStart()
				End If
				payloadmatch = "a=control:"
				If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) Then
					If videocontrol = "" Then
						videocontrol = linelist(k).Substring(payloadmatch.Length).Trim()
					End If
				End If
			Loop
		End If

		Dim audiosendonly As Boolean
		If audioindex > -1 Then
			Dim payloadmatch As String
			Dim k As Integer
			If Not rtspbackchannel Then
				k = audioindex
				Do
					k += 1
					If k = linelist.Count OrElse linelist(k).StartsWith("m=") Then Exit Do
					payloadmatch = "a=rtpmap:" + Converter.ToString(audiopayloadtype)
					If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso audiortpmap = "" Then
						audiortpmap = linelist(k).Substring(payloadmatch.Length).TrimStart()
					End If
					payloadmatch = "a=fmtp:" + Converter.ToString(audiopayloadtype)
					If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso audiofmtp = "" Then
						audiofmtp = linelist(k).Substring(payloadmatch.Length).TrimStart()
					End If
					payloadmatch = "a=control:"
					If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) Then
						If audiocontrol = "" Then
							audiocontrol = linelist(k).Substring(payloadmatch.Length).Trim()
						End If
					End If
				Loop
			Else
				' Only sections with payload 0 are examined; the first one carrying a=sendonly
				' becomes the backchannel, and if none does, no audio subsession is set up.
				For Each item In audiopayloadlist
					audiortpmap = ""
					audiofmtp = ""
					audiocontrol = ""
					k = item.Key
					audiopayloadtype = item.Value
					' The other payloads are skipped because installsenders can only build a
					' sender for payload 0.
					If audiopayloadtype <> 0 Then Continue For

					Do
						k += 1
						If k = linelist.Count OrElse linelist(k).StartsWith("m=") Then Exit Do
						payloadmatch = "a=rtpmap:" + Converter.ToString(audiopayloadtype)
						If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso audiortpmap = "" Then
							audiortpmap = linelist(k).Substring(payloadmatch.Length).TrimStart()
						End If
						payloadmatch = "a=fmtp:" + Converter.ToString(audiopayloadtype)
						If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso audiofmtp = "" Then
							audiofmtp = linelist(k).Substring(payloadmatch.Length).TrimStart()
						End If
						payloadmatch = "a=control:"
						If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) Then
							If audiocontrol = "" Then
								audiocontrol = linelist(k).Substring(payloadmatch.Length).Trim()
							End If
						End If
						payloadmatch = "a=sendonly"
						If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) Then
							audiosendonly = True
						End If
					Loop
					' audiosendonly is only ever set to true, so once found, the loop stops with
					' this section's attributes kept.
					If audiosendonly Then
						Exit For
					End If
				Next
			End If
		End If

		If applicationindex > -1 Then
			Dim payloadmatch As String
			Dim k As Integer = applicationindex
			Do
				k += 1
				If k = linelist.Count OrElse linelist(k).StartsWith("m=") Then Exit Do
				payloadmatch = "a=rtpmap:" + Converter.ToString(applicationpayloadtype)
				If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso applicationrtpmap = "" Then
					applicationrtpmap = linelist(k).Substring(payloadmatch.Length).TrimStart()
				End If
				payloadmatch = "a=fmtp:" + Converter.ToString(applicationpayloadtype)
				If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) AndAlso applicationfmtp = "" Then
					applicationfmtp = linelist(k).Substring(payloadmatch.Length).TrimStart()
				End If
				payloadmatch = "a=control:"
				If linelist(k).StartsWith(payloadmatch, StringComparison.OrdinalIgnoreCase) Then
					If applicationcontrol = "" Then
						applicationcontrol = linelist(k).Substring(payloadmatch.Length).Trim()
					End If
				End If
			Loop
		End If

		' Two media sharing one control value would need the same SETUP URL twice, so the later
		' media is dropped; video always wins, then audio.
		Dim firstcontrol As List(Of String) = New List(Of String)
		If videoindex > -1 Then
			firstcontrol.Add(videocontrol)
		End If
		If audioindex > -1 Then
			If firstcontrol.Contains(audiocontrol) Then
				audioindex = -1
			Else
				firstcontrol.Add(audiocontrol)
			End If
		End If
		If applicationindex > -1 Then
			If firstcontrol.Contains(applicationcontrol) Then
				applicationindex = -1
			Else
				firstcontrol.Add(applicationcontrol)
			End If
		End If

		If videoindex > -1 Then
			rtspstate.videosubsessionexists = True
			rtspstate.videopayload = videopayloadtype
			rtspstate.videortpmap = videortpmap
			rtspstate.videofmtp = videofmtp
			rtspstate.videocontrol = videocontrol
		End If
		' In backchannel mode audio is used only when a send-only section was found.
		Dim audiouse As Boolean
		If Not rtspbackchannel Then
			audiouse = audioindex > -1
		Else
			audiouse = audiosendonly
		End If
		If audiouse Then
			rtspstate.audiosubsessionexists = True
			rtspstate.audiopayload = audiopayloadtype
			rtspstate.audiortpmap = audiortpmap
			rtspstate.audiofmtp = audiofmtp
			rtspstate.audiocontrol = audiocontrol
		End If
		If applicationindex > -1 Then
			rtspstate.applicationsubsessionexists = True
			rtspstate.applicationpayload = applicationpayloadtype
			rtspstate.applicationrtpmap = applicationrtpmap
			rtspstate.applicationfmtp = applicationfmtp
			rtspstate.applicationcontrol = applicationcontrol
		End If
		rtspstate.sdpdescription = sdpdescription

		' The codec checks may drop a subsession that passed the SDP checks.
		If rtspstate.videosubsessionexists Then
			If Not verifyvideopayload(rtspstate) Then rtspstate.videosubsessionexists = False
		End If
		If rtspstate.audiosubsessionexists Then
			If Not verifyaudiopayload(rtspstate) Then rtspstate.audiosubsessionexists = False
		End If
		If rtspstate.applicationsubsessionexists Then
			If Not verifyapplicationpayload(rtspstate) Then rtspstate.applicationsubsessionexists = False
		End If

		' False makes parsertspbuffer set parseerror, so the handshake stops at DESCRIBE.
		If Not rtspstate.videosubsessionexists AndAlso Not rtspstate.audiosubsessionexists AndAlso Not rtspstate.applicationsubsessionexists Then
			Return False
		Else
			Return True
		End If
	End Function

	''' <summary>
	''' For "m=video 0 RTP/AVP 96" the split gives four tokens, the third must be RTP/AVP and the
	''' payload is 96; only the first listed format is used, and other transport profiles are
	''' refused.
	''' </summary>
	Private Function parsesdpmvideoline(sdpline As String, ByRef payload As Integer) As Boolean
		Dim lineparts As String() = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
		If UBound(lineparts) < 3 Then Return False
		If Not lineparts(2).ToUpperInvariant() = "RTP/AVP" Then Return False
		Dim payloadnumber As Integer
		If Not CommonShared.ParseValue(lineparts(3), payloadnumber) Then Return False
		payload = payloadnumber
		Return True
	End Function

	Private Function parsesdpmaudioline(sdpline As String, ByRef payload As Integer) As Boolean
		Dim lineparts As String() = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
		If UBound(lineparts) < 3 Then Return False
		If Not lineparts(2).ToUpperInvariant() = "RTP/AVP" Then Return False
		Dim payloadnumber As Integer
		If Not CommonShared.ParseValue(lineparts(3), payloadnumber) Then Return False
		payload = payloadnumber
		Return True
	End Function

	Private Function parsesdpmapplicationline(sdpline As String, ByRef payload As Integer) As Boolean
		Dim lineparts As String() = sdpline.Split(SPACER, StringSplitOptions.RemoveEmptyEntries)
		If UBound(lineparts) < 3 Then Return False
		If Not lineparts(2).ToUpperInvariant() = "RTP/AVP" Then Return False
		Dim payloadnumber As Integer
		If Not CommonShared.ParseValue(lineparts(3), payloadnumber) Then Return False
		payload = payloadnumber
		Return True
	End Function

	''' <summary>
	''' Builds the SETUP URL for the current media: an empty control means the stream address
	''' itself, an absolute rtsp: control is used as is, then Content-Base plus control, and finally
	''' the control appended to the stream address path.
	''' </summary>
	Private Function composesubsessionurl(rtspstate As MainRTSPState) As String
		Select Case rtspstate.setupmedia
			Case "VIDEO"
				If rtspstate.videocontrol = "" Then
					Return rtspstate.rtspaddress
				End If
				If rtspstate.videocontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
					Return rtspstate.videocontrol
				End If

				' The trailing slash from parsecontentbase and the TrimStart here give exactly one
				' slash between the two parts.
				If rtspstate.contentbase <> "" Then
					Return rtspstate.contentbase + rtspstate.videocontrol.TrimStart("/"c)
				Else
					Dim located As Integer = rtspstate.rtspaddress.LastIndexOf("?"c)
					If located = -1 Then
						Return rtspstate.rtspaddress.TrimEnd("/"c) + "/" + rtspstate.videocontrol.TrimStart("/"c)
					Else
						Return rtspstate.rtspaddress.Insert(located, "/" + rtspstate.videocontrol.TrimStart("/"c))
					End If
				End If

			Case "AUDIO"
				If rtspstate.audiocontrol = "" Then
					Return rtspstate.rtspaddress
				End If
				If rtspstate.audiocontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
					Return rtspstate.audiocontrol
				End If

				If rtspstate.contentbase <> "" Then
					Return rtspstate.contentbase + rtspstate.audiocontrol.TrimStart("/"c)
				Else
					Dim located As Integer = rtspstate.rtspaddress.LastIndexOf("?"c)
					If located = -1 Then
						Return rtspstate.rtspaddress.TrimEnd("/"c) + "/" + rtspstate.audiocontrol.TrimStart("/"c)
					Else
						Return rtspstate.rtspaddress.Insert(located, "/" + rtspstate.audiocontrol.TrimStart("/"c))
					End If
				End If

			Case "APPLICATION"
				If rtspstate.applicationcontrol = "" Then
					Return rtspstate.rtspaddress
				End If
				If rtspstate.applicationcontrol.StartsWith("rtsp:", StringComparison.OrdinalIgnoreCase) Then
					Return rtspstate.applicationcontrol
				End If

				If rtspstate.contentbase <> "" Then
					Return rtspstate.contentbase + rtspstate.applicationcontrol.TrimStart("/"c)
				Else
					Dim located As Integer = rtspstate.rtspaddress.LastIndexOf("?"c)
					If located = -1 Then
						Return rtspstate.rtspaddress.TrimEnd("/"c) + "/" + rtspstate.applicationcontrol.TrimStart("/"c)
					Else
						Return rtspstate.rtspaddress.Insert(located, "/" + rtspstate.applicationcontrol.TrimStart("/"c))
					End If
				End If

			Case Else
				Return ""
		End Select
	End Function

	''' <summary>
	''' Builds the Transport header for the current SETUP. Over UDP it names client_port pairs from
	''' rtsprtpports; over TCP it asks for interleaved channel pairs, and later media take the next
	''' free pair.
	''' </summary>
	Private Function composetransportline(rtspstate As MainRTSPState) As String
		Dim result As String = "Transport: "

		If (rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
			Dim commstring As String

			' Every media first gets port 0; the branches below move audio, application and
			' backchannel media to their own pairs.
			Dim rtpindex As Integer = 0
			Select Case rtspstate.setupmedia
				Case "VIDEO"
					rtspstate.clientvideoport = rtsprtpports(0)
				Case "AUDIO"
					rtspstate.clientaudioport = rtsprtpports(0)
				Case "APPLICATION"
					rtspstate.clientapplicationport = rtsprtpports(0)
			End Select
			' Normal mode: audio after video uses ports 2-3, application uses 4-5 after both
			' others, 2-3 after one of them, and 0-1 when alone.
			If rtspfilter < 2 Then
				If Not rtspbackchannel Then
					Select Case rtspstate.setupmedia
						Case "AUDIO"
							If rtspstate.videosubsessionexists Then rtpindex = 2
							rtspstate.clientaudioport = rtsprtpports(rtpindex)
						Case "APPLICATION"
							If rtspstate.videosubsessionexists AndAlso rtspstate.audiosubsessionexists Then
								rtpindex = 4
							ElseIf rtspstate.videosubsessionexists OrElse rtspstate.audiosubsessionexists Then
								rtpindex = 2
							End If
							rtspstate.clientapplicationport = rtsprtpports(rtpindex)
					End Select
				Else
					' The backchannel audio always uses ports 6-7.
					rtpindex = 6
					rtspstate.clientaudioport = rtsprtpports(rtpindex)
				End If
			Else
				' With rtspfilter 2 or more only the application media is set up, and it uses
				' ports 4-5.
				rtpindex = 4
				rtspstate.clientapplicationport = rtsprtpports(rtpindex)
			End If
			commstring = "RTP/AVP;unicast;client_port=" + Converter.ToString(rtsprtpports(rtpindex)) + "-" + Converter.ToString(rtsprtpports(rtpindex + 1))

			result += commstring
		Else
			' Interleaved channels follow the same order, so video plus audio gives audio "2-3";
			' with rtspfilter 2 or more the application media asks for "0-1".
			Dim commstring As String = "0-1"
			If rtspfilter < 2 Then
				Select Case rtspstate.setupmedia
					Case "AUDIO"
						If rtspstate.videosubsessionexists Then
							commstring = "2-3"
						End If
					Case "APPLICATION"
						If rtspstate.videosubsessionexists AndAlso rtspstate.audiosubsessionexists Then
							commstring = "4-5"
						ElseIf rtspstate.videosubsessionexists OrElse rtspstate.audiosubsessionexists Then
							commstring = "2-3"
						End If
				End Select
			End If

			result += "RTP/AVP/TCP;unicast;interleaved=" + commstring
		End If

		Return result
	End Function

	''' <summary>
	''' Extracts the session id without attributes: 8 is the length of "Session:", so "Session:
	''' 12345678;timeout=60" gives "12345678". An empty id fails.
	''' </summary>
	Private Function parsertspsession(response As String, ByRef session As String) As Boolean
		Dim located As Integer = response.IndexOf("Session:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		headerline = headerline.Substring(8).Trim()
		' Everything from the first semicolon on, such as timeout, is removed.
		delimited = headerline.IndexOf(";"c)
		If delimited > -1 Then
			headerline = headerline.Substring(0, delimited).TrimEnd()
		End If
		If headerline = "" Then Return False
		session = headerline
		Return True
	End Function

	''' <summary>
	''' Checks the SETUP reply's Transport header against the transport that was asked for and
	''' stores the server ports or interleaved channels, plus an optional SSRC, for the current
	''' media.
	''' </summary>
	Private Function parsetransport(rtspstate As MainRTSPState, response As String) As Boolean
		Dim firstportvalue, lastportvalue As Integer
		Dim firstchannelvalue, lastchannelvalue As Short

		Dim located As Integer = response.IndexOf("Transport:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		headerline = headerline.Substring(10).Trim()
		If headerline = "" Then Return False

		If (rtsptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
			' UDP needs an RTP/AVP or RTP/AVP/UDP unicast reply with server_port as one port or a
			' pair, each between 1 and 65535; a single port leaves the second at 0.
			If Not headerline.StartsWith("RTP/AVP;", StringComparison.OrdinalIgnoreCase) AndAlso Not headerline.StartsWith("RTP/AVP/UDP;", StringComparison.OrdinalIgnoreCase) Then Return False
			If headerline.IndexOf("unicast", StringComparison.OrdinalIgnoreCase) = -1 Then Return False
			Dim portstring As String = ""
			If Not parseparameter(headerline, "server_port", portstring) Then Return False
			' For example "server_port=6970-6971" gives 6970 and 6971.
			If portstring.IndexOf("-"c) = -1 Then
				If Not CommonShared.ParseValue(portstring, firstportvalue) Then Return False
				If firstportvalue = 0 OrElse firstportvalue > 65535 Then Return False
				lastportvalue = 0
			Else
				Dim portparts As String() = portstring.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
				If UBound(portparts) <> 1 Then Return False
				If Not CommonShared.ParseValue(portparts(0), firstportvalue) Then Return False
				If Not CommonShared.ParseValue(portparts(1), lastportvalue) Then Return False
				If firstportvalue = 0 OrElse firstportvalue > 65535 Then Return False
				If lastportvalue = 0 OrElse lastportvalue > 65535 Then Return False
			End If
		Else
			' TCP needs "interleaved=a-b" with two different channels no higher than 255; they
			' become the Byte channels that parsertspbuffer compares frame headers against.
			If Not headerline.StartsWith("RTP/AVP/TCP;", StringComparison.OrdinalIgnoreCase) Then Return False
			Dim unicastfound As Boolean = headerline.IndexOf("unicast", StringComparison.OrdinalIgnoreCase) > -1
			Dim channelstring As String = ""
			If Not parseparameter(headerline, "interleaved", channelstring) Then Return False
			Dim channelparts As String() = channelstring.Split(New Char() {"-"c}, StringSplitOptions.RemoveEmptyEntries)
			If UBound(channelparts) <> 1 Then Return False
			If Not CommonShared.ParseValue(channelparts(0), firstchannelvalue) Then Return False
			If Not CommonShared.ParseValue(channelparts(1), lastchannelvalue) Then Return False
			If firstchannelvalue > 255 OrElse lastchannelvalue > 255 Then Return False
			' Equal channels would leave RTP and RTCP frames impossible to tell apart.
			If firstchannelvalue = lastchannelvalue Then Return False
		End If

		Dim receivedssrc As String = ""
		Dim missedssrc As Boolean
		If Not parseparameter(headerline, "ssrc", receivedssrc) Then
			missedssrc = True
		End If

		' An SSRC is kept only when it is exactly 8 characters and all hex; other lengths are
		' blanked so the receiver gets an empty SSRC, while a non-hex 8-character value fails the
		' SETUP.
		If Not missedssrc Then
			If receivedssrc.Length <> 8 Then
				receivedssrc = ""
			End If
			If receivedssrc <> "" Then
				If Not CommonShared.IsHex(receivedssrc) Then Return False
			End If
		End If

		' Ports stay 0 for interleaved transport and channels stay 0 for UDP, because only one
		' branch above fills its values.
		Select Case rtspstate.setupmedia
			Case "VIDEO"
				rtspstate.videotransportssrc = receivedssrc
				rtspstate.videoserverports(0) = firstportvalue
				rtspstate.videoserverports(1) = lastportvalue
				rtspstate.videortpchannel = CByte(firstchannelvalue)
				rtspstate.videortcpchannel = CByte(lastchannelvalue)
			Case "AUDIO"
				rtspstate.audiotransportssrc = receivedssrc
				rtspstate.audioserverports(0) = firstportvalue
				rtspstate.audioserverports(1) = lastportvalue
				rtspstate.audiortpchannel = CByte(firstchannelvalue)
				rtspstate.audiortcpchannel = CByte(lastchannelvalue)
			Case "APPLICATION"
				rtspstate.applicationtransportssrc = receivedssrc
				rtspstate.applicationserverports(0) = firstportvalue
				rtspstate.applicationserverports(1) = lastportvalue
				rtspstate.applicationrtpchannel = CByte(firstchannelvalue)
				rtspstate.applicationrtcpchannel = CByte(lastchannelvalue)
		End Select

		Return True
	End Function

	''' <summary>
	''' Stores the RTP-Info header of the PLAY reply as raw text; 9 is the length of "RTP-Info:".
	''' Its absence does not fail PLAY, because the result is not checked.
	''' </summary>
	Private Function parsertpinfo(rtspstate As MainRTSPState, response As String) As Boolean
		Dim located As Integer = response.IndexOf("RTP-Info:", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		Dim delimited As Integer = response.IndexOfAny(DELIMITERS, located)
		If delimited = -1 Then Return False
		Dim headerline As String = response.Substring(located, delimited - located)
		headerline = headerline.Substring(9).Trim()
		If headerline = "" Then Return False
		rtspstate.rtpinfo = headerline
		Return True
	End Function

	''' <summary>
	''' Chooses the codec check from the rtpmap; payload 26 is accepted without an rtpmap because it
	''' is a static payload type (JPEG). Any other video is refused and its subsession dropped.
	''' </summary>
	Private Function verifyvideopayload(rtspstate As MainRTSPState) As Boolean
		If Not rtspstate.videosubsessionexists Then Return False
		If rtspstate.videortpmap.TrimEnd().ToUpperInvariant() = "H264/90000" Then
			Return verifyvideoh264payload(rtspstate)
		End If
		If rtspstate.videortpmap.TrimEnd().ToUpperInvariant() = "H265/90000" Then
			Return verifyvideoh265payload(rtspstate)
		End If
		' This AV1 check compares case-sensitively, unlike the H.264 and H.265 checks above it.
		If rtspstate.videortpmap.TrimEnd().StartsWith("AV1/90000") Then
			Return verifyvideoav1payload(rtspstate)
		End If
		If rtspstate.videortpmap.StartsWith("MP4V-ES", StringComparison.OrdinalIgnoreCase) Then
			Return verifyvideompeg4visualpayload(rtspstate)
		End If

		' Static payload 26 is the JPEG type that installreceivers builds a JPEG receiver for.
		Select Case rtspstate.videopayload
			Case 26
				Return True
		End Select

		Return False
	End Function

	''' <summary>
	''' Accepts the audio codecs installreceivers has receivers for. In backchannel mode only
	''' payload 0 passes, the only payload installsenders can send.
	''' </summary>
	Private Function verifyaudiopayload(rtspstate As MainRTSPState) As Boolean
		If Not rtspstate.audiosubsessionexists Then Return False

		If rtspstate.audiortpmap.StartsWith("mpeg4-generic", StringComparison.OrdinalIgnoreCase) Then
			If rtspbackchannel Then Return False
			Return verifyaudiompeg4genericpayload(rtspstate)
		ElseIf rtspstate.audiortpmap.StartsWith("G726-32", StringComparison.OrdinalIgnoreCase) Then
			If rtspbackchannel Then Return False
			Return True
		ElseIf rtspstate.audiortpmap.StartsWith("G726-24", StringComparison.OrdinalIgnoreCase) Then
			If rtspbackchannel Then Return False
			Return True
		Else
			' Without a known rtpmap the static payload number decides: 0 PCMU, 5 DVI4 and 8 PCMA,
			' matching the receivers installed for them.
			Select Case rtspstate.audiopayload
				Case 0
					Return True
				Case 5
					If rtspbackchannel Then Return False
					Return True
				Case 8
					If rtspbackchannel Then Return False
					Return True
			End Select
		End If

		Return False
	End Function

	''' <summary>
	''' Accepts uncompressed metadata and stores its clock rate; the gzip variant is refused,
	''' checked case-sensitively.
	''' </summary>
	Private Function verifyapplicationpayload(rtspstate As MainRTSPState) As Boolean
		If Not rtspstate.applicationsubsessionexists Then Return False

		' This test runs first because the gzip name also starts with the accepted prefix.
		If rtspstate.applicationrtpmap.StartsWith("vnd.onvif.metadata.gzip") Then Return False

		If rtspstate.applicationrtpmap.StartsWith("vnd.onvif.metadata", StringComparison.OrdinalIgnoreCase) Then
			' "vnd.onvif.metadata/90000" gives a rate of 90000; a missing or unparsable rate stays
			' 0.
			Dim mapparts As String() = rtspstate.applicationrtpmap.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
			Dim rateindicator As Integer = 0
			If mapparts.Length >= 2 Then
				CommonShared.ParseValue(mapparts(1), rateindicator)
			End If
			rtspstate.applicationrate = rateindicator
			Return True
		End If

		Return False
	End Function

	''' <summary>
	''' Accepts only AAC in aac-hbr mode with a fixed set of settings, and stores them for
	''' AudioAAChbrReceiver; any other mode or setting rejects the audio.
	''' </summary>
	Private Function verifyaudiompeg4genericpayload(rtspstate As MainRTSPState) As Boolean
		Dim rateindex As Integer
		Dim sizelength, indexlength As Short
		Dim bitrate As Integer

		Dim modestring As String = ""
		Dim configstring As String = ""
		Dim sizelengthstring As String = ""
		Dim indexlengthstring As String = ""
		Dim bitratestring As String = ""

		' The clock rate comes from the rtpmap, e.g. "mpeg4-generic/16000/1" gives 16000; 0 or a
		' missing rate fails.
		Dim map As String() = rtspstate.audiortpmap.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
		If map.Length < 2 Then Return False
		If Not CommonShared.ParseValue(map(1), rateindex) Then Return False
		If rateindex = 0 Then Return False

		If Not parseparameter(rtspstate.audiofmtp, "mode", modestring) Then Return False
		Select Case modestring.ToLowerInvariant()
			Case "aac-hbr"
				If Not parseparameter(rtspstate.audiofmtp, "config", configstring) Then Return False
				' The config must equal one of the seven listed strings exactly.
				Select Case configstring
					Case "1588", "1408", "1288", "1208", "1210", "1188", "1190"
						If Not parseparameter(rtspstate.audiofmtp, "sizeLength", sizelengthstring) Then Return False
						If Not CommonShared.ParseValue(sizelengthstring, sizelength) Then Return False
						If sizelength < 1 OrElse sizelength > 16 Then Return False
						If Not parseparameter(rtspstate.audiofmtp, "indexLength", indexlengthstring) Then Return False
						If Not CommonShared.ParseValue(indexlengthstring, indexlength) Then Return False
						' A missing bitrate counts as 0; otherwise it must be one of the listed
						' rates.
						If Not parseparameter(rtspstate.audiofmtp, "bitrate", bitratestring) Then bitratestring = "0"
						If Not CommonShared.ParseValue(bitratestring, bitrate) Then Return False
						Select Case bitrate
							Case 0, 8000, 12000, 16000, 24000, 32000, 48000, 64000, 128000
								rtspstate.audiompeg4genericrate = rateindex
								rtspstate.audiompeg4genericmode = modestring.ToLowerInvariant()
								rtspstate.audiompeg4genericconfig = configstring
								rtspstate.audiompeg4genericsizelength = sizelength
								rtspstate.audiompeg4genericindexlength = indexlength
								rtspstate.audiompeg4genericbitrate = bitrate
								Return True
						End Select
				End Select
		End Select

		Return False
	End Function

	''' <summary>
	''' Finds "name=" anywhere in the string, ignoring case, and returns the trimmed text up to the
	''' next semicolon or the end: for "a=1; b=2" and name "b" the value is "2". Empty values count
	''' as missing.
	''' </summary>
	Private Function parseparameter(source As String, parameter As String, ByRef value As String) As Boolean
		Dim located As Integer = source.IndexOf(parameter + "=", StringComparison.OrdinalIgnoreCase)
		If located = -1 Then Return False
		' The semicolon is searched from the start of the match, so the value ends at the first
		' one after it.
		Dim delimited As Integer = source.IndexOf(";"c, located)

		Dim parametervalue As String
		If delimited = -1 Then
			parametervalue = source.Substring(located + parameter.Length + 1).Trim()
		Else
			parametervalue = source.Substring(located + parameter.Length + 1, delimited - located - parameter.Length - 1).Trim()
		End If

		If parametervalue = "" Then Return False
		value = parametervalue
		Return True
	End Function

	''' <summary>
	''' Reads the H.264 fmtp: parameter sets are split into SPS and PPS lists, packetization modes 0
	''' and 1 are accepted, and the first SPS gives the picture size. Without sprop-parameter-sets
	''' the stream is accepted and the sets must arrive in-band.
	''' </summary>
	Private Function verifyvideoh264payload(rtspstate As MainRTSPState) As Boolean
		rtspstate.videoh264spslist = New List(Of Byte())
		rtspstate.videoh264ppslist = New List(Of Byte())

		Dim parametersetsstring As String = ""
		If parseparameter(rtspstate.videofmtp, "sprop-parameter-sets", parametersetsstring) Then
			' The list must hold at least two comma-separated entries; an entry that is not valid
			' base64 stops decoding of the rest, keeping the ones already read.
			Dim splitted As String() = parametersetsstring.Split(","c)
			If splitted.Length < 2 Then Return False
			For k As Integer = 0 To splitted.Length - 1
				If splitted(k) = "" Then Continue For
				Dim decodeddata() As Byte
				Try
					decodeddata = Convert.FromBase64String(splitted(k))
				Catch ex As FormatException
					Exit For
				End Try
				' The low five bits of the first byte are the NAL unit type; type 8 is a PPS, and
				' everything else is put on the SPS list.
				If (decodeddata(0) And &H1F) <> 8 Then
					rtspstate.videoh264spslist.Add(decodeddata)
				Else
					rtspstate.videoh264ppslist.Add(decodeddata)
				End If
			Next
		End If

		Dim packetizationmodestring As String = ""
		Dim packetizationmodevalue As Integer
		' A missing packetization-mode means mode 0; mode 2 and above are refused.
		If Not parseparameter(rtspstate.videofmtp, "packetization-mode", packetizationmodestring) Then
			packetizationmodevalue = 0
		Else
			If Not CommonShared.ParseValue(packetizationmodestring, packetizationmodevalue) Then Return False
			If packetizationmodevalue > 2 Then Return False
			If packetizationmodevalue = 2 Then Return False
		End If
		rtspstate.videoh264packetization = packetizationmodevalue

		' Parameter sets without any SPS fail, since the picture size comes from the first SPS.
		If rtspstate.videoh264spslist.Count > 0 OrElse rtspstate.videoh264ppslist.Count > 0 Then
			Dim firstdecoded As VideoH264SPS
			If rtspstate.videoh264spslist.Count = 0 Then
				Return False
			Else
				firstdecoded = New VideoH264SPS(rtspstate.videoh264spslist(0))
				Try
					firstdecoded.Parse()
				Catch ex As FormatException
					Return False
				End Try

				Dim videosize As IntSize = firstdecoded.GetVideoSize()
				If videosize.width < 1 OrElse videosize.height < 1 Then Return False
				rtspstate.videoh264width = videosize.width
				rtspstate.videoh264height = videosize.height
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Reads the H.265 fmtp: VPS, SPS and PPS lists are decoded, only single-stream transmission
	''' without decoding-order numbers is accepted, and the first SPS gives the picture size.
	''' </summary>
	Private Function verifyvideoh265payload(rtspstate As MainRTSPState) As Boolean
		rtspstate.videoh265vpslist = New List(Of Byte())
		rtspstate.videoh265spslist = New List(Of Byte())
		rtspstate.videoh265ppslist = New List(Of Byte())

		Dim vpsstring As String = ""
		Dim spsstring As String = ""
		Dim ppsstring As String = ""
		parseparameter(rtspstate.videofmtp, "sprop-vps", vpsstring)
		parseparameter(rtspstate.videofmtp, "sprop-sps", spsstring)
		parseparameter(rtspstate.videofmtp, "sprop-pps", ppsstring)

		Dim splitted As String()
		Dim decodeddata() As Byte
		If vpsstring <> "" Then
			splitted = vpsstring.Split(","c)
			For k As Integer = 0 To splitted.Length - 1
				If splitted(k) = "" Then Continue For
				Try
					decodeddata = Convert.FromBase64String(splitted(k))
				Catch ex As FormatException
					Exit For
				End Try
				rtspstate.videoh265vpslist.Add(decodeddata)
			Next
		End If
		If spsstring <> "" Then
			splitted = spsstring.Split(","c)
			For k As Integer = 0 To splitted.Length - 1
				If splitted(k) = "" Then Continue For
				Try
					decodeddata = Convert.FromBase64String(splitted(k))
				Catch ex As FormatException
					Exit For
				End Try
				rtspstate.videoh265spslist.Add(decodeddata)
			Next
		End If
		If ppsstring <> "" Then
			splitted = ppsstring.Split(","c)
			For k As Integer = 0 To splitted.Length - 1
				If splitted(k) = "" Then Continue For
				Try
					decodeddata = Convert.FromBase64String(splitted(k))
				Catch ex As FormatException
					Exit For
				End Try
				rtspstate.videoh265ppslist.Add(decodeddata)
			Next
		End If

		Dim parametervalue As String = ""

		' A missing or unknown tx-mode counts as SRST, the only accepted mode.
		parseparameter(rtspstate.videofmtp, "tx-mode", parametervalue)
		Select Case parametervalue
			Case "SRST"
				rtspstate.videoh265transmissionmode = 0
			Case "MRST"
				rtspstate.videoh265transmissionmode = 1
			Case "MRMT"
				rtspstate.videoh265transmissionmode = 2
			Case Else
				rtspstate.videoh265transmissionmode = 0
		End Select
		If rtspstate.videoh265transmissionmode > 0 Then Return False

		' Any positive sprop-max-don-diff up to 32767 rejects the stream; larger or unparsable
		' values count as 0.
		Dim maxdondiff As Integer
		parseparameter(rtspstate.videofmtp, "sprop-max-don-diff", parametervalue)
		rtspstate.videoh265maxdondiff = 0
		If parametervalue <> "" Then
			If CommonShared.ParseValue(parametervalue, maxdondiff) Then
				If maxdondiff <= 32767 Then
					rtspstate.videoh265maxdondiff = maxdondiff
				End If
			End If
		End If
		If rtspstate.videoh265maxdondiff > 0 Then Return False

		' Once any parameter set is given, both a VPS and an SPS are required.
		If rtspstate.videoh265vpslist.Count > 0 OrElse rtspstate.videoh265spslist.Count > 0 OrElse rtspstate.videoh265ppslist.Count > 0 Then
			If rtspstate.videoh265vpslist.Count = 0 Then Return False

			Dim firstdecoded As VideoH265SPS
			If rtspstate.videoh265spslist.Count = 0 Then
				Return False
			Else
				firstdecoded = New VideoH265SPS(rtspstate.videoh265spslist(0))
				Try
					firstdecoded.Parse()
				Catch ex As FormatException
					Return False
				End Try

				Dim videosize As IntSize = firstdecoded.GetVideoSize()
				If videosize.width < 1 OrElse videosize.height < 1 Then Return False
				rtspstate.videoh265width = videosize.width
				rtspstate.videoh265height = videosize.height
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Reads the MPEG-4 visual fmtp: the hex config is turned into bytes and the native parser must
	''' find a positive width and height. The clock rate from the rtpmap is optional and stays 0
	''' when missing.
	''' </summary>
	Private Function verifyvideompeg4visualpayload(rtspstate As MainRTSPState) As Boolean
		Dim rateindex As Integer = 0
		' For example "MP4V-ES/90000" gives a rate of 90000.
		Dim ratestring As String() = rtspstate.videortpmap.Split(New Char() {"/"c}, StringSplitOptions.RemoveEmptyEntries)
		If ratestring.Length > 1 Then
			CommonShared.ParseValue(ratestring(1), rateindex)
		End If

		Dim configstring As String = ""
		If Not parseparameter(rtspstate.videofmtp, "config", configstring) Then Return False
		If configstring = "" Then Return False
		If Not CommonShared.IsHex(configstring) Then Return False
		If configstring.Length Mod 2 > 0 Then Return False
		' Two hex characters per byte, so a 40-character config gives 20 bytes; an odd length
		' fails above.
		Dim configsize As Integer = configstring.Length \ 2
		Dim configdata(configsize - 1) As Byte
		For k As Integer = 0 To configsize - 1
			configdata(k) = CommonShared.FromHex(configstring, k * 2)
		Next
		Dim parsewidth, parseheight As Integer
		ParseSizeMPEG4(configdata, configsize, parsewidth, parseheight)
		' Keeps the managed array reachable until the native call has returned.
		System.GC.KeepAlive(configdata)
		If parsewidth < 1 OrElse parseheight < 1 Then Return False

		rtspstate.videompeg4visualrate = rateindex
		rtspstate.videompeg4visualconfiguration = configdata
		rtspstate.videompeg4visualconfigurationsize = configsize
		rtspstate.videompeg4visualwidth = parsewidth
		rtspstate.videompeg4visualheight = parseheight

		Return True
	End Function

	''' <summary>
	''' After the last SETUP, creates an RTP receiver and an RTCP companion for each subsession set
	''' up, matched to its payload or rtpmap. An unsupported payload gets neither, and its
	''' interleaved frames are dropped at the null-conditional calls in parsertspbuffer.
	''' </summary>
	Private Sub installreceivers(rtspstate As MainRTSPState)
		Dim supportedpayload As Boolean

		If rtspstate.videosubsessionsetup Then
			supportedpayload = False

			Select Case rtspstate.videopayload
				Case 26
					supportedpayload = True
					' Video receivers always use rtsprtpports(0), with RTCP on rtsprtpports(1);
					' audio and application use the ports composetransportline chose.
					rtspstate.videortpreceiver = New VideoJPEGReceiver(globaltimer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtsprangestartstamp)

				Case Else
					If rtspstate.videortpmap.StartsWith("MP4V-ES", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.videortpreceiver = New VideoMP4VESReceiver(globaltimer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtspstate.videompeg4visualrate, rtspstate.videompeg4visualconfiguration, rtspstate.videompeg4visualconfigurationsize, rtspstate.videompeg4visualwidth, rtspstate.videompeg4visualheight, rtsprangestartstamp)
					ElseIf rtspstate.videortpmap.StartsWith("H264/90000", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.videortpreceiver = New VideoH264Receiver(globaltimer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtspstate.videoh264spslist, rtspstate.videoh264ppslist, rtspstate.videoh264width, rtspstate.videoh264height, rtsprangestartstamp)
					ElseIf rtspstate.videortpmap.StartsWith("H265/90000", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.videortpreceiver = New VideoH265Receiver(globaltimer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtspstate.videoh265vpslist, rtspstate.videoh265spslist, rtspstate.videoh265ppslist, rtspstate.videoh265width, rtspstate.videoh265height, rtsprangestartstamp)
					ElseIf rtspstate.videortpmap.StartsWith("AV1/90000", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.videortpreceiver = New VideoAV1Receiver(globaltimer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtsprtpports(0), rtspstate.videopayload, rtsprangestartstamp)
					End If
			End Select

			' The handler is attached before Start so no sample is lost.
			If supportedpayload Then
				AddHandler rtspstate.videortpreceiver.SampleReceived, AddressOf samplereceivedhandler
				rtspstate.videortpreceiver.Start()

				' The server address is only known from the RTSP endpoint; HTTPS sessions have
				' none and pass Nothing.
				Dim destinationaddress As IPAddress = Nothing
				If Not ishttpsused() Then destinationaddress = rtspstate.rtspendpoint.Address
				rtspstate.videortcp = New RTPRTCP(globaltimer, rtspstate, rtspstate.videotransportssrc, rtsptransport, rtspstate.videortpreceiver, rtsprtpports(1), rtspstate.videoserverports(1), destinationaddress, rtspserverid)
				AddHandler rtspstate.videortcp.ReportPacket, AddressOf videortcpreportpackethandler
			End If
		End If

		' Audio RTCP uses the client audio port plus one, the second port of its pair.
		If rtspstate.audiosubsessionsetup Then
			supportedpayload = False

			Select Case rtspstate.audiopayload
				Case 0
					supportedpayload = True
					rtspstate.audiortpreceiver = New AudioPCMUReceiver(globaltimer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.clientaudioport, rtsprangestartstamp)

				Case 5
					supportedpayload = True
					rtspstate.audiortpreceiver = New AudioDVI4Receiver(globaltimer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.clientaudioport, rtsprangestartstamp)

				Case 8
					supportedpayload = True
					rtspstate.audiortpreceiver = New AudioPCMAReceiver(globaltimer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.clientaudioport, rtsprangestartstamp)

				Case Else
					If rtspstate.audiortpmap.StartsWith("G726-32", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.audiortpreceiver = New AudioG726Receiver(globaltimer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.clientaudioport, rtspstate.audiopayload, 32000, rtsprangestartstamp)
					ElseIf rtspstate.audiortpmap.StartsWith("G726-24", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.audiortpreceiver = New AudioG726Receiver(globaltimer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.clientaudioport, rtspstate.audiopayload, 24000, rtsprangestartstamp)
					ElseIf rtspstate.audiortpmap.StartsWith("mpeg4-generic", StringComparison.OrdinalIgnoreCase) Then
						Select Case rtspstate.audiompeg4genericmode
							Case "aac-hbr"
								supportedpayload = True
								With rtspstate
									.audiortpreceiver = New AudioAAChbrReceiver(globaltimer, rtspstate, .audiotransportssrc, rtsptransport, rtspstate.clientaudioport, .audiopayload, .audiompeg4genericrate, .audiompeg4genericconfig, .audiompeg4genericsizelength, .audiompeg4genericindexlength, .audiompeg4genericbitrate, rtsprangestartstamp)
								End With
						End Select
					End If
			End Select

			If supportedpayload Then
				AddHandler rtspstate.audiortpreceiver.SampleReceived, AddressOf samplereceivedhandler
				rtspstate.audiortpreceiver.Start()

				Dim destinationaddress As IPAddress = Nothing
				If Not ishttpsused() Then destinationaddress = rtspstate.rtspendpoint.Address
				' The RTCP object is given the server's RTCP port from the SETUP reply.
				rtspstate.audiortcp = New RTPRTCP(globaltimer, rtspstate, rtspstate.audiotransportssrc, rtsptransport, rtspstate.audiortpreceiver, rtspstate.clientaudioport + 1, rtspstate.audioserverports(1), destinationaddress, rtspserverid)
				AddHandler rtspstate.audiortcp.ReportPacket, AddressOf audiortcpreportpackethandler
			End If
		End If

		' Only "vnd.onvif.metadata" application data gets a receiver, whatever its payload number.
		If rtspstate.applicationsubsessionsetup Then
			supportedpayload = False

			Select Case rtspstate.applicationpayload
				Case Else
					If rtspstate.applicationrtpmap.StartsWith("vnd.onvif.metadata", StringComparison.OrdinalIgnoreCase) Then
						supportedpayload = True
						rtspstate.applicationrtpreceiver = New TextReceiver(globaltimer, rtspstate, rtspstate.applicationtransportssrc, rtsptransport, rtspstate.clientapplicationport, rtspstate.applicationpayload, rtspstate.applicationrate, rtsprangestartstamp)
					End If
			End Select

			If supportedpayload Then
				AddHandler rtspstate.applicationrtpreceiver.TextReceived, AddressOf textreceivedhandler
				rtspstate.applicationrtpreceiver.Start()

				Dim destinationaddress As IPAddress = Nothing
				If Not ishttpsused() Then destinationaddress = rtspstate.rtspendpoint.Address
				rtspstate.applicationrtcp = New RTPRTCP(globaltimer, rtspstate, rtspstate.applicationtransportssrc, rtsptransport, rtspstate.applicationrtpreceiver, rtspstate.clientapplicationport + 1, rtspstate.applicationserverports(1), destinationaddress, rtspserverid)
				AddHandler rtspstate.applicationrtcp.ReportPacket, AddressOf applicationrtcpreportpackethandler
			End If
		End If
	End Sub

	''' <summary>
	''' In backchannel mode only a payload-0 sender is built, at an 8000 Hz clock, aimed at the
	''' server's RTP port; AudioData does nothing until it exists.
	''' </summary>
	Private Sub installsenders(rtspstate As MainRTSPState)
		If rtspstate.audiosubsessionsetup Then
			Dim destinationaddress As IPAddress = Nothing
			If Not ishttpsused() Then destinationaddress = rtspstate.rtspendpoint.Address

			Select Case rtspstate.audiopayload
				Case 0
					rtspstate.audiortpsender = New RTPSender(globaltimer, rtspstate, rtspstate.audiotransportssrc, 0, rtsptransport, rtspstate.audioserverports(0), destinationaddress, 8000)
			End Select
		End If
	End Sub

	''' <summary>
	''' Unhooks handlers before closing so no late sample or report reaches this class. Each RTCP
	''' object is created together with its receiver, so it is present whenever the receiver is.
	''' </summary>
	Private Sub closereceivers(rtspstate As MainRTSPState)
		If rtspstate.videortpreceiver IsNot Nothing Then
			RemoveHandler rtspstate.videortpreceiver.SampleReceived, AddressOf samplereceivedhandler
			RemoveHandler rtspstate.videortcp.ReportPacket, AddressOf videortcpreportpackethandler
			rtspstate.videortpreceiver.Close()
			rtspstate.videortcp.Close()
		End If

		If rtspstate.audiortpreceiver IsNot Nothing Then
			RemoveHandler rtspstate.audiortpreceiver.SampleReceived, AddressOf samplereceivedhandler
			RemoveHandler rtspstate.audiortcp.ReportPacket, AddressOf audiortcpreportpackethandler
			rtspstate.audiortpreceiver.Close()
			rtspstate.audiortcp.Close()
		End If

		If rtspstate.applicationrtpreceiver IsNot Nothing Then
			RemoveHandler rtspstate.applicationrtpreceiver.TextReceived, AddressOf textreceivedhandler
			RemoveHandler rtspstate.applicationrtcp.ReportPacket, AddressOf applicationrtcpreportpackethandler
			rtspstate.applicationrtpreceiver.Close()
			rtspstate.applicationrtcp.Close()
		End If
	End Sub

	''' <summary>
	''' Only the audio sender exists in backchannel mode.
	''' </summary>
	Private Sub closesenders(rtspstate As MainRTSPState)
		If rtspstate.audiortpsender IsNot Nothing Then
			rtspstate.audiortpsender.Close()
		End If
	End Sub

	''' <summary>
	''' Sends a video RTCP report as an interleaved frame on socket 0. It does nothing for HTTP
	''' tunnelling unless rtspusertcpwithhttp is set, and stops for good after the first send error
	''' on this state.
	''' </summary>
	Private Sub videortcpreportpackethandler(rtspstate As MainRTSPState, packet As Byte(), packetsize As Integer)
		If ishttpused() AndAlso Not rtspusertcpwithhttp Then Return
		If rtspstate.videortcpsenderror Then Return
		' The frame length field is two bytes, so larger reports cannot be framed.
		If packetsize > 65535 Then Return
		If rtspstate.videortcpchannel < 0 Then Return

		Dim state As New RTCPSendState() With {.rtspstate = rtspstate, .socket = rtspstate.rtspsockets(0)}

		' A 52-byte report becomes a 56-byte frame: '$', channel, 2-byte length, then the report.
		state.reportsize = 4 + packetsize
		state.reportoffset = 0

		ReDim state.report(state.reportsize - 1)
		state.report(0) = 36
		state.report(1) = rtspstate.videortcpchannel
		BitHelper.ConvertBack2(state.report, 2, packetsize)
		System.Buffer.BlockCopy(packet, 0, state.report, 4, packetsize)

		' Over HTTPS there is no socket, so the built frame is discarded.
		If ishttpsused() Then Return
		' Held until the last byte is written, so reports never interleave with keepalive or
		' backchannel bytes on the socket; every completion path sets it again.
		rtspstate.sendsynchandle.WaitOne()
		Try
			state.socket.BeginSend(state.report, 0, state.reportsize, SocketFlags.None, New AsyncCallback(AddressOf rtspvideortcpreportsendcallback), state)
		Catch ex As Exception
			rtspstate.videortcpsenderror = True
			rtspstate.sendsynchandle.Set()
		End Try
	End Sub

	''' <summary>
	''' Audio version of videortcpreportpackethandler, framed on the audio RTCP channel with its own
	''' error latch.
	''' </summary>
	Private Sub audiortcpreportpackethandler(rtspstate As MainRTSPState, packet As Byte(), packetsize As Integer)
		If ishttpused() AndAlso Not rtspusertcpwithhttp Then Return
		If rtspstate.audiortcpsenderror Then Return
		If packetsize > 65535 Then Return
		If rtspstate.audiortcpchannel < 0 Then Return

		Dim state As New RTCPSendState() With {.rtspstate = rtspstate, .socket = rtspstate.rtspsockets(0)}

		state.reportsize = 4 + packetsize
		state.reportoffset = 0

		ReDim state.report(state.reportsize - 1)
		state.report(0) = 36
		state.report(1) = rtspstate.audiortcpchannel
		BitHelper.ConvertBack2(state.report, 2, packetsize)
		System.Buffer.BlockCopy(packet, 0, state.report, 4, packetsize)

		If ishttpsused() Then Return
		rtspstate.sendsynchandle.WaitOne()
		Try
			state.socket.BeginSend(state.report, 0, state.reportsize, SocketFlags.None, New AsyncCallback(AddressOf rtspaudiortcpreportsendcallback), state)
		Catch ex As Exception
			rtspstate.audiortcpsenderror = True
			rtspstate.sendsynchandle.Set()
		End Try
	End Sub

	''' <summary>
	''' Application version of videortcpreportpackethandler, framed on the application RTCP channel
	''' with its own error latch.
	''' </summary>
	Private Sub applicationrtcpreportpackethandler(rtspstate As MainRTSPState, packet As Byte(), packetsize As Integer)
		If ishttpused() AndAlso Not rtspusertcpwithhttp Then Return
		If rtspstate.applicationrtcpsenderror Then Return
		If packetsize > 65535 Then Return
		If rtspstate.applicationrtcpchannel < 0 Then Return

		Dim state As New RTCPSendState() With {.rtspstate = rtspstate, .socket = rtspstate.rtspsockets(0)}

		state.reportsize = 4 + packetsize
		state.reportoffset = 0

		ReDim state.report(state.reportsize - 1)
		state.report(0) = 36
		state.report(1) = rtspstate.applicationrtcpchannel
		BitHelper.ConvertBack2(state.report, 2, packetsize)
		System.Buffer.BlockCopy(packet, 0, state.report, 4, packetsize)

		If ishttpsused() Then Return
		rtspstate.sendsynchandle.WaitOne()
		Try
			state.socket.BeginSend(state.report, 0, state.reportsize, SocketFlags.None, New AsyncCallback(AddressOf rtspapplicationrtcpreportsendcallback), state)
		Catch ex As Exception
			rtspstate.applicationrtcpsenderror = True
			rtspstate.sendsynchandle.Set()
		End Try
	End Sub

	''' <summary>
	''' Completes a video RTCP frame send, continuing partial sends from reportoffset;
	''' sendsynchandle is released once the frame is fully written or a send fails.
	''' </summary>
	Private Sub rtspvideortcpreportsendcallback(ar As IAsyncResult)
		Dim state As RTCPSendState = CType(ar.AsyncState, RTCPSendState)
		Dim rtspstate As MainRTSPState = state.rtspstate
		Dim count As Integer
		Try
			count = state.socket.EndSend(ar)
		Catch ex As Exception
			rtspstate.videortcpsenderror = True
			rtspstate.sendsynchandle.Set()
			Return
		End Try

		' For example a 56-byte frame where 40 bytes were sent continues with the remaining 16.
		state.reportoffset += count
		If state.reportoffset < state.reportsize Then
			Try
				state.socket.BeginSend(state.report, state.reportoffset, state.reportsize - state.reportoffset, SocketFlags.None, New AsyncCallback(AddressOf rtspvideortcpreportsendcallback), state)
			Catch ex As Exception
				rtspstate.videortcpsenderror = True
				rtspstate.sendsynchandle.Set()
			End Try
		Else
			rtspstate.sendsynchandle.Set()
		End If
	End Sub

	''' <summary>
	''' Audio version of rtspvideortcpreportsendcallback.
	''' </summary>
	Private Sub rtspaudiortcpreportsendcallback(ar As IAsyncResult)
		Dim state As RTCPSendState = CType(ar.AsyncState, RTCPSendState)
		Dim rtspstate As MainRTSPState = state.rtspstate
		Dim count As Integer
		Try
			count = state.socket.EndSend(ar)
		Catch ex As Exception
			rtspstate.audiortcpsenderror = True
			rtspstate.sendsynchandle.Set()
			Return
		End Try

		state.reportoffset += count
		If state.reportoffset < state.reportsize Then
			Try
				state.socket.BeginSend(state.report, state.reportoffset, state.reportsize - state.reportoffset, SocketFlags.None, New AsyncCallback(AddressOf rtspaudiortcpreportsendcallback), state)
			Catch ex As Exception
				rtspstate.audiortcpsenderror = True
				rtspstate.sendsynchandle.Set()
			End Try
		Else
			rtspstate.sendsynchandle.Set()
		End If
	End Sub

	''' <summary>
	''' Application version of rtspvideortcpreportsendcallback.
	''' </summary>
	Private Sub rtspapplicationrtcpreportsendcallback(ar As IAsyncResult)
		Dim state As RTCPSendState = CType(ar.AsyncState, RTCPSendState)
		Dim rtspstate As MainRTSPState = state.rtspstate
		Dim count As Integer
		Try
			count = state.socket.EndSend(ar)
		Catch ex As Exception
			rtspstate.applicationrtcpsenderror = True
			rtspstate.sendsynchandle.Set()
			Return
		End Try

		state.reportoffset += count
		If state.reportoffset < state.reportsize Then
			Try
				state.socket.BeginSend(state.report, state.reportoffset, state.reportsize - state.reportoffset, SocketFlags.None, New AsyncCallback(AddressOf rtspapplicationrtcpreportsendcallback), state)
			Catch ex As Exception
				rtspstate.applicationrtcpsenderror = True
				rtspstate.sendsynchandle.Set()
			End Try
		Else
			rtspstate.sendsynchandle.Set()
		End If
	End Sub

	''' <summary>
	''' True when the RTSPOVERHTTP flag is set, meaning RTSP is tunnelled through HTTP (raw sockets
	''' or HTTPS).
	''' </summary>
	Private Function ishttpused() As Boolean
		Return ((rtsptransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP)
	End Function

	''' <summary>
	''' Any positive HTTPS port switches every send and close path to HttpWebRequest objects.
	''' </summary>
	Private Function ishttpsused() As Boolean
		Return (rtsphttpsport > 0)
	End Function

	''' <summary>
	''' Refreshes the liveness watchdog, updates the ping and quality counters, stamps the device id
	''' into the sample and raises SampleReceived. It runs on receiver threads.
	''' </summary>
	Private Sub samplereceivedhandler(sample As MediaSample, state As MainRTSPState)
		Dim useflag As Boolean = True
		' mediatype 1 samples count as a sign of life only when no video subsession is set up.
		If sample.mediatype = 1 Then
			If state.videosubsessionsetup Then
				useflag = False
			End If
		End If

		If useflag Then
			If Not rtspcustomreconnect Then
				timerhandle.WaitOne()
				' Restarts the watchdog as one-shot for another 60 seconds, under timerhandle
				' because detachcore may be disposing the timer.
				standardreconnecttimer?.Change(STANDARDRECONNECTINTERVAL, -1)
				timerhandle.Set()
			Else
				RaiseEvent Reset()
			End If
		End If

		' Only mediatype 0 feeds the ping flag and the quality rate.
		If sample.mediatype = 0 Then
			samplecounter = 1
			If qualitycounter < 2147482647 Then qualitycounter += 1
		End If

		sample.deviceid = rtspdeviceid
		' The device id is also written into bytes 4 and 5 of the raw buffer, in the byte order
		' BitConverter uses on the running machine.
		BlockCopy(BitConverter.GetBytes(rtspdeviceid), 0, sample.samplebuffer, 4, 2)

		RaiseEvent SampleReceived(rtspdeviceid, rtspstreamindex, sample)
	End Sub

	''' <summary>
	''' Forwards application text with the device id.
	''' </summary>
	Private Sub textreceivedhandler(text As String, state As MainRTSPState)
		RaiseEvent TextReceived(rtspdeviceid, text)
	End Sub

	''' <summary>
	''' Timer and profile-update entry point: state 1 comes from the reconnect timers and makes the
	''' reconnect rerun custom actions; state 2 comes from pagecreateorupdatecommandhandler and
	''' reconnects without them, so a profile update does not trigger another update.
	''' </summary>
	Private Sub reconnectcallback(state As Object)
		Dim forcedstate As Integer = CInt(state)
		' Only with rtspfilter 2 does a timer tick not always reconnect.
		If rtspfilter < 2 OrElse forcedstate = 2 Then
			reconnectcore(forcedstate = 1)
			Return
		End If

		' No successful SET_PARAMETER reply since the last tick means the server stopped answering
		' keepalives.
		If keepaliveanswer = 0 Then
			'reconnect RTSP
			reconnectcore(forcedstate = 1)
		Else
			' Reconnecting resets CSeq to 1 before repeated keepalives can push it past
			' Integer.MaxValue.
			If mainstate.cseq > 2147483547 Then
				reconnectcore(forcedstate = 1)
			Else
				keepaliveanswer = 0
			End If
		End If
	End Sub

	''' <summary>
	''' Replaces the session: detach and attach run back to back under reconnecthandle; when
	''' TryEnter fails, a reconnect or Detach is already in progress and this call does nothing.
	''' </summary>
	Private Sub reconnectcore(customrun As Boolean)
		' Timer callbacks can overlap, so only one of them rebuilds the session.
		If Not sharedmutex.TryEnter() Then Return

		reconnecthandle.WaitOne()

		detachcore()
		attachcore(rtspstreamaddress, rtsppath, customrun)

		reconnecthandle.Set()

		sharedmutex.Leave()
	End Sub

	''' <summary>
	''' Completes an HTTP request by fetching its response asynchronously and closing it, releasing
	''' the connection; errors while starting are swallowed after closing any response they carry.
	''' </summary>
	Private Sub readresponseasync(request As HttpWebRequest)
		Try
			request.BeginGetResponse(New AsyncCallback(AddressOf fakeresponsecallback), request)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then
				Try
					ex.Response.Close()
				Catch ex2 As Exception
					'do nothing (timeout)
				End Try
			End If
		Catch ex As Exception
			'do nothing (timeout)
		End Try
	End Sub

	''' <summary>
	''' Closes whatever response arrives, including the one inside a WebException, since the content
	''' has no use.
	''' </summary>
	Private Sub fakeresponsecallback(ar As IAsyncResult)
		Dim request As HttpWebRequest = CType(ar.AsyncState, HttpWebRequest)
		Dim response As HttpWebResponse
		Try
			response = CType(request.EndGetResponse(ar), HttpWebResponse)
		Catch ex As WebException
			If ex.Response IsNot Nothing Then
				Try
					ex.Response.Close()
				Catch ex2 As Exception
					'do nothing (timeout)
				End Try
			End If
			Return
		Catch ex As Exception
			Return
		End Try

		Try
			response.Close()
		Catch ex As Exception
			'do nothing (timeout)
		End Try
	End Sub

	''' <summary>
	''' Keepalive tick for one state: after PLAY it sends the configured keepalive method if the
	''' server listed it, or first replaces an HTTPS POST whose body is nearly full.
	''' </summary>
	Private Sub parametertimercallback(state As Object)
		Dim rtspstate As MainRTSPState = CType(state, MainRTSPState)

		' Skips the tick when another keepalive is running or detachcore holds the handle; every
		' path below sets it again.
		If Not rtspstate.keepalivehandle.WaitOne(0, False) Then Return
		' Before PLAY succeeds there is no session to keep alive.
		If rtspstate.teardown = 1 Then
			Select Case rtspkeepalive
				Case "SET_PARAMETER"
					If Not rtspstate.setparameterflag Then
						rtspstate.keepalivehandle.Set()
						Return
					End If
				Case "GET_PARAMETER"
					If Not rtspstate.getparameterflag Then
						rtspstate.keepalivehandle.Set()
						Return
					End If
				Case Else
					rtspstate.keepalivehandle.Set()
					Return
			End Select

			' The POST body was declared as 32767 bytes; above 31000 a new POST is opened, and
			' httpspostrequestcallback sends the keepalive 4 seconds after its stream is ready.
			If rtspstate.httpspostdatasent > 31000 Then
				closehttppostobjects(rtspstate)
				createhttppostrequest(rtspstate, rtspstate.httpsposturi, True)
				rtspstate.httpspostdatasent = 0
				rtspstate.maincommand = "POST"
				sendcontrolcommand(rtspstate)
			Else
				rtspstate.cseq += 1
				rtspstate.maincommand = rtspkeepalive
				' reconnected True keeps a failed keepalive send from opening a new connection;
				' recovery is left to the reconnect timers.
				rtspstate.reconnected = True
				sendcontrolcommand(rtspstate)
			End If
		End If
		rtspstate.keepalivehandle.Set()
	End Sub

	''' <summary>
	''' Backchannel worker: waits for frames or the close event, dequeues one frame at a time and
	''' writes it synchronously to socket 0 while holding sendsynchandle.
	''' </summary>
	Private Sub backthreadwork()
		Dim [handles](1) As ManualResetEvent
		[handles](0) = backclosehandle
		[handles](1) = backdatahandle

		Dim readtype As Integer
		Dim packet As Byte()
		Dim rtspstate As MainRTSPState

		Do
			' WaitAny returns the lowest signaled index, so the close event wins when both are
			' set.
			readtype = WaitHandle.WaitAny([handles])
			If readtype = 0 Then Exit Do

			backqueuehandle.WaitOne()
			packet = backpacketqueue.Dequeue()
			' The data event is reset only when the queue is empty, under the queue lock, so
			' AudioData cannot set it between the check and the reset.
			If backpacketqueue.Count = 0 Then
				backdatahandle.Reset()
			End If
			backqueuehandle.Set()

			rtspstate = mainstate
			If rtspstate Is Nothing Then Continue Do

			' The frame is written whole while the send lock is held, so it never splits an RTCP
			' report or keepalive command.
			rtspstate.sendsynchandle.WaitOne()
			Try
				rtspstate.rtspsockets(0).Send(packet)
			Catch ex As Exception
				backchannelerror = True
			End Try
			rtspstate.sendsynchandle.Set()
		Loop
	End Sub

	''' <summary>
	''' Every 12 seconds reports to the ping callback whether any mediatype-0 sample arrived since
	''' the last tick, then clears the flag.
	''' </summary>
	Private Sub pingcallback(state As Object)
		Dim pingitem As belnotec.PingItem
		If samplecounter = 0 Then
			pingitem = belnotec.MetaItem.FromPingData(1, 0, 2)
		Else
			pingitem = belnotec.MetaItem.FromPingData(1, 1, 2)
		End If

		Dim list As MetaItemList = New MetaItemList()
		list.Add(pingitem)
		metadatapingcallback?.Invoke(-1, rtspdeviceid, list)

		samplecounter = 0
	End Sub

	''' <summary>
	''' Every 4 seconds compares the average mediatype-0 samples per second with the watch level:
	''' 100 samples gives 25 per second, which meets a level of 20 and reports 1; below the level it
	''' reports 0.
	''' </summary>
	Private Sub qualitycallback(state As Object)
		Dim qualitydecision As Double = qualitycounter / QUALITYINTERVAL
		Dim qualityitem As belnotec.QualityItem
		If qualitydecision >= qualitywatchlevel Then
			qualityitem = belnotec.MetaItem.FromQualityData(1, qualitywatchlevel)
		Else
			qualityitem = belnotec.MetaItem.FromQualityData(0, qualitywatchlevel)
		End If

		Dim list As MetaItemList = New MetaItemList()
		list.Add(qualityitem)
		metadataqualitycallback?.Invoke(-1, rtspdeviceid, list)

		qualitycounter = 0
	End Sub

	''' <summary>
	''' Closes a response, ignoring failures.
	''' </summary>
	Private Sub safeclose(response As HttpWebResponse)
		Try
			response.Close()
		Catch ex As Exception
			'do nothing (timeout)
		End Try
	End Sub

	''' <summary>
	''' Asks the device for its video profile list; the reply arrives in pagedatahandler as "VIEW",
	''' with the generation id passed through as user data.
	''' </summary>
	Private Sub customwisenetactions(id As Long)
		Dim view1 As String = "/stw-cgi/media.cgi?msubmenu=videoprofile&action=view"
		simpleparser.GetURL(-2, view1, "VIEW", True, id, False)
	End Sub

	''' <summary>
	''' Removes the profile this class uses, on device channel customdeviceport - 1, if a profile
	''' number was learned; the reply is ignored.
	''' </summary>
	Private Sub customwisenetcleanup()
		If customprofilenumber <> 0 Then
			Dim remove1 As String = "/stw-cgi/media.cgi?msubmenu=videoprofile&action=remove&Channel=" + Converter.ToString(customdeviceport - 1) + "&Profile=" + Converter.ToString(customprofilenumber)
			simpleparser.GetURL(-2, remove1, "REMOVE", True, Nothing, False)
		End If
	End Sub

	Private Sub pageresulthandler(clientcontext As Short, command As String, result As Integer, userdata As Object)
	End Sub

	''' <summary>
	''' Routes page replies by the command name given with the request; REMOVE replies need no
	''' action.
	''' </summary>
	Private Sub pagedatahandler(clientcontext As Short, command As String, data() As Byte, datasize As Integer, userdata As Object)
		If datasize = 0 Then Return

		Dim datatext As String = Encoding.UTF8.GetString(data, 0, datasize)

		Select Case command
			Case "VIEW"
				pageviewcommandhandler(datatext, userdata)
			Case "CREATE", "UPDATE"
				pagecreateorupdatecommandhandler(command, datatext)
			Case "REMOVE"
		End Select
	End Sub

	''' <summary>
	''' Looks in the VIEW reply for the profile whose name encodes this device id and stream (C for
	''' stream 0, S otherwise) on the configured channel; creates it when missing, updates it when
	''' its settings differ, and stops the custom timer when it already matches.
	''' </summary>
	Private Sub pageviewcommandhandler(data As String, userdata As Object)
		Dim id As Long = CLng(userdata)

		' The channel on the device is customdeviceport - 1, so port 2 gives the prefix
		' "Channel.1.Profile.".
		Dim profileheader As String = "Channel." + Converter.ToString(customdeviceport - 1) + ".Profile."
		Dim nameheader As String = "Name=NORTEVIO" + Converter.ToString(rtspdeviceid) + If(rtspstreamindex = 0, "C", "S")
		Dim located As Integer = data.IndexOf(nameheader)
		Dim headerstring As String = ""
		Dim indexfound As Boolean
		Dim beginline As Integer
		' The name can occur on other channels too; each match is checked by taking the text from
		' the start of its line, e.g. "Channel.1.Profile.3.", and testing the channel prefix.
		Do While located > -1
			beginline = data.LastIndexOfAny(New [Char]() {ChrW(13), ChrW(10)}, located)
			beginline += 1
			headerstring = data.Substring(beginline, located - beginline)
			If headerstring.StartsWith(profileheader) Then
				indexfound = True
				Exit Do
			End If
			located = data.IndexOf(nameheader, located + 6)
		Loop

		Dim displaytypename As String = ""
		' Media type ids 1 to 5 map to encoding names; other ids leave the name empty, which never
		' matches a device value and always sends it empty.
		Select Case custommediatypeid
			Case 1
				displaytypename = "MJPEG"
			Case 2
				displaytypename = "MPEG4"
			Case 3
				displaytypename = "H264"
			Case 4
				displaytypename = "H265"
			Case 5
				displaytypename = "AV1"
		End Select

		' Only settings with a value above 0 are added to the create request; the device fills in
		' the rest.
		If Not indexfound Then
			Dim create As String = "/stw-cgi/media.cgi?msubmenu=videoprofile&action=add&Channel=" + Converter.ToString(customdeviceport - 1) + "&" + nameheader + "&EncodingType=" + displaytypename
			If customresolutionwidth > 0 Then
				create += "&Resolution=" + Converter.ToString(customresolutionwidth) + "x" + Converter.ToString(customresolutionheight)
			End If
			If customframerate > 0 Then
				create += "&FrameRate=" + Converter.ToString(customframerate)
			End If
			If customaudiomode > 0 Then
				create += "&AudioInputEnable=True"
			End If
			If customcompression > 0 Then
				create += "&CompressionLevel=" + Converter.ToString(customcompression)
			End If
			If custommaxbitrate > 0 Then
				create += "&Bitrate=" + Converter.ToString(custommaxbitrate)
			End If

			simpleparser.GetURL(-2, create, "CREATE", True, id, False)
		Else
			' headerstring ends with a dot, so keys read like "Channel.1.Profile.3.EncodingType".
			Dim existingencodetype As String = parseline(data, headerstring + "EncodingType")
			Dim existingresolution As String = parseline(data, headerstring + "Resolution")
			Dim existingframerate As String = parseline(data, headerstring + "FrameRate")
			Dim existingaudioinput As String = parseline(data, headerstring + "AudioInputEnable").ToLowerInvariant()
			Dim existingcompression As String = parseline(data, headerstring + "CompressionLevel")
			Dim existingbitrate As String = parseline(data, headerstring + "Bitrate")

			Dim updatesetup As Boolean

			If Not existingencodetype = displaytypename Then
				updatesetup = True
			End If
			If customresolutionwidth > 0 Then
				If Not Converter.ToString(customresolutionwidth) + "x" + Converter.ToString(customresolutionheight) = existingresolution.ToLowerInvariant() Then
					updatesetup = True
				End If
			End If
			If customframerate > 0 Then
				If Not Converter.ToString(customframerate) = existingframerate Then
					updatesetup = True
				End If
			End If
			If customcompression > 0 Then
				If Not Converter.ToString(customcompression) = existingcompression Then
					updatesetup = True
				End If
			End If
			If custommaxbitrate > 0 Then
				If Not Converter.ToString(custommaxbitrate) = existingbitrate Then
					updatesetup = True
				End If
			End If
			Dim audioupdate As Boolean
			' Audio is compared only when the device reports an AudioInputEnable value.
			If Not existingaudioinput = "" Then
				audioupdate = (customaudiomode = 0 AndAlso Not existingaudioinput = "false") OrElse (customaudiomode > 0 AndAlso Not existingaudioinput = "true")
			End If
			updatesetup = updatesetup OrElse audioupdate

			' The last dotted part of the header is the profile number, e.g. 3, and is kept for
			' cleanup even when nothing has to be updated.
			Dim headerparts As String() = headerstring.Split(New Char() {"."c}, StringSplitOptions.RemoveEmptyEntries)
			Dim parsedvalue As Integer
			If Integer.TryParse(headerparts(headerparts.Length - 1), parsedvalue) Then
				If parsedvalue > 0 Then
					customprofilenumber = parsedvalue
				End If
			End If

			If updatesetup Then
				If Integer.TryParse(headerparts(headerparts.Length - 1), parsedvalue) Then
					If parsedvalue > 0 Then
						Dim updatestring As String = "/stw-cgi/media.cgi?msubmenu=videoprofile&action=update&Channel=" + Converter.ToString(customdeviceport - 1) + "&Profile=" + Converter.ToString(parsedvalue) + "&EncodingType=" + displaytypename
						If customresolutionwidth > 0 Then
							updatestring += "&Resolution=" + Converter.ToString(customresolutionwidth) + "x" + Converter.ToString(customresolutionheight)
						End If
						If customframerate > 0 Then
							updatestring += "&FrameRate=" + Converter.ToString(customframerate)
						End If
						If customcompression > 0 Then
							updatestring += "&CompressionLevel=" + Converter.ToString(customcompression)
						End If
						If custommaxbitrate > 0 Then
							updatestring += "&Bitrate=" + Converter.ToString(custommaxbitrate)
						End If

						If audioupdate Then
							updatestring += "&AudioInputEnable=" + If(customaudiomode = 0, "False", "True")
						End If

						simpleparser.GetURL(-2, updatestring, "UPDATE", True, id, False)
						Return
					End If
				End If
			Else
				' Everything matches: the custom timer is stopped, but only if no reconnect has
				' started a newer generation since the VIEW request was sent.
				reconnecthandle.WaitOne()
				If id = customid Then
					timerhandle.WaitOne()
					customtimer?.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
					timerhandle.Set()
				End If

				reconnecthandle.Set()
			End If
		End If
	End Sub

	''' <summary>
	''' Learns the profile number from a CREATE reply, and on the first "OK" line waits 600 ms and
	''' reconnects with state 2 so the stream is set up again with the changed profile.
	''' </summary>
	Private Sub pagecreateorupdatecommandhandler(command As String, datatext As String)
		Dim datalines As String() = datatext.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)

		Dim profileindicator As Integer

		Dim okfound As Boolean

		For k As Integer = 0 To datalines.Length - 1
			If command = "CREATE" AndAlso datalines(k).StartsWith("Profile=") Then
				If Integer.TryParse(datalines(k).Substring(8).Trim(), profileindicator) Then
					If profileindicator > 0 Then
						customprofilenumber = profileindicator
					End If
				End If
			End If
			' Only the first OK triggers a reconnect; the 600 ms sleep blocks the calling reply
			' thread.
			If datalines(k).ToUpperInvariant() = "OK" Then
				If Not okfound Then
					okfound = True
					Thread.Sleep(600)
					reconnectcallback(2)
				End If
			End If
		Next
	End Sub

	''' <summary>
	''' Returns the text after "header=" up to the end of its line, or "" when the key is missing;
	''' the match is case-sensitive.
	''' </summary>
	Private Function parseline(data As String, header As String) As String
		Dim located As Integer = data.IndexOf(header + "=")
		If located = -1 Then Return ""
		Dim delimited As Integer = data.IndexOfAny(New Char() {ChrW(13), ChrW(10)}, located)
		If delimited = -1 Then
			delimited = data.Length
		End If
		located += header.Length + 1
		Return data.Substring(located, delimited - located)
	End Function

	''' <summary>
	''' Every 35 seconds repeats the profile check for the generation it was created for; ticks from
	''' older generations are ignored under reconnecthandle.
	''' </summary>
	Private Sub customtimercallback(state As Object)
		Dim id As Long = CLng(state)
		reconnecthandle.WaitOne()
		If id = customid Then
			Select Case rtspbrandid
				Case 6
					customwisenetactions(id)
			End Select
		End If

		reconnecthandle.Set()
	End Sub

	''' <summary>
	''' Reads profile, level-idx and tier from the fmtp, keeping the defaults 0, 5 and 0 when a
	''' value is missing, unparsable or negative. It always accepts the stream.
	''' </summary>
	Private Function verifyvideoav1payload(rtspstate As MainRTSPState) As Boolean
		Dim rawvalue As String = ""
		Dim parsedvalue As Integer
		Dim defaultprofile As Integer = 0
		Dim defaultlevelidx As Integer = 5
		Dim defaulttier As Integer = 0

		If parseparameter(rtspstate.videofmtp, "profile", rawvalue) Then
			If Integer.TryParse(rawvalue, parsedvalue) Then
				If parsedvalue >= 0 Then
					defaultprofile = parsedvalue
				End If
			End If
		End If
		If parseparameter(rtspstate.videofmtp, "level-idx", rawvalue) Then
			If Integer.TryParse(rawvalue, parsedvalue) Then
				If parsedvalue >= 0 Then
					defaultlevelidx = parsedvalue
				End If
			End If
		End If
		If parseparameter(rtspstate.videofmtp, "tier", rawvalue) Then
			If Integer.TryParse(rawvalue, parsedvalue) Then
				If parsedvalue >= 0 Then
					defaulttier = parsedvalue
				End If
			End If
		End If
		rtspstate.videoav1profile = defaultprofile
		rtspstate.videoav1levelidx = defaultlevelidx
		rtspstate.videoav1tier = defaulttier

		Return True
	End Function
End Class
