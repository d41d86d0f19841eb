' Distributes a device's media samples to its consumers: cMatrixChannel keeps per-device parser,
' recording and stream state, and each consumer is a cMatrixStream subclass fed through the shared
' PassSample gate. PassSample holds the streamhandle lock and drops samples until Update has set a
' media type and frame rate. It then either spaces keyframes to the configured rate or passes
' every frame from the first keyframe on, and calls the subclass's HandleSample. auditvideosample
' lets delta frames through only after a matching key sample, and send failures clear that state
' so delivery resumes at the next key sample. Subclasses send over TCP, UDP or a web socket, queue
' into a recorder, write numbered JPEG files, or hand samples to a worker thread.
Imports System.Drawing
Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports pelbera
Imports belsarel
Imports privaza
Imports belnotec
Imports telnotro
Imports priraren
Imports selrorex
Imports dalbemex
Imports solrenor
Imports talrito

''' <summary>
''' Per-device state shared by the streams attached to it; streams reach it through their
''' matrixchannel field, which their Update methods assign.
''' </summary>
Public Class cMatrixChannel
    Public open As Boolean

    'namespace'
    Public encryptionstatus As Integer, parsertype As Integer

    'master-slave'
    Public specialindices(14) As Integer
    Public specialstreams(14) As cMatrixStream

    'state'
    Public videorecordframerates() As Double = {-1, -1, -1, -1, -1}
    ''' <summary>
    ''' Five recording frame rate slots each for video and audio. -1 marks a slot as not recording,
    ''' and any value of 0 or more, including 0, makes IsVideoRecorded or IsAudioRecorded return
    ''' True.
    ''' </summary>
    Public audiorecordframerates() As Double = {-1, -1, -1, -1, -1}
    Public videostreamcount As Integer
    Public videoattached As Boolean 'user requested video of this device at least once
    Public audiostreamcount As Integer
    Public audioattached As Boolean 'user requested audio of this device at least once

    Public mjpegparser As cMJPEGParser
    Public rtspparser As cRTSPParser
    Public onvifrtspparser As cONVIFRTSPParser
    Public audioparser As cAudioParser
    Public parserpersistence As Integer

    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so Length and UBound work before anything is
    ''' added.
    ''' </summary>
    Public streams() As cMatrixStream = {}
    Public streamindex As Integer = -1

    Public redistributionenabled As Boolean = True
    Public encryptor As cCrypt

    ''' <summary>
    ''' specialindices has 15 slots (0 to 14), and every one is set to -1 so an unset slot differs
    ''' from index 0.
    ''' </summary>
    Public Sub New()
        Dim index As Integer

        For index = 0 To UBound(specialindices)
            specialindices(index) = -1
        Next
    End Sub
    ''' <summary>
    ''' Clears both stream counts and returns all ten record slots to -1, so both IsVideoRecorded
    ''' and IsAudioRecorded report False afterwards. Parsers, streams, specialindices and the
    ''' attached flags are left unchanged.
    ''' </summary>
    Public Sub Reset()
        Dim index As Integer

        videostreamcount = 0
        audiostreamcount = 0

        For index = 0 To 4
            videorecordframerates(index) = -1
            audiorecordframerates(index) = -1
        Next
    End Sub
    ''' <summary>
    ''' Scans the slots in order and returns on the first one at 0 or above; for example, {-1, -1,
    ''' 0, -1, -1} gives True.
    ''' </summary>
    Public Function IsVideoRecorded() As Boolean
        Dim index As Integer

        For index = 0 To 4
            If videorecordframerates(index) >= 0 Then Return True
        Next

        Return False
    End Function
    Public Function IsAudioRecorded() As Boolean
        Dim index As Integer

        For index = 0 To 4
            If audiorecordframerates(index) >= 0 Then Return True
        Next

        Return False
    End Function

End Class

''' <summary>
''' Base class for every consumer of a channel's samples: callers configure it with Update, then
''' feed it through PassSample. streamhandle, an AutoResetEvent created signalled, acts as a lock
''' around both, so subclass HandleSample runs with that lock held and must not wait on streamhandle
''' itself.
''' </summary>
Public MustInherit Class cMatrixStream
    ''' <summary>
    ''' Buffer level handed to the media sender on each Update.
    ''' </summary>
    Public Const SAMPLEBUFFERSIZE As Integer = 8
    Public streamtype As Integer
    Public streamplain As Boolean
    Public connectionid As Long
    Public connected As Boolean

    ''' <summary>
    ''' mediatype and framerate start at -1, and PassSample discards everything until Update has
    ''' replaced both.
    ''' </summary>
    Public mediatype As Integer = -1
    Public framerate As Double = -1
    Public ishigh As Integer

    Public matrixchannel As cMatrixChannel
    Public netmanager As cNetManager
    Public websocketserver As cWebSocketServer
    Public userinternalid As Long

    Protected deviceid As Short
    Protected maintimer As cTimer
    Protected mediasender As cMediaSender
    Protected streamhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Set by the first keyframe seen in pass-through mode; until then pass-through frames are
    ''' dropped.
    ''' </summary>
    Protected resyncflag As Boolean
    ''' <summary>
    ''' sampledifference is the spacing between forwarded keyframes, and sampletimestamp is the
    ''' earliest relative timestamp the next one may have. Both are set in updatedevicecontext.
    ''' </summary>
    Protected sampledifference As Long
    Protected sampletimestamp As Long
    ''' <summary>
    ''' Subtype of the last key sample accepted by auditvideosample, and whether delta frames may
    ''' currently follow it (BOOLTRUE) or must wait for a new key sample.
    ''' </summary>
    Protected mpegisamplesubtype As Short
    Protected mpegstatus As Integer

    Public Delegate Sub DecodeAction(ByVal deviceid As Short, ByVal sample As cSample, ByVal imagesize As sSize, ByVal pointer As PointerState, ByVal buffer As BufferState, ByVal gpucontext As Integer)

    Public MustOverride Sub HandleSample(ByVal sample As cSample)
    Public MustOverride Sub Close()
    Public Event Disconnected(ByVal sender As cMatrixStream, ByVal stream As Integer)

    Public Sub New(ByVal timer As cTimer)
        maintimer = timer

    End Sub
    Public Function GetDevice() As Short
        Return deviceid
    End Function
    ''' <summary>
    ''' Assigns the owner and channel and reconfigures timing under streamhandle, so it cannot
    ''' interleave with a PassSample in progress. The buffer level is only set when a sender exists,
    ''' which for the socket subclasses means after Open.
    ''' </summary>
    Public Sub Update(ByVal internalid As Long, ByVal channel As cMatrixChannel, ByVal deviceid As Short, ByVal mediatype As Integer, ByVal framerate As Double, ByVal ishigh As Integer)
        streamhandle.WaitOne()

        userinternalid = internalid
        matrixchannel = channel

        updatedevicecontext(deviceid, mediatype, framerate, ishigh)

        If mediasender IsNot Nothing Then mediasender.SetBufferLevel(SAMPLEBUFFERSIZE, 0)

        streamhandle.Set()
    End Sub
    ''' <summary>
    ''' Decides per sample whether HandleSample runs. Every branch signals streamhandle again before
    ''' leaving, because a branch that skipped Set would block the next PassSample or Update
    ''' forever. HandleSample is only called while connected is True.
    ''' </summary>
    Public Sub PassSample(ByVal sample As cSample)
        streamhandle.WaitOne()

        If Me.mediatype = -1 OrElse Me.framerate = -1 Then
            streamhandle.Set()

        ElseIf sample.mediatype = MEDIATYPE_AUDIO Then
            ' Audio is never throttled.
            If Me.connected Then Me.HandleSample(sample)

            streamhandle.Set()

        ElseIf sample.specialignoreframerate AndAlso Me.connected Then
            ' Samples flagged to ignore the frame rate go straight through. When the stream is not
            ' connected, this branch is skipped and the sample falls to the rules below, which
            ' also send nothing in that state.
            Me.HandleSample(sample)

            streamhandle.Set()

        ElseIf (Me.framerate = 0) OrElse (Me.ishigh = BOOLTRUE AndAlso sample.mediasubtype <> MEDIASUBTYPE_JPEG) Then
            If Me.connected Then
                'handle possible loss of tunnel to I-frame
                If sample.specialvideokeyframe Then Me.resyncflag = True

                If Me.resyncflag Then Me.HandleSample(sample)
            End If

            streamhandle.Set()

        ElseIf Not sample.specialvideokeyframe Then
            ' From here on the mode is throttled: only keyframes can be forwarded, so delta frames
            ' are dropped.
            streamhandle.Set()

        ElseIf sample.relativetimestamp >= Me.sampletimestamp Then
            ' The keyframe is due, so the next slot moves one interval on, and snaps to this
            ' sample if it is still behind. Example with sampledifference 400000 and
            ' sampletimestamp 1000000: a keyframe at 1100000 is sent and the slot becomes 1400000.
            ' One at 1200000 is then dropped. One at 3000000 is sent and the slot becomes 3000000,
            ' since 1800000 would still be earlier.
            Me.sampletimestamp += Me.sampledifference
            If Me.sampletimestamp < sample.relativetimestamp Then Me.sampletimestamp = sample.relativetimestamp

            If Me.connected Then Me.HandleSample(sample)

            streamhandle.Set()
        ElseIf (Me.sampletimestamp - sample.relativetimestamp) > Me.sampledifference Then
            Me.sampletimestamp = sample.relativetimestamp

            streamhandle.Set()
        Else
            ' A keyframe that arrives less than one interval early is dropped.
            streamhandle.Set()
        End If
    End Sub
    ''' <summary>
    ''' Timing is reset only when framerate or ishigh actually changes, so repeated updates with the
    ''' same values keep the current keyframe schedule. A positive rate restarts the schedule at the
    ''' current timer value, with an interval of 10000000 divided by the rate: 25 gives 400000, and
    ''' 30 gives 333333 after conversion to Long. Switching into pass-through mode clears resyncflag
    ''' so forwarding waits for a fresh keyframe.
    ''' </summary>
    Protected Sub updatedevicecontext(ByVal deviceid As Short, ByVal mediatype As Integer, ByVal framerate As Double, ByVal ishigh As Integer)
        Me.deviceid = deviceid
        Me.mediatype = mediatype

        If Me.framerate <> framerate OrElse Me.ishigh <> ishigh Then
            Me.framerate = framerate
            Me.ishigh = ishigh

            If framerate > 0 Then
                Me.sampledifference = 10000000 / framerate
                Me.sampletimestamp = maintimer.GetRelativeTimeStamp
            End If

            'reset resyncing if streaming from server
            If framerate = 0 OrElse ishigh = BOOLTRUE Then Me.resyncflag = False
        End If

    End Sub
    ''' <summary>
    ''' Returns whether a video sample may be sent, given the key samples seen so far. MJPEG frames
    ''' are always accepted but leave the status at BOOLFALSE, so a delta frame after them is
    ''' refused. An H.264 or H.265 I-frame, or an H.265 codec configuration, sets the status to
    ''' BOOLTRUE and becomes the reference subtype.
    ''' </summary>
    Protected Function auditvideosample(ByVal videosubtype As Short) As Boolean
        Select Case videosubtype
            Case MEDIASUBTYPE_MJPEG
                Me.mpegisamplesubtype = MEDIASUBTYPE_MJPEG
                Me.mpegstatus = BOOLFALSE

            Case MEDIASUBTYPE_H264IFRAME, MEDIASUBTYPE_H265IFRAME, MEDIASUBTYPE_H265CODECCONFIG
                Me.mpegisamplesubtype = videosubtype
                Me.mpegstatus = BOOLTRUE

            Case Else
                ' A delta frame with no accepted key sample before it is refused.
                If Me.mpegstatus = BOOLFALSE Then
                    Return False

                ElseIf videosubtype = MEDIASUBTYPE_H264PFRAME Then
                    ' An H.264 P-frame needs an H.264 I-frame as its reference. A mismatch also
                    ' clears the status, so later delta frames wait for the next key sample.
                    If Me.mpegisamplesubtype <> MEDIASUBTYPE_H264IFRAME Then
                        Me.mpegstatus = BOOLFALSE

                        Return False
                    End If

                ElseIf videosubtype = MEDIASUBTYPE_H265PFRAME Then
                    ' The same rule applies to H.265 P-frames, which need an H.265 I-frame.
                    If Me.mpegisamplesubtype <> MEDIASUBTYPE_H265IFRAME Then
                        Me.mpegstatus = BOOLFALSE

                        Return False
                    End If

                ElseIf videosubtype = MEDIASUBTYPE_H265SPSPPSIFRAME AndAlso Me.mpegisamplesubtype <> MEDIASUBTYPE_H265CODECCONFIG Then
                    ' MEDIASUBTYPE_H265SPSPPSIFRAME is only accepted when the reference is an
                    ' H.265 codec configuration sample.
                    Me.mpegstatus = BOOLFALSE

                    Return False
                End If
        End Select

        ' Any other subtype is accepted while the status is BOOLTRUE.
        Return True
    End Function

    ''' <summary>
    ''' Raises Disconnected on a task-pool task, so handlers do not run on the thread that reported
    ''' the loss.
    ''' </summary>
    Protected Sub firedisconnectedevent(ByVal stream As Integer)
        Task.Factory.StartNew(Sub()
                                  RaiseEvent Disconnected(Me, stream)
                              End Sub)

    End Sub

End Class

''' <summary>
''' Sends samples over a TCP socket through a sender made by netmanager, which must be assigned
''' before Open.
''' </summary>
Public Class cUnicastStream : Inherits cMatrixStream
    Public Sub New(ByVal timer As cTimer)
        MyBase.New(timer)

        MyBase.streamtype = 1
    End Sub
    Public Sub Open(ByVal socket As Socket, ByVal id As Long)
        MyBase.connectionid = id
        MyBase.connected = True
        ' The sender calls ondisconnectedhandler when the connection drops, and that handler turns
        ' it into a Disconnected event carrying CONNECTIONTYPE_TCP.
        MyBase.mediasender = MyBase.netmanager.CreateTCPSender(socket, False, MyBase.connectionid, AddressOf ondisconnectedhandler)
    End Sub
    Public Overrides Sub HandleSample(ByVal sample As cSample)
        Dim result As Boolean

        If MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO Then
            ' Only video samples on a video stream are audited; all other samples are sent as they
            ' come.
            If Not Me.auditvideosample(sample.mediasubtype) Then Return
        End If

        result = MyBase.mediasender.SendSample(sample)

        ' A failed video send clears mpegstatus, so later delta frames are refused until a fresh
        ' key sample arrives.
        If result = False AndAlso MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO Then
            mpegstatus = BOOLFALSE
        End If

    End Sub
    Public Overrides Sub Close()
        MyBase.mediasender.Close()
    End Sub
    Private Sub ondisconnectedhandler(ByVal sender As cMediaSender, ByVal connectionid As Long)
        MyBase.firedisconnectedevent(CONNECTIONTYPE_TCP)
    End Sub

End Class

''' <summary>
''' Sends video only, to a web socket client. MJPEG frames go as raw image payloads and H.264 as
''' fragments from the sink, with the header fragment sent once before the first data fragment.
''' </summary>
Public Class cWebSocketStream : Inherits cMatrixStream
    Private websocket As cWebSocket
    Private h264sink As New cH264MP4Sink(MP4SINKMODES.NORMAL)
    Private mp4init As Boolean

    Public Sub New(ByVal timer As cTimer)
        MyBase.New(timer)

        MyBase.streamtype = 1
        MyBase.streamplain = True
    End Sub
    Public Sub Open(ByVal socket As cWebSocket, ByVal id As Long)
        Me.websocket = socket

        If Me.websocket.engine = BROWSERENGINE.TRIDENT Then
        End If

        MyBase.connectionid = id
        MyBase.connected = True
    End Sub
    Public Overrides Sub Close()
        ' websocketserver must be assigned before Close.
        MyBase.websocketserver.CloseSocket(Me.websocket, True)
    End Sub
    Public Overrides Sub HandleSample(ByVal sample As cSample)
        Dim successflag As Boolean, mp4head As Byte(), mp4body As Byte(), chunks As cDataChunk()
        Dim sampletimestamp As Long

        'video format check
        If sample.mediatype <> MEDIATYPE_VIDEO Then Return
        If Not Me.auditvideosample(sample.mediasubtype) Then Return

        'media packaging
        If Me.mpegisamplesubtype = MEDIASUBTYPE_MJPEG Then
            ' Sends only the bytes after the SAMPLEHEADERSIZE-byte header, so the client receives
            ' just the image payload.
            successflag = Me.websocket.QueueBinaryMessage(sample.samplebuffer, sample.size - SAMPLEHEADERSIZE, SAMPLEHEADERSIZE)

        ElseIf Me.mpegisamplesubtype = MEDIASUBTYPE_H264IFRAME Then
            'sends the init fragment once to the client
            If Not Me.mp4init Then
                ' Built from the first audited H.264 sample, which is an I-frame because the audit
                ' refuses P-frames before one. If building or queuing it fails, mpegstatus is
                ' cleared and mp4init stays False, so the next I-frame tries again.
                mp4head = Me.h264sink.GetMediaHeaderFragment(sample, Nothing)
                If mp4head Is Nothing Then
                    Me.mpegstatus = BOOLFALSE

                    Exit Sub
                End If

                chunks = New cDataChunk() {New cDataChunk(sampletimestamp), New cDataChunk(mp4head, mp4head.Length, 0)}
                successflag = Me.websocket.QueueBinaryMessage(chunks)
                If Not successflag Then
                    Me.mpegstatus = BOOLFALSE

                    Exit Sub
                End If

                Me.mp4init = True
            End If

            mp4body = Me.h264sink.GetVideoDataFragment(sample, False, sampletimestamp, -1, -1)
            If mp4body Is Nothing Then
                Me.mpegstatus = BOOLFALSE

                Exit Sub
            End If

            ' Each message holds the timestamp chunk, the fragment from the sink, and then the
            ' encoded data taken from the sample buffer at mp4dataoffset for mp4datasize bytes.
            chunks = New cDataChunk() {New cDataChunk(sampletimestamp), New cDataChunk(mp4body, mp4body.Length, 0), New cDataChunk(sample.samplebuffer, sample.mp4datasize, sample.mp4dataoffset)}
            successflag = Me.websocket.QueueBinaryMessage(chunks)

        Else
            ' Any other reference subtype, such as the H.265 ones the audit accepts, counts as a
            ' failed send.
            successflag = False

        End If

        ' Every failure path leaves mpegstatus at BOOLFALSE, so delivery resumes only at the next
        ' key sample.
        If Not successflag Then Me.mpegstatus = BOOLFALSE

    End Sub

End Class

''' <summary>
''' UDP counterpart of cUnicastStream: it uses connection id 0 and registers no disconnect callback.
''' Close also clears connected, so PassSample stops calling HandleSample.
''' </summary>
Public Class cMulticastStream : Inherits cMatrixStream
    Public Sub New(ByVal timer As cTimer)
        MyBase.New(timer)

        MyBase.streamtype = 1
    End Sub
    Public Sub Open(ByVal socket As Socket)
        MyBase.connectionid = 0
        MyBase.connected = True
        MyBase.mediasender = MyBase.netmanager.CreateUDPSender(socket)
    End Sub
    Public Overrides Sub Close()
        MyBase.mediasender.Close()
        MyBase.connected = False
    End Sub
    Public Overrides Sub HandleSample(ByVal sample As cSample)
        Dim result As Boolean

        If MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO Then
            If Not Me.auditvideosample(sample.mediasubtype) Then Return
        End If

        result = MyBase.mediasender.SendSample(sample)

        If result = False AndAlso MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO Then
            mpegstatus = BOOLFALSE
        End If

    End Sub

End Class

''' <summary>
''' Feeds a channel's samples into cMediaRecorder at slot recorderindex. While prealarm is on, video
''' can be held in a buffer, and pending event records are attached to samples before they are
''' queued. Throughout, a QueueSample result equal to BOOLFALSE is treated as accepted.
''' </summary>
Public Class cRecordStream : Inherits cMatrixStream
    Private Const PREALARMSIZELIMIT As Integer = 6291456
    Private Const MAXEVENTSINLIST As Integer = 100
    Private Const MAXMETASAMPLES As Integer = 30

    Public recorderindex As Integer
    Public recorder As cMediaRecorder

    ''' <summary>
    ''' Four parallel event lists kept the same length: Update appends to all four together and
    ''' removes index 0 from all four together.
    ''' </summary>
    Private prealarm As Boolean, prealarmduration As Integer, prealarmbuffer As New cSampleBuffer
    Private eventsourceidlist As New List(Of Integer), eventrecorderidlist As New List(Of Long)
    Private eventdatalist As New List(Of String), eventstreamidlist As New List(Of Integer)
    Private eventrunning As Boolean
    Private recordaudio As Boolean
    ''' <summary>
    ''' Meta samples wait here, guarded by metasamplehandle, until the recorder accepts a video
    ''' sample.
    ''' </summary>
    Private metasamplequeue As New Queue(Of cSample)
    Private metasamplehandle As New AutoResetEvent(True)
    Private fakedeviceid As Short

    Public Sub New(ByVal timer As cTimer)
        MyBase.New(timer)

        MyBase.streamtype = 2
        ' Connected from construction, so PassSample forwards as soon as Update has set the media
        ' type and rate.
        MyBase.connected = True

        ' Flush on the pre-alarm buffer delivers each buffered sample through flushsamplehandler.
        AddHandler prealarmbuffer.FlushSample, AddressOf flushsamplehandler
    End Sub
    ''' <summary>
    ''' Enqueues, then drops the oldest once the count reaches MAXMETASAMPLES, so at most 29 remain.
    ''' With 29 queued, a new sample makes 30 and the oldest is removed.
    ''' </summary>
    Public Sub PassMetaSample(ByVal sample As cSample)
        metasamplehandle.WaitOne()

        metasamplequeue.Enqueue(sample)
        If metasamplequeue.Count >= MAXMETASAMPLES Then metasamplequeue.Dequeue()

        metasamplehandle.Set()
    End Sub
    ''' <summary>
    ''' A deviceid of 0 disables recording entirely. A Nothing sample, passed by Update, only
    ''' flushes the pre-alarm buffer, and only when prealarm is off and the buffer still holds
    ''' samples.
    ''' </summary>
    Public Overrides Sub HandleSample(ByVal sample As cSample)
        Dim result As Integer, fail As Boolean

        If MyBase.deviceid = 0 Then

        ElseIf sample Is Nothing Then
            If Not Me.prealarm AndAlso Me.prealarmbuffer.samplecount > BOOLFALSE Then
                ' Pending events go to the flushed samples, and a failed flush clears mpegstatus
                ' so video recording restarts at a key sample.
                fail = Not Me.prealarmbuffer.Flush(Me.eventrecorderidlist.Count > 0)

                If fail Then Me.mpegstatus = BOOLFALSE
            End If

        ElseIf MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO AndAlso Not Me.auditvideosample(sample.mediasubtype) Then
        ElseIf MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO Then
            ' While prealarm is on, audited video is held in the buffer instead of being recorded.
            If Me.prealarm Then
                Me.prealarmbuffer.PassSample(sample)

            Else
                ' Buffered samples are flushed first so the recorder receives them before this
                ' newer one; if the flush fails, this sample is dropped.
                If Me.prealarmbuffer.samplecount > BOOLFALSE Then
                    fail = Not Me.prealarmbuffer.Flush(Me.eventrecorderidlist.Count > 0)

                    If fail Then
                        Me.mpegstatus = BOOLFALSE

                        Return
                    End If
                End If

                ' Pending events are copied onto this sample before it is queued.
                If Me.eventrecorderidlist.Count > 0 Then Me.createeventlists(sample)

                'observed by other recorders
                sample.eventrunning(Me.recorderindex) = Me.eventrunning

                If Me.fakedeviceid > 0 Then fakesampledevice(sample)

                result = Me.recorder.QueueSample(sample)

                ' Once the sample is accepted, the events travel with it, so the lists are emptied
                ' and any waiting meta samples are queued after it.
                If result = BOOLFALSE Then
                    Me.cleareventlists()
                    Me.flushmetasamples()
                Else
                    ' Once the sample is rejected, mpegstatus is cleared and the event lists stay
                    ' for the next sample.
                    Me.mpegstatus = BOOLFALSE
                End If

            End If

        ElseIf MyBase.mediatype = MEDIATYPE_VIDEO AndAlso Not Me.recordaudio Then
        Else
            ' Reached for non-video samples on a video stream with recordaudio set, and for every
            ' sample on a stream whose media type is not video. These skip the audit and the
            ' pre-alarm buffer.
            If Me.eventrecorderidlist.Count > 0 Then Me.createeventlists(sample)

            'observed by other recorders
            sample.eventrunning(Me.recorderindex) = Me.eventrunning

            If Me.fakedeviceid > 0 Then fakesampledevice(sample)

            result = Me.recorder.QueueSample(sample)

            If result = BOOLFALSE Then Me.cleareventlists()

        End If
    End Sub
    ''' <summary>
    ''' Applies recorder settings under streamhandle. An event is stored only when eventrecorderid
    ''' is positive, and at MAXEVENTSINLIST (100) entries the oldest is dropped first, so a 101st
    ''' event displaces the first. The device context changes before HandleSample(Nothing), so a
    ''' prealarm just turned off flushes its buffer before the buffer is set up with the new
    ''' duration.
    ''' </summary>
    Public Sub Update(ByVal channel As cMatrixChannel, ByVal deviceid As Short, ByVal mediatype As Integer, ByVal framerate As Double, ByVal ishigh As Integer, ByVal prealarm As Integer, ByVal prealarmduration As Integer, ByVal eventsourceid As Integer, ByVal eventrecorderid As Long, ByVal eventdata As String, ByVal eventstreamid As Integer, ByVal eventrunning As Integer, ByVal recordaudio As Integer, ByVal fakedeviceid As Short)
        MyBase.streamhandle.WaitOne()

        MyBase.matrixchannel = channel
        ' Integer flags from the caller become Booleans by comparison with BOOLTRUE.
        Me.prealarm = prealarm = BOOLTRUE
        Me.prealarmduration = prealarmduration
        If eventrecorderid > 0 Then
            If Me.eventsourceidlist.Count >= MAXEVENTSINLIST Then
                Me.eventsourceidlist.RemoveAt(0)
                Me.eventrecorderidlist.RemoveAt(0)
                Me.eventdatalist.RemoveAt(0)
                Me.eventstreamidlist.RemoveAt(0)
            End If

            Me.eventsourceidlist.Add(eventsourceid)
            Me.eventrecorderidlist.Add(eventrecorderid)
            Me.eventdatalist.Add(eventdata)
            Me.eventstreamidlist.Add(eventstreamid)
        End If

        Me.eventrunning = eventrunning = BOOLTRUE
        Me.recordaudio = recordaudio = BOOLTRUE
        Me.fakedeviceid = fakedeviceid

        updatedevicecontext(deviceid, mediatype, framerate, ishigh)

        Me.HandleSample(Nothing)

        Me.prealarmbuffer.Setup(prealarmduration, PREALARMSIZELIMIT)

        MyBase.streamhandle.Set()
    End Sub
    ''' <summary>
    ''' Detaches the flush handler and clears connected so PassSample stops forwarding. It neither
    ''' takes streamhandle nor flushes the pre-alarm buffer.
    ''' </summary>
    Public Overrides Sub Close()
        RemoveHandler prealarmbuffer.FlushSample, AddressOf flushsamplehandler

        MyBase.connected = False

    End Sub
    ''' <summary>
    ''' Called once per buffered sample during Flush, with remaining counting the samples still to
    ''' come. Events are attached only to the last sample (remaining 0), and the lists are cleared
    ''' only if that last one is accepted. accepted tells the buffer whether the recorder took the
    ''' sample.
    ''' </summary>
    Private Sub flushsamplehandler(ByVal sample As cSample, ByVal remaining As Integer, ByRef accepted As Boolean)
        Dim result As Integer

        If remaining = 0 AndAlso Me.eventrecorderidlist.Count > 0 Then Me.createeventlists(sample)

        'observed by other recorders
        sample.eventrunning(Me.recorderindex) = Me.eventrunning

        If Me.fakedeviceid > 0 Then fakesampledevice(sample)

        result = Me.recorder.QueueSample(sample)

        accepted = (result = BOOLFALSE)

        If result = BOOLFALSE AndAlso remaining = 0 Then Me.cleareventlists()

    End Sub
    ''' <summary>
    ''' Queues the waiting meta samples, up to the count taken at the start, and stops at the first
    ''' result below BOOLFALSE. The sample that got that result has already been dequeued, and the
    ''' ones after it stay for the next call.
    ''' </summary>
    Private Sub flushmetasamples()
        Dim samplecount As Integer, index As Integer, sample As cSample

        Me.metasamplehandle.WaitOne()

        samplecount = Me.metasamplequeue.Count
        If samplecount = BOOLFALSE Then
            Me.metasamplehandle.Set()

            Return
        End If

        For index = 0 To samplecount - 1
            sample = Me.metasamplequeue.Dequeue()
            If Me.fakedeviceid > 0 Then fakesampledevice(sample)
            If Me.recorder.QueueSample(sample) < BOOLFALSE Then Exit For
        Next

        Me.metasamplehandle.Set()
    End Sub
    ''' <summary>
    ''' Gives the sample fresh lists at this recorder's index, filled with the current entries, so
    ''' later changes to the stream's own lists do not alter what the sample carries.
    ''' </summary>
    Private Sub createeventlists(ByVal sample As cSample)
        sample.eventsourceidlists(Me.recorderindex) = New List(Of Integer)
        sample.eventrecorderidlists(Me.recorderindex) = New List(Of Long)
        sample.eventdatalists(Me.recorderindex) = New List(Of String)
        sample.eventstreamidlists(Me.recorderindex) = New List(Of Integer)

        Me.copylistmembers(Of Integer)(Me.eventsourceidlist, sample.eventsourceidlists(Me.recorderindex))
        Me.copylistmembers(Of Long)(Me.eventrecorderidlist, sample.eventrecorderidlists(Me.recorderindex))
        Me.copylistmembers(Of String)(Me.eventdatalist, sample.eventdatalists(Me.recorderindex))
        Me.copylistmembers(Of Integer)(Me.eventstreamidlist, sample.eventstreamidlists(Me.recorderindex))
    End Sub
    Private Sub cleareventlists()
        ' Returns when no event is pending; otherwise all four lists are cleared together to keep
        ' them in step.
        If Me.eventrecorderidlist.Count <= BOOLFALSE Then Exit Sub

        Me.eventsourceidlist.Clear()
        Me.eventrecorderidlist.Clear()
        Me.eventdatalist.Clear()
        Me.eventstreamidlist.Clear()
    End Sub
    Private Sub copylistmembers(Of mytype)(ByVal source As List(Of mytype), ByVal destination As List(Of mytype))
        Dim index As Integer

        For index = 0 To source.Count - 1
            destination.Add(source(index))
        Next
    End Sub
    ''' <summary>
    ''' Overwrites the device id both in the sample object and in the two header bytes at
    ''' SAMPLEHEADERDEVICEID, using BitConverter's platform byte order, so the field and the
    ''' serialized header agree.
    ''' </summary>
    Private Sub fakesampledevice(ByVal sample As cSample)
        sample.deviceid = Me.fakedeviceid
        Buffer.BlockCopy(BitConverter.GetBytes(Me.fakedeviceid), 0, sample.samplebuffer, SAMPLEHEADERDEVICEID, 2)

    End Sub

End Class

''' <summary>
''' Captures up to imagenumber JPEG frames into a fresh folder under imagerootpath and raises
''' Exported with that folder path. The capture ends when the count is reached in HandleSample, when
''' Close is called, or when forcetimer expires. Each ending clears connected under streamhandle,
''' and the timer and Close paths do nothing once it is clear.
''' </summary>
Public Class cFileStream : Inherits cMatrixStream
    Public Event Exported(ByVal sender As cFileStream, ByVal path As String, ByVal userdata As Object)
    Private serverid As Short, filecontext As Long, imagenumber As Integer, imagedelay As Integer, imagerootpath As String, imagenamingmode As Integer, imageeventid As String, imagesavepath As String, imagecount As Integer, userdata As Object
    ''' <summary>
    ''' Created disarmed with a due time of -1; Update arms it as a one-shot deadline.
    ''' </summary>
    Private forcetimer As New Threading.Timer(AddressOf forcetimercallback, Nothing, -1, -1)
    Private initialsample As cSample

    Public Sub New(ByVal timer As cTimer, ByVal serverid As Short, ByVal filecontext As Long, ByVal number As Integer, ByVal delay As Integer, ByVal path As String, ByVal namingmode As Integer, ByVal eventid As String, ByVal data As Object)
        MyBase.New(timer)

        MyBase.streamtype = 3
        Me.serverid = serverid
        Me.filecontext = filecontext

        Me.imagenumber = number
        Me.imagedelay = delay
        Me.imagerootpath = path
        Me.imagenamingmode = namingmode
        Me.imageeventid = eventid
        Me.imagesavepath = ""
        Me.userdata = data

        MyBase.connected = True
    End Sub
    Public Sub SetInitialSample(ByVal sample As cSample)
        Me.initialsample = sample

    End Sub
    Public Overloads Sub PassSample(ByVal sample As cSample)
        ' Non-JPEG video bypasses the keyframe throttle in PassSample, while JPEG frames stay
        ' subject to the frame-rate rules.
        If sample.mediatype = MEDIATYPE_VIDEO And sample.mediasubtype <> MEDIASUBTYPE_JPEG Then sample.specialignoreframerate = True

        MyBase.PassSample(sample)
    End Sub
    Public Overrides Sub HandleSample(ByVal sample As cSample)
        Dim result As Boolean, samplepath As String, e As Exception

        If sample.mediatype = MEDIATYPE_AUDIO Then Return

        ' Once imagenumber images have been counted, further samples are ignored.
        If Me.imagecount >= Me.imagenumber Then Return

        If Me.imagecount = 0 Then
            ' On the first image, the folder name is built from the device id, filecontext and the
            ' current timer value. A leftover folder of that name is deleted, and errors from the
            ' delete or the create are ignored.
            Me.imagesavepath = Me.imagerootpath & "TEMP_" & cConvert.ToString(MyBase.deviceid) & "_" & cConvert.ToString(Me.filecontext) & "_" & cConvert.ToString(MyBase.maintimer.GetRelativeTimeStamp) & "\"

            If Directory.Exists(Me.imagesavepath) Then
                Try
                    Directory.Delete(Me.imagesavepath, True)

                Catch e
                End Try
            End If

            Try
                Directory.CreateDirectory(Me.imagesavepath)
            Catch e
            End Try

            ' An initial sample, when one is set, counts as image 1 and is written only if it is a
            ' JPEG, ahead of the sample that triggered this call.
            If Me.initialsample IsNot Nothing Then
                Me.imagecount = 1

                If Me.initialsample.mediasubtype = MEDIASUBTYPE_JPEG Then
                    samplepath = Me.imagesavepath
                    Call Me.writesample(Me.initialsample, samplepath, Me.imagecount)
                End If

                result = True
            End If
        End If

        ' With an initial sample and imagenumber 1, that sample completes the set and the current
        ' one is not written. Otherwise the current sample takes the next number, and a non-JPEG
        ' sample still uses up a number without writing a file. Example with imagenumber 3 and a
        ' JPEG initial sample: the first call writes 001 and 002, and the second writes 003 and
        ' completes.
        If result AndAlso Me.imagenumber = 1 Then
        Else
            Me.imagecount += 1

            If sample.mediasubtype = MEDIASUBTYPE_JPEG Then
                samplepath = Me.imagesavepath
                Call Me.writesample(sample, samplepath, Me.imagecount)
            End If
        End If

        ' On completion, the deadline timer is dropped, connected is cleared so PassSample stops,
        ' and Exported is raised on the thread pool instead of under streamhandle.
        If Me.imagecount = Me.imagenumber Then
            Me.forcetimer.Dispose()

            MyBase.connected = False

            ThreadPool.QueueUserWorkItem(Sub(p1)
                                             RaiseEvent Exported(Me, Me.imagesavepath, Me.userdata)
                                         End Sub)
        End If

    End Sub
    Public Sub Update(ByVal channel As cMatrixChannel, ByVal deviceid As Short, ByVal mediatype As Integer, ByVal framerate As Double, ByVal ishigh As Integer)
        MyBase.streamhandle.WaitOne()

        MyBase.matrixchannel = channel

        updatedevicecontext(deviceid, mediatype, framerate, ishigh)

        ' Sets a one-shot deadline of twice the nominal capture time in milliseconds: 5 images
        ' with a delay of 200 give 2000. Each Update restarts it.
        Me.forcetimer.Change(Me.imagenumber * Me.imagedelay * 2, -1)

        MyBase.streamhandle.Set()
    End Sub
    ''' <summary>
    ''' Does nothing when the capture has already ended; otherwise it ends the capture early and
    ''' reports whatever images exist.
    ''' </summary>
    Public Overrides Sub Close()
        MyBase.streamhandle.WaitOne()

        If Not MyBase.connected Then
            MyBase.streamhandle.Set()

            Return
        End If

        Me.forcetimer.Dispose()

        MyBase.connected = False

        ThreadPool.QueueUserWorkItem(Sub(p1)
                                         RaiseEvent Exported(Me, Me.imagesavepath, Me.userdata)
                                     End Sub)

        MyBase.streamhandle.Set()
    End Sub
    ''' <summary>
    ''' Naming mode 0 uses the image count padded to three digits, so 7 gives 007.jpg. Mode 1 joins
    ''' the event id, server id, device id and number, for example eventid_2_5_3.jpg. Only the
    ''' payload after the header is written, and open, write and close errors are swallowed.
    ''' </summary>
    Private Sub writesample(ByVal sample As cSample, ByVal path As String, ByVal number As Integer)
        Dim imagefile As FileStream, temp As String, e As Exception

        Select Case Me.imagenamingmode
            Case 0
                path &= cConvert.ToString(Me.imagecount).PadLeft(3, "0"c) & ".jpg"

            Case 1
                temp = Me.imageeventid & "_" & cConvert.ToString(Me.serverid) & "_" & cConvert.ToString(MyBase.deviceid) & "_" & cConvert.ToString(number) & ".jpg"

                path &= temp
        End Select

        imagefile = Nothing

        Try
            imagefile = New FileStream(path, FileMode.Create, FileAccess.ReadWrite, FileShare.None)

            imagefile.Write(sample.samplebuffer, SAMPLEHEADERSIZE, sample.size - SAMPLEHEADERSIZE)

        Catch e
        End Try

        If imagefile IsNot Nothing Then
            Try
                imagefile.Close()

            Catch e
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Runs on a timer thread when the deadline passes. If the capture is still short of
    ''' imagenumber, Exported is raised synchronously while streamhandle is held, so a handler must
    ''' not call Update, Close or PassSample on this stream.
    ''' </summary>
    Private Sub forcetimercallback(ByVal state As Object)
        MyBase.streamhandle.WaitOne()

        If Not MyBase.connected Then
            MyBase.streamhandle.Set()

            Return
        End If

        If Me.imagecount < Me.imagenumber Then
            RaiseEvent Exported(Me, Me.imagesavepath, Me.userdata)

            Me.forcetimer.Dispose()

            MyBase.connected = False
        End If

        MyBase.streamhandle.Set()
    End Sub

End Class

''' <summary>
''' Moves sample handling off the caller's thread. HandleSample, running under streamhandle, only
''' queues samples. A dedicated thread, started through start, calls AsyncInit, then
''' AsyncHandleSample for each queued sample in order, then AsyncClose after Close. queuehandle is
''' the lock on the queue.
''' </summary>
Public MustInherit Class cAsyncStream : Inherits cMatrixStream
    ''' <summary>
    ''' At most SAMPLELIMIT (4) samples wait; a fifth is dropped.
    ''' </summary>
    Private Const SAMPLELIMIT As Integer = 4
    Private samplethread As Thread
    Private samplehandle As New ManualResetEvent(False), closehandle As New ManualResetEvent(False), queuehandle As New AutoResetEvent(True)
    Private samplequeue As New Queue(Of cSample)

    Public MustOverride Sub AsyncHandleSample(ByVal sample As cSample)
    Public MustOverride Sub AsyncInit()
    Public MustOverride Sub AsyncClose()

    Public Sub New(ByVal timer As cTimer)
        MyBase.New(timer)

        Me.samplethread = New Thread(New ThreadStart(AddressOf samplethreadwork))
    End Sub
    Public NotOverridable Overrides Sub HandleSample(ByVal sample As cSample)
        ' Audio, and video refused by the audit, are dropped here and never reach the worker
        ' thread.
        If sample.mediatype = MEDIATYPE_AUDIO Then
        ElseIf MyBase.mediatype = MEDIATYPE_VIDEO AndAlso sample.mediatype = MEDIATYPE_VIDEO AndAlso Not Me.auditvideosample(sample.mediasubtype) Then
        Else
            Me.queuehandle.WaitOne()

            ' When the queue is full, the sample is dropped and mpegstatus cleared, so later delta
            ' frames wait for a new key sample instead of arriving after a gap.
            If Me.samplequeue.Count = SAMPLELIMIT Then
                MyBase.mpegstatus = BOOLFALSE

                Me.queuehandle.Set()
            Else
                Me.samplequeue.Enqueue(sample)

                ' samplehandle is a manual-reset event, so it stays signalled while the queue
                ' holds anything.
                Me.samplehandle.Set()
                Me.queuehandle.Set()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Signals the worker to stop and waits for it to finish, leaving any still-queued samples
    ''' unhandled. It expects start to have run, since that is the only place the thread is started.
    ''' </summary>
    Public NotOverridable Overrides Sub Close()
        MyBase.connected = False

        Me.closehandle.Set()

        Me.samplethread.Join()
    End Sub
    ''' <summary>
    ''' Called by subclasses to begin; connected is set only after the thread has started.
    ''' </summary>
    Protected Sub start()
        Me.samplethread.Start()

        MyBase.connected = True
    End Sub
    Private Sub samplethreadwork()
        Dim [handles](1) As ManualResetEvent, index As Integer, sample As cSample

        [handles](0) = Me.closehandle
        [handles](1) = Me.samplehandle

        Me.AsyncInit()

        While True
            ' WaitAny returns the lowest signalled index, so a pending close wins over waiting
            ' samples.
            index = WaitHandle.WaitAny([handles])

            If index = 0 Then Exit While

            Me.queuehandle.WaitOne()

            sample = Me.samplequeue.Dequeue()
            ' The Reset happens under queuehandle, so an enqueue cannot Set between the count
            ' check and the Reset and leave a sample waiting unnoticed.
            If Me.samplequeue.Count = BOOLFALSE Then Me.samplehandle.Reset()

            Me.queuehandle.Set()

            ' Handled outside the queue lock, so HandleSample can keep enqueuing while a slow
            ' sample is processed.
            Me.AsyncHandleSample(sample)
        End While

        Me.AsyncClose()
    End Sub


End Class
