''' <summary>
''' Holds an identifier, a name, addresses, an entry time and a counter, with no behavior.
''' </summary>
Public Class CommonSearchEntry
	Public uuid As String
	Public name As String
	Public addresslist As List(Of String)
	Public entrytime As Long
	Public entrycounter As Integer
End Class
