''' <summary>
''' Stores an event's details at construction and raises StartEvent with them once, a given number
''' of seconds after Run. The timer is created stopped. Run starts or restarts a one-shot countdown,
''' and Close stops it and disposes it. StartEvent is raised from the timer callback on a
''' thread-pool thread, not on the thread that called Run.
''' </summary>
Public Class EventDelayTimer
	Public Event StartEvent(ByVal sender As EventDelayTimer, ByVal delaystate As EventDelayState)

	Private delaystate As EventDelayState
	''' <summary>
	''' Infinite due time and period mean nothing fires until Run sets a due time.
	''' </summary>
	Private delaytimer As New Threading.Timer(AddressOf delaytimercallback, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)

	Public Sub New(ByVal timestamp As Long, ByVal deviceid As Short, ByVal source As DEVICESOURCE, ByVal eventsourceid As Integer, ByVal significancy As Integer, ByVal usermessage As String, ByVal resettime As Integer, ByVal duration As Integer, ByVal data As String, ByVal activesource As Boolean, ByVal extendedhandling As Integer, ByVal hidden As Boolean, ByVal streamid As Integer, ByVal siaparams As String, ByVal uuid As String, ByVal detailtext As String, ByVal imagetext As String, ByVal params As String)
		delaystate = New EventDelayState() With {
			.delayoriginaltimestamp = timestamp,
			.delaydeviceid = deviceid,
			.delaysource = source,
			.delayeventsourceid = eventsourceid,
			.delaysignificancy = significancy,
			.delayusermessage = usermessage,
			.delayresettime = resettime,
			.delayduration = duration,
			.delaydata = data,
			.delayactivesource = activesource,
			.delayextendedhandling = extendedhandling,
			.delayhidden = hidden,
			.delaystreamid = streamid,
			.delaysiaparams = siaparams,
			.delayuuid = uuid,
			.delaydetailtext = detailtext,
			.delayimagetext = imagetext,
			.delayparams = params}
	End Sub

	''' <summary>
	''' With an Infinite period the event fires once per Run. Calling Run again before it fires
	''' replaces the pending due time. The product is Integer, so values above 2147483 seconds
	''' overflow.
	''' </summary>
	Public Sub Run(ByVal seconds As Integer)
		delaytimer.Change(seconds * 1000, Threading.Timeout.Infinite)
	End Sub

	''' <summary>
	''' After Dispose, any later Run call fails on the disposed timer.
	''' </summary>
	Public Sub Close()
		delaytimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
		delaytimer.Dispose()
	End Sub

	Public Function GetDevice() As Short
		Return delaystate.delaydeviceid
	End Function

	Public Function GetSource() As DEVICESOURCE
		Return delaystate.delaysource
	End Function

	Private Sub delaytimercallback(ByVal state As Object)
		RaiseEvent StartEvent(Me, delaystate)
	End Sub
End Class
