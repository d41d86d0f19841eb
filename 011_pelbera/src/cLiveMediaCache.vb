' Holds live video samples and object data back by a fixed delay and releases them on a dedicated
' render thread, paced by a shared cTimer. InsertSample and InsertObjectData enqueue under an
' AutoResetEvent that serves as a lock. The render thread anchors its clock to the newest sample
' timestamp and dequeues at most one sample and one object data per pass once their due time is
' reached, raising the events outside the lock. A periodic timer requests a re-anchor, and Close
' must be called to stop both the thread and the timer.
#Region " Imports "

Imports belnotec
Imports dalbemex

#End Region

Public Class cLiveMediaCache

#Region " Private Constants "

    Private Const WAITRESOLUTION As Integer = 4
    ''' <summary>
    ''' Threading.Timer period in milliseconds: every two minutes resetflag is raised so the render
    ''' thread re-anchors its clock to the newest sample.
    ''' </summary>
    Private Const RESETINTERVAL As Integer = 120000
    ''' <summary>
    ''' Per-queue cap; when the sample queue is full the sample is dropped and InsertSample then
    ''' waits for the next key frame.
    ''' </summary>
    Private Const MAXQUEUESIZE As Integer = 60

#End Region

#Region " Private Members "

    Private mediadelay As Long

    Private globaltimer As cTimer
    Private resettimer As Threading.Timer
    Private resetflag As Boolean

    'Variables necessaires au play des samples
    Private samplequeue As New Queue(Of cSample)
    Private sampletime As Long
    Private mpegstatus As Integer

    'Variable necessaire au play des object data
    Private objectdataqueue As New Queue(Of ObjectData)

    'Variables necessaires au timing des samples et object data
    Private currenttime As Long
    Private starttime As Long
    Private differencetime As Long

    ''' <summary>
    ''' Used as a lock: it starts signalled, WaitOne takes it and Set gives it back, so every exit
    ''' path must call Set or every other caller blocks for good.
    ''' </summary>
    Private internalhandle As New Threading.AutoResetEvent(True)

    Private renderthread As Threading.Thread
    Private renderstop As Boolean

#End Region

#Region " Construction & Destruction "

    Public Sub New(ByVal delay As Integer, ByVal timer As cTimer)
        ' The delay plus 40, scaled by 10000 into timestamp units; a delay of 60 gives 1,000,000.
        mediadelay = 10000L * (delay + 40)

        globaltimer = timer

        renderthread = New Threading.Thread(AddressOf renderthreadwork)
        renderthread.Start()

        resettimer = New Threading.Timer(AddressOf resettimercallback, Nothing, RESETINTERVAL, RESETINTERVAL)
    End Sub

    Public Sub Close()
        internalhandle.WaitOne()
        ' Set under the lock so the render thread sees it on its next pass; inserts arriving
        ' afterwards are ignored.
        renderstop = True
        internalhandle.Set()

        renderthread.Join()

        resettimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        resettimer.Dispose()
    End Sub

#End Region

#Region " Public Functions "

    Public Sub InsertSample(ByVal sample As cSample)
        internalhandle.WaitOne()
        If renderstop Then
            internalhandle.Set()
            Exit Sub
        End If
        ' After an overflow, frames are dropped until a key frame arrives, so playback restarts at
        ' a key frame rather than mid-sequence.
        If mpegstatus = SAMPLEMPEGSTATUS.SEARCHKEY Then
            If Not cCommon.IsKeyFrame(sample.mediasubtype) Then
                internalhandle.Set()
                Exit Sub
            End If
        End If
        If samplequeue.Count >= MAXQUEUESIZE Then
            mpegstatus = SAMPLEMPEGSTATUS.SEARCHKEY
            internalhandle.Set()
            Exit Sub
        End If

        mpegstatus = SAMPLEMPEGSTATUS.PLAY
        samplequeue.Enqueue(sample)
        ' The newest accepted timestamp is the anchor resettimes uses; the render thread releases
        ' nothing while it is still zero.
        sampletime = sample.relativetimestamp
        internalhandle.Set()
    End Sub

    Public Sub InsertObjectData(ByVal data As ObjectData)
        internalhandle.WaitOne()
        If renderstop Then
            internalhandle.Set()
            Exit Sub
        End If
        If objectdataqueue.Count >= MAXQUEUESIZE Then
            internalhandle.Set()
            Exit Sub
        End If

        objectdataqueue.Enqueue(data)
        internalhandle.Set()
    End Sub
    Public Sub ClearObjectData()
        internalhandle.WaitOne()
        objectdataqueue.Clear()
        internalhandle.Set()
    End Sub
#End Region

#Region " Private Functions "

    ''' <summary>
    ''' Re-anchors so that a sample stamped sampletime falls due at now plus mediadelay. Example:
    ''' now 5,000,000 and sampletime 2,000,000 give differencetime 3,000,000; with mediadelay
    ''' 1,000,000 a queued sample stamped 1,900,000 is due at 5,900,000.
    ''' </summary>
    Private Sub resettimes(ByVal sampletime As Long)
        starttime = globaltimer.GetRelativeTimeStamp()
        currenttime = starttime
        differencetime = currenttime - sampletime
    End Sub

#End Region

#Region " Thread "

    Private Sub renderthreadwork()
        resetflag = True
        While True
            internalhandle.WaitOne()
            If renderstop Then
                internalhandle.Set()
                Exit While
            End If

            Dim smpl As cSample = Nothing
            Dim objdata As ObjectData = Nothing

            If samplequeue.Count > 0 OrElse objectdataqueue.Count > 0 Then
                ' Object data also waits for the first sample, because both queues are timed
                ' against the same anchor.
                If sampletime > 0 Then
                    If resetflag Then
                        resettimes(sampletime)
                        resetflag = False
                    End If

                    Dim delta As Long = globaltimer.GetRelativeTimeStamp() - starttime
                    currenttime = starttime + delta

                    Dim finalsampletime As Long
                    If samplequeue.Count > 0 Then
                        finalsampletime = samplequeue.Peek().relativetimestamp + differencetime + mediadelay
                        If currenttime >= finalsampletime Then
                            smpl = samplequeue.Dequeue()
                        End If
                    End If

                    If objectdataqueue.Count > 0 Then
                        finalsampletime = objectdataqueue.Peek().relativetimestamp + differencetime + mediadelay
                        If currenttime >= finalsampletime Then
                            objdata = objectdataqueue.Dequeue()
                        End If
                    End If
                End If
            End If
            ' Released before the events are raised, so handlers that call back into the Insert
            ' methods do not block on the lock held here.
            internalhandle.Set()

            If smpl IsNot Nothing Then RaiseEvent RenderVideoSample(smpl)
            If objdata IsNot Nothing Then RaiseEvent RenderObjectData(objdata)
            ' Only an idle pass waits; after a release the loop runs again at once, so a backlog
            ' of due items drains one per pass.
            If smpl Is Nothing AndAlso objdata Is Nothing Then
                globaltimer.WaitExact(WAITRESOLUTION)
            End If
        End While
    End Sub

#End Region

#Region " Timer "

    Private Sub resettimercallback(ByVal state As Object)
        ' Runs on a thread-pool thread and only raises the flag; the render thread does the
        ' re-anchor.
        resetflag = True
    End Sub

#End Region

#Region " RenderVideoSample "

    Public Event RenderVideoSample(ByVal sample As cSample)

#End Region

#Region " RenderObjectData "

    Public Event RenderObjectData(ByVal data As ObjectData)

#End Region

End Class
