#Region "Imports"

Imports System
Imports belnotec
Imports System.Net
Imports System.Net.Sockets
Imports dalbemex

#End Region

''' <summary>
''' Builds RTP packets for sending audio to the camera. When UDP transport is selected it also sends
''' them over a connected UDP socket.
''' </summary>
Public Class RTPSender

    Protected globaltimer As MainTimer

    'timing
    Private Const PCMUDATARATE As Integer = 8000    'bytes per sec

    'rtsp state
    Private rtspstate As MainRTSPState

    'rtp state
    Private rtppayload As Integer                   'payload type
    Private rtptransport As RTPTransport            'the RTP transport
    Private rtpudpserverport As Integer             'the remote UDP port
    Private rtpremoteaddress As IPAddress           'the remote address
    Private rtptimestampfrequency As Integer        'timestamp frequency
    Private udpsocket As Socket                     'UDP client socket
    Private udpsender As RTPUDPSender               'class that sends rtp-udp packets


#Region "RTP Packet Variables"

    Private rtpssrc As UInteger                     'the SSRC
    Private rtpsequence As Integer                  'incremental sequence count
    Private rtptimestamp As UInteger                '32-bit timestamp

#End Region

#Region "Public Methods"

    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, payload As Integer, transport As RTPTransport, udpserverport As Integer, remoteaddress As IPAddress, _
                   timestampfrequency As Integer)
        globaltimer = timer
        rtspstate = state
        rtppayload = payload
        rtptransport = transport
        rtpudpserverport = udpserverport
        rtpremoteaddress = remoteaddress
        rtptimestampfrequency = timestampfrequency

        'init ssrc
        Dim id() As Byte = New Byte(3) {}
        ' A non-empty SSRC must hold at least 8 hex digits; only the first 8 are used. An empty
        ' one gives a random SSRC.
        If ssrc <> "" Then
            For i As Integer = 0 To 3
                id(i) = CommonShared.FromHex(ssrc.Substring(i * 2, 2), 0)
            Next
        Else
            CommonShared.RandomGetBytes(id)
        End If
        rtpssrc = BitHelper.Convert4(id, 0)

        initializertprandom()

        If (rtptransport And RTPTransport.RTPOVERUDP) = RTPTransport.RTPOVERUDP Then
            udpsocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
            Try
                ' A failed connect is ignored; the sender is still created.
                udpsocket.Connect(New IPEndPoint(remoteaddress, udpserverport))
            Catch ex As Exception
            End Try
            udpsender = New RTPUDPSender(udpsocket)
        End If

    End Sub

    Public Sub Close()
        udpsocket?.Close()
    End Sub

    Public Function SendSimplePacket(payload() As Byte, payloadsize As Integer) As Byte()
        'send a simple packet with no marker - there is no extension header
        Dim packetsize As Integer = 12 + payloadsize - 1

        'copy the packet data (after the header)
        Dim packet() As Byte = New Byte(packetsize) {}
        Buffer.BlockCopy(payload, 0, packet, 12, payloadsize)
        'create the RTP simple packet header
        Dim nibble As Byte = CommonShared.B10000000
        ' 0x80 is RTP version 2 with no padding, extension or CSRC entries.
        packet(0) = nibble
        nibble = 0
        nibble = nibble Or rtppayload
        packet(1) = nibble
        BitHelper.ConvertBack2(packet, 2, rtpsequence)
        BitHelper.ConvertBack4(packet, 4, rtptimestamp)
        BitHelper.ConvertBack4(packet, 8, rtpssrc)
        rtpsequence += 1
        ' The counter wraps to 0 after 65535.
        If rtpsequence > 65535 Then rtpsequence = 0
        ' The timestamp advances by payloadsize × frequency / 8000, e.g. 160 bytes at 8000 Hz add
        ' 160.
        Dim timestampnext As Long = rtptimestamp + infertimegap(payloadsize)
        If timestampnext > UInteger.MaxValue Then timestampnext = timestampnext - (CLng(UInteger.MaxValue) + 1)
        rtptimestamp = timestampnext

        ' Without UDP transport nothing is sent here; the packet is only returned.
        udpsender?.SendPacket(packet, packet.Length)

        Return packet
    End Function

#End Region

#Region "Private Methods"

    Private Sub initializertprandom()
        'generates the initial random sequence number and timestamp
        Randomize()
        ' Random starting sequence (0 to 40000) and timestamp (0 to 16777215).
        rtpsequence = 40000 * Rnd()
        rtptimestamp = 16777215 * Rnd()
    End Sub

    Private Function infertimegap(payloadsize As Integer) As Integer
        'infers the timegap based on payload type and length - used for timestamp generation for logical stream peers
        Return (payloadsize * rtptimestampfrequency) / PCMUDATARATE
    End Function

#End Region

End Class
