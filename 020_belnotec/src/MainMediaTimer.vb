''' <summary>
''' Shares one periodic timer among up to 4096 subscribers kept in parallel slot arrays. Registering
''' the first subscriber starts the timer at the resolution last given to SetMediaResolution, and
''' removing the last one stops it. registerhandle, an auto-reset event that starts signalled, acts
''' as a lock over the slots: register and unregister wait for it, while each tick only tries it. On
''' a tick, synchronous subscribers are called directly, and the others are first asked through
''' their enter delegate and then invoked asynchronously.
''' </summary>
Public Class MainMediaTimer

    Public Delegate Sub MediaEnterMethodInvoker(ByRef enter As Boolean)
    Public Delegate Sub MediaMethodInvoker()

    Private Const PERIODIC As Integer = 1
    Private Const MAXCLIENTS As Integer = 4096

    Private mediatimercore As CoreMediaTimer 'Windows multi media timer

    ''' <summary>
    ''' Highest occupied slot, or -1 when none; each tick loops only up to it.
    ''' </summary>
    Private mediaindex As Integer
    Private mediaresolution As Integer
    Private mediasubscribers As Integer
    Private mediainvokesynchronous(MAXCLIENTS - 1) As Boolean
    Private mediaenterinvokers(MAXCLIENTS - 1) As MediaEnterMethodInvoker
    Private mediainvokers(MAXCLIENTS - 1) As MediaMethodInvoker
    Private mediacontrols(MAXCLIENTS - 1) As Windows.Forms.Control

    ''' <summary>
    ''' Starts signalled so the first WaitOne passes; each path that takes it calls Set again.
    ''' </summary>
    Private registerhandle As New Threading.AutoResetEvent(True)
    Private running As Boolean

    Private timeprocinvoker As New TimeProcMethodInvoker(AddressOf timeprocinvokemethod)

    Public Sub New()

        mediaindex = -1
        mediatimercore = New CoreMediaTimer
        mediatimercore.Open(PERIODIC)

    End Sub

    Public Sub SetMediaResolution(resolution As Integer)

        mediaresolution = resolution

    End Sub

    Public Sub Close()

        If running Then
            stopcore()
        End If

        mediatimercore.Close()

    End Sub

    Public Function RegisterMediaInvoker2(mediaenterinvoker As MediaEnterMethodInvoker,
                                          mediainvoker As MediaMethodInvoker, mediacontrol As Windows.Forms.Control,
                                          invokesynchronous As Boolean) As Integer

        ' Takes the lowest free slot and returns its index as the context for
        ' UnregisterMediaInvoker2, or -1 when all slots are taken. A subscriber registered with
        ' invokesynchronous False must supply an enter delegate, because ticks call it before
        ' invoking.
        Dim result As Integer = -1

        registerhandle.WaitOne()

        For idx As Integer = 0 To MAXCLIENTS - 1
            If mediainvokers(idx) Is Nothing Then

                mediainvokesynchronous(idx) = invokesynchronous
                mediaenterinvokers(idx) = mediaenterinvoker
                mediainvokers(idx) = mediainvoker
                mediacontrols(idx) = mediacontrol

                If mediaindex < idx Then
                    mediaindex = idx
                End If

                mediasubscribers += 1
                result = idx
                Exit For

            End If
        Next

        If mediasubscribers = 1 Then

            runcore(mediaresolution)

        End If

        registerhandle.Set()
        Return result

    End Function

    Public Sub UnregisterMediaInvoker2(context As Integer)

        ' Out-of-range or already empty contexts are ignored. After the slot is cleared,
        ' mediaindex is walked down to the highest slot still in use, or -1.
        If context < 0 OrElse context >= MAXCLIENTS Then
            Return
        End If

        registerhandle.WaitOne()

        If mediainvokers(context) Is Nothing Then
            registerhandle.Set()
            Return
        End If

        mediaenterinvokers(context) = Nothing
        mediainvokers(context) = Nothing
        mediacontrols(context) = Nothing

        mediasubscribers -= 1

        Do
            If Not mediainvokers(mediaindex) Is Nothing Then
                Exit Do
            End If

            mediaindex -= 1
        Loop While mediaindex <> -1

        If mediasubscribers = 0 Then
            stopcore()
        End If

        registerhandle.Set()

    End Sub

    Private Sub runcore(resolution As Integer)

        mediatimercore.Run(resolution, timeprocinvoker)
        running = True

    End Sub

    Private Sub stopcore()

        mediatimercore.Stop()
        running = False

    End Sub

    Private Sub timeprocinvokemethod(id As Integer, msg As Integer, user As Integer, param1 As Integer,
                                     param2 As Integer)

        ' WaitOne(0) does not block: if a registration or an earlier tick holds the handle, this
        ' whole tick is dropped rather than queued.
        If Not registerhandle.WaitOne(0) Then
            Return
        End If

        Try
        For i = 0 To mediaindex

            If mediainvokers(i) Is Nothing Then
                Continue For
            End If

            If mediainvokesynchronous(i) Then

                mediainvokers(i).Invoke()
                Continue For

            End If

            Dim callsub As Boolean

            ' The enter delegate sets callsub through ByRef to decide whether this tick invokes
            ' the subscriber.
            mediaenterinvokers(i).Invoke(callsub)

            If Not callsub Then
                Continue For
            End If

            ' Without a control, the delegate's own BeginInvoke runs it and mediaasynccallback
            ' calls EndInvoke to complete it; with a control, Control.BeginInvoke posts it to that
            ' control's thread.
            If mediacontrols(i) Is Nothing Then
                mediainvokers(i).BeginInvoke(AddressOf mediaasynccallback, mediainvokers(i))
            Else
                mediacontrols(i).BeginInvoke(mediainvokers(i))
            End If

        Next
        Finally
            registerhandle.Set()
        End Try

    End Sub

    Private Sub mediaasynccallback(ar As IAsyncResult)

        DirectCast(ar.AsyncState, MediaMethodInvoker).EndInvoke(ar)

    End Sub

End Class
