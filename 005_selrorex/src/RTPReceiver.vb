' Turns raw RTP datagrams into parsed packets, keeps RFC 3550 receive statistics, and hands
' packets to a subclass in extended-sequence order. Over UDP, Start binds a socket whose
' RTPUDPReceiver raises Packet into PassPacket; other transports call PassPacket directly.
' PassPacket validates the packet with creatertppacket, extends its sequence with issequencevalid,
' updates jitter, and then either buffers it in packetstorelist for publishpackets (UDP) or passes
' it straight to processrtppacket. Three AutoResetEvents created signalled act as locks:
' rtpstathandle guards sequence and statistics fields, packetstorehandle guards the reorder buffer
' and published mark, and timerhandle guards publishtimer against Close. getrealtimestamps maps
' RTP clock values to local 100-nanosecond ticks for subclasses.
Imports belnotec
Imports dalbemex

''' <summary>
''' Subclasses implement processrtppacket and use firemediasample, firetextdocument,
''' getrealtimestamps and findstartcodeoffset to turn payloads into events.
''' </summary>
Public MustInherit Class RTPReceiver
    Public Event SampleReceived As SampleReceivedEventHandler
    Public Event TextReceived As TextReceivedEventHandler

    Protected Const PACKETREORDERING As Integer = 20
    ''' <summary>
    ''' Holds the parsed header fields plus byte offsets into packetdata, which is a private copy of
    ''' the whole datagram.
    ''' </summary>
    Protected Class RTPPacket
        Public rtpversion As Integer
        Public ispadded As Boolean
        Public padcount As Integer
        Public isextended As Boolean
        Public csrccount As Integer
        Public ismarked As Boolean
        Public payload As Integer
        Public sequence As Integer
        Public rtptimestamp As UInt32
        Public ssrc As UInt32
        ''' <summary>
        ''' Byte offset just past the fixed header and the CSRC list. Payloadoffset also skips any
        ''' extension, and payloadsize leaves out trailing padding.
        ''' </summary>
        Public rtpheaderoffset As Integer
        Public payloadoffset As Integer
        Public payloadsize As Integer
        Public extensioncode As Integer
        Public extensionoffset As Integer
        Public extensionsize As Integer
        ''' <summary>
        ''' Stays zero unless an ONVIF absolute-time extension was parsed.
        ''' </summary>
        Public onvifntptimestamp As UInt64
        Public packetdata As Byte()
        Public packetdatasize As Integer
        Public timestamp As Long ' Local timestamp.
        ''' <summary>
        ''' Set to cycle * 65536 + sequence, which lets SortedList order packets across 16-bit
        ''' wraparound.
        ''' </summary>
        Public sequenceex As Long ' Extended sequence number.
        Public userdata1 As Integer ' User data for future usage.
        Public userdata2 As Integer ' User data for future usage.

        Public Sub New()
        End Sub
    End Class

    Public Delegate Sub SampleReceivedEventHandler(ByVal sample As MediaSample, ByVal state As MainRTSPState)
    Public Delegate Sub TextReceivedEventHandler(ByVal text As String, ByVal state As MainRTSPState)

    ' RTP constants from section 6.4.1.
    Private Const RTPHEADERSIZE As Integer = 12 ' Size of RTP header.
    ''' <summary>
    ''' Window limits used by issequencevalid. A packet outside both windows relative to
    ''' rtpsequencehigh is dropped.
    ''' </summary>
    Private Const RTPMAXSEQAHEAD As Integer = 3000 ' Max number of slots in sender sequence number ahead of current receiver sequence number for accepting packet.
    Private Const RTPMAXSEQBEHIND As Integer = 100 ' Max number of slots in sender sequence number back from current receiver sequence number for accepting packet.
    ''' <summary>
    ''' Reorder buffer cap. When it is reached, the lowest pending packet is discarded unpublished.
    ''' </summary>
    Private Const RTPMAXPACKETS As Integer = 2000 ' Max number of received packets maintained before publishing.
    Private Const RTPTIMESYNCPERIOD1 As Long = 1800000000 ' 3 min.
    Private Const RTPTIMESYNCPERIOD2 As Long = 2400000000 ' 4 min.

    ' Defined for the RTP receiver.
    Protected globaltimer As MainTimer
    ' RTP properties.
    Private rtpssrc As UInt32
    Private rtpssrcset As Boolean
    Private rtppayload As Integer
    Private rtptransport As RTPTransport
    Private rtpudpport As Integer
    Private rtptimethresholdms As Integer
    ''' <summary>
    ''' The threshold converted to the 10,000-per-millisecond tick unit used by the timer
    ''' timestamps, for example 100 ms becomes 1,000,000 ticks.
    ''' </summary>
    Private rtptimethresholdnano As Integer
    ' Used to publish RTP packets in order when required.
    Private packetstorelist As New SortedList(Of Long, RTPPacket)
    ''' <summary>
    ''' Starts at 1 so a packet from the cycle before the first wrap still gets a non-negative key
    ''' (0 * 65536 + sequence).
    ''' </summary>
    Private rtpsequencecycle As Long = 1
    ''' <summary>
    ''' A value of -1 means no packet has been accepted yet. PassPacket seeds it from the first
    ''' packet, and GetRTPStatistics reports uninitialized until then.
    ''' </summary>
    Private rtpsequencehigh As Integer = -1
    ''' <summary>
    ''' Highest extended sequence already handed to processrtppacket. Anything at or below it is
    ''' dropped as late or duplicate.
    ''' </summary>
    Private rtpsequenceexpublished As Long = -1
    ' Synchronization.
    Private packetstorehandle As New Threading.AutoResetEvent(True)
    Private rtpstathandle As New Threading.AutoResetEvent(True)
    Private timerhandle As New Threading.AutoResetEvent(True)
    ' Timer.
    Private publishtimer As Threading.Timer
    ' Who receives as which datagram socket (connected to a UDP socket).
    Private udpsocket As Net.Sockets.Socket
    Private udpreceiver As RTPUDPReceiver
    ' Used to calculate jitter on RTP stream (RFC 3550).
    Private statrtppacketsreceived As Long
    ''' <summary>
    ''' Lowest extended sequence seen, the base for packetsexpected.
    ''' </summary>
    Private statrtpinitialsequenceex As Long = -1
    Private statrtpjitter As Long
    Private statrtpjitterinitialized As Boolean
    Private statrtplastrtptimestamp As UInt32
    Private statrtplastreceivetime As Long
    ' RTSP state.
    Private rtspstate As MainRTSPState
    ' Used to create sync /low latency timestamps.
    Private rtpsequencecycle2 As UInt16
    Private rtptimestampfrequency As Integer
    ''' <summary>
    ''' Zero selects live-stream timing in getrealtimestamps. A positive value selects VOD timing
    ''' and enables ONVIF extension parsing in creatertppacket.
    ''' </summary>
    Private rtpinitialclocktimestamp As Long ' Not to be set by ONVIFRTSPClient.
    Private rtpabsolutetimereference As Long
    Private rtprelativetimereference As Long
    Private rtptimereference As Long = -1
    Private rtpwrapreference As Long
    ''' <summary>
    ''' Number of 32-bit RTP timestamp wraps seen in VOD mode.
    ''' </summary>
    Private rtpoverflow As Long
    ''' <summary>
    ''' Once set, PassPacket discards every later packet.
    ''' </summary>
    Private rtpoutofrange As Boolean ' RTP timestamp overflow over 32 bits.
    ' ONVIF Stream Profile S (RTP header extension with ONVIF NTP timestamp).
    Private ntpbasedate As New DateTime(1900, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' Parallel lists where index i pairs an RTP timestamp with its NTP timestamp. PassPacket trims
    ''' them so they hold at most four entries.
    ''' </summary>
    Private onvifrtptimelist As New List(Of UInt32)
    Private onvifntptimelist As New List(Of UInt64)

    ''' <summary>
    ''' The ssrc string must be empty, which means the first packet's SSRC is adopted, or hold at
    ''' least eight hex characters. The publish timer is created disabled and is armed only by
    ''' PassPacket.
    ''' </summary>
    Public Sub New(ByVal timer As MainTimer, ByVal state As MainRTSPState, ByVal ssrc As String, ByVal payload As Integer, ByVal transport As RTPTransport, ByVal udpport As Integer, ByVal timethreshold As Integer, ByVal timestampfrequency As Integer, ByVal initialclocktimestamp As Long)
        globaltimer = timer
        ' Set props.
        rtspstate = state
        rtppayload = payload
        rtptransport = transport
        rtpudpport = udpport
        rtptimethresholdms = timethreshold
        rtptimethresholdnano = timethreshold * 10000
        rtptimestampfrequency = timestampfrequency
        rtpinitialclocktimestamp = initialclocktimestamp
        ' Parse the ssrc string.
        Dim ssrcbyte As Byte() = New Byte(3) {}
        ' Four two-character hex pairs become four bytes. A string shorter than eight characters
        ' would make Substring throw.
        If ssrc <> "" Then
            For index As Integer = 0 To 3
                ssrcbyte(index) = CommonShared.FromHex(ssrc.Substring(index * 2, 2), 0)
            Next
            ' Read with the same BitHelper.Convert4 that creatertppacket uses for the packet's
            ' SSRC field, so the two values compare consistently.
            rtpssrc = BitHelper.Convert4(ssrcbyte, 0)
            rtpssrcset = True
        End If
        ' Initialize timer.
        publishtimer = New Threading.Timer(AddressOf publishtimercallback, Nothing, -1, -1)
    End Sub

    ''' <summary>
    ''' Opens the UDP socket only when the transport flags include RTPOVERUDP, so it must run before
    ''' datagrams are expected on that port.
    ''' </summary>
    Public Overridable Sub Start()
        ' Initialize UDP socket if required.
        If (rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            ' Create the socket at binds it to the specified port and any available IP
            ' address on the interface.
            udpsocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            Try
                ' A bind failure is swallowed and the unbound socket is still handed to the
                ' receiver.
                udpsocket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, rtpudpport))
            Catch ex As Exception
            End Try
            Try
                ' Requests a 409600-byte receive buffer to absorb bursts. Failure leaves the
                ' default buffer size.
                udpsocket.SetSocketOption(Net.Sockets.SocketOptionLevel.Socket, Net.Sockets.SocketOptionName.ReceiveBuffer, 409600)
            Catch ex As Exception
            End Try
            ' Start receiving datagrams.
            udpreceiver = New RTPUDPReceiver(udpsocket)
            ' Every datagram from this point enters PassPacket on the receiver's thread.
            AddHandler udpreceiver.Packet, AddressOf PassPacket
        End If
    End Sub

    ''' <summary>
    ''' Detaches and closes the socket, then disposes the timer under timerhandle. PassPacket checks
    ''' for the Nothing value so it cannot rearm a disposed timer.
    ''' </summary>
    Public Overridable Sub Close()
        If udpreceiver IsNot Nothing Then
            RemoveHandler udpreceiver.Packet, AddressOf PassPacket
        End If
        If udpsocket IsNot Nothing Then udpsocket.Close()
        timerhandle.WaitOne()
        publishtimer.Change(-1, -1)
        publishtimer.Dispose()
        publishtimer = Nothing
        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Entry point for every datagram. Over UDP it buffers packets for delayed, ordered publishing,
    ''' and otherwise processes each accepted packet immediately.
    ''' </summary>
    Public Sub PassPacket(ByVal data As Byte(), ByVal datasize As Integer)
        Dim packet As RTPPacket
        Dim isahead As Boolean
        Dim isinsamecycle As Boolean

        ' Flushes packets whose delay has already expired, so publishing keeps up even when the
        ' timer keeps getting pushed back.
        If rtptransport = RTPTransport.RTPOVERUDP Then
            ' publish already waiting packets
            publishpackets()
        End If

        If rtpoutofrange = True Then
            Exit Sub
        End If

        ' Create a rtp packet from the data.
        packet = creatertppacket(data, datasize)
        If packet Is Nothing Then
            Exit Sub
        End If

        ' Assign local timestamp to packet.
        packet.timestamp = globaltimer.GetRelativeTimeStamp()

        rtpstathandle.WaitOne()
        If rtpsequencehigh = -1 Then
            rtpsequencehigh = packet.sequence
        End If

        ' Add to stats and reorganize received packets.
        statrtppacketsreceived += 1
        If Not statrtpjitterinitialized Then
            statrtpjitterinitialized = True
            statrtplastrtptimestamp = packet.rtptimestamp
            ' Converts local ticks to RTP clock units as ticks * frequency / 10,000,000. For
            ' example, 10,000,000 ticks (1 s) at 90000 Hz gives 90000.
            statrtplastreceivetime = CLng(packet.timestamp * (rtptimestampfrequency / 10000000))
        End If
        Dim currentreceivetime As Long = CLng(packet.timestamp * (rtptimestampfrequency / 10000000))
        ' RFC 3550 transit difference D = (Rj - Ri) - (Sj - Si). For example, an arrival gap of
        ' 3600 units against an RTP gap of 3000 gives 600.
        Dim deltajitter As Long = (currentreceivetime - statrtplastreceivetime) - (CLng(packet.rtptimestamp) - CLng(statrtplastrtptimestamp))
        If deltajitter < 0 Then
            deltajitter = -deltajitter
        End If
        ' Moves jitter 1/16 of the way toward |D|. Starting from 0 with D = 600, 600 / 16 = 37.5,
        ' which CLng rounds to 38.
        statrtpjitter = statrtpjitter + CLng((deltajitter - statrtpjitter) / 16)
        If statrtpjitter < 0 Then
            statrtpjitter = 0
        End If
        ' Clamped so the UInt32 conversion in GetRTPStatistics cannot overflow.
        If statrtpjitter > 4294967295 Then
            statrtpjitter = 4294967295
        End If
        statrtplastrtptimestamp = packet.rtptimestamp
        statrtplastreceivetime = currentreceivetime

        ' Check if sequence is valid by checking if packet has not already arrived and
        ' is in an acceptable range of slots. If valid isahead is set to true if arrived
        ' packet is ahead of current receiving packet. If valid isinsamecycle is set to
        ' true if arrived packet belongs to same sequence cycle as current receiving
        ' packet.
        If Not issequencevalid(packet.sequence, isahead, isinsamecycle) Then
            rtpstathandle.Set()
            Exit Sub
        End If

        ' Extend sequence to 32 bit value that allows for detecting out of
        ' order arrival.
        If isinsamecycle Then
            packet.sequenceex = rtpsequencecycle * 65536 + CType(packet.sequence, Long)
        ElseIf isahead Then
            packet.sequenceex = (rtpsequencecycle + 1) * 65536 + CType(packet.sequence, Long)
        Else
            ' Example: cycle 2, high 5, late packet 65530. It is behind and in the previous cycle,
            ' so the key is 65536 + 65530 = 131066, which sorts before 131077.
            packet.sequenceex = (rtpsequencecycle - 1) * 65536 + CType(packet.sequence, Long)
        End If
        If statrtpinitialsequenceex = -1 Then
            statrtpinitialsequenceex = packet.sequenceex
        ElseIf packet.sequenceex < statrtpinitialsequenceex Then
            statrtpinitialsequenceex = packet.sequenceex
        End If
        If isahead Then
            rtpsequencehigh = packet.sequence
            If Not isinsamecycle Then
                rtpsequencecycle += 1
                ' Wrapped explicitly because VB's default overflow checking would throw on
                ' UInt16.MaxValue + 1.
                If rtpsequencecycle2 = UInt16.MaxValue Then
                    rtpsequencecycle2 = 0
                Else
                    rtpsequencecycle2 += 1US
                End If
            End If
        End If
        rtpstathandle.Set()

        ' Already processed packets will not be published again.
        packetstorehandle.WaitOne()
        ' Packets at or below the published mark are dropped, which covers late arrivals and
        ' duplicates on every transport.
        If packet.sequenceex <= rtpsequenceexpublished Then
            packetstorehandle.Set()
            Exit Sub
        End If

        If rtptransport = RTPTransport.RTPOVERUDP Then
            ' Add packet to publish list if not there.
            If packetstorelist.ContainsKey(packet.sequenceex) Then
                packetstorehandle.Set()
                Exit Sub
            End If
            ' RFC 3550 recommends that internal packet reordering buffer
            ' hold a minimum of 3 packets. When buffer space runs out it
            ' removes the first packet and starts adding new packets.
            If packetstorelist.Count = RTPMAXPACKETS Then
                packetstorelist.RemoveAt(0)
            End If
            packetstorelist.Add(packet.sequenceex, packet)
        End If

        ' ONVIF S
        If packet.onvifntptimestamp > 0 Then
            If onvifrtptimelist.Count > 3 Then
                onvifrtptimelist.RemoveAt(0)
                onvifntptimelist.RemoveAt(0)
            End If
            onvifrtptimelist.Add(packet.rtptimestamp)
            onvifntptimelist.Add(packet.onvifntptimestamp)
        End If

        ' Let be the processing synchronized.
        packetstorehandle.Set()

        If rtptransport = RTPTransport.RTPOVERUDP Then
            ' Prepare the publishing timer not necessary if indexing.
            timerhandle.WaitOne()
            If publishtimer Is Nothing Then
                timerhandle.Set()
                Exit Sub
            End If
            ' Every accepted packet pushes the single-shot timer back to six times the threshold,
            ' so it fires only once arrivals pause.
            publishtimer.Change(rtptimethresholdms * 6, -1)
            timerhandle.Set()
        Else
            ' For non-UDP transports, packets are published in arrival order and the mark advances
            ' to each one.
            rtpsequenceexpublished = packet.sequenceex
            processrtppacket(packet)
        End If
    End Sub

    ''' <summary>
    ''' Over UDP this is called from publishpackets while packetstorehandle is held, so PassPacket
    ''' blocks until it returns.
    ''' </summary>
    Protected MustOverride Sub processrtppacket(ByVal packet As RTPPacket)

    ''' <summary>
    ''' Returns a snapshot taken under rtpstathandle, consistent with the sequence state PassPacket
    ''' maintains.
    ''' </summary>
    Public Function GetRTPStatistics() As RTPStats
        Dim stats As RTPStats = New RTPStats()
        rtpstathandle.WaitOne()

        ' ONVIF Test Tool uses sequencehigh and sequencecycle. In case of
        ' out of order arrival the values make little sense.
        If rtpsequencehigh = -1 Then
            stats.isinitialized = False
        Else
            stats.isinitialized = True
            stats.packetsreceived = statrtppacketsreceived
            ' Example: initial key 65636 (cycle 1, sequence 100) and now cycle 1, high 200 gives
            ' 65536 + 200 - 65636 + 1 = 101.
            stats.packetsexpected = rtpsequencecycle * 65536 + rtpsequencehigh - statrtpinitialsequenceex + 1
            ' When no packet came from the pre-wrap cycle 0, one cycle is subtracted so the count
            ' starts at the raw sequence. For example, cycle 1 with high 200 reports 200 instead
            ' of 65736.
            If statrtpinitialsequenceex > 65535 Then
                stats.highestsequenceex = (rtpsequencecycle - 1) * 65536 + rtpsequencehigh
            Else
                stats.highestsequenceex = rtpsequencecycle * 65536 + rtpsequencehigh
            End If
            stats.jitter = CType(statrtpjitter, UInt32)
            stats.sequencehigh = rtpsequencehigh
            stats.sequencecycle = rtpsequencecycle2
        End If

        rtpstathandle.Set()
        Return stats
    End Function

    Protected Sub firemediasample(ByVal sample As MediaSample)
        RaiseEvent SampleReceived(sample, rtspstate)
    End Sub

    Protected Sub firetextdocument(ByVal text As String)
        RaiseEvent TextReceived(text, rtspstate)
    End Sub

    ''' <summary>
    ''' Maps an RTP timestamp to absolute and relative local ticks by adding the scaled distance
    ''' from a reference RTP value to the reference clock readings. The references are re-taken in
    ''' live mode and anchored at rtpinitialclocktimestamp in VOD mode.
    ''' </summary>
    Protected Sub getrealtimestamps(ByVal rtptimestamp As UInt32, ByRef absolutetimestamp As Long, ByRef relativetimestamp As Long)
        ' Calculate the local time from the packets rtp timestamp.
        Dim localtimestamp As Long
        Dim timestampoffset As Long
        Dim currenttime As Long
        If rtpinitialclocktimestamp = 0 Then
            ' Use the live stream way to calculate the timestamps.
            If rtptimereference = -1 OrElse rtptimestamp < rtptimereference Then
                rtpabsolutetimereference = globaltimer.GetAbsoluteTimeStamp()
                rtprelativetimereference = globaltimer.GetRelativeTimeStamp()
                rtptimereference = rtptimestamp
            Else
                currenttime = globaltimer.GetRelativeTimeStamp()
                ' RTPTIMESYNCPERIOD1 is measured in relative ticks since the last anchor.
                If currenttime - rtprelativetimereference > RTPTIMESYNCPERIOD1 Then
                    ' Resync every 3 minutes.
                    rtpabsolutetimereference = globaltimer.GetAbsoluteTimeStamp()
                    rtprelativetimereference = currenttime
                    rtptimereference = rtptimestamp
                End If
            End If
            localtimestamp = rtptimestamp
            ' Offset in ticks is (rtp - reference) / frequency * 10,000,000. For example, 45000
            ' units at 90000 Hz gives 5,000,000 ticks.
            timestampoffset = CLng(((localtimestamp - rtptimereference) / rtptimestampfrequency) * 10000000)
            ' An offset beyond RTPTIMESYNCPERIOD2 forces a fresh anchor, after which the offset
            ' becomes 0.
            If timestampoffset > RTPTIMESYNCPERIOD2 Then
                rtpabsolutetimereference = globaltimer.GetAbsoluteTimeStamp()
                rtprelativetimereference = globaltimer.GetRelativeTimeStamp()
                rtptimereference = rtptimestamp
                timestampoffset = CLng(((localtimestamp - rtptimereference) / rtptimestampfrequency) * 10000000)
            End If
        Else
            ' Use the VOD way to calculate the timestamps.
            If rtptimereference = -1 Then
                rtpabsolutetimereference = rtpinitialclocktimestamp
                rtprelativetimereference = globaltimer.GetRelativeTimeStamp()
                rtptimereference = rtptimestamp
                rtpwrapreference = rtptimestamp
            ElseIf rtptimestamp < rtpwrapreference Then
                ' A 32 bit overflow has accured.
                rtpoverflow += 1
                If rtpoverflow = 2000000000 Then
                    rtpoutofrange = True
                End If
                rtpwrapreference = rtptimestamp
            End If
            ' Example: one wrap and timestamp 100 gives 4294967296 + 100 = 4294967396.
            localtimestamp = CLng(rtptimestamp) + (rtpoverflow * 4294967296L)
            timestampoffset = CLng(((localtimestamp - rtptimereference) / rtptimestampfrequency) * 10000000)
        End If
        absolutetimestamp = rtpabsolutetimereference + timestampoffset
        relativetimestamp = rtprelativetimereference + timestampoffset

        ' ONVIF Profile S
        If rtpinitialclocktimestamp > 0 Then
            ' Uses the newest NTP value recorded for exactly this RTP timestamp, and only when its
            ' seconds field exceeds 3750000000.
            Dim rtptimeindex As Integer = onvifrtptimelist.LastIndexOf(rtptimestamp)
            If rtptimeindex > -1 Then
                Dim ntptimestamp As UInt64 = onvifntptimelist.Item(rtptimeindex)
                If (ntptimestamp >> 32) > 3750000000 Then ' NTP base date is 1900-01-01; after reaches eventually overflow every 130 years
                    absolutetimestamp = convertntptimestamp(ntptimestamp)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scans for the byte pattern 00 00 01 and returns the offset just after it, or -1. For
    ''' example, data 00 00 01 65 with start 0 and size 4 returns 3. A pattern starting in the last
    ''' three bytes is never found.
    ''' </summary>
    Protected Function findstartcodeoffset(ByVal data As Byte(), ByVal startindex As Integer, ByVal size As Integer) As Integer
        Dim index As Integer = startindex
        Do
            If (size - index) < 4 Then
                Return -1
            End If
            If data(index) = 0 AndAlso data(index + 1) = 0 AndAlso data(index + 2) = 1 Then
                Return index + 3
            End If
            index += 1
        Loop
    End Function

    ''' <summary>
    ''' Classifies a 16-bit sequence against rtpsequencehigh, allowing for wraparound. A sequence
    ''' equal to high counts as ahead in the same cycle, and later duplicate checks drop it.
    ''' </summary>
    Private Function issequencevalid(ByVal sequence As Integer, ByRef isahead As Boolean, ByRef isinsamecycle As Boolean) As Boolean
        If sequence >= rtpsequencehigh Then
            If (sequence - rtpsequencehigh) <= RTPMAXSEQAHEAD Then
                isahead = True
                isinsamecycle = True
                Return True
            ElseIf (rtpsequencehigh + 65536 - sequence) <= RTPMAXSEQBEHIND Then
                isahead = False
                isinsamecycle = False
                Return True
            End If
        Else
            If (rtpsequencehigh - sequence) <= RTPMAXSEQBEHIND Then
                isahead = False
                isinsamecycle = True
                Return True
            ElseIf (sequence + 65536 - rtpsequencehigh) <= RTPMAXSEQAHEAD Then
                isahead = True
                isinsamecycle = False
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for any malformed packet or one with the wrong SSRC or payload type. Every
    ''' size check runs before the bytes it guards are read.
    ''' </summary>
    Private Function creatertppacket(ByVal data As Byte(), ByVal datasize As Integer) As RTPPacket
        ' Check if we have a min of 12 bytes.
        If datasize < RTPHEADERSIZE Then
            Return Nothing
        End If
        Dim pkt As New RTPPacket()
        pkt.rtpheaderoffset = RTPHEADERSIZE
        Dim byte1 As Byte = data(0)
        Dim byte2 As Byte = data(1)
        ' Check version field.
        pkt.rtpversion = (byte1 >> 6)
        If pkt.rtpversion <> 2 Then
            Return Nothing
        End If
        ' Get other properties.
        pkt.ispadded = (((byte1 >> 5) And &H1) = 1)
        pkt.isextended = (((byte1 >> 4) And &H1) = 1)
        pkt.csrccount = (byte1 And &HF)
        pkt.ismarked = ((byte2 >> 7) > 0)
        pkt.payload = (byte2 And 127)
        pkt.sequence = BitHelper.Convert2(data, 2)
        pkt.rtptimestamp = BitHelper.Convert4(data, 4)
        pkt.ssrc = BitHelper.Convert4(data, 8)
        ' Without a configured SSRC, the first parsed packet's SSRC locks the stream.
        If Not rtpssrcset Then
            rtpssrc = pkt.ssrc
            rtpssrcset = True
        End If
        ' Check ssrc and payload type.
        If pkt.ssrc <> rtpssrc OrElse pkt.payload <> rtppayload Then
            Return Nothing
        End If
        ' Check padding.
        If pkt.ispadded Then
            If datasize < (RTPHEADERSIZE + 1) Then
                Return Nothing
            End If
            ' In RTP the last byte gives the padding length, which must be nonzero and must fit in
            ' the datagram.
            pkt.padcount = data(datasize - 1)
            If pkt.padcount = 0 OrElse datasize < (RTPHEADERSIZE + pkt.padcount) Then
                Return Nothing
            End If
        End If
        ' Check csrc's.
        If pkt.csrccount > 0 Then
            ' Each CSRC entry takes four bytes.
            pkt.rtpheaderoffset += (pkt.csrccount * 4)
            If datasize < (pkt.rtpheaderoffset + pkt.padcount) Then
                Return Nothing
            End If
        End If
        ' Check extension header.
        If pkt.isextended Then
            If datasize < (pkt.rtpheaderoffset + pkt.padcount + 4) Then
                Return Nothing
            End If
            pkt.extensioncode = BitHelper.Convert2(data, pkt.rtpheaderoffset)
            pkt.extensionoffset = pkt.rtpheaderoffset + 4
            ' The 16-bit length counts 32-bit words, so a length of 3 means 12 bytes.
            pkt.extensionsize = BitHelper.Convert2(data, pkt.rtpheaderoffset + 2) * 4
            If datasize < (pkt.rtpheaderoffset + pkt.padcount + 4 + pkt.extensionsize) Then
                Return Nothing
            End If
            pkt.payloadoffset = pkt.rtpheaderoffset + 4 + pkt.extensionsize
            Dim extoffset As Integer
            If rtpinitialclocktimestamp > 0 Then
                Select Case pkt.extensioncode
                    Case &HABAC ' ONVIF S Abs.Cap.Time
                        ' The ONVIF block needs 12 bytes, and RTPHEADERSIZE is reused here as that
                        ' number; the 8-byte NTP value sits at its start.
                        If pkt.extensionsize < RTPHEADERSIZE Then
                            Return Nothing
                        End If
                        pkt.onvifntptimestamp = BitHelper.ConvertU8(data, pkt.extensionoffset)
                        extoffset = RTPHEADERSIZE
                End Select
            End If
            If extoffset > 0 Then
                ' Bytes left in the extension after the ONVIF block. Zero clears isextended, and
                ' otherwise a nested extension header must exactly fill the rest.
                Dim remainingsize As Integer = pkt.payloadoffset - pkt.extensionoffset - extoffset
                If remainingsize = 0 Then
                    pkt.isextended = False
                ElseIf remainingsize < 4 Then
                    Return Nothing
                Else
                    extoffset = pkt.extensionoffset + extoffset
                    pkt.extensioncode = BitHelper.Convert2(data, extoffset)
                    pkt.extensionoffset = extoffset + 4
                    pkt.extensionsize = BitHelper.Convert2(data, extoffset + 2) * 4
                    If pkt.payloadoffset - ((extoffset) + 4) <> pkt.extensionsize Then
                        Return Nothing
                    End If
                End If
            End If
        Else
            pkt.payloadoffset = pkt.rtpheaderoffset
        End If
        pkt.payloadsize = datasize - pkt.payloadoffset - pkt.padcount
        ' The packet keeps its own copy of the bytes, independent of the passed buffer.
        pkt.packetdata = New Byte(datasize - 1) {}
        Buffer.BlockCopy(data, 0, pkt.packetdata, 0, datasize)
        pkt.packetdatasize = datasize
        Return pkt
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread when the single-shot timer fires.
    ''' </summary>
    Private Sub publishtimercallback(ByVal state As Object)
        publishpackets()
    End Sub

    ''' <summary>
    ''' Publishes pending packets in key order until it meets one younger than the threshold. Newer
    ''' packets wait behind that one even if they are older, and the published ones are then removed
    ''' from the front.
    ''' </summary>
    Private Sub publishpackets()
        Dim currenttime As Long
        Dim kvp As KeyValuePair(Of Long, RTPPacket)
        Dim pkt As RTPPacket
        Dim index As Integer

        currenttime = globaltimer.GetRelativeTimeStamp()
        packetstorehandle.WaitOne()
        For Each kvp In packetstorelist
            pkt = kvp.Value
            If currenttime - pkt.timestamp < rtptimethresholdnano Then
                Exit For
            End If
            rtpsequenceexpublished = pkt.sequenceex
            processrtppacket(pkt)
            index += 1
        Next
        For pktind As Integer = 0 To index - 1
            packetstorelist.RemoveAt(0)
        Next
        packetstorehandle.Set()
    End Sub

    ''' <summary>
    ''' NTP is 32 bits of seconds since 1900 plus 32 bits of fraction. For example, a fraction of
    ''' 2147483648 adds 0.5 s, and the result is returned as FILETIME ticks.
    ''' </summary>
    Private Function convertntptimestamp(ByVal ntp As UInt64) As Long
        Dim upperseconds As UInt64 = ntp >> 32 ' seconds
        Dim fractions As UInt64 = ntp And 4294967295UL ' fractions
        Dim gigadivider As Double = 4294967296.0
        Dim totalseconds As Double = upperseconds + (fractions / gigadivider)
        Return ntpbasedate.AddSeconds(totalseconds).ToFileTimeUtc()
    End Function
End Class
