#Region "Imports"

Imports belnotec
Imports dalbemex

#End Region

''' <summary>
''' Receives G.726 on a dynamic payload type (8 kHz) and raises each packet as one audio sample,
''' without reassembly. The subtype is 11 for 32000 bit/s and 12 for 24000 bit/s, 0 for any other.
''' </summary>
Public Class AudioG726Receiver
    Inherits RTPReceiver

#Region "Private Definitions"

    Private Const PAYLOADRTPFREQUENCY As Integer = 8000 '8k
    Private Const PAYLOADMAXSIZE As Integer = &H100000  'max payload size = 1MB

    Private mediasubtype As Short

#End Region

#Region "Public Methods"

    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, bitrate As Integer, initialclocktimestamp As Long)
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADRTPFREQUENCY, initialclocktimestamp)
        Select Case bitrate
            Case 32000
                mediasubtype = 11
            Case 24000
                mediasubtype = 12
        End Select
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub processrtppacket(packet As RTPPacket)
        'handles processing a complete rtp packet
        If packet.payloadsize > PAYLOADMAXSIZE Then Return
        Dim ts As Long, td As Long
        getrealtimestamps(packet.rtptimestamp, ts, td)
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, mediasubtype, 0, packet.payloadsize, ts, td)
        Buffer.BlockCopy(packet.packetdata, packet.payloadoffset, sample.samplebuffer, MediaSample.HEADERSIZE, packet.payloadsize)
        firemediasample(sample)
    End Sub

#End Region

End Class
