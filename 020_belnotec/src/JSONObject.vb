Option Explicit On
Imports System.Text, System.Data
''' <summary>
''' 	Třída pro jednoduchou generaci textu popisujícího JSON objekt
'''		Podporuje vytváření pouze jednorezinného objektu
''' </summary>
Public Class JSONObject
	Private keylist As New List(Of String)

	''' <summary>
	''' The key is rendered to text at once, and the same object is returned so that calls can be
	''' chained. Duplicate names are not checked.
	''' </summary>
	Public Function AddKey(name As String, value As String) As JSONObject
		Dim key = New JSONStringKey With { .name = name, .value = value }
		keylist.Add(key.ToString())
		Return Me
	End Function

	Public Function AddKey(name As String, value As Integer) As JSONObject
		Dim key = New JSONIntKey With { .name = name, .value = value }
		keylist.Add(key.ToString())
		Return Me
	End Function
	
	Public Function AddKey(name As String, value As Int64) As JSONObject
		Dim key = New JSONLongKey With { .name = name, .value = value }
		keylist.Add(key.ToString())
		Return Me
	End Function
		
	Public Overrides Function ToString() As String
		' For example, keys "a"="x" and "b"=1 give an opening brace line, then "a":"x", and "b":1
		' on their own lines indented four spaces, then a closing brace.
		If keylist.Count = 0 Then Return "{ }"
		Dim sb As New StringBuilder
		sb.Append("{" & vbNewLine)
		For i = 0 To keylist.Count - 1
			sb.Append("    ")
			sb.Append(keylist(i))
			' Every entry except the last gets a trailing comma.
			If i < keylist.Count - 1 Then sb.Append(",")
			sb.Append(vbNewLine)
		Next
		sb.Append("}")
		Return sb.ToString()
	End Function
	
End Class
