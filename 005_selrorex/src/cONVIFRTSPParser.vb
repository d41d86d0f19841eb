' Resolves a camera's RTSP stream address through its ONVIF media web service, then runs a
' cRTSPParser on that address and re-raises every sample it delivers as MediaSample. Attach starts
' the ping timer and attachcore. attachcore builds a Profile S MediaBinding or Profile T
' Media2Binding, arms the reconnect timers and starts an asynchronous GetStreamUri call. The
' completion handler checks the returned URI, and attachmediauri rebuilds it with the configured
' host and creates the parser. Reconnect timers tear everything down with detachcore and repeat
' attachcore, and a rising sessionid lets late answers to earlier requests be dropped. Separate
' ping and quality timers report through the supplied metadata callbacks whether video is arriving
' and at what rate.
Imports System.Threading
Imports belnotec.cCommon
Imports System.IO
Imports System.Net
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security.Tokens
Imports belnotec
Imports dalbemex
Imports pelbera

Public Class cONVIFRTSPParser
    Implements IAudioUpload

    ''' <summary>
    ''' Raised from the parser's sample handler for every sample, audio and video alike.
    ''' </summary>
    Public Event MediaSample(ByVal deviceid As Short, ByVal sample As cSample)

    Const HTTP As String = "http://"
    Const HTTPS As String = "https://"
    ''' <summary>
    ''' One-shot watchdog delay in ms. Each parser Reset pushes it back by this amount, so 60 s
    ''' without a Reset triggers a full reconnect.
    ''' </summary>
    Const STANDARDRECONNECTINTERVAL As Integer = 60000
    ''' <summary>
    ''' 21,600,000 ms (6 hours). attachcore adds ten times RandomNextInt(1, 1000000) ms on top; for
    ''' example, 500000 adds 5,000,000 ms, which spreads forced reconnects over time.
    ''' </summary>
    Const FORCEDRECONNECTINTERVALBASE As Integer = 6 * 60 * 60 * 1000
    ''' <summary>
    ''' 12000 ms between ping reports.
    ''' </summary>
    Const PINGINTERVAL As Integer = 3 * 4000
    ''' <summary>
    ''' Seconds per quality window. The timer fires every 4000 ms, and the window's sample count is
    ''' divided by this value to get samples per second.
    ''' </summary>
    Const QUALITYINTERVAL As Integer = 4

    Dim onvifbrand As Integer
    Dim onvifserverid As Short
    Dim onvifdeviceid As Short
    Dim onvifaddress As String
    Dim onvifrtspport As Integer
    Dim onvifprofiletoken As String
    Dim onvifusername As String
    Dim onvifpassword As String
    Dim onviftransport As RTPTransport
    Dim onvifstartrtpport As Integer
    Dim onvifuseaudio As Boolean
    Dim onvifhttpport As Integer
    Dim onvifhttpsport As Integer
    Dim onvifserviceaddress1 As String
    Dim onvifserviceaddress2 As String
    Dim onvifauthtype As Integer
    Dim onvifnoaspect As Integer
    ''' <summary>
    ''' mediaservice 0 selects the Profile S media service and service address 1; any other value
    ''' selects Profile T Media2 and address 2.
    ''' </summary>
    Dim onvifmediaservice As Integer, onvifbackchannel As Boolean
    Dim timer As cTimer

    Dim standardreconnecttimer, forcedreconnecttimer, pingtimer As Timer
    Dim onvifurl As String
    Dim onvifmedia1 As OnvifProfileS.MediaBinding
    Dim onvifmedia2 As OnvifProfileT.Media2Binding
    Dim rtspparser As cRTSPParser
    ''' <summary>
    ''' attachmediauri and reconnectcallback take this with TryEnter and give up instead of waiting
    ''' when it is held. Attach resets it, and Detach calls ReleaseWait on it.
    ''' </summary>
    Dim sharedmutex As cSharedMutex = New cSharedMutex
    ''' <summary>
    ''' Both events start signalled and serve as simple locks: WaitOne takes them and Set releases
    ''' them. timerhandle keeps rtspresethandler from rearming a reconnect timer while detachcore
    ''' disposes it.
    ''' </summary>
    Dim timerhandle As Threading.AutoResetEvent = New Threading.AutoResetEvent(True)
    Dim reconnecthandle As Threading.AutoResetEvent = New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Incremented for every GetStreamUri request and passed as its user state. Answers carrying a
    ''' smaller number are stale and ignored.
    ''' </summary>
    Dim sessionid As Long
    ''' <summary>
    ''' True until Attach and again after Detach, which makes Detach a no-op when nothing is
    ''' attached.
    ''' </summary>
    Dim detachedflag As Boolean

    Dim metadatapingcallback, metadataqualitycallback As MetaDataCallback
    ''' <summary>
    ''' False on the first attachcore, so the first web service request goes out without
    ''' preauthentication. It is True for every later reconnect.
    ''' </summary>
    Dim allowpreauthenticate As Boolean
    ''' <summary>
    ''' Set to 1 by any video sample and cleared by each ping tick, so it records whether video
    ''' arrived during the last ping interval.
    ''' </summary>
    Dim samplecounter As Integer
    Dim qualitytimer As Timer
    ''' <summary>
    ''' qualitycounter counts video samples in the current quality window. qualitywatchlevel is the
    ''' samples-per-second threshold set by WatchQuality.
    ''' </summary>
    Dim qualitycounter, qualitywatchlevel As Integer

    Sub New(ByVal brand As Integer, ByVal serverid As Short, ByVal deviceid As Short, ByVal address As String, ByVal rtspport As Integer, ByVal profiletoken As String, ByVal username As String, ByVal password As String, ByVal transport As RTPTransport, ByVal startrtpport As Integer, ByVal useaudio As Boolean, ByVal timer As cTimer, ByVal httpport As Integer, ByVal httpsport As Integer, ByVal dynamicaddress1 As String, ByVal dynamicaddress2 As String, ByVal authtype As Integer, ByVal noaspect As Integer, ByVal mediaservice As Integer, Optional ByVal backchannel As Boolean = False)
        onvifbrand = brand
        onvifserverid = serverid
        onvifdeviceid = deviceid
        onvifaddress = address
        onvifrtspport = rtspport
        onvifprofiletoken = profiletoken
        onvifusername = username
        onvifpassword = password
        onviftransport = transport
        onvifstartrtpport = startrtpport
        onvifuseaudio = useaudio
        onvifhttpport = httpport
        onvifhttpsport = httpsport
        onvifserviceaddress1 = dynamicaddress1
        onvifserviceaddress2 = dynamicaddress2
        onvifauthtype = authtype
        onvifnoaspect = noaspect
        onvifmediaservice = mediaservice
        onvifbackchannel = backchannel
        Me.timer = timer
        detachedflag = True
    End Sub

    ''' <summary>
    ''' Unhooks the parser's events before detaching it, so no samples or resets arrive afterward.
    ''' It then cancels any pending stream URI request under the current sessionid, ignoring
    ''' exceptions, and disposes both reconnect timers.
    ''' </summary>
    Private Sub detachcore()
        If Not rtspparser Is Nothing Then
            RemoveHandler rtspparser.MediaSample, AddressOf rtspparsermediasamplehandler
            RemoveHandler rtspparser.Reset, AddressOf rtspresethandler
            RemoveHandler rtspparser.Info, AddressOf rtspparserinfohandler
            rtspparser.Detach(False)
        End If
        If Not onvifmedia1 Is Nothing Then
            Try
                'asynchrone vraag annuleren
                onvifmedia1.CancelAsync(sessionid)
            Catch ex As Exception
            End Try
        End If
        If Not onvifmedia2 Is Nothing Then
            Try
                'asynchrone vraag annuleren
                onvifmedia2.CancelAsync(sessionid)
            Catch ex As Exception
            End Try
        End If
        ' Holding timerhandle keeps rtspresethandler from calling Change on a timer that is being
        ' disposed.
        timerhandle.WaitOne()
        If Not standardreconnecttimer Is Nothing Then
            standardreconnecttimer.Change(-1, -1)
            standardreconnecttimer.Dispose()
            standardreconnecttimer = Nothing
        End If
        If Not forcedreconnecttimer Is Nothing Then
            forcedreconnecttimer.Change(-1, -1)
            forcedreconnecttimer.Dispose()
            forcedreconnecttimer = Nothing
        End If
        timerhandle.Set()
    End Sub

    Private Sub attachcore()
        Dim httpsaddress As String = ""
        ' Only the address written into httpsaddress is used; the returned port is ignored.
        GetNetworkPort(onvifaddress, httpsaddress)

        'namespace OnvifProfileS of OnvifProfileT
        Dim profile As cOnvifClientProtocol
        If onvifmediaservice = 0 Then
            onvifmedia1 = New OnvifProfileS.MediaBinding
            AddHandler onvifmedia1.GetStreamUriCompleted, AddressOf onvifmediagetstreamuricallback
            profile = onvifmedia1
        Else
            onvifmedia2 = New OnvifProfileT.Media2Binding
            AddHandler onvifmedia2.GetStreamUriCompleted, AddressOf onvifmediagetstreamuri2callback
            profile = onvifmedia2
        End If
        Dim pathstring As String = If(onvifmediaservice = 0, onvifserviceaddress1, onvifserviceaddress2)
        If Not ishttpsused() Then
            If Not pathstring.StartsWith(":") Then
                profile.Url = HTTP & onvifaddress & pathstring
            Else
                profile.Url = HTTP & httpsaddress & pathstring
            End If
        Else
            If Not pathstring.StartsWith(":") Then
                profile.Url = HTTPS & httpsaddress & ":" & solrenor.cConvert.ToString(onvifhttpsport) & pathstring
            Else
                profile.Url = HTTPS & httpsaddress & pathstring
            End If
        End If

        ' The flag is read before it is set, so only the very first request skips
        ' preauthentication.
        profile.PreAuthenticate = allowpreauthenticate
        profile.Proxy = Nothing
        profile.Timeout = 10000
        allowpreauthenticate = True

        ' Authentication is added only when both username and password are non-empty.
        If onvifusername <> "" AndAlso onvifpassword <> "" Then
            authenticateprotocol(profile, onvifusername, onvifpassword, onvifauthtype)
        End If
        ' Backchannel sessions get no watchdog, only the forced reconnect.
        If onvifbackchannel = False Then
            standardreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, -1)
        End If
        Dim randomoffset As Integer = RandomNextInt(1, 1000000)
        forcedreconnecttimer = New Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVALBASE + (randomoffset * 10), -1)

        'asynchrone call starten
        sessionid += 1
        If onvifmediaservice = 0 Then
            Dim setup As OnvifProfileS.StreamSetup
            setup = New OnvifProfileS.StreamSetup()
            setup.Stream = OnvifProfileS.StreamType.RTPUnicast
            Dim transport As New OnvifProfileS.Transport()
            Dim tunnel As OnvifProfileS.Transport = Nothing
            ' Transport bit 1 asks for UDP; otherwise bit 4 asks for HTTP tunnelling; otherwise
            ' plain RTSP is used. Bit 1 wins when both bits are set.
            If (CInt(onviftransport) And 1) > 0 Then
                transport.Protocol = OnvifProfileS.TransportProtocol.UDP
            Else
                transport.Protocol = OnvifProfileS.TransportProtocol.RTSP
                If (CInt(onviftransport) And 4) > 0 Then transport.Protocol = OnvifProfileS.TransportProtocol.HTTP
            End If
            transport.Tunnel = tunnel
            setup.Transport = transport
            Try
                onvifmedia1.GetStreamUriAsync(setup, onvifprofiletoken, sessionid)
            Catch ex As Exception
                ' If the call throws, a cancelled completion is fed to the handler so it still
                ' unhooks and disposes the binding. A cancelled result starts no parser.
                Dim geseventarg As New OnvifProfileS.GetStreamUriCompletedEventArgs(Nothing, Nothing, True, sessionid)
                onvifmediagetstreamuricallback(onvifmedia1, geseventarg)
            End Try
        Else
            Dim streamsetup As String
            ' Same bit priority as the Profile S branch, expressed as Media2 stream setup strings.
            If (CInt(onviftransport) And 1) > 0 Then
                streamsetup = "RtspUnicast"
            ElseIf (CInt(onviftransport) And 4) > 0 Then
                streamsetup = "RtspOverHttp"
            Else
                streamsetup = "RTSP"
            End If
            Try
                onvifmedia2.GetStreamUriAsync(streamsetup, onvifprofiletoken, sessionid)
            Catch ex As Exception
                Dim geseventarg As New OnvifProfileT.GetStreamUriCompletedEventArgs(Nothing, Nothing, True, sessionid)
                onvifmediagetstreamuri2callback(onvifmedia2, geseventarg)
            End Try
        End If
    End Sub

    Private Sub onvifmediagetstreamuricallback(ByVal sender As Object, ByVal e As OnvifProfileS.GetStreamUriCompletedEventArgs)
        Dim media As OnvifProfileS.MediaBinding
        Dim httpsused As Boolean

        media = CType(sender, OnvifProfileS.MediaBinding)
        RemoveHandler media.GetStreamUriCompleted, AddressOf onvifmediagetstreamuricallback
        media.Dispose()
        If e.Cancelled = True Or Not e.Error Is Nothing Then Return
        Try
            If e.Result Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
        If e.Result.Uri IsNot Nothing Then
            If e.Result.Uri = "" Then Exit Sub
            If e.Result.Uri.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) Then
            ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP Then
                If e.Result.Uri.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) Then
                ElseIf e.Result.Uri.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) Then
                    httpsused = True
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If
            onvifurl = e.Result.Uri
            If httpsused Then onvifurl = onvifurl.Remove(4, 1)
            ' The request's session number is passed on so attachmediauri can tell whether a newer
            ' request has replaced this one.
            attachmediauri(CLng(e.UserState))
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Applies the same checks as the Profile S handler, but Media2 returns the URI as a plain
    ''' string.
    ''' </summary>
    Private Sub onvifmediagetstreamuri2callback(ByVal sender As Object, ByVal e As OnvifProfileT.GetStreamUriCompletedEventArgs)
        Dim media As OnvifProfileT.Media2Binding
        Dim httpsused As Boolean

        media = CType(sender, OnvifProfileT.Media2Binding)
        RemoveHandler media.GetStreamUriCompleted, AddressOf onvifmediagetstreamuri2callback
        media.Dispose()
        If e.Cancelled = True Or Not e.Error Is Nothing Then Return
        Try
            If e.Result Is Nothing Then Exit Sub
        Catch ex As Exception
            Exit Sub
        End Try
        If e.Result = "" Then Exit Sub
        If e.Result.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) Then
        ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP Then
            If e.Result.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) Then
            ElseIf e.Result.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) Then
                httpsused = True
            Else
                Exit Sub
            End If
        Else
            Exit Sub
        End If
        onvifurl = e.Result
        If httpsused Then onvifurl = onvifurl.Remove(4, 1)
        attachmediauri(CLng(e.UserState))
    End Sub

    Private Sub attachmediauri(ByVal session As Long)
        Dim address As String
        Dim port As Integer
        Dim streamuri As System.Uri
        Try
            streamuri = New System.Uri(onvifurl)
        Catch ex As Exception
            Exit Sub
        End Try
        If streamuri.Scheme = "" Or System.Uri.SchemeDelimiter = "" Then Exit Sub
        address = ""
        port = GetNetworkPort(onvifaddress, address)
        If (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP Then
            onvifurl = streamuri.Scheme & System.Uri.SchemeDelimiter & onvifaddress & If(streamuri.PathAndQuery = "", "/", streamuri.PathAndQuery)
        Else
            onvifurl = streamuri.Scheme & System.Uri.SchemeDelimiter & address & If(streamuri.Port > 0, ":" & solrenor.cConvert.ToString(streamuri.Port), "") & If(streamuri.PathAndQuery = "", "/", streamuri.PathAndQuery)
        End If

        If sharedmutex.TryEnter = False Then Return
        ' A newer attachcore has raised sessionid since this request was sent, so this result is
        ' discarded.
        If session < sessionid Then
            sharedmutex.Leave()
            Exit Sub
        End If

        ' The parser receives the ping callback and this class's handlers before Attach is called
        ' on it.
        rtspparser = New cRTSPParser(onvifbrand, onvifserverid, onvifdeviceid, onvifurl, onvifrtspport, onvifusername, onvifpassword, onviftransport, onvifstartrtpport, onvifuseaudio, timer, True, onvifhttpport, onvifhttpsport, "SET_PARAMETER", "", False, False, onvifnoaspect, 0, onvifbackchannel)
        rtspparser.ProvidePingMetaData(metadatapingcallback)
        AddHandler rtspparser.MediaSample, AddressOf rtspparsermediasamplehandler
        AddHandler rtspparser.Reset, AddressOf rtspresethandler
        AddHandler rtspparser.Info, AddressOf rtspparserinfohandler
        rtspparser.Attach()
        sharedmutex.Leave()
    End Sub

    Private Sub rtspparserinfohandler(ByVal data As String)
    End Sub

    Private Function ishttpsused() As Boolean
        Return (onvifhttpsport > 0)
    End Function

    ''' <summary>
    ''' Only mediatype 0 samples count toward ping and quality. The cap keeps qualitycounter from
    ''' overflowing Integer.
    ''' </summary>
    Private Sub rtspparsermediasamplehandler(ByVal deviceid As Short, ByVal sample As cSample)
        If sample.mediatype = 0 Then
            samplecounter = 1
            If qualitycounter < 2147482647 Then qualitycounter += 1
        End If
        RaiseEvent MediaSample(deviceid, sample)
    End Sub

    ''' <summary>
    ''' Each parser Reset pushes the one-shot watchdog back to a full 60 s.
    ''' </summary>
    Private Sub rtspresethandler()
        timerhandle.WaitOne()
        If Not standardreconnecttimer Is Nothing Then
            standardreconnecttimer.Change(STANDARDRECONNECTINTERVAL, -1)
        End If
        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Both one-shot reconnect timers use this callback. If sharedmutex is held, the tick is
    ''' skipped. Otherwise the whole session is torn down and rebuilt, and attachcore creates fresh
    ''' timers.
    ''' </summary>
    Private Sub reconnectcallback(ByVal state As Object)
        If sharedmutex.TryEnter = False Then Exit Sub
        reconnecthandle.WaitOne()
        detachcore()
        attachcore()
        reconnecthandle.Set()
        sharedmutex.Leave()
    End Sub

    ''' <summary>
    ''' Type 1 sends the password in plain text in a WS-Security UsernameToken, and type 2 sends it
    ''' hashed. Any other type adds no credentials at all. The policy holds an addressing assertion
    ''' followed by the security assertion, and a NetworkCredential is set as well.
    ''' </summary>
    Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)
        Dim usernametoken As UsernameToken
        Select Case type
            Case 1
                usernametoken = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2
                usernametoken = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                Exit Sub
        End Select
        Dim assertion As New cSecurityAssertion(usernametoken)
        Dim policy As New Policy(New PolicyAssertion() {})
        policy.Assertions.Add(New cAddressingAssertion)
        protocol.Credentials = New System.Net.NetworkCredential(username, password)
        policy.Assertions.Add(assertion)
        protocol.SetPolicy(policy)
    End Sub

    ''' <summary>
    ''' Resets sharedmutex, then starts the 12 s ping timer and the first stream URI request.
    ''' </summary>
    Public Sub Attach() Implements IAudioUpload.Attach
        sharedmutex.Reset()
        detachedflag = False
        pingtimer = New Timer(AddressOf pingcallback, Nothing, PINGINTERVAL, PINGINTERVAL)
        attachcore()
    End Sub

    ''' <summary>
    ''' Repeated calls do nothing until the next Attach. The ping and quality timers stop first,
    ''' then ReleaseWait is called before detachcore tears down the parser, the pending request and
    ''' the reconnect timers.
    ''' </summary>
    Public Sub Detach() Implements IAudioUpload.Detach
        If detachedflag = True Then Exit Sub
        If Not pingtimer Is Nothing Then
            pingtimer.Change(-1, -1)
            pingtimer.Dispose()
            pingtimer = Nothing
        End If
        If Not qualitytimer Is Nothing Then
            qualitytimer.Change(-1, -1)
            qualitytimer.Dispose()
            qualitytimer = Nothing
        End If
        sharedmutex.ReleaseWait()
        detachcore()
        detachedflag = True
    End Sub

    Public Sub ProvidePingMetaData(ByVal datacallback As MetaDataCallback)
        metadatapingcallback = datacallback
    End Sub

    Public Sub ProvideQualityMetaData(ByVal datacallback As MetaDataCallback)
        metadataqualitycallback = datacallback
    End Sub

    ''' <summary>
    ''' Forwards backchannel audio to the current parser. Audio is dropped while no parser exists.
    ''' </summary>
    Public Sub AudioData(ByVal data() As Byte, ByVal datasize As Integer) Implements IAudioUpload.AudioData
        If Not rtspparser Is Nothing Then rtspparser.AudioData(data, datasize)
    End Sub

    Public Sub AudioClose() Implements IAudioUpload.AudioClose
        Detach()
    End Sub

    ''' <summary>
    ''' Reports 1 if any video sample arrived since the last tick and 0 otherwise. The flag is
    ''' cleared even when no callback is set.
    ''' </summary>
    Private Sub pingcallback(ByVal state As Object)
        Dim mitem As PingItem
        If samplecounter = 0 Then
            mitem = MetaItem.FromPingData(1, 0, 2)
        Else
            mitem = MetaItem.FromPingData(1, 1, 2)
        End If
        Dim mlist As MetaItemList = New MetaItemList
        mlist.Add(mitem)
        If Not metadatapingcallback Is Nothing Then metadatapingcallback(-1, onvifdeviceid, mlist, Nothing)
        samplecounter = 0
    End Sub

    ''' <summary>
    ''' Any positive level starts the 4 s timer if it is not already running; zero or less stops it.
    ''' The level is stored either way.
    ''' </summary>
    Public Sub WatchQuality(ByVal level As Integer)
        qualitywatchlevel = level
        If level > 0 Then
            If qualitytimer Is Nothing Then qualitytimer = New Timer(AddressOf qualitycallback, Nothing, 1000 * QUALITYINTERVAL, 1000 * QUALITYINTERVAL)
        Else
            If Not qualitytimer Is Nothing Then
                qualitytimer.Change(-1, -1)
                qualitytimer.Dispose()
                qualitytimer = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Turns the window's count into samples per second and compares it with the watch level. For
    ''' example, 100 video samples in 4 s gives 25, which meets a level of 20 and reports 1, while
    ''' 60 samples gives 15 and reports 0. The counter is then cleared for the next window.
    ''' </summary>
    Private Sub qualitycallback(ByVal state As Object)
        Dim fraction As Double = qualitycounter / QUALITYINTERVAL
        Dim mitem As QualityItem
        If fraction >= qualitywatchlevel Then
            mitem = MetaItem.FromQualityData(1, qualitywatchlevel)
        Else
            mitem = MetaItem.FromQualityData(0, qualitywatchlevel)
        End If
        Dim mlist As MetaItemList = New MetaItemList
        mlist.Add(mitem)
        If Not metadataqualitycallback Is Nothing Then metadataqualitycallback(-1, onvifdeviceid, mlist, Nothing)
        qualitycounter = 0
    End Sub

End Class
