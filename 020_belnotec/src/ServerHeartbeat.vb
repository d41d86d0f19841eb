Option Explicit On
Public Class ServerHeartbeat
	
	Public serverid As Short

	Private heartbeatserverid As Short
	'Timery
	Private heartbeatactive As Boolean
	Private heartbeattimer As System.Threading.Timer
	'Pocitadla
	Private heartbeatcounter As Integer
	
	Public Sub New(id As Short)
		serverid = id
	End Sub
	
	''' <summary>
	''' wait is in milliseconds, and the timer state passed to the callback is this object. The
	''' first call comes after twice the period: wait 5000 gives a first call at 10000 ms, then one
	''' every 5000 ms. If a timer already exists, only its timing changes and the new callback is
	''' ignored.
	''' </summary>
	Public Sub Install(wait As Integer, callback As Threading.TimerCallback)
		heartbeatactive = True
		If heartbeattimer Is Nothing Then
			heartbeattimer = New System.Threading.Timer(callback,Me, wait * 2, wait)
		Else
			heartbeattimer.Change(wait * 2, wait)
		End If
	End Sub
	
	Public Sub Remove()
		If heartbeattimer IsNot Nothing Then
			' The timer is stopped before it is disposed. After Remove, the next Install creates a
			' fresh timer.
			heartbeattimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
			heartbeattimer.Dispose()
			heartbeattimer = Nothing
			heartbeatactive = False
		End If
	End Sub
	
	Public Sub Beat()
		' The increment is atomic, so Beat can be called from any thread.
		Threading.Interlocked.Increment(heartbeatcounter)
	End Sub

	'Vraci jestli byla aktivita, pokud ano, vynuluje pocitadlo
	Public Function IsAlive() As Boolean
		' Exchange reads the counter and resets it to zero in one atomic step, so a Beat that
		' races with this check is counted now or on the next check, never lost.
		Return Threading.Interlocked.Exchange(heartbeatcounter, 0) > 0
	End Function
	
End Class
