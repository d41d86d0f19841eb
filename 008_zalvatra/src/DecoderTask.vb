' Runs one timed decode workload on its own thread, which the constructor creates and starts. The
' thread opens a decoder, decodes the first sample, sets decodeopenhandle and then blocks on
' decodestarthandle. Callers must use Open, then Start with a shared timestamp, then Wait, before
' reading TaskFailed or TaskDuration. The sample list is the same instance shared by every task in
' a round.
Imports System.IO
Imports System.Threading
Imports belnotec
Imports telnotro
Imports dalbemex
Public Class DecoderTask
    Private decodetimer As MainTimer
    Private decodemanager As GPUUnitManager
    Private decodeindex As Integer
    Private decodetype As Integer
    Private decodesamplelist As List(Of MediaSample)
    Private decoderepeat As Integer

    Private mjpegdecoder As VideoMJPEGDecoder
    Private mpegdecoder As VideoMPEGDecoder

    Private decoderthread As Thread
    Private decodeopenhandle As New ManualResetEvent(False)
    Private decodestarthandle As New ManualResetEvent(False)

    ''' <summary>
    ''' decodestart is set by Start and decodestop by the thread, both in the timer's relative
    ''' units. A decodestop of -1 means the last decode failed.
    ''' </summary>
    Private decodestart As Long
    Private decodestop As Long

    Public Sub New(timer As MainTimer, manager As GPUUnitManager, gpuindex As Integer, videotype As SAMPLEVIDEOTYPE, samplelist As List(Of MediaSample), repeat As Integer)
        decodetimer = timer
        decodemanager = manager
        decodeindex = gpuindex
        decodetype = videotype
        decodesamplelist = samplelist
        decoderepeat = repeat

        decoderthread = New Thread(AddressOf decoderthreadwork)
        decoderthread.Start()
    End Sub

    Public ReadOnly Property TaskFailed As Boolean
        Get
            Return decodestop = -1
        End Get
    End Property
    Public ReadOnly Property TaskDuration As TimeSpan
        Get
            ' Treats the relative timestamps as TimeSpan ticks; the value is only meaningful after
            ' Wait.
            Return TimeSpan.FromTicks(decodestop - decodestart)
        End Get
    End Property

    Public Sub Open()
        ' Blocks until the thread has built its decoder and decoded the first sample. The sample
        ' list must not be empty, since the thread reads item 0.
        decodeopenhandle.WaitOne()
    End Sub

    Public Sub Start(timestamp As Long)
        ' Written before the event is set, so the value is already in place when the thread is
        ' released.
        decodestart = timestamp
        decodestarthandle.Set()
    End Sub

    Public Sub Wait()
        decoderthread.Join()
    End Sub

    Private Sub decoderthreadwork()
        '' open decoder
        Dim decodewidth, decodeheight As Integer
        Dim jpegreader As New JPEGFormatHelper()
        ' Only the GPU MJPEG path reads width and height from the first JPEG's header; every other
        ' path passes 0 for both.
        If decodeindex > -1 AndAlso decodetype = SAMPLEVIDEOTYPE.mjpeg Then
            Dim samplevalue As MediaSample = decodesamplelist(0)
            jpegreader.SetData(samplevalue.samplebuffer, MediaSample.HEADERSIZE, samplevalue.mediasize - MediaSample.HEADERSIZE)

            Dim imagesize As IntSize = jpegreader.ReadImageSize()
            decodewidth = imagesize.width
            decodeheight = imagesize.height
        End If

        ' Index -1 is the value DecoderCPUTest passes. Any other value selects decoders bound to
        ' that GPU that output rgbapacked instead of nv12.
        If decodeindex = -1 Then
            Select Case decodetype
                Case SAMPLEVIDEOTYPE.mjpeg
                    mjpegdecoder = New VideoMJPEGDecoder(decodetimer, True)
                Case SAMPLEVIDEOTYPE.h264
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.h264, GPUPICTUREFORMAT.nv12, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, -1, False, False)
                Case SAMPLEVIDEOTYPE.h265
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.h265, GPUPICTUREFORMAT.nv12, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, -1, False, False)
                Case SAMPLEVIDEOTYPE.av1
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.av1, GPUPICTUREFORMAT.nv12, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, -1, True, False)
            End Select
        Else
            Select Case decodetype
                Case SAMPLEVIDEOTYPE.mjpeg
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.mjpeg, GPUPICTUREFORMAT.rgbapacked, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, decodeindex, True, True)
                Case SAMPLEVIDEOTYPE.h264
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.h264, GPUPICTUREFORMAT.rgbapacked, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, decodeindex, True, True)
                Case SAMPLEVIDEOTYPE.h265
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.h265, GPUPICTUREFORMAT.rgbapacked, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, decodeindex, True, True)
                Case SAMPLEVIDEOTYPE.av1
                    mpegdecoder = New VideoMPEGDecoder(decodetimer, True, decodemanager, SAMPLEVIDEOTYPE.av1, GPUPICTUREFORMAT.rgbapacked, GPUCOLORSPACE.rec709, GPUDEINTERLACE.weave, 0, decodeindex, True, True)
            End Select
        End If

        '' decode first sample to get image size
        Dim decoderesult As PointerState
        If mjpegdecoder IsNot Nothing Then
            ' This warm-up decode runs before the start signal, so it is not part of the timed
            ' duration. Its result is checked at the top of the first pass.
            decoderesult = mjpegdecoder.DecodeSamplePointer(decodesamplelist(0), decodewidth, decodeheight)
        Else
            decoderesult = mpegdecoder.DecodeSamplePointer(decodesamplelist(0), decodewidth, decodeheight)
        End If

        '' signal open file cache
        decodeopenhandle.Set()

        '' wait signal start decode
        decodestarthandle.WaitOne()

        '' decode total writed files
        For x = 0 To decoderepeat - 1
            '' read failed, consider task failed and return
            If decoderesult.infopointer = IntPtr.Zero Then
                Exit For
            End If

            For y = 0 To decodesamplelist.Count - 1
                If mjpegdecoder IsNot Nothing Then
                    decoderesult = mjpegdecoder.DecodeSamplePointer(decodesamplelist(y), decodewidth, decodeheight)
                Else
                    decoderesult = mpegdecoder.DecodeSamplePointer(decodesamplelist(y), decodewidth, decodeheight)
                End If
            Next
        Next

        '' record process end datetime
        If decoderesult.infopointer <> IntPtr.Zero Then
            decodestop = decodetimer.GetRelativeTimeStamp()
        Else
            decodestop = -1
        End If

        '' release resource
        If mjpegdecoder IsNot Nothing Then mjpegdecoder.Close()
        If mpegdecoder IsNot Nothing Then mpegdecoder.Close()
    End Sub
End Class
