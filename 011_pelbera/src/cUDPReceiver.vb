Imports belnotec
Imports System.Net
Imports System.Net.Sockets
Imports dalbemex
Imports System.Buffer
Imports System.Threading

Friend Class cUDPReceiver
    Inherits cMediaReceiver

#Region "Constants"

    Private Const PACKETMARKER As Byte = CByte(&HCC) 'first and last byte in every packet
    Private Const PACKETSIZE As Integer = 2 ^ 13 ' 8192
    Private Const HEADERSIZE As Integer = 16
    Private Const DATACHUNK As Integer = PACKETSIZE - HEADERSIZE
    Private Const MAXSAMPLES As Integer = 16
    Private Const MAXDWORD As Long = &HFFFFFFFFL
    Private Const REFERENCEINTERVAL As Integer = 30 * 10000

#End Region

#Region "Properties"

    Private receivesocket As Socket
    Private multicastopt As MulticastOption
    Private packet(PACKETSIZE - 1) As Byte
    Private samplestore(MAXSAMPLES - 1) As cPacketSample
    Private samplecount As Short
    Private sampleactualid As Long
    Private globaltimer As MainTimer
    Private publishtimer As Timer
    Private referencetimer As Timer
    Private referencesendertimestamp As Long
    Private referencereceivertimestamp As Long
    Private referencedifference As Long
    Private referencereceiverlasttimestamp As Long
    Private referenceoverflow As Long

    Private closehandle As New ManualResetEvent(True)
    Private samplestorehandle As New AutoResetEvent(True)
    Private timerhandle As New AutoResetEvent(True)

    'for checkpacket()
    Private comparesample As New cPacketSample(0)
    Private expectedvideotype As SAMPLEVIDEOTYPE
    Private expectedsampleid As Long

    Private tempremotepoint As EndPoint
    Private packetreceived As Integer

#End Region

#Region "Interface"

    Public Sub New(localpoint As IPEndPoint, remotepoint As IPEndPoint, timer As MainTimer)

        localendpoint = localpoint
        remoteendpoint = remotepoint

        tempremotepoint = New IPEndPoint(IPAddress.Any, 0)

        globaltimer = timer
        referencetimer = New Timer(AddressOf referencetimerelapsed, Nothing, REFERENCEINTERVAL, REFERENCEINTERVAL)

        publishtimer = New Timer(AddressOf publishtimercallback, Nothing, Timeout.Infinite, Timeout.Infinite)

    End Sub

    Public Overrides Sub Connect(connectiongroup As Integer)

        connectedproperty = 1

        'reset
        sampleactualid = 0

        receivesocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Try
            receivesocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, 4194304)
            receivesocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, 1)
            receivesocket.Bind(localendpoint)
        Catch ex As Exception
            receivesocket.Close() : connectedproperty = 0 : Exit Sub
        End Try

        multicastopt = New MulticastOption(remoteendpoint.Address, localendpoint.Address)

        Try
            receivesocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, multicastopt)
        Catch ex As Exception
            receivesocket.Close() : connectedproperty = 0 : Exit Sub
        End Try

        'ready to got connection
        closehandle.Reset()

        Try
            receivesocket.BeginReceiveFrom(packet, 0, PACKETSIZE, SocketFlags.None, tempremotepoint, AddressOf receivecallback, receivesocket)
        Catch ex As Exception
            receivesocket.Close() : closehandle.Set() : connectedproperty = 0 : Exit Sub
        End Try

        fireconnection(0)

    End Sub

    Public Overrides Sub Close()

        Try
            receivesocket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership, multicastopt)
        Catch ex As Exception

        End Try

        receivesocket.Close()

        connectedproperty = 0

        closehandle.WaitOne()
        referencetimer.Dispose()
        timerhandle.WaitOne()
        publishtimer.Change(Timeout.Infinite, Timeout.Infinite)
        publishtimer.Dispose() : publishtimer = Nothing
        timerhandle.Set()

    End Sub

#End Region

#Region "Intermediate"

    'assumes that an individual packet cannot be fragmented
    Private Sub receivecallback(ar As IAsyncResult)

        Dim receivedsocket As Socket = CType(ar.AsyncState, Socket)
        Dim totalread As Integer

        Try
            totalread = receivedsocket.EndReceiveFrom(ar, tempremotepoint)
        Catch ex As SocketException
            totalread = 0
        Catch ex As Exception
            closehandle.Set() : Exit Sub
        End Try

        If (totalread > HEADERSIZE AndAlso totalread <= PACKETSIZE) Then
            packetreceived = totalread
            handlepacket()
            resetpublishtimer()
        End If

        Try
            receivesocket.BeginReceiveFrom(packet, 0, PACKETSIZE, SocketFlags.None, tempremotepoint, AddressOf receivecallback, receivesocket)
        Catch ex As Exception
            closehandle.Set()
        End Try

    End Sub

    Private Sub handlepacket()

        'publish now if any sample is too old
        'must be first due to reset of the sample counter 
        publishsamples()

        '*** FILTER ***

        '* check marker
        If (packet(0) <> PACKETMARKER OrElse packet(13) <> PACKETMARKER OrElse packet(14) <> CByte(&HCD) _
            OrElse packet(15) <> CByte(&HCE)) Then Exit Sub

        Dim sampleid As Long = BitConverter.ToInt64({packet(1), packet(2), packet(3), packet(4), packet(5), packet(6), 0, 0}, 0) 'the msb two bytes are zero      [1-8]
        Dim packetlength As Short = BitConverter.ToInt16(packet, 7)                                                             '(include the header)       [9-10]
        Dim packetid As Short = BitConverter.ToInt16(packet, 9)                                                                 '(zero based)               [11-12]
        Dim packettotal As Short = BitConverter.ToInt16(packet, 11)                                                             'total packets in a sample  [13-14]

        '* check if the packet belongs to an already sent sample
        If (packetlength <= HEADERSIZE OrElse packetid < 0 OrElse packettotal <= 0 OrElse packetlength > PACKETSIZE _
            OrElse packetlength > packetreceived OrElse sampleid < sampleactualid) Then Exit Sub

        '*** STORE ***

        '* lock on storage
        samplestorehandle.WaitOne()

        '* search for the sample
        comparesample.id = sampleid
        Dim index As Integer = Array.BinarySearch(Of cPacketSample)(samplestore, comparesample)

        '* create or exit if exists
        If (index < 0) Then

            index = 0

            If (samplestore(index) IsNot Nothing) Then
                samplestorehandle.Set() : Exit Sub
            Else
                'create a new sample and sort, allocate memory
                samplestore(index) = New cPacketSample(sampleid)
                samplestore(index).packetstotal = packettotal
                samplestore(index).data = New Byte(DATACHUNK * packettotal - 1) {}
                samplestore(index).packetflags = New Byte(packettotal - 1) {}
                Array.Sort(Of cPacketSample)(samplestore)
                index = Array.BinarySearch(Of cPacketSample)(samplestore, comparesample)
                samplecount += 1S
            End If

        End If

        '* check validity again and store the data
        If (packetid >= samplestore(index).packetstotal) Then
            samplestorehandle.Set() : Exit Sub
        Else

            If (samplestore(index).packetflags(packetid) = 0) Then

                'tracks packets that have arrived
                samplestore(index).packetsreceived += 1S

                'tracks bytes that have accumulated
                samplestore(index).datasize += packetlength - HEADERSIZE

                'copy data
                BlockCopy(packet, HEADERSIZE, samplestore(index).data, packetid * DATACHUNK, packetlength - HEADERSIZE)
                samplestore(index).packetflags(packetid) = &HFF

            Else
                samplestorehandle.Set() : Exit Sub
            End If

        End If

        '* store necessary values
        If (samplestore(index).packetsreceived = samplestore(index).packetstotal) Then

            'save necessary fields from header
            'NOTE: INLINED MEDIASAMPLE STORAGE ASSUMED FOR THIS CODE, IT DEPENDS ON MEDIASAMPLE IMPLEMENTATION
            samplestore(index).relativetimestamp = BitConverter.ToInt64(samplestore(index).data, 18)
            samplestore(index).mediatype = CType(samplestore(index).data(3), SAMPLEMEDIATYPE)
            samplestore(index).videosubtype = CType(samplestore(index).data(2), SAMPLEVIDEOSUBTYPE)

            'set reference only once (sender's relative time)
            If (referencesendertimestamp = 0) Then
                referencesendertimestamp = samplestore(index).relativetimestamp
                referencereceivertimestamp = referencereceiverlasttimestamp
                referencedifference = referencereceivertimestamp - referencesendertimestamp
            End If

            'set publishtime this also (relative time correlated with receiver's one)
            samplestore(index).publishtimestamp = samplestore(index).relativetimestamp + referencedifference + 100000L 'max sample duration/latency

        End If

        '* unlock
        samplestorehandle.Set()

    End Sub

    Private Sub resetpublishtimer()

        '* after every successful read, reset the timer
        '* publishsamples timer is to be resetted right after every packet is read. A sample is exactly sent
        '* if no packet for THRESHOLD ms period is arrived, then publishsample is fired by the timer.
        '* these samples are with guaranteed delivery of every packet of it

        timerhandle.WaitOne()
        If (publishtimer Is Nothing) Then
            timerhandle.Set()
            Exit Sub
        End If
        publishtimer.Change(30, Timeout.Infinite)
        timerhandle.Set()

    End Sub

    Private Sub publishsamples()

        '* lock on storage
        samplestorehandle.WaitOne()

        '* calculate the current receiver timestamp in 100ns
        Dim timestamp As Long = referenceoverflow * MAXDWORD + Convert.ToInt64(globaltimer.GetTimeGetTime())
        timestamp *= 10000L

        '* get rid of overflow
        If (timestamp < referencereceiverlasttimestamp) Then
            referenceoverflow += 1L
            timestamp += MAXDWORD * 10000L
        End If
        referencereceiverlasttimestamp = timestamp

        '* check for samples that need to be delivered
        Dim pendingcount As Integer
        Dim haveexpectedsample As Boolean
        Dim changeorder As Boolean
        Dim sample As MediaSample
        Dim i As Integer
        For index As Integer = MAXSAMPLES - samplecount To MAXSAMPLES - 1

            Dim l As cPacketSample = samplestore(index)

            If (l.publishtimestamp > 0) Then

                If (l.publishtimestamp > timestamp) Then Exit For

                '* correct id must be video key frame or audio
                'this is available only at the end of a sample
                'NOTE: key frame id equivalent of MediaSample.IsKey()
                If (l.mediatype = SAMPLEMEDIATYPE.AUDIO) Then
                    expectedsampleid = l.id + 1L
                    haveexpectedsample = True
                ElseIf (l.mediatype = SAMPLEMEDIATYPE.VIDEO) Then
                    If (MediaSample.IsKey(l.videosubtype)) Then
                        expectedsampleid = l.id + 1L
                        expectedvideotype = MediaSample.GetVideoType(l.videosubtype)
                        haveexpectedsample = True
                    ElseIf (l.id = expectedsampleid AndAlso MediaSample.GetVideoType(l.videosubtype) = expectedvideotype) Then
                        expectedsampleid = l.id + 1L
                        haveexpectedsample = True
                    Else
                        expectedvideotype = CType(0, SAMPLEVIDEOTYPE)
                        haveexpectedsample = False
                    End If
                Else
                    haveexpectedsample = False
                End If

                If (haveexpectedsample) Then
                    sampleactualid = l.id
                    sample = MediaSample.FromHeader(l.data, CType(-1, SAMPLEMEDIATYPE), False, False)
                    If (sample IsNot Nothing AndAlso l.datasize = sample.encryptsize) Then
                        sample.samplebuffer = l.data
                        firesample(sample)
                    End If
                End If

                samplestore(index) = Nothing
                samplecount -= 1S

                'updateindex
                For i = index - 1 To 0 Step -1
                    If (samplestore(i) Is Nothing) Then Exit For
                    samplestore(i) = Nothing
                    samplecount -= 1S
                Next

                changeorder = True

            Else
                pendingcount += 1
            End If

        Next

        '* else store contains garbage from previous stores, removing all
        If (pendingcount = MAXSAMPLES) Then
            'CLEAR
            For i = 0 To MAXSAMPLES - 1
                samplestore(i) = Nothing
            Next
            samplecount = 0
        End If

        '* sort if necessary
        If (changeorder) Then Array.Sort(Of cPacketSample)(samplestore)

        '* unlock
        samplestorehandle.Set()

    End Sub

    Private Sub referencetimerelapsed(sender As Object)

        '* lock on reference
        samplestorehandle.WaitOne()

        '* reset, so it is initialized at handlepacket()
        referencesendertimestamp = 0

        '* unlock
        samplestorehandle.Set()

    End Sub

    Private Sub publishtimercallback(state As Object)

        '* this callback scans for samples for their broken times
        '* if no packet for THRESHOLD ms period is arrived, then publishsample is fired
        '* guaranteed delivery of all packets in it to the upper layer application
        '* if bigger samples have their first packets arriving the short samples are not sent to
        '* the client ignoring the time check. (this may cause some samples to be never sent until
        '* these big samples are sent and some new ones arrive, which is an expensive edge case)

        timerhandle.WaitOne()
        If (publishtimer IsNot Nothing) Then
            publishsamples()
        End If
        timerhandle.Set()

    End Sub

#End Region

#Region "Implementation Packet Sample"

    Private Class cPacketSample
        Implements IComparable(Of cPacketSample)

        Public id As Long
        Public packetstotal As Short
        Public packetsreceived As Short
        Public data() As Byte
        Public datasize As Integer
        Public packetflags() As Byte
        Public relativetimestamp As Long
        Public publishtimestamp As Long
        Public mediatype As Integer
        Public videosubtype As SAMPLEVIDEOSUBTYPE

        Public Sub New(id As Long)

            Me.id = id

        End Sub

        Private Function IComparable_CompareTo(other As cPacketSample) As Integer Implements IComparable(Of cPacketSample).CompareTo

            If (other Is Nothing) Then Return 1

            If (Me.id < other.id) Then
                Return -1
            ElseIf (Me.id = other.id) Then
                Return 0
            Else
                Return 1
            End If

        End Function

    End Class

#End Region

End Class
