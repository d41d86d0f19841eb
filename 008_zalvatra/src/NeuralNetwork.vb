' Wraps a native detection library for one GPU and one network type. Open loads the model on a
' background thread. The ProcessImageData overloads pass each frame to the library and queue an
' ImageState for it. A single worker thread takes that queue in batches, runs detection and raises
' ImageProcessed per frame. Slot indexes move from imagedetectpool through the native queue calls
' and back into the pool under imagedetectsynchandle, while lockmutex is entered for opening,
' submission and benchmarks and stays held from Open until loading ends. RunBenchmark runs
' timer-driven phases that first count live frames, then feed a stored image from sixteen threads
' and time the detection calls; Close waits for any benchmark, stops the worker and closes the
' detector.
Imports solrenor
Imports belnotec
Imports telnotro
Imports dalbemex
Imports System.Threading
Imports System.Security
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Imaging


''' <summary>
''' Applies to every P/Invoke declaration in the class, so calls into the native library skip the
''' code-access security stack walk.
''' </summary>
<SuppressUnmanagedCodeSecurity()>
Public Class NeuralNetwork

    ''' <summary>
    ''' Raised once per Open from the loader thread; result is 0 on success, -10 when the data file
    ''' is missing or cannot be opened exclusively, and otherwise the code returned by OpenDetector.
    ''' </summary>
    Public Event Opened(ByVal context As Short, ByVal result As Integer)

    ''' <summary>
    ''' Raised on the worker thread for every processed frame whose state is not a benchmark frame,
    ''' with the GPU index and network type of this instance.
    ''' </summary>
    Public Event ImageProcessed(ByVal index As Integer, ByVal type As Integer, ByVal state As ImageState, ByVal detectionlist As NeuralDetectionList)

    ''' <summary>
    ''' Raised with the filled NeuralBenchmark at the end of a run, or at once with a negative
    ''' neuralresult when RunBenchmark cannot start.
    ''' </summary>
    Public Event Benchmarked(ByVal result As NeuralBenchmark)

    ''' <summary>
    ''' Reports progress: part 2 when the counting phase starts and part 3 when the timed phase
    ''' starts; both strings are always empty here.
    ''' </summary>
    Public Event BenchmarkPart(ByVal part As Integer, ByVal format As String, ByVal resolution As String)

    ''' <summary>
    ''' Every DllImport below loads this file from the dnn\lib\ folder, and GetInstallCount checks
    ''' for the same name under the given path.
    ''' </summary>
    Private Const CORELIBNAME As String = "nortevio.neural.dll"
    Private Const MAXDETECTIONS As Integer = 100
    Private Const MAXIMAGEDETECTSLOTS As Integer = 20
    Private Const MAXIMAGEEXTRASLOTS As Integer = 4
    ''' <summary>
    ''' 20 slots for detection plus 4 reserve slots gives 24 image slots in total, which is the
    ''' capacity of both the slot pool and the state queue.
    ''' </summary>
    Private Const MAXIMAGEQUEUESLOTS As Integer = MAXIMAGEDETECTSLOTS + MAXIMAGEEXTRASLOTS
    Private Const MAXTEXTDETECTSLOTS As Integer = 100
    ''' <summary>
    ''' Per-image size in bytes of the detection result buffer; image i of a batch starts at offset
    ''' i * 4400 in detectdata.
    ''' </summary>
    Private Const DETECTBATCHSIZE As Integer = 4400
    Private Const KEEPGPUSIZE As Integer = 24
    ''' <summary>
    ''' 1,073,741,824 bytes, reported to the GC as extra memory pressure while the network is
    ''' running and removed again in Close.
    ''' </summary>
    Private Const GBSIZE As Integer = 1024 * 1024 * 1024
    ''' <summary>
    ''' Length in milliseconds of each benchmark phase, used for every benchtimer.Change call.
    ''' </summary>
    Private Const BENCHREALWAIT As Integer = 30000
    ''' <summary>
    ''' Number of feeder threads started in the timed benchmark phase, which also sizes
    ''' benchthreads.
    ''' </summary>
    Private Const BENCHDEVICES As Integer = 16
    ''' <summary>
    ''' 14-byte file header plus 40-byte info header; preview bitmaps put their pixel data right
    ''' after this offset.
    ''' </summary>
    Private Const BITMAPFILEHEADERSIZE As Integer = 54
    Private Const ARCFACENETWORKSIZE As Integer = 112
    Private Const PERSONREIDNETWORKWIDTH As Integer = 128
    Private Const PERSONREIDNETWORKHEIGHT As Integer = 256
    Private Const FASTREIDNETWORKSIZE As Integer = 256
    ''' <summary>
    ''' 54 + 112 * 112 * 3 = 37,686 bytes for a 24-bit top-down preview with no row padding, since
    ''' 336 bytes per row is a multiple of 4.
    ''' </summary>
    Private Const ARCFACEBITMAPSIZE As Integer = BITMAPFILEHEADERSIZE + ARCFACENETWORKSIZE * ARCFACENETWORKSIZE * 3
    ''' <summary>
    ''' 54 + 128 * 256 * 3 = 98,358 bytes.
    ''' </summary>
    Private Const PERSONREIDBITMAPSIZE As Integer = BITMAPFILEHEADERSIZE + PERSONREIDNETWORKWIDTH * PERSONREIDNETWORKHEIGHT * 3
    ''' <summary>
    ''' 54 + 256 * 256 * 3 = 196,662 bytes.
    ''' </summary>
    Private Const FASTREIDBITMAPSIZE As Integer = BITMAPFILEHEADERSIZE + FASTREIDNETWORKSIZE * FASTREIDNETWORKSIZE * 3
    ''' <summary>
    ''' Indexed by network type; Open uses the entry to pick the data-xx folder and the benchmark
    ''' uses it for the n-xx folder, so type must be 0 to 7.
    ''' </summary>
    Private Shared NETWORKMODELS() As String = {"sd", "fd", "fr", "pr", "wd", "cd", "vr", "pl"}

#Region "Neural DLL"

    ''' <summary>
    ''' Returns 0 on success. compile is 1 when no engine file exists yet, and half is always passed
    ''' as 1 by startnetwork.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Function OpenDetector(ByVal gpuindex As Integer, ByVal type As Integer, ByVal half As Integer, ByVal width As Integer, ByVal height As Integer, ByVal classes As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal datafile As String, <MarshalAs(UnmanagedType.LPStr)> ByVal enginefile As String, ByVal compile As Integer) As Integer

    End Function

    ''' <summary>
    ''' Called only from Close, and only when the network had started, after the worker thread has
    ''' ended.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub CloseDetector(ByVal gpuindex As Integer, ByVal type As Integer)

    End Sub

#End Region

#Region "Global"

    ''' <summary>
    ''' Source of the start timestamps for the synthetic benchmark frames.
    ''' </summary>
    Private globaltimer As MainTimer

    ''' <summary>
    ''' Complete 54-byte bitmap headers, built once in the constructor and copied in front of each
    ''' preview image of the matching kind.
    ''' </summary>
    Private arcfaceheader() As Byte
    Private personreidheader() As Byte
    Private fastreidheader() As Byte

#End Region

#Region "Instance"

    ''' <summary>
    ''' Pointer variant used for live frames; the IntPtr values are passed as 64-bit integers.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub QueueImage1(ByVal gpuindex As Integer, ByVal type As Integer, ByVal imageindex As Integer, ByVal deviceid As Integer, ByVal width As Integer, ByVal height As Integer, ByVal colorconfig As Integer, ByVal track As Integer, ByVal dynamic As Integer, ByVal abstimestamp As Long, ByVal reltimestamp As Long, ByVal threshold As Single, ByVal infopointer As Long, ByVal datapointer As Long, ByVal datasize As Integer)

    End Sub

    ''' <summary>
    ''' Managed-array variant used only by the benchmark feeder threads.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub QueueImage2(ByVal gpuindex As Integer, ByVal type As Integer, ByVal imageindex As Integer, ByVal deviceid As Integer, ByVal width As Integer, ByVal height As Integer, ByVal colorconfig As Integer, ByVal track As Integer, ByVal dynamic As Integer, ByVal abstimestamp As Long, ByVal reltimestamp As Long, ByVal threshold As Single, ByVal infoarray() As Byte, ByVal dataarray() As Byte, ByVal datasize As Integer)

    End Sub

    ''' <summary>
    ''' Mixed variant for user-submitted images, with the info block as an array and the pixels as a
    ''' pointer.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub QueueImage3(ByVal gpuindex As Integer, ByVal type As Integer, ByVal imageindex As Integer, ByVal deviceid As Integer, ByVal width As Integer, ByVal height As Integer, ByVal colorconfig As Integer, ByVal track As Integer, ByVal dynamic As Integer, ByVal abstimestamp As Long, ByVal reltimestamp As Long, ByVal threshold As Single, ByVal infoarray() As Byte, ByVal datapointer As Long, ByVal datasize As Integer)

    End Sub

    ''' <summary>
    ''' Hands the library the slot indexes of the images that form the next batch; count is how many
    ''' entries of images are valid.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub PrepareBatch(ByVal gpuindex As Integer, ByVal type As Integer, ByVal images() As Integer, ByVal count As Integer)

    End Sub

    ''' <summary>
    ''' Runs the batch prepared by PrepareBatch; result receives an error code that is negative on
    ''' failure, counts receives the detections per image, and the two arrays receive raw detection
    ''' and extra data.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub DetectBatch(ByVal gpuindex As Integer, ByVal type As Integer, ByRef result As Integer, ByVal counts() As Integer, ByVal detectdata() As Byte, ByVal extradata() As Single)

    End Sub

    ''' <summary>
    ''' Copies size bytes of a detection's network input into data starting at offset, and is used
    ''' to fill the pixel part of preview bitmaps.
    ''' </summary>
    <DllImport("dnn\lib\" & CORELIBNAME, SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)> Private Shared Sub GetInputData(ByVal gpuindex As Integer, ByVal type As Integer, ByVal internalindex As Integer, ByVal data() As Byte, ByVal offset As Integer, ByVal size As Integer)

    End Sub

    ''' <summary>
    ''' Builds the three preview headers and the lookup table indexed by extratype; Open must be
    ''' called afterwards to load a network.
    ''' </summary>
    Public Sub New(ByVal timer As MainTimer)

        globaltimer = timer

        arcfaceheader = getbitmapfileandinfoheader(ARCFACENETWORKSIZE, ARCFACENETWORKSIZE, 3)
        personreidheader = getbitmapfileandinfoheader(PERSONREIDNETWORKWIDTH, PERSONREIDNETWORKHEIGHT, 3)
        fastreidheader = getbitmapfileandinfoheader(FASTREIDNETWORKSIZE, FASTREIDNETWORKSIZE, 3)
        ' Positions follow extratype: 2, 3 and 6 have headers and all other positions are Nothing,
        ' matching the nonzero entries of previewbitmapsize.
        previewbitmapheaders = {Nothing, Nothing, arcfaceheader, personreidheader, Nothing, Nothing, fastreidheader}
    End Sub

    ''' <summary>
    ''' Returns 0 unless the dnn folder, its lib folder, the core DLL and a version-*.txt file all
    ''' exist and the version passes Check(5, 1, 5); otherwise it returns 3 to 8 from the first
    ''' version threshold the version fails.
    ''' </summary>
    Public Shared Function GetInstallCount(ByVal dnnpath As String) As Integer
        If Not Directory.Exists(dnnpath) Then
            Return 0
        End If
        ' Plain concatenation, so dnnpath must end with a backslash for these paths to resolve
        ' inside it.
        If Not Directory.Exists(dnnpath + "lib") Then
            Return 0
        End If
        If Not File.Exists(dnnpath + "lib\" + CORELIBNAME) Then
            Return 0
        End If

        Dim versionfiles() As String = New String() {}
        Try
            ' A folder that cannot be listed is treated the same as one with no version file.
            versionfiles = Directory.GetFiles(dnnpath + "lib\", "version-*.txt")
        Catch ex As Exception
        End Try
        If versionfiles.Length = 0 Then
            Return 0
        End If
        ' When several version files match, only the first one returned by GetFiles is read.
        Dim version As PlatformVersion = PlatformVersion.FromPath(versionfiles(0))
        If version Is Nothing Then
            Return 0
        End If

        ' Stays 8 only when every check below passes; for example, a version that passes Check(25,
        ' 1, 1) but fails Check(25, 3, 1) yields 5.
        Dim detected As Integer = 8
        If Not version.Check(5, 1, 5) Then
            Return 0
        End If
        If Not version.Check(24, 1, 1) Then
            detected = 3
        ElseIf Not version.Check(25, 1, 1) Then
            detected = 4
        ElseIf Not version.Check(25, 3, 1) Then
            detected = 5
        ElseIf Not version.Check(26, 1, 1) Then
            detected = 6
        End If
        Return detected
    End Function

#End Region

#Region "Image Data"

    ''' <summary>
    ''' Returns the index given to the last Open call, and 0 before any Open.
    ''' </summary>
    Public Function GetGPUIndex() As Integer
        Return dnnindex
    End Function

    ''' <summary>
    ''' Enters lockmutex and does not leave it here; startnetwork leaves it once the load has
    ''' finished, so frames and benchmarks are refused while the model loads. A second Open while
    ''' the lock is held returns without doing anything.
    ''' </summary>
    Public Sub Open(ByVal context As Short, ByVal index As Integer, ByVal path As String, ByVal type As Integer, ByVal input As Integer, ByVal classes As Integer, ByVal keepbuffer As Boolean, ByVal intrahandle As AutoResetEvent, ByVal interhandle As AutoResetEvent)
        If lockmutex.TryEnter() = False Then
            Return
        End If

        dnnindex = index
        ' path must end with a backslash; dnnbasepath ends with dnn\ and copyfiles relies on that
        ' trailing separator.
        dnnbasepath = path + "dnn\"
        dnnbenchpath = path + "dnn\bench\"
        dnntype = type
        dnninput = input
        dnnclasses = classes
        dnnkeepbuffer = keepbuffer
        dnnintrahandle = intrahandle
        dnninterhandle = interhandle
        ' Batches hold up to four images, except for type 5, which runs one image per batch.
        dnnbatchsize = 4
        Select Case dnntype
            ' These types take no input-size index, and getimagesize returns an empty size for
            ' them.
            Case 2, 3, 6, 7
                isdatadependent = True
                dnninput = 0
            Case 5
                dnninput = 0
                dnnbatchsize = 1
        End Select
        ' Type 5 gets six slots spaced four apart; every other type gets all 24 slots, 0 to 23.
        ' With six slots the camera overload can take only two frames, because it keeps four slots
        ' in reserve.
        If dnntype = 5 Then
            imagedetectpool.Enqueue(0)
            imagedetectpool.Enqueue(4)
            imagedetectpool.Enqueue(8)
            imagedetectpool.Enqueue(12)
            imagedetectpool.Enqueue(16)
            imagedetectpool.Enqueue(20)
        Else
            For i As Integer = 0 To MAXIMAGEQUEUESLOTS - 1
                imagedetectpool.Enqueue(i)
            Next
        End If
        ' For example, type 2 looks for data-fr\ first and falls back to data-d3\ when that folder
        ' does not exist.
        dnndatapath = dnnbasepath + "data-" + NETWORKMODELS(type) + "\"
        If Not Directory.Exists(dnndatapath) Then
            dnndatapath = dnnbasepath + "data-d" + Converter.ToString(type + 1) + "\"
        End If
        ' Must follow the type-based reset of dnninput, because the size tables index by input and
        ' type 5 has only one entry.
        dnnimagesize = getimagesize(dnntype, dnninput)
        ' Loading runs off the caller's thread, and the Opened event reports its result.
        Dim installthread As New Thread(Sub() startnetwork(context))
        installthread.Start()
    End Sub

    ''' <summary>
    ''' Blocks while a benchmark is running, polling every 500 ms until the timer handler returns
    ''' benchmarkphase to 0, so the feeder threads are never left running against a closed detector.
    ''' </summary>
    Public Sub Close()
        If benchmarkphase > 0 Then
            Do
                Thread.Sleep(500)
            Loop While benchmarkphase <> 0
        End If
        lockmutex.ReleaseWait()
        ' Disposing the timer before the network is torn down stops any later benchmark callbacks.
        benchtimer.Dispose()
        If networkrunning = False Then
            Return
        End If
        closeflag = True
        ' Setting the signal on each pass makes sure the worker wakes up, sees closeflag and
        ' leaves its loop, even while it is blocked waiting for frames.
        Dim detectdone As Boolean = (imagedetectthread Is Nothing)
        Do Until detectdone
            If imagedetectthread IsNot Nothing Then
                imagesignalhandle.Set()
                detectdone = imagedetectthread.Join(5)
            End If
        Loop
        ' Called only after the worker has exited, so no DetectBatch call can be running against
        ' the detector being closed.
        CloseDetector(dnnindex, dnntype)
        ' Balances the AddMemoryPressure made in startnetwork when the network started.
        GC.RemoveMemoryPressure(GBSIZE)
        networkrunning = False
    End Sub

    ''' <summary>
    ''' Live-frame path. It drops the frame without error when a benchmark is in its timed phase,
    ''' when the buffer is under 24 bytes, when no lock or no running network is available, when
    ''' only the four reserve slots remain, or when the device already has a frame in the batch
    ''' being filled.
    ''' </summary>
    Public Sub ProcessImageData(ByVal deviceid As Short, ByVal pointer As PointerState, ByVal imagesize As IntSize, ByVal threshold As Single, ByVal track As Integer, ByVal dynamic As Integer, ByVal colorconfig As Integer, ByVal features As Byte, ByVal options As Integer, ByVal absolutetimestamp As Long, ByVal relativetimestamp As Long, ByVal videotype As SAMPLEVIDEOTYPE)
        If benchmarkphase > 1 Then
            Return
        End If
        If pointer.datasize < 24 Then
            Return
        End If
        ' Frames of type wintex are accepted only when the library version reported direct YUV
        ' output support.
        If propertydirectyuvoutput = False Then
            If videotype = SAMPLEVIDEOTYPE.wintex Then
                Return
            End If
        End If
        If lockmutex.TryEnter() = False Then
            Return
        End If
        If networkrunning = False Then
            lockmutex.Leave()
            Return
        End If
        ' Tracking modes above 1 need the advanced-tracking version flag; otherwise they fall back
        ' to mode 1.
        If (track > 1) AndAlso (propertyadvancedtracking = False) Then
            track = 1
        End If
        imagedetectsynchandle.WaitOne()
        ' Keeps MAXIMAGEEXTRASLOTS slots free for the user-image overload, which accepts frames
        ' down to the last slot.
        If imagedetectpool.Count <= MAXIMAGEEXTRASLOTS Then
            imagedetectsynchandle.Set()
            lockmutex.Leave()
            Return
        End If
        ' Checks the entries returned by Last(0) up to Last(n - 1), where n is the queue count
        ' modulo the batch size. With a batch size of 4 and 6 states queued, two entries are
        ' checked, so one device cannot fill two places in the batch being built. With a batch
        ' size of 1, n is always 0 and nothing is checked.
        For i As Integer = 0 To (imagedetectqueue.Count Mod dnnbatchsize) - 1
            If imagedetectqueue.Last(i).deviceid = deviceid Then
                imagedetectsynchandle.Set()
                lockmutex.Leave()
                Return
            End If
        Next
        Dim imageindex As Integer = imagedetectpool.Dequeue()
        ' In the counting phase every accepted live or user frame adds to the count that
        ' benchtimerelapsed divides by 30.
        If benchmarkphase = 1 Then
            benchfpscounter += 1
        End If
        ' The sync handle is released before the native call, so the copy into the library does
        ' not block the worker or other producers.
        imagedetectsynchandle.Set()
        ' The slot index ties the native copy of the frame to the ImageState queued below;
        ' PrepareBatch later receives the same index.
        QueueImage1(dnnindex, dnntype, imageindex, deviceid, imagesize.width, imagesize.height, colorconfig, track, dynamic, absolutetimestamp, relativetimestamp, threshold, pointer.infopointer.ToInt64(), pointer.datapointer.ToInt64(), pointer.datasize)
        Dim state As New ImageState With {
            .usertype = 0,
            .userid = 0,
            .imageindex = imageindex,
            .deviceid = deviceid,
            .imagewidth = imagesize.width,
            .imageheight = imagesize.height,
            .threshold = threshold,
            .track = track,
            .features = features,
            .options = options,
            .absolutetimestamp = absolutetimestamp,
            .relativetimestamp = relativetimestamp,
            .benchmark = False
        }
        ' Enqueue and Set happen while the sync handle is held, and the worker resets the signal
        ' only while holding it too, so a frame added just as the queue empties still wakes the
        ' worker.
        imagedetectsynchandle.WaitOne()
        If imagedetectqueue.Enqueue(state) Then
            imagesignalhandle.Set()
        End If
        imagedetectsynchandle.Set()
        lockmutex.Leave()
    End Sub

    ''' <summary>
    ''' Benchmark feeder path. It has no benchmarkphase check, so it keeps accepting frames in the
    ''' timed phase, and it marks states as benchmark so the worker raises no ImageProcessed for
    ''' them. It shares the four-slot reserve rule of the live path but skips the per-device batch
    ''' check.
    ''' </summary>
    Public Sub ProcessImageData(ByVal deviceid As Short, ByVal info() As Byte, ByVal data() As Byte, ByVal imagesize As IntSize, ByVal threshold As Single, ByVal track As Integer, ByVal dynamic As Integer, ByVal colorconfig As Integer, ByVal options As Integer, ByVal absolutetimestamp As Long, ByVal relativetimestamp As Long)
        If lockmutex.TryEnter() = False Then
            Return
        End If
        If networkrunning = False Then
            lockmutex.Leave()
            Return
        End If
        imagedetectsynchandle.WaitOne()
        If imagedetectpool.Count <= MAXIMAGEEXTRASLOTS Then
            imagedetectsynchandle.Set()
            lockmutex.Leave()
            Return
        End If
        Dim imageindex As Integer = imagedetectpool.Dequeue()
        imagedetectsynchandle.Set()
        ' data.Length is taken as the data size, so the whole pixel array is passed to the
        ' library.
        QueueImage2(dnnindex, dnntype, imageindex, deviceid, imagesize.width, imagesize.height, colorconfig, track, dynamic, absolutetimestamp, relativetimestamp, threshold, info, data, data.Length)
        Dim state As New ImageState With {
            .usertype = 0,
            .userid = 0,
            .imageindex = imageindex,
            .deviceid = deviceid,
            .imagewidth = imagesize.width,
            .imageheight = imagesize.height,
            .threshold = threshold,
            .track = track,
            .features = 255,
            .options = options,
            .absolutetimestamp = absolutetimestamp,
            .relativetimestamp = relativetimestamp,
            .benchmark = True
        }
        imagedetectsynchandle.WaitOne()
        If imagedetectqueue.Enqueue(state) Then
            imagesignalhandle.Set()
        End If
        imagedetectsynchandle.Set()
        lockmutex.Leave()
    End Sub

    ''' <summary>
    ''' User-image path. It returns True only when the image was queued, and False on a timed
    ''' benchmark phase, a buffer under 24 bytes, a busy lock, a stopped network or an empty pool.
    ''' Unlike the live path it may take the reserve slots.
    ''' </summary>
    Public Function ProcessImageData(ByVal usertype As Integer, ByVal userid As Integer, ByVal infoarray() As Byte, ByVal datapointer As IntPtr, ByVal datasize As Integer, ByVal imagesize As IntSize, ByVal threshold As Single, ByVal features As Byte, ByVal options As Integer) As Boolean
        If benchmarkphase > 1 Then
            Return False
        End If
        If datasize < 24 Then
            Return False
        End If
        If lockmutex.TryEnter() = False Then
            Return False
        End If
        If networkrunning = False Then
            lockmutex.Leave()
            Return False
        End If
        imagedetectsynchandle.WaitOne()
        If imagedetectpool.Count = 0 Then
            imagedetectsynchandle.Set()
            lockmutex.Leave()
            Return False
        End If
        Dim imageindex As Integer = imagedetectpool.Dequeue()
        If benchmarkphase = 1 Then
            benchfpscounter += 1
        End If
        imagedetectsynchandle.Set()
        ' User images always use device id 1000 and zero colour, tracking and timestamp arguments;
        ' usertype and userid travel in the state so handlers can tell the requests apart.
        Dim deviceid As Short = 1000
        QueueImage3(dnnindex, dnntype, imageindex, deviceid, imagesize.width, imagesize.height, 0, 0, 0, 0, 0, threshold, infoarray, datapointer.ToInt64(), datasize)
        Dim state As New ImageState With {
            .usertype = usertype,
            .userid = userid,
            .imageindex = imageindex,
            .deviceid = deviceid,
            .imagewidth = imagesize.width,
            .imageheight = imagesize.height,
            .threshold = threshold,
            .features = features,
            .options = options,
            .benchmark = False
        }
        imagedetectsynchandle.WaitOne()
        If imagedetectqueue.Enqueue(state) Then
            imagesignalhandle.Set()
        End If
        imagedetectsynchandle.Set()
        lockmutex.Leave()
        Return True
    End Function

#End Region

#Region "Image Thread"

    ''' <summary>
    ''' Runs on its own thread and waits on both handles in the same order before loading, then sets
    ''' them back in reverse order right after OpenDetector. A model load is then serialised with
    ''' any other holder of the same handles.
    ''' </summary>
    Private Sub startnetwork(ByVal context As Short)
        dnnintrahandle.WaitOne()
        dnninterhandle.WaitOne()
        Dim libfolder As String = dnnbasepath + "lib\"
        Dim installfiles() As String
        Try
            installfiles = Directory.GetFiles(libfolder, "dnn-install*.txt")
        Catch ex As Exception
            installfiles = New String() {}
        End Try
        ' Files are sorted by name and only the last one is applied, so the highest-sorting
        ' dnn-install file wins.
        Array.Sort(installfiles)
        Dim lastcopy As Integer = installfiles.Length - 1
        If lastcopy > -1 Then
            copyfiles(installfiles(lastcopy))
        End If
        Dim datafile As String = dnndatapath + getdatafile()
        Dim enginefile As String = dnndatapath + getenginefile()
        ' Stays -10 unless the data file exists and can be opened with FileShare.None, so a file
        ' held open elsewhere fails the load without calling OpenDetector.
        Dim code As Integer = -10
        If File.Exists(datafile) Then
            Try
                Dim data As New FileStream(datafile, FileMode.Open, FileAccess.Read, FileShare.None)
                data.Close()
                code = 0
            Catch ex As Exception
            End Try
        End If
        ' When the engine file for this GPU and input size is absent, the library is asked to
        ' compile it.
        Dim compile As Integer = If(File.Exists(enginefile), 0, 1)
        If code = 0 Then
            code = OpenDetector(dnnindex, dnntype, 1, dnnimagesize.width, dnnimagesize.height, dnnclasses, datafile, enginefile, compile)
        End If
        dnninterhandle.Set()
        dnnintrahandle.Set()
        ' Set only after the handles are released; the submission paths read this flag after
        ' entering lockmutex, which is still held until further down.
        networkrunning = (code = 0)
        Dim versionfiles() As String = New String() {}
        Try
            versionfiles = Directory.GetFiles(libfolder, "version-*.txt")
        Catch ex As Exception
        End Try
        If versionfiles.Length > 0 Then
            ' Each feature flag is set only when its version check passes; a file that
            ' PlatformVersion cannot parse leaves all four flags False through the
            ' null-conditional calls.
            Dim version As PlatformVersion = PlatformVersion.FromPath(versionfiles(0))
            If version?.Check(24, 2, 1) Then propertyadvancedtracking = True
            If version?.Check(24, 3, 1) Then propertynewbenchmark = True
            If version?.Check(25, 2, 1) Then propertydirectyuvoutput = True
            If version?.Check(26, 1, 1) Then propertyextendedextra = True
        End If
        ' The worker starts only after the version flags are set, because imagedetectthreadwork
        ' sizes its extra buffer from propertyextendedextra.
        If networkrunning = True Then
            imagedetectthread = New Thread(AddressOf imagedetectthreadwork)
            imagedetectthread.Start()
            GC.AddMemoryPressure(GBSIZE)
        End If
        ' Releases the lock entered by Open, so frames are accepted from this point on.
        lockmutex.Leave()
        RaiseEvent Opened(context, code)
    End Sub

    Private Function getdatafile() As String
        Return "deep-c0.dnn"
    End Function

    Private Function getenginefile() As String
        ' The engine name contains the GPU index and input index, so each GPU and input size keeps
        ' its own compiled engine next to the shared data file.
        Return "deep-c0-g" + Converter.ToString(dnnindex) + "-r" + Converter.ToString(dnninput) + ".dnr"
    End Function

    ''' <summary>
    ''' Copies the files named in an install list from dnn\lib\ to the folder above dnn\, then
    ''' copies the list itself there as a log. For example, dnnbasepath C:\app\dnn\ gives C:\app\ as
    ''' the software folder.
    ''' </summary>
    Private Sub copyfiles(ByVal installfile As String)
        Dim logfilename As String
        logfilename = installfile.Substring(installfile.LastIndexOf("\"c) + 1)
        Dim libfolder As String = dnnbasepath + "lib\"
        Dim softwarefolder As String = dnnbasepath.Substring(0, dnnbasepath.TrimEnd(New Char() {"\"c}).LastIndexOf("\"c) + 1)
        ' With no log yet, every listed file is copied and overwritten; once the log exists, only
        ' listed files missing from the target are copied.
        Dim copylog As Boolean = Not File.Exists(softwarefolder + logfilename)
        Dim copyconfig As String = ""
        Dim aborted As Boolean
        Try
            copyconfig = File.ReadAllText(installfile)
        Catch ex As Exception
        End Try
        ' An unreadable or empty list does nothing, not even the log copy, so the list is tried
        ' again on the next Open.
        If copyconfig = "" Then
            Return
        End If
        ' The content NO skips all copying but still allows the log copy, which marks the list as
        ' applied.
        If copyconfig <> "NO" Then
            ' One file name per line; blank lines are dropped.
            Dim copyentries() As String = copyconfig.Split(New String() {vbNewLine}, StringSplitOptions.RemoveEmptyEntries)
            For i As Integer = 0 To copyentries.Length - 1
                If copylog OrElse Not File.Exists(softwarefolder + copyentries(i)) Then
                    Try
                        File.Copy(libfolder + copyentries(i), softwarefolder + copyentries(i), True)
                    Catch ex As Exception
                        aborted = True
                    End Try
                End If
            Next
        End If
        ' Any failed copy suppresses the log, so the next Open copies every listed file again.
        If copylog AndAlso Not aborted Then
            Try
                File.Copy(installfile, softwarefolder + logfilename, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The worker loop. It waits for the signal, takes up to dnnbatchsize states, runs one native
    ''' batch, returns the slots to the pool, and then decodes and raises results per image. It
    ''' holds thread affinity for its whole life and exits only when Close sets closeflag.
    ''' </summary>
    Private Sub imagedetectthreadwork()
        Thread.BeginThreadAffinity()
        Dim detectcounts(dnnbatchsize - 1) As Integer
        ' With a batch size of 4 this gives 17,600 bytes, one 4,400-byte region per image.
        Dim datalength As Integer = dnnbatchsize * DETECTBATCHSIZE
        Dim detectdata(datalength - 1) As Byte
        Dim extralength As Integer
        ' Per-image length of the extra float data; types with no case here get no extra buffer,
        ' and Nothing is passed to DetectBatch.
        Select Case dnntype
            Case 0
                extralength = If(propertyextendedextra, 51200 * 4, 76800)
            Case 1
                extralength = 51200
            Case 4
                extralength = 200 * 4
            Case 5
                extralength = 983040
        End Select
        Dim extradata() As Single = If(extralength > 0, New Single(dnnbatchsize * extralength - 1) {}, Nothing)
        Dim states(dnnbatchsize - 1) As ImageState
        Dim indexes(dnnbatchsize - 1) As Integer
        Dim errorcode As Integer
        Do
            imagesignalhandle.WaitOne()
            If closeflag = True Then
                Exit Do
            End If
            imagedetectsynchandle.WaitOne()
            Dim metric As Integer = imagedetectqueue.Count
            ' Takes at most one full batch; when more remain queued, the signal stays set and the
            ' loop runs again without blocking.
            If metric > dnnbatchsize Then
                metric = dnnbatchsize
            End If
            For i As Integer = 0 To metric - 1
                states(i) = imagedetectqueue.Dequeue()
                indexes(i) = states(i).imageindex
                ' Before detection, byte i of detectdata carries the features byte of image i.
                detectdata(i) = states(i).features
            Next
            PrepareBatch(dnnindex, dnntype, indexes, metric)
            ' Without keepbuffer the slots go back to the pool as soon as PrepareBatch has been
            ' called; with keepbuffer they are held until DetectBatch returns, so a new frame
            ' cannot reuse a slot during detection.
            If dnnkeepbuffer = False Then
                For i As Integer = 0 To metric - 1
                    imagedetectpool.Enqueue(indexes(i))
                Next
            End If
            ' Only the worker resets the manual-reset signal, and only while holding the sync
            ' handle, after the queue is seen empty.
            If imagedetectqueue.Count = 0 Then imagesignalhandle.Reset()
            imagedetectsynchandle.Set()
            Dim benchmeasuring As Boolean = False
            ' Only the DetectBatch call is timed, and only in the timed phase; the stopwatch keeps
            ' adding across batches until resetbenchmarkdata.
            If benchmarkphase = 2 Then
                benchstop.Start()
                benchmeasuring = True
            End If
            ' Counts are cleared so that an image the library does not fill reports zero
            ' detections instead of last batch's count.
            Array.Clear(detectcounts, 0, dnnbatchsize)
            DetectBatch(dnnindex, dnntype, errorcode, detectcounts, detectdata, extradata)
            If dnnkeepbuffer Then
                imagedetectsynchandle.WaitOne()
                For i As Integer = 0 To metric - 1
                    imagedetectpool.Enqueue(indexes(i))
                Next
                imagedetectsynchandle.Set()
            End If
            If benchmeasuring = True Then
                benchstop.Stop()
                benchdetectcounter += 1
                benchimagecounter += metric
            End If
            ' A success resets the count, so the exception is thrown only after 100 failed batches
            ' in a row, and it is raised on this worker thread.
            If errorcode < 0 Then
                infererrorcounter += 1
                If infererrorcounter = 100 Then
                    Throw New InvalidOperationException("Inference engine corrupted by driver.")
                End If
            Else
                infererrorcounter = 0
            End If
            For i As Integer = 0 To metric - 1
                Dim extraoffset As Integer = i * extralength
                ' Image i reads its detections from offset i * 4400 and its extra data from offset
                ' i * extralength, with detectcounts(i) entries.
                Dim detections As NeuralDetectionList = NeuralDetectionList.FromData(propertyextendedextra, detectdata, i * DETECTBATCHSIZE, extradata, extraoffset, detectcounts(i))
                ' Options value 1 asks for preview bitmaps of every detection that has a nonzero
                ' extratype and a bitmap size for that type.
                If states(i).options = 1 Then
                    For j As Integer = 0 To detections.Count - 1
                        Dim detection As NeuralDetection = detections.Item(j)
                        Dim extratype As Integer = detection.extratype
                        If extratype = 0 Then
                            Continue For
                        End If
                        Dim previewsize As Integer = previewbitmapsize(extratype)
                        Dim previewheader() As Byte = previewbitmapheaders(extratype)
                        If previewsize > 0 Then
                            detection.previewbitmapdata = New Byte(previewsize - 1) {}
                            ' The bitmap is the prebuilt 54-byte header followed by the network
                            ' input pixels copied from the library at offset 54.
                            Array.Copy(previewheader, detection.previewbitmapdata, BITMAPFILEHEADERSIZE)
                            GetInputData(dnnindex, extratype, detection.internalindex, detection.previewbitmapdata, BITMAPFILEHEADERSIZE, previewsize - BITMAPFILEHEADERSIZE)
                            detection.previewimagegood = ispreviewgood(extratype, detection.previewbitmapdata)
                        End If
                    Next
                End If
                ' Benchmark frames are decoded but never reported.
                If states(i).benchmark = False Then
                    RaiseEvent ImageProcessed(dnnindex, dnntype, states(i), detections)
                End If
            Next
        Loop
        Thread.EndThreadAffinity()
    End Sub

    ''' <summary>
    ''' Only extratype 2 previews are tested; all other types are always reported as good.
    ''' </summary>
    Private Function ispreviewgood(ByVal extratype As Integer, ByVal data() As Byte) As Boolean
        If extratype <> 2 Then
            Return True
        End If
        Return isfrpreviewgood(data)
    End Function

    ''' <summary>
    ''' In non-DEBUG builds this samples four points near the corners of the 112 by 112 preview.
    ''' When a corner point and the point 12 pixels diagonally inward are both background, it
    ''' returns False. In DEBUG builds every preview is reported good.
    ''' </summary>
    Private Function isfrpreviewgood(ByVal data() As Byte) As Boolean
        Dim mode As Integer = 1
#If Not DEBUG Then
        Dim point As IntPoint = New IntPoint(20, 12)
        If ispointbackground(data, point.x, point.y) Then
            If ispointbackground(data, point.x + 12, point.y + 12) Then
                Return False
            Else
                mode = -1
            End If
        End If
        point = New IntPoint(91, 12)
        If ispointbackground(data, point.x, point.y) Then
            If mode = 0 Then
                Return False
            End If
            If ispointbackground(data, point.x - 12, point.y + 12) Then
                Return False
            Else
                mode = -1
            End If
        End If
        point = New IntPoint(91, 99)
        If ispointbackground(data, point.x, point.y) Then
            If mode = 0 Then
                Return False
            End If
            If ispointbackground(data, point.x - 12, point.y - 12) Then
                Return False
            Else
                mode = -1
            End If
        End If
        point = New IntPoint(20, 99)
        If ispointbackground(data, point.x, point.y) Then
            If mode = 0 Then
                Return False
            End If
            If ispointbackground(data, point.x + 12, point.y - 12) Then
                Return False
            Else
                mode = -1
            End If
        End If
#End If
        Return True
    End Function

    ''' <summary>
    ''' Reads the pixel at (x, y) as three bytes in a top-down image 112 pixels wide, and reports
    ''' background when all three equal &amp;H33. For (20, 12) the offset is 54 + 12 * 336 + 20 * 3
    ''' = 4,146.
    ''' </summary>
    <MethodImpl(MethodImplOptions.AggressiveInlining)> Private Function ispointbackground(ByVal data() As Byte, ByVal x As Integer, ByVal y As Integer) As Boolean
        Dim offset As Integer = BITMAPFILEHEADERSIZE + y * ARCFACENETWORKSIZE * 3 + x * 3
        Return ((data(offset) = &H33) AndAlso (data(offset + 1) = &H33) AndAlso (data(offset + 2) = &H33))
    End Function

    ''' <summary>
    ''' input indexes the size tables, so it must be 0 to 2 for types 0, 1 and 4, and 0 for type 5.
    ''' Every other type gets IntSize.Empty.
    ''' </summary>
    Private Function getimagesize(ByVal type As Integer, ByVal input As Integer) As IntSize
        Dim inputwidths() As Integer = Nothing
        Dim inputheights() As Integer = Nothing
        Select Case type
            Case 0, 1
                inputwidths = {416, 608, 832}
                inputheights = inputwidths
            Case 4
                inputwidths = {608, 832, 1024}
                inputheights = inputwidths
            Case 5
                inputwidths = {1920}
                inputheights = {1024}
            Case Else
                Return IntSize.Empty
        End Select
        Return New IntSize(inputwidths(input), inputheights(input))
    End Function

    ''' <summary>
    ''' Builds only the 40-byte info header for benchmark frames. Its size, width and planes fields
    ''' are set, the height is negative so rows are top-down, and bits per pixel is channels times
    ''' 8; the other fields stay zero.
    ''' </summary>
    Private Function getbitmapinfoheader(ByVal width As Integer, ByVal height As Integer, ByVal channels As Integer) As Byte()
        Dim header(39) As Byte
        Buffer.BlockCopy(BitConverter.GetBytes(40), 0, header, 0, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(width), 0, header, 4, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(-height), 0, header, 8, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(1)), 0, header, 12, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(channels << 3)), 0, header, 14, 2)
        Return header
    End Function

#End Region

#Region "Benchmark"

    ''' <summary>
    ''' Clears the stopwatch and all three counters before a new run, so each run's averages use
    ''' only its own batches.
    ''' </summary>
    Private Sub resetbenchmarkdata()
        benchstop.Reset()
        benchfpscounter = 0
        benchdetectcounter = 0
        benchimagecounter = 0
    End Sub

    ''' <summary>
    ''' Timer callback that moves the benchmark from one phase to the next. Phase 1, counting, ends
    ''' after 30 s and starts phase 2 with the feeder threads. Phase 2, timing, ends after another
    ''' 30 s, computes the averages, raises Benchmarked and returns to phase 0.
    ''' </summary>
    Private Sub benchtimerelapsed(ByVal state As Object)
        If lockmutex.TryEnter() = False Then
            Return
        End If
        If benchmarkphase = 1 Then
            ' Frames accepted in 30 s divided by 30; for example, 750 frames give 25 frames per
            ' second.
            Dim fpsin As Double = benchfpscounter / 30
            benchmark.cfps = fpsin
            ' Setting phase 2 makes the live and user submission paths refuse frames, and the 5 s
            ' sleep that follows lets already queued frames be processed before timing begins.
            benchmarkphase = 2
            ThreadPool.QueueUserWorkItem(Sub() RaiseEvent BenchmarkPart(3, "", ""))
            Thread.Sleep(5000)
            Dim bitmap As Bitmap = getbenchmarkbitamp()
            ' Without a readable benchmark image, no feeder threads start and the timer still
            ' fires. The next phase then finds no batches were timed and reports neuralresult -1.
            If bitmap Is Nothing Then
                benchtimer.Change(BENCHREALWAIT, Timeout.Infinite)
                lockmutex.Leave()
                Return
            End If
            Dim bitmapsize As IntSize = New IntSize(bitmap.Width, bitmap.Height)
            ' Bits per pixel is 24 for 24-bit RGB bitmaps; every other pixel format is described
            ' as 32-bit.
            Dim bitmapinfo() As Byte = getbitmapinfoheader(bitmap.Width, bitmap.Height, If(bitmap.PixelFormat = PixelFormat.Format24bppRgb, 3, 4))
            Dim bitmapdata As BitmapData = bitmap.LockBits(New Rectangle(0, 0, bitmap.Width, bitmap.Height), ImageLockMode.ReadOnly, bitmap.PixelFormat)
            ' Stride times height copies whole rows, including any row padding.
            Dim bitmapdatalength As Integer = bitmapdata.Stride * bitmapdata.Height
            Dim pixels(bitmapdatalength - 1) As Byte
            Marshal.Copy(bitmapdata.Scan0, pixels, 0, bitmapdatalength)
            bitmap.UnlockBits(bitmapdata)
            bitmap.Dispose()
            ' The sixteen feeders use device ids 950 to 965, one per thread.
            Dim firstdeviceid As Short = 950
            For i As Integer = 0 To benchthreads.Length - 1
                benchthreads(i) = New Thread(Sub(devicestate As Object)
                                                 Dim deviceid As Short = CShort(devicestate)
                                                 Dim absolutetimestamp As Long = globaltimer.GetAbsoluteTimeStamp()
                                                 Dim relativetimestamp As Long = globaltimer.GetRelativeTimeStamp()
                                                 Do
                                                     ' Each feeder submits the same image, adds 10000 to
                                                     ' both timestamps per frame, and stops once phase 3
                                                     ' is set.
                                                     ProcessImageData(deviceid, bitmapinfo, pixels, bitmapsize, 0.4, 1, 0, 0, 0, absolutetimestamp, relativetimestamp)
                                                     absolutetimestamp += 10000
                                                     relativetimestamp += 10000
                                                     Thread.Sleep(1)
                                                 Loop While benchmarkphase <> 3
                                             End Sub)
                benchthreads(i).Start(firstdeviceid)
                firstdeviceid += 1
            Next
            benchtimer.Change(BENCHREALWAIT, Timeout.Infinite)
        ElseIf benchmarkphase = 2 Then
            benchmarkphase = 3
            ' benchthreads(0) is Nothing only when no feeder has ever been started, which is the
            ' missing-image case.
            If benchthreads(0) IsNot Nothing Then
                For i As Integer = 0 To benchthreads.Length - 1
                    benchthreads(i).Join()
                Next
            End If
            Thread.Sleep(5000)
            If benchdetectcounter <> 0 Then
                benchmark.fp16 = True
                benchmark.int8 = False
                ' Elapsed.Ticks are 100 ns units, so dividing by 10000 gives milliseconds. For
                ' example, 30 s of detect time over 3,000 batches of 12,000 images gives avdt 10
                ' ms, avit 2.5 ms, avbs 4 and afps of about 400.
                benchmark.avdt = benchstop.Elapsed.Ticks / benchdetectcounter / 10000
                benchmark.avit = benchstop.Elapsed.Ticks / benchimagecounter / 10000
                benchmark.avbs = benchimagecounter / benchdetectcounter
                ' The small constant keeps the division finite when the time per image is zero.
                benchmark.afps = 1000 / (benchmark.avit + 0.000001)
            Else
                benchmark.neuralresult = -1
            End If
            ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Benchmarked(benchmark))
            benchmarkphase = 0
        End If
        lockmutex.Leave()
    End Sub

    ''' <summary>
    ''' Reads image.dat from the bench folder of the current network type and decodes it; a missing
    ''' file or undecodable data returns Nothing.
    ''' </summary>
    Private Function getbenchmarkbitamp() As Bitmap
        Dim path As String = dnnbenchpath + "n-" + NETWORKMODELS(dnntype) + "\image.dat"
        Dim data() As Byte
        Try
            data = File.ReadAllBytes(path)
        Catch ex As Exception
            Return Nothing
        End Try
        Dim bitmap As Bitmap
        Try
            bitmap = New Bitmap(New MemoryStream(data))
        Catch ex As Exception
            Return Nothing
        End Try
        Return bitmap
    End Function

    ''' <summary>
    ''' Builds the 14-byte file header, with the BM signature, total file size and a pixel offset of
    ''' 54, followed by the same 40-byte info header as getbitmapinfoheader. For 112 by 112 by 3 the
    ''' file size field is 37,686.
    ''' </summary>
    Private Function getbitmapfileandinfoheader(ByVal width As Integer, ByVal height As Integer, ByVal channels As Integer) As Byte()
        Dim header(BITMAPFILEHEADERSIZE - 1) As Byte
        Dim datasize As Integer = width * height * channels
        header(0) = &H42
        header(1) = &H4D
        Buffer.BlockCopy(BitConverter.GetBytes(BITMAPFILEHEADERSIZE + datasize), 0, header, 2, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(BITMAPFILEHEADERSIZE), 0, header, 10, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(40), 0, header, 14, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(width), 0, header, 18, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(-height), 0, header, 22, 4)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(1)), 0, header, 26, 2)
        Buffer.BlockCopy(BitConverter.GetBytes(CShort(channels << 3)), 0, header, 28, 2)
        Return header
    End Function

    ''' <summary>
    ''' Starts a benchmark run only when the lock is free, the network runs and the library supports
    ''' the new benchmark. Otherwise it raises Benchmarked with -3 for a stopped network or -4 for
    ''' missing support, and -4 wins when both apply.
    ''' </summary>
    Public Sub RunBenchmark()
        If lockmutex.TryEnter() = False Then
            Return
        End If
        Dim output As New NeuralBenchmark(0)
        If networkrunning = False Then
            output.neuralresult = -3
        End If
        If propertynewbenchmark = False Then
            output.neuralresult = -4
        End If
        If output.neuralresult < 0 Then
            RaiseEvent Benchmarked(output)
            lockmutex.Leave()
            Return
        End If
        resetbenchmarkdata()
        benchmark = output
        ' From here on the live and user submission paths count their accepted frames, and the
        ' timer fires once after 30 s to end the counting phase.
        benchmarkphase = 1
        RaiseEvent BenchmarkPart(2, "", "")
        benchtimer.Change(BENCHREALWAIT, Timeout.Infinite)
        lockmutex.Leave()
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Set to True by Open for types 2, 3, 6 and 7, and never cleared.
    ''' </summary>
    Public isdatadependent As Boolean

    'Device
    Private dnnindex As Integer
    Private dnnbasepath As String
    Private dnnbenchpath As String
    Private dnndatapath As String
    ''' <summary>
    ''' Network type; it selects the model folder, image size, batch size, slot layout and extra
    ''' buffer length.
    ''' </summary>
    Private dnntype As Integer
    ''' <summary>
    ''' Index into the input size table, forced to 0 for types 2, 3, 5, 6 and 7.
    ''' </summary>
    Private dnninput As Integer
    Private dnnclasses As Integer
    ''' <summary>
    ''' Decides whether slots return to the pool before or after DetectBatch in the worker loop.
    ''' </summary>
    Private dnnkeepbuffer As Boolean
    Private dnnintrahandle As AutoResetEvent
    Private dnninterhandle As AutoResetEvent
    ''' <summary>
    ''' Images per native batch, which also sizes every per-batch array in the worker and the device
    ''' check in the live path.
    ''' </summary>
    Private dnnbatchsize As Integer
    Private dnnimagesize As IntSize
    ''' <summary>
    ''' Entered by Open, the submission paths, the benchmark timer and RunBenchmark, and left by
    ''' startnetwork after a load.
    ''' </summary>
    Private lockmutex As New CommonSharedMutex()

    'Image detect thread
    Private networkrunning As Boolean
    Private imagedetectthread As Thread
    ''' <summary>
    ''' Starts signalled and is used as a lock around the pool and state queue; every WaitOne is
    ''' paired with a Set.
    ''' </summary>
    Private imagedetectsynchandle As New AutoResetEvent(True)
    ''' <summary>
    ''' Manual-reset so it stays set while states are queued; producers set it and only the worker
    ''' resets it.
    ''' </summary>
    Private imagesignalhandle As New ManualResetEvent(False)
    ''' <summary>
    ''' States wait here in submission order until the worker takes them; each holds the slot index
    ''' the native library uses for that frame.
    ''' </summary>
    Private imagedetectqueue As New ConstantQueue(Of ImageState)(MAXIMAGEQUEUESLOTS)
    ''' <summary>
    ''' Free slot indexes; the live and benchmark paths stop taking them at the four-slot reserve,
    ''' and the user path can empty it.
    ''' </summary>
    Private imagedetectpool As New Queue(Of Integer)(MAXIMAGEQUEUESLOTS)
    Private closeflag As Boolean
    Private infererrorcounter As Integer

    'Benchmark
    Private benchmarkphase As Integer
    Private benchstop As New Stopwatch()
    ''' <summary>
    ''' Created without a schedule; it fires only after RunBenchmark or the timer callback sets a 30
    ''' s due time, and never repeats.
    ''' </summary>
    Private benchtimer As New Timer(AddressOf benchtimerelapsed)
    Private benchfpscounter As Integer
    Private benchdetectcounter As Integer
    Private benchimagecounter As Integer
    Private benchmark As NeuralBenchmark
    ''' <summary>
    ''' Reused across runs, one slot per feeder thread.
    ''' </summary>
    Private benchthreads(BENCHDEVICES - 1) As Thread

    ''' <summary>
    ''' Indexed by extratype like previewbitmapheaders; a zero size means no preview is built for
    ''' that type.
    ''' </summary>
    Private ReadOnly previewbitmapsize() As Integer = {0, 0, ARCFACEBITMAPSIZE, PERSONREIDBITMAPSIZE, 0, 0, FASTREIDBITMAPSIZE}
    Private previewbitmapheaders()() As Byte


    'Properties flags
    Private propertyadvancedtracking As Boolean
    Private propertynewbenchmark As Boolean
    Private propertydirectyuvoutput As Boolean
    Private propertyextendedextra As Boolean

#End Region


End Class
