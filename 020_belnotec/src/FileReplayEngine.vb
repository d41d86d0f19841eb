Imports solrenor
Imports pelverex
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports dalbemex

''' <summary>
''' Replays a recorded sample file. A file is first opened through LoadHeader, then indexed by
''' LoadFile or LoadFileAsync into per-stream position, timestamp, size and subtype arrays. Playback
''' is driven from a media timer callback (mediainvoker) and seek calls. Both raise events that hand
''' samples to the host and wait on per-stream done handles. Shared replay state is guarded by
''' replayhandle, an AutoResetEvent used as a lock: WaitOne to enter, Set to leave. Because it is
''' not reentrant, a method holding it must never call another method that takes it.
''' </summary>
Public Class FileReplayEngine
    Implements IFileParser

    ' Events
    Public Event VideoSample(ByVal index As Integer, ByVal sample As MediaSample, ByVal donehandle As ManualResetEvent)
    Public Event AudioSample(ByVal index As Integer, ByVal sample As MediaSample)
    ''' <summary>
    ''' Raised only when the transaction id or the line position changes. id, linedata and timedata
    ''' come from the last loadtransactsample call for that stream, and position indexes the
    ''' per-line timestamps. donehandle follows the same rule as VideoSample.
    ''' </summary>
    Public Event TransactSample(ByVal index As Integer, ByVal id As Long, ByVal linedata As String, ByVal timedata As String, ByVal position As Integer, ByVal donehandle As ManualResetEvent, ByVal token As CounterToken)
    ''' <summary>
    ''' Raised from the UI-thread clock timer. timestamp is clamped to the replay range. progress
    ''' runs from 0 to 10000; for example, first 1,000, last 11,000 and current 6,000 give 5000.
    ''' </summary>
    Public Event SyncClock(ByVal timestamp As Long, ByVal replaytime As Date, ByVal presentationtime As Date, ByVal progress As Integer)
    ''' <summary>
    ''' reason is -1 when reverse playback ran past the first timestamp, and 1 when forward playback
    ''' ran past the last one.
    ''' </summary>
    Public Event Paused(ByVal reason As Integer)
    Public Event ParsedSample(ByVal sample As MediaSample) Implements IFileParser.ParsedSample
    ''' <summary>
    ''' result is 1 when the signature and hash match but certificate chain validation failed, and 2
    ''' when both checks passed. cms is Nothing on any failure.
    ''' </summary>
    Public Event SignatureVerified(ByVal cms As Security.Cryptography.Pkcs.SignedCms, ByVal result As Integer, ByVal token As CounterToken)
    ''' <summary>
    ''' result is the loadfilecore code: 0 on success, -1 on a read or format error, -2 when the
    ''' first encrypted sample cannot be decrypted with the supplied keys, and -3 when cancelled.
    ''' </summary>
    Public Event FileLoaded(ByVal result As Integer, ByVal encryptionstatus As Integer, ByVal duration As Long, ByVal token As CounterToken)

    Private Const FAKEPRESENTATIONTIME As Date = #1/1/1900#      ' fake presentation time if no presentation time embedded in file

    ' Public variables
    Public rootfilename As String

    ' Constants
    Private Const MAXDEVICES As Integer = 16
    ''' <summary>
    ''' Passed to MainMediaTimer.SetMediaResolution in AttachToHost; the mediainvoker comment
    ''' describes it as a 2 ms tick.
    ''' </summary>
    Private Const MEDIATIMERESOLUTION As Integer = 2
    Private Const MAXDWORDVALUE As Long = 4294967295L
    ''' <summary>
    ''' Equals MAXDWORDVALUE times 10000. It is the span of one wrap of the 32-bit millisecond
    ''' counter once scaled to the 100 ns ticks used for timestamps.
    ''' </summary>
    Private Const MAXDWORDSTAMP As Long = 42949672950000L
    ''' <summary>
    ''' Clock timer interval in milliseconds for SyncClock updates.
    ''' </summary>
    Private Const CLOCKSYNCINTERVAL As Integer = 30
    ''' <summary>
    ''' In 100 ns ticks this is 75 seconds. When the selected stream's next frame lies further than
    ''' this from the replay clock, synchronizevideo seeks straight to that frame.
    ''' </summary>
    Private Const AUTOSKIPVALUE As Long = 750000000L
    ''' <summary>
    ''' A signature block is everything from signatureoffset to the end of the file; LoadHeader
    ''' rejects files whose block exceeds 1,048,576 bytes.
    ''' </summary>
    Private Const MAXSIGNATURESIZE As Integer = 1048576
    Private Const ATSHEADERSIZE As Integer = 16
    ''' <summary>
    ''' Layout byte counts read after the 16-byte header. The layout buffer is always allocated at
    ''' the V3 size, so the bytes a shorter layout does not fill stay zero for parselayoutdata.
    ''' </summary>
    Private Const ATSLAYOUTSIZEV1 As Integer = 18
    Private Const ATSLAYOUTSIZEV2 As Integer = 32
    Private Const ATSLAYOUTSIZEV3 As Integer = 64

    ''' <summary>
    ''' In 100 ns ticks this is 140 ms. It is the lag beyond which synchronizeaudio skips audio
    ''' samples instead of emitting them.
    ''' </summary>
    Private Const AUDIORESETINTERVAL As Long = 1400000L

    ' Private variables
    Private globaltimer As MainTimer
    Private enginedeviceid As Short
    Private enginepassword As String
    Private engineallowaudio As Boolean
    ''' <summary>
    ''' Three key arrays built from the password. An empty first array is taken everywhere to mean
    ''' that no decryption is available.
    ''' </summary>
    Private enginekeys(2)() As Byte
    Private enginedecryptor As MainCrypt
    Private mediafileheader As GALVEFENFileHeader
    Private mediafile As String
    Private mediastream As FileStream
    Private mediaencryptionstatus As Integer
    Private mediaduration As Long
    ''' <summary>
    ''' The mainvideo and mainaudio arrays are parallel, indexed first by internal stream index
    ''' (assigned in load order) and then by sample number within that stream. They hold the file
    ''' offset, absolute and relative timestamps, byte size and subtype of each sample. Subtype 200
    ''' marks transaction-text samples.
    ''' </summary>
    Private mainvideoprimaryindex(MAXDEVICES - 1)() As Long
    Private mainvideoabsoluteaxis(MAXDEVICES - 1)() As Long
    Private mainvideorelativeaxis(MAXDEVICES - 1)() As Long
    Private mainvideosizeaxis(MAXDEVICES - 1)() As Integer
    Private mainvideosubtypeaxis(MAXDEVICES - 1)() As Byte
    ''' <summary>
    ''' Number of valid entries per stream; the inner arrays are trimmed to exactly these counts
    ''' after loading.
    ''' </summary>
    Private mainvideoindexsize(MAXDEVICES - 1) As Integer
    Private maintransactcurrentid(MAXDEVICES - 1) As Long
    Private maintransactcurrentlinedata(MAXDEVICES - 1) As String
    Private maintransactcurrenttimetextdata(MAXDEVICES - 1) As String
    ''' <summary>
    ''' Sorted per-line timestamps of the current transaction sample. They are binary searched to
    ''' turn a replay time into a line position.
    ''' </summary>
    Private maintransactcurrenttimestampdata(MAXDEVICES - 1)() As Long
    Private maintransactcurrentposition(MAXDEVICES - 1) As Integer
    Private mainaudioprimaryindex(MAXDEVICES - 1)() As Long
    Private mainaudioabsoluteaxis(MAXDEVICES - 1)() As Long
    Private mainaudiosizeaxis(MAXDEVICES - 1)() As Integer
    Private mainaudioindexsize(MAXDEVICES - 1) As Integer
    ''' <summary>
    ''' False after each load. The first synchronizeaudio pass for a stream only aligns the audio
    ''' index to the clock and sets this flag.
    ''' </summary>
    Private mainaudiosynced(MAXDEVICES - 1) As Boolean
    Private replayaudio(MAXDEVICES - 1) As Boolean
    ''' <summary>
    ''' A value of 1 lets forward stepping stop on a picture-level sample that follows its matching
    ''' sequence-level key sample (MPEG2, MPEG4, M2V or CDW). A value of 0 requires a true key
    ''' sample.
    ''' </summary>
    Private replaympegstatus(MAXDEVICES - 1) As Integer
    Private replaylastisamplesubtype(MAXDEVICES - 1) As Short
    ''' <summary>
    ''' Absolute timestamps are 100 ns ticks in FILETIME form, as shown by Date.FromFileTimeUtc in
    ''' the clock handler. first and last bound seeking and progress.
    ''' </summary>
    Private replayfirsttimestamp As Long
    Private replaylasttimestamp As Long
    Private replayinitialtimestamp As Long
    Private replayfinaltimestamp As Long
    Private replaytimestamp As Long
    ''' <summary>
    ''' Starts True so that the first Play registers the media timer invoker.
    ''' </summary>
    Private replaypaused As Boolean = True
    Private replaydirection As Integer
    Private replayspeednumerator As Integer = 1
    Private replayspeeddenominator As Integer = 1
    ''' <summary>
    ''' Number of 32-bit counter wraps seen since the last resetreferencetimes.
    ''' </summary>
    Private replaytimeoverflow As Long
    ''' <summary>
    ''' Set once playback passes either end. Further media ticks then do nothing until Pause clears
    ''' it.
    ''' </summary>
    Private replaywaitingforpause As Boolean
    ''' <summary>
    ''' Stored negated by loadfilecore so they can bound the magnitude of a negative relative
    ''' timestamp in the clock handler.
    ''' </summary>
    Private presentfirsttimestamp As Long
    Private presentlasttimestamp As Long
    Private presenttimestamp As Long
    ''' <summary>
    ''' Anchor pair: the replay time and the scaled system time at the last rebase. mediainvoker
    ''' extrapolates the replay clock from these.
    ''' </summary>
    Private referenceabsolutetimestamp As Long
    Private referencerelativetimestamp As Long
    Private mediatimer As MainMediaTimer
    Private mediacontext As Integer
    Private clocktimer As System.Timers.Timer
    Private clockenabled As Boolean
    ''' <summary>
    ''' Created signalled, so the first WaitOne succeeds. Every WaitOne must be matched by a Set on
    ''' every exit path, or all later calls block.
    ''' </summary>
    Private replayhandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Per-stream cursor of the sample last chosen for replay. A value of -1 means before the first
    ''' sample; a value equal to the index size means past the last.
    ''' </summary>
    Private videoreplayindices(MAXDEVICES - 1) As Integer
    Private audioreplayindices(MAXDEVICES - 1) As Integer
    ''' <summary>
    ''' Index of the sample actually read last per stream. Forward frame stepping compares it with
    ''' the replay cursor.
    ''' </summary>
    Private videoloadindices(MAXDEVICES - 1) As Integer
    ''' <summary>
    ''' Maps a MediaSample content key to its internal stream index; engineindexstore is the
    ''' inverse.
    ''' </summary>
    Private enginedevicecontentstore As New Dictionary(Of Integer, Integer)
    Private engineindexstore As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Internal stream index to layout slot. In single-layout files it stays all zeros, so every
    ''' stream reports slot 0. A stream whose key is absent from the layout gets -1.
    ''' </summary>
    Private enginemap() As Integer
    Private enginecount As Integer
    ''' <summary>
    ''' engineselectedindex selects the stream for frame stepping, audio output and auto-skip. While
    ''' detailindex is above -1, seek and sync touch only the selected stream.
    ''' </summary>
    Private engineselectedindex As Integer = -1
    Private progressindex As Integer = -1
    Private detailindex As Integer = -1
    Private replayhost As Form
    ''' <summary>
    ''' Read cursors for GetNextSample, which walks only internal stream 0.
    ''' </summary>
    Private internalvideoindex As Integer
    Private internalaudioindex As Integer

    ' Private async variables
    Private asyncheader As GALVEFENFileHeader
    Private asyncfilename As String
    Private asynckeys()() As Byte
    Private asynctoken As CounterToken
    Private asyncthread As Thread
    ''' <summary>
    ''' One reusable handle per stream. seekcore and synchronizevideo Reset it before raising an
    ''' event and then wait for the handler to Set it.
    ''' </summary>
    Private donehandles(MAXDEVICES - 1) As ManualResetEvent

    ' Constructors
    Public Sub New(ByVal timer As MainTimer, ByVal allowaudio As Boolean)
        MyBase.New()

        globaltimer = timer
        enginedeviceid = Nothing
        enginepassword = ""
        engineallowaudio = allowaudio
        HashHelper.GetEmptyKeys(enginekeys)

        ' local variables
        For c1 = 0 To donehandles.Length - 1
            donehandles(c1) = New ManualResetEvent(False)
        Next

    End Sub
    ''' <summary>
    ''' deviceid is written into every sample returned by GetNextSample. A non-empty password
    ''' derives the three keys that ParseFileAsync later uses.
    ''' </summary>
    Public Sub New(ByVal timer As MainTimer, ByVal deviceid As Short, ByVal password As String, ByVal allowaudio As Boolean)
        MyBase.New()

        globaltimer = timer
        enginedeviceid = deviceid
        enginepassword = password
        engineallowaudio = allowaudio
        If password = "" Then
            HashHelper.GetEmptyKeys(enginekeys)
        Else
            HashHelper.GetPasswordKeys(password, enginekeys)
        End If

        ' Local variables
        For c1 = 0 To donehandles.Length - 1
            donehandles(c1) = New ManualResetEvent(False)
        Next

    End Sub

    ' Public methods
    Public Sub AttachToHost(ByVal host As Form)
        ' Assign the media timer using the default replay timer resolution

        replayhost = host
        ' Must be called before Play, Pause or DetachFromHost, since those use mediatimer and
        ' clocktimer without null checks.
        mediatimer = New MainMediaTimer
        mediatimer.SetMediaResolution(MEDIATIMERESOLUTION)

        ' The clock timer needs a container object
        clocktimer = New System.Timers.Timer With {.SynchronizingObject = host, _
                                                   .Interval = CLOCKSYNCINTERVAL, _
                                                   .Enabled = False}
        AddHandler clocktimer.Elapsed, AddressOf clocktimerelapsedhandler

    End Sub
    ''' <summary>
    ''' Pauses first so the invoker is unregistered before the media timer is closed.
    ''' </summary>
    Public Sub DetachFromHost()
        ' Cleanup all the clock resources

        Pause()

        mediatimer.Close()

        RemoveHandler clocktimer.Elapsed, AddressOf clocktimerelapsedhandler
        clocktimer.Enabled = False
        clocktimer.Dispose()
        clockenabled = False

    End Sub

    ''' <summary>
    ''' Closes the stream and decryptor and clears selection. The loaded index arrays and timestamps
    ''' are kept. GetNextSample calls it to end a parse pass.
    ''' </summary>
    Public Sub Reset()

        If (replayhost IsNot Nothing) Then
            Pause()
            clocktimer.Enabled = False
            clockenabled = False
        End If

        If (mediastream IsNot Nothing) Then
            safestreamclose(mediastream)
            mediastream = Nothing
        End If

        engineselectedindex = -1
        progressindex = -1

        If (enginedecryptor IsNot Nothing) Then enginedecryptor.Close()

    End Sub

    ''' <summary>
    ''' Returns Nothing on any format or read error, and closes the stream on every path. errorlevel
    ''' is set to 1 only once the file has been opened.
    ''' </summary>
    Public Function LoadHeader(ByVal filename As String, Optional ByRef errorlevel As Integer = 0) As GALVEFENFileHeader
        ' Loads most of the header, verifies a components, however, it does not check the MPEG layout data
        If (Not File.Exists(filename)) Then Return Nothing

        Dim filelength As Long

        Try
            ' Opens into the shared mediastream field; every exit below closes it.
            mediastream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Return Nothing
        End Try

        errorlevel = 1
        Try
            filelength = mediastream.Length
        Catch ex As Exception ' resume with potential length zero
        End Try

        Dim headerdata(ATSHEADERSIZE - 1) As Byte
        If (Not FileHelper.FileRead(mediastream, -1, ATSHEADERSIZE, headerdata, 0)) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        ' check signature, version, etc.
        If (headerdata(0) <> 10 OrElse headerdata(1) <> 10 OrElse headerdata(2) < 10 OrElse headerdata(2) > 11) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        ' The low nibble of byte 3 must be 10 to 12, and 12 marks encryption. In the high nibble,
        ' bit 0 sets multiplemode 1, bit 1 sets dewarping, and a value of 1 after shifting by 2
        ' sets multiplemode 2. For example, &H5C gives encrypted, mode 1 from bit 0, then mode 2
        ' overriding it.
        Dim miscflags1 As Byte = headerdata(3) And CByte(&HF)
        Dim miscflags2 As Byte = headerdata(3) >> 4

        If (miscflags1 < 10 OrElse miscflags1 > 12) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        ' Create and populate a new container for the media fileheader
        Dim fileheader As New GALVEFENFileHeader With {.filesize = filelength, _
                                                  .isencrypted = (miscflags1 = 12), _
                                                  .isdewarping = CBool((miscflags2 >> 1) And 1), _
                                                  .samplecount = BitConverter.ToInt32(headerdata, 4), _
                                                  .signatureoffset = BitConverter.ToInt64(headerdata, 8)}
        If (headerdata(2) = 11) Then fileheader.isothercontent = True

        If ((miscflags2 And 1) = 1) Then fileheader.multiplemode = 1
        If ((miscflags2 >> 2) = 1) Then fileheader.multiplemode = 2

        ' An offset of 0 means unsigned. Otherwise it must fall inside the file.
        If (fileheader.samplecount <= 0 OrElse fileheader.signatureoffset < 0 OrElse fileheader.signatureoffset >= filelength) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        ' get signature
        If (fileheader.signatureoffset > 0) Then
            If (filelength - fileheader.signatureoffset > MAXSIGNATURESIZE) Then
                safestreamclose(mediastream)
                Return Nothing
            End If
            fileheader.signaturesize = CInt(filelength - fileheader.signatureoffset)
            ReDim fileheader.signaturedata(fileheader.signaturesize - 1)
            If (Not FileHelper.FileRead(mediastream, fileheader.signatureoffset, fileheader.signaturesize, fileheader.signaturedata, 0)) Then
                safestreamclose(mediastream)
                Return Nothing
            End If
        End If

        ' Multiple-layout files carry a layout block directly after the 16-byte header. Its size
        ' depends on the mode, except that other content always uses the V3 size.
        If (fileheader.multiplemode > 0) Then
            ReDim fileheader.layoutdata(ATSLAYOUTSIZEV3 - 1)

            If (Not fileheader.isothercontent) Then
                fileheader.layoutsize = If(fileheader.multiplemode = 1, ATSLAYOUTSIZEV1, ATSLAYOUTSIZEV2)
            Else : fileheader.layoutsize = ATSLAYOUTSIZEV3
            End If

            ' Get the media fileheader data: layout
            If (filelength < (ATSHEADERSIZE + fileheader.layoutsize)) Then
                safestreamclose(mediastream)
                Return Nothing
            End If
            If (Not FileHelper.FileRead(mediastream, ATSHEADERSIZE, fileheader.layoutsize, fileheader.layoutdata, 0)) Then
                safestreamclose(mediastream)
                Return Nothing
            End If

            ' parse the layout data
            fileheader.layoutmode = parselayoutdata(fileheader, fileheader.layoutdata)
            If (fileheader.layoutmode = 0) Then
                safestreamclose(mediastream)
                Return Nothing
            End If
        Else
            fileheader.layoutmode = 1
        End If

        ' Calc the media offset and size for layouts
        fileheader.mediaoffset = ATSHEADERSIZE + If(fileheader.multiplemode > 0, fileheader.layoutsize, 0)
        fileheader.mediasize = filelength - fileheader.signaturesize

        ' search for the dewarping info
        If (fileheader.isdewarping) Then
            Dim atomid As Short
            Dim atomdata() As Byte = readatom(fileheader, mediastream, atomid)
            If (atomdata Is Nothing) OrElse (atomid <> 255) Then
                safestreamclose(mediastream)
                Return Nothing
            End If
            fileheader.dewarpinfodata = atomdata
        End If

        ' close the stream
        safestreamclose(mediastream)

        Return fileheader

    End Function

    ''' <summary>
    ''' Signals the token that the worker polls, then blocks until the most recently started worker
    ''' thread exits.
    ''' </summary>
    Public Sub CancelAsync()

        If (asyncthread Is Nothing) Then Exit Sub

        asynctoken.Signal()
        asyncthread.Join()

    End Sub
    ''' <summary>
    ''' Shares the async fields and asyncthread with LoadFileAsync. Starting another operation
    ''' overwrites them, and CancelAsync only joins the latest thread.
    ''' </summary>
    Public Sub VerifySignatureAsync(ByVal fileheader As GALVEFENFileHeader, ByVal filename As String, ByVal token As CounterToken)

        asyncfilename = filename
        asyncheader = fileheader
        asynctoken = token
        asyncthread = New Thread(AddressOf Me.asyncsignaturethreadwork)
        asyncthread.Start()

    End Sub

    ''' <summary>
    ''' Synchronous load with no cancellation. It does not create enginedecryptor, unlike the async
    ''' path and ParseFileAsync.
    ''' </summary>
    Public Function LoadFile(ByVal fileheader As GALVEFENFileHeader, ByVal filename As String, ByVal keys()() As Byte) As Integer
        Return Me.loadfilecore(fileheader, filename, keys, Nothing)
    End Function
    Public Sub LoadFileAsync(ByVal fileheader As GALVEFENFileHeader, ByVal filename As String, ByVal keys()() As Byte, ByVal token As CounterToken)

        asyncfilename = filename
        asyncheader = fileheader
        asynckeys = keys
        asynctoken = token
        asyncthread = New Thread(AddressOf Me.asyncfilethreadwork)
        asyncthread.Start()

    End Sub

    ''' <summary>
    ''' Checks, in order: that the CMS blob decodes and has a signer, that the signature is valid,
    ''' and that the embedded content equals a fresh SHA1 of the file. The chain check only decides
    ''' between result 1 and 2. result is left unchanged when Nothing is returned.
    ''' </summary>
    Public Function VerifySignature(ByVal fileheader As GALVEFENFileHeader, ByVal filename As String, ByVal token As CounterToken, ByRef result As Integer) As Security.Cryptography.Pkcs.SignedCms
        ' Verifies the signature, returns Nothing if it fails

        Dim cms As New Security.Cryptography.Pkcs.SignedCms

        Try
            cms.Decode(fileheader.signaturedata)
        Catch ex As Exception
            Return Nothing  ' decoding failure
        End Try

        ' check to see if we have anything inside
        If (cms.SignerInfos.Count = 0) Then Return Nothing

        ' lets calculate our own hash
        Dim calchash() As Byte = getfilehash(filename, fileheader, token)
        If (calchash Is Nothing) Then Return Nothing

        ' verify the signature (without checking against the trusted list)
        Try
            ' CheckSignature(True) validates only the signature math, without building a
            ' certificate chain.
            cms.CheckSignature(True)
        Catch ex As Exception
            Return Nothing
        End Try

        ' verify the signature (Now against the trusted list)
        Dim certificationflag As Boolean   ' signature OK but unverified certification
        Try
            ' Chain validation failure is tolerated and only lowers result to 1.
            cms.CheckSignature(False)
        Catch ex As Exception
            certificationflag = True
        End Try

        ' validate the hash from the signature
        If (cms.ContentInfo Is Nothing) OrElse (cms.ContentInfo.Content Is Nothing) Then Return Nothing
        If (calchash.Length <> cms.ContentInfo.Content.Length) Then Return Nothing
        If (Not CommonShared.CompareBuffers(calchash, 0, cms.ContentInfo.Content, 0, calchash.Length)) Then Return Nothing

        ' signature verification OK, pass out the result value
        result = If(certificationflag, 1, 2)

        Return cms

    End Function
    ''' <summary>
    ''' Requires a file already indexed by LoadFile, because it reads mediastream and
    ''' mediafileheader. Each sample is copied whole, header and encrypted payload, into the writer.
    ''' The writer gets the old keys, plus the new key's third array with token 4 when newpassword
    ''' is non-empty. The return value is -1 on a read or setup error, otherwise the last
    ''' WriteSample result.
    ''' </summary>
    Public Function Export(ByVal fullpath As String, ByVal oldpassword As String, ByVal newpassword As String, ByVal callback As Action(Of Double)) As Integer
        ' Exports the file into a new format using the different passwords

        ' Get the keys
        Dim oldkeys(2)() As Byte
        Dim newkeys(2)() As Byte
        If (oldpassword = "") Then
            Call HashHelper.GetEmptyKeys(oldkeys)
        Else
            Call HashHelper.GetPasswordKeys(oldpassword, oldkeys)
        End If
        Dim newhashkey() As Byte = {}
        Dim newhashtoken As Integer
        If (newpassword <> "") Then
            Call HashHelper.GetPasswordKeys(newpassword, newkeys)
            newhashkey = newkeys(2)
            newhashtoken = 4
        End If

        ' New writer object
        Dim writer As New ClientGALVEFENWriter(oldkeys(0), oldkeys(1), oldkeys(2), newhashkey, newhashtoken, Nothing, System.Security.Cryptography.X509Certificates.X509IncludeOption.None)
        ' ReDim Preserve creates a new array assigned only to the local, so the header's 64-byte
        ' layout buffer is left intact. Standard content is trimmed back to its on-disk V1 or V2
        ' size.
        Dim layoutdata() As Byte = mediafileheader.layoutdata
        If (Not mediafileheader.isothercontent) Then
            If (mediafileheader.multiplemode = 1) Then ReDim Preserve layoutdata(ATSLAYOUTSIZEV1 - 1)
            If (mediafileheader.multiplemode = 2) Then ReDim Preserve layoutdata(ATSLAYOUTSIZEV2 - 1)
        End If
        Dim result As Integer = writer.CreateFile("", fullpath, mediafileheader.multiplemode, layoutdata, mediafileheader.dewarpinfodata, mediafileheader.isothercontent)
        If (result < 0) Then Return -1

        ' move to the media data
        Try
            mediastream.Position = mediafileheader.mediaoffset
        Catch ex As Exception
            writer.CloseFile()
            Return -1
        End Try

        result = 0
        Dim fullheader(27) As Byte
        For c1 = 0 To mediafileheader.samplecount - 1

            ' read the full header
            If (Not FileHelper.FileRead(mediastream, -1, MediaSample.HEADERSIZE, fullheader, 0)) Then
                result = -1
                Exit For
            End If

            ' get the sample from the header
            Dim sample As MediaSample = MediaSample.FromHeader(fullheader, SAMPLEMEDIATYPE.ANY, True, True)
            ' encryptsize covers the header plus payload; anything smaller than a header cannot be
            ' a sample.
            If (sample Is Nothing) OrElse (sample.encryptsize < MediaSample.HEADERSIZE) Then
                result = -1
                Exit For
            End If

            ' get the encrypted data
            If (Not FileHelper.FileRead(mediastream, -1, (sample.encryptsize - MediaSample.HEADERSIZE), sample.samplebuffer, MediaSample.HEADERSIZE)) Then
                result = -1
                Exit For
            End If

            ' write the sample
            result = writer.WriteSample(sample)

            ' callback alert
            If (callback IsNot Nothing) Then callback.Invoke((c1 + 1) / mediafileheader.samplecount)  ' if we are here result should be valid

            ' check write result
            If (result < 0) Then Exit For

        Next

        ' close the output writer
        writer.CloseFile()

        Return result

    End Function

    ''' <summary>
    ''' Returns 0 on success, -1 on open, truncate or write failure, -2 when hashing fails and -3
    ''' when CMS signing fails. An existing signature is cut off first, so re-signing replaces it.
    ''' LoadHeader closes its stream before the file is reopened for exclusive write.
    ''' </summary>
    Public Function SignFile(ByVal filename As String, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate2, _
                             ByVal includeoption As System.Security.Cryptography.X509Certificates.X509IncludeOption, ByVal callback As Action(Of Double)) As Integer
        ' Signs a file (overwrites the file), PRECONDITION: file should not be signed

        Dim header As GALVEFENFileHeader = LoadHeader(filename)
        If (header Is Nothing) Then Return -1

        ' Overwrite the existing file 
        Try
            mediastream = New FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
        Catch ex As Exception
            Return -1
        End Try

        ' truncate the file if necessary
        If (header.signatureoffset > 0) Then
            Dim truncatefail As Boolean
            Try
                mediastream.SetLength(header.signatureoffset)
            Catch ex As Exception
                truncatefail = True
            End Try
            If (truncatefail) Then
                safestreamclose(mediastream)
                Return -1
            Else
                header.filesize = header.signatureoffset
            End If
        End If

        ' SHA1 the entire file (without the signature)
        Dim fileoffset As Integer = ATSHEADERSIZE
        Dim filesize As Long = header.filesize - fileoffset
        Dim confirmstream As Stream = Nothing
        Dim hasher As New Security.Cryptography.SHA1CryptoServiceProvider
        Dim filehash() As Byte = HashHelper.HashStream(mediastream, confirmstream, hasher, fileoffset, filesize, callback, Nothing)
        hasher.Clear()

        If (filehash Is Nothing) Then
            ' file already the siganture or read error
            safestreamclose(confirmstream)
            safestreamclose(mediastream)
            Return -2
        End If

        ' copy the hashvalue into a inner CMS buffer
        Dim content As New Security.Cryptography.Pkcs.ContentInfo(filehash)
        Dim cms As New Security.Cryptography.Pkcs.SignedCms(content)
        Dim signer As New Security.Cryptography.Pkcs.CmsSigner(certificate)
        signer.IncludeOption = includeoption

        ' Sign the CMS
        Dim reslt As Boolean
        Try
            cms.ComputeSignature(signer, False)
        Catch ex As Exception
            reslt = True
        End Try

        If (reslt) Then
            safestreamclose(confirmstream)
            safestreamclose(mediastream)
            Return -3
        End If

        ' prepare for file output
        Dim buffer() As Byte = cms.Encode
        Try

            ' Append the signature to the end of the file
            mediastream.Seek(0, SeekOrigin.End)
            header.signatureoffset = mediastream.Position
            mediastream.Write(buffer, 0, buffer.Length)

            ' patch the signature offset address
            mediastream.Seek(8, SeekOrigin.Begin)
            mediastream.Write(BitConverter.GetBytes(header.signatureoffset), 0, 8)

        Catch ex As Exception
            reslt = True
        End Try

        safestreamclose(confirmstream)
        safestreamclose(mediastream)

        Return If(reslt, -1, 0)

    End Function

    ''' <summary>
    ''' Lists the device ids of layout slots with a non-zero device and the requested content value,
    ''' in slot order.
    ''' </summary>
    Public Function GetHeaderDeviceList(ByVal fileheader As GALVEFENFileHeader, ByVal content As Integer) As List(Of Short)
        Dim list As New List(Of Short)
        For c1 = 0 To fileheader.layoutdevicemap.Length - 1
            If (fileheader.layoutdevicemap(c1) > 0) AndAlso (fileheader.layoutcontentmap(c1) = content) Then
                Call list.Add(fileheader.layoutdevicemap(c1))
            End If
        Next
        Return list
    End Function

    ''' <summary>
    ''' A zero replaytimestamp is treated as nothing loaded. Otherwise playback wraps when it is
    ''' already past the end in the requested direction. Forward restarts at the first timestamp
    ''' with all cursors at -1; reverse restarts at the last with cursors past the end. Right after
    ''' loading, the cursor sits one tick before the first timestamp, so Play(-1) starts from the
    ''' end.
    ''' </summary>
    Public Sub Play(ByVal direction As Integer)
        ' Call this function from the UI

        clocktimer.Enabled = True
        clockenabled = True

        replayhandle.WaitOne()

        If (replaytimestamp = 0) Then
            replayhandle.Set()
            Exit Sub
        End If

        If (replaytimestamp > replaylasttimestamp) AndAlso (direction = 1) Then
            For c1 = 0 To enginecount - 1
                videoreplayindices(c1) = -1
                audioreplayindices(c1) = -1
            Next
            replaytimestamp = replayfirsttimestamp
        End If
        If (replaytimestamp < replayfirsttimestamp) AndAlso (direction = -1) Then
            For c1 = 0 To enginecount - 1
                videoreplayindices(c1) = mainvideoindexsize(c1)
                audioreplayindices(c1) = mainaudioindexsize(c1)
            Next
            replaytimestamp = replaylasttimestamp
        End If

        replaydirection = direction
        ' Rebases the clock on the current time so elapsed time before this call is not counted.
        ' The synchronous sync then loads the first frames before the timer starts.
        resetreferencetimes()
        synchronizevideo(replaytimestamp, -1, True)

        replayhandle.Set()

        ' The invoker is registered only when paused, so Play while already playing just changes
        ' direction.
        If (replaypaused) Then
            ' Start the media timer
            replaypaused = False
            mediacontext = mediatimer.RegisterMediaInvoker2(Nothing, New MainMediaTimer.MediaMethodInvoker(AddressOf mediainvoker), Nothing, True)
        End If

    End Sub

    ''' <summary>
    ''' Rebasing keeps the replay time continuous. For example, going from 1/1 to 2/1 doubles the
    ''' rate from now on without jumping.
    ''' </summary>
    Public Sub ChangeSpeed(ByVal numerator As Integer, ByVal denominator As Integer)

        replayhandle.WaitOne()
        replayspeednumerator = numerator
        replayspeeddenominator = denominator
        resetreferencetimes()
        replayhandle.Set()

    End Sub

    ''' <summary>
    ''' replaypaused is set under the lock first, so any invoker tick that runs before
    ''' unregistration returns immediately.
    ''' </summary>
    Public Sub Pause()
        ' Call this function from the UI

        replayhandle.WaitOne()

        If (replaypaused) Then
            replayhandle.Set()
            Exit Sub
        End If

        replaypaused = True
        replaywaitingforpause = False
        replayhandle.Set()

        mediatimer.UnregisterMediaInvoker2(mediacontext)

    End Sub

    ''' <summary>
    ''' Linear position in the replay range; for example, first 1000, last 3000 and current 1500
    ''' give 0.25.
    ''' </summary>
    Public Function GetProgress() As Double
        ' Gets the progress of the replay from 0.0-1.0

        replayhandle.WaitOne()

        If (replaytimestamp <= replayfirsttimestamp) Then
            GetProgress = 0
        ElseIf (replaytimestamp >= replaylasttimestamp) Then
            GetProgress = 1
        Else : GetProgress = (replaytimestamp - replayfirsttimestamp) / (replaylasttimestamp - replayfirsttimestamp)
        End If

        replayhandle.Set()

    End Function

    ''' <summary>
    ''' Maps 0.0 to 1.0 onto the timestamp range, clamps it, and seeks all streams, including detail
    ''' filtering.
    ''' </summary>
    Public Sub SeekProgress(ByVal progress As Double)
        ' Sets the progress of the replay from 0.0-1.0, this method will not resync audio

        replayhandle.WaitOne()
        Dim timestamp As Long = CLng((replaylasttimestamp - replayfirsttimestamp) * progress) + replayfirsttimestamp
        If (timestamp > replaylasttimestamp) Then timestamp = replaylasttimestamp
        If (timestamp < replayfirsttimestamp) Then timestamp = replayfirsttimestamp
        seekcore(timestamp, -1)
        replayhandle.Set()

    End Sub

    ''' <summary>
    ''' Returns the key sample at or after the given progress for one stream without moving any
    ''' replay cursor. The stream is the selected one, or else the first layout slot with content 0.
    ''' Returns Nothing when no stream qualifies, when the stream is transaction text, when no key
    ''' sample follows, or when the read fails.
    ''' </summary>
    Public Function GetProgressSample(ByVal progress As Double) As MediaSample
        ' Used to sync a specific window for the SeekProgress function without actually changing the current video index

        ' Post the progress
        replayhandle.WaitOne()

        If (progressindex = -1) Then
            For c1 = 0 To mediafileheader.layoutmode - 1
                Dim contentid As Integer
                If (mediafileheader.multiplemode = 0) Then
                    contentid = If(mediafileheader.isothercontent, 1, 0)
                Else : contentid = mediafileheader.layoutcontentmap(c1)
                End If
                If (contentid <= 0) Then
                    progressindex = GetInternalIndex(c1)
                    If (progressindex > -1) Then Exit For
                End If
            Next
        End If
        If (progressindex = -1) Then
            replayhandle.Set()
            Return Nothing
        End If

        Dim timestamp As Long = CLng((replaylasttimestamp - replayfirsttimestamp) * progress) + replayfirsttimestamp
        If (timestamp > replaylasttimestamp) Then timestamp = replaylasttimestamp
        If (timestamp < replayfirsttimestamp) Then timestamp = replayfirsttimestamp
        ' Floor lookup. With axis 100, 200, 300 and timestamp 250, BinarySearch returns the
        ' complement of 2, and Not minus 1 gives index 1 (time 200). A timestamp below 100 gives
        ' -1, which is clamped to 0.
        Dim index As Integer = Array.BinarySearch(mainvideoabsoluteaxis(progressindex), timestamp)
        If (index < 0) Then index = (Not index) - 1
        If (index < 0) Then index = 0
        If (index >= mainvideoindexsize(progressindex)) Then index = mainvideoindexsize(progressindex) - 1
        Dim subtype As Short = mainvideosubtypeaxis(progressindex)(index)
        If (subtype = 200) Then
            replayhandle.Set()
            Return Nothing
        End If

        Dim iskeyframe As Boolean = True
        If (Not MediaSample.IsKey(subtype)) Then
            iskeyframe = False
            While (index < mainvideoindexsize(progressindex) - 1)
                index += 1
                subtype = mainvideosubtypeaxis(progressindex)(index)
                If (MediaSample.IsKey(subtype)) Then
                    iskeyframe = True
                    Exit While
                End If
            End While
        End If

        Dim sampleformargs As MediaSample = Nothing
        If (iskeyframe) Then
            ' We'll load a dummy argument
            Dim size As Integer = mainvideosizeaxis(progressindex)(index)
            Dim sampledata(size - 1) As Byte
            If (FileHelper.FileRead(mediastream, mainvideoprimaryindex(progressindex)(index), size, sampledata, 0)) Then
                sampleformargs = MediaSample.FromData(sampledata, True, False)
            End If
        End If

        replayhandle.Set()

        Return sampleformargs

    End Function
    ''' <summary>
    ''' An offset of exactly plus or minus 1 means a single-frame step on the selected stream; it is
    ''' allowed only while paused with a selection. Any other offset is a tick offset applied to the
    ''' replay clock and clamped to the range.
    ''' </summary>
    Public Function SeekRelative(ByVal timestampoffset As Long) As Boolean

        replayhandle.WaitOne()
        If (Math.Abs(timestampoffset) = 1) Then
            If (Not replaypaused) Then
                replayhandle.Set()
                Return False
            End If
            If (engineselectedindex = -1) Then
                replayhandle.Set()
                Return False
            End If
            replaydirection = Math.Sign(timestampoffset)
            If (timestampoffset < 0) Then : seekcore(engineselectedindex, False)
            Else : seekcore(engineselectedindex, True)
            End If
        Else
            Dim reptimestamp As Long = replaytimestamp + timestampoffset
            If (reptimestamp > replaylasttimestamp) Then reptimestamp = replaylasttimestamp
            If (reptimestamp < replayfirsttimestamp) Then reptimestamp = replayfirsttimestamp
            seekcore(reptimestamp, -1)
        End If

        replayhandle.Set()
        Return True

    End Function
    ''' <summary>
    ''' Only the upper bound of videoindex is checked. The return value is the sample's file offset,
    ''' and subtype and timestamp are returned ByRef.
    ''' </summary>
    Public Function GetVideoPosition(ByVal index As Integer, ByVal videoindex As Integer, ByRef videosubtype As Short, ByRef videotimestamp As Long) As Long
        ' This function gets the position of a given video sample

        If (videoindex > UBound(mainvideoprimaryindex(index))) Then
            Return -1
        End If
        videosubtype = mainvideosubtypeaxis(index)(videoindex)
        videotimestamp = mainvideoabsoluteaxis(index)(videoindex)

        Return mainvideoprimaryindex(index)(videoindex)

    End Function
    ''' <summary>
    ''' gaplimit is in milliseconds, since the tick difference is divided by 10000. For example,
    ''' 3,000,000 ticks apart is 300 ms, which exceeds a limit of 200 and returns -1. A gaplimit of
    ''' 0 disables the check.
    ''' </summary>
    Public Function GetAudioPosition(ByVal index As Integer, ByVal audioindex As Integer, ByVal videotimestamp As Long, ByVal gaplimit As Integer) As Long
        ' This function tries to match audio to video streams that do not have audio

        If (audioindex > UBound(mainaudioprimaryindex(index))) Then
            Return -1
        End If
        Dim audioposition As Long = mainaudioprimaryindex(index)(audioindex)
        If (gaplimit > 0) AndAlso (Math.Abs(mainaudioabsoluteaxis(index)(audioindex) - videotimestamp) \ 10000 > gaplimit) Then
            audioposition = -1
        End If

        Return audioposition

    End Function
    Public Function GetSignatureOffset() As Long
        Return mediafileheader.signatureoffset
    End Function

    ''' <summary>
    ''' index is a layout slot. It sets both the frame-step stream and the progress stream, and
    ''' returns -1 when no loaded stream maps to that slot.
    ''' </summary>
    Public Function SelectDeviceContent(ByVal index As Integer) As Integer
        replayhandle.WaitOne()
        Dim selectedindex As Integer = GetInternalIndex(index)
        engineselectedindex = selectedindex
        progressindex = selectedindex
        replayhandle.Set()
        Return selectedindex
    End Function
    Public Function GetSelectedIndex() As Integer
        Return engineselectedindex
    End Function
    ''' <summary>
    ''' Returns the content key of the selected stream, or 0 when nothing is selected.
    ''' </summary>
    Public Function GetSelectedDeviceContent() As Integer
        If (engineselectedindex = -1) Then
            Return 0
        Else : Return engineindexstore(engineselectedindex)
        End If
    End Function
    ''' <summary>
    ''' Looks up by content key rather than by layout slot, so it works for single-layout files too.
    ''' </summary>
    Public Function GetInternalIndex(ByVal deviceid As Short, ByVal content As Integer) As Integer
        Dim index As Integer
        If (Not enginedevicecontentstore.TryGetValue(MediaSample.GetContentKey(deviceid, content), index)) Then Return -1
        Return index
    End Function
    ''' <summary>
    ''' Returns the layout slot holding the given content key, or -1.
    ''' </summary>
    Public Function GetReplayIndex(ByVal key As Integer) As Integer
        Return Array.IndexOf(mediafileheader.layoutdevicecontentmap, key)
    End Function
    Public Function GetReplayIndex(ByVal deviceid As Short, ByVal content As Integer) As Integer
        Return Array.IndexOf(mediafileheader.layoutdevicecontentmap, MediaSample.GetContentKey(deviceid, content))
    End Function
    Public Function GetDetailDeviceContent() As Integer
        If (detailindex <= -1) Then Return -1
        Return enginemap(detailindex)
    End Function
    ''' <summary>
    ''' While a detail index is set, seekcore, synchronizevideo and synchronizeaudio skip every
    ''' stream except engineselectedindex.
    ''' </summary>
    Public Sub SetDetailDeviceContent(ByVal index As Integer)
        replayhandle.WaitOne()
        detailindex = GetInternalIndex(index)
        replayhandle.Set()
    End Sub
    ''' <summary>
    ''' With sync, the streams that were frozen are seeked to the current time, skipping the stream
    ''' that stayed live.
    ''' </summary>
    Public Sub ResetDetailDeviceContent(ByVal sync As Boolean)
        replayhandle.WaitOne()
        Dim oldindex As Integer = detailindex
        detailindex = -1
        If (sync) Then seekcore(replaytimestamp, oldindex)
        replayhandle.Set()
    End Sub
    Public Function GetDeviceContentCount() As Integer
        Return enginecount
    End Function

    Public Function GetReplayTimestamp() As Long
        replayhandle.WaitOne()
        Dim reptimestamp As Long = replaytimestamp
        replayhandle.Set()
        Return reptimestamp
    End Function

    ' IParser interface calls
    Public Function ParseFileSync(ByVal path As String, Optional ByVal trim As Integer = 0) As Boolean Implements IFileParser.ParseFileSync
        Return False
    End Function
    ''' <summary>
    ''' Accepts only single-layout, standard-content files, and verifies a signature when present.
    ''' It then indexes the file and prepares the decryptor, so GetNextSample can stream it.
    ''' </summary>
    Public Function ParseFileAsync(ByVal path As String) As Boolean Implements IFileParser.ParseFileAsync

        Dim fileheader As GALVEFENFileHeader = LoadHeader(path)
        If (fileheader Is Nothing) Then Return False

        If (fileheader.signaturedata IsNot Nothing) Then
            If (VerifySignature(fileheader, path, Nothing, Nothing) Is Nothing) Then Return False
        End If

        If ((fileheader.multiplemode > 0) OrElse (fileheader.isothercontent)) Then Return False
        If (Me.LoadFile(fileheader, path, enginekeys) < 0) Then Return False

        If (enginekeys(0).Length > 0) Then enginedecryptor = New MainCrypt(enginekeys(0), enginekeys(1), enginekeys(2))

        Return True

    End Function
    ''' <summary>
    ''' Merges the video and audio of internal stream 0 in timestamp order, and a tie goes to video.
    ''' For example, both next at 500 returns the video sample. At the end, on cancel or on a read
    ''' or decrypt failure it calls Reset and returns Nothing. An unparsable sample returns
    ''' MediaSample.Zero so the caller can continue.
    ''' </summary>
    Public Function GetNextSample(ByVal cancel As Boolean) As MediaSample Implements IFileParser.GetNextSample

        Dim relvideoindex As Boolean = (internalvideoindex < mainvideoindexsize(0))
        Dim relaudioindex As Boolean = (internalaudioindex < mainaudioindexsize(0))

        If (cancel) OrElse (Not relvideoindex AndAlso Not relaudioindex) Then
            Reset()
            Return Nothing
        End If

        Dim nextvideotimestamp As Long = If(relvideoindex, mainvideoabsoluteaxis(0)(internalvideoindex), Long.MaxValue)
        Dim nextaudiotimestamp As Long = If(relaudioindex, mainaudioabsoluteaxis(0)(internalaudioindex), Long.MaxValue)

        Dim samplesize As Integer
        Dim sampleoffset As Long
        If (relvideoindex AndAlso (nextvideotimestamp <= nextaudiotimestamp)) Then
            samplesize = mainvideosizeaxis(0)(internalvideoindex)
            sampleoffset = mainvideoprimaryindex(0)(internalvideoindex)
            internalvideoindex += 1
        Else
            samplesize = mainaudiosizeaxis(0)(internalaudioindex)
            sampleoffset = mainaudioprimaryindex(0)(internalaudioindex)
            internalaudioindex += 1
        End If

        Dim sampledata(samplesize - 1) As Byte
        If (Not FileHelper.FileRead(mediastream, sampleoffset, samplesize, sampledata, 0)) Then
            Reset()
            Return Nothing
        End If

        ' Pass the sample off to the sink
        Dim sample As MediaSample = MediaSample.FromData(sampledata, True, False)
        If (sample Is Nothing) Then Return MediaSample.Zero

        sample.deviceid = enginedeviceid
        ' Overwrites bytes 4 and 5 of the raw buffer with this engine's device id, so the buffer
        ' and the deviceid field agree.
        Buffer.BlockCopy(BitConverter.GetBytes(sample.deviceid), 0, sample.samplebuffer, 4, 2)

        If (sample.encryptionstatus > 0) Then
            If (enginedecryptor Is Nothing) Then
                Reset()
                Return Nothing
            End If
            ' A decrypted copy replaces the sample. Its size fields are set to the plain datasize,
            ' so later consumers see an unencrypted sample.
            Dim cryptsample As MediaSample = MediaSample.FromSample(sample)
            cryptsample.samplebuffer = enginedecryptor.DecryptSampleData(sample.samplebuffer, sample.encryptsize, sample.datasize)
            If (cryptsample.samplebuffer Is Nothing) Then
                Reset()
                Return Nothing
            End If
            cryptsample.encryptionstatus = 0
            cryptsample.encryptsize = sample.datasize
            sample = cryptsample
        End If

        Return sample

    End Function

    ' Private methods


    Private Function loadfilecore(ByVal fileheader As GALVEFENFileHeader, ByVal filename As String, ByVal keys()() As Byte, ByVal token As CounterToken) As Integer
        ' This file tries to pars the intire file to the last stream
        ' Also goes out and gets the MPEG extra data associated with each stream

        rootfilename = filename
        mediafileheader = fileheader
        mediafile = filename
        If (Not File.Exists(mediafile)) Then Return -1

        Try
            mediastream = New FileStream(mediafile, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Return -1
        End Try

        ' Parse and store info objects
        mediaencryptionstatus = 0
        Dim filelength As Long
        Try
            filelength = mediastream.Length
        Catch ex As Exception : filelength = 0
        End Try

        If (fileheader.mediaoffset >= filelength) Then
            safestreamclose(mediastream)
            Return -1
        End If

        Dim samplecount As Integer = mediafileheader.samplecount
        ' No more samples can exist than whole headers fit in the media area. For example, a
        ' 10,000-byte file with mediaoffset 16 allows 9984 divided by HEADERSIZE, and a larger
        ' declared count is lowered to it.
        Dim maxsamplecount As Long = (filelength - fileheader.mediaoffset) \ MediaSample.HEADERSIZE
        If (samplecount > maxsamplecount) Then samplecount = CInt(maxsamplecount)

        ' All per-stream arrays are recreated, which also clears mainaudiosynced so audio realigns
        ' after a reload.
        enginedevicecontentstore.Clear()
        engineindexstore.Clear()
        enginecount = 0
        ReDim mainvideoprimaryindex(MAXDEVICES - 1)
        ReDim mainvideoabsoluteaxis(MAXDEVICES - 1)
        ReDim mainvideorelativeaxis(MAXDEVICES - 1)
        ReDim mainvideosizeaxis(MAXDEVICES - 1)
        ReDim mainvideosubtypeaxis(MAXDEVICES - 1)
        ReDim mainvideoindexsize(MAXDEVICES - 1)
        ReDim maintransactcurrentid(MAXDEVICES - 1)
        ReDim maintransactcurrentlinedata(MAXDEVICES - 1)
        ReDim maintransactcurrenttimetextdata(MAXDEVICES - 1)
        ReDim maintransactcurrenttimestampdata(MAXDEVICES - 1)
        ReDim maintransactcurrentposition(MAXDEVICES - 1)
        ReDim mainaudioprimaryindex(MAXDEVICES - 1)
        ReDim mainaudioabsoluteaxis(MAXDEVICES - 1)
        ReDim mainaudiosizeaxis(MAXDEVICES - 1)
        ReDim mainaudioindexsize(MAXDEVICES - 1)
        ReDim mainaudiosynced(MAXDEVICES - 1)

        Dim subheader(27) As Byte
        Try
            mediastream.Seek(fileheader.mediaoffset, SeekOrigin.Begin)
        Catch ex As Exception
            safestreamclose(mediastream)
            Return -1
        End Try

        Dim headerdecrypted As Boolean

        Dim c1 As Integer

        Dim tempvideocounter(MAXDEVICES - 1) As Integer
        Dim tempaudiocounter(MAXDEVICES - 1) As Integer

        Do

            If (token?.IsSignalled()) Then
                safestreamclose(mediastream)
                Return -3
            End If

            ' Get the current position
            Dim currentoffset As Long
            Try
                currentoffset = mediastream.Position
            Catch ex As Exception
                Exit Do
            End Try

            ' Get the the full binary header
            If (Not FileHelper.FileRead(mediastream, -1, MediaSample.HEADERSIZE, subheader, 0)) Then Exit Do

            ' Extract the sample
            Dim sample As MediaSample = MediaSample.FromHeader(subheader, SAMPLEMEDIATYPE.NO, True, True)
            If (sample Is Nothing) Then Exit Do
            ' A sample must at least contain its header and must not extend past the end of the
            ' file; otherwise indexing stops and the samples found so far are kept.
            If (sample.encryptsize < MediaSample.HEADERSIZE) OrElse (sample.encryptsize > filelength - currentoffset) Then Exit Do

            ' Try to decrypt the header
            If (Not headerdecrypted) Then

                If (keys(0).Length > 0) Then
                    ' Read in the full header
                    sample = MediaSample.FromHeader(subheader, SAMPLEMEDIATYPE.ANY, True, True)
                    If (Not FileHelper.FileRead(mediastream, -1, sample.encryptsize - MediaSample.HEADERSIZE, sample.samplebuffer, MediaSample.HEADERSIZE)) Then
                        safestreamclose(mediastream)
                        Return -1
                    End If

                    ' Decrypt the data and check the metadata
                    If (sample.encryptionstatus <> 0) Then
                        Dim testcrypter As New MainCrypt(keys(0), keys(1), keys(2))
                        Dim decryptindata() As Byte = testcrypter.DecryptSampleData(sample.samplebuffer, sample.encryptsize, sample.datasize)
                        testcrypter.Close()
                        If (decryptindata Is Nothing) Then
                            safestreamclose(mediastream)
                            Return -2
                        End If
                        mediaencryptionstatus = sample.encryptionstatus
                    End If

                End If

                headerdecrypted = True
            End If

            ' Each new content key gets the next internal index, with arrays sized to the whole
            ' sample count and trimmed later. A 17th distinct stream stops indexing. When audio is
            ' not allowed, the audio arrays are empty.
            Dim devicecontentid As Integer = sample.GetContentKey()
            If (Not enginedevicecontentstore.ContainsKey(devicecontentid)) Then
                If (enginecount = MAXDEVICES) Then
                    Exit Do
                End If
                ReDim mainvideoprimaryindex(enginecount)(samplecount - 1)
                ReDim mainvideoabsoluteaxis(enginecount)(samplecount - 1)
                ReDim mainvideorelativeaxis(enginecount)(samplecount - 1)
                ReDim mainvideosizeaxis(enginecount)(samplecount - 1)
                ReDim mainvideosubtypeaxis(enginecount)(samplecount - 1)
                If (engineallowaudio) Then : ReDim mainaudioprimaryindex(enginecount)(samplecount - 1)
                Else : ReDim mainaudioprimaryindex(enginecount)(-1)
                End If
                If (engineallowaudio) Then : ReDim mainaudioabsoluteaxis(enginecount)(samplecount - 1)
                Else : ReDim mainaudioabsoluteaxis(enginecount)(-1)
                End If
                If (engineallowaudio) Then : ReDim mainaudiosizeaxis(enginecount)(samplecount - 1)
                Else : ReDim mainaudiosizeaxis(enginecount)(-1)
                End If
                enginedevicecontentstore.Add(devicecontentid, enginecount)
                engineindexstore.Add(enginecount, devicecontentid)
                enginecount += 1
            End If
            Dim index As Integer = enginedevicecontentstore(devicecontentid)

            ' Media type 0 is indexed as video with the subtype from header byte 2. Type 2 goes on
            ' the video axis with subtype 200, which seek and sync treat as transaction text. Type
            ' 1 is indexed as audio only when allowed, and any other type is counted but not
            ' indexed.
            If (sample.mediatype = 0) OrElse (sample.mediatype = 2) Then

                ' check to see if this is volume or horizontal type pointer
                mainvideoprimaryindex(index)(tempvideocounter(index)) = currentoffset
                mainvideoabsoluteaxis(index)(tempvideocounter(index)) = sample.absolutetimestamp
                mainvideorelativeaxis(index)(tempvideocounter(index)) = sample.relativetimestamp
                mainvideosizeaxis(index)(tempvideocounter(index)) = sample.encryptsize
                mainvideosubtypeaxis(index)(tempvideocounter(index)) = If(sample.mediatype = 0, subheader(2), CByte(200))
                tempvideocounter(index) += 1
            ElseIf (sample.mediatype = 1) AndAlso (engineallowaudio) Then
                mainaudioprimaryindex(index)(tempaudiocounter(index)) = currentoffset
                mainaudioabsoluteaxis(index)(tempaudiocounter(index)) = sample.absolutetimestamp
                mainaudiosizeaxis(index)(tempaudiocounter(index)) = sample.encryptsize
                tempaudiocounter(index) += 1
            End If

            ' c1 counts every sample parsed, indexed or not, against the capped sample count.
            c1 += 1
            If (c1 >= samplecount) Then Exit Do

            currentoffset += sample.encryptsize
            ' Indexing stops at the signature block when the file is signed, otherwise at the end
            ' of the file.
            If (mediafileheader.signatureoffset > 0) Then
                If (currentoffset >= mediafileheader.signatureoffset) Then Exit Do  ' players may use a unique last sample in the future
            Else
                If (currentoffset >= filelength) Then Exit Do
            End If

            Try
                mediastream.Seek(currentoffset, SeekOrigin.Begin)
            Catch ex As Exception
                Exit Do
            End Try

        Loop

        ' Every stream must have at least one video-axis sample, because later code reads element
        ' 0 of each video axis without checks.
        If (enginecount = 0) Then
            safestreamclose(mediastream)
            Return -1
        End If

        For c1 = 0 To enginecount - 1
            mainvideoindexsize(c1) = tempvideocounter(c1)
            mainaudioindexsize(c1) = tempaudiocounter(c1)

            If (mainvideoindexsize(c1) = 0) Then
                safestreamclose(mediastream)
                Return -1
            End If
        Next

        ' We have to match the first and last samples of all devices prior to the replay invoke, this will create a replay reference time only
        For c1 = 0 To enginecount - 1
            ReDim Preserve mainvideoprimaryindex(c1)(mainvideoindexsize(c1) - 1)
            ReDim Preserve mainvideoabsoluteaxis(c1)(mainvideoindexsize(c1) - 1)
            ReDim Preserve mainvideorelativeaxis(c1)(mainvideoindexsize(c1) - 1)
            ReDim Preserve mainvideosizeaxis(c1)(mainvideoindexsize(c1) - 1)
            ReDim Preserve mainvideosubtypeaxis(c1)(mainvideoindexsize(c1) - 1)
            ReDim Preserve mainaudioprimaryindex(c1)(mainaudioindexsize(c1) - 1)
            ReDim Preserve mainaudioabsoluteaxis(c1)(mainaudioindexsize(c1) - 1)
            ReDim Preserve mainaudiosizeaxis(c1)(mainaudioindexsize(c1) - 1)
            replayaudio(c1) = (mainaudioindexsize(c1) > 0)
        Next

        ' Get the timing and fill any blank spots
        replayfirsttimestamp = Long.MaxValue
        presentfirsttimestamp = Long.MaxValue
        replaylasttimestamp = 0
        presentlasttimestamp = 0
        For c1 = 0 To enginecount - 1
            If (mainvideoabsoluteaxis(c1)(0) < replayfirsttimestamp) Then replayfirsttimestamp = mainvideoabsoluteaxis(c1)(0)
            If (mainvideoabsoluteaxis(c1)(UBound(mainvideoabsoluteaxis(c1))) > replaylasttimestamp) Then replaylasttimestamp = mainvideoabsoluteaxis(c1)(UBound(mainvideoabsoluteaxis(c1)))
            If (UBound(mainaudioabsoluteaxis(c1)) > -1) AndAlso (mainaudioabsoluteaxis(c1)(UBound(mainaudioabsoluteaxis(c1))) > replaylasttimestamp) Then replaylasttimestamp = mainaudioabsoluteaxis(c1)(UBound(mainaudioabsoluteaxis(c1)))

            ' Relative values are compared by magnitude and then negated. When a stored relative
            ' timestamp is negative, its magnitude can then be clamped against these bounds in the
            ' clock handler.
            If (Math.Abs(mainvideorelativeaxis(c1)(0)) < Math.Abs(presentfirsttimestamp)) Then presentfirsttimestamp = mainvideorelativeaxis(c1)(0)
            If (Math.Abs(mainvideorelativeaxis(c1)(UBound(mainvideorelativeaxis(c1)))) > Math.Abs(presentlasttimestamp)) Then presentlasttimestamp = mainvideorelativeaxis(c1)(UBound(mainvideorelativeaxis(c1)))
        Next

        replayinitialtimestamp = replayfirsttimestamp
        replayfinaltimestamp = replaylasttimestamp
        ' Ticks are divided by 10000 to give milliseconds; for example, a 600,000,000-tick span
        ' gives 60,000.
        mediaduration = (replayfinaltimestamp - replayinitialtimestamp) \ 10000
        presentfirsttimestamp = -presentfirsttimestamp
        presentlasttimestamp = -presentlasttimestamp
        ' One tick before the first sample, so the first forward sync, whose catch-up test is
        ' at-or-after, loads sample 0.
        replaytimestamp = replayfirsttimestamp - 1

        For c1 = 0 To MAXDEVICES - 1
            videoreplayindices(c1) = -1
            audioreplayindices(c1) = -1
            videoloadindices(c1) = -1
            replaympegstatus(c1) = 0
        Next

        ReDim enginemap(enginecount - 1)
        ' In multiple-layout files each stream's content key is located in the layout. In
        ' single-layout files the map stays all zeros.
        If (mediafileheader.multiplemode <> 0) Then
            For Each enginekey As KeyValuePair(Of Integer, Integer) In enginedevicecontentstore

                Dim devicecontent As Integer = enginekey.Key
                Dim replayindex As Integer = Array.IndexOf(mediafileheader.layoutdevicecontentmap, devicecontent)
                enginemap(enginekey.Value) = replayindex

            Next
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Repositions every stream (except skipindex, and except non-selected streams in detail mode)
    ''' to time timestamp. Each video cursor goes to the floor sample, then forward to the next key
    ''' sample. A stream with no later key sample gets its cursor moved but nothing reloaded. The
    ''' method waits for all handlers, then sets the clock and rebases. Callers hold replayhandle.
    ''' </summary>
    Private Sub seekcore(ByVal timestamp As Long, ByVal skipindex As Integer)

        Dim waiter As New List(Of ManualResetEvent)(4)
        For c1 = 0 To enginecount - 1

            ' See if we can skip this device
            If (c1 = skipindex) Then Continue For
            If (detailindex > -1) AndAlso (engineselectedindex <> c1) Then Continue For

            ' Video
            Dim videoindex As Integer = Array.BinarySearch(mainvideoabsoluteaxis(c1), timestamp)
            If (videoindex < 0) Then videoindex = (Not videoindex) - 1
            If (videoindex < 0) Then videoindex = 0
            If (videoindex >= mainvideoindexsize(c1)) Then videoindex = mainvideoindexsize(c1) - 1
            Dim videosubtype As Short = mainvideosubtypeaxis(c1)(videoindex)
            Dim transactionstate As Boolean = (videosubtype = 200)
            Dim iskeyframe As Boolean
            ' Transaction samples count as key samples, so their floor entry is used directly.
            If (transactionstate) OrElse (MediaSample.IsKey(videosubtype)) Then
                iskeyframe = True
            Else
                iskeyframe = False
                While (videoindex < mainvideoindexsize(c1) - 1)
                    videoindex += 1
                    videosubtype = mainvideosubtypeaxis(c1)(videoindex)
                    If (MediaSample.IsKey(videosubtype)) Then
                        iskeyframe = True
                        Exit While
                    End If
                End While
            End If
            videoreplayindices(c1) = videoindex

            If (replayaudio(c1)) Then
                ' Audio
                Dim audioindex As Integer = Array.BinarySearch(mainaudioabsoluteaxis(c1), timestamp)
                If (audioindex < 0) Then audioindex = (Not audioindex) - 1
                If (audioindex < 0) Then audioindex = 0
                If (audioindex >= mainaudioindexsize(c1)) Then audioindex = mainaudioindexsize(c1) - 1
                audioreplayindices(c1) = audioindex
            End If

            If (Not iskeyframe) Then Continue For

            If (transactionstate) Then

                Dim keepcurrentid As Long = maintransactcurrentid(c1)
                Dim keepcurrentposition As Integer = maintransactcurrentposition(c1)

                loadtransactsample(c1)

                ' we are trying to re-sync the position
                If (maintransactcurrenttimestampdata(c1) IsNot Nothing) AndAlso (maintransactcurrenttimestampdata(c1).Length > 0) Then
                    Dim seekpos As Integer = Array.BinarySearch(maintransactcurrenttimestampdata(c1), timestamp)
                    If (seekpos < 0) Then seekpos = (Not seekpos) - 1
                    maintransactcurrentposition(c1) = seekpos
                End If

                ' only request a reload if the data will be different
                If (keepcurrentid <> maintransactcurrentid(c1)) OrElse (keepcurrentposition <> maintransactcurrentposition(c1)) Then
                    donehandles(c1).Reset()
                    waiter.Add(donehandles(c1))
                    RaiseEvent TransactSample(enginemap(c1), _
                                              maintransactcurrentid(c1), _
                                              maintransactcurrentlinedata(c1), _
                                              maintransactcurrenttimetextdata(c1), _
                                              maintransactcurrentposition(c1), _
                                              donehandles(c1), _
                                              asynctoken)
                End If

            Else
                donehandles(c1).Reset()
                waiter.Add(donehandles(c1))
                Me.loadvideosample(c1, donehandles(c1))
            End If

        Next

        ' Blocks until every raised handler has Set its done handle; the clock is updated only
        ' after all frames are delivered.
        waiter.ForEach(Sub(handle As ManualResetEvent) handle.WaitOne())

        ' Resync the clocks
        replaytimestamp = timestamp
        resetreferencetimes()

    End Sub

    ''' <summary>
    ''' Moves one stream by one displayable frame while paused. Forward goes to the next key sample,
    ''' transaction entry, or picture-level sample following its sequence-level key. Backward goes
    ''' to the previous key or transaction entry. The frame is loaded and awaited, the replay clock
    ''' is set to its time, and the other streams follow.
    ''' </summary>
    Private Sub seekcore(ByVal index As Integer, ByVal framestep As Boolean)
        ' This function seeks a key frame, or non-key frame for a single stream
        ' it is used while in a paused state and in response to single frame seeking

        Dim skeyframevideoindex As Integer = videoreplayindices(index)
        Dim videosubtype As Short
        If (framestep) Then

            ' Optimize the loop if we are just a fraction off
            If (replaympegstatus(index) = 0) AndAlso (videoloadindices(index) > -1) AndAlso (skeyframevideoindex = videoloadindices(index)) Then
                Dim samplevideosubtype As Short = mainvideosubtypeaxis(index)(videoloadindices(index))
                Dim transactionstate As Boolean = (videosubtype = 200)
                If (Not transactionstate) AndAlso (MediaSample.IsKey(samplevideosubtype)) Then

                    replaylastisamplesubtype(index) = samplevideosubtype
                    Select Case samplevideosubtype
                        Case SAMPLESUBTYPE.MPEG2SEQ, SAMPLESUBTYPE.MPEG4VO, SAMPLESUBTYPE.MPEG4M2V, SAMPLESUBTYPE.CDWSEQ
                            replaympegstatus(index) = 1
                    End Select

                End If
            End If

            Do
                ' At the last sample the cursor stays put and nothing is reloaded.
                If (skeyframevideoindex >= mainvideoindexsize(index) - 1) Then
                    videoreplayindices(index) = skeyframevideoindex
                    Exit Sub
                End If
                skeyframevideoindex += 1
                videosubtype = mainvideosubtypeaxis(index)(skeyframevideoindex)

                ' wether to exit the loop or not
                Dim transactionstate As Boolean = (videosubtype = 200)
                If (transactionstate) Then
                    replaylastisamplesubtype(index) = videosubtype
                    Exit Do
                End If
                If (MediaSample.IsKey(videosubtype)) Then
                    replaylastisamplesubtype(index) = videosubtype
                    Select Case videosubtype
                        Case SAMPLESUBTYPE.MPEG2SEQ, SAMPLESUBTYPE.MPEG4VO, SAMPLESUBTYPE.MPEG4M2V, SAMPLESUBTYPE.CDWSEQ
                            replaympegstatus(index) = 1
                    End Select
                    Exit Do
                End If
                If (replaympegstatus(index) = 1) Then
                    If (videosubtype = SAMPLESUBTYPE.MPEG2PIC) AndAlso (replaylastisamplesubtype(index) = SAMPLESUBTYPE.MPEG2SEQ) Then
                        Exit Do
                    End If

                    If (videosubtype = SAMPLESUBTYPE.MPEG4GOV) AndAlso (replaylastisamplesubtype(index) = SAMPLESUBTYPE.MPEG4VO) Then
                        Exit Do
                    End If

                    If (videosubtype = SAMPLESUBTYPE.MPEG4M2VGOP) AndAlso (replaylastisamplesubtype(index) = SAMPLESUBTYPE.MPEG4M2V) Then
                        Exit Do
                    End If

                    If (videosubtype = SAMPLESUBTYPE.CDWHEADER) AndAlso (replaylastisamplesubtype(index) = SAMPLESUBTYPE.CDWSEQ) Then
                        Exit Do
                    End If
                End If
            Loop

        Else

            ' Backward steps always land on full key samples, so MPEG mode is dropped.
            replaympegstatus(index) = 0
            Dim istate As Boolean
            Do
                If (skeyframevideoindex <= 0) Then
                    videoreplayindices(index) = skeyframevideoindex
                    Exit Sub
                End If
                skeyframevideoindex -= 1
                videosubtype = mainvideosubtypeaxis(index)(skeyframevideoindex)
                istate = (videosubtype = 200)
            Loop Until (istate OrElse MediaSample.IsKey(mainvideosubtypeaxis(index)(skeyframevideoindex)))

        End If

        videoreplayindices(index) = skeyframevideoindex
        replaytimestamp = mainvideoabsoluteaxis(index)(videoreplayindices(index))

        Dim skeyframevideotype As Boolean = (mainvideosubtypeaxis(index)(videoreplayindices(index)) = 200)
        If (skeyframevideotype) Then ' transaction data

            ' Keep the old id and position
            Dim keepcurrentid As Long = maintransactcurrentid(index)
            Dim keepcurrentposition As Integer = maintransactcurrentposition(index)

            ' load in the current transaction
            Me.loadtransactsample(index)

            If (maintransactcurrenttimestampdata(index) IsNot Nothing) AndAlso (maintransactcurrenttimestampdata(index).Length > 0) Then
                ' A frame step always restarts the transaction display at its first line.
                maintransactcurrentposition(index) = 0
            End If

            ' only request a reload if the data will be different
            If (keepcurrentid <> maintransactcurrentid(index)) OrElse (keepcurrentposition <> maintransactcurrentposition(index)) Then

                ' A private handle is used here instead of the shared donehandles, and the wait
                ' completes before other streams are synchronized.
                Dim handle As New ManualResetEvent(False)
                RaiseEvent TransactSample(enginemap(index), _
                                          maintransactcurrentid(index), _
                                          maintransactcurrentlinedata(index), _
                                          maintransactcurrenttimetextdata(index), _
                                          maintransactcurrentposition(index), _
                                          handle, _
                                          asynctoken)
                handle.WaitOne()

            End If

        Else
            ' video (non-transaction type)
            Dim handle As New ManualResetEvent(False)
            Me.loadvideosample(index, handle)
            handle.WaitOne()
        End If

        ' Forward smoothing is off, so every other stream jumps straight to its key sample for the
        ' new time.
        synchronizevideo(replaytimestamp, index, False)   'resync other video and audio streams

    End Sub
    ''' <summary>
    ''' Rebase point. mediainvoker computes the replay time as this anchor plus scaled elapsed ticks
    ''' since it. The overflow count restarts because the anchor is taken from the raw counter now.
    ''' </summary>
    Private Sub resetreferencetimes()
        ' Take the cached systime and replaytime and reference times
        referenceabsolutetimestamp = replaytimestamp
        referencerelativetimestamp = globaltimer.GetTimeGetTime * 10000

        ' set all the overflow consumers to 0 (override nescessary during seeking)
        replaytimeoverflow = 0
    End Sub
    ''' <summary>
    ''' The millisecond counter times 10000 gives ticks. A result below the anchor means the 32-bit
    ''' counter wrapped, so the wrap span is added. For example, with the anchor taken near
    ''' 4,294,967,000 ms, a later reading of 500 ms gives 5,000,000 ticks, which is below the
    ''' anchor, so one wrap is added.
    ''' </summary>
    Private Function getrelativetimestamp() As Long
        ' We use the album technique here http://stackoverflow.com/questions/1088472/algorithm-to-track-timegettime-overflows
        Dim absstamp As Long = globaltimer.GetTimeGetTime
        Dim relstamp As Long = replaytimeoverflow * MAXDWORDSTAMP + absstamp * CLng(10000)
        If (relstamp < referencerelativetimestamp) Then
            replaytimeoverflow += 1
            relstamp += MAXDWORDSTAMP
        End If
        Return relstamp
    End Function

    Private Sub mediainvoker()
        ' This function is called every 2ms from the media object

        replayhandle.WaitOne()

        If (replaypaused OrElse replaywaitingforpause) Then
            replayhandle.Set()
            Exit Sub
        End If

        ' Get the media timer
        Dim relativetimestamp As Long = getrelativetimestamp()
        ' For example, an anchor of 1,000,000,000, 20,000 elapsed ticks (2 ms), forward direction
        ' and speed 2/1 give 1,000,040,000. Integer division applies after scaling, so 1/4 speed
        ' truncates sub-tick remainders.
        replaytimestamp = referenceabsolutetimestamp + ((relativetimestamp - referencerelativetimestamp) * replaydirection * replayspeednumerator) \ replayspeeddenominator

        Dim flagpause As Integer
        If (replaydirection = -1) AndAlso (replaytimestamp < replayfirsttimestamp) Then
            flagpause = -1
        ElseIf (replaydirection = 1) AndAlso (replaytimestamp > replaylasttimestamp) Then
            flagpause = 1
        End If

        ' The streams are still synchronized at the overshooting time, so the last frames are
        ' delivered before playback stops.
        synchronizevideo(replaytimestamp, -1, True)
        synchronizeaudio(replaytimestamp)
        If (flagpause <> 0) Then replaywaitingforpause = True
        replayhandle.Set()

        ' Raised after releasing the lock, so a handler can call Pause, which takes replayhandle.
        If (flagpause <> 0) Then RaiseEvent Paused(flagpause)

    End Sub
    ''' <summary>
    ''' Brings each stream's video cursor to the current time and loads changed frames, then waits
    ''' for all handlers. Forward, it advances to the first qualifying sample at or after timestamp,
    ''' strictly after for transactions. Reverse, it moves back to the latest key or transaction
    ''' sample at or before timestamp, or -1.
    ''' </summary>
    Private Sub synchronizevideo(ByVal timestamp As Long, ByVal skipindex As Integer, ByVal usesmoothingoptimization As Boolean)
        ' This function loads in fresh video controls

        ' Figure out the next key frame for non-live sources
        Dim waiter As New List(Of ManualResetEvent)(4)

        For c1 = 0 To enginecount - 1

            If (c1 = skipindex) Then Continue For
            If (detailindex > -1) AndAlso (engineselectedindex <> c1) Then Continue For

            Dim videoindex As Integer = videoreplayindices(c1)
            ' A stream is treated as transaction text if its first sample is; loadfilecore keeps
            ' each content key as one stream.
            Dim istransaction As Boolean = (mainvideosubtypeaxis(c1)(0) = 200)

            If (replaydirection = 1) Then

                If (videoindex = -1) Then videoindex = 0

                Do

                    ' Check to see if we are at the end of the axis
                    If (videoindex = mainvideoindexsize(c1)) Then
                        videoreplayindices(c1) = videoindex
                        Exit Do
                    End If

                    Dim catchup As Boolean
                    If (istransaction) Then : catchup = (mainvideoabsoluteaxis(c1)(videoindex) > timestamp)
                    Else : catchup = (mainvideoabsoluteaxis(c1)(videoindex) >= timestamp)
                    End If

                    If (catchup) Then

                        Dim subtype As Short = mainvideosubtypeaxis(c1)(videoindex)

                        ' Wether to exit the loop or not
                        If (istransaction) Then
                            replaylastisamplesubtype(c1) = subtype
                            Exit Do
                        End If
                        If (MediaSample.IsKey(subtype)) Then
                            replaylastisamplesubtype(c1) = subtype
                            Select Case subtype
                                Case SAMPLESUBTYPE.MPEG2SEQ, SAMPLESUBTYPE.MPEG4VO, SAMPLESUBTYPE.MPEG4M2V, SAMPLESUBTYPE.CDWSEQ
                                    replaympegstatus(c1) = 1
                            End Select
                            Exit Do
                        End If
                        If (replaympegstatus(c1) = 1) Then
                            If (subtype = SAMPLESUBTYPE.MPEG2PIC) AndAlso (replaylastisamplesubtype(c1) = SAMPLESUBTYPE.MPEG2SEQ) Then
                                Exit Do
                            End If

                            If (subtype = SAMPLESUBTYPE.MPEG4GOV) AndAlso (replaylastisamplesubtype(c1) = SAMPLESUBTYPE.MPEG4VO) Then
                                Exit Do
                            End If

                            If (subtype = SAMPLESUBTYPE.MPEG4M2VGOP) AndAlso (replaylastisamplesubtype(c1) = SAMPLESUBTYPE.MPEG4M2V) Then
                                Exit Do
                            End If

                            If (subtype = SAMPLESUBTYPE.CDWHEADER) AndAlso (replaylastisamplesubtype(c1) = SAMPLESUBTYPE.CDWSEQ) Then
                                Exit Do
                            End If

                        End If
                    End If

                    videoindex += 1
                    ' A jump of more than one sample drops MPEG mode, so picture-level stops are
                    ' only used for consecutive samples.
                    If (videoindex - videoreplayindices(c1) > 1) Then replaympegstatus(c1) = 0

                Loop Until (usesmoothingoptimization) AndAlso (replayspeednumerator = 1) AndAlso (replayspeeddenominator = 1) AndAlso (replaympegstatus(c1) = 1)

                ' Check for end
                If (videoindex = mainvideoindexsize(c1)) Then
                    videoreplayindices(c1) = videoindex
                    Continue For
                End If

                ' apparently there is an edge triggering issue for hieristic based seeks
                If (istransaction) AndAlso (videoindex > 0) Then videoindex -= 1

            End If

            If (replaydirection = -1) Then

                replaympegstatus(c1) = 0

                ' Check for the end
                If (videoindex = mainvideoindexsize(c1)) Then videoindex = mainvideoindexsize(c1) - 1

                Do
                    If (videoindex = -1) Then
                        videoreplayindices(c1) = videoindex
                        Continue For
                    End If
                    If (mainvideoabsoluteaxis(c1)(videoindex) <= timestamp) Then
                        Dim subtype As Short = mainvideosubtypeaxis(c1)(videoindex)
                        If (istransaction) OrElse (MediaSample.IsKey(subtype)) Then Exit Do
                    End If
                    videoindex -= 1
                Loop

            End If

            ' A transaction reloads only when its index moved. The line position is then
            ' recomputed, and an event is raised only if the id or position changed.
            If (istransaction) Then

                Dim keepcurrentid As Long = maintransactcurrentid(c1)
                Dim keepcurrentposition As Integer = maintransactcurrentposition(c1)

                ' load in the transaction if the index moved
                If (videoindex <> videoreplayindices(c1)) Then
                    videoreplayindices(c1) = videoindex
                    loadtransactsample(c1)
                End If

                ' we are trying to re-sync the position
                If (maintransactcurrenttimestampdata(c1) IsNot Nothing) AndAlso (maintransactcurrenttimestampdata(c1).Length > 0) Then
                    Dim seekpos As Integer = Array.BinarySearch(maintransactcurrenttimestampdata(c1), timestamp)
                    If (seekpos < 0) Then seekpos = (Not seekpos) - 1
                    maintransactcurrentposition(c1) = seekpos
                End If

                ' only request a reload if the data will be different
                If (keepcurrentid <> maintransactcurrentid(c1)) OrElse (keepcurrentposition <> maintransactcurrentposition(c1)) Then
                    donehandles(c1).Reset()
                    waiter.Add(donehandles(c1))
                    RaiseEvent TransactSample(enginemap(c1), _
                                              maintransactcurrentid(c1), _
                                              maintransactcurrentlinedata(c1), _
                                              maintransactcurrenttimetextdata(c1), _
                                              maintransactcurrentposition(c1), _
                                              donehandles(c1), _
                                              asynctoken)
                End If

            ElseIf (videoindex <> videoreplayindices(c1)) Then
                ' video (non-transaction type)

                videoreplayindices(c1) = videoindex
                donehandles(c1).Reset()
                waiter.Add(donehandles(c1))
                loadvideosample(c1, donehandles(c1))

            End If

        Next

        waiter.ForEach(Sub(handle As ManualResetEvent) handle.WaitOne())

        ' Only allowed if we have a main video and we are going forward
        If (skipindex > -1) Then Exit Sub
        If (engineselectedindex = -1) Then Exit Sub
        If (videoreplayindices(engineselectedindex) = -1) Then Exit Sub
        If (videoreplayindices(engineselectedindex) > UBound(mainvideoabsoluteaxis(engineselectedindex))) Then Exit Sub
        If (mainvideosubtypeaxis(engineselectedindex)(0) >= 200) Then Exit Sub  'not relied on for appevents

        ' certain devices will skip if unsynchronized (to prevent out of memory)
        Dim nextvideotimestamp As Long = mainvideoabsoluteaxis(engineselectedindex)(videoreplayindices(engineselectedindex))
        If (Math.Abs(nextvideotimestamp - timestamp) < AUTOSKIPVALUE) Then Exit Sub
        seekcore(nextvideotimestamp, -1)

    End Sub

    ''' <summary>
    ''' Reads the sample at the stream's replay cursor, records it as loaded, and makes its relative
    ''' timestamp the presentation time. The done handle is Set on read or parse failure so waiters
    ''' never block.
    ''' </summary>
    Private Sub loadvideosample(ByVal index As Integer, ByVal donehandle As ManualResetEvent)
        ' This function loads the next available frame for media playback, it also sets the presentation timestamp
        ' Set the timestamp and load the array as a block

        Dim samplesize As Integer = mainvideosizeaxis(index)(videoreplayindices(index))
        Dim sampledata(samplesize - 1) As Byte
        If (Not FileHelper.FileRead(mediastream, mainvideoprimaryindex(index)(videoreplayindices(index)), samplesize, sampledata, 0)) Then
            donehandle.Set()
            Exit Sub
        End If

        videoloadindices(index) = videoreplayindices(index)
        presenttimestamp = mainvideorelativeaxis(index)(videoreplayindices(index))

        ' Pass the sample off to the sink
        Dim sample As MediaSample = MediaSample.FromData(sampledata, True, False)
        If (sample IsNot Nothing) Then
            RaiseEvent VideoSample(enginemap(index), sample, donehandle)
        Else
            donehandle.Set()
        End If

    End Sub
    ''' <summary>
    ''' Reads and, if needed, decrypts the transaction sample at the cursor. The payload text is the
    ''' id before the first "|", then line sets. The first set is skipped and each later set splits
    ''' into a time and a text. Any failure returns early and leaves the previous transaction state
    ''' unchanged, so callers see no change and raise no event.
    ''' </summary>
    Private Sub loadtransactsample(ByVal index As Integer)
        ' Gets the header info transaction associated with the current video index

        Dim samplesize As Integer = mainvideosizeaxis(index)(videoreplayindices(index))
        Dim sampledata(samplesize - 1) As Byte
        If (Not FileHelper.FileRead(mediastream, mainvideoprimaryindex(index)(videoreplayindices(index)), samplesize, sampledata, 0)) Then Exit Sub
        videoloadindices(index) = videoreplayindices(index)
        Dim sample As MediaSample = MediaSample.FromData(sampledata, True, True)
        If (sample Is Nothing) Then Exit Sub

        If (sample.encryptionstatus > 0) Then
            If (enginedecryptor Is Nothing) Then Exit Sub
            Dim decryptdata() As Byte = enginedecryptor.DecryptSampleData(sample.samplebuffer, sample.encryptsize, sample.datasize)
            If (decryptdata Is Nothing) Then Exit Sub
            sample.encryptionstatus = 0
            sample.samplebuffer = decryptdata
            sample.encryptsize = sample.datasize
        End If

        ' translate the items
        Dim subparts() As String = Text.Encoding.UTF8.GetString(sample.samplebuffer, MediaSample.HEADERSIZE, sample.datasize - MediaSample.HEADERSIZE).Split(New Char() {"|"c}, 2)
        If (subparts.Length < 2) Then Exit Sub

        Dim id As Long
        If (Not Long.TryParse(subparts(0), id)) OrElse (id < 1) Then Exit Sub

        Dim linesets() As String = StringHelper.SafeSplit(1, subparts(1))
        Dim linetext As New Text.StringBuilder
        Dim timetext As New Text.StringBuilder
        Dim timearray As New List(Of Long)
        For c1 = 1 To linesets.Length - 1
            Dim subsets() As String = StringHelper.SafeSplit(0, linesets(c1))
            linetext.Append(subsets(1) & vbCrLf)
            timetext.Append(subsets(0) & ",")
            timearray.Add(Converter.ToLong(subsets(0), True))
        Next

        maintransactcurrentid(index) = id
        maintransactcurrentlinedata(index) = linetext.ToString
        maintransactcurrenttimetextdata(index) = timetext.ToString
        maintransactcurrenttimestampdata(index) = timearray.ToArray

    End Sub

    ''' <summary>
    ''' On the first pass after a load each audio cursor only jumps to the floor sample. Afterwards,
    ''' forward playback walks the cursor to the first sample at or after the clock. Only the
    ''' selected stream at 1x emits the passed samples; other streams, other speeds and reverse
    ''' playback just move the cursor.
    ''' </summary>
    Private Sub synchronizeaudio(ByVal timestamp As Long)
        ' Loads in fresh audio controls, including an audio synchronization test

        For c1 = 0 To enginecount - 1

            If (Not replayaudio(c1)) Then Continue For
            If (detailindex > -1) AndAlso (engineselectedindex <> c1) Then Continue For

            If (Not mainaudiosynced(c1)) Then
                mainaudiosynced(c1) = True
                Dim syncindex As Integer = Array.BinarySearch(mainaudioabsoluteaxis(c1), timestamp)
                If (syncindex < 0) Then syncindex = (Not syncindex) - 1
                If (syncindex < 0) Then syncindex = 0
                If (syncindex >= mainaudioindexsize(c1)) Then syncindex = mainaudioindexsize(c1) - 1
                audioreplayindices(c1) = syncindex
                Continue For
            End If

            Dim audioindex As Integer = audioreplayindices(c1)
            If (replaydirection = 1) Then ' Forward playback

                If (audioindex = -1) Then audioindex = 0

                Dim resyncing As Integer
                Do

                    ' Check for end-of-file
                    If (audioindex = mainaudioindexsize(c1)) Then
                        audioreplayindices(c1) = audioindex
                        Exit Do
                    End If

                    ' Ignore any bogus data, look for error resets 
                    If (audioindex > audioreplayindices(c1)) Then

                        ' Paramters
                        Dim samplesize As Integer = mainaudiosizeaxis(c1)(audioindex)
                        If (replayspeednumerator <> 1) OrElse (replayspeeddenominator <> 1) OrElse (c1 <> engineselectedindex) Then GoTo 1

                        ' Reads the sample into a buffer
                        Dim sampledata(samplesize - 1) As Byte
                        If (Not FileHelper.FileRead(mediastream, mainaudioprimaryindex(c1)(audioindex), samplesize, sampledata, 0)) Then Continue For

                        Dim audiosample As MediaSample = MediaSample.FromData(sampledata, False, False)
                        If (audiosample Is Nothing) Then GoTo 1

                        ' The first sample read in a pass decides the whole pass. If the clock is
                        ' more than 140 ms ahead of it, for example 2,000,000 ticks (200 ms), the
                        ' pass skips its samples; otherwise they are emitted.
                        Dim timediff As Long = timestamp - audiosample.absolutetimestamp
                        If (resyncing = 0) Then : resyncing = If(timediff > AUDIORESETINTERVAL, 1, -1)
                        End If
                        If (resyncing > -1) Then GoTo 1

                        ' Audio is reported under the selected stream's layout slot.
                        RaiseEvent AudioSample(enginemap(engineselectedindex), audiosample)

                    End If

1:                  If (mainaudioabsoluteaxis(c1)(audioindex) >= timestamp) Then Exit Do
                    audioindex += 1
                Loop

            End If

            If (replaydirection = -1) Then ' Reverse playback

                If (audioindex = mainaudioindexsize(c1)) Then audioindex = mainaudioindexsize(c1) - 1
                Do
                    If (audioindex = -1) Then
                        audioreplayindices(c1) = audioindex
                        Exit Do
                    End If
                    If (mainaudioabsoluteaxis(c1)(audioindex) <= timestamp) Then Exit Do
                    audioindex -= 1
                Loop

            End If

            audioreplayindices(c1) = audioindex

        Next

    End Sub
    ''' <summary>
    ''' Runs on the host thread every 30 ms while enabled. The 64-bit stamps are read with
    ''' Interlocked.Read because the media thread writes them. The presentation date falls back to
    ''' FAKEPRESENTATIONTIME unless the presentation stamp is negative.
    ''' </summary>
    Private Sub clocktimerelapsedhandler(ByVal sender As Object, ByVal e As EventArgs)
        ' This function Is triggered by a timer on the GUI thread which Is used to eliminate threading problems

        If (clockenabled = False) Then Exit Sub

        ' Calculate the relative values
        Dim systemtimestamp As Long = Interlocked.Read(replaytimestamp)
        Dim systempresentstamp As Long = Interlocked.Read(presenttimestamp)
        If (systemtimestamp < replayfirsttimestamp) Then systemtimestamp = replayfirsttimestamp
        If (systemtimestamp > replaylasttimestamp) Then systemtimestamp = replaylasttimestamp
        Dim systemdate As Date = Date.FromFileTimeUtc(systemtimestamp).ToLocalTime
        Dim mediadate As Date = FAKEPRESENTATIONTIME
        If (systempresentstamp < 0) Then
            systempresentstamp *= -1
            If (systempresentstamp < presentfirsttimestamp) Then systempresentstamp = presentfirsttimestamp
            If (systempresentstamp > presentlasttimestamp) Then systempresentstamp = presentlasttimestamp
            If (systempresentstamp > 0) Then mediadate = Date.FromFileTimeUtc(systempresentstamp).ToLocalTime
        End If

        Dim progress As Integer
        If (replaylasttimestamp = replayfirsttimestamp) Then
            progress = 10000
        Else : progress = CInt((10000 * (systemtimestamp - replayfirsttimestamp)) / (replaylasttimestamp - replayfirsttimestamp))
        End If

        RaiseEvent SyncClock(systemtimestamp, systemdate, mediadate, progress)

    End Sub

    Private Sub safestreamclose(ByVal stream As Stream)
        ' This function just utilizes the TRY catch method to get rid of the input stream
        Try
            If (stream IsNot Nothing) Then stream.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads 16 device ids from bytes 0 to 31 and 16 content values from bytes 32 to 63. Device ids
    ''' outside 0 to 999 and content outside 0 to 1 become 0. An 18-byte V1 layout thus supplies 9
    ''' devices, and V1 and V2 layouts leave all content 0.
    ''' </summary>
    Private Function parselayoutdata(ByVal fileheader As GALVEFENFileHeader, ByVal layoutdata() As Byte) As Integer
        ' Gets the mapping for both the devices and content
        Dim devicecounter As Integer  ' should not exceed 12

        For c1 = 0 To 15
            Dim deviceid As Short = BitConverter.ToInt16(layoutdata, c1 * 2)
            Dim contentid As Integer = BitConverter.ToInt16(layoutdata, ATSLAYOUTSIZEV2 + c1 * 2)
            If (deviceid < 0) OrElse (deviceid > 999) Then deviceid = 0
            If (contentid < 0) OrElse (contentid > 1) Then contentid = 0
            fileheader.layoutdevicemap(c1) = deviceid
            fileheader.layoutcontentmap(c1) = contentid
            fileheader.layoutdevicecontentmap(c1) = MediaSample.GetContentKey(deviceid, contentid)
            ' Tracks one past the highest occupied slot, which is rounded up to a grid size below;
            ' for example, devices in slots 0 and 4 give 5, which returns 6.
            If (deviceid > 0) Then devicecounter = c1 + 1
        Next

        If (devicecounter = 0) Then
            Return 0
        ElseIf (devicecounter = 1) Then
            Return 1
        ElseIf (devicecounter <= 4) Then
            Return 4
        ElseIf (devicecounter <= 6) Then
            Return 6
        ElseIf (devicecounter <= 8) Then
            Return 8
        ElseIf (devicecounter <= 9) Then
            Return 9
        ElseIf (devicecounter <= 12) Then
            Return 12
        End If
        Return 16

    End Function

    ''' <summary>
    ''' Returns the first internal stream mapped to the layout slot, or -1. In single-layout files
    ''' every stream maps to slot 0, so slot 0 returns internal stream 0.
    ''' </summary>
    Private Function GetInternalIndex(ByVal index As Integer) As Integer
        Dim selectedindex As Integer = -1
        For c1 = 0 To enginemap.Length - 1
            If (enginemap(c1) = index) Then selectedindex = c1 : Exit For
        Next
        Return selectedindex
    End Function

    ''' <summary>
    ''' Opens the file into the shared mediastream field and closes it before returning, so a call
    ''' replaces whatever stream that field held. The hash covers the bytes from offset 16 up to the
    ''' signature offset.
    ''' </summary>
    Private Function getfilehash(ByVal fullpath As String, ByVal fileheader As GALVEFENFileHeader, ByVal token As CounterToken) As Byte()
        ' This function creates a SHA1 hash for all the components of the file.

        ' Ensure we have a file
        If (Not File.Exists(fullpath)) Then Return Nothing

        Try
            mediastream = New FileStream(fullpath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Return Nothing
        End Try

        ' SHA1 the entire file
        Dim fileoffset As Integer = ATSHEADERSIZE
        Dim filesize As Long = fileheader.signatureoffset - fileoffset
        Dim confirmstream As Stream = Nothing
        Dim hasher As New Security.Cryptography.SHA1CryptoServiceProvider
        Dim filehash() As Byte = HashHelper.HashStream(mediastream, confirmstream, hasher, fileoffset, filesize, Nothing, token)
        hasher.Clear()
        safestreamclose(confirmstream)
        safestreamclose(mediastream)

        Return filehash

    End Function

    ''' <summary>
    ''' Runs on the worker thread, so SignatureVerified is raised off the UI thread.
    ''' </summary>
    Private Sub asyncsignaturethreadwork()

        Dim result As Integer
        Dim cms As Security.Cryptography.Pkcs.SignedCms = Me.VerifySignature(asyncheader, asyncfilename, asynctoken, result)
        RaiseEvent SignatureVerified(cms, result, asynctoken)

    End Sub
    Private Sub asyncfilethreadwork()

        Dim result As Integer = Me.loadfilecore(asyncheader, asyncfilename, asynckeys, asynctoken)
        ' The decryptor is created only after a successful load with non-empty keys. FileLoaded is
        ' raised on the worker thread in every case.
        If (result = 0) AndAlso (asynckeys(0).Length > 0) Then enginedecryptor = New MainCrypt(asynckeys(0), asynckeys(1), asynckeys(2))
        RaiseEvent FileLoaded(result, Me.mediaencryptionstatus, Me.mediaduration, asynctoken)

    End Sub

    ''' <summary>
    ''' An atom is a 0xFF marker, an id byte, an Int32 length and the data. Since the header is a
    ''' reference type, moving mediaoffset past the atom changes the caller's header. For example, a
    ''' length of 100 advances it by 106. The stream is closed on every failure.
    ''' </summary>
    Private Function readatom(ByVal header As GALVEFENFileHeader, ByVal mediastream As FileStream, ByRef atomid As Short) As Byte()

        If (header.mediaoffset + 6 > header.mediasize) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        Dim atomheader(5) As Byte
        If (Not FileHelper.FileRead(mediastream, header.mediaoffset, 6, atomheader, 0)) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        If (atomheader(0) <> &HFF) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        Dim id As Short = atomheader(1)
        Dim length As Integer = BitConverter.ToInt32(atomheader, 2)
        If (length < 0) OrElse (header.mediaoffset + 6 + length > header.mediasize) Then
            safestreamclose(mediastream)
            Return Nothing
        End If
        header.mediaoffset += 6 + length
        Dim atomdata(length - 1) As Byte
        If (length > 0) AndAlso (Not FileHelper.FileRead(mediastream, -1, length, atomdata, 0)) Then
            safestreamclose(mediastream)
            Return Nothing
        End If

        atomid = id
        Return atomdata

    End Function

End Class
