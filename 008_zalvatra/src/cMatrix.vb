' Routes media samples from per-device parsers to a shared table of output streams, and routes
' decoded frames into plate, wagon-number, motion and neural analysis. Devices are kept in fixed
' arrays indexed by deviceid - 1, so ids 1 to 999 fit, and each has two channels, for stream index
' 0 and 1. OpenChannel must run first, then a SetVideoParserReference overload. After that the
' Open*Stream and Update*Streams methods claim slots in matrixstreams and add those streams to a
' channel's list. managedeviceconnection attaches or detaches the parser as demand changes. Parser
' SampleReceived events enter mediasamplehandler, which may delay samples for anonymization,
' encrypt them and pass them to each connected stream. Neural detections come back through
' NeuralImageCallback, gain tracking and class voting, are merged across networks and are raised
' as ObjectData.
Imports belnotec
Imports solrenor
Imports telnotro
Imports pelbera
Imports talrito
Imports belsarel
Imports privaza
Imports dalbemex
Imports System.Net.Sockets
Imports System.Drawing
Imports System.Drawing.Imaging
Imports drasario
Imports priraren
Imports selrorex
Imports System.IO

''' <summary>
''' Two kinds of AutoResetEvent, created signaled, serve as locks: matrixhandle guards the stream
''' table and stream counts, and matrixchannelhandles guard each channel's stream list and queue.
''' Methods needing both take matrixhandle first and a channel handle second, as in
''' OpenUnicastStream calling addstreamtochannel. Because these events are not reentrant, code
''' already holding one must not call a public method that waits on the same handle again.
''' </summary>
Public Class cMatrix

    ''' <summary>
    ''' Per-device tracker settings copied into decodeneuralcallback and passed unchanged to
    ''' NeuralNetwork.ProcessImageData as its tracker and dynamic arguments.
    ''' </summary>
    Private Structure TrackerInfo
        Public tracker As Integer
        Public [dynamic] As Integer
    End Structure

    ''' <summary>
    ''' State kept per tracked object id: the box where the object last made a significant move, the
    ''' time of that move, a short time-stamped path of base points, and the class vote accumulator
    ''' used by fillobjectdatawithtracking.
    ''' </summary>
    Private Class TrackerContext
        Public trackstart As IntRectangle
        Public trackmovetimestamp As Long
        Public trackpath As List(Of TimePoint)
        Public trackeraccumulator As ClassScoreAccumulator
        Public Sub New()
            Me.trackpath = New List(Of TimePoint)()
            Me.trackeraccumulator = New ClassScoreAccumulator()
        End Sub
    End Class

    ''' <summary>
    ''' Votes on an object's class across frames with exponentially decayed scores. Only confidences
    ''' above scoretau add score, as (confidence - tau)^gamma, and each class's total is capped at
    ''' scorecap. With tau 0.5 and gamma 2, a confidence of 0.9 adds 0.4^2 = 0.16. If the same class
    ''' then arrives at 0.8, the stored 0.16 first decays to 0.1584, and 0.09 is added, giving
    ''' 0.2484.
    ''' </summary>
    Private Class ClassScoreAccumulator
        ''' <summary>
        ''' Accumulated score per class id; an entry is added at 0 the first time a class is seen,
        ''' even if its confidence never passes tau.
        ''' </summary>
        Private scorestore As Dictionary(Of Integer, Single)
        ''' <summary>
        ''' Same keys as scorestore, kept as a list so decay can walk the keys while assigning
        ''' dictionary values, without enumerating the dictionary it is changing.
        ''' </summary>
        Private scorekeylist As List(Of Integer)
        Private scoretau As Single
        Private scoregamma As Single
        Private scorelambda As Single
        Private scorecap As Single
        ''' <summary>
        ''' Fallback class: the class whose raw confidence last exceeded the decayed running
        ''' maximum, used when no class has a positive score.
        ''' </summary>
        Private flatclassid As Integer
        Private flatconfidence As Single
        Public Sub New()
            Me.scorestore = New Dictionary(Of Integer, Single)()
            Me.scorekeylist = New List(Of Integer)()
            Me.scoretau = 0.5F
            Me.scoregamma = 2.0F
            Me.scorelambda = 0.99F
            Me.scorecap = 3.0F
        End Sub
        ''' <summary>
        ''' Decay runs before the current vote, so the value read back by TryGetValue is already
        ''' multiplied by lambda. Example: class 3 at confidence 0.4 adds no score because 0.4 is
        ''' not above 0.5, but it can still become flatclassid if 0.4 beats the decayed
        ''' flatconfidence.
        ''' </summary>
        Public Sub Update(classid As Integer, confidence As Single)
            If Me.scorelambda < 1.0 Then
                Me.flatconfidence *= Me.scorelambda
                For Each key As Integer In Me.scorekeylist
                    Me.scorestore(key) *= Me.scorelambda
                Next
            End If
            If confidence > Me.flatconfidence Then
                Me.flatclassid = classid
                Me.flatconfidence = confidence
            End If
            Dim score As Single
            If Not Me.scorestore.TryGetValue(classid, score) Then
                Me.scorestore.Add(classid, 0.0F)
                Me.scorekeylist.Add(classid)
            End If
            If confidence > Me.scoretau Then
                Dim newscore As Single = confidence - Me.scoretau
                ' With gamma at or below 1 the excess over tau is added linearly; raising to gamma
                ' > 1 shrinks small excesses more than large ones.
                If Me.scoregamma > 1.0F Then
                    newscore = CSng(newscore ^ Me.scoregamma)
                End If
                Dim nextscore As Single = score + newscore
                Me.scorestore(classid) = Math.Min(nextscore, Me.scorecap)
            End If
        End Sub
        ''' <summary>
        ''' Scans for the largest strictly positive score; on ties the entry met first in dictionary
        ''' enumeration wins. When every score is 0, which is also the case when the store is empty,
        ''' it returns flatclassid, so a track with only weak confidences still gets a class.
        ''' </summary>
        Public Function GetBestClass() As Integer
            Dim best As Single
            Dim result As Integer
            For Each kvp As KeyValuePair(Of Integer, Single) In Me.scorestore
                If kvp.Value > best Then
                    best = kvp.Value
                    result = kvp.Key
                End If
            Next
            If best = 0.0F Then
                result = Me.flatclassid
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Merges detections from several neural networks that ran on the same device into one
    ''' ObjectData. Each result fills a slot chosen by network type. Callers get Nothing until count
    ''' distinct slots are filled; the call that completes the set receives the merged result and
    ''' all slots are cleared. Example with count 2: type A arrives and Nothing is returned; A
    ''' arrives again and replaces the slot, count still 1; B arrives, A is imported into B if B's
    ''' relativetimestamp minus A's is at most 100000000, and B is returned.
    ''' </summary>
    Private Class ObjectDataAggregator
        Private Const ACCEPTINTERVAL As Long = 100000000L
        ''' <summary>
        ''' Created signaled, so the first WaitOne passes; it serializes PassData calls coming from
        ''' different network callbacks.
        ''' </summary>
        Private synchandle As Threading.AutoResetEvent
        ''' <summary>
        ''' Four slots, indexed through NeuralHelper.networkglobaltodatamap.
        ''' </summary>
        Private typedata() As belnotec.ObjectData
        Private typecount As Integer
        Public Sub New()
            Me.synchandle = New Threading.AutoResetEvent(True)
            Me.typedata = New belnotec.ObjectData(3) {}
        End Sub
        ''' <summary>
        ''' type is a global network index that is mapped to a slot; count is the number of separate
        ''' network results expected for one frame, taken from neuraltypecount.
        ''' </summary>
        Public Function PassData(type As Integer, data As belnotec.ObjectData, count As Integer) As belnotec.ObjectData
            type = NeuralHelper.networkglobaltodatamap(type)
            Dim result As belnotec.ObjectData = Nothing
            Me.synchandle.WaitOne()
            ' A repeated type overwrites its slot without raising typecount, so duplicates never
            ' complete a set on their own.
            If Me.typedata(type) Is Nothing Then
                Me.typecount += 1
            End If
            Me.typedata(type) = data
            If Me.typecount >= count Then
                For i As Integer = 0 To 3
                    ' Older results whose relativetimestamp is more than 100000000 behind the
                    ' incoming one are dropped rather than merged, but their slots are still
                    ' cleared below.
                    If i <> type AndAlso Me.typedata(i) IsNot Nothing AndAlso data.relativetimestamp - Me.typedata(i).relativetimestamp <= 100000000L Then
                        data.ImportObjects(Me.typedata(i))
                    End If
                    Me.typedata(i) = Nothing
                Next
                Me.typecount = 0
                result = data
            End If
            Me.synchandle.Set()
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Raised by exportedhandler when a FileMatrixStream finishes exporting, carrying the path and
    ''' the userdata given to OpenFileStream.
    ''' </summary>
    Public Event FileData(path As String, userdata As Object)
    ''' <summary>
    ''' Raised with context -1 by decodeservermotioncallback, with one motion item per processed
    ''' frame.
    ''' </summary>
    Public Event MetaData(context As Short, deviceid As Short, itemlist As MetaItemList)
    ''' <summary>
    ''' Raised with context -1 and external False. Stream id 101 marks neural results from
    ''' NeuralImageCallback; stream id 100 marks motion blobs from decodeservermotioncallback.
    ''' </summary>
    Public Event ObjectData(context As Short, usertype As Integer, userid As Integer, deviceid As Short, streamid As Integer, data As belnotec.ObjectData, external As Boolean)

    ''' <summary>
    ''' Set by the owner before streams are opened; copied into unicast, multicast, file and record
    ''' streams when they are created.
    ''' </summary>
    Public netmanager As cNetManager
    Public websocketserver As NORTEVIOWebSocketServer
    Public recorders() As MediaRecorder
    Public lprengine As BaseLPREngine
    Public uicengine As BaseLPREngine
    Public motiondetectors() As MotionDetector
    ''' <summary>
    ''' Indexed by GPU context and global network type; decodeneuralcallback skips entries that are
    ''' Nothing.
    ''' </summary>
    Public neuralnetworks(,) As NeuralNetwork
    ''' <summary>
    ''' Per network index, a bit mask of the network types it serves; SetNeuralOptions ANDs it with
    ''' the device's selected types to count the results to aggregate.
    ''' </summary>
    Public networktypemask(15) As Integer
    ''' <summary>
    ''' Per network index, 1 allows retargeting; NeuralImageCallback combines it with the device's
    ''' neuralretarget flag.
    ''' </summary>
    Public networkretarget(15) As Integer

    Private Const NEURALMAXGPUCOUNT As Integer = 16
    ''' <summary>
    ''' matrixstreams starts with this many slots and grows by this many whenever it is full.
    ''' </summary>
    Private Const STARTSTREAMS As Integer = 2000
    ''' <summary>
    ''' Growth cap for client-requested slots only; system slots for record, buffer, decode and DLNA
    ''' streams grow past it.
    ''' </summary>
    Private Const TOTALSTREAMS As Integer = 300000
    Private Const MAXRECORDERS As Integer = 5

    Private matrixmulticastport As Integer
    Private matrixrootpath As String
    Private matrixkey128() As Byte
    Private matrixkey192() As Byte
    Private matrixkey256() As Byte
    ''' <summary>
    ''' Per device, 2001 lock counters indexed by group id, created by OpenChannel; entry 0 locks
    ''' every group.
    ''' </summary>
    Private matrixchannellocktables(998)() As Integer
    ''' <summary>
    ''' Mirror of the nonzero entries of the lock table, so UpdateGroupLocks can list locked groups
    ''' without scanning 2001 counters.
    ''' </summary>
    Private matrixchannellockmaps(998) As Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Set to 1 by Close; mediasamplehandler drops every later sample for that device.
    ''' </summary>
    Private matrixchannelclosed(998) As Integer
    ''' <summary>
    ''' Second index is the stream index 0 or 1; each handle guards that channel's stream list and
    ''' sample queue.
    ''' </summary>
    Private matrixchannelhandles(998, 1) As Threading.AutoResetEvent
    ''' <summary>
    ''' Delay queues used while anonymization is active, so mediasamplehandler can hold samples back
    ''' until their action lists are known.
    ''' </summary>
    Private matrixchannelqueues(998, 1) As Queue(Of MediaSample)
    ''' <summary>
    ''' One encryptor per device and stream index, shared by all encrypted streams of that channel.
    ''' </summary>
    Private matrixencryptors(998, 1) As MainCrypt
    Private matrixchannels(998, 1) As BaseMatrixChannel
    Private matrixstreams(STARTSTREAMS - 1) As BaseMatrixStream
    ''' <summary>
    ''' Highest slot ever handed out by getstreamcontext; scans in checkstreamcontext and
    ''' ApplySecurity stop here instead of at the array length.
    ''' </summary>
    Private matrixstreamindex As Integer = -1
    ''' <summary>
    ''' Created signaled and used as a non-reentrant lock for matrixstreams, stream counts and
    ''' parser attachment.
    ''' </summary>
    Private matrixhandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Disconnect and export handlers, and OpenDLNAStream, only act when TryEnter succeeds; Close
    ''' calls ReleaseWait before tearing streams down.
    ''' </summary>
    Private sharedmutex As New CommonSharedMutex()
    ''' <summary>
    ''' Last connection id given to a unicast or websocket client; 0 means none issued yet.
    ''' </summary>
    Private remoteconnectionid As Long
    Private globaltimer As MainTimer
    Private gpumanager As GPUUnitManager

    ''' <summary>
    ''' Per device, the seven network types selected in SetNeuralOptions; Nothing means neural
    ''' analysis is not configured for that device.
    ''' </summary>
    Private neuraltypemap(998)() As Boolean
    Private neuralthresholds(998) As Single
    Private neuraltrackers(998) As TrackerInfo
    Private neuralcolorconfig(998) As Integer
    Private neuraloptions(998) As Integer
    ''' <summary>
    ''' Number of separate network results that NeuralImageCallback waits for before raising one
    ''' merged ObjectData.
    ''' </summary>
    Private neuraltypecount(998) As Integer
    Private neuralretarget(998) As Integer
    ''' <summary>
    ''' Per device and per network type 0 to 6, the tracker contexts keyed by object id, created by
    ''' OpenChannel.
    ''' </summary>
    Private neuralobjecttrackers(998, 6) As Dictionary(Of Integer, TrackerContext)
    Private neuraldataaggregators(998) As ObjectDataAggregator
    ''' <summary>
    ''' 1 while neuralanonymsourcelists holds a usable list for the device; both mediasamplehandler
    ''' and NeuralImageCallback check this flag before touching the list.
    ''' </summary>
    Private neuralanonymactive(998) As Integer
    Private neuralanonymsourcelists(998) As AnonymSourceList

    ''' <summary>
    ''' Incremented for each OpenFileStream call, so every file stream gets its own session number.
    ''' </summary>
    Private filesession As Long
    ''' <summary>
    ''' Index 0 set to 1 makes mediasamplehandler drop all samples; index 1 set to 1 makes decode
    ''' streams receive ForceSync instead of samples.
    ''' </summary>
    Private suspendstreamtypes(1) As Integer
    ''' <summary>
    ''' Set when type 0 resumes; the next mediatype 0 sample consumes it and forces a sync on every
    ''' stream of its channel.
    ''' </summary>
    Private suspendresyncall As Boolean
    ''' <summary>
    ''' JPEG encoder info and quality parameters handed to each FileMatrixStream; disposed in Close.
    ''' </summary>
    Private jpeginfo As ImageCodecInfo
    Private jpegparams As EncoderParameters
    Private jpegqualityparam As EncoderParameter
    Private helper As New NeuralHelper

    ''' <summary>
    ''' Stores shared services and key material for the per-channel MainCrypt encryptors, and
    ''' prepares the JPEG encoder used by file streams.
    ''' </summary>
    Public Sub New(timer As MainTimer, manager As GPUUnitManager, multicastport As Integer, rootpath As String, key128() As Byte, key192() As Byte, key256() As Byte)

        Me.globaltimer = timer
        Me.gpumanager = manager
        Me.matrixmulticastport = multicastport
        Me.matrixrootpath = rootpath
        Me.matrixkey128 = key128
        Me.matrixkey192 = key192
        Me.matrixkey256 = key256
        Me.openimageencoder("image/jpeg")

    End Sub

    ''' <summary>
    ''' type is a bit mask over seven network types, and 0 selects all of them. Example: type 5 sets
    ''' typemap(0) and typemap(2). Types that NeuralHelper.networkdepends marks as dependent are
    ''' left out of the mask, because they produce no separate result to wait for. Selecting type 2
    ''' enables retargeting. index is the network index used to read networktypemask, while device
    ''' settings are stored at deviceid - 1.
    ''' </summary>
    Public Sub SetNeuralOptions(index As Integer, deviceid As Short, type As Integer, threshold As Single, tracker As Integer, [dynamic] As Integer, colorconfig As Integer, options As Integer)

        Dim devicevar As Integer = deviceid - 1
        Dim typemap(6) As Boolean
        Dim maskvar As Integer
        Dim retargetvar As Integer
        For i As Integer = 0 To 6
            ' With type 0 every entry is True regardless of the bit test.
            typemap(i) = (type = 0) OrElse ((type >> i) And 1) = 1
        Next
        Me.neuraltypemap(devicevar) = typemap
        Me.neuralthresholds(devicevar) = threshold
        Me.neuraltrackers(devicevar).tracker = tracker
        Me.neuraltrackers(devicevar).dynamic = [dynamic]
        Me.neuralcolorconfig(devicevar) = colorconfig
        Me.neuraloptions(devicevar) = options

        For i As Integer = 0 To typemap.Length - 1
            If typemap(i) Then
                If Not NeuralHelper.networkdepends(i) Then
                    maskvar = maskvar Or (1 << i)
                End If
                If i = 2 Then
                    retargetvar = 1
                End If
            End If
        Next

        ' Only types that both this device selected and this network index serves are counted.
        ' Example: maskvar 0b111 with networktypemask(index) 0b101 gives resultmask 0b101, so
        ' typecount is 2.
        Dim resultmask As Integer = Me.networktypemask(index) And maskvar
        Dim typecount As Integer
        For i As Integer = 0 To 6
            If ((resultmask >> i) And 1) = 1 Then
                typecount += 1
            End If
        Next
        Me.neuraltypecount(devicevar) = typecount
        Me.neuralretarget(devicevar) = retargetvar

    End Sub

    ''' <summary>
    ''' Rebuilds the device's anonymization source list from neural sources that have both a zone
    ''' and an effect, and whose zone is found, closed and not excluded. Points and object lists are
    ''' copied into new lists, so later edits to the stores do not change active sources. If nothing
    ''' qualifies, only the active flag is cleared and the previous list stays in place unused.
    ''' </summary>
    Public Sub PrepareAnonymization(deviceid As Short, sourcestore As Dictionary(Of Integer, NeuralSource), zonestore As Dictionary(Of Integer, NeuralZone))

        If sourcestore Is Nothing OrElse sourcestore.Count = 0 OrElse zonestore Is Nothing OrElse zonestore.Count = 0 Then
            Me.neuralanonymactive(deviceid - 1) = 0
            Return
        End If

        Dim newsourcelist As New AnonymSourceList()
        Dim samplezone As NeuralZone = Nothing

        For Each kvp As KeyValuePair(Of Integer, NeuralSource) In sourcestore
            Dim samplesource As NeuralSource = kvp.Value
            If samplesource.sourcezone <> 0 AndAlso samplesource.sourceanonymeffect <> 0 Then
                If zonestore.TryGetValue(samplesource.sourcezone, samplezone) AndAlso samplezone.zoneclosed AndAlso Not samplezone.zoneexclude Then
                    Dim anonymsource As New AnonymSource() With {
                        .deviceid = deviceid,
                        .pointlist = New List(Of PointF)(samplezone.zonepoints),
                        .objectlist = New List(Of Integer)(samplesource.sourceobjectlist),
                        .reliability = samplesource.sourcereliabilityf,
                        .effect = samplesource.sourceanonymeffect,
                        .level = samplesource.sourceanonymlevel,
                        .delay = samplesource.sourceanonymdelay,
                        .inflate = samplesource.sourceanonyminflate
                       }
                    newsourcelist.Add(anonymsource)
                End If
            End If
        Next

        If newsourcelist.Count = 0 Then
            Me.neuralanonymactive(deviceid - 1) = 0
            Return
        End If

        ' The list is stored before the flag is set to 1, so code that sees the flag set finds the
        ' list in place.
        Me.neuralanonymsourcelists(deviceid - 1) = newsourcelist
        Me.neuralanonymactive(deviceid - 1) = 1

    End Sub

    ''' <summary>
    ''' Reports only the full suspension of type 0; decode-only suspension through type 1 is not
    ''' included.
    ''' </summary>
    Public Function IsSuspended() As Boolean

        Return Me.suspendstreamtypes(0) = 1

    End Function

    ''' <summary>
    ''' Registers a new TCP client. Under matrixhandle, it claims a free slot and opens a unicast
    ''' stream with a fresh connection id. After the lock is released, it sends that id as 8 bytes
    ''' from BitConverter, in machine byte order. The client has to present this id in
    ''' OpenUnicastStream before the stream is tied to any channel. Returns -1 when the client slot
    ''' cap is reached and 0 otherwise; send failures are ignored.
    ''' </summary>
    Public Function AddSocket(socket As Socket) As Integer

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.getstreamcontext(False)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return -1
        End If

        Dim stream As New UnicastMatrixStream(globaltimer) With {
            .netmanager = Me.netmanager
           }

        Dim id As Long = Me.updateconnectionid()

        ' A remote disconnect runs centralstreamdisconnectedhandler, which frees the slot for
        ' reuse and lowers the channel's stream count.
        AddHandler stream.Disconnected, AddressOf centralstreamdisconnectedhandler
        stream.Open(socket, id)
        Me.matrixstreams(context) = stream

        Me.matrixhandle.Set()

        Dim idbytes() As Byte = BitConverter.GetBytes(id)
        Dim sendstate As New cSendState() With {
            .socket = socket,
            .data = idbytes,
            .sent = 0
           }
        Try
            ' Asynchronous send; sendcallback resumes the send if fewer than 8 bytes went out.
            socket.BeginSend(idbytes, 0, 8, SocketFlags.None, AddressOf Me.sendcallback, sendstate)
        Catch ex As Exception
        End Try

        Return 0

    End Function

    ''' <summary>
    ''' Websocket version of AddSocket. The stream is stored in websocket.userobject so
    ''' RemoveWebSocket can find it later, and the connection id is queued as text rather than as
    ''' raw bytes. No Disconnected handler is added here; RemoveWebSocket handles teardown.
    ''' </summary>
    Public Function AddWebSocket(websocket As StateWebSocket) As Integer

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.getstreamcontext(False)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return -1
        End If

        Dim stream As New WebSocketMatrixStream(globaltimer) With {
            .websocketserver = Me.websocketserver
           }
        websocket.userobject = stream

        Dim id As Long = Me.updateconnectionid()

        stream.Open(websocket, id)
        Me.matrixstreams(context) = stream

        Me.matrixhandle.Set()

        Me.websocketserver.QueueRawText(websocket, solrenor.Converter.ToString(id))

        Return 0

    End Function

    ''' <summary>
    ''' Does nothing for websockets that never got a stream. Passing 1 as the stream argument makes
    ''' the disconnect handler skip RemoveHandler.
    ''' </summary>
    Public Sub RemoveWebSocket(websocket As StateWebSocket)

        If websocket.userobject Is Nothing Then
            Return
        End If

        Me.centralstreamdisconnectedhandler(DirectCast(websocket.userobject, WebSocketMatrixStream), 1)

    End Sub

    ''' <summary>
    ''' Shutdown: releases the shared mutex, closes connected streams, then, for every device whose
    ''' channel was ever opened, marks it closed and closes both encryptors under both channel
    ''' handles. Once the closed flag is set, mediasamplehandler drops later samples instead of
    ''' using the closed encryptors. matrixhandle is not taken here.
    ''' </summary>
    Public Sub Close()

        Me.sharedmutex.ReleaseWait()

        For i As Integer = 0 To Me.matrixstreams.Length - 1
            ' For an empty slot the null-conditional yields Nothing, which the If treats as False.
            If Me.matrixstreams(i)?.connected Then
                Me.matrixstreams(i).Close()
            End If
        Next

        For i As Integer = 0 To 998
            If Me.matrixchannelhandles(i, 0) IsNot Nothing Then
                Me.matrixchannelwaitboth(i)
                Me.matrixchannelclosed(i) = 1
                Me.matrixencryptors(i, 0).Close()
                Me.matrixencryptors(i, 1).Close()
                Me.matrixchannelsetboth(i)
            End If
        Next

        Me.closeimageencoder()

    End Sub

    ''' <summary>
    ''' Keeps only the newest 20 JSON strings on channel 0 of the device. jsondatacount grows on
    ''' every call, even when the oldest entry is dropped, so it counts strings received rather than
    ''' strings held. OpenChannel must have run, or the handle is Nothing.
    ''' </summary>
    Public Sub PassJSONData(deviceid As Short, data As String)

        Dim devicevar As Integer = deviceid - 1
        Me.matrixchannelhandles(devicevar, 0).WaitOne()
        With Me.matrixchannels(devicevar, 0)
            .jsondatalist.Add(data)
            .jsondatacount += 1
            If .jsondatalist.Count > 20 Then
                .jsondatalist.RemoveAt(0)
            End If
        End With
        Me.matrixchannelhandles(devicevar, 0).Set()

    End Sub

    ''' <summary>
    ''' Per-device resources are created the first time only and survive later CloseChannel and
    ''' OpenChannel calls. The two channel objects, by contrast, are replaced on every call, so an
    ''' earlier channel's stream list and parser references are not carried over. The replacement
    ''' happens under both channel handles, so mediasamplehandler never sees a half-built pair.
    ''' </summary>
    Public Sub OpenChannel(deviceid As Short, encryptionstatus As Integer)

        If Me.matrixchannellocktables(deviceid - 1) Is Nothing Then
            ' 2001 entries, so group ids 0 to 2000 are valid in UpdateGroupLocks and
            ' isstreamlocked.
            Me.matrixchannellocktables(deviceid - 1) = New Integer(2000) {}
        End If

        If Me.matrixchannellockmaps(deviceid - 1) Is Nothing Then
            Me.matrixchannellockmaps(deviceid - 1) = New Dictionary(Of Integer, Integer)()
        End If

        If Me.matrixchannelhandles(deviceid - 1, 0) Is Nothing Then
            Me.matrixchannelhandles(deviceid - 1, 0) = New Threading.AutoResetEvent(True)
        End If

        If Me.matrixchannelhandles(deviceid - 1, 1) Is Nothing Then
            Me.matrixchannelhandles(deviceid - 1, 1) = New Threading.AutoResetEvent(True)
        End If

        If Me.matrixchannelqueues(deviceid - 1, 0) Is Nothing Then
            Me.matrixchannelqueues(deviceid - 1, 0) = New Queue(Of MediaSample)()
        End If

        If Me.matrixchannelqueues(deviceid - 1, 1) Is Nothing Then
            Me.matrixchannelqueues(deviceid - 1, 1) = New Queue(Of MediaSample)()
        End If

        If Me.matrixencryptors(deviceid - 1, 0) Is Nothing Then
            Me.matrixencryptors(deviceid - 1, 0) = New MainCrypt(Me.matrixkey128, Me.matrixkey192, Me.matrixkey256)
        End If

        If Me.matrixencryptors(deviceid - 1, 1) Is Nothing Then
            Me.matrixencryptors(deviceid - 1, 1) = New MainCrypt(Me.matrixkey128, Me.matrixkey192, Me.matrixkey256)
        End If

        If Me.neuralobjecttrackers(deviceid - 1, 0) Is Nothing Then
            For i As Integer = 0 To 6
                Me.neuralobjecttrackers(deviceid - 1, i) = New Dictionary(Of Integer, TrackerContext)()
            Next
        End If

        If Me.neuraldataaggregators(deviceid - 1) Is Nothing Then
            Me.neuraldataaggregators(deviceid - 1) = New ObjectDataAggregator()
        End If

        Me.matrixchannelwaitboth(deviceid - 1)
        Me.matrixchannels(deviceid - 1, 0) = New BaseMatrixChannel() With {
            .open = True,
            .encryptionstatus = encryptionstatus
           }
        Me.matrixchannels(deviceid - 1, 1) = New BaseMatrixChannel() With {
            .open = True,
            .encryptionstatus = encryptionstatus
           }
        Me.matrixchannelsetboth(deviceid - 1)

    End Sub

    ''' <summary>
    ''' Unhooks every parser from mediasamplehandler and marks both channels closed, under
    ''' matrixhandle. When finalclose is False, it also closes connected streams up to each
    ''' channel's streamindex and re-evaluates parser attachment on the reset channels. Returns at
    ''' once if the device's channel was never opened.
    ''' </summary>
    Public Sub CloseChannel(deviceid As Short, finalclose As Boolean)

        Me.matrixhandle.WaitOne()

        If Me.matrixchannels(deviceid - 1, 0) Is Nothing Then
            Me.matrixhandle.Set()
            Return
        End If

        For i As Integer = 0 To 1
            If Me.matrixchannels(deviceid - 1, i).mjpegparser IsNot Nothing Then
                RemoveHandler Me.matrixchannels(deviceid - 1, i).mjpegparser.SampleReceived, AddressOf Me.mediasamplehandler
            End If
            If Me.matrixchannels(deviceid - 1, i).rtspparser IsNot Nothing Then
                RemoveHandler Me.matrixchannels(deviceid - 1, i).rtspparser.SampleReceived, AddressOf Me.mediasamplehandler
            End If
            If Me.matrixchannels(deviceid - 1, i).onvifrtspparser IsNot Nothing Then
                RemoveHandler Me.matrixchannels(deviceid - 1, i).onvifrtspparser.SampleReceived, AddressOf Me.mediasamplehandler
            End If
            If Me.matrixchannels(deviceid - 1, i).captureparser IsNot Nothing Then
                RemoveHandler Me.matrixchannels(deviceid - 1, i).captureparser.SampleReceived, AddressOf Me.mediasamplehandler
            End If
            If Me.matrixchannels(deviceid - 1, i).fileparser IsNot Nothing Then
                RemoveHandler Me.matrixchannels(deviceid - 1, i).fileparser.SampleReceived, AddressOf Me.mediasamplehandler
            End If
            If Me.matrixchannels(deviceid - 1, i).audioparser IsNot Nothing Then
                RemoveHandler Me.matrixchannels(deviceid - 1, i).audioparser.SampleReceived, AddressOf Me.mediasamplehandler
            End If
            Me.matrixchannels(deviceid - 1, i).open = False
        Next

        If finalclose = False Then
            ' streamindex is the last used index of the channel's streams array, so both loops
            ' include it.
            Dim index0 As Integer = Me.matrixchannels(deviceid - 1, 0).streamindex
            For i As Integer = 0 To index0
                If Me.matrixchannels(deviceid - 1, 0).streams(i).connected Then
                    Me.matrixchannels(deviceid - 1, 0).streams(i).Close()
                End If
            Next
            Dim index1 As Integer = Me.matrixchannels(deviceid - 1, 1).streamindex
            For i As Integer = 0 To index1
                If Me.matrixchannels(deviceid - 1, 1).streams(i).connected Then
                    Me.matrixchannels(deviceid - 1, 1).streams(i).Close()
                End If
            Next
        End If

        Me.matrixchannels(deviceid - 1, 0).Reset()
        Me.matrixchannels(deviceid - 1, 1).Reset()

        If finalclose = False Then
            Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, 0))
            Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, 1))
        End If

        Me.matrixhandle.Set()

    End Sub

    ''' <summary>
    ''' Each overload stores one parser kind, records a parsertype code from 0 to 4, and subscribes
    ''' mediasamplehandler. The parser is not attached here; managedeviceconnection attaches it when
    ''' persistence or demand calls for it. OpenChannel must have created the channel first. This
    ''' overload uses parsertype 0.
    ''' </summary>
    Public Sub SetVideoParserReference(deviceid As Short, streamindex As Integer, mjpgparser As cMJPEGParser)

        Me.matrixchannels(deviceid - 1, streamindex).mjpegparser = mjpgparser
        Me.matrixchannels(deviceid - 1, streamindex).parsertype = 0
        AddHandler Me.matrixchannels(deviceid - 1, streamindex).mjpegparser.SampleReceived, AddressOf Me.mediasamplehandler

    End Sub

    ''' <summary>
    ''' parsertype 1; managedeviceconnection detaches this parser with Detach(False).
    ''' </summary>
    Public Sub SetVideoParserReference(deviceid As Short, streamindex As Integer, rtspparser As BaseRTSPParser)

        Me.matrixchannels(deviceid - 1, streamindex).rtspparser = rtspparser
        Me.matrixchannels(deviceid - 1, streamindex).parsertype = 1
        AddHandler Me.matrixchannels(deviceid - 1, streamindex).rtspparser.SampleReceived, AddressOf Me.mediasamplehandler

    End Sub

    ''' <summary>
    ''' parsertype 2, which selects onvifrtspparser in managedeviceconnection.
    ''' </summary>
    Public Sub SetVideoParserReference(deviceid As Short, streamindex As Integer, onvifrtspparser As ONVIFRTSPParser)

        Me.matrixchannels(deviceid - 1, streamindex).onvifrtspparser = onvifrtspparser
        Me.matrixchannels(deviceid - 1, streamindex).parsertype = 2
        AddHandler Me.matrixchannels(deviceid - 1, streamindex).onvifrtspparser.SampleReceived, AddressOf Me.mediasamplehandler

    End Sub

    ''' <summary>
    ''' parsertype 3, which selects captureparser in managedeviceconnection.
    ''' </summary>
    Public Sub SetVideoParserReference(deviceid As Short, streamindex As Integer, captureparser As CaptureParser)

        Me.matrixchannels(deviceid - 1, streamindex).captureparser = captureparser
        Me.matrixchannels(deviceid - 1, streamindex).parsertype = 3
        AddHandler Me.matrixchannels(deviceid - 1, streamindex).captureparser.SampleReceived, AddressOf Me.mediasamplehandler

    End Sub

    ''' <summary>
    ''' parsertype 4, which selects fileparser in managedeviceconnection.
    ''' </summary>
    Public Sub SetVideoParserReference(deviceid As Short, streamindex As Integer, fileparser As FileParser)

        Me.matrixchannels(deviceid - 1, streamindex).fileparser = fileparser
        Me.matrixchannels(deviceid - 1, streamindex).parsertype = 4
        AddHandler Me.matrixchannels(deviceid - 1, streamindex).fileparser.SampleReceived, AddressOf Me.mediasamplehandler

    End Sub

    ''' <summary>
    ''' Leaves parsertype unchanged; the audio parser is attached and detached together with
    ''' whichever video parser is selected.
    ''' </summary>
    Public Sub SetAudioParserReference(deviceid As Short, streamindex As Integer, audioparser As cAudioParser)

        Me.matrixchannels(deviceid - 1, streamindex).audioparser = audioparser
        AddHandler Me.matrixchannels(deviceid - 1, streamindex).audioparser.SampleReceived, AddressOf Me.mediasamplehandler

    End Sub

    ''' <summary>
    ''' A positive persistence keeps the parsers of both channels attached whatever the stream
    ''' count; 0 or less lets them detach when demand ends. Re-evaluating at once applies the change
    ''' without waiting for a stream to open or close.
    ''' </summary>
    Public Sub SetParserPersistence(deviceid As Short, parserpersistence As Integer)

        Me.matrixhandle.WaitOne()
        Me.matrixchannels(deviceid - 1, 0).parserpersistence = parserpersistence
        Me.matrixchannels(deviceid - 1, 1).parserpersistence = parserpersistence
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, 0))
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, 1))
        Me.matrixhandle.Set()

    End Sub

    ''' <summary>
    ''' Binds a client stream, registered earlier by AddSocket under connectionid, to one channel of
    ''' a device. mediastreamcount is raised before managedeviceconnection so the parser attaches if
    ''' it was idle. Returns False, with nothing changed, when the id is unknown or the client has
    ''' disconnected.
    ''' </summary>
    Public Function OpenUnicastStream(groupid As Integer, deviceid As Short, streamindex As Integer, connectionid As Long, framerate As Double, streamfps As Integer) As Boolean

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.checkstreamcontext(connectionid)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return False
        End If

        Dim stream As BaseMatrixStream
        stream = Me.matrixstreams(context)
        If stream.connected = False Then
            Me.matrixhandle.Set()
            Return False
        End If

        Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount += 1
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))

        Me.matrixstreams(context).Update(Me.matrixchannels(deviceid - 1, streamindex), 0, groupid, deviceid, framerate, 0)

        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(context))

        Me.matrixhandle.Set()

        Return True

    End Function

    ''' <summary>
    ''' Same as OpenUnicastStream for websocket clients, and also stores the internal id and the
    ''' action and JSON permissions. mediasamplehandler reads userallowjson to forward channel JSON;
    ''' ApplySecurity later rewrites userallowaction.
    ''' </summary>
    Public Function OpenWebSocketStream(internalid As Long, groupid As Integer, deviceid As Short, streamindex As Integer, connectionid As Long, framerate As Double, streamfps As Integer, allowaction As Boolean, allowjson As Boolean) As Boolean

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.checkstreamcontext(connectionid)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return False
        End If

        Dim stream As BaseMatrixStream
        stream = Me.matrixstreams(context)
        If stream.connected = False Then
            Me.matrixhandle.Set()
            Return False
        End If

        Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount += 1
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))

        Me.matrixstreams(context).Update(Me.matrixchannels(deviceid - 1, streamindex), internalid, groupid, deviceid, framerate, 0)
        Me.matrixstreams(context).userallowaction = allowaction
        Me.matrixstreams(context).userallowjson = allowjson

        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(context))

        Me.matrixhandle.Set()

        Return True

    End Function

    ''' <summary>
    ''' Creates a UDP sender connected to the multicast address chosen by server, device and stream
    ''' index, picked by streamfps. The port is the configured base port plus an offset. An
    ''' interface string that does not parse is ignored, as are socket option and connect errors.
    ''' The slot is recorded under MEDIAPRIMARYMULTICAST + streamfps so CloseMulticastStream can
    ''' find it.
    ''' </summary>
    Public Function OpenMulticastStream(serverid As Short, deviceid As Short, streamindex As Integer, framerate As Double, streamfps As Integer, forceinterface As String) As Boolean

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.getstreamcontext(False)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return False
        End If

        Dim stream As New MulticastMatrixStream(globaltimer) With {
            .netmanager = Me.netmanager
           }

        Dim sock As New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Dgram, System.Net.Sockets.ProtocolType.Udp)
        Dim ep As New System.Net.IPEndPoint(System.Net.IPAddress.Parse(CommonShared.GetMulticastAddressesIPv4(serverid, deviceid, streamindex)(streamfps)), Me.matrixmulticastport + CommonShared.GetMulticastPortOffset(deviceid, streamindex, streamfps))
        If forceinterface <> "" Then
            Dim forceaddress As System.Net.IPAddress
            Try
                forceaddress = System.Net.IPAddress.Parse(forceinterface)
            Catch ex As Exception
                forceaddress = Nothing
            End Try
            If forceaddress IsNot Nothing Then
                Try
                    sock.SetSocketOption(System.Net.Sockets.SocketOptionLevel.IP, System.Net.Sockets.SocketOptionName.MulticastInterface, forceaddress.GetAddressBytes())
                Catch ex As Exception
                End Try
            End If
        End If
        Try
            sock.Connect(ep)
        Catch ex As Exception
        End Try
        stream.Open(sock)
        Me.matrixstreams(context) = stream

        Me.matrixchannels(deviceid - 1, streamindex).specialindices(RESERVEDSTREAM.MEDIAPRIMARYMULTICAST + streamfps) = context
        Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount += 1
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))

        Me.matrixstreams(context).Update(Me.matrixchannels(deviceid - 1, streamindex), 0, 0, deviceid, framerate, 0)

        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(context))

        Me.matrixhandle.Set()

        Return True

    End Function

    ''' <summary>
    ''' Starts an image export stream bound to one channel, sharing this class's JPEG encoder
    ''' settings. The stream adds to mediastreamcount, so the parser stays attached until
    ''' exportedhandler lowers the count when the export completes.
    ''' </summary>
    Public Function OpenFileStream(serverid As Short, deviceid As Short, streamindex As Integer, imageid As String, imagenumber As Integer, imagedelay As Integer, userdata As Object) As Boolean

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.getstreamcontext(False)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return False
        End If

        Me.filesession += 1
        Dim stream As New FileMatrixStream(globaltimer, Me.gpumanager, Me.filesession, serverid, imageid, imagenumber, imagedelay, Me.matrixrootpath, userdata)
        stream.SetEncoder(Me.jpeginfo, Me.jpegparams)
        stream.netmanager = Me.netmanager
        AddHandler stream.Exported, AddressOf Me.exportedhandler
        Me.matrixstreams(context) = stream

        Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount += 1
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))

        DirectCast(Me.matrixstreams(context), FileMatrixStream).Update(Me.matrixchannels(deviceid - 1, streamindex), deviceid, 0, 0)

        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(context))

        Me.matrixhandle.Set()

        Return True

    End Function

    ''' <summary>
    ''' Finds the stream through the slot saved by OpenMulticastStream. The count is lowered only if
    ''' the stream was still connected, so a repeated close does not lower it twice.
    ''' </summary>
    Public Sub CloseMulticastStream(deviceid As Short, streamindex As Integer, streamfps As Integer)

        Me.matrixhandle.WaitOne()

        Dim context As Integer = Me.matrixchannels(deviceid - 1, streamindex).specialindices(RESERVEDSTREAM.MEDIAPRIMARYMULTICAST + streamfps)
        If context = -1 Then
            Me.matrixhandle.Set()
            Return
        End If

        Dim stream As BaseMatrixStream
        stream = Me.matrixstreams(context)
        Dim close As Integer
        If stream IsNot Nothing AndAlso stream.connected Then
            stream.Close()
            close = 1
        End If

        If close = 1 Then
            Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount -= close
            Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))
        End If

        Me.matrixhandle.Set()

    End Sub

    ''' <summary>
    ''' context is a recorder index, which picks both the recorder and the reserved record and
    ''' buffer slots. Missing record or buffer streams are created on demand, then both are updated
    ''' under both channel handles. flushstream 1 pushes the record stream through forceedit =
    ''' Long.MaxValue; flushstream 2 pushes the buffer stream through forceexport = Long.MaxValue.
    ''' Each request is cancelled when the target stream has no delay, and for 2 only when the
    ''' buffer is also a dry run.
    ''' </summary>
    Public Sub UpdateRecordStreams(context As Integer, deviceid As Short, framerate() As Double, ishigh() As Integer, preframerate() As Double, preishigh() As Integer, preduration As Integer, recordaudio As Integer, flushstream As Integer, eventlist As SortedList(Of Integer, Integer))

        Me.matrixhandle.WaitOne()

        For i As Integer = 0 To 1
            If Me.matrixchannels(deviceid - 1, i).specialindices(RESERVEDSTREAM.MEDIARECORDFIRST + context) = -1 Then
                ' getstreamcontext(True) inside these helpers is not capped, so creating these
                ' streams does not fail for lack of slots.
                Me.openrecordstreamcore(context, deviceid, i)
            End If
            If Me.matrixchannels(deviceid - 1, i).specialindices(RESERVEDSTREAM.MEDIABUFFERFIRST + context) = -1 Then
                Me.openbufferstreamcore(context, deviceid, i)
            End If
            Me.matrixchannels(deviceid - 1, i).mediarecordframerates(context) = framerate(i)
            Me.matrixchannels(deviceid - 1, i).mediabufferframerates(context) = preframerate(i)
            Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, i))
        Next

        Me.matrixchannelwaitboth(deviceid - 1)

        For i As Integer = 0 To 1
            Dim contextrecord As Integer = Me.matrixchannels(deviceid - 1, i).specialindices(RESERVEDSTREAM.MEDIARECORDFIRST + context)
            Dim contextbuffer As Integer = Me.matrixchannels(deviceid - 1, i).specialindices(RESERVEDSTREAM.MEDIABUFFERFIRST + context)
            Dim recordstream As RecordMatrixStream = DirectCast(Me.matrixstreams(contextrecord), RecordMatrixStream)
            Dim bufferstream As RecordMatrixStream = DirectCast(Me.matrixstreams(contextbuffer), RecordMatrixStream)
            Dim forceedit As Long = -1
            Dim forceexport As Long = -1
            Dim flushvar As Integer = flushstream
            If flushvar = 1 AndAlso recordstream.streamdelay = 0 Then
                flushvar = 0
            End If
            If flushvar = 2 AndAlso bufferstream.streamdelay = 0 AndAlso bufferstream.streamdryrun Then
                flushvar = 0
            End If
            If flushvar = 1 Then
                forceedit = Long.MaxValue
                forceexport = 0
            ElseIf flushvar = 2 Then
                forceedit = 0
                forceexport = Long.MaxValue
            End If
            ' When flushing the buffer on stream index 0, the record stream gets framerate -1, and
            ' the buffer stream takes the record framerate and quality with its last flag False.
            ' Example: flushstream 2 with buffer delay 5 gives forceedit 0 and forceexport
            ' Long.MaxValue; index 0 takes this branch, and index 1 takes the normal branch with
            ' the same force values.
            If flushvar = 2 AndAlso i = 0 Then
                recordstream.Update(Me.matrixchannels(deviceid - 1, i), deviceid, -1, 0, 0, preduration, False, forceedit, eventlist)
                bufferstream.Update(Me.matrixchannels(deviceid - 1, i), deviceid, framerate(i), ishigh(i), recordaudio, preduration, False, forceexport, eventlist)
            Else
                recordstream.Update(Me.matrixchannels(deviceid - 1, i), deviceid, framerate(i), ishigh(i), recordaudio, preduration, False, forceedit, eventlist)
                bufferstream.Update(Me.matrixchannels(deviceid - 1, i), deviceid, preframerate(i), preishigh(i), recordaudio, preduration, True, forceexport, eventlist)
            End If
        Next

        Me.matrixchannelsetboth(deviceid - 1)

        Me.matrixhandle.Set()

    End Sub

    ''' <summary>
    ''' Adds, rebuilds or removes one decode registration per stream index in slot VIDEODECODE1 +
    ''' decodeindex. A decodeframerate of -1 unregisters decodereason. A missing stream is created
    ''' only when a rate is given. An existing stream whose decode type, GPU use or CUDA index
    ''' differs is closed and rebuilt in the same slot. decodereason 1 to 4 chooses the plate,
    ''' motion, neural or wagon-number callback.
    ''' </summary>
    Public Sub UpdateDecodeStreams(deviceid As Short, decodereason As Integer, decodeframerate() As Double, bitmapframerate() As Double, ishigh() As Integer, usegpu() As Integer, type As DECODETYPE, cudaindex As Integer, decodeindex As Integer)

        Dim setposition As Integer = RESERVEDSTREAM.VIDEODECODE1 + decodeindex

        ' A rate of 10000 is replaced by 0 before use; the caller's array is changed in place.
        If decodeframerate(0) = 10000 Then
            decodeframerate(0) = 0
        End If

        If decodeframerate(1) = 10000 Then
            decodeframerate(1) = 0
        End If

        Me.matrixhandle.WaitOne()

        For i As Integer = 0 To 1
            Dim context As Integer = Me.matrixchannels(deviceid - 1, i).specialindices(setposition)
            If context = -1 AndAlso decodeframerate(i) = -1 Then
                Continue For
            End If
            Dim created As Boolean = False
            If context = -1 Then
                created = True
                context = Me.openvideodecodestreamcore(-1, deviceid, i, usegpu(i), type, cudaindex, decodeindex)
            End If
            Dim stream As DecodeMatrixStream = DirectCast(Me.matrixstreams(context), DecodeMatrixStream)
            If stream IsNot Nothing AndAlso stream.connected Then
                If created = False AndAlso decodeframerate(i) > -1 Then
                    If type <> stream.decodetype OrElse usegpu(i) <> stream.GetGPUUseGPU() OrElse cudaindex <> stream.GetGPUIndex() Then
                        stream.Close()
                        ' Passing the existing slot makes openvideodecodestreamcore reuse it
                        ' without counting the stream a second time.
                        Me.openvideodecodestreamcore(context, deviceid, i, usegpu(i), type, cudaindex, decodeindex)
                        stream = DirectCast(Me.matrixstreams(context), DecodeMatrixStream)
                    End If
                End If
                If decodeframerate(i) = -1 Then
                    ' The stream is closed and its slot and count released only when
                    ' UnregisterDecodeCallback returns True.
                    If stream.UnregisterDecodeCallback(decodereason) Then
                        stream.Close()
                        Me.matrixchannels(deviceid - 1, i).specialindices(setposition) = -1
                        Me.matrixchannels(deviceid - 1, i).mediastreamcount -= 1
                        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, i))
                    End If
                Else
                    Dim callback As BaseMatrixStream.DecodeAction = Nothing
                    Select Case decodereason
                        Case 1
                            callback = AddressOf Me.decodelicenseplatecallback
                        Case 2
                            callback = AddressOf Me.decodeservermotioncallback
                        Case 3
                            callback = AddressOf Me.decodeneuralcallback
                        Case 4
                            callback = AddressOf Me.decodewagonnumbercallback
                    End Select
                    stream.RegisterDecodeCallback(decodereason, decodeframerate(i), bitmapframerate(i), ishigh(i), callback)
                End If
            End If
        Next

        Me.matrixhandle.Set()

    End Sub

    ''' <summary>
    ''' Adds a DLNA client stream to an open channel. The shared mutex is tried first, so the call
    ''' returns False instead of blocking, and it also returns False if the channel is missing or
    ''' closed. A system slot is used, so the client cap does not apply.
    ''' </summary>
    Public Function OpenDLNAStream(deviceid As Short, streamindex As Integer, socket As Socket) As Boolean

        If Not Me.sharedmutex.TryEnter() Then
            Return False
        End If

        Me.matrixhandle.WaitOne()

        If Me.matrixchannels(deviceid - 1, streamindex) Is Nothing OrElse Me.matrixchannels(deviceid - 1, streamindex).open = False Then
            Me.matrixhandle.Set()
            Me.sharedmutex.Leave()
            Return False
        End If

        Dim context As Integer = Me.getstreamcontext(True)
        Dim stream As New DLNAMatrixStream(Me.globaltimer)
        AddHandler stream.Disconnected, AddressOf Me.centralstreamdisconnectedhandler
        stream.Open(socket)
        Me.matrixstreams(context) = stream

        Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount += 1
        Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))

        Me.matrixstreams(context).Update(Me.matrixchannels(deviceid - 1, streamindex), 0, 0, deviceid, 0, 0)

        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(context))

        Me.matrixhandle.Set()

        Me.sharedmutex.Leave()

        Return True

    End Function

    ''' <summary>
    ''' Rechecks camera permissions for client streams of type 1 that carry a user id. A positive
    ''' userinternalid limits the check to that user; 0 or less rechecks every user. Streams whose
    ''' user is not in clientdictionary are left as they are. Losing View permission closes the
    ''' stream; the Action permission is copied to the stream every time.
    ''' </summary>
    Public Sub ApplySecurity(clientdictionary As Dictionary(Of Long, BaseClientContext), userinternalid As Long)

        Dim client As BaseClientContext = Nothing

        Me.matrixhandle.WaitOne()

        For i As Integer = 0 To Me.matrixstreamindex
            If Me.matrixstreams(i) IsNot Nothing AndAlso Me.matrixstreams(i).streamtype = 1 AndAlso Me.matrixstreams(i).userinternalid <> 0 Then
                If userinternalid > 0 AndAlso userinternalid <> Me.matrixstreams(i).userinternalid Then
                    Continue For
                End If
                If clientdictionary.TryGetValue(Me.matrixstreams(i).userinternalid, client) Then
                    Dim deviceid As Short = Me.matrixstreams(i).GetDevice()
                    If client.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.View, Nothing) = False Then
                        Me.matrixstreams(i).Close()
                    End If
                    Me.matrixstreams(i).userallowaction = client.GetCameraPermission(deviceid, SecurityCommon.CameraPermissions.Action, Nothing)
                End If
            End If
        Next

        Me.matrixhandle.Set()

    End Sub

    ''' <summary>
    ''' lockdata is a comma-separated list of group ids. Each id raises its counter when lock is
    ''' True and lowers it otherwise, with a floor of 0; an id listed twice counts twice. Returns
    ''' the groups still locked, separated by spaces. Example: locking "3,5" then unlocking "3"
    ''' returns "5". Returns an empty string if the device's channel was never opened.
    ''' </summary>
    Public Function UpdateGroupLocks(deviceid As Short, lockdata As String, ByVal lock As Boolean) As String

        If Me.matrixchannels(deviceid - 1, 0) Is Nothing Then
            Return ""
        End If

        Dim locktable() As Integer = Me.matrixchannellocktables(deviceid - 1)
        Dim lockmap As Dictionary(Of Integer, Integer) = Me.matrixchannellockmaps(deviceid - 1)

        Dim [set] As String() = lockdata.Split(New Char() {","c})
        Dim group As Integer

        Me.matrixchannelwaitboth(deviceid - 1)

        For i As Integer = 0 To [set].Length - 1
            group = solrenor.Converter.ToInteger([set](i))
            locktable(group) += If([lock], 1, -1)
            If locktable(group) < 0 Then
                locktable(group) = 0
            End If
            If locktable(group) > 0 Then
                lockmap(group) = locktable(group)
            Else
                lockmap.Remove(group)
            End If
        Next

        Me.matrixchannelsetboth(deviceid - 1)

        Dim resultlist As New System.Text.StringBuilder()
        For Each kvp As KeyValuePair(Of Integer, Integer) In lockmap
            resultlist.Append(solrenor.Converter.ToString(kvp.Key) + " ")
        Next

        If resultlist.Length > 0 Then
            resultlist.Length -= 1
        End If

        Return resultlist.ToString()

    End Function

    ''' <summary>
    ''' Index 0 stops all sample delivery; index 1 only holds back decode streams.
    ''' </summary>
    Public Sub SuspendStreams(Optional streamtype As Integer = 0)

        Me.suspendstreamtypes(streamtype) = 1

    End Sub

    ''' <summary>
    ''' Resuming type 0 also requests a sync on every stream, applied by the next mediatype 0
    ''' sample.
    ''' </summary>
    Public Sub ResumeStreams(Optional streamtype As Integer = 0)

        If streamtype = 0 Then
            Me.suspendresyncall = True
        End If
        Me.suspendstreamtypes(streamtype) = 0

    End Sub

    ''' <summary>
    ''' Turns one network's detections for one frame into ObjectData, with datatype 1 and the
    ''' frame's timestamps. Tracking is used only when state.track is nonzero. For usertype 0,
    ''' results from neuraltypecount networks are merged first, and nothing is raised until the set
    ''' is complete. Anonymization and retargeting also apply only to usertype 0. index is the
    ''' network index and type the global network type.
    ''' </summary>
    Public Sub NeuralImageCallback(index As Integer, type As Integer, state As ImageState, detectionlist As NeuralDetectionList)

        Dim deviceid As Short = state.deviceid
        Dim objectlist As New belnotec.ObjectData() With {
            .absolutetimestamp = state.absolutetimestamp,
            .relativetimestamp = state.relativetimestamp,
            .datatype = 1
           }

        If state.track = 0 Then
            Me.fillobjectdatanotracking(objectlist, detectionlist)
        Else
            Me.fillobjectdatawithtracking(deviceid, type, objectlist, detectionlist)
        End If

        Dim aggregatecount As Integer = 1
        If state.usertype = 0 Then
            aggregatecount = Me.neuraltypecount(deviceid - 1)
        End If

        If aggregatecount > 1 Then
            ' Nothing means other networks for this device have not yet reported; their data will
            ' be raised with a later call.
            objectlist = Me.neuraldataaggregators(deviceid - 1).PassData(type, objectlist, aggregatecount)
            If objectlist Is Nothing Then
                Return
            End If
        End If

        If state.usertype = 0 AndAlso Me.neuralanonymactive(deviceid - 1) > 0 Then
            Me.neuralanonymsourcelists(deviceid - 1).PassData(objectlist)
        End If

        If state.usertype = 0 Then
            ' Retargeting needs both the network index and the device's own setting, the latter
            ' enabled by selecting type 2.
            objectlist.retarget = (Me.networkretarget(index) = 1 AndAlso Me.neuralretarget(deviceid - 1) = 1)
        End If

        RaiseEvent ObjectData(-1, state.usertype, state.userid, state.deviceid, 101, objectlist, False)

    End Sub

    ''' <summary>
    ''' Completes the 8-byte connection id send started in AddSocket, resuming from the byte offset
    ''' already sent until all 8 are out. A failed EndSend ends the attempt silently.
    ''' </summary>
    Private Sub sendcallback(ar As IAsyncResult)

        Dim sendstate As cSendState = ar.AsyncState
        Try
            sendstate.sent += sendstate.socket.EndSend(ar)
        Catch ex As Exception
            Return
        End Try

        If sendstate.sent < 8 Then
            Try
                sendstate.socket.BeginSend(sendstate.data, sendstate.sent, 8 - sendstate.sent, SocketFlags.None, AddressOf Me.sendcallback, sendstate)
            Catch ex As Exception
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Returns the first slot that is empty or holds a disconnected stream, and raises
    ''' matrixstreamindex when a higher slot is used. When every slot is busy, the array grows by
    ''' STARTSTREAMS and the scan repeats. Example: 2000 busy slots grow to 4000 and slot 2000 is
    ''' returned. Client requests stop at -1 once the array reaches TOTALSTREAMS; system requests
    ''' keep growing. Callers must hold matrixhandle.
    ''' </summary>
    Private Function getstreamcontext(system As Boolean) As Integer

        Do
            For i As Integer = 0 To Me.matrixstreams.Length - 1
                If Me.matrixstreams(i) Is Nothing OrElse Me.matrixstreams(i).connected = False Then
                    If i > Me.matrixstreamindex Then
                        Me.matrixstreamindex = i
                    End If
                    Return i
                End If
            Next
            If system = False AndAlso Me.matrixstreams.Length >= TOTALSTREAMS Then
                Exit Do
            End If
            ReDim Preserve Me.matrixstreams(Me.matrixstreams.Length + STARTSTREAMS - 1)
        Loop

        Return -1

    End Function

    ''' <summary>
    ''' Linear scan up to matrixstreamindex; returns the first slot with that connection id,
    ''' connected or not, or -1.
    ''' </summary>
    Private Function checkstreamcontext(connectionid As Long) As Integer

        For i As Integer = 0 To Me.matrixstreamindex
            If Me.matrixstreams(i) IsNot Nothing AndAlso Me.matrixstreams(i).connectionid = connectionid Then
                Return i
            End If
        Next

        Return -1

    End Function

    ''' <summary>
    ''' Creates the record stream for recorder context on one channel and saves its slot under
    ''' MEDIARECORDFIRST + context. mediastreamcount is not changed here; managedeviceconnection
    ''' checks IsMediaRecordedOrBuffered separately. Runs under matrixhandle held by
    ''' UpdateRecordStreams.
    ''' </summary>
    Private Function openrecordstreamcore(context As Integer, deviceid As Short, streamindex As Integer) As Integer

        Dim freecontext As Integer = Me.getstreamcontext(True)
        Dim stream As New RecordMatrixStream(Me.globaltimer) With {
            .netmanager = Me.netmanager,
            .recorderindex = context,
            .recorder = Me.recorders(context)
           }
        Me.matrixstreams(freecontext) = stream
        Me.matrixchannels(deviceid - 1, streamindex).specialindices(RESERVEDSTREAM.MEDIARECORDFIRST + context) = freecontext
        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(freecontext))

        Return freecontext

    End Function

    ''' <summary>
    ''' Same as openrecordstreamcore for the pre-event buffer stream, saved under MEDIABUFFERFIRST +
    ''' context.
    ''' </summary>
    Private Function openbufferstreamcore(context As Integer, deviceid As Short, streamindex As Integer) As Integer

        Dim freecontext As Integer = Me.getstreamcontext(True)
        Dim stream As New RecordMatrixStream(Me.globaltimer) With {
            .netmanager = Me.netmanager,
            .recorderindex = context,
            .recorder = Me.recorders(context)
        }
        Me.matrixstreams(freecontext) = stream
        Me.matrixchannels(deviceid - 1, streamindex).specialindices(RESERVEDSTREAM.MEDIABUFFERFIRST + context) = freecontext
        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(freecontext))

        Return freecontext

    End Function

    ''' <summary>
    ''' index -1 claims a new slot, records it under VIDEODECODE1 + decodeindex and counts the
    ''' stream toward mediastreamcount. A given index rebuilds in place; created is then True, so
    ''' recording and counting are skipped because they were already done.
    ''' </summary>
    Private Function openvideodecodestreamcore(index As Integer, deviceid As Short, streamindex As Integer, usegpu As Integer, type As DECODETYPE, cudaindex As Integer, decodeindex As Integer) As Integer

        Dim created As Boolean
        If index > -1 Then
            created = True
        End If

        Dim setposition As Integer = RESERVEDSTREAM.VIDEODECODE1 + decodeindex

        If index = -1 Then
            index = Me.getstreamcontext(True)
        End If

        Dim stream As New DecodeMatrixStream(Me.globaltimer, type, Me.gpumanager, usegpu, cudaindex)
        Me.matrixstreams(index) = stream
        If created = False Then
            Me.matrixchannels(deviceid - 1, streamindex).specialindices(setposition) = index
            Me.matrixchannels(deviceid - 1, streamindex).mediastreamcount += 1
            Me.managedeviceconnection(Me.matrixchannels(deviceid - 1, streamindex))
        End If

        ' Binds the decode stream to the channel with framerate -1; actual rates come from
        ' RegisterDecodeCallback afterwards.
        Me.matrixstreams(index).Update(Me.matrixchannels(deviceid - 1, streamindex), 0, 0, deviceid, -1, 0)

        Me.addstreamtochannel(deviceid, streamindex, Me.matrixstreams(index))

        Return index

    End Function

    ''' <summary>
    ''' Decides whether the channel's parsers run. With positive persistence they are attached once
    ''' and never detached here. Otherwise they attach when any stream is counted or recording or
    ''' buffering is active, and detach when neither holds. Example: when the last unicast stream
    ''' disconnects and nothing records, mediastreamcount drops to 0 and the parser detaches. The
    ''' audio parser, if present, follows the video parser.
    ''' </summary>
    Private Sub managedeviceconnection(channel As BaseMatrixChannel)

        With channel
            If .parserpersistence > 0 Then
                If .mediaattached = False Then
                    Select Case .parsertype
                        Case Is = 0
                            .mjpegparser.Attach()
                        Case Is = 1
                            .rtspparser.Attach()
                        Case Is = 2
                            .onvifrtspparser.Attach()
                        Case Is = 3
                            .captureparser.Attach()
                        Case Is = 4
                            .fileparser.Attach()
                    End Select
                    .audioparser?.Attach()
                    .mediaattached = True
                End If
            Else
                ' Evaluated once, so the attach and detach checks below see the same recording
                ' state.
                Dim recordbuffermode As Boolean = .IsMediaRecordedOrBuffered()
                If .mediaattached = False Then
                    If .mediastreamcount > 0 OrElse recordbuffermode Then
                        Select Case .parsertype
                            Case Is = 0
                                .mjpegparser.Attach()
                            Case Is = 1
                                .rtspparser.Attach()
                            Case Is = 2
                                .onvifrtspparser.Attach()
                            Case Is = 3
                                .captureparser.Attach()
                            Case Is = 4
                                .fileparser.Attach()
                        End Select
                        .audioparser?.Attach()
                        .mediaattached = True
                    End If
                End If
                If .mediaattached AndAlso .mediastreamcount = 0 AndAlso recordbuffermode = False Then
                    Select Case .parsertype
                        Case Is = 0
                            .mjpegparser.Detach()
                        Case Is = 1
                            .rtspparser.Detach(False)
                        Case Is = 2
                            .onvifrtspparser.Detach()
                        Case Is = 3
                            .captureparser.Detach()
                        Case Is = 4
                            .fileparser.Detach()
                    End Select
                    .audioparser?.Detach()
                    .mediaattached = False
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Runs on a parser thread for each sample. It delivers the sample to every stream of the
    ''' channel under that channel's handle. While anonymization is active, streams of type 2 or
    ''' less receive only delayed samples carrying action lists, and other streams receive the live
    ''' sample. Locked groups, suspension and queue resets turn delivery into ForceSync calls.
    ''' </summary>
    Private Sub mediasamplehandler(deviceid As Short, streamindex As Integer, sample As MediaSample)

        ' Checked before any lock, so a suspended device does no queue or stream work at all.
        If Me.suspendstreamtypes(0) = 1 Then
            Return
        End If

        Dim resync As Boolean, newsamplevar As Boolean, clearqueue As Boolean
        ' Only mediatype 0 samples take the resync request, and clearing it at once means a single
        ' sample applies it.
        If sample.mediatype = 0 Then
            resync = Me.suspendresyncall
            Me.suspendresyncall = False
        End If

        Dim devicevar As Integer = deviceid - 1
        Me.matrixchannelhandles(devicevar, streamindex).WaitOne()

        ' After Close, the encryptors are closed and the sample is dropped.
        If Me.matrixchannelclosed(devicevar) = 1 Then
            Me.matrixchannelhandles(devicevar, streamindex).Set()
            Return
        End If

        Dim samplelist As New List(Of MediaSample) From {
            sample
           }
        Dim samplequeue As Queue(Of MediaSample) = Me.matrixchannelqueues(devicevar, streamindex)

        ' Each sample is queued, and queued samples at least maxsourcedelay older than the current
        ' one leave the queue. Mediatype 0 samples are rebuilt with the serialized action list for
        ' their timestamp. They are added to samplelist after the live sample. Example: with delay
        ' 2000, queue times 0 and 1000 and a new sample at 2500, only time 0 leaves, and
        ' samplelist becomes [2500, 0].
        If Me.neuralanonymactive(devicevar) > 0 Then
            newsamplevar = True
            Dim anonymsourcelist As AnonymSourceList = Me.neuralanonymsourcelists(devicevar)
            samplequeue.Enqueue(sample)
            ' At 1200 queued samples the queue is dropped instead of drained, and affected streams
            ' are resynced below.
            If samplequeue.Count < 1200 Then
                Do While samplequeue.Count > 0
                    Dim samplevar As Long = samplequeue.Peek.relativetimestamp
                    If sample.relativetimestamp - samplevar < anonymsourcelist.maxsourcedelay Then
                        Exit Do
                    End If
                    Dim dequeued As MediaSample = samplequeue.Dequeue()
                    If dequeued.mediatype = 0 Then
                        Dim actionlist As VideoActionList = anonymsourcelist.GetActionList(dequeued.relativetimestamp)
                        dequeued = MediaSample.FromSample(dequeued, actionlist.Serialize())
                    End If
                    samplelist.Add(dequeued)
                Loop
            Else
                samplequeue.Clear()
                clearqueue = True
            End If
        ElseIf samplequeue.Count > 0 Then
            samplequeue.Clear()
            clearqueue = True
        End If

        Dim channel As BaseMatrixChannel = Me.matrixchannels(devicevar, streamindex)
        Dim newsample As MediaSample
        Dim newsamplepresent As Boolean
        ' The first entry is the live sample; entries after it are delayed ones. newsamplepresent
        ' becomes True after the first entry.
        For Each matrixsample As MediaSample In samplelist
            newsample = Nothing
            For i As Integer = 0 To channel.streamindex
                With channel.streams(i)
                    If resync = True Then
                        .ForceSync()
                    End If
                    If .streamdecode AndAlso Me.suspendstreamtypes(1) = 1 Then
                        .ForceSync()
                    ElseIf .connected Then
                        ' constrain is True for streams that must wait for anonymized samples.
                        ' Such streams take entries only once newsamplepresent is True;
                        ' unconstrained streams take only the first, live entry. Example: a type 1
                        ' stream gets only time 0 in the earlier example, and a type 3 stream gets
                        ' only time 2500.
                        Dim constrain As Boolean = (newsamplevar AndAlso Not (.streamtype > 2))
                        If clearqueue AndAlso .streamtype <= 2 Then
                            .ForceSync()
                        End If
                        Dim finalsample As MediaSample = If(constrain = newsamplepresent, matrixsample, Nothing)
                        If finalsample IsNot Nothing Then
                            ' Streams of type above 1 ignore group locks; for the rest, a global
                            ' lock or a lock on their user group turns delivery into ForceSync.
                            If .streamtype > 1 OrElse Not Me.isstreamlocked(Me.matrixchannellocktables(devicevar), .usergroupid) Then
                                If .streamtype = 1 AndAlso .streamplain = False Then
                                    Dim encryptionstatus As Integer = channel.encryptionstatus
                                    ' newsample is reset for each entry of samplelist, so a sample
                                    ' is encrypted once and that result is shared by every
                                    ' encrypted stream of the channel.
                                    If encryptionstatus > 0 AndAlso newsample Is Nothing Then
                                        newsample = MediaSample.FromSample(finalsample)
                                        newsample.samplebuffer = Me.matrixencryptors(devicevar, streamindex).EncryptSampleData(finalsample.samplebuffer, finalsample.datasize, encryptionstatus, newsample.encryptsize, Nothing)
                                    End If
                                    .PassSample(If(newsample IsNot Nothing, newsample, finalsample))
                                Else
                                    .PassSample(finalsample)
                                    If .userallowjson Then
                                        .HandleJSON(channel.jsondatalist, channel.jsondatacount)
                                    End If
                                End If
                            Else
                                .ForceSync()
                            End If
                        End If
                    End If
                End With
            Next
            newsamplepresent = True
        Next

        Me.matrixchannelhandles(devicevar, streamindex).Set()

    End Sub

    ''' <summary>
    ''' Puts the stream into the channel's first empty or disconnected entry. If every entry is
    ''' busy, the array grows by one and streamindex moves to the new last index. Example: three
    ''' busy entries grow to four, and streamindex becomes 3. The channel handle is held so
    ''' mediasamplehandler never walks the list while it changes.
    ''' </summary>
    Private Sub addstreamtochannel(deviceid As Short, streamindex As Integer, matrixstream As BaseMatrixStream)

        Me.matrixchannelhandles(deviceid - 1, streamindex).WaitOne()

        Dim added As Boolean
        Dim streamlist() As BaseMatrixStream = Me.matrixchannels(deviceid - 1, streamindex).streams

        For i As Integer = 0 To streamlist.Length - 1
            If streamlist(i) Is Nothing Then
                streamlist(i) = matrixstream
                added = True
                Exit For
            End If
            If streamlist(i).connected = False Then
                streamlist(i) = matrixstream
                added = True
                Exit For
            End If
        Next

        If Not added Then
            Dim capacity As Integer = streamlist.Length
            ReDim Preserve Me.matrixchannels(deviceid - 1, streamindex).streams(capacity)
            Me.matrixchannels(deviceid - 1, streamindex).streamindex = capacity
            Me.matrixchannels(deviceid - 1, streamindex).streams(capacity) = matrixstream
            added = True
        End If

        Me.matrixchannelhandles(deviceid - 1, streamindex).Set()

    End Sub

    ''' <summary>
    ''' One-shot: the handler unsubscribes itself first. If the shared mutex cannot be entered,
    ''' neither the count change nor FileData happens. The count is lowered only while the channel
    ''' is still open, since a reset channel no longer tracks this stream.
    ''' </summary>
    Private Sub exportedhandler(sender As FileMatrixStream, path As String, userdata As Object)

        RemoveHandler sender.Exported, AddressOf Me.exportedhandler

        If Me.sharedmutex.TryEnter() Then

            Me.matrixhandle.WaitOne()
            If sender.matrixchannel.open Then
                sender.matrixchannel.mediastreamcount -= 1
                Me.managedeviceconnection(sender.matrixchannel)
            End If
            Me.matrixhandle.Set()

            RaiseEvent FileData(path, userdata)

            Me.sharedmutex.Leave()

        End If

    End Sub

    ''' <summary>
    ''' Marks the stream disconnected, so getstreamcontext and addstreamtochannel can reuse its
    ''' slots. It lowers the channel's stream count only for streams with streammediatypeset True on
    ''' an open channel. stream = 1 is passed by RemoveWebSocket and keeps the subscription; any
    ''' other value unsubscribes.
    ''' </summary>
    Private Sub centralstreamdisconnectedhandler(sender As BaseMatrixStream, stream As Integer)

        If stream <> 1 Then
            RemoveHandler sender.Disconnected, AddressOf Me.centralstreamdisconnectedhandler
        End If

        If Me.sharedmutex.TryEnter Then
            Me.matrixhandle.WaitOne()
            sender.connected = False
            If sender.streammediatypeset = False Then
                Me.matrixhandle.Set()
                Me.sharedmutex.Leave()
                Return
            End If
            If sender.matrixchannel.open Then
                sender.matrixchannel.mediastreamcount -= 1
                Me.managedeviceconnection(sender.matrixchannel)
            End If
            Me.matrixhandle.Set()
            Me.sharedmutex.Leave()
        End If

    End Sub

    ''' <summary>
    ''' Forwards the relative timestamp, sample and bitmap to lprengine; the other arguments are not
    ''' used.
    ''' </summary>
    Private Sub decodelicenseplatecallback(deviceid As Short, absolutetimestamp As Long, relativetimestamp As Long, imagesize As IntSize, sample As MediaSample, pointer As PointerState, bitmap As BufferState, gpucontext As Integer, videotype As SAMPLEVIDEOTYPE)

        Me.lprengine.PassBitmap(deviceid, relativetimestamp, sample, bitmap)

    End Sub

    ''' <summary>
    ''' Same as decodelicenseplatecallback, but forwards to uicengine.
    ''' </summary>
    Private Sub decodewagonnumbercallback(deviceid As Short, absolutetimestamp As Long, relativetimestamp As Long, imagesize As IntSize, sample As MediaSample, pointer As PointerState, bitmap As BufferState, gpucontext As Integer, videotype As SAMPLEVIDEOTYPE)

        Me.uicengine.PassBitmap(deviceid, relativetimestamp, sample, bitmap)

    End Sub

    ''' <summary>
    ''' Feeds the bitmap to the device's motion detector, timestamped with the current timer value
    ''' rather than the frame timestamp. The bitmap reference is released right after processing,
    ''' before results are read. A motion level item is raised on every frame; blob rectangles are
    ''' raised as ObjectData with datatype 2000 only when ExtractBlobs returns any.
    ''' </summary>
    Private Sub decodeservermotioncallback(deviceid As Short, absolutetimestamp As Long, relativetimestamp As Long, imagesize As IntSize, sample As MediaSample, pointer As PointerState, bitmap As BufferState, gpucontext As Integer, videotype As SAMPLEVIDEOTYPE)

        Me.motiondetectors(deviceid - 1).ProcessFrame(bitmap.bufferdata, Me.globaltimer.GetRelativeTimeStamp())
        bitmap.RemoveRef()

        Dim treshold As Integer
        Dim result As Integer
        Dim motionrectangles As List(Of Rectangle)

        Me.motiondetectors(deviceid - 1).GetMotionResults(treshold, result)
        Dim motion As ServerMotionItem = MetaItem.FromServerMotionData(result, treshold)
        Dim motionlist As New MetaItemList()
        motionlist.Add(motion)
        RaiseEvent MetaData(-1, deviceid, motionlist)

        motionrectangles = Me.motiondetectors(deviceid - 1).ExtractBlobs(40)
        ' A Nothing list makes the comparison Nothing, which the If treats as False.
        If motionrectangles?.Count > 0 Then
            Dim blobdata As New belnotec.ObjectData() With {
                .absolutetimestamp = absolutetimestamp,
                .relativetimestamp = relativetimestamp,
                .datatype = 2000
               }
            Me.fillobjectdata(blobdata, motionrectangles)
            RaiseEvent ObjectData(-1, 0, 0, deviceid, 100, blobdata, False)
        End If

    End Sub

    ''' <summary>
    ''' Runs the selected networks of this GPU context on one decoded frame. It returns at once when
    ''' SetNeuralOptions has not configured the device or the threshold is 0. Networks that are
    ''' missing or not selected are skipped. Network 0 gets the color configuration, network 1 gets
    ''' the options, and the rest get 0 for both.
    ''' </summary>
    Private Sub decodeneuralcallback(deviceid As Short, absolutetimestamp As Long, relativetimestamp As Long, imagesize As IntSize, sample As MediaSample, pointer As PointerState, bitmap As BufferState, gpucontext As Integer, videotype As SAMPLEVIDEOTYPE)

        Dim devicevar As Integer = deviceid - 1

        Dim typemap() As Boolean = Me.neuraltypemap(devicevar)
        Dim threshold As Single = Me.neuralthresholds(devicevar)
        Dim tracker As TrackerInfo = Me.neuraltrackers(devicevar)
        Dim colorconfig As Integer = Me.neuralcolorconfig(devicevar)
        Dim options As Integer = Me.neuraloptions(devicevar)

        If typemap Is Nothing OrElse threshold = 0.0F Then
            Return
        End If

        Dim nindex As Integer
        ' The four data slots are mapped back to global network types, the same mapping
        ' ObjectDataAggregator reverses.
        For i As Integer = 0 To 3
            nindex = NeuralHelper.networkdatatoglobalmap(i)
            Dim network As NeuralNetwork = Me.neuralnetworks(gpucontext, nindex)
            If network Is Nothing OrElse typemap(nindex) = False Then
                Continue For
            End If
            Dim colorvar As Integer = If(nindex = 0, colorconfig, 0)
            Dim extravar As Byte = 0
            Dim optionsvar As Integer = If(nindex = 1, options, 0)
            ' For network 0, extra bit 1 requests type 3 and bit 2 requests type 6. Example:
            ' typemap(3) and typemap(6) both True give extravar 3.
            If nindex = 0 Then
                If typemap(3) Then
                    extravar = &H1
                End If
                If typemap(6) Then
                    extravar = CByte(extravar Or &H2)
                End If
            End If
            If nindex = 1 AndAlso typemap(2) Then
                extravar = &H1
            End If
            network.ProcessImageData(deviceid, pointer, imagesize, threshold, tracker.tracker, tracker.dynamic, colorvar, extravar, optionsvar, absolutetimestamp, relativetimestamp, videotype)
        Next

    End Sub

    ''' <summary>
    ''' The first id comes from CommonShared.GetInitialValue(100), and later ids count up from it.
    ''' Callers hold matrixhandle, so two clients never receive the same id.
    ''' </summary>
    Private Function updateconnectionid() As Long

        If Me.remoteconnectionid = 0 Then
            Me.remoteconnectionid = CommonShared.GetInitialValue(100)
        Else
            Me.remoteconnectionid += 1
        End If

        Return Me.remoteconnectionid

    End Function

    ''' <summary>
    ''' Converts detections into TrackedObjects with id 0 and no path. The base point x is the box's
    ''' horizontal center. For extratype 4 the base point y is the vertical center; otherwise it
    ''' sits a tenth of the height above the bottom. Example: top 100, bottom 300 gives y = 300 - 20
    ''' = 280. CInt rounds halves to even, so a center of 12.5 becomes 12.
    ''' </summary>
    Private Sub fillobjectdatanotracking(data As belnotec.ObjectData, list As NeuralDetectionList)

        For i As Integer = 0 To list.Count - 1
            Dim detection As NeuralDetection = list.item(i)
            Dim trackedobject As New TrackedObject() With {
                .id = 0
               }
            trackedobject.classid = detection.classid
            trackedobject.confidencefloat = detection.objectconfidence
            trackedobject.boundingbox = IntRectangle.FromFloatData(detection.left, detection.top, detection.right, detection.bottom)
            trackedobject.basepoint.x = CInt((detection.left + detection.right) / 2.0F)
            Select Case detection.extratype
                Case 4
                    trackedobject.basepoint.y = CInt((detection.top + detection.bottom) / 2.0F)
                Case Else
                    trackedobject.basepoint.y = CInt(detection.bottom - (detection.bottom - detection.top) / 10.0F)
            End Select
            trackedobject.colors = detection.colors
            trackedobject.extratype = detection.extratype
            trackedobject.extradatafloat = detection.extradatafloat
            trackedobject.previewbitmapdata = detection.previewbitmapdata
            trackedobject.previewimagegood = detection.previewimagegood
            If detection.extratype = 4 Then
                trackedobject.orientedbox = IntOrientedBox.FromExtraData(detection.extradatafloat)
            ElseIf detection.extratype = 5 Then
                trackedobject.extratype = 0
                trackedobject.spacelist = New List(Of IntPoint)(detection.internalindex)
                For j As Integer = 0 To detection.internalindex - 1
                    trackedobject.spacelist.Add(New IntPoint(CInt(detection.extradatafloat(j * 2)), CInt(detection.extradatafloat(j * 2 + 1))))
                Next
            End If
            data.trackedobjects.Add(trackedobject)
        Next

    End Sub

    ''' <summary>
    ''' Like fillobjectdatanotracking, but detections with objectid &gt; 0 keep state across frames
    ''' in the device's trackers for this network type. Before detections are read, each path drops
    ''' points older than absolutetimestamp - 160000000, and trackers whose path empties are
    ''' removed. Class votes, move times and the path up to this frame are then copied into each
    ''' object.
    ''' </summary>
    Private Sub fillobjectdatawithtracking(deviceid As Short, type As Integer, data As belnotec.ObjectData, list As NeuralDetectionList)

        Dim trackers As Dictionary(Of Integer, TrackerContext) = Me.neuralobjecttrackers(deviceid - 1, type)

        Dim backdropstamp As Long = data.absolutetimestamp - 160000000L
        Dim trimcount As Integer
        Dim trimlist As List(Of Integer) = Nothing
        For Each kvp As KeyValuePair(Of Integer, TrackerContext) In trackers
            trimcount = 0
            With kvp.Value.trackpath
                For i As Integer = 0 To .Count - 1
                    If .Item(i).pointtimestamp >= backdropstamp Then
                        Exit For
                    End If
                    trimcount += 1
                Next
                If trimcount > 0 Then
                    .RemoveRange(0, trimcount)
                End If
                ' Only one further point is removed, so a path holding 40 points drops to 39 and
                ' is back to 40 after this frame's point is added.
                If .Count >= 40 Then
                    .RemoveAt(0)
                End If
                If .Count = 0 Then
                    ' Keys are collected first and removed after the loop, since the dictionary
                    ' cannot change while it is enumerated.
                    If trimlist Is Nothing Then
                        trimlist = New List(Of Integer)()
                    End If
                    trimlist.Add(kvp.Key)
                End If
            End With
        Next
        If trimlist IsNot Nothing Then
            For i As Integer = 0 To trimlist.Count - 1
                trackers.Remove(trimlist(i))
            Next
        End If

        For i As Integer = 0 To list.Count - 1
            Dim detection As NeuralDetection = list.item(i)
            Dim trackid As Integer = detection.objectid
            Dim trackedobject As New TrackedObject() With {
                .id = trackid
               }
            trackedobject.classid = detection.classid
            trackedobject.confidencefloat = detection.objectconfidence
            trackedobject.boundingbox = IntRectangle.FromFloatData(detection.left, detection.top, detection.right, detection.bottom)
            trackedobject.basepoint.x = CInt((detection.left + detection.right) / 2.0F)
            Select Case detection.extratype
                Case 4
                    trackedobject.basepoint.y = CInt((detection.top + detection.bottom) / 2.0F)
                Case Else
                    trackedobject.basepoint.y = CInt(detection.bottom - (detection.bottom - detection.top) / 10.0F)
            End Select
            If trackid > 0 Then
                Dim tracker As TrackerContext = Nothing
                If Not trackers.TryGetValue(trackid, tracker) Then
                    tracker = New TrackerContext() With {
                        .trackstart = trackedobject.boundingbox
                       }
                    trackers.Add(trackid, tracker)
                End If
                ' Only detections with a class confidence vote; their reported class becomes the
                ' accumulator's current best rather than this frame's class.
                If detection.classconfidence > 0.0F Then
                    tracker.trackeraccumulator.Update(detection.classid, detection.classconfidence)
                    trackedobject.classid = tracker.trackeraccumulator.GetBestClass()
                End If
                ' When the box overlaps its last start box by less than 0.2 IOU, the object counts
                ' as moved and the start box and move time reset. A new tracker keeps
                ' movetimestamp 0 until that first happens.
                If trackedobject.boundingbox.IOU(tracker.trackstart) < 0.2 Then
                    tracker.trackstart = trackedobject.boundingbox
                    tracker.trackmovetimestamp = data.absolutetimestamp
                End If
                tracker.trackpath.Add(New TimePoint(data.absolutetimestamp, trackedobject.basepoint))
                ' The whole stored path, including this frame's point, is copied into the outgoing
                ' object.
                trackedobject.pathlist.AddRange(tracker.trackpath)
                trackedobject.movetimestamp = tracker.trackmovetimestamp
            End If
            trackedobject.colors = detection.colors
            trackedobject.extratype = detection.extratype
            trackedobject.extradatafloat = detection.extradatafloat
            trackedobject.previewbitmapdata = detection.previewbitmapdata
            trackedobject.previewimagegood = detection.previewimagegood
            If detection.extratype = 4 Then
                trackedobject.orientedbox = IntOrientedBox.FromExtraData(detection.extradatafloat)
            ElseIf detection.extratype = 5 Then
                trackedobject.extratype = 0
                trackedobject.spacelist = New List(Of IntPoint)(detection.internalindex)
                For j As Integer = 0 To detection.internalindex - 1
                    trackedobject.spacelist.Add(New IntPoint(CInt(detection.extradatafloat(j * 2)), CInt(detection.extradatafloat(j * 2 + 1))))
                Next
            End If
            data.trackedobjects.Add(trackedobject)
        Next

    End Sub

    ''' <summary>
    ''' Converts motion rectangles into TrackedObjects with class 0, confidence 100 and the
    ''' rectangle's center as base point. Example: X 10, Y 5, Width 20, Height 30 gives base point
    ''' (20, 20), since Bottom 35 minus 15 is 20.
    ''' </summary>
    Private Sub fillobjectdata(data As belnotec.ObjectData, rectlist As List(Of Rectangle))

        For i As Integer = 0 To rectlist.Count - 1
            Dim trackedobject As New belnotec.TrackedObject() With {
                .id = 0
               }
            trackedobject.classid = 0
            trackedobject.confidencefloat = 100.0F
            trackedobject.boundingbox = New IntRectangle(rectlist(i).X, rectlist(i).Y, rectlist(i).Width, rectlist(i).Height)
            trackedobject.basepoint.x = CInt(rectlist(i).X + rectlist(i).Width / 2.0)
            trackedobject.basepoint.y = CInt(rectlist(i).Bottom - rectlist(i).Height / 2.0)
            data.trackedobjects.Add(trackedobject)
        Next

    End Sub

    ''' <summary>
    ''' Entry 0 locks every stream of the device; a positive groupid also checks its own counter.
    ''' Group ids of 0 or less follow only the global lock. groupid must be at most 2000 to stay
    ''' inside the table.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.AggressiveInlining)>
    Private Function isstreamlocked(locktable() As Integer, groupid As Integer) As Boolean

        Dim locked As Boolean = locktable(0) > 0
        If Not locked AndAlso groupid > 0 Then
            locked = locktable(groupid) > 0
        End If

        Return locked

    End Function

    ''' <summary>
    ''' Picks the first installed encoder with the given MIME type; jpeginfo stays Nothing if none
    ''' matches. The single parameter sets quality 90, and the &amp; suffix selects the Long
    ''' overload of EncoderParameter.
    ''' </summary>
    Private Sub openimageencoder(mimetype As String)

        Dim availableinfo() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders()
        For i As Integer = 0 To availableinfo.Length - 1
            If availableinfo(i).MimeType = mimetype Then
                Me.jpeginfo = availableinfo(i)
                Exit For
            End If
        Next
        Me.jpegparams = New EncoderParameters(1)
        Me.jpegqualityparam = New EncoderParameter(Encoder.Quality, 90&)
        Me.jpegparams.Param(0) = Me.jpegqualityparam

    End Sub

    ''' <summary>
    ''' Disposes the encoder parameters created in openimageencoder; called from Close.
    ''' </summary>
    Private Sub closeimageencoder()

        If Me.jpegqualityparam IsNot Nothing Then
            Me.jpegqualityparam.Dispose()
        End If
        If Me.jpegparams IsNot Nothing Then
            Me.jpegparams.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' Takes stream index 0 before 1. Every caller that needs both handles uses this order, so two
    ''' such callers cannot each hold one handle while waiting for the other.
    ''' </summary>
    Private Sub matrixchannelwaitboth(index As Integer)

        Me.matrixchannelhandles(index, 0).WaitOne()
        Me.matrixchannelhandles(index, 1).WaitOne()

    End Sub

    ''' <summary>
    ''' Releases both handles in the reverse of the order matrixchannelwaitboth takes them.
    ''' </summary>
    Private Sub matrixchannelsetboth(index As Integer)

        Me.matrixchannelhandles(index, 1).Set()
        Me.matrixchannelhandles(index, 0).Set()

    End Sub

End Class
