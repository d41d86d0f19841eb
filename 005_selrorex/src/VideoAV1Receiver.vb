Option Explicit On
Option Strict On

Imports System.Buffer
Imports belnotec

Imports dalbemex

Public Class VideoAV1Receiver

    Inherits RTPReceiver

    Const PAYLOADDEFAULTRTPFREQUENCY = 90000    'default value for RTP frequency (Hz)
    Const PAYLOADMAXSIZE = 10 * 1024 * 1024     'limit to 10 MB

    ''' <summary>
    ''' Reassembly state for one OBU split across packets; it stays set between calls to
    ''' processrtppacket until the OBU completes, a packet without the Z bit arrives, or it is
    ''' replaced.
    ''' </summary>
    Private obulist As List(Of OBUState)
    ''' <summary>
    ''' The first sequence header and the first frame header are each parsed once. The parsed flag
    ''' is set before parsing, so a failed parse is not retried; the ok flags record success.
    ''' </summary>
    Private obuheaderparsed As Boolean
    Private obuheaderok As Boolean
    Private obuframeparsed As Boolean
    Private obuframeok As Boolean

    Private fragmentobustate As OBUState
    Private firstsequenceheader As AV1OBUSequenceHeader
    Private firstframeheader As AV1OBUFrameHeader

    ''' <summary>
    ''' Media type data built from the first frame header's render size. It is prefixed to every
    ''' key-frame sample.
    ''' </summary>
    Private mediadata() As Byte
    Private mediasize As Integer

    Public Sub New(timer As MainTimer, state As MainRTSPState, ssrc As String, transport As RTPTransport, udpport As Integer, dynamicpayload As Integer, initialclocktimestamp As Long)

        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADDEFAULTRTPFREQUENCY, initialclocktimestamp)

        obulist = New List(Of OBUState)

    End Sub

    Protected Overrides Sub processrtppacket(packet As RTPPacket)

        ' The aggregation header is the first payload byte: bit 7 is Z (the first OBU continues
        ' one from an earlier packet), bit 6 is Y (the last OBU continues in a later packet), and
        ' bits 5-4 are W.
        If packet.payloadsize > PAYLOADMAXSIZE Then Return

        Dim p As Integer = packet.payloadoffset

        Dim b0 As Byte = packet.packetdata(p)
        Dim flagz As Boolean = (b0 >> 7) = 1
        Dim flagy As Boolean = ((b0 >> 6) And &H1) = 1
        Dim numberofobus As Integer = (b0 >> 4) And &H3     'w value is the number of OBU elements, or 0 for unknown

        ' Without Z this packet starts fresh, so any unfinished fragment from earlier packets is
        ' dropped.
        If Not flagz Then

            fragmentobustate = Nothing

        End If

        Dim currentobunumber As Integer
        p += 1
        Do While p < packet.payloadoffset + packet.payloadsize

            Dim obusize As Long
            ' When W is nonzero, the W-th OBU carries no length prefix and runs to the payload
            ' end. For example, with W=2 the second OBU's size is the bytes left after p.
            If numberofobus > 0 AndAlso currentobunumber = numberofobus - 1 Then

                obusize = packet.payloadoffset + packet.payloadsize - p

            Else

                ' Reads the length prefix and moves p past it. It returns -1 if the prefix runs
                ' past the payload, and the size check below rejects that.
                obusize = leb128(packet, p)

            End If

            ' A bad size abandons the rest of the packet without calling processobus, so OBUs
            ' already queued wait for the next packet.
            If obusize < 1 OrElse obusize > PAYLOADMAXSIZE * 10 OrElse packet.payloadsize < (p - packet.payloadoffset + obusize) Then

                Return
            End If

            Dim offset As Integer = p
            p += CInt(obusize)
            currentobunumber += 1

            Dim isfirstobu As Boolean = currentobunumber = 1
            Dim islastobu As Boolean = p = packet.payloadoffset + packet.payloadsize

            ' The continuation of an OBU whose start was never collected cannot be rebuilt, so
            ' that piece is skipped.
            If isfirstobu AndAlso flagz AndAlso fragmentobustate Is Nothing Then

                Continue Do
            End If

            If islastobu AndAlso flagy Then

                ' The last OBU continues in the next packet, so a new fragment is started for it.
                ' This does not happen when this piece is itself a continuation, which happens
                ' when it is also the first OBU with Z set.
                If fragmentobustate Is Nothing OrElse fragmentobustate.currenttimestamp <> packet.rtptimestamp Then

                    If Not isfirstobu OrElse Not flagz Then

                        fragmentobustate = New OBUState With {.currenttimestamp = packet.rtptimestamp, .currentsequenceex = packet.sequenceex}

                    End If

                End If

            End If

            Dim isfragment As Boolean = (isfirstobu AndAlso flagz) OrElse (islastobu AndAlso flagy)
            If isfragment Then

                ' A piece is appended only if it has the fragment's timestamp and the expected
                ' extended sequence number, so packets must arrive consecutively. The expected
                ' number then advances by one.
                If fragmentobustate.currenttimestamp = packet.rtptimestamp AndAlso fragmentobustate.currentsequenceex = packet.sequenceex AndAlso fragmentobustate.packetlist.Count < 20000 Then   'just long enough to avoid memory leak

                    fragmentobustate.AddPacket(packet, offset, CInt(obusize))
                    fragmentobustate.currentsequenceex += 1

                Else

                    ' On a gap or timestamp change the collected pieces are discarded and the
                    ' expected number becomes -1, so later pieces are compared against -1 instead
                    ' of the next number.
                    fragmentobustate.Clear()
                    fragmentobustate.currentsequenceex = -1

                End If

            End If

            ' True when this OBU ends inside this packet, whether it was whole or the final piece
            ' of a fragment.
            Dim isnotfragment As Boolean = Not islastobu OrElse Not flagy
            If isnotfragment Then

                If Not isfragment Then

                    ' A whole OBU becomes its own state. It is queued only if its header parses to
                    ' a positive type.
                    Dim newstate As New OBUState With {.currenttimestamp = packet.rtptimestamp, .currentsequenceex = packet.sequenceex}
                    newstate.AddPacket(packet, offset, CInt(obusize))
                    If newstate.ParseHeader() Then obulist.Add(newstate)

                Else

                    ' A completed fragment is queued only if it holds at least two pieces and its
                    ' header parses.
                    If fragmentobustate.Count > 1 AndAlso fragmentobustate.ParseHeader() Then obulist.Add(fragmentobustate)
                    fragmentobustate = Nothing

                End If

            End If

        Loop

        If obulist.Count > 0 Then processobus()

    End Sub

    ''' <summary>
    ''' Walks the queued OBUs, captures stream parameters from the first headers, and emits one
    ''' sample per OBU_FRAME together with the OBUs queued before it.
    ''' </summary>
    Private Sub processobus()

        ' Bounds the queue when no OBU_FRAME arrives to close a group.
        If obulist.Count > 200 Then obulist.Clear()

        Dim firstIndexPlus1 As Integer
        Dim lastIndexPlus1 As Integer = -1
        Dim framehascontent As Boolean
        For n = 0 To obulist.Count - 1

            Dim obustate As OBUState = obulist(n)

            Select Case obustate.oheader.type

                Case belnotec.OBUType.OBU_SEQUENCE_HEADER

                    ' A sequence header inside a group marks that group's sample as a key frame.
                    framehascontent = True
                    If Not obuheaderparsed Then

                        obuheaderparsed = True

                        Dim copy() As Byte = obustate.Copy()
                        Dim av1obu As New VideoAV1OBU(copy, obustate.oheader)
                        If av1obu.ParseSequenceHeader() Then

                            obuheaderok = True
                            firstsequenceheader = av1obu.GetSequenceHeader()

                        End If

                    End If

                Case belnotec.OBUType.OBU_FRAME_HEADER, belnotec.OBUType.OBU_FRAME

                    ' The frame header can only be parsed with the sequence header, so it waits
                    ' until one has parsed successfully.
                    If obuheaderok AndAlso Not obuframeparsed Then

                        obuframeparsed = True

                        Dim copy() As Byte = obustate.Copy()
                        Dim av1obu As New VideoAV1OBU(copy, obustate.oheader, firstsequenceheader)
                        If av1obu.ParseFrameHeader() Then

                            obuframeok = True
                            firstframeheader = av1obu.GetFrameHeader()
                            mediasize = CommonShared.CreateShortMediaTypeData(mediadata, SAMPLEVIDEOTYPE.AV1, firstframeheader.renderwidth, firstframeheader.renderheight)

                        End If

                    End If

            End Select

            ' Only OBU_FRAME closes a group. For example, types [SEQ, FRAME, X, FRAME, Y] give a
            ' key group at indexes 0..1 and a non-key group at 2..3, then 0..3 are removed and Y
            ' stays queued.
            If obustate.oheader.type = belnotec.OBUType.OBU_FRAME Then

                lastIndexPlus1 = n
                ' Groups closed before the frame header parses are not emitted but are still
                ' removed below.
                If obuframeok Then processobugroup(firstIndexPlus1, lastIndexPlus1, framehascontent)
                firstIndexPlus1 = n + 1
                framehascontent = False

            End If

        Next

        If lastIndexPlus1 > -1 Then obulist.RemoveRange(0, lastIndexPlus1 + 1)

    End Sub

    ''' <summary>
    ''' Builds one video sample from the OBUs at indexes first..last. Key samples get the media type
    ''' data prepended.
    ''' </summary>
    Private Sub processobugroup(first As Integer, last As Integer, iskey As Boolean)

        Dim averagetimestamp As UInteger
        Dim totalsize As Integer
        For n = first To last

            Dim current As OBUState = obulist(n)
            ' Every OBU must carry its own length field so that the OBUs can be concatenated in
            ' the sample.
            current.EnsureSizeField()

            ' Despite its name, this ends up as the timestamp of the group's last OBU.
            averagetimestamp = current.currenttimestamp
            totalsize += current.datasize

        Next

        Dim samplesubtype As SAMPLEVIDEOSUBTYPE = If(iskey, SAMPLEVIDEOSUBTYPE.AV1KEY, SAMPLEVIDEOSUBTYPE.AV1OTHER)
        Dim finalsamplesize As Integer = totalsize
        Dim headersize As Integer
        If samplesubtype = SAMPLEVIDEOSUBTYPE.AV1KEY Then

            ' Room for the sync header: 4 bytes, plus the media type data, plus 2 bytes.
            headersize = 4 + mediasize + 2
            finalsamplesize += headersize

        End If

        Dim samplestarttimestamp As Long
        Dim sampleendtimestamp As Long 'endtimestamp = starttimestamp + frametimelenght (not averagetimestamp!)
        getrealtimestamps(averagetimestamp, samplestarttimestamp, sampleendtimestamp)

        Dim sample As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.VIDEO, CShort(samplesubtype), 0, finalsamplesize, samplestarttimestamp, sampleendtimestamp)

        Dim offset As Integer = MediaSample.HEADERSIZE
        If samplesubtype = SAMPLEVIDEOSUBTYPE.AV1KEY Then

            sample.InsertSyncHeader(offset, mediasize, mediadata, 0, Nothing)

        End If

        For n = first To last

            ' CopyTo advances offset by reference, so the OBUs are laid out back to back.
            obulist(n).CopyTo(sample.samplebuffer, offset)

        Next

        firemediasample(sample)

    End Sub

#Region "BaseTypes"

    ''' <summary>
    ''' One OBU held as slices of RTP packet buffers, so the bytes are not copied until they are
    ''' written out.
    ''' </summary>
    Private Class OBUState

        Public packetlist As List(Of RTPPacket)
        Public offsetlist As List(Of Integer)
        Public sizelist As List(Of Integer)
        Public datasize As Integer
        Public currenttimestamp As UInteger
        Public currentsequenceex As Long

        Public sizedata() As Byte    'extended leb128 size
        ''' <summary>
        ''' The packet buffer cannot grow, so the length bytes added by EnsureSizeField are kept
        ''' here and inserted by CopyTo.
        ''' </summary>
        Public sizecount As Integer    'size data needs to be added (can't update RTP packet)

        Public oheader As AV1OBUHeader

        Public Sub New()

            packetlist = New List(Of RTPPacket)
            offsetlist = New List(Of Integer)
            sizelist = New List(Of Integer)

        End Sub

        Public ReadOnly Property Count() As Integer
            Get

                Return packetlist.Count

            End Get
        End Property

        Public Sub AddPacket(packet As RTPPacket, offset As Integer, size As Integer)

            packetlist.Add(packet)
            offsetlist.Add(offset)
            sizelist.Add(size)
            datasize += size

        End Sub

        Public Sub Clear()

            packetlist.Clear()
            offsetlist.Clear()
            sizelist.Clear()
            datasize = 0

        End Sub

        Public Function ParseHeader() As Boolean

            ' Only the first slice is used to parse the header.
            oheader = VideoAV1OBU.ParseOBUHeader(packetlist(0).packetdata, offsetlist(0), sizelist(0))
            Return oheader.type > 0

        End Function

        ''' <summary>
        ''' Concatenates all slices into one array of datasize bytes.
        ''' </summary>
        Public Function Copy() As Byte()

            Dim buffer(datasize - 1) As Byte
            Dim offset As Integer
            For n = 0 To packetlist.Count - 1

                BlockCopy(packetlist(n).packetdata, offsetlist(n), buffer, offset, sizelist(n))
                offset += sizelist(n)

            Next

            Return buffer

        End Function

        Public Sub CopyTo(destination() As Byte, ByRef offset As Integer)

            For n = 0 To packetlist.Count - 1

                ' When a length field was added, the first slice is split after the header and
                ' sizedata is inserted there. For example, with a 10-byte slice, header offset 2
                ' and sizecount 1, it writes 2 + 1 + 8 bytes and offset grows by 11.
                If n = 0 AndAlso sizecount > 0 Then

                    BlockCopy(packetlist(0).packetdata, offsetlist(0), destination, offset, oheader.offset)
                    BlockCopy(sizedata, 0, destination, offset + oheader.offset, sizecount)
                    BlockCopy(packetlist(0).packetdata, offsetlist(0) + oheader.offset, destination, offset + oheader.offset + sizecount, sizelist(0) - oheader.offset)

                    offset += sizecount + sizelist(0)

                Else

                    BlockCopy(packetlist(n).packetdata, offsetlist(n), destination, offset, sizelist(n))
                    offset += sizelist(n)

                End If

            Next

        End Sub

        Public Sub EnsureSizeField()

            If Not oheader.sizefield Then

                Dim offset As Integer = offsetlist(0)
                ' Sets the has-size-field bit (&H2) in the OBU header byte, directly in the packet
                ' buffer.
                packetlist(0).packetdata(offset) = CByte(packetlist(0).packetdata(offset) Or &H2)

                ' The length field counts only the bytes after the header. datasize grows to
                ' include the inserted bytes.
                Dim size As Integer = datasize - oheader.offset
                sizedata = leb128(size, sizecount)
                datasize += sizecount

            End If

        End Sub

        ''' <summary>
        ''' Encodes LEB128: 7 bits per byte, low bits first, with the high bit set on every byte
        ''' except the last. For example, 300 becomes &amp;HAC &amp;H02 and count 2; zero still
        ''' produces one byte.
        ''' </summary>
        Private Function leb128(size As Integer, ByRef count As Integer) As Byte()

            Dim data(7) As Byte

            Dim c As Integer
            Do While size > 0 OrElse c = 0

                Dim v As Integer = size And &H7F
                data(c) = CByte(v)
                If c > 0 Then data(c - 1) = CByte(data(c - 1) Or &H80)
                size = size >> 7
                c += 1

            Loop

            count = c
            Return data

        End Function

    End Class

#End Region

#Region "HelperMethods"

    ''' <summary>
    ''' Decodes LEB128 at offset and leaves offset after the last byte read. It reads at most eight
    ''' bytes and returns -1 if the payload ends first. For example, &amp;HAC &amp;H02 gives 44 Or
    ''' (2 &lt;&lt; 7) = 300.
    ''' </summary>
    Private Function leb128(packet As RTPPacket, ByRef offset As Integer) As Long

        Dim v As Long
        Dim c As Integer = 0
        Do

            If packet.payloadsize < (offset - packet.payloadoffset) + 1 Then

                Return -1

            End If

            Dim b As Byte = packet.packetdata(offset)
            v = v Or ((b And &H7F) << c * 7)
            offset += 1
            If (b And &H80) = 0 Then Exit Do

            c += 1

        Loop While c <= 7

        Return v

    End Function

#End Region

End Class
