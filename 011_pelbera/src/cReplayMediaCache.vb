' Paces recorded video samples and object data for replay on a render thread, with forward,
' backward and paused playback at a fractional speed. SetDirection and SetSpeed change shared play
' state under internalhandle, and a reversal flushes the queues and waits for a key frame. The
' render thread anchors its clock to the newest sample, moves it by elapsed time times the speed,
' and releases items as they fall due, re-anchoring when a sample drifts too far. Producers are
' throttled through bufferhandle, which blocks InsertSample while the queue spans too much time;
' Close releases it.
#Region " Imports "

Imports belnotec
Imports dalbemex

#End Region

Public Class cReplayMediaCache

#Region " Private Constants "

    Private Const WAITRESOLUTION As Integer = 4
    ''' <summary>
    ''' Timer period in milliseconds: resetflag is raised every four minutes.
    ''' </summary>
    Private Const RESETINTERVAL As Integer = 240000
    ''' <summary>
    ''' Caps only the object data queue; samples are limited by the bufferhandle throttle instead.
    ''' </summary>
    Private Const MAXQUEUESIZE As Integer = 60

#End Region

#Region " Private Members "

    Private mediadelay As Long
    Private mediadelaymax As Long

    'Variables necessaires a la gestion du temps
    Private globaltimer As cTimer
    Private resettimer As Threading.Timer
    Private resetflag As Boolean

    'Variables pour le reglage de la position
    Private currentdirection As Integer = PLAYDIRECTION.PAUSED
    ''' <summary>
    ''' Last non-paused direction, used to tell a resume in the same direction from a reversal.
    ''' </summary>
    Private playlastdirection As Integer = PLAYDIRECTION.PAUSED
    Private playspeednumerator As Integer = 1
    Private playspeeddenominator As Integer = 1
    Private playpaused As Boolean
    Private playchange As Boolean

    'Variables necessaires au play des samples
    Private samplequeue As New Queue(Of cSample)
    Private sampletime As Long
    ''' <summary>
    ''' True after a flush: InsertSample drops frames until a key frame arrives.
    ''' </summary>
    Private samplewaiting As Boolean

    'Variables necessaires au play des object data
    Private objectdataqueue As New Queue(Of ObjectData)

    'Variables necessaires au timing des samples et object data
    Private currenttime As Long
    Private starttime As Long
    Private differencetime As Long

    Private internalhandle As New Threading.AutoResetEvent(True)
    ''' <summary>
    ''' Throttles InsertSample: the render thread resets it while the queue is too long and sets it
    ''' otherwise, and each Set releases one blocked caller.
    ''' </summary>
    Private bufferhandle As New Threading.AutoResetEvent(True)

    Private renderthread As Threading.Thread
    Private renderstop As Boolean

#End Region

#Region " Construction & Destruction "

    Public Sub New(ByVal delay As Integer, ByVal timer As cTimer)
        ' mediadelay is both the playout delay and the drift tolerance; mediadelaymax, 1.6 times
        ' it, is the span of buffered samples at which InsertSample starts blocking. A delay of
        ' 100 gives 1,000,000 and 1,600,000.
        mediadelay = 10000L * delay
        mediadelaymax = 16000L * delay

        globaltimer = timer

        renderthread = New Threading.Thread(AddressOf renderthreadwork)
        renderthread.Start()

        resettimer = New Threading.Timer(AddressOf resettimercallback, Nothing, RESETINTERVAL, RESETINTERVAL)
    End Sub

    Public Sub Close()
        'set le flag de fin
        internalhandle.WaitOne()
        renderstop = True
        internalhandle.Set()

        'join le thread
        If renderthread IsNot Nothing Then
            ' After the join, bufferhandle is set so an InsertSample blocked on it returns instead
            ' of waiting on a stopped thread.
            renderthread.Join()
        End If

        'release le waitonbuffer
        bufferhandle.Set()

        'fermer le timer
        resettimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        resettimer.Dispose()
    End Sub

#End Region

#Region " Public Functions "

    Public Sub SetDirection(ByVal direction As Integer, ByVal pause As Boolean)
        internalhandle.WaitOne()
        If direction <> currentdirection OrElse _
           playpaused <> pause Then

            ' A direction change re-anchors the timing, and a pending re-anchor is kept. Toggling
            ' pause alone does not.
            playchange = playchange OrElse direction <> currentdirection
            currentdirection = direction
            playpaused = pause

            ' The first non-paused direction is recorded as the last one, so starting playback
            ' never counts as a reversal.
            If currentdirection <> PLAYDIRECTION.PAUSED AndAlso playlastdirection = PLAYDIRECTION.PAUSED Then
                playlastdirection = currentdirection
            End If

            ' Flush when playback resumes in the opposite direction, or when direction PAUSED
            ' comes without the pause flag. Example: playing FORWARD, SetDirection(BACKWARD,
            ' False) finds playlastdirection FORWARD, so queued items are dropped and the next key
            ' frame starts the new direction; PAUSED then FORWARD again keeps them.
            If (currentdirection <> PLAYDIRECTION.PAUSED AndAlso currentdirection <> playlastdirection) OrElse _
               (currentdirection = PLAYDIRECTION.PAUSED AndAlso Not pause) Then

                resetsamples()
            End If

            If currentdirection <> PLAYDIRECTION.PAUSED Then
                playlastdirection = currentdirection
            End If
        End If
        internalhandle.Set()
    End Sub

    Public Sub SetSpeed(ByVal numerator As Integer, ByVal denominator As Integer)
        internalhandle.WaitOne()
        If numerator <> playspeednumerator OrElse _
           denominator <> playspeeddenominator Then

            ' playchange makes the render thread measure elapsed time from a fresh anchor rather
            ' than rescale time already played.
            playspeednumerator = numerator
            playspeeddenominator = denominator
            playchange = True
        End If
        internalhandle.Set()
    End Sub

    Public Sub InsertSample(ByVal sample As cSample)
        internalhandle.WaitOne()
        If renderstop Then
            internalhandle.Set()
            Exit Sub
        End If
        ' After a flush, frames before the next key frame are dropped; that key frame clears the
        ' wait.
        If samplewaiting Then
            If Not cCommon.IsKeyFrame(sample.mediasubtype) Then
                internalhandle.Set()
                Exit Sub
            End If
            samplewaiting = False
        End If

        ' Paused with nothing queued, the sample is rendered at once on the caller's thread,
        ' outside the lock, bypassing all timing.
        If currentdirection = PLAYDIRECTION.PAUSED AndAlso samplequeue.Count = 0 Then
            internalhandle.Set()
            RaiseEvent RenderVideoSample(sample)
        Else
            samplequeue.Enqueue(sample)
            ' The newest timestamp becomes the re-anchor point and the reference for the buffer
            ' span check.
            sampletime = sample.absolutetimestamp
            internalhandle.Set()
            ' Blocks only after releasing the lock, so the render thread can keep draining the
            ' queue and later set bufferhandle; its last verdict decides whether this returns at
            ' once.
            bufferhandle.WaitOne()
        End If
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

        If currentdirection = PLAYDIRECTION.PAUSED AndAlso objectdataqueue.Count = 0 Then
            internalhandle.Set()
            RaiseEvent RenderObjectData(data)
        Else
            objectdataqueue.Enqueue(data)
            internalhandle.Set()
        End If
    End Sub
    Public Sub ClearObjectData()
        internalhandle.WaitOne()
        objectdataqueue.Clear()
        internalhandle.Set()
    End Sub
#End Region

#Region " Private Functions "

    Private Sub resettimes(ByVal sampletime As Long)
        starttime = globaltimer.GetRelativeTimeStamp()
        currenttime = starttime
        differencetime = currenttime - sampletime
    End Sub

    Private Sub resetsamples()
        samplequeue.Clear()
        ' Nothing makes sampletime 0, which stops all timed release until a new sample arrives.
        sampletime = Nothing
        samplewaiting = True

        objectdataqueue.Clear()
    End Sub

#End Region

#Region " Thread "

    Private Sub renderthreadwork()
        While True
            internalhandle.WaitOne()
            If renderstop Then
                internalhandle.Set()
                Exit While
            End If

            Dim smpl As cSample = Nothing
            Dim objdata As ObjectData = Nothing

            ' While playpaused, nothing is dequeued and the clock stands still; only the buffer
            ' check below still runs.
            If Not playpaused Then
                If samplequeue.Count > 0 OrElse objectdataqueue.Count > 0 Then
                    If sampletime > 0 Then
                        ' A speed or direction change, or the periodic flag, restarts timing from
                        ' the newest sample instead of the old start time.
                        If playchange OrElse resetflag Then
                            resettimes(sampletime)
                            playchange = False
                            resetflag = False
                        End If

                        If Not playpaused AndAlso currentdirection <> PLAYDIRECTION.PAUSED Then
                            ' Elapsed timer time scaled by the speed fraction. Example: 2,000,000
                            ' elapsed at 3/2 gives 3,000,000, which moves currenttime forward or,
                            ' when playing backward, back by that much.
                            Dim delta As Long = CLng((globaltimer.GetRelativeTimeStamp() - starttime) * playspeednumerator / playspeeddenominator)
                            If currentdirection = PLAYDIRECTION.FORWARD Then
                                currenttime = starttime + delta
                            Else
                                currenttime = starttime - delta
                            End If
                        End If
                    End If
                End If

                If samplequeue.Count > 0 Then
                    Dim finalsampletime As Long
                    Dim hiccup As Boolean

                    Select Case currentdirection
                        Case PLAYDIRECTION.PAUSED
                            smpl = samplequeue.Dequeue()

                        Case PLAYDIRECTION.FORWARD
                            finalsampletime = samplequeue.Peek().absolutetimestamp + differencetime + mediadelay

                            'VÉRIFICATION D'INTEGRITÉ
                            hiccup = False
                            ' Drift guard: a head sample due more than mediadelay away from
                            ' currenttime either way forces a re-anchor on its own timestamp,
                            ' after which it is due at exactly the new currenttime plus
                            ' mediadelay. Example: currenttime 8,000,000, mediadelay 1,000,000 and
                            ' a due time of 10,500,000 trigger it.
                            If finalsampletime > currenttime + mediadelay Then
                                resettimes(samplequeue.Peek().absolutetimestamp)
                                hiccup = True
                            End If
                            If finalsampletime < currenttime - mediadelay Then
                                resettimes(samplequeue.Peek().absolutetimestamp)
                                hiccup = True
                            End If
                            If hiccup Then
                                finalsampletime = samplequeue.Peek().absolutetimestamp + differencetime + mediadelay
                            End If

                            If currenttime >= finalsampletime Then
                                smpl = samplequeue.Dequeue()
                            End If

                        Case PLAYDIRECTION.BACKWARD
                            ' Backward mirrors forward: the clock runs down, so a sample is due
                            ' once currenttime falls to its timestamp plus offset minus
                            ' mediadelay.
                            Dim finalsampletimebackward As Long = samplequeue.Peek().absolutetimestamp + differencetime - mediadelay
                            'VÉRIFICATION D'INTEGRITÉ
                            hiccup = False
                            If finalsampletimebackward < currenttime - mediadelay Then
                                resettimes(samplequeue.Peek().absolutetimestamp)
                                hiccup = True
                            End If
                            If finalsampletimebackward > currenttime + mediadelay Then
                                resettimes(samplequeue.Peek().absolutetimestamp)
                                hiccup = True
                            End If
                            If hiccup Then
                                finalsampletimebackward = samplequeue.Peek().absolutetimestamp + differencetime - mediadelay
                            End If
                            If currenttime <= finalsampletimebackward Then
                                smpl = samplequeue.Dequeue()
                            End If
                    End Select
                End If

                ' Object data uses the same anchor but has no drift guard, and waits until a
                ' sample has set sampletime.
                If objectdataqueue.Count > 0 AndAlso _
                   sampletime > 0 Then

                    Select Case currentdirection
                        Case PLAYDIRECTION.PAUSED
                            objdata = objectdataqueue.Dequeue()

                        Case PLAYDIRECTION.FORWARD
                            Dim finalobjectdatatime As Long = objectdataqueue.Peek().absolutetimestamp + differencetime + mediadelay
                            If currenttime >= finalobjectdatatime Then
                                objdata = objectdataqueue.Dequeue()
                            End If

                        Case PLAYDIRECTION.BACKWARD
                            Dim finalobjectdatatime As Long = objectdataqueue.Peek().absolutetimestamp + differencetime - mediadelay
                            If currenttime <= finalobjectdatatime Then
                                objdata = objectdataqueue.Dequeue()
                            End If
                    End Select
                End If
            End If

            If samplequeue.Count > 0 Then
                If currentdirection = PLAYDIRECTION.PAUSED Then
                    ' In PAUSED direction producers may add a sample only while at most one is
                    ' queued.
                    If samplequeue.Count > 1 Then
                        bufferhandle.Reset()
                    Else
                        bufferhandle.Set()
                    End If
                Else
                    ' While playing, producers block when the newest inserted timestamp lies
                    ' mediadelaymax or more from the head of the queue; Math.Abs makes the check
                    ' hold whichever way the timestamps run.
                    If Math.Abs(sampletime - samplequeue.Peek().absolutetimestamp) >= mediadelaymax Then
                        bufferhandle.Reset()
                    Else
                        bufferhandle.Set()
                    End If
                End If
            Else
                bufferhandle.Set()
                ' An emptied queue during play requests a re-anchor, so the next sample after a
                ' gap is timed from its own arrival.
                If currentdirection <> PLAYDIRECTION.PAUSED AndAlso resetflag = False Then
                    resetflag = True
                End If
            End If
            internalhandle.Set()

            ' Events are raised after the lock is released, as in the paused shortcut of
            ' InsertSample.
            If smpl IsNot Nothing Then RaiseEvent RenderVideoSample(smpl)
            If objdata IsNot Nothing Then RaiseEvent RenderObjectData(objdata)
            If smpl Is Nothing AndAlso objdata Is Nothing Then
                globaltimer.WaitExact(WAITRESOLUTION)
            End If
        End While
    End Sub

#End Region

#Region " Timer "

    Private Sub resettimercallback(ByVal state As Object)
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
