' Keeps a rolling window of recent media samples in a fixed 512-slot ring, so that the window
' always starts on a video keyframe and stays within a duration and byte budget. Setup sets the
' limits. PassSample appends a sample and drops the oldest ones to keep those rules. Flush hands
' the buffered samples, oldest first, to FlushSample handlers and then empties the ring.
Imports belnotec

Public Class MediaSampleBuffer

    ''' <summary>
    ''' remaining counts the buffered samples after this one. accepted starts False, so a handler
    ''' must set it True or the rest of that keyframe run is skipped.
    ''' </summary>
    Public Event FlushSample(sample As MediaSample, remaining As Integer, ByRef accepted As Boolean)

    Private Const MAXSAMPLES = 512

    Private maxduration As Long
    Private maxsize As Integer

    Private fifobuffer(MAXSAMPLES - 1) As MediaSample
    Public samplecount As Integer
    Private firstindex As Integer
    ''' <summary>
    ''' Starting at -1 lets the first increment in PassSample land on slot 0 of an empty ring.
    ''' </summary>
    Private lastindex As Integer = -1
    Private actualduration As Long
    Private actualsize As Integer

    Public Sub New()

    End Sub

    Public Sub Setup(duration As Integer, size As Integer)
        ' Scaled by 10000 so it can be compared with timestamp differences; Setup(2000, n) gives
        ' 20,000,000.
        maxduration = CLng(duration) * 10000L
        maxsize = size
    End Sub

    Public Sub PassSample(sample As MediaSample)
        Dim i As Integer
        ' When the ring is full, this drops the oldest samples until the front is a keyframe or
        ' the ring is empty, which frees at least one slot.
        If samplecount = MAXSAMPLES Then
            While True
                actualsize -= fifobuffer(firstindex).datasize
                fifobuffer(firstindex) = Nothing
                samplecount -= 1
                If samplecount = 0 Then
                    firstindex = 0
                    lastindex = -1
                    Exit While
                End If
                firstindex += 1
                If firstindex = MAXSAMPLES Then
                    firstindex = 0
                End If
                If fifobuffer(firstindex).videokeyframe Then
                    Exit While
                End If
            End While
        End If

        lastindex += 1
        If lastindex = MAXSAMPLES Then
            lastindex = 0
        End If
        fifobuffer(lastindex) = sample
        samplecount += 1
        actualduration = fifobuffer(lastindex).absolutetimestamp - fifobuffer(firstindex).absolutetimestamp
        actualsize += fifobuffer(lastindex).datasize

        ' The loop bound is fixed when the loop starts. The front is trimmed while either limit is
        ' exceeded or the front is not a keyframe, and this can remove the sample just added.
        For i = 0 To samplecount - 1
            If actualduration <= maxduration And actualsize <= maxsize And fifobuffer(firstindex).videokeyframe Then
                Exit For
            End If

            actualsize -= fifobuffer(firstindex).datasize
            fifobuffer(firstindex) = Nothing
            samplecount -= 1
            If samplecount = 0 Then
                firstindex = 0
                lastindex = -1
                Exit Sub
            End If

            firstindex += 1
            If firstindex = MAXSAMPLES Then
                firstindex = 0
            End If
            actualduration = fifobuffer(lastindex).absolutetimestamp - fifobuffer(firstindex).absolutetimestamp
        Next

    End Sub

    Public Function Flush(raise As Boolean) As Boolean
        Dim index As Integer
        Dim accepted As Boolean
        Dim dispensed As Boolean
        index = firstindex
        Flush = False
        ' The result is True only if a keyframe was reached and no handler refused a sample from
        ' the last keyframe onward.
        For i As Integer = 0 To samplecount - 1
            If raise Then
                If fifobuffer(index).videokeyframe Then
                    dispensed = False
                    Flush = True
                End If
                ' After a refusal, samples are cleared without being raised until the next
                ' keyframe resets dispensed.
                If Not dispensed Then
                    RaiseEvent FlushSample(fifobuffer(index), samplecount - i - 1, accepted)
                    If Not accepted Then
                        dispensed = True
                        Flush = False
                    End If
                End If
            End If
            fifobuffer(index) = Nothing
            index += 1
            If index = MAXSAMPLES Then
                index = 0
            End If
        Next
        firstindex = 0
        lastindex = -1
        samplecount = 0
        actualsize = 0
    End Function

End Class
