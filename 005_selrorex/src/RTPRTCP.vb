Imports System.Threading
Imports solrenor
Imports belnotec

''' <summary>
''' Used for RTCP reporting in UDP/RTP sessions
''' </summary>
Public Class RTPRTCP
    Dim globaltimer As dalbemex.MainTimer
    Dim rtcptimer As Timer
    Dim rtspstate As MainRTSPState

    Public Event ReportPacket(ByVal rtspstate As MainRTSPState, ByVal data() As Byte, ByVal datasize As Integer)

    Private Const REPORTINTERVAL1 As Integer = 2500
    Private Const REPORTINTERVAL2 As Integer = 5000


    'rtp stuff
    Dim rtpssrc As UInt32
    Dim rtpssrcset As Boolean
    'transport
    Dim rtptransportmode As RTPTransport
    'main receiver
    Dim mainrtpreceiver As RTPReceiver

    ' our ssrc, name and octets for us
    Dim rtspourssrc As UInt32
    Dim rtspcnamebytes() As Byte
    Dim rtspcnamesize As Integer
    ' Rnd keeps its state per thread, so the timer threads get their own seeded source.
    Dim reportrandom As Random

    'udp connection
    Dim rtcpudpclientport As Integer
    Dim rtcpudpserverport As Integer
    Dim rtcpremoteaddress As Net.IPAddress
    Dim udpreceiver As RTPUDPReceiver
    Dim udpsender As RTPUDPSender

    ' sr received stuff
    Dim srreceived As Boolean
    Dim srlastpackettimestamp As UInt32
    ''' <summary>
    ''' -1 means no SR yet; the report then sends DLSR 0 and LSR 0.
    ''' </summary>
    Dim srlastreceivetimestamp As Int64 = -1

    'rtcpsession info
    Dim sendersdescname As String

    'concurrency
    Dim rtcphandle As New AutoResetEvent(True)
    Dim timerhandle As New AutoResetEvent(True)

    'statistics
    Dim statrtplastpacketsreceived As Int64
    Dim statrtplastpacketsexpected As Int64

    ''' <summary>
    ''' Creates a new RTPRTCP sending and receiving class
    ''' </summary>
    ''' <param name="ssrc">if set, override the main rtp ssrc with this one - set to "" if not needed</param>
    Public Sub New(ByVal timer As dalbemex.MainTimer, ByVal rtspstate As MainRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal receiver As RTPReceiver, ByVal udpclientport As Integer, ByVal udpserverport As Integer, ByVal remoteaddress As Net.IPAddress, ByVal serverid As Int16)
        Me.rtspstate = rtspstate

        If ssrc = "" = False Then
            Dim byt1(3) As Byte
            ' Reads the first eight characters as four hex byte pairs; a shorter non-empty string
            ' fails in Substring.
            For i = 0 To 3
                byt1(i) = CommonShared.FromHex(ssrc.Substring(i * 2, 2), 0)
            Next
            rtpssrc = BitHelper.Convert4(byt1, 0)
            rtpssrcset = True
        End If

        'transport
        rtptransportmode = transport

        'globaltimer
        globaltimer = timer

        'mainrtpreceiver
        mainrtpreceiver = receiver

        'udp stuff
        rtcpudpclientport = udpclientport
        rtcpudpserverport = udpserverport
        rtcpremoteaddress = remoteaddress

        'create socket and connect if needed
        If (rtptransportmode And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            udpsocket = New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Dgram, Net.Sockets.ProtocolType.Udp)
            Try
                udpsocket.Bind(New Net.IPEndPoint(Net.IPAddress.Any, udpclientport))
                If udpserverport > 0 Then udpsocket.Connect(New Net.IPEndPoint(remoteaddress, udpserverport))
            Catch ex As Exception

            End Try
            udpreceiver = New RTPUDPReceiver(udpsocket)
            AddHandler udpreceiver.Packet, AddressOf PassCompoundPacket
            If rtcpudpserverport > 0 Then
                udpsender = New RTPUDPSender(udpsocket)
            End If
        End If

        'rtp audio settings
        Randomize()
        rtspourssrc = getssrc()
        reportrandom = New Random(CInt(Rnd() * 1000000000))

        'this rtp audio settings
        Dim str As String = "NORTEVIO@SERVER" & Converter.ToString(serverid).PadLeft(3, "0"c)
        rtspcnamebytes = System.Text.Encoding.UTF8.GetBytes(str)
        rtspcnamesize = rtspcnamebytes.Length

        'rtcp timer - first report after the starting interval
        rtcptimer = New System.Threading.Timer(AddressOf rtcptimercallback, Nothing, calculatereportinterval(True), -1)
    End Sub

    Public Sub Close()
        If udpreceiver IsNot Nothing Then
            RemoveHandler udpreceiver.Packet, AddressOf PassCompoundPacket
        End If
        If udpsocket IsNot Nothing Then
            udpsocket.Close()
        End If

        ' Held so a running callback cannot re-arm the timer after disposal; the callback checks
        ' for Nothing under the same handle.
        timerhandle.WaitOne()
        rtcptimer.Change(-1, -1)
        rtcptimer.Dispose()
        rtcptimer = Nothing
        timerhandle.Set()
    End Sub

    ''' <summary>
    ''' Adds a compound rtp packet (1 or more rtcp packets)
    ''' </summary>
    Public Sub PassCompoundPacket(ByVal data() As Byte, ByVal datasize As Integer)
        ' Serializes with report building on the timer thread, which reads rtpssrc and the SR
        ' fields set here.
        rtcphandle.WaitOne()
        Dim offset As Integer
        Do
            Dim rtcppacket = creatertcppacket(data, offset, datasize)

            If rtcppacket Is Nothing Then Exit Do

            ' Arrival time of an SR, used later for DLSR.
            rtcppacket.timestamp = globaltimer.GetRelativeTimeStamp

            If rtcppacket.packettype = RTCPPacketType.SENDERREPORT Then
                srreceived = True
                srlastpackettimestamp = rtcppacket.srntptimestampcompact
                srlastreceivetimestamp = rtcppacket.timestamp
            End If
            If rtcppacket.packettype = RTCPPacketType.SOURCEDES Then
                If rtcppacket.sdescname IsNot Nothing Then
                    sendersdescname = rtcppacket.sdescname.text
                End If
            End If
            ' bytelength is at least 4, so offset always advances; parsing stops when offset lands
            ' exactly on datasize or a packet fails.
            offset += rtcppacket.bytelength
            If offset = datasize Then Exit Do
        Loop
        rtcphandle.Set()
    End Sub

#Region "Create/refresh Packets"
    ''' <summary>
    ''' create a new rtcp report
    ''' </summary>
    Private Function creatertcppacket(ByVal data() As Byte, ByVal dataoffset As Integer, ByVal datasize As Integer) As cRTCPPacket
        ' Header plus SSRC need 8 bytes.
        If datasize - dataoffset < 8 Then Return Nothing
        Dim headerbyte1 As Int32 = data(dataoffset + 0)
        Dim headerbyte2 As Int32 = data(dataoffset + 1)

        Dim nrtcppacket As New cRTCPPacket With {.rtpversion = headerbyte1 >> 6}
        If nrtcppacket.rtpversion <> 2 Then Return Nothing
        nrtcppacket.ispadded = ((headerbyte1 >> 5) And &H1) = 1

        'if padded but first is not last, fuck it
        If dataoffset = 0 And nrtcppacket.ispadded = True Then Return Nothing

        nrtcppacket.count = headerbyte1 And &H1F
        ' for now we're parsing the first packettype always as a SR or RR only
        nrtcppacket.packettype = headerbyte2
        ' A compound must start with an SR or RR; anything else drops the whole datagram. An RR
        ' also returns Nothing below, so an RR-first compound is not read further.
        If dataoffset = 0 AndAlso nrtcppacket.packettype <> RTCPPacketType.SENDERREPORT AndAlso nrtcppacket.packettype <> RTCPPacketType.RECEIVERREPORT Then Return Nothing

        nrtcppacket.length4 = BitHelper.Convert2(data, dataoffset + 2)
        nrtcppacket.bytelength = (nrtcppacket.length4 + 1) * 4
        If datasize - dataoffset < nrtcppacket.bytelength Then Return Nothing

        If nrtcppacket.ispadded Then
            nrtcppacket.padcount = data((dataoffset + nrtcppacket.bytelength) - 1)
            ' With the padding bit set, the last byte is the pad count, and zero is invalid.
            If nrtcppacket.padcount = 0 Then Return Nothing
        End If

        nrtcppacket.ssrc = BitHelper.Convert4(data, dataoffset + 4)

        'even if no rtspssrc, we save it from other packets
        If rtpssrcset = False Then
            rtpssrc = nrtcppacket.ssrc
            rtpssrcset = True
        Else
            'don't want other ssrc here
            If nrtcppacket.ssrc <> rtpssrc Then Return Nothing
        End If

        Select Case nrtcppacket.packettype
            Case RTCPPacketType.SENDERREPORT
                ' An SR needs 20 bytes of sender info after the 8-byte header, not counting
                ' padding.
                If (nrtcppacket.bytelength - nrtcppacket.padcount - 8) < 20 Then Return Nothing
                nrtcppacket.srntptimestamp1 = BitHelper.Convert4(data, dataoffset + 8)
                nrtcppacket.srntptimestamp2 = BitHelper.Convert4(data, dataoffset + 12)
                nrtcppacket.srrtptimestamp = BitHelper.Convert4(data, dataoffset + 16)
                nrtcppacket.srpacketcount = BitHelper.Convert4(data, dataoffset + 20)
                nrtcppacket.sroctetcount = BitHelper.Convert4(data, dataoffset + 24)

                ' Bytes 10-13 are the middle 32 bits of the 64-bit NTP timestamp (low 16 bits of
                ' seconds, high 16 bits of fraction), the compact form echoed back as LSR in the
                ' report block.
                nrtcppacket.srntptimestampcompact = BitHelper.Convert4(data, dataoffset + 10)

            Case RTCPPacketType.SOURCEDES
                If nrtcppacket.count = 0 Then Return Nothing

                'parse sdes items
                Dim pos As Integer = 8
                Do
                    'if pos is equal to padded - we are finished
                    If nrtcppacket.bytelength - nrtcppacket.padcount < pos + 1 Then Return Nothing

                    'if type is end
                    Dim itype As Byte = data(dataoffset + pos + 0)
                    If itype = 0 Then Exit Do

                    'length
                    If nrtcppacket.bytelength - nrtcppacket.padcount < pos + 2 Then Return Nothing
                    Dim ilength As Integer = data(dataoffset + pos + 1)

                    'if it is bigger than total bytes
                    If nrtcppacket.bytelength - nrtcppacket.padcount < (pos + 2 + ilength + 1) Then Return Nothing

                    'we have a valid item
                    Dim sitem As New cSDESItem With {.type = itype, .length = ilength, .text = System.Text.Encoding.UTF8.GetString(data, dataoffset + pos + 2, ilength)}
                    nrtcppacket.sdesitems.Add(sitem)
                    If sitem.type = SDESEnum.CNAME Then nrtcppacket.sdescname = sitem

                    'move pos ahead
                    pos += 2 + ilength
                Loop

            Case RTCPPacketType.RECEIVERREPORT
                Return Nothing
            Case Else
                Return Nothing
        End Select
        Return nrtcppacket
    End Function

    ''' <summary>
    ''' create new rtcp report
    ''' </summary>
    Private Function createcompoundreportpacket(ByRef packetsize As Integer) As Byte()
        'we need to first be able to report
        If rtpssrcset = False Then Return Nothing

        'if sdespacket is not initialized, do it
        Dim totalsize As Integer = 32

        '"NORTEVIO@SERVER 23"
        totalsize += (10 + rtspcnamesize + 1)

        '"nortevio" - 20-24 rtspcnamesize
        Dim mod4 As Integer = totalsize Mod 4
        If mod4 > 0 Then totalsize += (4 - mod4)
        packetsize = totalsize

        Dim rtcppacket(totalsize - 1) As Byte

        'RR SECTION
        Dim bt1 As Byte = &H80 Or &H1
        rtcppacket(0) = bt1
        rtcppacket(1) = RTCPPacketType.RECEIVERREPORT
        ' Length in 32-bit words minus one: 7 means 32 bytes, which must match the fixed RR size
        ' above.
        BitHelper.ConvertBack2(rtcppacket, 2, 7)
        'main ssrc
        BitHelper.ConvertBack4(rtcppacket, 4, rtspourssrc)
        BitHelper.ConvertBack4(rtcppacket, 8, rtpssrc)

        'from rtp audio print 12 to 28 general statistics
        Dim stats As mCommon.RTPStats = mainrtpreceiver.GetRTPStatistics()
        'If nothing received, no need for RR packet (but for the test should be send)
        If stats.isinitialized = False Then Return Nothing

        'no need for this report
        If stats.packetsreceived - statrtplastpacketsreceived = 0 Then Return Nothing

        Dim losspackets As Int64 = stats.packetsexpected - stats.packetsreceived
        ' Cumulative loss is a signed 24-bit field, so it is clamped to that range and masked; -1
        ' becomes &HFFFFFF.
        If losspackets > 8388607L Then losspackets = 8388607L
        If losspackets < -8388608L Then losspackets = -8388608L
        Dim realcount As UInt32 = CType(losspackets And &HFFFFFF&, UInt32)
        BitHelper.ConvertBack4(rtcppacket, 12, realcount)

        'lost fraction
        Dim deltapacketsreceived As Int64 = stats.packetsreceived - statrtplastpacketsreceived
        Dim deltapacketsexpected As Int64 = stats.packetsexpected - statrtplastpacketsexpected
        statrtplastpacketsreceived = stats.packetsreceived
        statrtplastpacketsexpected = stats.packetsexpected
        Dim deltalost As Int64 = deltapacketsexpected - deltapacketsreceived
        Dim fractionloss As Int64 = 0
        ' A nonzero count is True; zero expected skips the division and keeps fraction 0.
        If deltapacketsexpected Then
            If deltalost <= 0 Then
                fractionloss = 0
            Else
                ' The limit is 2^55 - 1 so the shift by 8 cannot overflow Int64. 5 lost of 100
                ' expected gives 1280 / 100, stored as 13.
                If deltalost > 36028797018963967L Then fractionloss = 255 Else fractionloss = (deltalost << 8) / deltapacketsexpected
                If fractionloss < 0 Then fractionloss = 0
                If fractionloss > 255 Then fractionloss = 255
            End If
        End If

        ' Must come after the write at offset 12, which left a zero top byte above the 24-bit
        ' cumulative loss; this byte replaces it.
        rtcppacket(12) = fractionloss

        Dim seq As UInt32
        If stats.sequencehigh < 0 Then
            seq = 0
        ElseIf stats.sequencehigh > 65535 Then
            seq = 65535
        Else
            seq = stats.sequencehigh
        End If

        ' Extended highest sequence: cycle count in the upper 16 bits, the clamped sequence in the
        ' lower 16.
        seq = seq Or CType(stats.sequencecycle, UInt32) << 16

        BitHelper.ConvertBack4(rtcppacket, 16, seq)
        BitHelper.ConvertBack4(rtcppacket, 20, stats.jitter)

        'last sr received last
        BitHelper.ConvertBack4(rtcppacket, 24, srlastpackettimestamp)

        'delay from last sr
        Dim sdtimestamp As UInt32 = 0
        If srlastreceivetimestamp = -1 Then
            sdtimestamp = 0
        Else
            Dim deltaresponse As Int64 = (globaltimer.GetRelativeTimeStamp - srlastreceivetimestamp)
            'convert to rtpstd time
            deltaresponse = deltaresponse / 10000000.0# * &H10000&
            If deltaresponse < 0 Then deltaresponse = 0
            If deltaresponse > &HFFFFFFFFUI Then deltaresponse = &HFFFFFFFFUI
            sdtimestamp = CType(deltaresponse, UInt32)
        End If
        BitHelper.ConvertBack4(rtcppacket, 28, sdtimestamp)

        'into SDES section
        Dim ptr As Int32 = 32
        bt1 = &H80 Or &H1
        rtcppacket(ptr) = bt1
        rtcppacket(ptr + 1) = RTCPPacketType.SOURCEDES
        ' For a 64-byte packet the SDES part is 32 bytes, so the length is 7.
        BitHelper.ConvertBack2(rtcppacket, ptr + 2, CInt((totalsize - 32) / 4) - 1)
        BitHelper.ConvertBack4(rtcppacket, ptr + 4, rtspourssrc)
        rtcppacket(ptr + 8) = SDESEnum.CNAME
        ' The name length is stored in one byte, so the name must stay under 256 bytes.
        rtcppacket(ptr + 9) = rtspcnamesize
        System.Buffer.BlockCopy(rtspcnamebytes, 0, rtcppacket, ptr + 10, rtspcnamesize)
        For i = ptr + 10 + rtspcnamesize To (totalsize - 1)
            rtcppacket(i) = 0
        Next

        Return rtcppacket
    End Function

    Private Sub rtcptimercallback(ByVal state As Object)
        'create sender ready or receiver ready
        rtcphandle.WaitOne()
        Dim reportpacketsize As Integer
        Dim reportpacket() As Byte = createcompoundreportpacket(reportpacketsize)
        rtcphandle.Set()

        'then send it via udp or tcp
        If reportpacket IsNot Nothing Then
            If (rtptransportmode And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
                'udp only if remote port server
                If rtcpudpserverport <> 0 Then udpsender.SendPacket(reportpacket, reportpacketsize)
            Else
                ' Without the UDP bit the report goes to the event handler for an interleaved
                ' connection, raised on the timer thread.
                RaiseEvent ReportPacket(rtspstate, reportpacket, reportpacketsize)
            End If
        End If
        timerhandle.WaitOne()
        If rtcptimer Is Nothing Then
            timerhandle.Set()
            Exit Sub
        End If
        rtcptimer.Change(calculatereportinterval(False), -1)
        timerhandle.Set()
    End Sub

    Private Function calculatereportinterval(ByVal starting As Boolean) As Integer
        Dim baseinterval As Integer = If(starting = True, REPORTINTERVAL1, REPORTINTERVAL2)
        ' NextDouble is in [0,1), so the factor runs from 0.5 to under 1.5; later reports come every
        ' 2500-7500 ms.
        Dim ranrate As Single = CSng(reportrandom.NextDouble()) + 0.5!
        ranrate = baseinterval * ranrate
        Return ranrate
    End Function

    Private Function getssrc() As UInt32
        Return Int(4294967295.0! * Rnd() + 1)
    End Function

#End Region

    Private udpsocket As Net.Sockets.Socket

#Region "Classes"

    ''' <summary>
    ''' A class representing a RTCP Report
    ''' </summary>
    Private Class cRTCPPacket
        Public rtpversion As Integer
        Public ispadded As Boolean
        Public padcount As Integer
        Public count As Integer
        Public packettype As RTCPPacketType
        Public length4 As Integer
        Public bytelength As Integer

        ''' <summary>
        ''' 'SENDER REPORT 8+28+?
        ''' </summary>
        Public ssrc As UInt32
        Public srntptimestamp1 As UInt32
        Public srntptimestamp2 As UInt32
        Public srntptimestampcompact As UInt32
        Public srrtptimestamp As UInt32
        Public srpacketcount As UInt32
        Public sroctetcount As UInt32

        Public sdesitems As New List(Of cSDESItem)
        Public sdescname As cSDESItem

        Public timestamp As Int64
    End Class

    Private Class cSDESItem
        Public type As SDESEnum
        Public length As Integer
        Public text As String
    End Class

#End Region

#Region "Enums"

    ''' <summary>
    ''' a list of the RTCP packet types
    ''' </summary>
    Private Enum RTCPPacketType
        ''' <summary>
        ''' This is a RTCP Sender Report
        ''' </summary>
        SENDERREPORT = 200
        ''' <summary>
        ''' This is a RTCP Receiver Report
        ''' </summary>
        RECEIVERREPORT = 201
        ''' <summary>
        ''' This is a RTCP Source Description
        ''' </summary>
        SOURCEDES = 202
    End Enum

    ''' <summary>
    ''' a list of the SDES types
    ''' </summary>
    Private Enum SDESEnum
        ''' <summary>
        ''' Name
        ''' </summary>
        CNAME = 1
        ''' <summary>
        ''' Username
        ''' </summary>
        UNAME = 2
        ''' <summary>
        ''' Email
        ''' </summary>
        EMAIL = 3
        ''' <summary>
        ''' Phone Number
        ''' </summary>
        PHONE = 4
        ''' <summary>
        ''' Location
        ''' </summary>
        LOC = 5
        ''' <summary>
        ''' Application or tool name
        ''' </summary>
        TOOL = 6
        ''' <summary>
        ''' Note
        ''' </summary>
        NOTE = 7
        ''' <summary>
        ''' Private Extensions
        ''' </summary>
        PRIV = 8
    End Enum

#End Region

End Class
