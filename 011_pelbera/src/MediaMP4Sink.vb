Imports System.IO
Imports System.Text
Imports belnotec

''' <summary>
''' Packs H.264, H.265 and AV1 video samples into fragmented MP4 for players that take a stream
''' (browser media source, DLNA renderers). GetMediaHeaderFragment builds the init segment
''' (ftyp + moov with one video track) from a key sample, GetVideoDataFragment one moof + mdat per
''' sample. The samples' timestamps are in 100 ns units; the file uses a 90 kHz timescale.
''' LIVE and REPLAY lay the fragments end to end; EXACT places each at its own sample time,
''' counted from the first sample, so gaps stay in the timeline.
''' </summary>
Public Class MediaMP4Sink

    Private Const TIMESCALE As Integer = 90000
    Private Const TICKSPERSECOND As Long = 10000000
    ''' <summary>
    ''' Duration given to a fragment whose predecessor gives no time difference (40 ms).
    ''' </summary>
    Private Const DEFAULTDURATION As Long = 400000
    Private Const TRACKID As Integer = 1

    ''' <summary>
    ''' The stream's codec string as RFC 6381 writes it (for example "avc1.42c01e"), in ASCII. It is
    ''' set by GetMediaHeaderFragment and stays empty until then.
    ''' </summary>
    Public configdata As Byte() = New Byte() {}

    Private sinkmode As MP4SINKMODES
    Private sinkvideotype As SAMPLEVIDEOTYPE
    Private sequencenumber As Integer
    Private firsttimestamp As Long = -1
    Private lasttimestamp As Long
    Private lastduration As Long = DEFAULTDURATION
    Private nextdecodetime As Long

    Public Sub New(mode As MP4SINKMODES)
        sinkmode = mode
    End Sub

    ''' <summary>
    ''' Returns the init segment for the stream of this key sample, or Nothing when the sample is
    ''' no H.264, H.265 or AV1 key sample or carries no usable configuration. Only a video track is
    ''' written; the callers pass Nothing for audiosample.
    ''' </summary>
    Public Function GetMediaHeaderFragment(sample As MediaSample, audiosample As MediaSample) As Byte()

        Dim datastart, dataend As Integer
        Dim videotype As SAMPLEVIDEOTYPE = getsampledata(sample, datastart, dataend)
        If videotype = SAMPLEVIDEOTYPE.NONE OrElse Not MediaSample.IsKey(sample.mediasubtype) Then Return Nothing

        Dim width, height As Integer
        Dim codec As String = Nothing
        Dim entry As Byte()

        Try
            Select Case videotype
                Case SAMPLEVIDEOTYPE.H264
                    entry = createavcentry(sample, datastart, dataend, width, height, codec)
                Case SAMPLEVIDEOTYPE.H265
                    entry = createhevcentry(sample, datastart, dataend, width, height, codec)
                Case Else
                    entry = createav1entry(sample, datastart, dataend, width, height, codec)
            End Select
        Catch ex As FormatException
            ' A parameter set that ends early.
            Return Nothing
        End Try
        If entry Is Nothing Then Return Nothing

        Dim ftyp As Byte() = box("ftyp", Encoding.ASCII.GetBytes("isom"), be32(512), Encoding.ASCII.GetBytes("isomiso6mp41"))

        Dim mvhd As Byte() = fullbox("mvhd", 0, 0, be32(0), be32(0), be32(TIMESCALE), be32(0), be32(&H10000), be16(&H100), New Byte(9) {}, matrix(), New Byte(23) {}, be32(TRACKID + 1))
        Dim tkhd As Byte() = fullbox("tkhd", 0, 3, be32(0), be32(0), be32(TRACKID), be32(0), be32(0), New Byte(7) {}, be16(0), be16(0), be16(0), be16(0), matrix(), be32(width << 16), be32(height << 16))
        Dim mdhd As Byte() = fullbox("mdhd", 0, 0, be32(0), be32(0), be32(TIMESCALE), be32(0), be16(&H55C4), be16(0))
        Dim hdlr As Byte() = fullbox("hdlr", 0, 0, be32(0), Encoding.ASCII.GetBytes("vide"), New Byte(11) {}, Encoding.ASCII.GetBytes("VideoHandler" & ChrW(0)))
        Dim vmhd As Byte() = fullbox("vmhd", 0, 1, be16(0), New Byte(5) {})
        Dim dinf As Byte() = box("dinf", fullbox("dref", 0, 0, be32(1), fullbox("url ", 0, 1)))
        Dim stbl As Byte() = box("stbl", fullbox("stsd", 0, 0, be32(1), entry), fullbox("stts", 0, 0, be32(0)), fullbox("stsc", 0, 0, be32(0)),
                                 fullbox("stsz", 0, 0, be32(0), be32(0)), fullbox("stco", 0, 0, be32(0)))
        Dim trak As Byte() = box("trak", tkhd, box("mdia", mdhd, hdlr, box("minf", vmhd, dinf, stbl)))
        Dim mvex As Byte() = box("mvex", fullbox("trex", 0, 0, be32(TRACKID), be32(1), be32(0), be32(0), be32(0)))

        sinkvideotype = videotype
        configdata = Encoding.ASCII.GetBytes(codec)

        Return concat(ftyp, box("moov", mvhd, trak, mvex))

    End Function

    ''' <summary>
    ''' Returns moof + mdat carrying this sample, or Nothing when it is not of the codec of the init
    ''' segment. timestamp receives the sample's absolute timestamp. sampleduration and
    ''' sampledecodetime (100 ns units) replace the times the sink works out when they are not -1.
    ''' </summary>
    Public Function GetVideoDataFragment(sample As MediaSample, ByRef timestamp As Long, sampleduration As Long, sampledecodetime As Long) As Byte()

        Dim datastart, dataend As Integer
        Dim videotype As SAMPLEVIDEOTYPE = getsampledata(sample, datastart, dataend)
        If videotype = SAMPLEVIDEOTYPE.NONE OrElse videotype <> sinkvideotype Then Return Nothing

        Dim payload As Byte()
        If videotype = SAMPLEVIDEOTYPE.AV1 Then
            payload = getav1payload(sample.samplebuffer, datastart, dataend)
        Else
            payload = getnalpayload(sample.samplebuffer, datastart, dataend, videotype)
        End If
        If payload Is Nothing OrElse payload.Length = 0 Then Return Nothing

        ' Times in 100 ns units.
        Dim sampletime As Long = sample.absolutetimestamp
        If firsttimestamp = -1 Then
            firsttimestamp = sampletime
        ElseIf sampletime > lasttimestamp Then
            lastduration = sampletime - lasttimestamp
        End If
        lasttimestamp = sampletime

        Dim duration As Long = If(sampleduration >= 0, sampleduration, lastduration)
        Dim decodetime As Long
        If sampledecodetime >= 0 Then
            decodetime = sampledecodetime
        ElseIf sinkmode = MP4SINKMODES.EXACT Then
            decodetime = sampletime - firsttimestamp
        Else
            decodetime = nextdecodetime
        End If
        nextdecodetime = decodetime + duration

        sequencenumber += 1
        Dim keyframe As Boolean = MediaSample.IsKey(sample.mediasubtype)
        ' Key: depends on no other sample. Other: depends on others and is no sync sample.
        Dim sampleflags As Integer = If(keyframe, &H2000000, &H1010000)

        Dim mfhd As Byte() = fullbox("mfhd", 0, 0, be32(sequencenumber))
        Dim tfhd As Byte() = fullbox("tfhd", 0, &H20000, be32(TRACKID))
        Dim tfdt As Byte() = fullbox("tfdt", 1, 0, be64(totimescale(decodetime)))
        ' The trun data offset counts from the start of moof to the first payload byte of mdat, so
        ' moof is built once to learn its size.
        Dim moof As Byte() = Nothing
        For pass As Integer = 1 To 2
            Dim dataoffset As Integer = If(moof Is Nothing, 0, moof.Length + 8)
            Dim trun As Byte() = fullbox("trun", 0, &H701, be32(1), be32(dataoffset), be32(CInt(totimescale(duration))), be32(payload.Length), be32(sampleflags))
            moof = box("moof", mfhd, box("traf", tfhd, tfdt, trun))
        Next

        timestamp = sampletime

        Return concat(moof, box("mdat", payload))

    End Function

#Region "Codec configuration"

    Private Function createavcentry(sample As MediaSample, datastart As Integer, dataend As Integer, ByRef width As Integer, ByRef height As Integer, ByRef codec As String) As Byte()

        Dim spslist As New List(Of Byte()), ppslist As New List(Of Byte())
        For Each nal As Byte() In getparametersets(sample, datastart, dataend)
            Select Case nal(0) And &H1F
                Case 7 : spslist.Add(nal)
                Case 8 : ppslist.Add(nal)
            End Select
        Next
        If spslist.Count = 0 OrElse ppslist.Count = 0 OrElse spslist(0).Length < 4 Then Return Nothing

        Dim sps As New VideoH264SPS(spslist(0))
        sps.Parse()
        Dim size As IntSize = sps.GetVideoSize()
        width = size.width
        height = size.height

        Dim avcc As New MemoryStream
        ' Version 1, then profile, constraint flags and level as the SPS holds them, 4-byte NAL lengths.
        avcc.Write({1, spslist(0)(1), spslist(0)(2), spslist(0)(3), &HFF, CByte(&HE0 Or spslist.Count)}, 0, 6)
        For Each nal As Byte() In spslist
            avcc.Write(be16(nal.Length), 0, 2) : avcc.Write(nal, 0, nal.Length)
        Next
        avcc.WriteByte(CByte(ppslist.Count))
        For Each nal As Byte() In ppslist
            avcc.Write(be16(nal.Length), 0, 2) : avcc.Write(nal, 0, nal.Length)
        Next

        codec = "avc1." & spslist(0)(1).ToString("x2") & spslist(0)(2).ToString("x2") & spslist(0)(3).ToString("x2")

        Return visualsampleentry("avc1", width, height, box("avcC", avcc.ToArray()))

    End Function

    Private Function createhevcentry(sample As MediaSample, datastart As Integer, dataend As Integer, ByRef width As Integer, ByRef height As Integer, ByRef codec As String) As Byte()

        Dim arrays As New SortedDictionary(Of Integer, List(Of Byte()))
        For Each nal As Byte() In getparametersets(sample, datastart, dataend)
            Dim naltype As Integer = (nal(0) >> 1) And &H3F
            If naltype >= 32 AndAlso naltype <= 34 Then
                If Not arrays.ContainsKey(naltype) Then arrays.Add(naltype, New List(Of Byte()))
                arrays(naltype).Add(nal)
            End If
        Next
        If Not arrays.ContainsKey(33) OrElse Not arrays.ContainsKey(34) Then Return Nothing

        Dim sps As New VideoH265SPS(arrays(33)(0))
        sps.Parse()
        Dim size As IntSize = sps.GetVideoSize()
        width = size.width
        height = size.height

        ' The 12 bytes of the general profile, tier and level follow the 2-byte NAL header and the
        ' byte with the VPS id and sub-layer count.
        Dim rbsp As Byte() = removeemulationprevention(arrays(33)(0))
        If rbsp.Length < 15 Then Return Nothing
        Dim ptl(11) As Byte
        Buffer.BlockCopy(rbsp, 3, ptl, 0, 12)

        Dim hvcc As New MemoryStream
        hvcc.WriteByte(1)
        hvcc.Write(ptl, 0, 12)
        hvcc.Write({&HF0, 0, &HFC, CByte(&HFC Or sps.chromaformatidc), CByte(&HF8 Or sps.bitdepthlumaminus8), CByte(&HF8 Or sps.bitdepthchromaminus8), 0, 0}, 0, 8)
        ' No constant frame rate, the SPS's temporal layers and nesting, 4-byte NAL lengths.
        hvcc.WriteByte(CByte(((sps.spsmaxsublayersminus1 + 1) << 3) Or If(sps.spstemporalidnestingflag, 4, 0) Or 3))
        hvcc.WriteByte(CByte(arrays.Count))
        For Each pair As KeyValuePair(Of Integer, List(Of Byte())) In arrays
            hvcc.WriteByte(CByte(&H80 Or pair.Key))
            hvcc.Write(be16(pair.Value.Count), 0, 2)
            For Each nal As Byte() In pair.Value
                hvcc.Write(be16(nal.Length), 0, 2) : hvcc.Write(nal, 0, nal.Length)
            Next
        Next

        ' hvc1.<space><profile>.<compatibility flags, bit-reversed>.<tier><level>.<constraint bytes>
        Dim compatibility As UInteger = (CUInt(ptl(1)) << 24) Or (CUInt(ptl(2)) << 16) Or (CUInt(ptl(3)) << 8) Or ptl(4)
        Dim reversed As UInteger
        For i As Integer = 0 To 31
            If (compatibility And (1UI << i)) <> 0 Then reversed = reversed Or (1UI << (31 - i))
        Next
        Dim constraints As New List(Of String)
        For i As Integer = 5 To 10
            constraints.Add(ptl(i).ToString("X"))
        Next
        While constraints.Count > 0 AndAlso constraints(constraints.Count - 1) = "0"
            constraints.RemoveAt(constraints.Count - 1)
        End While
        codec = "hvc1." & {"", "A", "B", "C"}(ptl(0) >> 6) & (ptl(0) And &H1F).ToString() & "." & reversed.ToString("X") & "." &
                If((ptl(0) And &H20) <> 0, "H", "L") & ptl(11).ToString() & If(constraints.Count > 0, "." & String.Join(".", constraints), "")

        Return visualsampleentry("hvc1", width, height, box("hvcC", hvcc.ToArray()))

    End Function

    Private Function createav1entry(sample As MediaSample, datastart As Integer, dataend As Integer, ByRef width As Integer, ByRef height As Integer, ByRef codec As String) As Byte()

        ' The sequence header travels in band, among the OBUs of the key sample.
        Dim data As Byte() = sample.samplebuffer
        Dim offset As Integer = datastart
        Do While offset < dataend
            Dim obustart, obuend As Integer
            Dim header As AV1OBUHeader = nextobu(data, offset, dataend, obustart, obuend)
            If obuend < 0 Then Return Nothing
            offset = obuend

            If header.type <> OBUType.OBU_SEQUENCE_HEADER Then Continue Do

            Dim obu(obuend - obustart - 1) As Byte
            Buffer.BlockCopy(data, obustart, obu, 0, obu.Length)
            Dim parser As New VideoAV1OBU(obu, header)
            If Not parser.ParseSequenceHeader() Then Return Nothing
            Dim seq As AV1OBUSequenceHeader = parser.GetSequenceHeader()

            width = seq.maxframewidth
            height = seq.maxframeheight

            Dim av1c As New MemoryStream
            av1c.WriteByte(&H81)
            av1c.WriteByte(CByte((seq.seqprofile << 5) Or seq.seqlevelidx(0)))
            av1c.WriteByte(CByte((seq.seqtier(0) << 7) Or (seq.highbitdepth << 6) Or (seq.twelvebit << 5) Or (seq.monochrome << 4) Or
                                 (seq.subsamplingx << 3) Or (seq.subsamplingy << 2) Or seq.chromasampleposition))
            av1c.WriteByte(0)
            av1c.Write(obu, 0, obu.Length)

            Dim bitdepth As Integer = If(seq.highbitdepth = 0, 8, If(seq.twelvebit = 1, 12, 10))
            codec = "av01." & seq.seqprofile.ToString() & "." & seq.seqlevelidx(0).ToString("00") & If(seq.seqtier(0) = 1, "H", "M") & "." & bitdepth.ToString("00")

            Return visualsampleentry("av01", width, height, box("av1C", av1c.ToArray()))
        Loop

        Return Nothing

    End Function

    ''' <summary>
    ''' The parameter sets of a key sample: those of its sync block, or else those in band.
    ''' </summary>
    Private Function getparametersets(sample As MediaSample, datastart As Integer, dataend As Integer) As List(Of Byte())

        Dim mediatype As BaseMediaType = BaseMediaType.FromDataDeep(MediaSample.GetVideoType(sample.mediasubtype), sample.samplebuffer, MediaSample.HEADERSIZE)
        If mediatype IsNot Nothing AndAlso mediatype.mediaconfigsize > 0 Then
            Return splitannexb(mediatype.mediaconfigdata, 0, mediatype.mediaconfigsize)
        End If
        Return splitannexb(sample.samplebuffer, datastart, dataend)

    End Function

#End Region

#Region "Sample data"

    ''' <summary>
    ''' Gives the codec of a video sample and the range of its coded data: after the 28-byte header
    ''' and, in a key sample, after the sync block; up to mediasize, before any action data.
    ''' </summary>
    Private Function getsampledata(sample As MediaSample, ByRef datastart As Integer, ByRef dataend As Integer) As SAMPLEVIDEOTYPE

        If sample Is Nothing OrElse sample.samplebuffer Is Nothing OrElse sample.mediatype <> SAMPLEMEDIATYPE.VIDEO Then Return SAMPLEVIDEOTYPE.NONE

        Dim videotype As SAMPLEVIDEOTYPE = MediaSample.GetVideoType(sample.mediasubtype)
        If videotype <> SAMPLEVIDEOTYPE.H264 AndAlso videotype <> SAMPLEVIDEOTYPE.H265 AndAlso videotype <> SAMPLEVIDEOTYPE.AV1 Then Return SAMPLEVIDEOTYPE.NONE

        datastart = MediaSample.HEADERSIZE
        dataend = Math.Min(sample.mediasize, sample.samplebuffer.Length)
        If MediaSample.IsKey(sample.mediasubtype) Then
            Dim mediatype As BaseMediaType = BaseMediaType.FromDataShallow(videotype, sample.samplebuffer, datastart)
            If mediatype IsNot Nothing Then datastart += mediatype.GetSampleDataOffset()
        End If
        If datastart >= dataend Then Return SAMPLEVIDEOTYPE.NONE

        Return videotype

    End Function

    ''' <summary>
    ''' Splits Annex B data (start codes 00 00 01 or 00 00 00 01) into NAL units.
    ''' </summary>
    Private Shared Function splitannexb(data As Byte(), start As Integer, [end] As Integer) As List(Of Byte())

        Dim result As New List(Of Byte())
        Dim nalstart As Integer = -1
        Dim i As Integer = start
        Do While i <= [end]
            Dim startcode As Boolean = i + 3 <= [end] AndAlso data(i) = 0 AndAlso data(i + 1) = 0 AndAlso data(i + 2) = 1
            If startcode OrElse i = [end] Then
                If nalstart >= 0 Then
                    ' Zeros before the next start code (the first byte of a 4-byte code) are no part of the NAL.
                    Dim nalend As Integer = i
                    While nalend > nalstart AndAlso data(nalend - 1) = 0
                        nalend -= 1
                    End While
                    If nalend > nalstart Then
                        Dim nal(nalend - nalstart - 1) As Byte
                        Buffer.BlockCopy(data, nalstart, nal, 0, nal.Length)
                        result.Add(nal)
                    End If
                End If
                If i = [end] Then Exit Do
                nalstart = i + 3
                i += 3
            Else
                i += 1
            End If
        Loop
        Return result

    End Function

    ''' <summary>
    ''' The NAL units of a sample, each behind its 4-byte length, without parameter sets and access
    ''' unit delimiters (the init segment carries the parameter sets).
    ''' </summary>
    Private Shared Function getnalpayload(data As Byte(), start As Integer, [end] As Integer, videotype As SAMPLEVIDEOTYPE) As Byte()

        Dim payload As New MemoryStream
        For Each nal As Byte() In splitannexb(data, start, [end])
            If videotype = SAMPLEVIDEOTYPE.H264 Then
                Select Case nal(0) And &H1F
                    Case 7, 8, 9 : Continue For
                End Select
            Else
                Select Case (nal(0) >> 1) And &H3F
                    Case 32, 33, 34, 35 : Continue For
                End Select
            End If
            payload.Write(be32(nal.Length), 0, 4)
            payload.Write(nal, 0, nal.Length)
        Next
        Return payload.ToArray()

    End Function

    ''' <summary>
    ''' The OBUs of a sample without temporal delimiters.
    ''' </summary>
    Private Shared Function getav1payload(data As Byte(), start As Integer, [end] As Integer) As Byte()

        Dim payload As New MemoryStream
        Dim offset As Integer = start
        Do While offset < [end]
            Dim obustart, obuend As Integer
            Dim header As AV1OBUHeader = nextobu(data, offset, [end], obustart, obuend)
            If obuend < 0 Then Return Nothing
            offset = obuend
            If header.type = OBUType.OBU_TEMPORAL_DELIMITER Then Continue Do
            payload.Write(data, obustart, obuend - obustart)
        Loop
        Return payload.ToArray()

    End Function

    ''' <summary>
    ''' Reads the OBU at offset: its header and its extent. An OBU without a size field runs to the
    ''' end of the data. obuend is -1 when the OBU does not fit.
    ''' </summary>
    Private Shared Function nextobu(data As Byte(), offset As Integer, [end] As Integer, ByRef obustart As Integer, ByRef obuend As Integer) As AV1OBUHeader

        obustart = offset
        obuend = -1
        Dim header As AV1OBUHeader = VideoAV1OBU.ParseOBUHeader(data, offset, [end] - offset)
        Dim position As Integer = offset + header.offset
        If position > [end] Then Return header

        If Not header.sizefield Then
            obuend = [end]
            Return header
        End If

        Dim size As Long, shift As Integer
        Do
            If position >= [end] OrElse shift > 49 Then Return header
            Dim b As Byte = data(position)
            size = size Or (CLng(b And &H7F) << shift)
            position += 1
            shift += 7
            If (b And &H80) = 0 Then Exit Do
        Loop
        If position + size > [end] Then Return header

        obuend = CInt(position + size)
        Return header

    End Function

    Private Shared Function removeemulationprevention(nal As Byte()) As Byte()

        Dim result As New List(Of Byte)(nal.Length)
        Dim zeros As Integer
        For Each b As Byte In nal
            If zeros >= 2 AndAlso b = 3 Then
                zeros = 0
                Continue For
            End If
            result.Add(b)
            zeros = If(b = 0, zeros + 1, 0)
        Next
        Return result.ToArray()

    End Function

    Private Shared Function totimescale(ticks As Long) As Long
        Return ticks * TIMESCALE \ TICKSPERSECOND
    End Function

#End Region

#Region "Boxes"

    Private Shared Function visualsampleentry(type As String, width As Integer, height As Integer, config As Byte()) As Byte()
        ' Data reference 1, 72 dpi, one frame per sample, depth 24, no compressor name.
        Return box(type, New Byte(5) {}, be16(1), New Byte(15) {}, be16(width), be16(height), be32(&H480000), be32(&H480000), be32(0), be16(1),
                   New Byte(31) {}, be16(&H18), be16(&HFFFF), config)
    End Function

    Private Shared Function box(type As String, ParamArray parts As Byte()()) As Byte()
        Dim body As Byte() = concat(parts)
        Return concat(be32(body.Length + 8), Encoding.ASCII.GetBytes(type), body)
    End Function

    Private Shared Function fullbox(type As String, version As Integer, flags As Integer, ParamArray parts As Byte()()) As Byte()
        Return box(type, be32((version << 24) Or flags), concat(parts))
    End Function

    Private Shared Function matrix() As Byte()
        Return concat(be32(&H10000), be32(0), be32(0), be32(0), be32(&H10000), be32(0), be32(0), be32(0), be32(&H40000000))
    End Function

    Private Shared Function concat(ParamArray parts As Byte()()) As Byte()
        Dim result As New MemoryStream
        For Each part As Byte() In parts
            result.Write(part, 0, part.Length)
        Next
        Return result.ToArray()
    End Function

    Private Shared Function be16(value As Integer) As Byte()
        Return {CByte((value >> 8) And &HFF), CByte(value And &HFF)}
    End Function

    Private Shared Function be32(value As Integer) As Byte()
        Return {CByte((value >> 24) And &HFF), CByte((value >> 16) And &HFF), CByte((value >> 8) And &HFF), CByte(value And &HFF)}
    End Function

    Private Shared Function be64(value As Long) As Byte()
        Dim result(7) As Byte
        For i As Integer = 0 To 7
            result(i) = CByte((value >> (56 - 8 * i)) And &HFF)
        Next
        Return result
    End Function

#End Region

End Class
