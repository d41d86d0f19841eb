' Cycles a video wall through an ordered list of actions, where each action holds a set of monitor
' assignments and a delay in seconds. The list is filled from the database by FromData or from a
' dash-joined string by FromString, and ToString writes that same string form back out. Run queues
' the first step on the thread pool; each step raises AutoChange with the next action's monitors
' and arms a one-shot timer whose callback runs the following step, wrapping back to the first
' action. Only an instance built with action True has a timer, and Close stops that timer and
' resets the position.
Imports System.Threading
Imports solrenor
Imports pelverex

Public Class VideoWallAutoMode
    Public Event AutoChange(wallid As Integer, actionlist As List(Of WallMonitor))
    Public automodewallid As Integer
    Public automodeid As Integer
    Private automodeactionlist As New List(Of WallAction)
    ''' <summary>
    ''' Starts at -1 so that the first increment in runnextaction selects item 0.
    ''' </summary>
    Private autoactionindex As Integer = -1
    Private automodetimer As Timer
    ''' <summary>
    ''' Created signalled and used as a lock around the timer: each WaitOne takes the signal and
    ''' each Set returns it. This stops Close from disposing the timer while a step is re-arming it.
    ''' </summary>
    Private automodehandle As New AutoResetEvent(True)
    ''' <summary>
    ''' When action is True, id is the wall id sent with AutoChange, and the timer is created
    ''' disabled (due time -1, period -1). Otherwise id is the mode id that FromData queries by, no
    ''' timer exists, and Run raises AutoChange once without scheduling another step.
    ''' </summary>
    Public Sub New(id As Integer, action As Boolean)
        If action Then
            automodewallid = id
            automodetimer = New Timer(AddressOf autotimercallback, Nothing, -1, -1)
        Else
            automodeid = id
        End If
    End Sub
    ''' <summary>
    ''' Works in two passes. The first reads this mode's actions in actionid order, taking column 2
    ''' as the view id and column 3 as the delay. The second queries each view's device rows in
    ''' monitor, submonitor order and reads columns 1 to 5 into a WallMonitor. Results are appended
    ''' to the existing list, so a second call duplicates every action. Returns the total number of
    ''' actions.
    ''' </summary>
    Public Function FromData(data As SQLiteData) As Integer
        Dim result As SQLiteResultSet
        result = data.RunResult("SELECT * FROM VIDEOWALLAUTOMODEACTIONS WHERE modeid=" + Converter.ToString(automodeid) + " ORDER BY actionid")
        Dim deviceid As WallMonitor
        While result.Read
            Dim action As New WallAction
            action.viewid = Converter.ToInteger(result.Item(2))
            action.delay = Converter.ToInteger(result.Item(3))
            automodeactionlist.Add(action)
        End While
        For i = 0 To automodeactionlist.Count - 1
            result = data.RunResult("SELECT * FROM VIDEOWALLVIEWDEVICES WHERE id=" + Converter.ToString(automodeactionlist.Item(i).viewid) + " ORDER BY monitor,submonitor")
            While result.Read
                deviceid.monitor = Converter.ToInteger(result.Item(1))
                deviceid.submonitor = Converter.ToInteger(result.Item(2))
                deviceid.serverid = Converter.ToShort(result.Item(3))
                deviceid.deviceid = Converter.ToShort(result.Item(4))
                deviceid.streamid = Converter.ToShort(result.Item(5))
                ' WallMonitor is a structure, so Add stores a copy, and reusing deviceid for the
                ' next row does not change entries already added.
                automodeactionlist.Item(i).actionlist.Add(deviceid)
            End While
        Next
        Return automodeactionlist.Count
    End Function
    ''' <summary>
    ''' Splits on "-" and parses each part as a WallAction, appending to any actions already loaded.
    ''' For example, "a-b" adds two actions. Returns the total count.
    ''' </summary>
    Public Function FromString(source As String) As Integer
        Dim values As String() = source.Split({"-"c})
        For i = 0 To values.Length - 1
            automodeactionlist.Add(WallAction.FromString(values(i)))
        Next
        Return automodeactionlist.Count
    End Function
    Public Overrides Function ToString() As String
        Dim result As New Text.StringBuilder
        For i = 0 To automodeactionlist.Count - 1
            result.Append(automodeactionlist.Item(i).ToString + "-")
        Next
        ' Drops the trailing "-" so that the output splits back in FromString; an empty list gives
        ' "".
        If result.Length > 0 Then result.Length -= 1
        Return result.ToString
    End Function
    ''' <summary>
    ''' Runs the first step on a pool thread, so Run returns without waiting for AutoChange handlers
    ''' to finish.
    ''' </summary>
    Public Sub Run()
        ThreadPool.QueueUserWorkItem(AddressOf runnextaction)
    End Sub
    Public Sub Close()
        ' Waits for any step that is re-arming the timer to finish. The timer is stopped before it
        ' is disposed, and the index is reset so that the next Run starts again at the first
        ' action.
        automodehandle.WaitOne()
        If automodetimer IsNot Nothing Then
            automodetimer.Change(-1, -1)
            automodetimer.Dispose()
        End If
        automodetimer = Nothing
        automodehandle.Set()
        autoactionindex = -1
    End Sub
    Private Sub autotimercallback(state As Object)
        runnextaction(state)
    End Sub
    Private Sub runnextaction(state As Object)
        ' With an empty list there is nothing to show and nothing to schedule.
        If automodeactionlist.Count = 0 Then Exit Sub
        autoactionindex += 1
        ' Wraps to the first action.
        If autoactionindex >= automodeactionlist.Count Then autoactionindex = 0
        Dim action As WallAction = automodeactionlist.Item(autoactionindex)
        RaiseEvent AutoChange(automodewallid, action.actionlist)
        ' Re-arms the timer as one-shot (period -1) with the delay converted to milliseconds, for
        ' example delay 10 gives 10000. A delay of 0 fires the next step at once. The next step is
        ' scheduled only after this step has raised its event, so steps do not overlap. The null
        ' check covers an instance with no timer and a Close that ran earlier.
        automodehandle.WaitOne()
        If automodetimer IsNot Nothing Then automodetimer.Change(action.delay * 1000, -1)
        automodehandle.Set()
    End Sub
End Class
