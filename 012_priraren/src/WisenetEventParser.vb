Imports belnotec

''' <summary>
''' Reads the stw-cgi event monitor stream of a Wisenet device. Each "Channel.&lt;n&gt;.&lt;Event&gt;=True|False"
''' line of the device's channel is raised as a dynamic event source named after the event, with
''' its state as the "State" data item.
''' </summary>
Public Class WisenetEventParser
    Inherits EventParser

    Private Const CMDMONITOR As String = "/stw-cgi/eventstatus.cgi?msubmenu=eventstatus&action=monitordiff"

    Private eventposition As Integer

    Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal deviceport As Integer)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback, deviceport)
        parserfirstpage = CMDMONITOR
    End Sub

    Protected Overrides Sub attachdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer)
        Dim restart As Boolean = parserstartflag
        Dim previous As Integer = If(parsereventdata Is Nothing, 0, parsereventdata.Length)
        MyBase.attachdatacallback(state, data, datasize)
        ' The base empties the text at a new stream or at its limit (the text then got shorter);
        ' the read position follows.
        If restart OrElse parsereventdata.Length < previous Then eventposition = 0

        Dim lastlf As Integer = parsereventdata.LastIndexOf(vbLf)
        If lastlf < eventposition Then Exit Sub

        Dim lines() As String = parsereventdata.Substring(eventposition, lastlf + 1 - eventposition).Split(New Char() {vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
        eventposition = lastlf + 1

        ' Channels are 0-based on the device; port 0 and 1 both select channel 0.
        Dim channelprefix As String = "Channel." & solrenor.Converter.ToString(Math.Max(0, parserdeviceport - 1)) & "."

        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i).Trim
            Dim name As String = Nothing
            If line.StartsWith(channelprefix, StringComparison.OrdinalIgnoreCase) Then
                name = line.Substring(channelprefix.Length)
            ElseIf Not line.StartsWith("Channel.", StringComparison.OrdinalIgnoreCase) Then
                name = line
            End If
            If name Is Nothing Then Continue For

            Dim parts() As String = name.Split("="c)
            If parts.Length <> 2 OrElse parts(0).Trim = "" Then Continue For

            Dim dynevent As New DynamicEventSource
            dynevent.realname = parts(0).Trim
            dynevent.datastore.Add("State", DynamicEventItem.FromNames("State", "State", parts(1).Trim))
            firenotifyevent(parserdeviceid, dynevent)
        Next
    End Sub

End Class
