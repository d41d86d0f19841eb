' Describes one monitor slot assignment of server, device and stream. It is written as
' space-separated numbers in the order monitor, submonitor, server, device, stream, and parsed
' back from that same form.
Imports solrenor

Public Structure WallMonitor
    Public monitor As Integer
    Public submonitor As Integer
    Public serverid As Short
    Public deviceid As Short
    Public streamid As Integer
    Public Overrides Function ToString() As String
        Dim result As String = ""
        result = Converter.ToString(monitor) + " " +
            Converter.ToString(submonitor) + " " +
            Converter.ToString(serverid) + " " +
            Converter.ToString(deviceid) + " " +
            Converter.ToString(streamid)
        Return result
    End Function
    Public Shared Function FromString(source As String) As WallMonitor
        ' Split with no arguments splits on whitespace, and each extra space between numbers
        ' yields an empty entry that shifts the later fields.
        Dim values As String() = source.Split()
        Dim result As WallMonitor
        result.monitor = Converter.ToInteger(values(0))
        result.submonitor = Converter.ToInteger(values(1))
        result.serverid = Converter.ToShort(values(2))
        result.deviceid = Converter.ToShort(values(3))
        ' The stream field is optional, so a four-field string such as "0 1 2 3" leaves streamid
        ' at 0.
        If UBound(values) >= 4 Then
            result.streamid = Converter.ToInteger(values(4))
        End If
        Return result
    End Function
End Structure
