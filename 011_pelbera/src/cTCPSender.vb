Imports belnotec
Imports solrenor
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Wraps an already connected stream socket and sends media samples through a BaseSocketSender,
''' either synchronously or asynchronously depending on the constructor flag. A receive loop
''' discards incoming bytes but pushes back a one-shot keep-alive timer. Four minutes of silence, a
''' graceful peer close or any socket error all lead to closecore, which tears down once and reports
''' the connection id to the disconnect handler. Asynchronous sends keep per-media-type counts of
''' samples in flight under samplehandle. A count rises before each send and falls when the send
''' fails or when the sender raises AsyncResult.
''' </summary>
Friend Class cTCPSender
    Inherits cMediaSender

#Region "Constants"

    Private Const BUFFERSIZE As Integer = 2 ^ 12 '4096
    Private Const KEEPALIVE As Integer = 4 * 60 * 1000 '240000

#End Region

#Region "Properties"

    Private sendersocket As Socket
    Private sendersynchronous As Boolean
    Private socketsender As BaseSocketSender

    Private samplecountvideo As Integer
    Private samplecountaudio As Integer

    ''' <summary>
    ''' Contents are never read; a receive only proves the peer is alive.
    ''' </summary>
    Private receivebuffer(BUFFERSIZE - 1) As Byte

    Private keepalivetimer As Timer

    ''' <summary>
    ''' Created signalled and used as a lock, where WaitOne takes it and Set releases it. It guards
    ''' both sample counters.
    ''' </summary>
    Private samplehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Same lock pattern, guarding keepalivetimer against being changed while closecore disposes
    ''' it.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)

    ''' <summary>
    ''' Stays 0 until the first closecore, which swaps it to 1.
    ''' </summary>
    Private closecounter As Integer

#End Region

#Region "Interface"

    Public Sub New(socket As Socket, synchronous As Boolean, id As Long, ondisconnected As Action(Of cMediaSender, Long))

        connectedproperty = 1 'connected

        sendersocket = socket
        sendersynchronous = synchronous
        connectionid = id
        ondisconnectedhandler = ondisconnected

        socketsender = New BaseSocketSender(sendersocket, SocketType.Stream)
        ' The handler's userdata is cast back to a media type, so each completion decrements the
        ' matching counter.
        AddHandler socketsender.AsyncResult, AddressOf samplesenderasyncresulthandler

        ' Period Infinite makes the timer fire once, KEEPALIVE ms from now, unless receivecallback
        ' moves the deadline.
        keepalivetimer = New Timer(AddressOf keepalivecallback, Nothing, KEEPALIVE, Timeout.Infinite)

        Try
            sendersocket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, sendersocket)
        Catch ex As Exception
            ' A failed first receive closes at once, invoking the disconnect handler from inside
            ' the constructor.
            closecore() : Exit Sub
        End Try

    End Sub

    Public Overrides Sub Close()

        closecore()

    End Sub

    Public Overrides Function SendSample(sample As MediaSample) As Boolean

        ' After closecore sets 0, every send is refused without touching the socket.
        If (connectedproperty <> 1) Then Return False

        If (sendersynchronous) Then
            Return syncsendcore(sample.samplebuffer, sample.samplebuffer.Length)
        Else
            Return asyncsendcore(sample.samplebuffer, sample.samplebuffer.Length)
        End If

    End Function

    Public Overrides Function SendSample(type As Byte, param As Integer, sample As MediaSample) As Boolean

        If (connectedproperty <> 1) Then Return False

        ' The special marker sample built from type and param goes first, and both buffers are
        ' sent as one gathered write.
        Dim prevsamples As New List(Of ArraySegment(Of Byte)) From {
            New ArraySegment(Of Byte)(MediaSample.Special(type, param).samplebuffer),
            New ArraySegment(Of Byte)(sample.samplebuffer)
        }

        If (sendersynchronous) Then
            Return syncsendcore(prevsamples)
        End If

        ' In asynchronous mode this overload sends nothing and reports False.
        Return False

    End Function

#End Region

#Region "Implementation"

    Private Function syncsendcore(data() As Byte, datasize As Integer) As Boolean

        Return socketsender.SendSync(data, datasize)

    End Function

    Private Function syncsendcore(data As List(Of ArraySegment(Of Byte))) As Boolean

        Return socketsender.SendSync(data)

    End Function

    Private Function asyncsendcore(data() As Byte, datasize As Integer) As Boolean

        Dim datacopy As Integer = bufferextracount
        ' Byte 3 of the sample buffer is read as the media type, so the buffer must hold at least
        ' four bytes.
        Dim mediatype As SAMPLEMEDIATYPE = CType(data(3), SAMPLEMEDIATYPE)

        samplehandle.WaitOne()

        ' Only video is throttled, and only when bufferextracount exceeds bufferbasecount. For
        ' example, with base 4, extra 8 and four videos in flight, the fifth video returns False
        ' while audio still goes out.
        If (bufferbasecount < bufferextracount AndAlso mediatype = SAMPLEMEDIATYPE.VIDEO AndAlso samplecountvideo >= bufferbasecount) Then

            samplehandle.Set()
            Return False

        Else

            Select Case mediatype
                Case SAMPLEMEDIATYPE.VIDEO
                    samplecountvideo += 1
                Case SAMPLEMEDIATYPE.AUDIO
                    samplecountaudio += 1
            End Select

            ' The lock is released before sending, because the completion handler takes the same
            ' non-reentrant lock in decrementcounter.
            samplehandle.Set()

            Dim ret As Boolean = socketsender.SendAsync(data, datasize, datacopy, mediatype, 0)

            ' The counter was raised before the send, so a refused send undoes it here.
            If (Not ret) Then decrementcounter(mediatype)

            Return ret

        End If

    End Function

    Private Sub receivecallback(ar As IAsyncResult)

        Dim totalread As Integer

        Try
            totalread = sendersocket.EndReceive(ar)
        Catch ex As Exception
            closecore() : Exit Sub
        End Try

        ' Zero bytes means the peer closed its side.
        If (totalread = 0) Then
            closecore() : Exit Sub
        End If

        'reset timer...
        timerhandle.WaitOne()
        ' The null-conditional is needed because closecore sets the timer to Nothing under the
        ' same lock.
        keepalivetimer?.Change(KEEPALIVE, Timeout.Infinite)
        timerhandle.Set()

        Try
            ' Re-arming the receive overwrites the buffer.
            sendersocket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, sendersocket)
        Catch ex As Exception
            closecore() : Exit Sub
        End Try

    End Sub

    Private Sub closecore()

        ' Only the first caller, whether Close, the timer or a receive failure, gets past this.
        ' Later calls return at once.
        If (Interlocked.CompareExchange(closecounter, 1, 0) = 1) Then Exit Sub

        ' Detaching first means completions that arrive during teardown no longer adjust the
        ' counters.
        RemoveHandler socketsender.AsyncResult, AddressOf samplesenderasyncresulthandler

        Try
            ' Shutdown can throw on an already broken connection, and that error is ignored so the
            ' close still finishes.
            sendersocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception

        End Try

        sendersocket.Close()

        socketsender.Close()

        connectedproperty = 0 'unconnected

        'reset timer...
        timerhandle.WaitOne()
        keepalivetimer.Change(Timeout.Infinite, Timeout.Infinite)
        keepalivetimer.Dispose() : keepalivetimer = Nothing
        timerhandle.Set()

        ' Raised once per instance, after the socket and timer are gone.
        ondisconnectedhandler?.Invoke(Me, connectionid)

    End Sub

    Private Sub decrementcounter(mediatype As SAMPLEMEDIATYPE)

        '* lock on counter
        samplehandle.WaitOne()

        Select Case mediatype
            Case SAMPLEMEDIATYPE.VIDEO
                samplecountvideo -= 1
            Case SAMPLEMEDIATYPE.AUDIO
                samplecountaudio -= 1
        End Select

        '* unlock
        samplehandle.Set()

    End Sub

    Private Sub samplesenderasyncresulthandler(userdata As Integer)

        decrementcounter(CType(userdata, SAMPLEMEDIATYPE))

    End Sub

    Private Sub keepalivecallback(state As Object)

        ' Runs only when no data has arrived for KEEPALIVE ms.
        closecore()

    End Sub

#End Region

End Class
