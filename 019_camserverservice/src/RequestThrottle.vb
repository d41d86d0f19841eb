' Decides whether to accept a request keyed by context, device id and user data, remembering the
' last accepted connection and timestamp for each key. A request is rejected only when its key
' repeats on the same connection within the interval; otherwise it is accepted and becomes the
' stored entry.
Imports belnotec


Public Class RequestThrottle
	
	' Time interval to count as repeated request in 100 nanoseconds units
	Private throttleinterval As Long
	
	''' <summary>
	''' Nested by context, then device id, then user data.
	''' </summary>
	Private throttlestore As New Dictionary(Of Short, Dictionary(Of Short, Dictionary(Of Integer, ThrottleContext)))
	
	Public Sub New(interval As Long)
		throttleinterval = interval
	End Sub
	
	' Return TRUE if request accepted, FALSE if rejected
	Public Function AcceptRequest(context As Short, deviceid As Short, userdata As Integer, _
									connectionid As Long, timestamp As Long) As Boolean
		Dim res As Boolean
		Dim newctx As New ThrottleContext()
		newctx.connectionid = connectionid
		newctx.timestamp = timestamp
		
		Dim contextstore As Dictionary(Of Short, Dictionary(Of Integer, ThrottleContext)) = Nothing
		Dim devicestore As Dictionary(Of Integer, ThrottleContext) = Nothing
		
		' A first request for any key is accepted, and the missing store levels are created on the
		' way down.
		If Not throttlestore.TryGetValue(context, contextstore) Then
			contextstore = New Dictionary(Of Short, Dictionary(Of Integer, ThrottleContext))()
			devicestore = New Dictionary(Of Integer, ThrottleContext)()
			devicestore.Add(userdata, newctx)
			contextstore.Add(deviceid, devicestore)
			throttlestore.Add(context, contextstore)
			res = True
		ElseIf Not contextstore.TryGetValue(deviceid, devicestore) Then
			devicestore = New Dictionary(Of Integer, ThrottleContext)()
			devicestore.Add(userdata, newctx)
			contextstore.Add(deviceid, devicestore)
			res = True
		Else
			Dim prevctx As ThrottleContext
			
			If Not devicestore.TryGetValue(userdata, prevctx) Then
				devicestore.Add(userdata, newctx)
				res = True
			Else
				' With interval 10000, a stored timestamp of 5000 and a new one of 12000 on the
				' same connection, the gap is 7000, which is not above 10000, so the request is
				' rejected.
				If newctx.connectionid <> prevctx.connectionid OrElse _
					Math.Abs(newctx.timestamp - prevctx.timestamp) > throttleinterval Then
					
					devicestore(userdata) = newctx
					res = True
				Else
					res = False
				End If
			End If
		End If
		
		Return res
	End Function
	
	Private Structure ThrottleContext
		Dim connectionid As Long
		Dim timestamp As Long
	End Structure

End Class
