Imports System.Text

''' <summary>
''' Text helpers shared by the parts. SafeJoin and SafeSplit build and read the nested fields of
''' the client protocol: level 0 parts are separated by a space, level 1 by "|", level 2 by "~".
''' A separator or "\" inside a part is written with a leading "\", so SafeSplit gives back the
''' parts SafeJoin was given, also where a part holds an already joined lower level.
''' </summary>
Public Class StringHelper

	Private Const ESCAPECHAR As Char = "\"c
	Private Shared ReadOnly separators() As Char = {" "c, "|"c, "~"c}

	''' <summary>
	''' Joins the parts with the separator of the given level, escaping "\" and that separator.
	''' </summary>
	Public Shared Function SafeJoin(ByVal level As Integer, ByVal ParamArray parts() As String) As String

		Dim separator As Char = separators(level)
		Dim result As New StringBuilder

		For i As Integer = 0 To parts.Length - 1
			If i > 0 Then result.Append(separator)
			If parts(i) = "" Then Continue For
			For Each c As Char In parts(i)
				If c = ESCAPECHAR OrElse c = separator Then result.Append(ESCAPECHAR)
				result.Append(c)
			Next
		Next

		Return result.ToString

	End Function

	''' <summary>
	''' Splits text joined by SafeJoin at the same level. Empty or Nothing text gives no parts.
	''' </summary>
	Public Shared Function SafeSplit(ByVal level As Integer, ByVal text As String) As String()

		Dim parts As New List(Of String)
		If text = "" Then Return parts.ToArray

		Dim separator As Char = separators(level)
		Dim part As New StringBuilder
		Dim i As Integer = 0

		While i < text.Length
			Dim c As Char = text(i)
			If c = ESCAPECHAR AndAlso i + 1 < text.Length Then
				i += 1
				part.Append(text(i))
			ElseIf c = separator Then
				parts.Add(part.ToString)
				part.Length = 0
			Else
				part.Append(c)
			End If
			i += 1
		End While
		parts.Add(part.ToString)

		Return parts.ToArray

	End Function

	''' <summary>
	''' Replaces every occurrence of find, or only the first one when firstonly is set. Nothing or
	''' empty text and an empty find return the text unchanged.
	''' </summary>
	Public Shared Function SafeReplace(ByVal text As String, ByVal find As String, ByVal replacement As String, ByVal ignorecase As Boolean, ByVal firstonly As Boolean) As String

		If text = "" OrElse find = "" Then Return text

		Dim comparison As StringComparison = If(ignorecase, StringComparison.OrdinalIgnoreCase, StringComparison.Ordinal)
		Dim result As New StringBuilder
		Dim start As Integer = 0
		Dim index As Integer = text.IndexOf(find, comparison)

		While index >= 0
			result.Append(text, start, index - start)
			result.Append(replacement)
			start = index + find.Length
			If firstonly Then Exit While
			index = text.IndexOf(find, start, comparison)
		End While
		result.Append(text, start, text.Length - start)

		Return result.ToString

	End Function

	''' <summary>
	''' The name after the last "\" or "/" of a path, without its extension unless withextension
	''' is set.
	''' </summary>
	Public Shared Function FileGetFileName(ByVal path As String, ByVal withextension As Boolean) As String

		If path = "" Then Return ""

		Dim name As String = path.Substring(path.LastIndexOfAny(New Char() {"\"c, "/"c}) + 1)
		If Not withextension Then
			Dim dot As Integer = name.LastIndexOf("."c)
			If dot > 0 Then name = name.Substring(0, dot)
		End If

		Return name

	End Function

	Public Shared Function ContainsAnyOf(ByVal text As String, ByVal chars() As Char) As Boolean

		If text = "" Then Return False
		Return text.IndexOfAny(chars) >= 0

	End Function

End Class
