Imports System.IO
Imports belnotec

''' <summary>
''' Reads an MP4 file through a byte-level state machine (adddatacore) until both the moov and mdat
''' boxes are located. It builds per-track headers and sample tables from the moov body, then
''' flattens the video track and the optional audio track into one list of MP4Sample entries ordered
''' by timestamp. Samples become MediaSample objects either all at once through the ParsedSample
''' event (ParseFileSync) or one at a time (ParseFileAsync, then GetNextSample). An instance holds
''' the open file stream and all parse state, and nothing in the class clears that state after a
''' parse.
''' </summary>
Public Class MP4Parser
    Implements IFileParser
    ''' <summary>
    ''' ParseFileSync raises this once per produced sample, in list order; samples whose
    ''' specialcontrol flag is set are not raised.
    ''' </summary>
    Public Event ParsedSample(sample As MediaSample) Implements IFileParser.ParsedSample
    ''' <summary>
    ''' Values taken from the tkhd box; only the id, width and height ranges decide whether the
    ''' header is accepted.
    ''' </summary>
    Private Class MP4TrackHeader
        Public id As Integer
        Public duration As Long
        Public width As Integer
        Public height As Integer
        Public supported As Boolean
        Public Sub New()
        End Sub
        Public Sub Support()
            ' readint can return a negative id when the top bit is set, so the lower bound also
            ' rejects such values. Width and height come from the integer half of 16.16
            ' fixed-point fields. Example: id 1, width 1920, height 1080 passes; id 1000 leaves
            ' supported False, and parsetkhdatom then drops the whole track.
            If id >= 0 AndAlso id <= 999 AndAlso width >= 0 AndAlso width <= 100000 AndAlso height >= 0 AndAlso height <= 100000 Then supported = True
        End Sub
    End Class
    Private Class MP4MediaHeader
        Public timescale As UInteger
        Public duration As Long
        Public durationms As Long
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Audio sample entry values for an mp4a track, plus the decoder configuration bytes copied out
    ''' of its esds box.
    ''' </summary>
    Private Class MP4AHeader
        Public channelcount As Integer
        Public samplesize As Integer
        Public samplerate As Integer
        Public decinfo As Byte()
        Public supported As Boolean
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Accepts only mono or stereo, a non-zero sample size, a rate of 44100 or 48000 and
        ''' exactly two configuration bytes. internalgetnextsample relies on the last rule when it
        ''' copies decinfo(0) and decinfo(1) into every audio sample. The done flag short-circuits
        ''' the later checks, so decinfo.Length is not read when decinfo is Nothing.
        ''' </summary>
        Public Sub Support()
            Dim done As Boolean = False
            If channelcount < 1 OrElse channelcount > 2 Then done = True
            If Not done AndAlso samplesize < 1 Then done = True
            If Not done Then
                Select Case samplerate
                    Case 44100, 48000
                    Case Else
                        done = True
                End Select
            End If
            If Not done Then
                If decinfo Is Nothing Then done = True
                If Not done AndAlso decinfo.Length <> 2 Then done = True
            End If
            If Not done Then supported = True
        End Sub
    End Class
    ''' <summary>
    ''' Video header for an mp4v track; configurationheader is the esds decoder configuration as it
    ''' stands, and internalgetnextsample passes it with each key frame.
    ''' </summary>
    Private Class MP4VHeader
        Public width As Integer
        Public height As Integer
        Public framecount As Integer
        Public decinfo As Byte()
        Public mediatypeheader As Byte()
        Public configurationheader As Byte()
        Public supported As Boolean
        Public Sub New()
        End Sub
        ''' <summary>
        ''' parsemp4vatom calls this only after decinfo is filled and Support has passed. The
        ''' resulting arrays are what internalgetnextsample sizes and inserts ahead of each key
        ''' frame.
        ''' </summary>
        Public Sub CreateHeaders()
            CommonShared.CreateShortMediaTypeData(mediatypeheader, SAMPLEVIDEOTYPE.MPEG, width, height)
            configurationheader = decinfo
        End Sub
        Public Sub Support()
            If decinfo Is Nothing OrElse decinfo.Length = 0 Then Exit Sub
            supported = True
        End Sub
    End Class
    ''' <summary>
    ''' H.264 parameter data from the avcC box; each stored SPS and PPS already begins with the
    ''' three bytes 00 00 01 added by parseavccatom.
    ''' </summary>
    Private Class AVC1Header
        Public width As Integer
        Public height As Integer
        Public framecount As Integer
        Public nalusize As Integer
        Public spscount As Integer
        Public ppscount As Integer
        Public spslist As List(Of Byte())
        Public ppslist As List(Of Byte())
        Public mediatypeheader As Byte()
        Public configurationheader As Byte()
        Public supported As Boolean
        Public Sub New()
            spslist = New List(Of Byte())
            ppslist = New List(Of Byte())
        End Sub
        ''' <summary>
        ''' Concatenates all SPS entries and then all PPS entries, so the configuration header is a
        ''' run of start-code-prefixed parameter sets. Example: one 20-byte SPS and one 4-byte PPS,
        ''' each with its 3-byte prefix, give a 30-byte configurationheader.
        ''' </summary>
        Public Sub CreateHeaders()
            CommonShared.CreateShortMediaTypeData(mediatypeheader, SAMPLEVIDEOTYPE.H264, width, height)
            Dim configstream As MemoryStream = New MemoryStream()
            For i As Integer = 0 To spslist.Count - 1
                configstream.Write(spslist(i), 0, spslist(i).Length)
            Next
            For i As Integer = 0 To ppslist.Count - 1
                configstream.Write(ppslist(i), 0, ppslist(i).Length)
            Next
            configurationheader = configstream.ToArray()
            configstream.Close()
        End Sub
        ''' <summary>
        ''' Without at least one SPS and one PPS the header stays unsupported, and parseavc1atom
        ''' then discards it.
        ''' </summary>
        Public Sub Support()
            If spslist.Count = 0 Then Exit Sub
            If ppslist.Count = 0 Then Exit Sub
            supported = True
        End Sub
    End Class
    ''' <summary>
    ''' HEVC parameter data from the hvcC box, sorted by NAL type into VPS, SPS and PPS lists; each
    ''' entry is prefixed with 00 00 01.
    ''' </summary>
    Private Class HEVCHeader
        Public width As Integer
        Public height As Integer
        Public framecount As Integer
        Public nalusize As Integer
        Public vpslist As List(Of Byte())
        Public spslist As List(Of Byte())
        Public ppslist As List(Of Byte())
        Public mediatypeheader As Byte()
        Public configurationheader As Byte()
        Public supported As Boolean
        Public Sub New()
            vpslist = New List(Of Byte())
            spslist = New List(Of Byte())
            ppslist = New List(Of Byte())
        End Sub
        ''' <summary>
        ''' Writes the parameter sets in VPS, SPS, PPS order into the one array used as the
        ''' configuration header.
        ''' </summary>
        Public Sub CreateHeaders()
            CommonShared.CreateShortMediaTypeData(mediatypeheader, SAMPLEVIDEOTYPE.H265, width, height)
            Dim configstream As MemoryStream = New MemoryStream()
            For i As Integer = 0 To vpslist.Count - 1
                configstream.Write(vpslist(i), 0, vpslist(i).Length)
            Next
            For i As Integer = 0 To spslist.Count - 1
                configstream.Write(spslist(i), 0, spslist(i).Length)
            Next
            For i As Integer = 0 To ppslist.Count - 1
                configstream.Write(ppslist(i), 0, ppslist(i).Length)
            Next
            configurationheader = configstream.ToArray()
            configstream.Close()
        End Sub
        ''' <summary>
        ''' Requires at least one VPS and one SPS; an empty PPS list does not block support.
        ''' </summary>
        Public Sub Support()
            If vpslist.Count = 0 Then Exit Sub
            If spslist.Count = 0 Then Exit Sub
            supported = True
        End Sub
    End Class
    ''' <summary>
    ''' Per-sample sizes from stsz; parsestszatom keeps only tables that give an explicit size for
    ''' each sample, so defaultsize is zero whenever the table exists.
    ''' </summary>
    Private Class STSZ
        Public defaultsize As Integer
        Public entrycount As Integer
        Public samplesize As Integer()
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Decoding durations from stts, first as (count, duration) runs and, after Unroll, as one
    ''' duration per sample; totalcount is the sum of the run counts.
    ''' </summary>
    Private Class STTS
        Public entrycount As Integer
        Public sampletime As STTSEntry()
        Public totalcount As Integer
        Public unrolledsampletime As Integer()
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Expands the runs into unrolledsampletime, then replaces sampletime with an empty array.
        ''' Example: runs (3, 1000) and (2, 500) with totalcount 5 give [1000, 1000, 1000, 500,
        ''' 500]. parsetrakatom calls this once per accepted track, and buildsamplelist reads the
        ''' expanded array by sample index.
        ''' </summary>
        Public Sub Unroll()
            Dim ptr As Integer
            ReDim unrolledsampletime(totalcount - 1)
            For i As Integer = 0 To sampletime.Length - 1
                Dim sc As Integer = sampletime(i).samplecount
                Dim sd As Integer = sampletime(i).sampleduration
                For j As Integer = 0 To sc - 1
                    unrolledsampletime(ptr) = sd
                    ptr += 1
                Next
            Next
            ReDim sampletime(-1)
        End Sub
    End Class
    ''' <summary>
    ''' Sample-to-chunk runs from stsc; after Unroll, samplechunkunrolled holds the 1-based chunk
    ''' number of each sample.
    ''' </summary>
    Private Class STSC
        Public entrycount As Integer
        Public samplechunk As STSCEntry()
        Public samplechunkunrolled As Integer()
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Walks chunk numbers upward from 1. Each chunk takes the sample count of the latest run
        ''' starting at or before it, so a count carries over until the next run's firstchunk.
        ''' Example: runs (1, 3) and (3, 2) with count 8 map samples 0-2 to chunk 1, 3-5 to chunk 2
        ''' and 6-7 to chunk 3, stopping once count entries are written.
        ''' </summary>
        Public Sub Unroll(count As Integer)
            Dim ptr, sc As Integer
            Dim map As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
            For i As Integer = 0 To samplechunk.Length - 1
                ' Keyed by first chunk, so when two runs share a firstchunk the later one wins.
                map(samplechunk(i).firstchunk) = samplechunk(i).samplecount
            Next
            ReDim samplechunkunrolled(count - 1)
            Dim firstchunk As Integer = 1
            Dim tmp As Integer
            Do
                ' sc keeps its previous value when no run starts at this chunk; parsestscatom
                ' requires a run at chunk 1, so sc is set on the first pass.
                If map.TryGetValue(firstchunk, tmp) Then sc = tmp
                For j As Integer = 0 To sc - 1
                    samplechunkunrolled(ptr) = firstchunk
                    ptr += 1
                    If ptr = count Then Exit Do
                Next
                firstchunk += 1
            Loop
        End Sub
    End Class
    ''' <summary>
    ''' Chunk start offsets from stco or co64, held as Long so both 32-bit and 64-bit tables fit;
    ''' the index is the chunk number minus 1.
    ''' </summary>
    Private Class STCO
        Public entrycount As Integer
        Public chunkoffset As Long()
        Public Sub New()
        End Sub
    End Class
    ''' <summary>
    ''' Key-frame sample numbers from stss (1-based) and their expansion into one flag per sample.
    ''' </summary>
    Private Class STSS
        Public entrycount As Integer
        Public syncsample As Integer()
        Public unrolledsyncsample As Boolean()
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Marks each listed sample as a sync sample; numbers greater than count are ignored and
        ''' the other entries stay False. Example: syncsample {1, 31} with count 30 sets only index
        ''' 0. parsestssatom has already rejected numbers below 1, so ss - 1 is not negative.
        ''' </summary>
        Public Sub Unroll(count As Integer)
            ReDim unrolledsyncsample(count - 1)
            For i As Integer = 0 To syncsample.Length - 1
                Dim ss As Integer = syncsample(i)
                If ss <= unrolledsyncsample.Length Then
                    unrolledsyncsample(ss - 1) = True
                End If
            Next
        End Sub
    End Class
    ''' <summary>
    ''' Everything parsed for one trak box. mediatype starts as -1 cast to the enum, which matches
    ''' neither VIDEO nor AUDIO, so parsemoovatom ignores a track whose sample entry was not
    ''' accepted.
    ''' </summary>
    Private Class MP4Track
        Public mediatype As SAMPLEMEDIATYPE = CType(-1, SAMPLEMEDIATYPE)
        Public videotype As SAMPLEVIDEOTYPE
        Public audiotype As SAMPLEAUDIOTYPE
        Public trackheader As MP4TrackHeader = New MP4TrackHeader()
        Public mediaheader As MP4MediaHeader = New MP4MediaHeader()
        Public mp4aheader As MP4AHeader
        Public mp4vheader As MP4VHeader
        Public avc1header As AVC1Header
        Public hevcheader As HEVCHeader
        Public stsztable As STSZ
        Public sttstable As STTS
        Public stsctable As STSC
        Public stcotable As STCO
        Public stsstable As STSS
        ''' <summary>
        ''' Start delay from an elst empty edit, in movie timescale units; zero when no such edit
        ''' exists.
        ''' </summary>
        Public mediadelay As Integer
        ''' <summary>
        ''' Number of samples the track exposes: the smaller of the stsz entry count and the stts
        ''' total, so both per-sample arrays can be indexed up to samplecount - 1.
        ''' </summary>
        Public samplecount As Integer
        Public Sub New()
        End Sub
        ''' <summary>
        ''' True once any sample entry header is attached; parsestsdatom uses it to reject a second
        ''' known sample entry, and parsetrakatom uses it to drop tracks without one.
        ''' </summary>
        Public Function HasMedia() As Boolean
            If mp4aheader IsNot Nothing Then Return True
            If mp4vheader IsNot Nothing Then Return True
            If avc1header IsNot Nothing Then Return True
            If hevcheader IsNot Nothing Then Return True
            Return False
        End Function
    End Class
    ''' <summary>
    ''' One entry in the flattened playback list, pointing at the sample bytes in the file.
    ''' </summary>
    Private Class MP4Sample
        Implements IComparable(Of MP4Sample)
        Public mediatype As SAMPLEMEDIATYPE
        Public mediasubtype As Short
        Public timestamp As Long
        Public dataoffset As Long
        Public datasize As Integer
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Orders by timestamp so samplelist.Sort interleaves video and audio; List.Sort is not
        ''' stable, so samples with equal timestamps may change their relative order.
        ''' </summary>
        Public Function CompareTo(other As MP4Sample) As Integer Implements IComparable(Of MP4Sample).CompareTo
            Return timestamp.CompareTo(other.timestamp)
        End Function
        ''' <summary>
        ''' internalgetnextsample passes the end offset of the mdat payload as length, so this tests
        ''' that the whole sample lies between the mdat start and end. Example: for a payload
        ''' spanning 1000..9000, a sample at 8990 of size 20 fails because 9010 &gt; 9000.
        ''' </summary>
        Public Function DataInRange(start As Long, length As Long) As Boolean
            If dataoffset < start Then Return False
            If dataoffset + datasize > length Then Return False
            Return True
        End Function
    End Class
    ''' <summary>
    ''' Location of one NAL unit payload inside the file, without its length prefix.
    ''' </summary>
    Private Structure DataChunk
        Public dataoffset As Long
        Public datasize As Integer
    End Structure
    Private Structure STSCEntry
        Public firstchunk As Integer
        Public samplecount As Integer
        Public description As Integer
    End Structure
    Private Structure STTSEntry
        Public samplecount As Integer
        Public sampleduration As Integer
    End Structure
    ''' <summary>
    ''' Upper bound on any non-mdat top-level atom, because such atoms are read whole into
    ''' parserbuffer; a larger size makes adddatacore return -1.
    ''' </summary>
    Private Const MAXATOMSIZE As Integer = 52428800
    'Parser buffer state
    Private parserdeviceid As Short
    Private parserbasetimestamp As Long
    Private parserallowaudio As Boolean
    ''' <summary>
    ''' Drives adddatacore: state 0 reads a 4-byte atom size, 1 the 4-byte type, 2 the atom body,
    ''' and 3 the 8-byte extended size of an mdat. parserbuffer fills until parseroffset reaches
    ''' parsercount, and only then is the state handled.
    ''' </summary>
    Private parserstate As Integer
    Private parserbuffer As Byte()
    Private parseroffset As Integer
    Private parsercount As Integer
    'Atom signatures
    Private ftypsign As UInteger = convertuint("ftyp")
    ''' <summary>
    ''' Four-character box types packed big-endian by convertuint, the same way readuint packs type
    ''' fields read from the file, so they compare directly; "moov", for example, becomes
    ''' &amp;H6D6F6F76.
    ''' </summary>
    Private moovsign As UInteger = convertuint("moov")
    Private traksign As UInteger = convertuint("trak")
    Private tkhdsign As UInteger = convertuint("tkhd")
    Private mdiasign As UInteger = convertuint("mdia")
    Private mdhdsign As UInteger = convertuint("mdhd")
    Private minfsign As UInteger = convertuint("minf")
    Private stblsign As UInteger = convertuint("stbl")
    Private stsdsign As UInteger = convertuint("stsd")
    Private stszsign As UInteger = convertuint("stsz")
    Private sttssign As UInteger = convertuint("stts")
    Private stscsign As UInteger = convertuint("stsc")
    Private stcosign As UInteger = convertuint("stco")
    Private stsssign As UInteger = convertuint("stss")
    Private co64sign As UInteger = convertuint("co64")
    Private cttssign As UInteger = convertuint("ctts")
    Private edtssign As UInteger = convertuint("edts")
    Private elstsign As UInteger = convertuint("elst")
    Private mp4asign As UInteger = convertuint("mp4a")
    Private mp4vsign As UInteger = convertuint("mp4v")
    Private esdssign As UInteger = convertuint("esds")
    Private avc1sign As UInteger = convertuint("avc1")
    Private avccsign As UInteger = convertuint("avcC")
    Private hvc1sign As UInteger = convertuint("hvc1")
    Private hev1sign As UInteger = convertuint("hev1")
    Private hvccsign As UInteger = convertuint("hvcC")
    Private mdatsign As UInteger = convertuint("mdat")
    Private mvhdsign As UInteger = convertuint("mvhd")
    'File parser state
    Private mdatoffset As Long
    ''' <summary>
    ''' With mdatoffset, the first mdat payload measured after its 8- or 16-byte header;
    ''' internalgetnextsample checks every sample against this range.
    ''' </summary>
    Private mdatsize As Long
    ''' <summary>
    ''' Timescale from mvhd; zero when moov has no mvhd, and then edit-list delays fall back to the
    ''' track's media timescale.
    ''' </summary>
    Private movietimescale As UInteger
    Private ftypflag As Boolean
    Private moovflag As Boolean
    Private mdatflag As Boolean
    ''' <summary>
    ''' These two flags span all tracks: once a table of one kind is parsed in any track, a table of
    ''' the other kind fails parsestblatom.
    ''' </summary>
    Private stcoflag As Boolean
    Private co64flag As Boolean
    Private videotrack As MP4Track
    Private audiotrack As MP4Track
    'Atom parser state
    Private currentatomsize As Long
    Private currentatomsign As UInteger
    'Internal state vars
    Private internalstream As FileStream
    Private internallength As Long
    Private internalparselist As List(Of MP4Sample)
    ''' <summary>
    ''' Index into internalparselist of the next sample to produce; incremented only after a
    ''' non-Nothing result.
    ''' </summary>
    Private internalindex As Integer
    ''' <summary>
    ''' Becomes True at the first video key frame; until then internalgetnextsample returns
    ''' MediaSample.Zero() for every sample, audio included.
    ''' </summary>
    Private internalsyncstart As Boolean
    ''' <summary>
    ''' Stays True until the first real sample is returned, so only that sample gets
    ''' recordreconnectfirst.
    ''' </summary>
    Private internalsetstart As Boolean = True
    ''' <summary>
    ''' True only for ParseFileSync; the reconnect flags are set only in that mode.
    ''' </summary>
    Private syncmode As Boolean
    ''' <summary>
    ''' Absolute file position just past the bytes the state machine has consumed; it jumps forward
    ''' when an mdat is skipped.
    ''' </summary>
    Private fileoffset As Long
    Public Sub New(deviceid As Short, basetimestamp As Long, allowaudio As Boolean)
        parserdeviceid = deviceid
        parserbasetimestamp = basetimestamp
        parserallowaudio = allowaudio
        ' Primes the state machine to read the first top-level atom size.
        resetreadtonextstate(0, 4)
    End Sub
    ''' <summary>
    ''' Opens the file and feeds it in 20480-byte blocks to adddatacore until both moov and mdat are
    ''' found. It then builds the sample list with trim, publishes every sample through ParsedSample
    ''' and closes the file. On an open, read or parse failure, including end of file before both
    ''' boxes are found, it closes the stream and returns False.
    ''' </summary>
    Public Function ParseFileSync(path As String, Optional trim As Integer = 0) As Boolean Implements IFileParser.ParseFileSync
        Dim read As Integer
        Dim result As Integer
        Try
            internalstream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Return False
        End Try
        Try
            internallength = internalstream.Length
        Catch ex As Exception
            safefileclose(internalstream)
            Return False
        End Try
        Dim data(20479) As Byte
Process:
        Try
            read = internalstream.Read(data, 0, data.Length)
        Catch ex As Exception
            read = 0
        End Try
        ' A zero-byte read means end of file, or a caught read error, before adddatacore reported
        ' success.
        If read = 0 Then
            safefileclose(internalstream)
            Return False
        End If
        ' Result 0 asks for more data. After an mdat skip the stream has been repositioned, so the
        ' next Read continues from the new position and adddatacore has ignored the rest of this
        ' block.
        result = adddatacore(data, 0, read)
        Select Case result
            Case -1
                safefileclose(internalstream)
                Return False
            Case 0
                GoTo Process
            Case 1
        End Select
        ' trim is in milliseconds and removes samples from the end; Nothing means the tables were
        ' inconsistent or fewer than two samples remained.
        internalparselist = buildsamplelist(parserbasetimestamp, trim)
        If internalparselist Is Nothing Then
            safefileclose(internalstream)
            Return False
        End If
        ' Set before publishing because internalgetnextsample reads it to decide whether to set
        ' the reconnect flags.
        syncmode = True
        publishsamples()
        safefileclose(internalstream)
        Return True
    End Function
    ''' <summary>
    ''' Produces samples in list order and stops at the first Nothing, which comes from a read error
    ''' or a failed NAL scan; samples flagged specialcontrol are not raised.
    ''' </summary>
    Private Sub publishsamples()
        For i As Integer = 0 To internalparselist.Count - 1
            Dim sampleout As MediaSample
            sampleout = internalgetnextsample()
            If sampleout Is Nothing Then
                Exit For
            End If
            internalindex += 1
            If sampleout.specialcontrol = False Then
                RaiseEvent ParsedSample(sampleout)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Finds the boxes the same way as ParseFileSync but applies no trim and leaves the stream
    ''' open. The caller then pulls samples with GetNextSample, which closes the stream at the end
    ''' of the list, on cancel or on error.
    ''' </summary>
    Public Function ParseFileAsync(path As String) As Boolean Implements IFileParser.ParseFileAsync
        Dim read As Integer
        Dim result As Integer
        Try
            internalstream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Return False
        End Try
        Try
            internallength = internalstream.Length
        Catch ex As Exception
            safefileclose(internalstream)
            Return False
        End Try
        Dim data(20479) As Byte
Process:
        Try
            read = internalstream.Read(data, 0, data.Length)
        Catch ex As Exception
            read = 0
        End Try
        If read = 0 Then
            safefileclose(internalstream)
            Return False
        End If
        result = adddatacore(data, 0, read)
        Select Case result
            Case -1
                safefileclose(internalstream)
                Return False
            Case 0
                GoTo Process
            Case 1
        End Select
        internalparselist = buildsamplelist(parserbasetimestamp, 0)
        If internalparselist Is Nothing Then
            safefileclose(internalstream)
            Return False
        End If
        syncmode = False
        Return True
    End Function
    Public Function GetNextSample(cancel As Boolean) As MediaSample Implements IFileParser.GetNextSample
        Dim sampleout As MediaSample = Nothing
        ' On cancel or an exhausted list, nothing is read: the stream is closed and Nothing is
        ' returned, so the caller should stop after a Nothing result.
        If internalindex < internalparselist.Count AndAlso cancel = False Then sampleout = internalgetnextsample()
        If sampleout Is Nothing Then
            safefileclose(internalstream)
            Return Nothing
        End If
        ' A MediaSample.Zero() result also advances the index, so skipped entries are consumed.
        internalindex += 1
        Return sampleout
    End Function
    ''' <summary>
    ''' Relies on parsemoovatom having set videotrack and on parsetrakatom having required the stsz,
    ''' stts, stsc and stco tables. Each track's timestamps start at basetimestamp plus the
    ''' edit-list delay and advance by the stts durations. File offsets come from chunk starts plus
    ''' the sizes of earlier samples in the same chunk. The tracks are merged by timestamp and
    ''' trimmed. Nothing signals a chunk number beyond the chunk offset table or fewer than two
    ''' remaining samples.
    ''' </summary>
    Private Function buildsamplelist(basetimestamp As Long, trim As Integer) As List(Of MP4Sample)
        Dim samplelist As List(Of MP4Sample) = New List(Of MP4Sample)()
        Dim lastchunk, chunkmin As Integer
        Dim dataoffset, timestamp As Long
        'Unroll SSS table (video only)
        If videotrack.stsstable IsNot Nothing Then videotrack.stsstable.Unroll(videotrack.samplecount)
        'Unroll STS table
        videotrack.stsctable.Unroll(videotrack.samplecount)
        ' stsc and stss unroll to exactly samplecount entries, matching the loops below; when stss
        ' is absent, sync stays True and every video sample counts as a key frame.
        If audiotrack IsNot Nothing Then audiotrack.stsctable.Unroll(audiotrack.samplecount)
        Dim sample As MP4Sample
        Dim sync As Boolean = True
        Dim duration As Integer
        ' Delay example: an empty edit of 1000 with movie timescale 1000 is 1 second, so
        ' 10,000,000 ticks are added to every video timestamp.
        Dim offset As Long = convertscale(videotrack.mediadelay, If(movietimescale <> 0UI, movietimescale, videotrack.mediaheader.timescale))
        timestamp = basetimestamp + offset
        'Populate sample list
        For i As Integer = 0 To videotrack.samplecount - 1
            sample = New MP4Sample()
            sample.mediatype = SAMPLEMEDIATYPE.VIDEO
            'Set key frame marker
            If videotrack.stsstable IsNot Nothing Then sync = videotrack.stsstable.unrolledsyncsample(i)
            'Set media subtype
            Select Case videotrack.videotype
                Case SAMPLEVIDEOTYPE.MPEG
                    ' Key and non-key samples get different subtype codes per codec;
                    ' internalgetnextsample tests these same codes to decide where to insert
                    ' parameter headers.
                    If sync Then sample.mediasubtype = 11 Else sample.mediasubtype = 12
                Case SAMPLEVIDEOTYPE.H264
                    If sync Then sample.mediasubtype = 21 Else sample.mediasubtype = 23
                Case SAMPLEVIDEOTYPE.H265
                    If sync Then sample.mediasubtype = 30 Else sample.mediasubtype = 31
            End Select
            'Set timestamp
            sample.timestamp = timestamp
            ' Each duration is converted to ticks on its own, so timestamps are sums of rounded
            ' values. Example: 512 at timescale 12800 adds 400,000 ticks.
            duration = videotrack.sttstable.unrolledsampletime(i)
            timestamp += convertscale(duration, videotrack.mediaheader.timescale)
            'Set data position and size
            lastchunk = videotrack.stsctable.samplechunkunrolled(i)
            ' chunkmin holds the previous sample's chunk, 0 before the first sample, so the first
            ' sample always loads an offset. On a new chunk the offset restarts at the chunk
            ' start; within a chunk it advances by sample sizes. Example: chunk offsets [1000,
            ' 5000], with samples of 100 and 200 bytes in chunk 1 and 300 in chunk 2, give offsets
            ' 1000, 1100 and 5000.
            If lastchunk <> chunkmin Then
                chunkmin = lastchunk
                ' A chunk number above the stco entry count would index past chunkoffset, so the
                ' whole list is abandoned.
                If chunkmin > videotrack.stcotable.entrycount Then Return Nothing
                dataoffset = videotrack.stcotable.chunkoffset(chunkmin - 1)
            End If
            sample.dataoffset = dataoffset
            sample.datasize = videotrack.stsztable.samplesize(i)
            dataoffset += sample.datasize
            'Add sample to list
            samplelist.Add(sample)
        Next
        If audiotrack IsNot Nothing Then
            offset = convertscale(audiotrack.mediadelay, If(movietimescale <> 0UI, movietimescale, audiotrack.mediaheader.timescale))
            timestamp = basetimestamp + offset
            ' Reset so the first audio sample loads its own chunk offset instead of continuing
            ' from the last video chunk.
            chunkmin = 0
            'Populate sample list
            For i As Integer = 0 To audiotrack.samplecount - 1
                sample = New MP4Sample()
                sample.mediatype = SAMPLEMEDIATYPE.AUDIO
                'Set media subtype
                Select Case audiotrack.audiotype
                    Case SAMPLEAUDIOTYPE.AAC
                        ' MP4AHeader.Support limits AAC tracks to 44100 and 48000 Hz, so one of
                        ' these cases applies.
                        Select Case audiotrack.mp4aheader.samplerate
                            Case 44100
                                sample.mediasubtype = 37
                            Case 48000
                                sample.mediasubtype = 38
                        End Select
                End Select
                'Set timestamp
                sample.timestamp = timestamp
                duration = audiotrack.sttstable.unrolledsampletime(i)
                timestamp += convertscale(duration, audiotrack.mediaheader.timescale)
                'Set data position and size
                lastchunk = audiotrack.stsctable.samplechunkunrolled(i)
                If lastchunk <> chunkmin Then
                    chunkmin = lastchunk
                    If chunkmin > audiotrack.stcotable.entrycount Then Return Nothing
                    dataoffset = audiotrack.stcotable.chunkoffset(chunkmin - 1)
                End If
                sample.dataoffset = dataoffset
                sample.datasize = audiotrack.stsztable.samplesize(i)
                dataoffset += sample.datasize
                'Add sample to list
                samplelist.Add(sample)
            Next
        End If
        ' Merges both tracks into one timeline ordered by timestamp.
        samplelist.Sort()
        'Trim samples from end of list
        If trim > 0 Then
            ' Converts trim from milliseconds to ticks. Counting back from the last sample, every
            ' sample less than triminterval before the last timestamp is removed. Example: trim
            ' 500 gives 5,000,000 ticks; with a last timestamp of 100,000,000, samples above
            ' 95,000,000 go, and the scan stops at the first one at or below it.
            Dim triminterval As Long = CLng(trim) * TimeSpan.TicksPerMillisecond
            Dim trimstamp As Long
            Dim trimcount As Integer
            For i As Integer = samplelist.Count - 1 To 0 Step -1
                If trimstamp = 0 Then trimstamp = samplelist(i).timestamp
                If trimstamp - samplelist(i).timestamp >= triminterval Then Exit For
                trimcount += 1
            Next
            If trimcount > 0 Then
                samplelist.RemoveRange(samplelist.Count - trimcount, trimcount)
            End If
        End If
        'Trim audio from end of list
        Dim audiocount As Integer
        ' Drops trailing audio so the list ends on a video sample, which is the one flagged
        ' recordreconnectlast in sync mode.
        For i As Integer = samplelist.Count - 1 To 0 Step -1
            If samplelist(i).mediatype <> SAMPLEMEDIATYPE.AUDIO Then Exit For
            audiocount += 1
        Next
        If audiocount > 0 Then
            samplelist.RemoveRange(samplelist.Count - audiocount, audiocount)
        End If
        ' ParseFileSync and ParseFileAsync both treat a list of fewer than two samples as failure.
        If samplelist.Count < 2 Then Return Nothing
        Return samplelist
    End Function
    ''' <summary>
    ''' Turns the list entry at internalindex into a MediaSample. It sizes the buffer, writes any
    ''' prefix (video parameter headers before key frames, or a 3-byte AAC prefix), then reads the
    ''' sample bytes from the file. For H.264 and H.265, each length-prefixed NAL unit is rewritten
    ''' with a 3-byte start code. It returns MediaSample.Zero() for samples to skip and Nothing on a
    ''' read failure, which ends iteration in both callers.
    ''' </summary>
    Private Function internalgetnextsample() As MediaSample
        Dim mpsample As MP4Sample = internalparselist(internalindex)
        ' A sample outside the first mdat payload is skipped instead of failing the parse.
        If mpsample.DataInRange(mdatoffset, mdatoffset + mdatsize) = False Then
            Return MediaSample.Zero()
        End If
        Dim headeroff As Integer
        Dim datasize As Integer = mpsample.datasize
        Dim videosync As Boolean
        Dim videoavc1 As Boolean
        Dim videohevc As Boolean
        Dim audioaac As Boolean
        Dim nalulist As List(Of DataChunk) = Nothing
        'Add extra space required for parameter type header
        Select Case mpsample.mediatype
            Case SAMPLEMEDIATYPE.VIDEO
                Select Case videotrack.videotype
                    Case SAMPLEVIDEOTYPE.MPEG
                        If mpsample.mediasubtype = 11 Then
                            internalsyncstart = True
                            videosync = True
                            ' Space for the MPEG key-frame prefix: 4 bytes, the media type header,
                            ' 2 bytes and the configuration header, all ahead of the sample data.
                            datasize += (4 + videotrack.mp4vheader.mediatypeheader.Length + 2 + videotrack.mp4vheader.configurationheader.Length)
                        End If
                    Case SAMPLEVIDEOTYPE.H264
                        Dim nalusize As Integer = videotrack.avc1header.nalusize
                        nalulist = getnalulist(mpsample, nalusize)
                        If nalulist Is Nothing Then Return Nothing
                        If nalulist.Count = 0 Then Return MediaSample.Zero()
                        ' Each NAL length prefix of nalusize bytes is replaced by a 3-byte start
                        ' code. Example: a 1000-byte sample with two NAL units and 4-byte prefixes
                        ' becomes 1000 - 8 + 6 = 998 bytes, before any key-frame header.
                        Dim sizeremove As Integer = nalulist.Count * nalusize
                        Dim sizestartcode As Integer = nalulist.Count * 3
                        datasize -= sizeremove
                        datasize += sizestartcode
                        If mpsample.mediasubtype = 21 Then
                            internalsyncstart = True
                            videoavc1 = True
                            datasize += (4 + videotrack.avc1header.mediatypeheader.Length + 2 + videotrack.avc1header.configurationheader.Length)
                        End If
                    Case SAMPLEVIDEOTYPE.H265
                        Dim nalusize As Integer = videotrack.hevcheader.nalusize
                        nalulist = getnalulist(mpsample, nalusize)
                        ' Nothing means the NAL scan hit a read error; an empty list means no
                        ' well-formed NAL unit was found, so the sample is skipped.
                        If nalulist Is Nothing Then Return Nothing
                        If nalulist.Count = 0 Then Return MediaSample.Zero()
                        Dim sizeremove As Integer = nalulist.Count * nalusize
                        Dim sizestartcode As Integer = nalulist.Count * 3
                        datasize -= sizeremove
                        datasize += sizestartcode
                        If mpsample.mediasubtype = 30 Then
                            internalsyncstart = True
                            videohevc = True
                            datasize += (4 + videotrack.hevcheader.mediatypeheader.Length + 2 + videotrack.hevcheader.configurationheader.Length)
                        End If
                End Select
            Case SAMPLEMEDIATYPE.AUDIO
                Select Case mpsample.mediasubtype
                    ' The range covers both AAC subtypes set in buildsamplelist; 3 bytes are
                    ' reserved for the prefix written below.
                    Case 20 To 38
                        audioaac = True
                        datasize += 3
                End Select
        End Select
        ' The one timestamp fills both time parameters; a ctts table makes parsestblatom fail, so
        ' no composition offset exists to apply.
        Dim sample As MediaSample = MediaSample.FromParams(mpsample.mediatype, mpsample.mediasubtype, parserdeviceid, datasize, mpsample.timestamp, mpsample.timestamp)
        'Add space for parameter type header
        headeroff = MediaSample.HEADERSIZE
        ' Sample data starts after the MediaSample's own header area, and any prefix is written
        ' first at that position.
        If videosync = True Then
            sample.InsertSyncHeader(headeroff, videotrack.mp4vheader.mediatypeheader, videotrack.mp4vheader.configurationheader)
        ElseIf videoavc1 Then
            sample.InsertSyncHeader(headeroff, videotrack.avc1header.mediatypeheader, videotrack.avc1header.configurationheader)
        ElseIf videohevc Then
            sample.InsertSyncHeader(headeroff, videotrack.hevcheader.mediatypeheader, videotrack.hevcheader.configurationheader)
        ElseIf audioaac Then
            ' AAC prefix: a byte of 2 followed by the two decoder configuration bytes from esds,
            ' then the raw frame.
            sample.samplebuffer(headeroff) = 2
            sample.samplebuffer(headeroff + 1) = audiotrack.mp4aheader.decinfo(0)
            sample.samplebuffer(headeroff + 2) = audiotrack.mp4aheader.decinfo(1)
            headeroff += 3
        End If
        'Add data
        Select Case mpsample.mediatype
            Case SAMPLEMEDIATYPE.VIDEO
                Select Case videotrack.videotype
                    Case SAMPLEVIDEOTYPE.MPEG
                        Try
                            internalstream.Position = mpsample.dataoffset
                            internalstream.Read(sample.samplebuffer, headeroff, mpsample.datasize)
                        Catch ex As Exception
                            Return Nothing
                        End Try
                    Case SAMPLEVIDEOTYPE.H264, SAMPLEVIDEOTYPE.H265
                        For i As Integer = 0 To nalulist.Count - 1
                            ' Only the third prefix byte is written here. The NAL payload is then
                            ' read from its own file offset, which skips the length prefix stored
                            ' in the file.
                            sample.samplebuffer(headeroff + 2) = 1
                            headeroff += 3
                            Try
                                internalstream.Position = nalulist(i).dataoffset
                                internalstream.Read(sample.samplebuffer, headeroff, nalulist(i).datasize)
                            Catch ex As Exception
                                Return Nothing
                            End Try
                            headeroff += nalulist(i).datasize
                        Next
                End Select
            Case SAMPLEMEDIATYPE.AUDIO
                Try
                    internalstream.Position = mpsample.dataoffset
                    internalstream.Read(sample.samplebuffer, headeroff, mpsample.datasize)
                Catch ex As Exception
                    Return Nothing
                End Try
        End Select
        'Only send audio after first video key frame written
        If internalsyncstart = False Then Return MediaSample.Zero()
        ' internalindex still points at the current entry because callers increment it only after
        ' this returns, so the comparison below detects the last list entry.
        If syncmode Then
            If internalsetstart Then
                sample.recordreconnectfirst = True
            End If
            If internalindex = internalparselist.Count - 1 Then
                sample.recordreconnectlast = True
            End If
        End If
        ' Cleared only after a real sample, so Zero results before the first key frame do not use
        ' up the first-sample flag.
        internalsetstart = False
        Return sample
    End Function
    ''' <summary>
    ''' Consumes count bytes of data, filling parserbuffer up to parsercount and handling each
    ''' completed field or body by parserstate. Returns 1 once moov is parsed and an mdat located,
    ''' -1 on any structural error, and 0 when more input is needed. It also returns 0 right after
    ''' seeking past an mdat; the rest of data is then ignored because it no longer follows the
    ''' stream position.
    ''' </summary>
    Private Function adddatacore(data As Byte(), offset As Integer, count As Integer) As Integer
        Dim low, high, read As Integer
        Dim ptr As Integer = offset
Process:
        ' Copies as much as fits in both the current field and the remaining input; a field split
        ' across two blocks is completed on the next call.
        low = parsercount - parseroffset
        high = count - ptr
        read = Math.Min(low, high)
        Buffer.BlockCopy(data, ptr, parserbuffer, parseroffset, read)
        parseroffset += read
        ptr += read
        If parseroffset <> parsercount Then Return 0
        ' fileoffset now points just past the field or body that was completed.
        fileoffset += CLng(parsercount)
        Select Case parserstate
            Case 0
                Dim size As UInteger = readuint(parserbuffer, 0)
                If checkatomsize(size, True) = False Then Return -1
                currentatomsize = size
                ' Size 0 means the atom runs to end of file; the size field was just read, so the
                ' atom began at fileoffset - 4. Example: a size field at 1000 in a 5000-byte file
                ' gives fileoffset 1004 and a size of 4000.
                If currentatomsize = 0 Then currentatomsize = internallength - fileoffset + 4
                resetreadtonextstate(1, 4)
            Case 1
                currentatomsign = readuint(parserbuffer, 0)
                ' mdat is never buffered: its payload position is recorded and, while moov is
                ' still missing, the stream seeks past it.
                If currentatomsign = mdatsign Then
                    If currentatomsize = 1 Then
                        resetreadtonextstate(3, 8)
                    Else
                        ' fileoffset sits after the 8-byte header here, so datapos is the payload
                        ' start and the payload is size - 8 bytes; only the first mdat is
                        ' recorded.
                        Dim datapos As Long = fileoffset
                        Dim datalen As Long = currentatomsize - 8
                        If mdatflag = False Then
                            mdatoffset = datapos
                            mdatsize = datalen
                            mdatflag = True
                        End If
                        ' moov is already parsed, so nothing more is needed from the file.
                        If moovflag Then Return 1
                        Dim nextpos As Long = datapos + datalen
                        ' An mdat reaching end of file before any moov leaves no room for moov, so
                        ' the parse fails.
                        If nextpos >= internallength Then Return -1
                        Try
                            internalstream.Position = nextpos
                        Catch ex As Exception
                            Return -1
                        End Try
                        fileoffset = nextpos
                        resetreadtonextstate(0, 4)
                        Return 0
                    End If
                    Exit Select
                End If
                ' Extended 64-bit sizes are accepted only for mdat; every other atom must stay
                ' within MAXATOMSIZE because its body is buffered whole.
                If currentatomsize = 1 OrElse currentatomsize > MAXATOMSIZE Then Return -1
                ' The body length excludes the 8 header bytes already consumed; an 8-byte atom
                ' yields an empty buffer that completes on the next pass through the loop.
                resetreadtonextstate(2, CInt(currentatomsize) - 8)
            Case 2
                ' The first top-level atom must be ftyp or the parse fails; atoms other than ftyp
                ' and moov are read and discarded.
                If ftypflag = False Then
                    If currentatomsign <> ftypsign Then Return -1
                End If
                Select Case currentatomsign
                    Case ftypsign
                        ftypflag = True
                    Case moovsign
                        ' moov is parsed from its buffered body, whose first child starts at index
                        ' 0.
                        If parsemoovatom(parserbuffer, 0, parserbuffer.Length) = False Then Return -1
                        moovflag = True
                        If mdatflag Then Return 1
                End Select
                resetreadtonextstate(0, 4)
            Case 3
                ' The extended size includes the 16-byte header (size, type and 64-bit size), so
                ' the payload starts at the current fileoffset and spans size - 16 bytes; the rest
                ' mirrors the 32-bit mdat case.
                Dim size As Long = readlong(parserbuffer, 0)
                If checkatomsize(size, False) = False Then Return -1
                currentatomsize = size
                Dim datapos As Long = fileoffset
                Dim datalen As Long = currentatomsize - 16
                If mdatflag = False Then
                    mdatoffset = datapos
                    mdatsize = datalen
                    mdatflag = True
                End If
                If moovflag Then Return 1
                Dim nextpos As Long = datapos + datalen
                If nextpos >= internallength Then Return -1
                Try
                    internalstream.Position = nextpos
                Catch ex As Exception
                    Return -1
                End Try
                fileoffset = nextpos
                resetreadtonextstate(0, 4)
                Return 0
        End Select
        If ptr <> offset + count Then GoTo Process
        Return 0
    End Function
    ''' <summary>
    ''' Big-endian 32-bit unsigned read; ISO base media file format fields are big-endian.
    ''' </summary>
    Private Function readuint(buffer As Byte(), offset As Integer) As UInteger
        Return (CUInt(buffer(offset)) << 24) Or (CUInt(buffer(offset + 1)) << 16) Or (CUInt(buffer(offset + 2)) << 8) Or CUInt(buffer(offset + 3))
    End Function
    ''' <summary>
    ''' Signed variant: a value with the top bit set comes out negative, so the count checks in the
    ''' table parsers reject it with a single &lt; 1 test.
    ''' </summary>
    Private Function readint(buffer As Byte(), offset As Integer) As Integer
        Return (CInt(buffer(offset)) << 24) Or (CInt(buffer(offset + 1)) << 16) Or (CInt(buffer(offset + 2)) << 8) Or CInt(buffer(offset + 3))
    End Function
    ''' <summary>
    ''' Unsigned big-endian 16-bit read; results range from 0 to 65535.
    ''' </summary>
    Private Function readint16(buffer As Byte(), offset As Integer) As Integer
        Return (CInt(buffer(offset)) << 8) Or CInt(buffer(offset + 1))
    End Function
    ''' <summary>
    ''' Signed 16-bit read; the high byte carries the sign.
    ''' </summary>
    Private Function readint16s(buffer As Byte(), offset As Integer) As Short
        Return (CShort(buffer(offset)) << 8) Or CShort(buffer(offset + 1))
    End Function
    ''' <summary>
    ''' Big-endian 64-bit read; a set top bit gives a negative Long, which parsestcoatom rejects for
    ''' co64 offsets.
    ''' </summary>
    Private Function readlong(buffer As Byte(), offset As Integer) As Long
        Return (CLng(buffer(offset)) << 56) Or _
               (CLng(buffer(offset + 1)) << 48) Or _
               (CLng(buffer(offset + 2)) << 40) Or _
               (CLng(buffer(offset + 3)) << 32) Or _
               (CLng(buffer(offset + 4)) << 24) Or _
               (CLng(buffer(offset + 5)) << 16) Or _
               (CLng(buffer(offset + 6)) << 8) Or CLng(buffer(offset + 7))
    End Function
    ''' <summary>
    ''' Packs the first four characters of atom into a big-endian UInteger; atom needs at least four
    ''' characters, each with a code below 256.
    ''' </summary>
    Private Function convertuint(atom As String) As UInteger
        Dim temp(3) As Byte
        For i As Integer = 0 To 3
            temp(i) = CByte(Asc(atom(i)))
        Next
        Return (CUInt(temp(0)) << 24) Or (CUInt(temp(1)) << 16) Or (CUInt(temp(2)) << 8) Or CUInt(temp(3))
    End Function
    ''' <summary>
    ''' Inverse of convertuint: unpacks a packed type back into four characters.
    ''' </summary>
    Private Function convertstr(atom As UInteger) As String
        Dim temp(3) As Byte
        temp(0) = CByte(atom >> 24)
        temp(1) = CByte((atom >> 16) And &HFFUI)
        temp(2) = CByte((atom >> 8) And &HFFUI)
        temp(3) = CByte(atom And &HFFUI)
        Dim s As String = ""
        For i As Integer = 0 To 3
            s += Chr(temp(i))
        Next
        Return s
    End Function
    ''' <summary>
    ''' Top-level atoms may carry size 0 (to end of file) or 1 (a 64-bit size follows). Nested atoms
    ''' must be at least 8 bytes, so loops that advance by size always make progress.
    ''' </summary>
    Private Function checkatomsize(size As Long, Optional toplevel As Boolean = False) As Boolean
        If toplevel AndAlso (size = 0 OrElse size = 1) Then Return True
        Return (size >= 8)
    End Function
    ''' <summary>
    ''' Switches state and allocates a fresh buffer of exactly count bytes, discarding the previous
    ''' field.
    ''' </summary>
    Private Sub resetreadtonextstate(state As Integer, count As Integer)
        parserstate = state
        parseroffset = 0
        parsercount = count
        ReDim parserbuffer(parsercount - 1)
    End Sub
    ''' <summary>
    ''' Walks the children of the moov body between startpos and endpos. Each child's size must be
    ''' at least 8 and fit in the remaining range, and the children must end exactly at endpos or
    ''' moov fails. trak children become the video or audio track, and mvhd supplies the movie
    ''' timescale; a moov without an accepted video track fails.
    ''' </summary>
    Private Function parsemoovatom(buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        Dim l As UInteger
        p = startpos
Process:
        If endpos - p < 4 Then Return False
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return False
        If p + l > endpos Then Return False
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = traksign Then
            ' Passes the offset of the trak type field; each child parser skips it with its own
            ' startpos + 4.
            Dim mptrack As MP4Track = parsetrakatom(buffer, p + 4, p + CInt(l))
            If mptrack IsNot Nothing Then
                Select Case mptrack.mediatype
                    Case SAMPLEMEDIATYPE.VIDEO
                        videotrack = mptrack
                    Case SAMPLEMEDIATYPE.AUDIO
                        ' A later accepted track of the same kind replaces an earlier one. Audio
                        ' is kept only when the constructor allowed it, and a trak returning
                        ' Nothing is ignored instead of failing moov.
                        If parserallowaudio Then audiotrack = mptrack
                End Select
            End If
        ElseIf a = mvhdsign AndAlso l >= 12 Then
            ' The version byte follows size and type; version 1 uses 64-bit creation and
            ' modification times, which moves the timescale from offset 20 to 28.
            Dim tsoff As Integer = If(buffer(p + 8) = 1, 28, 20)
            If l >= tsoff + 4 Then movietimescale = readuint(buffer, p + tsoff)
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        If videotrack Is Nothing Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Walks the trak children (tkhd, mdia, edts), then sets the track kind from whichever sample
    ''' entry header was accepted. Returns Nothing on a malformed child, an unsupported tkhd, no
    ''' sample entry, or a missing stsz, stts, stsc or stco table. samplecount and the stts
    ''' expansion are settled here so buildsamplelist can index by sample.
    ''' </summary>
    Private Function parsetrakatom(buffer As Byte(), startpos As Integer, endpos As Integer) As MP4Track
        Dim track As MP4Track = New MP4Track()
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
Process:
        If endpos - p < 4 Then Return Nothing
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return Nothing
        If p + l > endpos Then Return Nothing
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = tkhdsign Then
            track.trackheader = parsetkhdatom(buffer, p + 4, p + CInt(l))
            If track.trackheader Is Nothing Then Return Nothing
        ElseIf a = mdiasign Then
            If parsemdiaatom(track, buffer, p + 4, p + CInt(l)) = False Then Return Nothing
        ElseIf a = edtssign Then
            If parseedtsatom(track, buffer, p + 4, p + CInt(l)) = False Then Return Nothing
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        If track.mediaheader Is Nothing Then Return Nothing
        If track.HasMedia() = False Then Return Nothing
        ' parsestsdatom allows one known sample entry per track, so at most one of these blocks
        ' applies; an mp4a entry that is not supported leaves mediatype at -1.
        If track.mp4aheader IsNot Nothing AndAlso track.mp4aheader.supported Then
            track.mediatype = SAMPLEMEDIATYPE.AUDIO
            track.audiotype = SAMPLEAUDIOTYPE.AAC
        End If
        If track.mp4vheader IsNot Nothing AndAlso track.mp4vheader.supported Then
            track.mediatype = SAMPLEMEDIATYPE.VIDEO
            track.videotype = SAMPLEVIDEOTYPE.MPEG
        End If
        If track.avc1header IsNot Nothing AndAlso track.avc1header.supported Then
            track.mediatype = SAMPLEMEDIATYPE.VIDEO
            track.videotype = SAMPLEVIDEOTYPE.H264
        End If
        If track.hevcheader IsNot Nothing AndAlso track.hevcheader.supported Then
            track.mediatype = SAMPLEMEDIATYPE.VIDEO
            track.videotype = SAMPLEVIDEOTYPE.H265
        End If
        If track.stsztable Is Nothing Then Return Nothing
        If track.sttstable Is Nothing Then Return Nothing
        If track.stsctable Is Nothing Then Return Nothing
        If track.stcotable Is Nothing Then Return Nothing
        ' Example: 300 size entries and an stts total of 298 give 298 samples; the extra sizes are
        ' not read.
        track.samplecount = Math.Min(track.stsztable.entrycount, track.sttstable.totalcount)
        track.sttstable.Unroll()
        Return track
    End Function
    ''' <summary>
    ''' Reads the version 0 tkhd layout relative to the type field: track id at +16, duration at
    ''' +24, and the integer halves of the 16.16 width and height at +80 and +84. A short box or
    ''' out-of-range values return Nothing, which drops the track.
    ''' </summary>
    Private Function parsetkhdatom(buffer As Byte(), startpos As Integer, endpos As Integer) As MP4TrackHeader
        Dim header As MP4TrackHeader = New MP4TrackHeader
        If endpos - startpos < 88 Then Return Nothing
        header.id = readint(buffer, startpos + 16)
        header.duration = readuint(buffer, startpos + 24)
        header.width = readint16(buffer, startpos + 80)
        header.height = readint16(buffer, startpos + 84)
        header.Support()
        If header.supported = False Then Return Nothing
        Return header
    End Function
    Private Function parsemdiaatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
Process:
        If endpos - p < 4 Then Return False
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return False
        If p + l > endpos Then Return False
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = mdhdsign Then
            track.mediaheader = parsemdhdatom(buffer, p + 4, p + CInt(l))
            If track.mediaheader Is Nothing Then Return False
        ElseIf a = minfsign Then
            If parseminfatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        Return True
    End Function
    ''' <summary>
    ''' Version 0 mdhd layout relative to the type field: timescale at +16, duration at +20. A zero
    ''' timescale or duration is rejected, which keeps this division and later tick conversions from
    ''' dividing by zero.
    ''' </summary>
    Private Function parsemdhdatom(buffer As Byte(), startpos As Integer, endpos As Integer) As MP4MediaHeader
        Dim header As MP4MediaHeader = New MP4MediaHeader()
        If endpos - startpos < 28 Then Return Nothing
        header.timescale = readuint(buffer, startpos + 16)
        If header.timescale = 0 Then Return Nothing
        header.duration = readuint(buffer, startpos + 20)
        If header.duration < 1 Then Return Nothing
        ' Example: duration 90000 at timescale 30000 gives 3000 ms.
        header.durationms = CLng((header.duration / header.timescale) * 1000)
        Return header
    End Function
    ''' <summary>
    ''' Only stbl is parsed inside minf; other children are skipped, but any malformed child fails
    ''' the track.
    ''' </summary>
    Private Function parseminfatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
Process:
        If endpos - p < 4 Then Return False
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return False
        If p + l > endpos Then Return False
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = stblsign Then
            If parsestblatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        Return True
    End Function
    ''' <summary>
    ''' Dispatches the sample table boxes to their parsers and skips any other box. A ctts box fails
    ''' the track outright, and the shared stcoflag and co64flag refuse a mix of 32-bit and 64-bit
    ''' chunk tables.
    ''' </summary>
    Private Function parsestblatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
Process:
        If endpos - p < 4 Then Return False
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return False
        If p + l > endpos Then Return False
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = stsdsign Then
            If parsestsdatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        ElseIf a = stszsign Then
            If parsestszatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        ElseIf a = sttssign Then
            If parsesttsatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        ElseIf a = stscsign Then
            If parsestscatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        ElseIf a = stcosign Then
            If parsestcoatom(track, buffer, p + 4, p + CInt(l), False) = False Then Return False
            If co64flag = True Then Return False
            stcoflag = True
        ElseIf a = co64sign Then
            If parsestcoatom(track, buffer, p + 4, p + CInt(l), True) = False Then Return False
            If stcoflag = True Then Return False
            co64flag = True
        ElseIf a = stsssign Then
            If parsestssatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        ElseIf a = cttssign Then
            'Unsupported
            Return False
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        Return True
    End Function
    ''' <summary>
    ''' Skips version/flags and the entry count, then walks sample entries until endpos, so the walk
    ''' is bounded by the box size rather than by v. mp4v, avc1 and hvc1/hev1 entries must parse
    ''' fully; an mp4a entry is kept even when its header is not supported.
    ''' </summary>
    Private Function parsestsdatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
        If endpos - p < 8 Then Return False
        Dim v As Integer = readint(buffer, p + 4)
        p += 8
Process:
        If endpos - p < 4 Then Return False
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return False
        If p + l > endpos Then Return False
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = mp4asign Then
            ' A second known sample entry in the same stsd fails the whole track.
            If track.HasMedia Then Return False
            Dim mp4a As MP4AHeader = parsemp4aatom(track, buffer, p + 4, p + CInt(l))
            If mp4a Is Nothing Then Return False
            track.mp4aheader = mp4a
        ElseIf a = mp4vsign Then
            If track.HasMedia Then Return False
            Dim mp4v As MP4VHeader = parsemp4vatom(track, buffer, p + 4, p + CInt(l))
            If mp4v Is Nothing Then Return False
            track.mp4vheader = mp4v
        ElseIf a = avc1sign Then
            If track.HasMedia Then Return False
            Dim avc1 As AVC1Header = parseavc1atom(track, buffer, p + 4, p + CInt(l))
            If avc1 Is Nothing Then Return False
            track.avc1header = avc1
        ElseIf a = hvc1sign OrElse a = hev1sign Then
            If track.HasMedia Then Return False
            Dim hevc As HEVCHeader = parsehvc1orhev1atom(track, buffer, p + 4, p + CInt(l))
            If hevc Is Nothing Then Return False
            track.hevcheader = hevc
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        Return True
    End Function
    ''' <summary>
    ''' Accepts only tables that list every sample size; a non-zero default size, a zero count or
    ''' any size below 1 is rejected.
    ''' </summary>
    Private Function parsestszatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        p = startpos + 4
        If endpos - p < 12 Then Return False
        track.stsztable = New STSZ()
        track.stsztable.defaultsize = readint(buffer, p + 4)
        track.stsztable.entrycount = readint(buffer, p + 8)
        If track.stsztable.defaultsize <> 0 Then Return False
        If track.stsztable.entrycount < 1 Then Return False
        p += 12
        ' Integer division rejects a count larger than the bytes present before the array is
        ' allocated. Example: 40 remaining bytes allow at most 10 entries.
        If (endpos - p) \ 4 < track.stsztable.entrycount Then Return False
        ReDim track.stsztable.samplesize(track.stsztable.entrycount - 1)
        For i As Integer = 0 To track.stsztable.entrycount - 1
            track.stsztable.samplesize(i) = readint(buffer, p)
            If track.stsztable.samplesize(i) < 1 Then Return False
            p += 4
        Next
        Return True
    End Function
    ''' <summary>
    ''' Reads (count, duration) runs and sums the counts into totalcount; counts must be positive
    ''' and durations non-negative.
    ''' </summary>
    Private Function parsesttsatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p, c As Integer
        p = startpos + 4
        If endpos - p < 8 Then Return False
        track.sttstable = New STTS()
        track.sttstable.entrycount = readint(buffer, p + 4)
        If track.sttstable.entrycount < 1 Then Return False
        p += 8
        If (endpos - p) \ 8 < track.sttstable.entrycount Then Return False
        ReDim track.sttstable.sampletime(track.sttstable.entrycount - 1)
        For i As Integer = 0 To track.sttstable.entrycount - 1
            track.sttstable.sampletime(i) = New STTSEntry()
            track.sttstable.sampletime(i).samplecount = readint(buffer, p)
            track.sttstable.sampletime(i).sampleduration = readint(buffer, p + 4)
            If track.sttstable.sampletime(i).samplecount < 1 Then Return False
            If track.sttstable.sampletime(i).sampleduration < 0 Then Return False
            ' Rejects a run that would push the running total past Integer.MaxValue, so totalcount
            ' and the unrolled array size stay valid.
            If track.sttstable.sampletime(i).samplecount > Integer.MaxValue - c Then Return False
            c += track.sttstable.sampletime(i).samplecount
            p += 8
        Next
        track.sttstable.totalcount = c
        Return True
    End Function
    ''' <summary>
    ''' Reads (first chunk, samples per chunk, description index) runs; first chunks and counts must
    ''' be positive.
    ''' </summary>
    Private Function parsestscatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        p = startpos + 4
        If endpos - p < 8 Then Return False
        track.stsctable = New STSC()
        track.stsctable.entrycount = readint(buffer, p + 4)
        If track.stsctable.entrycount < 1 Then Return False
        p += 8
        If (endpos - p) \ 12 < track.stsctable.entrycount Then Return False
        ReDim track.stsctable.samplechunk(track.stsctable.entrycount - 1)
        For i As Integer = 0 To track.stsctable.entrycount - 1
            track.stsctable.samplechunk(i) = New STSCEntry()
            track.stsctable.samplechunk(i).firstchunk = readint(buffer, p)
            track.stsctable.samplechunk(i).samplecount = readint(buffer, p + 4)
            track.stsctable.samplechunk(i).description = readint(buffer, p + 8)
            If track.stsctable.samplechunk(i).firstchunk < 1 Then Return False
            If track.stsctable.samplechunk(i).samplecount < 1 Then Return False
            p += 12
        Next
        ' STSC.Unroll starts its chunk walk at 1 and needs a run there to set the first sample
        ' count.
        If track.stsctable.samplechunk(0).firstchunk <> 1 Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Serves both stco and co64, with extended selecting 8-byte offsets instead of 4-byte ones.
    ''' 32-bit offsets are read unsigned, so values above 2^31 stay positive; 64-bit offsets with
    ''' the top bit set are rejected.
    ''' </summary>
    Private Function parsestcoatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer, extended As Boolean) As Boolean
        Dim p, m As Integer
        p = startpos + 4
        If endpos - p < 8 Then Return False
        track.stcotable = New STCO()
        track.stcotable.entrycount = readint(buffer, p + 4)
        If track.stcotable.entrycount < 1 Then Return False
        p += 8
        If extended = False Then
            m = 4
        Else
            m = 8
        End If
        If (endpos - p) \ m < track.stcotable.entrycount Then Return False
        ReDim track.stcotable.chunkoffset(track.stcotable.entrycount - 1)
        For i As Integer = 0 To track.stcotable.entrycount - 1
            If extended = False Then
                track.stcotable.chunkoffset(i) = readuint(buffer, p)
            Else
                track.stcotable.chunkoffset(i) = readlong(buffer, p)
                If track.stcotable.chunkoffset(i) < 0 Then Return False
            End If
            p += m
        Next
        Return True
    End Function
    ''' <summary>
    ''' Reads the 1-based key-frame sample numbers; any number below 1 fails the table.
    ''' </summary>
    Private Function parsestssatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        p = startpos + 4
        If endpos - p < 8 Then Return False
        track.stsstable = New STSS()
        track.stsstable.entrycount = readint(buffer, p + 4)
        If track.stsstable.entrycount < 1 Then Return False
        p += 8
        If (endpos - p) \ 4 < track.stsstable.entrycount Then Return False
        ReDim track.stsstable.syncsample(track.stsstable.entrycount - 1)
        For i As Integer = 0 To track.stsstable.entrycount - 1
            track.stsstable.syncsample(i) = readint(buffer, p)
            If track.stsstable.syncsample(i) < 1 Then Return False
            p += 4
        Next
        Return True
    End Function
    ''' <summary>
    ''' Reads the audio sample entry relative to p: the 16-bit version at +8 must be 0, with channel
    ''' count at +16, sample size at +18 and the integer part of the 16.16 sample rate at +24. Child
    ''' boxes start at +28, and an esds child supplies decinfo. The header is returned even when
    ''' Support leaves it unsupported, so the track stays unused instead of failing stsd.
    ''' </summary>
    Private Function parsemp4aatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As MP4AHeader
        Dim header As MP4AHeader = New MP4AHeader()
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
        If endpos - p < 28 Then Return Nothing
        If readint16(buffer, p + 8) <> 0 Then Return Nothing
        header.channelcount = readint16(buffer, p + 16)
        header.samplesize = readint16(buffer, p + 18)
        header.samplerate = readint16(buffer, p + 24)
        p += 28
Process:
        If endpos - p < 4 Then Return Nothing
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return Nothing
        If p + l > endpos Then Return Nothing
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = esdssign Then
            header.decinfo = parseesdsatom(buffer, p + 4, p + CInt(l))
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        header.Support()
        Return header
    End Function
    ''' <summary>
    ''' Visual sample entry layout shared with parseavc1atom and parsehvc1orhev1atom: the 16-bit
    ''' field at +8 must be 0, with width at +24, height at +26, frame count at +40 and child boxes
    ''' at +78. Frames under 40 in either dimension are rejected, and the esds child must yield
    ''' non-empty configuration data.
    ''' </summary>
    Private Function parsemp4vatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As MP4VHeader
        Dim header As MP4VHeader = New MP4VHeader()
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
        If endpos - p < 78 Then Return Nothing
        If readint16(buffer, p + 8) <> 0 Then Return Nothing
        header.width = readint16(buffer, p + 24)
        header.height = readint16(buffer, p + 26)
        header.framecount = readint16(buffer, p + 40)
        If header.width < 40 OrElse header.height < 40 Then Return Nothing
        p += 78
Process:
        If endpos - p < 4 Then Return Nothing
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return Nothing
        If p + l > endpos Then Return Nothing
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = esdssign Then
            header.decinfo = parseesdsatom(buffer, p + 4, p + CInt(l))
            If header.decinfo Is Nothing Then Return Nothing
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        header.Support()
        If header.supported = False Then Return Nothing
        header.CreateHeaders()
        Return header
    End Function
    ''' <summary>
    ''' Walks the MPEG-4 descriptor chain in esds: an ES descriptor (tag 3) with its optional
    ''' fields, a decoder config descriptor (tag 4), then the decoder specific info (tag 5), whose
    ''' body is returned. A wrong tag, truncation, a zero-length descriptor or a body over 1024
    ''' bytes yields Nothing.
    ''' </summary>
    Private Function parseesdsatom(buffer As Byte(), startpos As Integer, endpos As Integer) As Byte()
        Dim p, l As Integer
        p = startpos + 4
        If endpos - p < 6 Then Return Nothing
        p += 4
        If buffer(p) <> &H3 Then Return Nothing
        p += 1
        l = endpos - p
        If readdescriptorsize(buffer, p, l) = 0 Then Return Nothing
        If endpos - p < 3 Then Return Nothing
        Dim es_id As Integer = readint16(buffer, p)
        ' The three top bits of the ES flags byte select the optional fields skipped below: a
        ' 2-byte dependency id, a length-prefixed URL and a 2-byte OCR stream id.
        Dim esflag1 As Boolean = CBool(CByte((buffer(p + 2) >> 7)) = 1)
        Dim esflag2 As Boolean = CBool((CByte(buffer(p + 2) >> 6) And 1) = 1)
        Dim esflag3 As Boolean = CBool((CByte(buffer(p + 2) >> 5) And 1) = 1)
        p += 3
        Dim c As Integer = If(esflag1, 2, 0)
        If c > 0 Then
            If endpos - p < c Then Return Nothing
            p += c
        End If
        c = If(esflag2, 1, 0)
        If c > 0 Then
            If endpos - p < c Then Return Nothing
            ' Skips the URL length byte plus the URL itself; a length byte of 5, for example,
            ' skips 6 bytes.
            c += buffer(p)
            If endpos - p < c Then Return Nothing
            p += c
        End If
        c = If(esflag3, 2, 0)
        If c > 0 Then
            If endpos - p < c Then Return Nothing
            p += c
        End If
        If endpos - p < 2 Then Return Nothing
        If buffer(p) <> &H4 Then Return Nothing
        p += 1
        l = endpos - p
        If readdescriptorsize(buffer, p, l) = 0 Then Return Nothing
        If endpos - p < 15 Then Return Nothing
        ' Skips the 13 fixed bytes of the decoder config descriptor (object type, stream type,
        ' 3-byte buffer size, two 4-byte bitrates) to reach the tag 5 descriptor.
        p += 13
        If buffer(p) <> &H5 Then Return Nothing
        p += 1
        l = endpos - p
        Dim s As Integer = readdescriptorsize(buffer, p, l)
        If s = 0 OrElse s > 1024 Then Return Nothing
        If endpos - p < s Then Return Nothing
        Dim decinfo(s - 1) As Byte
        System.Buffer.BlockCopy(buffer, p, decinfo, 0, s)
        Return decinfo
    End Function
    ''' <summary>
    ''' Applies the same visual entry checks as parsemp4vatom; the avcC child supplies the NAL
    ''' prefix length and parameter sets, and an entry without at least one SPS and one PPS is
    ''' rejected.
    ''' </summary>
    Private Function parseavc1atom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As AVC1Header
        Dim header As AVC1Header = New AVC1Header()
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
        If endpos - p < 78 Then Return Nothing
        If readint16(buffer, p + 8) <> 0 Then Return Nothing
        header.width = readint16(buffer, p + 24)
        header.height = readint16(buffer, p + 26)
        header.framecount = readint16(buffer, p + 40)
        If header.width < 40 OrElse header.height < 40 Then Return Nothing
        Dim depth As Short = readint16s(buffer, p + 76)
        p += 78
Process:
        If endpos - p < 4 Then Return Nothing
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return Nothing
        If p + l > endpos Then Return Nothing
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = avccsign Then
            If parseavccatom(header, buffer, p + 4, p + CInt(l)) = False Then Return Nothing
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        header.Support()
        If header.supported = False Then Return Nothing
        header.CreateHeaders()
        Return header
    End Function
    ''' <summary>
    ''' Handles both hvc1 and hev1 entries; the hvcC child supplies the NAL prefix length and
    ''' parameter sets, and at least one VPS and one SPS are required.
    ''' </summary>
    Private Function parsehvc1orhev1atom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As HEVCHeader
        Dim header As HEVCHeader = New HEVCHeader()
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
        If endpos - p < 78 Then Return Nothing
        If readint16(buffer, p + 8) <> 0 Then Return Nothing
        header.width = readint16(buffer, p + 24)
        header.height = readint16(buffer, p + 26)
        header.framecount = readint16(buffer, p + 40)
        If header.width < 40 OrElse header.height < 40 Then Return Nothing
        Dim depth As Short = readint16s(buffer, p + 76)
        p += 78
Process:
        If endpos - p < 4 Then Return Nothing
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return Nothing
        If p + l > endpos Then Return Nothing
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = hvccsign Then
            If parsehvccatom(header, buffer, p + 4, p + CInt(l)) = False Then Return Nothing
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        header.Support()
        If header.supported = False Then Return Nothing
        header.CreateHeaders()
        Return header
    End Function
    ''' <summary>
    ''' Reads the avcC record after the type field: byte 4 holds the NAL length size minus one, and
    ''' byte 5 the SPS count in its low 5 bits. 16-bit-length-prefixed SPS entries follow, then a
    ''' PPS count byte and the PPS entries. Each set is stored with a leading 00 00 01, so
    ''' CreateHeaders can simply concatenate them.
    ''' </summary>
    Private Function parseavccatom(header As AVC1Header, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p, l As Integer
        p = startpos + 4
        If endpos - p < 6 Then Return False
        ' Example: low two bits of 3 give 4-byte NAL length prefixes, the width getnalulist reads
        ' before each NAL unit.
        header.nalusize = (buffer(p + 4) And &H3) + 1
        header.spscount = buffer(p + 5) And &H1F
        If header.spscount = 0 Then Return False
        p += 6
        For i As Integer = 0 To header.spscount - 1
            If endpos - p < 2 Then Return False
            l = readint16(buffer, p)
            If l < 1 Then Return False
            p += 2
            If endpos - p < l Then Return False
            ' The new array is zero-filled, so setting index 2 produces the 00 00 01 prefix ahead
            ' of the copied bytes.
            Dim tmp(2 + l) As Byte
            tmp(2) = 1
            System.Buffer.BlockCopy(buffer, p, tmp, 3, l)
            header.spslist.Add(tmp)
            p += l
        Next
        If endpos - p < 1 Then Return False
        header.ppscount = buffer(p)
        If header.ppscount = 0 Then Return False
        p += 1
        For i As Integer = 0 To header.ppscount - 1
            If endpos - p < 2 Then Return False
            l = readint16(buffer, p)
            If l < 1 Then Return False
            p += 2
            If endpos - p < l Then Return False
            Dim tmp(2 + l) As Byte
            tmp(2) = 1
            System.Buffer.BlockCopy(buffer, p, tmp, 3, l)
            header.ppslist.Add(tmp)
            p += l
        Next
        Return True
    End Function
    ''' <summary>
    ''' Reads the hvcC record: byte 21 holds the NAL length size minus one, and byte 22 the number
    ''' of arrays. Each array then has a NAL type byte, a 16-bit unit count and units with 16-bit
    ''' length prefixes, stored here with a 00 00 01 prefix.
    ''' </summary>
    Private Function parsehvccatom(header As HEVCHeader, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        p = startpos + 4
        If endpos - p < 23 Then Return False
        header.nalusize = (buffer(p + 21) And &H3) + 1
        Dim sets As Integer = buffer(p + 22)
        If sets = 0 Then Return False
        p += 23
        For i As Integer = 0 To sets - 1
            If endpos - p < 1 Then Return False
            ' The low six bits are the NAL unit type; the upper bits are flags and are ignored.
            Dim nalutype As Integer = buffer(p) And &H3F
            p += 1
            If endpos - p < 2 Then Return False
            Dim nalus As Integer = readint16(buffer, p)
            p += 2
            For j As Integer = 0 To nalus - 1
                If endpos - p < 2 Then Return False
                Dim nalusize As Integer = readint16(buffer, p)
                p += 2
                If nalusize = 0 Then Return False
                If endpos - p < nalusize Then Return False
                Dim tmp(2 + nalusize) As Byte
                tmp(2) = 1
                System.Buffer.BlockCopy(buffer, p, tmp, 3, nalusize)
                p += nalusize
                ' Types 32, 33 and 34 are the HEVC VPS, SPS and PPS; units of other types are read
                ' past but not kept.
                Select Case nalutype
                    Case 32
                        header.vpslist.Add(tmp)
                    Case 33
                        header.spslist.Add(tmp)
                    Case 34
                        header.ppslist.Add(tmp)
                End Select
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Only elst is parsed inside edts; other children are skipped but must be well formed.
    ''' </summary>
    Private Function parseedtsatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        Dim l As UInteger
        p = startpos + 4
Process:
        If endpos - p < 4 Then Return False
        l = readuint(buffer, p)
        If checkatomsize(l, False) = False Then Return False
        If p + l > endpos Then Return False
        Dim a As UInteger = readuint(buffer, p + 4)
        If a = elstsign Then
            If parseelstatom(track, buffer, p + 4, p + CInt(l)) = False Then Return False
        End If
        p += CInt(l)
        If p = endpos Then GoTo Complete
        GoTo Process
Complete:
        Return True
    End Function
    ''' <summary>
    ''' Reads version 0 edit list entries of 12 bytes: segment duration, media time and rate. An
    ''' entry with media time -1 and a positive duration is an empty edit, and its duration becomes
    ''' the track's start delay; if there are several, the last one wins.
    ''' </summary>
    Private Function parseelstatom(track As MP4Track, buffer As Byte(), startpos As Integer, endpos As Integer) As Boolean
        Dim p As Integer
        p = startpos + 4
        If endpos - p < 8 Then Return False
        Dim entries As Integer = readint(buffer, p + 4)
        If entries < 1 Then Return False
        p += 8
        If (endpos - p) \ 12 < entries Then Return False
        For i As Integer = 0 To entries - 1
            Dim duration As Integer = readint(buffer, p)
            Dim time As Integer = readint(buffer, p + 4)
            Dim rate As Integer = readint16(buffer, p + 8)
            If duration >= 1 Then
                If time = -1 Then
                    track.mediadelay = duration
                End If
            End If
            p += 12
        Next
        Return True
    End Function
    ''' <summary>
    ''' Converts a value in timescale units to 100-ns ticks through Double. Example: 1001 at 30000
    ''' is 333,666.67 ticks, which CLng rounds to 333,667. scale must not be zero; mdhd parsing
    ''' ensures this for media timescales.
    ''' </summary>
    Private Function convertscale(time As Integer, scale As UInteger) As Long
        Dim temp As Double = CDbl(time) / CDbl(scale)
        Return CLng(temp * TimeSpan.TicksPerSecond)
    End Function
    ''' <summary>
    ''' Closes the stream and swallows any exception, so callers can close it on every exit path.
    ''' </summary>
    Private Sub safefileclose(fs As FileStream)
        Try
            fs.Close()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Splits one length-prefixed H.264/H.265 sample into NAL payload locations by reading each
    ''' prefix from the file. The scan stops and returns what it has when fewer than nalusize bytes
    ''' remain, or when a length is zero, negative or larger than what remains; only a stream error
    ''' returns Nothing.
    ''' </summary>
    Private Function getnalulist(mpsample As MP4Sample, nalusize As Integer) As List(Of DataChunk)
        Dim chunks As List(Of DataChunk) = New List(Of DataChunk)()
        Dim p, r As Integer
        Dim tmp(nalusize - 1) As Byte
Process:
        r = mpsample.datasize - p
        If r < nalusize Then Return chunks
        Try
            internalstream.Position = mpsample.dataoffset + p
            internalstream.Read(tmp, 0, nalusize)
        Catch ex As Exception
            Return Nothing
        End Try
        Dim l As Integer = 0
        For k As Integer = 0 To nalusize - 1
            ' Assembles the prefix big-endian. Example: with nalusize 4, the bytes 00 00 01 2C
            ' give a length of 300.
            l = (l << 8) Or CInt(tmp(k))
        Next
        If l <= 0 OrElse l > (r - nalusize) Then Return chunks
        Dim chunk As DataChunk = New DataChunk()
        chunk.dataoffset = mpsample.dataoffset + p + nalusize
        chunk.datasize = l
        chunks.Add(chunk)
        ' Moves past the prefix and payload. Example: a 312-byte sample with 4-byte prefixes and
        ' NAL units of 300 and 4 bytes ends exactly at 312 and returns two chunks.
        p += (nalusize + l)
        If p = mpsample.datasize Then Return chunks
        GoTo Process
    End Function
    ''' <summary>
    ''' Reads an MPEG-4 descriptor length of up to four bytes (and at most count), seven bits per
    ''' byte, where a set high bit means another byte follows. offset is advanced past the length
    ''' bytes. Example: 81 05 gives (1 &lt;&lt; 7) Or 5 = 133.
    ''' </summary>
    Private Function readdescriptorsize(buffer As Byte(), ByRef offset As Integer, count As Integer) As Integer
        Dim size As Integer
        For i As Integer = 0 To Math.Min(3, count - 1)
            Dim temp As Byte = buffer(offset)
            size = (size << 7) Or CInt(CUInt(temp) And &H7FUI)
            offset += 1
            If (temp And &H80) = 0 Then Exit For
        Next
        Return size
    End Function
End Class
