''' <summary>
''' Turns the payload of an H.264 or H.265 sequence parameter set NAL unit into public fields and
''' derives the cropped picture size from them. Each parser class works in two steps. The
''' constructor strips emulation-prevention bytes and stores the rest as a BitArray reordered so
''' that index 0 is the most significant bit of the first byte. Parse then walks that array with a
''' shared offset cursor, using fixed-width reads and Exp-Golomb reads. Parse must run before
''' GetVideoSize, which only combines fields that are already parsed. Truncated or malformed input
''' surfaces as FormatException from the bit readers or the count guards.
''' </summary>
Public Class VideoH264SPS
    ''' <summary>
    ''' Unescaped SPS bits in stream order: after the constructor's reversal, index 8*n is the most
    ''' significant bit of byte n, which is the order readbits consumes.
    ''' </summary>
    Public spsbits As BitArray

    ''' <summary>
    ''' Bit cursor into spsbits shared by every reader; each read advances it, and Parse resets it
    ''' at its start, so Parse can be run again from the beginning.
    ''' </summary>
    Public offset As Integer

    Public profileidc As Integer
    Public levelidc As Integer
    Public seqparametersetid As Integer
    Public chromaformatidc As Integer
    Public separatecolourplaneflag As Integer
    Public bitdepthlumaminus8 As Integer
    Public bitdepthchromaminus8 As Integer
    Public qpprimeyzerotransformbypassflag As Integer
    Public seqscalingmatrixpresentflag As Integer
    ''' <summary>
    ''' Allocated with 8 or 12 entries only when the scaling matrix flag is set; otherwise it stays
    ''' Nothing.
    ''' </summary>
    Public seqscalinglistpresentflag As Integer()
    Public log2maxframenumminus4 As Integer
    Public picordercnttype As Integer
    Public log2maxpicordercntlsbminus4 As Integer
    Public deltapicorderalwayszeroflag As Integer
    Public offsetfornonrefpic As Integer
    Public offsetfortoptobottomfield As Integer
    Public numrefframesinpicordercntcycle As Integer
    ''' <summary>
    ''' Allocated only for picture order count type 1.
    ''' </summary>
    Public offsetforrefframe As Integer()
    Public maxnumrefframes As Integer
    Public gapsinframenumvalueallowedflag As Integer
    Public picwidthinmbsminus1 As Integer
    Public picheightinmapunitsminus1 As Integer
    Public framembsonlyflag As Integer
    Public mbadaptiveframefieldlag As Integer
    Public direct8x8inferenceflag As Integer
    Public framecroppingflag As Integer
    Public framecropleftoffset As Integer
    Public framecroprightoffset As Integer
    Public framecroptopoffset As Integer
    Public framecropbottomoffset As Integer
    Public vuiparameterspresentflag As Integer
    Public aspectratioinfopresentflag As Integer
    Public aspectratioidc As Integer
    Public sarwidth As Integer
    Public sarheight As Integer

    ''' <summary>
    ''' Fills only spsbits; every other field stays at its default until Parse runs. Parse skips
    ''' exactly one leading byte, so the data is taken to begin at the NAL header byte.
    ''' </summary>
    Public Sub New(spsdata As Byte())
        ' Local cursor that shadows the offset field; the field stays 0 here and is set by Parse.
        Dim offset As Integer

        ' Collects the index of each 03 byte in a 00 00 03 0x pattern with x at most 3. For
        ' example, bytes 25 00 00 03 01 give index 3. The search resumes just after that 03 byte,
        ' so the next match cannot reuse it.
        Dim startcodesalt As New List(Of Integer)()
        Do
            offset = detectstartcodeemulationprevention(spsdata, offset)
            If offset > -1 Then
                startcodesalt.Add(offset + 2)
                offset += 3
            End If
        Loop While offset <> -1

        ' The output is shorter than the input by exactly one byte per removed index.
        Dim sodbdata As Byte() = New Byte(spsdata.Length - startcodesalt.Count - 1) {}
        Dim sodbstart As Integer, sodbend As Integer
        Dim sodboffset As Integer = 0
        Dim sodblength As Integer
        ' Copies the stretches between removed bytes, and the final pass (i equal to the count)
        ' copies the tail. With 25 00 00 03 01 it copies indices 0 to 2 and then index 4, giving
        ' 25 00 00 01. With nothing removed, a single pass copies the whole input.
        For i As Integer = 0 To startcodesalt.Count
            If i = 0 Then
                sodbstart = 0
            Else
                sodbstart = startcodesalt(i - 1) + 1
            End If

            If i < startcodesalt.Count Then
                sodbend = startcodesalt(i) - 1
            Else
                sodbend = spsdata.Length - 1
            End If

            sodblength = sodbend - sodbstart + 1
            Buffer.BlockCopy(spsdata, sodbstart, sodbdata, sodboffset, sodblength)
            sodboffset += sodblength
        Next

        ' BitArray stores each byte least significant bit first, so the loop below reverses every
        ' group of eight bits to put the most significant bit first.
        spsbits = New BitArray(sodbdata)

        Dim bytebits As Boolean() = New Boolean(7) {}
        For i As Integer = 0 To sodbdata.Length - 1
            Dim j As Integer = 0
            Do
                bytebits(j) = spsbits(i * 8 + j)
                j += 1
            Loop While j <= 7

            Dim k As Integer = 0
            Do
                ' Bit k is written back at position 7 - k. For byte 0x80 this leaves spsbits at
                ' the byte's first index True and its other seven bits False.
                spsbits(i * 8 + 7 - k) = bytebits(k)
                k += 1
            Loop While k <= 7
        Next
    End Sub

    '''<summary>
    '''Parse H264 SPS segmentation
    '''</summary>
    Public Sub Parse()
        ' The offset counts bits; the first 8 bits are the one-byte NAL header.
        offset = 8 ' skip NAL header

        profileidc = readbits(8)
        ' Skips the byte of constraint flags and reserved bits between the profile and the level.
        offset += 8 ' flags + reserved
        levelidc = readbits(8)
        seqparametersetid = readgolombunsigned()

        ' Only these profile values code chroma format, bit depths and the scaling matrix; for
        ' other profiles those elements are absent from the bitstream.
        Dim highprofileids As Integer() = {100, 110, 122, 244, 44, 83, 86, 118, 128, 138, _
139, 134, 135}
        If Array.IndexOf(highprofileids, profileidc) > -1 Then
            chromaformatidc = readgolombunsigned()
            ' Only chroma format 3 codes the separate colour plane flag.
            If chromaformatidc = 3 Then
                separatecolourplaneflag = readbits(1)
            End If

            bitdepthlumaminus8 = readgolombunsigned()
            bitdepthchromaminus8 = readgolombunsigned()
            qpprimeyzerotransformbypassflag = readbits(1)
            seqscalingmatrixpresentflag = readbits(1)
            If seqscalingmatrixpresentflag = 1 Then
                ' Eight lists, or twelve when chroma format is 3.
                Dim scalinglistcount As Integer = (If(chromaformatidc <> 3, 8, 12))
                seqscalinglistpresentflag = New Integer(scalinglistcount - 1) {}

                For i As Integer = 0 To scalinglistcount - 1
                    seqscalinglistpresentflag(i) = readbits(1)
                    If seqscalinglistpresentflag(i) = 1 Then
                        ' Indices 0 to 5 are lists of 16 coefficients and later ones lists of 64.
                        ' The values are only consumed so that the cursor stays aligned.
                        If i < 6 Then
                            readscalinglist(16)
                        Else
                            readscalinglist(64)
                        End If
                    End If
                Next
            End If
        ElseIf profileidc <> 183 Then
            ' Profiles outside the list do not code chroma format, so it is set to 1. For profile
            ' 183 it keeps its prior value, which is 0 on a first parse.
            chromaformatidc = 1
        End If

        log2maxframenumminus4 = readgolombunsigned()
        picordercnttype = readgolombunsigned()

        ' Type 0 codes one LSB length and type 1 codes explicit offsets. Any other type adds no
        ' fields here.
        If picordercnttype = 0 Then
            log2maxpicordercntlsbminus4 = readgolombunsigned()
        ElseIf picordercnttype = 1 Then
            deltapicorderalwayszeroflag = readbits(1)
            offsetfornonrefpic = readgolombsigned()
            offsetfortoptobottomfield = readgolombsigned()
            numrefframesinpicordercntcycle = readgolombunsigned()
            ' Each entry takes at least one bit, so a count larger than the bits left cannot be
            ' valid. Checking first prevents an array from being allocated from that count.
            ensureremainingbits(numrefframesinpicordercntcycle)
            offsetforrefframe = New Integer(numrefframesinpicordercntcycle - 1) {}

            For i As Integer = 0 To numrefframesinpicordercntcycle - 1
                offsetforrefframe(i) = readgolombsigned()
            Next
        End If

        maxnumrefframes = readgolombunsigned()
        gapsinframenumvalueallowedflag = readbits(1)
        picwidthinmbsminus1 = readgolombunsigned()
        picheightinmapunitsminus1 = readgolombunsigned()
        ' Flag 0 adds the adaptive frame/field flag; GetVideoSize also doubles the height in map
        ' units when this flag is 0.
        framembsonlyflag = readbits(1)
        If framembsonlyflag = 0 Then
            mbadaptiveframefieldlag = readbits(1)
        End If

        direct8x8inferenceflag = readbits(1)
        framecroppingflag = readbits(1)
        If framecroppingflag = 1 Then
            framecropleftoffset = readgolombunsigned()
            framecroprightoffset = readgolombunsigned()
            framecroptopoffset = readgolombunsigned()
            framecropbottomoffset = readgolombunsigned()
        End If

        ' Only the aspect-ratio part of the VUI is read; nothing after it is parsed.
        vuiparameterspresentflag = readbits(1)

        If vuiparameterspresentflag = 1 Then
            aspectratioinfopresentflag = readbits(1)
            If aspectratioinfopresentflag = 1 Then
                aspectratioidc = readbits(8)
                ' 255 means the ratio is coded as two 16-bit values. Values 1 to 16 index the
                ' tables below, so idc 2 gives 12:11. Values 0 and 17 to 254 leave sarwidth and
                ' sarheight unchanged.
                If aspectratioidc = 255 Then
                    sarwidth = readbits(16)
                    sarheight = readbits(16)
                ElseIf aspectratioidc > 0 AndAlso aspectratioidc < 17 Then
                    Dim sarw As Integer() = {1, 12, 10, 16, 40, 24, 20, 32, 80, 18, _
 15, 64, 160, 4, 3, 2}
                    Dim sarh As Integer() = {1, 11, 11, 11, 33, 11, 11, 11, 33, 11, _
 11, 33, 99, 3, 2, 1}

                    sarwidth = sarw(aspectratioidc - 1)
                    sarheight = sarh(aspectratioidc - 1)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Calling this before Parse yields 16 by 32 from the zero defaults, because frame-only 0
    ''' doubles the single map unit.
    ''' </summary>
    Public Function GetVideoSize() As IntSize
        Dim width As Integer = (picwidthinmbsminus1 + 1) * 16
        Dim heightmapunits As Integer = picheightinmapunitsminus1 + 1
        ' Map units are frame rows of macroblocks when frame-only, or field rows otherwise, so the
        ' factor is 1 or 2.
        Dim frameheightinmbs As Integer = (2 - framembsonlyflag) * heightmapunits
        Dim height As Integer = frameheightinmbs * 16

        Dim chromaarraytype As Integer
        Dim cropunitx As Integer, cropunity As Integer
        Dim subwidthc As Integer, subheightc As Integer

        ' Worked example: width minus1 119 and height units minus1 67 with frame-only 1 give 1920
        ' by 1088. With chroma format 1 and a bottom crop of 4, cropunity is 2 and the height
        ' becomes 1080.
        If framecroppingflag = 1 Then
            ' Separate colour planes are handled like chroma array type 0, so horizontal cropping
            ' is in single samples.
            If separatecolourplaneflag = 0 Then
                chromaarraytype = chromaformatidc
            Else
                chromaarraytype = 0
            End If

            ' A chroma format above 3 leaves both crop units at 0, so the offsets subtract
            ' nothing.
            If chromaarraytype <= 3 Then
                If chromaarraytype = 0 Then
                    cropunitx = 1
                    cropunity = 2 - framembsonlyflag
                Else
                    Select Case chromaarraytype
                        Case 1
                            subwidthc = 2
                            subheightc = 2
                        Case 2
                            subwidthc = 2
                            subheightc = 1
                        Case 3
                            subwidthc = 1
                            subheightc = 1
                    End Select

                    cropunitx = subwidthc
                    cropunity = subheightc * (2 - framembsonlyflag)
                End If
            End If

            width -= (framecropleftoffset + framecroprightoffset) * cropunitx
            height -= (framecroptopoffset + framecropbottomoffset) * cropunity
        End If

        Return New IntSize(width, height)
    End Function

    ''' <summary>
    ''' Consumes one delta-coded scaling list without storing it. Each delta is added to the last
    ''' scale modulo 256, with +256 keeping the result non-negative. Once the next scale reaches 0,
    ''' no more deltas are read and the remaining entries repeat the last scale. Example: deltas 0
    ''' and then -8 give next scales 8 and then 0, so only two deltas are read.
    ''' </summary>
    Private Sub readscalinglist(sizeofscalinglist As Integer)
        Dim lastscale As Integer = 8
        Dim nextscale As Integer = 8

        For j As Integer = 0 To sizeofscalinglist - 1
            If nextscale <> 0 Then
                Dim deltascale As Integer = readgolombsigned()
                nextscale = (lastscale + deltascale + 256) Mod 256
            End If

            lastscale = (If(nextscale = 0, lastscale, nextscale))
        Next
    End Sub

    ''' <summary>
    ''' Throws FormatException when fewer than count bits remain; callers pass element counts whose
    ''' entries each need at least one bit.
    ''' </summary>
    Private Sub ensureremainingbits(count As Integer)
        If count > (spsbits.Length - offset) Then
            Throw New FormatException()
        End If
    End Sub

    ''' <summary>
    ''' Reads bits from the cursor, most significant first, and advances the cursor. Widths over 30
    ''' are rejected so the result fits a non-negative Integer. A read past the end throws
    ''' FormatException rather than an index error. Width 0 returns 0 and leaves the cursor in
    ''' place. Example: bits 1, 0, 1 at width 3 give 5.
    ''' </summary>
    Private Function readbits(bits As Integer) As Integer
        If (bits > 30) OrElse (bits > (spsbits.Length - offset)) Then
            Throw New FormatException()
        End If

        Dim result As Integer
        For i As Integer = offset To offset + bits - 1
            ' Shifting before every bit except the first makes the first bit read the most
            ' significant one.
            If i > offset Then
                result <<= 1
            End If

            If spsbits(i) Then
                result = result Or 1
            End If
        Next

        offset += bits

        Return result
    End Function

    ''' <summary>
    ''' Exp-Golomb decode: leading zero bits are counted and skipped, then that count plus one bits
    ''' are read, starting at the terminating 1, and 1 is subtracted. Example: 0 0 1 1 1 has two
    ''' zeros, so 111 reads as 7 and the result is 6; a lone 1 gives 0. More than 29 zeros, or
    ''' running out of data, makes readbits throw.
    ''' </summary>
    Private Function readgolombunsigned() As Integer
        Dim bits As Integer = 0
        Do While offset <> spsbits.Length AndAlso spsbits(offset) = False
            bits += 1
            offset += 1
        Loop

        bits += 1
        Return readbits(bits) - 1
    End Function

    ''' <summary>
    ''' Maps unsigned codes to signed values, odd codes to positive and even codes to negative.
    ''' Codes 1, 2, 3 and 4 give 1, -1, 2 and -2, and 0 stays 0.
    ''' </summary>
    Private Function readgolombsigned() As Integer
        Dim golombunsigned = readgolombunsigned()
        Dim ret As Integer

        If golombunsigned Mod 2 = 0 Then
            ret = golombunsigned \ (-2)
        Else
            ret = (golombunsigned + 1) \ 2
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Returns the index of the first 00 00 03 0x pattern at or after offset, or -1. The scan needs
    ''' four bytes left, so a 00 00 03 at the very end is kept. An offset past the end skips the
    ''' loop and yields -1.
    ''' </summary>
    Private Function detectstartcodeemulationprevention(data As Byte(), offset As Integer) As Integer
        Dim result As Integer = -1

        Dim datalen As Integer = data.Length
        For i As Integer = offset To datalen - 1
            If datalen - i < 4 Then
                Exit For
            End If

            If data(i) = 0 AndAlso data(i + 1) = 0 AndAlso data(i + 2) = 3 AndAlso data(i + 3) <= 3 Then
                result = i
                Exit For
            End If
        Next

        Return result
    End Function
End Class

''' <summary>
''' Holds one short-term reference picture set in one of two shapes. A predicted set fills the delta
''' fields and the two flag arrays. An explicit set fills the negative and positive counts and their
''' per-picture arrays.
''' </summary>
Public Class ShortTermRefPicSet
    Public interrefpicsetpredictionflag As Boolean
    Public deltaidxminus1 As Integer
    Public deltarpssign As Boolean
    Public absdeltarpsminus1 As Integer
    ''' <summary>
    ''' Start as zero-length arrays, so Length is 0 rather than a null reference for a set that was
    ''' coded explicitly.
    ''' </summary>
    Public usedbycurrpicflag As Boolean() = New Boolean(-1) {}
    Public usedeltaflag As Boolean() = New Boolean(-1) {}
    ''' <summary>
    ''' Filled only for explicitly coded sets; a predicted set leaves them 0.
    ''' </summary>
    Public numnegativepics As Integer
    Public numpositivepics As Integer
    Public deltapocs0minus1 As Integer()
    Public usedbycurrpics0flag As Boolean()
    Public deltapocs1minus1 As Integer()
    Public usedbycurrpics1flag As Boolean()
End Class

''' <summary>
''' Used the same way as the H.264 parser: construct with the NAL bytes, then call Parse, then
''' GetVideoSize. Parse also walks nested profile/tier/level data, the reference picture sets and
''' the first VUI fields.
''' </summary>
Public Class VideoH265SPS
    Public spsbits As BitArray

    Public offset As Integer

    ''' <summary>
    ''' Subsampling factors indexed by chromaformatidc 0 to 3. GetVideoSize multiplies the
    ''' conformance window offsets by them, so under format 1 an offset of 4 removes 8 luma samples.
    ''' </summary>
    Public subwidthc As Integer() = {
1, 2, 2, 1
}
    Public subheightc As Integer() = {
1, 2, 1, 1
}
    Public spsvideoparametersetid As Integer
    Public spsmaxsublayersminus1 As Integer
    Public spstemporalidnestingflag As Boolean
    Public PTL As H265ProfileTierLevel
    Public spsseqparametersetid As Integer
    Public chromaformatidc As Integer
    Public separatecolourplaneflag As Boolean
    Public picwidthinlumasamples As Integer
    Public picheightinlumasamples As Integer
    Public conformancewindowflag As Boolean
    Public confwinleftoffset As Integer
    Public confwinrightoffset As Integer
    Public confwintopoffset As Integer
    Public confwinbottomoffset As Integer
    Public bitdepthlumaminus8 As Integer
    Public bitdepthchromaminus8 As Integer
    Public log2maxpicordercntlsbminus4 As Integer
    Public spssublayerorderinginfopresentflag As Boolean
    Public spsmaxdecpicbufferingminus1 As Integer()
    Public spsmaxnumreorderpics As Integer()
    Public spsmaxlatencyincreaseplus1 As Integer()
    Public log2minlumacodingblocksizeminus3 As Integer
    Public log2diffmaxminlumacodingblocksize As Integer
    Public log2minlumatransformblocksizeminus2 As Integer
    Public log2diffmaxminlumatransformblocksize As Integer
    Public maxtransformhierarchydepthinter As Integer
    Public maxtransformhierarchydepthintra As Integer
    Public scalinglistenabledflag As Boolean
    Public spsscalinglistdatapresentflag As Boolean
    Public ampenabledflag As Boolean
    Public sampleadaptiveoffsetenabledflag As Boolean
    Public pcmenabledflag As Boolean
    Public pcmsamplebitdepthlumaminus1 As Integer
    Public pcmsamplebitdepthchromaminus1 As Integer
    Public log2minpcmlumacodingblocksizeminus3 As Integer
    Public log2diffmaxminpcmlumacodingblocksize As Integer
    Public pcmloopfilterdisabledflag As Boolean
    Public numshorttermrefpicsets As Integer
    Public STRPS As ShortTermRefPicSet()
    Public longtermrefpicspresentflag As Boolean
    Public numlongtermrefpicssps As Integer
    Public ltrefpicpoclsbsps As Integer()
    Public usedbycurrpicltspsflag As Boolean()
    Public spstemporalmvpenabledflag As Boolean
    Public strongintrasmoothingenabledflag As Boolean
    Public vuiparameterspresentflag As Boolean
    Public VUI As H265VUI

    ''' <summary>
    ''' Unescapes and reorders bits exactly as the H.264 constructor does; only spsbits is set, and
    ''' the local offset shadows the field.
    ''' </summary>
    Public Sub New(spsdata As Byte())
        Dim offset As Integer

        Dim startcodesalt As New List(Of Integer)()
        Do
            offset = detectstartcodeemulationprevention(spsdata, offset)
            If offset > -1 Then
                startcodesalt.Add(offset + 2)
                offset += 3
            End If
        Loop While offset <> -1

        Dim sodbdata As Byte() = New Byte(spsdata.Length - startcodesalt.Count - 1) {}
        Dim sodbstart As Integer, sodbend As Integer
        Dim sodboffset As Integer = 0
        Dim sodblength As Integer
        For i As Integer = 0 To startcodesalt.Count
            If i = 0 Then
                sodbstart = 0
            Else
                sodbstart = startcodesalt(i - 1) + 1
            End If

            If i < startcodesalt.Count Then
                sodbend = startcodesalt(i) - 1
            Else
                sodbend = spsdata.Length - 1
            End If

            sodblength = sodbend - sodbstart + 1
            Buffer.BlockCopy(spsdata, sodbstart, sodbdata, sodboffset, sodblength)
            sodboffset += sodblength
        Next

        spsbits = New BitArray(sodbdata)

        Dim bytebits As Boolean() = New Boolean(7) {}
        For i As Integer = 0 To sodbdata.Length - 1
            Dim j As Integer = 0
            Do
                bytebits(j) = spsbits(i * 8 + j)
                j += 1
            Loop While j <= 7

            Dim k As Integer = 0
            Do
                spsbits(i * 8 + 7 - k) = bytebits(k)
                k += 1
            Loop While k <= 7
        Next
    End Sub


    Public Sub Parse()
        ' The NAL header is two bytes, so parsing starts at bit 16.
        offset = 2 * 8 ' Skip 2-byte header

        spsvideoparametersetid = readbits(4)
        spsmaxsublayersminus1 = readbits(3)
        spstemporalidnestingflag = (readbits(1) = 1)

        ' Profile/tier/level order: 2-bit profile space, tier flag, 5-bit profile, 32
        ' compatibility flags, then four source and constraint flags.
        PTL.generalprofilespace = readbits(2)
        PTL.generaltierflag = (readbits(1) = 1)
        PTL.generalprofileidc = readbits(5)
        PTL.generalprofilecompatibilityflag = New Boolean(31) {}
        For i As Integer = 0 To 31
            PTL.generalprofilecompatibilityflag(i) = (readbits(1) = 1)
        Next
        PTL.generalprogressivesourceflag = (readbits(1) = 1)
        PTL.generalinterlacedsourceflag = (readbits(1) = 1)
        PTL.generalnonpackedconstraintflag = (readbits(1) = 1)
        PTL.generalframeonlyconstraintflag = (readbits(1) = 1)
        ' Skips the 44 remaining constraint and reserved bits that come before the level byte.
        offset += 44
        PTL.generallevelidc = readbits(8)

        ' One entry per sublayer below the highest. With spsmaxsublayersminus1 equal to 0 both
        ' arrays are empty and the loops below do nothing.
        Dim subLayerProfilePresentFlag As Boolean() = New Boolean(spsmaxsublayersminus1 - 1) {}
        Dim subLayerLevelPresentFlag As Boolean() = New Boolean(spsmaxsublayersminus1 - 1) {}


        For i As Integer = 0 To spsmaxsublayersminus1 - 1
            subLayerProfilePresentFlag(i) = (readbits(1) = 1)
            subLayerLevelPresentFlag(i) = (readbits(1) = 1)
        Next

        ' Two padding bits follow for each slot from spsmaxsublayersminus1 through 7, so the flag
        ' pairs plus padding always take 16 bits.
        If spsmaxsublayersminus1 > 0 Then
            For i As Integer = spsmaxsublayersminus1 To 7
                readbits(2)
                ' reserved_zero_2bits
            Next
        End If

        ' Sublayer profile data (88 bits) and level (8 bits) are skipped, not stored.
        For i As Integer = 0 To spsmaxsublayersminus1 - 1
            If subLayerProfilePresentFlag(i) Then
                offset += 88
            End If
            If subLayerLevelPresentFlag(i) Then
                offset += 8
            End If
        Next

        spsseqparametersetid = readgolombunsigned()
        chromaformatidc = readgolombunsigned()

        ' Only chroma format 3 codes the separate plane flag; otherwise the flag keeps its prior
        ' value.
        If chromaformatidc = 3 Then separatecolourplaneflag = (readbits(1) = 1)

        picwidthinlumasamples = readgolombunsigned()
        picheightinlumasamples = readgolombunsigned()
        conformancewindowflag = (readbits(1) = 1)
        If conformancewindowflag Then
            confwinleftoffset = readgolombunsigned()
            confwinrightoffset = readgolombunsigned()
            confwintopoffset = readgolombunsigned()
            confwinbottomoffset = readgolombunsigned()
        End If

        bitdepthlumaminus8 = readgolombunsigned()
        bitdepthchromaminus8 = readgolombunsigned()
        log2maxpicordercntlsbminus4 = readgolombunsigned()
        spssublayerorderinginfopresentflag = (readbits(1) = 1)
        ' One slot per sublayer, indexed 0 to spsmaxsublayersminus1.
        spsmaxdecpicbufferingminus1 = New Integer(spsmaxsublayersminus1) {}
        spsmaxnumreorderpics = New Integer(spsmaxsublayersminus1) {}
        spsmaxlatencyincreaseplus1 = New Integer(spsmaxsublayersminus1) {}

        Dim spsmaxsublayerloopstart As Integer
        ' Without per-sublayer info only the highest sublayer's values are coded, so the loop
        ' starts at the last index and the lower slots stay 0.
        spsmaxsublayerloopstart = If(spssublayerorderinginfopresentflag, 0, spsmaxsublayersminus1)

        For i As Integer = spsmaxsublayerloopstart To spsmaxsublayersminus1
            spsmaxdecpicbufferingminus1(i) = readgolombunsigned()
            spsmaxnumreorderpics(i) = readgolombunsigned()
            spsmaxlatencyincreaseplus1(i) = readgolombunsigned()
        Next

        log2minlumacodingblocksizeminus3 = readgolombunsigned()
        log2diffmaxminlumacodingblocksize = readgolombunsigned()
        log2minlumatransformblocksizeminus2 = readgolombunsigned()
        log2diffmaxminlumatransformblocksize = readgolombunsigned()
        maxtransformhierarchydepthinter = readgolombunsigned()
        maxtransformhierarchydepthintra = readgolombunsigned()
        scalinglistenabledflag = (readbits(1) = 1)
        If scalinglistenabledflag Then
            spsscalinglistdatapresentflag = (readbits(1) = 1)
            If spsscalinglistdatapresentflag Then
                ' Consumes scaling list data without keeping it. There are four size ids with six
                ' matrices each, except size 3, which steps by 3 and visits matrices 0 and 3 only.
                For sizeid As Integer = 0 To 3
                    Dim scalingliststep As Integer = If(sizeid = 3, 3, 1)
                    For matrixid As Integer = 0 To 5 Step scalingliststep
                        ' A 0 flag is followed by a single unsigned value; a 1 flag is followed by
                        ' explicit coefficients.
                        If readbits(1) <> 1 Then
                            readgolombunsigned()
                        Else
                            ' 1 << (4 + 2*sizeid) gives 16, 64, 256 and 1024, capped at 64, so
                            ' size 0 has 16 coefficients and every other size has 64.
                            Dim coefnum As Integer = Math.Min(64, 1 << (4 + (sizeid << 1)))
                            ' Sizes 2 and 3 carry one extra signed value before the coefficients.
                            If sizeid > 1 Then
                                readgolombsigned()
                            End If
                            For i As Integer = 0 To coefnum - 1
                                readgolombsigned()
                            Next
                        End If
                    Next
                Next
            End If
        End If
        ampenabledflag = (readbits(1) = 1)
        sampleadaptiveoffsetenabledflag = (readbits(1) = 1)
        pcmenabledflag = (readbits(1) = 1)
        If pcmenabledflag Then
            pcmsamplebitdepthlumaminus1 = readbits(4)
            pcmsamplebitdepthchromaminus1 = readbits(4)
            log2minpcmlumacodingblocksizeminus3 = readgolombunsigned()
            log2diffmaxminpcmlumacodingblocksize = readgolombunsigned()
            pcmloopfilterdisabledflag = (readbits(1) = 1)
        End If
        numshorttermrefpicsets = readgolombunsigned()
        ' Each set needs at least one bit, so the count is checked against the remaining bits
        ' before the array is sized.
        ensureremainingbits(numshorttermrefpicsets)
        STRPS = New ShortTermRefPicSet(numshorttermrefpicsets - 1) {}
        For i As Integer = 0 To numshorttermrefpicsets - 1
            ' Sets are stored one by one before the next is parsed, because a predicted set reads
            ' earlier entries of STRPS.
            STRPS(i) = parseshorttermrefpicset(i, numshorttermrefpicsets)
        Next

        longtermrefpicspresentflag = (readbits(1) = 1)
        If longtermrefpicspresentflag Then
            numlongtermrefpicssps = readgolombunsigned()
            ensureremainingbits(numlongtermrefpicssps)
            ltrefpicpoclsbsps = New Integer(numlongtermrefpicssps - 1) {}
            usedbycurrpicltspsflag = New Boolean(numlongtermrefpicssps - 1) {}
            For i As Integer = 0 To numlongtermrefpicssps - 1
                ' Each value is log2maxpicordercntlsbminus4 + 4 bits wide, so a stored 4 gives
                ' 8-bit reads.
                ltrefpicpoclsbsps(i) = readbits(log2maxpicordercntlsbminus4 + 4)
                usedbycurrpicltspsflag(i) = (readbits(1) = 1)
            Next
        End If
        spstemporalmvpenabledflag = (readbits(1) = 1)
        strongintrasmoothingenabledflag = (readbits(1) = 1)
        vuiparameterspresentflag = (readbits(1) = 1)
        If vuiparameterspresentflag Then
            ' Only the aspect ratio and overscan fields are read. An aspect idc other than 255
            ' leaves sarwidth and sarheight untouched, and the VUI after overscan is not parsed.
            VUI.aspectratioinfopresentflag = (readbits(1) = 1)
            If VUI.aspectratioinfopresentflag Then
                VUI.aspectratioidc = readbits(8)
                If VUI.aspectratioidc = 255 Then
                    VUI.sarwidth = readbits(16)
                    VUI.sarheight = readbits(16)
                End If
            End If
            VUI.overscaninfopresentflag = (readbits(1) = 1)
            If VUI.overscaninfopresentflag Then
                VUI.overscanappropriateflag = (readbits(1) = 1)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Subtracts the conformance window from the coded luma size, scaling each offset by the
    ''' subsampling factor for the chroma format. Example: 1920 by 1088 with format 1 and a bottom
    ''' offset of 4 gives 1920 by 1080. Formats above 3 skip the crop, which keeps the factor arrays
    ''' in range.
    ''' </summary>
    Public Function GetVideoSize() As IntSize
        Dim width As Integer = picwidthinlumasamples
        Dim height As Integer = picheightinlumasamples
        If chromaformatidc <= 3 Then
            If conformancewindowflag Then width -= (confwinleftoffset + confwinrightoffset) * subwidthc(chromaformatidc)
            If conformancewindowflag Then height -= (confwintopoffset + confwinbottomoffset) * subheightc(chromaformatidc)

        End If

        Return New IntSize(width, height)
    End Function

    ''' <summary>
    ''' Parses set number index out of total. Set 0 is never predicted. A predicted set refers to
    ''' set index - (deltaidxminus1 + 1), which must already be stored in STRPS; an explicit set
    ''' codes its negative and positive picture deltas directly.
    ''' </summary>
    Private Function parseshorttermrefpicset(index As Integer, total As Integer) As ShortTermRefPicSet
        Dim refpicset As New ShortTermRefPicSet()
        refpicset.interrefpicsetpredictionflag = False
        If index <> 0 Then
            refpicset.interrefpicsetpredictionflag = (readbits(1) = 1)
        End If
        If refpicset.interrefpicsetpredictionflag Then
            ' Read only when index equals total; otherwise deltaidxminus1 stays 0 and the
            ' reference is the immediately preceding set.
            If index = total Then
                refpicset.deltaidxminus1 = readgolombunsigned()
            End If
            refpicset.deltarpssign = (readbits(1) = 1)
            refpicset.absdeltarpsminus1 = readgolombunsigned()
            Dim refrpsidx As Integer = index - (refpicset.deltaidxminus1 + 1)
            Dim numdeltapocs As Integer = 0
            ' The delta count comes from the reference set. For a predicted reference it is the
            ' entries flagged used or use-delta; for an explicit one it is negative plus positive
            ' pictures. Example: 2 negative and 1 positive give 3.
            If refrpsidx >= total Then
                Throw New FormatException()
            Else
                If STRPS(refrpsidx).interrefpicsetpredictionflag Then
                    For i As Integer = 0 To STRPS(refrpsidx).usedbycurrpicflag.Length - 1
                        If STRPS(refrpsidx).usedbycurrpicflag(i) OrElse STRPS(refrpsidx).usedeltaflag(i) = True Then
                            numdeltapocs += 1
                        End If
                    Next
                Else
                    numdeltapocs = STRPS(refrpsidx).numnegativepics + STRPS(refrpsidx).numpositivepics
                End If
            End If

            ' The arrays hold numdeltapocs + 1 entries, and the loop below reads a used flag for
            ' each of them.
            refpicset.usedbycurrpicflag = New Boolean(numdeltapocs) {}
            refpicset.usedeltaflag = New Boolean(numdeltapocs) {}
            For i As Integer = 0 To UBound(refpicset.usedeltaflag)
                ' Use-delta defaults to True and is read only for entries whose used flag is 0.
                refpicset.usedeltaflag(i) = True
            Next
            For j As Integer = 0 To numdeltapocs
                refpicset.usedbycurrpicflag(j) = (readbits(1) = 1)

                If refpicset.usedbycurrpicflag(j) = False Then
                    refpicset.usedeltaflag(j) = (readbits(1) = 1)
                End If
            Next
        Else
            refpicset.numnegativepics = readgolombunsigned()
            ' Each count is checked against the remaining bits before arrays are sized from it.
            ensureremainingbits(refpicset.numnegativepics)
            refpicset.numpositivepics = readgolombunsigned()
            ensureremainingbits(refpicset.numpositivepics)
            refpicset.deltapocs0minus1 = New Integer(refpicset.numnegativepics - 1) {}
            refpicset.usedbycurrpics0flag = New Boolean(refpicset.numnegativepics - 1) {}
            refpicset.deltapocs1minus1 = New Integer(refpicset.numpositivepics - 1) {}
            refpicset.usedbycurrpics1flag = New Boolean(refpicset.numpositivepics - 1) {}
            For i As Integer = 0 To refpicset.numnegativepics - 1
                refpicset.deltapocs0minus1(i) = readgolombunsigned()
                refpicset.usedbycurrpics0flag(i) = (readbits(1) = 1)
            Next
            For i As Integer = 0 To refpicset.numpositivepics - 1
                refpicset.deltapocs1minus1(i) = readgolombunsigned()
                refpicset.usedbycurrpics1flag(i) = (readbits(1) = 1)
            Next
        End If

        Return refpicset
    End Function

    ''' <summary>
    ''' Throws FormatException when fewer than count bits remain after the cursor.
    ''' </summary>
    Private Sub ensureremainingbits(count As Integer)
        If count > (spsbits.Length - offset) Then
            Throw New FormatException()
        End If
    End Sub


    ''' <summary>
    ''' Fixed-width read, most significant bit first, as in the H.264 class: widths up to 30,
    ''' reading past the end throws FormatException, and width 0 returns 0.
    ''' </summary>
    Private Function readbits(bits As Integer) As Integer
        If (bits > 30) OrElse (bits > (spsbits.Length - offset)) Then
            Throw New FormatException()
        End If

        Dim result As Integer
        For i As Integer = offset To offset + bits - 1
            If i > offset Then
                result <<= 1
            End If

            If spsbits(i) Then
                result = result Or 1
            End If
        Next

        offset += bits

        Return result
    End Function

    ''' <summary>
    ''' Zeros are counted and skipped, then that count plus one bits are read and 1 is subtracted,
    ''' so 0 1 0 decodes to 1.
    ''' </summary>
    Private Function readgolombunsigned() As Integer
        Dim bits As Integer = 0
        Do While offset < spsbits.Length AndAlso spsbits(offset) = False
            bits += 1
            offset += 1
        Loop

        bits += 1
        Return readbits(bits) - 1
    End Function

    ''' <summary>
    ''' Odd codes map to positive values and even codes to negative ones, so code 5 gives 3 and code
    ''' 6 gives -3.
    ''' </summary>
    Private Function readgolombsigned() As Integer
        Dim golombunsigned As Integer = readgolombunsigned()
        Dim ret As Integer

        If golombunsigned Mod 2 = 0 Then
            ret = golombunsigned \ (-2)
        Else
            ret = (golombunsigned + 1) \ 2
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Index of the next 00 00 03 0x with x at most 3 and at least four bytes left, or -1 when
    ''' there is none.
    ''' </summary>
    Private Function detectstartcodeemulationprevention(data As Byte(), offset As Integer) As Integer
        Dim result As Integer = -1

        Dim datalen As Integer = data.Length
        For i As Integer = offset To datalen - 1
            If datalen - i < 4 Then
                Exit For
            End If

            If data(i) = 0 AndAlso data(i + 1) = 0 AndAlso data(i + 2) = 3 AndAlso data(i + 3) <= 3 Then
                result = i
                Exit For
            End If
        Next

        Return result
    End Function
End Class
