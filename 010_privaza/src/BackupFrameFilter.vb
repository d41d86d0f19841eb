Imports belnotec
''' <summary>
''' Thins video to about framerate keyframes per second, with 10,000,000 ticks per second.
''' </summary>
Public Class BackupFrameFilter
    Dim baseframerate As Integer
    Dim baseinterval As Long
    Dim timestamp As Long
    Public Sub New(ByVal framerate As Integer)
        baseframerate = framerate
        If framerate > 0 Then
            ' "/" divides as floating point and the result is rounded to Long. For example, 3
            ' fps gives 3333333.
            baseinterval = 10000000 / framerate
        End If
    End Sub
    Public Function Filter(ByVal sample As MediaSample) As Boolean
        If baseframerate = 0 Then
            Return True
        End If
        ' While thinning, non-keyframes are always dropped.
        If Not sample.videokeyframe Then
            Return False
        End If
        If timestamp = 0 Then
            timestamp = sample.relativetimestamp
        End If
        If sample.relativetimestamp >= timestamp Then
            timestamp += baseinterval
            ' If samples fall behind the schedule, the next due time is one interval after the
            ' current sample, so a gap never releases a burst of frames.
            If timestamp < sample.relativetimestamp Then
                timestamp = sample.relativetimestamp + baseinterval
            End If
            Return True
        End If
        Return False
    End Function
End Class
