Option Explicit On
Option Strict On

Imports belnotec
Imports dalbemex

''' <summary>
''' A frame starts with a packet whose payload opens with a start code and ends at the marked
''' packet. Packets in between must share its RTP timestamp.
''' </summary>
Public Class VideoMP4VESReceiver
    Inherits RTPReceiver

    Private Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000
    Private Const PAYLOADMAXSIZE As Integer = 1024 * 1024 * 10

    'MPEG-4 visual start code values
    Private Const MP4VISUALOBJECTSEQUENCE As Byte = &HB0
    Private Const MP4VISUALOBJECT As Byte = &HB5
    Private Const MP4VIDEOOBJECTMIN As Byte = &H0
    Private Const MP4VIDEOOBJECTMAX As Byte = &H1F
    Private Const MP4VIDEOOBJECTLAYERMIN As Byte = &H20
    Private Const MP4VIDEOOBJECTLAYERMAX As Byte = &H2F
    Private Const MP4VOPGROUP As Byte = &HB3
    Private Const MP4VOP As Byte = &HB6
    Private Const MP4PARSE As Integer = 1024

    ''' <summary>
    ''' The values match the two-bit vop_coding_type field of the VOP header.
    ''' </summary>
    Private Enum MP4CodingType As Integer
        MP4VOPTYPEI = 0
        MP4VOPTYPEP = 1
        MP4VOPTYPEB = 2
        MP4VOPTYPES = 3
    End Enum

    Private parseerror As Boolean
    Private expectingnewframe As Boolean

    Private configdata As Byte()
    Private configsize As Integer
    Private mediadata As Byte()
    Private mediasize As Integer

    Private currentrtptimestamp As UInteger
    Private currentabsolutetimestamp As Int64
    Private currentrelativetimestamp As Int64
    Private currentcodingtype As MP4CodingType
    Private fragmentlist As List(Of RTPPacket)
    Private fragmenttotalsize As Integer
    Private videowidth As Integer
    Private videoheight As Integer


    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport,
                   udpport As Integer, dynamicpayload As Integer, frequency As Integer,
                   configuration As Byte(), configurationsize As Integer, width As Integer, height As Integer,
                   initialclocktimestamp As Long)
        ' A frequency of 0 falls back to the 90000 Hz default clock.
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20,
                   If(frequency = 0, PAYLOADDEFAULTRTPFREQUENCY, frequency), initialclocktimestamp)

        fragmentlist = New List(Of RTPPacket)

        videowidth = width
        videoheight = height

        configsize = configurationsize
        configdata = configuration

        mediasize = CommonShared.CreateShortMediaTypeData(mediadata, SAMPLEVIDEOTYPE.MPEG, videowidth, videoheight)

        expectingnewframe = True
    End Sub

    Protected Overrides Sub processrtppacket(packet As RTPPacket)
        Dim packetoffset As Integer
        Dim parselimit As Integer
        Dim i As Integer
        Dim startcodeoffset As Integer
        Dim startcodevalue As Byte
        If parseerror Then Return
        ' Oversized payloads are dropped without changing frame state.
        If packet.payloadsize > PAYLOADMAXSIZE Then Return

        'just read the first bytes of the payload
        'enough to check if its an start of frame or not
        parselimit = 4
        If parselimit > packet.payloadsize Then parselimit = packet.payloadsize
        parselimit += packet.payloadoffset
        startcodeoffset = findstartcodeoffset(packet.packetdata, packet.payloadoffset, parselimit)
        ' The start code value byte follows the 3-byte prefix, so this match means the payload
        ' itself opens with a start code.
        If startcodeoffset = packet.payloadoffset + 3 Then
            'new media frame
            currentrtptimestamp = packet.rtptimestamp
            getrealtimestamps(currentrtptimestamp, currentabsolutetimestamp, currentrelativetimestamp)

            ' Fragments of a frame whose marked packet never arrived are discarded here.
            fragmentlist.Clear()
            fragmenttotalsize = 0

            'parse at most a 1024 bytes to look for the info for the first nalu
            parselimit = MP4PARSE
            If parselimit > packet.payloadsize Then parselimit = packet.payloadsize
            parselimit += packet.payloadoffset

            'check if we have config data at start
            If packet.packetdata(packet.payloadoffset + 3) = MP4VISUALOBJECTSEQUENCE Then
                'we assume sequence header , object data and object layer data all come in one NAL
                'so we scan the first part and we wont parse it
                'we dont check if the payload fields match
                Do
                    startcodeoffset = findstartcodeoffset(packet.packetdata, startcodeoffset, parselimit)
                    If startcodeoffset = -1 Then Exit Do
                    startcodevalue = packet.packetdata(startcodeoffset)
                    Select Case startcodevalue
                        ' Configuration start codes are skipped; the scan stops at the first other
                        ' start code.
                        Case MP4VISUALOBJECT, MP4VIDEOOBJECTMIN To MP4VIDEOOBJECTMAX, MP4VIDEOOBJECTLAYERMIN To MP4VIDEOOBJECTLAYERMAX
                        Case Else
                            Exit Do
                    End Select
                Loop
                'assume config data goes all at the beginning
                'it is enough to see it is no longer then we can parse the configuration data
                If startcodeoffset >= 0 Then startcodeoffset -= 3
            Else
                startcodeoffset = packet.payloadoffset
            End If
            'now parse to get the media data start point
            If startcodeoffset = -1 Then
                'need a new frame
                expectingnewframe = True
                Return
            End If
            ' Copying starts at the first non-configuration start code, backed up 3 bytes to keep
            ' its 00 00 01 prefix. The in-band configuration headers are not copied; key frames
            ' get the stored configdata instead.
            packet.userdata1 = startcodeoffset
            ' This counts the bytes from the copy start to the payload end. For example, offset
            ' 12, size 1000 and copy start 40 give 1000 - 28 = 972.
            packet.userdata2 = packet.payloadsize - (startcodeoffset - packet.payloadoffset)

            Do
                startcodeoffset = findstartcodeoffset(packet.packetdata, startcodeoffset, parselimit)
                If startcodeoffset = -1 Then Exit Do
                startcodevalue = packet.packetdata(startcodeoffset)
            Loop While startcodevalue <> MP4VOP

            If startcodeoffset = -1 Then
                'need a new frame
                expectingnewframe = True
                Return
            End If

            ' The coding type is in the byte after the VOP start code, so that byte must lie
            ' inside the payload.
            If startcodeoffset - packet.payloadoffset + 1 = packet.payloadsize Then
                'wrong partition
                'new start code detected was at the end of packet
                'need a new frame
                expectingnewframe = True
                Return
            End If

            'GOT a new packet layer
            startcodevalue = packet.packetdata(startcodeoffset + 1)
            ' The top two bits give vop_coding_type. For example, &H45 >> 6 = 1, a P frame.
            startcodevalue = startcodevalue >> 6
            currentcodingtype = CType(startcodevalue, MP4CodingType)

            expectingnewframe = False
        Else
            'we expect a new frame but the packet comes 
            'without a start code
            'so we ignore it
            If expectingnewframe Then Return

            'expected to come with same rtp timestamp if not then something changed
            If currentrtptimestamp <> packet.rtptimestamp Then
                'need a new key frame
                expectingnewframe = True
                ' The partial frame is never sent; the next start packet clears it.
                Return
            End If

            'now the layer is all data
            packet.userdata1 = packet.payloadoffset
            packet.userdata2 = packet.payloadsize
        End If

        ' The size is counted before the packet is added, so a packet that passes the limit of
        ' 20,971,520 bytes is never added.
        fragmenttotalsize += packet.userdata2
        'if too much data then claim error
        If fragmenttotalsize > 1024 * 1024 * 20 Then
            'just wait for next key frame
            expectingnewframe = True
            Return
        End If
        fragmentlist.Add(packet)

        'media samples built only on marked packets
        If packet.ismarked Then
            ' A marked frame with no payload bytes yields no sample.
            If fragmenttotalsize = 0 Then
                'there is no actual data, dont create a rtp packet
                'just wait next media statring
                expectingnewframe = True
                Return
            End If

            ' This local shadows the field, so Me.mediasize is needed below to mean the media type
            ' data length.
            Dim mediasize As Integer
            Dim mediasubtype As SAMPLEVIDEOSUBTYPE
            Dim mediasample As MediaSample

            mediasize = fragmenttotalsize
            Select Case currentcodingtype
                Case MP4CodingType.MP4VOPTYPEI
                    'do we get sure it is really a key frame ???
                    'in our test server its the only way to give a key frame
                    mediasubtype = SAMPLEVIDEOSUBTYPE.MPEGKEY
                Case Else
                    mediasubtype = SAMPLEVIDEOSUBTYPE.MPEGOTHER
            End Select
            ' Key frames are sized for the sync header too. For example, 5000 fragment bytes, 20
            ' media type bytes and 30 config bytes give 5000 + 4 + 20 + 2 + 30 = 5056.
            If mediasubtype = SAMPLEVIDEOSUBTYPE.MPEGKEY Then
                'set MP4COMPLETEFRAGMENT header
                'and config data
                mediasize += 4 + Me.mediasize + 2 + Me.configsize
            End If

            'create sample
            mediasample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO,
                                                 CShort(mediasubtype),
                                                 0, mediasize,
                                                 currentabsolutetimestamp, currentrelativetimestamp)
            'we will move the buffer pointer
            'start at the end of header of source
            packetoffset = MediaSample.HEADERSIZE
            If mediasubtype = SAMPLEVIDEOSUBTYPE.MPEGKEY Then
                'in our tests for MP4V the key frames must be sync frames
                'so this will add sync header (with MP4Full - sync point)
                'to have this in proper args we add it here
                mediasample.InsertSyncHeader(packetoffset, Me.mediasize, mediadata, Me.configsize, configdata)
            End If
            ' Fragments are copied in the order they were processed, each giving userdata2 bytes
            ' from userdata1.
            For i = 0 To fragmentlist.Count - 1
                With fragmentlist(i)
                    Buffer.BlockCopy(.packetdata, .userdata1, mediasample.samplebuffer, packetoffset, .userdata2)
                    packetoffset += .userdata2
                End With
            Next i
            firemediasample(mediasample)

            ' Each sample ends the frame, so the next packet must again open with a start code.
            expectingnewframe = True
        End If
    End Sub
End Class
