Imports belnotec
Imports System.Text

''' <summary>
''' Reads alarm input changes of a Wisenet device from the stw-cgi event monitor stream and
''' drives its alarm outputs.
''' </summary>
Public Class WisenetPushIOParser
    Inherits BasePushIOParser

    Private Const CMDMONITORINPUT As String = "/stw-cgi/eventstatus.cgi?msubmenu=eventstatus&action=monitordiff"
    Private Const CMDACTIONOUTPUT As String = "/stw-cgi/io.cgi?msubmenu=alarmoutput&action=control&AlarmOutput="
    ''' <summary>
    ''' The same monitordiff stream that WisenetEventParser reads; here only its AlarmInput lines
    ''' are used.
    ''' </summary>
    Private inputresponsestring As String = ""

    Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback)
        MyBase.New(address, username, password, timeout, usessl, deviceid, callback)
    End Sub

    Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        sendoutput(output, "On", pulse1)
    End Sub

    Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)
        sendoutput(output, "Off", pulse1)
    End Sub

    Private Sub sendoutput(ByVal output As Integer, ByVal state As String, ByVal pulse1 As Integer)
        Dim command As String = CMDACTIONOUTPUT & solrenor.Converter.ToString(output) & "&State=" & state
        ' Integer.MaxValue means no pulse. A pulse in milliseconds becomes whole seconds, rounded
        ' down but at least one: 2500 gives "&ManualDuration=2s", 300 gives "&ManualDuration=1s".
        If pulse1 < Integer.MaxValue Then command &= "&ManualDuration=" & solrenor.Converter.ToString(Math.Max(1, pulse1 \ 1000)) & "s"
        executeget(-2, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")
    End Sub

    Protected Overrides Function composeiopage() As Boolean
        parserfirstpage = CMDMONITORINPUT
        Return True
    End Function

    Protected Overrides Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        ' Inputs are numbered by the device itself; there is no map to learn.
    End Sub

    Protected Overrides Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)
        ' A new stream starts with an empty buffer, so leftover text from an earlier stream is
        ' never joined to new lines.
        If parserstartflag Then
            parserstartflag = False
            inputresponsestring = ""
        End If

        ' Text that grew past the limit without a line feed is dropped before the new data is
        ' added.
        If inputresponsestring.Length > MAXDATALIMIT Then inputresponsestring = ""
        inputresponsestring &= Encoding.ASCII.GetString(data, 0, datasize)

        ' Only whole lines are parsed; a partial last line waits for more data.
        Dim lastlf As Integer = inputresponsestring.LastIndexOf(vbLf)
        If lastlf < 0 Then Exit Sub
        ' Example: "AlarmInput.1=True\nAlarmIn" parses "AlarmInput.1=True\n" now and keeps
        ' "AlarmIn" for the next call.
        Dim complete As String = inputresponsestring.Substring(0, lastlf + 1)
        inputresponsestring = inputresponsestring.Substring(lastlf + 1)

        Dim metalist As MetaItemList = parseinputlines(complete, maininputs)
        If metalist.Count > 0 Then metadatacallback.Invoke(-1, parserdeviceid, metalist)
    End Sub

    ''' <summary>
    ''' Turns "AlarmInput.2=True" lines into input items for the watched inputs (slot n-1 holds n).
    ''' </summary>
    Friend Shared Function parseinputlines(ByVal text As String, ByVal watched() As Integer) As MetaItemList
        Dim metalist As New MetaItemList
        ' Splitting on both CR and LF with empty entries removed treats CRLF and LF endings alike.
        Dim lines() As String = text.Split(New Char() {vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
        For i As Integer = 0 To lines.Length - 1
            Dim line As String = lines(i).Trim
            If line.StartsWith("AlarmInput.", StringComparison.OrdinalIgnoreCase) Then
                ' 11 is the length of "AlarmInput.", so parts holds the input number and its
                ' state.
                Dim parts() As String = line.Substring(11).Split("="c)
                Dim port As Integer
                ' With watched {1,0,3}, port 3 passes, while port 2 (slot holds 0), port 4 (past
                ' the end) and non-numeric numbers are skipped.
                If parts.Length = 2 AndAlso Integer.TryParse(parts(0), port) AndAlso port >= 1 AndAlso port <= watched.Length AndAlso watched(port - 1) = port Then
                    ' Any state other than "True", compared without case, is reported as 0.
                    metalist.Add(MetaItem.FromInputData(port, If(String.Compare(parts(1).Trim, "True", True) = 0, 1, 0)))
                End If
            End If
        Next
        ' The list may be empty; this class and WisenetPullIOParser invoke the metadata callback
        ' only when it is not.
        Return metalist
    End Function

End Class
