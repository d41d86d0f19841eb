' Turns RTP packets whose payload begins with a block of AU headers into audio samples, one per
' frame. processrtppacket checks the header block. It then either emits every frame of a complete
' marked packet at once, or starts rebuilding a single frame spread over several packets. The
' fragment fields and the sample field carry that partial frame between calls, and resetfragments
' clears them. Every emitted sample holds a flag byte of 2, then the two configuration bytes, then
' the frame, starting at buffer offset 28.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Buffer
Imports belnotec
Imports dalbemex
Imports belnotec.cSample
Imports belnotec.cBit
Imports belnotec.cCommon
Imports dalbemex.cTimer
Imports belnotec.SAMPLEMEDIATYPE

Public Class cAudioAAChbrReceiver

    Inherits cRTPReceiver

#Region "Declarations"


    ''' <summary>
    ''' Payloads above 1 MiB (1048576 bytes) are dropped before any header is read.
    ''' </summary>
    Private Const PAYLOADMAXSIZE As Integer = 1048576

    ''' <summary>
    ''' 2^13 - 1 = 8191, the largest size a 13-bit AU size field can hold.
    ''' </summary>
    Private Const PAYLOADMAXAACFRAME As Integer = CInt(2 ^ 13 - 1)



    ''' <summary>
    ''' Sample being filled; while a fragmented frame is pending, it keeps the buffer that later
    ''' fragments are appended to.
    ''' </summary>
    Dim sample As cSample

    Dim mediasubtype As Short


    ''' <summary>
    ''' Two bytes parsed from the first four hex characters of config, copied into each sample just
    ''' after the flag byte.
    ''' </summary>
    Dim configurationdata() As Byte


    ''' <summary>
    ''' Set while a frame spread over several packets is being collected. fragmentedoffset counts
    ''' the bytes copied so far, fragmentedsize is the announced frame size, and
    ''' fragmentedsequenceex is the sequence number of the last accepted fragment.
    ''' </summary>
    Dim fragmentedmode As Boolean

    Dim fragmentedoffset As Integer

    Dim fragmentedsize As Integer

    Dim fragmentedsequenceex As Long


#End Region

#Region "Constructor"

    Public Sub New(timer As cTimer, state As cRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, frequency As Integer, config As String, sizelength As Integer, indexlength As Integer, bitrate As Integer, initialclocktimestamp As Long)

        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, frequency, False, True, initialclocktimestamp)

        ReDim configurationdata(1)


        ' Maps the config string to a subtype number, using the bitrate as well for three of the
        ' strings. A bitrate of 0 picks the highest listed rate, and an unlisted config or bitrate
        ' leaves mediasubtype at 0.
        Select Case config

            Case "1588"

                Select Case bitrate

                    Case 8000

                        mediasubtype = 20

                    Case 12000

                        mediasubtype = 21

                    Case 16000

                        mediasubtype = 22


                    Case 24000

                        mediasubtype = 23


                    Case 0, 32000

                        mediasubtype = 24

                End Select

            Case "1408"


                Select Case bitrate


                    Case 12000

                        mediasubtype = 25

                    Case 16000

                        mediasubtype = 26


                    Case 24000

                        mediasubtype = 27

                    Case 32000

                        mediasubtype = 28

                    Case 48000

                        mediasubtype = 29


                    Case 0, 64000

                        mediasubtype = 30

                End Select

            Case "1288"

                Select Case bitrate

                    Case 16000

                        mediasubtype = 31

                    Case 24000

                        mediasubtype = 32


                    Case 32000

                        mediasubtype = 33


                    Case 48000

                        mediasubtype = 34

                    Case 64000

                        mediasubtype = 35


                    Case 0, 128000

                        mediasubtype = 36

                End Select


            Case "1208"

                mediasubtype = 37


            Case "1188"

                mediasubtype = 38

        End Select


        ' config must have at least four characters or Substring throws; only its first four
        ' characters are used.
        configurationdata(0) = FromHex(config.Substring(0, 2), 0)

        configurationdata(1) = FromHex(config.Substring(2, 2), 0)


    End Sub

#End Region

#Region "Methods"

    Protected Overrides Sub processrtppacket(packet As cRTPPacket)


        If packet.payloadsize > PAYLOADMAXSIZE Then Exit Sub


        If packet.payloadsize < 2 Then Exit Sub

        ' The first 16 bits of the payload give the length of the AU header block in bits. Each
        ' header is 16 bits, so the length must be a nonzero multiple of 16; for example, 32 bits
        ' becomes 4 bytes and two headers.
        Dim au_headerssize As Integer = Convert2(packet.packetdata, packet.payloadoffset)


        If au_headerssize = 0 Then Exit Sub

        If au_headerssize Mod 16 > 0 Then Exit Sub

        au_headerssize = CInt(au_headerssize / 8)

        ' The payload must hold the 2-byte length field plus all headers.
        If packet.payloadsize < 2 + au_headerssize Then Exit Sub

        Dim au_headerscount As Integer = CInt(au_headerssize / 2)

        ' An unmarked packet is handled as one fragment of a single frame, so more than one header
        ' is accepted only in a marked packet.
        If au_headerscount > 1 AndAlso Not packet.ismarked Then Exit Sub

        If Not fragmentedmode Then


            If packet.ismarked Then


                Dim framesize As Integer

                Dim aucheck As Integer

                Dim j As Integer


                ' The top 13 bits of each header (value >> 3) give a frame size, and the sizes
                ' must add up exactly to the payload after the headers. For example, sizes 100 and
                ' 120 need a payload of 2 + 4 + 220 = 226 bytes.
                aucheck = 2 + au_headerssize

                For j = 0 To au_headerscount - 1


                    framesize = CInt(Convert2(packet.packetdata, packet.payloadoffset + 2 + j * 2) >> 3)

                    aucheck = aucheck + framesize

                Next

                If packet.payloadsize <> aucheck Then Exit Sub

                Dim auoffset As Integer


                auoffset = 2 + au_headerssize

                For j = 0 To au_headerscount - 1


                    framesize = CInt(Convert2(packet.packetdata, packet.payloadoffset + 2 + j * 2) >> 3)

                    ' A zero size stops the loop, but any frames before it have already been
                    ' fired.
                    If framesize = 0 Then Exit Sub

                    ' The sample length is 3 + framesize: one flag byte, two configuration bytes,
                    ' then the frame from offset 31.
                    sample = createmediasample(SAMPLEMEDIATYPE_AUDIO, mediasubtype, 273, 3 + framesize, packet.rtptimestamp)

                    sample.samplebuffer(28) = 2


                    BlockCopy(configurationdata, 0, sample.samplebuffer, 29, 2)


                    BlockCopy(packet.packetdata, packet.payloadoffset + auoffset, sample.samplebuffer, 31, framesize)

                    auoffset += framesize

                    firemediasample(sample)

                Next

            Else


                Dim framesize As Integer

                ' In an unmarked packet, the single header gives the size of the whole frame, and
                ' frame data starts at payload offset 4 (the 2-byte length plus one 2-byte
                ' header).
                framesize = CInt(Convert2(packet.packetdata, packet.payloadoffset + 2) >> 3)

                If framesize = 0 Then Exit Sub

                ' An unmarked packet must carry less than the full frame, or it is dropped. For
                ' example, a size of 3000 with a 1404-byte payload copies 1400 bytes and leaves
                ' 1600 for later packets.
                If packet.payloadsize - 4 >= framesize Then Exit Sub


                ' The buffer is allocated at full frame size so later fragments can be copied
                ' straight into place.
                sample = createmediasample(SAMPLEMEDIATYPE_AUDIO, mediasubtype, 273, 3 + framesize, packet.rtptimestamp)

                sample.samplebuffer(28) = 2


                BlockCopy(configurationdata, 0, sample.samplebuffer, 29, 2)

                BlockCopy(packet.packetdata, packet.payloadoffset + 4, sample.samplebuffer, 31, packet.payloadsize - 4)

                fragmentedmode = True

                fragmentedoffset = 0

                fragmentedsize = framesize

                fragmentedsequenceex = packet.sequenceex

                fragmentedoffset += packet.payloadsize - 4

            End If

        Else


            ' Only a jump of more than one in the extended sequence number abandons the pending
            ' frame, and the current packet is dropped with it.
            If packet.sequenceex - fragmentedsequenceex > 1 Then

                resetfragments()

                Exit Sub

            End If

            If au_headerscount > 1 Then

                resetfragments()

                Exit Sub

            End If


            Dim framesize As Integer

            framesize = CInt(Convert2(packet.packetdata, packet.payloadoffset + 2) >> 3)

            ' Every fragment repeats the whole frame size, so a different value means a different
            ' frame.
            If framesize <> fragmentedsize Then

                resetfragments()

                Exit Sub

            End If


            ' Rejects a fragment that would write past the announced frame size.
            If fragmentedoffset + packet.payloadsize - 4 > fragmentedsize Then

                resetfragments()

                Exit Sub

            End If

            BlockCopy(packet.packetdata, packet.payloadoffset + 4, sample.samplebuffer, 31 + fragmentedoffset, packet.payloadsize - 4)

            fragmentedsequenceex = packet.sequenceex

            fragmentedoffset += packet.payloadsize - 4


            Dim complete As Boolean


            ' The frame must fill up exactly on a marked packet. Filling up without the marker, or
            ' the marker arriving early, discards the frame.
            If fragmentedoffset = fragmentedsize Then

                complete = True


                If Not packet.ismarked Then

                    resetfragments()

                    Exit Sub

                End If

            Else

                complete = False

                If packet.ismarked Then

                    resetfragments()

                    Exit Sub

                End If

            End If


            If complete Then

                ' Fragment state is cleared before firing so the next packet starts a new frame;
                ' the sample field still refers to the finished buffer.
                resetfragments()


                firemediasample(sample)

            End If


        End If

    End Sub

    ''' <summary>
    ''' Returns to the unfragmented state; assigning Nothing sets the numeric fields to 0.
    ''' </summary>
    Private Sub resetfragments()

        fragmentedmode = False

        fragmentedoffset = Nothing

        fragmentedsize = Nothing

        fragmentedsequenceex = Nothing

    End Sub

#End Region

End Class
