Imports System.Drawing
Imports belnotec

''' <summary>
''' One anonymization source of a device: objects of the listed classes (all classes when the
''' list is empty) whose base point lies in the zone get the effect. delay is in milliseconds,
''' inflate in percent of the object size added on each side. Coordinates are the zone's
''' 100 000 based ones.
''' </summary>
Public Class AnonymSource
    Public deviceid As Short
    Public pointlist As List(Of PointF)
    Public objectlist As List(Of Integer)
    Public reliability As Single
    Public effect As Integer
    Public level As Integer
    Public delay As Integer
    Public inflate As Integer

    Public Function Contains(p As IntPoint) As Boolean
        Dim result As Boolean = False
        Dim j As Integer = pointlist.Count - 1
        For i As Integer = 0 To pointlist.Count - 1
            If (pointlist(i).Y > p.y) <> (pointlist(j).Y > p.y) AndAlso (p.x < (pointlist(j).X - pointlist(i).X) * (p.y - pointlist(i).Y) / (pointlist(j).Y - pointlist(i).Y) + pointlist(i).X) Then
                result = Not result
            End If
            j = i
        Next
        Return result
    End Function

End Class

''' <summary>
''' The sources of one device and the actions found by the detections passed to it. An action
''' found at timestamp t by a source with delay d covers the video samples from t - d to t + d,
''' so samples held back by maxsourcedelay are covered before the object is detected.
''' </summary>
Public Class AnonymSourceList
    Inherits List(Of AnonymSource)

    ''' <summary>
    ''' Each action found, with the timestamp of its detection and the delay of its source.
    ''' </summary>
    Private actionhistory As New List(Of Tuple(Of Long, Long, VideoAction))

    ''' <summary>
    ''' The largest delay of the sources in timestamp units (100 ns).
    ''' </summary>
    Public ReadOnly Property maxsourcedelay As Long
        Get
            Dim result As Long = 0
            For Each source As AnonymSource In Me
                result = Math.Max(result, source.delay * 10000L)
            Next
            Return result
        End Get
    End Property

    Public Sub PassData(data As ObjectData)
        Dim found As New List(Of Tuple(Of Long, Long, VideoAction))
        For Each source As AnonymSource In Me
            For Each trackedobject As TrackedObject In data.trackedobjects
                If trackedobject.confidencefloat < source.reliability Then Continue For
                If source.objectlist.Count > 0 AndAlso Not source.objectlist.Contains(trackedobject.classid) Then Continue For
                If Not source.Contains(trackedobject.basepoint) Then Continue For
                Dim box As IntRectangle = trackedobject.boundingbox
                Dim dx As Integer = box.width * source.inflate \ 100
                Dim dy As Integer = box.height * source.inflate \ 100
                Dim action As New VideoAction() With {
                    .effect = source.effect,
                    .level = source.level,
                    .where = New Rectangle(box.left - dx, box.top - dy, box.width + 2 * dx, box.height + 2 * dy)
                   }
                found.Add(Tuple.Create(data.relativetimestamp, source.delay * 10000L, action))
            Next
        Next
        SyncLock actionhistory
            actionhistory.AddRange(found)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Samples come in timestamp order, so entries that can cover no later sample are dropped.
    ''' </summary>
    Public Function GetActionList(timestamp As Long) As VideoActionList
        Dim result As New VideoActionList() With {.timestamp = timestamp}
        SyncLock actionhistory
            actionhistory.RemoveAll(Function(entry) entry.Item1 + entry.Item2 < timestamp)
            For Each entry As Tuple(Of Long, Long, VideoAction) In actionhistory
                If Math.Abs(entry.Item1 - timestamp) <= entry.Item2 Then
                    result.Add(entry.Item3)
                End If
            Next
        End SyncLock
        Return result
    End Function

End Class
