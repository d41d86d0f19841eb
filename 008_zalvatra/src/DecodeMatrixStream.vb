' Decodes incoming video samples and hands each decoded frame to registered callbacks, each
' throttled to its own delivery rate. SyncInit builds one decoder per codec, and SyncClose closes
' them. AsyncHandleSample picks the decoder from the sample's video type and decodes either to a
' pointer state or to a bitmap buffer, depending on decodetype. RegisterDecodeCallback and
' UnregisterDecodeCallback maintain a list keyed by reason. After each change they recompute the
' highest requested decode rate and high flag and pass them to Update. registerhandle serialises
' every access to that list between registration and frame delivery.
Imports belnotec
Imports solrenor
Imports telnotro

Public Class DecodeMatrixStream
    Inherits AsyncMatrixStream

    Private mjpegdecoder As VideoMJPEGDecoder
    Private mpeg4decoder, h264decoder, h265decoder, av1decoder, mjpeggpudecoder As VideoMPEGDecoder
    Public decodetype As DECODETYPE

    ''' <summary>
    ''' Keyed by the caller's reason code, so each reason has at most one callback.
    ''' </summary>
    Private decodecallbacklist As New SortedList(Of Integer, CallbackState)
    ''' <summary>
    ''' Starts signalled and acts as a non-reentrant lock around decodecallbacklist.
    ''' </summary>
    Private registerhandle As New Threading.AutoResetEvent(True)
    Private gpumanager As GPUUnitManager
    Private gpuusegpu As Integer
    Private gpucudaindex As Integer
    Private jpeghelper As New JPEGFormatHelper

    Private jpeggpuused, jpegdecoderset As Boolean

    Public Sub New(ByVal timer As dalbemex.MainTimer, ByVal type As DECODETYPE, ByVal manager As GPUUnitManager, ByVal usegpu As Integer, ByVal cudaindex As Integer)
        MyBase.New(timer)
        streamtype = zalvatra.STREAMTYPE.DECODE
        streamdecode = True
        decodetype = type
        gpumanager = manager
        gpuusegpu = usegpu
        gpucudaindex = cudaindex
        SyncStart()
    End Sub

    Public Function GetGPUUseGPU() As Integer
        Return gpuusegpu
    End Function

    Public Function GetGPUIndex() As Integer
        Return gpucudaindex
    End Function

    Public Overrides Sub SyncInit()
        ' With DECODETYPE.POINTER the GPU-capable decoders are asked to prefer buffer output;
        ' otherwise they are not.
        Dim preferbuffer As Boolean = (decodetype = DECODETYPE.POINTER)
        mjpegdecoder = New VideoMJPEGDecoder(globaltimer, False)
        mpeg4decoder = New VideoMPEGDecoder(globaltimer, False, gpumanager, VideoMPEGDecoder.DECODERTYPE.MPEG4, 0, 0, 0, 0, -1, False, False)
        h264decoder = New VideoMPEGDecoder(globaltimer, False, gpumanager, VideoMPEGDecoder.DECODERTYPE.H264, gpuusegpu, VideoMPEGDecoder.DECODEFILTER.POINT, 0, 0, gpucudaindex, preferbuffer, False)
        h265decoder = New VideoMPEGDecoder(globaltimer, False, gpumanager, VideoMPEGDecoder.DECODERTYPE.H265, gpuusegpu, VideoMPEGDecoder.DECODEFILTER.POINT, 0, 0, gpucudaindex, preferbuffer, False)
        av1decoder = New VideoMPEGDecoder(globaltimer, False, gpumanager, VideoMPEGDecoder.DECODERTYPE.AV1, gpuusegpu, VideoMPEGDecoder.DECODEFILTER.POINT, 0, 0, gpucudaindex, preferbuffer, False)
        mjpeggpudecoder = New VideoMPEGDecoder(globaltimer, False, gpumanager, VideoMPEGDecoder.DECODERTYPE.MJPEG, gpuusegpu, VideoMPEGDecoder.DECODEFILTER.POINT, 0, 0, gpucudaindex, preferbuffer, False)
    End Sub

    Public Overrides Sub SyncClose()
        mjpegdecoder.Close()
        mpeg4decoder.Close()
        h264decoder.Close()
        h265decoder.Close()
        av1decoder.Close()
        mjpeggpudecoder.Close()
    End Sub

    ''' <summary>
    ''' Registering an existing reason with identical settings is a no-op and does not call Update.
    ''' Changed settings update the entry in place but keep its original callback.
    ''' </summary>
    Public Sub RegisterDecodeCallback(ByVal reason As Integer, ByVal decodeframerate As Double, ByVal bitmapframerate As Double, ByVal ishigh As Integer, ByVal callback As DecodeAction)
        registerhandle.WaitOne()

        Dim state As CallbackState
        If decodecallbacklist.ContainsKey(reason) Then
            state = decodecallbacklist(reason)
            If state.decodeframerate = decodeframerate AndAlso state.bitmapframerate = bitmapframerate AndAlso state.ishigh = ishigh Then
                registerhandle.Set()
                Return
            End If
            state.decodeframerate = decodeframerate
            state.bitmapframerate = bitmapframerate
            state.ishigh = ishigh
            If bitmapframerate = 0.0 Then
                state.sampledifference = 0
            Else
                ' The interval between deliveries is 10,000,000 divided by the rate, rounded to
                ' Long. For example, 25 gives 400000 and 3 gives 3333333. A rate of 0 means every
                ' frame, so no interval applies.
                state.sampledifference = 10000000 / bitmapframerate
            End If
            ' The first frame at or after the current timer reading is delivered.
            state.sampletimestamp = globaltimer.GetRelativeTimeStamp
        Else
            state = New CallbackState With {.id = reason, .decodeframerate = decodeframerate, .bitmapframerate = bitmapframerate, .ishigh = ishigh, .callback = callback}
            If bitmapframerate = 0.0 Then
                state.sampledifference = 0
            Else
                state.sampledifference = 10000000 / bitmapframerate
            End If
            state.sampletimestamp = globaltimer.GetRelativeTimeStamp
            decodecallbacklist.Add(reason, state)
        End If

        Dim ish As Integer
        Dim framerate As Double = getmaxdecodeframerate(ish)

        registerhandle.Set()
        ' Update is called after the lock is released, with the maximum decode rate over all
        ' entries.
        Update(matrixchannel, 0, 0, streamdeviceid, framerate, Math.Max(ish, ishigh))
    End Sub

    ''' <summary>
    ''' Returns True once no callbacks remain. Removing an unknown reason still recomputes and calls
    ''' Update; with an empty list the rate passed on is -1 and the high flag is 0.
    ''' </summary>
    Public Function UnregisterDecodeCallback(ByVal reason As Integer) As Boolean
        registerhandle.WaitOne()

        decodecallbacklist.Remove(reason)
        Dim ishigh As Integer
        Dim framerate As Double = getmaxdecodeframerate(ishigh)
        Dim empty As Boolean = (decodecallbacklist.Count = 0)

        registerhandle.Set()
        Update(matrixchannel, 0, 0, streamdeviceid, framerate, ishigh)
        Return empty
    End Function

    Public Overrides Sub AsyncHandleSample(ByVal sample As MediaSample)
        Dim state As PointerState = Nothing
        Dim buffer As BufferState = Nothing
        Dim width, height As Integer
        Dim videotype As SAMPLEVIDEOTYPE

        Dim sampletype As SAMPLEVIDEOTYPE = MediaSample.GetVideoType(sample.videosubtype)
        If sampletype = SAMPLEVIDEOTYPE.MJPEG Then
            videotype = SAMPLEVIDEOTYPE.MJPEG
            ' The configuration attempt is made only once, on the first MJPEG sample.
            If Not jpegdecoderset Then
                jpegdecoderset = True
                jpeggpuused = mjpeggpudecoder.TryConfigureMJPG(1, 1) AndAlso False
            End If
            If Not jpeggpuused Then
                If decodetype = DECODETYPE.POINTER Then
                    state = mjpegdecoder.DecodeSamplePointer(sample, width, height)
                Else
                    buffer = mjpegdecoder.DecodeSampleBitmap(sample, width, height)
                End If
            Else
                ' On this path width and height come from the JPEG header, and decoding is skipped
                ' when either is not positive.
                jpeghelper.SetData(sample.samplebuffer, MediaSample.HEADERSIZE, sample.mediasize - MediaSample.HEADERSIZE)
                Dim size As IntSize = jpeghelper.ReadImageSize
                If size.width > 0 AndAlso size.height > 0 Then
                    width = size.width
                    height = size.height
                    If decodetype = DECODETYPE.POINTER Then
                        state = mjpeggpudecoder.DecodeSamplePointer(sample, width, height)
                    Else
                        buffer = mjpeggpudecoder.DecodeSampleBitmap(sample, width, height)
                    End If
                End If
            End If
        ElseIf sampletype = SAMPLEVIDEOTYPE.H264 Then
            videotype = SAMPLEVIDEOTYPE.H264
            If decodetype = DECODETYPE.POINTER Then
                state = h264decoder.DecodeSamplePointer(sample, width, height)
            Else
                buffer = h264decoder.DecodeSampleBitmap(sample, width, height)
            End If
        ElseIf sampletype = SAMPLEVIDEOTYPE.H265 Then
            videotype = SAMPLEVIDEOTYPE.H265
            If decodetype = DECODETYPE.POINTER Then
                state = h265decoder.DecodeSamplePointer(sample, width, height)
            Else
                buffer = h265decoder.DecodeSampleBitmap(sample, width, height)
            End If
        ElseIf sampletype = SAMPLEVIDEOTYPE.AV1 Then
            videotype = SAMPLEVIDEOTYPE.AV1
            If decodetype = DECODETYPE.POINTER Then
                state = av1decoder.DecodeSamplePointer(sample, width, height)
            Else
                buffer = av1decoder.DecodeSampleBitmap(sample, width, height)
            End If
        ElseIf sampletype = SAMPLEVIDEOTYPE.MPEG Then
            videotype = SAMPLEVIDEOTYPE.MPEG
            If decodetype = DECODETYPE.POINTER Then
                state = mpeg4decoder.DecodeSamplePointer(sample, width, height)
            Else
                buffer = mpeg4decoder.DecodeSampleBitmap(sample, width, height)
            End If
        End If

        ' Frames are fanned out only when one of the two outputs holds a result.
        If state.infopointer <> IntPtr.Zero OrElse buffer IsNot Nothing Then
            Dim framesize As New IntSize(width, height)

            ' Callbacks run while the lock is held, so a callback must not call Register or
            ' Unregister on this stream, or it blocks.
            registerhandle.WaitOne()
            For Each pair As KeyValuePair(Of Integer, CallbackState) In decodecallbacklist
                Dim callbackstate As CallbackState = pair.Value
                ' A bitmap rate of -1 means the entry gets no frames at all, 0 means every frame,
                ' and any other value is throttled.
                If callbackstate.bitmapframerate <> -1.0 Then
                    If callbackstate.bitmapframerate = 0.0 Then
                        ' Each delivery adds its own reference to the buffer, so every callback
                        ' owns one.
                        If buffer IsNot Nothing Then buffer.AddRef()
                        callbackstate.callback.Invoke(streamdeviceid, sample.absolutetimestamp, sample.relativetimestamp, framesize, sample, state, buffer, gpucudaindex, videotype)
                    Else
                        ' Due time T with difference 400000: a sample at T is delivered and the
                        ' next is due at T+400000. A late sample at T+1000000 would move the due
                        ' time to T+800000, which is then raised to T+1000000 so missed slots are
                        ' not made up in a burst.
                        If sample.relativetimestamp >= callbackstate.sampletimestamp Then
                            callbackstate.sampletimestamp += callbackstate.sampledifference
                            If callbackstate.sampletimestamp < sample.relativetimestamp Then callbackstate.sampletimestamp = sample.relativetimestamp
                            If buffer IsNot Nothing Then buffer.AddRef()
                            callbackstate.callback.Invoke(streamdeviceid, sample.absolutetimestamp, sample.relativetimestamp, framesize, sample, state, buffer, gpucudaindex, videotype)
                        ElseIf callbackstate.sampletimestamp - sample.relativetimestamp > callbackstate.sampledifference Then
                            callbackstate.sampletimestamp = sample.relativetimestamp
                        End If
                    End If
                End If
            Next
            registerhandle.Set()
        End If
    End Sub

    ''' <summary>
    ''' Starts at -1 for an empty list; a rate of 0 on any entry makes the result 0, otherwise the
    ''' largest rate wins. For example, 5 and 10 give 10, while 5, 0 and 10 give 0. ishigh is only
    ''' ever set to 1, never cleared, so callers must pass it in as 0.
    ''' </summary>
    Private Function getmaxdecodeframerate(ByRef ishigh As Integer) As Double
        Dim framerate As Double = -1

        For Each pair As KeyValuePair(Of Integer, CallbackState) In decodecallbacklist
            If pair.Value.decodeframerate = 0.0 Then
                ' A rate of 0 already asks for everything, so later rates do not replace it.
                framerate = 0.0
            ElseIf framerate <> 0.0 AndAlso pair.Value.decodeframerate > framerate Then
                framerate = pair.Value.decodeframerate
            End If
            If pair.Value.ishigh = 1 Then
                ishigh = 1
            End If
        Next

        Return framerate
    End Function

    ''' <summary>
    ''' A class, so changes made through a reference taken from decodecallbacklist update the stored
    ''' entry. sampletimestamp holds the next due time and sampledifference the interval between
    ''' deliveries.
    ''' </summary>
    Private Class CallbackState
        Public id As Integer
        Public decodeframerate As Double
        Public bitmapframerate As Double
        Public ishigh As Integer
        Public callback As DecodeAction
        Public sampledifference As Long
        Public sampletimestamp As Long
    End Class

End Class
