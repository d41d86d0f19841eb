Imports belnotec
Imports dalbemex
Imports System.Collections.Generic

Partial Public Class cVideoH265Receiver

    Inherits cRTPReceiver

#Region "Constantes"

    Const PAYLOADDEFAULTRTPFREQUENCY As Integer = 90000

    Const PAYLOADMINSIZE As Integer = 0
    Const PAYLOADMAXSIZE As Integer = 10 * 1024 * 1024

    Const MAXNALUNITS As Integer = 5

    ''' <summary>
    ''' Reserved ranges list only their end values, so a type such as 44 has no name here.
    ''' </summary>
    Public Enum NALUType265
        TRAIL_N = 0     '// Coded slice segment of a non-TSA, non-STSA trailing picture slice_segment_layer_rbsp()
        TRAIL_R = 1
        TSA_N = 2       '// Coded slice segment of a TSA picture slice_segment_layer_rbsp()
        TSA_R = 3
        STSA_N = 4      '// Coded slice segment of an STSA picture slice_segment_layer_rbsp()
        STSA_R = 5
        RADL_N = 6      '// Coded slice segment of a RADL picture slice_segment_layer_rbsp()
        RADL_R = 7
        RASL_N = 8      '// Coded slice segment of a RASL picture slice_segment_layer_rbsp()
        RASL_R = 9
        RSV_VCL_N10 = 10
        RSV_VCL_N12 = 12
        RSV_VCL_N14 = 14
        RSV_VCL_R11 = 11
        RSV_VCL_R13 = 13
        RSV_VCL_R15 = 15
        BLA_W_LP = 16   '// Coded slice segment of a BLA picture slice_segment_layer_rbsp()
        BLA_W_RADL = 17 '// Coded slice segment of a BLA picture slice_segment_layer_rbsp()
        BLA_N_LP = 18   '// Coded slice segment of a BLA picture slice_segment_layer_rbsp()
        IDR_W_RADL = 19 '// Coded slice segment of a IDR picture slice_segment_layer_rbsp()
        IDR_N_LP = 20   '// Coded slice segment of a IDR picture slice_segment_layer_rbsp()
        CRA_NUT = 21    '// Coded slice segment of a CRA picture slice_segment_layer_rbsp()
        RSV_IRAP_VCL22 = 22
        RSV_IRAP_VCL23 = 23
        RSV_VCL24 = 24
        RSV_VCL31 = 31
        VPS_NUT = 32    '// Video parameter set
        SPS_NUT = 33    '// Sequence parameter set
        PPS_NUT = 34    '// Picture parameter set
        AUD_NUT = 35    '// Access unit delimiter
        EOS_NUT = 36    '// End of sequence
        EOB_NUT = 37    '// End of bitstream
        FD_NUT = 38     '// Filler data
        PREFIX_SEI_NUT = 39 '// Supplemental enhancement information
        SUFFIX_SEI_NUT = 40 '// Supplemental enhancement information
        RSV_NVCL41 = 41
        RSV_NVCL47 = 47
    End Enum

#End Region

#Region "Atributos"

    'NALUs haciendo ACC
    Dim accnalulist As New List(Of Byte())
    Dim accnalusize As Integer

    'Configuracion
    Dim configmaxdondiff As Integer
    Dim configdata() As Byte
    Dim configsize As Integer

    'Tamanho del metatada de videoH265
    Dim mediatypedata() As Byte
    Dim mediatypedatasize As Integer

    Dim videowidth As Integer
    Dim videoheight As Integer

    'Sample que se usara para el quemado
    Dim sample As cSample

    'Fragmentacion
    'Lista de paquetes rtp usados para la fragmentacion
    Dim fragmentlist As New List(Of cRTPReceiver.cRTPPacket)
    'Tamano total acumulado (de los payloads que van quedando en la lista)
    Dim fragmenttotalsize As Integer
    'Indica si ya recibio el Start de una regla completa de fragmentacion
    Dim fragmentexpectingnewframe As Boolean
    'Guarda el sequenceex siguiente (de la sec) esperada
    Dim fragmentexpectedsequenceex As Long

    'Timestamp absoluto del sample actual
    Dim actualabsolutetimestamp As Int64
    'Timestamp relativo del sample actual
    Dim actualrelativetimestamp As Int64
    'Timestamp RTP del sample actual
    Dim actualrtptimestamp As UInt32
    'Tipo de la regla de fragmentacion actual
    Dim actualheader As Integer
    Dim actualnalu As Integer
    Dim actualsamplertptimestamp As UInt32

    Dim samplequeue As New Queue(Of cSample)
    Dim sampledatasize As Integer

    Dim optionaudetectionmethod As Integer = 0

#End Region

#Region "Constructor"

    Public Sub New(ByVal timer As cTimer, _
                   ByVal state As cRTSPState, _
                   ByVal ssrc As String, _
                   ByVal transport As RTPTransport, _
                   ByVal udpport As Integer, _
                   ByVal dynamicpayload As Integer, _
                   ByVal vpslist As List(Of Byte()), _
                   ByVal spslist As List(Of Byte()), _
                   ByVal ppslist As List(Of Byte()), _
                   ByVal width As Integer, _
                   ByVal height As Integer, _
                   ByVal initialclocktimestamp As Int64, _
                   ByVal maxdondiff As Integer)
        ' Video RTP timestamps run on the 90000 Hz clock.
        MyBase.New(timer, state, ssrc, dynamicpayload, transport, udpport, 20, PAYLOADDEFAULTRTPFREQUENCY, False, True, initialclocktimestamp)

        Me.videowidth = width
        Me.videoheight = height
        Me.configmaxdondiff = maxdondiff

        'Se genera el configdata (donde stan los sps y los pps en formato anexa b)
        generateconfigdata(vpslist, spslist, ppslist)
        'Se genera el mediatype
        mediatypedatasize = cCommon.CreateShortMediaTypeData(mediatypedata, SAMPLEVIDEOTYPE.VIDEO_TYPE_HEVC, Me.videowidth, Me.videoheight)

        ' The first fragment accepted after construction must be a start fragment.
        fragmentexpectingnewframe = True
    End Sub

#End Region

#Region "Metodos"

    Public Sub SetOptions(ByVal audetectionmethod As Integer)
        optionaudetectionmethod = audetectionmethod
    End Sub

#End Region

#Region "Overrides cRTPReceiver"

    Protected Overrides Sub processrtppacket(ByVal packet As cRTPReceiver.cRTPPacket)
        Dim nalheader As Integer
        Dim naltype As Integer
        Dim naltid As Integer
        Dim naltidplus1 As Integer

        Dim readingoffset As Integer

        Dim checknaluheader As Integer
        Dim checknaluvalue As Integer
        Dim checknalutype As Integer

        Dim fragmentmovementoffset As Integer

        Dim fragmentheaderbyte As Byte
        Dim fragmentheaderstart As Boolean
        Dim fragmentheaderfinish As Boolean
        Dim fragmentheadernalu As Integer

        Dim stapaaggregate As Boolean

        ' Fewer than 2 bytes cannot hold the payload header.
        If packet.payloadsize < 2 Then
            Return
        End If
        ' Payloads over 10 MiB (10,485,760 bytes) are dropped before any parsing.
        If packet.payloadsize > PAYLOADMAXSIZE Then
            Return
        End If

        readingoffset = packet.payloadoffset

        'Se obtiene el octeto
        nalheader = cBit.Convert2(packet.packetdata, readingoffset)
        ' The 16-bit header holds the type in bits 9..14. For example, 0x4001 >> 9 = 32
        ' (VPS_NUT) and 0x0201 >> 9 = 1 (TRAIL_R).
        naltype = (nalheader >> 9) And 63
        naltid = (nalheader >> 3) And 63
        naltidplus1 = nalheader And 7

        ' Any packet that is not a fragment abandons a fragmented NAL in progress, so the next
        ' fragment must carry the start bit.
        If naltype <> 49 Then
            fragmentexpectingnewframe = True
        End If

        readingoffset += 2 'El avance del header de la NAL Unit

        Select Case naltype
            ' Types 0..40 are single NAL units. Types 41..47 and anything above 49 match no
            ' Case and are dropped silently.
            Case Is <= 40
                'Single NAL unit packet
                processcompactnalu(naltype, nalheader, packet.packetdata, readingoffset, packet.payloadsize - 2, packet.rtptimestamp, packet.ismarked)

            Case 48
                'Aggregation packet
                stapaaggregate = True

                ' Each aggregated unit is a 2-byte size followed by the unit, including its
                ' own 2-byte header. For example, units of 10 and 6 bytes give a payload of 2
                ' + (2+10) + (2+6) = 22.
                Do
                    checknaluheader = 2
                    If packet.payloadsize < ((readingoffset - packet.payloadoffset) + checknaluheader) Then
                        Return
                    End If

                    fragmentmovementoffset = cBit.Convert2(packet.packetdata, readingoffset)

                    'Se avanza 2 por el tamaño
                    readingoffset += 2
                    'Se hace validacion de tamanho
                    If fragmentmovementoffset < 2 Then
                        'Malformed, sale.
                        Return
                    End If
                    ' The announced size must fit in what is left of the payload. This keeps
                    ' readingoffset from ever passing the payload end, so the exact-equality
                    ' loop test below always terminates.
                    If packet.payloadsize < ((readingoffset - packet.payloadoffset) + fragmentmovementoffset) Then
                        Return
                    End If

                    checknaluvalue = cBit.Convert2(packet.packetdata, readingoffset)
                    checknalutype = (checknaluvalue >> 9) And 63
                    ' A non-VCL-range type stops the rest of the packet. Units already handed
                    ' on are kept.
                    If checknalutype > 40 Then
                        Return
                    End If

                    'Se proesa el pedaso como un NALU comun
                    processcompactnalu(checknalutype, checknaluvalue, packet.packetdata, readingoffset + 2, fragmentmovementoffset - 2, packet.rtptimestamp, packet.ismarked)

                    'Se avanza el movimiento que se va a dar dentro
                    readingoffset += fragmentmovementoffset

                    stapaaggregate = False
                    'Se comprueba si se debe seguir iterando
                Loop While readingoffset <> (packet.payloadoffset + packet.payloadsize)

            Case 49
                'Fragmentation Unit (packet.payloadsize, readingoffset, payloadoffset)
                If packet.payloadsize < ((readingoffset - packet.payloadoffset) + 1) Then 'El Fragmentation Header
                    'Al no tener ni siquiera el fragmentation header se espera un siguiente
                    fragmentexpectingnewframe = True
                    Return
                End If

                'Checo si es el start o el end
                fragmentheaderbyte = packet.packetdata(readingoffset)
                readingoffset += 1
                ' Fragment header layout: bit 7 is start, bit 6 is end, and bits 0..5 give the
                ' type of the fragmented NAL.
                fragmentheaderstart = (fragmentheaderbyte >> 7) = 1
                fragmentheaderfinish = ((fragmentheaderbyte >> 6) And &H1) = 1
                fragmentheadernalu = fragmentheaderbyte And &H3F 'Se obtiene el ultimo valor de los primeros 6 bits

                'Se checa si hay conflictos con las marcas
                If fragmentheaderstart Then
                    'Si ya absolutamente al inicio encuentro el finish mal se considera
                    If fragmentheaderfinish Then
                        'Perdí el frame actual (porque es el start) esperando empezar otro
                        fragmentexpectingnewframe = True

                        ' A fragment marked both start and end is rejected, and the receiver
                        ' waits for a fresh start.
                        Return
                    End If
                End If

                'Se revisa que el TIPO de la NAL sea cosistente (con ciertas reglas)
                If fragmentheadernalu > 40 Then
                    'No puede anunciar una NAL NON VCL en el fragment header

                    'Omite el frame actual porque el actual ahora es ivalido
                    fragmentexpectingnewframe = True

                    Return
                End If

                ' While waiting, only a start fragment can open a new NAL. Middle and end
                ' fragments are ignored.
                If fragmentexpectingnewframe Then
                    If Not fragmentheaderstart Then
                        'Se recibió algo intermedio pero no hay nada que formar.

                        Return
                    End If
                End If

                ' Set actualsamplertptimestamp before calling firemediasamples. That call
                ' fires queued samples only when their RTP timestamp differs from this value,
                ' so setting it afterwards would merge the new picture into the previous one.
                If fragmentheaderstart Then
                    'Como es el start de una NAL nueva entonces se quema el actual
                    getrealtimestamps(packet.rtptimestamp, actualabsolutetimestamp, actualrelativetimestamp)
                    actualrtptimestamp = packet.rtptimestamp
                    actualsamplertptimestamp = packet.rtptimestamp

                    'Se queman todos los samples que no hayan sido quemados
                    firemediasamples(False)

                    'Se limpia la lista
                    fragmentlist.Clear()
                    fragmenttotalsize = 0

                    'Se guardan las caracteristicas de la fragmentacion, para ver que todos los siguientes concuerden
                    actualheader = nalheader
                    ' The whole 16-bit payload header is stored, not only type 49, so every
                    ' continuation fragment must also repeat the same lower header bits.
                    actualnalu = fragmentheadernalu

                    'Se establece la sequencia esperada
                    fragmentexpectingnewframe = False
                    ' There is no reordering buffer. Any gap, duplicate or out-of-order
                    ' fragment fails the check below and drops the whole NAL.
                    fragmentexpectedsequenceex = packet.sequenceex + 1
                Else
                    'Ya se empezo a armar una fragmentacion, se asegura que el NALHEADER y el NALUTYPE coincidan
                    If actualheader <> nalheader Then
                        'El NALHEADER NO es el mismo del frame que empecé, así que se descarta el frame
                        fragmentexpectingnewframe = True

                        Return
                    End If
                    If actualnalu <> fragmentheadernalu Then
                        fragmentexpectingnewframe = True

                        Return
                    End If

                    'Se checa el paquete esperado
                    If packet.sequenceex <> fragmentexpectedsequenceex Then
                        fragmentexpectingnewframe = True
                        Return
                    End If
                    fragmentexpectedsequenceex = packet.sequenceex + 1
                End If

                ' Each stored packet records where its fragment data begins and how long it
                ' is. For example, payloadoffset 12 and payloadsize 1400 give offset 15 and
                ' length 1397.
                packet.userdata1 = readingoffset
                packet.userdata2 = packet.payloadsize - (readingoffset - packet.payloadoffset)
                fragmenttotalsize += packet.userdata2
                ' &H1400000 = 20,971,520 bytes (20 MiB). Going past it abandons the NAL. The
                ' list is only cleared at the next start fragment.
                If fragmenttotalsize > &H1400000 Then
                    'El tamanho total no debe superar 20 megas (o 1 min de video comprimido con movimiento alto)
                    fragmentexpectingnewframe = True
                    Return
                End If

                'Se agrega el fragment
                fragmentlist.Add(packet)

                If fragmentheaderfinish Then
                    'Se procesan todos los fragmentos
                    'Si no encabeza ningun fragmento
                    If fragmenttotalsize = 0 Then
                        fragmentexpectingnewframe = True
                        Return
                    End If

                    ' The marker bit passed on is the one from the final fragment.
                    processfragmentednalu(packet.ismarked)

                    'Pone modo espera hasta el siguiente start
                    fragmentexpectingnewframe = True
                End If
                Return
        End Select

    End Sub

#End Region

    ''' <summary>
    ''' Queued samples that share one RTP timestamp leave as a single sample. With force False
    ''' they leave only once a different timestamp has arrived; with force True they leave
    ''' unconditionally.
    ''' </summary>
    Private Sub firemediasamples(ByVal force As Boolean)
        If samplequeue.Count = 0 Then
            Return
        End If
        Dim firstsample As cSample = samplequeue.Peek
        If force OrElse actualsamplertptimestamp <> firstsample.rtptimestamp Then
            'New ts fire actual samples
            If samplequeue.Count = 1 Then
                'no need to recompose
                firemediasample(samplequeue.Dequeue)
            Else
                Dim mergedsample As cSample
                mergedsample = cSample.FromSample(firstsample)

                'Need to recompose them
                'Get size
                mergedsample.size = sampledatasize
                mergedsample.specialdatasize = sampledatasize
                mergedsample.samplebuffer = New Byte(sampledatasize - 1) {}
                Dim manualoffset As Integer
                Dim counter As Integer

                For Each samplesegment As cSample In samplequeue
                    If counter = 0 Then
                        'First one has special contents (insert special data!)
                        Buffer.BlockCopy(samplesegment.samplebuffer, 0, mergedsample.samplebuffer, 0, samplesegment.size)
                        ' This overwrites bytes 14..17 of the first segment's header with the
                        ' merged total, in machine byte order. It relies on sampledatasize
                        ' equalling the first segment's full size plus every later segment's
                        ' videodatasize; otherwise the copies below overrun or leave a gap.
                        Buffer.BlockCopy(BitConverter.GetBytes(sampledatasize), 0, mergedsample.samplebuffer, 14, 4)
                        manualoffset += samplesegment.size
                    Else
                        ' Later segments contribute only their video data. Their own headers
                        ' are skipped.
                        Buffer.BlockCopy(samplesegment.samplebuffer, samplesegment.videodataoffset, mergedsample.samplebuffer, manualoffset, samplesegment.videodatasize)
                        manualoffset += samplesegment.videodatasize
                    End If
                    counter += 1
                Next
                'Fire this
                firemediasample(mergedsample)
                samplequeue.Clear()
            End If

            ' In both branches the queue is now empty, so the running size restarts at zero.
            sampledatasize = 0
        End If

    End Sub

#Region "Funciones/Procedimientos privados"

    ''' <summary>
    ''' Only types 0..9 count. Reserved types 10..15 return False.
    ''' </summary>
    Private Function isnalvclnonirap(ByVal naltype As NALUType265) As Boolean
        Return naltype <= NALUType265.RASL_R
    End Function

    Private Function isnalvclirap(ByVal naltype As NALUType265) As Boolean
        ' Reserved IRAP types 22 and 23 are not included.
        Return naltype >= NALUType265.BLA_W_LP AndAlso naltype <= NALUType265.CRA_NUT
    End Function

    Private Function isnalnonvclusable(ByVal naltype As NALUType265) As Boolean
        If naltype < NALUType265.VPS_NUT Then
            Return False
        End If
        Select Case naltype
            Case NALUType265.VPS_NUT, NALUType265.SPS_NUT, NALUType265.PPS_NUT, NALUType265.PREFIX_SEI_NUT, NALUType265.SUFFIX_SEI_NUT
                'Son ok hasta aqui, los otros son mega nonusables.. son para streams.
                Return True
            ' EOS falls to Case Else, so it is also reported as not usable.
            Case NALUType265.AUD_NUT, NALUType265.EOB_NUT, NALUType265.FD_NUT
                Return False
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The parameter sets are joined with 3-byte 00 00 01 start codes, VPS first, then SPS,
    ''' then PPS. For example, a 24-byte VPS, a 40-byte SPS and a 7-byte PPS give 3+24 + 3+40 +
    ''' 3+7 = 80 bytes.
    ''' </summary>
    Private Sub generateconfigdata(ByVal vpslist As List(Of Byte()), ByVal spslist As List(Of Byte()), ByVal ppslist As List(Of Byte()))
        'Variables de SPS/PPS temporal
        Dim tmpbuffersize As Integer
        Dim tmpoffset As Integer
        Dim tmplength As Integer

        'Variables de SPS/PPS
        Dim i As Integer

        '===========================================
        'Se hace un unico arreglo de configuracion!!
        '===========================================
        'Se calcula el tamano de configuracion
        tmpbuffersize = 0
        For i = 0 To vpslist.Count - 1
            tmpbuffersize += (3 + vpslist.Item(i).Length)
        Next
        For i = 0 To spslist.Count - 1
            tmpbuffersize += (3 + spslist.Item(i).Length)
        Next
        For i = 0 To ppslist.Count - 1
            tmpbuffersize += (3 + ppslist.Item(i).Length)
        Next
        Me.configsize = tmpbuffersize
        ' With all lists empty, configsize is 0 and ReDim (-1) yields a zero-length array.
        ReDim Me.configdata(Me.configsize - 1)

        'Se genera el configdata con todos los VPS, SPS y PPS conocidos
        For i = 0 To vpslist.Count - 1
            Me.configdata(tmpoffset) = 0
            Me.configdata(tmpoffset + 1) = 0
            Me.configdata(tmpoffset + 2) = 1
            tmpoffset += 3
            tmplength = vpslist.Item(i).Length
            System.Buffer.BlockCopy(vpslist.Item(i), 0, Me.configdata, tmpoffset, tmplength)
            tmpoffset += tmplength
        Next
        For i = 0 To spslist.Count - 1
            Me.configdata(tmpoffset) = 0
            Me.configdata(tmpoffset + 1) = 0
            Me.configdata(tmpoffset + 2) = 1
            tmpoffset += 3
            tmplength = spslist.Item(i).Length
            System.Buffer.BlockCopy(spslist.Item(i), 0, Me.configdata, tmpoffset, tmplength)
            tmpoffset += tmplength
        Next
        For i = 0 To ppslist.Count - 1
            Me.configdata(tmpoffset) = 0
            Me.configdata(tmpoffset + 1) = 0
            Me.configdata(tmpoffset + 2) = 1
            tmpoffset += 3
            tmplength = ppslist.Item(i).Length
            System.Buffer.BlockCopy(ppslist.Item(i), 0, Me.configdata, tmpoffset, tmplength)
            tmpoffset += tmplength
        Next
    End Sub

#End Region

End Class
