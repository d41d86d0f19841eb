' Opens one outbound TCP connection, sends a short control request, and waits for a fixed-size
' control reply that carries a connection id. After that it parses the stream into media samples.
' Connect resets per-connection state and starts an asynchronous connect. connectcallback sends
' the request and starts the receive loop. receivecallback first fills the control reply and then
' hands the bytes to handlereceivebuffer, which assembles headers and bodies across receives. The
' receive loop, the send completion and a 30-second keepalive timer all share one socket.
' closecore runs once per connection, and Close waits on closehandle until a callback that ended
' the connection signals it.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports belnotec
Imports solrenor.SocketHelper

'cTCPReceiver receives RTSPReceiver requests from cTCPServer and fires SampleReceived events
Friend Class cTCPReceiver
    Inherits cMediaReceiver

    'main variables
    Private Const BUFFERSIZE As Integer = 204800  'must be divisible by 20 for UDP
    ''' <summary>
    ''' Length of the extra prefix used when a cloud server id is given; it moves the group byte
    ''' forward.
    ''' </summary>
    Private Const RANDOMSIZE As Integer = 16
    ''' <summary>
    ''' The reply must be gathered to this many bytes before any sample parsing starts.
    ''' </summary>
    Private Const CONTROLSIZE As Integer = 40   'byte size of controldata
    Private Const KEEPALIVE As Integer = 30000
    Private Const MASTERREADSIZE As Integer = 16

    Private receivesocket As Socket
    ''' <summary>
    ''' Reused by every receive, so bytes are copied out of it before the next BeginReceive is
    ''' posted.
    ''' </summary>
    Private receivebuffer(0 To BUFFERSIZE - 1) As Byte

    Private controlflag As Boolean
    ''' <summary>
    ''' Seventeen bytes by default, with the group byte at index 16, the last slot.
    ''' </summary>
    Private controlsenddata(0 To 16) As Byte
    Private controlsendsize As Integer
    ''' <summary>
    ''' Counts bytes confirmed by sendcallback; the keepalive fires only once this equals
    ''' controlsendsize.
    ''' </summary>
    Private controlsent As Integer
    Private controlreceivedata(0 To CONTROLSIZE - 1) As Byte
    Private controloffset As Integer

    ''' <summary>
    ''' Holds a sample header of up to 28 bytes while it arrives in pieces.
    ''' </summary>
    Private sampleheader(0 To 27) As Byte
    Private sample As MediaSample
    Private dataisheader As Boolean
    Private databuffered As Integer
    ''' <summary>
    ''' Together with dataisheader this lasts between receives, so a header or body split over
    ''' several reads resumes where it stopped.
    ''' </summary>
    Private dataoffset As Integer
    ''' <summary>
    ''' Starts signalled, so Close before Connect returns at once. Connect resets it, and only a
    ''' callback that ends the connection sets it again.
    ''' </summary>
    Private closehandle As New ManualResetEvent(True)
    Private closecounter As Integer
    ''' <summary>
    ''' Once a header fails to parse, every later call to handlereceivebuffer returns False until
    ''' the next Connect.
    ''' </summary>
    Private failed As Boolean

    Private keepalivetimer As System.Threading.Timer

    Public Sub New(address As IPAddress, port As Integer, cloudserverid As Short)
        remoteaddress = address
        remoteport = port
        remotecloudserverid = cloudserverid
        ' The timer runs from construction, but keepalivecallback does nothing until the
        ' connection is up and the request is fully sent.
        keepalivetimer = New Timer(AddressOf keepalivecallback, Nothing, KEEPALIVE, KEEPALIVE)
    End Sub

    Public Overrides Sub Connect(group As Integer)
        connectiongroup = group

        connectingproperty = 1
        closehandle.Reset()
        ' closecore disposes the timer and clears the field, so a reconnect after a close needs a
        ' new timer.
        If keepalivetimer Is Nothing Then keepalivetimer = New Timer(AddressOf keepalivecallback, Nothing, KEEPALIVE, KEEPALIVE)
        ' Re-opens the one-time closecore gate for this connection.
        closecounter = 0

        dataisheader = True
        dataoffset = 0
        failed = False

        receivesocket = CreateSocket(True, ProtocolType.Tcp)
        ' When the created socket is IPv6 and the target is IPv4, the address is mapped so the
        ' endpoint matches the socket family.
        If receivesocket.AddressFamily = AddressFamily.InterNetworkV6 AndAlso
           remoteaddress.AddressFamily = AddressFamily.InterNetwork Then
            remoteaddress = MapToIPv6(remoteaddress)
        End If
        remoteendpoint = New IPEndPoint(remoteaddress, remoteport)

        Try
            receivesocket.BeginConnect(remoteendpoint, AddressOf connectcallback, receivesocket)
        Catch ex As Exception
            connectingproperty = 0
            closecore()
            closehandle.Set()
        End Try
    End Sub
    Public Overrides Sub [Close]()
        closecore()
        closehandle.WaitOne()
    End Sub

    Private Sub connectcallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Try
            socket.EndConnect(ar)
        Catch ex As Exception
            connectingproperty = 0
            closecore()
            closehandle.Set()
            Return
        End Try

        connectingproperty = 0
        connectedproperty = 1

        Dim randomoffset As Integer = 0

        'for cloud server id
        If remotecloudserverid > 0 Then
            ' With a cloud server id the request grows to 33 bytes and the group byte moves to
            ' index 32. For example, group 3 gives a 33-byte request whose last byte is 3.
            ReDim controlsenddata(0 To 32)
            fillclientclouddata(controlsenddata, 0, remotecloudserverid)
            randomoffset = RANDOMSIZE
        End If

        'fill in connection group
        controlsenddata(randomoffset + 16) = CByte(connectiongroup)

        'start sending requests immediately after connecting
        controlsendsize = controlsenddata.Length
        Try
            ' A failed send start is ignored here. The receive loop still runs, but controlsent
            ' stays short, so the keepalive stays off.
            socket.BeginSend(controlsenddata, 0, controlsendsize, SocketFlags.None, AddressOf sendcallback, socket)
        Catch ex As Exception
        End Try

        'start receiving immediately
        Try
            receivesocket.BeginReceive(receivebuffer, 0, BUFFERSIZE, SocketFlags.None, AddressOf receivecallback, receivesocket)
        Catch ex As Exception
            closecore()
            closehandle.Set()
        End Try
    End Sub
    Private Sub receivecallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Dim bytes As Integer
        Try
            bytes = socket.EndReceive(ar)
        Catch ex As Exception
            closecore()
            closehandle.Set()
            Return
        End Try

        If bytes > 0 Then
            ' The 40-byte control reply is gathered across receives until complete, and only then
            ' does sample parsing begin, with any bytes of this receive that follow the reply.
            If Not controlflag Then
                'we receive the connection id from masterserver here
                Dim datalength As Integer = Math.Min(CONTROLSIZE - controloffset, bytes)

                Buffer.BlockCopy(receivebuffer, 0, controlreceivedata, controloffset, datalength)

                controloffset += datalength

                parsecontroldata()
                ' handlereceivebuffer is called only when bytes are left after the reply; its
                ' False result ends the connection.
                If controlflag AndAlso datalength < bytes AndAlso Not handlereceivebuffer(datalength, bytes) Then
                    closecore()
                    closehandle.Set()
                    Return
                End If
            Else
                If Not handlereceivebuffer(0, bytes) Then
                    closecore()
                    closehandle.Set()
                    Return
                End If
            End If
        Else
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
        If controloffset >= CONTROLSIZE Then
            'we got information the connection id
            Dim offset As Integer = 32
            ' The id is the last eight bytes of the reply, offsets 32 to 39, read by BitConverter
            ' in the machine's byte order.
            Dim connectionid As Long = BitConverter.ToInt64(controlreceivedata, offset)

            Me.fireconnection(connectionid)
            controlflag = True
        End If
    End Sub
    Private Sub sendcallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Try
            ' Partial sends add up here, and the rest is resent starting at controlsent.
            controlsent += socket.EndSend(ar)
        Catch ex As Exception
            Return
        End Try

        If controlsent < controlsendsize Then
            'not all data sent through, send again
            Try
                socket.BeginSend(controlsenddata, controlsent, controlsendsize - controlsent, SocketFlags.None, AddressOf sendcallback, socket)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Walks the unread part of receivebuffer, from bytestotal - databuffered up to bytestotal,
    ''' switching between header and body. Each pass copies as much as fits in the current part. It
    ''' returns False only when a header yields no sample.
    ''' </summary>
    Private Function handlereceivebuffer(bytesoffset As Integer, bytestotal As Integer) As Boolean
        If failed Then Return False

        Dim type As Byte, datasize As Integer
        databuffered = bytestotal - bytesoffset

        Do
            Dim datalength As Integer
            If dataisheader Then
                datalength = MediaSample.HEADERSIZE - dataoffset
                If datalength > databuffered Then datalength = databuffered

                ' Reading at bytestotal - databuffered keeps the position correct as databuffered
                ' shrinks with each pass.
                Buffer.BlockCopy(receivebuffer, bytestotal - databuffered, sampleheader, dataoffset, datalength)
                databuffered -= datalength
                dataoffset += datalength

                If dataoffset = MediaSample.HEADERSIZE Then
                    dataisheader = False

                    ' A special header has no body, so its event fires at once and parsing goes
                    ' back to expecting a header.
                    If MediaSample.IsSpecialHeader(sampleheader, type, datasize) Then
                        dataisheader = True
                        dataoffset = 0
                        Me.firesample(MediaSample.Special(type, datasize))
                    Else
                        sample = MediaSample.FromHeader(sampleheader, SAMPLEMEDIATYPE.ANY, False, True)
                        If sample Is Nothing Then
                            failed = True
                            Return False
                        End If
                    End If
                End If
            Else
                ' Example: with encryptsize 5000 and 3000 body bytes already held, a receive of
                ' 2500 copies 2000, fires the sample and leaves 500 bytes for the next header.
                datalength = sample.encryptsize - dataoffset
                If datalength > databuffered Then datalength = databuffered

                Buffer.BlockCopy(receivebuffer, bytestotal - databuffered, sample.samplebuffer, dataoffset, datalength)
                databuffered -= datalength
                dataoffset += datalength

                If dataoffset = sample.encryptsize Then
                    dataisheader = True
                    dataoffset = 0

                    Me.firesample(sample)
                End If
            End If
        Loop Until databuffered = 0

        Return True
    End Function

    Private Sub closecore()
        ' Connect clears closecounter, so this gate fires once per connection, not once per
        ' object.
        If Interlocked.CompareExchange(closecounter, 1, 0) = 1 Then Return

        keepalivetimer.Change(-1, -1)
        keepalivetimer.Dispose()
        keepalivetimer = Nothing

        If receivesocket IsNot Nothing Then
            Try
                receivesocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try

            receivesocket.Close()
        End If

        ' Clearing the control fields makes the next Connect wait for a fresh 40-byte reply.
        connectedproperty = 0
        controlflag = False
        controlsent = 0
        controloffset = 0

        Me.firestatus(MediaReceiverStates.Disconnect)
    End Sub
    Private Sub keepalivecallback(state As Object)
        Dim sendbuffer(0 To 0) As Byte
        ' Sends a single zero byte every KEEPALIVE milliseconds, but only after the control
        ' request has fully gone out, so the keepalive byte never mixes with the request bytes.
        If connectedproperty = 1 AndAlso controlsent = controlsendsize Then
            Try
                receivesocket?.BeginSend(sendbuffer, 0, 1, SocketFlags.None, AddressOf keepalivesendcallback, receivesocket)
            Catch ex As Exception
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Errors are swallowed; the connection is ended only by the connect or receive callbacks or by
    ''' Close.
    ''' </summary>
    Private Sub keepalivesendcallback(ar As IAsyncResult)
        Dim socket As Socket = ar.AsyncState
        Try
            socket.EndSend(ar)
        Catch ex As Exception
        End Try
    End Sub
End Class
