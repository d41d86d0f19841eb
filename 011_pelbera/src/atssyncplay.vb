Imports System.Threading
Imports belnotec
Imports solrenor
Imports dalbemex

''' <summary>
''' Tests reachability by TCP connect and reports results through the metadata callback.
''' </summary>
Public Class IPPing

  ''' <summary>
  ''' Milliseconds: connect timeout, delay after each result before the next attempt, and
  ''' consecutive failures needed to report.
  ''' </summary>
  Private Const PINGTIMEOUT = 10000
  Private Const PINGINTERVAL = 6000
  Private Const PINGTHRESHOLD = 2L

  ' ip ping parameters
  Private pingaddress As String
  Private pingusessl As Integer
  Private pingdeviceid As Short
  Private pinghost As String
  Private pingport As Integer

  ' ip ping fields
  Private metadatacallback As MetaDataCallback
  Private pingsfailed As Long
  Private pingstopflag As Boolean
  Private pingtimer As Timer
  Private timerhandle As AutoResetEvent = New AutoResetEvent(True)

  Public Sub New(address As String, usessl As Integer, deviceid As Short)
    pingaddress = address
    pingusessl = usessl
    pingdeviceid = deviceid
    pinghost = ""
    pingport = CommonShared.GetNetworkPort(address, pinghost)
    ' A missing port falls back to 80, and a positive usessl is itself used as the port.
    If pingport = 0 Then pingport = 80
    If usessl > 0 Then pingport = usessl
    ' The timer starts disabled and is rearmed one-shot after each result, so attempts never
    ' overlap.
    pingtimer = New Timer(AddressOf pingcallback, Nothing, Timeout.Infinite, Timeout.Infinite)
  End Sub

  Public Sub ProvideMetaData(datacallback As MetaDataCallback)
    metadatacallback = datacallback
  End Sub

  Public Sub Start()
    pingstopflag = False
    ' The first attempt starts on the caller's thread; later ones run on the timer.
    pingcallback(Nothing)
  End Sub

  Public Sub [Stop]()
    pingstopflag = True
  End Sub

  Public Sub Close()
    [Stop]()
    ' This waits for any pingstatus that is rescheduling the timer before the timer is disposed.
    timerhandle.WaitOne()
    pingtimer.Dispose()
    pingtimer = Nothing
    timerhandle.Set()
  End Sub

  Private Sub pingcallback(state As Object)
    Dim ipaddress As Net.IPAddress = Nothing
    ' A literal IP address skips the DNS lookup.
    If Not Net.IPAddress.TryParse(pinghost, ipaddress) Then
      Try
        Net.Dns.BeginGetHostEntry(pinghost, AddressOf requestcallback, Nothing)
      Catch ex As Exception
        pingstatus(0)
      End Try
    Else
      continuewithaddress(ipaddress)
    End If
  End Sub

  Private Sub requestcallback(ar As IAsyncResult)
    Dim entry As Net.IPHostEntry
    Try
      entry = Net.Dns.EndGetHostEntry(ar)
    Catch ex As Exception
      pingstatus(0)
      Return
    End Try
    If entry.AddressList Is Nothing OrElse UBound(entry.AddressList) = -1 Then
      pingstatus(0)
      Return
    End If
    Dim found As Boolean
    Dim address As Net.IPAddress = Nothing
    For Each address In entry.AddressList
      ' Only IPv4 is used because the socket is created as InterNetwork; a host with no IPv4
      ' address counts as a failure.
      If address.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
        found = True
        Exit For
      End If
    Next
    If Not found Then
      pingstatus(0)
      Return
    End If
    continuewithaddress(address)
  End Sub

  Private Sub continuewithaddress(address As Net.IPAddress)
    Dim endpoint As New Net.IPEndPoint(address, pingport)
    Dim socket As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
    Dim result As IAsyncResult
    Try
      result = socket.BeginConnect(endpoint, AddressOf connectcallback, socket)
    Catch ex As Exception
      socket.Close()
      pingstatus(0)
      Return
    End Try
    ' If the connect has not completed within PINGTIMEOUT, the socket is closed. That makes
    ' EndConnect throw in connectcallback, so a timed-out attempt is reported once, from there.
    ThreadPool.RegisterWaitForSingleObject(result.AsyncWaitHandle, AddressOf connecttimeoutcallback, socket, PINGTIMEOUT, True)
  End Sub

  Private Sub connecttimeoutcallback(state As Object, timedout As Boolean)
    Dim socket As Net.Sockets.Socket = CType(state, Net.Sockets.Socket)
    If timedout Then socket.Close()
  End Sub

  Private Sub connectcallback(ar As IAsyncResult)
    Dim socket As Net.Sockets.Socket = CType(ar.AsyncState, Net.Sockets.Socket)
    Try
      socket.EndConnect(ar)
    Catch ex As Exception
      socket.Close()
      pingstatus(0)
      Return
    End Try
    Try
      ' Only the successful connect matters, so shutdown errors are ignored.
      socket.Shutdown(Net.Sockets.SocketShutdown.Both)
    Catch ex As Exception
      ' ignore error
    End Try
    socket.Close()
    pingstatus(1)
  End Sub

  Private Sub pingstatus(status As Integer)
    Dim items As New MetaItemList
    If status = 0 Then
      pingsfailed += 1
      ' A single failure is not reported; every failure from the second in a row onward is.
      If pingsfailed >= PINGTHRESHOLD Then
        Dim item = MetaItem.FromPingData(1, 0, 1)
        items.Add(item)
      End If
    Else
      pingsfailed = 0
      Dim item = MetaItem.FromPingData(1, 1, 1)
      items.Add(item)
    End If
    If items.Count > 0 Then metadatacallback(-1, pingdeviceid, items)
    If Not pingstopflag Then
      ' The timer is changed under timerhandle, so Close cannot dispose it between the null check
      ' and Change. After Close, pingtimer is Nothing and no further attempt is scheduled.
      timerhandle.WaitOne()
      If pingtimer IsNot Nothing Then pingtimer.Change(PINGINTERVAL, Timeout.Infinite)
      timerhandle.Set()
    End If
  End Sub

End Class

''' <summary>
''' Delays live samples and object data by the interval against the global timer, or forwards them
''' at once when the interval is 0.
''' </summary>
Public Class LiveMediaCache

  Private Const WAITRESOLUTION = 4
  Private Const RESYNCINTERVAL = 120000
  Private Const MAXLIVESIZE = 15
  Private Const MAXQUEUESIZE = 100

  ' media cache fields
  Private medianodelay As Boolean
  Private mediainterval As Long
  Private mediaqueuesize As Integer
  ' global timer that is used to delay or synchronize renders
  Private globaltimer As MainTimer
  ' resync light when current play time is maxed out
  Private resynctimer As Timer
  Private resyncflag As Integer = 2
  ' media samples queue with lock
  Private samplequeue As New Queue(Of MediaSample)
  Private sampletime As Long
  Private samplesyncstatus As Integer
  ' object data queue with lock
  Private objectdataqueue As New Queue(Of ObjectData)
  ' thread for playback sync
  Private currenttime As Long
  Private starttime As Long
  Private differencetime As Long
  ' locking primitive
  Private internalhandle As New AutoResetEvent(True)
  Private renderthread As Thread
  Private renderstop As Integer

  Public Event RenderVideoSample(sample As MediaSample)
  Public Event RenderObjectData(data As ObjectData)

  Public Sub New(timer As MainTimer, interval As Integer)
    globaltimer = timer
    medianodelay = (interval = 0)
    ' The interval plus 40 is scaled by 10000, e.g. 200 gives 2,400,000 timestamp units of delay.
    mediainterval = 10000L * (interval + 40)
    ' Passing the data straight through needs only a short queue of 15; delayed play keeps up to
    ' 100.
    mediaqueuesize = If(interval = 0, MAXLIVESIZE, MAXQUEUESIZE)
    renderthread = New Thread(AddressOf renderthreadwork)
    renderthread.Start()
    resynctimer = New Timer(AddressOf resynctimercallback, Nothing, RESYNCINTERVAL, RESYNCINTERVAL)
  End Sub

  ''' <summary>
  ''' renderstop also stops Insert calls, and Join ensures no event is raised after Close returns.
  ''' </summary>
  Public Sub Close()
    renderstop = 1
    renderthread.Join()
    resynctimer.Change(-1, -1)
    resynctimer.Dispose()
  End Sub

  ' cache incoming samples with lock
  Public Sub InsertSample(sample As MediaSample)
    If renderstop = 1 Then Return
    internalhandle.WaitOne()
    '
    ' wait for key frame if sync status not set without lock
    '
    If samplesyncstatus = 0 AndAlso Not sample.videokeyframe Then
      internalhandle.Set()
      Return
    End If
    '
    ' if samples queue is full, start all over
    '
    If samplequeue.Count >= mediaqueuesize Then
      samplesyncstatus = 0
      samplequeue.Clear()
      objectdataqueue.Clear()
      sampletime = 0
      resyncflag = 2
      internalhandle.Set()
      Return
    End If
    '
    ' add sample to cache
    '
    If samplequeue.Count = 0 AndAlso resyncflag = 0 Then resyncflag = 1
    samplesyncstatus = 1
    samplequeue.Enqueue(sample)
    sampletime = sample.relativetimestamp
    internalhandle.Set()
  End Sub

  ' cache incoming object data with lock
  Public Sub InsertObjectData(data As ObjectData)
    If renderstop = 1 Then Return
    internalhandle.WaitOne()
    '
    ' add data item to queue if it is not too full
    '
    If objectdataqueue.Count < MAXQUEUESIZE Then objectdataqueue.Enqueue(data)
    internalhandle.Set()
  End Sub

  ' clear object data with lock
  Public Sub ClearObjectData()
    internalhandle.WaitOne()
    objectdataqueue.Clear()
    internalhandle.Set()
  End Sub

  ' resync with sample time
  Private Sub resynctimes(sampletime As Long)
    starttime = globaltimer.GetRelativeTimeStamp()
    currenttime = starttime
    ' For example, now 5,000,000 and sample 1,000,000 give 4,000,000. A sample is due at its
    ' timestamp + 4,000,000 + mediainterval, so the newest sample is due mediainterval from now.
    differencetime = currenttime - sampletime
  End Sub

  ' worker thread to determine if media or object data is ready to render
  Private Sub renderthreadwork()

    Do
      If renderstop = 1 Then Exit Do
      Dim rendersample As MediaSample = Nothing
      Dim renderdata As ObjectData = Nothing
      internalhandle.WaitOne()
      If samplequeue.Count > 0 OrElse objectdataqueue.Count > 0 Then
        If medianodelay Then
          '
          ' forward pass of samples immediately
          '
          If samplequeue.Count > 0 Then rendersample = samplequeue.Dequeue()
          If objectdataqueue.Count > 0 Then renderdata = objectdataqueue.Dequeue()
        Else
          '
          ' if media cache is not locked wait until samples arrive
          '
          If sampletime > 0 Then
            '
            ' if resync timer expired resync start times
            '
            If resyncflag = 2 Then
              resynctimes(sampletime)
              resyncflag = 0
            End If
            '
            ' determine if samples are ready to render at this time
            '
            Dim difference As Long = globaltimer.GetRelativeTimeStamp() - starttime
            ' Since starttime cancels out, currenttime equals the global timer's current
            ' timestamp.
            currenttime = starttime + difference
            If samplequeue.Count > 0 Then
              Dim rendertime As Long = samplequeue.Peek().relativetimestamp + differencetime + mediainterval
              If currenttime >= rendertime Then
                '
                ' sample is ready to render
                '
                rendersample = samplequeue.Dequeue()
              ElseIf resyncflag = 1 Then
                '
                ' reset resync start times if sample timestamp is smaller than expected
                '
                resynctimes(sampletime)
                resyncflag = 0
              End If
            End If
            If objectdataqueue.Count > 0 Then
              Dim rendertime As Long = objectdataqueue.Peek().relativetimestamp + differencetime + mediainterval
              If currenttime >= rendertime Then
                '
                ' data is ready to render
                '
                renderdata = objectdataqueue.Dequeue()
              End If
            End If
          End If
        End If
      End If
      ' The lock is released before the events are raised, so a handler can call InsertSample or
      ' InsertObjectData without blocking on this non-reentrant AutoResetEvent.
      internalhandle.Set()
      If rendersample IsNot Nothing Then RaiseEvent RenderVideoSample(rendersample)
      If renderdata IsNot Nothing Then RaiseEvent RenderObjectData(renderdata)
      ' At most one sample and one data item are released per pass; when there is nothing to
      ' release, the thread sleeps WAITRESOLUTION.
      If rendersample Is Nothing AndAlso renderdata Is Nothing Then globaltimer.WaitExact(WAITRESOLUTION)
    Loop

  End Sub

  ' timer callback to reset time offset
  Private Sub resynctimercallback(state As Object)
    ' This runs on a timer thread without the lock; the render thread picks the flag up on a later
    ' pass.
    resyncflag = 2
  End Sub

End Class

''' <summary>
''' Replays recorded samples and object data on absolute timestamps with pause, direction and speed.
''' </summary>
Public Class ReplayMediaCache

  Private Const WAITRESOLUTION = 4
  Private Const RESYNCINTERVAL = 240000
  Private Const MAXQUEUESIZE = 60

  ' media cache fields
  Private mediainterval As Long
  Private mediathreshold As Long
  ' global timer that is used to delay or synchronize renders
  Private globaltimer As MainTimer
  ' resync light when current play time is maxed out
  Private resynctimer As Timer
  Private resyncflag As Integer
  ' replay parameters
  '   direction = 0 - pause, 1 - play, -1 - reverse play [with lock]
  '   lastdirection = 0 - pause, 1 - play, -1 - reverse play [internal]
  '   speednumerator/speeddenominator - 1/4, 1/2, 1/1, 2/1, 4/1 [with lock]
  '   pause = true - pause, false - play [with lock]
  Private playdirection As Integer = 0
  Private playlastdirection As Integer = 0
  Private playspeednumerator As Integer = 1
  Private playspeeddenominator As Integer = 1
  Private playpaused As Boolean
  Private playchange As Boolean
  ' media samples queue with lock
  Private samplequeue As New Queue(Of MediaSample)
  Private sampletime As Long
  Private samplesyncstatus As Integer
  ' object data queue with lock
  Private objectdataqueue As New Queue(Of ObjectData)
  ' thread for playback sync
  Private currenttime As Long
  Private starttime As Long
  Private differencetime As Long
  ' locking primitive
  Private internalhandle As New AutoResetEvent(True)
  Private renderthread As Thread
  Private renderstop As Integer
  ' object data lock interval
  Private lockfirsttimestamp As Long
  Private locklasttimestamp As Long

  Public Event RenderVideoSample(sample As MediaSample)
  Public Event RenderObjectData(data As ObjectData)

  Public Sub New(timer As MainTimer, interval As Integer)
    globaltimer = timer
    ' There is no extra 40 here; mediathreshold is 10,000,000 in timestamp units.
    mediainterval = 10000L * interval
    mediathreshold = 1000 * 10000
    renderthread = New Thread(AddressOf renderthreadwork)
    renderthread.Start()
    resynctimer = New Timer(AddressOf resynctimercallback, Nothing, RESYNCINTERVAL, RESYNCINTERVAL)
  End Sub

  Public Sub Close()
    renderstop = 1
    renderthread.Join()
    resynctimer.Change(-1, -1)
    resynctimer.Dispose()
  End Sub

  ''' <summary>
  ''' Samples are cleared when the new non-zero direction differs from the last non-zero one, even
  ''' with a pause in between, or when direction is 0 without pause. Only a direction change sets
  ''' playchange.
  ''' </summary>
  Public Sub SetDirection(direction As Integer, pause As Boolean)
    internalhandle.WaitOne()
    If direction <> playdirection OrElse pause <> playpaused Then
      playchange = playchange OrElse (direction <> playdirection)
      playdirection = direction
      playpaused = pause
      ' The first non-zero direction after creation just records itself, so it never clears the
      ' queues.
      If playdirection <> 0 AndAlso playlastdirection = 0 Then playlastdirection = playdirection
      ' never send media samples for pause indefinitely or change in direction without pause
      If (playdirection <> 0 AndAlso playdirection <> playlastdirection) OrElse (playdirection = 0 AndAlso Not pause) Then resetsamples()
      If playdirection <> 0 Then playlastdirection = playdirection
    End If
    internalhandle.Set()
  End Sub

  Public Sub SetSpeed(numerator As Integer, denominator As Integer)
    internalhandle.WaitOne()
    If numerator <> playspeednumerator OrElse denominator <> playspeeddenominator Then
      playspeednumerator = numerator
      playspeeddenominator = denominator
      playchange = True
    End If
    internalhandle.Set()
  End Sub

  Public Sub InsertSample(sample As MediaSample)
    If renderstop = 1 Then Return
    internalhandle.WaitOne()
    '
    ' wait for key frame if sync status not set without lock
    '
    If samplesyncstatus = 0 AndAlso Not sample.videokeyframe Then
      internalhandle.Set()
      Return
    End If
    samplesyncstatus = 1
    '
    ' if last sample is too far away, reposition may have occurred, start all over
    ' 
    Dim reposition As Boolean
    If samplequeue.Count > 0 Then
      ' In direction 0 the queue holds at most two samples. A reposition does not clear the queue;
      ' it only makes the cache wait for the next key frame.
      If playdirection = 0 Then
        If samplequeue.Count > 1 Then reposition = True
      ElseIf samplequeue.Count >= MAXQUEUESIZE OrElse Math.Abs(sample.absolutetimestamp - samplequeue.Peek().absolutetimestamp) >= mediathreshold Then
        reposition = True
      End If
    End If
    If reposition Then
      samplesyncstatus = 0
      internalhandle.Set()
      Return
    End If
    '
    ' add sample to cache
    '
    samplequeue.Enqueue(sample)
    sampletime = sample.absolutetimestamp
    internalhandle.Set()
  End Sub

  Public Sub InsertObjectData(data As ObjectData, Optional lockinterval As Integer = 0)
    If renderstop = 1 Then Return
    internalhandle.WaitOne()
    '
    ' only keep data for lock interval and discard any other data
    '
    If lockinterval > 0 Then
      objectdataqueue.Clear()
      lockfirsttimestamp = data.absolutetimestamp - lockinterval * 10000
      locklasttimestamp = data.absolutetimestamp + lockinterval * 10000
    Else
      '
      ' add data item to queue if it is not too full
      '
      If objectdataqueue.Count >= MAXQUEUESIZE Then
        internalhandle.Set()
        Return
      End If
      ' The lock is active only while lockfirsttimestamp > 0. Data inside the window is dropped,
      ' and the first item outside it ends the lock.
      If lockfirsttimestamp > 0 Then
        '
        ' discard lock state if timestamp is outside interval range, otherwise ignore data
        '
        If data.absolutetimestamp >= lockfirsttimestamp AndAlso data.absolutetimestamp <= locklasttimestamp Then
          internalhandle.Set()
          Return
        Else
          lockfirsttimestamp = 0
          locklasttimestamp = 0
        End If
      End If
    End If
    objectdataqueue.Enqueue(data)
    internalhandle.Set()
  End Sub

  Public Sub ClearObjectData()
    internalhandle.WaitOne()
    objectdataqueue.Clear()
    internalhandle.Set()
  End Sub

  ' resync with sample time
  Private Sub resynctimes(sampletime As Long)
    starttime = globaltimer.GetRelativeTimeStamp()
    currenttime = starttime
    differencetime = currenttime - sampletime
  End Sub

  ' reset samples
  Private Sub resetsamples()
    samplequeue.Clear()
    sampletime = 0
    samplesyncstatus = 0
    objectdataqueue.Clear()
  End Sub

  ' worker thread to determine if media or object data is ready to render
  Private Sub renderthreadwork()

    Do
      If renderstop = 1 Then Exit Do
      internalhandle.WaitOne()
      Dim rendersample As MediaSample = Nothing
      Dim renderdata As ObjectData = Nothing
      ' While paused nothing is released and the queues are kept.
      If Not playpaused Then
        '
        ' if replay cache is not locked wait until samples arrive
        '
        If samplequeue.Count > 0 OrElse objectdataqueue.Count > 0 Then
          If sampletime > 0 Then
            '
            ' if playspeed or direction changed or resync timer expired resync start times
            '
            If playchange OrElse resyncflag = 2 Then
              ' The resync waits until a sample is queued, so playchange and resyncflag stay
              ' pending until then.
              If samplequeue.Count > 0 Then
                resynctimes(sampletime)
                playchange = False
                resyncflag = 0
              End If
            End If
            '
            ' determine the new current time based on elapsed time since last resync and play speed settings
            '
            If playdirection <> 0 Then
              ' Elapsed time is scaled by speed, e.g. 1,000,000 elapsed at 2/1 gives 2,000,000. In
              ' reverse it is subtracted. In direction 0 currenttime stays frozen.
              Dim difference As Long = CLng((globaltimer.GetRelativeTimeStamp() - starttime) * playspeednumerator / playspeeddenominator)
              currenttime = starttime + If(playdirection = 1, difference, -difference)
            End If
          End If
        End If
        If samplequeue.Count > 0 Then
          Select Case playdirection
            Case 0
              ' forward immediately on pause
              rendersample = samplequeue.Dequeue()
            Case 1
              ' look ahead for frame to forward in play mode
              Dim rendertime As Long = samplequeue.Peek().absolutetimestamp + differencetime + mediainterval
              Dim resync As Boolean = False
              ' resync start times if sample timestamp is away by preferred distance
              If rendertime > currenttime + mediainterval Then
                resynctimes(samplequeue.Peek().absolutetimestamp)
                resync = True
              End If
              If rendertime < currenttime - mediainterval Then
                resynctimes(samplequeue.Peek().absolutetimestamp)
                resync = True
              End If
              ' adjust render time after resync
              If resync Then rendertime = samplequeue.Peek().absolutetimestamp + differencetime + mediainterval
              If currenttime >= rendertime Then
                ' frame is ready to render
                rendersample = samplequeue.Dequeue()
              End If
            Case -1
              ' look behind for frame to forward in reverse mode
              Dim rendertime As Long = samplequeue.Peek().absolutetimestamp + differencetime - mediainterval
              Dim resync As Boolean = False
              ' resync start times if last sample timestamp is away by preferred distance
              If rendertime < currenttime - mediainterval Then
                resynctimes(samplequeue.Peek().absolutetimestamp)
                resync = True
              End If
              If rendertime > currenttime + mediainterval Then
                resynctimes(samplequeue.Peek().absolutetimestamp)
                resync = True
              End If
              ' adjust render time after resync
              If resync Then rendertime = samplequeue.Peek().absolutetimestamp + differencetime - mediainterval
              If currenttime <= rendertime Then
                ' frame is ready to render
                rendersample = samplequeue.Dequeue()
              End If
          End Select
        End If
        ' Object data is held until a sample has set sampletime.
        If objectdataqueue.Count > 0 AndAlso sampletime > 0 Then
          Select Case playdirection
            Case 0
              ' forward object data immediately on pause
              renderdata = objectdataqueue.Dequeue()
            Case 1
              ' determine if object is ready to forward in play mode
              Dim rendertime As Long = objectdataqueue.Peek().absolutetimestamp + differencetime + mediainterval
              If currenttime >= rendertime Then
                ' data is ready to render
                renderdata = objectdataqueue.Dequeue()
              End If
            Case -1
              ' determine if object is ready to forward in reverse mode
              Dim rendertime As Long = objectdataqueue.Peek().absolutetimestamp + differencetime - mediainterval
              If currenttime <= rendertime Then
                ' data is ready to render
                renderdata = objectdataqueue.Dequeue()
              End If
          End Select
        End If
      End If
      ' resync on playback end
      If samplequeue.Count = 0 AndAlso playdirection <> 0 Then resyncflag = 2
      ' The lock is released before raising events for the same reason as in the live cache:
      ' handlers may call back into this class.
      internalhandle.Set()
      If rendersample IsNot Nothing Then RaiseEvent RenderVideoSample(rendersample)
      If renderdata IsNot Nothing Then RaiseEvent RenderObjectData(renderdata)
      If rendersample Is Nothing AndAlso renderdata Is Nothing Then globaltimer.WaitExact(WAITRESOLUTION)
    Loop

  End Sub

  ' timer callback to resync replay start time
  Private Sub resynctimercallback(state As Object)
    resyncflag = 2
  End Sub

End Class
