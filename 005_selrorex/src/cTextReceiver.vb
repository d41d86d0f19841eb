' Reassembles text documents from RTP packets: each payload is decoded as UTF-8 and appended to a
' buffer, and a packet with the marker bit passes the collected text to firetextdocument and
' starts a fresh buffer.
Imports belnotec

Public Class cTextReceiver
    Inherits cRTPReceiver

    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
    Private Const MAXTEXTSIZE As Integer = 2 * 1024 * 1024

    Private textbase As String

    Public Sub New(timer As dalbemex.cTimer, state As cRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, frequency As Integer, initialclocktimestamp As Long)
        ' A frequency of 0 falls back to the 90 kHz default clock.
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, If(frequency = 0, PAYLOADDEFAULTRTPFREQUENCY, frequency), False, True, initialclocktimestamp)
    End Sub

    Protected Overrides Sub processrtppacket(packet As cRTPPacket)
        Dim textdata As String
        textdata = System.Text.Encoding.UTF8.GetString(packet.packetdata, packet.payloadoffset, packet.payloadsize)
        ' The limit applies to the collected document, including this chunk.
        If Len(textbase) + textdata.Length < MAXTEXTSIZE Then
            textbase = textbase & textdata
        End If
        If packet.ismarked Then
            firetextdocument(textbase)
            textbase = ""
        End If
    End Sub

End Class
