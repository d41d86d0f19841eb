' Moves sample handling onto a dedicated worker thread: HandleSample filters samples and queues up
' to ten, and the worker passes each one to AsyncHandleSample. SyncStart must run once before
' samples arrive. Close signals the worker, joins it, then calls SyncClose, while AsyncInit and
' AsyncClose run on the worker itself.
Imports System.Threading
Imports belnotec

Public MustInherit Class AsyncMatrixStream
    Inherits BaseMatrixStream

    Const SAMPLELIMIT = 10

    Dim samplethread As Thread
    Dim samplehandle As New ManualResetEvent(False)
    Dim closehandle As New ManualResetEvent(False)
    Dim queuehandle As New AutoResetEvent(True)
    Dim samplequeue As New Queue(Of MediaSample)

    Public MustOverride Sub AsyncHandleSample(sample As MediaSample)

    Public Sub New(timer As dalbemex.MainTimer)

        MyBase.New(timer)

        samplethread = New Thread(AddressOf samplethreadwork)

    End Sub

    Public Sub SyncStart()

        SyncInit()

        samplethread.Start()

        connected = True

    End Sub

    Public Overridable Sub SyncInit()

    End Sub

    Public Overridable Sub SyncClose()

    End Sub

    Public Overridable Sub AsyncInit()

    End Sub

    Public Overridable Sub AsyncClose()

    End Sub

    Public NotOverridable Overrides Sub HandleSample(sample As MediaSample)

        If sample.mediatype = 1 Then Exit Sub
        If Not auditvideosample(sample.videosubtype) Then Exit Sub

        queuehandle.WaitOne()

        ' A full queue drops the sample and sets keyframeflag, so dependent subtypes are refused
        ' until a starting one arrives.
        If samplequeue.Count = SAMPLELIMIT Then

            keyframeflag = True
            queuehandle.Set()
            Exit Sub

        End If

        samplequeue.Enqueue(sample)
        samplehandle.Set()

        queuehandle.Set()

    End Sub

    Public NotOverridable Overrides Sub Close()

        connected = False

        closehandle.Set()
        samplethread.Join()

        SyncClose()

    End Sub

    Private Sub samplethreadwork()

        Dim eventarray(1) As ManualResetEvent
        eventarray(0) = closehandle
        eventarray(1) = samplehandle

        AsyncInit()

        Do

            ' Close is index 0, so it wins when both are set, and samples still queued are not
            ' handled.
            If WaitHandle.WaitAny(eventarray) = 0 Then Exit Do

            queuehandle.WaitOne()

            Dim nextsample = samplequeue.Dequeue
            ' The reset happens under the queue lock, so a concurrent enqueue cannot lose its
            ' signal.
            If samplequeue.Count = 0 Then samplehandle.Reset()

            queuehandle.Set()

            AsyncHandleSample(nextsample)

        Loop

        AsyncClose()

    End Sub

End Class
