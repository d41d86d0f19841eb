' Measures how many MJPEG, H264, H265 and AV1 decoders the CPU path can run at once at each
' resolution, on a background thread. Test starts the thread, and testwork runs one DecoderRun per
' codec and resolution in a fixed order: each codec in turn, from VGA up to 4K. TestPart is raised
' before each run, and Tested is raised with the filled grid at the end. Every run gets GPU index
' -1.
Imports belnotec
Imports dalbemex
Public Class DecoderCPUTest
    ' Event declaration
    Public Event Tested(result As Integer(,))
    Public Event TestPart(format As String, resolution As String)

    ''' <summary>
    ''' Passed to DecoderRun as its perfthreshold. Once the task count reaches its threshold, a mean
    ''' duration above 35% of the target time ends the search.
    ''' </summary>
    Private Const EXITCPUHRESHOLD As Double = 0.35

    Private decodetimer As MainTimer
    Private decodemanager As GPUUnitManager
    Private decodepath As String

    Private testthread As Threading.Thread

    Public Sub New(timer As MainTimer, manager As GPUUnitManager, path As String)
        decodetimer = timer
        decodemanager = manager
        decodepath = path
    End Sub

    ''' <summary>
    ''' Returns immediately, so results arrive only through Tested.
    ''' </summary>
    Public Sub Test()
        testthread = New Threading.Thread(AddressOf testwork)
        testthread.Start()
    End Sub

    Private Sub testwork()
        Dim result(5, 3) As Integer

        '' ==> mjpeg test <== 
        Dim reslist As New List(Of String)({"vga", "hd", "fhd", "4k"})
        ' Starting number of concurrent decoders per resolution, matched to reslist by index.
        ' DecoderRun also uses it as the smallest step it adds per round.
        Dim startlist As New List(Of Integer)({16, 8, 8, 4})
        ' Task-count threshold: four times the CPU count.
        Dim processorcount2 As Integer = CommonShared.CPUCount * 4

        Dim runinstance As DecoderRun
        For x = 0 To reslist.Count - 1
            RaiseEvent TestPart("MJPG", reslist(x).ToUpperInvariant())

            runinstance = New DecoderRun(decodetimer, decodemanager, -1, decodepath, SAMPLEVIDEOTYPE.mjpeg, reslist(x), startlist(x), processorcount2, EXITCPUHRESHOLD)
            runinstance.Test()

            result(SAMPLEVIDEOTYPE.mjpeg, x) = runinstance.TaskCount
        Next

        '' ==> h264 test <== 
        For x = 0 To reslist.Count - 1
            RaiseEvent TestPart("H264", reslist(x).ToUpperInvariant())

            runinstance = New DecoderRun(decodetimer, decodemanager, -1, decodepath, SAMPLEVIDEOTYPE.h264, reslist(x), startlist(x), processorcount2, EXITCPUHRESHOLD)
            runinstance.Test()

            result(SAMPLEVIDEOTYPE.h264, x) = runinstance.TaskCount
        Next

        '' ==> h265 test <== 
        For x = 0 To reslist.Count - 1
            RaiseEvent TestPart("H265", reslist(x).ToUpperInvariant())

            runinstance = New DecoderRun(decodetimer, decodemanager, -1, decodepath, SAMPLEVIDEOTYPE.h265, reslist(x), startlist(x), processorcount2, EXITCPUHRESHOLD)
            runinstance.Test()

            result(SAMPLEVIDEOTYPE.h265, x) = runinstance.TaskCount
        Next

        '' ==> av1 test <== 
        For x = 0 To reslist.Count - 1
            RaiseEvent TestPart("AV1", reslist(x).ToUpperInvariant())

            runinstance = New DecoderRun(decodetimer, decodemanager, -1, decodepath, SAMPLEVIDEOTYPE.av1, reslist(x), startlist(x), processorcount2, EXITCPUHRESHOLD)
            runinstance.Test()

            result(SAMPLEVIDEOTYPE.av1, x) = runinstance.TaskCount
        Next

        RaiseEvent Tested(result)
    End Sub
End Class
