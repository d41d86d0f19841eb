Imports belnotec
Imports dalbemex
Imports syranor

''' <summary>
''' Reassembles RTP/JPEG frames from either the RFC 2435 payload or the ONVIF extension form.
''' Each complete frame is emitted as a key-frame sample.
''' </summary>
Public Class VideoJPEGReceiver
    Inherits RTPReceiver

    '' General Constants
    '' ----------------

    Private Const PAYLOADTYPE As Integer = 26
    Private Const PAYLOADRTPFREQUENCY As Integer = 90000

    ''' <summary>
    ''' Size of the RTP/JPEG main header: type-specific 1, offset 3, type 1, Q 1, width 1,
    ''' height 1.
    ''' </summary>
    Private Const PAYLOADMINSIZE As Integer = 8         '' 8=1=0*2*4=tsresource+width+height
    Private Const PAYLOADMAXSIZE As Integer = 10485760  '' 8+JPEG Fragment Max Size      
    ''' <summary>
    ''' DQT segment: marker 2, length 2, precision/id 1, 64 table bytes. The length field
    ''' written, 0x43 = 67, excludes the marker.
    ''' </summary>
    Private Const JPEGQUANTHEADER As Integer = 69       '' 5*2*3=len+class+tableid+table*2*3=table()+precision+tableid*2+table()*2
    ''' <summary>
    ''' DRI segment: marker 2, length 2, interval 2.
    ''' </summary>
    Private Const JPEGDRIHEADER As Integer = 6          '' 2*3=2*(markerid+len)

    '' Jpeg Structure
    '' --------------

    '' Expected offset within the jpeg structure
    Private expectedoffset As Integer
    ''' <summary>
    ''' This is the continuation flag of the ONVIF path, which does not use expectedoffset.
    ''' </summary>
    Private expectednoninitial As Boolean

    '' Current Jpeg parameters being used, extracted from the RTP Image payload
    Private actualjpegtypespecific As Integer
    Private actualjpegtype As Integer            '' 2=0*2*1=interlaced+type
    Private actualjpegquant As Integer       '' 7=0*7 
    Private actualjpegwidth As Integer       '' 8=1*8 
    Private actualjpegheight As Integer      '' 8=1*8 
    Private actualjpegrestartinterval As Integer     '' 0, or four bytes coming from restart interval + count 
    Private actualrtptimestamp As UInteger
    Private actualrtpsequenceex As Long
    Private actualabsolutetimestamp As Long
    Private actualrelativetimestamp As Long

    '' Current quantization tables that are being used, calculated from default ones and 
    '' adjusted by the value of 'q'
    Private quantizationtable1(63) As Byte
    Private quantizationtable2(63) As Byte
    ''' <summary>
    ''' -1 never equals a Q value, so the first packet always builds or loads tables.
    ''' </summary>
    Private quanttablevalue As Integer = -1


    '' Generated moderated sample
    Dim sample As MediaSample

    '' Fragmentation
    '' -------------
    Private fragmentlist As New List(Of RTPPacket)
    Private fragmenttotalsize As Integer
    Private fragmentlastbyte1 As Byte
    Private fragmentlastbyte2 As Byte

    '' ONVIF Extensions
    '' ----------------
    Private onvifextensionset As Boolean
    Private onvifextensionused As Boolean
    Private onvifsofextension() As Byte


    '' Jpeg Codes
    '' ----------

    Private jpeglumaquantizerorig() As Integer = New Integer() {16, 11, 10, 16, 24, 40, 51, 61, _
            12, 12, 14, 19, 26, 58, 60, 55, _
            14, 13, 16, 24, 40, 57, 69, 56, _
            14, 17, 22, 29, 51, 87, 80, 62, _
            18, 22, 37, 56, 68, 109, 103, 77, _
            24, 35, 55, 64, 81, 104, 113, 92, _
            49, 64, 78, 87, 103, 121, 120, 101, _
            72, 92, 95, 98, 112, 100, 103, 99}

    Private jpegchromaquantizerorig() As Integer = New Integer() {17, 18, 24, 47, 99, 99, 99, 99, _
            18, 21, 26, 66, 99, 99, 99, 99, _
            24, 26, 56, 99, 99, 99, 99, 99, _
            47, 66, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99}


    Private jpeglumaquantizerzigzag() As Integer = New Integer() {16, 11, 12, 14, 12, 10, 16, 14, _
            13, 14, 18, 17, 16, 19, 24, 40, _
            26, 24, 22, 22, 24, 49, 35, 37, _
            29, 40, 58, 51, 61, 60, 57, 51, _
            56, 55, 64, 72, 92, 78, 64, 68, _
            87, 69, 55, 56, 80, 109, 81, 87, _
            95, 98, 103, 104, 103, 62, 77, 113, _
            121, 112, 100, 120, 92, 101, 103, 99}

    Private jpegchromaquantizerzigzag() As Integer = New Integer() {17, 18, 18, 24, 21, 24, 47, 26, _
            26, 47, 99, 66, 56, 66, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99, _
            99, 99, 99, 99, 99, 99, 99, 99}


    Private lumdccodelens() As Byte = New Byte() {0, 1, 5, 1, 1, 1, 1, 1, 1, 0, 0, 0, 0, 0, 0, 0}
    Private lumdccodelenssize As Integer = lumdccodelens.Length
    Private lumdcsymbols() As Byte = New Byte() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11}
    Private lumdcsymbolssize As Integer = lumdcsymbols.Length

    Private lumaccodelens() As Byte = New Byte() {0, 2, 1, 3, 3, 2, 4, 3, 5, 5, 4, 4, 0, 0, 1, 125}
    Private lumaccodelenssize As Integer = lumaccodelens.Length
    Private lumacsymbols() As Byte = New Byte() {1, 2, 3, 0, 4, 17, 5, 18, 33, 49, 65, 6, 19, 81, 97, 7, 34, 113, 20, _
            50, 129, 145, 161, 8, 35, 66, 177, 193, 21, 82, 209, 240, 36, 51, 98, 114, 130, _
            9, 10, 22, 23, 24, 25, 26, 37, 38, 39, 40, 41, 42, 52, 53, 54, _
            55, 56, 57, 58, 67, 68, 69, 70, 71, 72, 73, 74, 83, 84, 85, 86, _
            87, 88, 89, 90, 99, 100, 101, 102, 103, 104, 105, 106, 115, 116, 117, 118, _
            119, 120, 121, 122, 131, 132, 133, 134, 135, 136, 137, 138, 146, 147, 148, 149, _
            150, 151, 152, 153, 154, 162, 163, 164, 165, 166, 167, 168, 169, 170, 178, 179, _
            180, 181, 182, 183, 184, 185, 186, 194, 195, 196, 197, 198, 199, 200, 201, 202, _
            210, 211, 212, 213, 214, 215, 216, 217, 218, 225, 226, 227, 228, 229, 230, 231, _
            232, 233, 234, 241, 242, 243, 244, 245, 246, 247, 248, 249, 250}
    Private lumacsymbolssize As Integer = lumacsymbols.Length

    Private chmdccodelens() As Byte = New Byte() {0, 3, 1, 1, 1, 1, 1, 1, 1, 1, 1, 0, 0, 0, 0, 0}
    Private chmdccodelenssize As Integer = chmdccodelens.Length
    Private chmdcsymbols() As Byte = New Byte() {0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11}
    Private chmdcsymbolssize As Integer = chmdcsymbols.Length

    Private chmaccodelens() As Byte = New Byte() {0, 2, 1, 2, 4, 4, 3, 4, 7, 5, 4, 4, 0, 1, 2, 119}
    Private chmaccodelenssize As Integer = chmaccodelens.Length
    Private chmacsymbols() As Byte = New Byte() {0, 1, 2, 3, 17, 4, 5, 33, 49, 6, 18, 65, 81, 7, 97, 113, 19, 34, 50, 129, _
            8, 20, 66, 145, 161, 177, 193, 9, 35, 51, 82, 240, 21, 98, 114, 209, 10, 22, 36, 52, 225, 37, 241, 23, _
            24, 25, 26, 38, 39, 40, 41, 42, 53, 54, 55, 56, 57, 58, 67, 68, 69, 70, 71, 72, 73, 74, _
            83, 84, 85, 86, 87, 88, 89, 90, 99, 100, 101, 102, 103, 104, 105, 106, 115, 116, 117, 118, _
            119, 120, 121, 122, 130, 131, 132, 133, 134, 135, 136, 137, 138, 146, 147, 148, 149, 150, 151, 152, 153, 154, _
            162, 163, 164, 165, 166, 167, 168, 169, 170, 178, 179, 180, 181, 182, 183, 184, 185, 186, 194, 195, 196, 197, _
            198, 199, 200, 201, 202, 210, 211, 212, 213, 214, 215, 216, 217, 218, 226, 227, 228, 229, 230, 231, 232, 233, _
            234, 242, 243, 244, 245, 246, 247, 248, 249, 250}
    Private chmacsymbolssize As Integer = chmacsymbols.Length


    ''' <summary>
    ''' Byte budget of makeheaders without the optional DRI segment. The 164 is SOI 2 + two DQT
    ''' segments at 69 each (138) + SOF0 19 + the 5-byte DHT prefix of the first table. Each
    ''' later table adds its own 5 bytes plus code counts and symbols, and SOS adds 14. This
    ''' must change whenever makeheaders writes a different layout.
    ''' </summary>
    Dim jpegheadersize As Integer = 164 + lumdccodelenssize + lumdcsymbolssize + 5 + _
        lumaccodelenssize + lumacsymbolssize + 5 + chmdccodelenssize + chmdcsymbolssize + 5 + _
        chmaccodelenssize + chmacsymbolssize + 14


    Public Sub New(ByVal timer As MainTimer, ByVal state As MainRTSPState, ByVal ssrc As String, ByVal transport As RTPTransport, ByVal udpport As Integer, ByVal initialclocktimestamp As Long)
        ' Payload type 26 with the 90 kHz RTP video clock.
        MyBase.New(timer, state, ssrc, PAYLOADTYPE, transport, udpport, 20, PAYLOADRTPFREQUENCY, initialclocktimestamp)
    End Sub


    '' Process Packet
    '' ---------------

    Protected Overrides Sub processrtppacket(ByVal packet As RTPPacket)

        '' Adaptor for ONVIF and Non-ONVIF JPEG payload
        '' ---------------------------------------------------------------------------

        If (packet.isextended AndAlso (packet.extensioncode = &HFFD8 Or packet.extensioncode = &HFFFF)) Then

            '' If payload size is not more than 8, then the message is using the ONVIF standard for extended fields
            '' The extended fields contain the payload *after* applying the standard, the 
            '' payload data starts with 0xFF,0xD8, which is the marker for a JPG file. If this extended message
            '' already includes that payload signature, then we don't need to make the first packet ourselves

            If (packet.payloadsize <= PAYLOADMINSIZE) Then

                ' The first extended packet with a payload of at most 8 bytes latches the
                ' stream into ONVIF mode. If a plain packet arrives first, the stream is
                ' latched into RFC 2435 mode instead (see below). After that, packets of the
                ' other form are dropped for the life of this receiver.
                If (onvifextensionset) Then
                    If (Not onvifextensionused) Then
                        Return
                    End If
                Else
                    onvifextensionset = True
                    onvifextensionused = True
                End If

                processrtppacketonvif(packet)
                Return

            ElseIf (packet.extensioncode = &HFFD8 AndAlso packet.extensionsize >= 2 AndAlso packet.packetdata(packet.extensionoffset) = &HFFS) Then

                '' cheap check for a JPEG header on the Extra data

                Dim jpegmarker As Byte = packet.packetdata(packet.extensionoffset + 1)

                ' Only an SOF0 marker is kept. The 9 bytes copied are marker (2), length (2),
                ' precision (1), height (2) and width (2). They stay in use for every later
                ' frame until another SOF0 extension replaces them.
                If (jpegmarker = &HC0S) Then
                    If (packet.extensionsize >= 9) Then

                        '' Store the original SOF Marker so we can use it to recreate the frame on the completion
                        '' of the JPEG frame. If we don't, we end up with some CCTVs (AXIS for example) only supporting
                        '' 1 resolution (the initial one), this will cause the whole processing to produce wrongness.
                        '' Other devices we saw only set this Marker just as the JPEG frame finishes, so in that case
                        '' the assumption will be the one coded.

                        ReDim onvifsofextension(8)
                        System.Buffer.BlockCopy(packet.packetdata, packet.extensionoffset, onvifsofextension, 0, 9)
                    End If
                End If

            End If
        End If

        ' This is the mirror of the latch above. Once ONVIF mode is set, every packet that
        ' reaches here is ignored. The first packet to reach here unlatched fixes the stream
        ' as plain RTP/JPEG.
        If (onvifextensionset) Then
            If (onvifextensionused) Then
                Return
            End If
        Else
            onvifextensionset = True
            onvifextensionused = False
        End If

        '' Check the packetsize for viability

        If (packet.payloadsize < PAYLOADMINSIZE) Then
            '' reset current offset
            expectedoffset = 0
            Return
        End If

        If (packet.payloadsize > PAYLOADMAXSIZE) Then
            '' reset current offset
            expectedoffset = 0
            Return
        End If

        '' extract the low level header data in the payload
        '' -----------------------------------------------------

        Dim readoffset As Integer = packet.payloadoffset
        Dim jpegtypespecific As Integer = packet.packetdata(readoffset)
        ' The fragment offset is the low 24 bits of the first four payload bytes; the top byte
        ' is the type-specific field.
        Dim jpegoffset As Integer = CType(BitHelper.Convert4(packet.packetdata, readoffset) And &HFFFFFF, Integer)
        Dim jpegtype As Integer = packet.packetdata(readoffset + 4)
        Dim jpegquant As Integer = packet.packetdata(readoffset + 5)
        ' Width and height arrive in units of 8 pixels, so 80 gives 640. The largest is 255*8
        ' = 2040.
        Dim jpegwidth As Integer = packet.packetdata(readoffset + 6) * 8
        Dim jpegheight As Integer = packet.packetdata(readoffset + 7) * 8

        '' convert quantizationtables

        If (jpegquant <= 127) Then
            If (jpegquant < 1) Then
                jpegquant = 1
            End If
            If (jpegquant > 99) Then
                jpegquant = 99
            End If
        End If

        readoffset += 8

        '' check if this packet matches the current fragment, if !=0 then check if
        '' the packet is a continuation of the last packet (validating the offset)
        '' if it is different from expected, the packet doesnt match an expected
        '' fragment, so the packet is discarded, but also the fragment list is cleared
        '' to prevent future packets from also being in error
        '' ---------------------------------------------------------------------------

        If (expectedoffset <> jpegoffset AndAlso jpegoffset <> 0) Then
            If (packet.sequenceex <> actualrtpsequenceex + 1) Then
                '' ignore and reset current offset
                expectedoffset = 0
                Return
            End If
        End If

        '' If the offset is 0, the packet is the start of a new fragment
        '' the fragment variables will be cleared and then the fragment will be 
        '' initialiazed based on the data from this packet (packet headers, 
        '' extracted holding the timestamps, etc)
        '' The offset will only be setup for the next check to make sure it is
        '' the next packet of the fragment at the end when its processing is complete
        '' --------------------------------------------------------------------------

        If (jpegoffset = 0) Then
            expectedoffset = 0
            actualjpegtypespecific = jpegtypespecific
            actualjpegtype = jpegtype
            actualjpegquant = jpegquant
            actualjpegwidth = jpegwidth
            actualjpegheight = jpegheight
            actualrtptimestamp = packet.rtptimestamp
            actualrtpsequenceex = packet.sequenceex
            Me.getrealtimestamps(packet.rtptimestamp, actualabsolutetimestamp, actualrelativetimestamp)
            fragmentlist.Clear()
            fragmenttotalsize = 0
            fragmentlastbyte1 = 0
            fragmentlastbyte2 = 0
        Else
            '' check if the packet to continue a fragment still matches the fragment
            '' if any properties of the packet doesnt match, then we can not continue
            '' the processing of the fragment 

            If (actualjpegtypespecific <> jpegtypespecific) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If
            If (actualjpegtype <> jpegtype) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If
            If (actualjpegquant <> jpegquant) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If
            If (actualjpegwidth <> jpegwidth) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If
            If (actualjpegheight <> jpegheight) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If
            ' A timestamp change inside a frame is tolerated only for a directly consecutive
            ' packet.
            If (actualrtptimestamp <> packet.rtptimestamp AndAlso packet.sequenceex <> actualrtpsequenceex + 1) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If
        End If

        '' check the JPEG Type, to check if restart interval needs to be specified
        '' -------------------------------------------------------------------------
        '' The possible values for the type are 
        '' 0 and 1 (0 without restarts, 1 with restarts), for interlaced images,
        '' or 64 (and 65), for progressive images. This determines WHERE to find
        '' the jpegformatheaders
        '' --------------------------------------------------------------------------

        Dim useanyrestart As Boolean
        ' Types 0 and 1 have no restart header. Types 64 and 65 carry a 4-byte restart header
        ' after the main header. Bit 0 of the type selects the luma sampling written in
        ' makeheaders. Any other type drops the packet.
        Select Case jpegtype
            Case &H0S, &H1S
                useanyrestart = False
            Case &H40S, &H41S
                useanyrestart = True
            Case Else
                '' reset current offset
                expectedoffset = 0
                Return
        End Select

        '' if restart intervals are specified in the jpeg header, 
        '' extract and skip that part
        '' ------------------------------------------------------
        '' Restart Interval Payload is the same of the Interval specified in 
        '' Huffman Compression (DRI) found on the JPEG file 
        '' The value of the interval has to be within the range of the 16bits
        '' Image Width, that is 128 to 69504, and because the Video RTP Packets
        '' are generated based on a Multiple of 128 Width and Height, we need to
        '' correctly extract and store this value on the DRI header
        '' -------------------------------------------------------------------------

        Dim jpegrestartinterval As Integer
        Dim jpegrestartcount As Integer
        Dim jpegrestartintervalactive As Boolean
        Dim jpegrestartintervallastframe As Boolean

        If (useanyrestart) Then

            ' 8-byte main header plus the 4-byte restart header.
            If (packet.payloadsize < 12) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If

            '' extract jpegrestartinterval
            '' read the restart interval from the restart marker
            '' the restart marker contains the interval ie: every
            '' <value> packets a new restart marker is repeated
            '' the last 2 bits of restartcount is the F and L
            '' fields that identifies if the restart is the first
            '' and/or last packet in the interval

            jpegrestartinterval = CType(BitHelper.Convert2(packet.packetdata, readoffset), Integer)
            jpegrestartcount = CType(BitHelper.Convert2(packet.packetdata, readoffset + 2), Integer)
            ' The top two bits of the count word are the first and last flags of the restart
            ' block.
            jpegrestartintervalactive = (jpegrestartcount And &H8000) = &H8000
            jpegrestartintervallastframe = (jpegrestartcount And &H4000) = &H4000
            jpegrestartcount = jpegrestartcount And &H3FFFF
            readoffset += 4

        End If

        '' if this is the first offset packet then restartinterval is set
        '' up, otherwise it must match the previous value (only if restart was
        '' used)
        '' -------------------------------------------------------------------

        If (jpegoffset = 0) Then
            If (useanyrestart) Then
                ' The interval is taken from the offset-0 packet only. Later packets' values
                ' are read to skip the header but are not compared.
                actualjpegrestartinterval = jpegrestartinterval
            Else
                actualjpegrestartinterval = 0
            End If
        End If

        '' check if the jpeg configuration has a quantization table that
        '' needs to be extracted, if so if necessary create a table based
        '' on the data, otherwise use the standard default one
        '' ------------------------------------------------------------------

        If (jpegquant <= 127) Then
            If (jpegquant <> quanttablevalue) Then
                calculatequantizationtables(jpegquant)
                quanttablevalue = jpegquant
            End If
        ElseIf (jpegoffset = 0) Then
            Dim tablebyte As Integer
            Dim qMDT1 As Boolean
            Dim qMDT2 As Boolean
            Dim qMBZ1 As Integer
            Dim qTQ1 As Boolean
            Dim qTQ2 As Boolean
            Dim tblsize As Integer

            ' The 4-byte quantization header is a byte read as tablebyte, a precision byte,
            ' and two bytes that must be nonzero when Q is 255.
            If (packet.payloadsize < readoffset - packet.payloadoffset + 4) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If

            tablebyte = CType(packet.packetdata(readoffset), Integer)
            qMDT1 = (packet.packetdata(readoffset + 1) And 1) = 1
            qMDT2 = (packet.packetdata(readoffset + 1) And 2) = 2
            qMBZ1 = CType(BitHelper.Convert2(packet.packetdata, readoffset + 2), Integer)
            readoffset += 4

            ' Each precision bit selects a 16-bit table of 128 bytes instead of 64. Both 8-bit
            ' gives 128 bytes in total; both 16-bit gives 256.
            tblsize = If(qMDT1, 128, 64) + If(qMDT2, 128, 64)

            If (packet.payloadsize < readoffset - packet.payloadoffset + tblsize) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If

            If (jpegquant = 255 And qMBZ1 = 0) Then
                '' reset current offset
                expectedoffset = 0
                Return
            End If

            '' if the quantization table was already created in this session (jpegquant value
            '' has not changed) then there is no need to create the quantization table again
            '' otherwise create a new one

            If (Not jpegquant = quanttablevalue) Or (jpegquant = 255) Then

                '' For 8 bit RGBJPEGQuant values, 4 16-bits quantization tables are used (compared to the 3 8-bit ones)
                '' Therefore we just copy the 8 values and discard the next 8 on our initial implementation
                '' REF: http://tools.ietf.org/html/rfc2435 

                '' create quantization table 1

                If (qMDT1) Then
                    ' A 16-bit table occupies 128 bytes in the packet but only 64 entries in
                    ' the output table.
                    FastVB.FastCopyScale(packet.packetdata, readoffset, quantizationtable1, 0, 64)
                    readoffset += 128
                Else
                    System.Buffer.BlockCopy(packet.packetdata, readoffset, quantizationtable1, 0, 64)
                    readoffset += 64
                End If

                '' create quantization table 2

                If (qMDT2) Then
                    FastVB.FastCopyScale(packet.packetdata, readoffset, quantizationtable2, 0, 64)
                    readoffset += 128
                Else
                    System.Buffer.BlockCopy(packet.packetdata, readoffset, quantizationtable2, 0, 64)
                    readoffset += 64
                End If

                quanttablevalue = jpegquant

            Else

                '' Move offset to the end of the Quantization Table values

                If (qMDT1) Then
                    readoffset += 128
                Else
                    readoffset += 64
                End If
                If (qMDT2) Then
                    readoffset += 128
                Else
                    readoffset += 64
                End If

            End If
        End If

        '' -----------------------------------------------------------------------
        '' Simplification of the Processing on the entire Fragment
        '' Keep the entire Payload, Processing on what we need only on the last
        '' Packet and arrange the data at that point
        '' -----------------------------------------------------------------------

        packet.userdata1 = readoffset
        ' userdata1 and userdata2 hold the start and length of this packet's scan bytes.
        ' Copying is deferred to the marked packet, so the packets stay held in fragmentlist
        ' until then.
        packet.userdata2 = packet.payloadsize - (readoffset - packet.payloadoffset)
        fragmenttotalsize += packet.userdata2

        ' This caps the whole frame at 20 MiB, twice PAYLOADMAXSIZE. An oversize frame is
        ' abandoned, and the next packet must restart at offset 0 or follow directly.
        If (fragmenttotalsize > 20971520) Then
            '' Flag the fragment to be dropped and surpasses the maximum size allocated
            '' reset current offset 
            expectedoffset = 0
            Return
        End If

        ' Sequence continuity is measured from the last accepted packet, not the last received
        ' one.
        actualrtpsequenceex = packet.sequenceex
        fragmentlist.Add(packet)

        ' The next packet is expected at the current offset plus these scan bytes. For
        ' example, two 1400-byte packets lead to an expected offset of 2800.
        expectedoffset += packet.userdata2
        ' The last two scan bytes are tracked across packets, so an FF D9 split over two
        ' packets is still seen. For example, a final 1-byte packet holding D9 shifts the
        ' previous FF into the first byte.
        If (packet.userdata2 >= 2) Then
            fragmentlastbyte1 = packet.packetdata(packet.userdata1 + packet.userdata2 - 2)
            fragmentlastbyte2 = packet.packetdata(packet.userdata1 + packet.userdata2 - 1)
        ElseIf (packet.userdata2 = 1) Then
            fragmentlastbyte1 = fragmentlastbyte2
            fragmentlastbyte2 = packet.packetdata(packet.userdata1)
        End If

        '' -----------------------------------------------------------------------
        '' This is the end of a moderated sample, due to having contiguous packets
        '' of the sample present, process the payload
        '' -----------------------------------------------------------------------

        If (packet.ismarked) Then

            '' since we now have a fragment, convert the moderated photos 
            '' copy the headers to a new jpeg bytebuffer

            If (fragmenttotalsize = 0) Then
                '' Shouldn't happen, but here to secure processing
                '' reset current offset
                expectedoffset = 0
                Return
            End If

            '' Create the sample and generate the resulting jpegbuffer
            '' --------------------------------------------------------

            Dim jpegheadersize As Integer = Me.jpegheadersize + If(actualjpegrestartinterval > 0, JPEGDRIHEADER, 0)

            Dim endmarker As Boolean

            ' EOI is appended only when the scan data does not already end with it. The buffer
            ' size below reserves the 2 extra bytes in that case.
            If (fragmentlastbyte1 = &HFFS AndAlso fragmentlastbyte2 = &HD9S) Then
                endmarker = True
            Else
                endmarker = False
            End If

            Dim jpegbuffersize As Integer = jpegheadersize + fragmenttotalsize + If(endmarker, 0, 2)

            sample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, 1S, 0S, jpegbuffersize, actualabsolutetimestamp, actualrelativetimestamp)

            '' Set as Video Keyframe (JPEG is not encoded)
            '' ---------------------------------------------

            sample.videokeyframe = True

            '' copy the headers to a new jpeg bytebuffer

            Me.makeheaders(sample.samplebuffer, MediaSample.HEADERSIZE)

            '' create the fragments and copy the data after the header data

            readoffset = MediaSample.HEADERSIZE + jpegheadersize

            For jj As Integer = 0 To fragmentlist.Count - 1
                System.Buffer.BlockCopy(fragmentlist(jj).packetdata, fragmentlist(jj).userdata1, sample.samplebuffer, readoffset, fragmentlist(jj).userdata2)
                readoffset += fragmentlist(jj).userdata2
            Next

            If (Not endmarker) Then
                sample.samplebuffer(readoffset) = &HFFS
                sample.samplebuffer(readoffset + 1) = &HD9S
            End If

            firemediasample(sample)

            '' reset current offset
            expectedoffset = 0
        End If
    End Sub

    ''' <summary>
    ''' ONVIF frames are passed on as the extension bytes of each packet, preceded only by SOI.
    ''' No tables or EOI are added here.
    ''' </summary>
    Private Sub processrtppacketonvif(ByVal packet As RTPPacket)
        If (packet.payloadsize > PAYLOADMAXSIZE Or packet.extensionsize > PAYLOADMAXSIZE) Then
            Return
        End If

        ' An extension spec of FFD8 starts a frame; FFFF continues one.
        If (packet.extensioncode = &HFFD8) Then
            actualrtptimestamp = packet.rtptimestamp
            actualrtpsequenceex = packet.sequenceex
            Me.getrealtimestamps(packet.rtptimestamp, actualabsolutetimestamp, actualrelativetimestamp)
            fragmentlist.Clear()
            fragmenttotalsize = 0
        Else
            ' Continuation packets are accepted only after an accepted first packet. Any gap
            ' drops the rest of the frame until the next FFD8 packet.
            If (Not expectednoninitial) Then
                Return
            End If
            If (packet.sequenceex <> actualrtpsequenceex + 1) Then
                '' reset current offset
                expectednoninitial = False
                Return
            End If
            If (actualrtptimestamp <> packet.rtptimestamp AndAlso packet.sequenceex <> actualrtpsequenceex + 1) Then
                '' reset current offset
                expectednoninitial = False
                Return
            End If
        End If

        packet.userdata1 = packet.extensionoffset
        packet.userdata2 = packet.extensionsize
        fragmenttotalsize += packet.userdata2

        If (fragmenttotalsize > 20971520) Then
            '' Flag the fragment to be dropped and surpasses the maximum size allocated
            expectednoninitial = False
            Return
        End If

        actualrtpsequenceex = packet.sequenceex
        fragmentlist.Add(packet)

        expectednoninitial = True
        If (packet.ismarked) Then

            '' since we now have a fragment, convert the moderated photos 
            '' copy the headers to a new jpeg bytebuffer

            If (fragmenttotalsize = 0) Then
                '' Shouldn't happen, but here to secure processing
                '' reset current offset
                expectednoninitial = False
                Return
            End If

            Dim jpegbuffersize As Integer = 2 + fragmenttotalsize

            sample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, 1S, 0S, jpegbuffersize, actualabsolutetimestamp, actualrelativetimestamp)

            '' Set as Video Keyframe (JPEG is not encoded)
            '' ---------------------------------------------
            sample.videokeyframe = True

            sample.samplebuffer(MediaSample.HEADERSIZE) = &HFFS
            sample.samplebuffer(29) = &HD8S

            '' create the fragments and copy the data after the header data
            Dim readoffset As Integer = MediaSample.HEADERSIZE + 2

            For jj As Integer = 0 To fragmentlist.Count - 1
                System.Buffer.BlockCopy(fragmentlist(jj).packetdata, fragmentlist(jj).userdata1, sample.samplebuffer, readoffset, fragmentlist(jj).userdata2)
                readoffset += fragmentlist(jj).userdata2
            Next

            firemediasample(sample)

            '' reset current offset
            expectednoninitial = False
        End If
    End Sub

    '' Support Methods
    '' ----------------------------------------------------------------------------


    Private Sub calculatequantizationtables(ByVal q As Integer)

        Dim scale As Integer
        Dim quantlum As Integer
        Dim quantchm As Integer

        '' Calculation based on IJG implementation
        '' http://tools.ietf.org/html/rfc2435#section-3.1.8
        '' The same result does not come out of: http://labs.axis.com/ipnetcam/model/RTP-JPEG.html
        '' but what matters is that the client and server generate the same tables for the operation to re-quantize
        '' the jpeg and make it usable for lossless transmission

        scale = q
        ' Scale is a percentage applied to the standard tables. For example, q 50 gives 100,
        ' which leaves them unchanged. Q 75 gives 50, turning a 16 into (16*50+50)/100 = 8. Q
        ' 10 gives 500, turning 16 into 80.
        If (q < 50) Then
            scale = CInt(Int(5000 / scale))
        Else
            scale = 200 - (scale * 2)
        End If

        For ii As Integer = 0 To 63
            ' The zigzag-ordered copies are used because DQT segments store entries in zigzag
            ' order. Results are clamped to 1..255 to fit one byte.
            quantlum = CInt(Int((jpeglumaquantizerzigzag(ii) * scale + 50) / 100))
            quantchm = CInt(Int((jpegchromaquantizerzigzag(ii) * scale + 50) / 100))
            If (quantlum < 1) Then
                quantlum = 1
            ElseIf (quantlum > 255) Then
                quantlum = 255
            End If
            If (quantchm < 1) Then
                quantchm = 1
            ElseIf (quantchm > 255) Then
                quantchm = 255
            End If
            quantizationtable1(ii) = CType(quantlum, Byte)
            quantizationtable2(ii) = CType(quantchm, Byte)
        Next

    End Sub


    Private Sub makeheaders(ByVal data() As Byte, ByVal dataoffset As Integer)
        Dim tableoffset As Integer = dataoffset

        '' Add the JPEG IMAGE START Header

        data(tableoffset) = &HFFS
        data(tableoffset + 1) = &HD8S
        tableoffset += 2

        '' Add the Quantization Table Header

        data(tableoffset) = &HFFS
        data(tableoffset + 1) = &HDBS
        data(tableoffset + 2) = &H0S
        data(tableoffset + 3) = &H43S
        data(tableoffset + 4) = &H0S
        System.Buffer.BlockCopy(quantizationtable1, 0, data, tableoffset + 5, 64)
        tableoffset += JPEGQUANTHEADER

        '' Add the Quantization Table Header

        data(tableoffset) = &HFFS
        data(tableoffset + 1) = &HDBS
        data(tableoffset + 2) = &H0S
        data(tableoffset + 3) = &H43S
        data(tableoffset + 4) = &H1S
        System.Buffer.BlockCopy(quantizationtable2, 0, data, tableoffset + 5, 64)
        tableoffset += JPEGQUANTHEADER

        '' Add the Restart Marker Sequence Header

        If (actualjpegrestartinterval > 0) Then
            data(tableoffset) = &HFFS
            data(tableoffset + 1) = &HDDS
            data(tableoffset + 2) = &H0S
            data(tableoffset + 3) = &H4S
            ' The interval is written big-endian; only its low 16 bits fit.
            data(tableoffset + 4) = CType(actualjpegrestartinterval >> 8, Byte)
            data(tableoffset + 5) = CType(actualjpegrestartinterval And &HFFS, Byte)
            tableoffset += JPEGDRIHEADER
        End If

        ' SOF0 length 0x11 = 17 = 8 + 3 components * 3. When a stored extension SOF is used,
        ' only its first 9 bytes replace this part. The component bytes below are always
        ' written by this code.
        If (onvifsofextension Is Nothing) Then
            '' Frame Definition, passed over the Payload Header from the JPEGHEADER
            data(tableoffset) = &HFFS
            data(tableoffset + 1) = &HC0S
            data(tableoffset + 2) = &H0S
            data(tableoffset + 3) = &H11S
            data(tableoffset + 4) = &H8S
            data(tableoffset + 5) = CType(actualjpegheight >> 8, Byte)
            data(tableoffset + 6) = CType(actualjpegheight And &HFFS, Byte)
            data(tableoffset + 7) = CType(actualjpegwidth >> 8, Byte)
            data(tableoffset + 8) = CType(actualjpegwidth And &HFFS, Byte)
        Else
            '' Changes from Version 3.2.0. on handling ONVIF JPEG Start of Frame shared on the Extra Data, robust to other models that are non-jpeg-compliant
            System.Buffer.BlockCopy(onvifsofextension, 0, data, tableoffset, 9)
        End If

        '' numcomponent

        data(tableoffset + 9) = &H3S

        '' numscancomponents - filed in

        data(tableoffset + 10) = &H0S

        '' data component 1 - filed in

        If ((actualjpegtype And &H1S) = 0) Then
            ' 0x21 is 2x1 luma sampling for type 0. 0x22 is 2x2 for type 1.
            data(tableoffset + 11) = &H21S
        Else
            data(tableoffset + 11) = &H22S
        End If

        '' data component 2 - Default Values

        data(tableoffset + 12) = &H0S
        data(tableoffset + 13) = &H1S

        '' data component 3 - Default Values

        data(tableoffset + 14) = &H11S
        data(tableoffset + 15) = &H1S
        data(tableoffset + 16) = &H2S
        data(tableoffset + 17) = &H11S
        data(tableoffset + 18) = &H1S
        tableoffset += 19

        '' Add the Huffman Table Headers
        '' --------------------------------

        '' Huffman Table Header 1

        tableoffset = makehuffmanheader(data, tableoffset, lumdccodelens, lumdccodelenssize, lumdcsymbols, lumdcsymbolssize, 0, 0)

        '' Huffman Table Header 2

        tableoffset = makehuffmanheader(data, tableoffset, lumaccodelens, lumaccodelenssize, lumacsymbols, lumacsymbolssize, 0, 1)

        '' Huffman Table Header 3

        tableoffset = makehuffmanheader(data, tableoffset, chmdccodelens, chmdccodelenssize, chmdcsymbols, chmdcsymbolssize, 1, 0)

        '' Huffman Table Header 4

        tableoffset = makehuffmanheader(data, tableoffset, chmaccodelens, chmaccodelenssize, chmacsymbols, chmacsymbolssize, 1, 1)

        '' Start Of Scan Header

        data(tableoffset) = &HFFS
        data(tableoffset + 1) = &HDAS
        data(tableoffset + 2) = &H0S
        data(tableoffset + 3) = &HCS
        data(tableoffset + 4) = &H3S
        data(tableoffset + 5) = &H0S
        data(tableoffset + 6) = &H0S
        data(tableoffset + 7) = &H1S
        data(tableoffset + 8) = &H11S
        data(tableoffset + 9) = &H2S
        data(tableoffset + 10) = &H11S
        data(tableoffset + 11) = &H0S
        data(tableoffset + 12) = &H3FS
        data(tableoffset + 13) = &H0S

    End Sub

    Private Function makehuffmanheader(ByVal p() As Byte, ByVal offset As Integer, ByVal codelens() As Byte, ByVal ncodes As Integer, ByVal symbols() As Byte, ByVal nsymbols As Integer, ByVal tablenumber As Integer, ByVal tableclass As Integer) As Integer

        p(offset) = &HFFS
        p(offset + 1) = &HC4S
        p(offset + 2) = &H0S
        ' Length is 2 length bytes + 1 class/id byte + counts + symbols. Only the low byte is
        ' written, so the sum must stay below 256. For example, 16 counts and 162 symbols give
        ' 181.
        p(offset + 3) = CType(3 + ncodes + nsymbols, Byte)
        p(offset + 4) = CType((tableclass << 4) Or tablenumber, Byte)

        System.Buffer.BlockCopy(codelens, 0, p, offset + 5, ncodes)
        System.Buffer.BlockCopy(symbols, 0, p, offset + 5 + ncodes, nsymbols)

        Return offset + 5 + ncodes + nsymbols

    End Function


End Class
