' Plain holder of public fields describing one task, with no logic of its own.
Imports belnotec

Public Class cSmartSearchTask
		Public context As Short
		Public taskid As Integer
		Public window As Integer
		Public internalid As Long
		Public deviceid As Short
		Public firststamp As Long
		Public laststamp As Long
		Public recordlimit As Integer
		Public area As IntRectangle
		Public minsize As Integer
		Public maxsize As Integer
End Class
