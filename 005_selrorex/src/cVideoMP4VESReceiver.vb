Imports belnotec
Imports solrenor
Imports dalbemex

''' <summary>
''' Receives an MPEG-4 Visual elementary stream over RTP. Picture size and configuration data are
''' fixed when the object is constructed.
''' </summary>
Public Class cVideoMP4VESReceiver
    Inherits cRTPReceiver

    '    RFC-3640 section 4.3.2 Usage of the RTP Timestamp and the RTP Marker Bit for Video
    '    The RTP timestamp MUST represent the sampling instance of the VO, VOP, or GOV access unit.
    '    The RTP timestamps of different access units MUST be non-decreasing (even if the access unit carried
    '    in the RTP packet stream is not monotonically increasing in sampling time during decoding, i.e.
    '    "nonlinear") and MAY be equal (for example if in an AU and all following B-VOPs that are non-
    '    reference VOPs, the VOP_time_increment_resolution has not changed). This is a different behavior
    '    than in MPEG-4 Systems, where the STs and CTs increase monotonically in the access unit stream. By
    '    following the above procedure intra- and inter-stream synchronization of different elementary
    '    streams with varying decoding units is possible. The timestamp increases at the end of the decoding
    '    time of an access unit: 
    '    new CTS = old CTS + (duration of the access unit in decoding order)
    '    except for B-VOPs whose CTS is new CTS = old CTS + (duration of the access unit in
    '    displaying order).
    '    When video is carried as an enhancement layer (see Section 4.3.4), the enhancement-layer CTSs are calculated as follows:
    '    new CTS(EL) = (old CTS(EL) + duration(EL)) / (duration(EL) / duration(BL)) + CTS(BL) or '    = (old CTS(EL) + duration(EL)) * timescale(BL) + CTS(BL)
    '    where CTS(EL) is the CTS of the enhancement layer, duration(EL) is the duration of the
    '    enhancement-layer access unit in decoding order, CTS(BL) is the CTS of the base layer, duration(BL)
    '    is the duration of the base-layer access unit in decoding order, and timescale(BL) is the clock rate in
    '    the base layer.
    '    VOPs that MAY belong to different VOL layers, which are composed together when displayed, MUST all have the same CTS value, and MAY have values equal to the highest layer. Look at VOP_time_increment in the stream for fractional interpolation of timing values between CTS values. If VOPs have different CTS values, they MUST NOT be composed at the receiver. VOPs SHALL be displayed on the basis of their CTS timing.
    '    A picture coded with a backward predictive mode MUST have the same CTS as the previous anchor picture in decoding order.
    '    - "Aggregate all backward-predicted pictures with the succeeding anchor picture in one RTP packet stream. Create an RTP timestamp based on the decoding order of the anchor pictures."
    '    - "Aggregate all backward-predicted pictures with the preceding anchor picture in one RTP packet stream. Create an RTP timestamp based on the decoding order of the anchor pictures."

    '    The above rulesforVOP sto not belong to different VOLs, which are composed together when displayed, differ slightly from the usage of the RTP timestamp for video in [2].
    '    The RTP marker bit MUST be set to one for the last packet of a SL packetized access unit and to zero for all other packets. This is different from the marker bit definition for audio in section 4.2.2.
    '    The assignment of VOPs to access units is discussed in Section 4.3.4 and the relation between access
    '    units and SL-packets is discussed in Section 7.9. 
    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
    ''' <summary>
    ''' The accepted payload range is 0 to 10 MiB, which is 10 * 1024 * 1024 = 10,485,760 bytes.
    ''' </summary>
    Private Const PAYLOADMINSIZE As Integer = 0
    Private Const PAYLOADMAXSIZE As Integer = 1024 * 1024 * 10

    '   Probably the VisualObjectSequence start code, which may not always be part of MPEG4 streams, 
    '   tells to expect a new frame
    Private Const MP4VISUALOBJECTSEQUENCE As Byte = &HB0                'Visual Object Sequence Start Code
    Private Const MP4VISUALOBJECT As Byte = &HB5                        'Visual Object
    ''' <summary>
    ''' Video object and layer codes are inclusive ranges of the byte that follows the 00 00 01
    ''' start code prefix: 0x00-0x1F and 0x20-0x2F.
    ''' </summary>
    Private Const MP4VIDEOOBJECTMIN As Byte = &H0                       'Video Object
    Private Const MP4VIDEOOBJECTMAX As Byte = &H1F                      'Video Object
    Private Const MP4VIDEOOBJECTLAYERMIN As Byte = &H20                 'Video Object Layer
    Private Const MP4VIDEOOBJECTLAYERMAX As Byte = &H2F                 'Video Object Layer
    Private Const MP4VOPGROUP As Byte = &HB3                            'Group of VOP
    Private Const MP4VOP As Byte = &HB6                                 'Vop
    Private Const MP4PARSE As Integer = 1024

    ''' <summary>
    ''' Values match the 2-bit vop_coding_type field of a VOP header, so each of the values 0 to 3
    ''' maps to a member.
    ''' </summary>
    Private Enum MP4CodingType
        MP4VOPTYPEI = 0                                                 'intra - coded, which can be decoded without additional data
        MP4VOPTYPEP = 1                                                 'predictive - forward predicted, which usually references the previous I- or P-VOP
        MP4VOPTYPEB = 2                                                 'bidirectionally - predicted, which references a previous and a following reference VOP
        MP4VOPTYPES = 3                                                 'sprite - coded, similar to an I-VOP, with background areas that do not change
    End Enum

    Private parseerror As Boolean

    Private expectingnewframe As Boolean

    'sequence header for decoding and mediatype data to fill out AmMediaType with picture specific info
    Private configurationdata As Byte()
    Private configurationdatasize As Integer
    Private mediatypedata As Byte()
    Private mediatypedatasize As Integer

    ''' <summary>
    ''' RTP timestamps are 32-bit and wrap. At 90000 Hz that is 4294967296 / 90000, about 47722 s or
    ''' roughly 13.3 hours.
    ''' </summary>
    Private actualrtptimestamp As UInt32                                'RTP timestamp for a Video Object Plane is represented in global variable as uint32, but assigned positive signed int64 pars.rtptimestamp to sample.starttime
    Private actualabsolutetimestamp As Long
    Private actualrelativetimestamp As Long

    Private actualcodingtype As MP4CodingType                           'I-, P-, B-, S-VOP


    Private sample As belnotec.cSample
    ''' <summary>
    ''' Under the marker-bit rule above, one access unit may span several packets. The initializer
    ''' keeps this list non-null from construction.
    ''' </summary>
    Private fragmentlist As New List(Of cRTPReceiver.cRTPPacket)
    Private fragmenttotalsize As Integer

    Private videowidth As Integer
    Private videoheight As Integer

    Public Sub New(ByVal timer As dalbemex.cTimer, ByVal state As cRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal udpport As Integer, ByVal dynamicpayload As Integer, ByVal frequency As Integer, ByVal configuration() As Byte, ByVal configurationsize As Integer, ByVal width As Integer, ByVal height As Integer, ByVal parseextension As Boolean, ByVal initialclocktimestamp As Long)
        ' A frequency of 0 falls back to 90000 Hz. The base constructor takes dynamicpayload
        ' before transport, the reverse of this constructor's parameter order.
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, If(frequency = 0, PAYLOADDEFAULTRTPFREQUENCY, frequency), parseextension, True, initialclocktimestamp)

        videowidth = width
        videoheight = height

        ' Only the array reference is kept, not a copy, so later changes made by the caller show
        ' through here.
        configurationdatasize = configurationsize
        configurationdata = configuration
        ' This must follow the width and height assignments, since the media type data is built
        ' from them once, here.
        mediatypedatasize = cCommon.CreateShortMediaTypeData(mediatypedata, SAMPLEVIDEOTYPE.VIDEO_MP4V, videowidth, videoheight)

        ' Starts true because nothing has been received yet, so the first data begins a frame.
        expectingnewframe = True
    End Sub

End Class
