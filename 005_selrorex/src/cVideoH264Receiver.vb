' Turns H.264 RTP packets into media samples following the RTP payload format of RFC 6184.
' processrtppacket reads the NAL unit type from the low five bits of the first payload byte:
' single units go straight to processcompactnalu, STAP-A aggregates are split into their units,
' and FU-A fragments are gathered in fragmentlist until the end fragment, then joined by
' processfragmentednalu. Samples built by those methods wait in samplequeue, and firemediasamples
' releases them, merged into one sample when several share an RTP timestamp, once a new timestamp
' begins.
Imports belnotec

Partial Public Class cVideoH264Receiver
    Inherits cRTPReceiver

    Public Enum NALUType
        NALUTRESERVED = 0
        NALUTSLICE = 1
        NALUTDPA = 2
        NALUTDPB = 3
        NALUTDPC = 4
        NALUTIDRSLICE = 5
        NALUTSEI = 6
        NALUTSPS = 7
        NALUTPPS = 8
        NALUTPD = 9
        NALUTFD = 10
        NALULAST = 23
        NALUSTAPA = 24
        NALUSTAPB = 25
        NALUMTAP16 = 26
        NALUMTAP24 = 27
        NALUFUA = 28
        NALUFUB = 29
    End Enum

    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
    Private Const PAYLOADMINSIZE As Integer = 0
    Private Const PAYLOADMAXSIZE As Integer = 10 * 1024 * 1024
    Private Const NALUBITS As Integer = &H1F

    Private Const MAXNALUNITS As Integer = 5

    'Acc
    Private accnalulist As New List(Of Byte())
    Private accnalusize As Integer

    Private configurationdata() As Byte
    Private configurationdatasize As Integer

    Private mediatypedata() As Byte
    Private mediatypedatasize As Integer

    Private videowidth As Integer
    Private videoheight As Integer
    Private h264packetization As Integer

    Private sample As cSample

    Private fragmentlist As New List(Of cRTPPacket)
    Private fragmenttotalsize As Integer
    ''' <summary>
    ''' True while no fragment run is in progress; continuation fragments are then dropped until a
    ''' start fragment arrives, which is why the constructor sets it.
    ''' </summary>
    Private fragmentexpectingnewframe As Boolean
    ''' <summary>
    ''' Extended sequence number the next continuation fragment must carry; any gap abandons the
    ''' run.
    ''' </summary>
    Private fragmentexpectedsequenceex As Long

    Private actualabsolutetimestamp As Long
    Private actualrelativetimestamp As Long
    Private actualrtptimestamp As UInteger
    ''' <summary>
    ''' Indicator byte and NAL type of the run's start fragment; every continuation must repeat
    ''' both.
    ''' </summary>
    Private actualindicator As Byte
    Private actualnalu As NALUType
    Private actualsamplertptimestamp As UInteger

    Private samplequeue As New Queue(Of cSample)
    Private sampledatasize As Integer

    Private optionaudetectionmethod As Integer = 0

    Public Sub New(timer As dalbemex.cTimer, state As cRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, configuration() As Byte, configurationsize As Integer, width As Integer, height As Integer, packetization As Integer, parseextension As Boolean, initialclocktimestamp As Long)
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADDEFAULTRTPFREQUENCY, parseextension, True, initialclocktimestamp)

        videowidth = width
        videoheight = height
        configurationdatasize = configurationsize
        configurationdata = configuration
        h264packetization = packetization
        mediatypedatasize = cCommon.CreateShortMediaTypeData(mediatypedata, SAMPLEVIDEOTYPE.SAMPLEVIDEOTYPEH264, videowidth, videoheight)
        fragmentexpectingnewframe = True


    End Sub

    Public Sub SetOptions(audetectionmethod As Integer)
        optionaudetectionmethod = audetectionmethod
    End Sub

    Protected Overrides Sub processrtppacket(packet As cRTPPacket)
        Dim nalubyte As Byte
        Dim nalu As NALUType
        Dim index As Integer

        ' Empty payloads and payloads above 10 MiB are ignored before the first byte is read.
        If packet.payloadsize = 0 Then Exit Sub
        If packet.payloadsize > PAYLOADMAXSIZE Then Exit Sub

        index = packet.payloadoffset
        nalubyte = packet.packetdata(index)
        nalu = CType(nalubyte And NALUBITS, NALUType)

        ' Any packet other than FU-A ends a fragment run, so a partly received fragmented unit is
        ' discarded rather than joined across it.
        If nalu <> NALUType.NALUFUA Then fragmentexpectingnewframe = True

        Select Case nalu
            Case NALUType.NALUTRESERVED
                Exit Sub
            ' Types 1 to 23 are single NAL units carried whole in the payload.
            Case NALUType.NALUTSLICE To NALUType.NALULAST
                processcompactnalu(nalu, packet.packetdata, index, packet.payloadsize, packet.rtptimestamp, packet.ismarked)
            ' STAP-B and the two MTAP types are ignored; FU-B and types 30 and 31 match no case
            ' and are ignored as well.
            Case NALUType.NALUSTAPB To NALUType.NALUMTAP24
                Exit Sub
            Case NALUType.NALUSTAPA
                ' Skips the STAP-A header byte; each following unit is a 2-byte size field, read
                ' by cBit.Convert2, then the unit itself.
                index = index + 1
                Do
                    Dim nalusize As Integer
                    Dim stapanalu As NALUType
                    If (packet.payloadsize < (index - packet.payloadoffset + 2)) Then Exit Sub
                    nalusize = cBit.Convert2(packet.packetdata, index)
                    index = index + 2
                    If nalusize = 0 Then Exit Sub
                    ' Example: a 10-byte payload at offset 12: at index 13 size 3 is read and 10
                    ' >= 15-12+3 holds; at 18 size 2 is read and 10 >= 20-12+2 holds, and index
                    ' reaches 22 = 12+10, ending the loop.
                    If (packet.payloadsize < (index - packet.payloadoffset + nalusize)) Then Exit Sub
                    stapanalu = CType(packet.packetdata(index) And NALUBITS, NALUType)
                    ' A unit of reserved or aggregate type ends the loop, so later units are
                    ' skipped while earlier ones were already processed.
                    If stapanalu < NALUType.NALUTSLICE Then Exit Do
                    If stapanalu > NALUType.NALULAST Then Exit Do
                    processcompactnalu(stapanalu, packet.packetdata, index, nalusize, packet.rtptimestamp, packet.ismarked)
                    index = index + nalusize
                Loop Until index = (packet.payloadoffset + packet.payloadsize)
            Case NALUType.NALUFUA
                Dim start As Boolean
                Dim lastfragment As Boolean
                Dim fuindicator As Byte
                Dim fuheader As Byte
                Dim fragmentnalu As NALUType

                ' The payload must hold at least the FU indicator and the FU header.
                If (packet.payloadsize < (index - packet.payloadoffset + 2)) Then
                    fragmentexpectingnewframe = True
                    Exit Sub
                End If

                fuindicator = packet.packetdata(index)
                fuheader = packet.packetdata(index + 1)

                index = index + 2

                ' Bit 7 of the FU header marks the start fragment and bit 6 the end; its low five
                ' bits give the type of the fragmented unit.
                start = ((fuheader >> 7) = 1)
                lastfragment = (((fuheader >> 6) And 1) = 1)

                fragmentnalu = CType(fuheader And NALUBITS, NALUType)

                ' A fragment flagged as both start and end is dropped.
                If start Then
                    If lastfragment Then
                        fragmentexpectingnewframe = True
                        Exit Sub
                    End If
                End If

                If fragmentnalu < NALUType.NALUTSLICE Then
                    fragmentexpectingnewframe = True
                    Exit Sub
                End If

                If fragmentnalu > NALUType.NALULAST Then
                    fragmentexpectingnewframe = True
                    Exit Sub
                End If

                If fragmentexpectingnewframe Then
                    If Not start Then
                        'Packet lost
                        Exit Sub
                    End If
                End If

                If start Then

                    getrealtimestamps(packet.rtptimestamp, actualabsolutetimestamp, actualrelativetimestamp)

                    actualrtptimestamp = packet.rtptimestamp
                    actualsamplertptimestamp = packet.rtptimestamp

                    ' The timestamps are recorded first, so samples queued under an earlier
                    ' timestamp go out now, while those sharing this fragment's timestamp stay
                    ' queued to be merged with it.
                    firemediasamples(False)

                    fragmentlist.Clear()
                    fragmenttotalsize = 0

                    actualindicator = fuindicator
                    actualnalu = fragmentnalu

                    fragmentexpectingnewframe = False
                    fragmentexpectedsequenceex = packet.sequenceex + 1

                Else

                    If actualindicator <> fuindicator Then
                        fragmentexpectingnewframe = True
                        Exit Sub
                    End If

                    If actualnalu <> fragmentnalu Then
                        fragmentexpectingnewframe = True
                        Exit Sub
                    End If

                    If packet.sequenceex <> fragmentexpectedsequenceex Then
                        fragmentexpectingnewframe = True
                        Exit Sub
                    End If

                    fragmentexpectedsequenceex = packet.sequenceex + 1

                End If

                ' The unit data's start and length in the packet are stored on the packet itself
                ' for processfragmentednalu.
                packet.userdata1 = index
                packet.userdata2 = packet.payloadsize - (index - packet.payloadoffset)
                fragmenttotalsize = fragmenttotalsize + packet.userdata2

                ' A run over 20 MiB is abandoned; its packets stay in fragmentlist until the next
                ' start fragment clears them.
                If fragmenttotalsize > 20 * 1024 * 1024 Then
                    fragmentexpectingnewframe = True
                    Exit Sub
                End If

                fragmentlist.Add(packet)

                If lastfragment Then
                    ' An end fragment on a run that carried no unit data yields nothing.
                    If fragmenttotalsize = 0 Then
                        fragmentexpectingnewframe = True
                        Exit Sub
                    End If
                    processfragmentednalu(packet.ismarked)
                    ' After a complete unit the next fragment must again be a start.
                    fragmentexpectingnewframe = True
                End If

        End Select

    End Sub

    Private Sub firemediasamples(force As Boolean)
        Dim sampleaux As cSample
        Dim mergedsample As cSample
        Dim sampleoffset As Integer
        Dim samplecount As Integer

        If samplequeue.Count = 0 Then Exit Sub

        sampleaux = samplequeue.Peek

        If Not force Then
            ' The head still carries the current timestamp, so more units of the same picture may
            ' follow; force skips this wait.
            If actualsamplertptimestamp = sampleaux.rtptimestamp Then Exit Sub
        End If

        ' A single queued sample goes out as it is.
        If samplequeue.Count = 1 Then
            firemediasample(samplequeue.Dequeue)
            sampledatasize = 0
            Exit Sub
        End If

        mergedsample = cSample.FromSample(sampleaux)
        mergedsample.size = sampledatasize
        mergedsample.specialdatasize = sampledatasize

        ' The merged buffer is sampledatasize bytes, so the copies fit only when sampledatasize
        ' covers the first sample's full size plus the video data of each later one.
        ReDim mergedsample.samplebuffer(sampledatasize - 1)

        For Each samplex As cSample In samplequeue
            If samplecount = 0 Then
                Buffer.BlockCopy(samplex.samplebuffer, 0, mergedsample.samplebuffer, 0, samplex.size)
                ' The first sample is copied whole and the 4-byte total size is then written at
                ' byte offset 14 in machine byte order; later samples add only their video data.
                Buffer.BlockCopy(BitConverter.GetBytes(sampledatasize), 0, mergedsample.samplebuffer, 14, 4)
                sampleoffset = sampleoffset + samplex.size
            Else
                Buffer.BlockCopy(samplex.samplebuffer, samplex.videodataoffset, mergedsample.samplebuffer, sampleoffset, samplex.videodatasize)
                sampleoffset = sampleoffset + samplex.videodatasize
            End If
            samplecount = samplecount + 1
        Next

        firemediasample(mergedsample)

        ' Queue and sampledatasize are reset together so the counter stays in step with the queue.
        samplequeue.Clear()

        sampledatasize = 0

    End Sub

End Class
