' Implements a TCP client connection that, despite its receiver base type, both reads a control
' reply and sends queued byte arrays. Connect starts an asynchronous connect. On success the
' callback sends a short control message carrying the group, then reads 40 control bytes whose
' last eight give the connection id reported through ConnectionCreated. SendSample queues arrays
' in a six-slot ring that a background thread writes to the socket. closecore tears the connection
' down once and stops the thread, and closehandle is set after teardown so that Close can wait for
' it.
Imports System.Net.Sockets

Public Class cTCPClientSender
    Inherits cMediaReceiver

    Public Sub New(address As System.Net.IPAddress, port As Integer, cloudserverid As Short)
        remoteaddress = address
        remoteport = port
        remotecloudserverid = cloudserverid
        ' threadhandle is index 0, so WaitAny prefers stopping over sending when both are set.
        waithandles(0) = threadhandle
        waithandles(1) = sendhandle
        sendthread = New System.Threading.Thread(AddressOf sendthreadwork)
        sendthread.Start()
    End Sub

    Public Overrides Sub Connect(group As Int32)
        connectiongroup = group
        connectingproperty = 1
        ' closehandle stays cleared for the life of this connection and is set again by whichever
        ' path tears it down; resetting closecounter re-arms closecore.
        closehandle.Reset()
        closecounter = 0
        ' A previous close stopped the send thread, so start a new one for this connection.
        If threadhandle.WaitOne(0) Then
            sendthread.Join()
            threadhandle.Reset()
            ' Samples left from the closed connection are dropped, so the new thread does not
            ' send them before this connection is up.
            firstsample = 0
            lastsample = -1
            samplecount = 0
            sendhandle.Reset()
            sendthread = New System.Threading.Thread(AddressOf sendthreadwork)
            sendthread.Start()
        End If
        ' The socket's address family decides below whether an IPv4 remote address must be mapped
        ' to IPv6.
        receivesocket = SocketHelper.CreateSocket(True, ProtocolType.Tcp)
        Dim abort As Boolean
        Try
            ' A blocking send from the worker thread gives up after 60 seconds.
            receivesocket.SendTimeout = 60000
        Catch ex As Exception

        End Try

        If receivesocket.AddressFamily = Net.Sockets.AddressFamily.InterNetworkV6 AndAlso
                remoteaddress.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
            remoteaddress = SocketHelper.MapToIPv6(remoteaddress)
        End If

        remoteendpoint = New System.Net.IPEndPoint(remoteaddress, remoteport)

        Try
            receivesocket.BeginConnect(remoteendpoint, AddressOf connectcallback, receivesocket)
        Catch ex As Exception
            abort = True
        End Try
        ' A failed start is handled like a failed connect: state is cleared, the socket is closed
        ' and closehandle is set so that Close does not block.
        If abort Then
            connectingproperty = 0
            closecore()
            closehandle.Set()
        End If
    End Sub

    Public Overrides Sub Close()
        closecore()
        ' closecore has already set threadhandle, so Join returns once the worker finishes its
        ' current send; the wait on closehandle then lasts until a callback has seen the closed
        ' socket.
        sendthread.Join()
        closehandle.WaitOne()
    End Sub

    Public Function SendSample(data() As Byte) As Int32
        ' Returns -1 when not connected or when the ring is full, and 0 when the array is queued.
        If connectedproperty <> 1 Then Return -1
        Return asyncsendcore(data, 0, data.Length)
    End Function

    Private Function asyncsendcore(data() As Byte, dataoffset As Int32, datalength As Int32) As Int32
        queuehandle.WaitOne()
        If samplecount = FIFOSIZE Then
            queuehandle.Set()
            Return -1
        End If
        Dim sendpointer As Integer = lastsample + 1
        If sendpointer = FIFOSIZE Then
            sendpointer = 0
        End If
        ' Stores the caller's array itself, so the caller must not change it until the worker has
        ' sent it.
        samplebuffer(sendpointer) = data
        lastsample = sendpointer
        samplecount += 1
        sendhandle.Set()
        queuehandle.Set()
        Return 0
    End Function

    Private Sub connectcallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Dim abort As Boolean
        Try
            socket.EndConnect(ar)
        Catch ex As Exception
            abort = True
        End Try
        If abort Then
            connectingproperty = 0
            closecore()
            closehandle.Set()
            Return
        End If
        connectingproperty = 0
        connectedproperty = 1
        Dim offset As Integer = 0
        ' With a cloud server id the message grows to 33 bytes with a 16-byte header; otherwise
        ' the default 17-byte array is used. In both cases the group lands in the last byte, index
        ' 32 or 16.
        If remotecloudserverid > 0 Then
            controlsenddata = New Byte(32) {}
            fillclientclouddata(controlsenddata, 0, remotecloudserverid)
            offset = RANDOMSIZE
        End If
        ' connectiongroup is written as a single byte, so it must fit in 0 to 255.
        controlsenddata(offset + 16) = connectiongroup
        controlsendsize = controlsenddata.Length
        Try
            ' The send is asynchronous and may be partial; sendcallback sends the rest.
            socket.BeginSend(controlsenddata, 0, controlsendsize, SocketFlags.None, AddressOf sendcallback, socket)
        Catch ex As Exception
        End Try
        Try
            receivesocket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, receivesocket)
        Catch ex As Exception
            closecore()
            closehandle.Set()
        End Try
    End Sub

    Private Sub receivecallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Dim received As Integer
        Try
            received = socket.EndReceive(ar)
        Catch ex As Exception
            closecore()
            closehandle.Set()
            Return
        End Try

        If received > 0 Then
            If controlflag = False Then
                ' Only the first 40 bytes are kept. Reads of 25 and then 30 bytes copy 25 and then
                ' 15, the other 15 are discarded, and parsing happens once controloffset reaches
                ' 40.
                Dim missing As Integer = CONTROLSIZE - controloffset
                Dim topcopy As Integer = Math.Min(missing, received)
                Buffer.BlockCopy(receivebuffer, 0, controlreceivedata, controloffset, topcopy)
                controloffset += topcopy
                parsecontroldata()
            End If
        Else
            ' Zero bytes means the peer closed the connection.
            closecore()
            closehandle.Set()
            Return
        End If

        Try
            socket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, receivesocket)
        Catch ex As Exception
            closecore()
            closehandle.Set()
        End Try
    End Sub

    Private Sub parsecontroldata()
        If controloffset < CONTROLSIZE Then Return
        ' The connection id is the last eight bytes, at offset 32, read in platform byte order;
        ' controlflag stops further control parsing until closecore resets it.
        Dim idoffset As Integer = CONTROLSIZE - 8
        Dim connectionid As Long = BitConverter.ToInt64(controlreceivedata, idoffset)
        fireconnection(connectionid)
        controlflag = True
    End Sub

    Private Sub sendcallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Try
            ' A failed send stops the control message, but the connection is not closed here.
            controlsent += socket.EndSend(ar)
        Catch ex As Exception
            Return
        End Try

        ' Continues a partial send from controlsent until the whole control message has gone.
        If controlsent < controlsendsize Then
            Try
                socket.BeginSend(controlsenddata, controlsent, controlsendsize - controlsent, 0, AddressOf sendcallback, socket)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub sendthreadwork()
        While True
            ' Exits when threadhandle is set; sendhandle staying set keeps the loop sending while
            ' samples remain.
            If System.Threading.WaitHandle.WaitAny(waithandles) = 0 Then
                Exit While
            End If
            Try
                ' A send failure ends the thread without removing the sample from the ring.
                receivesocket.Send(samplebuffer(firstsample), samplebuffer(firstsample).Length, SocketFlags.None)
            Catch ex As Exception
                Exit While
            End Try
            firstsample += 1
            If firstsample = FIFOSIZE Then
                firstsample = 0
            End If

            queuehandle.WaitOne()
            samplecount -= 1
            ' Reset under the lock so that a sample queued concurrently keeps sendhandle set.
            If samplecount = 0 Then
                sendhandle.Reset()
            End If
            queuehandle.Set()
        End While
    End Sub

    Private Sub closecore()
        ' Set before the once-only check, so every caller stops the worker.
        threadhandle.Set()
        ' Several callbacks can call this for the same connection. Only the first, which changes
        ' closecounter from 0 to 1, closes the socket and resets the control state.
        If Not System.Threading.Interlocked.CompareExchange(closecounter, 1, 0) = 1 Then
            If receivesocket Is Nothing = False Then
                Try
                    receivesocket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception

                End Try
                receivesocket.Close()
            End If
            connectedproperty = 0
            controlflag = False
            controlsent = 0
            controloffset = 0
        End If
    End Sub

    Private Const BUFFERSIZE As Integer = 512
    Private Const RANDOMSIZE As Integer = 16
    Private Const CONTROLSIZE As Integer = 40
    ''' <summary>
    ''' Capacity of the ring of queued samples.
    ''' </summary>
    Private Const FIFOSIZE As Integer = 6
    Private Const MASTERREADSIZE As Integer = 16

    Private receivesocket As Socket
    Private receivebuffer(BUFFERSIZE - 1) As Byte
    Private controlflag As Boolean
    ''' <summary>
    ''' The default control message is 17 bytes; connectcallback may replace it with a 33-byte
    ''' array.
    ''' </summary>
    Private controlsenddata(16) As Byte, controlsendsize As Integer, controlsent As Integer
    Private controlreceivedata(CONTROLSIZE - 1) As Byte, controloffset As Integer
    ''' <summary>
    ''' Created signaled so that Close before any Connect does not block.
    ''' </summary>
    Private closehandle As New System.Threading.ManualResetEvent(True)
    Private closecounter As Integer
    Private queuehandle As New System.Threading.AutoResetEvent(True)
    Private threadhandle As New System.Threading.ManualResetEvent(False)
    Private sendhandle As New System.Threading.ManualResetEvent(False)
    Private waithandles(1) As System.Threading.ManualResetEvent

    Private sendthread As System.Threading.Thread
    ''' <summary>
    ''' lastsample starts at -1 so the first sample goes to slot 0.
    ''' </summary>
    Private firstsample As Int32, lastsample As Int32 = -1, samplecount As Int32
    Private samplebuffer(FIFOSIZE - 1)() As Byte

End Class
