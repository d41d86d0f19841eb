Imports belnotec
Imports System.Net.Sockets
Imports System.Buffer
Imports System.Threading

''' <summary>
''' Cuts each media sample into one byte array of packets of up to 8192 bytes, each packet starting
''' with a 16-byte header. The packets go out through the socket as a chain of BeginSend calls, one
''' packet per call. SendSample queues prepared arrays under queuehandle and refuses a sample once
''' bufferbasecount arrays are waiting. The sending flag keeps a single chain active. sendcallback
''' moves through the current array, and when the array is finished a pool thread clears it and
''' starts the next queued one. Sample ids start at the milliseconds elapsed in the current UTC year
''' and grow by one per sample.
''' </summary>
Friend Class cUDPSender
    Inherits cMediaSender

#Region "Constants"

    ''' <summary>
    ''' Written at header bytes 0 and 13 of every packet.
    ''' </summary>
    Private Const PACKETMARKER As Byte = CByte(&HCC) 'first and last byte in every packet
    Private Const PACKETSIZE As Integer = 2 ^ 13 '8192
    Private Const HEADERSIZE As Integer = 16
    ''' <summary>
    ''' 8176 payload bytes per full packet.
    ''' </summary>
    Private Const DATACHUNK As Integer = PACKETSIZE - HEADERSIZE
    ''' <summary>
    ''' Compared against the sample's encryptsize, not its buffer length.
    ''' </summary>
    Private Const MAXSAMPLESIZE As Integer = 267902992

#End Region

#Region "Properties"

    Private sendsocket As Socket
    Private sampleid As Long
    Private samplequeue As New Queue(Of Byte())
    ''' <summary>
    ''' Lock over samplequeue, sending and the prepared-data step.
    ''' </summary>
    Private queuehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' True while a BeginSend chain is running, and reset on completion or send failure.
    ''' </summary>
    Private sending As Boolean
    ''' <summary>
    ''' The array being sent, its length, and the offset of the next packet in it.
    ''' </summary>
    Private sendbuffer() As Byte
    Private sendbuffersize As Integer
    Private sendbufferoffset As Integer
    ''' <summary>
    ''' Counts completed sends, so that every fourth one pauses 1 ms.
    ''' </summary>
    Private flowcounter As Integer

#End Region

#Region "Interface"

    Public Sub New(socket As Socket)

        connectedproperty = 1 'connected

        Try
            ' Asks for a 4 MiB send buffer; if the option is rejected the default stays.
            socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, 4194304)
        Catch ex As Exception

        End Try

        Try
            ' The value passed is HEADERSIZE, giving a multicast TTL of 16.
            socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.MulticastTimeToLive, HEADERSIZE)
        Catch ex As Exception

        End Try

        '* generate initial sample id
        Dim d As Date = Date.UtcNow
        Dim begin As New DateTime(d.Year, 1, 1, 0, 0, 0, 0)
        ' For example, 2 January 00:00:01 UTC gives 86,401,000, which fits in the 48 bits written
        ' per header.
        sampleid = CLng((d - begin).TotalMilliseconds) 'ms since begin of this year

        Me.sendsocket = socket

    End Sub

    Public Overrides Sub Close()

        connectedproperty = 0 'unconnected

        sendsocket.Close()

    End Sub

    Public Overrides Function SendSample(sample As MediaSample) As Boolean

        If (sample.encryptsize > MAXSAMPLESIZE) Then
            Return False
        End If

        'lock
        queuehandle.WaitOne()

        ' A full queue drops the sample and returns False.
        If (samplequeue.Count >= bufferbasecount) Then

            'unlock
            queuehandle.Set()

            Return False

        Else

            ' Packetizing under the lock keeps sampleid increments in order with the queue.
            samplequeue.Enqueue(preparedata(sample))

            ' When a chain is already running, its completion picks this array up later.
            If (Not sending) Then continuesending()

            'unlock
            queuehandle.Set()

        End If

        Return True

    End Function

#End Region

#Region "Implementation"

    Private Function preparedata(sample As MediaSample) As Byte()

        Dim samplesize As Integer = sample.samplebuffer.Length

        '* total size to be sent
        '* |packet_1|packet_2|....|packet_N-1|packet_N|
        '* Head is reserved as so many packets each has their own

        '* # of data packets
        Dim fullpackets As Short = CShort(Int(samplesize / DATACHUNK))
        Dim lastpacketsize As Short = CShort(samplesize - fullpackets * DATACHUNK)

        '* # of all packets
        Dim packettotal As Short = fullpackets
        If (lastpacketsize > 0) Then packettotal += 1S

        '* allocate bytes to be sent
        Dim data(samplesize + packettotal * HEADERSIZE - 1) As Byte

        '* assign full packets similar to the last small one
        Dim packetid As Short
        Dim i As Integer
        For j = 0 To fullpackets - 1

            packetid = CShort(j)
            ' Every full packet is exactly PACKETSIZE bytes long, so packet j starts at j*8192.
            i = packetid * PACKETSIZE
            data(i) = PACKETMARKER
            ' Header layout: byte 0 is the marker, 1-6 the low six bytes of sampleid, 7-8 the
            ' packet length including header, 9-10 the packet index, 11-12 the packet count, 13
            ' the marker again, and 14-15 fixed bytes.
            BlockCopy(BitConverter.GetBytes(sampleid), 0, data, i + 1, 6) 'first 6 bytes of actual 64 bits (48 bits)
            BlockCopy(BitConverter.GetBytes(PACKETSIZE), 0, data, i + 7, 2)
            BlockCopy(BitConverter.GetBytes(packetid), 0, data, i + 9, 2)
            BlockCopy(BitConverter.GetBytes(packettotal), 0, data, i + 11, 2)
            data(i + 13) = PACKETMARKER
            data(i + 14) = CByte(&HCD)
            data(i + 15) = CByte(&HCE)

            'actual data
            BlockCopy(sample.samplebuffer, j * DATACHUNK, data, i + HEADERSIZE, DATACHUNK)

        Next

        '* assign the last (maybe also the first at the same time) packet
        If (lastpacketsize > 0) Then

            ' packetid holds the last full index, so the tail gets index fullpackets. With no full
            ' packets it stays 0. In the 20000-byte example the tail starts at 16384 with length
            ' field 3664.
            If (fullpackets > 0) Then packetid += 1S
            i = packetid * PACKETSIZE
            data(i) = PACKETMARKER
            BlockCopy(BitConverter.GetBytes(sampleid), 0, data, i + 1, 6)

            'add header size here
            BlockCopy(BitConverter.GetBytes(lastpacketsize + HEADERSIZE), 0, data, i + 7, 2)

            BlockCopy(BitConverter.GetBytes(packetid), 0, data, i + 9, 2)
            BlockCopy(BitConverter.GetBytes(packettotal), 0, data, i + 11, 2)
            data(i + 13) = PACKETMARKER
            data(i + 14) = CByte(&HCD)
            data(i + 15) = CByte(&HCE)

            'actual data
            BlockCopy(sample.samplebuffer, fullpackets * DATACHUNK, data, i + HEADERSIZE, lastpacketsize)

        End If

        ' All packets of a sample share one id.
        sampleid += 1

        Return data

    End Function

    Private Sub continuesending()

        sending = True

        '* get data
        If (sendbuffer Is Nothing) Then
            sendbuffer = samplequeue.Dequeue()
            sendbuffersize = sendbuffer.Length
            sendbufferoffset = 0
        End If

        '* get current size
        Dim finalsize As Integer = sendbuffersize - sendbufferoffset
        ' Because of the array layout, each send covers exactly one packet.
        If (finalsize > PACKETSIZE) Then finalsize = PACKETSIZE

        '* send
        Try
            sendsocket.BeginSend(sendbuffer, sendbufferoffset, finalsize, SocketFlags.None, AddressOf sendcallback, sendsocket)
        Catch ex As Exception
            ' The chain stops with sendbuffer kept, and the next SendSample resumes at the same
            ' offset.
            sending = False
        End Try

    End Sub

    Private Sub sendcallback(ar As IAsyncResult)

        'NOTE: this also must be limited as an edge, 16 pieces is good value

        Dim sendsocket As Socket = CType(ar.AsyncState, Socket)
        Dim totalsent As Integer

        Try
            totalsent = sendsocket.EndSend(ar)
        Catch ex As Exception
            totalsent = 0
        End Try

        ' Zero bytes or a failed EndSend, which includes a socket closed by Close, also ends the
        ' chain with sendbuffer kept.
        If (totalsent = 0) Then
            sending = False
            Exit Sub
        End If

        flowcounter += 1
        If (flowcounter = 4) Then
            flowcounter = 0
            Thread.Sleep(1)
        End If

        sendbufferoffset += totalsent

        If (sendbufferoffset = sendbuffersize) Then

            ' Runs on a pool thread so the I/O callback never blocks waiting for queuehandle.
            ThreadPool.QueueUserWorkItem(Sub()

                                             queuehandle.WaitOne()

                                             ' Clearing the buffer makes continuesending dequeue
                                             ' the next array.
                                             sendbuffer = Nothing

                                             sending = False

                                             If (samplequeue.Count > 0) Then
                                                 continuesending()
                                             End If

                                             queuehandle.Set()

                                         End Sub)

        Else

            ' The next packet of the same array is sent without taking queuehandle.
            continuesending()

        End If

    End Sub

#End Region

End Class
