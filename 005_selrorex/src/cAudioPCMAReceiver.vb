' Forwards each RTP packet of static payload type 8, clocked at 8000 Hz, unchanged as one audio
' sample of subtype 13. Packets are independent, so nothing carries over between calls except the
' last sample.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.Buffer
Imports belnotec
Imports dalbemex
Imports belnotec.cSample
Imports belnotec.cCommon
Imports dalbemex.cTimer
Imports belnotec.SAMPLEMEDIATYPE

Public Class cAudioPCMAReceiver

    Inherits cRTPReceiver


#Region "Constant"


    Private Const PAYLOADTYPE As Integer = 8

    Private Const PAYLOADRTPFREQUENCY As Integer = 8000

    ''' <summary>
    ''' A minimum of 0 never rejects, so an empty payload still yields a zero-length sample;
    ''' payloads above 1048576 bytes are dropped.
    ''' </summary>
    Private Const PAYLOADMINSIZE As Integer = 0

    Private Const PAYLOADMAXSIZE As Integer = 1048576

#End Region

#Region "Declarations"


    Dim sample As cSample


#End Region

#Region "Constructor"

    Public Sub New(timer As cTimer, state As cRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, initialclocktimestamp As Long)

        MyBase.New(timer, state, ssrc, PAYLOADTYPE, transport, udpport, 20, PAYLOADRTPFREQUENCY, False, True, initialclocktimestamp)


    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub processrtppacket(packet As cRTPReceiver.cRTPPacket)


        If packet.payloadsize < PAYLOADMINSIZE Then Exit Sub


        If packet.payloadsize > PAYLOADMAXSIZE Then Exit Sub


        sample = createmediasample(SAMPLEMEDIATYPE_AUDIO, 13, 273, packet.payloadsize, packet.rtptimestamp)


        ' The payload is copied into the sample buffer starting at offset 28.
        BlockCopy(packet.packetdata, packet.payloadoffset, sample.samplebuffer, 28, packet.payloadsize)


        firemediasample(sample)

    End Sub

#End Region

End Class
