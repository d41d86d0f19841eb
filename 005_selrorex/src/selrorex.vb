' Receives RTP packets over UDP, checks their headers and extends each 16-bit sequence number with
' a wrap count. Packets are held in a buffer sorted by that extended number and passed in order to
' a subclass's processrtppacket once they have aged past a time threshold. Publishing runs at the
' start of every incoming packet and from a one-shot timer that each stored packet re-arms. Three
' AutoResetEvents serve as separate locks for statistics, the packet store and the timer. The
' sender writes a 12-byte RTP header into caller buffers and advances its sequence number and
' timestamp. cState pairs an RTSP state with a socket, a stream or a web request.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

'###################################################################################################
' cRTPReceiver
'###################################################################################################
Public MustInherit Class cRTPReceiver
 Protected Const PACKETREORDERING As Integer = 20
 Protected Const ISSYNCPOINT As Short = &H111
 Protected Const NOSYNCPOINT As Short = &H110
 ''' <summary>
 ''' Supplies timestamps in 100ns units: elapsed relative values are compared with
 ''' rtptimethreshold100ns and with the 100ns sync periods.
 ''' </summary>
 Protected timer As dalbemex.cTimer
 Private Const RTPHEADERSIZE As Integer = 12
 ''' <summary>
 ''' Window used by issequencevalid: a sequence up to 3000 ahead of the highest one seen, modulo
 ''' 65536, counts as new, and one up to 100 behind counts as late; anything else is dropped.
 ''' </summary>
 Private Const RTPMAXSEQAHEAD As Integer = 3000
 Private Const RTPMAXSEQBEHIND As Integer = 100
 ''' <summary>
 ''' Cap on buffered packets; when it is reached, the entry with the lowest extended sequence is
 ''' evicted before a new one is added.
 ''' </summary>
 Private Const RTPMAXPACKETS As Integer = 1600
 Private Const RTPTIMESYNCPERIOD1 As Long = 1800000000   ' 3min in 100ns steps
 Private Const RTPTIMESYNCPERIOD2 As Long = 2400000000   ' 4min in 100ns steps
 Public Event MediaSample As MediaSampleEventHandler
 Public Event TextDocument As TextDocumentEventHandler
 Public Event Extension As ExtensionEventHandler
 Private rtpssrc As UInteger
 Private rtpssrcset As Boolean
 Private rtppayload As Integer
 Private rtptransport As RTPTransport
 Private rtpudpport As Integer
 Private rtptimethresholdms As Integer
 ''' <summary>
 ''' The same threshold in timer units, for example 200 ms gives 2,000,000.
 ''' </summary>
 Private rtptimethreshold100ns As Integer
 Private rtpparseextension As Boolean
 ''' <summary>
 ''' Keyed by extended sequence, so enumeration order is playout order whatever the arrival order.
 ''' </summary>
 Private packetstorelist As New SortedList(Of Long, cRTPPacket)
 ''' <summary>
 ''' Starts at 1 so that a late packet from the cycle before the first one still gets a non-negative
 ''' extended sequence of (1-1)*65536+seq.
 ''' </summary>
 Private rtpsequencecycle As Long = 1
 Private rtpsequencehigh As Integer = -1
 ''' <summary>
 ''' Extended sequence last handed to processrtppacket; any packet at or below it can no longer be
 ''' delivered in order.
 ''' </summary>
 Private rtpsequenceexpublished As Long = -1
 ''' <summary>
 ''' Cycle counter for statistics only; it wraps from 65535 back to 0.
 ''' </summary>
 Private rtpsequencecycle2 As UShort
 ''' <summary>
 ''' Each handle is created signalled and used as a non-reentrant lock: WaitOne acquires and Set
 ''' releases.
 ''' </summary>
 Private packetstorehandle As New AutoResetEvent(True)
 Private rtpstathandle As New AutoResetEvent(True)
 Private timerhandle As New AutoResetEvent(True)
 Private publishtimer As Timer
 Private udpsocket As Socket
 Private udpreceiver As cUDPReceiver
 Private statrtppacketsreceived As Long
 Private statrtpinitialsequenceex As Long = -1
 Private statrtpjitter As Long
 Private statrtpjitterinitialized As Boolean
 Private statrtplastrtptimestamp As UInteger
 Private statrtplastreceivetime As Long
 Private rtspstate As cRTSPState
 Private rtpsynctime As Boolean
 Private rtptimestampfrequency As Integer
 Private rtpinitialclocktimestamp As Long
 Private rtpabsolutetimereference As Long
 Private rtprelativetimereference As Long
 ''' <summary>
 ''' -1 means no RTP time reference has been taken yet.
 ''' </summary>
 Private rtptimereference As Long = -1
 ''' <summary>
 ''' Number of 32-bit RTP timestamp wraps seen in the initial-clock mode of getrealtimestamps.
 ''' </summary>
 Private rtpoverflow As Long
 Private rtplasttimestamp As Long
 Private rtpoutofrange As Boolean

 ''' <summary>
 ''' An empty ssrc leaves the SSRC unset, so creatertppacket latches the SSRC of the first packet;
 ''' otherwise the first eight hex characters give the four bytes. The publish timer is created
 ''' disarmed.
 ''' </summary>
 Public Sub New(ByVal timer As dalbemex.cTimer, state As cRTSPState, ByVal ssrc As String, ByVal payload As Integer, ByVal transport As RTPTransport, ByVal udpport As Integer, ByVal timethreshold As Integer, _
  ByVal timestampfrequency As Integer, parseextension As Boolean, ByVal synctimewithrtp As Boolean, ByVal initialclocktimestamp As Long)
  Dim ssrcbytes(3) As Byte
  Me.timer = timer
  Me.rtspstate = state
  Me.rtppayload = payload
  Me.rtptransport = transport
  Me.rtpudpport = udpport
  Me.rtptimethresholdms = timethreshold
  Me.rtptimethreshold100ns = timethreshold * 10000
  Me.rtptimestampfrequency = timestampfrequency
  Me.rtpparseextension = parseextension
  Me.rtpsynctime = synctimewithrtp
  Me.rtpinitialclocktimestamp = initialclocktimestamp
  If Not ssrc = "" Then
   For N = 0 To 3
    ssrcbytes(N) = belnotec.cCommon.FromHex(ssrc.Substring(N * 2, 2), 0)
   Next N
   Me.rtpssrc = belnotec.cBit.Convert4(ssrcbytes, 0)
   Me.rtpssrcset = True
  End If

  publishtimer = New Timer(AddressOf publishtimercallback, Nothing, Timeout.Infinite, Timeout.Infinite)
 End Sub

 Public Overridable Sub Start()
  ' Only the UDP transport flag opens a socket. A failure to bind or to set the receive buffer is
  ' caught, and setup still goes on.
  If (rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
   udpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
   Try
    udpsocket.Bind(New IPEndPoint(IPAddress.Any, Me.rtpudpport))
   Catch ex As Exception
   End Try
   Try
    udpsocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, 409600)
   Catch ex As Exception
   End Try
   udpreceiver = New cUDPReceiver(udpsocket)
   ' Each datagram from the receiver goes through PassPacket.
   AddHandler udpreceiver.Packet, AddressOf PassPacket
  End If
 End Sub

 Public Overridable Sub Close()
  If Not (udpreceiver Is Nothing) Then RemoveHandler udpreceiver.Packet, AddressOf PassPacket
  If Not (udpsocket Is Nothing) Then udpsocket.Close()
  ' The timer is disposed and set to Nothing under timerhandle, so a concurrent PassPacket sees
  ' Nothing and does not re-arm it.
  timerhandle.WaitOne()
  publishtimer.Change(Timeout.Infinite, Timeout.Infinite)
  publishtimer.Dispose()
  publishtimer = Nothing
  timerhandle.Set()
 End Sub

 ''' <summary>
 ''' Runs on each datagram. It flushes due packets, parses, updates the jitter estimate, classifies
 ''' the sequence, assigns the extended sequence, then stores the packet and re-arms the publish
 ''' timer. The stat and store locks are released before the next one is taken.
 ''' </summary>
 Public Sub PassPacket(ByVal data As Byte(), ByVal datasize As Integer)
  Dim outofsequence, incycle As Boolean
  Dim packet As cRTPPacket
  Dim deltartptimestamp, deltareceivetime As Long

  publishpackets()
  ' Set by getrealtimestamps once the wrap count reaches its limit; after that every packet is
  ' ignored.
  If rtpoutofrange Then Exit Sub

  packet = creatertppacket(data, datasize)
  If packet Is Nothing Then Exit Sub
  ' Receive time in timer units. It drives both jitter and the age test in publishpackets.
  packet.timestamp = timer.GetRelativeTimeStamp

  rtpstathandle.WaitOne()
  ' The first packet seeds the highest sequence so issequencevalid has a reference point.
  If rtpsequencehigh = -1 Then rtpsequencehigh = packet.sequence
  statrtppacketsreceived += 1


  If Not statrtpjitterinitialized Then
   statrtpjitterinitialized = True
   statrtplastrtptimestamp = packet.rtptimestamp
   ' Receive time is converted to RTP clock units: at 90000 Hz each 100ns tick is worth 0.009
   ' units, so 40 ms becomes 3600.
   statrtplastreceivetime = packet.timestamp * (rtptimestampfrequency / 10000000)
  End If
  If True Then
   deltareceivetime = packet.timestamp * (rtptimestampfrequency / 10000000)
   ' Difference between arrival spacing and RTP timestamp spacing. Packets 3600 units apart on
   ' both clocks give 0, so the jitter then decays by one sixteenth.
   deltartptimestamp = deltareceivetime - statrtplastreceivetime - (CLng(packet.rtptimestamp) - CLng(statrtplastrtptimestamp))
   If deltartptimestamp < 0 Then deltartptimestamp = -deltartptimestamp
   statrtpjitter += CLng((deltartptimestamp - statrtpjitter) / 16)
   If statrtpjitter < 0 Then statrtpjitter = 0
   ' Clamped to the unsigned 32-bit range.
   If statrtpjitter > 4294967295 Then statrtpjitter = 4294967295
   statrtplastrtptimestamp = packet.rtptimestamp
   statrtplastreceivetime = deltareceivetime
  End If

  ' Packets outside the window have already been counted as received, but they are neither stored
  ' nor published.
  If Not issequencevalid(packet.sequence, outofsequence, incycle) Then
   rtpstathandle.Set()
   Exit Sub
  End If

  ' Example: cycle 1, highest 65530, sequence 5 arrives. It is ahead in a new cycle, so it gets
  ' 2*65536+5 = 131077 and the cycle becomes 2. A later 65533 is then behind in the old cycle and
  ' gets 1*65536+65533 = 131069, which sorts before it.
  If incycle Then
   packet.sequenceex = rtpsequencecycle * 65536 + packet.sequence
  ElseIf outofsequence Then
   packet.sequenceex = (rtpsequencecycle + 1) * 65536 + packet.sequence
  Else
   packet.sequenceex = (rtpsequencecycle - 1) * 65536 + packet.sequence
  End If



  ' Smallest extended sequence seen; it is the base of packetsexpected.
  If statrtpinitialsequenceex = -1 Then
   statrtpinitialsequenceex = packet.sequenceex
  ElseIf packet.sequenceex < statrtpinitialsequenceex Then
   statrtpinitialsequenceex = packet.sequenceex
  End If

  ' Only forward packets move the highest sequence, and only a forward jump across a wrap advances
  ' the cycle counters.
  If outofsequence Then
   rtpsequencehigh = packet.sequence
   If Not incycle Then
    rtpsequencecycle += 1
    If rtpsequencecycle2 = 65535 Then
     rtpsequencecycle2 = 0
    Else
     rtpsequencecycle2 += 1
    End If
   End If
  End If
  rtpstathandle.Set()

  packetstorehandle.WaitOne()
  If packet.sequenceex <= rtpsequenceexpublished Then
   packetstorehandle.Set()
   Exit Sub ' Too late
  End If

  If packetstorelist.ContainsKey(packet.sequenceex) Then
   packetstorehandle.Set()
   Exit Sub ' Duplicate 
  End If

  ' Eviction removes the lowest key, which can be a packet not yet published.
  If packetstorelist.Count = RTPMAXPACKETS Then packetstorelist.RemoveAt(0)
  packetstorelist.Add(packet.sequenceex, packet)
  packetstorehandle.Set()


  timerhandle.WaitOne()
  If publishtimer Is Nothing Then
   timerhandle.Set()
   Exit Sub ' Timer closed
  End If
  ' One-shot at six times the threshold, for example 1200 ms for 200 ms, so buffered packets still
  ' get published if traffic stops. Every new packet pushes the deadline back.
  publishtimer.Change(Me.rtptimethresholdms * 6, Timeout.Infinite)
  timerhandle.Set()
 End Sub

 Public Function GetRTPStatistics() As mCommon.cRTPStats
  GetRTPStatistics = New mCommon.cRTPStats
  rtpstathandle.WaitOne()
  If rtpsequencehigh = -1 Then
   GetRTPStatistics.isinitialized = False
  Else
   GetRTPStatistics.isinitialized = True
   GetRTPStatistics.packetsreceived = statrtppacketsreceived
   ' Span from the first extended sequence to the highest, inclusive. An initial 65636 with cycle
   ' 1 and highest 600 gives 65536+600-65636+1 = 501.
   GetRTPStatistics.packetsexpected = rtpsequencecycle * 65536 + rtpsequencehigh - statrtpinitialsequenceex + 1
   ' When no packet from before the first cycle was seen, the reported highest value counts cycles
   ' from zero.
   If statrtpinitialsequenceex > 65535 Then
    GetRTPStatistics.highestsequenceex = (rtpsequencecycle - 1) * 65536 + rtpsequencehigh
   Else
    GetRTPStatistics.highestsequenceex = rtpsequencecycle * 65536 + rtpsequencehigh
   End If
   GetRTPStatistics.jitter = statrtpjitter
   GetRTPStatistics.sequencehigh = rtpsequencehigh
   GetRTPStatistics.sequencecycle = rtpsequencecycle2
  End If
  rtpstathandle.Set()
 End Function
 ''' <summary>
 ''' Called in extended-sequence order while the store lock is held, so an override that calls back
 ''' into PassPacket would block on that lock.
 ''' </summary>
 Protected MustOverride Sub processrtppacket(packet As cRTPPacket)
 Protected Sub firemediasample(sample As belnotec.cSample)
  RaiseEvent MediaSample(sample, rtspstate)
 End Sub

 Protected Sub firetextdocument(text As String)
  RaiseEvent TextDocument(text, rtspstate)
 End Sub

 ''' <summary>
 ''' Offsets index packetdata. timestamp is the local receive time, and sequenceex is the
 ''' wrap-extended sequence.
 ''' </summary>
 Protected Class cRTPPacket
  Public rtpversion As Integer
  Public ispadded As Boolean
  Public padcount As Integer
  Public isextended As Boolean
  Public csrccount As Integer
  Public ismarked As Boolean
  Public payload As Integer
  Public sequence As Integer
  Public rtptimestamp As UInteger
  Public ssrc As UInteger
  Public rtpheaderoffset As Integer
  Public payloadoffset As Integer
  Public payloadsize As Integer
  Public extensionspec As Integer
  Public extensionstart As Integer
  Public extensionsize As Integer
  Public packetdata As Byte()
  Public packetdatasize As Integer
  Public timestamp As Long
  Public sequenceex As Long
  Public userdata1 As Integer
  Public userdata2 As Integer
 End Class

 ''' <summary>
 ''' Maps an RTP timestamp onto the timer's absolute and relative clocks by adding the elapsed RTP
 ''' time since a reference point to that reference's clock values. Without sync both outputs are
 ''' simply the current time.
 ''' </summary>
 Protected Sub getrealtimestamps(ByVal rtptimestamp As Long, ByRef absolutetimestamp As Long, ByRef relativetimestamp As Long)
  Dim absoluteoffset, relativeoffset, rtpadjustedtimestamp As Long
  absoluteoffset = timer.GetAbsoluteTimeStamp
  relativeoffset = timer.GetRelativeTimeStamp
  If Not rtpsynctime Then
   absolutetimestamp = absoluteoffset
   relativetimestamp = relativeoffset
   Exit Sub
  End If

  If rtpinitialclocktimestamp = 0 Then

   ' Without an initial clock the reference is retaken on the first call, whenever the timestamp
   ' goes backward, and after three minutes of relative time.
   If rtptimereference = -1 Or rtptimestamp < rtptimereference Then
    rtpabsolutetimereference = timer.GetAbsoluteTimeStamp
    rtprelativetimereference = timer.GetRelativeTimeStamp
    rtptimereference = rtptimestamp
   ElseIf (relativeoffset - rtprelativetimereference) > RTPTIMESYNCPERIOD1 Then ' Every 3 minutes
    rtpabsolutetimereference = timer.GetAbsoluteTimeStamp
    rtprelativetimereference = timer.GetRelativeTimeStamp
    rtptimereference = rtptimestamp
   End If

   rtpadjustedtimestamp = rtptimestamp
   ' RTP units are converted to 100ns: at 90000 Hz a difference of 90000 gives 10,000,000, which
   ' is one second.
   absoluteoffset = (rtpadjustedtimestamp - rtptimereference) / rtptimestampfrequency * 10000000
   ' An offset beyond four minutes also forces a new reference, which keeps offsets small.
   If absoluteoffset > RTPTIMESYNCPERIOD2 Then
    rtpabsolutetimereference = timer.GetAbsoluteTimeStamp
    rtprelativetimereference = timer.GetRelativeTimeStamp
    rtptimereference = rtptimestamp
    absoluteoffset = (rtpadjustedtimestamp - rtptimereference) / rtptimestampfrequency * 10000000
   End If

  Else
   ' With an initial clock the absolute reference is anchored once to that value, and wraps are
   ' tracked instead of rebasing.
   If rtptimereference = -1 Then
    rtpabsolutetimereference = rtpinitialclocktimestamp
    rtprelativetimereference = timer.GetRelativeTimeStamp
    rtptimereference = rtptimestamp
    rtplasttimestamp = rtptimestamp
   ElseIf rtptimestamp < rtplasttimestamp - 2147483648 Then ' Overflow
    rtplasttimestamp = rtptimestamp
    rtpoverflow += 1
    If rtpoverflow = 1000000000 * 2 Then
     rtpoutofrange = True
    End If
   ElseIf rtptimestamp > rtplasttimestamp And rtptimestamp - rtplasttimestamp < 2147483648 Then
    rtplasttimestamp = rtptimestamp
   End If
   rtpadjustedtimestamp = rtptimestamp + rtpoverflow * 4294967296

   absoluteoffset = (rtpadjustedtimestamp - rtptimereference) / rtptimestampfrequency * 10000000
  End If


  absolutetimestamp = rtpabsolutetimereference + absoluteoffset
  relativetimestamp = rtprelativetimereference + absoluteoffset
 End Sub

 ''' <summary>
 ''' Returns the index just past the first 00 00 01 at or after startindex, or -1. size is an end
 ''' index, and at least one byte must follow the start code. For example, 00 00 01 65 with size 4
 ''' returns 3.
 ''' </summary>
 Protected Function findstartcodeoffset(ByVal data() As Byte, ByVal startindex As Integer, ByVal size As Integer) As Integer
  Dim offset As Integer = startindex
  Do
   If size - offset < 4 Then Return -1
   If data(offset) = 0 AndAlso data(offset + 1) = 0 AndAlso data(offset + 2) = 1 Then
    Return offset + 3
   End If
   offset += 1
  Loop
 End Function

 ''' <summary>
 ''' Classifies a sequence against the highest one seen. isahead means it moves the stream forward,
 ''' and isinsamecycle means no wrap lies between them. A sequence equal to the highest counts as
 ''' ahead, and the store's duplicate check later drops it.
 ''' </summary>
 Private Function issequencevalid(ByVal sequence As Integer, ByRef isahead As Boolean, ByRef isinsamecycle As Boolean) As Boolean
  Dim delta As Integer
  If sequence >= rtpsequencehigh Then
   delta = sequence - rtpsequencehigh
   If delta <= RTPMAXSEQAHEAD Then
    isahead = True
    isinsamecycle = True
    Return True
   End If
   delta = rtpsequencehigh + 65535 + 1 - sequence
   If delta <= RTPMAXSEQBEHIND Then
    isahead = False
    isinsamecycle = False
    Return True
   End If
  Else
   delta = rtpsequencehigh - sequence
   If delta <= RTPMAXSEQBEHIND Then
    isahead = False
    isinsamecycle = True
    Return True
   End If
   delta = sequence + 65535 + 1 - rtpsequencehigh
   If delta <= RTPMAXSEQAHEAD Then
    isahead = True
    isinsamecycle = False
    Return True
   End If
  End If
  Return False
 End Function

 ''' <summary>
 ''' Returns Nothing for packets shorter than 12 bytes, a version other than 2, another SSRC or
 ''' payload type, bad padding, or truncated CSRC or extension data.
 ''' </summary>
 Private Function creatertppacket(ByVal data() As Byte, ByVal datasize As Integer) As cRTPPacket
  Dim rtppacket As New cRTPPacket
  Dim byte1, byte2 As Byte

  If datasize < RTPHEADERSIZE Then Return Nothing
  rtppacket.rtpheaderoffset = RTPHEADERSIZE

  byte1 = data(0)
  byte2 = data(1)

  rtppacket.rtpversion = byte1 >> 6
  If rtppacket.rtpversion <> 2 Then Return Nothing

  rtppacket.ispadded = ((byte1 >> 5) And 1) = 1
  rtppacket.isextended = ((byte1 >> 4) And 1) = 1
  rtppacket.csrccount = byte1 And 15

  rtppacket.ismarked = (byte2 >> 7) > 0

  rtppacket.payload = byte2 And 127
  rtppacket.sequence = belnotec.cBit.Convert2(data, 2)
  rtppacket.rtptimestamp = belnotec.cBit.Convert4(data, 4)
  rtppacket.ssrc = belnotec.cBit.Convert4(data, 8)
  ' The SSRC is latched before the payload type check, so the first version-2 packet fixes it even
  ' if its payload type is then rejected.
  If Not rtpssrcset Then
   rtpssrc = rtppacket.ssrc
   rtpssrcset = True
  End If
  If rtppacket.ssrc <> rtpssrc Then Return Nothing


  If rtppacket.payload <> rtppayload Then Return Nothing

  If rtppacket.ispadded Then
   ' Padding needs at least its trailing count byte after the header.
   If datasize < 13 Then Return Nothing
   rtppacket.padcount = data(datasize - 1)
   If rtppacket.padcount = 0 Then Return Nothing
   If datasize < RTPHEADERSIZE + rtppacket.padcount Then Return Nothing
  End If

  If rtppacket.csrccount > 0 Then
   rtppacket.rtpheaderoffset += rtppacket.csrccount * 4   ' Each CSRC is uint (4 bytes)
   If datasize < (rtppacket.rtpheaderoffset + rtppacket.padcount) Then Return Nothing
  End If

  If rtppacket.isextended Then
   If datasize < (rtppacket.rtpheaderoffset + rtppacket.padcount + (4 * 1)) Then Return Nothing
   rtppacket.extensionspec = belnotec.cBit.Convert2(data, rtppacket.rtpheaderoffset)
   rtppacket.extensionstart = rtppacket.rtpheaderoffset + 4 ' Specification takes two octets and length takes two octets by definition
   ' The length field counts 32-bit words. A length of 2 means 8 bytes, so the payload starts 12
   ' bytes after the fixed header and CSRCs.
   rtppacket.extensionsize = belnotec.cBit.Convert2(data, rtppacket.rtpheaderoffset + 2) * 4
   If datasize < (rtppacket.rtpheaderoffset + rtppacket.padcount + 4 + rtppacket.extensionsize) Then Return Nothing
   rtppacket.payloadoffset = rtppacket.rtpheaderoffset + 4 + rtppacket.extensionsize
  Else
   rtppacket.payloadoffset = rtppacket.rtpheaderoffset
  End If

  rtppacket.payloadsize = datasize - rtppacket.payloadoffset - rtppacket.padcount
  ' Raised during parsing with a copy of the extension body, before any sequence check, so packets
  ' dropped later still raise it.
  If rtpparseextension And rtppacket.isextended Then
   Dim edata(rtppacket.extensionsize - 1) As Byte
   Buffer.BlockCopy(data, rtppacket.rtpheaderoffset + 4, edata, 0, rtppacket.extensionsize)
   RaiseEvent Extension(edata, rtppacket.extensionsize)
  End If

  ' The stored packet gets its own copy rather than sharing the caller's array.
  ReDim rtppacket.packetdata(datasize - 1)
  Buffer.BlockCopy(data, 0, rtppacket.packetdata, 0, datasize)
  rtppacket.packetdatasize = datasize

  Return rtppacket
 End Function

 Private Sub publishtimercallback(ByVal state As Object)
  publishpackets()
 End Sub
 ''' <summary>
 ''' Walks the store in sequence order and publishes each packet older than the threshold. It stops
 ''' at the first younger one, so a late low-numbered arrival holds back every higher packet behind
 ''' it. Entries are removed from the front after the loop, because the list cannot change while it
 ''' is enumerated.
 ''' </summary>
 Private Sub publishpackets()
  Dim cycletimestamp As Long
  Dim rtppacket As cRTPPacket
  Dim removecount As Integer
  cycletimestamp = timer.GetRelativeTimeStamp
  packetstorehandle.WaitOne()
  Dim pair As KeyValuePair(Of Long, cRTPPacket)
  For Each pair In packetstorelist
   rtppacket = pair.Value
   If cycletimestamp - rtppacket.timestamp < rtptimethreshold100ns Then Exit For
   rtpsequenceexpublished = rtppacket.sequenceex
   processrtppacket(rtppacket)
   removecount += 1
  Next
  For N = 0 To removecount - 1
   packetstorelist.RemoveAt(0)
  Next
  packetstorehandle.Set()
 End Sub
 Public Delegate Sub MediaSampleEventHandler(ByVal sample As belnotec.cSample, state As cRTSPState)
 Public Delegate Sub TextDocumentEventHandler(ByVal text As String, state As cRTSPState)
 Public Delegate Sub ExtensionEventHandler(ByVal data As Byte(), size As Integer)
End Class

'###################################################################################################
' cRTPSender
'###################################################################################################
Public Class cRTPSender
 Protected timer As dalbemex.cTimer
 Private Const PCMUDATARATE As Integer = 8000
 Private rtspstate As cRTSPState
 Private rtppayload As Integer
 Private rtptransport As RTPTransport
 Private rtpudpserverport As Integer
 Private rtpremoteaddress As IPAddress
 Private rtptimestampfrequency As Integer
 Private udpsocket As Socket
 Private udpsender As cUDPSender
 Private rtpssrc As UInteger
 Private rtpsequence As Integer
 Private rtptimestamp As UInteger


 ''' <summary>
 ''' The SSRC comes from eight hex characters or from random bytes. The starting sequence and
 ''' timestamp are random, and Connect only fixes the UDP destination.
 ''' </summary>
 Public Sub New(ByVal timer As dalbemex.cTimer, state As cRTSPState, ByVal ssrc As String, ByVal payload As Integer, ByVal transport As RTPTransport, ByVal udpserverport As Integer, _
 ByVal remoteaddress As IPAddress, ByVal timestampfrequency As Integer)
  Dim ssrcbytes(3) As Byte
  Me.timer = timer
  Me.rtspstate = state
  Me.rtppayload = payload
  Me.rtptransport = transport
  Me.rtpudpserverport = udpserverport
  Me.rtpremoteaddress = remoteaddress
  Me.rtptimestampfrequency = timestampfrequency
  If Not ssrc = "" Then
   For N = 0 To 3
    ssrcbytes(N) = belnotec.cCommon.FromHex(ssrc.Substring(N * 2, 2), 0)
   Next N
  Else
   Dim random As New Random
   random.NextBytes(ssrcbytes)
  End If
  rtpssrc = belnotec.cBit.Convert4(ssrcbytes, 0)
  initializertprandom()

  If (rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
   udpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
   Try
    udpsocket.Connect(New IPEndPoint(remoteaddress, udpserverport))
   Catch ex As Exception
   End Try
   udpsender = New cUDPSender(udpsocket)
  End If
 End Sub

 Public Sub Close()
  If Not (udpsocket Is Nothing) Then udpsocket.Close()
 End Sub

 ''' <summary>
 ''' Overwrites the first 12 bytes of the caller's buffer with a version 2 header with no padding,
 ''' extension or CSRCs. The header carries the current sequence and timestamp, which are advanced
 ''' afterwards. The whole array is sent, and payloadsize only sets the timestamp step.
 ''' </summary>
 Public Function SendSimplePacket(ByVal payload() As Byte, ByVal payloadsize As Integer) As Byte()
  Dim timegap As Long

  ' 2 shifted left by 6 is 128, the version bits.
  payload(0) = 2 << 6
  ' The marker bit stays clear.
  payload(1) = CByte(Me.rtppayload)
  belnotec.cBit.ConvertBack2(payload, 2, rtpsequence)
  belnotec.cBit.ConvertBack4(payload, 4, rtptimestamp)
  belnotec.cBit.ConvertBack4(payload, 8, rtpssrc)


  rtpsequence += 1
  If rtpsequence = 65536 Then rtpsequence = 0
  timegap = rtptimestamp + infertimegap(payloadsize)
  ' Wraps modulo 2^32, like the sequence wrap at 65536 above.
  If timegap > 4294967295 Then
   timegap -= 4294967296
  End If
  rtptimestamp = timegap

  If Not (udpsender Is Nothing) Then udpsender.SendPacket(payload, payload.Length)
  Return payload
 End Function

 Private Sub initializertprandom()
  Randomize()
  ' Rnd returns a value in [0,1), so the sequence starts between 0 and about 40000, well below the
  ' 65536 wrap.
  rtpsequence = 40000 * Rnd()
  rtptimestamp = 16777215 * Rnd()
 End Sub

 ''' <summary>
 ''' Treats each payload byte as one sample at 8000 per second. At 8000 Hz a 160-byte payload
 ''' advances by 160, and at 16000 Hz by 320.
 ''' </summary>
 Private Function infertimegap(ByVal payloadsize As Integer) As Integer
  Return payloadsize * rtptimestampfrequency / PCMUDATARATE
 End Function

End Class

'###################################################################################################
' cState
'###################################################################################################
Public Class cState
 ''' <summary>
 ''' Each constructor sets the RTSP state and one of the socket, stream or request; the others stay
 ''' Nothing.
 ''' </summary>
 Public rtspstate As cRTSPState
 Public socketstate As Socket
 Public streamstate As Stream
 Public requeststate As HttpWebRequest
 Public sendlock As Boolean
 Public Sub New(ByVal rtspstate As cRTSPState, ByVal socketstate As Socket)
  Me.rtspstate = rtspstate
  Me.socketstate = socketstate
 End Sub
 Public Sub New(ByVal rtspstate As cRTSPState, ByVal streamstate As Stream)
  Me.rtspstate = rtspstate
  Me.streamstate = streamstate
 End Sub
 Public Sub New(ByVal rtspstate As cRTSPState, ByVal requeststate As HttpWebRequest)
  Me.rtspstate = rtspstate
  Me.requeststate = requeststate
 End Sub
End Class
