' Downloads stopped recordings from an ONVIF device's edge storage into local files and passes
' them on for upload. A thread-pool timer asks the recording service for recording tokens. The
' recordings are then worked one at a time from the head of currentedgelist: a search call reads
' each one's time range, a replay call returns its stream URI, and an RTSP parser feeds samples to
' downloadsamplehandler, which writes them into successive .tmp files. When a recording reaches
' its end, stalls or runs short of disk, its files are renamed to .dat and raised through
' UploadMedia, or deleted, and the next recording starts. Shared state is guarded by edgemutex,
' whose failed TryEnter makes each callback skip its work, and by currenthandle used as a lock.
' MediaPosition and SplitStream are small helpers: an ordered cycle/pointer pair, and a byte array
' with one buffered insertion point.
Imports System.Collections.Generic
Imports belnotec
Imports solrenor
Imports Microsoft.Web
Imports Microsoft.Web.Services3
Imports Microsoft.Web.Services3.Design
Imports Microsoft.Web.Services3.Security
Imports Microsoft.Web.Services3.Security.Tokens
Imports selrorex
Imports System.Threading
Imports dalbemex
Imports System.Web.Services.Protocols
Imports System.ComponentModel
Imports System.IO
Public Class ONVIFEdgeStorage

    ''' <summary>
    ''' Raised only from uploadrecording, with the renamed .dat paths of one recording; it is not
    ''' raised when no file could be renamed.
    ''' </summary>
    Public Event UploadMedia(ByVal filelist As List(Of String))
    ''' <summary>
    ''' globaltimer and spacechecker are dereferenced by the timer and sample callbacks without a
    ''' null check, so both must be assigned before the pull timer first fires.
    ''' </summary>
    Public globaltimer As MainTimer
    Public spacechecker As DiskSpaceChecker

#Region "Constants"
    Private Const HTTP As String = "http://"
    Private Const HTTPS As String = "https://"
    ''' <summary>
    ''' Period of edgepulltimer in milliseconds; with refreshcounter it sets how often the device is
    ''' asked for its recordings.
    ''' </summary>
    Private Const PULLINTERVAL As Integer = 15000 '15 seconds
    Private Const SPACERESERVE As Long = 2147483648 'reserve 2GB for edge file download
    Private Const SECOND As Long = 10000000 '100ns of 1 second
    ''' <summary>
    ''' Equals 86400 SECOND units; a download context whose lastseen is older than this is dropped
    ''' from downloadstore.
    ''' </summary>
    Private Const DAYINTERVAL As Long = 864000000000
#End Region
#Region "Private properties"
    'configuration
    Private edgedatapath As String
    Private edgeserverid As Short
    Private edgedeviceid As Short
    Private edgeaddress As String
    Private edgeusername As String
    Private edgepassword As String
    Private edgeusessl As Integer
    Private edgecertificatecallback As DeviceCertificateCallback
    Private edgedeviceport As Integer
    Private edgeallowaudio As Boolean
    Private edgeauthtype As Integer

    'pulling service
    Private currenthandle As New AutoResetEvent(True)
    ''' <summary>
    ''' The head entry is the only recording being downloaded, and the others wait their turn. The
    ''' list is replaced with a fresh token list only when it is empty.
    ''' </summary>
    Private currentedgelist As New List(Of EdgeRecording)
    Private edgepulltimer As System.Threading.Timer
    Private edgemutex As New CommonSharedMutex
    'recording state
    Private keyframeflag As Boolean
    ''' <summary>
    ''' Seeded once from the absolute timestamp, then incremented for every data file, so file names
    ''' within one instance do not repeat.
    ''' </summary>
    Private downloadid As Long

    'service addresses
    Private recordingserviceaddress As String
    Private searchserviceaddress As String
    Private replayserviceaddress As String
    ''' <summary>
    ''' False for the first recording request and True for every request after it.
    ''' </summary>
    Private allowpreauthenticate As Boolean
    Private recordingbinding As OnvifRecording.RecordingBinding

    ''' <summary>
    ''' Keyed by recording token. Each context holds lasttime, the point from which the next
    ''' download of that recording resumes, and lastseen, which drives the one-day expiry.
    ''' </summary>
    Private downloadstore As Dictionary(Of String, EdgeDownloadContext)

#End Region
#Region "Create/Close"
    Public Sub New(ByVal datapath As String, ByVal serverid As Short, ByVal deviceid As Short, ByVal address As String, ByVal username As String, ByVal password As String, ByVal usessl As Integer, ByVal callback As DeviceCertificateCallback, ByVal deviceport As Integer, ByVal allowaudio As Boolean, ByVal authtype As Integer, ByVal store As Dictionary(Of String, EdgeDownloadContext))
        edgedatapath = datapath
        edgeserverid = serverid
        edgedeviceid = deviceid
        edgeaddress = address
        edgeusername = username
        edgepassword = password
        edgeusessl = usessl
        edgecertificatecallback = callback
        edgedeviceport = deviceport
        edgeallowaudio = allowaudio
        edgeauthtype = authtype

        ' The first tick is staggered by device id: device 7 first polls after 5070 ms, then every
        ' PULLINTERVAL.
        edgepulltimer = New System.Threading.Timer(AddressOf edgepulltimercallback, Nothing, 5000 + 10 * deviceid, PULLINTERVAL)

        downloadstore = store
        ' A caller may pass the store returned by GetDownloadStore of an earlier instance so
        ' resume points carry over; Nothing starts an empty store.
        If downloadstore Is Nothing Then
            downloadstore = New Dictionary(Of String, EdgeDownloadContext)
        End If
    End Sub
    Public Function GetDownloadStore() As Dictionary(Of String, EdgeDownloadContext)
        Return downloadstore
    End Function
    ''' <summary>
    ''' Counts pull ticks that found the list empty; the device is queried on every third such tick.
    ''' </summary>
    Private refreshcounter As Integer = 0
    Public Sub SetServices(ByVal recordingservice As String, ByVal searchservice As String, ByVal replayservice As String)
        recordingserviceaddress = recordingservice
        searchserviceaddress = searchservice
        replayserviceaddress = replayservice
    End Sub
    Public Sub Close()
        ' The timer is stopped with Change(-1, -1) before Dispose so no new tick starts while the
        ' instance is shut down.
        edgemutex.ReleaseWait()
        edgepulltimer.Change(-1, -1)
        edgepulltimer.Dispose()
        Try
            ' Cancels a GetRecordings request that may still be pending. Any exception from a
            ' binding that is already disposed is ignored.
            recordingbinding?.CancelAsync(recordingbinding)
        Catch ex As Exception
        End Try

        Dim recording As EdgeRecording = Nothing
        ' Only the head recording can have open files. Its partial files are deleted rather than
        ' uploaded.
        If currentedgelist.Count > 0 Then recording = currentedgelist(0)
        If recording IsNot Nothing Then
            closerecording(recording)
            deletefiles(recording)
        End If
    End Sub
#End Region
#Region "Setup client"

    Private Function ishttpsused() As Boolean
        Return (edgeusessl > 0)
    End Function
    Private Sub setupsoapclient(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer, ByVal dynamicaddress As String, ByVal preauthenticate As Boolean)
        Dim camport As String = ""
        CommonShared.GetNetworkPort(edgeaddress, camport)
        ' Without SSL, a dynamic address that does not start with ":" is appended to edgeaddress.
        ' Otherwise it is appended to the string filled in by GetNetworkPort.
        If ishttpsused() = False Then
            If dynamicaddress.StartsWith(":") = False Then
                protocol.Url = HTTP & edgeaddress & dynamicaddress
            Else
                protocol.Url = HTTP & camport & dynamicaddress
            End If
        Else
            If dynamicaddress.StartsWith(":") = False Then
                ' With SSL, edgeusessl serves both as the switch and as the port: a value of 443
                ' adds ":443" before the service path.
                protocol.Url = HTTPS & camport & ":" & solrenor.Converter.ToString(edgeusessl) & dynamicaddress
            Else
                protocol.Url = HTTPS & camport & dynamicaddress
            End If
        End If
        protocol.PreAuthenticate = preauthenticate
        protocol.Proxy = Nothing
        protocol.Timeout = 10000
        ' Credentials and a WS-Security policy are attached only when both username and password
        ' are non-empty.
        If username <> "" AndAlso password <> "" Then
            authenticateprotocol(protocol, username, password, type)
        End If

    End Sub
    Private Sub authenticateprotocol(ByVal protocol As WebServicesClientProtocol, ByVal username As String, ByVal password As String, ByVal type As Integer)
        Dim onveiftoken As UsernameToken
        ' Type 1 sends the password as plain text and type 2 sends it hashed. Any other type
        ' leaves the client without a policy and without credentials.
        Select Case type
            Case 1
                onveiftoken = New UsernameToken(username, password, PasswordOption.SendPlainText)
            Case 2
                onveiftoken = New UsernameToken(username, password, PasswordOption.SendHashed)
            Case Else
                Return
        End Select
        Dim onvifpolicy As Policy = New Policy()
        Dim onvifsecurity As SecurityAssertion = New SecurityAssertion(onveiftoken)
        onvifpolicy.Assertions.Add(New AddressingAssertion())
        onvifpolicy.Assertions.Add(onvifsecurity)
        ' HTTP-level credentials are set next to the SOAP token, so a device that challenges at
        ' the transport level can still be answered.
        protocol.Credentials = New System.Net.NetworkCredential(username, password)

        protocol.SetPolicy(onvifpolicy)
    End Sub
#End Region
#Region "Timer caallback & file actions"
    Private Sub edgepulltimercallback(state As Object)
        ' A tick that cannot enter the mutex is skipped, not queued.
        If edgemutex.TryEnter = False Then Return
        ' currenthandle starts signalled and is an AutoResetEvent, so WaitOne admits one thread
        ' and Set releases it; each path below ends with Set.
        currenthandle.WaitOne()
        If currentedgelist.Count > 0 Then
            Dim recording As EdgeRecording = currentedgelist(0)
            ' A recording whose last sample or start is more than 80000000 units old (eight
            ' SECONDs) is treated as stalled.
            If globaltimer.GetRelativeTimeStamp - recording.livetimestamp > 80000000 Then
                'file dead, close recording
                closerecording(recording)
                Dim endingtimestamp As Long = Long.MaxValue
                ' The gap between the stop time and the last media-type-0 sample decides whether
                ' the download got close enough to the end. If stoptimestamp was never set above
                ' zero, the gap stays at Long.MaxValue and the files are deleted.
                If recording.stoptimestamp > 0 Then
                    endingtimestamp = recording.stoptimestamp - recording.sampletimestamps(0)
                End If
                ' A gap under 40000000 units (four SECONDs) counts as complete and is uploaded. A
                ' larger gap counts as partial and is discarded.
                If endingtimestamp < 40000000 Then
                    'upload file
                    uploadrecording(recording)
                Else
                    deletefiles(recording)
                End If

                ' The stalled recording leaves the head, and the next one, if any, starts right
                ' away.
                currentedgelist.RemoveAt(0)
                If currentedgelist.Count > 0 Then downloadrecording(currentedgelist(0))
            End If
        End If
        If currentedgelist.Count = 0 Then
            refreshcounter += 1
            ' Three empty ticks of 15 s each means the device is queried about every 45 s while
            ' there is nothing to download.
            If refreshcounter >= 3 Then
                refreshcounter = 0
                recordingbinding = New OnvifRecording.RecordingBinding(edgedeviceid, edgecertificatecallback)
                AddHandler recordingbinding.GetRecordingsCompleted, AddressOf onvifrecordingscallback
                setupsoapclient(recordingbinding, edgeusername, edgepassword, edgeauthtype, recordingserviceaddress, allowpreauthenticate)
                allowpreauthenticate = True
                ' The SOAP call is started on the thread pool under its own TryEnter, so the timer
                ' thread does not block on the request.
                ThreadPool.QueueUserWorkItem(Sub()
                                                 If edgemutex.TryEnter Then
                                                     Try
                                                         recordingbinding.GetRecordingsAsync()
                                                     Catch ex As Exception
                                                         ' A request that throws is routed through the
                                                         ' completion handler with Cancelled set, so the
                                                         ' handler is still detached and the binding
                                                         ' disposed.
                                                         Dim args As New OnvifRecording.GetRecordingsCompletedEventArgs(Nothing, Nothing, True, Nothing)
                                                         onvifrecordingscallback(recordingbinding, args)
                                                     End Try
                                                     edgemutex.Leave()
                                                 End If
                                             End Sub)
            End If
        End If
        currenthandle.Set()
        edgemutex.Leave()
    End Sub
    Private Sub onvifrecordingscallback(ByVal sender As Object, ByVal e As OnvifRecording.GetRecordingsCompletedEventArgs)
        Dim onvifbinding As OnvifRecording.RecordingBinding = DirectCast(sender, OnvifRecording.RecordingBinding)
        ' Every binding is single use: its handler is detached and the binding disposed before the
        ' result is examined.
        RemoveHandler onvifbinding.GetRecordingsCompleted, AddressOf onvifrecordingscallback
        onvifbinding.Dispose()
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then Return
        Dim result() As OnvifRecording.GetRecordingsResponseItem
        Try
            result = e.Result
        Catch ex As Exception
            Return
        End Try
        If result Is Nothing Then Return
        If edgemutex.TryEnter = False Then Return
        Dim newlist As New List(Of EdgeRecording)
        ' Entries with an empty token are skipped. Each token becomes a new EdgeRecording with no
        ' time range yet.
        For idx As Integer = 0 To result.Length - 1
            If result(idx).RecordingToken <> "" Then
                newlist.Add(New EdgeRecording With {.id = result(idx).RecordingToken})
                ' Capacity grows in steps of 50 whenever the list fills.
                If newlist.Count = newlist.Capacity Then
                    newlist.Capacity += 50
                End If
            End If
        Next
        Dim currenttime As Long = globaltimer.GetRelativeTimeStamp
        currenthandle.WaitOne()
        'drop download contexts not seen for a day
        Dim expiredlist As New List(Of String)
        ' Expired keys are collected first and removed afterwards, because a Dictionary cannot be
        ' changed while it is being enumerated.
        For Each entry As KeyValuePair(Of String, EdgeDownloadContext) In downloadstore
            If currenttime - entry.Value.lastseen > DAYINTERVAL Then
                expiredlist.Add(entry.Key)
            End If
        Next
        expiredlist.ForEach(Sub(item As String) downloadstore.Remove(item))
        ' A fresh list is adopted only when no download is in progress, so a running queue is
        ' never replaced mid-way.
        If currentedgelist.Count = 0 AndAlso newlist.Count > 0 Then
            currentedgelist = newlist
            downloadrecording(currentedgelist(0))
        End If
        currenthandle.Set()
        edgemutex.Leave()
    End Sub
    Private Sub downloadrecording(ByVal recording As EdgeRecording)
        ' Resets the staleness clock, so the search and replay calls have eight SECONDs to produce
        ' samples before the timer retires this recording.
        recording.livetimestamp = globaltimer.GetRelativeTimeStamp
        ' Makes the first written sample of this recording a video keyframe.
        keyframeflag = True

        Dim searchbinding As New OnvifSearch.SearchBinding(edgedeviceid, edgecertificatecallback)

        AddHandler searchbinding.GetRecordingInformationCompleted, AddressOf onvifrecordinginformationcallback
        setupsoapclient(searchbinding, edgeusername, edgepassword, edgeauthtype, searchserviceaddress, allowpreauthenticate)
        ThreadPool.QueueUserWorkItem(Sub()
                                         If edgemutex.TryEnter Then
                                             Try
                                                 ' The recording is passed as user state so the
                                                 ' completion handler knows which entry it serves.
                                                 searchbinding.GetRecordingInformationAsync(recording.id, recording)
                                             Catch ex As Exception
                                                 Dim args As New OnvifSearch.GetRecordingInformationCompletedEventArgs(Nothing, Nothing, True, recording)
                                                 onvifrecordinginformationcallback(searchbinding, args)
                                             End Try
                                             edgemutex.Leave()
                                         End If
                                     End Sub)
    End Sub
    Private Sub uploadrecording(ByVal recording As EdgeRecording)
        Dim returnlist As New List(Of String)
        For idx As Integer = 0 To recording.filelist.Count - 1
            ' Strips the trailing t, m and p characters and appends "dat", so "…\1234.tmp" becomes
            ' "…\1234.dat"; the digits of the id stop the trim. An existing .dat of that name is
            ' deleted first, and a file that cannot be moved is left out of the list.
            Dim filenamedat As String = recording.filelist(idx).TrimEnd({"t"c, "m"c, "p"c}) & "dat"
            Try
                If System.IO.File.Exists(filenamedat) Then System.IO.File.Delete(filenamedat)
                System.IO.File.Move(recording.filelist(idx), filenamedat)
            Catch ex As Exception
                Continue For
            End Try
            returnlist.Add(filenamedat)
        Next
        If returnlist.Count > 0 Then RaiseEvent UploadMedia(returnlist)
        Dim context As EdgeDownloadContext = Nothing
        If downloadstore.TryGetValue(recording.id, context) Then
            ' If the download reached within four SECONDs of the stop time, the resume point moves
            ' to the stop time and nothing is left to fetch. Otherwise it advances to the last
            ' media-type-0 sample, if that is later.
            If recording.stoptimestamp - recording.sampletimestamps(0) < 40000000 Then
                context.lasttime = recording.stoptimestamp
            ElseIf recording.sampletimestamps(0) > context.lasttime Then
                context.lasttime = recording.sampletimestamps(0)
            End If
        End If
    End Sub

#End Region
#Region "Searching"
    Private Sub onvifrecordinginformationcallback(ByVal sender As Object, ByVal e As OnvifSearch.GetRecordingInformationCompletedEventArgs)
        Dim onvifbinding As OnvifSearch.SearchBinding = DirectCast(sender, OnvifSearch.SearchBinding)
        RemoveHandler onvifbinding.GetRecordingInformationCompleted, AddressOf onvifrecordinginformationcallback
        onvifbinding.Dispose()
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then Return
        Dim result As OnvifSearch.RecordingInformation
        Try
            result = e.Result
        Catch ex As Exception
            Return
        End Try
        If result Is Nothing Then Return
        ' On any return above the mutex, the recording stays at the head of the list until the
        ' timer's staleness check removes it.
        If result.RecordingStatus <> OnvifSearch.RecordingStatus.Stopped Then Return 'only handle stopped recordings
        If result.EarliestRecordingSpecified = False _
            OrElse result.LatestRecordingSpecified = False _
            OrElse result.EarliestRecording >= result.LatestRecording Then Return
        If edgemutex.TryEnter = False Then Return
        Dim recording As EdgeRecording = e.UserState

        recording.starttime = result.EarliestRecording
        recording.stoptime = result.LatestRecording
        ' ToFileTimeUtc gives 100 ns ticks, the same scale as SECOND.
        recording.starttimestamp = recording.starttime.ToFileTimeUtc
        recording.stoptimestamp = recording.stoptime.ToFileTimeUtc

        currenthandle.WaitOne()
        ' A status above zero means closerecording already ran for this entry, for example from
        ' the timer, so the late reply is ignored.
        If recording.status > 0 Then
            currenthandle.Set()
            edgemutex.Leave()
            Return
        End If
        Dim context As EdgeDownloadContext = Nothing
        If downloadstore.TryGetValue(recording.id, context) = False Then
            context = New EdgeDownloadContext()
            downloadstore.Add(recording.id, context)
        End If
        ' Resumes after earlier downloads: with lasttime 300 SECONDs past the earliest recording
        ' time, the replay range starts there.
        If context.lasttime > recording.starttimestamp Then
            recording.starttimestamp = context.lasttime
        End If
        context.lastseen = globaltimer.GetRelativeTimeStamp
        ' Less than one SECOND left to fetch: the recording is marked done and the queue moves on.
        If recording.stoptimestamp - recording.starttimestamp < SECOND Then
            recording.status = 1
            currentedgelist.RemoveAt(0)
            If currentedgelist.Count > 0 Then
                downloadrecording(currentedgelist(0))
            End If
            currenthandle.Set()
            edgemutex.Leave()
            Return
        End If
        ' currenthandle is released before the replay request is issued, while edgemutex stays
        ' held until the request has been started.
        currenthandle.Set()
        Dim replaybinding As New OnvifReplay.ReplayBinding(edgedeviceid, edgecertificatecallback)
        AddHandler replaybinding.GetReplayUriCompleted, AddressOf onvifgetreplayuricallback
        setupsoapclient(replaybinding, edgeusername, edgepassword, edgeauthtype, replayserviceaddress, allowpreauthenticate)
        Dim streamsetup As New OnvifReplay.StreamSetup
        ' Asks for an RTP unicast stream tunnelled over HTTP.
        streamsetup.Stream = OnvifReplay.StreamType.RTPUnicast
        streamsetup.Transport = New OnvifReplay.Transport
        streamsetup.Transport.Protocol = OnvifReplay.TransportProtocol.HTTP

        Try
            replaybinding.GetReplayUriAsync(streamsetup, recording.id, recording)
        Catch ex As Exception
            Dim args As New OnvifReplay.GetReplayUriCompletedEventArgs(Nothing, Nothing, True, recording)
            onvifgetreplayuricallback(replaybinding, args)
        End Try
        edgemutex.Leave()
    End Sub

#End Region
#Region "Replay streaming hanlder"
    Private Sub onvifgetreplayuricallback(ByVal sender As Object, ByVal e As OnvifReplay.GetReplayUriCompletedEventArgs)
        Dim onvifbinding As OnvifReplay.ReplayBinding = DirectCast(sender, OnvifReplay.ReplayBinding)
        RemoveHandler onvifbinding.GetReplayUriCompleted, AddressOf onvifgetreplayuricallback
        onvifbinding.Dispose()
        If e.Cancelled = True OrElse e.Error IsNot Nothing Then
            Return
        End If

        Dim replaycontext As String
        Try
            replaycontext = e.Result
        Catch ex As Exception
            Return
        End Try
        If replaycontext = "" Then Return
        Dim issslused As Boolean = False
        If replaycontext.StartsWith("rtsp://", StringComparison.OrdinalIgnoreCase) = False AndAlso replaycontext.StartsWith(HTTP, StringComparison.OrdinalIgnoreCase) = False Then
            If replaycontext.StartsWith(HTTPS, StringComparison.OrdinalIgnoreCase) = False Then Return
            issslused = True
        End If

        ' Removing the character at index 4 drops the "s" of "https", so the URI is parsed with
        ' the http scheme.
        If issslused Then replaycontext = replaycontext.Remove(4, 1)

        Dim mediaurl As Uri
        Try
            mediaurl = New Uri(replaycontext)
        Catch ex As Exception
            Return
        End Try

        If mediaurl.Scheme = "" OrElse Uri.SchemeDelimiter = "" Then Return

        Dim camport As String = ""
        ' A returned port of 0 falls back to 80.
        Dim cameraport As Integer = CommonShared.GetNetworkPort(edgeaddress, camport)
        If cameraport = 0 Then cameraport = 80

        ' The host in the device's reply is replaced by edgeaddress, and only the scheme and the
        ' path and query are kept. An empty path becomes "/".
        Dim mediauri As String = mediaurl.Scheme & Uri.SchemeDelimiter & edgeaddress & If(mediaurl.PathAndQuery = "", "/", mediaurl.PathAndQuery)
        If edgemutex.TryEnter = False Then Return
        Dim recording As EdgeRecording = e.UserState
        currenthandle.WaitOne()
        If recording.status > 0 Then
            currenthandle.Set()
            edgemutex.Leave()
            Return
        End If
        ' The sample handler is attached before Attach starts the parser, so no sample arrives
        ' unhandled.
        AddHandler recording.SampleReceived, AddressOf downloadsamplehandler
        recording.parser = New BaseRTSPParser(SourceType.DirectORTSP, edgeserverid, edgedeviceid, 0, edgeaddress, mediauri, 554, edgeusername, edgepassword, selrorex.RTPTransport.RTPOVERRTSP, 0, edgeallowaudio, globaltimer, True, cameraport, edgeusessl, "SET_PARAMETER", False, 0, edgecertificatecallback, False)
        ' Limits the replay to the resumed start and the recording's stop time.
        recording.parser.SetRangeTimes(recording.starttimestamp, recording.stoptimestamp)
        recording.parser.Attach()
        currenthandle.Set()
        edgemutex.Leave()
    End Sub

#End Region
#Region "Download file writing"
    Private Sub downloadsamplehandler(ByVal recording As EdgeRecording, ByVal deviceid As Short, ByVal sample As MediaSample)
        If edgemutex.TryEnter = False Then Return
        currenthandle.WaitOne()
        If recording.status > 0 Then
            currenthandle.Set()
            edgemutex.Leave()
            Return
        End If
        ' A sample that is not newer than the last one of its media type is dropped. The keyframe
        ' wait is re-armed so the file continues at a clean video frame.
        If sample.absolutetimestamp <= recording.sampletimestamps(sample.mediatype) Then
            keyframeflag = True
            currenthandle.Set()
            edgemutex.Leave()
            Return
        End If
        recording.livetimestamp = globaltimer.GetRelativeTimeStamp
        recording.sampletimestamps(sample.mediatype) = sample.absolutetimestamp
        'start a new data file if necessary
        If sample.absolutetimestamp - recording.datastart > 600000000 Then
            If recording.datastream IsNot Nothing Then closedatafile(recording)
            recording.datastart = sample.absolutetimestamp
            opendatafile(recording)
            keyframeflag = True
        End If

        'ignore any video frame until a keyframe found
        If keyframeflag Then
            If sample.mediatype = 1 OrElse sample.videokeyframe = False Then
                currenthandle.Set()
                edgemutex.Leave()
                Return
            End If
            keyframeflag = False
        End If
        ' The recording ends when a sample reaches the stop time, when free space falls below
        ' SPACERESERVE, or when a write fails.
        Dim closerequest As Boolean = (sample.absolutetimestamp >= recording.stoptimestamp)

        If closerequest = False AndAlso spacechecker.GetFreeSpace(edgedatapath, globaltimer.GetAbsoluteTimeStamp) < SPACERESERVE Then
            closerequest = True
        End If
        If closerequest = False Then
            ' If opendatafile could not open the stream, this write throws and the recording ends
            ' here.
            Try
                recording.datastream.Write(sample.samplebuffer, 0, sample.datasize)
            Catch ex As Exception
                'file overran or disk failure
                closerequest = True
            End Try
        End If

        ' A finished recording is always uploaded, even after a disk shortage, and the next
        ' recording starts in the same locked section.
        If closerequest Then
            closerecording(recording)
            uploadrecording(recording)
            currentedgelist.RemoveAt(0)
            If currentedgelist.Count > 0 Then
                downloadrecording(currentedgelist(0))
            End If
        End If
        currenthandle.Set()
        edgemutex.Leave()
    End Sub
    Private Sub opendatafile(ByVal recording As EdgeRecording)
        ' edgedatapath must end with a path separator, because the device id folder is appended
        ' directly. A failure to create the folder surfaces when the file is opened.
        Dim filepath As String = edgedatapath & solrenor.Converter.ToString(edgedeviceid) & "\"
        If IO.Directory.Exists(filepath) = False Then
            Try
                IO.Directory.CreateDirectory(filepath)
            Catch ex As Exception
            End Try
        End If
        If downloadid = 0 Then downloadid = globaltimer.GetAbsoluteTimeStamp
        downloadid += 1
        recording.datafile = filepath & solrenor.Converter.ToString(downloadid) & ".tmp"
        Try
            recording.datastream = New IO.FileStream(recording.datafile, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None)
        Catch ex As Exception
        End Try
        ' The path is listed even when the open failed, so later renames and deletions simply skip
        ' it through their own error handling.
        recording.filelist.Add(recording.datafile)

    End Sub
    Private Sub closedatafile(ByVal recording As EdgeRecording)
        Try
            recording.datastream?.Close()
        Catch ex As Exception
        End Try
    End Sub
#End Region
#Region "File cleanups"
    Private Sub closerecording(ByVal recording As EdgeRecording)
        RemoveHandler recording.SampleReceived, AddressOf downloadsamplehandler
        ' Setting status to 1 makes every callback that is still in flight for this recording
        ' return without acting.
        recording.status = 1
        recording.parser?.Detach(False)
        closedatafile(recording)
    End Sub
    Private Sub deletefiles(ByVal recording As EdgeRecording)
        ' Failures are ignored, so a locked or missing file does not stop the removal of the rest.
        For Each filepath In recording.filelist
            Try
                System.IO.File.Delete(filepath)
            Catch ex As Exception
            End Try
        Next
    End Sub
#End Region

End Class

''' <summary>
''' A position made of a cycle count and a pointer within that cycle, ordered first by cycle.
''' </summary>
Public Structure MediaPosition
    Implements IComparable(Of MediaPosition)

    Public Const MAXPOINTER As Long = 109951162777600

    Public mediacycle As Long
    Public mediapointer As Long

    Public Sub New(ByVal cycle As Long, ByVal pointer As Long)
        mediacycle = cycle
        mediapointer = pointer
    End Sub

    Public Sub Reset()
        mediacycle = 0
        mediapointer = 0
    End Sub

    ''' <summary>
    ''' Cycle outranks pointer: (2, 0) compares greater than (1, 999).
    ''' </summary>
    Public Function CompareTo(ByVal other As MediaPosition) As Integer Implements IComparable(Of MediaPosition).CompareTo
        If mediacycle > other.mediacycle Then
            Return 1
        ElseIf mediacycle < other.mediacycle Then
            Return -1
        End If
        If mediapointer > other.mediapointer Then
            Return 1
        ElseIf mediapointer < other.mediapointer Then
            Return -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Valid only with a cycle of at least 1 and a pointer in the range 0 to MAXPOINTER − 1; the
    ''' value Reset produces is therefore invalid.
    ''' </summary>
    Public Function IsValid() As Boolean
        If mediacycle < 1 OrElse mediapointer < 0 OrElse mediapointer >= MAXPOINTER Then
            Return False
        End If
        Return True
    End Function
End Structure

''' <summary>
''' Presents a byte array with extra bytes inserted at one offset, which are kept in a MemoryStream
''' until the result is built.
''' </summary>
Public Class SplitStream

    Private Const MAXLENGTH As Integer = 164823040

    Private insertdata() As Byte
    Private insertoffset As Integer
    Private insertstream As MemoryStream

    Private _IsSplit As Boolean
    ''' <summary>
    ''' offset must lie between 0 and data.Length, or the copies in ToArray throw.
    ''' </summary>
    Sub New(ByVal data() As Byte, ByVal offset As Integer)
        insertdata = data
        insertoffset = offset
        insertstream = New MemoryStream

        ' An offset at the end of the array means writes only append, so the result is not split.
        _IsSplit = (offset < data.Length)
    End Sub

    Public ReadOnly Property IsSplit As Boolean
        Get
            Return _IsSplit
        End Get
    End Property

    Public ReadOnly Property Length As Integer
        Get
            ' Counts the base array and all buffered bytes, regardless of where the stream's
            ' position stands.
            Return insertdata.Length + CInt(insertstream.Length)
        End Get
    End Property

    Public Function Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Boolean
        ' Write returns False and writes nothing when the base array, the buffered bytes and this
        ' write would together exceed MAXLENGTH.
        If insertdata.Length + insertstream.Length + count > MAXLENGTH Then
            Return False
        End If

        Me.insertstream.Write(buffer, offset, count)
        Return True
    End Function

    ''' <summary>
    ''' Flattens the result into a new base array and sets the offset to its end, so later writes
    ''' append.
    ''' </summary>
    Public Sub Normalize()
        insertdata = Me.ToArray
        insertoffset = insertdata.Length
        insertstream = New MemoryStream
        _IsSplit = False
    End Sub

    ''' <summary>
    ''' With a 10-byte array, offset 4 and 3 written bytes, the output has 13 bytes: bytes 0–3, then
    ''' the 3 inserted bytes, then bytes 4–9 at positions 7–12.
    ''' </summary>
    Public Function ToArray() As Byte()
        Dim insertlength As Integer = CInt(insertstream.Length)
        Dim outputbuffer(insertdata.Length + insertlength - 1) As Byte

        'copy data before insertion
        Buffer.BlockCopy(insertdata, 0, outputbuffer, 0, insertoffset)

        'copy inserted data
        Dim oldposition As Long = insertstream.Position
        insertstream.Position = 0
        insertstream.Read(outputbuffer, insertoffset, insertlength)
        insertstream.Position = oldposition

        'copy data after insertion
        Buffer.BlockCopy(insertdata, insertoffset, outputbuffer, insertoffset + insertlength, insertdata.Length - insertoffset)

        Return outputbuffer
    End Function

End Class
