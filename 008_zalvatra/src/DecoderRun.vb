' Finds, by repeated trial, how many decoders of one codec and resolution can run side by side
' while each still finishes its workload within TESTTARGETSECONDS. Test runs synchronously on the
' caller's thread. loadsamplelist fills decodesamplelist once; then testwork loops, building
' DecoderTask instances that share that list, starting them from one timestamp and grading their
' durations. Each round grows the count, repeats it, steps it back, or ends by setting TaskCount.
' A TaskCount of -1 means no samples were loaded, and 0 means even one decoder failed.
Imports System.IO
Imports belnotec
Imports dalbemex
Public Class DecoderRun
    ''' <summary>
    ''' Used twice: as the cap on how much sample time is loaded, and as the duration no task may
    ''' exceed.
    ''' </summary>
    Private Const TESTTARGETSECONDS As Integer = 10

    Private decodetimer As MainTimer
    Private decodemanager As GPUUnitManager
    Private decodeindex As Integer
    Private decodepath As String
    Private decodetype As SAMPLEVIDEOTYPE
    Private decoderesolution As String

    Private decodestart As Integer
    ''' <summary>
    ''' Task count at which a slow mean duration ends the search; together with decodeperfthreshold
    ''' it forms the stop rule in testwork.
    ''' </summary>
    Private decodetaskthreshold As Integer
    Private decodeperfthreshold As Double

    Private decodesamplelist As New List(Of MediaSample)

    Private _TaskCount As Integer
    Public ReadOnly Property TaskCount As Integer
        Get
            Return _TaskCount
        End Get
    End Property

    Public Sub New(timer As MainTimer, manager As GPUUnitManager, gpuindex As Integer, path As String, videotype As SAMPLEVIDEOTYPE, resolution As String, start As Integer, taskthreshold As Integer, perfthreshold As Double)
        decodetimer = timer
        decodemanager = manager
        decodeindex = gpuindex
        decodepath = path
        decodetype = videotype
        decoderesolution = resolution
        decodestart = start
        decodetaskthreshold = taskthreshold
        decodeperfthreshold = perfthreshold
    End Sub

    Public Sub Test()
        testwork()
    End Sub

    ''' <summary>
    ''' Builds the path as decodepath, then the codec folder, then resolution plus ".dat", so an
    ''' H265 FHD test ends in "m-h265\fhd.dat". Returns False if the folder is missing, the file
    ''' cannot be opened, or any read fails. decodepath is extended in place, and testwork calls
    ''' this once per instance.
    ''' </summary>
    Private Function loadsamplelist(seconds As Integer) As Boolean
        Dim result As Boolean = True
        Dim starttimestamp As Long
        Select Case decodetype
            Case SAMPLEVIDEOTYPE.mjpeg
                decodepath += "m-jpeg\"
            Case SAMPLEVIDEOTYPE.h264
                decodepath += "m-h264\"
            Case SAMPLEVIDEOTYPE.h265
                decodepath += "m-h265\"
            Case SAMPLEVIDEOTYPE.av1
                decodepath += "m-av1\"
        End Select

        If Directory.Exists(decodepath) = False Then
            Return False
        End If

        decodepath += decoderesolution + ".dat"

        Dim testfilestream As FileStream
        Try
            testfilestream = New FileStream(decodepath, FileMode.Open, FileAccess.Read, FileShare.Read)
        Catch ex As Exception
            Return False
        End Try

        '' mjpeg files format: jpeg only
        If decodetype = SAMPLEVIDEOTYPE.mjpeg Then
            ' The whole file is one JPEG, loaded as a single sample with its bytes placed after
            ' the HEADERSIZE header area.
            Dim filesize As Integer = FileHelper.FileLength(testfilestream, True)
            If filesize < 1 Then
                result = False
            Else
                Dim samplevalue As MediaSample = MediaSample.FromParams(SAMPLEMEDIATYPE.video, 1, 1, filesize, decodetimer.GetAbsoluteTimeStamp(), decodetimer.GetRelativeTimeStamp())

                If FileHelper.FileRead(testfilestream, -1, filesize, samplevalue.samplebuffer, MediaSample.HEADERSIZE) = False Then
                    result = False
                Else
                    decodesamplelist.Add(samplevalue)
                End If
            End If
        Else '' h264/h265/av1 files format: atsavc
            Dim headerbuffer(27) As Byte
            ' The first header is read at byte 16 of the file. Later reads pass -1, the same value
            ' the body read uses right after each header, so samples are read back to back.
            Dim readstart As Integer = 16
            Dim samplevalue As MediaSample
            Do
                '' first core header
                If FileHelper.FileRead(testfilestream, readstart, MediaSample.HEADERSIZE, headerbuffer, 0) = False Then
                    result = False
                    Exit Do
                End If
                readstart = -1
                ' A header that does not parse ends loading with False, but samples already added
                ' stay in the list.
                samplevalue = MediaSample.FromHeader(headerbuffer, SAMPLEMEDIATYPE.ANY, False, False)
                If samplevalue Is Nothing Then
                    result = False
                    Exit Do
                End If

                '' read sample buffer 
                If FileHelper.FileRead(testfilestream, -1, samplevalue.datasize - MediaSample.HEADERSIZE, samplevalue.samplebuffer, MediaSample.HEADERSIZE) = False Then
                    result = False
                    Exit Do
                End If

                If starttimestamp = 0 Then
                    starttimestamp = samplevalue.relativetimestamp
                End If

                Dim passtimestamp As Long = samplevalue.relativetimestamp - starttimestamp
                ' Timestamps count 10,000,000 units per second, so 10 seconds is 10 * 1000 * 10000
                ' = 100,000,000. The first sample past that point is dropped and loading stops
                ' with True. A seconds value of 0 or less loads the whole file.
                If seconds > 0 AndAlso passtimestamp > seconds * 1000L * 10000L Then
                    Exit Do
                End If
                decodesamplelist.Add(samplevalue)

                ' Reaching end of file ends loading with result still True.
                If Not FileHelper.FileIsEOF(testfilestream) Then
                    Continue Do
                Else
                    Exit Do
                End If
            Loop
        End If

        FileHelper.FileClose(testfilestream)

        Return result
    End Function
    Private Sub testwork()
        '' only load test target seconds when setting timestamp value in decode_sample_pointer_process implementation 
        If Not loadsamplelist(TESTTARGETSECONDS) OrElse decodesamplelist.Count = 0 Then
            _TaskCount = -1
            Return
        End If

        Dim eachtaskers As Integer
        Select Case decodetype
            Case SAMPLEVIDEOTYPE.mjpeg
                ' An MJPEG list holds a single picture, so each task decodes it 50 times; the
                ' other codecs play their list once.
                eachtaskers = 50
            Case Else
                eachtaskers = 1
        End Select

        Dim decodetasks As New List(Of DecoderTask)
        Dim decodercount As Integer = decodestart
        Dim basetarget = TimeSpan.FromSeconds(TESTTARGETSECONDS)

        Do
            '' create decode tasks and synchronize running 
            decodetasks.Clear()
            For x = 0 To decodercount - 1
                ' Each DecoderTask starts its thread in the constructor. That thread opens a
                ' decoder and decodes the first sample before signalling ready.
                decodetasks.Add(New DecoderTask(decodetimer, decodemanager, decodeindex, decodetype, decodesamplelist, eachtaskers))
            Next

            '' wait some frames cached into gpu memory before run test
            System.Threading.Thread.Sleep(2500)

            '' open data cache file for each task
            For x = 0 To decodercount - 1
                ' Blocks until this task's decoder is ready, so setup time stays out of the
                ' measured duration.
                decodetasks(x).Open()
            Next

            Dim starttimestamp As Long = decodetimer.GetRelativeTimeStamp()
            '' record start timestamp and synchronize starting
            For x = 0 To decodercount - 1
                ' Every task gets the same start timestamp, so all durations are measured from one
                ' moment.
                decodetasks(x).Start(starttimestamp)
            Next

            '' wait all tasks return
            For x = 0 To decodercount - 1
                ' Joins each task's thread; the round cannot be graded until every task has
                ' recorded its stop time.
                decodetasks(x).Wait()
            Next

            '' check all tasks
            Dim alltasksuccess As Boolean = True
            Dim slowestfactor As Double = 0
            Dim overallfactor As Double = 0
            Dim onedecodertime As TimeSpan
            Dim onedecoderfactor As Double
            For x = 0 To decodercount - 1
                '' any decode failure, abort 
                If decodetasks(x).TaskFailed Then
                    alltasksuccess = False
                    Exit For
                End If

                onedecodertime = decodetasks(x).TaskDuration
                ' Duration as a fraction of the target: a task taking 7.5 s gives 0.75, and
                ' anything over 1.0 is too slow.
                onedecoderfactor = onedecodertime.TotalSeconds / basetarget.TotalSeconds
                overallfactor += onedecoderfactor
                If onedecoderfactor > slowestfactor Then
                    slowestfactor = onedecoderfactor
                End If

                '' speed not match, abort
                If onedecodertime > basetarget Then
                    alltasksuccess = False
                End If
            Next

            '' all tasks success, increase task count and repeat run another round test
            '' final result may be not exact, that because estimate may be not exact, real test result may larger 
            Dim averagefactor = overallfactor / decodercount
            ' These locals have no initializer, so VB keeps their values from the previous pass of
            ' the Do loop. This is what lets decodefaled and testfinished carry across rounds.
            Dim estimatetimes As Integer
            Dim testfinished As Boolean
            Dim decodefaled As Integer
            If alltasksuccess = True Then
                Dim increasetasks As Integer

                estimatetimes = decodercount
                decodefaled = 0

                ' testfinished is only set by an earlier failed round, so the first success after
                ' stepping back reports that count.
                If testfinished Then
                    _TaskCount = estimatetimes
                    Exit Sub
                Else
                    '' no performance gain, it is hardware limit
                    If decodercount >= decodetaskthreshold AndAlso averagefactor > decodeperfthreshold Then
                        ' Scales the count by the slowest task's headroom, rounded into the
                        ' Integer. For example, 32 tasks with a slowest factor of 0.8 give 32 /
                        ' 0.8 = 40.
                        _TaskCount = decodercount * (1 / slowestfactor)
                        Exit Sub
                    Else '' assume current speed performance increate a little, make it faster 
                        ' Adds a quarter of the estimated headroom, but at least decodestart. For
                        ' example, 16 tasks with a slowest factor of 0.5 estimate 32, a gap of 16;
                        ' a quarter of that is 4, raised to the start of 16, so the next round
                        ' runs 32.
                        increasetasks = (CInt(decodercount * (1 / slowestfactor)) - decodercount) / 4
                        If increasetasks < decodestart Then
                            increasetasks = decodestart
                        End If
                        decodercount += increasetasks
                    End If
                End If
            Else '' some tasks decode failure or slowed, roll back to previously configured tasks, set finished flag
                ' A first failure repeats the same count. A second consecutive failure marks the
                ' test finished and steps down by one, as does every further failed round. A
                ' failure with a single decoder reports 0.
                decodefaled += 1
                If decodefaled <> 1 Then
                    testfinished = True
                    If decodercount = 1 Then
                        _TaskCount = 0
                        Exit Sub
                    Else
                        decodercount -= 1
                    End If
                End If
            End If
        Loop
    End Sub
End Class
