Imports System.IO
Imports System.Text
Imports belnotec

Public Class BelnotecTests

    ' Writes bits most significant first and Exp-Golomb codes, as the SPS and OBU headers hold them.
    Private Class BitWriter
        ''' <summary>
        ''' Bits are kept one per entry, in the order they are written, until ToBytes packs them.
        ''' </summary>
        Private stream As New List(Of Boolean)

        ''' <summary>
        ''' Writes the low count bits of value, highest first: Bits(5, 4) appends 0, 1, 0, 1.
        ''' </summary>
        Public Sub Bits(value As Long, count As Integer)
            For i As Integer = count - 1 To 0 Step -1
                stream.Add(((value >> i) And 1) = 1)
            Next
        End Sub

        ''' <summary>
        ''' Writes value + 1 in length + 1 bits, preceded by length zeros. For 119 the code is 120,
        ''' whose highest set bit is bit 6, so six zeros and then 1111000 follow.
        ''' </summary>
        Public Sub Golomb(value As Integer)
            Dim code As Integer = value + 1
            Dim length As Integer = 0
            ' length ends as the index of the highest set bit of code; for value 0 the code 1
            ' gives length 0 and a single 1 bit.
            While (code >> length) > 1
                length += 1
            End While
            Bits(0, length)
            Bits(code, length + 1)
        End Sub

        ''' <summary>
        ''' Packs the bits into bytes, most significant bit first, then appends padding zero bytes;
        ''' a partial last byte is filled with zero bits.
        ''' </summary>
        Public Function ToBytes(padding As Integer) As Byte()
            ' The upper bound is the bytes needed minus one, plus padding: 9 bits with padding 4
            ' give (16 \ 8) - 1 + 4 = 5, an array of 6 bytes.
            Dim data((stream.Count + 7) \ 8 - 1 + padding) As Byte
            For i As Integer = 0 To stream.Count - 1
                ' Bit i lands in byte i \ 8 under mask &H80 >> (i Mod 8), so bit 9 sets &H40 of
                ' byte 1.
                If stream(i) Then data(i \ 8) = data(i \ 8) Or CByte(&H80 >> (i Mod 8))
            Next
            Return data
        End Function
    End Class

    ' Inserts the 0x03 emulation prevention byte after every 00 00 followed by 00..03.
    Private Shared Function AddEmulationPrevention(data As Byte()) As Byte()
        Dim result As New List(Of Byte)
        ' Counts the zero bytes written in a row since the last non-zero or inserted byte.
        Dim zeros As Integer = 0
        For Each b As Byte In data
            ' After two zeros, a byte of 3 or less gets a 3 in front: 00 00 01 becomes 00 00 03
            ' 01, and 00 00 00 00 becomes 00 00 03 00 00, because the count restarts after the
            ' insert.
            If zeros >= 2 AndAlso b <= 3 Then
                result.Add(3)
                zeros = 0
            End If
            result.Add(b)
            zeros = If(b = 0, zeros + 1, 0)
        Next
        Return result.ToArray()
    End Function

    <Fact>
    Public Sub IniFileReadsValuesWithDefaultsAndRangesAndWritesThemBack()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "belnotec-" & Guid.NewGuid().ToString("N") & ".ini")
        ' The file mixes a value with a trailing comment, a value containing a space, a
        ' non-number, a text boolean and a line without an equals sign, and it still loads.
        File.WriteAllText(path, "HTTPPORT = 8080 ; web port" & vbCrLf & "NAME=server one" & vbCrLf & "BAD=12x" & vbCrLf & "LOG=on" & vbCrLf & "noequals" & vbCrLf)
        Dim ini As New IniFile(path)
        Assert.Equal(8080, ini.GetInt("HTTPPORT", 1))
        ' With a range of 1 to 1000, 8080 falls outside and the default 1 comes back; the next
        ' line shows that keys match without regard to case.
        Assert.Equal(1, ini.GetInt("HTTPPORT", 1, 1, 1000))
        Assert.Equal(8080, ini.GetInt("httpport", 1, 1, 65535))
        ' "12x" is not a whole number, so the default comes back.
        Assert.Equal(7, ini.GetInt("BAD", 7))
        Assert.Equal(5, ini.GetInt("MISSING", 5))
        Assert.Equal("server one", ini.GetString("NAME", ""))
        Assert.True(ini.GetBoolText("LOG", False))
        Assert.True(ini.HasComments())

        ini.SetString("HTTPPORT", "9090")
        ini.SetString("NEWKEY", "x")
        ' After Write, the reread shows the changed value, and NEWKEY, which was never in the
        ' file, is not there.
        ini.Write()
        Dim reread As New IniFile(path)
        Assert.Equal(9090, reread.GetInt("HTTPPORT", 1))
        Assert.Equal("server one", reread.GetString("NAME", ""))
        Assert.False(reread.HasString("NEWKEY"))
        ' The line keeps its spacing around the equals sign and its comment, which now follows the
        ' new value directly.
        Assert.Contains("HTTPPORT = 9090; web port", File.ReadAllText(path))
        File.Delete(path)
    End Sub

    <Fact>
    Public Sub MediaSampleBuildsAHeaderThatParsesBack()
        ' The timestamps only have to come back unchanged; 100 is the size of the media behind the
        ' header.
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.H264KEY, 7, 100, 637000000000000000L, 12345L)
        ' The buffer holds the header followed by the 100 bytes of media.
        Assert.Equal(MediaSample.HEADERSIZE + 100, sample.samplebuffer.Length)
        Assert.True(sample.videokeyframe)

        Dim parsed As MediaSample = MediaSample.FromData(sample.samplebuffer)
        Assert.NotNull(parsed)
        Assert.Equal(CShort(7), parsed.deviceid)
        Assert.Equal(637000000000000000L, parsed.absolutetimestamp)
        Assert.Equal(12345L, parsed.relativetimestamp)
        Assert.Equal(CShort(SAMPLEMEDIATYPE.VIDEO), parsed.mediatype)
        Assert.Equal(0, parsed.encryptionstatus)
        Assert.True(parsed.videokeyframe)
        ' GetVideoType maps the key-frame subtype back to its codec.
        Assert.Equal(SAMPLEVIDEOTYPE.H264, MediaSample.GetVideoType(parsed.mediasubtype))

        ' a special sample is told apart from a media sample by its first byte
        Dim type As Byte, param As Integer
        ' type and param are filled only for a special sample; a media header gives False.
        Assert.False(MediaSample.IsSpecialHeader(sample.samplebuffer, type, param))
        Assert.True(MediaSample.IsSpecialHeader(MediaSample.Special(3, 42).samplebuffer, type, param))
        Assert.Equal(CByte(3), type)
        Assert.Equal(42, param)
        ' A Zero sample does not parse and gives Nothing.
        Assert.Null(MediaSample.FromData(MediaSample.Zero().samplebuffer))

        ' text samples only pass when asked for, and a cut buffer never parses
        Dim text As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.TEXT, 1, 1, 10, 1L, 1L)
        ' Without the third argument, FromData refuses a text sample.
        Assert.Null(MediaSample.FromData(text.samplebuffer))
        Assert.NotNull(MediaSample.FromData(text.samplebuffer, False, True))
        ' The upper bound of Length - 2 makes the copy one byte shorter than the sample.
        Dim cut(sample.samplebuffer.Length - 2) As Byte
        Buffer.BlockCopy(sample.samplebuffer, 0, cut, 0, cut.Length)
        Assert.Null(MediaSample.FromData(cut))
    End Sub

    <Fact>
    Public Sub MediaSampleReadsTheHeaderOfAnEncryptedSample()
        Dim key(15) As Byte
        ' A fixed key: bytes 0, 7, 14 up to 105.
        For i As Integer = 0 To 15 : key(i) = CByte(i * 7) : Next
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.AUDIO, SAMPLEAUDIOSUBTYPE.G711_64, 4, 40, 9L, 9L)
        Dim crypt As New solrenor.MainCrypt(key, Nothing, Nothing)
        Dim encryptsize As Integer
        ' Encrypting with status 2 must leave the header readable, because FromData takes the
        ' status, the plain data size and the encrypted size from the encrypted buffer.
        Dim encrypted As Byte() = crypt.EncryptSampleData(sample.samplebuffer, sample.datasize, 2, encryptsize, Nothing)

        Dim parsed As MediaSample = MediaSample.FromData(encrypted)
        Assert.NotNull(parsed)
        Assert.Equal(2, parsed.encryptionstatus)
        Assert.Equal(sample.datasize, parsed.datasize)
        Assert.Equal(encryptsize, parsed.encryptsize)
        ' Decryption needs both sizes from the parsed header and must give back the whole original
        ' buffer.
        Dim plain As Byte() = crypt.DecryptSampleData(encrypted, parsed.encryptsize, parsed.datasize)
        Assert.Equal(sample.samplebuffer, plain)
    End Sub

    <Fact>
    Public Sub MediaSampleCarriesActionDataBehindTheMedia()
        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.MJPEG, 2, 50, 5L, 5L)
        ' FromSample appends the six action bytes behind the 50 bytes of media.
        Dim action As MediaSample = MediaSample.FromSample(sample, New Byte() {1, 2, 3, 4, 5, 6})
        Dim parsed As MediaSample = MediaSample.FromData(action.samplebuffer)
        Assert.True(parsed.IsAction())
        Assert.Equal(SAMPLEVIDEOTYPE.MJPEG, MediaSample.GetVideoType(parsed.mediasubtype))
        ' ApplyAction finds the action data where the media ends, so its offset equals the data
        ' size of the plain sample.
        parsed.ApplyAction()
        Assert.Equal(sample.datasize, parsed.actiondataoffset)
        Assert.Equal(6, parsed.actiondatasize)
        ' ResetAction removes the action mark and brings datasize back to that of the plain
        ' sample.
        parsed.ResetAction()
        Assert.False(parsed.IsAction())
        Assert.Equal(sample.datasize, parsed.datasize)
    End Sub

    <Fact>
    Public Sub DynamicExpressionChecksConditionsPerColumn()
        Dim filter As New DynamicExpression
        ' The filter names two columns, and the quotes keep "north gate" together as one value
        ' despite its space.
        filter.Parse("Temp: >30 zone: ""north gate""", True, False, False)
        ' Only the filter is compiled; the rows checked against it are just parsed.
        filter.Compile()

        Dim hot As New DynamicExpression
        ' Column names match without regard to case, Temp against temp, and a zone of "north gate
        ' open" still passes the quoted "north gate".
        hot.Parse("temp: 35 zone: north gate open", True, False, False)
        Assert.True(filter.Check(hot))

        Dim cold As New DynamicExpression
        cold.Parse("temp: 25 zone: north gate", True, False, False)
        ' 25 fails the >30 condition, so one failing column rejects the whole row.
        Assert.False(filter.Check(cold))

        Dim otherzone As New DynamicExpression
        otherzone.Parse("temp: 40 zone: south gate", True, False, False)
        Assert.False(filter.Check(otherzone))

        Dim missing As New DynamicExpression
        missing.Parse("temp: 40", True, False, False)
        ' A row that lacks the zone column fails rather than having that condition skipped.
        Assert.False(filter.Check(missing))

        Dim range As New DynamicExpression
        ' A range condition: the value 1,5 lies within it and 10,5 does not.
        range.Parse("level: IN (1,5; 10)", True, False, False)
        range.Compile()
        Dim inside As New DynamicExpression
        inside.Parse("level: 1,5", True, False, False)
        Assert.True(range.Check(inside))
        Dim outside As New DynamicExpression
        outside.Parse("level: 10,5", True, False, False)
        Assert.False(range.Check(outside))
    End Sub

    <Fact>
    Public Sub H264SequenceParameterSetGivesTheCroppedPictureSize()
        Dim w As New BitWriter
        w.Bits(&H67, 8)        ' NAL header, type 7
        w.Bits(66, 8)          ' profile_idc baseline
        w.Bits(0, 8)           ' constraint flags
        w.Bits(40, 8)          ' level_idc
        w.Golomb(0)            ' seq_parameter_set_id
        w.Golomb(0)            ' log2_max_frame_num_minus4
        w.Golomb(0)            ' pic_order_cnt_type
        w.Golomb(0)            ' log2_max_pic_order_cnt_lsb_minus4
        w.Golomb(1)            ' max_num_ref_frames
        w.Bits(0, 1)           ' gaps_in_frame_num_value_allowed_flag
        ' Widths count 16-pixel macroblocks: 119 + 1 gives 120 * 16 = 1920.
        w.Golomb(119)          ' pic_width_in_mbs_minus1
        ' 67 + 1 map units with frame_mbs_only set give 68 * 16 = 1088 coded rows.
        w.Golomb(67)           ' pic_height_in_map_units_minus1
        w.Bits(1, 1)           ' frame_mbs_only_flag
        w.Bits(1, 1)           ' direct_8x8_inference_flag
        w.Bits(1, 1)           ' frame_cropping_flag
        ' Crop offsets are left, right, top and bottom; for baseline's 4:2:0 one unit is two rows,
        ' so a bottom offset of 4 cuts 8 rows, 1088 down to 1080.
        w.Golomb(0) : w.Golomb(0) : w.Golomb(0) : w.Golomb(4)
        w.Bits(0, 1)           ' vui_parameters_present_flag
        w.Bits(1, 1)           ' rbsp stop bit
        ' Golomb fields produce runs of zero bytes, so the bytes pass through emulation prevention
        ' and the parser sees them as a stream carries them.
        Dim sps As New VideoH264SPS(AddEmulationPrevention(w.ToBytes(0)))
        sps.Parse()
        Assert.Equal(66, sps.profileidc)
        Assert.Equal(40, sps.levelidc)
        Dim size As IntSize = sps.GetVideoSize()
        Assert.Equal(1920, size.width)
        Assert.Equal(1080, size.height)
    End Sub

    <Fact>
    Public Sub H265SequenceParameterSetGivesThePictureSize()
        Dim w As New BitWriter
        w.Bits(&H4201, 16)     ' NAL header, type 33
        w.Bits(0, 4)           ' sps_video_parameter_set_id
        w.Bits(0, 3)           ' sps_max_sub_layers_minus1
        w.Bits(1, 1)           ' sps_temporal_id_nesting_flag
        w.Bits(0, 2) : w.Bits(0, 1) : w.Bits(1, 5)   ' profile space, tier, Main profile
        w.Bits(&H60000000L, 32) ' compatibility flags 1 and 2
        w.Bits(&H9, 4)         ' progressive, interlaced, non-packed, frame-only
        ' 44 zero bits complete the constraint flags before the level.
        w.Bits(0, 44)
        w.Bits(120, 8)         ' general_level_idc
        w.Golomb(0)            ' sps_seq_parameter_set_id
        w.Golomb(1)            ' chroma_format_idc
        ' Sizes are given in luma samples, and with no conformance window they are the picture
        ' size itself.
        w.Golomb(1280)         ' pic_width_in_luma_samples
        w.Golomb(720)          ' pic_height_in_luma_samples
        w.Bits(0, 1)           ' conformance_window_flag
        w.Golomb(0) : w.Golomb(0)   ' bit depths
        w.Golomb(4)            ' log2_max_pic_order_cnt_lsb_minus4
        w.Bits(1, 1)           ' sps_sub_layer_ordering_info_present_flag
        ' Decoded picture buffering, reorder pictures and latency increase for the one sub-layer.
        w.Golomb(4) : w.Golomb(0) : w.Golomb(0)
        ' Coding block sizes, transform sizes and the two transform hierarchy depths, in the order
        ' the SPS holds them.
        w.Golomb(0) : w.Golomb(3) : w.Golomb(0) : w.Golomb(3) : w.Golomb(0) : w.Golomb(0)
        w.Bits(0, 1)           ' scaling_list_enabled_flag
        w.Bits(0, 1) : w.Bits(1, 1) : w.Bits(0, 1)   ' amp, sao, pcm
        w.Golomb(0)            ' num_short_term_ref_pic_sets
        w.Bits(0, 1)           ' long_term_ref_pics_present_flag
        w.Bits(1, 1) : w.Bits(1, 1)   ' temporal mvp, strong intra smoothing
        w.Bits(0, 1)           ' vui_parameters_present_flag
        w.Bits(1, 1)           ' rbsp stop bit
        Dim sps As New VideoH265SPS(AddEmulationPrevention(w.ToBytes(0)))
        sps.Parse()
        ' Main profile was written as 1 in the five profile bits.
        Assert.Equal(1, sps.PTL.generalprofileidc)
        Assert.Equal(120, sps.PTL.generallevelidc)
        Dim size As IntSize = sps.GetVideoSize()
        Assert.Equal(1280, size.width)
        Assert.Equal(720, size.height)
    End Sub

    <Fact>
    Public Sub AV1SequenceHeaderGivesTheMaximumFrameSize()
        Dim w As New BitWriter
        w.Bits(&H8, 8)         ' OBU header: sequence header, no extension, no size field
        w.Bits(0, 3)           ' seq_profile
        w.Bits(1, 1)           ' still_picture
        w.Bits(1, 1)           ' reduced_still_picture_header
        w.Bits(8, 5)           ' seq_level_idx
        ' Each size field then takes 10 + 1 = 11 bits, which is why width and height are written
        ' with 11 bits.
        w.Bits(10, 4) : w.Bits(10, 4)   ' frame width/height bits minus 1
        ' Sizes are stored minus 1: 1279 + 1 = 1280 and 719 + 1 = 720.
        w.Bits(1279, 11) : w.Bits(719, 11)
        w.Bits(0, 1) : w.Bits(1, 1) : w.Bits(1, 1)   ' 128x128 superblock, filter intra, intra edge
        w.Bits(0, 1) : w.Bits(1, 1) : w.Bits(1, 1)   ' superres, cdef, restoration
        w.Bits(0, 1)           ' high_bitdepth
        ' Four zero bytes follow the written bits.
        Dim data As Byte() = w.ToBytes(4)
        ' The header is parsed from offset 0 over the whole padded array.
        Dim header As AV1OBUHeader = VideoAV1OBU.ParseOBUHeader(data, 0, data.Length)
        Assert.Equal(OBUType.OBU_SEQUENCE_HEADER, header.type)
        Dim obu As New VideoAV1OBU(data, header)
        Assert.True(obu.ParseSequenceHeader())
        Assert.Equal(1280, obu.GetSequenceHeader().maxframewidth)
        Assert.Equal(720, obu.GetSequenceHeader().maxframeheight)
        ' The level sits in entry 0, the single operating point of a reduced still picture header.
        Assert.Equal(8, obu.GetSequenceHeader().seqlevelidx(0))

        ' a header cut inside the frame size is refused
        Dim cut(2) As Byte
        ' Three bytes hold 24 bits, but the width field starts only at bit 26 (8 header bits, then
        ' 3 + 1 + 1 + 5 + 4 + 4), so parsing must fail.
        Buffer.BlockCopy(data, 0, cut, 0, 3)
        Assert.False(New VideoAV1OBU(cut, header).ParseSequenceHeader())
    End Sub

    <Fact>
    Public Sub AdminSectionsGrantOnlyTheSectionsInTheRightsText()
        ' The client context takes its number from the state's context, checked below as 3.
        Dim state As New solrenor.BaseCommanderState With {.context = 3}
        ' The last argument is the rights text that decides the admin sections.
        Dim context As New BaseClientContext(state, "op", 1, 10, "", "web", "", "10100000")
        Assert.Equal(CShort(3), context.clientcontext)
        Assert.True(context.IsAdminFor(ADMINSECTION.DEVICES))
        Assert.True(context.IsAdminFor(ADMINSECTION.VIEWS))
        ' A combination passes only when every section in it is granted, which is why DEVICES
        ' together with USERS fails below.
        Assert.True(context.IsAdminFor(ADMINSECTION.DEVICES Or ADMINSECTION.VIEWS))
        Assert.False(context.IsAdminFor(ADMINSECTION.RECORDINGS))
        Assert.False(context.IsAdminFor(ADMINSECTION.USERS))
        Assert.False(context.IsAdminFor(ADMINSECTION.LICENSE))
        Assert.False(context.IsAdminFor(ADMINSECTION.DEVICES Or ADMINSECTION.USERS))
        Assert.True(context.IsAdminForAny())

        ' An empty rights text grants no section.
        context.UpdateAdminSections("")
        Assert.False(context.IsAdminFor(ADMINSECTION.DEVICES))
        Assert.False(context.IsAdminForAny())
    End Sub

    <Fact>
    Public Sub CameraRightsComeFromTheUserRowUnlessDeviceRestrictionsExist()
        Dim admin As New MainAdministratorDataSet
        Dim server As New MainServerDataSet
        Dim user As MainAdministratorDataSet.USERSRow = admin.USERS.NewUSERSRow()
        user.id = 1 : user.internalid = 10 : user.groupid = 0 : user.dynamicgroupids = "EMPTY" : user.dynamicgroupschedule = "EMPTY"
        ' global layout: slot 0 reads position 0, slot 2 reads position 3, slot 5 reads position 9
        user.rights = "1001000001" & New String("0"c, 28)
        user.mptzpriority = 3 : user.recordlimit = 0 : user.talkpriority = 1 : user.protectlevel = 1
        admin.USERS.AddUSERSRow(user)

        Dim context As New BaseClientContext(New solrenor.BaseCommanderState, "op", 1, 10, "", "web", "", "")
        ' With no restriction rows, the user row's rights and PTZ priority apply to device 4,
        ' which no table names.
        context.UpdateSecurity(admin.USERS, admin.USERGROUP, server.RESTRICTIONS, 0, 0, Nothing)
        Assert.True(context.GetCameraPermission(4, CType(0, SecurityCommon.CameraPermissions), Nothing))
        Assert.False(context.GetCameraPermission(4, CType(1, SecurityCommon.CameraPermissions), Nothing))
        Assert.True(context.GetCameraPermission(4, CType(2, SecurityCommon.CameraPermissions), Nothing))
        Assert.True(context.GetCameraPermission(4, CType(5, SecurityCommon.CameraPermissions), Nothing))
        ' 3 is the user's mptzpriority.
        Assert.Equal(3, context.GetCameraPTZPriority(4))

        ' a restriction row limits the user to the devices it names, with its own layout
        Dim restriction As MainServerDataSet.RESTRICTIONSRow = server.RESTRICTIONS.NewRESTRICTIONSRow()
        restriction.userinternalid = 10 : restriction.userid = 1 : restriction.deviceid = 2
        restriction.rights = "1100000100000000000"
        restriction.ptzpriority = 7 : restriction.recordlimit = 0 : restriction.talkpriority = 1 : restriction.protectlevel = 1
        server.RESTRICTIONS.AddRESTRICTIONSRow(restriction)
        ' UpdateSecurity runs again so that the new restriction row is taken in.
        context.UpdateSecurity(admin.USERS, admin.USERGROUP, server.RESTRICTIONS, 0, 0, Nothing)
        Assert.True(context.GetCameraPermission(2, CType(1, SecurityCommon.CameraPermissions), Nothing))
        Assert.True(context.GetCameraPermission(2, CType(5, SecurityCommon.CameraPermissions), Nothing))
        Assert.False(context.GetCameraPermission(2, CType(7, SecurityCommon.CameraPermissions), Nothing))
        Assert.Equal(7, context.GetCameraPTZPriority(2))
        ' Device 4 is not named by the restriction, so once a restriction exists it loses even
        ' permission 0 and its priority falls to 1.
        Assert.False(context.GetCameraPermission(4, CType(0, SecurityCommon.CameraPermissions), Nothing))
        Assert.Equal(1, context.GetCameraPTZPriority(4))
    End Sub

    <Fact>
    Public Sub FileReplayEngineExportsARecordingUnderANewPassword()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "belnotec-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim source As String = Path.Combine(folder, "clear.ats")
        ' A clear file: a 16-byte header whose bytes 4 to 7 hold the integer 3, followed by three
        ' MJPEG samples.
        Using stream As New FileStream(source, FileMode.Create)
            Dim header(15) As Byte
            header(0) = 10 : header(1) = 10 : header(2) = 10 : header(3) = 11
            Buffer.BlockCopy(BitConverter.GetBytes(3), 0, header, 4, 4)
            stream.Write(header, 0, 16)
            For i As Integer = 0 To 2
                Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, SAMPLEVIDEOSUBTYPE.MJPEG, 1, 64, 1000000L + i, 100L * i)
                ' Each sample gets a different byte at offset 40, so the three samples differ.
                sample.samplebuffer(40) = CByte(i + 1)
                ' Only datasize bytes of each sample are written.
                stream.Write(sample.samplebuffer, 0, sample.datasize)
            Next
        End Using

        Dim noKeys(2)() As Byte
        ' The clear file is loaded with the empty keys.
        HashHelper.GetEmptyKeys(noKeys)
        Dim engine As New FileReplayEngine(Nothing, False)
        Dim clearheader As GALVEFENFileHeader = engine.LoadHeader(source)
        Assert.False(clearheader.isencrypted)
        Assert.Equal(0, engine.LoadFile(clearheader, source, noKeys))
        Dim target As String = Path.Combine(folder, "secret.ats")
        ' Export writes the loaded recording to target under the password "secret"; as with
        ' LoadFile, 0 means success.
        Assert.Equal(0, engine.Export(target, "", "secret", Nothing))

        Dim exported As New FileReplayEngine(Nothing, False)
        Dim header2 As GALVEFENFileHeader = exported.LoadHeader(target)
        Assert.True(header2.isencrypted)
        Assert.Equal(3, header2.samplecount)
        Dim goodKeys(2)() As Byte
        ' Keys from the same password open the export, while keys from another password make
        ' LoadFile return -2.
        HashHelper.GetPasswordKeys("secret", goodKeys)
        Assert.Equal(0, exported.LoadFile(header2, target, goodKeys))
        Dim badKeys(2)() As Byte
        HashHelper.GetPasswordKeys("other", badKeys)
        ' A fresh engine and a freshly read header keep the failed load apart from the engine that
        ' already holds the file.
        Assert.Equal(-2, New FileReplayEngine(Nothing, False).LoadFile(exported.LoadHeader(target), target, badKeys))
        Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub StateWebSocketJoinsAFragmentedTextMessage()
        ' "hello" with an e-acute, split inside its two bytes: a TEXT frame without FIN, then
        ' a final CONTINUATION frame, both masked as a client sends them.
        Dim text As Byte() = Encoding.UTF8.GetBytes("h" & ChrW(&HE9) & "llo")
        Dim mask As Byte() = {1, 2, 3, 4}
        Dim frames As New List(Of Byte)
        ' The first frame's head &H1 is the text opcode with FIN clear, and the second's &H80 is
        ' FIN with opcode 0, a continuation. The first frame takes two bytes: "h" and the first of
        ' the two bytes of the e-acute.
        For Each part In {New With {.head = CByte(&H1), .from = 0, .count = 2}, New With {.head = CByte(&H80), .from = 2, .count = text.Length - 2}}
            frames.Add(part.head)
            ' Each length byte carries the mask bit; both payloads are under 126 bytes, so one
            ' byte holds the size.
            frames.Add(CByte(&H80 Or part.count))
            frames.AddRange(mask)
            For i As Integer = 0 To part.count - 1
                ' The mask index restarts at 0 in each frame, because every frame carries its own
                ' mask.
                frames.Add(text(part.from + i) Xor mask(i Mod 4))
            Next
        Next
        Dim websocket As New StateWebSocket
        Dim received As New List(Of String)
        AddHandler websocket.TextMessage, Sub(w, message) received.Add(message)
        ' The frames are placed straight into the receive buffer, and ParseMessage is told how
        ' many bytes are valid.
        frames.CopyTo(websocket.receivedata)
        Assert.Equal(0, websocket.ParseMessage(frames.Count))
        ' Only one message is raised, after the final frame, with the split character joined back
        ' together.
        Assert.Equal({"h" & ChrW(&HE9) & "llo"}, received.ToArray())
    End Sub

    <Fact>
    Public Sub JPEGFormatHelperReadsTheSizeOfAnImageBehindAnOffset()
        ' 40 bytes before the image, as a sample header stands before its JPEG.
        Dim image As Byte() = {&HFF, &HD8, &HFF, &HC0, 0, 17, 8, 1, &HE0, 2, &H80, 3, 1, &H22, 0, 2, &H11, 1, 3, &H11, 1}
        Dim data(40 + image.Length - 1) As Byte
        Buffer.BlockCopy(image, 0, data, 40, image.Length)
        Dim helper As New JPEGFormatHelper
        ' SetData gives the image's offset and length within the larger buffer, so reading starts
        ' at byte 40.
        helper.SetData(data, 40, image.Length)
        Dim size As IntSize = helper.ReadImageSize()
        Assert.Equal(640, size.width)
        Assert.Equal(480, size.height)
    End Sub

End Class
