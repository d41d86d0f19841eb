Option Explicit On
Imports System.Text, System.Data
''' <summary>
''' Base for a single JSON member; each subclass renders both the name and the value in ToString.
''' </summary>
Public MustInherit Class JSONKey(Of T)
	Public name As String
	Public value As T
	
	Public MustOverride Overrides Function ToString() As String
	
	Protected Function escapejson(value As String) As String
		' Backslashes are replaced before quotes, so the backslash added in front of a quote is
		' not doubled again.
		Dim escaped As String = solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(value, "\", "\\", False, False), """", "\""", False, False)
		If escaped Is Nothing Then Return escaped
		Dim sb As New StringBuilder(escaped.Length)
		For Each c As Char In escaped
			If AscW(c) < 32 Then sb.Append("\u" & AscW(c).ToString("x4")) Else sb.Append(c)
		Next
		Return sb.ToString()
	End Function
	
End Class

Public Class JSONStringKey
Inherits JSONKey(Of String)
	Public Overrides Function ToString() As String
		' Both name and value are escaped and quoted, for example "city":"Brno".
		Return """" & escapejson(name) & """:""" & escapejson(value) & """"
	End Function
End Class

Public Class JSONIntKey
Inherits JSONKey(Of Integer)
	Public Overrides Function ToString() As String
		' The value is written unquoted; for example, name "id" and value 5 give "id":5.
		Return """" & escapejson(name) & """:" & solrenor.Converter.ToString(value)
	End Function
End Class

Public Class JSONLongKey
Inherits JSONKey(Of Long)
	Public Overrides Function ToString() As String
		Return """" & escapejson(name) & """:" & solrenor.Converter.ToString(value)
	End Function
End Class
