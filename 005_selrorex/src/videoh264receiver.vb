' Rebuilds H.264 video samples from RTP packets. processrtppacket sorts each packet by its NAL
' type: single and STAP-A aggregated units go to processcompactnalu, while FU-A fragments are
' gathered in fragmentlist and joined by processfragmentednalu when the end fragment arrives.
' Parameter units are held in accnalulist and copied in front of the next slice, and IDR samples
' also carry a sync header built from mediadata and the configuration. The configuration comes
' from the constructor's SPS/PPS lists, or else from in-band SPS/PPS committed at the first
' non-parameter unit. Samples that share an RTP timestamp are queued and merged by
' firemediasamples when the marker bit arrives or the timestamp changes.
Imports belnotec
Imports dalbemex
Public Class VideoH264Receiver
    Inherits RTPReceiver
    Private Enum NALUType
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
    ''' <summary>
    ''' Standard 90 kHz RTP clock for video, passed to the base receiver.
    ''' </summary>
    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
    Private Const PAYLOADMAXSIZE As Integer = 10 * 1024 * 1024
    ''' <summary>
    ''' Mask for the low five bits of a NAL header byte, which hold the unit type; e.g. &amp;H65 And
    ''' &amp;H1F = 5 (IDR slice).
    ''' </summary>
    Private Const NALUBITS As Integer = &H1F
    Private Const MAXNALUNITS As Integer = 10
    ''' <summary>
    ''' In-band SPS/PPS units with their start codes, plus a parallel list of type codes (nalu - 6,
    ''' so SPS is 1 and PPS is 2). They are collected while the configuration is still pending.
    ''' </summary>
    Private configurationnalulist As List(Of Byte())
    Private configurationtypelist As List(Of Integer)
    Private configurationnalusize As Integer
    ''' <summary>
    ''' Parameter units waiting to be copied in front of the next slice sample. Each one is prefixed
    ''' with a 00 00 01 start code.
    ''' </summary>
    Private accnalulist As List(Of Byte())
    Private accnalusize As Integer
    ''' <summary>
    ''' h264configurationsize is 0 while the configuration is pending and -1 once it is unusable,
    ''' which makes later slices be discarded. Any other value is the byte length of
    ''' h264configurationdata.
    ''' </summary>
    Private h264configurationdata As Byte()
    Private h264configurationsize As Integer
    Private mediadata As Byte()
    Private mediasize As Integer
    Private videowidth As Integer
    Private videoheight As Integer
    ''' <summary>
    ''' Fragment assembly state. The expected extended sequence number only matters while
    ''' fragmentexpectingnewframe is False.
    ''' </summary>
    Private fragmentlist As List(Of RTPPacket)
    Private fragmenttotalsize As Integer
    Private fragmentexpectingnewframe As Boolean
    Private fragmentexpectedsequenceex As Long
    Private currentabsolutetimestamp As Long
    Private currentrelativetimestamp As Long
    Private currentrtptimestamp As UInt32
    Private currentindicator As Byte
    Private currentnalu As NALUType
    ''' <summary>
    ''' RTP timestamp of the newest sample or start fragment. firemediasamples compares it with the
    ''' head of samplequeue to decide when the queued access unit is complete.
    ''' </summary>
    Private currentsamplertptimestamp As UInt32
    ''' <summary>
    ''' sampledatasize always equals the size of the merged sample firemediasamples would build: the
    ''' first queued sample's full datasize plus only the video data of the later ones.
    ''' </summary>
    Private samplequeue As Queue(Of MediaSample)
    Private sampledatasize As Integer

    ''' <summary>
    ''' If width is positive, the supplied SPS/PPS lists become the configuration at once. Otherwise
    ''' h264configurationsize stays 0, and the configuration is taken from in-band parameter units.
    ''' </summary>
    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, spslist As List(Of Byte()), ppslist As List(Of Byte()), width As Integer, height As Integer, initialclocktimestamp As Long)
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADDEFAULTRTPFREQUENCY, initialclocktimestamp)
        configurationnalulist = New List(Of Byte())
        configurationtypelist = New List(Of Integer)
        accnalulist = New List(Of Byte())
        fragmentlist = New List(Of RTPPacket)
        samplequeue = New Queue(Of MediaSample)
        ' The first FU-A packet accepted must be a start fragment.
        fragmentexpectingnewframe = True
        If width > 0 Then
            generateconfigurationdata(spslist, ppslist)
            videowidth = width
            videoheight = height
            mediasize = CommonShared.CreateShortMediaTypeData(mediadata, SAMPLEVIDEOTYPE.H264, videowidth, videoheight)
        End If
    End Sub
    Protected Overrides Sub processrtppacket(packet As RTPPacket)
        ' Payloads over the 10 MiB limit are dropped before any parsing.
        If packet.payloadsize > PAYLOADMAXSIZE Then
            Return ' discard
        End If
        Dim payloadoffset As Integer = packet.payloadoffset
        Dim nalu As NALUType = packet.packetdata(payloadoffset) And NALUBITS
        ' Any packet that is not FU-A breaks a fragment run in progress, so later continuation
        ' fragments are dropped until a new start fragment arrives.
        If nalu <> NALUType.NALUFUA Then
            fragmentexpectingnewframe = True
        End If
        Select Case nalu
            ' Types 1 to 23 are single units. Type 0 and the unhandled aggregation types fall to
            ' Case Else.
            Case NALUType.NALUTSLICE To NALUType.NALULAST
                processcompactnalu(nalu, packet.packetdata, payloadoffset, packet.payloadsize, packet.rtptimestamp, packet.ismarked)
            Case NALUType.NALUSTAPA
                payloadoffset += 1
                Do While True
                    ' payloadoffset - packet.payloadoffset is the number of bytes already
                    ' consumed. At least two more are needed for the next unit's size field.
                    If packet.payloadsize < payloadoffset - packet.payloadoffset + 2 Then
                        Exit Do
                    End If
                    Dim subnalusize As Integer = BitHelper.Convert2(packet.packetdata, payloadoffset)
                    payloadoffset += 2
                    ' A zero-length unit, or one that runs past the payload, stops parsing. Units
                    ' already handled are kept.
                    If subnalusize = 0 OrElse packet.payloadsize < payloadoffset - packet.payloadoffset + subnalusize Then
                        Exit Do
                    End If
                    Dim subnalu As NALUType = packet.packetdata(payloadoffset) And NALUBITS
                    ' Only single-unit types may appear inside an aggregate. Anything else ends
                    ' parsing.
                    Select Case subnalu
                        Case NALUType.NALUTSLICE To NALUType.NALULAST
                        Case Else
                            Exit Do
                    End Select
                    ' Only the unit that ends exactly at the payload end inherits the marker bit,
                    ' so only the last unit can flush the queue.
                    processcompactnalu(subnalu, packet.packetdata, payloadoffset, subnalusize, packet.rtptimestamp, packet.ismarked AndAlso payloadoffset + subnalusize = packet.payloadoffset + packet.payloadsize)
                    payloadoffset += subnalusize
                    ' Reaching the exact payload end returns. Leftover bytes too short for a size
                    ' field end the loop at the top check.
                    If payloadoffset = packet.payloadoffset + packet.payloadsize Then
                        Return ' success
                    End If
                Loop
            Case NALUType.NALUFUA
                ' A fragment counts as the first non-parameter unit, so it commits in-band
                ' SPS/PPS, just as a slice does in processcompactnalu.
                If h264configurationsize = 0 Then
                    If configurationnalulist.Count <= 0 Then
                        Return ' discard
                    End If
                    commitconfigurationdata()
                End If
                If h264configurationsize = -1 Then
                    Return ' discard
                End If
                ' A fragment needs both its indicator byte and its FU header byte.
                If packet.payloadsize < payloadoffset - packet.payloadoffset + 2 Then
                    fragmentexpectingnewframe = True
                    Return ' discard
                End If
                Dim indicator As Byte = packet.packetdata(payloadoffset)
                Dim header As Byte = packet.packetdata(payloadoffset + 1)
                payloadoffset += 2
                ' In the FU header the top bit marks the start fragment, the next bit marks the
                ' end fragment, and the low five bits give the original unit type.
                Dim fragmentstart As Boolean = (header >> 7) = 1
                Dim fragmentstop As Boolean = ((header >> 6) And 1) = 1
                Dim fragmentnalu As NALUType = header And NALUBITS
                ' A fragment flagged as both start and end is rejected.
                If fragmentstart AndAlso fragmentstop Then
                    fragmentexpectingnewframe = True
                    Return ' discard
                End If
                Select Case fragmentnalu
                    Case NALUType.NALUTSLICE To NALUType.NALULAST
                    Case Else
                        fragmentexpectingnewframe = True
                        Return ' discard
                End Select
                If fragmentexpectingnewframe AndAlso Not fragmentstart Then
                    Return ' discard
                End If
                ' A continuation must repeat the start fragment's indicator and type and carry the
                ' next extended sequence number. Any gap abandons the whole unit.
                If Not fragmentexpectingnewframe AndAlso Not fragmentstart Then
                    If currentindicator <> indicator Then
                        fragmentexpectingnewframe = True
                        Return ' discard
                    End If
                    If currentnalu <> fragmentnalu Then
                        fragmentexpectingnewframe = True
                        Return ' discard
                    End If
                    If packet.sequenceex <> fragmentexpectedsequenceex Then
                        fragmentexpectingnewframe = True
                        Return ' discard
                    End If
                    fragmentexpectedsequenceex = packet.sequenceex + 1
                End If
                ' A start fragment fixes the sample's timestamps. currentsamplertptimestamp is
                ' updated first, so firemediasamples(False) flushes queued samples from an earlier
                ' timestamp before the new unit begins.
                If fragmentstart Then
                    getrealtimestamps(packet.rtptimestamp, currentabsolutetimestamp, currentrelativetimestamp)
                    currentrtptimestamp = packet.rtptimestamp
                    currentsamplertptimestamp = packet.rtptimestamp
                    firemediasamples(False)
                    fragmentlist.Clear()
                    fragmenttotalsize = 0
                    currentindicator = indicator
                    currentnalu = fragmentnalu
                    fragmentexpectingnewframe = False
                    fragmentexpectedsequenceex = packet.sequenceex + 1
                End If
                ' The fragment's data offset and length past the two header bytes are stored on
                ' the packet, so processfragmentednalu can copy it directly. E.g. payloadoffset 12
                ' and payloadsize 1000 give userdata1 14 and userdata2 998.
                packet.userdata1 = payloadoffset
                packet.userdata2 = packet.payloadsize - (payloadoffset - packet.payloadoffset)
                fragmenttotalsize += packet.userdata2
                ' Total reassembled size is capped at 20 MiB. Once the cap is hit, later
                ' continuations are refused until the next start fragment.
                If fragmenttotalsize > 20 * 1024 * 1024 Then
                    fragmentexpectingnewframe = True
                    Return ' discard
                End If
                fragmentlist.Add(packet)
                If fragmentstop Then
                    ' If every fragment carried only header bytes, there is no data to build a
                    ' sample.
                    If fragmenttotalsize = 0 Then
                        fragmentexpectingnewframe = True
                        Return ' discard
                    End If
                    processfragmentednalu(packet.ismarked)
                    fragmentexpectingnewframe = True
                End If
            Case Else
                Return ' discard invalid nalu range
        End Select
    End Sub
    ''' <summary>
    ''' Handles one unfragmented NAL unit. Parameter units are buffered, type 9 units are buffered
    ''' after committing the configuration, and slices (types 1 to 5) become samples.
    ''' </summary>
    Private Sub processcompactnalu(nalu As NALUType, data As Byte(), startindex As Integer, size As Integer, rtptimestamp As UInt32, ismarked As Boolean)
        Select Case nalu
            Case NALUType.NALUTSPS, NALUType.NALUTPPS
                ' The array starts zeroed, so setting byte 2 yields a 00 00 01 start code ahead of
                ' the copied unit.
                Dim nalubuffer(3 + size - 1) As Byte
                nalubuffer(2) = 1
                Buffer.BlockCopy(data, startindex, nalubuffer, 3, size)
                ' While the configuration is pending, SPS/PPS are also saved for
                ' commitconfigurationdata. If that list is over MAXNALUNITS, the unit is dropped
                ' from both lists.
                If h264configurationsize = 0 Then
                    If configurationnalulist.Count > MAXNALUNITS Then
                        Return ' discard
                    End If
                    configurationnalulist.Add(nalubuffer)
                    configurationtypelist.Add(nalu - 6)
                    configurationnalusize += nalubuffer.Length
                End If
                If h264configurationsize = -1 Then
                    Return ' discard
                End If
                ' No more than MAXNALUNITS parameter units wait for the next slice. Extra ones are
                ' dropped.
                If accnalulist.Count >= MAXNALUNITS Then
                    Return ' discard
                End If
                accnalulist.Add(nalubuffer)
                accnalusize += nalubuffer.Length
            ' Type 9 units commit the pending configuration like a slice does, but are then only
            ' buffered in front of the next slice.
            Case NALUType.NALUTPD
                If h264configurationsize = 0 Then
                    If configurationnalulist.Count <= 0 Then
                        Return ' discard
                    End If
                    commitconfigurationdata()
                End If
                If h264configurationsize = -1 Then
                    Return ' discard
                End If
                Dim nalubuffer(3 + size - 1) As Byte
                nalubuffer(2) = 1
                Buffer.BlockCopy(data, startindex, nalubuffer, 3, size)
                If accnalulist.Count >= MAXNALUNITS Then
                    Return ' discard
                End If
                accnalulist.Add(nalubuffer)
                accnalusize += nalubuffer.Length
            Case Else
                If h264configurationsize = 0 Then
                    If configurationnalulist.Count <= 0 Then
                        Return ' discard
                    End If
                    commitconfigurationdata()
                End If
                If h264configurationsize = -1 Then
                    Return ' discard
                End If
                ' SEI and types 10 to 23 are accepted above but produce no sample.
                If nalu > NALUType.NALUTIDRSLICE Then
                    Return ' discard
                End If
                Dim samplesubtype As SAMPLEVIDEOSUBTYPE = 23
                ' Start code plus unit. E.g. a 1000-byte non-IDR slice with nothing buffered gives
                ' 1003. An IDR slice adds room for the sync header: 4 + mediasize + 2 +
                ' configuration size.
                Dim samplesize As Integer = 3 + size
                If nalu = NALUType.NALUTIDRSLICE Then
                    samplesubtype = 21
                    samplesize += 4 + mediasize + 2 + h264configurationsize
                End If
                If accnalusize > 0 Then
                    samplesize += accnalusize
                End If
                Dim timestamp As Long, elapsedtimestamp As Long
                getrealtimestamps(rtptimestamp, timestamp, elapsedtimestamp)
                Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, samplesubtype, 0, samplesize, timestamp, elapsedtimestamp)
                sample.mp4offsetlist = New List(Of Integer)
                Dim offset As Integer = MediaSample.HEADERSIZE
                If samplesubtype = 21 Then
                    sample.InsertSyncHeader(offset, mediasize, mediadata, h264configurationsize, h264configurationdata)
                End If
                sample.rtptimestamp = rtptimestamp
                sample.videodataoffset = offset
                sample.videodatasize = sample.datasize - offset
                ' Updating the timestamp before calling firemediasamples(False) makes a new
                ' timestamp close the previous access unit even when no marker bit was seen.
                currentsamplertptimestamp = rtptimestamp
                firemediasamples(False)
                ' Buffered parameter units go in front of the slice, each with its offset
                ' recorded. The buffer is then cleared so they attach only once.
                If accnalusize > 0 Then
                    For i As Integer = 0 To accnalulist.Count - 1
                        Dim nalusize As Integer = accnalulist(i).Length
                        Buffer.BlockCopy(accnalulist(i), 0, sample.samplebuffer, offset, nalusize)
                        sample.mp4offsetlist.Add(offset)
                        offset += nalusize
                    Next
                    accnalulist.Clear()
                    accnalusize = 0
                End If
                sample.mp4offsetlist.Add(offset)
                sample.samplebuffer(offset) = 0
                sample.samplebuffer(offset + 1) = 0
                sample.samplebuffer(offset + 2) = 1
                offset += 3
                Buffer.BlockCopy(data, startindex, sample.samplebuffer, offset, size)
                ' More than 100 pending samples are dropped along with their size total, which
                ' bounds memory when marker bits never arrive.
                If samplequeue.Count > 100 Then
                    samplequeue.Clear()
                    sampledatasize = 0
                End If
                ' A marked sample ends the access unit. It is merged with any queued samples, or
                ' fired alone if nothing is queued.
                If ismarked Then
                    If samplequeue.Count > 0 Then
                        samplequeue.Enqueue(sample)
                        sampledatasize += sample.videodatasize
                        firemediasamples(True)
                    Else
                        firemediasample(sample)
                    End If
                Else
                    samplequeue.Enqueue(sample)
                    ' The first queued sample counts its full size because the merged sample
                    ' copies it whole. Later samples add only their video data.
                    If samplequeue.Count = 1 Then
                        sampledatasize += sample.datasize
                    Else
                        sampledatasize += sample.videodatasize
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds one sample from fragmentlist. Timestamps come from the start fragment, and types
    ''' above 5 are dropped.
    ''' </summary>
    Private Sub processfragmentednalu(ismarked As Boolean)
        If currentnalu > NALUType.NALUTIDRSLICE Then
            Return ' discard
        End If
        Dim samplesubtype As SAMPLEVIDEOSUBTYPE = 23
        ' Fragment bytes, plus a 3-byte start code, plus the one rebuilt NAL header byte.
        Dim samplesize As Integer = fragmenttotalsize + 3 + 1
        If currentnalu = NALUType.NALUTIDRSLICE Then
            samplesubtype = 21
            samplesize += 4 + mediasize + 2 + h264configurationsize
        End If
        If accnalusize > 0 Then
            samplesize += accnalusize
        End If
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, samplesubtype, 0, samplesize, currentabsolutetimestamp, currentrelativetimestamp)
        sample.mp4offsetlist = New List(Of Integer)
        Dim offset As Integer = MediaSample.HEADERSIZE
        If samplesubtype = 21 Then
            sample.InsertSyncHeader(offset, mediasize, mediadata, h264configurationsize, h264configurationdata)
        End If
        sample.rtptimestamp = currentrtptimestamp
        sample.videodataoffset = offset
        sample.videodatasize = sample.datasize - offset
        If accnalusize > 0 Then
            For i As Integer = 0 To accnalulist.Count - 1
                Dim nalusize As Integer = accnalulist(i).Length
                Buffer.BlockCopy(accnalulist(i), 0, sample.samplebuffer, offset, nalusize)
                sample.mp4offsetlist.Add(offset)
                offset += nalusize
            Next
            accnalulist.Clear()
            accnalusize = 0
        End If
        sample.mp4offsetlist.Add(offset)
        sample.samplebuffer(offset) = 0
        sample.samplebuffer(offset + 1) = 0
        sample.samplebuffer(offset + 2) = 1
        offset += 3
        ' Rebuilds the original NAL header from the indicator's top three bits and the saved type.
        ' E.g. indicator &H7C with type 5 gives &H60 Or 5 = &H65.
        Dim indicatornalu As Byte = currentindicator And Not &H1F
        indicatornalu = indicatornalu Or currentnalu
        sample.samplebuffer(offset) = indicatornalu
        offset += 1
        For i As Integer = 0 To fragmentlist.Count - 1
            Buffer.BlockCopy(fragmentlist(i).packetdata, fragmentlist(i).userdata1, sample.samplebuffer, offset, fragmentlist(i).userdata2)
            offset += fragmentlist(i).userdata2
        Next
        If samplequeue.Count > 100 Then
            samplequeue.Clear()
            sampledatasize = 0
        End If
        If ismarked Then
            If samplequeue.Count > 0 Then
                samplequeue.Enqueue(sample)
                sampledatasize += sample.videodatasize
                firemediasamples(True)
            Else
                firemediasample(sample)
            End If
        Else
            samplequeue.Enqueue(sample)
            If samplequeue.Count = 1 Then
                sampledatasize += sample.datasize
            Else
                sampledatasize += sample.videodatasize
            End If
        End If
    End Sub
    ''' <summary>
    ''' Joins queued samples into one. Without force, it waits while the head sample has the same
    ''' RTP timestamp as currentsamplertptimestamp.
    ''' </summary>
    Private Sub firemediasamples(force As Boolean)
        If samplequeue.Count = 0 Then
            Return
        End If
        Dim peeksample As MediaSample = samplequeue.Peek()
        If Not force AndAlso currentsamplertptimestamp = peeksample.rtptimestamp Then
            Return
        End If
        If samplequeue.Count = 1 Then
            firemediasample(samplequeue.Dequeue())
            sampledatasize = 0
            Return
        End If
        ' The merged sample is sized from sampledatasize and starts as a copy of the head sample's
        ' fields.
        Dim maxsample As MediaSample = MediaSample.FromSample(peeksample)
        maxsample.datasize = sampledatasize
        maxsample.mediasize = sampledatasize
        maxsample.encryptsize = sampledatasize
        maxsample.samplebuffer = New Byte(sampledatasize - 1) {}
        Dim count As Integer = 0
        Dim offset As Integer = 0
        For Each sample As MediaSample In samplequeue
            If count = 0 Then
                ' The head sample's offset list object is reused, so the offsets appended below
                ' also appear in that list.
                maxsample.mp4offsetlist = sample.mp4offsetlist
                Buffer.BlockCopy(sample.samplebuffer, 0, maxsample.samplebuffer, 0, sample.datasize)
                ' The merged total size is written into bytes 14 to 17 of the copied header.
                Buffer.BlockCopy(BitConverter.GetBytes(sampledatasize), 0, maxsample.samplebuffer, 14, 4)
                offset += sample.datasize
            Else
                For i As Integer = 0 To sample.mp4offsetlist.Count - 1
                    ' Offsets are shifted from the sample's own buffer to the merged buffer. E.g.
                    ' first datasize 500, videodataoffset 40 and offsets 40 and 60 map to 500 and
                    ' 520.
                    maxsample.mp4offsetlist.Add(sample.mp4offsetlist(i) - sample.videodataoffset + offset)
                Next
                Buffer.BlockCopy(sample.samplebuffer, sample.videodataoffset, maxsample.samplebuffer, offset, sample.videodatasize)
                offset += sample.videodatasize
            End If
            count += 1
        Next
        firemediasample(maxsample)
        sampledatasize = 0
        samplequeue.Clear()
    End Sub
    ''' <summary>
    ''' Joins the out-of-band SPS units and then the PPS units, each behind a 00 00 01 start code.
    ''' The first pass sizes the buffer, e.g. a 20-byte SPS and 4-byte PPS give 3+20+3+4 = 30. If
    ''' both lists are empty, the size is 0, so the configuration stays pending and is taken from
    ''' in-band units.
    ''' </summary>
    Private Sub generateconfigurationdata(spslist As List(Of Byte()), ppslist As List(Of Byte()))
        Dim size As Integer
        For i As Integer = 0 To spslist.Count - 1
            size += 3 + spslist(i).Length
        Next
        For i As Integer = 0 To ppslist.Count - 1
            size += 3 + ppslist(i).Length
        Next
        h264configurationsize = size
        h264configurationdata = New Byte(h264configurationsize - 1) {}
        Dim offset As Integer
        For i As Integer = 0 To spslist.Count - 1
            h264configurationdata(offset) = 0
            h264configurationdata(offset + 1) = 0
            h264configurationdata(offset + 2) = 1
            offset += 3
            size = spslist(i).Length
            Buffer.BlockCopy(spslist(i), 0, h264configurationdata, offset, size)
            offset += size
        Next
        For i As Integer = 0 To ppslist.Count - 1
            h264configurationdata(offset) = 0
            h264configurationdata(offset + 1) = 0
            h264configurationdata(offset + 2) = 1
            offset += 3
            size = ppslist(i).Length
            Buffer.BlockCopy(ppslist(i), 0, h264configurationdata, offset, size)
            offset += size
        Next
    End Sub
    ''' <summary>
    ''' Called once, at the first non-parameter unit. It joins the collected units, which already
    ''' carry start codes. It then parses the first SPS without its start code to get the frame
    ''' size. A missing SPS, a FormatException or a non-positive size sets -1, and nothing resets
    ''' that value, so later slices and fragments are discarded.
    ''' </summary>
    Private Sub commitconfigurationdata()
        h264configurationdata = New Byte(configurationnalusize - 1) {}
        h264configurationsize = configurationnalusize
        Dim spsbytes As Byte() = Nothing
        Dim offset As Integer
        For i As Integer = 0 To configurationnalulist.Count - 1
            Dim nalusize As Integer = configurationnalulist(i).Length
            Buffer.BlockCopy(configurationnalulist(i), 0, h264configurationdata, offset, nalusize)
            offset += nalusize
            ' Type code 1 marks an SPS (7 - 6). Only the first SPS is used for dimensions.
            If configurationtypelist(i) = 1 AndAlso spsbytes Is Nothing Then
                spsbytes = New Byte(nalusize - 3 - 1) {}
                Buffer.BlockCopy(configurationnalulist(i), 3, spsbytes, 0, nalusize - 3)
            End If
        Next
        If spsbytes Is Nothing OrElse spsbytes.Length = 0 Then
            h264configurationsize = -1
            Return
        End If
        Dim parsersps As VideoH264SPS = New VideoH264SPS(spsbytes)
        Try
            parsersps.Parse()
        Catch ex As FormatException
            h264configurationsize = -1
            Return
        End Try
        Dim videosize As IntSize = parsersps.GetVideoSize()
        If videosize.width < 1 OrElse videosize.height < 1 Then
            h264configurationsize = -1
            Return
        End If
        videowidth = videosize.width
        videoheight = videosize.height
        ' Rebuilds the media type data for the sync header that IDR samples carry.
        mediasize = CommonShared.CreateShortMediaTypeData(mediadata, SAMPLEVIDEOTYPE.H264, videowidth, videoheight)
    End Sub
End Class
