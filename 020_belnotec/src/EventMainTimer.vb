''' <summary>
''' Carries the rows, names, message and ids for one pending event action, and raises Elapsed once,
''' timerinterval milliseconds after Enabled is set true. Callers fill the public fields. Elapsed
''' runs on a thread-pool thread.
''' </summary>
Public Class EventMainTimer
	Public Event Elapsed(ByVal sender As EventMainTimer)
	Public eventdevicerows() As MainAdministratorDataSet.EVENTDEVICESRow
	Public eventoutputrows() As MainAdministratorDataSet.EVENTOUTPUTRow
	Public eventmailrows() As MainAdministratorDataSet.EVENTMAILRow
	Public eventbrokentours As New List(Of Short)
	Public eventfinalpresets As New Dictionary(Of Short, Integer)
	Public timerinterval As Integer
	Public timereventsourceid As Integer
	Public timerhidden As Boolean
	Public timereventid As String
	Public timerimageid As String
	Public timermetadataid As Long
	''' <summary>
	''' Indexes 0, 1 and 2 hold the server, device and source names that SetNames writes.
	''' </summary>
	Public eventnames(2) As String
	Public eventmessage As String
	Public eventdata As String
	Public siaparams As String
	Private enabledproperty As Boolean
	Private coretimer As Threading.Timer

	Public Sub New(ByVal interval As Integer, ByVal eventsourceid As Integer, Optional ByVal hidden As Boolean = False)
		timerinterval = interval

		' An interval of 0 becomes -1, which is Infinite, so enabling such a timer never fires
		' instead of firing at once.
		If interval = 0 Then timerinterval = -1
		timereventsourceid = eventsourceid
		timerhidden = hidden
		coretimer = New Threading.Timer(AddressOf timerelapsed, Nothing, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
	End Sub

	Public Property Enabled As Boolean
		Set(ByVal value As Boolean)
			enabledproperty = value
			' Setting Enabled true again restarts the countdown and false cancels a pending tick.
			' Nothing re-arms the timer after it fires, and enabledproperty stays true after
			' Elapsed.
			coretimer.Change(If(value, timerinterval, Threading.Timeout.Infinite), Threading.Timeout.Infinite)
		End Set
		Get
			Return enabledproperty
		End Get
	End Property

	Public Sub SetNames(servername As String, devicename As String, sourcename As String)
		eventnames(0) = servername
		eventnames(1) = devicename
		eventnames(2) = sourcename
	End Sub

	Public Sub SetSIAParams(ByVal params As String)
		siaparams = params
	End Sub

	Public Sub Close()
		coretimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
		coretimer.Dispose()
	End Sub

	Private Sub timerelapsed(ByVal sender As Object)
		RaiseEvent Elapsed(Me)
	End Sub
End Class
