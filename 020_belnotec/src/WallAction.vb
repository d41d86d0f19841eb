' Holds one step of a wall cycle: a view id, a delay and its monitor assignments. It round-trips
' through a pipe-separated string of the form "view|delay|monitor|monitor…", where each monitor
' part is a WallMonitor string.
Imports solrenor

Public Class WallAction
    Public viewid As Integer
    Public delay As Integer
    Public actionlist As New List(Of WallMonitor)
    Public Overrides Function ToString() As String
        Dim temp As New Text.StringBuilder
        temp.Append(Converter.ToString(viewid) + "|" + Converter.ToString(delay))
        For i = 0 To actionlist.Count - 1
            temp.Append("|" + actionlist.Item(i).ToString())
        Next
        Return temp.ToString
    End Function
    Public Shared Function FromString(source As String) As WallAction
        Dim result As New WallAction
        Dim values As String() = source.Split({"|"c})
        result.viewid = Converter.ToInteger(values(0))
        result.delay = Converter.ToInteger(values(1))
        ' Monitors start at index 2. For "5|10" the upper bound is -1, so the list stays empty;
        ' for "5|10|0 1 2 3 4" it holds one monitor.
        For i = 0 To values.Length - 2 - 1
            result.actionlist.Add(WallMonitor.FromString(values(i + 2)))
        Next
        Return result
    End Function
End Class
