' Parses and re-serialises a pipe-separated list of channel entries, each written as a name
' followed by a device id in square brackets. DLNAChannelList.Import splits the text on '|' and
' keeps only the entries that DLNAChannel.FromString accepts. Export joins each entry's source
' text back with '|', and uses the marker EMPTY for a list with no entries.
Imports solrenor

Public Class DLNAChannelList
	Inherits List(Of DLNAChannel)

	''' <summary>
	''' The text EMPTY adds nothing, and parsed entries are appended after any entries the list
	''' already holds.
	''' </summary>
	Public Sub Import(ByVal channeldata As String, ByVal updatesource As Boolean)
		If channeldata <> "EMPTY" Then
			Dim list() As String = channeldata.Split("|"c)
			For i = 0 To UBound(list)
				Dim ch As DLNAChannel = DLNAChannel.FromString(list(i), updatesource)
				If ch IsNot Nothing Then Add(ch)
			Next
		End If
	End Sub

	Public Function Export() As String
		Dim sb As New Text.StringBuilder
		If Count = 0 Then Return "EMPTY"

		For i = 0 To Count - 1
			sb.Append(Item(i).source & "|")
		Next
		' Drops the trailing '|', which always exists here because the Count = 0 case has already
		' returned.
		sb.Length -= 1
		Export = sb.ToString()
	End Function
End Class

Public Class DLNAChannel
	Public name As String
	Public deviceid As Short
	Public source As String
	Public file As String

	''' <summary>
	''' Example: " Cam 1 [ 12 ] " gives name "Cam 1" and deviceid 12; source keeps the raw text
	''' unless updatesource rewrites it through ToString.
	''' </summary>
	Public Shared Function FromString(ByVal dlna As String, ByVal updatesource As Boolean) As DLNAChannel
		Dim c As New DLNAChannel
		c.source = dlna

		Dim input As String = dlna.Replace("|", "").Trim()
		If input = "" Then Return Nothing

		Dim openBracketPos As Integer = input.IndexOf("["c)
		Dim closeBracketPos As Integer = input.IndexOf("]"c)
		If openBracketPos = -1 OrElse closeBracketPos = -1 OrElse closeBracketPos < openBracketPos Then Return Nothing

		Dim id As String = input.Substring(0, openBracketPos).Trim()
		Dim deviceid As String = input.Substring(openBracketPos + 1, (closeBracketPos - openBracketPos) - 1).Trim()
		If id = "" OrElse deviceid = "" Then Return Nothing

		c.name = id
		Dim result As Short
		If CommonShared.ParseValue(deviceid, result) AndAlso result > 0 AndAlso result <= 999 Then c.deviceid = result

		' A non-numeric id, or one outside 1 to 999, leaves deviceid at 0, so the entry is
		' rejected.
		If c.deviceid = 0 Then Return Nothing

		If updatesource Then c.source = c.ToString()
		Return c
	End Function

	Public Overrides Function ToString() As String
		Return name & " [" & Converter.ToString(deviceid) & "]"
	End Function
End Class
