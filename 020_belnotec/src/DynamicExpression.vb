' Turns a filter string into parallel key and value lists, compiles each value into a
' DynamicEventItem, and tests another parsed expression against them. Callers run Parse, then
' Compile, before Check. Check looks up each key in the other expression by exact string, and
' every item must pass. When columns are allowed, "key: value" pairs are extracted. Otherwise the
' whole text becomes one value under an empty key, or, when the old syntax is allowed, under sub1,
' sub2 and so on, taken from a bracketed '|' list.
Imports solrenor

Public Class DynamicExpression
	Public dynamicsourceid As DEVICESOURCE
	Public dynamickeylist As New List(Of String)
	Public dynamicvaluelist As New List(Of String)
	Public dynamicitemlist As New List(Of DynamicEventItem)
	Public dynamichascolumns As Boolean
	Private dynamicfilter As String
	Private dynamicallowcolumns As Boolean
	Private dynamicallowcase As Boolean
	Private dynamicallowold As Boolean

	Public Sub Parse(ByVal filter As String, ByVal allowcolumns As Boolean, ByVal allowcase As Boolean, ByVal allowold As Boolean)
		dynamicfilter = filter
		dynamicallowcolumns = allowcolumns
		dynamicallowcase = allowcase
		dynamicallowold = allowold
		parsecolumnkeys()
	End Sub

	Public Sub Reset()
		dynamickeylist.Clear()
		dynamicvaluelist.Clear()
		dynamicitemlist.Clear()
	End Sub

	Public Function GetValueForKey(ByVal key As String) As String
		For i = 0 To dynamickeylist.Count - 1
			If dynamickeylist(i) = key Then Return dynamicvaluelist(i)
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Item i belongs to key i, and Check relies on that when it indexes dynamicitemlist.
	''' </summary>
	Public Sub Compile()
		For i = 0 To dynamickeylist.Count - 1
			Dim item As New DynamicEventItem
			item.dynamicvalue = dynamicvaluelist(i)
			item.Compile(True, True)
			dynamicitemlist.Add(item)
		Next
	End Sub

	Public Function Check(ByVal realexpression As DynamicExpression) As Boolean
		' An expression with no keys matches any other expression.
		If dynamickeylist.Count = 0 Then Return True

		For i = 0 To dynamickeylist.Count - 1
			Dim key As String = dynamickeylist(i)

			Dim value As String = realexpression.GetValueForKey(key)
			If value Is Nothing Then Return False

			Dim realitem As New DynamicEventItem
			realitem.dynamicvalue = value
			If Not dynamicitemlist(i).Check(realitem) Then Return False
		Next
		Return True
	End Function

	Private Sub parsecolumnkeys()
		If dynamicfilter = "" Then Return

		' Escaped colons are swapped for a placeholder so they are not read as key separators,
		' then restored after keys and values are cut out.
		Dim filterstring As String = dynamicfilter.Replace("\:", "atsescapedcolon")
		If dynamicallowcolumns Then
			' Normalises the text so each key ends in ':' followed by exactly one space: "a :b"
			' becomes "a : b" and then "a: b", doubled colons and spaces collapse, and leading
			' colons are removed.
			filterstring = filterstring.Replace(":", ": ")
			While filterstring.Contains(" :") : filterstring = filterstring.Replace(" :", ":") : End While
			While filterstring.Contains("::") : filterstring = filterstring.Replace("::", ":") : End While
			While filterstring.Contains("  ") : filterstring = filterstring.Replace("  ", " ") : End While
			filterstring = filterstring.TrimStart(":"c)
			Dim args() As String = filterstring.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
			For i = 0 To args.Length - 1
				Dim pos As Integer = args(i).IndexOf(":"c)
				' Tokens with no colon, or starting with one, are value words; a kept key includes
				' its trailing colon, e.g. "cam:".
				If pos < 1 Then Continue For
				dynamickeylist.Add(args(i).Substring(0, pos + 1))
			Next
		End If

		' Reached when no key was found or columns are not allowed, so the whole text is treated
		' as a single value.
		If dynamickeylist.Count = 0 Then
			dynamichascolumns = False

			filterstring = filterstring.Trim().Replace("atsescapedcolon", ":")
			If filterstring = "" Then Return
			If Not dynamicallowold Then
				dynamickeylist.Add("")
				dynamicvaluelist.Add(filterstring)
				Return
			End If

			dynamichascolumns = True
			Dim opencurlybrace As Integer = filterstring.IndexOf("[")
			' Without a bracket pair, the text is one value under sub1; "x [a | b]" yields sub1=a
			' and sub2=b, and the text outside the brackets is dropped.
			Dim closecurlybrace As Integer = filterstring.IndexOf("]", opencurlybrace + 1)
			If opencurlybrace = -1 OrElse closecurlybrace = -1 Then
				dynamickeylist.Add("sub1")
				dynamicvaluelist.Add(filterstring)
				Return
			End If

			filterstring = filterstring.Substring(opencurlybrace + 1, closecurlybrace - opencurlybrace - 1).Trim()
			Dim splitleft() As String = filterstring.Split("|"c)
			For i = 0 To splitleft.Length - 1
				dynamickeylist.Add("sub" & Converter.ToString(i + 1))
				dynamicvaluelist.Add(splitleft(i).Trim())
			Next
			Return
		End If

		' parsecolumnvalues searches the normalised text, so dynamicfilter is replaced with it
		' first.
		dynamicfilter = filterstring
		parsecolumnvalues()
	End Sub

	Private Sub parsecolumnvalues()
		Dim realkeylist As New List(Of String)(dynamickeylist.Count)
		Dim realvaluelist As New List(Of String)(dynamickeylist.Count)
		Dim usedkeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		Dim lastpos As Integer
		For i = 0 To dynamickeylist.Count - 1
			Dim key As String = dynamickeylist(i)
			' Each search starts at the previous value, so repeated keys are found in order.
			' Example: "cam: 5 zone: a" gives cam starting at 4 and ending at 6, so cam=5, then
			' zone=a running to the end.
			Dim valuestart As Integer = dynamicfilter.IndexOf(key, lastpos) + key.Length
			Dim valueend As Integer = If(i < dynamickeylist.Count - 1, dynamicfilter.IndexOf(dynamickeylist(i + 1), valuestart) - 1, dynamicfilter.Length)
			lastpos = valuestart
			Dim value As String = dynamicfilter.Substring(valuestart, valueend - valuestart).Trim().Replace("atsescapedcolon", ":")
			key = key.TrimEnd(":"c).Replace("atsescapedcolon", ":")
			' Duplicate keys, compared without case, keep only their first value; keys are
			' lowercased unless case is allowed, because Check compares exactly.
			If usedkeys.Contains(key) Then Continue For

			usedkeys.Add(key)
			realkeylist.Add(If(dynamicallowcase, key, key.ToLowerInvariant()))
			realvaluelist.Add(value)
		Next
		dynamickeylist = realkeylist
		dynamicvaluelist = realvaluelist
		dynamichascolumns = dynamickeylist.Count > 0
	End Sub
End Class
