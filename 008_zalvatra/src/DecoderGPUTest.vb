' Runs the same per-codec, per-resolution search as DecoderCPUTest, but against one GPU. The
' constructor reads that GPU's capability flags from the manager, and testwork skips any codec
' whose flag is not 1, leaving that codec's row at 0. Each DecoderRun receives the GPU index, so
' DecoderTask builds GPU decoders. Test runs the work on a new thread, and both TestPart and
' Tested are raised from that thread.
Imports belnotec
Imports dalbemex
Public Class DecoderGPUTest
    ' Event declaration
    Public Event Tested(result As Integer(,))
    Public Event TestPart(format As String, resolution As String)

    ''' <summary>
    ''' Perf threshold handed to DecoderRun: once at least 32 tasks are running, a mean duration
    ''' above 45% of the target time stops the search.
    ''' </summary>
    Private Const EXITGPUHRESHOLD As Double = 0.45

    Private decodetimer As MainTimer
    Private decodemanager As GPUUnitManager
    Private decodeindex As Integer
    Private decodepath As String

    Private decodecaps As belnotec.GPUCaps

    Private testthread As Threading.Thread

    Public Sub New(timer As MainTimer, manager As GPUUnitManager, gpuindex As Integer, path As String)
        decodetimer = timer
        decodemanager = manager
        decodeindex = gpuindex
        decodepath = path

        ' Queried once per instance, so gpuindex must be valid for the manager at construction
        ' time.
        decodecaps = manager.GetCudaCaps(gpuindex)
    End Sub
    Public Sub Test()
        testthread = New Threading.Thread(AddressOf testwork)
        testthread.Start()
    End Sub
    Private Sub testwork()
        Dim result(5, 3) As Integer

        Dim reslist As New List(Of String)({"vga", "hd", "fhd", "4k"})
        Dim startlist As New List(Of Integer)({16, 8, 8, 4})
        ' Fixed task-count threshold of 32, which does not depend on the CPU count.
        Dim processorcount2 As Integer = 32

        Dim runinstance As DecoderRun

        '' ==> mjpeg test <==
        If decodecaps.hasjpeg = 1 Then
            ' The loop starts at index 1, so MJPEG skips VGA and that cell stays 0.
            For x = 1 To reslist.Count - 1
                RaiseEvent TestPart("MJPG", reslist(x).ToUpperInvariant())

                runinstance = New DecoderRun(decodetimer, decodemanager, decodeindex, decodepath, SAMPLEVIDEOTYPE.mjpeg, reslist(x), startlist(x), processorcount2, EXITGPUHRESHOLD)
                runinstance.Test()

                result(SAMPLEVIDEOTYPE.mjpeg, x) = runinstance.TaskCount
            Next
        End If

        '' ==> h264 test <== 
        If decodecaps.hash264 = 1 Then
            For x = 0 To reslist.Count - 1
                RaiseEvent TestPart("H264", reslist(x).ToUpperInvariant())

                runinstance = New DecoderRun(decodetimer, decodemanager, decodeindex, decodepath, SAMPLEVIDEOTYPE.h264, reslist(x), startlist(x), processorcount2, EXITGPUHRESHOLD)
                runinstance.Test()

                result(SAMPLEVIDEOTYPE.h264, x) = runinstance.TaskCount
            Next
        End If

        '' ==> h265 test <== 
        If decodecaps.hash265 = 1 Then
            For x = 0 To reslist.Count - 1
                RaiseEvent TestPart("H265", reslist(x).ToUpperInvariant())

                runinstance = New DecoderRun(decodetimer, decodemanager, decodeindex, decodepath, SAMPLEVIDEOTYPE.h265, reslist(x), startlist(x), processorcount2, EXITGPUHRESHOLD)
                runinstance.Test()

                result(SAMPLEVIDEOTYPE.h265, x) = runinstance.TaskCount
            Next
        End If

        '' ==> av1 test <== 
        If decodecaps.hasav1 = 1 Then
            For x = 0 To reslist.Count - 1
                RaiseEvent TestPart("AV1", reslist(x).ToUpperInvariant())

                runinstance = New DecoderRun(decodetimer, decodemanager, decodeindex, decodepath, SAMPLEVIDEOTYPE.av1, reslist(x), startlist(x), processorcount2, EXITGPUHRESHOLD)
                runinstance.Test()

                result(SAMPLEVIDEOTYPE.av1, x) = runinstance.TaskCount
            Next
        End If
        RaiseEvent Tested(result)
    End Sub
End Class
