' Handles the RTCP side of a received RTP stream: it parses incoming compound RTCP packets and
' periodically sends back a compound Receiver Report plus SDES/CNAME packet. With RTP over UDP it
' owns one socket, and incoming datagrams arrive through the receiver's Packet event in
' PassCompoundPacket. Otherwise outgoing reports are handed to ReportPacket handlers. Parsing
' records the last Sender Report's compact NTP time and arrival time, and report building turns
' these and the RTP receiver's statistics into the report block fields. rtcphandle keeps parsing
' and report building from interleaving. A one-shot timer reschedules itself after each report
' until Close clears it under timerhandle.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports belnotec
Imports dalbemex
Imports solrenor

Public Class cRTCP
    ''' <summary>
    ''' Values match the SDES item type codes of RFC 3550; only CNAME is read or written here.
    ''' </summary>
    Private Enum SDESEnum
        CNAME = 1
        UNAME = 2
        EMAIL = 3
        PHONE = 4
        LOC = 5
        TOOL = 6
        NOTE = 7
        PRIV = 8
    End Enum

    ''' <summary>
    ''' RTCP packet type codes from RFC 3550; only these three are recognised, and any other type
    ''' ends parsing of a compound packet.
    ''' </summary>
    Private Enum RTCPPacketType As Integer
        SENDERREPORT = 200
        RECEIVERREPORT = 201
        SOURCEDES = 202
    End Enum

    Private Class cSDESItem
        Public [type] As SDESEnum
        Public length As Integer
        Public text As String
    End Class

    ''' <summary>
    ''' One parsed RTCP packet; only the fields for its type are filled, and the rest keep their
    ''' defaults.
    ''' </summary>
    Private Class cRTCPPacket
        Public rtpversion As Integer
        Public ispadded As Boolean
        Public padcount As Integer
        Public count As Integer
        Public packettype As RTCPPacketType
        ''' <summary>
        ''' The header's length field, which counts 32-bit words minus one; bytelength is derived
        ''' from it.
        ''' </summary>
        Public length4 As Integer 'inkl head
        Public bytelength As Integer
        Public ssrc As UInt32
        Public srntptimestamp1 As UInt32
        Public srntptimestamp2 As UInt32
        ''' <summary>
        ''' The four bytes at offset 10 of an SR, which span the middle of the two NTP words; this
        ''' is echoed back as the report's LSR field.
        ''' </summary>
        Public srntptimestampcompact As UInt32
        Public srrtptimestamp As UInt32
        Public srpacketcount As UInt32
        Public sroctetcount As UInt32
        Public sdesitems As New List(Of cSDESItem)
        Public sdescname As cSDESItem
        ''' <summary>
        ''' Arrival time from timer.GetRelativeTimeStamp, set by PassCompoundPacket rather than by
        ''' the parser.
        ''' </summary>
        Public timestamp As Int64
    End Class

    Public Event ReportPacket(ByVal rtspstate As cRTSPState, ByVal data As Byte(), ByVal datasize As Integer)
    'all times in ms
    Private Const REPORTINTERVAL1 = 2500
    Private Const REPORTINTERVAL2 = 5000

    Private rtspstate As cRTSPState
    Private rtpssrc As UInt32 'in ssrc des empfangenen RTP-Streams
    ''' <summary>
    ''' False until the SSRC comes either from the constructor's hex string or from the first RTCP
    ''' packet parsed; no report is built while it is False.
    ''' </summary>
    Private rtpssrcset As Boolean
    Private rtspourssrc As UInt32 'unsere ssrc in rtcp reports
    'sender description: SDES/CNAME
    Private rtspcnamebytes As Byte()
    Private rtspcnamesize As Integer
    'data delivery to server(our data)
    Private rtptransport As RTPTransport
    Private rtcpudpclientport As Integer 'local
    Private rtcpudpserverport As Integer 'remote
    Private rtcpremoteaddress As IPAddress
    Private timer As cTimer
    Private rtcptimer As System.Threading.Timer
    Private rtpreceiver As cRTPReceiver
    'für empfangene RTCP-Packete
    Private udpreceiver As cUDPReceiver
    'für unsere weitergeleiteten Pakete
    Private udpsender As cUDPSender
    Private srreceived As Boolean
    Private srlastpackettimestamp As UInt32
    ''' <summary>
    ''' -1 means no Sender Report has arrived yet, and the DLSR field is then sent as 0.
    ''' </summary>
    Private srlastreceivetimestamp As Int64 = -1.0
    Private sendersdescname As String
    ''' <summary>
    ''' Starts signalled; it is held while a compound packet is parsed and while a report is built,
    ''' so SR fields and the SSRC never change halfway through a report.
    ''' </summary>
    Private rtcphandle As New AutoResetEvent(True) 'rtcpreceive and report send 
    ''' <summary>
    ''' Guards rtcptimer between Close, which sets it to Nothing, and the timer callback, which
    ''' reschedules it only if it is still set.
    ''' </summary>
    Private timerhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Receive and expect counts as of the last report built; the fraction-lost field is computed
    ''' from the change since then.
    ''' </summary>
    Private statrtplastpacketsreceived As Int64
    Private statrtplastpacketsexpected As Int64
    Private udpsocket As Socket 'nur, um den close zu erlauben
    Private reportrandom As Random


    ''' <summary>
    ''' The ssrc string, if not empty, must hold at least 8 hex digits; only the first 4 bytes are
    ''' used. The report timer starts here, so reports can begin before any RTCP arrives.
    ''' </summary>
    Public Sub New(ByVal timer As cTimer, ByVal rtspstate As cRTSPState, ByVal ssrc As String,
                   ByVal transport As RTPTransport, ByVal rtpreceiver As cRTPReceiver,
                   ByVal udpclientport As Integer, ByVal udpserverport As Integer,
                   ByVal remoteaddress As IPAddress, ByVal serverid As Int16)

        Dim temp As String
        Dim tempa As Byte()
        Dim i As Integer

        ReDim tempa(3)
        Me.rtspstate = rtspstate
        If ssrc <> "" Then
            For i = 0 To 3
                tempa(i) = cCommon.FromHex(ssrc.Substring(i * 2, 2), 0)
            Next
            Me.rtpssrc = cBit.Convert4(tempa, 0)
            Me.rtpssrcset = True
        End If
        Me.rtptransport = transport
        Me.timer = timer
        Me.rtpreceiver = rtpreceiver
        Me.rtcpudpclientport = udpclientport
        Me.rtcpudpserverport = udpserverport
        Me.rtcpremoteaddress = remoteaddress
        ' RTPTransport is tested as a bit flag; without the UDP flag no socket exists, and reports
        ' go out only through the ReportPacket event.
        If (Me.rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            Me.udpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Try
                Me.udpsocket.Bind(New IPEndPoint(IPAddress.Any, udpclientport))
                If udpserverport > 0 Then
                    'connect wird bei uns nur für die Angabe des Ziels bei udpsend verwendet
                    Me.udpsocket.Connect(New IPEndPoint(remoteaddress, udpserverport))
                End If
            Catch ex As Exception

            End Try

            Me.udpreceiver = New cUDPReceiver(Me.udpsocket)
            AddHandler Me.udpreceiver.Packet, AddressOf PassCompoundPacket
            If Me.rtcpudpserverport > 0 Then
                Me.udpsender = New cUDPSender(Me.udpsocket)
            End If
        End If
        ' Randomize seeds Rnd from the clock; both our SSRC and the seed for the report-interval
        ' generator are then drawn from Rnd.
        Randomize()
        Me.rtspourssrc = getssrc()
        Me.reportrandom = New Random(CInt(Rnd() * 1000000000))
        ' For example, serverid 7 gives "NORTEVIO@SERVER007", 18 UTF-8 bytes, which
        ' createcompoundreportpacket places in the SDES item.
        temp = "NORTEVIO@SERVER" & cConvert.ToString(serverid).PadLeft(3, "0")
        Me.rtspcnamebytes = System.Text.Encoding.UTF8.GetBytes(temp)
        Me.rtspcnamesize = Me.rtspcnamebytes.Length

        ' One-shot timer (period Infinite); each callback reschedules itself, so callbacks never
        ' overlap.
        Me.rtcptimer = New Timer(AddressOf rtcptimercallback, Nothing, Me.calculatereportinterval(True), Timeout.Infinite)
    End Sub
    Public Sub Close()
        If Me.udpreceiver IsNot Nothing Then
            RemoveHandler Me.udpreceiver.Packet, AddressOf PassCompoundPacket
        End If
        If Me.udpsocket IsNot Nothing Then
            Me.udpsocket.Close()
        End If
        ' Waiting on timerhandle makes sure a running callback has either finished rescheduling or
        ' will see rtcptimer as Nothing and stop.
        Me.timerhandle.WaitOne()
        Me.rtcptimer.Change(Timeout.Infinite, Timeout.Infinite)
        Me.rtcptimer.Dispose()
        Me.rtcptimer = Nothing
        Me.timerhandle.Set()
    End Sub
    ''' <summary>
    ''' dataoffset starts at 0, which is how creatertcppacket applies its first-packet rules.
    ''' Packets are handled in order until one is rejected, so those already handled keep their
    ''' effect.
    ''' </summary>
    Public Sub PassCompoundPacket(ByVal data() As Byte, ByVal datasize As Integer)
        Dim dataoffset As Integer
        Dim rtcppacket As cRTCPPacket
        Me.rtcphandle.WaitOne()
        Do
            rtcppacket = Me.creatertcppacket(data, dataoffset, datasize)
            If rtcppacket Is Nothing Then
                Exit Do
            End If
            rtcppacket.timestamp = Me.timer.GetRelativeTimeStamp
            If rtcppacket.packettype = RTCPPacketType.SENDERREPORT Then
                Me.srreceived = True
                Me.srlastpackettimestamp = rtcppacket.srntptimestampcompact
                Me.srlastreceivetimestamp = rtcppacket.timestamp
            End If
            If rtcppacket.packettype = RTCPPacketType.SOURCEDES Then
                If rtcppacket.sdescname IsNot Nothing Then
                    Me.sendersdescname = rtcppacket.sdescname.text
                End If
            End If
            ' Each accepted packet moves the offset by its full length, padding included; for
            ' example an SR of 28 bytes followed by an SDES of 20 ends exactly at 48 and the loop
            ' stops.
            dataoffset += rtcppacket.bytelength
            If dataoffset = datasize Then
                Exit Do
            End If
        Loop
        Me.rtcphandle.Set()

    End Sub

    ''' <summary>
    ''' Returns Nothing for anything it does not accept: short data, wrong version, a bad first
    ''' packet, a bad length or padding, a foreign SSRC, a Receiver Report or an unknown type. It
    ''' also fixes rtpssrc from the first packet if none is set yet.
    ''' </summary>
    Private Function creatertcppacket(ByVal data() As Byte, ByVal dataoffset As Integer, ByVal datasize As Integer) As cRTCPPacket
        Dim rtcppacket As cRTCPPacket
        Dim actbyte As Byte
        Dim packettypebyte As Byte
        Dim sdesitem As cSDESItem
        Dim sdesitemtype As Integer
        Dim sdesitemlength As Integer

        rtcppacket = New cRTCPPacket
        If datasize - dataoffset < 8 Then
            Return Nothing
        End If
        actbyte = data(dataoffset + 0)
        packettypebyte = data(dataoffset + 1)
        ' The top two bits of the first byte hold the version; 0x80 or 0x81 gives 2.
        rtcppacket.rtpversion = actbyte >> 6
        If rtcppacket.rtpversion <> 2 Then
            Return Nothing 'keine weitere bearbeitung
        End If
        rtcppacket.ispadded = ((actbyte >> 5) And 1) = 1
        'nur das erste darf kein padding haben
        If dataoffset = 0 And rtcppacket.ispadded Then
            Return Nothing
        End If
        rtcppacket.count = actbyte And 31
        rtcppacket.packettype = packettypebyte
        If dataoffset = 0 And rtcppacket.packettype <> RTCPPacketType.SENDERREPORT And rtcppacket.packettype <> RTCPPacketType.RECEIVERREPORT Then
            'das erste muss ein report sein
            Return Nothing
        End If
        ' Example: a length field of 6 gives (6 + 1) * 4 = 28 bytes, the size of an SR with no
        ' report blocks.
        rtcppacket.length4 = cBit.Convert2(data, dataoffset + 2)
        rtcppacket.bytelength = (rtcppacket.length4 + 1) * 4
        'genügend daten verfügbar?
        If datasize - dataoffset < rtcppacket.bytelength Then
            Return Nothing
        End If
        'padding checken
        If rtcppacket.ispadded Then
            ' With padding, the packet's last byte holds the number of padding bytes; that many
            ' bytes are kept out of the SR and SDES bounds checks.
            rtcppacket.padcount = data(dataoffset + rtcppacket.bytelength - 1)
            If rtcppacket.padcount = 0 Then
                Return Nothing
            End If
        End If
        rtcppacket.ssrc = cBit.Convert4(data, dataoffset + 4)
        ' The first packet parsed, if otherwise valid up to here, fixes which SSRC is accepted
        ' from then on.
        If Not Me.rtpssrcset Then
            Me.rtpssrc = rtcppacket.ssrc
            Me.rtpssrcset = True
        End If
        If rtcppacket.ssrc <> Me.rtpssrc Then
            'nicht unser (RTSP-) Paket 
            Return Nothing
        End If
        Select Case rtcppacket.packettype
            Case RTCPPacketType.SENDERREPORT
                ' The SR sender info needs 20 bytes after the 8-byte header, so at least 28 bytes
                ' in all, which covers the reads up to offset 27.
                If rtcppacket.bytelength - rtcppacket.padcount - 8 < 20 Then
                    Return Nothing
                End If
                rtcppacket.srntptimestamp1 = cBit.Convert4(data, dataoffset + 8)
                rtcppacket.srntptimestamp2 = cBit.Convert4(data, dataoffset + 12)
                rtcppacket.srrtptimestamp = cBit.Convert4(data, dataoffset + 16)
                rtcppacket.srpacketcount = cBit.Convert4(data, dataoffset + 20)
                rtcppacket.sroctetcount = cBit.Convert4(data, dataoffset + 24)
                rtcppacket.srntptimestampcompact = cBit.Convert4(data, dataoffset + 10) 'compact ist 32-bit

            Case RTCPPacketType.SOURCEDES
                If rtcppacket.count = 0 Then
                    'invalid
                    Return Nothing
                End If
                ' Only the items of the first chunk are read, starting after its SSRC at offset 8;
                ' any further chunks are skipped by the caller's bytelength step.
                Dim ofs As Integer = 8
                Do
                    'daten verfügbar?
                    If rtcppacket.bytelength - rtcppacket.padcount < ofs + 1 Then
                        Return Nothing
                    End If
                    sdesitemtype = data(dataoffset + ofs + 0)
                    If sdesitemtype = 0 Then
                        Exit Do
                    End If
                    If rtcppacket.bytelength - rtcppacket.padcount < ofs + 2 Then
                        Return Nothing
                    End If
                    sdesitemlength = data(dataoffset + ofs + 1)
                    ' One byte more than the item itself is required, so a next type byte or the
                    ' terminating zero must follow every item.
                    If rtcppacket.bytelength - rtcppacket.padcount < ofs + 2 + sdesitemlength + 1 Then
                        Return Nothing
                    End If
                    'valid item
                    sdesitem = New cSDESItem
                    sdesitem.type = sdesitemtype
                    sdesitem.length = sdesitemlength
                    sdesitem.text = System.Text.Encoding.UTF8.GetString(data, dataoffset + ofs + 2, sdesitemlength)
                    rtcppacket.sdesitems.Add(sdesitem)
                    ' If several CNAME items appear, the last one wins.
                    If sdesitem.type = SDESEnum.CNAME Then
                        rtcppacket.sdescname = sdesitem
                    End If
                    ofs += 2 + sdesitemlength
                Loop
            Case RTCPPacketType.RECEIVERREPORT
                'wieder unzulässig
                Return Nothing
            Case Else
                'unzulässig
                Return Nothing
        End Select
        Return rtcppacket

    End Function
    ''' <summary>
    ''' Returns Nothing when no SSRC is known, statistics are not initialised, or no new RTP packets
    ''' came since the last report; the callback then sends nothing that round.
    ''' </summary>
    Private Function createcompoundreportpacket(ByRef packetsize As Integer) As Byte()
        Dim rrlen As Integer 'report-size
        Dim rrframe As Int64
        Dim rrdelaysecs As Int64
        Dim rrdelaycomp As UInt32
        Dim lostcomp As UInt32
        Dim lostcumulative As Int64
        Dim deltareceived As Int64
        Dim deltaexpected As Int64
        Dim deltalost As Int64
        Dim highseqfield As UInt32
        Dim statrtp As cRTPStats
        Dim compoundpacketbuffer As Byte()
        Dim loc As Int32
        Dim targetloc As Int32

        Dim actbyte As Byte
        If Not Me.rtpssrcset Then
            Return Nothing
        End If
        rrlen = 32 'RR-Header und report block

        ' Adds 4 bytes SDES header, 4 bytes SSRC, 2 bytes item type and length, the text and a
        ' zero terminator. With an 18-byte CNAME: 32 + 29 = 61, and 61 Mod 4 = 1 pads it to 64
        ' bytes.
        rrlen += (10 + Me.rtspcnamesize + 1) 'min 16, muss aber 32-bit-aligned sein
        loc = rrlen Mod 4
        If loc > 0 Then
            rrlen += (4 - loc)
        End If
        packetsize = rrlen
        ReDim compoundpacketbuffer(rrlen - 1)
        'RR
        actbyte = (2 << 6) 'version
        actbyte = actbyte Or 1 'report count
        compoundpacketbuffer(0) = actbyte
        'Report Type
        compoundpacketbuffer(1) = RTCPPacketType.RECEIVERREPORT
        'length
        cBit.ConvertBack2(compoundpacketbuffer, 2, 7) '7 = 8 groups
        'Reportresults
        cBit.ConvertBack4(compoundpacketbuffer, 4, Me.rtspourssrc)

        cBit.ConvertBack4(compoundpacketbuffer, 8, Me.rtpssrc)
        statrtp = Me.rtpreceiver.GetRTPStatistics
        If statrtp.isinitialized = False Then
            Return Nothing
        End If
        ' The baselines below are updated only after this check, so a quiet interval does not
        ' reset them.
        If statrtp.packetsreceived - Me.statrtplastpacketsreceived = 0 Then
            Exit Function
        End If
        '1. kumulatives loss
        lostcumulative = statrtp.packetsexpected - statrtp.packetsreceived
        If lostcumulative > &H7FFFFF Then
            lostcumulative = &H7FFFFF
        End If
        If lostcumulative < -&H800000 Then
            lostcumulative = -&H800000
        End If
        ' Clamping to -0x800000..0x7FFFFF and masking keeps the count within the 24-bit field.
        lostcomp = lostcumulative And &HFFFFFF
        cBit.ConvertBack4(compoundpacketbuffer, 12, lostcomp)
        '2.: Frame durch (incl Duplicates) loss
        '2.1: lokal: loss und expected delta
        deltareceived = statrtp.packetsreceived - Me.statrtplastpacketsreceived
        deltaexpected = statrtp.packetsexpected - Me.statrtplastpacketsexpected
        Me.statrtplastpacketsreceived = statrtp.packetsreceived
        Me.statrtplastpacketsexpected = statrtp.packetsexpected
        deltalost = deltaexpected - deltareceived
        '2.2: frame
        If deltaexpected = 0 Or deltalost <= 0 Then
            rrframe = 0
        Else
            If deltalost > &H7FFFFFFFFFFFFFL Then
                rrframe = 255
            Else
                ' "/" divides in floating point and the result is rounded to Int64: 5 lost of 100
                ' expected gives 1280 / 100 = 12.8, which becomes 13.
                rrframe = ((deltalost << 8) / deltaexpected)
                If rrframe < 0 Then
                    rrframe = 0
                End If
                If rrframe > 255 Then
                    rrframe = 255
                End If
            End If
        End If
        ' This byte overwrites the first byte of the cumulative-loss write at offset 12, so it has
        ' to follow that write.
        compoundpacketbuffer(12) = rrframe
        '3. high seq
        If statrtp.sequencehigh < 0 Then
            highseqfield = 0
        ElseIf statrtp.sequencehigh > 65535 Then
            highseqfield = 65535
        Else
            highseqfield = statrtp.sequencehigh
        End If
        ' The upper 16 bits carry the cycle count: cycle 2 and sequence 100 give 0x00020064.
        highseqfield = highseqfield Or (CUInt(statrtp.sequencecycle) << 16)
        cBit.ConvertBack4(compoundpacketbuffer, 16, highseqfield)
        '4. jitter
        cBit.ConvertBack4(compoundpacketbuffer, 20, statrtp.jitter)
        '5. last SR packet
        cBit.ConvertBack4(compoundpacketbuffer, 24, Me.srlastpackettimestamp)
        '6.  delay since last SR
        If Me.srlastreceivetimestamp = -1.0 Then
            'no SR received: 0 delay
            rrdelaycomp = 0
        Else
            Dim nowtimestamp As Int64
            Dim srreceivedifftimestamp As Int64

            nowtimestamp = Me.timer.GetRelativeTimeStamp
            srreceivedifftimestamp = nowtimestamp - Me.srlastreceivetimestamp 'in 100-ns-timestamps
            ' Converts ticks to units of 1/65536 second: 1.5 s = 15,000,000 ticks gives 1.5 *
            ' 65536 = 98304.
            rrdelaysecs = srreceivedifftimestamp / 10000000 * 65536 '32.16 format
            'clip überläufe
            If rrdelaysecs < 0 Then
                rrdelaysecs = 0
            End If
            If rrdelaysecs > &HFFFFFFFFL Then
                rrdelaysecs = &HFFFFFFFFL
            End If
            rrdelaycomp = (rrdelaysecs)
        End If
        cBit.ConvertBack4(compoundpacketbuffer, 28, rrdelaycomp)
        'SDES: v2, p = false, count 1, pt 202
        targetloc = 32
        'header
        actbyte = (2 << 6) 'version
        actbyte = actbyte Or 1 'report count
        compoundpacketbuffer(targetloc) = actbyte
        'sdes
        compoundpacketbuffer(targetloc + 1) = RTCPPacketType.SOURCEDES
        'length
        cBit.ConvertBack2(compoundpacketbuffer, targetloc + 2, ((rrlen - 32) / 4) - 1)
        'ssrc
        cBit.ConvertBack4(compoundpacketbuffer, targetloc + 4, Me.rtspourssrc)
        compoundpacketbuffer(targetloc + 8) = SDESEnum.CNAME
        compoundpacketbuffer(targetloc + 9) = Me.rtspcnamesize
        Buffer.BlockCopy(Me.rtspcnamebytes, 0, compoundpacketbuffer, targetloc + 10, Me.rtspcnamesize)
        'füllen
        For i As Integer = targetloc + 10 + Me.rtspcnamesize To rrlen - 1
            compoundpacketbuffer(i) = 0
        Next
        Return compoundpacketbuffer
    End Function
    Private Sub rtcptimercallback(ByVal state As Object)
        Dim compoundpacketbuffer As Byte()
        Dim compoundpacketsize As Integer

        ' The report is built under rtcphandle but sent after releasing it, so incoming RTCP is
        ' not held up by the send.
        Me.rtcphandle.WaitOne()
        compoundpacketbuffer = Me.createcompoundreportpacket(compoundpacketsize)
        Me.rtcphandle.Set()
        If compoundpacketbuffer Is Nothing Then

        Else
            If (rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
                ' udpsender exists only when a positive server port was given, so sending is
                ' skipped without a remote port.
                If Me.rtcpudpserverport <> 0 Then
                    Me.udpsender.SendPacket(compoundpacketbuffer, compoundpacketsize)
                End If
            Else
                RaiseEvent ReportPacket(Me.rtspstate, compoundpacketbuffer, compoundpacketsize)
            End If
        End If
        ' Rescheduling after the send keeps the interval measured from the end of each callback.
        Me.timerhandle.WaitOne()
        If Me.rtcptimer Is Nothing Then
            Me.timerhandle.Set()
            Exit Sub
        End If
        Me.rtcptimer.Change(Me.calculatereportinterval(False), Timeout.Infinite)
        Me.timerhandle.Set()
    End Sub

    Private Function calculatereportinterval(ByVal starting As Boolean) As Integer
        Dim sendinterval As Integer
        Dim factor As Single

        If starting Then
            sendinterval = REPORTINTERVAL1
        Else
            sendinterval = REPORTINTERVAL2
        End If
        ' NextDouble is in [0,1), so the factor is in [0.5,1.5). Later reports come every 2500 to 7500
        ' ms.
        factor = CSng(Me.reportrandom.NextDouble()) + 0.5
        ' The Single result is rounded to Integer; the first report comes after 1250 to 3750 ms.
        Return sendinterval * factor

    End Function

    Private Function getssrc() As UInt32
        ' Rnd is in [0,1), so adding 1 before Int keeps the SSRC from ever being 0.
        Return Int(4294967295.0F * Rnd() + 1)
    End Function
End Class
