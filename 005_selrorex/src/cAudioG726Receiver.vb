' Forwards each RTP packet on a negotiated dynamic payload type, clocked at 8000 Hz, as one audio
' sample. The sample's subtype reflects the bitrate given to the constructor.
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

Public Class cAudioG726Receiver

    Inherits cRTPReceiver


#Region "Declarations"

    Private Const PAYLOADRTPFREQUENCY As Integer = 8000

    ''' <summary>
    ''' With a minimum of 0 the lower check never rejects anything, so an empty payload yields a
    ''' zero-length sample.
    ''' </summary>
    Private Const PAYLOADMINSIZE As Integer = 0

    Private Const PAYLOADMAXSIZE As Integer = 1048576


    Dim sample As cSample

    Dim mediasubtype As Short

#End Region

#Region "Constructor"

    Public Sub New(timer As cTimer, state As cRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, bitrate As Integer, initialclocktimestamp As Long)

        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADRTPFREQUENCY, False, True, initialclocktimestamp)


        ' 32000 gives subtype 11 and 24000 gives 12; any other bitrate leaves mediasubtype at 0.
        Select Case bitrate

            Case 32000

                mediasubtype = 11

            Case 24000

                mediasubtype = 12

        End Select


    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub processrtppacket(packet As cRTPReceiver.cRTPPacket)


        If packet.payloadsize < PAYLOADMINSIZE Then Exit Sub


        If packet.payloadsize > PAYLOADMAXSIZE Then Exit Sub


        sample = createmediasample(SAMPLEMEDIATYPE_AUDIO, mediasubtype, 273, packet.payloadsize, packet.rtptimestamp)


        ' Payload bytes land in the sample buffer from offset 28 onward.
        BlockCopy(packet.packetdata, packet.payloadoffset, sample.samplebuffer, 28, packet.payloadsize)


        firemediasample(sample)

    End Sub

#End Region

End Class
