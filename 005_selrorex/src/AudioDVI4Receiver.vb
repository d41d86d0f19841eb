#Region "Imports"

Imports belnotec
Imports dalbemex

#End Region

''' <summary>
''' Receives RTP payload type 5 (DVI4, 8 kHz) and raises each packet as one audio sample, without
''' reassembly. The whole payload, its 4-byte state header included, is copied.
''' </summary>
Public Class AudioDVI4Receiver
    Inherits RTPReceiver

#Region "Private Definitions"

    Private Const PAYLOADTYPE As Integer = 5            'DVI4 payload
    Private Const PAYLOADRTPFREQUENCY As Integer = 8000 '8k
    Private Const PAYLOADMINSIZE As Integer = 4         'state header
    Private Const PAYLOADMAXSIZE As Integer = &H100004  'max payload size = 1MB + state header

#End Region

#Region "Public Methods"

    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, initialclocktimestamp As Long)
        MyBase.New(timer, state, ssrc, PAYLOADTYPE, transport, udpport, 20, PAYLOADRTPFREQUENCY, initialclocktimestamp)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub processrtppacket(packet As RTPPacket)
        'handles processing a complete rtp packet
        If packet.payloadsize < PAYLOADMINSIZE Then Return
        If packet.payloadsize > PAYLOADMAXSIZE Then Return
        Dim ts As Long, td As Long
        getrealtimestamps(packet.rtptimestamp, ts, td)
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, 40, 0, packet.payloadsize, ts, td)
        Buffer.BlockCopy(packet.packetdata, packet.payloadoffset, sample.samplebuffer, MediaSample.HEADERSIZE, packet.payloadsize)
        firemediasample(sample)
    End Sub

#End Region

End Class
