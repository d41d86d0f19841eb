' Polls a camera's I/O ports over HTTP GET commands and reports input states as metadata items. It
' also switches outputs on, off or for a pulse. Version 0 devices use fixed input and output
' numbers 1 to 8. For version 1 devices, a timer started in Attach repeatedly requests the IOPort
' parameter list, and mapdatacallback turns each port's direction into input and output maps.
' Check, Activate, Deactivate and inputdatacallback all read those maps. Until a listing has been
' parsed, the version 1 maps hold only zeros, so no port is checked, switched or reported.
Imports System.Threading
Imports belnotec
Imports solrenor.Converter

Public Class AxisPullIOParser

	Inherits BasePullIOParser

	' private constants
	Private Const CMDCHECKINPUT As String = "/axis-cgi/io/input.cgi?check="
	Private Const CMDCHECKPORT As String = "/axis-cgi/io/port.cgi?check="
	Private Const CMDACTIONOUTPUT As String = "/axis-cgi/io/output.cgi?action="
	Private Const CMDACTIONPORT As String = "/axis-cgi/io/port.cgi?action="
	Private Const CMDIOCONFIG As String = "/axis-cgi/param.cgi?action=list&group=IOPort"

	' private variables
	Private parserversion As Integer
	''' <summary>
	''' Slot k holds the device port number (1-based) for logical input k+1, and 0 means no port is
	''' mapped. The whole array is replaced when the mapping changes.
	''' </summary>
	Private parserinputmap(0 To 7) As Integer
	''' <summary>
	''' Same layout as parserinputmap, but for logical outputs.
	''' </summary>
	Private parseroutputmap(0 To 7) As Integer
	''' <summary>
	''' Only created for version 1 and released in Detach.
	''' </summary>
	Private configtimer As Timer

	Public Sub New(ByVal address As String, ByVal username As String, ByVal password As String, ByVal timeout As Integer, ByVal usessl As Integer, ByVal deviceid As Short, ByVal callback As DeviceCertificateCallback, ByVal pullinterval As Integer, ByVal version As Integer)
		MyBase.New(address, username, password, timeout, usessl, deviceid, callback, pullinterval)

		parserversion = version
		' Version 0 uses the identity mapping 1..8. Version 1 leaves the maps at zero until the
		' first configuration reply is parsed.
		If parserversion = 0 Then
			For count As Integer = 0 To 7
				parserinputmap(count) = count + 1
			Next count
			For count As Integer = 0 To 7
				parseroutputmap(count) = count + 1
			Next count
		End If

	End Sub

	Public Overrides Sub Attach()

		' The first configuration request goes out after 2 seconds and then every 40 seconds, so
		' port direction changes on the device are picked up while attached.
		If parserversion = 1 Then configtimer = New Timer(AddressOf configtimercallback, Nothing, 2000, 40000)

	End Sub

	Public Overrides Sub Detach()

		MyBase.Detach()
		' The timer is stopped before it is disposed, and the field is cleared so a later Detach
		' does nothing to it.
		If configtimer IsNot Nothing Then configtimer.Change(-1, -1)
		If configtimer IsNot Nothing Then configtimer.Dispose()
		configtimer = Nothing

	End Sub

	Public Overrides Sub Check(ByVal inputs() As Integer)

		Dim parameter As String
		Dim comma As Boolean
		Dim id As Integer

		' Version 0 takes port ids from the caller's inputs array, while version 1 uses the
		' discovered map, with one slot per array position. For example, a map {1,3,0,...}
		' produces "port.cgi?check=1,3".
		parameter = If(parserversion = 1, CMDCHECKPORT, CMDCHECKINPUT)
		comma = False
		For count As Integer = 0 To inputs.Length - 1
			id = If(parserversion = 0, inputs(count), parserinputmap(count))
			' Ids of 0 or less are skipped. If none remain, no request is sent at all.
			If id > 0 Then
				If comma Then parameter &= ","
				parameter &= solrenor.Converter.ToString(id)
				comma = True
			End If
		Next count

		If comma Then executeget(-2, parameter, "CMDCHECKINPUT", True, Nothing, Nothing, False, "", "")

	End Sub

	Public Overrides Sub Activate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

		Dim id As Integer
		Dim command As String

		' output is 1-based, so output 2 reads slot 1. An unmapped output (0) is silently ignored.
		id = parseroutputmap(output - 1)
		If id = 0 Then Return

		' The ":/" suffix sets the port active. With a pulse, the value and "\" are appended, for
		' example "port.cgi?action=4:/500\" for output 2 mapped to port 4 and pulse1 500. Without
		' a pulse the port stays active.
		command = (If(parserversion = 0, CMDACTIONOUTPUT, CMDACTIONPORT)) & solrenor.Converter.ToString(id) & ":/"
		If pulse1 < Integer.MaxValue Then command &= solrenor.Converter.ToString(pulse1) & "\"

		executeget(-2, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

	End Sub

	Public Overrides Sub Deactivate(ByVal output As Integer, Optional ByVal pulse1 As Integer = Integer.MaxValue)

		Dim id As Integer
		Dim command As String

		id = parseroutputmap(output - 1)
		If id = 0 Then Return

		' This mirrors Activate with the symbols reversed: ":\" sets the port inactive, and a
		' pulse appends the value and "/".
		command = (If(parserversion = 0, CMDACTIONOUTPUT, CMDACTIONPORT)) & solrenor.Converter.ToString(id) & ":\"
		If pulse1 < Integer.MaxValue Then command &= solrenor.Converter.ToString(pulse1) & "/"

		executeget(-2, command, "CMDACTIONOUTPUT", False, Nothing, Nothing, False, "", "")

	End Sub

	Protected Overrides Sub mapdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

		Dim multidata() As String
		Dim portmap As SortedList(Of String, String)
		Dim tinputmap() As Integer
		Dim toutputmap() As Integer
		Dim count As Integer
		Dim countin As Integer
		Dim countout As Integer
		Dim countport As Integer
		Dim parameter As String
		Dim items() As String
		Dim direction As String
		Dim ipin As Integer
		Dim ipout As Integer

		' The reply is split into lines on CR and LF, and empty lines are dropped.
		multidata = System.Text.Encoding.ASCII.GetString(data, 0, datasize).Split(New Char() {vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
		If multidata.Length = 0 Then Return

		portmap = New SortedList(Of String, String)
		For count = 0 To multidata.Length - 1
			' Only lines of the form "root.IOPort.I<n>.<...>Direction=<value>" are kept. They are
			' indexed by the full key so they can be looked up by port number.
			If multidata(count).StartsWith("root.IOPort.I") Then
				items = multidata(count).Split("="c)
				If items.Length = 2 AndAlso items(0).EndsWith("Direction") Then portmap(items(0)) = items(1)
			End If
		Next count

		tinputmap = New Integer(0 To 7) {}
		toutputmap = New Integer(0 To 7) {}
		ipin = 0
		ipout = 0
		countport = 0
		direction = ""
		' Ports are walked from I0 upward until the first missing index. A gap therefore hides all
		' higher ports. For example, I0=input, I1=output, I2=input gives inputs {1,3,0,...} and
		' outputs {2,0,...}. Directions other than input or output use up a port number without
		' filling a slot, and at most 8 of each kind are kept.
		Do
			parameter = "root.IOPort.I" & solrenor.Converter.ToString(countport) & ".Direction"
			If portmap.TryGetValue(parameter, direction) Then
				If direction = "input" Then
					If ipin < 8 Then
						tinputmap(ipin) = countport + 1
						ipin += 1
					End If
				ElseIf direction = "output" Then
					If ipout < 8 Then
						toutputmap(ipout) = countport + 1
						ipout += 1
					End If
				End If
				countport += 1
			Else
				Exit Do
			End If
		Loop

		' The old array is swapped for the new one only when some slot differs. Because this is a
		' single reference assignment, other methods see either the old map or the new one, never
		' a half-filled array.
		For countin = 0 To 7
			If parserinputmap(countin) <> tinputmap(countin) Then
				parserinputmap = tinputmap
				Exit For
			End If
		Next countin

		For countout = 0 To 7
			If parseroutputmap(countout) <> toutputmap(countout) Then
				parseroutputmap = toutputmap
				Exit For
			End If
		Next countout

	End Sub

	Protected Overrides Sub inputdatacallback(ByVal state As HTTPParser.HTTPParserState, ByVal data() As Byte, ByVal datasize As Integer, ByVal userdata As Object)

		Dim multidata() As String
		Dim itemlist As MetaItemList
		Dim count As Integer
		Dim c0 As Char
		Dim c1 As Char
		Dim parts() As String
		Dim port As Integer
		Dim value As Integer
		Dim i As Integer

		multidata = System.Text.Encoding.ASCII.GetString(data, 0, datasize).Split(New Char() {vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries)
		If multidata.Length = 0 Then Return

		itemlist = New MetaItemList

		For count = 0 To multidata.Length - 1
			If parserversion = 0 Then
				' Version 0 lines must be exactly 8 characters, such as "input1=1". Character 5 is
				' the input number and character 7 is the state, so only single-digit values are
				' accepted.
				If multidata(count).Length = 8 AndAlso multidata(count).Substring(0, 5) = "input" Then
					c0 = multidata(count)(5)
					c1 = multidata(count)(7)
					If Char.IsDigit(c0) AndAlso Char.IsDigit(c1) Then itemlist.Add(MetaItem.FromInputData(ToInteger(CStr(c0), True), ToInteger(CStr(c1), True)))
				End If
			ElseIf multidata(count).StartsWith("port") Then
				' In version 1, "port3=1" becomes "3=1". The port is then converted back to a
				' logical input through the map. With map {1,3,...}, port 3 is found at slot 1 and
				' reported as input 2 with value 1. Ports that are not mapped are dropped.
				multidata(count) = multidata(count).Substring(4)
				parts = multidata(count).Split("="c)
				If parts.Length = 2 AndAlso Integer.TryParse(parts(0), port) AndAlso Integer.TryParse(parts(1), value) AndAlso port >= 1 AndAlso value >= 0 Then
					i = Array.IndexOf(Of Integer)(parserinputmap, port)
					If i <> -1 Then itemlist.Add(MetaItem.FromInputData(i + 1, value))
				End If
			End If
		Next count

		' The metadata callback is only invoked when at least one input line was recognized.
		If itemlist.Count > 0 Then metadatacallback.Invoke(-2, parserdeviceid, itemlist)

	End Sub

	''' <summary>
	''' Runs on a thread-pool timer thread, not on the caller's thread.
	''' </summary>
	Private Sub configtimercallback(ByVal state As Object)

		executeget(-2, CMDIOCONFIG, "CMDIOCONFIG", True, Nothing, Nothing, False, "", "")

	End Sub

End Class
