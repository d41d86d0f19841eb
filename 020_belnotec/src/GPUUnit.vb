' Represents a GPU unit identified by a one-letter code and an index, with a used flag and an
' options value, written as code and index followed by ":used:options". unitinternalindex is the
' code's position in unitcodes times 100 plus the index, so C2 gives 102.
Imports solrenor

Public Class GPUUnit
	Public unitcode As String
	Public unitindex As Integer
	Public unitused As Boolean
	Public unitoptions As Integer
	Public unitinternalindex As Integer
	Public videoformatlookup(5) As Boolean
	Public Shared unitcodes() As String = {"I", "C", "A"}

	Protected Sub New()
	End Sub

	Public Sub New(ByVal code As String, ByVal index As Integer)
		unitcode = code
		unitindex = index
		unitused = False
		unitoptions = 0
		' A code missing from unitcodes gives IndexOf -1, so the result is index minus 100.
		unitinternalindex = (Array.IndexOf(unitcodes, unitcode) * 100) + unitindex
	End Sub

	Public Shared Function FromString(ByVal map As String) As GPUUnit
		Dim factory As New GPUUnit
		Dim mapdata() As String = map.Split(":"c)
		' Exactly three colon parts are required. The code is the first character and the index
		' the second character, so only single-digit indexes are read back.
		If UBound(mapdata) <> 2 Then Return Nothing

		factory.unitcode = mapdata(0)(0)
		factory.unitindex = Converter.ToInteger(mapdata(0)(1))
		factory.unitused = Converter.ToBool(mapdata(1))
		factory.unitoptions = Converter.ToInteger(mapdata(2))
		factory.unitinternalindex = (Array.IndexOf(unitcodes, factory.unitcode) * 100) + factory.unitindex
		Return factory
	End Function

	Public Overrides Function ToString() As String
		Return unitcode & Converter.ToString(unitindex) & ":" & Converter.ToString(unitused) & ":" & Converter.ToString(unitoptions)
	End Function
End Class
