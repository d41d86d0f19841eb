Option Explicit On
Imports System.Text, System.Data
Public Class SimpleJSON

	''' <summary>
	''' Every value is converted to text and quoted, so an integer 1 becomes "1". For example, table
	''' T with column Id gives {"T":[{"Id":"1"}]}, and an empty table gives {"T":[]}.
	''' </summary>
	Public Shared Function SerializeDataTable(table As DataTable) As String
		Dim sb As New StringBuilder
		sb.Append("{""" & table.TableName & """:[")
		Dim colcount = table.Columns.Count
		Dim colnames(colcount - 1) As String
		For i = 0 To table.Columns.Count - 1
			colnames(i) = table.Columns(i).ColumnName
		Next
		' Select with no filter returns all rows of the table.
		Dim rows As DataRow() = table.Select()
		For r = 0 To rows.Length - 1
			If r > 0 Then sb.Append(",")
			sb.Append("{")
			For j = 0 To colcount - 1
				If j > 0 Then sb.Append(",")
				' Values are read by column index, matching the order of colnames.
				sb.Append("""" & colnames(j) & """:""" & escapejson(solrenor.Converter.ToString(rows(r)(j))) & """")
			Next
			sb.Append("}")
		Next
		sb.Append("]}")
		Return sb.ToString()
	End Function
	
	Protected Shared Function escapejson(value As String) As String
		Dim escaped As String = solrenor.StringHelper.SafeReplace(solrenor.StringHelper.SafeReplace(value, "\", "\\", False, False), """", "\""", False, False)
		If escaped Is Nothing Then Return escaped
		Dim sb As New StringBuilder(escaped.Length)
		For Each c As Char In escaped
			Dim code As Integer = Microsoft.VisualBasic.Strings.AscW(c)
			If code < 32 Then
				sb.Append("\u" & code.ToString("x4"))
			Else
				sb.Append(c)
			End If
		Next
		Return sb.ToString()
	End Function

End Class
