#Region "Imports"

Imports belnotec
Imports dalbemex

#End Region

''' <summary>
''' Receives AAC in high-bit-rate mode (mpeg4-generic, aac-hbr). Each payload starts with a 16-bit
''' AU-headers length in bits, followed by 2-byte AU headers holding a 13-bit frame size and a 3-bit
''' index. A packet carries several whole frames, or one frame is split across several packets.
''' Each frame is raised as one sample: byte 28 holds 2, bytes 29-30 the two config bytes, the frame
''' follows from byte 31.
''' </summary>
Public Class AudioAAChbrReceiver
    Inherits RTPReceiver

#Region "Private Definitions"

    Private Const PAYLOADMAXSIZE As Integer = &H100000  'max payload size = 1MB

    Private mediasubtype As Short
    Private configurationdata(1) As Byte

    Private sample As MediaSample
    Private fragmentedmode As Boolean
    Private fragmentedoffset As Integer
    Private fragmentedsize As Integer
    Private fragmentedsequenceex As Long

#End Region

#Region "Public Methods"

    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, frequency As Integer, config As String, sizelength As Integer, indexlength As Integer, bitrate As Integer, initialclocktimestamp As Long)
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, frequency, initialclocktimestamp)
        ' The config string and bitrate choose the subtype; a bitrate of 0 maps to the highest rate
        ' of each config, a pairing not listed leaves 0.
        Select Case config
            Case "1588"
                Select Case bitrate
                    Case 8000 : mediasubtype = 20
                    Case 12000 : mediasubtype = 21
                    Case 16000 : mediasubtype = 22
                    Case 24000 : mediasubtype = 23
                    Case 0, 32000 : mediasubtype = 24
                End Select
            Case "1408"
                Select Case bitrate
                    Case 12000 : mediasubtype = 25
                    Case 16000 : mediasubtype = 26
                    Case 24000 : mediasubtype = 27
                    Case 32000 : mediasubtype = 28
                    Case 48000 : mediasubtype = 29
                    Case 0, 64000 : mediasubtype = 30
                End Select
            Case "1288"
                Select Case bitrate
                    Case 16000 : mediasubtype = 31
                    Case 24000 : mediasubtype = 32
                    Case 32000 : mediasubtype = 33
                    Case 48000 : mediasubtype = 34
                    Case 64000 : mediasubtype = 35
                    Case 0, 128000 : mediasubtype = 36
                End Select
            Case "1208"
                mediasubtype = 37
            Case "1188"
                mediasubtype = 38
        End Select
        ' The first two bytes of the config are put in front of every frame.
        configurationdata(0) = CommonShared.FromHex(config.Substring(0, 2), 0)
        configurationdata(1) = CommonShared.FromHex(config.Substring(2, 2), 0)
    End Sub

#End Region

#Region "Protected Methods"

    Protected Overrides Sub processrtppacket(packet As RTPPacket)
        If packet.payloadsize > PAYLOADMAXSIZE Then Return
        If packet.payloadsize < 2 Then Return
        ' AU-headers length in bits; only whole 16-bit headers are accepted.
        Dim au_headerssize As Integer = BitHelper.Convert2(packet.packetdata, packet.payloadoffset)
        If au_headerssize = 0 Then Return
        If au_headerssize Mod 16 > 0 Then Return
        au_headerssize = au_headerssize \ 8
        If packet.payloadsize < 2 + au_headerssize Then Return
        Dim au_headerscount As Integer = au_headerssize \ 2
        ' A fragment carries exactly one header, so a packet with several must be marked.
        If au_headerscount > 1 AndAlso Not packet.ismarked Then Return

        Dim framesize As Integer
        If Not fragmentedmode Then
            If packet.ismarked Then
                ' The payload must be 2 + header bytes + the sum of all frame sizes exactly.
                Dim aucheck As Integer = 2 + au_headerssize
                For j As Integer = 0 To au_headerscount - 1
                    framesize = BitHelper.Convert2(packet.packetdata, packet.payloadoffset + 2 + j * 2) >> 3
                    aucheck += framesize
                Next
                If packet.payloadsize <> aucheck Then Return
                Dim ts As Long, td As Long
                getrealtimestamps(packet.rtptimestamp, ts, td)
                Dim auoffset As Integer = 2 + au_headerssize
                For j As Integer = 0 To au_headerscount - 1
                    framesize = BitHelper.Convert2(packet.packetdata, packet.payloadoffset + 2 + j * 2) >> 3
                    If framesize = 0 Then Return
                    sample = createsample(framesize, ts, td)
                    Buffer.BlockCopy(packet.packetdata, packet.payloadoffset + auoffset, sample.samplebuffer, 31, framesize)
                    auoffset += framesize
                    firemediasample(sample)
                Next
            Else
                ' An unmarked packet starts a fragmented frame and holds less than the whole frame;
                ' offset 4 skips the length field and the single AU header.
                framesize = BitHelper.Convert2(packet.packetdata, packet.payloadoffset + 2) >> 3
                If framesize = 0 Then Return
                If packet.payloadsize - 4 >= framesize Then Return
                Dim ts As Long, td As Long
                getrealtimestamps(packet.rtptimestamp, ts, td)
                sample = createsample(framesize, ts, td)
                Buffer.BlockCopy(packet.packetdata, packet.payloadoffset + 4, sample.samplebuffer, 31, packet.payloadsize - 4)
                fragmentedmode = True
                fragmentedsize = framesize
                fragmentedsequenceex = packet.sequenceex
                fragmentedoffset = packet.payloadsize - 4
            End If
        Else
            ' A gap in the sequence, several headers, another frame size or an overrun drops the
            ' partial frame.
            If packet.sequenceex - fragmentedsequenceex > 1 OrElse au_headerscount > 1 Then
                resetfragments()
                Return
            End If
            framesize = BitHelper.Convert2(packet.packetdata, packet.payloadoffset + 2) >> 3
            If framesize <> fragmentedsize OrElse fragmentedoffset + packet.payloadsize - 4 > fragmentedsize Then
                resetfragments()
                Return
            End If
            Buffer.BlockCopy(packet.packetdata, packet.payloadoffset + 4, sample.samplebuffer, 31 + fragmentedoffset, packet.payloadsize - 4)
            fragmentedoffset += packet.payloadsize - 4
            fragmentedsequenceex = packet.sequenceex
            ' The frame must complete exactly on the marked packet.
            If (fragmentedoffset = fragmentedsize) <> packet.ismarked Then
                resetfragments()
                Return
            End If
            If packet.ismarked Then
                resetfragments()
                firemediasample(sample)
            End If
        End If
    End Sub

#End Region

#Region "Private Methods"

    Private Function createsample(framesize As Integer, ts As Long, td As Long) As MediaSample
        Dim result As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, mediasubtype, 0, 3 + framesize, ts, td)
        result.samplebuffer(MediaSample.HEADERSIZE) = 2
        Buffer.BlockCopy(configurationdata, 0, result.samplebuffer, 29, 2)
        Return result
    End Function

    Private Sub resetfragments()
        fragmentedmode = False
        fragmentedoffset = 0
        fragmentedsize = 0
        fragmentedsequenceex = 0
    End Sub

#End Region

End Class
