''' <summary>
''' A camera's list of video resolutions as "WIDTHxHEIGHT" items, read from the resolution lists
''' the detector gets from the devices and written back comma separated, largest first after Sort.
''' Items that are no resolution are skipped, and each resolution is kept once.
''' </summary>
Public Class DeviceResolutionHelper
    Private resolutions As New List(Of IntSize)

    Public Shared Function FromEmpty() As DeviceResolutionHelper
        Return New DeviceResolutionHelper
    End Function

    Public Shared Function FromString(ByVal source As String) As DeviceResolutionHelper
        Dim helper As New DeviceResolutionHelper
        For Each item As String In source.Split(","c)
            helper.AddString(item)
        Next
        Return helper
    End Function

    Public Sub AddString(ByVal item As String)
        Dim parts() As String = item.Trim().Split("x"c, "X"c)
        If parts.Length <> 2 Then Return
        Dim width, height As Integer
        If Not Integer.TryParse(parts(0), width) OrElse Not Integer.TryParse(parts(1), height) Then Return
        If width <= 0 OrElse height <= 0 Then Return
        Dim size As New IntSize(width, height)
        For Each known As IntSize In resolutions
            If known = size Then Return
        Next
        resolutions.Add(size)
    End Sub

    Public Function IsEmpty() As Boolean
        Return resolutions.Count = 0
    End Function

    Public Sub Sort()
        resolutions.Sort(Function(a, b) If(a.width <> b.width, b.width.CompareTo(a.width), b.height.CompareTo(a.height)))
    End Sub

    Public Overrides Function ToString() As String
        Dim items As New List(Of String)
        For Each size As IntSize In resolutions
            items.Add(solrenor.Converter.ToString(size.width) & "x" & solrenor.Converter.ToString(size.height))
        Next
        Return String.Join(",", items)
    End Function
End Class
