' Parses an H.265 sequence parameter set to recover the picture size. The constructor strips
' emulation-prevention bytes from the raw NAL unit and stores its bits most significant first.
' Parse then reads the fields in syntax order through readbits and the Exp-Golomb readers, which
' all advance the shared offset cursor. Short-term reference picture sets are parsed in order into
' STRPS, because a predicted set reads the set before it. Parse must run before GetVideoWidth and
' GetVideoHeight, and malformed or truncated data raises FormatException.
Option Strict On
Option Explicit On
Option Infer Off


Imports System.Buffer

Imports System.Math

Imports belnotec.cCommon

Imports System.Collections.Generic

Imports System.Collections

Imports belnotec.cSample

''' <summary>
''' Holds one short-term reference picture set. Depending on inter_ref_pic_set_prediction_flag,
''' either the prediction fields or the explicit negative and positive picture lists are filled.
''' </summary>
Public Class cShortTermRefPicSet


#Region "Declarations"

    Public inter_ref_pic_set_prediction_flag As Boolean


    Public delta_idx_minus1 As Integer


    Public delta_rps_sign As Boolean


    Public abs_delta_rps_minus1 As Integer


    Public used_by_curr_pic_flag() As Boolean



    Public use_delta_flag() As Boolean


    Public num_negative_pics As Integer


    Public num_positive_pics As Integer


    Public delta_poc_s0_minus1() As Integer

    Public used_by_curr_pic_s0_flag() As Boolean


    Public delta_poc_s1_minus1() As Integer

    Public used_by_curr_pic_s1_flag() As Boolean


#End Region

#Region "Constructor"

    ''' <summary>
    ''' Both flag arrays start empty rather than Nothing, so their Length can be read for any set.
    ''' </summary>
    Public Sub New()

        ReDim used_by_curr_pic_flag(-1)

        ReDim use_delta_flag(-1)

    End Sub

#End Region


End Class

Public Class cH265SPS


#Region "Declarations"

    ''' <summary>
    ''' Unescaped NAL unit bits in stream order: index 0 is the most significant bit of the first
    ''' byte.
    ''' </summary>
    Dim spsbits As BitArray


    ''' <summary>
    ''' Bit position of the next read, shared by readbits, the Exp-Golomb readers and
    ''' parseshorttermrefpicset.
    ''' </summary>
    Dim offset As Integer


    ''' <summary>
    ''' Horizontal and vertical chroma subsampling factors, indexed by chroma_format_idc 0 to 3,
    ''' that scale conformance window offsets into luma samples.
    ''' </summary>
    Dim subwidthc() As Integer = New Integer() {1, 2, 2, 1}


    Dim subheightc() As Integer = New Integer() {1, 2, 1, 1}


    ''' <summary>
    ''' Upper bounds checked while parsing; a larger count raises FormatException before any array
    ''' is sized from it.
    ''' </summary>
    Private Const MAXSHORTTERMREFPICSETS As Integer = 64


    Private Const MAXLONGTERMREFPICSSPS As Integer = 32


    Private Const MAXDPBSIZE As Integer = 16

    Dim sps_video_parameter_set_id As Integer


    Dim sps_max_sub_layers_minus1 As Integer


    Dim sps_temporal_id_nesting_flag As Boolean


    Dim PTL As sH265ProfileTierLevel


    Dim sps_seq_parameter_set_id As Integer


    Dim chroma_format_idc As Integer


    Dim separate_colour_plane_flag As Boolean


    Dim pic_width_in_luma_samples As Integer


    Dim pic_height_in_luma_samples As Integer


    Dim conformance_window_flag As Boolean


    Dim conf_win_left_offset As Integer


    Dim conf_win_right_offset As Integer


    Dim conf_win_top_offset As Integer


    Dim conf_win_bottom_offset As Integer


    Dim bit_depth_luma_minus8 As Integer


    Dim bit_depth_chroma_minus8 As Integer


    Dim log2_max_pic_order_cnt_lsb_minus4 As Integer


    Dim sps_sub_layer_ordering_info_present_flag As Boolean


    Dim sps_max_dec_pic_buffering_minus1() As Integer


    Dim sps_max_num_reorder_pics() As Integer


    Dim sps_max_latency_increase_plus1() As Integer


    Dim log2_min_luma_coding_block_size_minus3 As Integer


    Dim log2_diff_max_min_luma_coding_block_size As Integer


    Dim log2_min_luma_transform_block_size_minus2 As Integer


    Dim log2_diff_max_min_luma_transform_block_size As Integer


    Dim max_transform_hierarchy_depth_inter As Integer


    Dim max_transform_hierarchy_depth_intra As Integer


    Dim scaling_list_enabled_flag As Boolean


    Dim sps_scaling_list_data_present_flag As Boolean


    Dim amp_enabled_flag As Boolean


    Dim sample_adaptive_offset_enabled_flag As Boolean


    Dim pcm_enabled_flag As Boolean


    Dim pcm_sample_bit_depth_luma_minus1 As Integer


    Dim pcm_sample_bit_depth_chroma_minus1 As Integer


    Dim log2_min_pcm_luma_coding_block_size_minus3 As Integer


    Dim log2_diff_max_min_pcm_luma_coding_block_size As Integer


    Dim pcm_loop_filter_disabled_flag As Boolean


    Dim num_short_term_ref_pic_sets As Integer


    ''' <summary>
    ''' Filled in index order by Parse; a predicted set reads the entry just before it.
    ''' </summary>
    Dim STRPS() As cShortTermRefPicSet


    Dim long_term_ref_pics_present_flag As Boolean


    Dim num_long_term_ref_pics_sps As Integer


    Dim lt_ref_pic_poc_lsb_sps() As Integer


    Dim used_by_curr_pic_lt_sps_flag() As Boolean


    Dim sps_temporal_mvp_enabled_flag As Boolean


    Dim strong_intra_smoothing_enabled_flag As Boolean


    Dim vui_parameters_present_flag As Boolean


    Dim VUI As sH265VUI

#End Region

#Region "Constructor"


    Public Sub New(spsdata() As Byte)

        Dim nalbits() As Boolean

        Dim nalsize As Integer

        Dim nalstart As Integer

        Dim nalend As Integer

        Dim nalunit() As Byte

        Dim nalunitoffset As Integer

        Dim nalpositions As List(Of Integer)

        Dim index As Integer

        Dim pos As Integer

        Dim nalposition As Integer

        ' Collects the position of every 0x03 escape byte, resuming each search just past the byte
        ' found. For example, 00 00 03 01 at index 10 records 12 and resumes at 13.
        nalpositions = New List(Of Integer)

        index = 0

        Do

            index = detectstartcodeemulationprevention(spsdata, index)

            If index > -1 Then

                nalpositions.Add(index + 2)

                index = index + 3

            End If

        Loop While index <> -1


        ' The output is the input length minus one byte per escape.
        ReDim nalunit(spsdata.Length - nalpositions.Count - 1)

        nalunitoffset = 0

        ' Copies the runs between escape bytes. The first run starts at byte 0, each later run
        ' starts one past an escape, and the last run ends at the end of the data.
        For pos = 0 To nalpositions.Count

            If pos = 0 Then

                nalstart = 0

            Else

                nalstart = nalpositions(pos - 1) + 1

            End If

            If pos < nalpositions.Count Then

                nalend = nalpositions(pos) - 1

            Else

                nalend = spsdata.Length - 1

            End If


            nalsize = nalend - nalstart + 1

            BlockCopy(spsdata, nalstart, nalunit, nalunitoffset, nalsize)

            nalunitoffset += nalsize

        Next


        ' BitArray stores each byte least significant bit first, so the loop below reverses the
        ' eight bits of every byte to match bitstream order. For example, byte 0x80 sets BitArray
        ' index 7, which becomes index 0.
        spsbits = New BitArray(nalunit)


        ReDim nalbits(7)

        For nalposition = 0 To nalunit.Length - 1


            For pos = 0 To 7

                index = nalposition * 8 + pos

                nalbits(pos) = spsbits(index)

            Next

            For pos = 0 To 7

                index = nalposition * 8 + 7 - pos

                spsbits(index) = nalbits(pos)

            Next

        Next

    End Sub

#End Region

#Region "Methods"


    Public Sub Parse()


        Dim subLayerProfilePresentFlag() As Boolean

        Dim subLayerLevelPresentFlag() As Boolean

        Dim i As Integer

        Dim reserved_zero_2bits As Integer

        Dim n As Integer

        Dim scalingListPredModeFlag As Boolean

        Dim scalingListDC As Integer

        Dim coefNum As Integer

        Dim sizeId As Integer

        Dim matrixId As Integer

        Dim sizeOfMatrix As Integer

        Dim scalingListDeltaCoef As Integer


        ' Starts after the 16-bit NAL unit header. Every read below advances offset, so the reads
        ' must follow the SPS syntax order exactly.
        offset = 16


        sps_video_parameter_set_id = readbits(4)


        sps_max_sub_layers_minus1 = readbits(3)

        sps_temporal_id_nesting_flag = readbits(1) = 1


        PTL.general_profile_space = readbits(2)


        PTL.general_tier_flag = readbits(1) = 1


        PTL.general_profile_idc = readbits(5)

        ReDim PTL.general_profile_compatibility_flag(31)

        For n = 0 To 31

            PTL.general_profile_compatibility_flag(n) = readbits(1) = 1

        Next

        PTL.general_progressive_source_flag = readbits(1) = 1


        PTL.general_interlaced_source_flag = readbits(1) = 1


        PTL.general_non_packed_constraint_flag = readbits(1) = 1

        PTL.general_frame_only_constraint_flag = readbits(1) = 1


        ' Skips 44 bits of the general profile that are not kept, landing on general_level_idc.
        offset = offset + 44

        PTL.general_level_idc = readbits(8)


        ' These arrays have sps_max_sub_layers_minus1 entries; with a value of 0 they are empty
        ' and the loop does not run.
        ReDim subLayerProfilePresentFlag(sps_max_sub_layers_minus1 - 1)

        ReDim subLayerLevelPresentFlag(sps_max_sub_layers_minus1 - 1)


        For i = 0 To sps_max_sub_layers_minus1 - 1


            subLayerProfilePresentFlag(i) = readbits(1) = 1


            subLayerLevelPresentFlag(i) = readbits(1) = 1

        Next


        ' Pads the sub-layer flags to eight pairs of 2 bits each; for example,
        ' sps_max_sub_layers_minus1 = 2 reads 6 pairs, 12 bits.
        If sps_max_sub_layers_minus1 > 0 Then

            For i = sps_max_sub_layers_minus1 To 8 - 1

                reserved_zero_2bits = readbits(2)

            Next

        End If


        ' Sub-layer profile data (88 bits) and level data (8 bits) are skipped, not stored.
        For i = 0 To sps_max_sub_layers_minus1 - 1


            If subLayerProfilePresentFlag(i) Then

                offset = offset + 88

            End If

            If subLayerLevelPresentFlag(i) Then

                offset = offset + 8

            End If


        Next


        sps_seq_parameter_set_id = readgolombunsigned()


        chroma_format_idc = readgolombunsigned()


        ' separate_colour_plane_flag is present only when chroma_format_idc is 3.
        If chroma_format_idc = 3 Then

            separate_colour_plane_flag = readbits(1) = 1

        End If


        pic_width_in_luma_samples = readgolombunsigned()


        pic_height_in_luma_samples = readgolombunsigned()


        conformance_window_flag = readbits(1) = 1

        If conformance_window_flag Then

            conf_win_left_offset = readgolombunsigned()

            conf_win_right_offset = readgolombunsigned()

            conf_win_top_offset = readgolombunsigned()

            conf_win_bottom_offset = readgolombunsigned()

        End If


        bit_depth_luma_minus8 = readgolombunsigned()


        bit_depth_chroma_minus8 = readgolombunsigned()


        log2_max_pic_order_cnt_lsb_minus4 = readgolombunsigned()

        sps_sub_layer_ordering_info_present_flag = readbits(1) = 1

        ' Sized sps_max_sub_layers_minus1 + 1. When the ordering flag is clear, only the last
        ' entry is read and the others stay 0.
        ReDim sps_max_dec_pic_buffering_minus1(sps_max_sub_layers_minus1)

        ReDim sps_max_num_reorder_pics(sps_max_sub_layers_minus1)

        ReDim sps_max_latency_increase_plus1(sps_max_sub_layers_minus1)


        For i = If(sps_sub_layer_ordering_info_present_flag, 0, sps_max_sub_layers_minus1) To sps_max_sub_layers_minus1


            sps_max_dec_pic_buffering_minus1(i) = readgolombunsigned()


            sps_max_num_reorder_pics(i) = readgolombunsigned()


            sps_max_latency_increase_plus1(i) = readgolombunsigned()


        Next

        log2_min_luma_coding_block_size_minus3 = readgolombunsigned()


        log2_diff_max_min_luma_coding_block_size = readgolombunsigned()

        log2_min_luma_transform_block_size_minus2 = readgolombunsigned()

        log2_diff_max_min_luma_transform_block_size = readgolombunsigned()

        max_transform_hierarchy_depth_inter = readgolombunsigned()

        max_transform_hierarchy_depth_intra = readgolombunsigned()


        scaling_list_enabled_flag = readbits(1) = 1

        ' Scaling list data is read only to move offset past it, and no value is kept. For sizeId
        ' 3, matrixId steps by 3, so only matrices 0 and 3 are read.
        If scaling_list_enabled_flag = True Then

            sps_scaling_list_data_present_flag = readbits(1) = 1

            If sps_scaling_list_data_present_flag = True Then


                For sizeId = 0 To 3

                    For matrixId = 0 To 6 - 1 Step If(sizeId = 3, 3, 1)


                        scalingListPredModeFlag = readbits(1) = 1

                        If scalingListPredModeFlag = False Then


                            scalingListDeltaCoef = readgolombunsigned()


                        Else


                            coefNum = 8
                            ' 1 << (4 + 2 * sizeId) gives 16, 64, 256 and 1024 for sizeId 0 to 3,
                            ' capped here at 64 coefficients.
                            sizeOfMatrix = Min(64, 1 << (4 + (sizeId << 1)))
                            If sizeId > 1 Then

                                ' A DC value is present only for sizeId 2 and 3.
                                scalingListDC = readgolombsigned()


                            End If

                            For i = 0 To sizeOfMatrix - 1


                                scalingListDeltaCoef = readgolombsigned()


                            Next

                        End If

                    Next

                Next

            End If

        End If


        amp_enabled_flag = readbits(1) = 1

        sample_adaptive_offset_enabled_flag = readbits(1) = 1

        pcm_enabled_flag = readbits(1) = 1

        If pcm_enabled_flag Then

            pcm_sample_bit_depth_luma_minus1 = readbits(4)

            pcm_sample_bit_depth_chroma_minus1 = readbits(4)

            log2_min_pcm_luma_coding_block_size_minus3 = readgolombunsigned()


            log2_diff_max_min_pcm_luma_coding_block_size = readgolombunsigned()


            pcm_loop_filter_disabled_flag = readbits(1) = 1

        End If


        ' More than 64 sets raises FormatException; 0 sets leaves STRPS empty.
        num_short_term_ref_pic_sets = readgolombunsigned()

        If num_short_term_ref_pic_sets > MAXSHORTTERMREFPICSETS Then

            Throw New FormatException

        End If

        ReDim STRPS(num_short_term_ref_pic_sets - 1)


        ' Each set must be stored before the next is parsed, because a predicted set reads
        ' STRPS(index - 1).
        For i = 0 To num_short_term_ref_pic_sets - 1

            STRPS(i) = parseshorttermrefpicset(i, num_short_term_ref_pic_sets)

        Next

        long_term_ref_pics_present_flag = readbits(1) = 1

        If long_term_ref_pics_present_flag Then

            num_long_term_ref_pics_sps = readgolombunsigned()

            If num_long_term_ref_pics_sps > MAXLONGTERMREFPICSSPS Then

                Throw New FormatException

            End If

            ReDim lt_ref_pic_poc_lsb_sps(num_long_term_ref_pics_sps - 1)

            ReDim used_by_curr_pic_lt_sps_flag(num_long_term_ref_pics_sps - 1)


            For i = 0 To num_long_term_ref_pics_sps - 1

                ' Each LSB field is log2_max_pic_order_cnt_lsb_minus4 + 4 bits wide; for example,
                ' a value of 4 gives 8-bit fields.
                lt_ref_pic_poc_lsb_sps(i) = readbits(log2_max_pic_order_cnt_lsb_minus4 + 4)

                used_by_curr_pic_lt_sps_flag(i) = readbits(1) = 1

            Next

        End If

        sps_temporal_mvp_enabled_flag = readbits(1) = 1

        strong_intra_smoothing_enabled_flag = readbits(1) = 1

        vui_parameters_present_flag = readbits(1) = 1


        ' Only aspect ratio and overscan information are read from the VUI, and Parse returns
        ' after overscan_appropriate_flag.
        If vui_parameters_present_flag Then

            VUI.aspect_ratio_info_present_flag = readbits(1) = 1

            If VUI.aspect_ratio_info_present_flag Then

                VUI.aspect_ratio_idc = readbits(8)

                ' An aspect_ratio_idc of 255 is followed by an explicit 16-bit width and height.
                If VUI.aspect_ratio_idc = 255 Then


                    VUI.sar_width = readbits(16)

                    VUI.sar_height = readbits(16)

                End If

            End If

            VUI.overscan_info_present_flag = readbits(1) = 1

            If VUI.overscan_info_present_flag Then

                VUI.overscan_appropriate_flag = readbits(1) = 1

            End If

        End If


    End Sub

    ''' <summary>
    ''' Luma width minus the left and right conformance window offsets, scaled by subwidthc; the
    ''' offsets apply only when conformance_window_flag was set. The chroma_format_idc &lt;= 3 test
    ''' keeps the index inside the four-entry table.
    ''' </summary>
    Public Function GetVideoWidth() As Integer

        GetVideoWidth = pic_width_in_luma_samples

        If chroma_format_idc <= 3 AndAlso conformance_window_flag Then

            GetVideoWidth -= (conf_win_left_offset + conf_win_right_offset) * subwidthc(chroma_format_idc)

        End If

    End Function

    ''' <summary>
    ''' Works like the width calculation; for example, 1088 lines with chroma_format_idc 1 and a
    ''' bottom offset of 4 give 1088 - 4 * 2 = 1080.
    ''' </summary>
    Public Function GetVideoHeight() As Integer

        GetVideoHeight = pic_height_in_luma_samples

        If chroma_format_idc <= 3 AndAlso conformance_window_flag Then

            GetVideoHeight -= (conf_win_top_offset + conf_win_bottom_offset) * subheightc(chroma_format_idc)

        End If

    End Function

    Private Function parseshorttermrefpicset(index As Integer, total As Integer) As cShortTermRefPicSet

        Dim currentPicSet As New cShortTermRefPicSet

        Dim pic As Integer

        Dim rIdx As Integer

        Dim refnum As Integer

        Dim i As Integer


        ' The first set is never predicted, so no flag bit is read for index 0.
        currentPicSet.inter_ref_pic_set_prediction_flag = False

        If index <> 0 Then

            currentPicSet.inter_ref_pic_set_prediction_flag = readbits(1) = 1

        End If


        If currentPicSet.inter_ref_pic_set_prediction_flag Then

            ' Parse always passes index < total, so delta_idx_minus1 is not read here and stays 0,
            ' making rIdx equal to index - 1.
            If index = total Then

                currentPicSet.delta_idx_minus1 = readgolombunsigned()

            End If


            currentPicSet.delta_rps_sign = readbits(1) = 1


            currentPicSet.abs_delta_rps_minus1 = readgolombunsigned()

            rIdx = index - (currentPicSet.delta_idx_minus1 + 1)

            refnum = 0


            If rIdx >= total Then


                Throw New FormatException

            End If

            ' Counts the entries of the reference set. For a predicted reference, it counts
            ' entries that are used or use delta; otherwise it adds the negative and positive
            ' picture counts. For example, 2 negative and 1 positive pictures give refnum 3.
            If STRPS(rIdx).inter_ref_pic_set_prediction_flag Then

                For pic = 0 To STRPS(rIdx).used_by_curr_pic_flag.Length - 1

                    If STRPS(rIdx).used_by_curr_pic_flag(pic) Or STRPS(rIdx).use_delta_flag(pic) Then

                        refnum = refnum + 1

                    End If


                Next

            Else

                refnum = STRPS(rIdx).num_negative_pics + STRPS(rIdx).num_positive_pics

            End If


            ' The arrays get refnum + 1 entries, and the loop reads refnum + 1 flag pairs, so the
            ' example above reads four. use_delta_flag defaults to True and is read only when
            ' used_by_curr_pic_flag is clear.
            ReDim currentPicSet.used_by_curr_pic_flag(refnum)

            ReDim currentPicSet.use_delta_flag(refnum)


            For pic = 0 To UBound(currentPicSet.use_delta_flag)

                currentPicSet.use_delta_flag(pic) = True

            Next

            For pic = 0 To refnum


                currentPicSet.used_by_curr_pic_flag(pic) = readbits(1) = 1


                If Not currentPicSet.used_by_curr_pic_flag(pic) Then

                    currentPicSet.use_delta_flag(pic) = readbits(1) = 1

                End If


            Next

        Else


            currentPicSet.num_negative_pics = readgolombunsigned()


            currentPicSet.num_positive_pics = readgolombunsigned()


            ' Either count above 16 raises FormatException; a count of 0 gives empty arrays.
            If currentPicSet.num_negative_pics > MAXDPBSIZE OrElse currentPicSet.num_positive_pics > MAXDPBSIZE Then

                Throw New FormatException

            End If


            ReDim currentPicSet.delta_poc_s0_minus1(currentPicSet.num_negative_pics - 1)


            ReDim currentPicSet.used_by_curr_pic_s0_flag(currentPicSet.num_negative_pics - 1)


            ReDim currentPicSet.delta_poc_s1_minus1(currentPicSet.num_positive_pics - 1)


            ReDim currentPicSet.used_by_curr_pic_s1_flag(currentPicSet.num_positive_pics - 1)


            For i = 0 To currentPicSet.num_negative_pics - 1


                currentPicSet.delta_poc_s0_minus1(i) = readgolombunsigned()


                currentPicSet.used_by_curr_pic_s0_flag(i) = readbits(1) = 1

            Next

            For i = 0 To currentPicSet.num_positive_pics - 1


                currentPicSet.delta_poc_s1_minus1(i) = readgolombunsigned()


                currentPicSet.used_by_curr_pic_s1_flag(i) = readbits(1) = 1

            Next

        End If


        Return currentPicSet

    End Function

    ''' <summary>
    ''' Reads bits most significant first and advances offset; for example, bits 1, 0, 1 give 5. A
    ''' request for more than 30 bits, or past the end, raises FormatException, and a request for 0
    ''' bits returns 0 without moving.
    ''' </summary>
    Private Function readbits(bits As Integer) As Integer

        Dim result As Integer

        Dim index As Integer


        If bits > 30 OrElse bits > spsbits.Length - offset Then


            Throw New FormatException

        End If


        For index = offset To offset + bits - 1


            If index > offset Then

                result <<= 1

            End If


            If spsbits(index) Then

                result = result Or 1

            End If

        Next

        offset += bits

        Return result


    End Function

    ''' <summary>
    ''' Exp-Golomb decoding: counts the leading zero bits, reads that count plus one bits (including
    ''' the terminating 1), then subtracts 1. For example, 00101 has two zeros, reads 101 = 5 and
    ''' returns 4. Running out of data, or more than 29 zeros, ends in a FormatException from
    ''' readbits.
    ''' </summary>
    Private Function readgolombunsigned() As Integer

        Dim bits As Integer

        Dim exponent As Integer

        Do Until offset >= spsbits.Length OrElse spsbits(offset)


            exponent = exponent + 1


            offset = offset + 1

        Loop

        exponent = exponent + 1

        bits = readbits(exponent)

        Return bits - 1

    End Function

    ''' <summary>
    ''' Maps the unsigned code to a signed value: odd k gives (k + 1) / 2 and even k gives -k / 2.
    ''' For example, 1, 2, 3, 4 become 1, -1, 2, -2, and 0 stays 0.
    ''' </summary>
    Private Function readgolombsigned() As Integer

        Dim value As Integer

        Dim positive As Boolean

        value = readgolombunsigned()


        positive = value Mod 2 = 0

        If positive Then

            Return value \ -2

        Else

            Return (value + 1) \ 2

        End If


    End Function

    ''' <summary>
    ''' Returns the position of the first 00 00 03 xx, with xx at most 3, at or after offset, or -1
    ''' if there is none. The parameter shadows the field offset, so the bit cursor is untouched. A
    ''' match needs four bytes, so a 00 00 03 among the last three bytes is never found.
    ''' </summary>
    Private Function detectstartcodeemulationprevention(data() As Byte, offset As Integer) As Integer

        Dim index As Integer

        Dim count As Integer

        Dim bytes As Integer

        index = -1

        bytes = data.Length

        For count = offset To bytes - 1

            If bytes - count < 4 Then Exit For

            If data(count) = 0 AndAlso
                    data(count + 1) = 0 AndAlso
                    data(count + 2) = 3 AndAlso
                    data(count + 3) <= 3 Then

                index = count

                Exit For

            End If

        Next

        Return index

    End Function

#End Region

End Class
