''' <summary>
''' Pairs an id with a one-way flag that Signal sets and nothing clears.
''' </summary>
Public Class CounterToken
	Public tokenid As Long
	Private signalled As Integer

	Public Sub New(ByVal id As Long)
		tokenid = id
	End Sub

	Public Sub Signal()
		signalled = 1
	End Sub

	Public Function IsSignalled() As Boolean
		Return signalled = 1
	End Function
End Class
