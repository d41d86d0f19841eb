#Region "Imports"

Imports belnotec
Imports solrenor
Imports pelbera
Imports priraren
Imports OnvifMedia
Imports OnvifMedia2
Imports dalbemex
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports System.Net
Imports Microsoft.Web.Services3.Security.Tokens

#End Region

''' <summary>
''' Gets the live stream URI from the camera's ONVIF media service (version 1 or 2), then runs a
''' BaseRTSPParser on it. It reconnects on a one-shot 60 s timer that stays armed while the parser
''' keeps raising Reset. It also reconnects every 6 hours, and it reports ping and quality metadata.
''' </summary>
Public Class ONVIFRTSPParser
    Implements IAudioUpload

#Region "Private Definitions"

    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"
    Private Const STANDARDRECONNECTINTERVAL As Integer = 60000       'default reconnect interval is 60 seconds
    Private Const FORCEDRECONNECTINTERVALBASE As Integer = 21600000  'default forced reconnect interval is 6 hours
    Private Const PINGINTERVAL As Integer = 12000                    'default ping interval is 12 seconds
    ''' <summary>
    ''' This value is both the quality timer period in seconds and the divisor that turns the sample
    ''' count into a per-second rate, so the two always stay equal.
    ''' </summary>
    Private Const QUALITYINTERVAL As Integer = 4                     'default quality interval is 4 seconds

#End Region

#Region "Private Member Data"

    Private onvifbrandid As Integer                                  'the brand ID
    Private onvifserverid As Int16                                   'the server ID
    Private onvifdeviceid As Int16                                   'the device ID
    Private onvifstreamindex As Integer                              'the stream index
    Private onvifaddress As String                                   'rtsp address
    Private onvifrtspport As Integer                                 'rtsp port
    Private onvifprofiletoken As String                              'ONVIF profile token
    Private onvifusername As String                                  'user name
    Private onvifpassword As String                                  'password
    Private onviftransport As RTPTransport                           'requested transport
    Private onvifstartrtpport As Integer                             'start UDP rtp port for auto-negotiate
    Private onvifuseaudio As Boolean                                 'use audio if supported
    Private onvifhttpport As Integer                                 'ONVIF Media HTTP port
    Private onvifhttpsport As Integer                                'ONVIF Media HTTPS port
    Private onvifserviceaddress1 As String                           'ONVIF media version 1.0 service address
    Private onvifserviceaddress2 As String                           'ONVIF media version 2.0 service address
    Private onvifauthtype As Integer                                 'ONVIF media authentication type
    Private onvifmediaservice As Integer                             'ONVIF media service: 0=Media, 2=Media2
    Private onviffilter As Integer                                   'analytics filter setting
    Private onvifcertificatecallback As DeviceCertificateCallback    'call back for device certificate usage
    Private onvifbackchannel As Boolean                              'backchannel stream (audio transmit)
    Private globaltimer As MainTimer                                 'the global timer
    Private standardreconnecttimer As Threading.Timer                'standard reconnect timer
    Private forcedreconnecttimer As Threading.Timer                  'forced reconnect timer
    Private pingtimer As Threading.Timer                             'the ping timer
    Private onvifurl As String                                       'the ONVIF media URL
    Private onvifmedia1 As OnvifMedia.MediaBinding                   'the ONVIF media service v1.0 object
    Private onvifmedia2 As OnvifMedia2.Media2Binding                 'the ONVIF media service v2.0 object
    Private rtspparser As BaseRTSPParser                             'the RTSP parser
    Private sharedmutex As CommonSharedMutex = New CommonSharedMutex 'the shared mutex
    ''' <summary>
    ''' Both events start signalled, so the first WaitOne passes; they are used as locks and each
    ''' WaitOne must be matched by a Set.
    ''' </summary>
    Private timerhandle As Threading.AutoResetEvent = New Threading.AutoResetEvent(True) 'the timer handle
    Private reconnecthandle As Threading.AutoResetEvent = New Threading.AutoResetEvent(True) 'the reconnect handle
    Private sessionid As Int64                                       'the session id
    Private detachedflag As Boolean                                  'flags if we are detached
    Private metadatapingcallback As MetaDataCallback                 'ping metadata callback
    Private metadataqualitycallback As MetaDataCallback              'quality metadata callback
    Private allowpreauthenticate As Boolean                          'allows preauthentication but disabled for the initial connect
    Private samplecounter As Integer                                 'counter to determine any audio/video samples after ping
    Private qualitytimer As Threading.Timer                          'the quality timer
    Private qualitycounter As Integer                                'quality counter for samples
    Private qualitywatchlevel As Integer                             'quality watch level

#End Region

#Region "Public Events"

    Public Event SampleReceived(deviceid As Int16, streamindex As Integer, sample As MediaSample)
    Public Event TextReceived(deviceid As Int16, text As String)

#End Region

#Region "Public Methods"

    Public Sub New(brandid As Integer, serverid As Int16, deviceid As Int16, streamindex As Integer, _
                   address As String, rtspport As Integer, profiletoken As String, username As String, _
                   password As String, transport As RTPTransport, startrtpport As Integer, useaudio As Boolean, _
                   timer As MainTimer, httpport As Integer, httpsport As Integer, dynamicaddress1 As String, _
                   dynamicaddress2 As String, authtype As Integer, mediaservice As Integer, filter As Integer, _
                   callback As DeviceCertificateCallback, backchannel As Boolean)
        onvifbrandid = brandid
        onvifserverid = serverid
        onvifdeviceid = deviceid
        onvifstreamindex = streamindex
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
        onvifmediaservice = mediaservice
        onviffilter = filter
        onvifcertificatecallback = callback
        onvifbackchannel = backchannel
        globaltimer = timer
        ' Starting detached makes Detach a no-op until Attach has run.
        detachedflag = True
    End Sub

    Public Sub AudioClose() Implements IAudioUpload.AudioClose
        Detach()
    End Sub

    Public Sub AudioData(ByVal data() As Byte, ByVal datasize As Integer) Implements IAudioUpload.AudioData
        rtspparser?.AudioData(data, datasize)
    End Sub

    Public Sub Attach()
        sharedmutex.Reset()
        detachedflag = False
        ' The first ping fires 12 s after Attach, so the first report covers the connection
        ' attempt itself.
        pingtimer = New System.Threading.Timer(AddressOf pingcallback, Nothing, PINGINTERVAL, PINGINTERVAL) 'enable ping timer BEFORE attach
        attachcore()
    End Sub

    Public Sub Detach()
        'detach from RTSP server
        If Not detachedflag Then
            ' The ping and quality timers are stopped first so they cannot report while the parser
            ' is being torn down.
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
            sharedmutex.ReleaseWait()
            detachcore()
            detachedflag = True
        End If
    End Sub

    Public Sub ProvidePingMetaData(datacallback As MetaDataCallback)
        metadatapingcallback = datacallback
    End Sub

    Public Sub ProvideQualityMetaData(datacallback As MetaDataCallback)
        metadataqualitycallback = datacallback
    End Sub

    Public Sub WatchQuality(level As Integer)
        'watch quality of samples received
        qualitywatchlevel = level
        If level > 0 Then
            If qualitytimer Is Nothing Then
                ' This gives a 4 s period (QUALITYINTERVAL 4 × 1000 ms); a second call while the
                ' timer exists only changes the watch level.
                qualitytimer = New System.Threading.Timer(AddressOf qualitycallback, Nothing, QUALITYINTERVAL * 1000, QUALITYINTERVAL * 1000)
            End If
        Else
            If qualitytimer IsNot Nothing Then
                qualitytimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                qualitytimer.Dispose()
                qualitytimer = Nothing
            End If
        End If
    End Sub

#End Region

#Region "Private Methods"

    Private Sub detachcore()
        'handles detach logic
        If rtspparser IsNot Nothing Then
            ' Handlers are removed before Detach so events from the old parser never reach
            ' subscribers after a reconnect.
            RemoveHandler rtspparser.SampleReceived, AddressOf rtspsamplereceivedhandler
            RemoveHandler rtspparser.TextReceived, AddressOf rtsptextreceivedhandler
            RemoveHandler rtspparser.Reset, AddressOf rtspresethandler
            rtspparser.Detach(False)
        End If
        ' The binding may already be disposed by its completion handler, so any cancel failure is
        ' ignored.
        Try
            onvifmedia1?.CancelAsync(sessionid)
        Catch ex As Exception
        End Try
        Try
            onvifmedia2?.CancelAsync(sessionid)
        Catch ex As Exception
        End Try
        ' This is held while the timers are disposed so rtspresethandler cannot re-arm a timer
        ' being disposed.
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
        timerhandle.Set()
    End Sub

    Private Sub attachcore()
        'handles attach logic
        Dim obj As OnvifClientProtocol
        Dim port As String = ""
        ' GetNetworkPort fills port from onvifaddress; that value is what precedes a service
        ' address starting with ":".
        CommonShared.GetNetworkPort(onvifaddress, port)
        If onvifmediaservice = 0 Then
            onvifmedia1 = New OnvifMedia.MediaBinding(onvifdeviceid, onvifcertificatecallback)
            AddHandler onvifmedia1.GetStreamUriCompleted, AddressOf onvifmediagetstreamuricallback
            obj = onvifmedia1
        Else
            onvifmedia2 = New OnvifMedia2.Media2Binding(onvifdeviceid, onvifcertificatecallback)
            AddHandler onvifmedia2.GetStreamUriCompleted, AddressOf onvifmediagetstreamuri2callback
            obj = onvifmedia2
        End If
        Dim serviceaddress As String = If(onvifmediaservice = 0, onvifserviceaddress1, onvifserviceaddress2)
        If Not ishttpsused() Then
            ' A service address without a leading ":" is a path appended to the full configured
            ' address. One with a leading ":" carries its own port and follows the value from
            ' GetNetworkPort.
            If Not serviceaddress.StartsWith(":") Then
                obj.Url = HTTP & onvifaddress & serviceaddress 'NOTE: this is not technically correct as the service dynamic address sometimes contains a port number - the account config data does not storethe device ONVIF port along the IP address!
            Else
                obj.Url = HTTP & port & serviceaddress
            End If
        Else
            If Not serviceaddress.StartsWith(":") Then
                obj.Url = HTTPS & port & ":" & Converter.ToString(onvifhttpsport) & serviceaddress
            Else
                obj.Url = HTTPS & port & serviceaddress
            End If
        End If
        ' PreAuthenticate takes the value left by the previous attach: False on the first connect,
        ' True on every later one.
        obj.PreAuthenticate = allowpreauthenticate
        DirectCast(obj, HttpWebClientProtocol).Proxy = Nothing
        ' 10 s request timeout in milliseconds.
        obj.Timeout = 10000
        allowpreauthenticate = True
        ' Credentials are attached only when both user name and password are non-empty.
        If onvifusername <> "" AndAlso onvifpassword <> "" Then
            authenticateprotocol(obj, onvifusername, onvifpassword, onvifauthtype)
        End If
        If Not onvifbackchannel Then
            'the standard reconnect timer is only setup for non-backchannel streams - see the 'attach' in the axis audio device for additional information
            standardreconnecttimer = New System.Threading.Timer(AddressOf reconnectcallback, Nothing, STANDARDRECONNECTINTERVAL, Threading.Timeout.Infinite) 'try to reconnect after a configured sec
        End If
        ' The random offset is in units of 10 ms, e.g. RandomGetInt2 returning 500 gives
        ' 21,600,000 + 10,000 ms, so streams started together do not all reconnect at once.
        Dim jitter As Integer = 2 * CommonShared.RandomGetInt2()
        forcedreconnecttimer = New System.Threading.Timer(AddressOf reconnectcallback, Nothing, FORCEDRECONNECTINTERVALBASE + jitter * 10, Threading.Timeout.Infinite) 'force reconnect as the IP camera firmware leaks memory over time
        ' Each attach gets a new session id, passed as the async user state, so attachmediauri can
        ' discard completions from earlier attempts.
        sessionid += 1
        If onvifmediaservice = 0 Then
            'ONVIF media service v1.0
            Dim ss As OnvifMedia.StreamSetup = New OnvifMedia.StreamSetup() With {.Stream = OnvifMedia.StreamType.RTPUnicast}
            Dim transport As OnvifMedia.Transport = New OnvifMedia.Transport()
            ' The UDP bit wins over the HTTP bit; with neither, RTSP is requested.
            If (onviftransport And RTPTransport.RTPOVERUDP) > 0 Then
                transport.Protocol = OnvifMedia.TransportProtocol.UDP
            Else
                transport.Protocol = OnvifMedia.TransportProtocol.RTSP
                If (onviftransport And RTPTransport.RTSPOVERHTTP) > 0 Then transport.Protocol = OnvifMedia.TransportProtocol.HTTP
            End If
            ss.Transport = transport
            ' A synchronous failure is routed through the completion handler as a cancelled
            ' result. The handler is then removed and the binding disposed, and only the reconnect
            ' timers retry.
            Try
                onvifmedia1.GetStreamUriAsync(ss, onvifprofiletoken, sessionid)
            Catch ex As Exception
                'shortcircuit connection if there was an exception
                Dim e As OnvifMedia.GetStreamUriCompletedEventArgs = New OnvifMedia.GetStreamUriCompletedEventArgs(Nothing, Nothing, True, sessionid)
                onvifmediagetstreamuricallback(onvifmedia1, e)
            End Try
        Else
            'ONVIF media service v2.0
            Dim protocol As String
            ' Media2 takes protocol names as strings; the UDP bit again takes precedence over
            ' HTTP.
            If (onviftransport And RTPTransport.RTPOVERUDP) > 0 Then
                protocol = "RtspUnicast"
            ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) > 0 Then
                protocol = "RtspOverHttp"
            Else
                protocol = "RTSP"
            End If
            Try
                onvifmedia2.GetStreamUriAsync(protocol, onvifprofiletoken, sessionid)
            Catch
                'shortcircuit connection if there was an exception
                Dim e As OnvifMedia2.GetStreamUriCompletedEventArgs = New OnvifMedia2.GetStreamUriCompletedEventArgs(Nothing, Nothing, True, sessionid)
                onvifmediagetstreamuri2callback(onvifmedia2, e)
            End Try
        End If
    End Sub

    Private Sub onvifmediagetstreamuricallback(sender As Object, e As OnvifMedia.GetStreamUriCompletedEventArgs)
        'handles onvif media service callbacks for v1.0
        Dim onvifmedia As OnvifMedia.MediaBinding = DirectCast(sender, OnvifMedia.MediaBinding)
        ' The binding is used for one request only, so it is unhooked and disposed on every
        ' completion, successful or not.
        RemoveHandler onvifmedia.GetStreamUriCompleted, AddressOf onvifmediagetstreamuricallback
        onvifmedia.Dispose()
        ' On error or cancellation no parser is created; only the reconnect timers retry.
        If Not e.Cancelled AndAlso e.Error Is Nothing Then
            Dim mediauri As OnvifMedia.MediaUri
            ' Any exception from reading Result abandons this attempt.
            Try
                mediauri = e.Result
            Catch ex As Exception
                Return
            End Try
            If mediauri IsNot Nothing AndAlso mediauri.Uri <> "" Then
                'remove the https from the url, if any, as our RTSP subsystem handles http and https via the transport selection
                Dim removehttps As Boolean = False
                If mediauri.Uri.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) Then
                    'fine
                ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP AndAlso mediauri.Uri.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) Then
                    'fine
                ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP AndAlso mediauri.Uri.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) Then
                    removehttps = True
                Else
                    'ignore the received Uri
                    Return
                End If
                onvifurl = mediauri.Uri
                If removehttps Then onvifurl = onvifurl.Remove(4, 1)
                attachmediauri(e.UserState)
            End If
        End If
    End Sub

    Private Sub onvifmediagetstreamuri2callback(sender As Object, e As OnvifMedia2.GetStreamUriCompletedEventArgs)
        'handles onvif media service callbacks for v2.0
        Dim onvifmedia As OnvifMedia2.Media2Binding = DirectCast(sender, OnvifMedia2.Media2Binding)
        ' Same rules as the version 1 handler: unhook and dispose on every completion, accept the
        ' same schemes, strip the "s" of https.
        RemoveHandler onvifmedia.GetStreamUriCompleted, AddressOf onvifmediagetstreamuri2callback
        onvifmedia.Dispose()
        If Not e.Cancelled AndAlso e.Error Is Nothing Then
            Dim uri As String
            Try
                uri = e.Result
            Catch ex As Exception
                Return
            End Try
            If uri <> "" Then
                'remove the https from the url, if any, as our RTSP subsystem handles http and https via the transport selection
                Dim removehttps As Boolean = False
                If uri.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) Then
                    'fine
                ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP AndAlso uri.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) Then
                    'fine
                ElseIf (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP AndAlso uri.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) Then
                    removehttps = True
                Else
                    'ignore the received Uri
                    Return
                End If
                onvifurl = uri
                If removehttps Then onvifurl = onvifurl.Remove(4, 1)
                attachmediauri(e.UserState)
            End If
        End If
    End Sub

    Private Sub attachmediauri(id As Int64)
        'handles attach logic based on video media uri
        Dim uritest As Uri
        Try
            ' A URI that does not parse is dropped without retry until a reconnect timer fires.
            uritest = New Uri(onvifurl)
        Catch
            Return
        End Try
        If uritest.Scheme <> "" AndAlso Uri.SchemeDelimiter <> "" Then
            Dim port As String = ""
            CommonShared.GetNetworkPort(onvifaddress, port)
            ' With HTTP tunnelling the camera's host and port are replaced by the configured
            ' address, which keeps the path and query.
            If (onviftransport And RTPTransport.RTSPOVERHTTP) = RTPTransport.RTSPOVERHTTP Then
                onvifurl = uritest.Scheme & Uri.SchemeDelimiter & onvifaddress & If(uritest.PathAndQuery = "", "/", uritest.PathAndQuery)
            Else
                onvifurl = uritest.Scheme & Uri.SchemeDelimiter & port & If(uritest.Port > 0, ":" & Converter.ToString(uritest.Port), "") & If(uritest.PathAndQuery = "", "/", uritest.PathAndQuery)
            End If
            ' If the shared mutex is not obtained, this completion is dropped and no parser is
            ' created.
            If sharedmutex.TryEnter() Then
                ' A completion from an earlier attach is ignored so only the newest session
                ' creates a parser.
                If id < sessionid Then
                    sharedmutex.Leave()
                    Return
                End If
                rtspparser = New BaseRTSPParser(onvifbrandid, onvifserverid, onvifdeviceid, onvifstreamindex, onvifaddress, onvifurl, onvifrtspport, onvifusername, _
                                                onvifpassword, onviftransport, onvifstartrtpport, onvifuseaudio, globaltimer, True, _
                                                onvifhttpport, onvifhttpsport, "SET_PARAMETER", False, onviffilter, onvifcertificatecallback, onvifbackchannel)
                rtspparser.ProvidePingMetaData(metadatapingcallback)
                ' Handlers are attached before Attach so no early samples or text are missed.
                AddHandler rtspparser.SampleReceived, AddressOf rtspsamplereceivedhandler
                AddHandler rtspparser.TextReceived, AddressOf rtsptextreceivedhandler
                AddHandler rtspparser.Reset, AddressOf rtspresethandler
                rtspparser.Attach()
                sharedmutex.Leave()
            End If
        End If
    End Sub

    Private Function ishttpsused() As Boolean
        'returns true if https is used (via a defined port)
        Return onvifhttpsport > 0
    End Function

    Private Sub rtspsamplereceivedhandler(deviceid As Int16, streamindex As Integer, sample As MediaSample)
        'handles rtsp samplereceived events
        If sample.mediatype = SAMPLEMEDIATYPE.VIDEO Then
            ' Only video samples count, both for ping activity and for quality.
            samplecounter = 1
            ' The cap keeps the count from overflowing if the quality timer is not running.
            If qualitycounter < Integer.MaxValue - 1000 Then qualitycounter += 1
        End If
        RaiseEvent SampleReceived(deviceid, streamindex, sample)
    End Sub

    Private Sub rtsptextreceivedhandler(deviceid As Int16, text As String)
        'handles rtsp textreceived events
        RaiseEvent TextReceived(deviceid, text)
    End Sub

    Private Sub rtspresethandler()
        'handles rtsp reset event
        timerhandle.WaitOne()
        ' Each Reset pushes the one-shot reconnect back another 60 s, so a reconnect happens only
        ' after 60 s without a Reset.
        standardreconnecttimer?.Change(STANDARDRECONNECTINTERVAL, Threading.Timeout.Infinite)
        timerhandle.Set()
    End Sub

    Private Sub reconnectcallback(state As Object)
        'reconnect callback
        If sharedmutex.TryEnter Then
            ' Both reconnect timers share this callback; a tick that cannot take the shared mutex
            ' is skipped. Detachcore disposes the timers and attachcore creates new ones.
            reconnecthandle.WaitOne()
            detachcore()
            attachcore()
            reconnecthandle.Set()
            sharedmutex.Leave()
        End If
    End Sub

    Private Sub authenticateprotocol(protocol As Microsoft.Web.Services3.WebServicesClientProtocol, username As String, password As String, type As Integer)
        'handles onvif-based user authentication assertion
        Dim token As UsernameToken
        ' Type 1 sends the password in plain text, type 2 sends it hashed.
        Select Case type
            Case 1
                'clear
                token = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2
                'digest
                token = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                ' Any other type sets neither the WS-Security token nor the HTTP credentials.
                Return
        End Select
        Dim policy As Policy = New Policy()
        Dim assertion As SecurityAssertion = New SecurityAssertion(token)
        policy.Assertions.Add(New AddressingAssertion()) 'the onvif media doesn't require addressing assertions - but we add so in case
        policy.Assertions.Add(assertion)
        ' HTTP credentials are set along with the WS-Security token so either form of
        ' authentication can succeed.
        protocol.Credentials = New NetworkCredential(username, password)
        protocol.SetPolicy(policy)
    End Sub

    Private Sub pingcallback(state As Object)
        'ping callback indicates the stream is active
        Dim item1 As PingItem
        ' Reports whether any video sample arrived since the previous ping.
        If samplecounter = 0 Then
            item1 = MetaItem.FromPingData(1, 0, 2)
        Else
            item1 = MetaItem.FromPingData(1, 1, 2)
        End If
        Dim itemlist As MetaItemList = New MetaItemList
        itemlist.Add(item1)
        Dim dummy As MetaItemList = itemlist 'compiler crash workaround
        metadatapingcallback?.Invoke(-1, onvifdeviceid, dummy)
        ' Reset after reporting so each report covers one 12 s window.
        samplecounter = 0
    End Sub

    Private Sub qualitycallback(state As Object)
        'quality callback indicates the quality of the connection
        Dim item As QualityItem
        ' Count over the 4 s window divided by 4 is frames per second, e.g. 100 samples give 25,
        ' which meets a watch level of 15.
        If qualitycounter / QUALITYINTERVAL >= qualitywatchlevel Then
            item = MetaItem.FromQualityData(1, qualitywatchlevel)
        Else
            item = MetaItem.FromQualityData(0, qualitywatchlevel)
        End If
        Dim itemlist As MetaItemList = New MetaItemList
        itemlist.Add(item)
        Dim dummy As MetaItemList = itemlist 'compiler crash workaround
        metadataqualitycallback?.Invoke(-1, onvifdeviceid, dummy)
        ' Reset so each report covers one window only.
        qualitycounter = 0
    End Sub

#End Region

End Class
