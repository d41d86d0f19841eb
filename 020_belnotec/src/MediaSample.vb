Imports System.Collections.Generic
Imports System.Linq
Imports System.Text

Public Class MediaSample

    ''' <summary>
    ''' Header layout read by FromHeader: id byte 0, control byte 1, subtype byte 2, media type byte
    ''' 3, device id at 4, absolute time at 6, total size at 14, relative time at 18, in
    ''' BitConverter's byte order.
    ''' </summary>
    Public Const HEADERSIZE As Integer = 28
    ''' <summary>
    ''' CRYPTSIZE1 is added to the payload before padding it to blocks of CRYPTSIZE2 bytes;
    ''' CRYPTSIZE2 also serves as the 16-bit shift in the content keys.
    ''' </summary>
    Public Const CRYPTSIZE1 As Integer = 8
    Public Const CRYPTSIZE2 As Integer = 16

    ''' <summary>
    ''' Largest accepted datasize: 20971520 bytes, which is 20 MiB.
    ''' </summary>
    Public Const MAXSIZE As Integer = 20971520

    Private Const MAXRECORDERS As Integer = 5

    ''' <summary>
    ''' Set from header byte 1 in FromHeader; 0 keeps encryptsize equal to datasize, 1 pads it, and
    ''' 2 to 4 pad it with one more block.
    ''' </summary>
    Public encryptionstatus As Integer
    Public mediatype As Short
    Public mediasubtype As Short
    Public deviceid As Short
    Public absolutetimestamp As Long
    ''' <summary>
    ''' Whole sample length including the 28-byte header, as stored at offset 14.
    ''' </summary>
    Public datasize As Integer
    Public relativetimestamp As Long

    ''' <summary>
    ''' Length without a trailing action block; equals datasize unless ApplyAction finds a valid
    ''' trailer.
    ''' </summary>
    Public mediasize As Integer
    ''' <summary>
    ''' Length the buffer must have; FromData rejects data of any other length.
    ''' </summary>
    Public encryptsize As Integer

    Public videokeyframe As Boolean
    Public videosubtype As Short

    Public specialcontrol As Boolean
    Public specialtype As Byte
    Public specialparam As Integer

    ''' <summary>
    ''' Five slots, each Nothing until assigned.
    ''' </summary>
    Public eventdynamiclists(0 To MAXRECORDERS - 1) As List(Of Integer)
    Public samplebuffer() As Byte

    Public rtptimestamp As UInt32
    Public videodataoffset As Integer
    Public videodatasize As Integer

    Public mp4offsetlist As List(Of Integer)

    Public recordreconnectfirst As Boolean
    Public recordreconnectlast As Boolean
    Public recordbulkflag As Boolean
    Public recordbulknext As Long

    Public actionignore As Boolean
    Public actiondataoffset As Integer
    Public actiondatasize As Integer

    Public Shared Function GetVideoType(subtype As Short) As SAMPLEVIDEOTYPE

        subtype = subtype And Not SAMPLEEXTENSION

        Dim videotype As SAMPLEVIDEOTYPE
        Select Case subtype
            Case SAMPLESUBTYPE.VIDEO.MJPEG
                videotype = SAMPLEVIDEOTYPE.MJPEG

            Case SAMPLESUBTYPE.VIDEO.H264I, SAMPLESUBTYPE.VIDEO.H264P
                videotype = SAMPLEVIDEOTYPE.H264

            Case SAMPLESUBTYPE.VIDEO.H265I, SAMPLESUBTYPE.VIDEO.H265P
                videotype = SAMPLEVIDEOTYPE.H265

            Case SAMPLESUBTYPE.VIDEO.AV1I, SAMPLESUBTYPE.VIDEO.AV1P
                videotype = SAMPLEVIDEOTYPE.AV1

            Case SAMPLESUBTYPE.VIDEO.MPEG1I, SAMPLESUBTYPE.VIDEO.MPEG1P
                videotype = SAMPLEVIDEOTYPE.MPEG

            Case Else
                videotype = SAMPLEVIDEOTYPE.NONE
        End Select
        Return videotype

    End Function

    Public Shared Function IsKey(subtype As Short) As Boolean

        subtype = subtype And Not SAMPLEEXTENSION

        Select Case subtype
            Case SAMPLESUBTYPE.VIDEO.MJPEG,
                 SAMPLESUBTYPE.VIDEO.H264I,
                 SAMPLESUBTYPE.VIDEO.H265I,
                 SAMPLESUBTYPE.VIDEO.AV1I,
                 SAMPLESUBTYPE.VIDEO.MPEG1I
                Return True

            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Copies header and status fields only; the buffer, event lists, RTP and video offsets, MP4
    ''' offsets, recordbulknext and the action fields stay at their defaults.
    ''' </summary>
    Public Shared Function FromSample(sample As MediaSample) As MediaSample

        Return New MediaSample With {
            .encryptionstatus = sample.encryptionstatus,
            .mediatype = sample.mediatype,
            .mediasubtype = sample.mediasubtype,
            .deviceid = sample.deviceid,
            .absolutetimestamp = sample.absolutetimestamp,
            .datasize = sample.datasize,
            .relativetimestamp = sample.relativetimestamp,
            .mediasize = sample.mediasize,
            .encryptsize = sample.encryptsize,
            .videokeyframe = sample.videokeyframe,
            .videosubtype = sample.videosubtype,
            .specialcontrol = sample.specialcontrol,
            .specialtype = sample.specialtype,
            .specialparam = sample.specialparam,
            .recordreconnectfirst = sample.recordreconnectfirst,
            .recordreconnectlast = sample.recordreconnectlast,
            .recordbulkflag = sample.recordbulkflag
        }

    End Function

    ''' <summary>
    ''' With events True the copy gets the same event list array, not a copy of it, so list changes
    ''' show in both samples.
    ''' </summary>
    Public Shared Function FromSample(sample As MediaSample, events As Boolean) As MediaSample

        Dim eventsample As New MediaSample With {
            .encryptionstatus = sample.encryptionstatus,
            .mediatype = sample.mediatype,
            .mediasubtype = sample.mediasubtype,
            .deviceid = sample.deviceid,
            .absolutetimestamp = sample.absolutetimestamp,
            .datasize = sample.datasize,
            .relativetimestamp = sample.relativetimestamp,
            .mediasize = sample.mediasize,
            .encryptsize = sample.encryptsize,
            .videokeyframe = sample.videokeyframe,
            .videosubtype = sample.videosubtype,
            .specialcontrol = sample.specialcontrol,
            .specialtype = sample.specialtype,
            .specialparam = sample.specialparam,
            .recordreconnectfirst = sample.recordreconnectfirst,
            .recordreconnectlast = sample.recordreconnectlast,
            .recordbulkflag = sample.recordbulkflag
        }

        If events Then
            eventsample.eventdynamiclists = sample.eventdynamiclists
        End If
        Return eventsample

    End Function

    ''' <summary>
    ''' Builds a copy whose buffer holds the original data, then the action bytes at mediasize, then
    ''' a 4-byte trailer with mediasize: for datasize 100 and 10 action bytes, datasize becomes 114,
    ''' the action sits at 100..109 and the trailer 100 at 110..113.
    ''' </summary>
    Public Shared Function FromSample(sample As MediaSample, actiondata() As Byte) As MediaSample

        Dim actionsample As MediaSample = FromSample(sample)
        ' The extension bit marks the sample as carrying an action for IsAction and ApplyAction;
        ' byte 2 and the size at 14 are rewritten to match.
        actionsample.mediasubtype = actionsample.mediasubtype Or SAMPLEEXTENSION
        actionsample.datasize += actiondata.Length + 4
        ' The buffer is exactly datasize long, with no encryption padding.
        actionsample.encryptsize = actionsample.datasize

        ReDim actionsample.samplebuffer(0 To actionsample.datasize - 1)
        Buffer.BlockCopy(sample.samplebuffer, 0, actionsample.samplebuffer, 0, sample.datasize)
        actionsample.samplebuffer(2) = actionsample.mediasubtype
        Buffer.BlockCopy(BitConverter.GetBytes(actionsample.datasize), 0, actionsample.samplebuffer, 14, 4)
        Buffer.BlockCopy(actiondata, 0, actionsample.samplebuffer, actionsample.mediasize, actiondata.Length)
        Buffer.BlockCopy(BitConverter.GetBytes(actionsample.mediasize), 0, actionsample.samplebuffer, actionsample.datasize - 4, 4)

        Return actionsample

    End Function

    ''' <summary>
    ''' Returns Nothing if any check fails; the size must leave at least one byte after the header
    ''' and stay within MAXSIZE, and a buffer is allocated only when allocatefortype is ANY or
    ''' equals the media type.
    ''' </summary>
    Public Shared Function FromHeader(header() As Byte,
                                      allocatefortype As SAMPLEMEDIATYPE,
                                      Optional allownegative As Boolean = False,
                                      Optional allowtext As Boolean = False) As MediaSample

        If header.Length < HEADERSIZE Then
            Return Nothing
        End If

        'Check header id bytes
        Dim firstbyte As Byte = header(0)
        Dim secondbyte As Byte = header(1)

        Dim mediatype As SAMPLEMEDIATYPE = header(3)
        Dim mediasubtype As Short = header(2)
        Dim deviceid As Short = BitConverter.ToInt16(header, 4)
        Dim atstimestamp As Long = BitConverter.ToInt64(header, 6)
        Dim datasize As Integer = BitConverter.ToInt32(header, 14)
        Dim relativetimestamp As Long = BitConverter.ToInt64(header, 18)

        ' Text is accepted only with allowtext; otherwise any media type above AUDIO is rejected.
        Dim mediamax As SAMPLEMEDIATYPE = If(allowtext,
                                              SAMPLEMEDIATYPE.TEXT,
                                              SAMPLEMEDIATYPE.AUDIO)

        'Check media types
        If mediatype < 0 OrElse mediatype > mediamax Then
            Return Nothing
        End If

        'Check headers
        If firstbyte <> SAMPLEID.CONTROL.MAIN Then
            Return Nothing
        End If
        Dim encryptionstatus As Integer
        ' An unknown control byte rejects the header.
        Select Case secondbyte
            Case SAMPLEID.CONTROL.SAMPLE
                encryptionstatus = 0
            Case SAMPLEID.CONTROL.CRYPTON
                encryptionstatus = 2
            Case SAMPLEID.CONTROL.CRYPTOFF
                encryptionstatus = 3
            Case SAMPLEID.CONTROL.CRYPTSTAND
                encryptionstatus = 4
            Case SAMPLEID.CONTROL.SAMPLER
                encryptionstatus = 1
            Case Else
                Return Nothing
        End Select

        'Check sizes
        If datasize <= HEADERSIZE OrElse datasize > MAXSIZE Then
            Return Nothing
        End If
        ' The absolute time must be positive; a negative relative time passes only with
        ' allownegative.
        If atstimestamp <= 0 Then
            Return Nothing
        End If
        If Not allownegative AndAlso relativetimestamp < 0 Then
            Return Nothing
        End If

        Dim sample As New MediaSample With {
            .encryptionstatus = encryptionstatus,
            .mediatype = mediatype,
            .mediasubtype = mediasubtype,
            .deviceid = deviceid,
            .absolutetimestamp = atstimestamp,
            .datasize = datasize,
            .relativetimestamp = relativetimestamp
        }
        sample.mediasize = sample.datasize
        If sample.encryptionstatus = 0 Then
            sample.encryptsize = sample.datasize
        ElseIf sample.encryptionstatus = 1 Then
            ' Pads payload plus CRYPTSIZE1 up to 16: datasize 100 gives 28 + 80 = 108, datasize
            ' 101 gives 28 + 96 = 124.
            sample.encryptsize = HEADERSIZE + alignvalue(sample.datasize - HEADERSIZE + CRYPTSIZE1, CRYPTSIZE2)
        Else
            ' Same padding plus one extra 16-byte block: datasize 100 gives 124.
            sample.encryptsize = HEADERSIZE + alignvalue(sample.datasize - HEADERSIZE + CRYPTSIZE1, CRYPTSIZE2) + CRYPTSIZE2
        End If

        'Video types
        If mediatype = SAMPLEMEDIATYPE.VIDEO Then
            sample.videokeyframe = IsKey(mediasubtype)
            sample.videosubtype = mediasubtype And Not SAMPLEEXTENSION
        End If

        'Allocate
        If allocatefortype = SAMPLEMEDIATYPE.ANY OrElse allocatefortype = mediatype Then
            ' The buffer is sized encryptsize but only the header is copied; the bytes after it
            ' stay zero here.
            ReDim sample.samplebuffer(0 To sample.encryptsize - 1)
            Buffer.BlockCopy(header, 0, sample.samplebuffer, 0, HEADERSIZE)
        End If

        Return sample

    End Function

    ''' <summary>
    ''' Builds a sample with encryptsize equal to datasize and room for size payload bytes after a
    ''' header written here; the payload stays zero.
    ''' </summary>
    Public Shared Function FromParams(mediatype As SAMPLEMEDIATYPE, mediasubtype As Short, deviceid As Short, size As Integer, absolutetimestamp As Long, relativetimestamp As Long) As MediaSample

        'Construct sample
        Dim sample As New MediaSample With {
            .mediatype = mediatype,
            .mediasubtype = mediasubtype,
            .deviceid = deviceid,
            .absolutetimestamp = absolutetimestamp,
            .relativetimestamp = relativetimestamp,
            .datasize = HEADERSIZE + size
        }
        sample.mediasize = sample.datasize
        sample.encryptsize = sample.datasize

        'Write header
        ReDim sample.samplebuffer(0 To sample.datasize - 1)
        sample.samplebuffer(0) = SAMPLEID.CONTROL.MAIN
        sample.samplebuffer(1) = SAMPLEID.CONTROL.SAMPLE
        ' CByte throws an OverflowException for values outside 0 to 255.
        sample.samplebuffer(2) = CByte(mediasubtype)
        sample.samplebuffer(3) = CByte(mediatype)

        'Set types
        If mediatype = SAMPLEMEDIATYPE.VIDEO Then
            Select Case mediasubtype
                Case SAMPLESUBTYPE.VIDEO.MJPEG
                    sample.videokeyframe = True
                Case SAMPLESUBTYPE.VIDEO.H264I,
                     SAMPLESUBTYPE.VIDEO.H265I,
                     SAMPLESUBTYPE.VIDEO.AV1I,
                     SAMPLESUBTYPE.VIDEO.MPEG1I
                    sample.videokeyframe = True
                Case Else
                    sample.videokeyframe = False
            End Select
            sample.videosubtype = mediasubtype And Not SAMPLEEXTENSION
        End If

        ' Fields go to the same offsets FromHeader reads them from.
        Buffer.BlockCopy(BitConverter.GetBytes(sample.deviceid), 0, sample.samplebuffer, 4, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(sample.absolutetimestamp), 0, sample.samplebuffer, 6, 8)
        Buffer.BlockCopy(BitConverter.GetBytes(sample.datasize), 0, sample.samplebuffer, 14, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(sample.relativetimestamp), 0, sample.samplebuffer, 18, 8)

        Return sample

    End Function

    ''' <summary>
    ''' Checks data through FromHeader, then takes the array itself, not a copy, as the buffer, and
    ''' only if its length equals encryptsize exactly.
    ''' </summary>
    Public Shared Function FromData(data() As Byte,
                                    Optional allownegative As Boolean = False,
                                    Optional allowtext As Boolean = False) As MediaSample

        'Check the header and sizes
        Dim sample As MediaSample = FromHeader(data, SAMPLEMEDIATYPE.NO, allownegative, allowtext)
        If sample Is Nothing Then
            Return Nothing
        End If

        'Check data size
        If sample.encryptsize <> data.Length Then
            Return Nothing
        End If

        sample.samplebuffer = data

        Return sample

    End Function

    Public Shared Function Zero() As MediaSample

        Return Special(SPECIAL_ZERO)

    End Function

    ''' <summary>
    ''' A special sample is a zeroed 28-byte block with the type in byte 1 and, when param is
    ''' positive, param in bytes 2 to 5.
    ''' </summary>
    Public Shared Function Special(type As Byte, Optional param As Integer = 0) As MediaSample

        'Construct sample
        Dim sample As New MediaSample With {
            .specialcontrol = True,
            .specialtype = type,
            .specialparam = param
        }

        'Write header
        ReDim sample.samplebuffer(0 To HEADERSIZE - 1)
        sample.samplebuffer(1) = type
        If param > 0 Then
            Buffer.BlockCopy(BitConverter.GetBytes(param), 0, sample.samplebuffer, 2, 4)
        End If

        Return sample

    End Function

    ''' <summary>
    ''' Reads param only for types above SPECIAL_ZERO; otherwise the caller's param keeps its value.
    ''' </summary>
    Public Shared Function IsSpecialHeader(header() As Byte, ByRef type As Byte, ByRef param As Integer) As Boolean

        'Check header id bytes
        If header(0) <> SAMPLEID.CONTROL.SPECIAL Then
            Return False
        End If

        type = header(1)
        If type > SPECIAL_ZERO Then
            param = BitConverter.ToInt32(header, 2)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Device id in the upper 16 bits, content in the lower: device 3 with content 1 gives 196609.
    ''' </summary>
    Public Shared Function GetContentKey(deviceid As Short, content As Integer) As Integer

        Return (CInt(deviceid) << CRYPTSIZE2) Or content

    End Function

    ''' <summary>
    ''' Media types below 2 give content 0, all others 1.
    ''' </summary>
    Public Function GetContentKey() As Integer

        'Assume video = 0, audio/rtsp = 1
        Return (CInt(deviceid) << CRYPTSIZE2) Or If(mediatype < 2, 0, 1)

    End Function

    ''' <summary>
    ''' Reverses GetContentKey: 196609 gives content 1 and device 3.
    ''' </summary>
    Public Shared Function ParseContentKey(key As Integer, ByRef content As Integer) As Short

        content = key And &HFFFF
        Return key >> CRYPTSIZE2

    End Function

    Public Sub InsertSyncHeader(ByRef offset As Integer, mediadata() As Byte, configdata() As Byte)
        InsertSyncHeader(offset, mediadata.Length, mediadata, configdata.Length, configdata)
    End Sub

    ''' <summary>
    ''' Writes a packet marker, a 16-bit media length, the media bytes, a 16-bit config length and
    ''' the config bytes, then moves offset past them: 10 media and 4 config bytes advance it by 20;
    ''' lengths above 32767 make CShort throw.
    ''' </summary>
    Public Sub InsertSyncHeader(ByRef offset As Integer, mediasize As Integer, mediadata() As Byte, configsize As Integer, configdata() As Byte)

        Buffer.BlockCopy(BitConverter.GetBytes(CShort(SAMPLEID.PACKET)), 0, samplebuffer, offset, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(mediasize)), 0, samplebuffer, offset + 2, 2)
        Buffer.BlockCopy(mediadata, 0, samplebuffer, offset + 2 + 2, mediasize)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(configsize)), 0, samplebuffer, offset + 2 + 2 + mediasize, 2)
        If configsize > 0 Then
            Buffer.BlockCopy(configdata, 0, samplebuffer, offset + 2 + 2 + mediasize + 2, configsize)
        End If
        offset += 4 + mediasize + 2 + configsize

    End Sub

    ''' <summary>
    ''' A negative relative time holds the snapshot time negated, so -5000 gives 5000; otherwise the
    ''' absolute time is used.
    ''' </summary>
    Public Function GetSnapshotTime() As Long

        If relativetimestamp < 0 Then
            Return -relativetimestamp
        Else
            Return absolutetimestamp
        End If

    End Function

    Public Function IsAction() As Boolean

        Return (mediasubtype And SAMPLEEXTENSION) = SAMPLEEXTENSION

    End Function

    ''' <summary>
    ''' Reads the trailer written by the action overload of FromSample; a position not strictly
    ''' between the header and the trailer is ignored. With datasize 114 and trailer 100: mediasize
    ''' 100, action offset 100, size 10.
    ''' </summary>
    Public Sub ApplyAction()

        Dim innerposition As Integer = BitConverter.ToInt32(samplebuffer, datasize - 4)
        If innerposition <= HEADERSIZE OrElse innerposition >= (datasize - 4) Then
            Return
        End If
        mediasize = innerposition
        ' With actionignore set, mediasize still shrinks but the action offset and size are not
        ' recorded.
        If actionignore Then
            Return
        End If
        actiondataoffset = mediasize
        actiondatasize = datasize - mediasize - 4

    End Sub

    ''' <summary>
    ''' Drops the action block by shrinking the sizes to mediasize and rewriting byte 2 and the size
    ''' at 14; the buffer keeps its length.
    ''' </summary>
    Public Sub ResetAction()

        mediasubtype = mediasubtype And Not SAMPLEEXTENSION
        datasize = mediasize
        encryptsize = mediasize
        samplebuffer(2) = mediasubtype
        Buffer.BlockCopy(BitConverter.GetBytes(datasize), 0, samplebuffer, 14, 4)

    End Sub

    ''' <summary>
    ''' Rounds up to a multiple of block: 80 stays 80, 81 becomes 96.
    ''' </summary>
    Private Shared Function alignvalue(source As Integer, block As Integer) As Integer

        Dim rest As Integer = source Mod block

        If rest = 0 Then
            Return source
        Else
            Return source + block - rest
        End If

    End Function

End Class
