#Region "Imports"

Imports belnotec
Imports dalbemex
Imports System.Text

#End Region

Public Class TextReceiver
    Inherits RTPReceiver

#Region "Private Definitions"

    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000 'default 90k frequency rate generally used
    Private Const MAXTEXTSIZE As Integer = &H200000             'max text size = 2MB

#End Region

#Region "Private Member Data"

    Private textbase As String 'text data

#End Region

#Region "Public Methods"

    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, frequency As Integer, initialclocktimestamp As Long)
        ' A frequency of 0 falls back to the usual 90 kHz.
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, If(frequency = 0, PAYLOADDEFAULTRTPFREQUENCY, frequency), initialclocktimestamp)
        textbase = ""
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub processrtppacket(packet As RTPPacket)
        'handles processing a complete rtp packet
        Dim text As String = Encoding.UTF8.GetString(packet.packetdata, packet.payloadoffset, packet.payloadsize)
        ' The size limit applies to the accumulated document, including this packet's decoded text.
        If textbase.Length + text.Length < MAXTEXTSIZE Then textbase &= text
        If packet.ismarked Then
            'a marked packet means end of the document
            firetextdocument(textbase)
            textbase = ""
        End If
    End Sub

#End Region

End Class
