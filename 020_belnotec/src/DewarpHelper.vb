' Builds a UTF-8 payload of "deviceid info" pairs joined by '|', skipping devices whose info is
' empty, and returns Nothing when no pair remains. The list overload walks the info list and the
' array overload walks the id array, matching by index. The other collection must therefore be at
' least as long.
Imports solrenor

Public Class DewarpHelper
	Public Shared Function GetDewarpInfoData(ByVal deviceidlist As List(Of Short), ByVal dewarpinfolist As List(Of String)) As Byte()
		Dim dewarpinfo As String = ""
		For i = 0 To dewarpinfolist.Count - 1
			If dewarpinfolist(i) <> "" Then
				dewarpinfo &= Converter.ToString(deviceidlist(i)) & " " & dewarpinfolist(i) & "|"
			End If
		Next
		dewarpinfo = dewarpinfo.TrimEnd("|"c)

		If dewarpinfo = "" Then Return Nothing
		Return System.Text.Encoding.UTF8.GetBytes(dewarpinfo)
	End Function

	Public Shared Function GetDewarpInfoData(ByVal deviceids() As Short, ByVal dewarpinfos() As String) As Byte()
		Dim dewarpinfo As String = ""
		For i = 0 To UBound(deviceids)
			If dewarpinfos(i) <> "" Then
				dewarpinfo &= Converter.ToString(deviceids(i)) & " " & dewarpinfos(i) & "|"
			End If
		Next
		dewarpinfo = dewarpinfo.TrimEnd("|"c)

		If dewarpinfo = "" Then Return Nothing
		Return System.Text.Encoding.UTF8.GetBytes(dewarpinfo)
	End Function
End Class
