' Turns an RTP stream carrying H.265 video into MediaSample objects, one per access unit.
' processrtppacket unpacks single NAL unit packets, aggregation packets (type 48) and
' fragmentation units (type 49). Single units go to processcompactnalu; fragments are collected in
' fragmentlist and rebuilt by processfragmentednalu once the end fragment arrives. In-band
' parameter sets and SEI units wait in accnalulist and are prefixed to the next video sample.
' Before the first video NAL, the collected VPS/SPS/PPS are committed into the configuration block
' that every key sample carries. Samples sharing an RTP timestamp wait in samplequeue, and
' firemediasamples merges them into one sample when the marker bit or a new timestamp arrives.
Imports belnotec
Imports dalbemex
Public Class VideoH265Receiver
    Inherits RTPReceiver

    ''' <summary>
    ''' RTP clock rate in Hz passed to the base class; 90000 is the usual rate for video payloads.
    ''' </summary>
    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
    ''' <summary>
    ''' Upper bound on a single RTP payload; larger or smaller-than-header payloads are ignored
    ''' entirely by processrtppacket.
    ''' </summary>
    Private Const PAYLOADMAXSIZE As Integer = 10485760
    ''' <summary>
    ''' Caps how many NAL units are kept in the pre-commit configuration list and in the per-frame
    ''' accumulation list.
    ''' </summary>
    Private Const MAXNALUNITS As Integer = 10

    ''' <summary>
    ''' In-band VPS/SPS/PPS collected before configuration is committed, each stored as a 00 00 01
    ''' start code, two-byte NAL header and payload.
    ''' </summary>
    Private configurationnalulist As New List(Of Byte())
    ''' <summary>
    ''' Parallel to configurationnalulist: 0 for VPS, 1 for SPS, 2 for PPS, taken from
    ''' isnalnonvclusable.
    ''' </summary>
    Private configurationtypelist As New List(Of Integer)
    ''' <summary>
    ''' Running byte total of configurationnalulist, used as the size of the committed configuration
    ''' block.
    ''' </summary>
    Private configurationnalusize As Integer
    'not actually configuration, but accumulated to build up initial packets when a frame comes
    Private accnalulist As New List(Of Byte())
    ''' <summary>
    ''' Running byte total of accnalulist; it is added to the next sample's size and reset to 0 once
    ''' those units are written.
    ''' </summary>
    Private accnalusize As Integer

    ''' <summary>
    ''' Concatenated parameter sets inserted into every key sample through InsertSyncHeader.
    ''' </summary>
    Private h265configurationdata As Byte()
    ''' <summary>
    ''' Acts as a state flag as well as a size: 0 means not yet committed, -1 means commit failed so
    ''' video is dropped, and a positive value means ready. Nothing in this class resets it from -1.
    ''' </summary>
    Private h265configurationsize As Integer
    ''' <summary>
    ''' Short media type block built from width and height; mediasize is its length and is reserved
    ''' in each key sample.
    ''' </summary>
    Private mediadata As Byte()
    Private mediasize As Integer
    Private videowidth As Integer
    Private videoheight As Integer

    ''' <summary>
    ''' Fragmentation-unit packets of the NAL currently being reassembled; each packet's
    ''' userdata1/userdata2 hold the offset and length of its fragment bytes.
    ''' </summary>
    Private fragmentlist As New List(Of RTPPacket)
    Private fragmenttotalsize As Integer
    ''' <summary>
    ''' True whenever a fragment run is broken or finished, so continuation fragments are dropped
    ''' until the next start fragment.
    ''' </summary>
    Private fragmentexpectingnewframe As Boolean = True
    ''' <summary>
    ''' Extended sequence number the next continuation fragment must carry; any gap abandons the
    ''' NAL.
    ''' </summary>
    Private fragmentexpectedsequenceex As Long

    ''' <summary>
    ''' Timestamps captured at the start fragment and used for the rebuilt sample, since later
    ''' fragments are not re-timed.
    ''' </summary>
    Private currentabsolutetimestamp As Long
    Private currentrelativetimestamp As Long
    Private currentrtptimestamp As UInt32
    ''' <summary>
    ''' Full two-byte payload header of the start fragment; continuation fragments must match it
    ''' exactly.
    ''' </summary>
    Private currentheader As Integer
    Private currentnalu As Integer
    ''' <summary>
    ''' RTP timestamp of the sample about to be queued; firemediasamples compares it with the queue
    ''' head to detect a new access unit.
    ''' </summary>
    Private currentsamplertptimestamp As UInt32
    ''' <summary>
    ''' Samples of one access unit waiting to be merged; sampledatasize is the size of the merged
    ''' buffer they will form.
    ''' </summary>
    Private samplequeue As New Queue(Of MediaSample)
    Private sampledatasize As Integer

    Public Sub New(ByVal timer As MainTimer, ByVal state As MainRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal udpport As Integer, ByVal dynamicpayload As Integer, ByVal vpslist As List(Of Byte()), ByVal spslist As List(Of Byte()), ByVal ppslist As List(Of Byte()), ByVal width As Integer, ByVal height As Integer, ByVal initialclocktimestamp As Long)
        ' The value 20 is passed through unchanged to the base receiver.
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADDEFAULTRTPFREQUENCY, initialclocktimestamp)
        ' A positive width means parameter sets and dimensions were supplied up front, so
        ' configuration is ready before any in-band SPS arrives. If all three lists are empty the
        ' size stays 0 and in-band collection still happens.
        If (width > 0) Then
            Me.generateconfigurationdata(vpslist, spslist, ppslist)
            Me.videowidth = width
            Me.videoheight = height
            Me.mediasize = CommonShared.CreateShortMediaTypeData(Me.mediadata, SAMPLEVIDEOTYPE.H265, Me.videowidth, Me.videoheight)
        End If
    End Sub

    Protected Overrides Sub processrtppacket(ByVal packet As RTPReceiver.RTPPacket)
        ' Two bytes is the minimum because every H.265 RTP payload starts with a two-byte NAL unit
        ' header.
        If (packet.payloadsize >= 2 AndAlso packet.payloadsize <= VideoH265Receiver.PAYLOADMAXSIZE) Then
            Dim cp As Integer = packet.payloadoffset
            Dim hdrval As Integer = BitHelper.Convert2(packet.packetdata, cp)
            ' The six-bit type sits in bits 9 to 14 of the header (shift binds tighter than And),
            ' e.g. header 0x6201 gives (0x6201 >> 9) And 63 = 49.
            Dim nalutype As Integer = hdrval >> 9 And 63
            ' Any packet that is not a fragment ends a pending fragment run, so a half-built NAL
            ' is abandoned rather than mixed with other data.
            If (nalutype <> 49) Then Me.fragmentexpectingnewframe = True
            cp += 2
            Select Case nalutype
                Case 0 To 40 '0-40, all valid
                    ' Types 0 to 40 arrive as one whole NAL unit; the payload after the two-byte
                    ' header is passed on together with the marker bit.
                    Me.processcompactnalu(nalutype, hdrval, packet.packetdata, cp, packet.payloadsize - 2, packet.rtptimestamp, packet.ismarked)
                Case 48
                    ' Aggregation packet: after the outer header come repeated pairs of a two-byte
                    ' size and a NAL unit of that size, which must fill the payload exactly.
                    Do
                        ' Stops if fewer than two bytes remain for the next size field.
                        If (packet.payloadsize < cp - packet.payloadoffset + 2) Then Exit Do
                        Dim aggrnalusize As Integer = BitHelper.Convert2(packet.packetdata, cp)
                        cp += 2

                        ' A unit must hold at least its own two-byte header and must not run past
                        ' the payload end; otherwise the rest of the packet is discarded.
                        If (aggrnalusize < 2 OrElse packet.payloadsize < cp - packet.payloadoffset + aggrnalusize) Then Exit Do
                        Dim aggrhdrval As Integer = BitHelper.Convert2(packet.packetdata, cp)
                        Dim aggrnalutype As Integer = aggrhdrval >> 9 And 63
                        If (aggrnalutype > 40) Then Exit Do
                        ' Only the unit ending exactly at the payload end inherits the marker bit,
                        ' so earlier units in the packet do not close the access unit.
                        Me.processcompactnalu(aggrnalutype, aggrhdrval, packet.packetdata, cp + 2, aggrnalusize - 2, packet.rtptimestamp, packet.ismarked AndAlso cp + aggrnalusize = packet.payloadoffset + packet.payloadsize)
                        cp += aggrnalusize
                    Loop Until cp = packet.payloadoffset + packet.payloadsize
                ' Fragmentation unit: a one-byte FU header follows the payload header, carrying
                ' start bit, end bit and the original NAL type.
                Case 49
                    ' Fragments need committed configuration first; with nothing collected yet the
                    ' packet is dropped.
                    If (Me.h265configurationsize = 0) Then
                        If (Me.configurationnalulist.Count <= 0) Then Exit Sub
                        Me.commitconfigurationdata()
                    End If
                    If (Me.h265configurationsize = -1) Then Exit Sub

                    ' At least the FU header byte must be present after the payload header.
                    If (packet.payloadsize < cp - packet.payloadoffset + 1) Then
                        Me.fragmentexpectingnewframe = True
                        Exit Sub
                    End If
                    Dim fuhdrval As Byte = packet.packetdata(cp)
                    cp += 1

                    Dim isfragstart As Boolean = fuhdrval >> 7 = 1
                    Dim isfragend As Boolean = ((fuhdrval >> 6) And 1) = 1
                    Dim fragnalu As Integer = fuhdrval And 63
                    ' AndAlso binds tighter than OrElse: a fragment flagged as both start and end,
                    ' or any non-VCL/reserved type above 40, is rejected.
                    If (isfragstart AndAlso isfragend OrElse fragnalu > 40) Then
                        Me.fragmentexpectingnewframe = True
                        Exit Sub
                    End If

                    ' Continuation fragments are only useful after a valid start, so they are
                    ' skipped while waiting for one.
                    If (Me.fragmentexpectingnewframe AndAlso Not isfragstart) Then Exit Sub

                    If (isfragstart) Then
                        ' The start fragment fixes the sample's timestamps, and queued samples
                        ' from a previous timestamp are flushed before the new NAL is built.
                        Me.getrealtimestamps(packet.rtptimestamp, Me.currentabsolutetimestamp, Me.currentrelativetimestamp)
                        Me.currentrtptimestamp = packet.rtptimestamp
                        Me.currentsamplertptimestamp = packet.rtptimestamp
                        Me.firemediasamples(False)
                        Me.fragmentlist.Clear()
                        Me.fragmenttotalsize = 0
                        Me.currentheader = hdrval
                        Me.currentnalu = fragnalu
                        Me.fragmentexpectingnewframe = False
                        ' Sequence numbers must then run start+1, start+2, and so on, for every
                        ' later fragment.
                        Me.fragmentexpectedsequenceex = packet.sequenceex + 1
                    Else
                        'compare header types of segments - they must be the same in a single frame
                        If (Me.currentheader <> hdrval) Then
                            Me.fragmentexpectingnewframe = True
                            Exit Sub
                        End If
                        If (Me.currentnalu <> fragnalu) Then
                            Me.fragmentexpectingnewframe = True
                            Exit Sub
                        End If

                        'check sequence delivery
                        If (packet.sequenceex <> Me.fragmentexpectedsequenceex) Then
                            Me.fragmentexpectingnewframe = True
                            Exit Sub
                        End If
                        Me.fragmentexpectedsequenceex = packet.sequenceex + 1
                    End If

                    'save the segment data for later (data->userdata1->length->userdata2)
                    packet.userdata1 = cp
                    packet.userdata2 = packet.payloadsize - (cp - packet.payloadoffset)
                    Me.fragmenttotalsize += packet.userdata2

                    ' Caps a reassembled NAL at 20 MiB; exceeding it abandons the run.
                    If (Me.fragmenttotalsize > 1024 * 1024 * 20) Then
                        Me.fragmentexpectingnewframe = True
                        Exit Sub
                    End If
                    Me.fragmentlist.Add(packet)

                    If (isfragend) Then
                        ' A run whose fragments carried no bytes at all is discarded.
                        If (Me.fragmenttotalsize = 0) Then
                            Me.fragmentexpectingnewframe = True
                            Exit Sub
                        End If
                        Me.processfragmentednalu(packet.ismarked)

                        ' Reassembly is complete, so the next packet must again be a start
                        ' fragment.
                        Me.fragmentexpectingnewframe = True
                    End If
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Handles one whole NAL unit, either from a single-unit packet or from inside an aggregation
    ''' packet. Parameter sets and SEI are stored for later; VCL units become samples.
    ''' </summary>
    Private Sub processcompactnalu(ByVal naltype As Integer, ByVal nalheader As Integer, ByVal data As Byte(), ByVal startindex As Integer, ByVal nalsize As Integer, ByVal rtptimestamp As UInt32, ByVal ismarked As Boolean)
        Dim nalutype As NALUType = CType(naltype, NALUType)
        Dim configuration As Integer
        If (Me.isnalnonvclusable(nalutype, configuration)) Then
            'vps, sps, pps, etc
            If (configuration >= 0) Then
                'configuration data
                Dim configpacket As Byte() = New Byte(4 + nalsize) {}
                configpacket(2) = 1
                BitHelper.ConvertBack2(configpacket, 3, nalheader)
                Buffer.BlockCopy(data, startindex, configpacket, 5, nalsize)
                If (Me.h265configurationsize = 0) Then
                    'pre-init only, ignore after initialization
                    If (Me.configurationnalulist.Count > VideoH265Receiver.MAXNALUNITS) Then Exit Sub
                    'configuration type (0 vps, 1 sps, 2 pps)
                    Me.configurationnalulist.Add(configpacket)
                    Me.configurationtypelist.Add(configuration)
                    Me.configurationnalusize += configpacket.Length
                End If
                ' Parameter sets are also repeated in front of the next video NAL unless
                ' configuration failed.
                If (Me.h265configurationsize <> -1) Then
                    'add to the next frame
                    If (Me.accnalulist.Count < VideoH265Receiver.MAXNALUNITS) Then
                        Me.accnalulist.Add(configpacket)
                        Me.accnalusize += configpacket.Length
                    End If
                End If
            Else
                'non-config data
                If (Me.h265configurationsize = 0) Then
                    If (Me.configurationnalulist.Count <= 0) Then Exit Sub
                    Me.commitconfigurationdata()
                End If
                If (Me.h265configurationsize = -1) Then Exit Sub
                Dim datapacket As Byte() = New Byte(4 + nalsize) {}
                datapacket(2) = 1
                BitHelper.ConvertBack2(datapacket, 3, nalheader)
                Buffer.BlockCopy(data, startindex, datapacket, 5, nalsize)
                If (Me.accnalulist.Count < VideoH265Receiver.MAXNALUNITS) Then
                    'add to the next frame together with other nal units
                    Me.accnalulist.Add(datapacket)
                    Me.accnalusize += datapacket.Length
                End If
            End If
        Else
            ' Every non-usable type reaches here, including AUD, EOS, EOB and filler; they still
            ' trigger the commit but then fail both VCL checks and are dropped.
            If (Me.h265configurationsize = 0) Then
                If (Me.configurationnalulist.Count <= 0) Then Exit Sub
                Me.commitconfigurationdata()
            End If
            If (Me.h265configurationsize = -1) Then Exit Sub

            Dim subtype As SAMPLEVIDEOSUBTYPE
            If (Me.isnalvclirap(nalutype)) Then
                'key sample with config data
                subtype = SAMPLEVIDEOSUBTYPE.H265KEY
            ElseIf (Me.isnalvclnonirap(nalutype)) Then
                'non-key sample
                subtype = SAMPLEVIDEOSUBTYPE.H265OTHER
            Else
                ' Reserved VCL types 10-15 and 22-31 produce no sample.
                Exit Sub
            End If
            Dim samplesize As Integer
            ' Five bytes cover the three-byte start code and two-byte NAL header; key samples also
            ' reserve the sync header, e.g. mediasize 20 and configuration 80 add 4 + 20 + 2 + 80
            ' = 106 bytes.
            samplesize = 5 + nalsize
            If (subtype = SAMPLEVIDEOSUBTYPE.H265KEY) Then samplesize += (4 + Me.mediasize + 2 + Me.h265configurationsize) 'always insert mediatype and configuration data
            If (Me.accnalusize > 0) Then samplesize += Me.accnalusize

            Dim absolutetimestamp As Long
            Dim relativetimestamp As Long
            Me.getrealtimestamps(rtptimestamp, absolutetimestamp, relativetimestamp)
            Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, subtype, 0, samplesize, absolutetimestamp, relativetimestamp)
            sample.mp4offsetlist = New List(Of Integer)
            Dim writeposition As Integer = MediaSample.HEADERSIZE
            If (subtype = SAMPLEVIDEOSUBTYPE.H265KEY) Then
                ' The position after this call is recorded as videodataoffset, so everything from
                ' there on is video data that firemediasamples may append to a merged sample.
                sample.InsertSyncHeader(writeposition, Me.mediasize, Me.mediadata, Me.h265configurationsize, Me.h265configurationdata)
            End If
            sample.rtptimestamp = rtptimestamp
            sample.videodataoffset = writeposition
            sample.videodatasize = sample.datasize - writeposition

            ' Queued samples are flushed before this sample is queued when their timestamp
            ' differs, keeping each access unit separate.
            Me.currentsamplertptimestamp = rtptimestamp
            Me.firemediasamples(False)

            'add accumulated config/info data
            If (Me.accnalusize > 0) Then
                ' Each accumulated unit is written in arrival order with its offset recorded, so a
                ' consumer can locate every NAL inside the buffer.
                For i As Integer = 0 To Me.accnalulist.Count - 1
                    Dim configsize As Integer = Me.accnalulist(i).Length
                    Buffer.BlockCopy(Me.accnalulist(i), 0, sample.samplebuffer, writeposition, configsize)
                    sample.mp4offsetlist.Add(writeposition)
                    writeposition += configsize
                Next
                Me.accnalulist.Clear()
                Me.accnalusize = 0
            End If

            'add nal
            sample.mp4offsetlist.Add(writeposition)
            sample.samplebuffer(writeposition) = 0
            sample.samplebuffer(writeposition + 1) = 0
            sample.samplebuffer(writeposition + 2) = 1
            writeposition += 3
            BitHelper.ConvertBack2(sample.samplebuffer, writeposition, nalheader)
            writeposition += 2

            Buffer.BlockCopy(data, startindex, sample.samplebuffer, writeposition, nalsize)

            ' If markers never arrive the queue would grow without bound, so more than 100 waiting
            ' samples are discarded together.
            If (Me.samplequeue.Count > 100) Then
                Me.samplequeue.Clear()
                Me.sampledatasize = 0
            End If

            ' A marked sample completes the access unit: it is merged with any queued slices, or
            ' fired directly if it stands alone.
            If (ismarked) Then
                If (Me.samplequeue.Count > 0) Then
                    Me.samplequeue.Enqueue(sample)
                    Me.sampledatasize += sample.videodatasize
                    Me.firemediasamples(True)
                Else
                    Me.firemediasample(sample)
                End If
            Else
                Me.samplequeue.Enqueue(sample)
                ' The first queued sample contributes its whole buffer, header and sync data
                ' included, while later ones add only their video bytes. E.g. 1200 then 500 gives
                ' a merged size of 1700.
                If (Me.samplequeue.Count = 1) Then
                    Me.sampledatasize += sample.datasize
                Else
                    Me.sampledatasize += sample.videodatasize
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds one sample from the completed fragment run using the state saved at the start
    ''' fragment; queued samples were already flushed then, so no flush is done here.
    ''' </summary>
    Private Sub processfragmentednalu(ByVal ismarked As Boolean)
        'reconstruct nal from segments
        Dim nalutype As NALUType = CType(Me.currentnalu, NALUType)

        Dim subtype As SAMPLEVIDEOSUBTYPE
        If (Me.isnalvclirap(nalutype)) Then
            subtype = SAMPLEVIDEOSUBTYPE.H265KEY
        ElseIf (Me.isnalvclnonirap(nalutype)) Then
            subtype = SAMPLEVIDEOSUBTYPE.H265OTHER
        Else
            ' A fragmented non-VCL or reserved type yields no sample, and accnalulist is kept for
            ' the next one.
            Exit Sub
        End If
        Dim samplesize As Integer
        ' fragmenttotalsize holds only fragment bytes, so five bytes are added for the start code
        ' and the rebuilt NAL header.
        samplesize = 5 + Me.fragmenttotalsize
        If (subtype = SAMPLEVIDEOSUBTYPE.H265KEY) Then samplesize += (4 + Me.mediasize + 2 + Me.h265configurationsize) 'always insert mediatype and configuration data
        If (Me.accnalusize > 0) Then samplesize += Me.accnalusize

        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, subtype, 0, samplesize, Me.currentabsolutetimestamp, Me.currentrelativetimestamp)
        sample.mp4offsetlist = New List(Of Integer)
        Dim writeposition As Integer = MediaSample.HEADERSIZE
        If (subtype = SAMPLEVIDEOSUBTYPE.H265KEY) Then
            sample.InsertSyncHeader(writeposition, Me.mediasize, Me.mediadata, Me.h265configurationsize, Me.h265configurationdata)
        End If
        sample.rtptimestamp = Me.currentrtptimestamp
        sample.videodataoffset = writeposition
        sample.videodatasize = sample.datasize - writeposition
        'add accumulated config/info data
        If (Me.accnalusize > 0) Then
            For i As Integer = 0 To Me.accnalulist.Count - 1
                Dim configsize As Integer = Me.accnalulist(i).Length
                Buffer.BlockCopy(Me.accnalulist(i), 0, sample.samplebuffer, writeposition, configsize)
                sample.mp4offsetlist.Add(writeposition)
                writeposition += configsize
            Next
            Me.accnalulist.Clear()
            Me.accnalusize = 0
        End If
        'add nal
        sample.mp4offsetlist.Add(writeposition)
        sample.samplebuffer(writeposition) = 0
        sample.samplebuffer(writeposition + 1) = 0
        sample.samplebuffer(writeposition + 2) = 1
        writeposition += 3
        Dim hdr As Integer = Me.currentheader
        ' &H81FF keeps bit 15 and bits 0-8; e.g. header 0x6201 (type 49) with original type 19
        ' becomes 0x0001 Or 0x2600 = 0x2601.
        hdr = hdr And &H81FF 'keep forbidden bit, layer id and tid, clear the fragment nal type
        hdr = hdr Or (Me.currentnalu << 9) 'put the original nal type back
        BitHelper.ConvertBack2(sample.samplebuffer, writeposition, hdr)
        writeposition += 2
        'insert video segments
        For i As Integer = 0 To Me.fragmentlist.Count - 1
            ' Fragments are copied back to back in arrival order; sequence checks during
            ' collection keep them contiguous.
            Buffer.BlockCopy(Me.fragmentlist(i).packetdata, Me.fragmentlist(i).userdata1, sample.samplebuffer, writeposition, Me.fragmentlist(i).userdata2)
            writeposition += Me.fragmentlist(i).userdata2
        Next

        ' Same queue limit and marker handling as processcompactnalu, so fragmented and whole NALs
        ' merge into one access unit the same way.
        If (Me.samplequeue.Count > 100) Then
            Me.samplequeue.Clear()
            Me.sampledatasize = 0
        End If

        If (ismarked) Then
            If (Me.samplequeue.Count > 0) Then
                Me.samplequeue.Enqueue(sample)
                Me.sampledatasize += sample.videodatasize
                Me.firemediasamples(True)
            Else
                Me.firemediasample(sample)
            End If
        Else
            Me.samplequeue.Enqueue(sample)
            If (Me.samplequeue.Count = 1) Then
                Me.sampledatasize += sample.datasize
            Else
                Me.sampledatasize += sample.videodatasize
            End If
        End If
    End Sub

    ''' <summary>
    ''' Emits queued samples either on force or when the queue head's RTP timestamp differs from
    ''' currentsamplertptimestamp, i.e. a new access unit has begun. Several queued samples are
    ''' merged into one.
    ''' </summary>
    Private Sub firemediasamples(ByVal force As Boolean)
        If (Me.samplequeue.Count = 0) Then Exit Sub
        Dim prevsample As MediaSample = Me.samplequeue.Peek()
        If (force OrElse Me.currentsamplertptimestamp <> prevsample.rtptimestamp) Then
            'need to fire samples in queue
            If (Me.samplequeue.Count = 1) Then
                'fire first sample
                Me.firemediasample(Me.samplequeue.Dequeue())
            Else
                ' The merged sample copies the first queued sample's properties and gets a buffer
                ' of exactly sampledatasize bytes.
                Dim fullsample As MediaSample = MediaSample.FromSample(prevsample)
                fullsample.datasize = Me.sampledatasize
                fullsample.mediasize = Me.sampledatasize
                fullsample.encryptsize = Me.sampledatasize
                fullsample.samplebuffer = New Byte(Me.sampledatasize - 1) {}
                Dim index As Integer = 0
                Dim w As Integer = 0
                For Each sample As MediaSample In Me.samplequeue
                    If (w = 0) Then
                        ' The first sample's own offset list object is reused and extended with
                        ' the later samples' offsets.
                        fullsample.mp4offsetlist = sample.mp4offsetlist
                        Buffer.BlockCopy(sample.samplebuffer, 0, fullsample.samplebuffer, 0, sample.datasize)
                        'renew the total size in the header
                        Buffer.BlockCopy(BitConverter.GetBytes(Me.sampledatasize), 0, fullsample.samplebuffer, 14, 4)
                        index += sample.datasize
                    Else
                        For i As Integer = 0 To sample.mp4offsetlist.Count - 1
                            ' Offsets are rebased from the source buffer to the merged one, e.g.
                            ' offset 60 with videodataoffset 60 and index 1000 becomes 1000.
                            fullsample.mp4offsetlist.Add(sample.mp4offsetlist(i) - sample.videodataoffset + index)
                        Next
                        Buffer.BlockCopy(sample.samplebuffer, sample.videodataoffset, fullsample.samplebuffer, index, sample.videodatasize)
                        index += sample.videodatasize
                    End If
                    w += 1
                Next
                Me.firemediasample(fullsample)
                Me.samplequeue.Clear()
            End If
            ' Reset on both paths so the next access unit starts counting from zero.
            Me.sampledatasize = 0
        End If
    End Sub

    ''' <summary>
    ''' Non-IRAP video types are 0 to 9 (TRAIL through RASL_R); reserved types 10-15 are excluded.
    ''' </summary>
    Private Function isnalvclnonirap(ByVal naltype As NALUType) As Boolean
        Return (naltype <= VideoH265Receiver.NALUType.RASL_R)
    End Function

    ''' <summary>
    ''' IRAP types 16 to 21 (BLA, IDR, CRA) are the key samples that carry the configuration block.
    ''' </summary>
    Private Function isnalvclirap(ByVal naltype As NALUType) As Boolean
        Return (naltype >= VideoH265Receiver.NALUType.BLA_W_LP AndAlso naltype <= VideoH265Receiver.NALUType.CRA_NUT)
    End Function

    ''' <summary>
    ''' Returns True for units worth keeping: VPS/SPS/PPS set configuration to 0, 1 or 2 (type minus
    ''' 32), and prefix or suffix SEI set it to -1. Below 32 the ByRef value is left untouched.
    ''' </summary>
    Private Function isnalnonvclusable(ByVal naltype As NALUType, ByRef configuration As Integer) As Boolean
        If (naltype < 32) Then Return False
        Select Case naltype
            Case NALUType.VPS_NUT, NALUType.SPS_NUT, NALUType.PPS_NUT
                configuration = naltype - 32
                Return True
            Case 39, 40
                'SEI message
                configuration = -1
                Return True
            Case Else
                'AUD_NUT & ending units, not needed
                Return False
        End Select
    End Function

    'configuration data is transmitted to the handler and requires to be passed in a configuration format
    Private Sub generateconfigurationdata(ByVal vpslist As List(Of Byte()), ByVal spslist As List(Of Byte()), ByVal ppslist As List(Of Byte()))
        ' First pass sizes the block; each entry adds 3 bytes of start code, e.g. entries of 24,
        ' 40 and 7 bytes give 27 + 43 + 10 = 80.
        Dim totallen As Integer
        Dim len As Integer
        Dim i As Integer
        For i = 0 To vpslist.Count - 1
            totallen += (3 + vpslist(i).Length)
        Next
        For i = 0 To spslist.Count - 1
            totallen += (3 + spslist(i).Length)
        Next
        For i = 0 To ppslist.Count - 1
            totallen += (3 + ppslist(i).Length)
        Next
        Me.h265configurationsize = totallen
        Me.h265configurationdata = New Byte(Me.h265configurationsize - 1) {}
        Dim index As Integer = 0
        ' Second pass writes VPS, then SPS, then PPS, each behind a 00 00 01 start code and copied
        ' as given.
        For i = 0 To vpslist.Count - 1
            Me.h265configurationdata(index) = 0
            Me.h265configurationdata(index + 1) = 0
            Me.h265configurationdata(index + 2) = 1
            index += 3
            len = vpslist(i).Length
            Buffer.BlockCopy(vpslist(i), 0, Me.h265configurationdata, index, len)
            index += len
        Next
        For i = 0 To spslist.Count - 1
            Me.h265configurationdata(index) = 0
            Me.h265configurationdata(index + 1) = 0
            Me.h265configurationdata(index + 2) = 1
            index += 3
            len = spslist(i).Length
            Buffer.BlockCopy(spslist(i), 0, Me.h265configurationdata, index, len)
            index += len
        Next
        For i = 0 To ppslist.Count - 1
            Me.h265configurationdata(index) = 0
            Me.h265configurationdata(index + 1) = 0
            Me.h265configurationdata(index + 2) = 1
            index += 3
            len = ppslist(i).Length
            Buffer.BlockCopy(ppslist(i), 0, Me.h265configurationdata, index, len)
            index += len
        Next
    End Sub

    ''' <summary>
    ''' Concatenates collected in-band parameter sets into the configuration block and derives
    ''' dimensions from the first SPS. Any failure marks the size -1, which stops all later video
    ''' output.
    ''' </summary>
    Private Sub commitconfigurationdata()
        Me.h265configurationdata = New Byte(Me.configurationnalusize - 1) {}
        Me.h265configurationsize = Me.configurationnalusize
        Dim configseqdata As Byte() = Nothing
        Dim writeoffset As Integer
        For i As Integer = 0 To Me.configurationnalulist.Count - 1
            Dim configpsssize As Integer = Me.configurationnalulist(i).Length
            Buffer.BlockCopy(Me.configurationnalulist(i), 0, Me.h265configurationdata, writeoffset, configpsssize)
            writeoffset += configpsssize
            ' Only the first SPS is parsed; later ones are still copied into the block.
            If (Me.configurationtypelist(i) = 1 AndAlso configseqdata Is Nothing) Then
                'configuration type, 0 vps, 1 sps, 2 pps, only get sps to calculate video sizes
                'get the first sps
                configseqdata = New Byte(configpsssize - 3 - 1) {}
                ' The three-byte start code is skipped, so the parsed bytes begin with the
                ' two-byte NAL header; a stored SPS of length 45 yields 42 bytes.
                Buffer.BlockCopy(Me.configurationnalulist(i), 3, configseqdata, 0, configpsssize - 3)
            End If
        Next
        ' Without an SPS no dimensions can be derived, so configuration is marked failed.
        If (configseqdata Is Nothing OrElse configseqdata.Length = 0) Then
            'sequence data is missing, ignore configuration
            Me.h265configurationsize = -1
            Exit Sub
        End If
        Dim sps As VideoH265SPS = New VideoH265SPS(configseqdata)
        Try
            sps.Parse()
        Catch ex As FormatException
            Me.h265configurationsize = -1
            Exit Sub
        End Try
        Dim videosize As IntSize = sps.GetVideoSize()
        ' Dimensions below 1 are treated as a failed parse.
        If (videosize.width < 1 OrElse videosize.height < 1) Then
            Me.h265configurationsize = -1
            Exit Sub
        End If
        Me.videowidth = videosize.width
        Me.videoheight = videosize.height
        ' Rebuilt media type data replaces any block made from constructor values.
        Me.mediasize = CommonShared.CreateShortMediaTypeData(Me.mediadata, SAMPLEVIDEOTYPE.H265, Me.videowidth, Me.videoheight)
    End Sub

#Region "H265 classes"
    ''' <summary>
    ''' Values follow the six-bit H.265 type field. Types 25-30 and 42-46 have no member, but
    ''' comparisons above use numeric ranges, so casting any 0-63 value still classifies correctly.
    ''' </summary>
    Private Enum NALUType
        'actually 2 bytes
        TRAIL_N = 0
        TRAIL_R = 1
        TSA_N = 2
        TSA_R = 3
        STSA_N = 4
        STSA_R = 5
        RADL_N = 6
        RADL_R = 7
        RASL_N = 8
        RASL_R = 9
        RSV_VCL_N10 = 10
        RSV_VCL_N12 = 12
        RSV_VCL_N14 = 14
        RSV_VCL_R11 = 11
        RSV_VCL_R13 = 13
        RSV_VCL_R15 = 15
        BLA_W_LP = 16
        BLA_W_RADL = 17
        BLA_N_LP = 18
        IDR_W_RADL = 19
        IDR_N_LP = 20
        CRA_NUT = 21
        RSV_IRAP_VCL22 = 22
        RSV_IRAP_VCL23 = 23
        RSV_VCL24 = 24
        RSV_VCL31 = 31

        VPS_NUT = 32
        SPS_NUT = 33
        PPS_NUT = 34
        AUD_NUT = 35
        EOS_NUT = 36
        EOB_NUT = 37
        FD_NUT = 38
        PREFIX_SEI_NUT = 39
        SUFFIX_SEI_NUT = 40
        RSV_NVCL41 = 41
        RSV_NVCL47 = 47
    End Enum

#End Region
End Class
