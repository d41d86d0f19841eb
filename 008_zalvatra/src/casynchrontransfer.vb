' Three cooperating pieces of a media pipeline live here. cDecodeStream picks a decoder by each
' sample's media subtype and hands each decoded frame to registered callbacks, each throttled by
' its own rate. cDLNAStream writes an HTTP response header, then an MP4 init fragment, then one
' MP4 fragment per H264 sample to a socket, and closes when the peer disconnects or the sender
' goes idle. cSampleBuffer is a 512-slot ring of samples, trimmed so it starts on a key frame and
' stays within a duration and byte budget, and drained through the FlushSample event.
Imports solrenor
Imports belnotec
Imports System.Collections.Generic
Imports System.Threading

Public Class cDecodeStream
    Inherits cAsyncStream

    Public decodetype As DECODETYPE
    Private mjpegdecoder As telnotro.cMJPEGDecoder
    Private mpeg4decoder As telnotro.cMPEGDecoder
    Private h264decoder As telnotro.cMPEGDecoder
    Private mjpeggpudecoder As telnotro.cMPEGDecoder
    ''' <summary>
    ''' Callbacks are keyed by reason, so a reason has at most one entry. The dictionary is shared
    ''' by the register, unregister and decode paths and is only touched while registerhandle is
    ''' held.
    ''' </summary>
    Private decodecallbacks As New Dictionary(Of Integer, CallbackState)
    ''' <summary>
    ''' Created signaled, so this AutoResetEvent works as a non-reentrant lock: each WaitOne must be
    ''' paired with exactly one Set on every exit path.
    ''' </summary>
    Private registerhandle As New AutoResetEvent(True)
    Private gpumanager As cGPUManager
    Private gpuusegpu As Integer
    Private gpucudaindex As Integer
    Private jpeghelper As New cJPEGHelper
    ''' <summary>
    ''' jpegdecoderset makes TryConfigureMJPG run once, on the first MJPEG sample; jpeggpuused keeps
    ''' its result for all later samples.
    ''' </summary>
    Private jpeggpuused As Boolean
    Private jpegdecoderset As Boolean
    Private targetsize As sSize

    Private Class CallbackState
        Public id As Integer
        Public decodeframerate As Double
        Public bitmapframerate As Double
        Public callback As cMatrixStream.DecodeAction
        Public sampledifference As Long
        Public sampletimestamp As Long
    End Class

    ''' <summary>
    ''' Settings are stored before [start] is called, because AsyncInit reads gpumanager, gpuusegpu,
    ''' gpucudaindex and targetsize.
    ''' </summary>
    Public Sub New(ByVal timer As dalbemex.cTimer, ByVal type As DECODETYPE, ByVal manager As cGPUManager, ByVal usegpu As Integer, ByVal cudaindex As Integer, ByVal targetsize As sSize)
        MyBase.New(timer)
        streamtype = 3
        decodetype = type
        gpumanager = manager
        gpuusegpu = usegpu
        gpucudaindex = cudaindex
        Me.targetsize = targetsize
        [start]()
    End Sub

    Public Function GetGPUUseGPU() As Integer
        Return gpuusegpu
    End Function

    Public Function GetGPUIndex() As Integer
        Return gpucudaindex
    End Function

    Public Function GetTargetSize() As sSize
        Return targetsize
    End Function

    ''' <summary>
    ''' Registering an existing reason with the same two rates does nothing. With different rates it
    ''' updates them and restarts the schedule, but keeps the callback stored at first registration.
    ''' The interval is 10000000 / bitmapframerate, so 25 gives 400000.
    ''' </summary>
    Public Sub RegisterDecodeCallback(ByVal reason As Integer, ByVal decodeframerate As Double, ByVal bitmapframerate As Double, ByVal callback As cMatrixStream.DecodeAction)
        registerhandle.WaitOne()
        Dim lastrate As Double
        Dim state As CallbackState
        If decodecallbacks.ContainsKey(reason) Then
            state = decodecallbacks.Item(reason)
            If state.decodeframerate = decodeframerate AndAlso state.bitmapframerate = bitmapframerate Then
                registerhandle.Set()
                Exit Sub
            Else
                state.decodeframerate = decodeframerate
                state.bitmapframerate = bitmapframerate
                If bitmapframerate = 0 Then
                    state.sampledifference = 0
                Else
                    state.sampledifference = 10000000 / bitmapframerate
                End If
                ' Setting the next due time to now means the first sample at or after this moment
                ' fires.
                state.sampletimestamp = maintimer.GetRelativeTimeStamp
            End If
        Else
            state = New CallbackState
            state.id = reason
            state.decodeframerate = decodeframerate
            state.bitmapframerate = bitmapframerate
            state.callback = callback
            If bitmapframerate = 0 Then
                state.sampledifference = 0
            Else
                state.sampledifference = 10000000 / bitmapframerate
            End If
            state.sampletimestamp = maintimer.GetRelativeTimeStamp
            decodecallbacks.Add(reason, state)
        End If
        ' The maximum is read while the lock is held; Update runs after it is released.
        lastrate = getmaxdecodeframerate()
        registerhandle.Set()
        'Update global decodeframerate
        Update(0, matrixchannel, deviceid, mediatype, lastrate, 0)
    End Sub

    ''' <summary>
    ''' Must be called with registerhandle held. It returns -1 when no callbacks exist, and 0 as
    ''' soon as any callback asks for 0. Otherwise it returns the largest rate: {10, 25} gives 25,
    ''' while {10, 0} gives 0.
    ''' </summary>
    Private Function getmaxdecodeframerate() As Double
        Dim maxrate As Double = -1
        For Each state In decodecallbacks
            If state.Value.decodeframerate = 0 Then
                maxrate = 0
                Exit For
            Else
                If state.Value.decodeframerate > maxrate Then maxrate = state.Value.decodeframerate
            End If
        Next
        Return maxrate
    End Function

    ''' <summary>
    ''' Returns True when no callbacks remain. An unknown reason still recomputes and pushes the
    ''' aggregate rate.
    ''' </summary>
    Public Function UnregisterDecodeCallback(ByVal reason As Integer) As Boolean
        registerhandle.WaitOne()
        If decodecallbacks.ContainsKey(reason) Then decodecallbacks.Remove(reason)
        Dim lastrate As Double = getmaxdecodeframerate()
        Dim isempty As Boolean = decodecallbacks.Count = 0
        registerhandle.Set()
        'Update global decodeframerate
        Update(0, matrixchannel, deviceid, mediatype, lastrate, 0)
        Return isempty
    End Function

    ''' <summary>
    ''' The MPEG4 decoder gets no GPU selection and an empty size. The H264 and GPU MJPEG decoders
    ''' get gpuusegpu, gpucudaindex and targetsize.
    ''' </summary>
    Public Overrides Sub AsyncInit()
        mjpegdecoder = New telnotro.cMJPEGDecoder(maintimer, False, targetsize)
        mpeg4decoder = New telnotro.cMPEGDecoder(maintimer, False, gpumanager, 2, 0, 0, 0, 0, -1, sSize.Empty)
        h264decoder = New telnotro.cMPEGDecoder(maintimer, False, gpumanager, 3, gpuusegpu, 1, 0, 0, gpucudaindex, targetsize)
        mjpeggpudecoder = New telnotro.cMPEGDecoder(maintimer, False, gpumanager, 1, gpuusegpu, 1, 0, 0, gpucudaindex, targetsize)
    End Sub

    Public Overrides Sub AsyncClose()
        mjpegdecoder.Close()
        mpeg4decoder.Close()
        h264decoder.Close()
        mjpeggpudecoder.Close()
    End Sub

    Public Overrides Sub AsyncHandleSample(ByVal sample As cSample)
        ' Sample buffers carry a 28-byte prefix: the payload starts at offset 28, and the 16-bit
        ' value at byte 26 is passed to the decoders as gsp.
        Dim gsp As Short = BitConverter.ToInt16(sample.samplebuffer, 26)
        Dim decodewidth As Integer
        Dim decodeheight As Integer
        Dim pointerstate As telnotro.PointerState
        Dim bitmapstate As telnotro.BufferState = Nothing
        If sample.mediasubtype = 1 Then
            If Not jpegdecoderset Then
                jpegdecoderset = True
                jpeggpuused = mjpeggpudecoder.TryConfigureMJPG(1, 1)
            End If
            If Not jpeggpuused Then
                If decodetype = DECODETYPE.POINTER Then
                    pointerstate = mjpegdecoder.DecodeSamplePointer(28, sample.samplebuffer, sample.size, decodewidth, decodeheight)
                Else
                    bitmapstate = mjpegdecoder.DecodeSampleBitmap(28, sample.samplebuffer, sample.size, decodewidth, decodeheight)
                End If
            Else
                ' The GPU path needs the dimensions up front, so they come from the JPEG header. A
                ' zero width or height decodes nothing, and the method returns below.
                jpeghelper.SetData(sample.samplebuffer, 28, sample.size - 28)
                Dim jpegsize As sSize = jpeghelper.ReadImageSize()
                If jpegsize.width > 0 AndAlso jpegsize.height > 0 Then
                    decodewidth = jpegsize.width
                    decodeheight = jpegsize.height
                    If decodetype = DECODETYPE.POINTER Then
                        pointerstate = mjpeggpudecoder.DecodeSamplePointer(28, sample.mediasubtype, gsp, sample.samplebuffer, sample.size, 0, decodewidth, decodeheight)
                    Else
                        bitmapstate = mjpeggpudecoder.DecodeSampleBitmap(28, sample.mediasubtype, gsp, sample.samplebuffer, sample.size, 0, decodewidth, decodeheight)
                    End If
                End If
            End If
        ElseIf sample.mediasubtype = 21 OrElse sample.mediasubtype = 23 Then
            If decodetype = DECODETYPE.POINTER Then
                pointerstate = h264decoder.DecodeSamplePointer(28, sample.mediasubtype, gsp, sample.samplebuffer, sample.size, 0, decodewidth, decodeheight)
            Else
                bitmapstate = h264decoder.DecodeSampleBitmap(28, sample.mediasubtype, gsp, sample.samplebuffer, sample.size, 0, decodewidth, decodeheight)
            End If
        ElseIf sample.mediasubtype = 11 OrElse sample.mediasubtype = 12 Then
            ' MPEG4 subtypes are decoded only when no target size was given; otherwise nothing is
            ' produced and the method returns.
            If targetsize.IsEmpty() Then
                If decodetype = DECODETYPE.POINTER Then
                    pointerstate = mpeg4decoder.DecodeSamplePointer(28, sample.mediasubtype, gsp, sample.samplebuffer, sample.size, 0, decodewidth, decodeheight)
                Else
                    bitmapstate = mpeg4decoder.DecodeSampleBitmap(28, sample.mediasubtype, gsp, sample.samplebuffer, sample.size, 0, decodewidth, decodeheight)
                End If
            End If
        End If
        ' Nothing was decoded (unknown subtype, unreadable JPEG size, or decoder output empty), so
        ' no callback runs.
        If pointerstate.infopointer = IntPtr.Zero AndAlso bitmapstate Is Nothing Then Return
        Dim decodesize As New sSize(decodewidth, decodeheight)
        Dim callbackready As Boolean
        Dim state As CallbackState
        ' Callbacks run while the lock is held, so a callback must not call RegisterDecodeCallback
        ' or UnregisterDecodeCallback on this stream, or it waits forever.
        registerhandle.WaitOne()
        For Each callback In decodecallbacks
            state = callback.Value
            ' A bitmap rate of -1 keeps the entry registered without ever firing; 0 fires on every
            ' decoded frame; a positive rate throttles.
            If state.bitmapframerate = -1 Then
                'Nop
            ElseIf state.bitmapframerate = 0 Then
                'Fire always
                state.callback.Invoke(deviceid, sample, decodesize, pointerstate, bitmapstate, gpucudaindex)
            Else
                callbackready = False
                ' Example with an interval of 400000 and next due 1000000: a sample at 1000000
                ' fires and moves the due time to 1400000. A later sample at 2000000 fires, and
                ' because 1400000 is already past, the due time snaps to 2000000 instead of firing
                ' a burst of catch-up frames.
                If sample.relativetimestamp >= state.sampletimestamp Then
                    callbackready = True
                    state.sampletimestamp += state.sampledifference
                    If state.sampletimestamp < sample.relativetimestamp Then state.sampletimestamp = sample.relativetimestamp
                Else
                    ' Example: due at 1400000 and a sample arrives at 900000, a gap of 500000,
                    ' which exceeds 400000. The due time resets to 900000, so this sample is
                    ' skipped but the next one fires.
                    If state.sampletimestamp - sample.relativetimestamp > state.sampledifference Then
                        'Leap backwards detected, adjust timestamp
                        state.sampletimestamp = sample.relativetimestamp
                    End If
                End If
                If callbackready Then
                    'Fire current decoded sample
                    state.callback.Invoke(deviceid, sample, decodesize, pointerstate, bitmapstate, gpucudaindex)
                End If
            End If
        Next
        registerhandle.Set()
    End Sub

End Class

Public Class cDLNAStream
    Inherits cMatrixStream

    Private Const BUFFERSIZE As Integer = 4096

    ''' <summary>
    ''' This depth is passed to every SendAsync call; the check interval is in milliseconds and
    ''' drives the idle timer.
    ''' </summary>
    Private Const DLNASAMPLEBUFFERSIZE As Integer = 30
    Private Const DLNACHECKINTERVAL As Integer = 15000

    Private h264sink As New pelbera.cH264MP4Sink(pelbera.MP4SINKMODES.NORMAL)
    Private mp4init As Boolean
    Private dlnasocket As Net.Sockets.Socket
    Private dlnasender As solrenor.BaseSocketSender
    ''' <summary>
    ''' Received bytes are never used; the receive loop exists only to detect a closed or failed
    ''' connection.
    ''' </summary>
    Private dlnabuffer(BUFFERSIZE - 1) As Byte
    Private dlnatimer As Threading.Timer
    Private dlnatimerhandle As New AutoResetEvent(True)
    Private closecounter As Integer
    Private headersent As Boolean

    Public Sub New(ByVal timer As dalbemex.cTimer)
        MyBase.New(timer)
        streamtype = 1
        streamplain = True
    End Sub

    ''' <summary>
    ''' The idle timer starts before BeginReceive. If BeginReceive throws, closecore disposes it and
    ''' connected stays False.
    ''' </summary>
    Public Sub Open(ByVal socket As System.Net.Sockets.Socket)
        dlnasocket = socket
        dlnasender = New solrenor.BaseSocketSender(socket, Net.Sockets.SocketType.Stream)
        dlnatimer = New Threading.Timer(New TimerCallback(AddressOf timercallback), Nothing, DLNACHECKINTERVAL, DLNACHECKINTERVAL)
        Try
            socket.BeginReceive(dlnabuffer, 0, BUFFERSIZE, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf receivecallback), socket)
        Catch ex As Exception
            closecore()
            Exit Sub
        End Try
        connected = True
    End Sub

    Public Overrides Sub Close()
        closecore()
    End Sub

    ''' <summary>
    ''' Only H264 samples produce output. MPEG4 and any other video subtype leave retval False,
    ''' which sets mpegstatus to 0.
    ''' </summary>
    Public Overrides Sub HandleSample(ByVal sample As belnotec.cSample)
        Dim retval As Boolean
        'Only handle video samples
        If sample.mediatype = 0 Then
            If sample.mediasubtype = 11 OrElse sample.mediasubtype = 12 Then
                'MPEG4
            ElseIf sample.mediasubtype = 21 OrElse sample.mediasubtype = 23 Then
                'H264
                If Not headersent Then
                    ' The header is sent once per connection. Format "R" gives an RFC 1123 date,
                    ' and the very large Content-Length lets the client read an open-ended stream.
                    Dim dt As DateTime = Now
                    Dim datestring As String = dt.ToString("R")
                    Dim header As String =
                    "HTTP/1.1 200 OK" & vbCrLf &
                    "Cache-Control: no-cache" & vbCrLf &
                    "Server: NORTEVIO DLNA Server" & vbCrLf &
                    "Connection: keep-alive" & vbCrLf &
                    "Date: " & datestring & vbCrLf &
                    "Last-Modified: " & datestring & vbCrLf &
                    "Content-Type: video/mp4" & vbCrLf &
                    "Content-Length: " & 999999999999999 & vbCrLf &
                    "transferMode.dlna.org: Streaming" & vbCrLf & vbCrLf
                    Dim bheader() As Byte = Text.Encoding.ASCII.GetBytes(header)
                    retval = dlnasender.SendAsync(bheader, bheader.Length, DLNASAMPLEBUFFERSIZE, 0, -1)
                    If Not retval Then
                        mpegstatus = 0
                        Exit Sub
                    End If
                    headersent = True
                End If
                ' The MP4 init fragment is built from the first H264 sample and must be sent after
                ' the HTTP header and before any data fragment.
                If Not mp4init Then
                    Dim headerframgent() As Byte = h264sink.GetMediaHeaderFragment(sample, Nothing)
                    If headerframgent Is Nothing Then
                        mpegstatus = 0
                        Exit Sub
                    End If
                    retval = dlnasender.SendAsync(headerframgent, headerframgent.Length, DLNASAMPLEBUFFERSIZE, 0, -1)
                    If Not retval Then
                        mpegstatus = 0
                        Exit Sub
                    End If
                    mp4init = True
                End If
                Dim gsp As Int64
                ' The returned fragment reserves its last mp4datasize bytes; the next line copies
                ' the payload from mp4dataoffset into them.
                Dim data() As Byte = h264sink.GetVideoDataFragment(sample, True, gsp, -1, -1)
                If data Is Nothing Then
                    mpegstatus = 0
                    Exit Sub
                End If
                Buffer.BlockCopy(sample.samplebuffer, sample.mp4dataoffset, data, data.Length - sample.mp4datasize, sample.mp4datasize)
                retval = dlnasender.SendAsync(data, data.Length, DLNASAMPLEBUFFERSIZE, 0, -1)
            Else
                'Nop
                retval = False
            End If
            If Not retval Then mpegstatus = 0
        End If
    End Sub

    Private Sub receivecallback(ByVal ar As IAsyncResult)
        Dim numread As Integer
        Try
            numread = dlnasocket.EndReceive(ar)
        Catch ex As Exception
            closecore()
            Exit Sub
        End Try
        ' Zero bytes read means the peer closed the connection.
        If numread = 0 Then
            closecore()
            Exit Sub
        End If
        Try
            dlnasocket.BeginReceive(dlnabuffer, 0, BUFFERSIZE, Net.Sockets.SocketFlags.None, New AsyncCallback(AddressOf receivecallback), dlnasocket)
        Catch ex As Exception
            closecore()
        End Try
    End Sub

    Private Sub closecore()
        ' Only the first caller gets past this, so teardown and the disconnect event happen once
        ' even when Close, the receive callback and the timer race.
        If Interlocked.CompareExchange(closecounter, 1, 0) = 1 Then Exit Sub
        Try
            dlnasocket.Shutdown(Net.Sockets.SocketShutdown.Both)
        Catch ex As Exception
            'Already shutdown
        End Try
        dlnasocket.Close()
        dlnasender.Close()
        If Not dlnatimer Is Nothing Then
            dlnatimer.Change(-1, -1)
            dlnatimer.Dispose()
        End If
        firedisconnectedevent(2)
    End Sub

    ''' <summary>
    ''' Runs every 15 seconds and closes the stream when the sender reports no activity. The handle
    ''' keeps overlapping timer callbacks from running together.
    ''' </summary>
    Private Sub timercallback(ByVal state As Object)
        dlnatimerhandle.WaitOne()
        If dlnasender.Activity = 0 Then closecore()
        dlnatimerhandle.Set()
    End Sub

End Class

Public Class cSampleBuffer
    Public Event FlushSample(ByVal sample As cSample, ByVal remaining As Integer, ByRef accepted As Boolean)

    Public samplecount As Integer
    Private Const MAXSAMPLES As Integer = 512

    Private maxduration As Long
    Private maxsize As Integer
    ''' <summary>
    ''' Ring buffer: firstindex is the oldest sample and lastindex the newest. An empty buffer has
    ''' firstindex 0 and lastindex -1.
    ''' </summary>
    Private fifobuffer(MAXSAMPLES - 1) As cSample
    Private firstindex As Integer
    Private lastindex As Integer = -1
    Private actualduration As Long
    Private actualsize As Integer

    ''' <summary>
    ''' The duration is scaled by 10000, so 5000 becomes 50000000. It is compared with differences
    ''' of absolutetimestamp.
    ''' </summary>
    Public Sub Setup(ByVal duration As Integer, ByVal size As Integer)
        maxduration = duration * 10000L
        maxsize = size
    End Sub

    Public Sub PassSample(ByVal sample As cSample)

        'Remove first samples up to the next KEY FRAME if the maximum number of samples is reached
        If samplecount = MAXSAMPLES Then
            ' At least one sample is dropped. Dropping continues until the head is a key frame, or
            ' until the buffer empties if no key frame remains.
            Do
                actualsize -= fifobuffer(firstindex).size
                fifobuffer(firstindex) = Nothing
                samplecount -= 1
                If samplecount = 0 Then
                    firstindex = 0
                    lastindex = -1
                    Exit Do
                End If
                firstindex += 1
                If firstindex = MAXSAMPLES Then firstindex = 0
            Loop Until fifobuffer(firstindex).specialvideokeyframe
        End If
        lastindex += 1
        If lastindex = MAXSAMPLES Then lastindex = 0
        fifobuffer(lastindex) = sample
        samplecount += 1
        ' The duration spans from the oldest to the newest absolute timestamp.
        actualduration = fifobuffer(lastindex).absolutetimestamp - fifobuffer(firstindex).absolutetimestamp
        actualsize += fifobuffer(lastindex).size

        'Remove samples which exceed the legal samplebuffer duration sliding beginning at 2nd KEY FRAME
        For i As Integer = 0 To samplecount - 1
            'Break if there are enough samples in the buffer (test slides to 2nd KEY FRAME)
            If actualduration <= maxduration And actualsize <= maxsize And fifobuffer(firstindex).specialvideokeyframe Then Exit For
            ' The head is dropped while the buffer is over budget or the head is not a key frame.
            ' Afterwards the buffer is empty or starts on a key frame. If the head key frame alone
            ' overshoots the budget, everything up to the next key frame goes.
            actualsize -= fifobuffer(firstindex).size
            fifobuffer(firstindex) = Nothing
            samplecount -= 1
            If samplecount = 0 Then
                firstindex = 0
                lastindex = -1
                Exit For
            End If
            firstindex += 1
            If firstindex = MAXSAMPLES Then firstindex = 0
            'Get current duration
            actualduration = fifobuffer(lastindex).absolutetimestamp - fifobuffer(firstindex).absolutetimestamp
        Next
    End Sub

    ''' <summary>
    ''' With raise False the buffer is simply emptied. With raise True each sample is raised with
    ''' the count still behind it: K,P,P gives 2,1,0. Once a handler rejects a sample, the following
    ''' samples are skipped until the next key frame. The result is True only if a key frame was
    ''' seen and nothing was rejected after the last one.
    ''' </summary>
    Public Function Flush(ByVal raise As Boolean) As Boolean
        Dim firecontent As Boolean = False
        Dim index As Integer = firstindex
        Dim accept As Boolean
        Dim rejected As Boolean
        For i As Integer = 0 To samplecount - 1
            If raise Then
                'Flush if the samplebuffer is full till the first KEY FRAME
                If fifobuffer(index).specialvideokeyframe Then
                    rejected = False
                    firecontent = True
                End If
                If Not rejected Then
                    RaiseEvent FlushSample(fifobuffer(index), samplecount - i - 1, accept)
                    If Not accept Then
                        rejected = True
                        firecontent = False
                    End If
                End If
            End If
            fifobuffer(index) = Nothing
            index += 1
            If index = MAXSAMPLES Then index = 0
        Next
        ' The read position and counters reset; actualduration is recomputed by the next
        ' PassSample.
        firstindex = 0
        lastindex = -1
        samplecount = 0
        actualsize = 0
        Return firecontent
    End Function

End Class
