Imports belnotec

''' <summary>
''' Polls the alarm inputs of a Wisenet device over stw-cgi and drives its alarm outputs. The
''' device answers "AlarmInput.&lt;n&gt;=True|False" lines.
''' </summary>
Public Class WisenetPullIOParser

	Inherits BasePullIOParser

	' private constants
	Private Const CMDCHECKINPUT As String = "/stw-cgi/eventstatus.cgi?msubmenu=eventstatus&action=check"
	Private Const CMDACTIONOUTPUT As String = "/stw-cgi/io.cgi?msubmenu=alarmoutput&action=control&AlarmOutput="

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal pullinterval As Integer)
		MyBase.New(address, username, password, timeout, usessl, deviceid, callback, pullinterval)
	End Sub

	Public Overrides Sub Check(ByVal inputs() As Integer)

		' The status page reports every input at once; the reply is filtered by the watched list.
		For count As Integer = 0 To inputs.Length - 1
			If inputs(count) > 0 Then
				executeget(-2, CMDCHECKINPUT, "CMDCHECKINPUT", True, Nothing, Nothing, False, "", "")
				Return
			End If
		Next count

	End Sub

	Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

		sendoutput(output, "On", pulse1)

	End Sub

	Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

		sendoutput(output, "Off", pulse1)

	End Sub

	Private Sub sendoutput(ByVal output As Integer, ByVal state As String, ByVal pulse1 As Integer)

		Dim command As String = CMDACTIONOUTPUT & solrenor.Converter.ToString(output) & "&State=" & state
		' A pulse is given to the device as a manual duration in seconds, at least one.
		If pulse1 < Integer.MaxValue Then command &= "&ManualDuration=" & solrenor.Converter.ToString(Math.Max(1, pulse1 \ 1000)) & "s"

		executeget(-2, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

	End Sub

	Protected Overrides Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

		' Inputs and outputs are numbered by the device itself; there is no map to learn.

	End Sub

	Protected Overrides Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

		Dim itemlist As MetaItemList = WisenetPushIOParser.parseinputlines(System.Text.Encoding.ASCII.GetString(data, 0, datasize), maininputs)

		If itemlist.Count > 0 Then metadatacallback.Invoke(-2, parserdeviceid, itemlist)

	End Sub

End Class
