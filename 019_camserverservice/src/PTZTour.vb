' Runs a camera preset tour. A one-shot timer steps through a list of preset actions, and each
' step raises Action and re-arms the timer for that action's delay. The AutoResetEvent serves as a
' lock, and every public method and the timer callback hold it, so nextaction only runs under it.
' SmartPause and SmartResume stop and restart the cycle around manual control, and a counter lets
' indefinite pauses nest. Open must run first because it creates the timer the other calls use.
Imports System
Imports System.Threading
Imports System.Collections.Generic
Imports belnotec
Imports solrenor
Public Class PTZTour
	''' <summary>
	''' isresuming is true for the first step after Open or after a pause, when no tour step was
	''' running.
	''' </summary>
	Public Event Action(deviceid As Short, presetid As Integer, speed As Integer, isresuming As Boolean)

	Public tourid As Integer
	Public tourdeviceid As Int16
	Public tourresumetime As Integer
	Public tourrandom As Integer
	Private actionlist As New List(Of TourAction)
	Private actionindex As Integer = -1

	Private tourresumetimer As Timer
	Private tourbreakcounter As Integer
	''' <summary>
	''' Starts signalled so the first WaitOne passes; each holder must Set it on every exit path or
	''' all later calls block.
	''' </summary>
	Private tourhandle As New AutoResetEvent(True)
	Private _IsRunning As Boolean

	Public ReadOnly Property IsRunning As Boolean
		Get
			Return _IsRunning
		End Get
	End Property

	Public Sub Open(id As Integer, deviceid As Int16, resumetime As Integer, random As Integer, touractionrows() As MainServerDataSet.TOURACTIONSRow)
	tourhandle.WaitOne()

	tourid = id
	tourdeviceid = deviceid
	tourresumetime = resumetime
	tourrandom = random
	' The list is the timer state and is handed back to nextaction on each tick; the timer stays
	' idle until nextaction arms it.
	tourresumetimer = New Threading.Timer(AddressOf timercallback, actionlist, Timeout.Infinite, Timeout.Infinite)

	If touractionrows.Length = 0 Then
		tourhandle.Set()
		Exit Sub
	End If

	For i = 0 To touractionrows.Length - 1
		Dim touraction As New TourAction
		touraction.presetid = touractionrows(i).presetid
		touraction.speed = touractionrows(i).speed
		touraction.delay = touractionrows(i).delay
		actionlist.Add(touraction)
	Next

	' The first preset is sent at once; later steps come from the timer.
	nextaction(actionlist)
	tourhandle.Set()
	End Sub
	
	Public Sub Close()
	tourhandle.WaitOne()

	tourid = Nothing
	tourdeviceid = Nothing
	tourresumetime = Nothing
	tourbreakcounter = 0
		actionindex = -1
	actionlist.Clear()
	tourresumetimer.Change(Timeout.Infinite, Timeout.Infinite)
	tourresumetimer.Dispose()
	_IsRunning = False

	tourhandle.Set()
	End Sub
	
	Public Function SmartPause(Optional forever As Boolean = False) As Boolean
	tourhandle.WaitOne()

	If actionlist.Count = 0 Then
		tourhandle.Set()
		Return False
	End If

	' A normal pause is ignored while a forever pause is in effect, so it cannot re-arm the timer
	' that the forever pause stopped.
	If tourbreakcounter > 0 AndAlso Not forever Then
		tourhandle.Set()
		Return False
	End If

	If forever Then
		tourresumetimer.Change(Timeout.Infinite, Timeout.Infinite)
		tourbreakcounter += 1
	Else
		' The tour restarts on its own after tourresumetime seconds, e.g. 30 gives 30000 ms.
		tourresumetimer.Change(tourresumetime * 1000, Timeout.Infinite)
	End If
	Dim result = _IsRunning
	_IsRunning = False
	tourhandle.Set()
	Return result
	End Function

	Public Sub SmartResume()
	tourhandle.WaitOne()

	' Each forever pause needs its own SmartResume; with two outstanding, the first call only
	' lowers the counter to 1.
	If tourbreakcounter > 0 Then tourbreakcounter -= 1

	If tourbreakcounter > 0 Then
		tourhandle.Set()
		Exit Sub
	End If

	If actionlist.Count = 0 Then
		tourhandle.Set()
		Exit Sub
	End If

	tourresumetimer.Change(2000, Timeout.Infinite)
	tourhandle.Set()
	End Sub

	Private Sub nextaction(state As Object)
	Dim positionlist As List(Of TourAction) = CType(state, List(Of TourAction))
	If positionlist.Count = 0 Then Exit Sub

	' In order with 3 actions, the index goes -1, 0, 1, 2, 0; otherwise
	' CommonShared.RandomGetIntMax picks it from the list count.
	If tourrandom = 0 Then
		actionindex += 1
		If actionindex > positionlist.Count - 1 Then actionindex = 0
	Else
			actionindex = CommonShared.RandomGetIntMax(positionlist.Count)
	End If
	Dim action As TourAction = positionlist(actionindex)
	Dim isresuming As Boolean = Not _IsRunning

		_IsRunning = True
		' Queued on the thread pool so handlers run outside the held lock.
		ThreadPool.QueueUserWorkItem(Sub() RaiseEvent Action(tourdeviceid, action.presetid, action.speed, isresuming))
	tourresumetimer.Change((action.delay * 1000), Timeout.Infinite)
	End Sub

	Private Sub timercallback(state As Object)
	tourhandle.WaitOne()
	nextaction(state)
	tourhandle.Set()
	End Sub

	Private Structure TourAction
		Dim presetid As Integer
		Dim speed As Integer
		Dim delay As Integer
	End Structure

End Class
