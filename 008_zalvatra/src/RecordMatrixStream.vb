' Feeds a MediaRecorder, either directly or through a buffer that holds samples for streamdelay
' ticks. Update must run first: it sets the device id, since samples are dropped while it is 0,
' and also the delay, the audio and dry-run flags and the event keys attached to mediatype 0
' samples. flushbufferedsamples empties the buffer on request or on Close.
Imports belnotec
Imports privaza

Public Class RecordMatrixStream : Inherits BaseMatrixStream

    Public recorderindex As Integer
    Public recorder As MediaRecorder
    Public streamrecordaudio As Boolean
    Public streamdelay As Long
    Public streamdryrun As Boolean
    Dim bufferqueue As New Queue(Of MediaSample)
    Dim bufferkeyframeflag As Boolean = True
    Dim eventdynamiclist As New List(Of Integer)

    Public Sub New(timer As dalbemex.MainTimer)

        MyBase.New(timer)

        streamtype = 2
        connected = True

    End Sub

    Public Overrides Sub Close()

        streamhandle.WaitOne()

        If streamdelay > 0 AndAlso streamdryrun = False Then
            flushbufferedsamples(Long.MaxValue)
        End If

        connected = False

        streamhandle.Set()

    End Sub

    Public Overrides Sub HandleSample(sample As MediaSample)

        If streamdeviceid = 0 Then Exit Sub

        If sample.mediatype = 0 Then
            If auditvideosample(sample.videosubtype) = False Then Exit Sub
        End If

        Dim recordsample As MediaSample = sample

        ' mediatype 1 samples are recorded only if streamrecordaudio is set, but their timestamp
        ' still drives the buffer release below.
        If sample.mediatype = 1 AndAlso streamrecordaudio = False Then
            recordsample = Nothing
        End If

        If streamdelay = 0 Then

            If recordsample Is Nothing = False Then
                ' A dry run counts as success; a negative recorder result sets keyframeflag, so
                ' dependents wait for a starting subtype.
                If (If(streamdryrun, 0, recordhandlesample(sample, 0))) < 0 Then keyframeflag = True
            End If

        Else

            If recordsample Is Nothing = False Then bufferqueue.Enqueue(recordsample)

            outputbufferedsamples(sample.relativetimestamp)

        End If

    End Sub

    Public Sub Update(channel As BaseMatrixChannel, deviceid As Short, framerate As Double, ishigh As Integer, recordaudio As Integer, delay As Integer, dryrun As Boolean, flushtimestamp As Long, eventlist As SortedList(Of Integer, Integer))

        streamhandle.WaitOne()

        matrixchannel = channel
        streamrecordaudio = recordaudio = 1
        ' delay is in seconds: 5 gives 5 * 1000 * 10000 = 50000000 ticks.
        streamdelay = delay * 1000L * TimeSpan.TicksPerMillisecond
        streamdryrun = dryrun

        eventdynamiclist.Clear()
        If eventlist IsNot Nothing Then eventdynamiclist.AddRange(eventlist.Keys)
        recorder.UpdateEvents(deviceid, eventdynamiclist)

        If flushtimestamp > -1 Then flushbufferedsamples(flushtimestamp)

        updatedevicecontext(deviceid, framerate, ishigh)

        streamhandle.Set()

    End Sub

    Private Function recordhandlesample(sample As MediaSample, priority As Integer) As Integer

        If sample.mediatype = 0 AndAlso eventdynamiclist.Count > 0 Then
            createdynamiceventlists(sample)
        End If

        Return recorder.QueueSample(sample, priority)

    End Function

    Private Sub outputbufferedsamples(timestamp As Long)

        Do While bufferqueue.Count > 0

            Dim sample = bufferqueue.Peek
            Dim delta = timestamp - sample.relativetimestamp
            ' Only a keyframe younger than streamdelay stops the release, so a keyframe leaves
            ' together with the samples behind it. With a 5 s delay, a keyframe buffered at 0 s is
            ' held while samples arrive at 4 s, and it is released with its followers when one
            ' arrives at 6 s.
            If sample.videokeyframe AndAlso delta < streamdelay Then Exit Do

            bufferqueue.Dequeue()

            If sample.mediatype = 0 Then
                ' bufferkeyframeflag drops mediatype 0 non-keyframes until a keyframe is released,
                ' and a recorder failure sets it again.
                If sample.videokeyframe Then
                    bufferkeyframeflag = False
                ElseIf bufferkeyframeflag Then
                    Continue Do
                End If
            End If

            Dim retcode = If(streamdryrun, 0, recordhandlesample(sample, 0))
            If retcode < 0 AndAlso sample.mediatype = 0 Then bufferkeyframeflag = True

        Loop

    End Sub

    Private Sub flushbufferedsamples(flushtimestamp As Long)

        ' A flush time of 0 discards the whole buffer and makes the live path wait for a starting
        ' subtype.
        If flushtimestamp = 0 Then
            keyframeflag = True
            bufferqueue.Clear()
            Exit Sub
        End If

        Do While bufferqueue.Count > 0

            Dim sample = bufferqueue.Dequeue

            ' The first sample at or after the flush time ends the loop and is discarded with the
            ' rest by Clear; earlier samples are queued with priority 1.
            If sample.relativetimestamp >= flushtimestamp Then Exit Do

            If sample.mediatype = 0 Then
                If sample.videokeyframe Then
                    bufferkeyframeflag = False
                ElseIf bufferkeyframeflag Then
                    Continue Do
                End If
            End If

            Dim retcode = recordhandlesample(sample, 1)

            If retcode < 0 AndAlso sample.mediatype = 0 Then bufferkeyframeflag = True

        Loop

        ' The live path inherits the buffer's keyframe state, so a buffer that was waiting for a
        ' keyframe leaves the audit waiting too.
        keyframeflag = bufferkeyframeflag
        bufferqueue.Clear()

    End Sub

    Private Sub createdynamiceventlists(sample As MediaSample)

        ' Writes only this stream's recorderindex slot, with a copy of the keys, so a later Update
        ' does not change lists already attached.
        sample.eventdynamiclists(recorderindex) = New List(Of Integer)

        sample.eventdynamiclists(recorderindex).AddRange(eventdynamiclist)

    End Sub

End Class
