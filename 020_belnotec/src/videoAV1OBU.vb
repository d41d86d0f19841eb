''' <summary>
''' Parses AV1 open bitstream units (OBUs) held in byte arrays. The shared ParseOBUHeader decodes
''' the one- or two-byte OBU header. An instance wraps one OBU's bytes, its header and a sequence
''' header, and decodes either a sequence header or an intra frame header into fields that the
''' getters return. Each constructor turns the bytes into an MSB-first BitArray once; both parse
''' methods then start at bit 8, skip any extension byte and leb128 size field, and walk the bits
''' with readbitsint, readbitslong and uvlc, checking the remaining bit count before each read and
''' returning False on a shortfall. ParseFrameHeader takes its layout from the sequence header's
''' flags, so a sequence header parsed earlier must be handed to the constructor of the instance
''' that parses frames, and fields are written in place, so a False result can leave them partly
''' filled.
''' </summary>
Public Class VideoAV1OBU
    ''' <summary>
    ''' Whole OBU, header byte first; both parse methods count bit offsets from its first byte, so
    ''' the array must not start past the header.
    ''' </summary>
    Private obudata As Byte()
    Private obuheader As AV1OBUHeader
    Private obusequenceheader As AV1OBUSequenceHeader
    Private obuframeheader As AV1OBUFrameHeader
    ''' <summary>
    ''' Bit view of obudata with each byte's most significant bit first, built by createbitdata;
    ''' every bit read in the parse methods indexes into it.
    ''' </summary>
    Private bitdata As BitArray

    ''' <summary>
    ''' Values of the 2-bit frame_type field read in ParseFrameHeader; KEY_FRAME and
    ''' INTRA_ONLY_FRAME count as intra.
    ''' </summary>
    Private Enum FRAMEType
        KEY_FRAME = 0
        INTER_FRAME = 1
        INTRA_ONLY_FRAME = 2
        SWITCH_FRAME = 3
    End Enum

    ''' <summary>
    ''' With no header given, the parse methods read extensionfield and sizefield from obuheader's
    ''' default value, so data that has an extension byte or size field needs one of the other
    ''' constructors.
    ''' </summary>
    Public Sub New(data As Byte())
        obudata = data
        obusequenceheader = New AV1OBUSequenceHeader

        createbitdata()
    End Sub
    Public Sub New(data As Byte(), header As AV1OBUHeader)
        obudata = data
        obuheader = header
        obusequenceheader = New AV1OBUSequenceHeader

        createbitdata()
    End Sub
    ''' <summary>
    ''' ParseFrameHeader reads reducedstillpictureheader, the frame ID lengths, the screen-content
    ''' and integer-MV choices, orderhintbits and the decoder model fields from this sequence
    ''' header, so it should come from an earlier successful ParseSequenceHeader.
    ''' </summary>
    Public Sub New(data As Byte(), header As AV1OBUHeader, sequenceheader As AV1OBUSequenceHeader)
        obudata = data
        obuheader = header
        obusequenceheader = sequenceheader

        createbitdata()
    End Sub

    ''' <summary>
    ''' Header byte layout, most significant bit first: one forbidden bit, a 4-bit type, the
    ''' extension flag, the has-size flag and a reserved bit. For example, &amp;H0A gives type 1, no
    ''' extension, sizefield True and offset 1. size is only used to check that the extension byte
    ''' exists.
    ''' </summary>
    Public Shared Function ParseOBUHeader(data As Byte(), offset As Integer, size As Integer) As AV1OBUHeader
        Dim res As New AV1OBUHeader
        Dim b As Byte = data(offset)

        res.type = (b >> 3) And &HF '4 bits
        res.extensionfield = (b >> 2) And &H1 '1 bit
        res.sizefield = ((b >> 1) And &H1) = 1
        ' offset is the header length in bytes, 1 or 2, so callers can step past it.
        res.offset = 1 + res.extensionfield

        'extension
        If res.extensionfield = 0 Then Return res

        ' An extension byte is announced but size leaves no room for it, so the Empty value is
        ' returned instead of a half-filled header.
        If size < 2 Then Return AV1OBUHeader.Empty

        b = data(offset + 1)
        ' The extension byte holds temporal_id in its top three bits, then spatial_id in the next
        ' two; the low three bits are ignored.
        res.temporalid = b >> 5 '3 bits
        res.spatialid = (b >> 3) And &H3 '2 bits

        Return res
    End Function
    ''' <summary>
    ''' The returned header holds whatever ParseSequenceHeader last wrote, including fields filled
    ''' before a False return.
    ''' </summary>
    Public Function GetSequenceHeader() As AV1OBUSequenceHeader
        Return obusequenceheader
    End Function
    Public Function GetFrameHeader() As AV1OBUFrameHeader
        Return obuframeheader
    End Function

    ''' <summary>
    ''' Decodes the sequence header fields in bitstream order into obusequenceheader. Each field is
    ''' guarded by a check of bitssize minus bitsoffset, so a truncated OBU yields False instead of
    ''' reading past bitdata. Values stored as n+1 or n+2 follow the coded minus-one and minus-two
    ''' forms.
    ''' </summary>
    Public Function ParseSequenceHeader() As Boolean
        ' Bit 8 is the first bit after the one-byte OBU header.
        Dim bitsoffset As Int32 = 8
        Dim bitssize = obudata.Length * 8
        Dim framebits As Int32

        If obuheader.extensionfield = 1 Then
            bitsoffset += 8
        End If

        If obuheader.sizefield Then
            ' Converts the bit offset to a byte index (1 or 2); leb128 moves i past the size
            ' bytes, and only that advanced position is kept, not the decoded size.
            Dim i As Int32 = bitsoffset \ 8

            If leb128(obudata, i) = -1 Then Return False

            bitsoffset = i * 8
        End If

        'seq_profile, still_picture and reduced_still_picture_header
        If bitssize - bitsoffset < (3 + 1 + 1) Then
            Return False
        End If

        obusequenceheader.seqprofile = readbitsint(bitdata, bitsoffset, 3) '3 bits
        obusequenceheader.stillpicture = readbitsint(bitdata, bitsoffset, 1) '1 bit
        obusequenceheader.reducedstillpictureheader = readbitsint(bitdata, bitsoffset, 1) '1 bit

        ' A reduced still picture header carries a single operating point with only a level, so
        ' the per-operating-point arrays are sized to one element; code that loops to
        ' operatingpointscnt - 1 then finds entries to index.
        If obusequenceheader.reducedstillpictureheader = 1 Then
            If bitssize - bitsoffset < 5 Then Return False

            obusequenceheader.operatingpointscnt = 1
            ReDim obusequenceheader.operatingpointidc(0)
            ReDim obusequenceheader.seqlevelidx(0)
            ReDim obusequenceheader.seqtier(0)
            ReDim obusequenceheader.decodermodelpresentforthisop(0)
            ReDim obusequenceheader.initialdisplaydelaypresentforthisop(0)
            ReDim obusequenceheader.initialdisplaydelay(0)

            obusequenceheader.seqlevelidx(0) = readbitsint(bitdata, bitsoffset, 5) '5 bits
        Else
            If bitssize - bitsoffset < (1) Then Return False

            obusequenceheader.timinginfopresentflag = readbitsint(bitdata, bitsoffset, 1) '1 bit
            If obusequenceheader.timinginfopresentflag = 1 Then
                If bitssize - bitsoffset < 32 * 2 Then Return False

                obusequenceheader.numunitsindisplaytick = readbitslong(bitdata, bitsoffset, 32) '32 bits
                obusequenceheader.timescale = readbitslong(bitdata, bitsoffset, 32) '32 bits

                If bitssize - bitsoffset < (1) Then Return False
                obusequenceheader.equalpictureinterval = readbitsint(bitdata, bitsoffset, 1) '1 bit
                If obusequenceheader.equalpictureinterval = 1 Then
                    ' uvlc returns -1 when it runs out of bits, which becomes 0 after the +1 and
                    ' is rejected on the next line; any decoded value gives at least 1 tick.
                    obusequenceheader.numticksperpicture = uvlc(bitdata, bitsoffset) + 1
                    If obusequenceheader.numticksperpicture = 0 Then Return False
                End If

                If bitssize - bitsoffset < (1) Then Return False
                obusequenceheader.decodermodelinfopresentflag = readbitsint(bitdata, bitsoffset, 1) '1 bit
                If obusequenceheader.decodermodelinfopresentflag = 1 Then
                    ' 47 bits: buffer_delay_length_minus_1 (5), num_units_in_decoding_tick (32),
                    ' buffer_removal_time_length_minus_1 (5) and
                    ' frame_presentation_time_length_minus_1 (5).
                    Dim decodermodelinfo As Int32 = (5 + 32 + 5 + 5)
                    If bitssize - bitsoffset < decodermodelinfo Then Return False

                    obusequenceheader.bufferdelaylength = readbitsint(bitdata, bitsoffset, 5) + 1 '5 bits
                    obusequenceheader.numunitsindecodingtick = readbitslong(bitdata, bitsoffset, 32) '32 bits
                    obusequenceheader.bufferremovaltimelength = readbitsint(bitdata, bitsoffset, 5) + 1 '5 bits
                    obusequenceheader.framepresentationtimelength = readbitsint(bitdata, bitsoffset, 5) + 1 '5 bits
                End If

            End If

            If bitssize - bitsoffset < (1 + 5) Then Return False

            obusequenceheader.initialdisplaydelaypresentflag = readbitsint(bitdata, bitsoffset, 1) '1 bit
            ' The 5-bit field holds the count minus one, so 1 to 32 operating points. For example,
            ' a field value of 0 gives one point and arrays with the single index 0.
            obusequenceheader.operatingpointscnt = readbitsint(bitdata, bitsoffset, 5) + 1 '5 bits
            ReDim obusequenceheader.operatingpointidc(obusequenceheader.operatingpointscnt - 1)
            ReDim obusequenceheader.seqlevelidx(obusequenceheader.operatingpointscnt - 1)
            ReDim obusequenceheader.seqtier(obusequenceheader.operatingpointscnt - 1)
            ReDim obusequenceheader.decodermodelpresentforthisop(obusequenceheader.operatingpointscnt - 1)
            ReDim obusequenceheader.initialdisplaydelaypresentforthisop(obusequenceheader.operatingpointscnt - 1)
            ReDim obusequenceheader.initialdisplaydelay(obusequenceheader.operatingpointscnt - 1)

            For i As Int32 = 0 To obusequenceheader.operatingpointscnt - 1
                If bitssize - bitsoffset < (12 + 5) Then Return False

                obusequenceheader.operatingpointidc(i) = readbitsint(bitdata, bitsoffset, 12) '12 bits
                obusequenceheader.seqlevelidx(i) = readbitsint(bitdata, bitsoffset, 5) '5 bits
                ' The tier bit is coded only for level indices above 7; otherwise seqtier(i) keeps
                ' the 0 from the ReDim.
                If obusequenceheader.seqlevelidx(i) > 7 Then
                    If bitssize - bitsoffset < (1) Then Return False
                    obusequenceheader.seqtier(i) = readbitsint(bitdata, bitsoffset, 1) '1 bit
                End If

                If obusequenceheader.decodermodelinfopresentflag = 1 Then
                    If bitssize - bitsoffset < (1) Then Return False
                    obusequenceheader.decodermodelpresentforthisop(i) = readbitsint(bitdata, bitsoffset, 1) '1 bit

                    If obusequenceheader.decodermodelpresentforthisop(i) = 1 Then
                        'operating_parameters_info
                        Dim operatingparameterinfo As Int32 = obusequenceheader.bufferdelaylength + obusequenceheader.bufferdelaylength + 1

                        If bitssize - bitsoffset < operatingparameterinfo Then Return False
                        bitsoffset = bitsoffset + operatingparameterinfo
                    End If
                End If

                If obusequenceheader.initialdisplaydelaypresentflag = 1 Then
                    If bitssize - bitsoffset < (1) Then Return False
                    obusequenceheader.initialdisplaydelaypresentforthisop(i) = readbitsint(bitdata, bitsoffset, 1) '1 bit

                    If obusequenceheader.initialdisplaydelaypresentforthisop(i) = 1 Then
                        If bitssize - bitsoffset < (4) Then Return False
                        obusequenceheader.initialdisplaydelay(i) = readbitsint(bitdata, bitsoffset, 4) + 1 '4 bits
                    End If
                End If
            Next
        End If

        If bitssize - bitsoffset < (4 + 4) Then Return False

        ' The 4-bit fields give the bit widths of the maximum frame size minus one. For example, a
        ' field value of 15 gives 16 bits, and a coded 1919 then becomes maxframewidth 1920.
        obusequenceheader.framewidthbits = readbitsint(bitdata, bitsoffset, 4) + 1 '4 bits
        obusequenceheader.frameheightbits = readbitsint(bitdata, bitsoffset, 4) + 1 '4 bits

        framebits = obusequenceheader.framewidthbits + obusequenceheader.frameheightbits

        If bitssize - bitsoffset < framebits Then Return False

        obusequenceheader.maxframewidth = readbitsint(bitdata, bitsoffset, obusequenceheader.framewidthbits) + 1 ' n bits
        obusequenceheader.maxframeheight = readbitsint(bitdata, bitsoffset, obusequenceheader.frameheightbits) + 1 ' n bits

        If obusequenceheader.reducedstillpictureheader = 0 Then
            If bitssize - bitsoffset < (1) Then Return False
            obusequenceheader.frameidnumberspresentflag = readbitsint(bitdata, bitsoffset, 1) '1 bit
        End If

        ' In a reduced still picture header this flag is never read here, so it keeps the value
        ' the sequence header object already held.
        If obusequenceheader.frameidnumberspresentflag = 1 Then
            If bitssize - bitsoffset < (4 + 3) Then Return False

            obusequenceheader.deltaframeidlength = readbitsint(bitdata, bitsoffset, 4) + 2 '4 bits
            obusequenceheader.additionalframeidlength = readbitsint(bitdata, bitsoffset, 3) + 1 '3 bits
        End If

        If bitssize - bitsoffset < (1 + 1 + 1) Then Return False

        obusequenceheader.use128x128superblock = readbitsint(bitdata, bitsoffset, 1) '1 bit
        obusequenceheader.enablefilterintra = readbitsint(bitdata, bitsoffset, 1) '1 bit
        obusequenceheader.enableintraedgefilter = readbitsint(bitdata, bitsoffset, 1) '1 bit

        If obusequenceheader.reducedstillpictureheader = 1 Then
            ' 2 marks the per-frame choice (SELECT): ParseFrameHeader then reads
            ' allow_screen_content_tools and force_integer_mv from each frame header.
            obusequenceheader.seqforcescreencontenttools = 2 '2 bits
            obusequenceheader.seqforceintegermv = 2 '2 bits
        Else
            If bitssize - bitsoffset < (1 + 1 + 1 + 1 + 1) Then Return False

            obusequenceheader.enableinterintracompound = readbitsint(bitdata, bitsoffset, 1) '1 bit
            obusequenceheader.enablemaskedcompound = readbitsint(bitdata, bitsoffset, 1) '1 bit
            obusequenceheader.enablewarpedmotion = readbitsint(bitdata, bitsoffset, 1) '1 bit
            obusequenceheader.enabledualfilter = readbitsint(bitdata, bitsoffset, 1) '1 bit

            obusequenceheader.enableorderhint = readbitsint(bitdata, bitsoffset, 1) '1 bit
            If obusequenceheader.enableorderhint = 1 Then
                If bitssize - bitsoffset < (1 + 1) Then Return False

                obusequenceheader.enablejntcomp = readbitsint(bitdata, bitsoffset, 1) '1 bit
                obusequenceheader.enablerefframemvs = readbitsint(bitdata, bitsoffset, 1) '1 bit
            End If

            If bitssize - bitsoffset < 1 Then Return False
            If readbitsint(bitdata, bitsoffset, 1) = 1 Then 'seq_choose_screen_content_tools, 1 bit
                obusequenceheader.seqforcescreencontenttools = 2
            Else
                If bitssize - bitsoffset < 1 Then Return False
                obusequenceheader.seqforcescreencontenttools = readbitsint(bitdata, bitsoffset, 1) ' seq_force_screen_content_tools, 1 bit
            End If

            ' Integer MV forcing is only coded when screen content tools may be on; otherwise it
            ' falls back to the per-frame choice value 2.
            If obusequenceheader.seqforcescreencontenttools > 0 Then
                If bitssize - bitsoffset < 1 Then Return False
                If readbitsint(bitdata, bitsoffset, 1) = 1 Then 'seq_choose_integer_mv, 1 bit
                    obusequenceheader.seqforceintegermv = 2
                Else
                    If bitssize - bitsoffset < 1 Then Return False
                    obusequenceheader.seqforceintegermv = readbitsint(bitdata, bitsoffset, 1) 'seq_force_integer_mv, 1 bit
                End If
            Else
                obusequenceheader.seqforceintegermv = 2
            End If

            If obusequenceheader.enableorderhint = 1 Then
                If bitssize - bitsoffset < (3) Then Return False
                ' orderhintbits stays unset when order hints are disabled; ParseFrameHeader reads
                ' orderhint with that many bits.
                obusequenceheader.orderhintbits = readbitsint(bitdata, bitsoffset, 3) + 1
            End If

        End If


        If bitssize - bitsoffset < 1 + 1 + 1 Then Return False

        obusequenceheader.enablesuperres = readbitsint(bitdata, bitsoffset, 1) '1 bit
        obusequenceheader.enablecdef = readbitsint(bitdata, bitsoffset, 1) '1 bit
        obusequenceheader.enablerestoration = readbitsint(bitdata, bitsoffset, 1) '1 bit

        'color_config(rb)
        If bitssize - bitsoffset < (1) Then Return False
        obusequenceheader.highbitdepth = readbitsint(bitdata, bitsoffset, 1)

        ' Bit depth: profile 2 with high bit depth chooses 10 or 12 through twelvebit, profiles 0
        ' and 1 choose 8 or 10, and higher profiles leave bitdepth unchanged.
        If obusequenceheader.seqprofile = 2 AndAlso obusequenceheader.highbitdepth = 1 Then
            If bitssize - bitsoffset < (1) Then Return False
            obusequenceheader.twelvebit = readbitsint(bitdata, bitsoffset, 1)
            obusequenceheader.bitdepth = If(obusequenceheader.twelvebit = 1, 12, 10)
        ElseIf obusequenceheader.seqprofile <= 2 Then
            obusequenceheader.bitdepth = If(obusequenceheader.highbitdepth = 1, 10, 8)
        End If

        ' Profile 1 never reads the monochrome bit, so numplanes depends on the value monochrome
        ' already held.
        If obusequenceheader.seqprofile <> 1 Then
            If bitssize - bitsoffset < (1) Then Return False
            obusequenceheader.monochrome = readbitsint(bitdata, bitsoffset, 1)
        End If
        obusequenceheader.numplanes = If(obusequenceheader.monochrome = 1, 1, 3)

        If bitssize - bitsoffset < (1) Then Return False
        obusequenceheader.colordescriptionpresentflag = readbitsint(bitdata, bitsoffset, 1)
        If obusequenceheader.colordescriptionpresentflag = 1 Then
            If bitssize - bitsoffset < (24) Then Return False
            obusequenceheader.colorprimaries = readbitsint(bitdata, bitsoffset, 8)
            obusequenceheader.transfercharacteristics = readbitsint(bitdata, bitsoffset, 8)
            obusequenceheader.matrixcoefficients = readbitsint(bitdata, bitsoffset, 8)
        Else
            ' Without a color description, all three fields take the value 2 (unspecified in AV1
            ' color config).
            obusequenceheader.colorprimaries = 2
            obusequenceheader.transfercharacteristics = 2
            obusequenceheader.matrixcoefficients = 2
        End If

        If obusequenceheader.monochrome = 1 Then
            If bitssize - bitsoffset < (1) Then Return False
            obusequenceheader.colorrange = readbitsint(bitdata, bitsoffset, 1)
            obusequenceheader.subsamplingx = 1
            obusequenceheader.subsamplingy = 1
            obusequenceheader.chromasampleposition = 0
            obusequenceheader.separateuvdeltaq = 0
        Else
            ' sRGB with identity matrix coefficients is always full range and 4:4:4, and no
            ' color_range bit is coded.
            If obusequenceheader.colorprimaries = 1 AndAlso obusequenceheader.transfercharacteristics = 13 AndAlso obusequenceheader.matrixcoefficients = 0 Then
                'CP_BT_709 '1
                'TC_SRGB '13
                'MC_IDENTITY '0
                obusequenceheader.colorrange = 1
                obusequenceheader.subsamplingx = 0
                obusequenceheader.subsamplingy = 0
            Else
                If bitssize - bitsoffset < (1) Then Return False
                obusequenceheader.colorrange = readbitsint(bitdata, bitsoffset, 1)
                ' Profile 0 is 4:2:0 and profile 1 is 4:4:4. Profile 2 codes subsampling only at
                ' 12 bits and otherwise fixes it to 4:2:2 (x=1, y=0).
                If obusequenceheader.seqprofile = 0 Then
                    obusequenceheader.subsamplingx = 1
                    obusequenceheader.subsamplingy = 1
                ElseIf obusequenceheader.seqprofile = 1 Then
                    obusequenceheader.subsamplingx = 0
                    obusequenceheader.subsamplingy = 0
                Else
                    If obusequenceheader.bitdepth = 12 Then
                        If bitssize - bitsoffset < (1) Then Return False
                        obusequenceheader.subsamplingx = readbitsint(bitdata, bitsoffset, 1)
                        If obusequenceheader.subsamplingx = 1 Then
                            If bitssize - bitsoffset < (1) Then Return False
                            obusequenceheader.subsamplingy = readbitsint(bitdata, bitsoffset, 1)
                        Else
                            obusequenceheader.subsamplingy = 0
                        End If
                    Else
                        obusequenceheader.subsamplingx = 1
                        obusequenceheader.subsamplingy = 0
                    End If
                End If

                ' The chroma sample position is coded only for 4:2:0 content.
                If obusequenceheader.subsamplingx = 1 AndAlso obusequenceheader.subsamplingy = 1 Then
                    If bitssize - bitsoffset < (2) Then Return False
                    obusequenceheader.chromasampleposition = readbitsint(bitdata, bitsoffset, 2)
                End If
            End If
        End If

        If obusequenceheader.monochrome = 0 Then
            If bitssize - bitsoffset < (1) Then Return False
            obusequenceheader.separateuvdeltaq = readbitsint(bitdata, bitsoffset, 1)
        End If

        If bitssize - bitsoffset < (1) Then Return False
        ' The film grain flag is the last field read; True is returned without looking at the film
        ' grain parameters or trailing bits.
        obusequenceheader.filmgrainparamspresent = readbitsint(bitdata, bitsoffset, 1)

        Return True
    End Function
    ''' <summary>
    ''' Decodes the uncompressed frame header as far as the frame and render sizes, using flags from
    ''' obusequenceheader. It returns False for show_existing_frame and for every non-intra frame,
    ''' so only key and intra-only frames reach the size fields and return True.
    ''' </summary>
    Public Function ParseFrameHeader() As Boolean
        Dim bitsoffset As Int32 = 8
        Dim bitssize = obudata.Length * 8
        Dim idlen As Int32
        Dim frame_size_override_flag As Int32
        ' 255 has all eight reference slot bits set.
        Dim allframes As Int32 = 255
        Dim usesuperres As Int32

        If obuheader.extensionfield = 1 Then
            ' The extension byte is skipped only if eight more bits are present.
            If bitssize - bitsoffset < (8) Then Return False
            bitsoffset += 8
        End If

        If obuheader.sizefield Then
            Dim i As Int32 = bitsoffset \ 8

            If leb128(obudata, i) = -1 Then Return False

            bitsoffset = i * 8
        End If

        If obusequenceheader.frameidnumberspresentflag = 1 Then
            idlen = obusequenceheader.additionalframeidlength + obusequenceheader.deltaframeidlength
        End If

        If obusequenceheader.reducedstillpictureheader = 1 Then
            obuframeheader.frametype = 0
            obuframeheader.frameisintra = 1
            obuframeheader.showframe = 1
        Else
            'Not reduced_still_picture_header
            If bitssize - bitsoffset < (1) Then Return False
            obuframeheader.showexistingframe = readbitsint(bitdata, bitsoffset, 1) '1 bit
            ' Frames that repeat an earlier frame are rejected before their header is read
            ' further.
            If obuframeheader.showexistingframe = 1 Then Return False

            If bitssize - bitsoffset < (2 + 1) Then Return False
            obuframeheader.frametype = readbitsint(bitdata, bitsoffset, 2) '2 bits
            obuframeheader.frameisintra = If(obuframeheader.frametype = FRAMEType.INTRA_ONLY_FRAME OrElse obuframeheader.frametype = FRAMEType.KEY_FRAME, 1, 0)

            obuframeheader.showframe = readbitsint(bitdata, bitsoffset, 1) '1 bit
            If obuframeheader.showframe = 1 AndAlso obusequenceheader.decodermodelinfopresentflag = 1 AndAlso obusequenceheader.equalpictureinterval = 0 Then
                ' frame_size_override_flag here holds the presentation time length in bits, not an
                ' override flag; the time is read with readbitslong so widths up to 32 bits stay
                ' non-negative.
                frame_size_override_flag = obusequenceheader.framepresentationtimelength
                If bitssize - bitsoffset < frame_size_override_flag Then Return False
                obuframeheader.framepresentationtime = readbitslong(bitdata, bitsoffset, frame_size_override_flag) ' n bits
            End If

            If obuframeheader.showframe = 1 Then
                ' A shown key frame cannot be shown again later; any other shown frame is marked
                ' showable.
                obuframeheader.showableframe = If(obuframeheader.frametype <> FRAMEType.KEY_FRAME, 1, 0)
            Else
                If bitssize - bitsoffset < (1) Then Return False
                obuframeheader.showableframe = readbitsint(bitdata, bitsoffset, 1) '1 bit
            End If

            ' Switch frames and shown key frames imply error-resilient mode without a coded bit.
            If obuframeheader.frametype = FRAMEType.SWITCH_FRAME OrElse (obuframeheader.frametype = FRAMEType.KEY_FRAME AndAlso obuframeheader.showframe = 1) Then
                obuframeheader.errorresilientmode = 1
            Else
                If bitssize - bitsoffset < (1) Then Return False
                obuframeheader.errorresilientmode = readbitsint(bitdata, bitsoffset, 1) '1 bit
            End If
        End If

        If bitssize - bitsoffset < (1) Then Return False
        obuframeheader.disablecdfupdate = readbitsint(bitdata, bitsoffset, 1) '1 bit

        ' 2 means the sequence header left the choice to each frame; 0 or 1 is copied as forced.
        If obusequenceheader.seqforcescreencontenttools = 2 Then
            If bitssize - bitsoffset < (1) Then Return False
            obuframeheader.allowscreencontenttools = readbitsint(bitdata, bitsoffset, 1) '1 bit
        Else
            obuframeheader.allowscreencontenttools = obusequenceheader.seqforcescreencontenttools
        End If

        If obuframeheader.allowscreencontenttools = 1 Then
            If obusequenceheader.seqforceintegermv = 2 Then
                If bitssize - bitsoffset < (1) Then Return False
                obuframeheader.forceintegermv = readbitsint(bitdata, bitsoffset, 1) '1 bit
            Else
                obuframeheader.forceintegermv = obusequenceheader.seqforceintegermv
            End If
        End If

        ' Intra frames always use integer motion vectors, overriding any value read above.
        If obuframeheader.frameisintra = 1 Then
            obuframeheader.forceintegermv = 1
        End If

        If obusequenceheader.frameidnumberspresentflag = 1 Then
            If bitssize - bitsoffset < (idlen) Then Return False
            ' idlen is additionalframeidlength + deltaframeidlength, set only when frame IDs are
            ' present.
            obuframeheader.currentframeid = readbitslong(bitdata, bitsoffset, idlen) ' idlen bits
        End If

        If obuframeheader.frametype = FRAMEType.SWITCH_FRAME Then
            obuframeheader.framesizeoverrideflag = 1
        ElseIf obusequenceheader.reducedstillpictureheader = 1 Then
            obuframeheader.framesizeoverrideflag = 0
        Else
            If bitssize - bitsoffset < (1) Then Return False
            obuframeheader.framesizeoverrideflag = readbitsint(bitdata, bitsoffset, 1) '1 bit
        End If

        ' With orderhintbits 0, readbitsint consumes nothing and returns 0.
        If bitssize - bitsoffset < obusequenceheader.orderhintbits Then Return False
        obuframeheader.orderhint = readbitsint(bitdata, bitsoffset, obusequenceheader.orderhintbits) 'orderhintbits bits
        If obuframeheader.frameisintra = 1 OrElse obuframeheader.errorresilientmode = 1 Then
            ' 7 is PRIMARY_REF_NONE: intra and error-resilient frames inherit no context from a
            ' reference.
            obuframeheader.primaryrefframe = 7 'PRIMARY_REF_NONE
        Else
            If bitssize - bitsoffset < 3 Then Return False
            obuframeheader.primaryrefframe = readbitsint(bitdata, bitsoffset, 3) '3 bits
        End If

        If obusequenceheader.decodermodelinfopresentflag = 1 Then
            If bitssize - bitsoffset < (1) Then Return False
            If readbitsint(bitdata, bitsoffset, 1) = 1 Then '1 bit
                For i As Int32 = 0 To obusequenceheader.operatingpointscnt - 1
                    If obusequenceheader.decodermodelpresentforthisop(i) = 1 Then
                        Dim opidc = obusequenceheader.operatingpointidc(i)

                        ' The low 8 bits of the operating point idc select temporal layers and
                        ' bits 8 to 11 select spatial layers. For example, opidc &H103 with
                        ' temporal id 1 and spatial id 0 gives inTemp 1 and inSpatial 1, so
                        ' buffer_removal_time is skipped; idc 0 matches every layer.
                        Dim inTemp As Int32 = (opidc >> obuheader.temporalid) And 1
                        Dim inSpatial As Int32 = (opidc >> (obuheader.spatialid + 8)) And 1
                        If opidc = 0 OrElse (inTemp = 1 AndAlso inSpatial = 1) Then
                            Dim n = obusequenceheader.bufferremovaltimelength
                            If bitssize - bitsoffset < (n) Then Return False
                            bitsoffset += n 'n bits
                        End If
                    End If
                Next
            End If
        End If

        If obuframeheader.frametype = FRAMEType.SWITCH_FRAME OrElse (obuframeheader.frametype = FRAMEType.KEY_FRAME AndAlso obuframeheader.showframe = 1) Then
            ' Switch frames and shown key frames refresh all eight reference slots without a coded
            ' mask.
            obuframeheader.refreshframeflags = allframes
        Else
            If bitssize - bitsoffset < (8) Then Return False
            obuframeheader.refreshframeflags = readbitsint(bitdata, bitsoffset, 8) ' 8 bits
        End If

        ' With error resilience and order hints, eight ref_order_hint values of orderhintbits each
        ' are skipped unless this is an intra frame refreshing all slots.
        If obuframeheader.frameisintra = 0 OrElse obuframeheader.refreshframeflags <> allframes Then
            If obuframeheader.errorresilientmode = 1 AndAlso obusequenceheader.enableorderhint = 1 Then
                For iRefIdx As Int32 = 0 To 8 - 1
                    If bitssize - bitsoffset < (obusequenceheader.orderhintbits) Then Return False
                    bitsoffset += obusequenceheader.orderhintbits 'order_hint, orderhintbits bits
                Next
            End If
        End If

        ' Inter and switch frames would need reference-frame parsing here, so they end with False.
        If obuframeheader.frameisintra = 0 Then
            Return False
        Else
            If obuframeheader.framesizeoverrideflag = 1 Then
                'frame size
                Dim n As Int32 = obusequenceheader.framewidthbits + obusequenceheader.frameheightbits
                If bitssize - bitsoffset < n Then Return False
                ' The coded sizes are minus one, using the same bit widths as the sequence
                ' header's maximum size.
                obuframeheader.framewidth = readbitsint(bitdata, bitsoffset, obusequenceheader.framewidthbits) + 1 ' n bits
                obuframeheader.frameheight = readbitsint(bitdata, bitsoffset, obusequenceheader.frameheightbits) + 1 ' n bits
            Else
                obuframeheader.framewidth = obusequenceheader.maxframewidth
                obuframeheader.frameheight = obusequenceheader.maxframeheight
            End If

            If obusequenceheader.enablesuperres = 1 Then
                If bitssize - bitsoffset < 1 Then Return False
                usesuperres = readbitsint(bitdata, bitsoffset, 1) '1 bit
            End If

            Dim superresdenom As Int32
            If usesuperres = 1 Then
                If bitssize - bitsoffset < 3 Then Return False
                ' The 3-bit code maps to a denominator of 9 to 16; without superres it is 8, which
                ' leaves the width unchanged.
                superresdenom = readbitsint(bitdata, bitsoffset, 3) + 9 ' 3 bits
            Else
                superresdenom = 8
            End If

            'render_size(...)
            obuframeheader.upscaledwidth = obuframeheader.framewidth
            ' The upscaled width must be saved before framewidth is overwritten with the
            ' downscaled width, rounded to nearest. For example, 1920 with denominator 16 gives
            ' (15360 + 8) \ 16 = 960, and with 8 gives (15360 + 4) \ 8 = 1920.
            obuframeheader.framewidth = (obuframeheader.upscaledwidth * 8 + superresdenom \ 2) \ superresdenom

            'mi_cols & mi_rows
            obuframeheader.micols = 2 * ((obuframeheader.framewidth + 7) >> 3)
            obuframeheader.mirows = 2 * ((obuframeheader.frameheight + 7) >> 3)

            If bitssize - bitsoffset < (1) Then Return False
            ' When set, the render size is coded explicitly as two 16-bit values minus one;
            ' otherwise it follows the upscaled width and the frame height.
            If readbitsint(bitdata, bitsoffset, 1) = 1 Then 'render_and_frame_size_id
                Dim n = 32
                If bitssize - bitsoffset < n Then Return False
                obuframeheader.renderwidth = readbitsint(bitdata, bitsoffset, 16) + 1 '16 bits
                obuframeheader.renderheight = readbitsint(bitdata, bitsoffset, 16) + 1 '16 bits
            Else
                obuframeheader.renderwidth = obuframeheader.upscaledwidth
                obuframeheader.renderheight = obuframeheader.frameheight
            End If

            'end render_size(...)
            If obuframeheader.renderwidth < 1 OrElse obuframeheader.renderheight < 1 Then Return False

            Return True
        End If
    End Function

    ''' <summary>
    ''' BitArray built from bytes puts each byte's least significant bit at index i*8. Reversing
    ''' each group of eight puts the most significant bit first, for example &amp;H80 becomes index
    ''' 0 set, which matches the bitstream order that readbitsint expects.
    ''' </summary>
    Private Sub createbitdata()
        bitdata = New BitArray(obudata)
        Dim tempdata(7) As Boolean
        'reverse ordre per byte
        Dim j As Int32
        For i As Int32 = 0 To obudata.Length - 1
            For j = 0 To 7
                tempdata(j) = bitdata.Item(i * 8 + j) '0-7
            Next
            For j = 0 To 7
                bitdata.Item(i * 8 + (7 - j)) = tempdata(j) '7-0
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reads count bits MSB-first and advances bitoffset past them. For example, the bits 1,0,1
    ''' give 5, and a count of 0 returns 0 without moving. Callers check the remaining length first,
    ''' since the BitArray index is not guarded here.
    ''' </summary>
    Private Function readbitsint(bitdata As System.Collections.BitArray, ByRef bitoffset As Int32, count As Int32) As Int32
        Dim res As Int32
        Dim bit As Boolean
        For ic As Int32 = 0 To count - 1
            bit = bitdata.Item(bitoffset + ic)
            If ic > 0 Then
                res = res << 1
            End If
            If bit Then
                res = res Or 1
            End If
        Next
        bitoffset += count
        Return res
    End Function
    ''' <summary>
    ''' Same as readbitsint but accumulates in Int64, so 32-bit fields such as timescale do not turn
    ''' negative.
    ''' </summary>
    Private Function readbitslong(bitdata As System.Collections.BitArray, ByRef bitoffset As Int32, count As Int32) As Int64
        Dim res As Int64
        Dim bit As Boolean
        For ic As Int32 = 0 To count - 1
            bit = bitdata.Item(bitoffset + ic)
            If ic > 0 Then
                res = res << 1
            End If
            If bit Then
                res = res Or 1
            End If
        Next
        bitoffset += count
        Return res
    End Function
    ''' <summary>
    ''' Decodes a little-endian base-128 value of up to eight bytes, seven bits per byte, and stops
    ''' after a byte whose top bit is clear. offset ends just past the last byte read. For example,
    ''' &amp;H85 &amp;H01 gives 5 + (1 &lt;&lt; 7) = 133. It returns -1 if the data ends before the
    ''' final byte.
    ''' </summary>
    Private Function leb128(data As Byte(), ByRef offset As Int32) As Int64
        Dim res As Int64
        Dim b As Byte
        Dim i As Int32 = 0

        Do
            If data.Length < (offset + 1) Then Return -1

            b = data(offset)
            res = res Or ((b And &H7F) << (i * 7))
            offset += 1

            If Not (((b >> 7) And &H1) = 1) Then Exit Do
            i += 1
        Loop While i <= 7

        Return res
    End Function

    ''' <summary>
    ''' Exp-Golomb style code: count the zero bits before the first 1, then read that many bits and
    ''' add 2^leadingZeros - 1. For example, 0,0,1,0,1 gives 1 + 4 - 1 = 4. It returns -1 when the
    ''' bits run out, and 0 for 32 or more leading zeros.
    ''' </summary>
    Private Function uvlc(bitdata As BitArray, ByRef bitoffset As Int32) As Int64
        Dim leadingZeros As Int32
        Dim bitssize = bitdata.Length

        Do
            If bitssize - bitoffset < 1 Then Return -1

            If readbitsint(bitdata, bitoffset, 1) = 1 Then Exit Do
            leadingZeros += 1
        Loop

        If leadingZeros >= 32 Then Return 0
        If bitssize - bitoffset < leadingZeros Then Return -1

        Return readbitslong(bitdata, bitoffset, leadingZeros) + (1 << leadingZeros) - 1
    End Function

End Class
