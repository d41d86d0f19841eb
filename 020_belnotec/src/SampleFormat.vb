''' <summary>
''' Codes of the 28-byte sample header that MediaSample writes and reads: byte 0 is CONTROL.MAIN
''' (CONTROL.SPECIAL, 0, for a special sample, whose header is all zero apart from its type and
''' param), byte 1 the encryption status, byte 2 the subtype and byte 3 the media type. A clear
''' sample carries &amp;HCC twice, as the older parsers write it; the encrypted status bytes are
''' those solrenor.MainCrypt writes for statuses 1 to 4 (&amp;HC1..&amp;HC4).
''' </summary>
Public Module SampleFormat
    ''' <summary>
    ''' Subtype flag of a sample that carries action data after its media (SAMPLEVIDEOSUBTYPE.ACTION).
    ''' </summary>
    Public Const SAMPLEEXTENSION As Short = SAMPLEVIDEOSUBTYPE.ACTION
    Public Const SPECIAL_ZERO As Byte = 0
End Module

Public Class SAMPLEID
    Public Enum CONTROL As Byte
        SPECIAL = 0
        MAIN = &HCC
        SAMPLE = &HCC
        SAMPLER = &HC1
        CRYPTON = &HC2
        CRYPTOFF = &HC3
        CRYPTSTAND = &HC4
    End Enum
    ''' <summary>
    ''' Marks the sync block (media type header and configuration) that InsertSyncHeader writes
    ''' ahead of the video data of a key sample; BaseMediaType reads it back as mediaseries 100.
    ''' </summary>
    Public Const PACKET As Short = 100
End Class

''' <summary>
''' Sample subtypes: the VIDEO codes are those of SAMPLEVIDEOSUBTYPE (key and non-key per codec);
''' the MPEG-2/MPEG-4/CDW codes are the sequence and picture headers of older recordings that
''' FileReplayEngine steps over.
''' </summary>
Public Class SAMPLESUBTYPE
    Public Enum VIDEO As Short
        MJPEG = SAMPLEVIDEOSUBTYPE.MJPEG
        MPEG1I = SAMPLEVIDEOSUBTYPE.MPEGKEY
        MPEG1P = SAMPLEVIDEOSUBTYPE.MPEGOTHER
        H264I = SAMPLEVIDEOSUBTYPE.H264KEY
        H264P = SAMPLEVIDEOSUBTYPE.H264OTHER
        H265I = SAMPLEVIDEOSUBTYPE.H265KEY
        H265P = SAMPLEVIDEOSUBTYPE.H265OTHER
        AV1I = SAMPLEVIDEOSUBTYPE.AV1KEY
        AV1P = SAMPLEVIDEOSUBTYPE.AV1OTHER
    End Enum
    Public Const MPEG2SEQ As Short = 13
    Public Const MPEG2PIC As Short = 14
    Public Const MPEG4VO As Short = 15
    Public Const MPEG4GOV As Short = 16
    Public Const MPEG4M2V As Short = 17
    Public Const MPEG4M2VGOP As Short = 18
    Public Const CDWSEQ As Short = 19
    Public Const CDWHEADER As Short = 20
End Class
